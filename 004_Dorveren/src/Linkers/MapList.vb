Option Explicit On
Option Strict On
Option Infer Off

Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports Dorveren.Base
Imports Range = Microsoft.Office.Interop.Excel.Range
Imports XlInsertFormatOrigin = Microsoft.Office.Interop.Excel.XlInsertFormatOrigin
Imports XlInsertShiftDirection = Microsoft.Office.Interop.Excel.XlInsertShiftDirection
Imports XlDeleteShiftDirection = Microsoft.Office.Interop.Excel.XlDeleteShiftDirection

Namespace Linkers
    ''' <summary>
    ''' Maps both sides of a pair: one item per unlinked column, one per unlinked row, and one per
    ''' pairing of a linked row with a linked column. Every two-element array here is indexed by
    ''' side, 0 or 1.
    ''' </summary>
    <Serializable()> <Diagnostics.DebuggerDisplay("Count = {count}"), ComVisible(False)>
Friend Class MapList : Inherits Collections.Generic.List(Of MapItem)
    Protected Friend ReadOnly rng(1) As Range
    Protected Friend ReadOnly colOffset(1), rowOffset(1), colMax(1), rowMax(1) As Integer
    Friend ReadOnly pair As Pair, cols As LineList, rows As LineList
    Friend ReadOnly colsEnd As Line, rowsEnd As Line
    Friend colPrimary As New LinkList
    Friend colSecondary As New LinkList
    Friend ReadOnly colsShifted As Boolean
    Friend ReadOnly rowsShifted As Boolean

    Friend Sub New(ByVal pair As Pair, ByVal rows As LineList, ByVal cols As LineList)
        ' Initialize
        Me.pair = pair : Me.rows = rows : Me.cols = cols
        For idx As Integer = 0I To 1I
            rng(idx) = pair(CType(idx, SideID)).Range
            With rng(idx)
                ' For a range at C5 spanning 4 columns and 10 rows: colOffset is 2, rowOffset is
                ' 4, colMax is 5 and rowMax is 11. Max is one past the last relative line, and the
                ' Update methods use it as the append position.
                colOffset(idx) = .Column - 1I : rowOffset(idx) = .Row - 1I : colMax(idx) = .Columns.Count + 1I : rowMax(idx) = .Rows.Count + 1I
            End With
        Next
        ' Used by Locate when no linked line reaches a position. Its per-side value is offset plus
        ' count, so for C5 with 4 columns it is 2 + 5 - 1 = 6.
        Me.colsEnd = New Line(colOffset(0) + colMax(0) - 1I, colOffset(1) + colMax(1) - 1I, 1I, 1I) : Me.rowsEnd = New Line(rowOffset(0) + rowMax(0) - 1I, rowOffset(1) + rowMax(1) - 1I, 1I, 1I)
        ' Different origins always count as shifted. With equal origins, it is shifted only if
        ' some line has different lengths on the two sides.
        Me.colsShifted = If(colOffset(0) = colOffset(1), cols.Any(Function(e) e.len(0) <> e.len(1)), True)
        Me.rowsShifted = If(rowOffset(0) = rowOffset(1), rows.Any(Function(e) e.len(0) <> e.len(1)), True)

        ' Add unlinked columns
        For Each col As Line In cols.Where(Function(e) Not e.IsLinked)
            Me.Add(Nothing, col)
        Next
        ' Add unlinked rows
        For Each row As Line In rows.Where(Function(e) Not e.IsLinked)
            Me.Add(row, Nothing)
        Next
        ' Add linked columns
        For Each col As Line In cols.Where(Function(e) e.IsLinked)
            ' Add linked rows of each linked column
            For Each row As Line In rows.Where(Function(e) e.IsLinked)
                ' Builds the cross product: with 3 linked columns and 4 linked rows this adds 12
                ' items.
                Me.Add(row, col)
            Next
        Next
    End Sub

#Region " Add "

    Private Overloads Sub Add(ByVal row As Line, ByVal col As Line)
        Dim item As MapItem
        If row IsNot Nothing AndAlso col IsNot Nothing Then
            item = New LnkMapItem(Me, row, col)
        ElseIf row IsNot Nothing Then
            ' A row-only item belongs to the side where its length is not zero. Side 1 is used
            ' when side 0 has length zero.
            item = New RowMapItem(Me, row, CType(If(row.len(0) <> 0I, 0I, 1I), SideID))
        Else
            item = New ColMapItem(Me, col, CType(If(col.len(0) <> 0I, 0I, 1I), SideID))
        End If

        Me.Add(item)
    End Sub

#End Region

#Region " Locate "

    ''' <summary>Returns the other side's reference based on the input reference.</summary>
    ''' <param name="id">Side of the input reference.</param>
    ''' <param name="rp">Input reference to parse.</param>
    Friend Function Locate(ByVal id As SideID, ByVal rp As RefParser) As RefParser
        ' Initialize
        Dim oppo As RefParser = rp.Clone(), _pos As Integer() = DirectCast(rp.Pos.Clone, Integer())
        ' Each set position is made relative to this side's origin on a copy, so the input is
        ' never changed. It is matched to the first linked line whose end reaches it, or to the
        ' end sentinel. It is moved by that line's start difference only if it does not lie in the
        ' gap before the line. Zero means unset and is left alone.
        Dim line As Line

        ' Left: Is left positon reference set?
        If rp.Pos(0) <> 0I Then
            ' Adjust position if column is behind the origin
            If colOffset(id) <> 0I Then _pos(0) -= colOffset(id)

            ' Find last same or previous column
            line = cols.Find(Function(e) e.IsLinked AndAlso e.End(id) >= _pos(0)) : If line Is Nothing Then line = colsEnd

            ' Left: Does last same or previous column not end before the original column AND opposite position after shift?
            If _pos(0) >= line.pos(id) Then
                ' Adjust reference
                oppo.Pos(0) += line.pos(1I - id) - line.pos(id)
            End If
        End If

        ' Right: Is right positon reference set?
        If rp.Pos(2) <> 0I Then
            ' Adjust position if column is behind the origin
            If colOffset(id) <> 0I Then _pos(2) -= colOffset(id)

            ' Find last same or previous column
            line = cols.Find(Function(e) e.IsLinked AndAlso e.End(id) >= _pos(2)) : If line Is Nothing Then line = colsEnd

            ' Right: Does last same or previous column not end before the original column AND opposite position after shift?
            If _pos(2) >= line.pos(id) Then
                ' Adjust reference
                oppo.Pos(2) += line.pos(1I - id) - line.pos(id)
            End If
        End If

        ' Top: Is top positon reference set?
        If rp.Pos(1) <> 0I Then
            ' Adjust position if row is behind the origin
            If rowOffset(id) <> 0I Then _pos(1) -= rowOffset(id)

            ' Find last same or previous row
            line = rows.Find(Function(e) e.IsLinked AndAlso e.End(id) >= _pos(1)) : If line Is Nothing Then line = rowsEnd

            ' Top: Does last same or previous row not end before the original row AND opposite position after shift?
            If _pos(1) >= line.pos(id) Then
                ' Adjust reference
                oppo.Pos(1) += line.pos(1I - id) - line.pos(id)
            End If
        End If

        ' Bottom: Is bottom positon reference set?
        If rp.Pos(3) <> 0I Then
            ' Adjust position if row is behind the origin
            If rowOffset(id) <> 0I Then _pos(3) -= rowOffset(id)

            ' Find last same or previous row
            line = rows.Find(Function(e) e.IsLinked AndAlso e.End(id) >= _pos(3)) : If line Is Nothing Then line = rowsEnd

            ' Bottom: Does last same or previous row not end before the original row AND opposite position after shift?
            If _pos(3) >= line.pos(id) Then
                ' Adjust reference
                oppo.Pos(3) += line.pos(1I - id) - line.pos(id)
            End If
        End If
        ' Return adjusted reference of opposite side
        Return oppo
    End Function

#End Region

#Region " IsMapped "

    ''' <summary>
    ''' Position must lie within 0..Max on this side. The column and row found are the last ones
    ''' starting at or before it with nonzero length on this side, so lines present only on the
    ''' other side are skipped.
    ''' </summary>
    Friend Function IsMapped(ByVal id As SideID, ByVal rowPos As Integer, ByVal colPos As Integer, ByRef itm As MapItem, ByRef rowIdx As Integer, ByRef colIdx As Integer) As Boolean
        ' Is position valid?
        If Not rowPos < 0I AndAlso rowPos <= rowMax(id) AndAlso Not colPos < 0I AndAlso colPos <= colMax(id) Then
            ' Find index of last column before requested position
            Dim colIx As Integer = cols.FindLastIndex(Function(m) m.pos(id) <= colPos AndAlso m.len(id) > 0I)
            ' Found column?
            If colIx >= 0I Then
                ' Find index of last row before requested position
                Dim rowIx As Integer = rows.FindLastIndex(Function(m) m.pos(id) <= rowPos AndAlso m.len(id) > 0I)
                ' Found row?
                If rowIx >= 0I Then
                    ' Find index of accorronding map item
                    Dim idx As Integer = Me.FindIndex(Function(m) (m.row Is rows(rowIx) AndAlso m.col Is cols(colIx)))
                    ' Found map item?
                    If idx >= 0 Then
                        ' Return
                        itm = Me(idx) : rowIdx = rowPos - itm.row.pos(id) + 1I : colIdx = colPos - itm.col.pos(id) + 1I : Return True
                    End If
                End If
            End If
        End If
        ' On False, itm, rowIdx and colIdx are left as the caller passed them.
        Return False
    End Function

#End Region

#Region " UpdateCols "

    ''' <summary>
    ''' delta is the new length minus the old length. len above 0 inserts, len 0 deletes. A zero
    ''' delta does nothing and returns False, the same as a failed worksheet change.
    ''' </summary>
    Friend Function UpdateCols(ByVal line As Line, ByVal id As SideID, ByVal len As Integer) As Boolean
        ' Initialize
        Dim success As Boolean = False, delta As Integer = len - line.len(id)
        ' With no range address, or with the setting on, whole columns are inserted and deleted.
        Dim entireRange As Boolean = Me.pair(id).RangeAddr.Length = 0I OrElse My.Settings.UpdateEntireRange

        ' Shift needed?
        If Not delta = 0I Then
            If len > 0I Then
                ' Expand
                Dim pos As Integer = If(line.pos(id) = Integer.MaxValue, colMax(id), line.pos(id))
                ' Integer.MaxValue marks a line absent on this side, so it is appended at colMax.
                ' An append copies format from the left; any other insert copies it from the
                ' right.
                Dim insOrig As XlInsertFormatOrigin = If(pos = colMax(id), XlInsertFormatOrigin.xlFormatFromLeftOrAbove, XlInsertFormatOrigin.xlFormatFromRightOrBelow)
                ' Offset later passed to SetCachedColors: 1 when appending, otherwise minus the
                ' inserted count.
                Dim insShift As Integer = If(pos = colMax(id), 1I, -len)
                Dim colors As Dictionary(Of Integer, Range()) = Nothing

                ' Insert column
                Try
                    With rng(id).Worksheet
                        ' Colors are read before inserting, from the neighbour that supplies the
                        ' format. That is column 0 beside the block when appending, column 1
                        ' otherwise.
                        Dim _cols As Range = getCols(rng(id), pos, len)
                        ' Cache colors
                        If Me.pair.Results.Status.IsHighlighted Then colors = Me.pair.GetCachedColors(id, CType(If(insOrig = XlInsertFormatOrigin.xlFormatFromLeftOrAbove, _cols.Columns(0I), _cols.Columns(1I)), Range))
                        ' Filtered sheets, tables and entire-range mode get whole-column inserts;
                        ' the rest shift only cells inside the range.
                        If entireRange OrElse .AutoFilterMode OrElse .FilterMode OrElse _cols.ListObject IsNot Nothing Then
                            ' Special column type...
                            _cols.EntireColumn.Insert(XlInsertShiftDirection.xlShiftToRight, insOrig)
                        Else
                            _cols.Insert(XlInsertShiftDirection.xlShiftToRight, insOrig)
                        End If
                    End With
                    success = True
                Catch ex As Exception
                    ' Returning here leaves lines, DB fields and colMax exactly as before the
                    ' insert.
                    Return False
                End Try
                ' Shift position an length
                If Not line.pos(id) = pos Then line.pos(id) = pos
                If Not line.len(id) = len Then line.len(id) = len
                ' Recalculate range
                If line.pos(id) = 1I Then
                    ' Index is 1
                    Dim _cols As Range = getCols(rng(id), 1I - (line.pos(id) + line.len(id) - 1I), line.len(id))
                    ' At position 1 the new columns lie left of the old first column. The start is
                    ' 1 - len, so for 2 columns it is -1.
                    rng(id) = pair(id).RangeAdjust(_cols)
                    _cols = Nothing
                ElseIf line.pos(id) > rng(id).Columns.Count Then
                    ' Column is shifted
                    Dim _cols As Range = getCols(rng(id), line.pos(id), line.len(id))
                    ' An append lies beyond the current columns, so the range is widened to
                    ' include it.
                    rng(id) = pair(id).RangeAdjust(_cols)
                    _cols = Nothing
                End If

                ' Shift affected columns
                Try
                    ' This also moves the line itself, since its pos equals pos, so the next line
                    ' puts it back. Absent lines, marked MaxValue, are never shifted.
                    For Each _line As Line In cols.Where(Function(e) e.pos(id) >= pos AndAlso e.pos(id) <> Integer.MaxValue).ToList : _line.pos(id) += delta : Next
                    line.pos(id) = pos
                Catch ex As Exception
                End Try

                ' DB: Shift affected result fields
                If Me.pair.IsDB Then
                    ' This side's fields are shifted by Idx and the other side's by IdxOppo. The
                    ' placeholder is added afterwards so it is not shifted itself.
                    For Each _field As DBItem In Me.pair.Results.DBFlds(id).Where(Function(e) e.Idx >= pos AndAlso e.Idx <> Integer.MaxValue).ToList : _field.Idx += delta : Next
                    For Each _field As DBItem In Me.pair.Results.DBFlds(CType(1I - id, SideID)).Where(Function(e) e.IdxOppo >= pos AndAlso e.IdxOppo <> Integer.MaxValue).ToList : _field.IdxOppo += delta : Next
                    ' Insert empty field
                    Me.pair.Results.DBFlds(id).Add(New DBItem(pos, "NEW"))
                End If
                ' Restore colors
                If Me.pair.Results.Status.IsHighlighted AndAlso Not colors Is Nothing Then Me.pair.SetCachedColors(id, colors, 0I, insShift, len)

            ElseIf len = 0I Then
                ' Delete column
                With rng(id).Worksheet
                    Try
                        Dim _cols As Range = getCols(rng(id), line.pos(id), line.len(id))
                        ' Table columns are deleted through ListColumns by their 1-based index
                        ' within the data body.
                        If Not entireRange AndAlso _cols.ListObject IsNot Nothing Then
                            ' It's a list column
                            Dim _col As Integer = GetListColIndex(_cols)
                            Dim _list As Microsoft.Office.Interop.Excel.ListObject = _cols.ListObject
                            For idx As Integer = 1 To line.len(id) : _list.ListColumns(_col).Delete() : Next
                        ElseIf entireRange OrElse .AutoFilterMode OrElse .FilterMode OrElse My.Settings.UpdateEntireRange Then
                            ' It's a special column type...
                            _cols.EntireColumn.Delete()
                        Else
                            ' It's a data column
                            _cols.Delete(XlDeleteShiftDirection.xlShiftToLeft)
                        End If
                        success = True
                    Catch ex As Exception
                        Return False
                    End Try
                End With
                ' Check index position
                If line.pos(id) = 1I Then
                    ' Index is 1
                ElseIf line.pos(id) + line.len(id) >= rng(id).Columns.Count Then
                    ' Last column shifted
                Else
                    ' Intermediate columns shifted
                End If

                ' Shift affected columns & set index
                Dim pos As Integer = line.pos(id)
                ' Shift affected columns
                For Each col As Line In cols.Where(Function(e) e.pos(id) >= pos AndAlso e.pos(id) <> Integer.MaxValue).ToList : col.pos(id) = If(col.pos(id) + delta > 0I, col.pos(id) + delta, Integer.MaxValue) : Next
                ' Delete column
                line.pos(id) = pos : line.len(id) = 0I

                ' DB: Remove affected result fields
                If Me.pair.IsDB Then
                    ' Free index
                    Me.pair.Results.DBFlds(id).RemoveAll(Function(f) f.Idx = pos)
                    ' Shift affected results fields
                    For Each field As DBItem In Me.pair.Results.DBFlds(id).Where(Function(f) f.Idx >= pos AndAlso f.Idx <> Integer.MaxValue).ToList : field.Idx = If(field.Idx + delta > 0I, field.Idx + delta, Integer.MaxValue) : Next
                    ' Any index that would fall to zero or below becomes Integer.MaxValue, the
                    ' absent marker; the column loop above uses the same rule. For example, pos 2
                    ' with delta -2 gives 0, so it becomes MaxValue. Only fields exactly at pos
                    ' are removed first.
                    For Each field As DBItem In Me.pair.Results.DBFlds(CType(1I - id, SideID)).Where(Function(f) f.IdxOppo >= pos AndAlso f.IdxOppo <> Integer.MaxValue).ToList : field.IdxOppo = If(field.IdxOppo + delta > 0I, field.IdxOppo + delta, Integer.MaxValue) : Next
                End If
            End If

            ' Shift affected end position
            Me.colMax(id) += delta
        End If
        ' True only when a worksheet insert or delete succeeded.
        Return success
    End Function

#End Region

#Region " UpdateRows "

    ''' <summary>
    ''' Same rules as UpdateCols, applied to rows, DBKeys and rowMax.
    ''' </summary>
    Friend Function UpdateRows(ByVal line As Line, ByVal id As SideID, ByVal len As Integer) As Boolean
        ' Initialize
        Dim success As Boolean = False, delta As Integer = len - line.len(id)
        Dim entireRange As Boolean = Me.pair(id).RangeAddr.Length = 0I OrElse My.Settings.UpdateEntireRange

        ' Shift needed?
        If Not delta = 0I Then
            If len > 0I Then
                ' Expand
                Dim pos As Integer = If(line.pos(id) = Integer.MaxValue, rowMax(id), line.pos(id))
                Dim insOrig As XlInsertFormatOrigin = If(pos = rowMax(id), XlInsertFormatOrigin.xlFormatFromLeftOrAbove, XlInsertFormatOrigin.xlFormatFromRightOrBelow)
                Dim insShift As Integer = If(pos = rowMax(id), 1I, -len)
                Dim colors As Dictionary(Of Integer, Range()) = Nothing

                ' Insert row
                Try
                    With rng(id).Worksheet
                        ' Colors come from row 0 beside the block when appending, row 1 otherwise,
                        ' and are read before the insert.
                        Dim _rows As Range = getRows(rng(id), pos, len)
                        ' Cache colors
                        If Me.pair.Results.Status.IsHighlighted Then colors = Me.pair.GetCachedColors(id, CType(If(insOrig = XlInsertFormatOrigin.xlFormatFromLeftOrAbove, _rows.Rows(0I), _rows.Rows(1I)), Range))
                        ' Check if end row (rows end line was shifted already so delta counts in THIS case!!!)
                        If Not entireRange AndAlso _rows.ListObject IsNot Nothing Then
                            ' It's a list row
                            Dim _row As Integer = GetListRowIndex(_rows)
                            ' Adds delta table rows, not len, each one inserted at the same list
                            ' index.
                            For idx As Integer = 1I To delta : _rows.ListObject.ListRows.Add(_row) : Next
                        ElseIf entireRange OrElse .AutoFilterMode OrElse .FilterMode OrElse My.Settings.UpdateEntireRange Then
                            ' It's a special row type...
                            _rows.EntireRow.Insert(XlInsertShiftDirection.xlShiftDown, insOrig)
                        Else
                            ' It's a data row
                            _rows.Insert(XlInsertShiftDirection.xlShiftDown, insOrig)
                        End If
                    End With
                    success = True
                Catch ex As Exception
                    ' Returning here leaves lines, DB keys and rowMax unchanged.
                    Return False
                End Try
                ' Shift position an length
                If Not line.pos(id) = pos Then line.pos(id) = pos
                If Not line.len(id) = len Then line.len(id) = len
                ' Recalculate range
                If line.pos(id) = 1I Then
                    ' Index is 1
                    Dim _rows As Range = getRows(rng(id), 1I - (line.pos(id) + line.len(id) - 1I), line.len(id))
                    rng(id) = pair(id).RangeAdjust(_rows)
                    _rows = Nothing
                ElseIf line.pos(id) > rng(id).Rows.Count Then
                    ' Row is shifted
                    Dim _rows As Range = getRows(rng(id), line.pos(id), line.len(id))
                    rng(id) = pair(id).RangeAdjust(_rows)
                    _rows = Nothing
                End If

                ' Shift affected rows
                Try
                    ' The line itself is moved too and reset on the next line; failures are
                    ' ignored, so positions may be only partly shifted.
                    For Each row As Line In rows.Where(Function(e) e.pos(id) >= pos AndAlso e.pos(id) <> Integer.MaxValue).ToList : row.pos(id) += delta : Next
                    line.pos(id) = pos
                Catch ex As Exception
                End Try

                ' DB: Shift affected result keys
                If Me.pair.IsDB Then
                    ' Key shifting errors are swallowed, so the row change stays in effect.
                    Try
                        For Each key As DBItem In pair.Results.DBKeys(id).Where(Function(e) e.Idx >= pos AndAlso e.Idx <> Integer.MaxValue).ToList : key.Idx += delta : Next
                        For Each key As DBItem In pair.Results.DBKeys(CType(1I - id, SideID)).Where(Function(e) e.IdxOppo >= pos AndAlso e.IdxOppo <> Integer.MaxValue).ToList : key.IdxOppo += delta : Next
                        ' Insert empty key
                        Me.pair.Results.DBKeys(id).Add(New DBItem(pos, "NEW") With {.IdxOppo = line.pos(1I - id)})
                    Catch ex As Exception

                    End Try
                End If
                ' Restore colors
                If Me.pair.Results.Status.IsHighlighted AndAlso Not colors Is Nothing Then Me.pair.SetCachedColors(id, colors, insShift, 0I, len)
            ElseIf len = 0I Then
                ' Delete row
                With rng(id).Worksheet
                    Try
                        Dim _rows As Range = getRows(rng(id), line.pos(id), line.len(id))
                        If Not entireRange AndAlso _rows.ListObject IsNot Nothing Then
                            ' It's a list row
                            Dim _row As Integer = GetListRowIndex(_rows)
                            ' Table rows are deleted through ListRows by their 1-based index
                            ' within the data body.
                            Dim _list As Microsoft.Office.Interop.Excel.ListObject = _rows.ListObject
                            For idx As Integer = 1 To line.len(id) : _list.ListRows(_row).Delete() : Next
                        ElseIf entireRange OrElse .AutoFilterMode OrElse .FilterMode Then
                            ' It's a special row type...
                            _rows.EntireRow.Delete()
                        Else
                            ' It's a data row
                            _rows.Delete(XlDeleteShiftDirection.xlShiftUp)
                        End If
                        success = True
                    Catch ex As Exception
                        Return False
                    End Try
                End With
                ' Check index position
                If line.pos(id) = 1I Then
                    ' Index is 1
                ElseIf line.pos(id) >= rng(id).Rows.Count Then
                    ' Last row shifted
                Else
                    ' Intermediate rows shifted
                End If

                ' Shift affected linked rows & set index
                Dim pos As Integer = line.pos(id)
                ' Rows falling to zero or below become Integer.MaxValue, like columns; errors are
                ' ignored.
                Try : For Each row As Line In rows.Where(Function(e) e.pos(id) >= pos AndAlso e.pos(id) <> Integer.MaxValue).ToList : row.pos(id) = If(row.pos(id) + delta > 0I, row.pos(id) + delta, Integer.MaxValue) : Next : Catch : End Try
                ' Delete row
                line.pos(id) = pos : line.len(id) = 0I

                ' DB: Remove affected result keys
                Try
                    If Me.pair.IsDB Then
                        ' Free index
                        Me.pair.Results.DBKeys(id).RemoveAll(Function(k) k.Idx = pos)
                        ' Shift affected key index
                        For Each key As DBItem In pair.Results.DBKeys(id).Where(Function(e) e.Idx >= pos AndAlso e.Idx <> Integer.MaxValue).ToList : key.Idx = If(key.Idx + delta > 0I, key.Idx + delta, Integer.MaxValue) : Next
                        ' Only the key at exactly pos is removed; later keys on this side shift by
                        ' Idx, and the other side's keys by IdxOppo.
                        For Each key As DBItem In pair.Results.DBKeys(CType(1I - id, SideID)).Where(Function(e) e.IdxOppo >= pos AndAlso e.IdxOppo <> Integer.MaxValue).ToList : key.IdxOppo = If(key.IdxOppo + delta > 0I, key.IdxOppo + delta, Integer.MaxValue) : Next
                    End If
                Catch ex As Exception

                End Try
            End If
            ' Shift affected end position
            Me.rowMax(id) += delta
        End If
        Return success
    End Function

#End Region

#Region " GetXXXIndex "

    ''' <summary>
    ''' Returns the 1-based column within the table's data body, or 0 outside it. With the body
    ''' starting at column D, column F gives 3.
    ''' </summary>
    Private Function GetListColIndex(ByVal col As Range) As Integer
        ' Section (3.2.9.70 ListColumn Type (Spreadsheet ML) [MS-XLS] - v20080724)
        ' Section (2.4.260 ST_ColID Cell Reference (Part 4)) is NOT included into Excel ListObject's ListColumns.Item() function, so workaround is used.
        Dim _data As Range = col.ListObject.DataBodyRange
        ' Check arguments
        Return If(My.Globals.xl.Intersect(col, _data) Is Nothing, 0I, col.Column - _data.Column + 1I)
    End Function

    ''' <summary>
    ''' Returns the 1-based row within the table's data body, or 0 outside it. With the body
    ''' starting at row 5, row 9 gives 5.
    ''' </summary>
    Private Function GetListRowIndex(ByVal row As Range) As Integer
        ' Workaround like mentioned before (but I didn't found a citation)
        Dim _data As Range = row.ListObject.DataBodyRange
        ' Check arguments
        Return If(My.Globals.xl.Intersect(row, _data) Is Nothing, 0I, row.Row - _data.Row + 1I)
    End Function

#End Region

#Region " Dump "

    ' For debugging...
    Private Sub Dump()
        For Each col As Line In cols : Next
        For Each row As Line In rows : Next
    End Sub

#End Region

End Class
End Namespace
