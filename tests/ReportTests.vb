Imports System.Xml.Linq
Imports ClosedXML.Excel
Imports Dorveren
Imports Excel = Microsoft.Office.Interop.Excel

Public Class ReportTests

    ''' <summary>Two one-sheet workbooks src{name}.xlsx and tgt{name}.xlsx in a new folder dir that differ in A2 (text) and B3 (number).</summary>
    Private Shared Function Books(name As String, ByRef dir As String) As String()
        ' A fresh folder per call; Compare also uses it as the report folder.
        dir = Path.Combine(Path.GetTempPath(), "dorveren-report-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ' Names differ per test: a workbook of the same name still open would be loaded as a copy.
        Dim files = {Path.Combine(dir, $"src{name}.xlsx"), Path.Combine(dir, $"tgt{name}.xlsx")}
        For i = 0 To 1
            Using wb As New XLWorkbook()
                Dim ws = wb.Worksheets.Add("Stock")
                ws.Cell("A1").Value = "Name" : ws.Cell("B1").Value = "Qty"
                ' Row 2 keeps B2 at 10 on both sides so only A2 changes; row 3 keeps A3 as pear so
                ' only B3 changes, 20 against 25.
                ws.Cell("A2").Value = If(i = 0, "apple", "apples") : ws.Cell("B2").Value = 10
                ws.Cell("A3").Value = "pear" : ws.Cell("B3").Value = If(i = 0, 20, 25)
                wb.SaveAs(files(i))
            End Using
        Next
        Return files
    End Function

    ''' <summary>The two workbooks of Books compared with the given report.</summary>
    Private Shared Function Compare(report As ReportType, ByRef dir As String) As Project
        ' The report type's name becomes the file-name suffix, as in srcHyperlinks.xlsx, so each
        ' report test opens workbooks with names of its own.
        Dim files = Books(report.ToString, dir)
        Dim sy = Dorveren.Application.Instance
        If sy.ExcelInstance Is Nothing Then sy.ExcelInstance = New Excel.Application
        ' Reports are written into the same temporary folder as the two workbooks.
        sy.Settings.ReportFolder = dir
        Project.Create()
        Dim prj = sy.ActiveProject
        prj.Files.Source.Name = files(0)
        prj.Files.Target.Name = files(1)
        ' Each book has a single sheet, Stock, so matching yields one pair.
        prj.Pairs.AddMatched()
        ' The XML report later shows this value, Comments, under Settings/Content.
        prj.Settings.Contents = ContentFlag.Comments
        prj.Settings.Report = report
        Dorveren.Application.CalledFromInterop = True
        prj.Execute(True)
        Return prj
    End Function

    ''' <summary>
    ''' Reads the first sheet's used rows as the formatted text of columns 1 to 6; the tests then
    ''' find source and target addresses at 0 and 1 and both values at 4 and 5.
    ''' </summary>
    Private Shared Function Rows(file As String) As List(Of String())
        Using wb As New XLWorkbook(file)
            Return wb.Worksheets.First().RowsUsed().Select(Function(r) Enumerable.Range(1, 6).Select(Function(c) r.Cell(c).GetFormattedString()).ToArray).ToList
        End Using
    End Function

    <Fact>
    Public Sub StandardReportListsEachDifferenceWithSheetCellAndBothValues()
        Dim dir As String = Nothing
        Dim prj = Compare(ReportType.Standard, dir)
        Try
            Assert.NotNull(prj.ReportWorkbook)
            Dim file = Path.Combine(dir, "report.xlsx")
            ' Saving the report to disk lets ClosedXML read the workbook that Excel built.
            prj.ReportWorkbook.SaveAs(file)

            Dim r = Rows(file)
            ' Some row names the Stock sheet in both value columns.
            Assert.Contains(r, Function(e) e(4) = "Stock" AndAlso e(5) = "Stock")
            Assert.Contains(r, Function(e) e(0) = "$A$2" AndAlso e(1) = "$A$2" AndAlso e(4) = "apple" AndAlso e(5) = "apples")
            Assert.Contains(r, Function(e) e(0) = "$B$3" AndAlso e(1) = "$B$3" AndAlso e(4) = "20" AndAlso e(5) = "25")
        Finally
            ' The report workbook is closed unsaved, and then the project, even when an assertion
            ' fails.
            prj.ReportWorkbook?.Close(False)
            prj.Close(True)
        End Try
    End Sub

    <Fact>
    Public Sub BatchReportThroughTheApiListsTheDifferences()
        ' The API's Excel connected afresh, as the add-in connects it; RunBatch runs BatchCompare after its licence check.
        Dim sy = Dorveren.Application.Instance
        sy.ExcelInstance = Nothing
        sy.ExcelInstance = New Excel.Application
        Dim dir As String = Nothing
        Books("Batch", dir)
        ' The batch gets the folder, file names relative to that folder, the report folder and the
        ' report type.
        Dim bt As New Dorveren.Interop.Batch(Nothing) With {.Dir = dir, .Src = "srcBatch.xlsx", .Tgt = "tgtBatch.xlsx", .Rep = dir, .Report = ReportType.Standard}
        Dim cmp As New BatchCompare(bt)
        cmp.Compare(True)
        ' ShutDown ends the batch run; its report is then looked for on disk by its Dorveren_
        ' prefix.
        cmp.ShutDown()
        ' The report takes its style names from the add-in; without it only the summary is written.
        Dim r = Rows(Directory.GetFiles(dir, "Dorveren_*.xlsx").Single)
        Assert.Contains(r, Function(e) e(0) = "$B$3" AndAlso e(1) = "$B$3" AndAlso e(4) = "20" AndAlso e(5) = "25")
    End Sub

    <Fact>
    Public Sub HyperlinksReportLinksEachAddressToItsCell()
        Dim dir As String = Nothing
        Dim prj = Compare(ReportType.Hyperlinks, dir)
        Try
            Dim file = Path.Combine(dir, "links.xlsx")
            prj.ReportWorkbook.SaveAs(file)

            Using wb As New XLWorkbook(file)
                ' A link's location is HYPERLINK's first argument, evaluated through the workbook's Link names.
                Dim ws = wb.Worksheets.First()
                ' Substring(10, ...) drops the ten characters of "HYPERLINK(" and stops at the
                ' last comma, leaving the first argument, which is then evaluated to its text.
                Dim targets = ws.CellsUsed(Function(c) c.HasFormula AndAlso c.FormulaA1.StartsWith("HYPERLINK(")).
                    Select(Function(c) ws.Evaluate(c.FormulaA1.Substring(10, c.FormulaA1.LastIndexOf(","c) - 10)).GetText()).ToList
                ' Two differing cells, each linked once into the source book and once into the
                ' target book, give four links.
                Assert.Equal(4, targets.Count)
                Assert.Contains($"[{dir}\srcHyperlinks.xlsx]'Stock'!$A$2", targets)
                Assert.Contains($"[{dir}\tgtHyperlinks.xlsx]'Stock'!$A$2", targets)
                Assert.Contains($"[{dir}\srcHyperlinks.xlsx]'Stock'!$B$3", targets)
                Assert.Contains($"[{dir}\tgtHyperlinks.xlsx]'Stock'!$B$3", targets)
            End Using
        Finally
            prj.ReportWorkbook?.Close(False)
            prj.Close(True)
        End Try
    End Sub

    <Fact>
    Public Sub XmlReportHoldsFilesSettingsAndEachResult()
        Dim dir As String = Nothing
        Dim prj = Compare(ReportType.XmlWorkbook, dir)
        Try
            ' XmlWorkbook writes an XML file, at ReportXML, as well as a workbook.
            Assert.True(File.Exists(prj.ReportXML))
            Assert.NotNull(prj.ReportWorkbook)

            Dim info = XDocument.Load(prj.ReportXML).Root.Element("Info")
            ' File holds the bare file name without its folder.
            Assert.Equal("srcXmlWorkbook.xlsx", info.Element("SrcFile").Element("File").Value)
            Assert.Equal("tgtXmlWorkbook.xlsx", info.Element("TgtFile").Element("File").Value)
            Assert.Equal("Comments", info.Element("Settings").Element("Content").Value)
            Dim res = XDocument.Load(prj.ReportXML).Root.Element("Results").Elements("Result").ToList
            Assert.Contains(res, Function(e) e.Element("SrcAddr").Value = "$B$3" AndAlso e.Element("SrcValue").Value = "20" AndAlso e.Element("TgtValue").Value = "25")
            Assert.Contains(res, Function(e) e.Element("SrcAddr").Value = "$A$2" AndAlso e.Element("TgtValue").Value = "apples")
            Assert.All(res, Sub(e) Assert.Equal("p001", e.Attribute("ID").Value))
        Finally
            prj.ReportWorkbook?.Close(False)
            prj.Close(True)
        End Try
    End Sub

    <Fact>
    Public Sub XmlOnlyReportWritesNoWorkbook()
        Dim dir As String = Nothing
        ' Counts the open workbooks first, 0 when Excel isn't running yet, so the later check is
        ' relative to that count.
        Dim before = If(Dorveren.Application.Instance.ExcelInstance?.Workbooks.Count, 0)
        Dim prj = Compare(ReportType.XmlOnly, dir)
        Try
            Assert.True(File.Exists(prj.ReportXML))
            Assert.Null(prj.ReportWorkbook)
            ' Only the two compared workbooks were opened.
            Assert.Equal(before + 2, Dorveren.Application.Instance.ExcelInstance.Workbooks.Count)
        Finally
            prj.ReportWorkbook?.Close(False)
            prj.Close(True)
        End Try
    End Sub

End Class
