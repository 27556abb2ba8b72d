' Keeps the result entries produced for one Pair and serves them filtered by result type and by
' the project's filter settings. The sets of hidden column and row numbers in the source Excel
' range are built lazily on first use and cached. Two-slot arrays hold database field and key
' lists per side. Clear undoes highlighting and outlining when the project asks for it, empties
' every cache, and raises a change notice for Counts so bound views refresh.
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.ComponentModel
Imports System.Windows.Threading
Imports Dorveren.Linkers
Imports System.Windows
Imports System.IO.Compression
Imports System.Linq
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
<ComVisible(False)> _
Public Class Results
    Inherits ObservableBase
    Public ReadOnly Pair As Dorveren.Pair
    ''' <summary>
    ''' Stays Nothing until HiddenCols first reads the sheet; Clear sets it back to Nothing to force
    ''' a rebuild.
    ''' </summary>
    Private _hiddenCols As HashSet(Of Integer)
    Private _hiddenRows As HashSet(Of Integer)
    ''' <summary>
    ''' Dim x(1) creates two slots, indexed 0 and 1 by side; Clear walks exactly these two.
    ''' </summary>
    Friend _dbflds(1) As List(Of Linkers.DB.DBItem)
    Friend _dbkeys(1) As List(Of Linkers.DB.DBItem)
    Friend Shared FormatGrpsLookup As New Dictionary(Of Integer, String)
    Friend Shared FormatValsLookup As New Dictionary(Of Integer, String)

    Public Sub New(p As Pair)
        Pair = p
    End Sub

    Public Property Status() As ResultStatus

    Public ReadOnly Property Counts As New ResultCounts(Me)

    Friend ReadOnly Property Items As New List(Of IResult)

    ''' <summary>
    ''' The filtered results of one type; 0 (NotSet) and Object give every type.
    ''' </summary>
    Default Public ReadOnly Property Item(type As ResultType) As IEnumerable(Of IResult)
        Get
            ' NotSet and Object both become "no type", which means no type filtering below.
            Dim t As ResultType? = If(type = ResultType.NotSet OrElse type = ResultType.Object, New ResultType?(), type)
            ' Without a Pair the settings cannot be reached, so only the type test applies.
            If Pair Is Nothing Then Return If(t.HasValue, Items.Where(Function(e) e.Type = t.Value), Items.AsEnumerable())
            ' FilteredItems gives Nothing once the pair is disposed; callers get an empty sequence
            ' instead.
            Return If(FilteredItems(t), Enumerable.Empty(Of IResult)())
        End Get
    End Property

    Public Property DBFlds(id As SideID) As List(Of Linkers.DB.DBItem)
        Get
            ' The side converts to an array index, so it must map to 0 or 1, or the access throws.
            Return _dbflds(id)
        End Get
        Set(value As List(Of Linkers.DB.DBItem))
            _dbflds(id) = value
        End Set
    End Property

    Public Property DBKeys(id As SideID) As List(Of Linkers.DB.DBItem)
        Get
            Return _dbkeys(id)
        End Get
        Set(value As List(Of Linkers.DB.DBItem))
            _dbkeys(id) = value
        End Set
    End Property

    ''' <summary>
    ''' Picks one of four lazy queries from two facts: whether the project filter is active, and
    ''' whether a type was given. Each query is evaluated against the current Items and settings
    ''' only when it is enumerated.
    ''' </summary>
    Friend ReadOnly Property FilteredItems(Optional type As ResultType? = Nothing) As IEnumerable(Of IResult)
        Get
            Dim settings As Settings = Pair.Pairs.Project.Settings
            If Pair.IsDisposed Then
                Return Nothing
            ElseIf Not settings.FilterIsActive AndAlso Not type.HasValue Then
                Return Items.AsEnumerable()
            ElseIf Not settings.FilterIsActive AndAlso type.HasValue Then
                Return Items.Where(Function(e) e.Type = type)
            ElseIf settings.FilterIsActive AndAlso Not type.HasValue Then
                Return Items.Where(Function(e) e.Filter(settings))
            Else
                Return Items.Where(Function(e) e.Type = type AndAlso e.Filter(settings))
            End If
        End Get
    End Property

    Friend ReadOnly Property HiddenCols() As HashSet(Of Integer)
        Get
            ' Built once from the source range. Each hidden column's position within the range is
            ' turned into a sheet column number; for a range starting at column C the offset is 2,
            ' so hidden range column 1 is stored as 3.
            If _hiddenCols Is Nothing Then
                _hiddenCols = New HashSet(Of Integer)()
                With Pair.Source.Range 'Excel.Range 
                    Dim offset As Integer = .Column - 1
                    For c As Integer = 1 To .Columns.Count
                        If .Columns(c).Hidden Then _hiddenCols.Add(c + offset)
                    Next
                End With
            End If
            Return _hiddenCols
        End Get
    End Property

    Friend ReadOnly Property HiddenRows() As HashSet(Of Integer)
        Get
            If _hiddenRows Is Nothing Then
                _hiddenRows = New HashSet(Of Integer)()
                With Pair.Source.Range 'Excel.Range 
                    ' Same shift for rows: a range starting at row 5 has offset 4, so hidden range
                    ' row 2 becomes sheet row 6.
                    Dim offset As Integer = .Row - 1
                    For r As Integer = 1 To .Rows.Count
                        If .Rows(r).Hidden Then _hiddenRows.Add(r + offset)
                    Next
                End With
            End If
            Return _hiddenRows
        End Get
    End Property

    Public Sub Clear()
        ' Undo runs only when the status records the effect and the project option asks for
        ' undoing it.
        If Pair.Results.Status.IsHighlighted AndAlso Pair.Pairs.Project.UndoHighlighting Then
            Pair.UndoHighlight()
        End If
        If Pair.Results.Status.IsOutlined AndAlso Pair.Pairs.Project.UndoOutlining Then
            Pair.UndoOutline()
        End If
        ' Only the active pair owns the project's active view.
        If Pair Is Pair.Pairs.ActivePair Then
            Pair.Pairs.Project.ActiveView.Clear()
        End If
        Counts.Clear(False)
        Items.Clear()
        ' Releases the list's spare capacity as well as its contents.
        Items.TrimExcess()
        ' Resets the auto-property's backing field to its default.
        _Status = Nothing
        For t As Integer = 0 To 1
            If Not IsNothing(_dbkeys(t)) Then
                _dbkeys(t).Clear()
                _dbkeys(t) = Nothing
            End If
            If Not IsNothing(_dbflds(t)) Then
                _dbflds(t).Clear()
                _dbflds(t) = Nothing
            End If
        Next
        ' Next access to HiddenCols or HiddenRows rereads the sheet, picking up any changed hidden
        ' state.
        _hiddenCols = Nothing
        _hiddenRows = Nothing
        OnPropertyChanged(NameOf(Counts))
    End Sub

End Class
