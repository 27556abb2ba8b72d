Imports ClosedXML.Excel
Imports Dorveren
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Each test writes its source and target workbooks with ClosedXML, opens them as a project with
''' the single pair Data/Data through Open, runs Execute and checks the pair's results by address or
''' by kind, then closes the project with Close(True).
''' </summary>
Public Class CompareTests

    ''' <summary>A workbook with one sheet "Data" filled by fill; returns its path.</summary>
    Friend Shared Function Book(fill As Action(Of IXLWorksheet)) As String
        ' A GUID in the name keeps files from different tests and runs apart in the shared temp
        ' folder; nothing here deletes them afterwards.
        Dim file = Path.Combine(Path.GetTempPath(), "dorveren-cmp-" & Guid.NewGuid().ToString("N") & ".xlsx")
        Using wb As New XLWorkbook()
            fill(wb.Worksheets.Add("Data"))
            wb.SaveAs(file)
        End Using
        Return file
    End Function

    ''' <summary>Rows of a name, a quantity and a formula doubling it.</summary>
    Friend Shared Sub Stock(ws As IXLWorksheet)
        ' Row 1 is the header, and the six names fill rows 2 to 7, so the data ends at row 7.
        ws.Cell("A1").Value = "Name" : ws.Cell("B1").Value = "Qty" : ws.Cell("C1").Value = "Twice"
        Dim names = {"apple", "pear", "plum", "kiwi", "lime", "fig"}
        For i = 0 To names.Length - 1
            ws.Cell(i + 2, 1).Value = names(i)
            ' Row i+2 gets the quantity (i+1)*10 and a formula that doubles it. For i=2 (plum)
            ' that is B4=30 and C4 "B4*2", so B2:B7 run from 10 to 60.
            ws.Cell(i + 2, 2).Value = (i + 1) * 10
            ws.Cell(i + 2, 3).FormulaA1 = $"B{i + 2}*2"
        Next
    End Sub

    ''' <summary>A project over both files with the sheet pair Data/Data (database keys when given), not yet run.</summary>
    Friend Shared Function Open(src As String, tgt As String, Optional dbKeys As String = Nothing) As Project
        Dim sy = Dorveren.Application.Instance
        ' Only the first test to get here creates an Excel application; later tests reuse the one
        ' already held by the shared Application instance.
        If sy.ExcelInstance Is Nothing Then sy.ExcelInstance = New Excel.Application
        Dorveren.Application.CalledFromInterop = True
        ' The new project is read back from ActiveProject after Create.
        Project.Create()
        Dim prj = sy.ActiveProject
        prj.Files.Source.Name = src
        prj.Files.Target.Name = tgt
        ' Settings are cleared before the pair is added, so each test starts from cleared settings
        ' and switches on only what it sets.
        prj.Settings.Clear()
        ' The argument after dbKeys is 1 when keys are given and 0 otherwise, so the same helper
        ' opens both plain pairs and keyed pairs.
        prj.Pairs.Add("Data", "Data", Nothing, Nothing, 0, dbKeys, If(dbKeys Is Nothing, 0, 1), 0)
        Return prj
    End Function

    Friend Shared Function Found(prj As Project, type As ResultType) As String()
        ' Each result becomes "sourceAddress|targetAddress", for example "$A$3|$A$3". The array
        ' keeps the results' own order, so tests that expect several entries sort it first.
        Return prj.Pairs(0).Results(type).Select(Function(r) r.Source.Adr & "|" & r.Target.Adr).ToArray
    End Function

    <Fact>
    Public Sub ChangedValueAndChangedFormulaAreFoundAtTheirCells()
        ' The target changes three cells of the Stock data: A3 pear becomes pears, B4 30 becomes
        ' 35, and C6's formula becomes B6*3.
        Dim tgt = Book(Sub(ws)
                           Stock(ws)
                           ws.Cell("A3").Value = "pears"
                           ws.Cell("B4").Value = 35
                           ws.Cell("C6").FormulaA1 = "B6*3"
                       End Sub)
        Dim prj = Open(Book(AddressOf Stock), tgt)
        prj.Execute(True)
        ' The constant changes and the changed formula text all land under DifferentContent.
        Assert.Equal({"$A$3|$A$3", "$B$4|$B$4", "$C$6|$C$6"}, Found(prj, ResultType.DifferentContent).OrderBy(Function(s) s))
        ' C4 keeps its formula, only its value follows B4.
        Assert.Equal({"$C$4|$C$4"}, Found(prj, ResultType.DifferentValue))
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub InsertedRowAndColumnAreMissingOnTheOtherSide()
        Dim tgt = Book(Sub(ws)
                           Stock(ws)
                           ' In the target, cherry is inserted at row 4, which pushes plum to row
                           ' 5. A new column B then moves Qty to C and Twice to D.
                           ws.Row(4).InsertRowsAbove(1)
                           ws.Cell("A4").Value = "cherry" : ws.Cell("B4").Value = 99 : ws.Cell("C4").FormulaA1 = "B4*2"
                           ws.Column(2).InsertColumnsBefore(1)
                           ' Rows 1 to 8 cover the header, the six original rows and cherry, so
                           ' every row of the new column is filled.
                           For r = 1 To 8 : ws.Cell(r, 2).Value = "new" & r : Next
                       End Sub)
        Dim prj = Open(Book(AddressOf Stock), tgt)
        prj.Execute(True)
        ' Results(ResultType.NotSet) is read here as the whole result set. OfType then keeps only
        ' the missing rows and columns, and the check after the next ones keeps only the cell
        ' differences.
        Dim miss = prj.Pairs(0).Results(ResultType.NotSet).OfType(Of ResultMiss).ToList
        Assert.Equal(2, miss.Count)
        ' Both insertions exist only in the target, so every missing entry must carry the target's
        ' side ID.
        Assert.All(miss, Sub(m) Assert.Equal(SideID.tgt, m.ID))
        Assert.Contains(miss, Function(m) m.Type = ResultType.MissingRow AndAlso m.Target.Adr = "$4:$4")
        Assert.Contains(miss, Function(m) m.Type = ResultType.MissingCol AndAlso m.Target.Adr = "$B:$B")
        ' Everything else lines up, formulas included.
        Assert.Empty(prj.Pairs(0).Results(ResultType.NotSet).OfType(Of ResultDiff))
        prj.Close(True)
    End Sub

    ''' <summary>A keyed table: header ID/Name/Qty, then the records K1..K4 in the given order; K3's Qty is qty3.</summary>
    Private Shared Function Keyed(order As Integer(), qty3 As Integer) As String
        Dim names = {"apple", "pear", "plum", "kiwi"}
        Return Book(Sub(ws)
                        ws.Cell("A1").Value = "ID" : ws.Cell("B1").Value = "Name" : ws.Cell("C1").Value = "Qty"
                        For i = 0 To order.Length - 1
                            Dim k = order(i)
                            ws.Cell(i + 2, 1).Value = "K" & (k + 1)
                            ws.Cell(i + 2, 2).Value = names(k)
                            ws.Cell(i + 2, 3).Value = If(k = 2, qty3, (k + 1) * 10)
                        Next
                    End Sub)
    End Function

    <Fact>
    Public Sub DatabasePairIsMatchedByItsKeyWhateverTheRowOrder()
        ' The source holds K1 to K4 with K3's Qty at 30; the target holds K4, K3 and K1, with K3's
        ' Qty at 33.
        Dim prj = Open(Keyed({0, 1, 2, 3}, 30), Keyed({3, 2, 0}, 33), "1")
        prj.Execute(True)
        ' K3 is row 4 in the source and row 3 in the target; only K2 (source row 3) is missing.
        Assert.Equal({"$C$4|$C$3"}, Found(prj, ResultType.DifferentContent))
        Dim miss = prj.Pairs(0).Results(ResultType.NotSet).OfType(Of ResultMiss).Single
        Assert.Equal(ResultType.MissingRow, miss.Type)
        Assert.Equal(SideID.src, miss.ID)
        ' For a missing record, Source.Val carries its key, here K2.
        Assert.Equal("$3:$3|K2", miss.Source.Adr & "|" & miss.Source.Val)
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub DatabaseGroupOptionSortsUnmatchedRowsBelowTheMatchedOnes()
        Dim prj = Open(Keyed({0, 1, 2, 3}, 30), Keyed({3, 2, 0}, 33), "1")
        ' The option goes onto the pair after Open and before Execute, so it applies to the first
        ' run.
        prj.Pairs(0).DBOptions = DBOptionFlag.Group
        prj.Execute(True)
        ' Group's helper column goes left of the key range at column A and is removed again.
        ' The source is regrouped to K1, K3, K4, K2: K3 is row 3 on both sides, the missing K2 row 5.
        Assert.Equal({"$C$3|$C$3"}, Found(prj, ResultType.DifferentContent))
        Dim miss = prj.Pairs(0).Results(ResultType.NotSet).OfType(Of ResultMiss).Single
        Assert.Equal("$5:$5|K2", miss.Source.Adr & "|" & miss.Source.Val)
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub SparseSheetIsCompared()
        ' Only A1 and B2 filled: column B links on a later pass of the column linker.
        Dim prj = Open(Book(Sub(ws)
                                ' A1 is equal on both sides and B2 differs (2 against 3), so that
                                ' cell is the only expected result.
                                ws.Cell("A1").Value = "a" : ws.Cell("B2").Value = 2
                            End Sub),
                       Book(Sub(ws)
                                ws.Cell("A1").Value = "a" : ws.Cell("B2").Value = 3
                            End Sub))
        prj.Execute(True)
        Assert.Equal({"$B$2|$B$2"}, Found(prj, ResultType.NotSet))
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub NumberWithinToleranceIsNotReported()
        Dim tgt = Book(Sub(ws)
                           Stock(ws)
                           ' B2 moves by 0.4, which is within the 0.5 tolerance, so it is not
                           ' reported. B3 moves by 1, which is outside it. Only DifferentContent
                           ' is checked here.
                           ws.Cell("B2").Value = 10.4
                           ws.Cell("B3").Value = 21
                       End Sub)
        Dim prj = Open(Book(AddressOf Stock), tgt)
        ' Filters are enabled here and the tolerance set before the first Execute of this project.
        prj.Settings.Filters = FilterFlag.Enabled
        prj.Settings.FilterTolerance = 0.5
        prj.Execute(True)
        Assert.Equal({"$B$3|$B$3"}, Found(prj, ResultType.DifferentContent))
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub FormatChangeIsFoundOnlyWhenFormatsAskForIt()
        Dim tgt = Book(Sub(ws)
                           Stock(ws)
                           ws.Cell("A5").Style.Font.Bold = True
                       End Sub)
        Dim prj = Open(Book(AddressOf Stock), tgt)
        ' With the cleared settings, the bold font on A5 yields no format result at all.
        prj.Execute(True)
        Assert.Empty(Found(prj, ResultType.DifferentFormat))
        ' Number formats alone still miss a font change; only the run with the Font flag reports
        ' A5.
        prj.Settings.Formats = FormatFlag.Enabled Or FormatFlag.Number
        prj.Execute(False)
        Assert.Empty(Found(prj, ResultType.DifferentFormat))
        prj.Settings.Formats = FormatFlag.Enabled Or FormatFlag.Font
        prj.Execute(False)
        Dim fmt = prj.Pairs(0).Results(ResultType.DifferentFormat).Single
        Assert.Equal("$A$5", fmt.Target.Adr)
        ' The source side's Val describes the format and must mention Bold.
        Assert.Contains("Bold", fmt.Source.Val)
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub CommentsAndNamesAreComparedWhenContentsAskForThem()
        Dim src = Book(Sub(ws)
                           Stock(ws)
                           ws.Cell("B3").GetComment().AddText("old")
                           ' The global name Total ends at B7 in the source and at B6 in the
                           ' target.
                           ws.Workbook.DefinedNames.Add("Total", "Data!$B$2:$B$7")
                       End Sub)
        Dim tgt = Book(Sub(ws)
                           Stock(ws)
                           ws.Cell("B3").GetComment().AddText("new")
                           ws.Workbook.DefinedNames.Add("Total", "Data!$B$2:$B$6")
                           ' Pick is defined on the sheet and exists only in the target.
                           ws.DefinedNames.Add("Pick", "Data!$A$2")
                       End Sub)
        Dim prj = Open(src, tgt)
        prj.Execute(True)
        ' With contents cleared, the comment and name changes give no results, because all cell
        ' values match.
        Assert.Empty(prj.Pairs(0).Results(ResultType.NotSet))
        prj.Settings.Contents = ContentFlag.Comments Or ContentFlag.Names
        prj.Execute(False)
        Assert.Equal({"$B$3|$B$3"}, Found(prj, ResultType.DifferentComment))
        ' A global name referring elsewhere, and a sheet-local name on the target only.
        Assert.Equal({"Pick|", "Total|"}, Found(prj, ResultType.DifferentName).OrderBy(Function(n) n))
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub CountsMatchTheResults()
        Dim tgt = Book(Sub(ws)
                           Stock(ws)
                           ' Two names change, then two rows go in above row 5, so x and y sit at
                           ' A5 and A6 and figs moves down to A9.
                           ws.Cell("A2").Value = "apples"
                           ws.Cell("A7").Value = "figs"
                           ws.Row(5).InsertRowsAbove(2)
                           ws.Cell("A5").Value = "x" : ws.Cell("A6").Value = "y"
                       End Sub)
        Dim prj = Open(Book(AddressOf Stock), tgt)
        prj.Execute(True)
        Dim counts = prj.Pairs(0).Results.Counts
        ' The counts come back as strings: "2" is the two renamed cells.
        Assert.Equal("2", counts.Contents)
        ' One result for the two inserted rows, counted as 2 on the target side.
        Assert.Equal("0|2", counts.Rows)
        Assert.Equal("-", counts.Cols)
        ' The total is 4, that is 2 content results plus the 2 inserted rows, so Totals adds the
        ' counted rows, not the number of results.
        Assert.Equal("4", counts.Totals)
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub CancelledRunStops()
        Dim src = Book(AddressOf Stock)
        Dim tgt = Book(Sub(ws)
                           Stock(ws)
                           ws.Cell("A2").Value = "apples"
                       End Sub)
        Dim prj = Open(src, tgt)
        ' The UI only sets IsCancelled: the run stops before comparing any cell.
        AddHandler prj.ExecProgress, Sub(p, stage, done) If stage = ExecuteStage.Link Then prj.IsCancelled = True
        prj.Execute(True)
        ' The cancelled run leaves the pair with no results at all.
        Assert.Empty(Found(prj, ResultType.NotSet))
        ' The batch throws from its Progress handler; the exception leaves Execute.
        prj.IsCancelled = False
        AddHandler prj.Progress, Sub(perc) Throw New OperationCanceledException
        ' The ExecProgress handler added earlier is still attached while this run executes.
        Assert.Throws(Of OperationCanceledException)(Sub() prj.Execute(True))
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub ColumnInsertedBeforeMergedCellsIsMissingOnTheOtherSide()
        ' Each merged area reads its value in all its cells: the source's x,x,y,y links to the target's B, not to the inserted x,x,z,z.
        Dim merged = Sub(ws As IXLWorksheet, col As String, v3 As String)
                         ' The helper merges rows 1 to 2 holding x and rows 3 to 4 holding v3 in
                         ' the given column.
                         ws.Cell(col & "1").Value = "x" : ws.Range(col & "1:" & col & "2").Merge()
                         ws.Cell(col & "3").Value = v3 : ws.Range(col & "3:" & col & "4").Merge()
                     End Sub
        ' The source column A reads x,x,y,y. The target's column A reads x,x,z,z and its column B
        ' reads x,x,y,y.
        Dim prj = Open(Book(Sub(ws) merged(ws, "A", "y")),
                       Book(Sub(ws)
                                merged(ws, "A", "z")
                                merged(ws, "B", "y")
                            End Sub))
        prj.Execute(True)
        Dim miss = Assert.IsType(Of ResultMiss)(Assert.Single(prj.Pairs(0).Results(ResultType.NotSet)))
        Assert.Equal(ResultType.MissingCol, miss.Type)
        Assert.Equal(SideID.tgt, miss.ID)
        ' The inserted column is A on the target, because the source's A lines up with the
        ' target's B.
        Assert.Equal("$A:$A", miss.Target.Adr)
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub RowInsertedBetweenAMergedCellAndABlankCellIsMissingOnTheOtherSide()
        ' Names: plum merged over A4:A5, then A6 blank. A blank cell below a merge is no part of it.
        Dim merged = Sub(ws As IXLWorksheet)
                         Stock(ws)
                         ' A5:A6 (lime and fig) are cleared before the merge, so plum spans A4:A5
                         ' and A6 is left blank. B and C of those rows keep their values.
                         ws.Range("A5:A6").Clear()
                         ws.Range("A4:A5").Merge()
                     End Sub
        Dim tgt = Book(Sub(ws)
                           merged(ws)
                           ' The cherry row goes in at row 6, which moves the blank-named fig row
                           ' down to row 7.
                           ws.Row(6).InsertRowsAbove(1)
                           ws.Cell("A6").Value = "cherry" : ws.Cell("B6").Value = 50 : ws.Cell("C6").FormulaA1 = "B6*2"
                       End Sub)
        Dim prj = Open(Book(merged), tgt)
        prj.Execute(True)
        Dim miss = Assert.IsType(Of ResultMiss)(Assert.Single(prj.Pairs(0).Results(ResultType.NotSet)))
        Assert.Equal(ResultType.MissingRow, miss.Type)
        ' Only the inserted row is reported, so the merge and the blank cell below it line up on
        ' both sides.
        Assert.Equal("$6:$6", miss.Target.Adr)
        prj.Close(True)
    End Sub

End Class
