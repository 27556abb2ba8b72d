Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The compare run of one pair (Project.Execute calls Compare for each pair of its TodoList).
''' </summary>
Partial Public Class Pair

    ''' <summary>
    ''' Links rows and columns of both ranges, then compares the linked cells (contents, then
    ''' formats when Settings ask for them) and fills Results. report(stage, done) raises the
    ''' progress (done is this pair's share, 0 to 1) and returns False once the run is cancelled.
    ''' The pair compare is the same on every run; firstRun matters to the project only.
    ''' </summary>
    Friend Sub Compare(firstRun As Boolean, report As Func(Of ExecuteStage, Double, Boolean))
        _results.Clear()
        map = Nothing
        If Not IsValid Then Exit Sub
        If Not report(ExecuteStage.Link, 0) Then Exit Sub

        Dim ml As Linkers.MapList
        If IsDB Then
            ' The database linkers add the field and key lines, the linked items and the results of
            ' missing fields, missing rows and duplicates themselves.
            ml = New Linkers.MapList(Me, New Base.LineList, New Base.LineList)
            Dim dbCols As New Linkers.DB.ColLinker(Me)
            dbCols.Link(ml)
            Dim dbRows As New Linkers.DB.RowLinker(Me)
            dbRows.Link(ml)
        Else
            Dim cols As New Linkers.ColLinker(Me)
            Dim rows As New Linkers.RowLinker(Me, cols.keysP, cols.keysS)
            ml = New Linkers.MapList(Me, rows.LineList, cols.LineList)
            ' A row or column item stands for lines present on one side only (its ID).
            For Each itm In ml.Where(Function(m) TypeOf m IsNot Linkers.LnkMapItem)
                _results.Items.Add(New ResultMiss(itm, If(TypeOf itm Is Linkers.RowMapItem, ResultType.MissingRow, ResultType.MissingCol)))
            Next
        End If
        map = ml
        If Not report(ExecuteStage.Link, 0.3) Then Exit Sub

        Dim settings = Project.Settings
        Dim linked = ml.OfType(Of Linkers.LnkMapItem).ToArray
        If Not CompareContents(ml, linked, settings, report) Then Exit Sub
        If settings.Contents.HasFlag(ContentFlag.Names) AndAlso ml.Count > 0 Then CompareNames(If(linked.FirstOrDefault, ml(0)))

        Dim groups = CType(settings.Formats And Not FormatFlag.Enabled, Com.Formats)
        If settings.FormatIsActive AndAlso groups <> 0 Then
            If Not report(ExecuteStage.CompareFormats, 0.8) Then Exit Sub
            CompareFormats(ml, linked, groups, report)
        End If
    End Sub

#Region " Contents "
    ''' <summary>
    ''' Adds a DifferentContent for each linked cell whose constant or formula differs (a formula
    ''' against a constant included) and a DifferentValue where the formulas are the same but their
    ''' values are not; with ContentFlag.Comments also a DifferentComment.
    ''' </summary>
    Private Function CompareContents(ml As Linkers.MapList, linked As Linkers.LnkMapItem(), settings As Settings, report As Func(Of ExecuteStage, Double, Boolean)) As Boolean
        If Not report(ExecuteStage.CompareContent, 0.3) Then Return False
        Dim vals(1)(,) As Object, fmls(1)(,) As Object, fmlsRC(1)(,) As Object, notes(1) As Dictionary(Of Long, String)
        Dim withNotes As Boolean = settings.Contents.HasFlag(ContentFlag.Comments)
        For s As Integer = 0 To 1
            vals(s) = ml.rng(s).ReadExcelData(DataProperty.Value2, True)
            If ExcelFunctions.NullOrBoolean(ml.rng(s).HasFormula) <> 0 Then
                fmls(s) = ml.rng(s).ReadExcelData(DataProperty.FormulaA1, False)
                ' Database rows are linked by key, not by position, so their formulas are compared
                ' in the relative R1C1 form.
                If IsDB Then fmlsRC(s) = ml.rng(s).ReadExcelData(DataProperty.FormulaRC, False)
            End If
            If withNotes Then notes(s) = ReadComments(ml.rng(s))
        Next
        ' With rows or columns shifted, a source formula is compared after moving its references
        ' through the map to the target's positions.
        Dim shifted As Boolean = Not IsDB AndAlso (ml.rowsShifted OrElse ml.colsShifted)

        Dim total As Long = Math.Max(1L, linked.Sum(Function(m) CLng(m.row.len(0)) * m.col.len(0)))
        Dim done As Long, nextReport As Long = 4096
        For Each itm In linked
            For r As Integer = 1 To itm.row.len(0)
                Dim r0 As Integer = itm.row.pos(0) + r - 1, r1 As Integer = itm.row.pos(1) + r - 1
                For c As Integer = 1 To itm.col.len(0)
                    Dim c0 As Integer = itm.col.pos(0) + c - 1, c1 As Integer = itm.col.pos(1) + c - 1
                    Dim v0 As Object = vals(0)(r0, c0), v1 As Object = vals(1)(r1, c1)
                    Dim f0 As String = FormulaAt(fmls(0), r0, c0), f1 As String = FormulaAt(fmls(1), r1, c1)
                    If f0 IsNot Nothing AndAlso f1 IsNot Nothing Then
                        Dim same As Boolean
                        If IsDB Then
                            same = String.Equals(FormulaAt(fmlsRC(0), r0, c0), FormulaAt(fmlsRC(1), r1, c1))
                        Else
                            same = (f0 = f1 AndAlso Not shifted) OrElse SameFormula(f0, f1, ml, shifted)
                        End If
                        If Not same Then
                            _results.Items.Add(New ResultDiff(itm, r, c, ResultType.DifferentContent, f0, f1, v0, v1, True, True))
                        ElseIf Not SameValue(v0, v1) Then
                            _results.Items.Add(New ResultDiff(itm, r, c, ResultType.DifferentValue, f0, f1, v0, v1, True, True))
                        End If
                    ElseIf f0 IsNot Nothing OrElse f1 IsNot Nothing OrElse Not SameValue(v0, v1) Then
                        _results.Items.Add(New ResultDiff(itm, r, c, ResultType.DifferentContent, f0, f1, v0, v1, f0 IsNot Nothing, f1 IsNot Nothing))
                    End If
                    If withNotes Then
                        Dim n0 As String = Nothing, n1 As String = Nothing
                        notes(0).TryGetValue(CellKey(r0, c0), n0)
                        notes(1).TryGetValue(CellKey(r1, c1), n1)
                        If Not String.Equals(n0, n1) Then _results.Items.Add(New ResultDiff(itm, r, c, ResultType.DifferentComment, n0, n1))
                    End If
                Next
                done += itm.col.len(0)
                If done >= nextReport Then
                    nextReport = done + 4096
                    If Not report(ExecuteStage.CompareContent, 0.3 + 0.5 * done / total) Then Return False
                End If
            Next
        Next
        Return report(ExecuteStage.CompareContent, 0.8)
    End Function

    ''' <summary>The formula text of a cell, or Nothing for a constant.</summary>
    Private Shared Function FormulaAt(fml(,) As Object, r As Integer, c As Integer) As String
        If fml Is Nothing Then Return Nothing
        Dim f As String = TryCast(fml(r, c), String)
        Return If(f IsNot Nothing AndAlso f.StartsWith("="), f, Nothing)
    End Function

    Private Shared ReadOnly parser As New Differencing.FmlParser

    ''' <summary>
    ''' Compares two A1 formulas token by token; with shifted lines each source reference is first
    ''' moved through the map to the target's rows and columns (as Base.Formula does), so =B5*2
    ''' above an inserted row equals =B6*2.
    ''' </summary>
    Private Shared Function SameFormula(f0 As String, f1 As String, ml As Linkers.MapList, shifted As Boolean) As Boolean
        Dim t0 = parser.Tokens(f0), t1 = parser.Tokens(f1)
        If t0.Length <> t1.Length Then Return False
        For i As Integer = 0 To t0.Length - 1
            Dim v0 As String = t0(i).value
            Dim isRef As Boolean = t0(i).minor = Differencing.Minors.Range
            If shifted AndAlso isRef Then
                Dim ref As New Linkers.RefParser(v0)
                ' References with an external part (another sheet or book) stay as they are.
                If ref.Ext.Length = 0 Then v0 = ml.Locate(SideID.src, ref).ToString()
            End If
            ' Text inside a formula keeps its case; references do not.
            If Not String.Equals(v0, t1(i).value, If(isRef, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Values are the same when both are empty, or of one type and equal (text by case).</summary>
    Private Shared Function SameValue(a As Object, b As Object) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return a Is Nothing AndAlso b Is Nothing
        Return a.GetType Is b.GetType AndAlso a.Equals(b)
    End Function

    Private Shared Function CellKey(r As Integer, c As Integer) As Long
        Return (CLng(r) << 32) + c
    End Function

    ''' <summary>The comment texts of the range by their 1-based position in it.</summary>
    Private Shared Function ReadComments(rng As Excel.Range) As Dictionary(Of Long, String)
        Dim dic As New Dictionary(Of Long, String)
        For Each cmt As Excel.Comment In rng.Worksheet.Comments
            Dim cell As Excel.Range = cmt.Parent
            Dim r As Integer = cell.Row - rng.Row + 1, c As Integer = cell.Column - rng.Column + 1
            If r >= 1 AndAlso c >= 1 AndAlso r <= rng.Rows.Count AndAlso c <= rng.Columns.Count Then dic(CellKey(r, c)) = cmt.Text()
        Next
        Return dic
    End Function

    ''' <summary>
    ''' Adds a DifferentName for each defined name found on one side only or referring elsewhere on
    ''' the other: the names local to the pair's sheets, and for pair 1 also the workbook-global
    ''' names. A name has no cell of its own; its result takes the pair's first map item.
    ''' </summary>
    Private Sub CompareNames(itm As Linkers.MapItem)
        Dim found(1) As Dictionary(Of String, NameSide)
        For s As Integer = 0 To 1
            found(s) = New Dictionary(Of String, NameSide)(StringComparer.OrdinalIgnoreCase)
            If IDX = 1 Then
                For Each nm As Excel.Name In Project.Files(CType(s, SideID)).Workbook.Names
                    Dim ns As New NameSide(nm)
                    If ns.IsGlobal Then found(s)(ns.NameShort) = ns
                Next
            End If
            For Each nm As Excel.Name In _sides(s).Worksheet.Names
                Dim ns As New NameSide(nm)
                If Not ns.IsGlobal Then found(s)("!" & ns.NameShort) = ns
            Next
        Next
        For Each key In found(0).Keys.Union(found(1).Keys, StringComparer.OrdinalIgnoreCase).ToList
            Dim n0 As NameSide = Nothing, n1 As NameSide = Nothing
            found(0).TryGetValue(key, n0)
            found(1).TryGetValue(key, n1)
            If n0 Is Nothing OrElse n1 Is Nothing OrElse Not String.Equals(n0.RefA1, n1.RefA1, StringComparison.OrdinalIgnoreCase) Then
                _results.Items.Add(New ResultName(itm, {n0, n1}, ResultType.DifferentName))
            End If
        Next
    End Sub
#End Region

#Region " Formats "
    ''' <summary>Block size limit: a linked item is compared in blocks of at most this many rows and columns.</summary>
    Private Const FormatBlock As Integer = 256

    ''' <summary>
    ''' Adds a DifferentFormat for each linked cell whose format differs in the groups asked for.
    ''' The source side holds the key of the differing parts' captions (Results.FormatGrpsLookup),
    ''' the target side the key of both sides' format text of those groups (FormatValsLookup).
    ''' Blocks whose format reads as one and the same on both sides are passed whole; the others
    ''' are halved down to single cells.
    ''' </summary>
    Private Sub CompareFormats(ml As Linkers.MapList, linked As Linkers.LnkMapItem(), groups As Com.Formats, report As Func(Of ExecuteStage, Double, Boolean))
        Dim total As Long = Math.Max(1L, linked.Sum(Function(m) CLng(m.row.len(0)) * m.col.len(0)))
        Dim done As Long, nextReport As Long
        Dim progress As Func(Of Long, Boolean) = Function(n)
                                                     done += n
                                                     If done < nextReport Then Return True
                                                     nextReport = done + 256
                                                     Return report(ExecuteStage.CompareFormats, 0.8 + 0.2 * done / total)
                                                 End Function
        For Each itm In linked
            For r As Integer = 1 To itm.row.len(0) Step FormatBlock
                For c As Integer = 1 To itm.col.len(0) Step FormatBlock
                    If Not CompareBlock(ml, itm, r, c, Math.Min(FormatBlock, itm.row.len(0) - r + 1), Math.Min(FormatBlock, itm.col.len(0) - c + 1), groups, progress) Then Exit Sub
                Next
            Next
        Next
    End Sub

    ''' <summary>Compares the formats of the block of nr x nc cells at (r, c) of a linked item; False once cancelled.</summary>
    Private Function CompareBlock(ml As Linkers.MapList, itm As Linkers.LnkMapItem, r As Integer, c As Integer, nr As Integer, nc As Integer, groups As Com.Formats, progress As Func(Of Long, Boolean)) As Boolean
        Dim b0 As Excel.Range = ml.rng(0).GetArea(itm.row.pos(0) + r - 1, itm.col.pos(0) + c - 1, nr, nc)
        Dim b1 As Excel.Range = ml.rng(1).GetArea(itm.row.pos(1) + r - 1, itm.col.pos(1) + c - 1, nr, nc)
        If nr = 1 AndAlso nc = 1 Then
            Dim mixed As Boolean
            Dim fs As Com.FormatType = ReadFormat(b0, groups, mixed), ft As Com.FormatType = ReadFormat(b1, groups, mixed)
            Dim d As Com.FlagType = fs.CompareTo(ft, groups)
            Dim diff As Com.Formats = DiffGroups(d)
            If diff <> 0 Then
                ' The captions name the differing groups only.
                d.Format = diff
                Dim grpKey = LookupKey(Dorveren.Results.FormatGrpsLookup, d.ToString())
                Dim valKey = LookupKey(Dorveren.Results.FormatValsLookup, fs.ToText(diff) & vbLf & "→" & vbLf & ft.ToText(diff))
                _results.Items.Add(New ResultDiff(itm, r, c, ResultType.DifferentFormat, grpKey, valKey))
            End If
            Return progress(1)
        End If
        If SameBlock(b0, b1, nr, nc, groups) Then Return progress(CLng(nr) * nc)
        ' Halve the longer side.
        If nr >= nc Then
            Dim h As Integer = nr \ 2
            Return CompareBlock(ml, itm, r, c, h, nc, groups, progress) AndAlso CompareBlock(ml, itm, r + h, c, nr - h, nc, groups, progress)
        Else
            Dim h As Integer = nc \ 2
            Return CompareBlock(ml, itm, r, c, nr, h, groups, progress) AndAlso CompareBlock(ml, itm, r, c + h, nr, nc - h, groups, progress)
        End If
    End Function

    ''' <summary>
    ''' True when both blocks read the same, unmixed format in every group asked for. A block's
    ''' borders are read per column (left and right edges) and per row (top and bottom edges), which
    ''' together are the borders of each of its cells.
    ''' </summary>
    Private Shared Function SameBlock(b0 As Excel.Range, b1 As Excel.Range, nr As Integer, nc As Integer, groups As Com.Formats) As Boolean
        Dim mixed As Boolean
        Dim other As Com.Formats = groups And Not Com.Formats.Borders
        If other <> 0 Then
            Dim f0 As Com.FormatType = ReadFormat(b0, other, mixed), f1 As Com.FormatType = ReadFormat(b1, other, mixed)
            If mixed OrElse DiffGroups(f0.CompareTo(f1, other)) <> 0 Then Return False
        End If
        If groups.HasFlag(Com.Formats.Borders) Then
            For i As Integer = 1 To nc
                For Each edge In {Excel.XlBordersIndex.xlEdgeLeft, Excel.XlBordersIndex.xlEdgeRight}
                    Dim e0 = ReadBorder(b0.GetCols(i), edge, mixed), e1 = ReadBorder(b1.GetCols(i), edge, mixed)
                    If mixed OrElse Not e0.Equals(e1) Then Return False
                Next
            Next
            For i As Integer = 1 To nr
                For Each edge In {Excel.XlBordersIndex.xlEdgeTop, Excel.XlBordersIndex.xlEdgeBottom}
                    Dim e0 = ReadBorder(b0.GetRows(i), edge, mixed), e1 = ReadBorder(b1.GetRows(i), edge, mixed)
                    If mixed OrElse Not e0.Equals(e1) Then Return False
                Next
            Next
        End If
        Return True
    End Function

    Private Shared Function DiffGroups(d As Com.FlagType) As Com.Formats
        Dim g As Com.Formats = 0
        If d.Style <> 0 Then g = g Or Com.Formats.Style
        If d.Number <> 0 Then g = g Or Com.Formats.Number
        If d.Alignment <> 0 Then g = g Or Com.Formats.Alignment
        If d.Font <> 0 Then g = g Or Com.Formats.Font
        If d.Borders <> 0 Then g = g Or Com.Formats.Borders
        If d.Interior <> 0 Then g = g Or Com.Formats.Interior
        If d.Protection <> 0 Then g = g Or Com.Formats.Protection
        Return g
    End Function

    ''' <summary>The key of text in a lookup table; an equal text is stored once.</summary>
    Private Shared Function LookupKey(lookup As Dictionary(Of Integer, String), text As String) As Integer
        SyncLock lookup
            For Each kv In lookup
                If kv.Value = text Then Return kv.Key
            Next
            Dim key As Integer = lookup.Count
            lookup(key) = text
            Return key
        End SyncLock
    End Function

    ''' <summary>
    ''' The format of a range in the groups asked for, read through the object model; mixed is set
    ''' when some property differs across the range's cells. Borders are read as the range's edges.
    ''' </summary>
    Private Shared Function ReadFormat(rng As Excel.Range, groups As Com.Formats, ByRef mixed As Boolean) As Com.FormatType
        Dim f As New Com.FormatType
        If groups.HasFlag(Com.Formats.Style) Then
            Dim st As Object = Prop(rng, "Style", mixed)
            f.Style.BuiltIn = ToBool(Prop(st, "BuiltIn", mixed))
            f.Style.Name = ToStr(Prop(st, "Name", mixed))
            f.Style.NameLocal = ToStr(Prop(st, "NameLocal", mixed))
        End If
        If groups.HasFlag(Com.Formats.Number) Then f.Number.NumberFormat = ToStr(Prop(rng, "NumberFormat", mixed))
        If groups.HasFlag(Com.Formats.Alignment) Then
            f.Alignment.Horizontal = ToInt(Prop(rng, "HorizontalAlignment", mixed))
            f.Alignment.Vertical = ToInt(Prop(rng, "VerticalAlignment", mixed))
            f.Alignment.WrapText = ToBool(Prop(rng, "WrapText", mixed))
            f.Alignment.MergeCells = ToBool(Prop(rng, "MergeCells", mixed))
            f.Alignment.ShrinkToFit = ToBool(Prop(rng, "ShrinkToFit", mixed))
            f.Alignment.AddIndent = ToBool(Prop(rng, "AddIndent", mixed))
            f.Alignment.IndentLevel = ToInt(Prop(rng, "IndentLevel", mixed))
            f.Alignment.Orientation = ToInt(Prop(rng, "Orientation", mixed))
            f.Alignment.ReadingOrder = ToInt(Prop(rng, "ReadingOrder", mixed))
        End If
        If groups.HasFlag(Com.Formats.Font) Then
            Dim fnt As Object = Prop(rng, "Font", mixed)
            f.Font.Bold = ToBool(Prop(fnt, "Bold", mixed))
            f.Font.Italic = ToBool(Prop(fnt, "Italic", mixed))
            f.Font.Strikethrough = ToBool(Prop(fnt, "Strikethrough", mixed))
            f.Font.Subscript = ToBool(Prop(fnt, "Subscript", mixed))
            f.Font.Superscript = ToBool(Prop(fnt, "Superscript", mixed))
            f.Font.Underline = ToInt(Prop(fnt, "Underline", mixed))
            f.Font.ThemeFont = ToInt(Prop(fnt, "ThemeFont", mixed))
            f.Font.Name = ToStr(Prop(fnt, "Name", mixed))
            f.Font.Size = ToDbl(Prop(fnt, "Size", mixed))
            f.Font.Color = ReadColor(fnt, "Color", "ColorIndex", "ThemeColor", "TintAndShade", mixed)
        End If
        If groups.HasFlag(Com.Formats.Interior) Then
            Dim inr As Object = Prop(rng, "Interior", mixed)
            f.Interior.Pattern = ToInt(Prop(inr, "Pattern", mixed))
            f.Interior.Background = ReadColor(inr, "Color", "ColorIndex", "ThemeColor", "TintAndShade", mixed)
            f.Interior.Foreground = ReadColor(inr, "PatternColor", "PatternColorIndex", "PatternThemeColor", "PatternTintAndShade", mixed)
        End If
        If groups.HasFlag(Com.Formats.Borders) Then
            f.Borders.Border1 = ReadBorder(rng, Excel.XlBordersIndex.xlEdgeLeft, mixed)
            f.Borders.Border2 = ReadBorder(rng, Excel.XlBordersIndex.xlEdgeRight, mixed)
            f.Borders.Border3 = ReadBorder(rng, Excel.XlBordersIndex.xlEdgeTop, mixed)
            f.Borders.Border4 = ReadBorder(rng, Excel.XlBordersIndex.xlEdgeBottom, mixed)
        End If
        If groups.HasFlag(Com.Formats.Protection) Then
            f.Protection.Locked = ToBool(Prop(rng, "Locked", mixed))
            f.Protection.FormulaHidden = ToBool(Prop(rng, "FormulaHidden", mixed))
        End If
        Return f
    End Function

    Private Shared Function ReadBorder(rng As Excel.Range, index As Excel.XlBordersIndex, ByRef mixed As Boolean) As Com.BorderType
        Dim b As New Com.BorderType
        Dim one As Object = Nothing
        Try
            one = rng.Borders(index)
        Catch ex As Exception
        End Try
        b.LineStyle = ToInt(Prop(one, "LineStyle", mixed))
        b.Weight = ToInt(Prop(one, "Weight", mixed))
        b.Color = ReadColor(one, "Color", "ColorIndex", "ThemeColor", "TintAndShade", mixed)
        Return b
    End Function

    Private Shared Function ReadColor(obj As Object, color As String, index As String, theme As String, tint As String, ByRef mixed As Boolean) As Com.ColorType
        Dim t As New Com.ColorType
        t.Color = ToInt(Prop(obj, color, mixed))
        t.ColorIndex = ToInt(Prop(obj, index, mixed))
        t.ThemeColor = ToInt(Prop(obj, theme, mixed))
        t.TintAndShade = ToDbl(Prop(obj, tint, mixed))
        Return t
    End Function

    ''' <summary>Members an object model type lacks, so they are not asked for again.</summary>
    Private Shared ReadOnly missing As New HashSet(Of String)

    ''' <summary>
    ''' A property read late-bound; Nothing when the object is Nothing, lacks the member or the
    ''' read fails. A range whose cells differ gives DBNull, which sets mixed.
    ''' </summary>
    Private Shared Function Prop(obj As Object, name As String, ByRef mixed As Boolean) As Object
        If obj Is Nothing Then Return Nothing
        Dim key As String = obj.GetType.FullName & "." & name
        If missing.Contains(key) Then Return Nothing
        Try
            Dim v As Object = CallByName(obj, name, CallType.Get)
            If IsDBNull(v) Then
                mixed = True
                Return Nothing
            End If
            Return v
        Catch ex As MissingMemberException
            SyncLock missing
                missing.Add(key)
            End SyncLock
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Shared Function ToInt(v As Object) As Integer
        Try
            Return If(v Is Nothing, 0, CInt(v))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Private Shared Function ToDbl(v As Object) As Double
        Try
            Return If(v Is Nothing, 0.0, CDbl(v))
        Catch ex As Exception
            Return 0.0
        End Try
    End Function

    Private Shared Function ToBool(v As Object) As Boolean
        Try
            Return If(v Is Nothing, False, CBool(v))
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function ToStr(v As Object) As String
        Return If(v Is Nothing, String.Empty, CStr(v))
    End Function
#End Region

End Class
