Imports Dorveren

''' <summary>
''' The console's commands, called as its prompt does (Program.ProcessArgs/ProcessInp), behind the
''' licence check of Main. Each test works in a folder of its own: a/one.xlsx, a/two.xlsx,
''' b/one.xlsx, b/three.xlsx.
''' </summary>
Public Class ConsoleTests

    ''' <summary>
    ''' xUnit creates a new instance of the class for each test, so every test gets its own fresh
    ''' folder.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "ConsoleTests", Guid.NewGuid.ToString("N"))

    Public Sub New()
        For Each f In {"a/one.xlsx", "a/two.xlsx", "b/one.xlsx", "b/three.xlsx"}
            Dim p = Path.Combine(dir, f)
            Directory.CreateDirectory(Path.GetDirectoryName(p))
            ' The files are empty text files; only their names matter to the listing and matching
            ' tests.
            File.WriteAllText(p, "")
        Next
    End Sub

    ''' <summary>
    ''' Console output is captured for the duration of commands. The Finally restores the original
    ''' writer even when commands throws or an assertion inside it fails.
    ''' </summary>
    Private Shared Function Output(commands As Action) As String
        Dim out = Console.Out
        Dim sw As New StringWriter
        Console.SetOut(sw)
        Try
            commands()
        Finally
            Console.SetOut(out)
        End Try
        Return sw.ToString
    End Function

    <Fact>
    Public Sub SettingsAreTakenAndShownByView()
        Dim text = Output(Sub()
                              ' Settings are passed in key=value form as on the command line, and
                              ' "v" then prints the view that is checked.
                              Program.ProcessArgs({"src=a", "tgt=b", "log=run.log", "rep=b", "m=2", "r=1", "h=1", "dir=" & dir})
                              Program.ProcessInp("v")
                          End Sub)
        ' Only text from the last "Variables" onward is searched, so earlier output from
        ' ProcessArgs cannot satisfy the checks.
        Dim view = text.Substring(text.LastIndexOf("Variables"))
        Assert.Contains(dir, view)
        ' Folders a and b each hold two files, so each is shown as a wildcard path with "(2
        ' files)".
        Assert.Contains(Path.Combine("a", "*.xls*") & " (2 files)", view)
        Assert.Contains(Path.Combine("b", "*.xls*") & " (2 files)", view)
        Assert.Contains("run.log", view)
        Assert.Contains("M=2", view)
        Assert.Contains("R=1", view)
        Assert.Contains("H=1", view)
    End Sub

    <Fact>
    Public Sub AnInvalidSettingAndAMissingFileAreRefused()
        Dim text = Output(Sub()
                              ' ProcessInp returns True even for the refused commands, so the
                              ' prompt keeps going after an error.
                              Assert.True(Program.ProcessInp("dir=" & dir))
                              Assert.True(Program.ProcessInp("foo=1"))
                              Assert.True(Program.ProcessInp("xml=missing.xml"))
                          End Sub)
        Assert.Contains("Invalid command 'foo=1'", text)
        ' Newlines are normalised to vbCrLf so the two-line message matches whatever
        ' Environment.NewLine is.
        Assert.Contains("Command 'xml=missing.xml' produced following error:" & vbCrLf & "File not found", text.Replace(Environment.NewLine, vbCrLf))
    End Sub

    <Fact>
    Public Sub FilesListsTheMatchedPairsOfFoldersAndWildcards()
        Dim text = Output(Sub()
                              Program.ProcessArgs({"dir=" & dir, "src=a", "tgt=b"})
                              Program.ProcessInp("f")
                          End Sub)
        ' Only one.xlsx exists in both a and b; two.xlsx and three.xlsx are left over, which gives
        ' 2 unmatched files.
        Assert.Contains("Matched files (1):", text)
        Assert.Contains(Path.Combine(dir, "a", "one.xlsx") & vbTab & "<=> " & Path.Combine(dir, "b", "one.xlsx"), text)
        Assert.Contains("Unmatched files (2):", text)

        text = Output(Sub()
                          ' With a wildcard source, the pairing no longer needs equal names:
                          ' two.xlsx pairs with three.xlsx.
                          Program.ProcessInp("src=" & Path.Combine("a", "t*.xlsx"))
                          Program.ProcessInp("f")
                      End Sub)
        Assert.Contains("Matched files (2):", text)
        Assert.Contains(Path.Combine(dir, "a", "two.xlsx") & vbTab & "<=> " & Path.Combine(dir, "b", "three.xlsx"), text)
    End Sub

    <Fact>
    Public Sub DirListsAFolder()
        Dim text = Output(Sub()
                              Program.ProcessInp("dir=" & dir)
                              ' "dir" followed by a path ending in the separator lists folder a,
                              ' resolved against the dir set just before.
                              Program.ProcessInp("dir a" & Path.DirectorySeparatorChar)
                          End Sub)
        Assert.Contains("Found in " & Path.Combine(dir, "a") & ":", text)
        Assert.Contains("   one.xlsx", text)
        Assert.Contains("   two.xlsx", text)
    End Sub

    <Fact>
    Public Sub ARelativeDirResolvesAgainstTheCurrentFolder()
        Dim cwd = Environment.CurrentDirectory
        Dim text As String
        ' The current folder becomes the parent of dir, so the bare folder name must resolve
        ' against it. The Finally puts the folder back for the other tests.
        Environment.CurrentDirectory = Path.GetDirectoryName(dir)
        Try
            text = Output(Sub()
                              Program.ProcessInp("dir=" & Path.GetFileName(dir))
                              Program.ProcessInp("v")
                          End Sub)
        Finally
            Environment.CurrentDirectory = cwd
        End Try
        Assert.DoesNotContain("produced following error", text)
        Assert.Contains(dir, text.Substring(text.LastIndexOf("Variables")))
    End Sub

    <Fact>
    Public Sub BatchSaveWritesItsSettingsIntoDir()
        ' A negative report (r=-1: no report when nothing differs) is written as its number.
        Dim bt As New Dorveren.Interop.Batch(Nothing) With {.Dir = dir, .Highlight = HighlightType.WithReset, .Report = CType(-1, ReportType)}
        ' Save writes batch.xml into Dir; its console output is captured and thrown away.
        Output(AddressOf bt.Save)
        Dim xml = XDocument.Load(Path.Combine(dir, "batch.xml")).Root
        Assert.Equal(bt.Dir, xml.Element("Dir").Value)
        Assert.Equal("2", xml.Element("Highlight").Value)
        Assert.Equal("-1", xml.Element("Report").Value)
    End Sub

    <Fact>
    Public Sub CompareWithoutDeveloperLicenceIsRefusedAndLogged()
        ' The console owns the one Excel it starts: drop the instance another test class connected.
        Dorveren.Application.Instance.ExcelInstance = Nothing
        Dim text = Output(Sub()
                              Program.ProcessArgs({"dir=" & dir, "src=a", "tgt=b", "log=run.log"})
                              Program.ProcessInp("c")
                              Program.ProcessInp("u")
                          End Sub)
        ' The refusal is printed to the console and also written to the log file named by log=.
        Assert.Contains("ERROR: Unhandled error in RunBatch", text)
        Assert.Contains("Requires Developer License", File.ReadAllText(Path.Combine(dir, "run.log")))
        ' After the refused run, no Excel instance is left attached.
        Assert.Null(Dorveren.Application.Instance.ExcelInstance)
    End Sub

    <Fact>
    Public Sub CompareAndSaveWritesAReportPerPairTheLogAndHighlightedCopies()
        ' Behind the gate: RunBatch refuses without a licence, so the batch runs through BatchCompare.
        Dorveren.Application.Instance.ExcelInstance = Nothing
        ' After Start, the shared Application instance holds an Excel, which is used below to
        ' write real workbooks. The Finally closes it again with Close(False).
        Dim prc As New Processor
        Dim cwd = Environment.CurrentDirectory
        prc.Start()
        Try
            For Each side In {"x", "y"}
                Directory.CreateDirectory(Path.Combine(dir, side))
                For Each name In {"one", "two"}
                    Dim wb = Dorveren.Application.Instance.ExcelInstance.Workbooks.Add()
                    Dim ws As Microsoft.Office.Interop.Excel.Worksheet = wb.Worksheets(1)
                    ' Source files hold 1 in A1 and target files hold 2, so both pairs differ.
                    ws.Range("A1").Value2 = If(side = "x", 1, 2)
                    wb.SaveAs(Path.Combine(dir, side, name & ".xlsx"))
                    wb.Close(False)
                Next
            Next
            With prc.Batch
                .Dir = dir
                .Src = "x"
                .Tgt = "y"
                .Rep = "b"
                .Log = "run.log"
                .Report = ReportType.Standard
                .Highlight = HighlightType.Standard
            End With
            ' The same-named target opens as an unsaved copy, whose highlighted copy goes to the current folder.
            Environment.CurrentDirectory = dir
            Output(Sub() Call New BatchCompare(prc.Batch).Compare(True))
        Finally
            Environment.CurrentDirectory = cwd
            prc.Close(False)
        End Try
        ' Two pairs give two reports in folder b.
        Assert.Equal(2, Directory.GetFiles(Path.Combine(dir, "b"), "Dorveren_*.xlsx").Length)
        ' Highlighted source copies are saved next to the source files in x; the target copies go
        ' to the current folder, checked on the next line.
        Assert.Equal(2, Directory.GetFiles(Path.Combine(dir, "x"), "velreren*src-*.xlsx").Length)
        Assert.Equal(2, Directory.GetFiles(dir, "velreren*tgt-* (Copy!) 1.xlsx").Length)
        Dim log = File.ReadAllText(Path.Combine(dir, "run.log"))
        Assert.Contains("Report Saved:", log)
        Assert.Contains("Done!", log)
    End Sub

    <Fact>
    Public Sub ANegativeReportSkipsThePairWithoutDifferences()
        Dorveren.Application.Instance.ExcelInstance = Nothing
        Dim prc As New Processor
        Dim text As String
        prc.Start()
        Try
            For Each f In {"x/one", "x/two", "y/one", "y/two"}
                Dim wb = Dorveren.Application.Instance.ExcelInstance.Workbooks.Add()
                Dim ws As Microsoft.Office.Interop.Excel.Worksheet = wb.Worksheets(1)
                ' Only y/one holds 2, so the pair one/one differs and two/two matches.
                ws.Range("A1").Value2 = If(f = "y/one", 2, 1)
                Directory.CreateDirectory(Path.Combine(dir, Path.GetDirectoryName(f)))
                wb.SaveAs(Path.Combine(dir, f & ".xlsx"))
                wb.Close(False)
            Next
            With prc.Batch
                .Dir = dir
                .Src = "x"
                .Tgt = "y"
                .Rep = "b"
                .Report = CType(-1, ReportType)
            End With
            text = Output(Sub() Call New BatchCompare(prc.Batch).Compare(False))
        Finally
            prc.Close(False)
        End Try
        Assert.Contains("Report skipped.", text)
        ' The one report left starts with both file names, one_one, so the identical pair two/two
        ' got none.
        Assert.Equal({"dorveren_one_one_"}, Directory.GetFiles(Path.Combine(dir, "b"), "Dorveren_*.xlsx").Select(Function(f) Path.GetFileName(f).Substring(0, 17).ToLower))
    End Sub

    <Fact>
    Public Sub AReportThatThrowsLeavesNoProjectOpenNorInteropSetNorTheReportFolderMoved()
        Dorveren.Application.Instance.ExcelInstance = Nothing
        Dim prc As New Processor
        ' Both settings are saved first so the Finally can restore them even if an assertion
        ' fails, which keeps later tests from seeing the missing template.
        Dim folder = Dorveren.My.Settings.ReportFolder
        Dim template = Dorveren.My.Settings.ReportTemplate
        prc.Start()
        Try
            For Each f In {"x/one", "y/one"}
                Dim wb = Dorveren.Application.Instance.ExcelInstance.Workbooks.Add()
                Directory.CreateDirectory(Path.Combine(dir, Path.GetDirectoryName(f)))
                wb.SaveAs(Path.Combine(dir, f & ".xlsx"))
                wb.Close(False)
            Next
            ' Under interop a missing template makes the XML workbook report throw inside Execute.
            Dorveren.My.Settings.ReportTemplate = Path.Combine(dir, "missing.xltx")
            With prc.Batch
                .Dir = dir
                .Src = "x"
                .Tgt = "y"
                .Rep = "b"
                .Report = ReportType.XmlWorkbook
            End With
            Dim text = Output(Sub() Call New BatchCompare(prc.Batch).Compare(False))
            Assert.Contains("Report template not found", text)
            ' After the throw, the interop flag is reset, the active project is disposed, and the
            ' report folder is the same as before the run.
            Assert.False(Dorveren.Application.CalledFromInterop)
            Assert.True(Dorveren.Application.Instance.ActiveProject.IsDisposed)
            Assert.Equal(folder, Dorveren.My.Settings.ReportFolder)
        Finally
            Dorveren.My.Settings.ReportTemplate = template
            Dorveren.My.Settings.ReportFolder = folder
            Dorveren.Application.CalledFromInterop = False
            prc.Close(False)
        End Try
    End Sub

End Class
