Imports Dorveren

''' <summary>
''' The console's commands, called as its prompt does (Program.ProcessArgs/ProcessInp), behind the
''' licence check of Main. Each test works in a folder of its own: a/one.xlsx, a/two.xlsx,
''' b/one.xlsx, b/three.xlsx.
''' </summary>
Public Class ConsoleTests

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "ConsoleTests", Guid.NewGuid.ToString("N"))

    Public Sub New()
        For Each f In {"a/one.xlsx", "a/two.xlsx", "b/one.xlsx", "b/three.xlsx"}
            Dim p = Path.Combine(dir, f)
            Directory.CreateDirectory(Path.GetDirectoryName(p))
            File.WriteAllText(p, "")
        Next
    End Sub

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
                              Program.ProcessArgs({"src=a", "tgt=b", "log=run.log", "rep=b", "m=2", "r=1", "h=1", "dir=" & dir})
                              Program.ProcessInp("v")
                          End Sub)
        Dim view = text.Substring(text.LastIndexOf("Variables"))
        Assert.Contains(dir, view)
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
                              Assert.True(Program.ProcessInp("dir=" & dir))
                              Assert.True(Program.ProcessInp("foo=1"))
                              Assert.True(Program.ProcessInp("xml=missing.xml"))
                          End Sub)
        Assert.Contains("Invalid command 'foo=1'", text)
        Assert.Contains("Command 'xml=missing.xml' produced following error:" & vbCrLf & "File not found", text.Replace(Environment.NewLine, vbCrLf))
    End Sub

    <Fact>
    Public Sub FilesListsTheMatchedPairsOfFoldersAndWildcards()
        Dim text = Output(Sub()
                              Program.ProcessArgs({"dir=" & dir, "src=a", "tgt=b"})
                              Program.ProcessInp("f")
                          End Sub)
        Assert.Contains("Matched files (1):", text)
        Assert.Contains(Path.Combine(dir, "a", "one.xlsx") & vbTab & "<=> " & Path.Combine(dir, "b", "one.xlsx"), text)
        Assert.Contains("Unmatched files (2):", text)

        text = Output(Sub()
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
                              Program.ProcessInp("dir a" & Path.DirectorySeparatorChar)
                          End Sub)
        Assert.Contains("Found in " & Path.Combine(dir, "a") & ":", text)
        Assert.Contains("   one.xlsx", text)
        Assert.Contains("   two.xlsx", text)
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
        Assert.Contains("ERROR: Unhandled error in RunBatch", text)
        Assert.Contains("Requires Developer License", File.ReadAllText(Path.Combine(dir, "run.log")))
        Assert.Null(Dorveren.Application.Instance.ExcelInstance)
    End Sub

End Class
