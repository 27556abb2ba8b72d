' Holds the rows shown for the project's active pair of sheets and rebuilds them through Fill
' whenever the project's ActivePair, the Grouping or the Type changes. Depending on the type and
' grouping, Fill adds results directly in a sorted order, or adds only ResultGroup headers, whose
' member results Expand inserts and Collapse removes. CanUpdate checks whether a selection reaches
' any result that is not yet updated. The DoUpdate overloads turn a selection or group headers
' into a list of results for DoUpdateProcessing. That method applies each result with Excel
' events, screen updating, calculation, drawings and page breaks switched off, and restores them
' afterwards.
Option Explicit On
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.Windows.Controls
Imports System.Runtime.InteropServices
Imports Exc = Microsoft.Office.Interop.Excel

<ComVisible(False)>
Public Class ResultsView : Inherits ObservableCollectionEnhanced(Of ObservableBase)
    Implements IDisposable

    ''' <summary>
    ''' Starts from the saved setting; a change goes back to My.Settings through
    ''' ResultsView_PropertyChanged, so the choice carries over to the next view.
    ''' </summary>
    Private _grouping As ResultsViewGrouping = My.Settings.ResultsDetailGrouping
    Private _type As ResultType
    Private _Project As Project
    ''' <summary>
    ''' Set once by Dispose. Fill tests it before touching _Project, which is Nothing after
    ''' disposal, so a disposed view stays empty instead of failing.
    ''' </summary>
    Friend disposedValue As Boolean  ' To detect redundant calls

    '* GROUPING: *
    ' Body Sort By Col:   * row(1) *                    --select IResult
    ' Body Sort By Row:   * 1(row)                      --select IResult
    ' Body GroupBy Col:   * col(1): 3 *                 --select ResultGroup: expand/collapse, select IResult 
    ' Body GroupBy Row:   * 1(row): 3(cols) *           --select ResultGroup: expand/collapse, select IResult 
    ' Names               * Global-name(book) *         --select ResultGroup: expand/collapse, select ResultName 

    '* types:
    ' name, cont, frmt, vals, cmnt
    ' missing, redunant, prot, 'hidden, srcstrucure, srccontent
    ' visible, matches (?)

    Public Sub New(ByVal proj As Project)
        _Project = proj
        ' The project's event keeps this view reachable and refilling; Dispose removes the
        ' handler, so each view must be disposed when dropped.
        AddHandler _Project.PropertyChanged, AddressOf Project_PropertyChanged
    End Sub

#Region "Properties"
    Public ReadOnly Property Project As Project
        Get
            Return _Project
        End Get
    End Property

    ''' <summary>
    ''' PropertyChanged is raised only on a real change, so setting the same grouping does not
    ''' refill the list.
    ''' </summary>
    Public Property Grouping As ResultsViewGrouping
        Get
            Return _grouping
        End Get
        Set(value As ResultsViewGrouping)
            If _grouping <> value Then
                _grouping = value
                OnPropertyChanged("Grouping")
            End If
        End Set
    End Property

    Public Property Type As ResultType
        Get
            Return _type
        End Get
        Set(value As ResultType)
            If _type <> value Then
                _type = value
                OnPropertyChanged("Type")
            End If
        End Set
    End Property

    Public ReadOnly Property TypeIsDifference As Boolean
        Get
            ' Relies on the declaration order of ResultType: every value from DifferentContent
            ' upward counts as a difference and everything below as structure, so exactly one of
            ' TypeIsDifference and TypeIsStructure is true.
            Return _type >= ResultType.DifferentContent
        End Get
    End Property

    Public ReadOnly Property TypeIsStructure As Boolean
        Get
            Return _type < ResultType.DifferentContent
        End Get
    End Property

    Public ReadOnly Property TypeIsName As Boolean
        Get
            Return _type = ResultType.DifferentName
        End Get
    End Property

    Private Sub Project_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "ActivePair"
                ' A new active pair has a different result set, so the list is rebuilt.
                Fill()
        End Select
    End Sub

    Private Sub ResultsView_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles Me.PropertyChanged
        Select Case e.PropertyName
            Case "Grouping"
                ' Saved before refilling, so the setting is kept even if Fill fails.
                My.Settings.ResultsDetailGrouping = _grouping

                Fill()
            Case "Type"
                Fill()
                ' The TypeIs properties derive from _type but have no setters, so bindings learn
                ' of their change only through these explicit notifications; they fall into Case
                ' Else below and do not trigger a refill.
                OnPropertyChanged("TypeIsStructure")
                OnPropertyChanged("TypeIsDifference")
                OnPropertyChanged("TypeIsName")

            Case Else : Exit Select
        End Select

    End Sub

    Private Function ActiveResults() As IEnumerable(Of IResult)
        ' Yields Nothing when there is no active pair or it has no Results. Fill and Expand check
        ' ActivePair first. In CanUpdate and FirstInGroup, a Nothing here ends in the catch,
        ' giving False or Nothing.
        Return _Project.ActivePair?.Results?(Type)
    End Function
#End Region

#Region "Methods"
    ''' <summary>
    ''' When the base reports CollectionChangedSuppressed, an explicit Reset is raised after
    ''' clearing, so bound lists still learn that the items are gone.
    ''' </summary>
    Public Shadows Sub Clear()
        MyBase.Clear()
        If CollectionChangedSuppressed Then OnCollectionChanged(NotifyCollectionChangedAction.Reset)
    End Sub

    Public Sub Fill()
        Clear()

        ' Every exit leaves the list empty, because Clear has already run.
        If disposedValue OrElse _Project.ActivePair Is Nothing OrElse Not ActiveResults.Any Then Exit Sub

        Select Case TypeIsStructure
            Case True
                'difs:
                If (CInt(_type) And ResultScope.s_rows) > 0 AndAlso _Project.ActivePair.IsDB AndAlso _Project.ActivePair.DBOptions.HasFlag(DBOptionFlag.Sort) Then
                    ' Only row-scoped structure results of a database pair with the Sort option
                    ' are ordered, by source row and then by source key; all other structure
                    ' results keep the order in which the pair stores them.
                    AddRange(ActiveResults.OrderBy(Function(e) e.Refs.Row(SideID.src)).ThenBy(Function(e) e.Source.Key))
                Else : AddRange(ActiveResults)
                End If

            Case Else
                Select Case _type
                    Case ResultType.DifferentName
                        ' Global names get headers only if at least one exists; otherwise the
                        ' names are listed flat.
                        If ActiveResults.Cast(Of ResultName).Any(Function(e) e.IsGlobal) Then
                            ' Groups are keyed by CInt(IsGlobal), which in VB gives -1 for True
                            ' and 0 for False. Expand and Collapse convert IsGlobal the same way,
                            ' so a header's Grp matches its members. Each header starts expanded.
                            Dim gs() = ActiveResults.GroupBy(Function(e) CType(e, ResultName).IsGlobal).Select(Function(g) New ResultGroup(Me, CInt(g.Key), g.Count)).ToArray
                            AddRange(gs)
                            For Each g In gs : g.IsExpanded = True : Next
                        Else : AddRange(ActiveResults)
                        End If

                    Case Else
                        Select Case _grouping
                            ' The two sort modes add every result with no headers, so Expand and
                            ' Collapse exit for them.
                            Case ResultsViewGrouping.SortByCol : AddRange(ActiveResults.OrderBy(Function(e) e, New ResultColComparer))
                            Case ResultsViewGrouping.SortByRow : AddRange(ActiveResults.OrderBy(Function(e) e, New ResultRowComparer))
                            ' Sorting before grouping yields headers in ascending column. Each
                            ' header carries the column key and the member count; the members
                            ' themselves appear only through Expand.
                            Case ResultsViewGrouping.GroupByCol : AddRange(ActiveResults.OrderBy(Function(e) e.Refs.Col(SideID.src)).GroupBy(Function(e) e.Refs.Col(SideID.src)).Select(Function(g) New ResultGroup(Me, g.Key, g.Count)))
                            Case ResultsViewGrouping.GroupByRow : AddRange(ActiveResults.OrderBy(Function(e) e.Refs.Row(SideID.src)).GroupBy(Function(e) e.Refs.Row(SideID.src)).Select(Function(g) New ResultGroup(Me, g.Key, g.Count)))
                        End Select

                End Select
        End Select
    End Sub

#Region "GroupItems expanding/collapsing"
    ''' <summary>
    ''' Returns the first member of a row or column group. First throws on an empty group, and the
    ''' catch turns that into Nothing. For names it returns the first global name whatever grpIndex
    ''' is.
    ''' </summary>
    Public Function FirstInGroup(ByVal grpIndex As Integer) As IResult
        Try : Select Case _grouping
                Case ResultsViewGrouping.GroupByRow : Return ActiveResults.Where(Function(e) e.Refs.Row(SideID.src) = grpIndex).First
                Case ResultsViewGrouping.GroupByCol : Return ActiveResults.Where(Function(e) e.Refs.Col(SideID.src) = grpIndex).First
            End Select

            If Type = ResultType.DifferentName Then Return ActiveResults.Where(Function(e) CType(e, ResultName).IsGlobal).FirstOrDefault

        Catch ex As Exception : End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Members are inserted directly after their header in ActiveResults order. For example, a
    ''' header at index 4 with three members puts them at 5, 6 and 7. Me.First throws if no header
    ''' with this Grp is in the list.
    ''' </summary>
    Public Sub Expand(ByVal grpIndex As Integer)
        If _Project.ActivePair Is Nothing Then Exit Sub

        Dim items As IResult()
        If _type = ResultType.DifferentName Then
            items = ActiveResults.Cast(Of ResultName).Where(Function(e) CInt(e.IsGlobal) = grpIndex).ToArray

        Else
            Select Case _grouping
                Case ResultsViewGrouping.GroupByRow : items = ActiveResults.Where(Function(e) e.Refs.Row(SideID.src) = grpIndex).ToArray
                Case ResultsViewGrouping.GroupByCol : items = ActiveResults.Where(Function(e) e.Refs.Col(SideID.src) = grpIndex).ToArray
                Case Else : Exit Sub
            End Select
        End If

        If items Is Nothing Then Exit Sub

        Dim idx = IndexOf(Me.First(Function(e) TypeOf e Is ResultGroup AndAlso CType(e, ResultGroup).Grp = grpIndex))
        For Each itm In items : idx += 1 : Insert(idx, itm) : Next
    End Sub

    ''' <summary>
    ''' Removes the member results of one group but leaves its header.
    ''' </summary>
    Public Sub Collapse(ByVal grpIndex As Integer)
        If _Project.ActivePair Is Nothing Then Exit Sub

        Dim idxs() As Integer = Array.Empty(Of Integer)
        If _type = ResultType.DifferentName Then
            ' Indexes are collected first and then removed in descending order, so each removal
            ' leaves the positions still to be removed unchanged. For example, members at 5, 6 and
            ' 7 are removed as 7, 6, 5; ascending order would skip items.
            idxs = Me.Select(Function(itm, idx) New With {.Index = idx, .Item = itm}).Where(Function(w) TypeOf w.Item Is IResult AndAlso CInt(CType(w.Item, ResultName).IsGlobal) = grpIndex).Select(Function(s) s.Index).OrderByDescending(Function(o) o).ToArray

        Else
            Select Case _grouping
                Case ResultsViewGrouping.GroupByCol : idxs = Me.Select(Function(itm, idx) New With {.Index = idx, .Item = itm}).Where(Function(w) TypeOf w.Item Is IResult AndAlso CType(w.Item, IResult).Refs.Col(SideID.src) = grpIndex).Select(Function(s) s.Index).OrderByDescending(Function(o) o).ToArray
                Case ResultsViewGrouping.GroupByRow : idxs = Me.Select(Function(itm, idx) New With {.Index = idx, .Item = itm}).Where(Function(w) TypeOf w.Item Is IResult AndAlso CType(w.Item, IResult).Refs.Row(SideID.src) = grpIndex).Select(Function(s) s.Index).OrderByDescending(Function(o) o).ToArray
                Case Else : Exit Sub
            End Select
        End If

        For Each idx In idxs : RemoveAt(idx) : Next
    End Sub
#End Region

#Region "DoUpdate"
    ''' <summary>
    ''' Applies every active result of the current type without refilling afterwards.
    ''' </summary>
    Public Sub DoUpdate(ByVal toID As SideID)
        DoUpdateProcessing(ActiveResults, CInt(toID))
    End Sub

    Public Sub DoUpdate(ByVal fromID As SideID, ByVal toID As SideID, Optional ByVal items As IList = Nothing)
        If items Is Nothing Then
            ' Without a selection, every active result whose ID equals fromID is applied; with
            ' one, only the selected ResultMiss items with that ID are applied. Either way the
            ' view is refilled afterwards from the pair's results.
            DoUpdateProcessing(ActiveResults.Where(Function(f) f.ID = fromID), CInt(toID))
        Else
            DoUpdateProcessing(items.OfType(Of ResultMiss).Where(Function(f) f.ID = fromID), CInt(toID))
        End If

        Fill()
    End Sub

    ''' <summary>
    ''' A selection can mix headers and ResultDiff rows. Under column or row grouping, each selected
    ''' header stands for all of its members; under any other grouping, headers add nothing.
    ''' </summary>
    Public Sub DoUpdate(ByVal toID As SideID, ByVal items As IList)
        Dim sels = items.OfType(Of ResultGroup)
        Dim dfs = items.OfType(Of ResultDiff).Cast(Of IResult)
        If sels.Count > 0 Then
            Dim selsrest As New List(Of IResult)
            Select Case Grouping
                Case ResultsViewGrouping.GroupByCol
                    For Each g In sels : selsrest.AddRange(ActiveResults.Where(Function(f) f.Refs.Col(SideID.src) = g.Grp)) : Next
                Case ResultsViewGrouping.GroupByRow
                    For Each g In sels : selsrest.AddRange(ActiveResults.Where(Function(f) f.Refs.Row(SideID.src) = g.Grp)) : Next
            End Select

            If dfs.Count > 0 AndAlso selsrest.Count > 0 Then
                ' Union drops repeats and keeps the explicit rows first. For example, selected
                ' rows B and C plus a header whose members are A and B give B, C, A, so B is
                ' applied only once.
                dfs = dfs.Union(selsrest.Except(dfs))
            ElseIf selsrest.Count > 0 Then
                dfs = selsrest
            End If
        End If

        DoUpdateProcessing(dfs, CInt(toID))
    End Sub
#End Region

    ''' <summary>
    ''' True when the selection reaches at least one result not yet updated. Without a selection,
    ''' all active results count. Value and name differences are never updatable here, and any
    ''' exception yields False.
    ''' </summary>
    Public Function CanUpdate(ByVal selecteditems As IList) As Boolean
        Try
            If Not ActiveResults.Any Then Return False

            Select Case _type
                Case ResultType.DifferentValue, ResultType.DifferentName : Return False

                ' In the sort modes the rows themselves are results. In the group modes a selected
                ' header counts through its unupdated ResultDiff members, and selected ResultDiff
                ' rows are checked as well.
                Case Else : Select Case _grouping

                        Case ResultsViewGrouping.SortByRow, ResultsViewGrouping.SortByCol
                            If selecteditems Is Nothing Then
                                Return ActiveResults.OfType(Of IResult).Any(Function(e) Not e.Status.IsUpdated)
                            Else
                                Return selecteditems.OfType(Of IResult).Any(Function(e) Not e.Status.IsUpdated)
                            End If

                        Case ResultsViewGrouping.GroupByCol
                            If selecteditems Is Nothing Then
                                Return ActiveResults.OfType(Of ResultDiff).Any(Function(e) Not e.Status.IsUpdated)
                            Else
                                ' Keys of the selected column headers, matched against each diff's
                                ' source column.
                                Dim cl = selecteditems.OfType(Of ResultGroup).Select(Function(e) e.Grp)
                                If ActiveResults.OfType(Of ResultDiff).Any(Function(e) Not e.Status.IsUpdated AndAlso cl.Contains(e.Refs.Col(SideID.src))) Then Return True

                                Return selecteditems.OfType(Of ResultDiff).Any(Function(e) Not e.Status.IsUpdated)
                            End If

                        Case ResultsViewGrouping.GroupByRow
                            If selecteditems Is Nothing Then
                                Return ActiveResults.OfType(Of ResultDiff).Any(Function(e) Not e.Status.IsUpdated)
                            Else
                                Dim rs = selecteditems.OfType(Of ResultGroup).Select(Function(e) e.Grp)
                                If ActiveResults.OfType(Of ResultDiff).Any(Function(e) Not e.Status.IsUpdated AndAlso rs.Contains(e.Refs.Row(SideID.src))) Then Return True

                                Return selecteditems.OfType(Of ResultDiff).Any(Function(e) Not e.Status.IsUpdated)
                            End If

                    End Select

            End Select
        Catch ex As Exception : End Try

        Return False
    End Function
#End Region

#Region "misc: worker, Project/ActivePair, Locks/Unlocks, etc"
    ' IDisposable implementation:
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The flag is set before releasing anything, so a second Dispose call does nothing.
        If Not Me.disposedValue Then
            Me.disposedValue = True
            If disposing Then
                'release managed resources:
                RemoveHandler _Project.PropertyChanged, AddressOf Project_PropertyChanged

                If MyBase.Count > 0 Then Clear()
                ' Safe to drop only because Fill checks disposedValue first and OrElse skips the
                ' later _Project access.
                _Project = Nothing

            End If
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Dispose has already released everything, so finalization is skipped.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Errors are caught by the VB On Error handler, which jumps to onfinally so the Excel state is
    ''' always restored. The error is raised again only afterwards, as a plain Exception carrying
    ''' the original description.
    ''' </summary>
    Private Sub DoUpdateProcessing(ByVal difs As IEnumerable(Of IResult), ByVal toID As Integer)
        Dim errstr As String = String.Empty
        ' One slot per side, indexed 0 and 1, as in the loops below.
        Dim olddrawingsobj(1) As Exc.XlDisplayDrawingObjects, oldink(1) As Boolean
        Dim oldpagebrks(1) As Boolean
        On Error GoTo onerr

        Dim oldeventenabling As Boolean, oldscreenupdating As Boolean
        Dim oldalerts As Boolean, oldclipboards As Boolean, oldcalc As Exc.XlCalculation
        Dim oldcursor As Exc.XlMousePointer, isscroll As Boolean

        ' Each application setting is changed only when it differs from the wanted value, and
        ' restored only when it was changed. For example, oldscreenupdating being True means
        ' screen updating was switched off and must be switched back on.
        Dim xl = My.Globals.xl
        oldeventenabling = xl.EnableEvents : xl.EnableEvents = False
        If xl.IsSDI Then xl.DoReady()

        oldalerts = xl.DisplayAlerts
        oldclipboards = xl.DisplayClipboardWindow
        oldscreenupdating = xl.ScreenUpdating
        oldcalc = xl.Calculation
        oldcursor = xl.Cursor
        isscroll = UI.Scroller IsNot Nothing AndAlso UI.Scroller.IsEnabled
        If isscroll Then UI.Scroller.IsEnabled = False
        If oldalerts Then xl.DisplayAlerts = False
        If oldclipboards Then xl.DisplayClipboardWindow = False
        If oldscreenupdating Then xl.ScreenUpdating = False
        If oldcalc <> Exc.XlCalculation.xlCalculationManual Then xl.Calculation = Exc.XlCalculation.xlCalculationManual
        If oldcursor <> Exc.XlMousePointer.xlWait Then xl.Cursor = Exc.XlMousePointer.xlWait
        ' The reference is released here and fetched again in onfinally.
        xl = Nothing

        ' Drawings and ink comments are handled per project side, page breaks per worksheet of the
        ' active pair.
        For side = 0 To 1
            'hide objects (drawings):
            With _Project(side)
                olddrawingsobj(side) = .DisplayDrawingObjects : If olddrawingsobj(side) <> Exc.XlDisplayDrawingObjects.xlHide Then .DisplayDrawingObjects = Exc.XlDisplayDrawingObjects.xlHide
                oldink(side) = .DisplayInkComments : If oldink(side) Then .DisplayInkComments = False
            End With

            'turn off pagebreaks (speed-up value assigning):
            With _Project.ActivePair(side).Worksheet
                oldpagebrks(side) = .DisplayPageBreaks : If oldpagebrks(side) Then .DisplayPageBreaks = False
            End With
        Next

        ' Materialized once, so Count, the loop and First do not re-run the query.
        difs = difs.ToArray : Dim difsc = difs.Count
        Dim watch = Stopwatch.StartNew()
        Dim smplsize As Integer, i As Integer, d As IResult
        If difsc > 0 Then
            ' The first result's type sets how often progress is reported. For example, 50 content
            ' differences report at 10, 20 and so on up to 50. 250 content differences use a step
            ' of 1000 and report nothing during the loop. Format, missing-column, missing-row and
            ' duplicate results report on every item.
            Select Case difs.FirstOrDefault.Type
                Case ResultType.DifferentContent, ResultType.DifferentValue, ResultType.DifferentComment, ResultType.DifferentName
                    Select Case difsc
                        Case Is < 100 : smplsize = 10
                        Case Else : smplsize = 1000
                    End Select

                Case ResultType.DifferentFormat : smplsize = 1
                Case ResultType.MissingCol : smplsize = 1
                Case ResultType.DuplicateRec, ResultType.DuplicateKey, ResultType.MissingRow : smplsize = 1
                Case Else : smplsize = 100
            End Select
            For Each d In difs
                d.DoUpdate(toID)
                i += 1
                If i Mod smplsize = 0 Then My.Globals.Status(My.Resources.Status_Updating, _Project.ActivePair.Source.SheetName, i, difsc)
            Next

            ' Only for those per-item types is the first updated result selected afterwards.
            If smplsize = 1 Then difs.First.DoSelect()
        End If

onfinally:
        ' From here on, a failing restore step is skipped so the rest still runs.
        On Error Resume Next
        ' The -1 counts clear the status shown during the loop.
        My.Globals.Status(Nothing, Nothing, -1, -1)
        xl = My.Globals.xl
        If oldscreenupdating Then xl.ScreenUpdating = True
        If oldclipboards Then xl.DisplayClipboardWindow = True
        If oldeventenabling Then xl.EnableEvents = True
        If oldalerts Then xl.DisplayAlerts = True
        If oldcursor <> Exc.XlMousePointer.xlWait Then xl.Cursor = oldcursor
        If oldcalc <> Exc.XlCalculation.xlCalculationManual Then xl.Calculation = oldcalc

        ' Calculation is still manual if it was manual before or the restore failed, so the target
        ' worksheet is recalculated explicitly to bring the written values up to date.
        If xl.Calculation = Exc.XlCalculation.xlCalculationManual Then _Project.ActivePair(toID).Worksheet.Calculate()
        If isscroll Then UI.Scroller.IsEnabled = True

        xl = Nothing
        For side = 0 To 1
            With _Project(side)
                ' Restores only what was changed, mirroring the hiding loop above.
                If olddrawingsobj(side) <> Exc.XlDisplayDrawingObjects.xlHide Then .DisplayDrawingObjects = olddrawingsobj(side)
                If oldink(side) Then .DisplayInkComments = True
            End With
            With _Project.ActivePair(side).Worksheet
                If oldpagebrks(side) Then .DisplayPageBreaks = True
            End With
        Next

        On Error GoTo 0
        ' Thrown only after all restoration, so the caller sees the error with Excel back in its
        ' prior state.
        If Not String.IsNullOrEmpty(errstr) Then Throw New Exception(errstr)
        Exit Sub


onerr:
        ' Only the description is kept for the rethrow.
        errstr = Err.Description
        ' GoTo -1 ends the active handler, so the Resume Next at onfinally takes effect.
        On Error GoTo -1
        ' Jumps back to the shared cleanup, which then runs under Resume Next.
        GoTo onfinally
    End Sub

#Region "Comparer classes"
    ''' <summary>
    ''' Orders headers and results in one list by comparing a header's Seq with a result's
    ''' Refs.ColRow. Any other pairing of types throws ArgumentException.
    ''' </summary>
    Friend Class ItemColComparer : Implements IComparer(Of Object)
        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer(Of Object).Compare
            Select Case True
                Case TypeOf x Is ResultGroup AndAlso TypeOf y Is ResultGroup
                    Return CType(x, ResultGroup).Seq.CompareTo(CType(y, ResultGroup).Seq)

                Case TypeOf x Is ResultGroup AndAlso TypeOf y Is IResult
                    Return CType(x, ResultGroup).Seq.CompareTo(CType(y, IResult).Refs.ColRow)

                Case TypeOf x Is IResult AndAlso TypeOf y Is ResultGroup
                    Return CType(x, IResult).Refs.ColRow.CompareTo(CType(y, ResultGroup).Seq)

                Case TypeOf x Is IResult AndAlso TypeOf y Is IResult
                    Return CType(x, IResult).Refs.ColRow.CompareTo(CType(y, IResult).Refs.ColRow)

                Case Else : Throw New ArgumentException()
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Same as ItemColComparer, but compares with Refs.RowCol.
    ''' </summary>
    Friend Class ItemRowComparer : Implements IComparer(Of Object)
        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer(Of Object).Compare
            Select Case True
                Case TypeOf x Is ResultGroup AndAlso TypeOf y Is ResultGroup
                    Return CType(x, ResultGroup).Seq.CompareTo(CType(y, ResultGroup).Seq)

                Case TypeOf x Is ResultGroup AndAlso TypeOf y Is IResult
                    Return CType(x, ResultGroup).Seq.CompareTo(CType(y, IResult).Refs.RowCol)

                Case TypeOf x Is IResult AndAlso TypeOf y Is ResultGroup
                    Return CType(x, IResult).Refs.RowCol.CompareTo(CType(y, ResultGroup).Seq)

                Case TypeOf x Is IResult AndAlso TypeOf y Is IResult
                    Return CType(x, IResult).Refs.RowCol.CompareTo(CType(y, IResult).Refs.RowCol)

                Case Else : Throw New ArgumentException()
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Used by the SortByCol mode in Fill; the order comes entirely from Refs.SortTypeCol.
    ''' </summary>
    Friend Class ResultColComparer : Implements IComparer(Of IResult)
        Public Function Compare(x As IResult, y As IResult) As Integer Implements IComparer(Of IResult).Compare
            Return x.Refs.SortTypeCol.CompareTo(y.Refs.SortTypeCol)
        End Function
    End Class

    ''' <summary>
    ''' Used by the SortByRow mode in Fill; the order comes entirely from Refs.SortTypeRow.
    ''' </summary>
    Friend Class ResultRowComparer : Implements IComparer(Of IResult)
        Public Function Compare(x As IResult, y As IResult) As Integer Implements IComparer(Of IResult).Compare
            Return x.Refs.SortTypeRow.CompareTo(y.Refs.SortTypeRow)
        End Function
    End Class
#End Region

End Class
