' Code-behind for a ribbon that adapts its look to the running Excel version, restores recent
' projects from settings, and runs filter and outline commands only when their popups actually
' changed a setting. InitializeControl sets up state from My.Settings and the version number, and
' calls ThemeInjector for versions above 15.0 to override button brushes locally. Each filter and
' outline popup takes a snapshot when it opens and compares against it when it closes. The project
' comes from the DataContext, so it must be set before any popup is used.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports ActiproSoftware.Windows
Imports ActiproSoftware.Windows.Controls
Imports ActiproSoftware.Windows.Controls.Editors
Imports ActiproSoftware.Windows.Controls.Ribbon
Imports ActiproSoftware.Windows.Controls.Ribbon.Controls
Imports ActiproSoftware.Windows.DocumentManagement
Imports ActiproSoftware.Windows.Themes
Imports Btn = ActiproSoftware.Windows.Controls.Ribbon.Controls.Button
Imports Cmb = ActiproSoftware.Windows.Controls.Ribbon.Controls.ComboBox
Imports Grp = ActiproSoftware.Windows.Controls.Ribbon.Controls.Group
Imports Mnu = ActiproSoftware.Windows.Controls.Ribbon.Controls.Menu
Imports Excel = Microsoft.Office.Interop.Excel

Namespace Wpf

    Partial Friend Class RibbonControl
        Inherits Ribbon

        ''' <summary>
        ''' Copy of the project settings taken when the filter popup opens; it is Nothing at any
        ''' other time.
        ''' </summary>
        Private fltSettings As Settings
        ''' <summary>
        ''' Outline flags captured when the outline popup opens, then reset to None once it closes.
        ''' </summary>
        Private outMask As OutlineFlag

        ''' <summary>
        ''' Reads saved settings and the Excel version to set up the ribbon's layout, panel
        ''' visibility and arrange button.
        ''' </summary>
        Sub InitializeControl()
            ' If the saved recent-project data cannot be read, the list is emptied instead of
            ' being left partly loaded.
            Try
                _recentDocManager.Deserialize(My.Settings.RecentProjects)
            Catch ex As Exception
                _recentDocManager.Documents.Clear()
            End Try

            ' Below 15.0 the title bar area is hidden and the quick access toolbar sits above the
            ' ribbon. At 15.0 and above only the grpQAT alignment and margin change, and the theme
            ' brushes are injected only above 15.0.
            Select Case xl.VersionNumber
                Case < 15.0
                    IsTitleBarAreaVisible = False
                    QuickAccessToolBarLocation = QuickAccessToolBarLocation.Above
                Case = 15.0
                    grpQAT.VerticalAlignment = VerticalAlignment.Top
                    grpQAT.Margin = New Thickness(0, 2, 0, 0)
                Case > 15.0
                    grpQAT.VerticalAlignment = VerticalAlignment.Stretch
                    grpQAT.Margin = New Thickness(0, 2, 0, -2)
                    ThemeInjector()
            End Select

            ' Both filter pattern grids follow the same setting, so the pattern input and its
            ' result show or hide together.
            grdFilterPatternSelect.Visibility = If(My.Settings.EnableFilterPattern, Visibility.Visible, Visibility.Collapsed)
            grdFilterPatternResult.Visibility = If(My.Settings.EnableFilterPattern, Visibility.Visible, Visibility.Collapsed)

            ' Any stored style other than horizontal, including one that is not horizontal or
            ' vertical, falls back to vertical. The Tag holds the style that btnArrange applies.
            Select Case My.Settings.ArrangeStyle
                Case Excel.XlArrangeStyle.xlArrangeStyleHorizontal
                    btnArrange.Tag = Excel.XlArrangeStyle.xlArrangeStyleHorizontal
                    btnArrange.ImageSourceSmall = CType(Me.Resources.Item("drw_pane_horzTB"), ImageSource)
                Case Else
                    btnArrange.Tag = Excel.XlArrangeStyle.xlArrangeStyleVertical
                    btnArrange.ImageSourceSmall = CType(Me.Resources.Item("drw_pane_vertTB"), ImageSource)
            End Select

        End Sub

        ''' <summary>
        ''' This is a direct cast of the DataContext, so it returns Nothing when no Project is
        ''' bound.
        ''' </summary>
        Public ReadOnly Property project As Project
            Get
                Return CType(DataContext, Project)
            End Get
        End Property

        ''' <summary>
        ''' This compares the version string, not the number. For example, "15.0" gives True and
        ''' "16.0" gives False.
        ''' </summary>
        Public ReadOnly Property UppercaseTabs As Boolean
            Get
                Return xl IsNot Nothing AndAlso xl.Version = "15.0"
            End Get
        End Property

        ''' <summary>
        ''' Removes the DocumentReference passed as the command parameter from the recent list and
        ''' marks the command handled.
        ''' </summary>
        Private Sub OnDocumentRemove(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            Dim recentDocumentReference As DocumentReference = CType(e.Parameter, DocumentReference)

            _recentDocManager.Documents.Remove(recentDocumentReference)
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Only when UppercaseTabs is True, the selected tab is shown in SeaGreen and the tab it
        ''' replaced goes back to black. Either tab may be Nothing, for example on the first
        ''' selection.
        ''' </summary>
        Private Sub Me_SelectedTabChanged(sender As Object, e As TabPropertyChangedRoutedEventArgs) Handles Me.SelectedTabChanged
            If UppercaseTabs Then
                If e.NewValue IsNot Nothing Then e.NewValue.Foreground = Brushes.SeaGreen
                If e.OldValue IsNot Nothing Then e.OldValue.Foreground = Brushes.Black
            End If
        End Sub

        ''' <summary>
        ''' Each time the backstage becomes visible it opens on the Recent tab, whatever tab was
        ''' selected before.
        ''' </summary>
        Private Sub ribbonBackstage_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles ribbonBackstage.IsVisibleChanged
            If CBool(e.NewValue) Then
                ribbonBackstage.SelectedItem = backstageTabRecent
            End If
        End Sub

        ''' <summary>
        ''' The tip text is chosen when the tip opens, so it always names the action the toggle will
        ''' take now: expand when minimized, collapse otherwise.
        ''' </summary>
        Private Sub tabPanelItemToggle_ScreenTipOpening(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles tabPanelItemToggle.ScreenTipOpening
            If Me.IsMinimized Then
                tabPanelItemToggle.ScreenTipHeader = My.Resources.RibbonMenuToggleExpand
            Else
                tabPanelItemToggle.ScreenTipHeader = My.Resources.RibbonMenuToggleCollapse
            End If
        End Sub

        ''' <summary>
        ''' Takes a snapshot of the project settings so that Filter_PopupClosed can tell whether the
        ''' popup changed anything.
        ''' </summary>
        Private Sub Filter_PopupOpened(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles splitFilter.PopupOpened
            fltSettings = New Settings : fltSettings.CloneFrom(project.Settings)
        End Sub

        ''' <summary>
        ''' The Nothing check skips the comparison if no snapshot was taken. Clearing the snapshot
        ''' afterwards means a later close event without a new open does nothing.
        ''' </summary>
        Private Sub Filter_PopupClosed(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles splitFilter.PopupClosed
            If fltSettings IsNot Nothing Then
                ' perform starts False, and each line ORs in one changed field. The filter command
                ' runs once if any of Filters, FilterTolerance, FilterPattern or FilterEquivalents
                ' differs.
                Dim perform As Boolean
                perform = perform OrElse project.Settings.Filters <> fltSettings.Filters
                perform = perform OrElse project.Settings.FilterTolerance <> fltSettings.FilterTolerance
                perform = perform OrElse project.Settings.FilterPattern <> fltSettings.FilterPattern
                perform = perform OrElse project.Settings.FilterEquivalents <> fltSettings.FilterEquivalents

                If perform Then Commands.FilterExecute.Execute(Nothing, splitFilter)
                fltSettings = Nothing
            End If
        End Sub

        Private Sub Outline_PopupOpened(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles splitOutline.PopupOpened
            outMask = project.Settings.Outline
        End Sub

        Private Sub Outline_PopupClosed(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles splitOutline.PopupClosed
            ' The outline command runs only if the flags differ from the value captured when the
            ' popup opened.
            If project.Settings.Outline <> outMask Then Commands.OutlineExecute.Execute(Nothing, splitOutline)
            outMask = OutlineFlag.None
        End Sub

        ''' <summary>
        ''' Replaces the local resource dictionaries of grpQAT, grpPanel and mnuArrange. Keys set
        ''' there take precedence over theme resources for those elements.
        ''' </summary>
        Sub ThemeInjector()
            Dim bc As New BrushConverter
            Dim rd As ResourceDictionary
            Dim tx As SolidColorBrush

            ' Any exception in here is caught and discarded, so InitializeControl still finishes.
            Try
                Select Case ThemeManager.CurrentTheme
                    Case "ExcelColored"

                        rd = grpQAT.Resources
                        rd.BeginInit()
                        ' Clearing first matters because Add throws on a duplicate key, and it
                        ' also lets this method run more than once. BeginInit and EndInit group
                        ' the changes into one update.
                        rd.Clear()
                        ' The converted brush is frozen so that one instance can be shared across
                        ' several resource keys.
                        tx = CType(bc.ConvertFrom("#33ffffff"), SolidColorBrush) : tx.Freeze()
                        For Each rk As ResourceKey In {
                            AssetResourceKeys.ToolBarButtonBackgroundHoverBrushKey,
                            AssetResourceKeys.ToolBarButtonBackgroundPressedBrushKey,
                            AssetResourceKeys.ToolBarButtonBackgroundCheckedHoverBrushKey
                        }
                            rd.Add(rk, tx)
                        Next
                        tx = Brushes.Transparent
                        For Each rk As ResourceKey In {
                            AssetResourceKeys.ToolBarButtonBorderHoverBrushKey,
                            AssetResourceKeys.ToolBarButtonBorderPressedBrushKey
                        }
                            rd.Add(rk, tx)
                        Next
                        rd.EndInit()

                        rd = grpPanel.Resources
                        rd.BeginInit()
                        rd.Clear()

                        tx = CType(bc.ConvertFrom("#33ffffff"), SolidColorBrush) : tx.Freeze()
                        For Each rk As ResourceKey In {
                            AssetResourceKeys.ToolBarButtonBackgroundHoverBrushKey,
                            AssetResourceKeys.ToolBarButtonBackgroundOpenedBrushKey,
                            AssetResourceKeys.ToolBarButtonBackgroundPressedBrushKey
                        }
                            rd.Add(rk, tx)
                        Next

                        tx = CType(bc.ConvertFrom("#44ffffff"), SolidColorBrush) : tx.Freeze()
                        For Each rk As ResourceKey In {
                            AssetResourceKeys.ToolBarButtonBorderHoverBrushKey,
                            AssetResourceKeys.ToolBarButtonBorderOpenedBrushKey,
                            AssetResourceKeys.ToolBarButtonBorderPressedBrushKey
                        }
                            rd.Add(rk, tx)
                        Next

                        tx = CType(bc.ConvertFrom("#ffffff"), SolidColorBrush) : tx.Freeze()
                        For Each rk As ResourceKey In {
                            AssetResourceKeys.ToolBarButtonForegroundHoverBrushKey,
                            AssetResourceKeys.ToolBarDropDownGlyphBackgroundNormalBrushKey
                        }
                            rd.Add(rk, tx)
                        Next

                        rd.EndInit()

                        rd = mnuArrange.Resources
                        rd.BeginInit()
                        rd.Clear()

                        ' FindResource is called on the ribbon, not on mnuArrange, so the lookup
                        ' starts at the ribbon's resources and goes up from there. It copies those
                        ' brushes into the menu's own dictionary.
                        For Each rk As ResourceKey In {
                            AssetResourceKeys.ToolBarButtonBackgroundHoverBrushKey,
                            AssetResourceKeys.ToolBarButtonBackgroundCheckedNormalBrushKey,
                            AssetResourceKeys.ToolBarButtonBorderHoverBrushKey,
                            AssetResourceKeys.ToolBarButtonForegroundHoverBrushKey
                        }
                            tx = CType(FindResource(rk), SolidColorBrush)
                            rd.Add(rk, tx)
                        Next

                        rd.EndInit()

                    ' For any other theme, all three dictionaries are emptied so the elements fall
                    ' back to the theme's own brushes.
                    Case Else

                        grpPanel.Resources.Clear()
                        grpQAT.Resources.Clear()
                        mnuArrange.Resources.Clear()

                End Select

            Catch ex As Exception

            End Try
        End Sub

    End Class

End Namespace
