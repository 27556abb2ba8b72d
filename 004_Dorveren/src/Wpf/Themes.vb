' Sizes the ribbon and registers tinted theme catalogs to match the running Excel version, then
' switches the current theme to match Excel's own theme setting. Initialize reads the version,
' writes ribbon height resources, and builds and registers the catalogs between
' ThemeManager.BeginUpdate and EndUpdate. It ends by calling ThemeID, which turns Excel's theme
' number into the name of one of the catalogs registered for that version. TitleHeight is only
' filled in by Initialize.
Imports System.Windows.Media
Imports System.Runtime.InteropServices
Imports ActiproSoftware.Windows.Themes

Namespace Wpf
<ComVisible(False)>
Friend Class Themes

    ''' <summary>
    ''' Declared without a type, so this is an Object that stays Nothing until Initialize assigns 24
    ''' or 32.
    ''' </summary>
    Private Shared _TitleHeight

    ''' <summary>
    ''' Also untyped, so callers get an Object, and they get Nothing if Initialize has not run yet.
    ''' </summary>
    Public Shared ReadOnly Property TitleHeight
        Get
            Return _TitleHeight
        End Get
    End Property

    ''' <summary>
    ''' Ribbon sizes are set before the theme work starts. All catalog registration and the theme
    ''' switch happen inside one BeginUpdate/EndUpdate pair, so the changes are applied as a batch.
    ''' </summary>
    Public Shared Sub Initialize()

        Dim HEIGHT As Double, GROUPSIZE As Double
        ' The versions split into three bands: below 15, exactly 15, and above 15. For example,
        ' version 16 falls to Case Else and gives HEIGHT 30, GROUPSIZE 94 and _TitleHeight 32.
        Select Case ExcelExtensions.VersionNumber(My.Globals.xl)
            Case Is < 15
                HEIGHT = 24
                GROUPSIZE = 88
                _TitleHeight = 32
            Case 15
                HEIGHT = 24
                GROUPSIZE = 94
                _TitleHeight = 24 'With later Office updates the selection ribbon headings seem to be slightly larger though I'm not sure when this happened
            Case Else
                HEIGHT = 30
                GROUPSIZE = 94
                _TitleHeight = 32
        End Select

        ActiproSoftware.Windows.Controls.Ribbon.UI.RibbonMeasurements.BackstageTabWidth = 130
        ActiproSoftware.Windows.Controls.Ribbon.UI.RibbonMeasurements.TabMinHeight = HEIGHT 'This seem to have no effect, and I can't seem to make the ribbon shorter.
        ' These writes go to the WPF Application's resource dictionary, so a current Application
        ' must exist when Initialize is called.
        System.Windows.Application.Current.Resources("ribQATHeight") = HEIGHT
        System.Windows.Application.Current.Resources("ribTabHeight") = HEIGHT
        System.Windows.Application.Current.Resources("ribGrpHeight") = GROUPSIZE

        ThemeManager.BeginUpdate()
        ' Each colour is converted once here and reused by every catalog below. ConvertFromString
        ' returns Object, so these locals are Objects holding Color values.
        Dim RED = ColorConverter.ConvertFromString("#D90000") 'Color (white theme)
        Dim GREEN = ColorConverter.ConvertFromString("#4BAD78") 'Color (black)

        Dim DARKD = ColorConverter.ConvertFromString("#404040")
        Dim MDARK = ColorConverter.ConvertFromString("#606060")
        Dim MLITE = ColorConverter.ConvertFromString("#808080")

        ' ToList makes a separate copy, so removing the tab item state below does not change the
        ' library's shared State set. The result is every state group except RibbonTabItemState.
        Dim PartialYellowingList As List(Of String) = TintGroupSets.State.ToList
        PartialYellowingList.Remove(TintGroupNames.RibbonTabItemState)

        ' The LicenseWhite catalog is built and registered for every Excel version, before the
        ' version-specific catalogs.
        Dim TintedTheme As New TintedThemeCatalog("LicenseWhite", "MetroWhite")
        Dim tintGroups = TintedTheme.TintGroups

        tintGroups.AddRange(TintGroupSets.ApplicationMenu, RED) 'Red
        ' Split with no delimiter breaks the string on spaces, so each word becomes one tint group
        ' name.
        tintGroups.AddRange(Split("BackstageTabControl BackstageHeaderSeparator StatusBar"), RED)
        tintGroups.AddRange(PartialYellowingList, GREEN) 'Green Table cell highlight
        tintGroups.AddRange(Split("Window WindowTitleBarButton Edit EditSelection"), GREEN) 'Blends with Ribbon, Scrollbar, Collapse Ribbon
        tintGroups.AddRange(Split("Expander RibbonTabItem"), Colors.Black) 'Fix black border around tab items and group drop arrows
        ThemeManager.RegisterThemeCatalog(TintedTheme.CustomTheme, TintedTheme)

        ' Is >= 15 is the complement of the first case, so every version registers exactly one of
        ' the two branches.
        Select Case ExcelExtensions.VersionNumber(My.Globals.xl)
            Case Is < 15
                ' Versions below 15 get the library's Office catalogs instead of tinted Excel
                ' ones, which is why ThemeID returns the Office theme names for them.
                ThemeCatalogRegistrarBase(Of ThemesOfficeThemeCatalog).Register()
            Case Is >= 15
                ' ExcelWhite and ExcelDarkGray are registered for 15 and above. Every name that
                ' ThemeID can return for those versions must be registered here, or the switch at
                ' the end of Initialize would name an unknown theme.
                TintedTheme = New TintedThemeCatalog("ExcelWhite", "MetroWhite")
                tintGroups = TintedTheme.TintGroups

                tintGroups.AddRange(TintGroupSets.ApplicationMenu, RED)  'Red
                tintGroups.AddRange(Split("StatusBar"), RED)
                tintGroups.AddRange(PartialYellowingList, GREEN)
                tintGroups.AddRange(Split("Edit EditSelection"), GREEN)
                ' The key arrays passed with the List and WindowTitleBarButton groups are rebuilt
                ' from the helper functions for every catalog that adds these groups.
                tintGroups.Add(New TintGroup(TintGroupNames.List, GREEN, ExclList))
                tintGroups.Add(New TintGroup(TintGroupNames.WindowTitleBarButton, GREEN, ExclWindowTitleBarButton))
                tintGroups.AddRange(Split("PopupGripper ScrollBarButton WorkspaceScrollBarButton"), MLITE)
                tintGroups.AddRange(Split("AeroWizard Bullet SliderSelection StatusBarSliderThumb"), MLITE)
                tintGroups.AddRange(Split("DockGuide DockingWindowPreview RaftingWindow ToolWindowContainerTabItem TabbedMdiContainerTabItem"), MLITE)
                ThemeManager.RegisterThemeCatalog(TintedTheme.CustomTheme, TintedTheme)

                TintedTheme = New TintedThemeCatalog("ExcelDarkGray", "MetroLight")
                tintGroups = TintedTheme.TintGroups
                ' This catalog starts by tinting the whole default set black, and only then adds
                ' the red, green and dark ranges for specific groups.
                tintGroups.AddRange(TintGroupSets.Default, Colors.Black)
                tintGroups.AddRange(TintGroupSets.ApplicationMenu, RED)
                tintGroups.AddRange(PartialYellowingList, GREEN)
                tintGroups.AddRange(Split("Edit EditSelection"), GREEN)
                tintGroups.Add(New TintGroup(TintGroupNames.List, GREEN, ExclList))
                tintGroups.Add(New TintGroup(TintGroupNames.WindowTitleBarButton, GREEN, ExclWindowTitleBarButton))
                tintGroups.AddRange(Split("StatusBar"), DARKD)
                ThemeManager.RegisterThemeCatalog(TintedTheme.CustomTheme, TintedTheme)

                ' Only version 15 gets ExcelLightGray, which matches its three-name list in
                ' ThemeID. Later versions get ExcelColored instead.
                If ExcelExtensions.VersionNumber(My.Globals.xl) = 15 Then
                    TintedTheme = New TintedThemeCatalog("ExcelLightGray", "MetroLight")
                    tintGroups = TintedTheme.TintGroups
                    tintGroups.AddRange(TintGroupSets.ApplicationMenu, RED)
                    tintGroups.AddRange(Split("StatusBar"), RED)
                    tintGroups.AddRange(PartialYellowingList, GREEN)
                    tintGroups.AddRange(Split("Edit EditSelection"), GREEN)
                    tintGroups.Add(New TintGroup(TintGroupNames.List, GREEN, ExclList))
                    tintGroups.Add(New TintGroup(TintGroupNames.WindowTitleBarButton, GREEN, ExclWindowTitleBarButton))
                    tintGroups.AddRange(Split("PopupGripper ScrollBarButton WorkspaceScrollBarButton"), MDARK)
                    tintGroups.AddRange(Split("AeroWizard Bullet SliderSelection StatusBarSliderThumb"), MDARK)
                    tintGroups.AddRange(Split("DockGuide DockingWindowPreview RaftingWindow ToolWindowContainerTabItem TabbedMdiContainerTabItem"), MDARK)
                    ThemeManager.RegisterThemeCatalog(TintedTheme.CustomTheme, TintedTheme)
                Else
                    TintedTheme = New TintedThemeCatalog("ExcelColored", "MetroLight")
                    tintGroups = TintedTheme.TintGroups
                    ' Unlike the other catalogs, ExcelColored tints the default set and the state
                    ' list with the mid-dark grey, and uses green only for edit selection, lists
                    ' and title bar buttons.
                    tintGroups.AddRange(TintGroupSets.Default, MDARK)
                    tintGroups.AddRange(TintGroupSets.ApplicationMenu, RED)
                    tintGroups.AddRange(Split("Edit EditSelection"), GREEN)
                    tintGroups.AddRange(PartialYellowingList, MDARK)
                    tintGroups.Add(New TintGroup(TintGroupNames.List, GREEN, ExclList))
                    tintGroups.Add(New TintGroup(TintGroupNames.WindowTitleBarButton, GREEN, ExclWindowTitleBarButton))
                    ThemeManager.RegisterThemeCatalog(TintedTheme.CustomTheme, TintedTheme)
                End If
        End Select

        ' Create my independent theme catalog for XL Buttons that can be lumped in with other themes to spare from round tripping.
        ThemeManager.RegisterThemeCatalog("XLButtons", New ExcelButtonOverridesThemeCatalog)
        'This helper theme simply knows how to determine the version of xl to set the correct palette. It is not active.
        ThemeManager.RegisterThemeCatalog("XLVersion", New ExcelVersionThemeCatalog)
        ' This is set before the current theme is assigned, while the update batch is still open.
        ThemeManager.AreNativeThemesEnabled = True

        ' The theme is assigned only when it differs, so a repeat Initialize with an unchanged
        ' Excel theme does not reapply it.
        If ActiproSoftware.Windows.Themes.ThemeManager.CurrentTheme <> ThemeID() Then
            ActiproSoftware.Windows.Themes.ThemeManager.CurrentTheme = ThemeID()
        End If
        ThemeManager.EndUpdate()
    End Sub

#Region "Methods Sort of Private"

    ''' <summary>
    ''' The result is the Excel theme number used as a zero-based index into a list of names for the
    ''' version. For version 16, theme 1 gives ExcelDarkGray and theme 3 gives ExcelWhite. For
    ''' version 15, theme 3 is out of range and falls back to ExcelWhite.
    ''' </summary>
    Public Shared Function ThemeID() As String
        Dim SelectedTheme As String = Nothing

        Dim NameDictionary() As String
        Select Case ExcelExtensions.VersionNumber(My.Globals.xl)
            Case Is < 15
                'The themeoverrides are not implemented for OfficeThemes. But if I set the current theme later it is applied.
                NameDictionary = "OfficeSilver OfficeBlue OfficeSilver OfficeBlack".Split
            Case 15
                NameDictionary = "ExcelWhite ExcelLightGray ExcelDarkGray".Split
            Case Else
                NameDictionary = "ExcelColored ExcelDarkGray ExcelDarkGray ExcelWhite".Split
        End Select

        ' An index out of range, or a failure inside ThemeNumber, lands in the Catch block and
        ' uses the first name.
        Try
            SelectedTheme = NameDictionary(ExcelExtensions.ThemeNumber(My.Globals.xl))
        Catch ex As Exception
            SelectedTheme = NameDictionary(0)
        Finally
            ' Finally runs on both paths, so a blank entry read successfully also falls back to
            ' index 0.
            If String.IsNullOrWhiteSpace(SelectedTheme) Then
                SelectedTheme = NameDictionary(0)
            End If
        End Try

        Return SelectedTheme
    End Function

    ''' <summary>
    ''' This returns a new array on each call, holding the four title bar button foreground brush
    ''' keys for the active and inactive, normal and disabled states.
    ''' </summary>
    Private Shared Function ExclWindowTitleBarButton() As System.Windows.ResourceKey()
        Return {AssetResourceKeys.WindowTitleBarButtonForegroundActiveDisabledBrushKey,
              AssetResourceKeys.WindowTitleBarButtonForegroundActiveNormalBrushKey,
              AssetResourceKeys.WindowTitleBarButtonForegroundInactiveDisabledBrushKey,
              AssetResourceKeys.WindowTitleBarButtonForegroundInactiveNormalBrushKey
                            }
    End Function
    ''' <summary>
    ''' This returns a new array on each call, holding the list's expansion toggle, row, grid line,
    ''' background and border brush keys that go with the green List tint group.
    ''' </summary>
    Private Shared Function ExclList() As System.Windows.ResourceKey()
        Return {AssetResourceKeys.ListToggleButtonExpansionBackgroundNormalBrushKey,
                AssetResourceKeys.ListToggleButtonExpansionForegroundNormalBrushKey,
                AssetResourceKeys.ListToggleButtonExpansionForegroundHoverBrushKey,
                AssetResourceKeys.ListToggleButtonExpansionForegroundCheckedBrushKey,
                AssetResourceKeys.ListToggleButtonExpansionBorderNormalBrushKey,
                AssetResourceKeys.ListGridLineBackgroundNormalBrushKey,
                AssetResourceKeys.ListToggleButtonExpansionBorderCheckedBrushKey,
                AssetResourceKeys.ListToggleButtonExpansionBackgroundCheckedBrushKey,
                AssetResourceKeys.ListRowBackgroundNormalBrushKey,
                AssetResourceKeys.ListRowAlternateBackgroundNormalBrushKey,
                AssetResourceKeys.ListBackgroundDisabledBrushKey,
                AssetResourceKeys.ListBackgroundNormalBrushKey,
                AssetResourceKeys.ListBorderDisabledBrushKey,
                AssetResourceKeys.ListBorderNormalBrushKey
        }
    End Function

#End Region

End Class

End Namespace
