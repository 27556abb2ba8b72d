' Prepares the WPF side of the program and then switches the active theme. On the first call it
' creates and discards a set of controls, clears the built-in key gestures of four file commands,
' and registers the Metro themes, tinted catalogs picked from the value
' ExcelExtensions.VersionNumber returns for My.Globals.xl, and the Office catalog. All
' registration runs between ThemeManager.BeginUpdate and EndUpdate. A shared flag then makes every
' later call skip straight to the theme switch, and creating a Loader starts the whole path with
' the MetroDark theme.
Imports System.Windows.Input
Imports System.Windows.Media
Imports ActiproSoftware.Windows.Themes
Imports Dorveren.Wpf.Localization

Namespace Wpf
    Friend Class Loader
        ''' <summary>
        ''' Every new instance calls Initialize with "MetroDark", so constructing a Loader always
        ''' switches the current theme to MetroDark, even after setup has already run.
        ''' </summary>
        Public Sub New()
            Initialize("MetroDark")
        End Sub
        ''' <summary>
        ''' Shared flag set in the Finally block, so it becomes True even when setup threw; the
        ''' setup block is then never attempted again in this process.
        ''' </summary>
        Public Shared IsInitialized As Boolean
        ''' <summary>
        ''' An omitted or empty sTheme falls back to "MetroWhite" after setup.
        ''' </summary>
        Public Shared Sub Initialize(Optional ByVal sTheme As String = "")
            If Not IsInitialized Then
                Try
                    ' These instances exist only to make their assemblies load before themes are
                    ' registered; each variable is cleared at once so nothing keeps the object.
                    Dim Dummy As System.Windows.Controls.Button
                    Dummy = New System.Windows.Controls.Button
                    Dummy = Nothing
                    Dim TabControlDummy = New System.Windows.Controls.TabControl
                    TabControlDummy = Nothing
                    Dim PopupButtonDummy = New ActiproSoftware.Windows.Controls.PopupButton ' Force load of Actipro dll's
                    PopupButtonDummy = Nothing
                    Dim RibbonButtonDummy = New ActiproSoftware.Windows.Controls.Ribbon.Controls.Button ' Force load of Actipro dll's
                    RibbonButtonDummy = Nothing
                    Dim Int32EditBoxDummy = New ActiproSoftware.Windows.Controls.Editors.Int32EditBox ' Force load of Actipro dll's
                    Int32EditBoxDummy = Nothing
                    Dim ThemedDataGrid As ActiproSoftware.Windows.Controls.DataGrid.ThemedDataGrid
                    ThemedDataGrid = New ActiproSoftware.Windows.Controls.DataGrid.ThemedDataGrid ' Force load of Actipro dll's
                    ThemedDataGrid = Nothing
                    ' The localization markup extension is touched the same way so its assembly
                    ' loads with the others.
                    Dim UICultureExtensionDummy = New UICultureExtension
                    UICultureExtensionDummy = Nothing
                    ' Undefine the file commands' gestures, so the editor's commands are used
                    ApplicationCommands.[New].InputGestures.Clear()
                    ApplicationCommands.Open.InputGestures.Clear()
                    ApplicationCommands.Save.InputGestures.Clear()
                    ' ApplicationCommands are static, so clearing these gesture collections
                    ' affects the whole process, not just one window.
                    ApplicationCommands.SaveAs.InputGestures.Clear()

                    ' BeginUpdate is paired with EndUpdate in the Finally block, so the update
                    ' batch is closed even when a registration below throws.
                    ThemeManager.BeginUpdate()

                    ThemeManager.AreNativeThemesEnabled = True

                    ' The Metro catalogs are registered first because each tinted catalog below
                    ' names a Metro theme (MetroWhite, MetroLight or MetroDark) as its base.
                    ThemesMetroThemeCatalogRegistrar.Register()

                    ' Shared palette: red marks the application menu and backstage parts, green
                    ' marks state, window and edit parts, and gray is used only for the dark
                    ' status bar.
                    Dim expColorRed As Color = Color.FromRgb(217, 0, 0)
                    Dim expColorGreen As Color = Color.FromRgb(75, 173, 120)
                    Dim expColorGray As Color = Color.FromRgb(65, 65, 65)
                    Dim excelCatalog As TintedThemeCatalog
                    ' Branches on this Double: any value up to 14 registers only ExcelWhite,
                    ' exactly 15 or 16 registers three catalogs, and a value such as 15.5 or 17
                    ' matches no Case, so no tinted catalog is registered.
                    Dim excelThemeNumber As Double = ExcelExtensions.VersionNumber(My.Globals.xl)
                    Select Case excelThemeNumber
                        Case Is <= 14
                            ' Excel White
                            excelCatalog = New TintedThemeCatalog("ExcelWhite", ThemeName.MetroWhite.ToString())
                            ' Each AddRange pairs tint group names with one color; Split on a
                            ' single space turns the quoted text into those names.
                            With excelCatalog.TintGroups
                                .AddRange(TintGroupSets.ApplicationMenu, expColorRed)
                                .AddRange(TintGroupSets.State, expColorGreen)
                                .AddRange(Split("BackstageTabControl BackstageHeaderSeparator StatusBar " &
                                                     "WindowTitleBarButtonAlternate", " "), expColorRed)
                                .AddRange(Split("Window WindowTitleBarButton Edit EditSelection", " "), expColorGreen)
                                .AddRange(Split("Expander RibbonTabItem", " "), Colors.Black)
                                .AddRange(Split("TabControl TabItem", " "), Colors.White)
                            End With
                            ' Registered under the catalog's CustomTheme name, which the theme
                            ' switch at the end can select.
                            ThemeManager.RegisterThemeCatalog(excelCatalog.CustomTheme, excelCatalog)
                        Case 15
                            excelCatalog = New TintedThemeCatalog("ExcelWhite", ThemeName.MetroWhite.ToString())
                            With excelCatalog.TintGroups
                                .AddRange(TintGroupSets.ApplicationMenu, expColorRed)
                                .AddRange(TintGroupSets.State, expColorGreen)
                                .AddRange(Split("BackstageTabControl BackstageHeaderSeparator StatusBar  " &
                                                     "WindowTitleBarButtonAlternate", " "), expColorRed)
                                .AddRange(Split("Window WindowTitleBarButton Edit EditSelection", " "), expColorGreen)

                                ' This depends on your style:
                                .AddRange(Split("Expander RibbonTabItem", " "), Colors.Black)
                                .AddRange(Split("TabControl TabItem", " "), Colors.White)
                            End With
                            ThemeManager.RegisterThemeCatalog(excelCatalog.CustomTheme, excelCatalog)
                            ' Register our second catalog
                            excelCatalog = New TintedThemeCatalog("ExcelLight", ThemeName.MetroLight.ToString())
                            With excelCatalog.TintGroups
                                .AddRange(TintGroupSets.ApplicationMenu, expColorRed)
                                .AddRange(TintGroupSets.State, expColorGreen)
                                .AddRange(Split("BackstageTabControl BackstageHeaderSeparator StatusBar  " &
                                                     "WindowTitleBarButtonAlternate", " "), expColorRed)
                                .AddRange(Split("Window WindowTitleBarButton Edit EditSelection", " "), expColorGreen)

                                ' Choose these to match your style:
                                .AddRange(Split("Expander RibbonTabItem", " "), Colors.Black)
                                .AddRange(Split("TabControl TabItem", " "), Colors.Black)
                            End With
                            ThemeManager.RegisterThemeCatalog(excelCatalog.CustomTheme, excelCatalog)
                            ' In this branch the dark catalog is based on MetroLight, and its
                            ' Default group is tinted black, unlike the 16 branch.
                            excelCatalog = New TintedThemeCatalog("ExcelDark", ThemeName.MetroLight.ToString())
                            With excelCatalog.TintGroups
                                .AddRange(TintGroupSets.[Default], Colors.Black)
                                .AddRange(TintGroupSets.ApplicationMenu, expColorRed)
                                .AddRange(TintGroupSets.State, expColorGreen)
                                .AddRange(Split("BackstageTabControl BackstageHeaderSeparator " &
                                                     " WindowTitleBarButtonAlternate", " "), expColorRed)
                                .AddRange(Split("WindowTitleBarButton Edit EditSelection",
                                                    " "), expColorGreen)
                                ' Window gets light gray and StatusBar the shared gray instead of
                                ' the red and green used by the lighter catalogs.
                                .AddRange(Split("Window", " "), Colors.LightGray)
                                .AddRange(Split("StatusBar", " "), expColorGray)
                            End With
                            ThemeManager.RegisterThemeCatalog(excelCatalog.CustomTheme, excelCatalog)
                        Case 16
                            ' Excel White
                            excelCatalog = New TintedThemeCatalog("ExcelWhite", ThemeName.MetroWhite.ToString())
                            With excelCatalog.TintGroups
                                .AddRange(TintGroupSets.ApplicationMenu, expColorRed)
                                .AddRange(TintGroupSets.State, expColorGreen)
                                .AddRange(Split("BackstageTabControl BackstageHeaderSeparator StatusBar", " "), expColorRed)
                                .AddRange(Split("Window Edit EditSelection", " "), expColorGreen)
                                .AddRange(Split("Expander", " "), Colors.Black)
                                ' Unlike the other branches, ribbon tabs are tinted dark green
                                ' here, with their state group in white.
                                .AddRange(Split("RibbonTabItem", " "), Colors.DarkGreen)
                                .AddRange(Split("RibbonTabItemState", " "), Colors.White)
                                .AddRange(Split("TabControl TabItem", " "), Colors.White)
                            End With
                            ThemeManager.RegisterThemeCatalog(excelCatalog.CustomTheme, excelCatalog)
                            ' Register our second catalog
                            excelCatalog = New TintedThemeCatalog("ExcelLight", ThemeName.MetroLight.ToString())
                            With excelCatalog.TintGroups
                                .AddRange(TintGroupSets.ApplicationMenu, expColorRed)
                                .AddRange(TintGroupSets.State, expColorGreen)
                                .AddRange(Split("BackstageTabControl BackstageHeaderSeparator StatusBar", " "), expColorRed)
                                .AddRange(Split("Window WindowTitleBarButton Edit EditSelection", " "), expColorGreen)
                                .AddRange(Split("Expander RibbonTabItem", " "), Colors.Black)
                                .AddRange(Split("TabControl TabItem", " "), Colors.Black)
                            End With
                            ThemeManager.RegisterThemeCatalog(excelCatalog.CustomTheme, excelCatalog)
                            ' In this branch the dark catalog is based on MetroDark, and its
                            ' Default group is tinted white.
                            excelCatalog = New TintedThemeCatalog("ExcelDark", ThemeName.MetroDark.ToString())
                            With excelCatalog.TintGroups
                                .AddRange(TintGroupSets.[Default], Colors.White)
                                .AddRange(TintGroupSets.ApplicationMenu, expColorRed)
                                .AddRange(TintGroupSets.State, expColorGreen)
                                .AddRange(Split("BackstageTabControl BackstageHeaderSeparator", " "), expColorRed)
                                .AddRange(Split("WindowTitleBarButton Edit EditSelection",
                                                    " "), expColorGreen)
                                .AddRange(Split("Window", " "), Colors.LightGray)
                                .AddRange(Split("StatusBar", " "), expColorGray)
                            End With
                            ThemeManager.RegisterThemeCatalog(excelCatalog.CustomTheme, excelCatalog)
                    End Select

                    ' The Office catalog is registered after the tinted ones, whatever branch ran.
                    ThemeCatalogRegistrarBase(Of ThemesOfficeThemeCatalog).Register()
                Catch excp As Exception
                    ' Any failure in setup is reported in a message box and otherwise swallowed;
                    ' the Finally block still ends the update and sets the flag.
                    MsgBox(String.Format("Oops in Wpf.Loader.{0}{1}", vbCrLf, excp.Message))
                Finally
                    ThemeManager.EndUpdate()
                    ' Pumps pending Windows messages so the finished theme update is processed
                    ' before the method continues.
                    System.Windows.Forms.Application.DoEvents()
                    IsInitialized = True
                End Try
            End If
            If String.IsNullOrEmpty(sTheme) Then sTheme = "MetroWhite"
            ' The theme is set only when it differs, which avoids re-applying the current one;
            ' this runs on every call, including the ones after setup.
            If ThemeManager.CurrentTheme <> sTheme Then
                ThemeManager.CurrentTheme = sTheme
                System.Windows.Forms.Application.DoEvents()
            End If
        End Sub

    End Class
End Namespace
