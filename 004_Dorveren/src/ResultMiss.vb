' Result records for a two-sided comparison: ResultMiss stands for a sheet, column or row present
' on only one side, ResultName for a name that differs, and ResultCounts tallies results per type
' and side for display. Each result wraps a RefPair built from a MapItem, and its constructor
' builds the Source and Target ResultSide objects. ResultMiss can select its cells and apply an
' update, either by deleting the item from the side that has it or by inserting and transferring
' it to the other side, and it records the outcome in its status flags. ResultCounts either
' accumulates counts through Add or rebuilds them from the parent Results in Refresh. Its string
' properties format those counts per type and stay empty for types above the current maximum.
Option Explicit On
Option Infer On
Option Strict On

Imports System.Windows
Imports System.Xml.Serialization
Imports Dorveren.Linkers

''' <summary>A missing sheet, column or row</summary>
<Serializable, System.Runtime.InteropServices.ComVisible(False)>
Public Class ResultMiss : Inherits ObservableBase : Implements IResult

    ''' <summary>
    ''' Built once in the constructor with both extra arguments set to 1; ID, Count, DoSelect,
    ''' DoUpdate and Filter all go through its mapItm.
    ''' </summary>
    Private _Refs As RefPair
    Private _Type As ResultType
    Private _Status As ResultStatus
    Private _Source As ResultSide
    Private _Target As ResultSide

#Region " Standard Properties Interface "

    Public ReadOnly Property ID As SideID Implements IResult.ID
        Get
            ' The side that owns the missing item comes from the map item, so the result has no
            ' separate side field.
            Return _Refs.mapItm.ID
        End Get
    End Property
    Public ReadOnly Property Refs As RefPair Implements IResult.Refs
        Get
            Return _Refs
        End Get
    End Property
    Public ReadOnly Property Type As ResultType Implements IResult.Type
        Get
            Return _Type
        End Get
    End Property
    Public ReadOnly Property Status As ResultStatus Implements IResult.Status
        Get
            Return _Status
        End Get
    End Property
    Public ReadOnly Property Count As Integer Implements IResult.Count
        Get
            ' The count is the length of the map item on the owning side, so one result can stand
            ' for several columns or rows.
            Return Refs.mapItm.Len(ID)
        End Get
    End Property

#End Region

#Region " Standard Sides Interface "

    Public ReadOnly Property Source As ResultSide Implements IResult.Source
        Get
            Return _Source
        End Get
    End Property
    Public ReadOnly Property Target As ResultSide Implements IResult.Target
        Get
            Return _Target
        End Get
    End Property

#End Region

#Region "Creation & Destruction"

    ''' <summary>
    ''' Both sides receive the same dbKEY, which defaults to Nothing when the caller has no key.
    ''' </summary>
    Friend Sub New(map As MapItem, type As ResultType, Optional dbKEY As Object = Nothing)
        _Refs = New RefPair(map, 1, 1)
        _Type = type
        _Source = New ResultSource(Me, dbKEY, False)
        _Target = New ResultTarget(Me, dbKEY, False)
    End Sub

#End Region

    Public Sub DoSelect() Implements IResult.DoSelect
        With _Refs
            ' Both sides' ranges are passed so the selection shows the item where it exists and
            ' where it is missing.
            .mapItm.lst.pair.SelectCells(ID, .Ranges(SideID.src, True, True), .Ranges(SideID.tgt, True, True), True, False)
        End With
    End Sub

    ''' <summary>
    ''' Applies the difference to one side; a result already marked as updated is left alone, so it
    ''' is applied at most once.
    ''' </summary>
    Public Sub DoUpdate(idToUpdate As SideID) Implements IResult.DoUpdate
        If _Status.IsUpdated Then Exit Sub

#Disable Warning BC42016
        ' Updating the side that owns the item removes it there; updating the other side inserts
        ' the item and copies its content, so both sides end up equal either way.
        If idToUpdate = ID Then
#Enable Warning BC42016
            If _Refs.mapItm.Delete(idToUpdate) Then
                ' Success and error flags are chosen per side, so the status records which side
                ' was touched and whether it worked.
                _Status.SetFlag(If(idToUpdate = SideID.src, ResultStatus.UpdatedSrc, ResultStatus.UpdatedTgt), True)
            Else
                _Status.SetFlag(If(idToUpdate = SideID.src, ResultStatus.UpdateErrorSrc, ResultStatus.UpdateErrorTgt), True)
            End If
            ' Raised in both outcomes so bound views refresh the side that changed.
            OnPropertyChanged(If(idToUpdate = SideID.src, "Source", "Target"))
        Else
            ' AndAlso means Transfer runs only after a successful Insert; a failed Insert sets the
            ' error flag without a transfer.
            If _Refs.mapItm.Insert(idToUpdate) AndAlso _Refs.mapItm.Transfer(idToUpdate) Then
                _Status.SetFlag(If(idToUpdate = SideID.src, ResultStatus.UpdatedSrc, ResultStatus.UpdatedTgt), True)
            Else
                _Status.SetFlag(If(idToUpdate = SideID.src, ResultStatus.UpdateErrorSrc, ResultStatus.UpdateErrorTgt), True)
            End If
            OnPropertyChanged(If(idToUpdate = SideID.src, "Source", "Target"))
        End If
    End Sub

    Public Shadows Function [ToString]() As String Implements IResult.ToString
        ' Produces one debug line: the type as 8 hex digits, the side number, a tab, the source
        ' address right-aligned and the target address left-aligned around "|", then the two
        ' values separated by ":".
        Return String.Format("Type{1,9:x8}{2,2}{0}{3,16}|{4,-16}{0}{5,-20}:{6,-20}", vbTab, CInt(Type), CInt(ID), Source.Adr, Target.Adr, Source.Val, Target.Val)
    End Function

    ''' <summary>
    ''' Returns False to hide the result when filtering is active and its column (missing columns)
    ''' or row (duplicates and missing rows) is in the pair's hidden set on the source side; every
    ''' other case returns True.
    ''' </summary>
    Public Function Filter(s As Settings) As Boolean Implements IResult.Filter
        Try
            If s.FilterIsActive Then
                Select Case _Type
                    Case ResultType.MissingCol
                        If s.Filters.HasFlag(FilterFlag.HiddenCols) Then
                            With Refs
                                If (.mapItm.lst.pair.Results.HiddenCols.Contains(.Col(SideID.src))) Then
                                    Return False
                                End If
                            End With
                        End If
                    Case ResultType.DuplicateRec, ResultType.DuplicateKey, ResultType.MissingRow
                        If s.Filters.HasFlag(FilterFlag.HiddenRows) Then
                            With Refs
                                If (.mapItm.lst.pair.Results.HiddenRows.Contains(.Row(SideID.src, False))) Then
                                    Return False
                                End If
                            End With
                        End If
                End Select
            End If
        Catch ex As Exception
        End Try
        Return True
    End Function

End Class

''' <summary>A name that differs between the two files</summary>
<Serializable, System.Runtime.InteropServices.ComVisible(False)>
Public Class ResultName : Inherits ObservableBase : Implements IResult

    ''' <summary>
    ''' Holds one name per side, where entry 0 feeds Source and entry 1 feeds Target in the
    ''' constructor; either entry may be Nothing when the name exists on one side only.
    ''' </summary>
    Private ReadOnly _np As Pair.NameSide()
    Private _Refs As RefPair
    Private _Type As ResultType
    Private _Status As ResultStatus
    ''' <summary>
    ''' Fixed at 1 because each ResultName stands for a single name.
    ''' </summary>
    Private _Count As Integer = 1
    Private _Source As ResultSide
    Private _Target As ResultSide

#Region " Extended for diff Names "

    Default Friend ReadOnly Property Item(id As SideID) As Pair.NameSide
        Get
            ' Indexes the name array with the numeric value of the side id.
            Return _np(CInt(id))
        End Get
    End Property

    Public ReadOnly Property IsGlobal As Boolean
        Get
            ' With both names present, the result is global only if both are; with one present,
            ' that name decides; with neither, False.
            Return If(_np(0) IsNot Nothing AndAlso _np(1) IsNot Nothing, _np(0).IsGlobal AndAlso _np(1).IsGlobal,
                   If(_np(0) IsNot Nothing, _np(0).IsGlobal,
                   If(_np(1) IsNot Nothing, _np(1).IsGlobal, False)))
        End Get
    End Property

    Public ReadOnly Property ID As SideID Implements IResult.ID
        Get
            ' Both names present gives lnk, only the first gives src, and anything else gives tgt,
            ' including the case where both are Nothing.
            Return If(_np(0) IsNot Nothing,
                   If(_np(1) IsNot Nothing, SideID.lnk, SideID.src),
                   SideID.tgt)
        End Get
    End Property

#End Region

#Region " Standard Properties Interface "

    Public ReadOnly Property Refs As RefPair Implements IResult.Refs
        Get
            Return _Refs
        End Get
    End Property
    Public ReadOnly Property Type As ResultType Implements IResult.Type
        Get
            Return _Type
        End Get
    End Property
    Public ReadOnly Property Status As ResultStatus Implements IResult.Status
        Get
            Return _Status
        End Get
    End Property
    Public ReadOnly Property Count As Integer Implements IResult.Count
        Get
            Return _Count
        End Get
    End Property

#End Region

#Region " Standard Sides Interface "

    Public ReadOnly Property Source As ResultSide Implements IResult.Source
        Get
            Return _Source
        End Get
    End Property
    Public ReadOnly Property Target As ResultSide Implements IResult.Target
        Get
            Return _Target
        End Get
    End Property

#End Region

#Region "Creation & Destruction"

    Friend Sub New(map As MapItem, np As Pair.NameSide(), type As ResultType)
        _Refs = New RefPair(map, 1, 1)
        _np = np
        _Type = type
        ' The null-conditional passes Nothing as the key for a side that has no name.
        _Source = New ResultSource(Me, np(0)?.RefA1, False)
        _Target = New ResultTarget(Me, np(1)?.RefA1, False)
    End Sub

#End Region

    ''' <summary>
    ''' Name differences offer no cell selection and no update, so both methods do nothing.
    ''' </summary>
    Public Sub DoSelect() Implements IResult.DoSelect
    End Sub

    Public Sub DoUpdate(idToUpdate As SideID) Implements IResult.DoUpdate
    End Sub

    Public Shadows Function [ToString]() As String Implements IResult.ToString
        Return String.Format("Type{1,9:x8}{2,2}{0}{3,16}|{4,-16}{0}{5,-20}:{6,-20}", vbTab, CInt(Type), CInt(ID), Source.Adr, Target.Adr, Source.Val, Target.Val)
    End Function

    ''' <summary>
    ''' Name differences are never hidden by the row or column filters.
    ''' </summary>
    Public Function Filter(s As Settings) As Boolean Implements IResult.Filter
        Return True
    End Function

End Class

''' <summary>Counters (or list) of all kinds of differences.</summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class ResultCounts : Inherits ObservableBase
    Private ReadOnly res As Results
    ''' <summary>
    ''' Counts keyed by result type and side, so one type can hold separate source, target and link
    ''' totals.
    ''' </summary>
    Private dic As New Dictionary(Of (ResultType, SideID), Integer)
    ''' <summary>
    ''' Starts at the largest value so every type is shown until Clear or Refresh lowers it.
    ''' </summary>
    Private maxType As ResultType = CType(Integer.MaxValue, ResultType)

    Friend Sub New(parent As Results)
        res = parent
    End Sub

    Public ReadOnly Property Sheets As String
        Get
            Return GetStr(ResultType.MissingWks)
        End Get
    End Property
    Public ReadOnly Property Cols As String
        Get
            Return GetStr(ResultType.MissingCol)
        End Get
    End Property
    Public ReadOnly Property Rows As String
        Get
            Return GetStr(ResultType.MissingRow)
        End Get
    End Property
    Public ReadOnly Property DupsRec As String
        Get
            Return GetStr(ResultType.DuplicateRec)
        End Get
    End Property
    Public ReadOnly Property DupsKey As String
        Get
            Return GetStr(ResultType.DuplicateKey)
        End Get
    End Property
    Public ReadOnly Property Contents As String
        Get
            Return GetStr(ResultType.DifferentContent)
        End Get
    End Property
    Public ReadOnly Property Values As String
        Get
            Return GetStr(ResultType.DifferentValue)
        End Get
    End Property
    Public ReadOnly Property Names As String
        Get
            Return GetStr(ResultType.DifferentName)
        End Get
    End Property
    Public ReadOnly Property Comments As String
        Get
            Return GetStr(ResultType.DifferentComment)
        End Get
    End Property
    Public ReadOnly Property Formats As String
        Get
            Return GetStr(ResultType.DifferentFormat)
        End Get
    End Property
    Public ReadOnly Property Totals As String
        Get
            ' Adds up every type and side, regardless of maxType.
            Return dic.Values.Sum().ToString()
        End Get
    End Property

    ''' <summary>
    ''' Merges another counter into this one entry by entry, adding to existing keys and creating
    ''' missing ones.
    ''' </summary>
    Friend Sub Add(other As ResultCounts)
        For Each entry As KeyValuePair(Of (ResultType, SideID), Integer) In other.dic
            If dic.ContainsKey(entry.Key) Then
                dic(entry.Key) += entry.Value
            Else
                dic(entry.Key) = entry.Value
            End If
        Next
    End Sub
    Friend Sub Add(t As ResultType, id As SideID, cnt As Integer)
        Dim key = (t, id)
        If dic.ContainsKey(key) Then
            dic(key) += cnt
        Else
            dic(key) = cnt
        End If
    End Sub
    Public Sub Clear(Optional Silent As Boolean = False)
        ' Setting the limit to NotSet makes GetStr return empty strings for types above NotSet
        ' until Refresh sets a new limit.
        maxType = ResultType.NotSet
        dic.Clear()
        If Not Silent Then Notify()
    End Sub
    Public Sub Refresh(typ As ResultType)
        ' Silent avoids a second notification, because this method notifies once the dictionary
        ' has been rebuilt.
        Clear(True)
        maxType = typ
        ' Rebuilds the dictionary from the results returned for NotSet, grouping by type and side
        ' and summing each result's Count; for example, two missing-row results on the source side
        ' with counts 3 and 2 give ((MissingRow, src), 5).
        dic = res(ResultType.NotSet).GroupBy(Function(e As IResult) (e.Type, e.ID)) _
            .ToDictionary(Function(g) g.Key, Function(g) g.Sum(Function(e As IResult) e.Count))
        Notify()
    End Sub
    Public Sub Notify()
        ' An empty property name tells bound clients that all properties may have changed, so
        ' every count string is read again.
        OnPropertyChanged(String.Empty)
    End Sub
    Friend Function GetCnt(t As ResultType) As Integer
        Return GetCnt(t, SideID.src) + GetCnt(t, SideID.tgt) + GetCnt(t, SideID.lnk)
    End Function
    Friend Function GetCnt(t As ResultType, id As SideID) As Integer
        Dim cnt As Integer
        ' TryGetValue leaves cnt at 0 for a missing key, so absent entries count as zero.
        dic.TryGetValue((t, id), cnt)
        Return cnt
    End Function
    Friend Function GetSum() As Integer
        Return dic.Values.Sum()
    End Function
    Private Function GetStr(t As ResultType) As String
        ' Types above maxType display as empty, so only types up to the chosen level appear.
        If t > maxType Then
            Return String.Empty
        ElseIf (t And ResultType.IsContents) = 0 Then
            Dim i As Integer = GetCnt(t, SideID.src)
            Dim i2 As Integer = GetCnt(t, SideID.tgt)
            Return If(i + i2 = 0, "-", $"{i}|{i2}")
        ElseIf t = ResultType.DifferentName Then
            Dim i As Integer = GetCnt(ResultType.DifferentName)
            ' When there is no pair or the pair's IDX is 1, names are split as "global|local":
            ' e.g. 5 name results of which 2 are global give "2|3".
            If res IsNot Nothing AndAlso (res.Pair Is Nothing OrElse res.Pair.IDX = 1) Then
                Dim i2 As Integer = (From r In res(ResultType.DifferentName) Select DirectCast(r, ResultName)).Count(Function(n) n.IsGlobal)
                Return $"{i2}|{i - i2}"
            Else
                ' The format "0;0;\-" prints zero as "-" and a negative number without its sign.
                Return i.ToString("0;0;\-")
            End If
        Else
            ' Other content types are counted on the link side only.
            Return GetCnt(t, SideID.lnk).ToString("0;0;\-")
        End If
    End Function

    ''' <summary>
    ''' Scans types in a fixed order and returns the first type that has an entry for any side, or
    ''' NotSet when none has; an entry counts even when its value is zero.
    ''' </summary>
    Friend Function FirstType() As ResultType
        For Each t As ResultType In {ResultType.DifferentContent, ResultType.DuplicateRec, ResultType.DuplicateKey, ResultType.MissingCol, ResultType.MissingRow,
                                     ResultType.DifferentValue, ResultType.DifferentFormat, ResultType.DifferentComment, ResultType.DifferentName}
            For Each id As SideID In {SideID.src, SideID.tgt, SideID.lnk}
                If dic.ContainsKey((t, id)) Then Return t
            Next
        Next
        Return ResultType.NotSet
    End Function

End Class
