Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Where one result sits on both sides: a map item plus a 1-based row and column position inside
''' it. Row, Col and A1 give absolute sheet positions.
''' </summary>
<Serializable, ComVisible(False)>
Public Class RefPair

    Friend ReadOnly mapItm As Linkers.MapItem
    Friend ReadOnly rowPos As Integer
    Friend ReadOnly colPos As Integer

    Friend Sub New(map As Linkers.MapItem, rowPos As Integer, colPos As Integer)
        Me.mapItm = map
        Me.rowPos = rowPos
        Me.colPos = colPos
    End Sub

    ''' <summary>
    ''' The absolute sheet row. A row-less item (a whole column) starts at the range's first row.
    ''' With clamp, a position past the side's range (a row missing on that side) gives its last
    ''' row.
    ''' </summary>
    Public Function Row(id As SideID, Optional clamp As Boolean = False) As Integer
        With mapItm.lst
            ' Long: a side an item lacks holds Integer.MaxValue as its position.
            Dim pos As Long = CLng(If(mapItm.row Is Nothing, 1, mapItm.row.pos(id))) + rowPos - 1
            If clamp Then pos = Math.Max(1, Math.Min(pos, .rowMax(id) - 1))
            Return CInt(Math.Min(.rowOffset(id) + pos, Integer.MaxValue))
        End With
    End Function

    Public Function Col(id As SideID, Optional clamp As Boolean = False) As Integer
        With mapItm.lst
            Dim pos As Long = CLng(If(mapItm.col Is Nothing, 1, mapItm.col.pos(id))) + colPos - 1
            If clamp Then pos = Math.Max(1, Math.Min(pos, .colMax(id) - 1))
            Return CInt(Math.Min(.colOffset(id) + pos, Integer.MaxValue))
        End With
    End Function

    ''' <summary>(col &lt;&lt; 32) + row of the source, comparable with ResultGroup.Seq.</summary>
    Public ReadOnly Property ColRow As Long
        Get
            Return (CLng(Col(SideID.src)) << 32) + Row(SideID.src)
        End Get
    End Property

    Public ReadOnly Property RowCol As Long
        Get
            Return (CLng(Row(SideID.src)) << 32) + Col(SideID.src)
        End Get
    End Property

    Public ReadOnly Property SortTypeCol As Long
        Get
            Return ColRow
        End Get
    End Property

    Public ReadOnly Property SortTypeRow As Long
        Get
            Return RowCol
        End Get
    End Property

    ''' <summary>
    ''' With whole, the item's block on that side (the cells of a missing row or column);
    ''' otherwise, and always for a cell of a linked block, the one cell of this result. Entire
    ''' widens the block to the sheet's entire rows or columns of a row or column item.
    ''' </summary>
    Public Function Ranges(id As SideID, whole As Boolean, entire As Boolean) As Excel.Range
        Dim rng As Excel.Range = mapItm(id)
        If rng Is Nothing Then Return Nothing
        If TypeOf mapItm Is Linkers.LnkMapItem Then Return CType(rng.Cells(rowPos, colPos), Excel.Range)
        If Not whole Then Return CType(rng.Cells(If(mapItm.row Is Nothing, rowPos, 1), If(mapItm.col Is Nothing, colPos, 1)), Excel.Range)
        If entire AndAlso TypeOf mapItm Is Linkers.RowMapItem Then Return rng.EntireRow
        If entire AndAlso TypeOf mapItm Is Linkers.ColMapItem Then Return rng.EntireColumn
        Return rng
    End Function

    ''' <summary>
    ''' The address of this result on side id. full (the hyperlink report's AdrFull) gets no sheet name: the report's Link name before it already ends in '<sheet>'!.
    ''' </summary>
    Public Function A1(id As SideID, Abs As Boolean, full As Boolean) As String
        Dim r As Integer = Row(id, True)
        Dim c As Integer = Col(id, True)
        Dim adr As String
        If TypeOf mapItm Is Linkers.RowMapItem Then
            Dim n As Integer = Math.Max(1, mapItm.Len(mapItm.ID))
            adr = If(Abs, "$", "") & r & ":" & If(Abs, "$", "") & (r + n - 1)
        ElseIf TypeOf mapItm Is Linkers.ColMapItem Then
            Dim n As Integer = Math.Max(1, mapItm.Len(mapItm.ID))
            adr = If(Abs, "$", "") & ColumnLetter(c) & ":" & If(Abs, "$", "") & ColumnLetter(c + n - 1)
        Else
            adr = If(Abs, "$", "") & ColumnLetter(c) & If(Abs, "$", "") & r
        End If
        Return adr
    End Function

End Class
