Imports ClosedXML.Excel
Imports Dorveren
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>The jobs after a compare: highlight, filter, outline, navigation, update, undo on close.</summary>
Public Class AfterCompareTests

    ''' <summary>The cells of the pair's side that have a fill, with their colours, by address.</summary>
    Private Shared Function Fills(side As Pair.PairSide) As Dictionary(Of String, Integer)
        ' A cell without fill has ColorIndex xlColorIndexNone and is skipped. Keys are absolute
        ' addresses such as $A$3, and only the used range is looked at, so a fill outside it is
        ' not counted.
        Dim dic As New Dictionary(Of String, Integer)
        For Each c As Excel.Range In side.Worksheet.UsedRange.Cells
            If CInt(c.Interior.ColorIndex) <> Excel.XlColorIndex.xlColorIndexNone Then dic(CStr(c.Address)) = CInt(c.Interior.Color)
        Next
        Return dic
    End Function

    ''' <summary>
    ''' Excel packs a colour as red + green*256 + blue*65536, so the pure green fill (0, 255, 0)
    ''' given in Changed reads back as 255*256 = 65280.
    ''' </summary>
    Private Shared ReadOnly Green As Integer = 255 * 256

    ''' <summary>A target where A3 and B4 changed (so C4 changes its value); B4 and the equal A6 have a green fill of their own.</summary>
    Private Shared Function Changed() As Project
        ' The target is the changed copy; Open takes the unchanged stock book as the source,
        ' first.
        Dim tgt = CompareTests.Book(Sub(ws)
                                        CompareTests.Stock(ws)
                                        ws.Cell("A3").Value = "Pear"
                                        ws.Cell("B4").Value = 35
                                        ws.Ranges("B4,A6").Style.Fill.BackgroundColor = XLColor.FromArgb(0, 255, 0)
                                    End Sub)
        Return CompareTests.Open(CompareTests.Book(AddressOf CompareTests.Stock), tgt)
    End Function

    <Fact>
    Public Sub HighlightColoursExactlyTheDifferingCellsAndUndoRestoresThem()
        Dim prj = Changed()
        prj.Settings.Highlight = HighlightType.Standard
        prj.Execute(True)
        Dim p = prj.Pairs(0), clr = Dorveren.Application.Instance.Colors
        Dim own = {New KeyValuePair(Of String, Integer)("$A$6", Green), New KeyValuePair(Of String, Integer)("$B$4", Green)}
        ' This gives the highlight colours of the three differing cells for one side. keep adds
        ' only the own green of $A$6, because the highlight overwrites B4's own fill. Sorting by
        ' address lets the sequences be compared in order.
        Dim expected = Function(s As SideID, keep As Boolean) New Dictionary(Of String, Integer) From {
                {"$A$3", CInt(clr.GetColor(ResultType.DifferentContent, s))},
                {"$B$4", CInt(clr.GetColor(ResultType.DifferentContent, s))},
                {"$C$4", CInt(clr.GetColor(ResultType.DifferentValue, s))}}.
                Concat(If(keep, own.Take(1), own.Take(0))).OrderBy(Function(kv) kv.Key)
        ' The source had no fill of its own, so it holds exactly the three highlights, while the
        ' target also keeps A6's green.
        Assert.Equal(expected(SideID.src, False), Fills(p.Source).OrderBy(Function(kv) kv.Key))
        Assert.Equal(expected(SideID.tgt, True), Fills(p.Target).OrderBy(Function(kv) kv.Key))
        Assert.True(prj.HasHighlights)
        ' Undo empties the source and gives the target back both of its own greens; own is already
        ' in address order.
        p.UndoHighlight()
        Assert.Empty(Fills(p.Source))
        Assert.Equal(own, Fills(p.Target).OrderBy(Function(kv) kv.Key))
        Assert.False(prj.HasHighlights)

        ' With reset, the other fills of the compared range go too; undo brings them back.
        prj.Settings.Highlight = HighlightType.WithReset
        prj.DoHighlight()
        ' With reset the target ends with the highlights only: A6's own green, inside the compared
        ' range, is cleared as well.
        Assert.Equal(expected(SideID.tgt, False), Fills(p.Target).OrderBy(Function(kv) kv.Key))
        p.UndoHighlight()
        Assert.Equal(own, Fills(p.Target).OrderBy(Function(kv) kv.Key))
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub FilterHidesCaseOnlyChangesAndTheCountsFollow()
        Dim prj = Changed()
        prj.Execute(True)
        Dim p = prj.Pairs(0)
        ' Counts.Contents is a string; 2 counts the two differing contents, A3 and B4.
        Assert.Equal("2", p.Results.Counts.Contents)
        prj.Settings.Filters = FilterFlag.Enabled Or FilterFlag.StringCase
        prj.DoFilter()
        ' After filtering only B4 is left, so the A3 change is one that the StringCase filter
        ' hides. Found lists each result as both addresses joined by a bar.
        Assert.Equal({"$B$4|$B$4"}, CompareTests.Found(prj, ResultType.DifferentContent))
        Assert.Equal("1", p.Results.Counts.Contents)
        ' FilterFlag.None lifts the filter, and the count goes back to 2.
        prj.Settings.Filters = FilterFlag.None
        prj.DoFilter()
        Assert.Equal("2", p.Results.Counts.Contents)
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub OutlineGroupsTheIdenticalRows()
        Dim prj = Changed()
        prj.Settings.Outline = OutlineFlag.Enabled Or OutlineFlag.IdenticalRows
        prj.Execute(True)
        Dim p = prj.Pairs(0)
        ' This lists the rows among 1 to 7 whose outline level is above 1, that is, the rows put
        ' into a group.
        Dim grouped = Function(s As SideID) Enumerable.Range(1, 7).Where(Function(r) CInt(p(s).Worksheet.Rows(r).OutlineLevel) > 1).ToArray
        ' Rows 3 and 4 differ; the header and rows 2, 5-7 are equal.
        Assert.Equal({1, 2, 5, 6, 7}, grouped(SideID.src))
        Assert.Equal({1, 2, 5, 6, 7}, grouped(SideID.tgt))
        ' Undo brings every row of the source back to level 1.
        p.UndoOutline()
        Assert.Empty(grouped(SideID.src))
        Assert.False(prj.HasOutlines)
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub HighlightNoneAndOutlineOffUndoWhatTheRunDid()
        Dim prj = Changed()
        prj.Settings.Highlight = HighlightType.Standard
        prj.Settings.Outline = OutlineFlag.Enabled Or OutlineFlag.IdenticalRows
        prj.Execute(True)
        Dim p = prj.Pairs(0)
        Assert.True(prj.HasHighlights AndAlso prj.HasOutlines)
        ' The ribbon's undo-highlight command sets None and its split button runs DoHighlight.
        prj.Settings.Highlight = HighlightType.None
        prj.DoHighlight()
        Assert.Empty(Fills(p.Source))
        Assert.Equal({"$A$6", "$B$4"}, Fills(p.Target).Keys.OrderBy(Function(k) k))
        ' Unchecking Enabled in the outline popup runs DoOutline as the popup closes.
        prj.Settings(OutlineFlag.Enabled) = False
        prj.DoOutline()
        For Each s In {SideID.src, SideID.tgt}
            ' Level 1 is the ungrouped level, so no row on either side stays grouped.
            Assert.All(Enumerable.Range(1, 7), Sub(r) Assert.Equal(1, CInt(p(s).Worksheet.Rows(r).OutlineLevel)))
        Next
        Assert.False(prj.HasHighlights OrElse prj.HasOutlines)
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub LocateMapsRowsAcrossAnInsertedRowAndFindsTheResult()
        Dim tgt = CompareTests.Book(Sub(ws)
                                        CompareTests.Stock(ws)
                                        ' Inserting above row 4 moves every target row from 4 down
                                        ' one place, so target B6 is source B5, here with a
                                        ' changed quantity.
                                        ws.Row(4).InsertRowsAbove(1)
                                        ws.Cell("A4").Value = "cherry"
                                        ws.Cell("B6").Value = 31
                                    End Sub)
        Dim prj = CompareTests.Open(CompareTests.Book(AddressOf CompareTests.Stock), tgt)
        prj.Execute(True)
        Dim p = prj.Pairs(0)
        ' Source row 3 lies above the insert and stays 3. Source row 5 becomes target row 6, and
        ' in the other direction target row 6 maps back to 5.
        Assert.Equal(3, p.LocateRow(SideID.src, 3))
        Assert.Equal(6, p.LocateRow(SideID.src, 5))
        Assert.Equal(5, p.LocateRow(SideID.tgt, 6))
        ' The inserted target row has no source row, which LocateRow answers with 0. No column was
        ' inserted, so column 2 stays 2.
        Assert.Equal(0, p.LocateRow(SideID.tgt, 4))
        Assert.Equal(2, p.LocateCol(SideID.tgt, 2))
        ' B5 in the source is B6 in the target, the changed quantity; the inserted row is the target's.
        Dim res = p.LocateResult(SideID.src, p.Source.Worksheet.Range("B5"))
        Assert.Equal("$B$6", res.Target.Adr)
        ' A cell in the inserted row gives the missing-row result, while an equal cell such as A2
        ' gives Nothing.
        Assert.Equal(ResultType.MissingRow, p.LocateResult(SideID.tgt, p.Target.Worksheet.Range("C4")).Type)
        Assert.Null(p.LocateResult(SideID.src, p.Source.Worksheet.Range("A2")))
        ' Selecting the result selects its cell on both sides.
        res.DoSelect()
        ' DoSelect moves the source window's active cell to B5 and marks the project as having a
        ' selection.
        Assert.Equal("$B$5", CStr(CType(prj.Window(SideID.src).ActiveCell, Excel.Range).Address))
        Assert.True(prj.IsSelected)
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub ClickingADifferingCellSelectsTheMatchingCellOnTheOtherSide()
        Dim prj = Changed()
        prj.Execute(True)
        Dim p = prj.Pairs(0)
        ' As the selection handler does: the result under the clicked cell, then its range on the other side.
        Dim res = p.LocateResult(SideID.src, p.Source.Worksheet.Range("B4"))
        ' Range.Select works only on the active sheet of the active window, so the target window
        ' is activated first.
        prj.Window(SideID.tgt).Activate()
        res.Refs.Ranges(SideID.tgt, True, True).Select()
        Assert.Equal("$B$4", CStr(prj.Window(SideID.tgt).Selection.Address))
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub UpdateCopiesTheSourceValueAndTheDifferenceIsGoneOnTheNextRun()
        Dim prj = Changed()
        prj.Execute(True)
        Dim p = prj.Pairs(0)
        p.Activate()
        With prj.ActiveView
            .Type = ResultType.DifferentContent
            ' The DifferentContent result at B4 is taken from the active view. Updating the target
            ' side copies the source value into it and marks the result as updated.
            Dim b4 = .OfType(Of IResult).Single(Function(r) r.Target.Adr = "$B$4")
            .DoUpdate(SideID.tgt, New List(Of Object) From {b4})
            Assert.True(b4.Status.IsUpdated(SideID.tgt))
        End With
        ' The source value 30 comes back as a Double, as Excel gives every number.
        Assert.Equal(30.0, p.Target.Worksheet.Range("B4").Value)
        prj.Execute(False)
        ' On the rerun only A3 differs, and C4, computed from B4, no longer differs in value.
        Assert.Equal({"$A$3|$A$3"}, CompareTests.Found(prj, ResultType.DifferentContent))
        Assert.Empty(CompareTests.Found(prj, ResultType.DifferentValue))
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub AnEmptySourceCellClearsTheTargetOnlyWithUpdateEmptyCells()
        Dim src = CompareTests.Book(Sub(ws)
                                        CompareTests.Stock(ws)
                                        ' With the source's A6 cleared, the update meets an empty
                                        ' source cell against the target's text lime.
                                        ws.Cell("A6").Clear()
                                    End Sub)
        Dim prj = CompareTests.Open(src, CompareTests.Book(AddressOf CompareTests.Stock))
        Dim keep = Dorveren.My.Settings.UpdateEmptyCells
        Try
            ' False runs first: once the True pass has cleared the target's A6, a later False pass
            ' would have nothing left to keep.
            For Each empty In {False, True}
                ' My.Settings is shared by every test, so the setting is put back in the Finally
                ' block.
                Dorveren.My.Settings.UpdateEmptyCells = empty
                ' The compare is rerun on each pass, so the True pass works on the target that the
                ' False pass left untouched.
                prj.Execute(True)
                prj.Pairs(0).Activate()
                prj.ActiveView.Type = ResultType.DifferentContent
                prj.ActiveView.Fill()
                prj.ActiveView.DoUpdate(SideID.tgt, prj.ActiveView.ToList)
                ' With the setting off the target keeps lime; with it on, the empty source cell
                ' clears the target cell to Nothing.
                Assert.Equal(If(empty, Nothing, "lime"), prj.Pairs(0).Target.Worksheet.Range("A6").Value)
            Next
        Finally
            Dorveren.My.Settings.UpdateEmptyCells = keep
        End Try
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub UpdateInsertsAMissingRowColouredAndDeletesAnExtraColumn()
        Dim tgt = CompareTests.Book(Sub(ws)
                                        CompareTests.Stock(ws)
                                        ws.Row(4).InsertRowsAbove(1)
                                        ' Target row 4 becomes a new row with a formula. A column
                                        ' is then put in before B and filled with new1 to new8
                                        ' over all 8 rows, the 7 stock rows plus the inserted one.
                                        ws.Cell("A4").Value = "cherry" : ws.Cell("B4").Value = 99 : ws.Cell("C4").FormulaA1 = "B4*2"
                                        ws.Column(2).InsertColumnsBefore(1)
                                        For r = 1 To 8 : ws.Cell(r, 2).Value = "new" & r : Next
                                    End Sub)
        Dim prj = CompareTests.Open(CompareTests.Book(AddressOf CompareTests.Stock), tgt)
        prj.Settings.Highlight = HighlightType.Standard
        prj.Execute(True)
        Dim p = prj.Pairs(0)
        p.Activate()
        prj.ActiveView.Type = ResultType.MissingRow
        ' The target's extra row is put into the source, and the target's extra column is then
        ' removed from the target.
        prj.ActiveView.DoUpdate(SideID.tgt, SideID.src)
        prj.ActiveView.Type = ResultType.MissingCol
        prj.ActiveView.DoUpdate(SideID.tgt, SideID.tgt)
        Dim src = p.Source.Worksheet
        ' Source row 4 now holds the copied row with its formula kept: 99 * 2 = 198.
        Assert.Equal({"cherry", "99", "198"}, {"A4", "B4", "C4"}.Select(Function(a) CStr(src.Range(a).Value)))
        Assert.Equal("=B4*2", src.Range("C4").Formula)
        ' The inserted row takes the target's colour for missing rows.
        Assert.Equal(CInt(Dorveren.Application.Instance.Colors.GetColor(ResultType.MissingRow, SideID.tgt)), CInt(src.Range("B4").Interior.Color))
        ' With the extra column gone, the target's B1 holds the stock header Qty again.
        Assert.Equal("Qty", CStr(p.Target.Worksheet.Range("B1").Value))
        prj.Execute(False)
        ' The rerun must find no result left.
        Assert.Empty(p.Results(ResultType.NotSet))
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub UpdateDeletesTwoExtraRowsInsideATable()
        Dim tgt = CompareTests.Book(Sub(ws)
                                        CompareTests.Stock(ws)
                                        ' Two rows go in above row 4, so the target runs to row 9
                                        ' against the 7 stock rows.
                                        ws.Row(4).InsertRowsAbove(2)
                                        ws.Cell("A4").Value = "cherry" : ws.Cell("A5").Value = "date"
                                    End Sub)
        Dim prj = CompareTests.Open(CompareTests.Book(AddressOf CompareTests.Stock), tgt)
        Dim p = prj.Pairs(0)
        ' Rows are deleted as table rows only in a range of the pair's own with UpdateEntireRange off.
        ' Both ranges reach row 9, so after the update both end in two blank rows.
        p.Source.RangeAddr = "A1:C9" : p.Target.RangeAddr = "A1:C9"
        ' The target range becomes an Excel table, so the two extra rows lie inside it.
        p.Target.Worksheet.ListObjects.Add(Excel.XlListObjectSourceType.xlSrcRange, p.Target.Range)
        Dim keep = Dorveren.My.Settings.UpdateEntireRange
        Try
            Dorveren.My.Settings.UpdateEntireRange = False
            prj.Execute(True)
            p.Activate()
            prj.ActiveView.Type = ResultType.MissingRow
            ' The missing-row results are resolved on the target side, which deletes the target's
            ' two extra rows.
            prj.ActiveView.DoUpdate(SideID.tgt, SideID.tgt)
        Finally
            Dorveren.My.Settings.UpdateEntireRange = keep
        End Try
        ' This runs after the setting is restored, and no result may remain.
        prj.Execute(False)
        Assert.Empty(p.Results(ResultType.NotSet))
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub CloseUndoesTheHighlightBeforeTheWorkbooksAreSaved()
        Dim prj = Changed()
        prj.Settings.Highlight = HighlightType.Standard
        prj.Settings.Outline = OutlineFlag.Enabled Or OutlineFlag.IdenticalRows
        prj.Execute(True)
        ' The workbooks and their paths are kept so that the files can be read back after the
        ' project is closed.
        Dim books = {prj.Workbook(SideID.src), prj.Workbook(SideID.tgt)}
        Dim files = books.Select(Function(b) CStr(b.FullName)).ToArray
        ' With UndoOverride set, Close(False) undoes the highlight and the outline. It must leave
        ' the workbooks open, since they are saved next.
        prj.UndoOverride = True
        prj.Close(False)
        For Each b In books : b.Save() : Next
        prj.Close(True)
        For i = 0 To 1
            Using wb As New XLWorkbook(files(i))
                Dim ws = wb.Worksheet("Data")
                ' This collects cells with any fill pattern, in ClosedXML's row order, so B4 comes
                ' before A6.
                Dim filled = ws.CellsUsed(XLCellsUsedOptions.All).Where(Function(c) c.Style.Fill.PatternType <> XLFillPatternValues.None).Select(Function(c) c.Address.ToStringRelative()).ToArray
                ' The source was saved with no fill and the target with only its own two greens.
                ' No row keeps an outline level, since ClosedXML counts an ungrouped row as 0.
                Assert.Equal(If(i = 0, {}, {"B4", "A6"}), filled)
                Assert.All(ws.RowsUsed(), Sub(r) Assert.Equal(0, r.OutlineLevel))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub CloseAsksInTheUndoDialogAndOkUndoesTheHighlight()
        Dim prj = Changed()
        prj.Settings.Highlight = HighlightType.Standard
        prj.Execute(True)
        Dim p = prj.Pairs(0)
        Dim keep = Dorveren.My.Settings.UndoHighlighting
        ' The dialog is modal: the timer ticks in its message loop and presses OK.
        Using t As New System.Windows.Forms.Timer With {.Interval = 200, .Enabled = True}
            ' On each tick the handler looks for an open UndoDialog and clicks its btn; ticks
            ' before the dialog opens find none and do nothing.
            AddHandler t.Tick, Sub() System.Windows.Forms.Application.OpenForms.OfType(Of UndoDialog).FirstOrDefault()?.btn.PerformClick()
            Try
                ' Ask makes Close show the dialog. CalledFromInterop is shared state, so it is set
                ' to False here before Close.
                Dorveren.My.Settings.UndoHighlighting = UndoResponse.Ask
                Dorveren.Application.CalledFromInterop = False
                prj.Close(False)
            Finally
                Dorveren.My.Settings.UndoHighlighting = keep
            End Try
        End Using
        ' The click undid the highlight: the source has no fill, and the target has only its own
        ' two greens.
        Assert.Empty(Fills(p.Source))
        Assert.Equal({"$A$6", "$B$4"}, Fills(p.Target).Keys.OrderBy(Function(k) k))
        prj.Close(True)
    End Sub

End Class
