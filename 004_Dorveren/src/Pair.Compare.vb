Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The compare run of one pair (Project.Execute calls Compare for each pair of its TodoList).
''' </summary>
Partial Public Class Pair

    ''' <summary>
    ''' Links rows and columns of both ranges, then compares the linked cells (contents, then
    ''' formats when Settings ask for them) and fills Results. report(stage, done) raises the
    ''' progress (done is this pair's share, 0 to 1) and returns False once the run is cancelled.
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
                        ElseIf f0 = f1 AndAlso Not shifted Then
                            same = True
                        Else
                            same = SameFormula(itm, r, c, ml, shifted)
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

    ''' <summary>
    ''' Compares the formulas of cell (r, c) of a linked item; with shifted lines the source
    ''' references are first moved to the target's rows and columns.
    ''' </summary>
    Private Shared Function SameFormula(itm As Linkers.LnkMapItem, r As Integer, c As Integer, ml As Linkers.MapList, shifted As Boolean) As Boolean
        Try
            Dim src As New Base.Formula(CType(itm(SideID.src).Cells(r, c), Excel.Range), True, False, If(shifted, ml, Nothing), SideID.src)
            Dim tgt As New Base.Formula(CType(itm(SideID.tgt).Cells(r, c), Excel.Range), True, False)
            Return src.fml(0) = tgt.fml(0)
        Catch ex As Exception
            Return False
        End Try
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
    ''' <summary>
    ''' Adds a DifferentFormat for each linked cell whose format differs in the groups asked for.
    ''' The source side holds the key of the differing parts' captions (Results.FormatGrpsLookup),
    ''' the target side the key of both sides' format text of those groups (FormatValsLookup).
    ''' </summary>
    Private Sub CompareFormats(ml As Linkers.MapList, linked As Linkers.LnkMapItem(), groups As Com.Formats, report As Func(Of ExecuteStage, Double, Boolean))
        Dim total As Long = Math.Max(1L, linked.Sum(Function(m) CLng(m.row.len(0)) * m.col.len(0)))
        Dim done As Long
        For Each itm In linked
            Dim rng0 As Excel.Range = itm(SideID.src), rng1 As Excel.Range = itm(SideID.tgt)
            For r As Integer = 1 To itm.row.len(0)
                For c As Integer = 1 To itm.col.len(0)
                    Dim fs As Com.FormatType = ReadFormat(CType(rng0.Cells(r, c), Excel.Range))
                    Dim ft As Com.FormatType = ReadFormat(CType(rng1.Cells(r, c), Excel.Range))
                    Dim d As Com.FlagType = fs.CompareTo(ft, groups)
                    Dim diff As Com.Formats = DiffGroups(d)
                    If diff <> 0 Then
                        Dim grpKey = LookupKey(Dorveren.Results.FormatGrpsLookup, d.ToString())
                        Dim valKey = LookupKey(Dorveren.Results.FormatValsLookup, fs.ToText(diff) & vbLf & "→" & vbLf & ft.ToText(diff))
                        _results.Items.Add(New ResultDiff(itm, r, c, ResultType.DifferentFormat, grpKey, valKey))
                    End If
                Next
                done += itm.col.len(0)
                If Not report(ExecuteStage.CompareFormats, 0.8 + 0.2 * done / total) Then Exit Sub
            Next
        Next
    End Sub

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

    ''' <summary>The format of one cell, read through the object model.</summary>
    Private Shared Function ReadFormat(cell As Excel.Range) As Com.FormatType
        Dim f As New Com.FormatType
        Dim st As Object = Prop(cell, "Style")
        f.Style.BuiltIn = ToBool(Prop(st, "BuiltIn"))
        f.Style.Name = ToStr(Prop(st, "Name"))
        f.Style.NameLocal = ToStr(Prop(st, "NameLocal"))
        f.Number.NumberFormat = ToStr(Prop(cell, "NumberFormat"))
        f.Alignment.Horizontal = ToInt(Prop(cell, "HorizontalAlignment"))
        f.Alignment.Vertical = ToInt(Prop(cell, "VerticalAlignment"))
        f.Alignment.WrapText = ToBool(Prop(cell, "WrapText"))
        f.Alignment.MergeCells = ToBool(Prop(cell, "MergeCells"))
        f.Alignment.ShrinkToFit = ToBool(Prop(cell, "ShrinkToFit"))
        f.Alignment.AddIndent = ToBool(Prop(cell, "AddIndent"))
        f.Alignment.IndentLevel = ToInt(Prop(cell, "IndentLevel"))
        f.Alignment.Orientation = ToInt(Prop(cell, "Orientation"))
        f.Alignment.ReadingOrder = ToInt(Prop(cell, "ReadingOrder"))
        Dim fnt As Object = Prop(cell, "Font")
        f.Font.Bold = ToBool(Prop(fnt, "Bold"))
        f.Font.Italic = ToBool(Prop(fnt, "Italic"))
        f.Font.Strikethrough = ToBool(Prop(fnt, "Strikethrough"))
        f.Font.Subscript = ToBool(Prop(fnt, "Subscript"))
        f.Font.Superscript = ToBool(Prop(fnt, "Superscript"))
        f.Font.Underline = ToInt(Prop(fnt, "Underline"))
        f.Font.ThemeFont = ToInt(Prop(fnt, "ThemeFont"))
        f.Font.Name = ToStr(Prop(fnt, "Name"))
        f.Font.Size = ToDbl(Prop(fnt, "Size"))
        f.Font.Color = ReadColor(fnt, "Color", "ColorIndex", "ThemeColor", "TintAndShade")
        Dim inr As Object = Prop(cell, "Interior")
        f.Interior.Pattern = ToInt(Prop(inr, "Pattern"))
        f.Interior.Background = ReadColor(inr, "Color", "ColorIndex", "ThemeColor", "TintAndShade")
        f.Interior.Foreground = ReadColor(inr, "PatternColor", "PatternColorIndex", "PatternThemeColor", "PatternTintAndShade")
        Dim brd As Excel.Borders = cell.Borders
        f.Borders.Border1 = ReadBorder(brd, Excel.XlBordersIndex.xlEdgeLeft)
        f.Borders.Border2 = ReadBorder(brd, Excel.XlBordersIndex.xlEdgeRight)
        f.Borders.Border3 = ReadBorder(brd, Excel.XlBordersIndex.xlEdgeTop)
        f.Borders.Border4 = ReadBorder(brd, Excel.XlBordersIndex.xlEdgeBottom)
        f.Protection.Locked = ToBool(Prop(cell, "Locked"))
        f.Protection.FormulaHidden = ToBool(Prop(cell, "FormulaHidden"))
        Return f
    End Function

    Private Shared Function ReadBorder(brd As Excel.Borders, index As Excel.XlBordersIndex) As Com.BorderType
        Dim b As New Com.BorderType
        Dim one As Object = Nothing
        Try
            one = brd(index)
        Catch ex As Exception
        End Try
        b.LineStyle = ToInt(Prop(one, "LineStyle"))
        b.Weight = ToInt(Prop(one, "Weight"))
        b.Color = ReadColor(one, "Color", "ColorIndex", "ThemeColor", "TintAndShade")
        Return b
    End Function

    Private Shared Function ReadColor(obj As Object, color As String, index As String, theme As String, tint As String) As Com.ColorType
        Dim t As New Com.ColorType
        t.Color = ToInt(Prop(obj, color))
        t.ColorIndex = ToInt(Prop(obj, index))
        t.ThemeColor = ToInt(Prop(obj, theme))
        t.TintAndShade = ToDbl(Prop(obj, tint))
        Return t
    End Function

    ''' <summary>Members an object model type lacks, so they are not asked for again.</summary>
    Private Shared ReadOnly missing As New HashSet(Of String)

    ''' <summary>
    ''' A property read late-bound; Nothing when the object is Nothing, lacks the member or the
    ''' read fails (a mixed range gives DBNull, mapped by the converters below).
    ''' </summary>
    Private Shared Function Prop(obj As Object, name As String) As Object
        If obj Is Nothing Then Return Nothing
        Dim key As String = obj.GetType.FullName & "." & name
        If missing.Contains(key) Then Return Nothing
        Try
            Return CallByName(obj, name, CallType.Get)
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
            Return If(v Is Nothing OrElse IsDBNull(v), 0, CInt(v))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Private Shared Function ToDbl(v As Object) As Double
        Try
            Return If(v Is Nothing OrElse IsDBNull(v), 0.0, CDbl(v))
        Catch ex As Exception
            Return 0.0
        End Try
    End Function

    Private Shared Function ToBool(v As Object) As Boolean
        Try
            Return If(v Is Nothing OrElse IsDBNull(v), False, CBool(v))
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function ToStr(v As Object) As String
        Return If(v Is Nothing OrElse IsDBNull(v), String.Empty, CStr(v))
    End Function
#End Region

End Class
