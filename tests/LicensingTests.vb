Imports System.Net
Imports System.Net.Sockets
Imports Dorveren.Licensing

Public Class LicensingTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets a temporary folder named by a fresh GUID, so tests don't share
    ''' licence files.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "lic" & Guid.NewGuid.ToString("N"))
    Private ReadOnly licFile As String = Path.Combine(dir, "Dorveren.lic")

    ''' <summary>
    ''' xUnit creates a new instance for every test, so the folder is made before each test and
    ''' Dispose removes it, with the licence file, afterwards.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Points a new License at the per-test file; the tests reopen through here to see what was
    ''' saved, rather than reading back from the instance that saved it.
    ''' </summary>
    Private Function Open() As License
        Dim lic = New License
        lic.SetLicensePath(licFile)
        Return lic
    End Function

    ''' <summary>
    ''' Binding to port 0 makes the system choose a free loopback port, which is read back and
    ''' released so the version server can listen on it.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l = New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    <Fact>
    Public Sub MissingFileIsInvalidAndEvaluation()
        Dim lic = Open()
        ' With no file at all the status is FileNotFound and the mode invalid, yet Edition still
        ' falls back to Evaluation and the licence is read-only.
        Assert.Equal(StatusCode.FileNotFound, lic.Status.Status)
        Assert.Equal(LicenseModes.InvalidLicense, lic.Status.LicenseMode)
        Assert.Equal(Editions.Evaluation, lic.Edition)
        Assert.False(lic.IsReadWrite)
    End Sub

    <Fact>
    Public Sub BlankFileIsTrialAndEvaluation()
        ' SaveBlank writes a file whose Keys element is empty; reopened, it is a writable trial
        ' with no problem text and no keys.
        Open().SaveBlank()
        Dim lic = Open()
        Assert.Equal(StatusCode.RegKeyNotFound, lic.Status.Status)
        Assert.True(lic.Status.IsTrial)
        Assert.Null(lic.Status.Problem)
        Assert.Equal(Editions.Evaluation, lic.Edition)
        Assert.True(lic.IsReadWrite)
        Assert.False(lic.HasKeys)
    End Sub

    <Fact>
    Public Sub EditedFileIsDataNotValid()
        Open().SaveBlank()
        ' A key written into the file by hand, without Save, makes the stored data fail
        ' validation, so the status is DataNotValid rather than a key error.
        File.WriteAllText(licFile, File.ReadAllText(licFile).Replace("<Keys />", "<Keys><Key id=""DEV"" reg=""ABCDEFGHIJKLMNOPQRSTU"" /></Keys>"))
        Dim lic = Open()
        Assert.Equal(StatusCode.DataNotValid, lic.Status.Status)
        Assert.Equal(LicenseModes.InvalidLicense, lic.Status.LicenseMode)
        Assert.Equal(Editions.Evaluation, lic.Edition)
    End Sub

    <Fact>
    Public Sub SavedKeyThatDoesNotDecodeIsEvaluation()
        Dim lic = Open()
        lic.SaveBlank()
        ' A key set through View and written by Save is stored, so HasKeys is true, but it doesn't
        ' decode: the status is RegKeyInvalidCode and the edition stays Evaluation.
        lic.View.RegistrationKey = "ABCDEFG-HIJKLMN-OPQRSTU"
        lic.Save()
        lic = Open()
        Assert.True(lic.HasKeys)
        Assert.Equal(StatusCode.RegKeyInvalidCode, lic.Status.Status)
        Assert.Equal(Editions.Evaluation, lic.Edition)
    End Sub

    <Fact>
    Public Sub HardwareReadsFailToHostNotFound()
        Dim lic = Open()
        lic.SaveBlank()
        ' The hardware read finds no host here, so HostStatus is HostNotFound, and the dump still
        ' carries a NODE entry.
        Assert.Equal(StatusCode.HostNotFound, lic.View.HostStatus)
        Assert.Contains("NODE", lic.LicDump())
    End Sub

    ' The library is version 11: the server's same version is up to date, a newer one is not.
    <Theory>
    <InlineData("11.0.0.0", True)>
    <InlineData("11.1.0.0", False)>
    Public Sub VersionCheckComparesLibraryVersion11(answer As String, upToDate As Boolean)
        ' Each InlineData case takes its own free port and its own server, so the two cases don't
        ' collide.
        Dim port = FreePort()
        Using VersionServer.Start(port, answer)
            ' The setting sends the version check to the local server, which replies with the
            ' answer string.
            Dorveren.My.MySettings.Default.VersionServerUrl = $"http://127.0.0.1:{port}/scripts/version11.php"
            ' a fresh instance: the shared one keeps the first answer
            Dim app = CType(Activator.CreateInstance(GetType(Dorveren.Application), True), Dorveren.Application)
            Dim done = New Threading.ManualResetEventSlim
            ' The check completes in the background; the change of VersionIsUptodate marks its
            ' end, which the test waits for for up to ten seconds.
            AddHandler app.PropertyChanged, Sub(s, e) If e.PropertyName = "VersionIsUptodate" Then done.Set()
            ' LatestVersion is still Nothing right after construction, which shows the check
            ' finishes later, not inside the constructor.
            Assert.Null(app.LatestVersion)
            Assert.True(done.Wait(10000))
            Assert.Equal(New Version(answer), app.LatestVersion)
            Assert.Equal(upToDate, app.VersionIsUptodate)
        End Using
    End Sub

    <Fact>
    Public Sub AnEmptyVersionAnswerIsAParseErrorAndEndsTheCheck()
        Dim port = FreePort()
        Using VersionServer.Start(port, "")
            Dorveren.My.MySettings.Default.VersionServerUrl = $"http://127.0.0.1:{port}/scripts/version11.php"
            Dim app = CType(Activator.CreateInstance(GetType(Dorveren.Application), True), Dorveren.Application)
            Dim done = New Threading.ManualResetEventSlim
            AddHandler app.PropertyChanged, Sub(s, e) If e.PropertyName = "VersionIsUptodate" Then done.Set()
            Assert.Null(app.LatestVersion)
            Assert.True(done.Wait(10000))
            Assert.Equal(New Version(0, 0, 0, 0), app.LatestVersion)
            Assert.Equal("Error parsing version info.", app.VersionError)
            Assert.True(app.VersionIsUptodate)
        End Using
    End Sub

End Class
