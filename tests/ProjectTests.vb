Imports ClosedXML.Excel
Imports Dorveren
Imports Excel = Microsoft.Office.Interop.Excel

Public Class ProjectTests

    ''' <summary>
    ''' Two workbooks written with ClosedXML: the source has sheets Alpha, Beta, Gamma, the target
    ''' Beta, Alpha, Delta (each a header row and a row with its name and 1 or 2), loaded into a new active project. The target sheet
    ''' named protect is protected with the password "secret".
    ''' </summary>
    Private Shared Function NewProject(ByRef files As String(), Optional protect As String = Nothing) As Project
        ' Unique names: Excel holds one open workbook per file name.
        Dim id = Guid.NewGuid().ToString("N").Substring(0, 8)
        ' One folder per call holds both workbooks and, in some tests, the saved project or a copy
        ' of a workbook.
        Dim dir = Path.Combine(Path.GetTempPath(), "dorveren-project-" & id)
        Directory.CreateDirectory(dir)
        ' files is ByRef so the caller gets the exact paths for later checks such as Swap and
        ' saving.
        files = {Path.Combine(dir, $"src{id}.xlsx"), Path.Combine(dir, $"tgt{id}.xlsx")}
        ' Source and target share Alpha and Beta at swapped positions and each has one sheet the
        ' other lacks, so matching by name and by index give different pairs.
        Dim sheets = {({"Alpha", "Beta", "Gamma"}), ({"Beta", "Alpha", "Delta"})}
        For i = 0 To 1
            Using wb As New XLWorkbook()
                For Each name In sheets(i)
                    Dim ws = wb.Worksheets.Add(name)
                    ws.Cell("A1").Value = "Sheet" : ws.Cell("B1").Value = "Value"
                    ' B2 holds 1 in every source sheet and 2 in every target sheet, so each
                    ' matched pair differs in exactly one cell.
                    ws.Cell("A2").Value = name : ws.Cell("B2").Value = i + 1
                    ' Only target sheets can be protected, since i = 1 is the target; with protect
                    ' left Nothing no sheet is.
                    If i = 1 AndAlso name = protect Then ws.Protect("secret")
                Next
                wb.SaveAs(files(i))
            End Using
        Next

        ' The application object is shared by all tests, so Excel is started once and reused;
        ' Project.Create makes a new project the active one, which is the one returned.
        Dim sy = Dorveren.Application.Instance
        If sy.ExcelInstance Is Nothing Then sy.ExcelInstance = New Excel.Application
        Project.Create()
        Dim prj = sy.ActiveProject
        ' Once both names are set the file pair counts as valid, as the first test checks.
        prj.Files.Source.Name = files(0)
        prj.Files.Target.Name = files(1)
        Return prj
    End Function

    Private Shared Function Names(prj As Project) As String()
        ' Each pair as "source sheet|target sheet", in the order of the pairs.
        Return prj.Pairs.Select(Function(p) p.Source.SheetName & "|" & p.Target.SheetName).ToArray
    End Function

    <Fact>
    Public Sub CreatedProjectMatchesPairsByNameAndByIndex()
        Dim files As String() = Nothing
        Dim prj = NewProject(files)
        Assert.Same(prj, Dorveren.Application.Instance.ActiveProject)
        Assert.True(prj.Files.IsValid)

        With prj.Pairs
            ' No extra sheet kinds are included, every sheet is in scope, and sheets are matched
            ' by name.
            .MatchInclude = MatchIncludeFlag.None
            .MatchScope = MatchScope.All
            .MatchProperty = MatchProperty.Name
            .AddMatched()
            ' Only Alpha and Beta exist on both sides; they come out in source order, not in the
            ' target's Beta, Alpha order.
            Assert.Equal({"Alpha|Alpha", "Beta|Beta"}, Names(prj))
            Assert.Equal({"Gamma"}, .SourceUnmatched.Select(Function(s) s.Name).ToArray)
            Assert.Equal({"Delta"}, .TargetUnmatched.Select(Function(s) s.Name).ToArray)
            ' The second pair, at collection index 1, has IDX 2, so IDX counts from 1 while the
            ' collection counts from 0.
            Assert.Equal(2, prj.Pairs(1).IDX)

            ' Clear(False) empties the pairs but leaves the match settings, so the next step
            ' changes only MatchProperty and keeps the scope All.
            .Clear(False)
            .MatchProperty = MatchProperty.Index
            .AddMatched()
            ' By index the first, second and third sheets pair up whatever their names, so Gamma
            ' meets Delta.
            Assert.Equal({"Alpha|Beta", "Beta|Alpha", "Gamma|Delta"}, Names(prj))

            .Clear(False)
            ' Setting MatchType also sets MatchScope, here to First, so only the first match by
            ' name, Alpha, is added.
            .MatchType = MatchType.FirstByName
            Assert.Equal(MatchScope.First, .MatchScope)
            .AddMatched()
            Assert.Equal({"Alpha|Alpha"}, Names(prj))

            ' Without a scope nothing is matched.
            .Clear(False)
            .MatchScope = MatchScope.None
            .AddMatched()
            Assert.Equal(0, .Count)
        End With
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub InvalidAddThrowsAndAddsNothing()
        Dim files As String() = Nothing
        Dim prj = NewProject(files)
        With prj.Pairs
            ' An unknown sheet name raises ArgumentException; a malformed range address fails as
            ' well, with whatever exception type it raises.
            Assert.Throws(Of ArgumentException)(Function() .Add("Nope", "Alpha", Nothing, Nothing, 0, Nothing, 0, 0))
            Assert.ThrowsAny(Of Exception)(Function() .Add("Alpha", "Alpha", "not a range", Nothing, 0, Nothing, 0, 0))
            ' The source range is kept as given and spans 5 rows; the target range, given as
            ' Nothing, has an empty address.
            Dim p = .Add("Alpha", "Alpha", "A1:C5", Nothing, WSOptionFlag.Rows1on1, Nothing, 0, 0)
            Assert.Equal("A1:C5", p.Source.RangeAddr)
            Assert.Equal("", p.Target.RangeAddr)
            Assert.Equal(5, p.Source.Range.Rows.Count)
            ' The same pair twice, and key fields the header doesn't have, are refused.
            Assert.Throws(Of ArgumentException)(Function() .Add("Alpha", "Alpha", "A1:C5", "", 0, Nothing, 0, 0))
            Assert.Throws(Of ArgumentException)(Function() .Add("Beta", "Beta", Nothing, Nothing, 0, "99", 1, 0))
            ' Of the five attempts only the valid one was added, so a failed Add leaves the
            ' collection as it was.
            Assert.Equal(1, .Count)
        End With
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub ProtectedSheetIsMatchedOnlyWhenIncludedAndUnprotectedByItsPassword()
        Dim files As String() = Nothing
        ' Beta is protected only in the target workbook.
        Dim prj = NewProject(files, "Beta")
        With prj.Pairs
            .MatchScope = MatchScope.All
            .MatchInclude = MatchIncludeFlag.None
            .AddMatched()
            ' Protected sheets are skipped unless included, so Beta drops out while Alpha still
            ' pairs.
            Assert.Equal({"Alpha|Alpha"}, Names(prj))
            .Clear(False)
            .MatchInclude = MatchIncludeFlag.ProtectedSheets
            .AddMatched()
            ' With ProtectedSheets included, Beta pairs again and keeps its place in source order.
            Assert.Equal({"Alpha|Alpha", "Beta|Beta"}, Names(prj))

            Dim beta = prj.Pairs(1)
            Assert.Equal(ProtectionStatus.IsProtected, beta.Target.ProtectionStatus)
            ' A wrong password leaves the sheet protected; the right one unprotects it and is the
            ' only one kept in PasswordList.
            Assert.False(.VerifyProtection(Nothing, "wrong"))
            Assert.True(.VerifyProtection(Nothing, "secret"))
            Assert.Equal(ProtectionStatus.IsUnprotected, beta.Target.ProtectionStatus)
            Assert.Equal({"secret"}, .PasswordList)
        End With
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub OnlyACompoundFileOutsideTheLegacyFormatIsAnEncryptedWorkbook()
        ' Both files start with the compound-file signature; only the .xlsx can be an encrypted OOXML one.
        Dim dir = Path.Combine(Path.GetTempPath(), "dorveren-protected-" & Guid.NewGuid().ToString("N"))
        ' Twelve bytes are enough here: WorkbookIsProtected decides from the start of the file and
        ' its extension, without any workbook content.
        Directory.CreateDirectory(dir)
        Dim header As Byte() = {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1, 0, 0, 0, 0}
        File.WriteAllBytes(Path.Combine(dir, "legacy.xls"), header)
        File.WriteAllBytes(Path.Combine(dir, "locked.xlsx"), header)
        Assert.False(WorkbookIsProtected(Path.Combine(dir, "legacy.xls")))
        Assert.True(WorkbookIsProtected(Path.Combine(dir, "locked.xlsx")))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub SwapExchangesTheWorkbooksAndEachPairsSides()
        Dim files As String() = Nothing
        Dim prj = NewProject(files)
        ' A single pair, Alpha to Beta, with a range on the source side only.
        prj.Pairs.Add("Alpha", "Beta", "A1:B2", Nothing, 0, Nothing, 0, 0)
        ' Swap is shared and acts on the active project, exchanging the file names and, for each
        ' pair, its sheet names and ranges.
        Assert.True(Project.Swap())
        Assert.Equal(files(1), prj.Files.Source.Name)
        Assert.Equal(files(0), prj.Files.Target.Name)
        Assert.Equal({"Beta|Alpha"}, Names(prj))
        ' The source range moved to the target side and the empty target address moved to the
        ' source side.
        Assert.Equal({"", "A1:B2"}, {prj.Pairs(0).Source.RangeAddr, prj.Pairs(0).Target.RangeAddr})
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub InteropResultsSumThePairsAndTheUnmatchedSheets()
        Dim files As String() = Nothing
        Dim prj = NewProject(files)
        prj.Settings.Clear()
        ' Scope All pairs Alpha and Beta and leaves Gamma in the source and Delta in the target
        ' without a partner.
        prj.Pairs.MatchScope = MatchScope.All
        prj.Pairs.AddMatched()
        ' The interop flag is shared, so it is set only around Execute and cleared right after;
        ' another test checks that it is False.
        Dorveren.Application.CalledFromInterop = True
        prj.Execute(True)
        Dorveren.Application.CalledFromInterop = False
        ' B2 holds 1 in the source and 2 in the target on Alpha and Beta; Gamma and Delta have no partner.
        Dim res = prj.ToInterop.Results
        Assert.Equal(2, res.DifferentContents)
        Assert.Equal(1, prj.Pairs(0).ToInterop.Results.DifferentContents)
        ' One source sheet, Gamma, has no partner in the target.
        Assert.Equal(1, res.MissingSheets(SideID.src))
        ' Sum adds the 2 content differences to the unmatched Gamma on the source side and Delta
        ' on the target side: 2 + 1 + 1 = 4.
        Assert.Equal(4, res.Sum)
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub InteropSaveWithoutANameIsRefused()
        Dim files As String() = Nothing
        Dim prj = NewProject(files)
        ' An empty file name is refused at once, and the refused call leaves the interop flag
        ' False.
        Assert.Throws(Of ArgumentException)(Sub() prj.ToInterop.Save(""))
        Assert.False(Dorveren.Application.CalledFromInterop)
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub InteropSaveToAnotherFolderUnderTheSameNameWritesTheFile()
        Dim files As String() = Nothing
        Dim prj = NewProject(files)
        ' Same file name as the source workbook, but in a subfolder, so the save goes to a path
        ' other than the one the workbook is open from.
        Dim copy = Path.Combine(Path.GetDirectoryName(files(0)), "saved", Path.GetFileName(files(0)))
        Directory.CreateDirectory(Path.GetDirectoryName(copy))
        prj.ToInterop.Files.Save(True, False, copy)
        Assert.True(File.Exists(copy))
        prj.Close(True)
    End Sub

    <Fact>
    Public Sub SavedProjectOpensWithTheSameFilesPairsAndSettings()
        Dim files As String() = Nothing
        Dim prj = NewProject(files)
        With prj.Settings
            ' Each setting gets a value other than its default, so the round trip shows the value
            ' was stored and not just defaulted.
            .Filters = FilterFlag.Enabled Or FilterFlag.StringCase
            .FilterTolerance = 0.01
            .Highlight = HighlightType.None
            .Report = ReportType.XmlOnly
        End With
        prj.Pairs.MatchProperty = MatchProperty.Index
        prj.Pairs.MatchInclude = MatchIncludeFlag.HiddenSheets Or MatchIncludeFlag.EmptySheets
        prj.Pairs.Add("Alpha", "Alpha", "A1:B2", "A1:B3", WSOptionFlag.Cols1on1 Or WSOptionFlag.Rows1on1, Nothing, 0, 0)
        ' Giving key fields makes Beta a database pair, which IsDB confirms after reopening.
        prj.Pairs.Add("Beta", "Beta", Nothing, Nothing, 0, "1", 1, DBOptionFlag.Sort)

        Dim file = Path.Combine(Path.GetDirectoryName(files(0)), "project.xml")
        prj.Save(file)
        ' Save records the new file as the project's path.
        Assert.Equal(file, prj.Path)
        ' Enums are stored by their XmlEnum codes.
        Dim xml = XDocument.Load(file).Root.Element("Project")
        Assert.Equal(files(0), xml.Element("Files").Element("FileName0").Value)
        ' Cols1on1 Or Rows1on1 is written as the space-separated codes "1 2".
        Assert.Equal("1 2", xml.Element("Pairs").Elements("Pair").First.Element("WSOptions").Value)

        Dim msg As String = Nothing
        ' Open returns a separate project with an empty message and does not make it active, so
        ' both projects can be compared field by field.
        Dim opened = Project.Open(file, msg)
        Assert.Equal("", msg)
        Assert.NotSame(opened, Dorveren.Application.Instance.ActiveProject)
        Assert.Equal(files(0), opened.Files.Source.Name)
        Assert.Equal(files(1), opened.Files.Target.Name)
        Assert.Equal(Names(prj), Names(opened))
        Dim a = opened.Pairs(0), b = opened.Pairs(1)
        Assert.Equal({"A1:B2", "A1:B3"}, {a.Source.RangeAddr, a.Target.RangeAddr})
        Assert.Equal(WSOptionFlag.Cols1on1 Or WSOptionFlag.Rows1on1, a.WSOptions)
        Assert.True(b.IsDB)
        Assert.Equal("1", b.DBKeys)
        Assert.Equal(DBOptionFlag.Sort, b.DBOptions)
        Assert.Equal(MatchProperty.Index, opened.Pairs.MatchProperty)
        Assert.Equal(MatchIncludeFlag.HiddenSheets Or MatchIncludeFlag.EmptySheets, opened.Pairs.MatchInclude)
        Assert.Equal(prj.Settings.Filters, opened.Settings.Filters)
        Assert.Equal(0.01, opened.Settings.FilterTolerance)
        Assert.Equal(ReportType.XmlOnly, opened.Settings.Report)
        Assert.Equal(HighlightType.None, opened.Settings.Highlight)

        ' The template form (no files) keeps its pairs as written.
        Dim template = Project.DeSerialize(prj.ToString.Replace(files(0), "").Replace(files(1), ""))
        ' With both file names blanked the file pair is not valid, yet DeSerialize still builds
        ' the project.
        Assert.False(template.Files.IsValid)
        Assert.Equal(Names(prj), Names(template))
        template.Dispose()
        opened.Dispose()
        prj.Close(True)
    End Sub

End Class
