' Stand-in for Microsoft.Office.Interop.Excel.Range (and Areas): one or more rectangles of a
' worksheet whose cells live in the ClosedXML workbook behind it. Values, formulas and formats are
' read from and written to those cells, shaped as Excel hands them out through COM.
Imports System.Globalization
Imports ClosedXML.Excel
Imports CX = ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    Friend Enum RangeKind
        Cells
        Rows
        Columns
    End Enum

    Public Class Range
        Implements IEnumerable

        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly Boxes As List(Of Box)
        Friend ReadOnly Kind As RangeKind

        Friend Sub New(sheet As Worksheet, boxes As IEnumerable(Of Box), Optional kind As RangeKind = RangeKind.Cells)
            Me.Sheet = sheet
            Me.Boxes = boxes.ToList()
            Me.Kind = kind
            If Me.Boxes.Count = 0 Then Throw XL.ComError("No cells were found.")
            sheet.Track(Me)
        End Sub

        Friend Sub New(sheet As Worksheet, b As Box, Optional kind As RangeKind = RangeKind.Cells)
            Me.New(sheet, {b}, kind)
        End Sub

        Friend ReadOnly Property First As Box
            Get
                Return Boxes(0)
            End Get
        End Property

        Private ReadOnly Property X As IXLWorksheet
            Get
                Return Sheet.X
            End Get
        End Property

        Private Function XRange(b As Box) As IXLRange
            Return X.Range(b.R1, b.C1, b.R2, b.C2)
        End Function

        Private Sub Dirty()
            Sheet.Book.Saved = False
        End Sub

        ''' <summary>The cells that can differ from the default: those inside the sheet's used box, and each area's first cell.</summary>
        Private Iterator Function SampleCells() As IEnumerable(Of IXLCell)
            Dim u = Sheet.UsedBox()
            For Each b In Boxes
                Yield X.Cell(b.R1, b.C1)
                Dim i As Box
                If u.HasValue AndAlso b.Intersect(u.Value, i) Then
                    For r = i.R1 To i.R2
                        For c = i.C1 To i.C2
                            If r <> b.R1 OrElse c <> b.C1 Then Yield X.Cell(r, c)
                        Next
                    Next
                End If
            Next
        End Function

        ''' <summary>One value when all cells agree, DBNull when they are mixed (as Excel does).</summary>
        Friend Function Uniform(f As Func(Of IXLCell, Object)) As Object
            Dim first As Object = Nothing, seen = False
            For Each c In SampleCells()
                Dim v = f(c)
                If Not seen Then
                    first = v : seen = True
                ElseIf Not Object.Equals(first, v) Then
                    Return DBNull.Value
                End If
            Next
            Return first
        End Function

        Friend Sub ForEachStyle(a As Action(Of IXLStyle))
            For Each b In Boxes
                ' A cell block is styled cell by cell: ClosedXML caches range objects with their own style value,
                ' so restyling a block again after an enclosing range changed can be lost.
                If b.IsEntireRows AndAlso b.IsEntireCols Then
                    a(X.Style)
                ElseIf b.IsEntireCols Then
                    a(X.Columns(b.C1, b.C2).Style)
                ElseIf b.IsEntireRows Then
                    a(X.Rows(b.R1, b.R2).Style)
                Else
                    For Each c In XRange(b).Cells(False) : a(c.Style) : Next
                End If
            Next
            Dirty()
        End Sub

        Private Iterator Function AllCells() As IEnumerable(Of IXLCell)
            For Each b In Boxes
                For r = b.R1 To b.R2
                    For c = b.C1 To b.C2
                        Yield X.Cell(r, c)
                    Next
                Next
            Next
        End Function

#Region "Cell data"
        Private Function ReadBlock(f As Func(Of IXLCell, Object), empty As Object) As Object
            Dim b = First
            If b.Rows = 1 AndAlso b.Cols = 1 Then Return f(X.Cell(b.R1, b.C1))
            Dim arr = DirectCast(Array.CreateInstance(GetType(Object), {b.Rows, b.Cols}, {1, 1}), Object(,))
            Dim u = Sheet.UsedBox()
            For r = b.R1 To b.R2
                For c = b.C1 To b.C2
                    arr(r - b.R1 + 1, c - b.C1 + 1) = If(u.HasValue AndAlso u.Value.Contains(r, c), f(X.Cell(r, c)), empty)
                Next
            Next
            Return arr
        End Function

        ''' <summary>Scalars fill every cell; 1-D arrays are one row; 2-D arrays (any base) map onto the cells, a single row or column repeating, the rest #N/A.</summary>
        Private Sub WriteBlock(value As Object, rc As Boolean)
            Dim merged = X.MergedRanges.Select(Function(m) m.RangeAddress).ToList()
            Dim hidden As Func(Of Integer, Integer, Boolean) =
                Function(r, c) merged.Any(Function(m) r >= m.FirstAddress.RowNumber AndAlso r <= m.LastAddress.RowNumber AndAlso c >= m.FirstAddress.ColumnNumber AndAlso c <= m.LastAddress.ColumnNumber AndAlso (r <> m.FirstAddress.RowNumber OrElse c <> m.FirstAddress.ColumnNumber))
            Dim na = New System.Runtime.InteropServices.ErrorWrapper(&H800A07FA)
            For Each b In Boxes
                For r = b.R1 To b.R2
                    For c = b.C1 To b.C2
                        If merged.Count > 0 AndAlso hidden(r, c) Then Continue For
                        Dim v As Object = value
                        If TypeOf value Is Array Then
                            Dim a = DirectCast(value, Array)
                            Dim i = r - b.R1, j = c - b.C1
                            If a.Rank = 1 Then
                                v = If(j < a.Length, a.GetValue(a.GetLowerBound(0) + j), na)
                            Else
                                If a.GetLength(0) = 1 Then i = 0
                                If a.GetLength(1) = 1 Then j = 0
                                v = If(i < a.GetLength(0) AndAlso j < a.GetLength(1), a.GetValue(a.GetLowerBound(0) + i, a.GetLowerBound(1) + j), na)
                            End If
                        End If
                        XL.WriteValue(X.Cell(r, c), v, rc)
                    Next
                Next
            Next
            Dirty()
        End Sub

        ''' <summary>
        ''' RangeValueDataType is ignored, so every read gives the plain cell values. Excel instead
        ''' returns XML spreadsheet data when asked for xlRangeValueXMLSpreadsheet.
        ''' </summary>
        Public Property Value(Optional RangeValueDataType As Object = Nothing) As Object
            Get
                Return ReadBlock(Function(c) XL.ReadValue(c, False), Nothing)
            End Get
            Set(value As Object)
                WriteBlock(value, False)
            End Set
        End Property

        Public Property Value2 As Object
            Get
                Return ReadBlock(Function(c) XL.ReadValue(c, True), Nothing)
            End Get
            Set(value As Object)
                WriteBlock(value, False)
            End Set
        End Property

        Public Property Formula As Object
            Get
                Return ReadBlock(Function(c) XL.ReadFormula(c, False), "")
            End Get
            Set(value As Object)
                WriteBlock(value, False)
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes exactly the same text as Formula. Excel translates function names and
        ''' list separators into the user's language here.
        ''' </summary>
        Public Property FormulaLocal As Object
            Get
                Return Formula
            End Get
            Set(value As Object)
                Formula = value
            End Set
        End Property

        Public Property FormulaR1C1 As Object
            Get
                Return ReadBlock(Function(c) XL.ReadFormula(c, True), "")
            End Get
            Set(value As Object)
                WriteBlock(value, True)
            End Set
        End Property

        ''' <summary>
        ''' Same text as FormulaR1C1, with no translation. Excel gives the user's-language form,
        ''' where the R and C letters can differ.
        ''' </summary>
        Public Property FormulaR1C1Local As Object
            Get
                Return FormulaR1C1
            End Get
            Set(value As Object)
                FormulaR1C1 = value
            End Set
        End Property

        Public Property FormulaArray As Object
            Get
                Dim c = X.Cell(First.R1, First.C1)
                Return If(c.HasFormula, "=" & c.FormulaA1, XL.ReadFormula(c, False))
            End Get
            Set(value As Object)
                Dim s = CStr(value)
                XRange(First).FormulaArrayA1 = If(s.StartsWith("="), s.Substring(1), s)
                Dirty()
            End Set
        End Property

        Public ReadOnly Property HasFormula As Object
            Get
                Return Uniform(Function(c) c.HasFormula)
            End Get
        End Property

        Public ReadOnly Property HasArray As Object
            Get
                Return Uniform(Function(c) c.HasArrayFormula)
            End Get
        End Property

        Public ReadOnly Property CurrentArray As Range
            Get
                Dim c = X.Cell(First.R1, First.C1)
                If Not c.HasArrayFormula Then Throw XL.ComError("No array formula here.")
                Dim a = c.FormulaReference
                Return New Range(Sheet, New Box(a.FirstAddress.RowNumber, a.FirstAddress.ColumnNumber, a.LastAddress.RowNumber, a.LastAddress.ColumnNumber))
            End Get
        End Property

        Public Property FormulaHidden As Object
            Get
                Return Uniform(Function(c) c.Style.Protection.Hidden)
            End Get
            Set(value As Object)
                ForEachStyle(Sub(s) s.Protection.Hidden = CBool(value))
            End Set
        End Property

        Public Property Locked As Object
            Get
                Return Uniform(Function(c) c.Style.Protection.Locked)
            End Get
            Set(value As Object)
                ForEachStyle(Sub(s) s.Protection.Locked = CBool(value))
            End Set
        End Property

        Public ReadOnly Property PrefixCharacter As Object
            Get
                Return If(X.Cell(First.R1, First.C1).Style.IncludeQuotePrefix, "'", "")
            End Get
        End Property

        Public ReadOnly Property Text As Object
            Get
                Return Uniform(Function(c) c.GetFormattedString(XL.EnUS))
            End Get
        End Property

        Public Property NumberFormat As Object
            Get
                Return Uniform(Function(c) If(String.IsNullOrEmpty(c.Style.NumberFormat.Format), XL.BuiltinFormat(c.Style.NumberFormat.NumberFormatId), c.Style.NumberFormat.Format))
            End Get
            Set(value As Object)
                Dim s = CStr(value)
                ForEachStyle(Sub(st)
                                 If s = "General" Then st.NumberFormat.NumberFormatId = 0 Else st.NumberFormat.Format = s
                             End Sub)
            End Set
        End Property

        Public Function Clear() As Object
            For Each b In Boxes
                XRange(b).Clear(XLClearOptions.All)
            Next
            Dirty()
            Return True
        End Function

        Public Function ClearContents() As Object
            For Each b In Boxes
                XRange(b).Clear(XLClearOptions.Contents)
            Next
            Dirty()
            Return True
        End Function

        Public Function ClearFormats() As Object
            For Each b In Boxes
                XRange(b).Clear(XLClearOptions.NormalFormats)
            Next
            Dirty()
            Return True
        End Function

        Public ReadOnly Property Comment As Comment
            Get
                Dim c = X.Cell(First.R1, First.C1)
                Return If(c.HasComment, New Comment(Sheet, First.R1, First.C1), Nothing)
            End Get
        End Property

        Public Function AddComment(Optional Text As Object = Nothing) As Comment
            Dim c = X.Cell(First.R1, First.C1)
            If c.HasComment Then Throw XL.ComError("Application-defined or object-defined error")
            c.CreateComment().Author = Sheet.Application.UserName
            If Not XL.IsMissing(Text) Then c.GetComment().AddText(CStr(Text))
            Dirty()
            Return New Comment(Sheet, First.R1, First.C1)
        End Function

        Public Sub ClearComments()
            For Each b In Boxes
                XRange(b).Clear(XLClearOptions.Comments)
            Next
            Dirty()
        End Sub

        Public Function Copy(Optional Destination As Object = Nothing) As Object
            If TypeOf Destination Is Range Then
                Dim d = DirectCast(Destination, Range)
                XRange(First).CopyTo(d.X.Cell(d.First.R1, d.First.C1))
                d.Dirty()
            Else
                Sheet.Application.Clipboard = Me
            End If
            Return True
        End Function

        ''' <summary>
        ''' Operation, SkipBlanks and Transpose are never read. The paste therefore never adds or
        ''' multiplies, never skips blank source cells and never transposes, all of which Excel
        ''' applies.
        ''' </summary>
        Public Function PasteSpecial(Optional Paste As XlPasteType = XlPasteType.xlPasteAll, Optional Operation As XlPasteSpecialOperation = XlPasteSpecialOperation.xlPasteSpecialOperationNone, Optional SkipBlanks As Object = Nothing, Optional Transpose As Object = Nothing) As Object
            Dim src = Sheet.Application.Clipboard
            If src Is Nothing Then Throw XL.ComError("PasteSpecial method of Range class failed")
            Dim sb = src.First, rows = sb.Rows, cols = sb.Cols
            Dim snap(rows - 1, cols - 1) As Object
            For i = 0 To rows - 1
                For j = 0 To cols - 1
                    Dim c = src.X.Cell(sb.R1 + i, sb.C1 + j)
                    Select Case Paste
                        Case XlPasteType.xlPasteValues : snap(i, j) = XL.CellValueOf(c)
                        Case XlPasteType.xlPasteComments : snap(i, j) = If(c.HasComment, c.GetComment().Text, Nothing)
                        Case Else : snap(i, j) = c
                    End Select
                Next
            Next
            For i = 0 To rows - 1
                For j = 0 To cols - 1
                    Dim t = X.Cell(First.R1 + i, First.C1 + j)
                    Select Case Paste
                        Case XlPasteType.xlPasteValues : t.Value = DirectCast(snap(i, j), XLCellValue)
                        Case XlPasteType.xlPasteFormats : t.Style = DirectCast(snap(i, j), IXLCell).Style
                        Case XlPasteType.xlPasteComments
                            If snap(i, j) IsNot Nothing Then
                                t.Clear(XLClearOptions.Comments)
                                t.CreateComment().AddText(CStr(snap(i, j)))
                            End If
                        Case Else : t.CopyFrom(DirectCast(snap(i, j), IXLCell))
                    End Select
                Next
            Next
            Dirty()
            Return True
        End Function

        ''' <summary>The defined name that refers to exactly this range; throws when there is none (as Excel does).</summary>
        Public Property Name As Object
            Get
                Dim a = Address(True, True)
                For Each n As Name In Sheet.Book.Names
                    Dim rr = n.RefersToRangeOrNothing()
                    If rr IsNot Nothing AndAlso rr.Sheet Is Sheet AndAlso rr.Address(True, True) = a Then Return n
                Next
                Throw XL.ComError("Application-defined or object-defined error")
            End Get
            Set(value As Object)
                Sheet.Book.Names.Add(CStr(value), Me)
            End Set
        End Property
#End Region

#Region "Geometry and navigation"
        Public ReadOnly Property Row As Integer
            Get
                Return First.R1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return First.C1
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, Boxes, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, Boxes, RangeKind.Columns)
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, Boxes, RangeKind.Cells)
            End Get
        End Property

        ''' <summary>Relative to the first cell (may be ≤0 or past the end). One index alone counts cells row by row, or rows/columns of a Rows/Columns range.</summary>
        Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Return ItemRange(RowIndex, ColumnIndex)
            End Get
            Set(value As Object)
                ItemRange(RowIndex, ColumnIndex).Value = value
            End Set
        End Property

        Private Function ItemRange(RowIndex As Object, ColumnIndex As Object) As Range
            Dim b = First
            If XL.IsMissing(ColumnIndex) Then
                Select Case Kind
                    Case RangeKind.Rows
                        Dim r = b.R1 + CInt(RowIndex) - 1
                        Cell(r, b.C1)
                        Return New Range(Sheet, New Box(r, b.C1, r, b.C2), RangeKind.Rows)
                    Case RangeKind.Columns
                        Dim c = If(TypeOf RowIndex Is String, XL.ColNum(CStr(RowIndex)), b.C1 + CInt(RowIndex) - 1)
                        Cell(b.R1, c)
                        Return New Range(Sheet, New Box(b.R1, c, b.R2, c), RangeKind.Columns)
                    Case Else
                        Dim n = CInt(RowIndex) - 1
                        Dim r = b.R1 + Math.Floor(n / b.Cols), c = b.C1 + ((n Mod b.Cols) + b.Cols) Mod b.Cols
                        Return Cell(CInt(r), c)
                End Select
            End If
            Dim col = If(TypeOf ColumnIndex Is String, XL.ColNum(CStr(ColumnIndex)) - 1 + b.C1, b.C1 + CInt(ColumnIndex) - 1)
            Return Cell(b.R1 + CInt(RowIndex) - 1, col)
        End Function

        Private Function Cell(r As Integer, c As Integer) As Range
            If r < 1 OrElse c < 1 OrElse r > XL.MaxRow OrElse c > XL.MaxCol Then Throw XL.ComError("Application-defined or object-defined error")
            Return New Range(Sheet, New Box(r, c, r, c))
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return CInt(CountLarge)
            End Get
        End Property

        Public ReadOnly Property CountLarge As Object
            Get
                Select Case Kind
                    Case RangeKind.Rows : Return CLng(Boxes.Sum(Function(b) CLng(b.Rows)))
                    Case RangeKind.Columns : Return CLng(Boxes.Sum(Function(b) CLng(b.Cols)))
                    Case Else : Return Boxes.Sum(Function(b) CLng(b.Rows) * b.Cols)
                End Select
            End Get
        End Property

        Public ReadOnly Property Resize(Optional RowSize As Object = Nothing, Optional ColumnSize As Object = Nothing) As Range
            Get
                Dim b = First
                Dim rs = If(XL.IsMissing(RowSize), b.Rows, CInt(RowSize)), cs = If(XL.IsMissing(ColumnSize), b.Cols, CInt(ColumnSize))
                If rs < 1 OrElse cs < 1 OrElse b.R1 + rs - 1 > XL.MaxRow OrElse b.C1 + cs - 1 > XL.MaxCol Then Throw XL.ComError("Application-defined or object-defined error")
                Return New Range(Sheet, New Box(b.R1, b.C1, b.R1 + rs - 1, b.C1 + cs - 1))
            End Get
        End Property

        Public ReadOnly Property Offset(Optional RowOffset As Object = Nothing, Optional ColumnOffset As Object = Nothing) As Range
            Get
                Dim dr = If(XL.IsMissing(RowOffset), 0, CInt(RowOffset)), dc = If(XL.IsMissing(ColumnOffset), 0, CInt(ColumnOffset))
                Dim moved = Boxes.Select(Function(b) New Box(b.R1 + dr, b.C1 + dc, b.R2 + dr, b.C2 + dc)).ToList()
                If moved.Any(Function(b) b.R1 < 1 OrElse b.C1 < 1 OrElse b.R2 > XL.MaxRow OrElse b.C2 > XL.MaxCol) Then Throw XL.ComError("Application-defined or object-defined error")
                Return New Range(Sheet, moved)
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(Sheet, Boxes.Select(Function(b) New Box(b.R1, 1, b.R2, XL.MaxCol)), RangeKind.Cells)
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Sheet, Boxes.Select(Function(b) New Box(1, b.C1, XL.MaxRow, b.C2)), RangeKind.Cells)
            End Get
        End Property

        Public ReadOnly Property Areas As Areas
            Get
                Return New Areas(Me)
            End Get
        End Property

        Public ReadOnly Property MergeArea As Range
            Get
                Dim c = X.Cell(First.R1, First.C1)
                If Not c.IsMerged() Then Return New Range(Sheet, New Box(First.R1, First.C1, First.R1, First.C1))
                Dim a = c.MergedRange().RangeAddress
                Return New Range(Sheet, New Box(a.FirstAddress.RowNumber, a.FirstAddress.ColumnNumber, a.LastAddress.RowNumber, a.LastAddress.ColumnNumber))
            End Get
        End Property

        ''' <summary>True when every cell is in a merged area, False when none is, DBNull when some are.</summary>
        Public Property MergeCells As Object
            Get
                Dim total = Boxes.Sum(Function(b) CLng(b.Rows) * b.Cols), covered = 0L
                For Each m In X.MergedRanges
                    Dim a = m.RangeAddress
                    Dim mb = New Box(a.FirstAddress.RowNumber, a.FirstAddress.ColumnNumber, a.LastAddress.RowNumber, a.LastAddress.ColumnNumber)
                    For Each b In Boxes
                        Dim i As Box
                        If b.Intersect(mb, i) Then covered += CLng(i.Rows) * i.Cols
                    Next
                Next
                If covered = 0 Then Return False
                If covered >= total Then Return True
                Return DBNull.Value
            End Get
            Set(value As Object)
                If CBool(value) Then Merge() Else UnMerge()
            End Set
        End Property

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Sheet.Application
            End Get
        End Property

        ''' <summary>
        ''' RelativeTo is ignored, and the R1C1 branch never looks at RowAbsolute or ColumnAbsolute.
        ''' Excel uses them to build relative R1C1 references such as R[-2]C[-2] measured from
        ''' RelativeTo.
        ''' </summary>
        Public ReadOnly Property Address(Optional RowAbsolute As Object = Nothing, Optional ColumnAbsolute As Object = Nothing, Optional ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1, Optional External As Object = Nothing, Optional RelativeTo As Object = Nothing) As String
            Get
                Dim ra = XL.IsMissing(RowAbsolute) OrElse CBool(RowAbsolute), ca = XL.IsMissing(ColumnAbsolute) OrElse CBool(ColumnAbsolute)
                Dim s = String.Join(",", Boxes.Select(Function(b) If(ReferenceStyle = XlReferenceStyle.xlR1C1, XL.R1C1(b), XL.A1(b, ra, ca))))
                If Not XL.IsMissing(External) AndAlso CBool(External) Then s = $"[{Sheet.Book.Name}]{Sheet.Name}!" & s
                Return s
            End Get
        End Property

        ''' <summary>
        ''' Returns exactly what Address returns. Excel gives the reference in the user's language,
        ''' for example with localized R1C1 letters.
        ''' </summary>
        Public ReadOnly Property AddressLocal(Optional RowAbsolute As Object = Nothing, Optional ColumnAbsolute As Object = Nothing, Optional ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1, Optional External As Object = Nothing, Optional RelativeTo As Object = Nothing) As String
            Get
                Return Address(RowAbsolute, ColumnAbsolute, ReferenceStyle, External, RelativeTo)
            End Get
        End Property

        ''' <summary>A range relative to this one's first cell: Range("A1") is that cell.</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim r = Sheet.Range(Cell1, Cell2)
                If TypeOf Cell1 Is Range Then Return r
                Dim dr = First.R1 - 1, dc = First.C1 - 1
                Return New Range(Sheet, r.Boxes.Select(Function(b) New Box(b.R1 + dr, b.C1 + dc, b.R2 + dr, b.C2 + dc)))
            End Get
        End Property

        Public ReadOnly Property [End](Direction As XlDirection) As Range
            Get
                Dim dr = 0, dc = 0
                Select Case Direction
                    Case XlDirection.xlDown : dr = 1
                    Case XlDirection.xlUp : dr = -1
                    Case XlDirection.xlToRight : dc = 1
                    Case Else : dc = -1
                End Select
                Dim r = First.R1, c = First.C1
                Dim filled = Function(rr As Integer, cc As Integer) Not X.Cell(rr, cc).IsEmpty(XLCellsUsedOptions.Contents)
                Dim inside = Function(rr As Integer, cc As Integer) rr >= 1 AndAlso cc >= 1 AndAlso rr <= XL.MaxRow AndAlso cc <= XL.MaxCol
                Dim u = Sheet.UsedBox()
                If Not inside(r + dr, c + dc) Then Return Cell(r, c)
                If filled(r, c) AndAlso filled(r + dr, c + dc) Then
                    Do While inside(r + dr, c + dc) AndAlso filled(r + dr, c + dc)
                        r += dr : c += dc
                    Loop
                Else
                    r += dr : c += dc
                    Do While inside(r + dr, c + dc) AndAlso Not filled(r, c) AndAlso (Not u.HasValue OrElse (dr > 0 AndAlso r <= u.Value.R2) OrElse (dc > 0 AndAlso c <= u.Value.C2) OrElse dr < 0 OrElse dc < 0)
                        r += dr : c += dc
                    Loop
                    If Not filled(r, c) AndAlso (dr > 0 OrElse dc > 0) Then
                        If dr > 0 Then r = XL.MaxRow Else c = XL.MaxCol
                    End If
                End If
                Return Cell(r, c)
            End Get
        End Property

        Public ReadOnly Property ListObject As ListObject
            Get
                Return Sheet.ListObjects.At(First.R1, First.C1)
            End Get
        End Property

        ''' <summary>Only xlCellTypeVisible is asked for: the cells whose row and column are not hidden.</summary>
        Public Function SpecialCells(Type As XlCellType, Optional Value As Object = Nothing) As Range
            ' Any type other than xlCellTypeVisible throws NotSupportedException. Excel also
            ' selects constants, formulas, blanks, comments and the other XlCellType kinds.
            If Type <> XlCellType.xlCellTypeVisible Then Throw New NotSupportedException("SpecialCells " & Type.ToString())
            Dim result As New List(Of Box)
            For Each b In Boxes
                Dim rowRuns = Runs(b.R1, b.R2, Function(r) X.Row(r).IsHidden)
                Dim colRuns = Runs(b.C1, b.C2, Function(c) X.Column(c).IsHidden)
                For Each rr In rowRuns
                    For Each cr In colRuns
                        result.Add(New Box(rr.Item1, cr.Item1, rr.Item2, cr.Item2))
                    Next
                Next
            Next
            If result.Count = 0 Then Throw XL.ComError("No cells were found.")
            Return New Range(Sheet, result)
        End Function

        Private Shared Function Runs(a As Integer, b As Integer, isHidden As Func(Of Integer, Boolean)) As List(Of Tuple(Of Integer, Integer))
            Dim list As New List(Of Tuple(Of Integer, Integer))
            Dim start = -1
            For i = a To b
                Dim h = isHidden(i)
                If Not h AndAlso start < 0 Then start = i
                If h AndAlso start >= 0 Then list.Add(Tuple.Create(start, i - 1)) : start = -1
            Next
            If start >= 0 Then list.Add(Tuple.Create(start, b))
            Return list
        End Function

        ''' <summary>Filters the rows under the table (or this range's first row as header) by one field; no criteria shows all.</summary>
        Public Function AutoFilter(Optional Field As Object = Nothing, Optional Criteria1 As Object = Nothing, Optional [Operator] As Object = Nothing, Optional Criteria2 As Object = Nothing, Optional VisibleDropDown As Object = Nothing) As Object
            ' Called with no Field, this only unhides the rows below the header, while Excel
            ' toggles the AutoFilter drop-downs off. Operator, Criteria2 and VisibleDropDown are
            ' ignored. Criteria1 is matched with the Visual Basic Like operator against the en-US
            ' text of the value, rather than by Excel's filter criteria rules.
            Dim b = If(ListObject IsNot Nothing, ListObject.Range.First, First)
            If XL.IsMissing(Field) Then
                For r = b.R1 + 1 To b.R2
                    X.Row(r).Unhide()
                Next
                Return True
            End If
            Dim col = b.C1 + CInt(Field) - 1
            Dim crit = If(XL.IsMissing(Criteria1), Nothing, CStr(Criteria1))
            If crit IsNot Nothing AndAlso crit.StartsWith("=") Then crit = crit.Substring(1)
            For r = b.R1 + 1 To b.R2
                Dim shown = crit Is Nothing OrElse XL.CellValueOf(X.Cell(r, col)).ToString(XL.EnUS) Like crit
                If shown Then X.Row(r).Unhide() Else X.Row(r).Hide()
            Next
            Dirty()
            Return True
        End Function

        ''' <summary>Find over the range's cells by rows or columns, starting after After and wrapping; omitted options reuse the last ones (as Excel does).</summary>
        Public Function Find(What As Object, Optional After As Object = Nothing, Optional LookIn As Object = Nothing, Optional LookAt As Object = Nothing, Optional SearchOrder As Object = Nothing, Optional SearchDirection As XlSearchDirection = XlSearchDirection.xlNext, Optional MatchCase As Object = Nothing, Optional MatchByte As Object = Nothing, Optional SearchFormat As Object = Nothing) As Range
            Dim app = Sheet.Application
            If Not XL.IsMissing(LookIn) Then app.FindLookIn = CType(LookIn, XlFindLookIn)
            If Not XL.IsMissing(LookAt) Then app.FindLookAt = CType(LookAt, XlLookAt)
            If Not XL.IsMissing(SearchOrder) Then app.FindOrder = CType(SearchOrder, XlSearchOrder)
            If Not XL.IsMissing(MatchCase) Then app.FindMatchCase = CBool(MatchCase)
            Dim useFormat = Not XL.IsMissing(SearchFormat) AndAlso CBool(SearchFormat)
            Dim pattern = If(XL.IsMissing(What), "", CStr(What))
            If useFormat AndAlso Not app.FindFormat.HasCriteria Then Return Nothing

            Dim u = Sheet.UsedBox()
            If Not u.HasValue Then Return Nothing
            Dim cells As New List(Of Tuple(Of Integer, Integer))
            For Each b In Boxes
                Dim i As Box
                If b.Intersect(u.Value, i) Then
                    For r = i.R1 To i.R2
                        For c = i.C1 To i.C2
                            cells.Add(Tuple.Create(r, c))
                        Next
                    Next
                End If
            Next
            If app.FindOrder = XlSearchOrder.xlByColumns Then
                cells = cells.OrderBy(Function(t) t.Item2).ThenBy(Function(t) t.Item1).ToList()
            Else
                cells = cells.OrderBy(Function(t) t.Item1).ThenBy(Function(t) t.Item2).ToList()
            End If
            If SearchDirection = XlSearchDirection.xlPrevious Then cells.Reverse()
            If cells.Count = 0 Then Return Nothing

            ' Start after After (default: the range's first cell), wrapping around.
            Dim ar = First.R1, ac = First.C1
            If TypeOf After Is Range Then ar = DirectCast(After, Range).Row : ac = DirectCast(After, Range).Column
            Dim startIx = cells.FindIndex(Function(t) t.Item1 = ar AndAlso t.Item2 = ac)
            If startIx < 0 Then
                startIx = cells.FindLastIndex(Function(t) If(app.FindOrder = XlSearchOrder.xlByColumns, t.Item2 < ac OrElse (t.Item2 = ac AndAlso t.Item1 < ar), t.Item1 < ar OrElse (t.Item1 = ar AndAlso t.Item2 < ac)) = (SearchDirection = XlSearchDirection.xlNext))
            End If
            For k = 1 To cells.Count
                Dim t = cells((startIx + k + cells.Count) Mod cells.Count)
                Dim cell = X.Cell(t.Item1, t.Item2)
                If cell.IsMerged() AndAlso Not cell.MergedRange().FirstCell().Address.Equals(cell.Address) Then Continue For
                If useFormat AndAlso Not app.FindFormat.Matches(cell) Then Continue For
                If Not useFormat OrElse pattern.Length > 0 Then
                    If Not TextMatches(cell, pattern, app) Then Continue For
                End If
                Return Me.Cell(t.Item1, t.Item2)
            Next
            Return Nothing
        End Function

        Private Function TextMatches(cell As IXLCell, pattern As String, app As Application) As Boolean
            Dim text As String
            Select Case app.FindLookIn
                Case XlFindLookIn.xlComments : text = If(cell.HasComment, cell.GetComment().Text, Nothing)
                Case XlFindLookIn.xlValues : text = If(cell.IsEmpty(XLCellsUsedOptions.Contents), Nothing, cell.GetFormattedString(XL.EnUS))
                Case Else : text = XL.ReadFormula(cell, False)
            End Select
            If String.IsNullOrEmpty(text) Then Return False
            If pattern.Length = 0 Then Return True
            Dim p = If(app.FindLookAt = XlLookAt.xlPart, "*" & pattern & "*", pattern)
            If Not app.FindMatchCase Then p = p.ToUpperInvariant() : text = text.ToUpperInvariant()
            Return text Like p
        End Function

        Public Property Hidden As Object
            Get
                Dim b = First
                If Kind = RangeKind.Columns OrElse b.IsEntireCols Then
                    Return Uniform3(Enumerable.Range(b.C1, b.Cols).Select(Function(c) X.Column(c).IsHidden))
                End If
                Return Uniform3(Enumerable.Range(b.R1, b.Rows).Select(Function(r) X.Row(r).IsHidden))
            End Get
            Set(value As Object)
                For Each b In Boxes
                    If Kind = RangeKind.Columns OrElse b.IsEntireCols Then
                        If CBool(value) Then X.Columns(b.C1, b.C2).Hide() Else X.Columns(b.C1, b.C2).Unhide()
                    Else
                        If CBool(value) Then X.Rows(b.R1, b.R2).Hide() Else X.Rows(b.R1, b.R2).Unhide()
                    End If
                Next
                Dirty()
            End Set
        End Property

        Private Shared Function Uniform3(values As IEnumerable(Of Boolean)) As Object
            If values.All(Function(v) v) Then Return True
            If values.Any(Function(v) v) Then Return DBNull.Value
            Return False
        End Function

        Public Function [Select]() As Object
            Sheet.Application.SelectRange(Me, Me.Cell(First.R1, First.C1))
            Return True
        End Function

        Public Function Activate() As Object
            Dim w = Sheet.Application.ActiveWindow
            If w IsNot Nothing AndAlso w.ActiveSheet Is Sheet AndAlso w.Selection IsNot Nothing AndAlso w.Selection.Boxes.Any(Function(b) b.Contains(First.R1, First.C1)) Then
                w.ActiveCellRange = Me.Cell(First.R1, First.C1)
                Return True
            End If
            Sheet.Application.SelectRange(Me, Me.Cell(First.R1, First.C1))
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items().GetEnumerator()
        End Function

        Private Iterator Function Items() As IEnumerable(Of Range)
            For Each b In Boxes
                Select Case Kind
                    Case RangeKind.Rows
                        For r = b.R1 To b.R2
                            Yield New Range(Sheet, New Box(r, b.C1, r, b.C2), RangeKind.Rows)
                        Next
                    Case RangeKind.Columns
                        For c = b.C1 To b.C2
                            Yield New Range(Sheet, New Box(b.R1, c, b.R2, c), RangeKind.Columns)
                        Next
                    Case Else
                        For r = b.R1 To b.R2
                            For c = b.C1 To b.C2
                                Yield New Range(Sheet, New Box(r, c, r, c))
                            Next
                        Next
                End Select
            Next
        End Function
#End Region

#Region "Structure"
        Private Function ShiftsDown(Shift As Object, b As Box) As Boolean
            If XL.IsMissing(Shift) Then Return b.Cols >= b.Rows
            Return CInt(Shift) = XlInsertShiftDirection.xlShiftDown OrElse CInt(Shift) = XlDeleteShiftDirection.xlShiftUp
        End Function

        ''' <summary>
        ''' CopyOrigin is ignored. Excel uses it to choose whether inserted cells take their
        ''' formatting from the cells above or left, or from those below or right.
        ''' </summary>
        Public Function Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing) As Object
            For i = 0 To Boxes.Count - 1
                Dim b = Boxes(i), down = b.IsEntireRows OrElse (Not b.IsEntireCols AndAlso ShiftsDown(Shift, b))
                If b.IsEntireRows Then
                    X.Row(b.R1).InsertRowsAbove(b.Rows)
                ElseIf b.IsEntireCols Then
                    X.Column(b.C1).InsertColumnsBefore(b.Cols)
                ElseIf down Then
                    XRange(b).InsertRowsAbove(b.Rows)
                Else
                    XRange(b).InsertColumnsBefore(b.Cols)
                End If
                Sheet.Shift(b, down, False)
            Next
            Dirty()
            Return True
        End Function

        Public Function Delete(Optional Shift As Object = Nothing) As Object
            For Each b In Boxes.OrderByDescending(Function(e) e.R1).ThenByDescending(Function(e) e.C1)
                If b.IsEntireRows Then
                    X.Rows(b.R1, b.R2).Delete()
                ElseIf b.IsEntireCols Then
                    X.Columns(b.C1, b.C2).Delete()
                Else
                    XRange(b).Delete(If(ShiftsDown(Shift, b), XLShiftDeletedCells.ShiftCellsUp, XLShiftDeletedCells.ShiftCellsLeft))
                End If
                Sheet.Shift(b, b.IsEntireRows OrElse (Not b.IsEntireCols AndAlso ShiftsDown(Shift, b)), True)
            Next
            Sheet.ListObjects.Forget(Me)
            Dirty()
            Return True
        End Function

        Public Function Merge(Optional Across As Object = Nothing) As Object
            For Each b In Boxes
                If Not XL.IsMissing(Across) AndAlso CBool(Across) Then
                    For r = b.R1 To b.R2
                        If b.Cols > 1 Then X.Range(r, b.C1, r, b.C2).Merge()
                    Next
                ElseIf b.Rows > 1 OrElse b.Cols > 1 Then
                    XRange(b).Merge()
                End If
            Next
            Dirty()
            Return True
        End Function

        Public Function UnMerge() As Object
            For Each b In Boxes
                XRange(b).Unmerge()
            Next
            Dirty()
            Return True
        End Function

        Public Function Group(Optional Start As Object = Nothing, Optional [End] As Object = Nothing, Optional By As Object = Nothing, Optional Periods As Object = Nothing) As Object
            For Each b In Boxes
                If b.IsEntireCols Then X.Columns(b.C1, b.C2).Group() Else X.Rows(b.R1, b.R2).Group()
            Next
            Dirty()
            Return True
        End Function

        ''' <summary>Excel counts an ungrouped row or column as level 1 (ClosedXML as 0).</summary>
        Public ReadOnly Property OutlineLevel As Object
            Get
                Dim b = First
                If Kind = RangeKind.Columns OrElse b.IsEntireCols Then Return X.Column(b.C1).OutlineLevel + 1
                Return X.Row(b.R1).OutlineLevel + 1
            End Get
        End Property

        ''' <summary>Removes the grouping of the range's rows (entire columns: its columns; a cell block: both).</summary>
        Public Function ClearOutline() As Object
            For Each b In Boxes
                If Not b.IsEntireCols Then
                    For Each r In X.Rows(b.R1, b.R2) : r.OutlineLevel = 0 : Next
                End If
                If Not b.IsEntireRows Then
                    For Each c In X.Columns(b.C1, b.C2) : c.OutlineLevel = 0 : Next
                End If
            Next
            Dirty()
            Return True
        End Function

        ''' <summary>
        ''' Write-only here, while Excel's ShowDetail can also be read.
        ''' </summary>
        Public WriteOnly Property ShowDetail As Object
            Set(value As Object)
                For Each b In Boxes
                    If b.IsEntireCols Then
                        If CBool(value) Then X.Columns(b.C1, b.C2).Expand() Else X.Columns(b.C1, b.C2).Collapse()
                    Else
                        If CBool(value) Then X.Rows(b.R1, b.R2).Expand() Else X.Rows(b.R1, b.R2).Collapse()
                    End If
                Next
            End Set
        End Property

        ''' <summary>
        ''' Every exception is swallowed and True is still returned, and a plain cell block autofits
        ''' its rows. Excel raises an error when AutoFit is called on a range that is not whole rows
        ''' or whole columns.
        ''' </summary>
        Public Function AutoFit() As Object
            Try
                For Each b In Boxes
                    If b.IsEntireCols OrElse Kind = RangeKind.Columns Then X.Columns(b.C1, b.C2).AdjustToContents() Else X.Rows(b.R1, b.R2).AdjustToContents()
                Next
            Catch ex As Exception
            End Try
            Return True
        End Function

        Public Property RowHeight As Object
            Get
                ' Gives the first row's height even when the rows in the range differ, where Excel
                ' returns Null.
                Return X.Row(First.R1).Height
            End Get
            Set(value As Object)
                For Each b In Boxes
                    X.Rows(b.R1, b.R2).Height = CDbl(value)
                Next
                Dirty()
            End Set
        End Property

        Public Property ColumnWidth As Object
            Get
                ' Gives the first column's width even when the columns in the range differ, where
                ' Excel returns Null.
                Return X.Column(First.C1).Width
            End Get
            Set(value As Object)
                For Each b In Boxes
                    X.Columns(b.C1, b.C2).Width = CDbl(value)
                Next
                Dirty()
            End Set
        End Property

        ''' <summary>Points, from the column widths in characters (7 px per character plus 5 px, at 96 dpi).</summary>
        Public ReadOnly Property Width As Object
            Get
                Return Enumerable.Range(First.C1, First.Cols).Sum(Function(c) (X.Column(c).Width * 7 + 5) * 0.75)
            End Get
        End Property

        Public ReadOnly Property Height As Object
            Get
                Return Enumerable.Range(First.R1, First.Rows).Sum(Function(r) X.Row(r).Height)
            End Get
        End Property

        Public Property Style As Object
            Get
                Return Sheet.Book.Styles.Item(Sheet.StyleNameAt(First.R1, First.C1))
            End Get
            Set(value As Object)
                Dim st = If(TypeOf value Is Style, DirectCast(value, Style), Sheet.Book.Styles.Item(CStr(value)))
                st.ApplyTo(Me)
                For Each b In Boxes
                    Sheet.SetStyleName(b, st.Name)
                Next
                Dirty()
            End Set
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Me)
            End Get
        End Property

        Public Property HorizontalAlignment As Object
            Get
                Return Uniform(Function(c) CObj(Format.FromH(c.Style.Alignment.Horizontal)))
            End Get
            Set(value As Object)
                Dim h = Format.ToH(CInt(value))
                ForEachStyle(Sub(s) s.Alignment.Horizontal = h)
            End Set
        End Property

        Public Property VerticalAlignment As Object
            Get
                Return Uniform(Function(c) CObj(Format.FromV(c.Style.Alignment.Vertical)))
            End Get
            Set(value As Object)
                Dim v = Format.ToV(CInt(value))
                ForEachStyle(Sub(s) s.Alignment.Vertical = v)
            End Set
        End Property

        Public Property WrapText As Object
            Get
                Return Uniform(Function(c) c.Style.Alignment.WrapText)
            End Get
            Set(value As Object)
                ForEachStyle(Sub(s) s.Alignment.WrapText = CBool(value))
            End Set
        End Property

        Public Property IndentLevel As Object
            Get
                Return Uniform(Function(c) c.Style.Alignment.Indent)
            End Get
            Set(value As Object)
                ForEachStyle(Sub(s) s.Alignment.Indent = CInt(value))
            End Set
        End Property

        Public Property ShrinkToFit As Object
            Get
                Return Uniform(Function(c) c.Style.Alignment.ShrinkToFit)
            End Get
            Set(value As Object)
                ForEachStyle(Sub(s) s.Alignment.ShrinkToFit = CBool(value))
            End Set
        End Property

        Public ReadOnly Property Hyperlinks As Hyperlinks
            Get
                ' Built from the sheet alone, so it cannot be limited to this range. Excel's
                ' Range.Hyperlinks holds only the links inside the range.
                Return New Hyperlinks(Sheet)
            End Get
        End Property
#End Region
    End Class

    Public Class Areas
        Implements IEnumerable
        Private ReadOnly _rng As Range
        Friend Sub New(rng As Range)
            _rng = rng
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _rng.Boxes.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Integer) As Range
            Get
                Return New Range(_rng.Sheet, _rng.Boxes(Index - 1))
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _rng.Boxes.Select(Function(b) New Range(_rng.Sheet, b)).GetEnumerator()
        End Function
    End Class

End Namespace
