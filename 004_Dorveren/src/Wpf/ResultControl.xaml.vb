' Shows two linked grids for a comparison project: dgCounts, with one row per pair and one column
' per result type, and dgDetail, which lists the results of the chosen pair and type. The two
' grids are kept in step with the selection in the Excel windows. Picking a count cell sets the
' active view's type, re-lays out the detail grid and selects a detail row. A detail row's result
' then selects itself through DoSelect. Scroller events run the other way, with IsUserSelection
' raised so the grids' own selection handlers ignore the changes made for them. The Insert, Delete
' and Update commands turn HitTest off, call the active view's DoUpdate and restore the detail
' selection through DetailsSelect.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Office.Interop

Namespace Wpf
Friend Class ResultControl

    ''' <summary>
    ''' Each array position equals a dgCounts column DisplayIndex, so Array.IndexOf turns a type
    ''' into its column and indexing turns a column back into its type. Callers clamp with
    ''' Math.Max(1, ...), so MissingWks (position 0) and a type not in the array (-1) both land on
    ''' column 1, MissingCol.
    ''' </summary>
    Private ReadOnly TypeDisplayIndices() As ResultType =
        {ResultType.MissingWks, ResultType.MissingCol, ResultType.DuplicateRec, ResultType.DuplicateKey,
        ResultType.MissingRow, ResultType.DifferentContent, ResultType.DifferentValue, ResultType.DifferentFormat,
        ResultType.DifferentComment, ResultType.DifferentName}

    ''' <summary>
    ''' Raised while this control moves selection itself in answer to Excel or progress events, so
    ''' that dgCounts_SelectedCellsChanged and dgDetail_CurrentCellChanged return early instead of
    ''' feeding the change back.
    ''' </summary>
    Private IsUserSelection As Boolean

    ''' <summary>
    ''' Nothing whenever DataContext is not a Project, and most handlers check for that before going
    ''' on.
    ''' </summary>
    Private ReadOnly Property Project As Project
        Get
            Return TryCast(DataContext, Project)
        End Get
    End Property

    ''' <summary>
    ''' The Scroller events are hooked only if UI.Scroller exists when the control is built.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        If UI.Scroller IsNot Nothing Then
            AddHandler UI.Scroller.UserSelectionChanged, AddressOf OnUserSelectionChanged
            AddHandler UI.Scroller.UserSheetChanged, AddressOf OnUserSheetChanged
        End If
        ' DataGridColumn is not in the visual tree and so does not inherit DataContext. The owner
        ' registration plus the DataGrid metadata override with a callback push the grid's
        ' DataContext onto its columns. Both calls change process-wide property metadata and throw
        ' if repeated for the same type, so the empty Catch lets later instances be built.
        Try
            FrameworkElement.DataContextProperty.AddOwner(GetType(DataGridColumn))
            FrameworkElement.DataContextProperty.OverrideMetadata(GetType(DataGrid), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.Inherits,
                                                                        New PropertyChangedCallback(AddressOf DataGridColumn_DataContextChanged)))
        Catch ex As Exception
        End Try
        grProgress.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Restores both checkboxes from settings and shares dgDetail through DetailGrid.ParentGrid. It
    ''' also sets column 0's visibility from the sort combo's position, which covers the state
    ''' before any selection event from cboSortDetails has fired.
    ''' </summary>
    Public Sub InitializeControl()
        chkEmptyCells.IsChecked = My.Settings.UpdateEmptyCells
        chkEntireRange.IsChecked = My.Settings.UpdateEntireRange
        Wpf.DetailGrid.ParentGrid = dgDetail
        If cboSortDetails.SelectedIndex <= 1 Then
            If dgDetail.Columns(0).Visibility <> Visibility.Collapsed Then dgDetail.Columns(0).Visibility = Visibility.Collapsed
        Else
            If dgDetail.Columns(0).Visibility <> Visibility.Visible Then dgDetail.Columns(0).Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' The getter reports only dgCounts, but the setter switches dgCounts and grDetail together.
    ''' The command handlers use it to block clicks while DoUpdate runs.
    ''' </summary>
    Public Property HitTest As Boolean
        Get
            Return (dgCounts.IsHitTestVisible)
        End Get
        Set(value As Boolean)
            If dgCounts.IsHitTestVisible <> value Then
                dgCounts.IsHitTestVisible = value
                grDetail.IsHitTestVisible = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies the new DataContext to each column present at the time of the change.
    ''' </summary>
    Private Shared Sub DataGridColumn_DataContextChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim DataGrid As DataGrid = TryCast(d, DataGrid)

        If DataGrid IsNot Nothing Then
            For Each Column As DataGridColumn In DataGrid.Columns
                Column.SetValue(FrameworkElement.DataContextProperty, e.NewValue)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs when the user switches sheet in Excel. It activates the pair if it is not already
    ''' active, moves the counts cell to it, clears Project.IsSelected and gives focus back to that
    ''' side's window.
    ''' </summary>
    Private Sub OnUserSheetChanged(ByVal side As SideID, ByVal pair As Pair)
        If Project Is Nothing OrElse Project.IsDisposed Then Exit Sub
        IsUserSelection = True
        If pair IsNot Project.ActivePair Then pair.Activate()
        SelectActiveResult()
        Project.IsSelected = False
        If Project.Window(side) IsNot Nothing Then Project.Window(side).Activate()
        IsUserSelection = False
    End Sub

    ''' <summary>
    ''' Runs when the user selects a result's cells in one Excel window. It brings both grids to
    ''' that result and selects the matching range in the other window. The window active on entry
    ''' is restored at the end.
    ''' </summary>
    Private Sub OnUserSelectionChanged(ByVal side As SideID, ByVal rslt As IResult)
        If Project Is Nothing OrElse Project.IsDisposed Then Exit Sub
        Dim pv As ResultsView = Project.ActiveView
        If pv Is Nothing OrElse rslt Is Nothing Then Exit Sub

        IsUserSelection = True
        Dim win As Excel.Window = My.Globals.xl.ActiveWindow
        UI.HideOverlay(SideID.none)

        ' The result belongs to another type, so the counts cell moves along the current row to
        ' that type's column before the view type changes. For example, DifferentValue sits at
        ' position 6 of TypeDisplayIndices, so column 6 becomes current.
        If pv.Type <> rslt.Type Then
            Dim n As Integer = Array.IndexOf(TypeDisplayIndices, rslt.Type)
            With Me.dgCounts
                Dim current As Object = .CurrentItem
                .ScrollIntoView(.Items(0))
                .UnselectAllCells()
                .CurrentCell = New DataGridCellInfo(current, .ColumnFromDisplayIndex(Math.Max(1, n)))
                .SelectedCells.Add(.CurrentCell)
                .ScrollIntoView(current)
            End With
            pv.Type = rslt.Type
        End If

        Try
            ' With grouping on, a result inside a collapsed group is not in Items. Its group is
            ' expanded by source row or by column, and then Items is checked again. If the result
            ' is still missing, no detail row is selected.
            With dgDetail    ' Auto expand the group (if grouping is active)
                If Not .Items.Contains(rslt) Then
                    Select Case pv.Grouping
                        Case ResultsViewGrouping.GroupByRow : pv.Expand(rslt.Refs.Row(SideID.src, False))
                        Case ResultsViewGrouping.GroupByCol : pv.Expand(rslt.Refs.Col(SideID.src))
                    End Select
                End If
                If .Items.Contains(rslt) Then
                    .ScrollIntoView(.Items(0))
                    .UnselectAll()
                    .CurrentItem = rslt
                    .SelectedItem = .CurrentItem
                    .ScrollIntoView(.CurrentItem)
                End If
            End With
        Catch ex As Exception
            ' A failure here skips the range selection on the other side and goes straight to the
            ' cleanup.
            GoTo Finish
        End Try

        Try     ' Select appropriate range on other side
            ' The expression 1 - side turns src into tgt and back, so it relies on those two
            ' SideID values being 0 and 1. ScreenUpdating is turned on so the new selection is
            ' drawn.
            Project.IsSelected = False
            If Not My.Globals.xl.ScreenUpdating Then My.Globals.xl.ScreenUpdating = True
            Dim rng As Excel.Range = rslt.Refs.Ranges(1 - side, True, True)
            If rng Is Nothing Then Exit Try
            Project.Window(1 - side).Activate()
            rng.Select()
            ExcelExtensions.FormulaBarUpdate(My.Globals.xl)
        Catch ex As Exception
        End Try

' DoEvents runs while IsUserSelection is still True, so grid events queued by the steps above are
' ignored. Only then is the flag cleared and the starting window reactivated if another one took
' focus.
Finish:
        UI.DoEvents(False, NameOf(OnUserSelectionChanged))
        If My.Globals.xl.ActiveWindow.Caption <> win.Caption Then win.Activate()
        IsUserSelection = False
    End Sub

#Region "Navigate Command"

    ''' <summary>
    ''' Next and Prev move the detail selection by one row through DetailsSelect(1) and
    ''' DetailsSelect(-1).
    ''' </summary>
    Public Sub OnNavigate(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Select Case e.Parameter
            Case "Next" : DetailsSelect(1)
            Case "Prev" : DetailsSelect(-1)
        End Select
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Next is disabled on the last row. Prev is disabled on the first row and when nothing is
    ''' selected (SelectedIndex -1). With no items, CanExecute keeps its default False.
    ''' </summary>
    Public Sub CanNavigate(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If dgDetail?.HasItems Then
            Select Case e.Parameter
                Case "Next" : e.CanExecute = (dgDetail.SelectedIndex < dgDetail.Items.Count - 1)
                Case "Prev" : e.CanExecute = (dgDetail.SelectedIndex > 0)
            End Select
        End If
        e.Handled = True
    End Sub

#End Region

#Region "Insert Command"

    ''' <summary>
    ''' The All variants pass Nothing to DoUpdate and then reset to the first row with
    ''' DetailsSelect(-9). The Item variants copy the current item and the selection before
    ''' DoUpdate, because the update can change the listed items. DetailsSelect(0, ...) then puts
    ''' the same selection back.
    ''' </summary>
    Public Sub OnInsert(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        HitTest = False
        Select Case e.Parameter
            Case "Src.All"
                Project.ActiveView.DoUpdate(SideID.src, SideID.tgt, Nothing)
                DetailsSelect(-9)
            Case "Tgt.All"
                Project.ActiveView.DoUpdate(SideID.tgt, SideID.src, Nothing)
                DetailsSelect(-9)
            Case "Src.Item"
                Dim current As Object = dgDetail.CurrentItem
                Dim selected(dgDetail.SelectedItems.Count - 1) As Object
                dgDetail.SelectedItems.CopyTo(selected, 0)
                Project.ActiveView.DoUpdate(SideID.src, SideID.tgt, dgDetail.SelectedItems)
                DetailsSelect(0, current, selected)
            Case "Tgt.Item"
                Dim current As Object = dgDetail.CurrentItem
                Dim selected(dgDetail.SelectedItems.Count - 1) As Object
                dgDetail.SelectedItems.CopyTo(selected, 0)
                Project.ActiveView.DoUpdate(SideID.tgt, SideID.src, dgDetail.SelectedItems)
                DetailsSelect(0, current, selected)
        End Select
        HitTest = True
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Insert from source writes into the target, so Src.* is refused when the target is protected
    ''' and Tgt.* when the source is protected. Duplicate views never allow it. Otherwise at least
    ''' one ResultMiss on that side, among all items or the selected ones, must not yet be updated.
    ''' </summary>
    Public Sub CanInsert(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If dgDetail?.HasItems Then
            With Project.ActivePair
                Select Case e.Parameter
                    Case "Src.All", "Src.Item" : If .Target.ProtectionStatus = ProtectionStatus.IsProtected Then e.CanExecute = False : e.Handled = True : Exit Sub
                    Case "Tgt.All", "Tgt.Item" : If .Source.ProtectionStatus = ProtectionStatus.IsProtected Then e.CanExecute = False : e.Handled = True : Exit Sub
                End Select
            End With
            With Project.ActiveView
                If .Type = ResultType.DuplicateKey OrElse .Type = ResultType.DuplicateRec Then e.CanExecute = False : Exit Sub
            End With
            Select Case e.Parameter
                Case "Src.All" : e.CanExecute = dgDetail.Items.OfType(Of ResultMiss).Count(Function(rslt) rslt.ID = SideID.src AndAlso Not rslt.Status.IsUpdated(SideID.none)) > 0
                Case "Tgt.All" : e.CanExecute = dgDetail.Items.OfType(Of ResultMiss).Count(Function(rslt) rslt.ID = SideID.tgt AndAlso Not rslt.Status.IsUpdated(SideID.none)) > 0
                Case "Src.Item" : e.CanExecute = dgDetail.SelectedItems.OfType(Of ResultMiss).Count(Function(rslt) rslt.ID = SideID.src AndAlso Not rslt.Status.IsUpdated(SideID.none)) > 0
                Case "Tgt.Item" : e.CanExecute = dgDetail.SelectedItems.OfType(Of ResultMiss).Count(Function(rslt) rslt.ID = SideID.tgt AndAlso Not rslt.Status.IsUpdated(SideID.none)) > 0
            End Select
        End If
        e.Handled = True
    End Sub

#End Region

#Region "Delete Command"

    ''' <summary>
    ''' Same pattern as OnInsert, but both side arguments name the same side, so DoUpdate acts
    ''' within one sheet.
    ''' </summary>
    Public Sub OnDelete(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        HitTest = False
        Select Case e.Parameter
            Case "Src.All"
                Project.ActiveView.DoUpdate(SideID.src, SideID.src, Nothing)
                DetailsSelect(-9)
            Case "Tgt.All"
                Project.ActiveView.DoUpdate(SideID.tgt, SideID.tgt, Nothing)
                DetailsSelect(-9)
            Case "Src.Item"
                Dim current As Object = dgDetail.CurrentItem
                Dim selected(dgDetail.SelectedItems.Count - 1) As Object
                dgDetail.SelectedItems.CopyTo(selected, 0)
                Project.ActiveView.DoUpdate(SideID.src, SideID.src, dgDetail.SelectedItems)
                DetailsSelect(0, current, selected)
            Case "Tgt.Item"
                Dim current As Object = dgDetail.CurrentItem
                Dim selected(dgDetail.SelectedItems.Count - 1) As Object
                dgDetail.SelectedItems.CopyTo(selected, 0)
                Project.ActiveView.DoUpdate(SideID.tgt, SideID.tgt, dgDetail.SelectedItems)
                DetailsSelect(0, current, selected)
        End Select
        HitTest = True
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Unlike CanInsert, the protection check is on the side named by the parameter itself, because
    ''' that is the sheet being changed.
    ''' </summary>
    Public Sub CanDelete(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If dgDetail?.HasItems Then
            With Project.ActivePair
                Select Case e.Parameter
                    Case "Src.All", "Src.Item" : If .Source.ProtectionStatus = ProtectionStatus.IsProtected Then e.CanExecute = False : e.Handled = True : Exit Sub
                    Case "Tgt.All", "Tgt.Item" : If .Target.ProtectionStatus = ProtectionStatus.IsProtected Then e.CanExecute = False : e.Handled = True : Exit Sub
                End Select
            End With
            Select Case e.Parameter
                Case "Src.All" : e.CanExecute = dgDetail.Items.OfType(Of ResultMiss).Count(Function(rslt) rslt.ID = SideID.src AndAlso Not rslt.Status.IsUpdated(SideID.none)) > 0
                Case "Tgt.All" : e.CanExecute = dgDetail.Items.OfType(Of ResultMiss).Count(Function(rslt) rslt.ID = SideID.tgt AndAlso Not rslt.Status.IsUpdated(SideID.none)) > 0
                Case "Src.Item" : e.CanExecute = dgDetail.SelectedItems.OfType(Of ResultMiss).Count(Function(rslt) rslt.ID = SideID.src AndAlso Not rslt.Status.IsUpdated(SideID.none)) > 0
                Case "Tgt.Item" : e.CanExecute = dgDetail.SelectedItems.OfType(Of ResultMiss).Count(Function(rslt) rslt.ID = SideID.tgt AndAlso Not rslt.Status.IsUpdated(SideID.none)) > 0
            End Select
        End If
        e.Handled = True
    End Sub

#End Region

#Region "Update Command"

    ''' <summary>
    ''' Uses the two-argument DoUpdate, and Src.* passes tgt. The Item variants call
    ''' DetailsSelect(1, ...), so the selection moves past the last updated item, ready for the next
    ''' one.
    ''' </summary>
    Public Sub OnUpdate(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        HitTest = False
        Select Case e.Parameter
            Case "Src.All"
                Project.ActiveView.DoUpdate(SideID.tgt)
                DetailsSelect(-9)
            Case "Tgt.All"
                Project.ActiveView.DoUpdate(SideID.src)
                DetailsSelect(-9)
            Case "Src.Item"
                Dim current As Object = dgDetail.CurrentItem
                Dim selected(dgDetail.SelectedItems.Count - 1) As Object
                dgDetail.SelectedItems.CopyTo(selected, 0)
                Project.ActiveView.DoUpdate(SideID.tgt, dgDetail.SelectedItems)
                DetailsSelect(1, current, selected)
            Case "Tgt.Item"
                Dim current As Object = dgDetail.CurrentItem
                Dim selected(dgDetail.SelectedItems.Count - 1) As Object
                dgDetail.SelectedItems.CopyTo(selected, 0)
                Project.ActiveView.DoUpdate(SideID.src, dgDetail.SelectedItems)
                DetailsSelect(1, current, selected)
        End Select
        HitTest = True
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Leaves the decision to the active view's CanUpdate: Nothing stands for every item, otherwise
    ''' the selected rows are passed.
    ''' </summary>
    Public Sub CanUpdate(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        If dgDetail?.HasItems Then
            Select Case e.Parameter
                Case "Src.All", "Tgt.All" : e.CanExecute = Project.ActiveView.CanUpdate(Nothing)
                Case "Src.Item", "Tgt.Item" : e.CanExecute = Project.ActiveView.CanUpdate(dgDetail.SelectedItems)
            End Select
        End If
        e.Handled = True
    End Sub

#End Region

    ''' <summary>
    ''' Each click saves the new checkbox state at once, so InitializeControl restores it next time.
    ''' </summary>
    Private Sub chkEmptyCells_Click(sender As Object, e As ActiproSoftware.Windows.Controls.Ribbon.Controls.ExecuteRoutedEventArgs) Handles chkEmptyCells.Click
        My.Settings.UpdateEmptyCells = chkEmptyCells.IsChecked
        e.Handled = True
    End Sub

    Private Sub chkEntireRange_Click(sender As Object, e As ActiproSoftware.Windows.Controls.Ribbon.Controls.ExecuteRoutedEventArgs) Handles chkEntireRange.Click
        My.Settings.UpdateEntireRange = chkEntireRange.IsChecked
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Tab is swallowed in both grids so it does not move the current cell.
    ''' </summary>
    Private Sub dgPreviewKeyDown(sender As Object, e As KeyEventArgs) Handles dgCounts.PreviewKeyDown, dgDetail.PreviewKeyDown
        If e.Key = Key.Tab Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Only vertical scrolling re-lays out a grid, because UpdateLayoutGridDetail measures the rows
    ''' in view. Nothing happens while UI.IsProcessing is set.
    ''' </summary>
    Private Sub dg_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
        If UI.IsProcessing Then Exit Sub
        If e.VerticalChange = 0 Then Exit Sub

        If sender Is dgCounts Then
            UpdateLayoutGridCounts()
        Else
            UpdateLayoutGridDetail()
        End If
    End Sub

    ''' <summary>
    ''' On Error Resume Next means a failing statement is skipped and the next one runs. A different
    ''' pair is activated with PreventArrange raised around the call.
    ''' </summary>
    Private Sub dgCounts_SelectedCellsChanged(sender As Object, e As SelectedCellsChangedEventArgs) Handles dgCounts.SelectedCellsChanged
        If IsUserSelection Then Exit Sub
        If e.AddedCells.Count > 0 Then
            On Error Resume Next
            Dim info As DataGridCellInfo = e.AddedCells(0)
            Dim pair As Pair = DirectCast(info.Item, Pair)
            If pair IsNot Project.ActivePair Then
                Project.PreventArrange = True
                pair.Activate()
                Project.PreventArrange = False
            End If
            ' A click on the name column (display index 0) is sent on to the pair's first result
            ' type, or DifferentContent when FirstType is 0. DifferentContent is position 5, so
            ' column 5 is chosen. Adding that cell raises this event again for a type column,
            ' which takes the Else branch.
            If info.Column.DisplayIndex = 0 Then
                With dgCounts
                    Dim n As Integer = Math.Max(1, Array.IndexOf(TypeDisplayIndices, If(pair.Results.Counts.FirstType = 0, ResultType.DifferentContent, pair.Results.Counts.FirstType)))
                    .CurrentCell = New DataGridCellInfo(.CurrentItem, .ColumnFromDisplayIndex(n))
                    .UnselectAllCells()
                    .SelectedCells.Add(.CurrentCell)
                End With
            Else
                DetailsSetType()
                UpdateLayoutGridDetail()
                DetailsSelectAndScroll()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A group row has no single result, so the group's first result is selected in Excel instead.
    ''' </summary>
    Private Sub dgDetail_CurrentCellChanged(sender As Object, e As EventArgs) Handles dgDetail.CurrentCellChanged
        If IsUserSelection Then Exit Sub
        Dim rGrp As ResultGroup
        Dim rslt As IResult
        If dgDetail.CurrentItem Is Nothing Then Exit Sub
        If TypeOf (dgDetail.CurrentItem) Is ResultGroup Then
            rGrp = DirectCast(dgDetail.CurrentItem, ResultGroup)
            rslt = rGrp.FirstResultInGroup()
        Else
            rslt = DirectCast(dgDetail.CurrentItem, IResult)
        End If
        If rslt IsNot Nothing Then rslt.DoSelect()
    End Sub

    ''' <summary>
    ''' Column 0 is hidden for SortByRow and SortByCol and shown for every other choice.
    ''' </summary>
    Private Sub cboSortDetails_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboSortDetails.SelectionChanged
        e.Handled = True
        Select Case e.AddedItems(0)
            Case ResultsViewGrouping.SortByRow, ResultsViewGrouping.SortByCol
                If dgDetail.Columns(0).Visibility = Visibility.Visible Then dgDetail.Columns(0).Visibility = Visibility.Collapsed
            Case Else
                If dgDetail.Columns(0).Visibility = Visibility.Collapsed Then dgDetail.Columns(0).Visibility = Visibility.Visible
        End Select
    End Sub

    ''' <summary>
    ''' Inline shows details through the row details template and Popup through the row style.
    ''' Exactly one of the two is set, and any open diff tools popup is closed.
    ''' </summary>
    Private Sub elbDetailDisplay_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles elbDetailDisplay.SelectionChanged
        e.Handled = True
        If e.AddedItems.Count <> 1 Then Exit Sub
        Select Case e.AddedItems(0)
            Case ResultsViewDetails.Inline
                dgDetail.RowDetailsTemplateSelector = dgDetail.FindResource("rowDetailSelector")
                dgDetail.RowStyleSelector = Nothing
            Case ResultsViewDetails.Popup
                dgDetail.RowDetailsTemplateSelector = Nothing
                dgDetail.RowStyleSelector = dgDetail.FindResource("rowStyleSelector")
        End Select
        popDiffTools.IsPopupOpen = False
    End Sub

    ''' <summary>
    ''' Marks SelectionChanged as handled, since it is a bubbling routed event and would otherwise
    ''' reach selectors further up.
    ''' </summary>
    Private Sub misc_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgCounts.SelectionChanged, elbUpdateOptions.SelectionChanged, dgDetail.SelectionChanged
        e.Handled = True
    End Sub

    ''' <summary>
    ''' A new project always recomputes the split, even if the rows were already sized.
    ''' </summary>
    Private Sub Me_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        SetRowHeights(True)
    End Sub

    Private Sub Me_IsEnabledChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsEnabledChanged
        Select Case e.NewValue
            ' On enabling, the split is recomputed unless already set and dgCounts gets focus. If
            ' the selected cell's pair is not the active pair, it is resynchronised. An empty
            ' selection gives a default cell whose Item is Nothing, which also triggers the
            ' resync.
            Case True : Try : SetRowHeights()
                    dgCounts.Focus()
                    If Project IsNot Nothing AndAlso Project.ActivePair IsNot dgCounts.SelectedCells.FirstOrDefault.Item Then SelectActiveResult()
                Catch ex As Exception
                End Try
            Case False
        End Select
    End Sub

    ''' <summary>
    ''' Selects the active pair's row at the column of its first result type, clamped to at least
    ''' column 1. It sets the view type only when called from a user event, because otherwise the
    ''' selection handler does that.
    ''' </summary>
    Friend Sub SelectActiveResult()
        If Project Is Nothing OrElse Project.ActivePair Is Nothing Then Exit Sub
        Try
            With dgCounts
                Dim n As Integer = Math.Max(1, Array.IndexOf(TypeDisplayIndices, Project.ActivePair.Results.Counts.FirstType))
                .CurrentCell = New DataGridCellInfo(Project.ActivePair, .ColumnFromDisplayIndex(n))
                .UnselectAllCells()
                .SelectedCells.Add(.CurrentCell)
                If IsUserSelection Then DetailsSetType()
                If .CurrentItem IsNot Nothing Then .ScrollIntoView(.CurrentItem)
                .Focus()
            End With
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Gets the view type from the current counts column, and falls back to MissingCol when there
    ''' is no current column or its index is out of range. When the type is unchanged,
    ''' PropertyChanged is still raised so the detail view refreshes.
    ''' </summary>
    Private Sub DetailsSetType()
        Dim rt As ResultType
        Try
            rt = If(dgCounts.CurrentColumn IsNot Nothing, TypeDisplayIndices(dgCounts.CurrentColumn.DisplayIndex), ResultType.MissingCol)
        Catch ex As Exception
            rt = ResultType.MissingCol
        End Try
        If Project.ActiveView.Type <> rt Then
            Project.ActiveView.Type = rt
        Else
            Project.ActiveView.OnPropertyChanged(NameOf(ResultsView.Type))
        End If
    End Sub

    ''' <summary>
    ''' With detail items, the row at the current index is reselected. With none, the first cell of
    ''' each side's range is selected, after activating the first pair if none is active. A project
    ''' without pairs does nothing.
    ''' </summary>
    Friend Sub DetailsSelectAndScroll()
        With Me.dgDetail
            If .HasItems Then
                DetailsSelect(0)
            Else
                UI.HideOverlay(SideID.none)
                If Project.ActivePair Is Nothing Then
                    If Project.Pairs.Count = 0 Then Exit Sub
                    Project.Pairs.First.Activate()
                End If
                Dim activePair As Pair = Project.ActivePair
                Dim first(1) As Excel.Range
                For n As Integer = 0 To 1
                    If activePair(n).Range IsNot Nothing Then first(n) = activePair(n).Range.FirstCell()
                Next
                activePair.SelectCells(SideID.src, first(0), first(1), False, True)
            End If
        End With
    End Sub

    ''' <summary>
    ''' n chooses the target: 0 keeps the index, 1 moves to the next row, -1 to the previous one,
    ''' and any other value goes to the first row. When current and selected are passed after an
    ''' update, the old selection is rebuilt from them instead.
    ''' </summary>
    Friend Sub DetailsSelect(n As Integer, Optional current As Object = Nothing, Optional selected As IList = Nothing)
        Try
            With Me.dgDetail
                If .HasItems Then
                    Dim i As Integer = Math.Max(0, .SelectedIndex)
                    ' Selection is cleared first so the rebuilt selection does not mix with the
                    ' old one.
                    .SelectedIndex = -1
                    .CurrentItem = Nothing
                    If current IsNot Nothing AndAlso selected IsNot Nothing Then
                        ' An update can replace a group object, so a group that is no longer
                        ' listed is matched to the listed group with the same Grp number.
                        If Not .Items.Contains(current) AndAlso TypeOf (current) Is ResultGroup Then
                            ' Try looking for the result in case the group is expanded
                            Dim n_ As Integer = DirectCast(current, ResultGroup).Grp
                            For Each rslt As Object In .Items
                                If TypeOf (rslt) Is ResultGroup Then
                                    If DirectCast(rslt, ResultGroup).Grp = n_ Then
                                        current = rslt
                                        i = .Items.IndexOf(rslt)
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                        If n = 0 Then
                            ' Each previous item is re-added on its own, and failures are ignored
                            ' so that one vanished item does not stop the rest. If none survive,
                            ' the current item alone is selected.
                            For Each item As Object In selected
                                Try
                                    .SelectedItems.Add(item)
                                Catch ex As Exception
                                End Try
                            Next
                            Try : If .SelectedItems.Count = 0 Then .SelectedItems.Add(current)
                                .CurrentItem = current
                            Catch ex As Exception
                            End Try
                            GoTo ScrollCurrent
                        Else
                            ' i becomes the index of the last item in selected that is still
                            ' listed. For example, if items 3 and 4 survive, i = 4 and selection
                            ' moves to 5, clamped to Count - 1.
                            For Each item As Object In selected
                                If .Items.Contains(item) Then i = .Items.IndexOf(item)
                            Next
                        End If
                        Try : .SelectedIndex = Math.Min(.Items.Count - 1, i + 1)
                        Catch
                        End Try
                        Try : .CurrentItem = .SelectedItem
                        Catch
                        End Try
                        GoTo ScrollCurrent
                    End If
                    Try
                        Select Case n
                            Case 0 : .SelectedIndex = i                             ' A group item may have been selected so preserve the index without incrementing
                            Case 1 : .SelectedIndex = Math.Min(.Items.Count - 1, i + 1)
                            Case -1 : .SelectedIndex = Math.Max(0, i - 1)
                            Case Else : .SelectedIndex = 0   ' Special case to adjust for overlay changes on screen
                        End Select
                    Catch ex As Exception
                    End Try
                    Try
                        .CurrentItem = .SelectedItem
                    Catch ex As Exception
                    End Try
ScrollCurrent:
                    If .CurrentItem IsNot Nothing Then .ScrollIntoView(.CurrentItem)
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Setting the star column to zero, laying out, then back to 1* makes it refit the grid's
    ''' current width.
    ''' </summary>
    Public Sub UpdateLayoutGridCounts()
        If UI.IsProcessing Then Exit Sub
        If dgCounts.HasItems Then
            dgCounts.Columns(0).Width = New DataGridLength(0)
            dgCounts.UpdateLayout()
            dgCounts.Columns(0).Width = New DataGridLength(1, DataGridLengthUnitType.Star)
            dgCounts.UpdateLayout()
        End If
    End Sub

    ''' <summary>
    ''' Sizes dgDetail's columns from the address widths of the first and last rows in view. It
    ''' treats VerticalOffset and ViewportHeight as row counts, as with item-based scrolling. When
    ''' the scroll bar is collapsed, the first and last items are used.
    ''' </summary>
    Public Sub UpdateLayoutGridDetail()
        If UI.IsProcessing Then Exit Sub
        With dgDetail
            If Not .HasItems Then Exit Sub
            Dim maxW As Double = 36, currW As Double = 0
            Dim isName As Boolean
            Dim wd As Double
            Try
                UI.DoEvents(False, NameOf(UpdateLayoutGridDetail))
                Dim sv As ScrollViewer = .GetScrollViewer
                wd = sv.ViewportWidth
                Dim n(1) As Integer
                Dim r As DataGridRow
                If sv.ComputedVerticalScrollBarVisibility = Visibility.Collapsed Then
                    n(0) = 0
                    n(1) = .Items.Count - 1
                Else
                    n(0) = CInt(Math.Min(.Items.Count - 1, Math.Max(0, sv.VerticalOffset)))
                    n(1) = CInt(Math.Min(.Items.Count - 1, n(0) + Math.Truncate(sv.ViewportHeight)))
                End If
                For z As Integer = 0 To 1
                    r = .ItemContainerGenerator.ContainerFromIndex(n(z))
                    If r IsNot Nothing Then
                        Dim rslt As IResult
                        If TypeOf (r.Item) Is ResultGroup Then
                            rslt = DirectCast(r.Item, ResultGroup).FirstResultInGroup
                        Else
                            rslt = DirectCast(r.Item, IResult)
                        End If
                        isName = TypeOf (rslt) Is ResultName
                        ' Widths are padded by 9 and rounded to a multiple of 6. For example, 40
                        ' becomes 49 / 6 = 8.17, which rounds to 8 and gives 48. The result never
                        ' goes below 36.
                        currW = Math.Max(currW, Math.Round((Math.Max(MeasureTextWidth(rslt.Source.Adr), MeasureTextWidth(rslt.Target.Adr)) + 9) / 6) * 6)
                    End If
                Next
            Catch ex As Exception
            End Try
            maxW = Math.Max(maxW, currW)
            ' isName comes from the last row examined. Name results hide column 2 and cap the
            ' minimum width at a quarter of the viewport. Widths go to zero with a layout pass
            ' before Auto, so Auto is measured fresh rather than kept from wider earlier content.
            If isName Then
                .MinColumnWidth = Math.Min(wd / 4, maxW)
                .Columns(2).Visibility = Visibility.Collapsed
                .Columns(1).Width = New DataGridLength(0)
                .UpdateLayout()
                .Columns(1).Width = DataGridLength.Auto
                .UpdateLayout()
            Else
                .Columns(2).Visibility = Visibility.Visible
                .MinColumnWidth = maxW
                .Columns(1).Width = New DataGridLength(0)
                .Columns(2).Width = New DataGridLength(0)
                .UpdateLayout()
                .Columns(1).Width = DataGridLength.Auto
                .Columns(2).Width = DataGridLength.Auto
                .UpdateLayout()
            End If
        End With
    End Sub

    ''' <summary>
    ''' The Static typeface is built on the first call from dgDetail's font at that time and reused
    ''' afterwards. Empty or null text measures as 1. Pixels per dip is fixed at 1.
    ''' </summary>
    Private Function MeasureTextWidth(ByVal text As String) As Double
        Static typeFace As New Typeface(dgDetail.FontFamily, dgDetail.FontStyle, dgDetail.FontWeight, dgDetail.FontStretch)
        Static nSub As New NumberSubstitution
        Return If(String.IsNullOrEmpty(text), 1, New FormattedText(text, Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, typeFace, dgDetail.FontSize, Brushes.Black, nSub, 1).Width)
    End Function

    ''' <summary>
    ''' The two star heights always sum to 100. Once the stored values sum to more than 100, the
    ''' existing split is kept unless coerce is set. For example, 6 pairs give 156.664 px, which in
    ''' a 600 px grid with no warning row is 26.1%, leaving 73.9* for details. 20 pairs give about
    ''' 75.9%, which is capped at 30.
    ''' </summary>
    Private Sub SetRowHeights(Optional coerce As Boolean = False)
        If (rowCounts.Height.Value + rowDetail.Height.Value > 100) AndAlso Not coerce Then Exit Sub
        Dim cd As Double = ComputeHeightToShowAll(dgCounts)
        Dim c As Double = grRoot.ActualHeight - rowWarning.ActualHeight
        Dim pct As Double = 100 * cd / c
        Dim p As Double = Math.Min(30, pct)
        rowCounts.Height = New GridLength(p, GridUnitType.Star)
        rowDetail.Height = New GridLength(100 - p, GridUnitType.Star)
    End Sub

    ''' <summary>
    ''' Estimates a header plus one row per item and counts at least 4 rows, so an empty grid gives
    ''' 28.666 + 85.332 = 113.998.
    ''' </summary>
    Private Function ComputeHeightToShowAll(dg As DataGrid) As Double
        Return 28.666 + 21.333 * Math.Max(4, dg.Items.Count)
    End Function

    ''' <summary>
    ''' Moves the counts cell to the pair and type being processed, with IsUserSelection raised so
    ''' the detail grid is not refreshed. A type missing from TypeDisplayIndices gives display index
    ''' -1, and ColumnFromDisplayIndex throws, which the Catch absorbs. Finally always clears the
    ''' flag.
    ''' </summary>
    Friend Sub ProgressSelect(p As Pair, rt As ResultType)
        If p Is Nothing Then Exit Sub
        Try
            IsUserSelection = True
            With dgCounts
                .CurrentCell = New DataGridCellInfo(p, .ColumnFromDisplayIndex(Array.IndexOf(TypeDisplayIndices, rt)))
                .SelectedCells.Clear()
                .SelectedCells.Add(.CurrentCell)
                .ScrollIntoView(.CurrentCell)
                UI.DoEvents(False, NameOf(ProgressSelect))
            End With
        Catch ex As Exception
        Finally
            IsUserSelection = False
        End Try
    End Sub

End Class
End Namespace
