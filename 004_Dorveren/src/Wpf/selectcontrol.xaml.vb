' A WPF user control for choosing the two Excel workbooks of a Project, source and target, then
' the sheet pairs to compare, and activating the chosen sheets in each side's Excel window. The
' Project comes from the DataContext, and its MatcherSourcesChanged event refreshes the sheet
' combo boxes. Choosing workbooks validates Project.Files and then seeds pairs with AddMatched.
' Choosing a source sheet finds its target counterpart, and SelectSheet then activates the sheets.
' Two expanders, expWkb and expWks, are kept so that opening one closes the other.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Controls
Imports System.Windows.Input
Imports EXC = Microsoft.Office.Interop.Excel
Imports System.ComponentModel
Imports System.Threading

Namespace Wpf
Friend Class SelectControl
    Inherits UserControl

    ''' <summary>
    ''' Set only around the programmatic reselection in ComboWkb_SelectionChanged, so the nested
    ''' SelectionChanged it raises exits at the guard instead of repeating the workbook handling.
    ''' </summary>
    Private _IsSelectingSkip As Boolean

#Region "Initialize"

    Sub InitializeControl()

    End Sub

#End Region

#Region "Accessors"

    ''' <summary>
    ''' Returns Nothing when the DataContext is not a Project, which is why several handlers test it
    ''' before use.
    ''' </summary>
    Private ReadOnly Property Project() As Project
        Get

            Return TryCast(Me.DataContext, Project)

        End Get
    End Property

#End Region

#Region "Control Events"

#Region "IsEnabledChanged"

    Private Sub SelectControl_IsEnabledChanged(
        ByVal sender As Object,
        ByVal e As System.Windows.DependencyPropertyChangedEventArgs) _
            Handles Me.IsEnabledChanged

        ' Runs only when a loaded control becomes enabled; disabling it changes nothing.
        If Me.IsLoaded AndAlso CBool(e.NewValue) Then

            UI.DoEvents(False, "SelectControl_IsEnabledChanged")

            ' With no usable project, the workbook expander is opened so files can be chosen.
            ' Otherwise the sheet expander opens and focus goes to the pair list, or to cboWks0
            ' when there are no pairs.
            If Project Is Nothing OrElse Project.IsDisposed OrElse Not Project.Files.IsValid Then

                expWks.IsExpanded = False
                expWkb.IsExpanded = True

            Else

                expWkb.IsExpanded = False
                expWks.IsExpanded = True

                If datPairs.HasItems Then

                    ' Math.Max turns an unselected -1 into 0, which selects the first row; an
                    ' existing selection such as 3 stays 3.
                    datPairs.SelectedIndex = Math.Max(0, datPairs.SelectedIndex)
                    datPairs.ScrollIntoView(datPairs.SelectedItem)
                    datPairs.Focus()

                Else

                    cboWks0.Focus()

                End If

            End If

        End If

    End Sub

#End Region

#Region "DataContextChanged"

    Private Sub SelectControl_DataContextChanged(
        ByVal sender As Object,
        ByVal e As System.Windows.DependencyPropertyChangedEventArgs) _
            Handles Me.DataContextChanged

        ' Detaches the old project's handler so a replaced project no longer refreshes these
        ' lists. Any exception is ignored so the new project is still attached below.
        Try
            If Not e.OldValue Is Nothing AndAlso TypeOf (e.OldValue) Is Project Then
                RemoveHandler DirectCast(e.OldValue, Project).Pairs.MatcherSourcesChanged, AddressOf OnMatcherSourcesChanged
                UI.Monitor.IsEnabled = False
            End If
        Catch ex As Exception
        End Try

        Try
            If Not e.NewValue Is Nothing AndAlso TypeOf (e.NewValue) Is Project Then

                With DirectCast(e.NewValue, Project)

                    AddHandler .Pairs.MatcherSourcesChanged, AddressOf OnMatcherSourcesChanged
                    ' The monitor runs only once the control is loaded and Files.IsValidOR holds.
                    UI.Monitor.IsEnabled = IsLoaded AndAlso .Files.IsValidOR

                End With

            End If

        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region "Connected to cboWkb_*"

    Private Sub ComboWkb_DropDownOpened(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles cboWkb0.DropDownOpened, cboWkb1.DropDownOpened

        ' The list is rebuilt on every open. The scroll to the top is queued on the Dispatcher so
        ' it runs after the current open handling.
        WorkbookListManager.Refresh()

        Dim cbo As ComboBox = DirectCast(sender, ComboBox)
        Dim scroller As ScrollViewer = DirectCast(cbo.Template.FindName("DropDownScrollViewer", cbo), ScrollViewer)

        Me.Dispatcher.BeginInvoke(New Action(Sub() scroller.ScrollToTop()))

    End Sub

    Private Sub ComboWkb_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) _
            Handles cboWkb0.SelectionChanged, cboWkb1.SelectionChanged

        e.Handled = True

        ' Ignores changes made before loading, while disabled, while UI is not open, during the
        ' reselection guarded by _IsSelectingSkip, and events that only remove a selection. The
        ' monitor stays off unless IsValidOR holds further down.
        If Me.IsLoaded AndAlso Me.IsEnabled AndAlso UI.IsOpen AndAlso Not _IsSelectingSkip AndAlso e.AddedItems.Count <> 0 Then

            UI.Monitor.IsEnabled = False

            If Not Project Is Nothing AndAlso Not Project.IsDisposed Then

                ' cboWkb0 maps to the source side and any other sender to the target side.
                Dim side As SideID = If(sender Is cboWkb0, SideID.src, SideID.tgt)
                Dim fileSide As Files.FileSide = Project.Files(side)
                Dim cbo As ComboBox = DirectCast(sender, ComboBox)

                ' A pending errMessage on the side is consumed here. "OneDriveSwap" is cleared
                ' silently after the combo is pointed back at the list item for the side's
                ' workbook. Any other text is shown to the user, and both the message and the
                ' side's Name are cleared.
                If Not fileSide.errMessage Is Nothing Then

                    If fileSide.errMessage = "OneDriveSwap" Then

                        If Not fileSide.Workbook Is Nothing Then

                            Dim flagType As String = ""
                            Dim item As WorkbookListItem = WorkbookListManager.Find(fileSide.Name, fileSide.Workbook, flagType)

                            ' Reassigning only when the item differs avoids a needless selection
                            ' change.
                            If Not item Is Nothing AndAlso Not item Is cbo.SelectedItem Then
                                _IsSelectingSkip = True
                                cbo.SelectedItem = item
                                _IsSelectingSkip = False
                            End If

                        End If

                        fileSide.errMessage = Nothing

                    Else

                        UI.Msg(fileSide.errMessage, UI.Owner.Excel, MessageBoxImage.Hand, MessageBoxButton.OK, MessageBoxResult.OK, "Dorveren 11")
                        fileSide.errMessage = Nothing
                        fileSide.Name = Nothing

                    End If

                End If

                If Project.Files.IsValidOR Then

                    UI.Monitor.IsEnabled = True

                    ' When IsValid also holds, collapsing expWkb makes ExpWkb_Collapsed open
                    ' expWks. An empty pair list is then seeded by AddMatched.
                    If Project.Files.IsValid Then

                        UI.Focus()
                        expWkb.IsExpanded = False

                        If Project.Pairs.Count = 0 Then Project.Pairs.AddMatched()

                    End If

                End If

            End If

        End If

    End Sub

#End Region

#Region "Expanders"

    Private Sub ExpWkb_Expanded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) _
            Handles expWkb.Expanded

        ' Opening the workbook expander closes the sheet expander.
        If Me.IsLoaded Then expWks.IsExpanded = False
        e.Handled = True

    End Sub

    Private Sub ExpWkb_Collapsed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) _
            Handles expWkb.Collapsed

        ' Collapsing is undone while the files are not valid, so the workbook expander stays open
        ' until a valid choice exists. Otherwise the sheet expander takes its place.
        If Project Is Nothing OrElse Not Project.Files.IsValid Then
            expWkb.IsExpanded = True
        Else
            expWks.IsExpanded = True
        End If
        e.Handled = True

    End Sub

    Private Sub ExpWks_Collapsed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) _
            Handles expWks.Collapsed

        ' The OriginalSource test ignores Collapsed and Expanded events that bubble up from
        ' elements inside expWks.
        If Me.IsLoaded AndAlso e.OriginalSource Is sender Then expWkb.IsExpanded = True
        e.Handled = True

    End Sub

    Private Sub ExpWks_Expanded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) _
            Handles expWks.Expanded

        If Me.IsLoaded AndAlso e.OriginalSource Is sender Then expWkb.IsExpanded = False
        e.Handled = True

    End Sub

#End Region

#Region "Connected to cboWks_*"

    ''' <summary>
    ''' Selected indexes are captured before the views refresh. If either changed, or the source
    ''' side is unselected while there are no pairs, cboWks_Select picks a new candidate.
    ''' </summary>
    Private Sub OnMatcherSourcesChanged()
        '
        ' Issues when refreshing the Wks lists
        ' cboWks0 selectedIndex gets set to -1
        '

        Dim id0 As Integer = cboWks0.SelectedIndex
        Dim id1 As Integer = cboWks1.SelectedIndex

        DirectCast(cboWks0.ItemsSource, ListCollectionView).Refresh()
        DirectCast(cboWks1.ItemsSource, ListCollectionView).Refresh()

        If cboWks0.SelectedIndex <> id0 OrElse _
           cboWks1.SelectedIndex <> id1 OrElse _
           cboWks0.SelectedIndex = -1 AndAlso Project.Pairs.Count = 0 Then
            cboWks_Select()

        End If

    End Sub

    ''' <summary>
    ''' Selects the next source sheet that has a target sheet of the same name, where neither sheet
    ''' is excluded or paired. The search starts after the current source sheet and wraps around.
    ''' Example: candidate Index values 1,3,5,7 with index0=4 give SkipWhile 5,7 and TakeWhile 1,3,
    ''' reordered to 5,7,1,3, so 5 is chosen.
    ''' </summary>
    Sub cboWks_Select()

        Try

            ' index0 is -1 when there are no pairs or no source selection, which leaves the
            ' candidates in their original order.
            Dim index0 As Integer = If(Project.Pairs.Count <> 0 AndAlso cboWks0.SelectedIndex > -1, _
                                       DirectCast(cboWks0.SelectedItem, SheetSide).Index, -1)

            Dim idxs()() As SheetSide = _
                {cboWks0.Items.Cast(Of SheetSide).Where(Function(s As SheetSide) (Not (s.IsExcluded Or s.IsPaired))). _
                                      ToArray, _
                 cboWks1.Items.Cast(Of SheetSide).Where(Function(s As SheetSide) (Not (s.IsExcluded Or s.IsPaired))). _
                                      ToArray}

            ' Join yields source-side elements in source order, one for each target sheet with the
            ' same Name.
            Dim trgs() As SheetSide = _
                idxs(0).Join(idxs(1), Function(s As SheetSide) s.Name, Function(t As SheetSide) t.Name, Function(s As SheetSide, t As SheetSide) s).ToArray

            If trgs.Length <> 0 AndAlso index0 > -1 Then

                Dim trgs0 As SheetSide() = trgs.SkipWhile(Function(s) s.Index <= index0).ToArray
                Dim trgs1 As SheetSide() = trgs.TakeWhile(Function(s) s.Index <= index0).ToArray

                ' The reordering applies only when the two parts cover every candidate, which
                ' holds when candidates ascend by Index; otherwise the order is kept.
                If trgs.Length = trgs0.Length + trgs1.Length Then
                    trgs = trgs0.Concat(trgs1).ToArray
                End If

            End If

            If trgs.Length <> 0 Then
                cboWks0.SelectedIndex = Array.IndexOf(idxs(0), trgs.First)
            Else
                ' With no candidate, the source selection is cleared, which also clears cboWks1,
                ' and focus moves to the pair list when it has rows.
                cboWks0.SelectedIndex = -1
                If datPairs.HasItems Then datPairs.Focus()
            End If

        Catch ex As Exception
        End Try

    End Sub

#Region "cboWks_SelectionChanged"

    Private Sub cboWks_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) _
            Handles cboWks0.SelectionChanged, cboWks1.SelectionChanged

        e.Handled = True
        If Not IsEnabled Then Exit Sub

        Dim cbo As ComboBox = DirectCast(sender, ComboBox)
        Dim side As SideID = If(cbo Is cboWks0, SideID.src, SideID.tgt)
        Dim sht As SheetSide = DirectCast(cbo.SelectedItem, SheetSide)

        ' Clearing the source side also clears the target side; clearing the target alone leaves
        ' the source untouched.
        If cbo.SelectedIndex = -1 Then

            If side = 0 Then cboWks1.SelectedIndex = -1

        ElseIf sht.Index <> 0 Then

            ' Only a source-side choice drives the target combo. In IsMono mode the target is
            ' cleared. Otherwise the target sheet is looked up in the underlying list by the
            ' pairs' MatchProperty: name, index or code name.
            If side = 0 AndAlso cboWks1.HasItems Then

                If Project.Files.IsMono Then

                    cboWks1.SelectedIndex = -1

                Else

                    Dim aux As SheetSide = Nothing

                    If sht.Index > 0 Then

                        Dim sheets As List(Of SheetSide) = CType(DirectCast(cboWks1.ItemsSource, ListCollectionView).SourceCollection, List(Of SheetSide))

                        Select Case Project.Pairs.MatchProperty

                            Case MatchProperty.Name : aux = sheets.Find(Function(m As SheetSide) m.Name = sht.Name)
                            Case MatchProperty.Index : aux = sheets.Find(Function(m As SheetSide) m.Index = sht.Index)
                            Case MatchProperty.CodeName : aux = sheets.Find(Function(m As SheetSide) m.CodeName = sht.CodeName)

                        End Select

                    End If

                    ' A missing aux makes the comparison Nothing, which If treats as False, so the
                    ' target is cleared. Target sheets with Index 0 are never picked
                    ' automatically.
                    If aux?.Index > 0 Then
                        cboWks1.SelectedItem = aux
                    Else
                        cboWks1.SelectedIndex = -1
                    End If

                End If

            End If

            ' A sheet with Index 0 skips everything above, including this activation.
            SelectSheet(side, sht.Worksheet())

        End If

    End Sub

#End Region

#End Region

#Region "datPairs_"

    Private Sub datPairs_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) _
            Handles datPairs.GotFocus

        ' Clearing cboWks0 cascades through cboWks_SelectionChanged and clears cboWks1 as well.
        cboWks0.SelectedIndex = -1

        If Not UI.IsProcessing AndAlso _
           Not UI.Scroller.IsSelecting AndAlso _
           datPairs.HasItems Then

            ' Skipped while UI is processing or the scroller is selecting. Otherwise it selects
            ' the first row, or re-selects the active pair's first cells if either window shows a
            ' different sheet.
            If datPairs.SelectedIndex = -1 Then

                datPairs.SelectedIndex = 0

            Else

                With Project.ActivePair

                    If Not .Source.Worksheet Is Project.Window(SideID.src).ActiveSheet _
                        OrElse _
                       Not .Target.Worksheet Is Project.Window(SideID.tgt).ActiveSheet Then

                        .SelectCells(SideID.src, .Source.Range.FirstCell, .Target.Range.FirstCell, False, True)

                    End If

                End With

            End If

        End If

        e.Handled = True

    End Sub

    Private Sub datPairs_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) _
            Handles datPairs.SelectionChanged

        e.Handled = True

    End Sub

    Private Sub datPairs_SizeChanged( _
        ByVal sender As Object, _
        ByVal e As System.Windows.SizeChangedEventArgs) _
            Handles datPairs.SizeChanged

        ' Only a shrinking list height re-scrolls, so the selected row stays visible.
        If e.HeightChanged AndAlso Me.IsLoaded AndAlso e.NewSize.Height < e.PreviousSize.Height Then
            If Not datPairs.SelectedItem Is Nothing Then datPairs.ScrollIntoView(datPairs.SelectedItem)
        End If

        e.Handled = True

    End Sub

    Private Sub datPairs_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) _
        Handles datPairs.PreviewMouseDown

        With datPairs
            ' A click on an Image that has a Tag and a bound Pair removes that Pair. Handling the
            ' preview event keeps the click from reaching the row underneath.
            If .IsEnabled AndAlso TypeOf (e.OriginalSource) Is Image Then

                With DirectCast(e.OriginalSource, Image)

                    If Not .Tag Is Nothing AndAlso Not .DataContext Is Nothing Then

                        Project.Pairs.Remove(DirectCast(.DataContext, Pair))

                        e.Handled = True

                    End If

                End With

            End If

        End With

    End Sub

#End Region

#End Region

#Region "SelectSheet"

    ''' <summary>
    ''' Same check as in datPairs_GotFocus, reading both sides through Item(side).
    ''' </summary>
    Private Sub SelectPairSheets()

        If Project Is Nothing OrElse Project.ActivePair Is Nothing Then Exit Sub

        With Project.ActivePair

            If Not .Item(SideID.src).Worksheet Is Project.Window(SideID.src).ActiveSheet _
                OrElse _
               Not .Item(SideID.tgt).Worksheet Is Project.Window(SideID.tgt).ActiveSheet Then

                .SelectCells(SideID.src, .Item(SideID.src).Range.FirstCell, .Item(SideID.tgt).Range.FirstCell, False, True)

            End If

        End With

    End Sub

    Private Sub SelectSheet(
        ByVal id As SideID,
        ByVal wks As EXC.Worksheet)
        Dim win As EXC.Window

        ' Any COM failure moves on to the next statement, so focus still returns to the control at
        ' the end.
        On Error Resume Next

        win = Project.Window(id)

        If ExcelExtensions.IsNada(win) Then Exit Sub

        ' The window is activated first, so the sheet activation applies to that side's window.
        win.Activate()

        If ExcelExtensions.IsNada(wks) Then Exit Sub
        wks.Activate()

        If wks.Visible = EXC.XlSheetVisibility.xlSheetVisible Then

            ' The last pane is scrolled to the first row and column past any split. For example,
            ' SplitRow 2 gives ScrollRow 3. Its top-left visible cell is then selected. Hidden
            ' sheets skip this step.
            With win.Panes(win.Panes.Count)
                .Activate()
                .ScrollColumn = win.SplitColumn + 1
                .ScrollRow = win.SplitRow + 1
                .VisibleRange.Cells(1).Select()
            End With

        End If

        UI.Focus()
        Focus()

    End Sub

#End Region

#Region "Options"

#Region "Protection UI Members"

    Private Sub PasswordBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        Select Case e.Key

            ' Tab or Enter checks the typed password with VerifyProtection. The box is cleared on
            ' success; a failure beeps and keeps the text. Either way focus returns to the box.
            Case Key.Tab, Key.Enter
                ' Check if password is valid?
                If Project.Pairs.VerifyProtection(Nothing, pwBox.Password) Then
                    pwBox.Password = Nothing
                Else
                    Beep()
                End If

                If ExcelExtensions.IsSDI(My.Globals.xl) Then UI.Focus()
                pwBox.Focus() : e.Handled = True
            Case Key.Escape
                ' Escape discards the typed password.
                pwBox.Password = Nothing : pwBox.Focus() : e.Handled = True
        End Select
    End Sub

    Private Sub gridProt_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) _
        Handles grdProtect.GotFocus
        ' Focus landing on the protection grid is passed on to the password box.
        pwBox.Focus()
        e.Handled = True
    End Sub

    Private Sub expanderProt_IsVisibleChanged(
        ByVal sender As Object,
        ByVal e As System.Windows.DependencyPropertyChangedEventArgs) _
            Handles expProtect.IsVisibleChanged
        ' A visible protection expander collapses the options expander and raises the control's
        ' minimum height. Hiding it reverses both changes.
        expOptions.IsExpanded = Not CBool(e.NewValue)
        expProtect.IsExpanded = CBool(e.NewValue)
        If CBool(e.NewValue) Then
            MinHeight = 576
        Else
            MinHeight = 478
        End If
    End Sub

#End Region

#End Region

End Class
End Namespace
