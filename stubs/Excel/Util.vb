' Stand-in helpers for Microsoft.Office.Interop.Excel: A1 addresses, cell values and colours as Excel
' hands them out through COM, worked out on the ClosedXML cells.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel
Imports CX = ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A rectangle of cells, 1-based and inclusive.</summary>
    Friend Structure Box
        Public R1, C1, R2, C2 As Integer
        Public Sub New(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Me.R1 = Math.Min(r1, r2) : Me.R2 = Math.Max(r1, r2)
            Me.C1 = Math.Min(c1, c2) : Me.C2 = Math.Max(c1, c2)
        End Sub
        Public ReadOnly Property Rows As Integer
            Get
                Return R2 - R1 + 1
            End Get
        End Property
        Public ReadOnly Property Cols As Integer
            Get
                Return C2 - C1 + 1
            End Get
        End Property
        Public ReadOnly Property IsEntireRows As Boolean
            Get
                Return C1 = 1 AndAlso C2 = XL.MaxCol
            End Get
        End Property
        Public ReadOnly Property IsEntireCols As Boolean
            Get
                Return R1 = 1 AndAlso R2 = XL.MaxRow
            End Get
        End Property
        Public Function Contains(r As Integer, c As Integer) As Boolean
            Return r >= R1 AndAlso r <= R2 AndAlso c >= C1 AndAlso c <= C2
        End Function
        Public Function Intersect(o As Box, ByRef result As Box) As Boolean
            Dim r1 = Math.Max(Me.R1, o.R1), r2 = Math.Min(Me.R2, o.R2), c1 = Math.Max(Me.C1, o.C1), c2 = Math.Min(Me.C2, o.C2)
            If r1 > r2 OrElse c1 > c2 Then Return False
            result = New Box(r1, c1, r2, c2)
            Return True
        End Function
        ''' <summary>This box after the cells of s are inserted or deleted (shifting rows when rows, else columns), moved as Excel moves a reference.</summary>
        Public Function Shifted(s As Box, rows As Boolean, del As Boolean) As Box
            ' Only a box lying within the shifted band moves; one spanning the whole sheet that way stays.
            If If(rows, C1 < s.C1 OrElse C2 > s.C2, R1 < s.R1 OrElse R2 > s.R2) Then Return Me
            Dim a1 = If(rows, R1, C1), a2 = If(rows, R2, C2), s1 = If(rows, s.R1, s.C1), s2 = If(rows, s.R2, s.C2)
            Dim max = If(rows, XL.MaxRow, XL.MaxCol), n = s2 - s1 + 1, len = a2 - a1 + 1
            If a1 = 1 AndAlso a2 = max Then Return Me
            If Not del Then
                If a1 >= s1 Then a1 += n
                If a2 >= s1 Then a2 = Math.Min(a2 + n, max)
            ElseIf a1 > s2 Then
                a1 -= n : a2 -= n
            Else
                Dim k = Math.Max(0, Math.Min(a2, s2) - Math.Max(a1, s1) + 1)
                If k = len Then Return Me ' wholly deleted: Excel leaves no cells to point at
                a1 = Math.Min(a1, s1) : a2 = a1 + len - k - 1
            End If
            If a1 > max Then Return Me
            Return If(rows, New Box(a1, C1, a2, C2), New Box(R1, a1, R2, a2))
        End Function
    End Structure

    Friend Module XL
        Friend Const MaxRow As Integer = 1048576
        Friend Const MaxCol As Integer = 16384
        Friend ReadOnly EnUS As CultureInfo = CultureInfo.GetCultureInfo("en-US")

        Friend Function ColName(n As Integer) As String
            Dim s = ""
            Do While n > 0
                Dim m = (n - 1) Mod 26
                s = ChrW(65 + m) & s
                n = (n - m - 1) \ 26
            Loop
            Return s
        End Function

        Friend Function ColNum(s As String) As Integer
            Dim n = 0
            For Each ch In s.ToUpperInvariant()
                n = n * 26 + (AscW(ch) - 64)
            Next
            Return n
        End Function

        ''' <summary>Parses an A1 reference (with or without $, sheet prefix, whole rows or columns). Nothing if it is no reference.</summary>
        Friend Function ParseRef(text As String, ByRef sheetName As String) As List(Of Box)
            Dim result As New List(Of Box)
            sheetName = Nothing
            For Each part In text.Split(","c)
                Dim p = part.Trim()
                Dim bang = p.LastIndexOf("!"c)
                If bang >= 0 Then
                    sheetName = p.Substring(0, bang).Trim("'"c).Replace("''", "'")
                    If sheetName.Contains("]") Then sheetName = sheetName.Substring(sheetName.IndexOf("]"c) + 1)
                    p = p.Substring(bang + 1)
                End If
                p = p.Replace("$", "")
                Dim ends = p.Split(":"c)
                If ends.Length > 2 Then Return Nothing
                Dim a = ParseEnd(ends(0)), b = If(ends.Length = 2, ParseEnd(ends(1)), ParseEnd(ends(0)))
                If a Is Nothing OrElse b Is Nothing Then Return Nothing
                If ends.Length = 1 AndAlso (a(0) = 0 OrElse a(1) = 0) Then Return Nothing
                Dim r1 = a(0), c1 = a(1), r2 = b(0), c2 = b(1)
                If r1 = 0 OrElse r2 = 0 Then r1 = 1 : r2 = MaxRow
                If c1 = 0 OrElse c2 = 0 Then c1 = 1 : c2 = MaxCol
                result.Add(New Box(r1, c1, r2, c2))
            Next
            Return result
        End Function

        ''' <summary>"B3" → {3,2}; "B" → {0,2}; "3" → {3,0}.</summary>
        Private Function ParseEnd(s As String) As Integer()
            Dim i = 0
            Do While i < s.Length AndAlso Char.IsLetter(s(i))
                i += 1
            Loop
            Dim letters = s.Substring(0, i), digits = s.Substring(i)
            If letters.Length > 3 OrElse (letters.Length = 0 AndAlso digits.Length = 0) Then Return Nothing
            If letters.Any(Function(ch) ch > "z"c OrElse Not Char.IsLetter(ch) OrElse AscW(Char.ToUpperInvariant(ch)) > 90) Then Return Nothing
            Dim r = 0
            If digits.Length > 0 AndAlso Not Integer.TryParse(digits, NumberStyles.None, CultureInfo.InvariantCulture, r) Then Return Nothing
            Dim c = If(letters.Length > 0, ColNum(letters), 0)
            If r > MaxRow OrElse c > MaxCol Then Return Nothing
            Return {r, c}
        End Function

        Friend Function A1(b As Box, rowAbs As Boolean, colAbs As Boolean) As String
            Dim rp = If(rowAbs, "$", ""), cp = If(colAbs, "$", "")
            If b.IsEntireCols Then Return cp & ColName(b.C1) & ":" & cp & ColName(b.C2)
            If b.IsEntireRows Then Return rp & b.R1 & ":" & rp & b.R2
            Dim s = cp & ColName(b.C1) & rp & b.R1
            If b.R1 <> b.R2 OrElse b.C1 <> b.C2 Then s &= ":" & cp & ColName(b.C2) & rp & b.R2
            Return s
        End Function

        Friend Function R1C1(b As Box) As String
            Dim s = "R" & b.R1 & "C" & b.C1
            If b.R1 <> b.R2 OrElse b.C1 <> b.C2 Then s &= ":R" & b.R2 & "C" & b.C2
            Return s
        End Function

        ''' <summary>"=Sheet1!R2C5:R3C6" → "=Sheet1!$E$2:$F$3" (absolute references only, as the callers write them).</summary>
        Friend Function R1C1ToA1(formula As String) As String
            Return Text.RegularExpressions.Regex.Replace(formula, "R(\d+)C(\d+)", Function(m) "$" & ColName(CInt(m.Groups(2).Value)) & "$" & m.Groups(1).Value)
        End Function

        Friend Function ErrorCode(e As XLError) As Integer
            Dim n As Integer
            Select Case e
                Case XLError.NullValue : n = 2000
                Case XLError.DivisionByZero : n = 2007
                Case XLError.IncompatibleValue : n = 2015
                Case XLError.CellReference : n = 2023
                Case XLError.NameNotRecognized : n = 2029
                Case XLError.NumberInvalid : n = 2036
                Case Else : n = 2042
            End Select
            Return &H800A0000 Or n
        End Function

        Friend Function ErrorFromCode(code As Integer) As XLError
            Select Case code And &HFFFF
                Case 2000 : Return XLError.NullValue
                Case 2007 : Return XLError.DivisionByZero
                Case 2015 : Return XLError.IncompatibleValue
                Case 2023 : Return XLError.CellReference
                Case 2029 : Return XLError.NameNotRecognized
                Case 2036 : Return XLError.NumberInvalid
                Case Else : Return XLError.NoValueAvailable
            End Select
        End Function

        Friend Function ErrorText(e As XLError) As String
            Select Case e
                Case XLError.NullValue : Return "#NULL!"
                Case XLError.DivisionByZero : Return "#DIV/0!"
                Case XLError.IncompatibleValue : Return "#VALUE!"
                Case XLError.CellReference : Return "#REF!"
                Case XLError.NameNotRecognized : Return "#NAME?"
                Case XLError.NumberInvalid : Return "#NUM!"
                Case Else : Return "#N/A"
            End Select
        End Function

        Friend Function CellValueOf(c As IXLCell) As XLCellValue
            If c.HasFormula Then
                Try
                    Return c.Value
                Catch ex As Exception
                    Return c.CachedValue
                End Try
            End If
            Return c.Value
        End Function

        ''' <summary>What Excel's Value (two = False) or Value2 (two = True) gives for one cell.</summary>
        Friend Function ReadValue(c As IXLCell, two As Boolean) As Object
            ' Apart from dates and times, Value and Value2 give the same result here, and every
            ' number comes back as a Double. Excel's Value also gives Decimal for
            ' currency-formatted cells.
            Dim v = CellValueOf(c)
            Select Case v.Type
                Case XLDataType.Blank : Return Nothing
                Case XLDataType.Boolean : Return v.GetBoolean()
                Case XLDataType.Number : Return v.GetNumber()
                Case XLDataType.Text : Return v.GetText()
                Case XLDataType.Error : Return ErrorCode(v.GetError())
                Case XLDataType.DateTime : Return If(two, CObj(v.GetDateTime().ToOADate()), v.GetDateTime())
                Case XLDataType.TimeSpan : Return If(two, CObj(v.GetTimeSpan().TotalDays), DateTime.FromOADate(v.GetTimeSpan().TotalDays))
            End Select
            Return Nothing
        End Function

        ''' <summary>What Excel's Formula gives for one cell: "=…" for a formula, else the constant as typed, "" when empty.</summary>
        Friend Function ReadFormula(c As IXLCell, rc As Boolean) As String
            If c.HasFormula Then Return "=" & If(rc, c.FormulaR1C1, c.FormulaA1)
            Dim v = c.Value
            Select Case v.Type
                Case XLDataType.Blank : Return ""
                Case XLDataType.Boolean : Return If(v.GetBoolean(), "TRUE", "FALSE")
                Case XLDataType.Number : Return v.GetNumber().ToString(CultureInfo.InvariantCulture)
                Case XLDataType.Text : Return v.GetText()
                Case XLDataType.Error : Return ErrorText(v.GetError())
                Case XLDataType.DateTime
                    Dim d = v.GetDateTime()
                    Return If(d.TimeOfDay = TimeSpan.Zero, d.ToString("M/d/yyyy", CultureInfo.InvariantCulture), d.ToString("M/d/yyyy h:mm:ss tt", CultureInfo.InvariantCulture))
                Case XLDataType.TimeSpan : Return DateTime.FromOADate(v.GetTimeSpan().TotalDays).ToString("h:mm:ss tt", CultureInfo.InvariantCulture)
            End Select
            Return ""
        End Function

        ''' <summary>Writes one value as Excel does: strings are parsed like typed input unless the cell is text-formatted.</summary>
        Friend Sub WriteValue(c As IXLCell, v As Object, rc As Boolean)
            If v Is Nothing OrElse TypeOf v Is DBNull OrElse v Is Type.Missing Then
                c.Clear(XLClearOptions.Contents)
                Return
            End If
            Select Case True
                Case TypeOf v Is String
                    Dim s = DirectCast(v, String)
                    Dim n As Double, d As DateTime
                    If s.Length = 0 Then
                        c.Clear(XLClearOptions.Contents)
                    ElseIf c.Style.NumberFormat.Format = "@" OrElse c.Style.NumberFormat.NumberFormatId = 49 Then
                        c.Value = s
                    ElseIf s.Length > 1 AndAlso s(0) = "="c Then
                        If rc Then c.FormulaR1C1 = s.Substring(1) Else c.FormulaA1 = s.Substring(1)
                    ElseIf s(0) = "'"c Then
                        c.Value = s.Substring(1)
                    ElseIf Double.TryParse(s, NumberStyles.Float Or NumberStyles.AllowThousands, EnUS, n) Then
                        c.Value = n
                    ElseIf s.Equals("TRUE", StringComparison.OrdinalIgnoreCase) OrElse s.Equals("FALSE", StringComparison.OrdinalIgnoreCase) Then
                        c.Value = s.Equals("TRUE", StringComparison.OrdinalIgnoreCase)
                    ElseIf (s.Contains("/") OrElse s.Contains(":")) AndAlso Char.IsDigit(s(0)) AndAlso DateTime.TryParse(s, EnUS, DateTimeStyles.None, d) Then
                        c.Value = d
                    Else
                        c.Value = s
                    End If
                Case TypeOf v Is Boolean : c.Value = CBool(v)
                Case TypeOf v Is DateTime : c.Value = CDate(v)
                Case TypeOf v Is ErrorWrapper : c.Value = ErrorFromCode(DirectCast(v, ErrorWrapper).ErrorCode)
                Case TypeOf v Is Decimal : c.Value = CDec(v)
                Case IsNumeric(v) AndAlso Not TypeOf v Is Char : c.Value = CDbl(v)
                Case Else : c.Value = v.ToString()
            End Select
        End Sub

        ''' <summary>Excel colours are BGR integers: R + G*256 + B*65536.</summary>
        Friend Function ToXL(bgr As Object) As XLColor
            If TypeOf bgr Is Drawing.Color Then Return XLColor.FromColor(DirectCast(bgr, Drawing.Color))
            Dim n = CInt(bgr)
            Return XLColor.FromArgb(n And &HFF, (n >> 8) And &HFF, (n >> 16) And &HFF)
        End Function

        Friend Function FromXL(c As XLColor, wb As XLWorkbook, dflt As Integer) As Integer
            If c Is Nothing OrElse Not c.HasValue Then Return dflt
            Try
                Dim col As Drawing.Color
                If c.ColorType = XLColorType.Theme Then
                    col = wb.Theme.ResolveThemeColor(c.ThemeColor).Color
                Else
                    col = c.Color
                End If
                Return col.R Or (CInt(col.G) << 8) Or (CInt(col.B) << 16)
            Catch ex As Exception
                Return dflt
            End Try
        End Function

        ''' <summary>The palette index of a colour (exact or nearest, as Excel does).</summary>
        Friend Function ColorIndexOf(bgr As Integer) As Integer
            Dim best = 1, bestD = Integer.MaxValue
            For i = 1 To 56
                ' Matches against ClosedXML's fixed default 56-colour palette. Excel matches
                ' against the workbook's own palette, which may have been changed.
                Dim p = XLColor.FromIndex(i + 7).Color
                Dim d = Math.Abs(p.R - (bgr And &HFF)) + Math.Abs(p.G - ((bgr >> 8) And &HFF)) + Math.Abs(p.B - ((bgr >> 16) And &HFF))
                If d < bestD Then best = i : bestD = d
            Next
            Return best
        End Function

        Friend Function FromColorIndex(i As Integer) As XLColor
            Return XLColor.FromIndex(i + 7)
        End Function

        ''' <summary>Excel's theme-colour numbers (1-based, Dark1 first) to ClosedXML's.</summary>
        Friend Function ToTheme(t As Integer) As CX.XLThemeColor
            Select Case t
                Case 1 : Return CX.XLThemeColor.Text1
                Case 2 : Return CX.XLThemeColor.Background1
                Case 3 : Return CX.XLThemeColor.Text2
                Case 4 : Return CX.XLThemeColor.Background2
                Case Else : Return CType(t - 1, CX.XLThemeColor)
            End Select
        End Function

        Friend Function FromTheme(t As CX.XLThemeColor) As Integer
            Select Case t
                Case CX.XLThemeColor.Text1 : Return 1
                Case CX.XLThemeColor.Background1 : Return 2
                Case CX.XLThemeColor.Text2 : Return 3
                Case CX.XLThemeColor.Background2 : Return 4
                Case Else : Return CInt(t) + 1
            End Select
        End Function

        Friend Function ComError(message As String, Optional code As Integer = &H800A03EC) As COMException
            Return New COMException(message, code)
        End Function

        ''' <summary>A collection's Item(Index): by name (any case) or by 1-based number.</summary>
        Friend Function Pick(Of T As Class)(list As List(Of T), index As Object, name As Func(Of T, Object)) As T
            If TypeOf index Is String Then
                Dim found = list.FirstOrDefault(Function(e) CStr(name(e)).Equals(CStr(index), StringComparison.OrdinalIgnoreCase))
                If found IsNot Nothing Then Return found
            ElseIf CInt(index) >= 1 AndAlso CInt(index) <= list.Count Then
                Return list(CInt(index) - 1)
            End If
            Throw New COMException("Subscript out of range", &H8002000B)
        End Function

        Friend Function IsMissing(o As Object) As Boolean
            Return o Is Nothing OrElse o Is Type.Missing OrElse TypeOf o Is System.Reflection.Missing
        End Function

        ''' <summary>Built-in number formats that files store only by id.</summary>
        Friend Function BuiltinFormat(id As Integer) As String
            Select Case id
                Case 0 : Return "General"
                Case 1 : Return "0"
                Case 2 : Return "0.00"
                Case 3 : Return "#,##0"
                Case 4 : Return "#,##0.00"
                Case 9 : Return "0%"
                Case 10 : Return "0.00%"
                Case 11 : Return "0.00E+00"
                Case 12 : Return "# ?/?"
                Case 13 : Return "# ??/??"
                Case 14 : Return "m/d/yyyy"
                Case 15 : Return "d-mmm-yy"
                Case 16 : Return "d-mmm"
                Case 17 : Return "mmm-yy"
                Case 18 : Return "h:mm AM/PM"
                Case 19 : Return "h:mm:ss AM/PM"
                Case 20 : Return "h:mm"
                Case 21 : Return "h:mm:ss"
                Case 22 : Return "m/d/yyyy h:mm"
                Case 37 : Return "#,##0 ;(#,##0)"
                Case 38 : Return "#,##0 ;[Red](#,##0)"
                Case 39 : Return "#,##0.00;(#,##0.00)"
                Case 40 : Return "#,##0.00;[Red](#,##0.00)"
                Case 45 : Return "mm:ss"
                Case 46 : Return "[h]:mm:ss"
                Case 47 : Return "mmss.0"
                Case 48 : Return "##0.0E+0"
                Case 49 : Return "@"
                Case Else : Return "General"
            End Select
        End Function
    End Module

End Namespace
