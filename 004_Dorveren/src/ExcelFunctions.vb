' Helpers over the Excel interop object model: finding the rectangle that actually holds data,
' comments and merged cells on a worksheet, locating cells by format or by center-across-selection
' spans, reading a range's values or formulas into a 1-based two-dimensional Object array,
' converting between column letters and numbers, and normalizing the values read. UsedRangeData
' narrows Worksheet.UsedRange with CountA, then widens the result through UsedRangeFindComments
' and RangeCombine. ResetFind runs after the comment searches because Excel keeps Find options
' between calls. ReadExcelData passes its array through GetCleanValues, CleanValues and
' CleanValue, which rewrite the elements in place.
Option Explicit On
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Imports System.Text
Imports Dorveren.Com

Module ExcelFunctions
    Public Function ExcelErrorName(e As XLVBError) As String
        Try
            ' The resource key is the enum's type name, an underscore and the member name. A key
            ' with no resource gives Nothing from ResourceManager.GetString. Only an exception
            ' during the lookup yields "#ERROR#".
            Return My.Resources.ResourceManager.GetString(TypeName(e) & "_" & e.ToString)
        Catch ex As Exception
            Return "#ERROR#"
        End Try
    End Function


    ''' <summary>
    ''' Returns the smallest rectangle inside UsedRange that holds non-empty cells, widened to
    ''' include comments and merged blocks at its right and bottom edges. Any failure along the way
    ''' returns the plain UsedRange.
    ''' </summary>
    Public Function UsedRangeData(wks As Worksheet) As Excel.Range
        Dim xlRng As Excel.Range
        Dim xlRngU As Excel.Range = wks.UsedRange

        Try
            Dim xlApp As Excel.Application = wks.Application
            Dim xlFunc As WorksheetFunction = xlApp.WorksheetFunction
            ' A single-cell UsedRange cannot be narrowed, so it is returned as is.
            If xlRngU.CountLarge = 1 Then
                Return xlRngU
            End If
            Dim tR, bR, lC, rC As Excel.Range
            ' When CountA finds nothing, the result falls back to one cell rather than an empty
            ' range.
            If xlFunc.CountA(xlRngU) = 0 Then
                xlRng = xlRngU.FirstCell
            Else
                Dim HalfRange As Excel.Range = xlRngU
                Dim CurrentRange As Excel.Range
                ' Keeps HalfTop whenever CountA finds data there, otherwise takes HalfBottom. It
                ' repeats until one row is left, which is the topmost row holding data.
                While HalfRange.Rows.Count > 1
                    CurrentRange = HalfRange.HalfTop()
                    If xlFunc.CountA(CurrentRange) > 0 Then HalfRange = CurrentRange Else HalfRange = HalfRange.HalfBottom()
                End While
                tR = HalfRange

                HalfRange = xlRngU
                ' Same search mirrored so that the lower part wins, which ends on the bottommost
                ' row holding data.
                While HalfRange.Rows.Count > 1
                    CurrentRange = HalfRange.HalfBottom()
                    If xlFunc.CountA(CurrentRange) > 0 Then HalfRange = CurrentRange Else HalfRange = HalfRange.HalfTop()
                End While
                bR = HalfRange

                HalfRange = xlRngU
                ' The column searches work like the row searches. Preferring HalfLeft finds the
                ' leftmost column with data; the next loop prefers HalfRight and finds the
                ' rightmost.
                While HalfRange.Columns.Count > 1
                    CurrentRange = HalfRange.HalfLeft()
                    If xlFunc.CountA(CurrentRange) > 0 Then HalfRange = CurrentRange Else HalfRange = HalfRange.HalfRight()
                End While
                lC = HalfRange

                HalfRange = xlRngU
                While HalfRange.Columns.Count > 1
                    CurrentRange = HalfRange.HalfRight()
                    If xlFunc.CountA(CurrentRange) > 0 Then HalfRange = CurrentRange Else HalfRange = HalfRange.HalfLeft()
                End While
                rC = HalfRange

                ' Worksheet.Range(a, b) spans the rectangle between two corner cells in either
                ' order, so these swaps leave the final block unchanged.
                If tR.Row < bR.Row Then
                    CurrentRange = bR
                    bR = tR
                    tR = CurrentRange
                End If
                If lC.Column < rC.Column Then
                    CurrentRange = rC
                    rC = lC
                    lC = CurrentRange
                End If

                Dim UsedRangeRows As Excel.Range
                Dim UsedRangeColumns As Excel.Range
                ' Each corner is where a found row meets a found column. With UsedRange A1:F20 and
                ' data only in C5:D9, the corners are C5 and D9, and the result is C5:D9.
                UsedRangeRows = xlApp.Intersect(tR.EntireRow, lC.EntireColumn)
                UsedRangeColumns = xlApp.Intersect(bR.EntireRow, rC.EntireColumn)
                xlRng = wks.Range(UsedRangeRows, UsedRangeColumns)
            End If

            ' adjustment for comments
            If xlRng.Address <> xlRngU.Address AndAlso wks.Comments.Count > 0 Then
                ' Runs only when the data block differs from UsedRange, because otherwise
                ' UsedRange already covers any comments.
                Dim rangeWithComments As Excel.Range = UsedRangeFindComments(wks)

                If Not rangeWithComments Is Nothing Then
                    Dim r1 As Excel.Range = rangeWithComments.FirstCell
                    Dim r2 As Excel.Range = rangeWithComments.LastCell

                    ' Widens only when a comment cell lies above or left of the block. The next
                    ' test widens toward the bottom or right.
                    If r1.Row < xlRng.Row Or r1.Column < xlRng.Column Then
                        xlRng = RangeCombine(wks, xlRng, r1)
                    End If
                    If r2.Row > xlRng.LastRow.Row Or r2.Column > xlRng.LastColumn.Column Then
                        xlRng = RangeCombine(wks, xlRng, r2)
                    End If
                End If
            End If

            'adjustment for merged cells (together with the hidden ones):
            If Not xlRngU.MergeCells.Equals(False) Then
                ' MergeCells is False only when no cell is merged, so this block runs both for
                ' fully merged and for mixed (DBNull) ranges.
                Dim c1, c2, c3, r1, r2, r3, r4 As Excel.Range
                Dim xlRngUC As Integer = xlRngU.LastColumn.Column
                Dim xlRngUR As Integer = xlRngU.LastRow.Row
                r3 = xlRng.LastColumn  'the right column of the xlRng
                c3 = r3
                'expanding c3 right until the first unmerged cell to the right is found
                While (c3.Column < xlRngUC) AndAlso (Not c3.MergeCells.Equals(False)) AndAlso (Not CType(c3.Columns(2), Excel.Range).MergeCells.Equals(False))
                    ' Columns(2) of a one-column range is the column just to its right. The loop
                    ' walks right while both columns report merging, and it stops at the
                    ' UsedRange's last column.
                    c3 = c3.Columns(2)
                End While
                If r3.Column < c3.Column Then 'new shape of the xlRng but with the right column of new range updated
                    xlRng = wks.Range(xlRng.FirstCell, c3.LastCell)
                End If

                r4 = xlRng.LastRow 'the bottom row of the xlRng
                r2 = r4
                'expanding r2 down until the first unmerged cell to the bottom is found
                While (r2.Row < xlRngUR) AndAlso (Not r2.MergeCells.Equals(False)) AndAlso (Not CType(r2.Rows(2), Excel.Range).MergeCells.Equals(False))
                    ' Same walk downward, one row at a time, bounded by the UsedRange's last row.
                    r2 = CType(r2.Rows(2), Excel.Range)
                End While
                If r4.Row < r2.Row Then
                    xlRng = wks.Range(xlRng.FirstCell, r2.LastCell)
                End If
            End If

        Catch ex As Exception
            ' A COM or cast failure anywhere above leaves the caller with the unnarrowed
            ' UsedRange.
            xlRng = xlRngU
        End Try
        Return xlRng
    End Function


    ''' <summary>
    ''' Bounding rectangle of two ranges. For B2:C3 and E1, the minimum row and column are 1 and 2
    ''' and the maximum last row and column are 3 and 5, giving B1:E3.
    ''' </summary>
    Private Function RangeCombine(ByRef wks As Worksheet, ByRef rng0 As Excel.Range, ByRef rng1 As Excel.Range) As Excel.Range
        Return wks.Range(wks.Cells(Math.Min(rng0.Row, rng1.Row), Math.Min(rng0.Column, rng1.Column)), wks.Cells(Math.Max(rng0.Row + rng0.Rows.Count - 1, rng1.Row + rng1.Rows.Count - 1), Math.Max(rng0.Column + rng0.Columns.Count - 1, rng1.Column + rng1.Columns.Count - 1)))
    End Function

    ''' <summary>
    ''' Finds the bounding box of all cells whose comment text matches "*". If any search finds
    ''' nothing, it returns the UsedRange's first cell.
    ''' </summary>
    Private Function UsedRangeFindComments(ByRef wks As Worksheet) As Excel.Range
        Dim xlRngU As Excel.Range = wks.UsedRange
        Dim strtAXY(1), strtDXY(1) As Excel.Range


        ' searching for comments
        strtAXY(0) = xlRngU.Find(What:="*",
                                  After:=xlRngU.Item(xlRngU.Rows.Count, xlRngU.Columns.Count),
                                  LookIn:=XlFindLookIn.xlComments,
                                  LookAt:=XlLookAt.xlWhole,
                                  SearchOrder:=XlSearchOrder.xlByRows,
                                  SearchDirection:=XlSearchDirection.xlNext)
        ' With no After cell, a backward search by rows starts from the top-left and wraps, so it
        ' finds the last comment row. Starting after the last cell, the forward search above finds
        ' the first comment row.
        strtAXY(1) = xlRngU.Find(What:="*",
                                  LookIn:=XlFindLookIn.xlComments,
                                  LookAt:=XlLookAt.xlWhole,
                                  SearchOrder:=XlSearchOrder.xlByRows,
                                  SearchDirection:=XlSearchDirection.xlPrevious)
        ' Searching by columns instead gives the leftmost comment column here and the rightmost in
        ' the next search.
        strtDXY(0) = xlRngU.Find(What:="*",
                                  After:=xlRngU.Item(xlRngU.Rows.Count, xlRngU.Columns.Count),
                                  LookIn:=XlFindLookIn.xlComments,
                                  LookAt:=XlLookAt.xlWhole,
                                  SearchOrder:=XlSearchOrder.xlByColumns,
                                  SearchDirection:=XlSearchDirection.xlNext)
        strtDXY(1) = xlRngU.Find(What:="*",
                                  LookIn:=XlFindLookIn.xlComments,
                                  LookAt:=XlLookAt.xlWhole,
                                  SearchOrder:=XlSearchOrder.xlByColumns,
                                  SearchDirection:=XlSearchDirection.xlPrevious)
        ' Find keeps LookIn, LookAt and search order for the next Find and for the user's dialog,
        ' so they are overwritten here with neutral settings.
        ResetFind()
        If IsNothing(strtAXY(0)) OrElse IsNothing(strtAXY(1)) OrElse IsNothing(strtDXY(0)) OrElse IsNothing(strtDXY(1)) Then
            Return wks.UsedRange.Cells(1)
        Else
            ' Rows come from the row-ordered searches and columns from the column-ordered ones.
            ' Together they form a rectangle that holds every comment.
            Return wks.Range(wks.Cells(strtAXY(0).Row, strtDXY(0).Column), wks.Cells(strtAXY(1).Row, strtDXY(1).Column))
        End If
    End Function

    ''' <summary>
    ''' Runs a throwaway Find from the active cell of the Excel object in My.Globals.xl to reset
    ''' Find options to formulas, partial match and by rows. On Error Resume Next ignores a missing
    ''' active cell or a failed search.
    ''' </summary>
    Private Sub ResetFind()
        On Error Resume Next
        With My.Globals.xl
            Dim c As Excel.Range = .ActiveCell
            c = c.Find(String.Empty, c, XlFindLookIn.xlFormulas, XlLookAt.xlPart, XlSearchOrder.xlByRows, XlSearchDirection.xlNext, False, False, False)
            c = Nothing
        End With
    End Sub

    ''' <summary>
    ''' Returns the merged cells in rng: the whole range when all cells are merged, Nothing when
    ''' none are, and a format search when the state is mixed.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function FindAllMerged(ByVal rng As Excel.Range) As Excel.Range
        Dim rngT As Excel.Range = Nothing
        With rng
            ' Check whether the cells are merged.
            Select Case IsDBNull(.MergeCells)
                ' DBNull means some cells are merged and some are not. FindFormat is cleared
                ' before use so older criteria do not narrow the search, and cleared afterward so
                ' the merge criterion does not carry into later searches.
                Case True
                    With .Application.FindFormat
                        .Clear()
                        .MergeCells = True
                        rngT = FindAllFormatOnly(rng)
                        .Clear()
                    End With
                Case False
                    If .MergeCells.Equals(True) Then rngT = rng
            End Select
        End With
        Return rngT
    End Function

    ''' <summary>
    ''' Works like FindAllMerged, but for cells aligned center-across-selection: the whole range,
    ''' Nothing, or a format search when alignments differ.
    ''' </summary>
    Public Function FindAllCentered(ByVal rng As Excel.Range) As Excel.Range
        Dim rngT As Excel.Range = Nothing
        With rng
            Select Case IsDBNull(.HorizontalAlignment)
                Case True
                    With .Application.FindFormat
                        .Clear()
                        .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenterAcrossSelection
                        rngT = FindAllFormatOnly(rng)
                        .Clear()
                    End With
                Case False
                    If .HorizontalAlignment.Equals(Excel.XlHAlign.xlHAlignCenterAcrossSelection) Then _
                                                                                    rngT = rng
            End Select
        End With
        Return rngT
    End Function

    ''' <summary>
    ''' Collects every cell in rng that matches the current Application.FindFormat into one Union.
    ''' It returns Nothing when nothing matches.
    ''' </summary>
    Public Function FindAllFormatOnly(ByVal rng As Excel.Range) As Excel.Range
        Dim rngT As Excel.Range
        Dim rngR As Excel.Range
        Dim firstAddress, r As Excel.Range
        With rng
            ' searching for the last used cell
            Dim rngA As Excel.Range = .Areas(.Areas.Count)
            ' Starting after the last cell of the last area makes the first hit the earliest
            ' matching cell in row order. What:=Nothing with SearchFormat matches by format alone.
            firstAddress = .Find(What:=Nothing, _
                            After:=rngA.Cells(rngA.Cells.Count), _
                            LookIn:=XlFindLookIn.xlFormulas, _
                            LookAt:=XlLookAt.xlWhole, _
                            SearchOrder:=XlSearchOrder.xlByRows, _
                            SearchDirection:=XlSearchDirection.xlNext, _
                            MatchCase:=True, _
                            MatchByte:=True, _
                            SearchFormat:=True)
            rngA = Nothing
            ' crawling all used cells
            If firstAddress Is Nothing Then
                ' No cell matches the format, so the caller gets Nothing.
                rngT = Nothing
            Else
                rngR = firstAddress
                r = firstAddress
                ' Find wraps around, so the loop ends when it comes back to the first hit's row
                ' and column. Each hit is added to the Union on the way.
                Do
                    rngR = .Application.Union(rngR, r)
                    ' Missing options keep the settings of the previous Find, which are the ones
                    ' set by the first search.
                    r = .Find(What:=Nothing, _
                                    After:=r, _
                                    LookIn:=Type.Missing, _
                                    LookAt:=Type.Missing, _
                                    SearchOrder:=Type.Missing, _
                                    SearchDirection:=XlSearchDirection.xlNext, _
                                    SearchFormat:=True)
                Loop Until r.Column = firstAddress.Column AndAlso r.Row = firstAddress.Row
                rngT = rngR
            End If
        End With
        Return rngT
    End Function

    ' to identify a original range
    Public Function GetStretchRange(ByVal rng As Excel.Range) As Excel.Range
        ' Only the first cell is inspected, so a multi-cell argument is reduced to its top-left
        ' cell.
        If rng.Rows.Count > 1 OrElse rng.Columns.Count > 1 Then rng = rng.FirstCell()

        ' Cells without center-across-selection fall through to Nothing at the end.
        If rng.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenterAcrossSelection Then
            ' An empty cell is a trailing part of a span, so the text-holding start lies to the
            ' left. A cell with a formula is the start, so the span extends to the right.
            If String.IsNullOrEmpty(rng.Formula) Then
                ' stepping back
                Dim r As Excel.Range = rng
                ' Steps left while cells are center-across-selection and empty. It stops on one
                ' that has content, or steps back right after reaching a cell with other
                ' alignment. With text in B3 and C3:D3 empty, starting at D3 gives r = B3 and a
                ' result of B3:D3.
                Do While r.Column > 1
                    ' Cells(1, 0) addresses the cell just left of r.
                    r = r.Cells(1, 0)
                    If r.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenterAcrossSelection Then
                        If Not String.IsNullOrEmpty(r.Formula) Then Exit Do
                    Else
                        ' The cell reached is not part of the span, so the start is one column to
                        ' its right.
                        r = r.Cells(1, 2)
                        Exit Do
                    End If
                Loop
                If rng.Column > r.Column Then
                    ' The result runs from the span start to the given cell, not to the span's far
                    ' end.
                    rng = r.Resize(1, rng.Column - r.Column + 1)
                End If
                Return rng
            Else
                ' stepping ahead
                Dim r As Excel.Range = rng
                ' The sheet's column count bounds the forward walk so Cells(1, 2) never goes past
                ' the last column.
                Dim cols As Integer = rng.Worksheet.Columns.Count
                ' Extends right over adjacent empty center-across-selection cells and stops before
                ' a cell with content, which starts another span. From B3 with C3:D3 empty and E3
                ' not aligned this way, the result is B3:D3.
                Do While r.Column < cols AndAlso r.Cells(1, 2).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenterAcrossSelection
                    If Not String.IsNullOrEmpty(r.Cells(1, 2).Formula) Then Exit Do
                    r = r.Cells(1, 2)
                Loop
                If rng.Column < r.Column Then
                    rng = rng.Resize(1, r.Column - rng.Column + 1)
                End If
                Return rng
            End If
        End If
        ' Reached only when the cell does not use center-across-selection.
        Return Nothing
    End Function


    ''' <summary>
    ''' Treats a DBNull (mixed) property as 1, so mixed states count as true. Any other value is
    ''' converted to Integer, and a nonzero result tests as true.
    ''' </summary>
    Friend Function NullOrBoolean(obj As Object) As Integer
        Return If(IsDBNull(obj), 1, obj)
    End Function


#Region "Get the spreadsheet data"

    ''' <summary>
    ''' Wraps a single value in a 1x1 array with lower bounds of 1. This matches the shape of the
    ''' arrays Excel returns for multi-cell ranges.
    ''' </summary>
    Friend Function ConvertCellToArray(content As Object) As Object(,)
        Dim buffer As Object(,) = DirectCast(Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1}), Object(,))
        buffer(1, 1) = content
        Return buffer
    End Function

    ''' <summary>
    ''' Makes a 1-based array with the same dimensions as source. Every element is set to value, or
    ''' stays Nothing when value is Nothing.
    ''' </summary>
    Friend Function FillArray(source As Object(,), Optional value As Object = Nothing) As Object(,)
        Dim buffer As Array = Array.CreateInstance(GetType(Object), New Integer() {source.GetLength(0), source.GetLength(1)}, New Integer() {1, 1})
        If value IsNot Nothing Then
            For i As Integer = buffer.GetLowerBound(0) To buffer.GetUpperBound(0)
                For j As Integer = buffer.GetLowerBound(1) To buffer.GetUpperBound(1)
                    buffer(i, j) = value
                Next
            Next
        End If
        Return DirectCast(buffer, Object(,))
    End Function

    ''' <summary>
    ''' Reads one property of rng into a 1-based 2-D array and always wraps a scalar or Nothing.
    ''' With clean set, it also scrubs strings and turns error codes into names.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function ReadExcelData(rng As Excel.Range, prop As DataProperty, clean As Boolean) As Object(,)
        Dim values As Object = Nothing
        ' The loop exists only so a failed read can retry with Value2 through Continue While.
        ' Every other path leaves through Exit While.
        While True
            Try
                Select Case prop
                    ' Type.Missing passes no data-type argument to Value.
                    Case DataProperty.Value : values = rng.Value(Type.Missing)
                    Case DataProperty.Value2 : values = rng.Value2
                    Case DataProperty.FormulaA1 : values = rng.Formula
                    Case DataProperty.FormulaA1Local : values = rng.FormulaLocal
                    Case DataProperty.FormulaRC : values = rng.FormulaR1C1
                    Case DataProperty.FormulaRCLocal : values = rng.FormulaR1C1Local
                End Select
                Exit While
            Catch comEx As COMException
                Select Case prop
                    ' A failed Value read retries as Value2. A failed Value2 read gives up, and
                    ' values stays Nothing.
                    Case DataProperty.Value : prop = DataProperty.Value2 : Continue While
                    Case DataProperty.Value2 : Exit While
                End Select
                ' On a protected sheet whose formulas are hidden, or mixed, the formula reads fall
                ' back to plain Value2.
                If ExcelExtensions.IsProtected(rng.Worksheet) AndAlso NullOrBoolean(rng.FormulaHidden) Then
                    prop = DataProperty.Value2 : Continue While
                End If
                ' Value2 provides an array of the range's shape. Each cell's formula then replaces
                ' its value in that array. For a single cell, values is not an array, so the
                ' cell's Value2 stays in place.
                values = rng.Value2
                ' The array is 1-based and relative to rng, so Cells(row, col) addresses the same
                ' cell as values(row, col).
                If IsArray(values) Then
                    Dim RowStrt As Integer = LBound(values, 1)
                    Dim RowLast As Integer = UBound(values, 1)
                    Dim ColStrt As Integer = LBound(values, 2)
                    Dim ColLast As Integer = UBound(values, 2)
                    For row As Integer = RowStrt To RowLast
                        For col As Integer = ColStrt To ColLast
                            Try
                                Select Case prop
                                    Case DataProperty.FormulaA1 : values(row, col) = CType(rng.Cells(row, col), Excel.Range).Formula
                                    Case DataProperty.FormulaA1Local : values(row, col) = CType(rng.Cells(row, col), Excel.Range).FormulaLocal
                                    Case DataProperty.FormulaRC : values(row, col) = CType(rng.Cells(row, col), Excel.Range).FormulaR1C1
                                    Case DataProperty.FormulaRCLocal : values(row, col) = CType(rng.Cells(row, col), Excel.Range).FormulaR1C1Local
                                End Select
                            Catch ex As System.Exception
                                ' A cell whose formula cannot be read is marked in place, so the
                                ' rest of the array is still returned.
                                values(row, col) = "[#UNREADABLE]"
                            End Try
                        Next
                    Next
                End If
            End Try
            ' Ends the loop after the fallback handling unless a Continue While sent control back
            ' to the top.
            Exit While
        End While
        'Temp si vale Nothing; forzare temporanea ad una matrice
        Try
            ' Callers always get an Object(,): Nothing becomes a 1x1 array holding Nothing, and a
            ' scalar becomes a 1x1 array holding that value.
            If values Is Nothing Then
                values = ConvertCellToArray(Nothing)
            ElseIf Not IsArray(values) Then
                values = ConvertCellToArray(values)
            End If
        Catch ex As System.Exception

        End Try

        Try
            ' Scrubbing rewrites values in place, so the returned array is itself the cleaned one.
            ' Errors during cleaning are ignored and leave a partly cleaned array.
            If clean Then GetCleanValues(values, True)
        Catch ex As System.Exception

        End Try

        Return values
    End Function

#End Region

#Region "Column enumeration"

    ''' <summary>
    ''' Converts a column name to its number
    ''' </summary> 
    Public Function ColumnNumber(str As String) As Integer
        ' The static dictionary is built on the first call and maps names for columns 1 to 702 (A
        ' to ZZ) without regard to case. Longer names go to ColumnNumber_.
        Static d As Dictionary(Of String, Integer) = System.Linq.Enumerable.ToDictionary(System.Linq.Enumerable.Range(1, 702), AddressOf ColumnLetter, Function(i As Integer) i, StringComparer.OrdinalIgnoreCase)
        If d.ContainsKey(str) Then
            Return d(str)
        Else
            Return ColumnNumber_(str)
        End If
    End Function

    ''' <summary>
    ''' Converts a column number to its name
    ''' </summary> 
    Public Function ColumnLetter(num As Integer) As String
        ' The static array holds names for 0 to 702, and index 0 is the empty string, so a number
        ' indexes the array directly. Larger numbers are computed.
        Static arr As String() = System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Select(System.Linq.Enumerable.Range(0, 703), AddressOf ColumnLetter_))
        If num <= 702 Then
            Return arr(num)
        Else
            Return ColumnLetter_(num)
        End If
    End Function

    ''' <summary>
    ''' Converts a column name to its number
    ''' </summary>
    ''' <exception cref="System.ArgumentOutOfRangeException">Thrown when string name have no column at all and less then 3 letters, and not consist of A-Z only.</exception>
    Private Function ColumnNumber_(str As String) As Integer
        ' Reads 1 to 3 letters as bijective base 26, from the last letter up. For "XFD", D=4,
        ' F=6*26=156 and X=24*676=16224, which add up to 16384.
        str = str.Trim()
        Dim value As Integer
        If str.Length > 0 AndAlso str.Length < 4 Then
            Dim n As Integer = 1
            str = str.ToUpperInvariant()
            For i As Integer = str.Length - 1 To 0 Step -1
                ' Subtracting 64 maps 'A'..'Z' to 1..26. Any other character resets the value and
                ' stops the loop.
                Dim x As Integer = AscW(str.Chars(i)) - 64
                If x > 0 AndAlso x < 27 Then
                    value += x * n
                    n *= 26
                Else
                    value = Nothing
                    Exit For
                End If
            Next
        End If
        ' Empty, over-long or invalid strings leave the value at 0. Names past XFD exceed 16384.
        ' Both cases throw.
        If value < 1 OrElse value > 16384 Then
            Throw New ArgumentOutOfRangeException("String must be between 'A' and 'XFD'")
        End If
        Return value
    End Function

    Private Function ColumnNumber_obs(str As String) As Integer
        Dim charValue As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(str.Trim().ToUpper())
        Dim value As Integer
        If charValue.Length < 4 AndAlso charValue.Length > 0 Then
            Dim n As Integer = 1
            For Each x As Byte In charValue.Reverse()
                If x < 65 OrElse x > 90 Then
                    value = 0
                    Exit For
                End If
                value += n * (CType(x, Integer) - 64)
                n *= 26
            Next
        End If
        Return If(value >= 1 AndAlso value <= 16384, value, 0)
    End Function

    ''' <summary>
    ''' Builds letters right to left in bijective base 26. For 28, j=1 gives 'B' and num becomes 1;
    ''' then j=0 gives 'A'; the result is "AB".
    ''' </summary>
    Private Function ColumnLetter_(num As Integer) As String
        If num < 1 OrElse num > 16384 Then
            ' Zero maps to an empty string, which is also entry 0 of ColumnLetter's cache. Other
            ' numbers outside 1 to 16384 throw.
            If num = 0 Then
                Return ""
            Else
                Throw New System.ArgumentOutOfRangeException("Number must be between 1 and 16384")
            End If
        End If
        Const maxLen As Integer = 3
        Dim i As Integer = maxLen
        Dim j As Integer
        Dim letters As Char() = New Char(maxLen - 1) {}

        Do
            i -= 1
            ' Subtracting 1 before Mod makes 26 map to 'Z' instead of carrying. For 702 this gives
            ' 'Z', num becomes 26, then 'Z' again: "ZZ".
            j = (num - 1) Mod 26
            num = (num - j) \ 26
            letters(i) = System.Convert.ToChar(65 + j)
        Loop While num > 0
        ' Only the filled tail of the buffer is returned, from index i onward.
        Return New String(letters, i, maxLen - i)
    End Function

    ''' <summary>
    ''' True when every row of column c is Nothing. Empty strings count as content unless they were
    ''' scrubbed to Nothing first.
    ''' </summary>
    Private Function ArrayColIsEmpty(ByRef values As Object(,), c As Integer) As Boolean
        Dim RowStart As Integer = values.GetLowerBound(0)
        Dim RowEnd As Integer = values.GetUpperBound(0)
        For r As Integer = RowStart To RowEnd
            If values(r, c) IsNot Nothing Then Return False
        Next
        Return True
    End Function

    Private Function ArrayRowIsEmpty(ByRef values As Object(,), r As Integer) As Boolean
        Dim ColStart As Integer = values.GetLowerBound(1)
        Dim ColEnd As Integer = values.GetUpperBound(1)
        For c As Integer = ColStart To ColEnd
            If values(r, c) IsNot Nothing Then Return False
        Next
        Return True
    End Function

#End Region

#Region "Excel Sanitizer"

    ''' <summary>
    ''' Cleans the array in place and returns the same instance for chaining.
    ''' </summary>
    Public Function GetCleanValues(values As Object(,), Scrub As Boolean) As Object(,)
        CleanValues(values, Scrub)
        Return values
    End Function

    ''' <summary>
    ''' Passing each element ByRef lets CleanValue replace it inside the array.
    ''' </summary>
    Public Sub CleanValues(values As Object(,), Scrub As Boolean)
        For r As Integer = values.GetLowerBound(0) To values.GetUpperBound(0)
            For c As Integer = values.GetLowerBound(1) To values.GetUpperBound(1)
                CleanValue(values(r, c), Scrub)
            Next
        Next
    End Sub

    ''' <summary>
    ''' value is a ByVal copy, so the caller's variable is unchanged and only the returned object is
    ''' cleaned.
    ''' </summary>
    Public Function GetCleanValue(value As Object, Scrub As Boolean) As Object
        CleanValue(value, Scrub)
        Return value
    End Function

    ''' <summary>
    ''' Without Scrub, strings pass through unchanged. Integers, which Excel interop uses for cell
    ''' error values, are always replaced by their resource names.
    ''' </summary>
    Public Sub CleanValue(ByRef value As Object, Scrub As Boolean)
        Select Case True
            Case value Is Nothing
            Case Scrub AndAlso TypeOf value Is String
                Dim s As String = value
                ' With Scrub, an empty string becomes Nothing, so the row and column emptiness
                ' checks treat it as empty.
                If s.Length = 0 Then
                    value = Nothing
                    Exit Sub
                End If
                ' syNBSPACE is replaced with sySPACE so values compare like ordinary text.
                If s.Contains(syNBSPACE) Then s = s.Replace(syNBSPACE, sySPACE)
                ' CRLF must be reduced before lone CR. In the other order, "a" CR LF "b" would end
                ' with two line feeds.
                If s.Contains(ChrW(13) & ChrW(10)) Then s = s.Replace(ChrW(13) & ChrW(10), ChrW(10))
                If s.Contains(ChrW(13)) Then s = s.Replace(ChrW(13), ChrW(10))
                value = s
            Case TypeOf value Is Integer
                ' The Integer is converted to XLVBError for the lookup, and the value becomes a
                ' string or "#ERROR#".
                value = ExcelErrorName(value)
        End Select
    End Sub

    ''' <summary>
    ''' Cleans the value, then sets celltype from the cleaned value's runtime type. Text goes to
    ''' Text; Double, Boolean, DateTime and Decimal go to Number. A Nothing result leaves celltype
    ''' unchanged.
    ''' </summary>
    Public Sub CleanValue(ByRef value As Object, Scrub As Boolean, ByRef celltype As CellType)
        CleanValue(value, Scrub)
        If value IsNot Nothing Then
            Select Case Type.GetTypeCode(value.GetType)
                Case TypeCode.String : celltype = CellType.Text
                Case TypeCode.Double : celltype = CellType.Number
                Case TypeCode.Boolean : celltype = CellType.Number
                Case TypeCode.Int32 : celltype = CellType.Text
                Case TypeCode.DateTime : celltype = CellType.Number
                Case TypeCode.Decimal : celltype = CellType.Number
                ' Any other type, such as Single or Int64, throws rather than guessing a cell
                ' type.
                Case Else : Throw New NotImplementedException("Typeconverter for type: " & value.GetType().ToString() & " not implemented.")
            End Select
        End If
    End Sub

#End Region

End Module
