Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports Microsoft.Office.Tools
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports Dorveren.Interop
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The add-in loaded as Excel loads it (through the Excel and VSTO stand-ins, as examples/AddinHost
''' does): its ribbon and its automation object. One add-in for the class, shut down at the end.
''' </summary>
Public Class AddinTests
    Implements IClassFixture(Of AddinTests.Loaded)

    ''' <summary>
    ''' This is the xUnit class fixture: one instance is made before the first test of AddinTests
    ''' and disposed after the last, so every test here shares this add-in and this Excel. It plays
    ''' the Office host itself and hands itself to the add-in as both the service provider and the
    ''' host item provider.
    ''' </summary>
    Public Class Loaded
        Implements IServiceProvider, IHostItemProvider, IDisposable
        Public ReadOnly Xl As New Excel.Application
        Public ReadOnly Addin As Dorveren.Addin.ThisAddIn

        Public Sub New()
            ' A fresh Excel loads a fresh library: drop the instance another test class connected.
            Dorveren.Application.Instance.ExcelInstance = Nothing
            ' The fixture also goes in as the constructor's service provider, so host items can be
            ' asked for even before Initialize hands the provider in again.
            Addin = New Dorveren.Addin.ThisAddIn(New Microsoft.Office.Tools.Excel.ApplicationFactory, Me)
            Dim entry As IEntryPoint = Addin
            ' These are the three start-up calls in the order the host makes them, so the add-in
            ' is fully started before any test runs.
            entry.Initialize(Me)
            entry.InitializeDataBindings()
            entry.FinishInitialization()
        End Sub

        ''' <summary>
        ''' Only IHostItemProvider is answered. Every other service, the cache provider included,
        ''' gives Nothing, so the add-in's DataHost is Nothing here.
        ''' </summary>
        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return If(serviceType Is GetType(IHostItemProvider), Me, Nothing)
        End Function

        ''' <summary>
        ''' Type and cookie are ignored: whatever host item is asked for, the add-in receives this
        ''' one Excel application.
        ''' </summary>
        Public Function GetHostObject(primaryType As Type, primaryCookie As String) As Object Implements IHostItemProvider.GetHostObject
            Return Xl
        End Function

        ''' <summary>
        ''' Shutdown reaches the add-in while Excel is still running; Excel quits only after it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            CType(Addin, IEntryPoint).OnShutdown()
            Xl.Quit()
        End Sub
    End Class

    Private ReadOnly host As Loaded

    Public Sub New(host As Loaded)
        Me.host = host
    End Sub

    <Fact>
    Public Sub EveryRibbonCallbackIsAMethodOfTheRibbon()
        Dim ribbon = CType(host.Addin, IAddInExtension).CreateRibbonExtensibilityObject()
        Dim xml = ribbon.GetCustomUI("Microsoft.Excel.Workbook")
        ' This takes the value of each attribute whose name starts with on, get or load. For
        ' example, onAction="OnAction" gives OnAction and getLabel="GetLabel" gives GetLabel.
        ' Distinct keeps one entry for a callback that many controls name.
        Dim callbacks = Regex.Matches(xml, "\b(?:on|get|load)\w*=""(\w+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).Distinct.ToList
        ' These two must be found, so XML that the pattern fails to match cannot pass with an
        ' empty list.
        Assert.Contains("OnAction", callbacks)
        Assert.Contains("OnBackstageHide", callbacks)
        For Each name In callbacks
            ' GetMethod by name alone finds only public methods and throws AmbiguousMatchException
            ' for an overloaded name, so each callback must be exactly one public method of the
            ' ribbon class.
            Assert.NotNull(ribbon.GetType.GetMethod(name))
        Next
    End Sub

    <Fact>
    Public Sub TheAutomationObjectRequiresADeveloperLicence()
        ' This is the automation object Office would receive. It must be the library's one interop
        ' instance, and by now the library's ExcelInstance must be the fixture's Excel, the object
        ' GetHostObject hands out.
        Dim api = CType(CType(host.Addin, IAddInExtension).RequestComAddInAutomationService(), _IVelrerenApplication)
        Assert.Same(Dorveren.Application.InteropInstance, api)
        Assert.Same(host.Xl, Dorveren.Application.Instance.ExcelInstance)
        Assert.Equal("Requires Developer License", Assert.ThrowsAny(Of Exception)(Sub() api.NewProject()).Message)

        Dim feedback As New List(Of String)
        Dim bt = api.NewBatch()
        ' A batch reports the refusal through its Feedback event instead of throwing: RunBatch
        ' answers False, and one feedback text ends with the same message a direct call throws.
        AddHandler CType(bt, Batch).Feedback, Sub(type, text) feedback.Add(text)
        Assert.False(api.RunBatch(bt))
        Assert.Contains(feedback, Function(f) f.EndsWith("Requires Developer License"))
    End Sub

    <Fact>
    Public Sub CacheCleanupRemovesOnlyTheFolderOfAnOlderBuild()
        ' A download cache as the registry names it: this build in g\v11, an older Dorveren.dll in g\v10.
        Dim root = Path.Combine(Path.GetTempPath(), "AddinCache", Guid.NewGuid.ToString("N"))
        Dim cache = Path.Combine(root, "cache"), host = Path.Combine(root, "host")
        Dim current = Path.Combine(cache, "g", "v11"), older = Path.Combine(cache, "g", "v10")
        ' The add-in runs from the cache, in a domain of its own whose base (host) holds the rest with this test.
        For Each f In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory).Select(AddressOf Path.GetFileName)
            ' Test assemblies go only to the host folder and the add-in assembly only to v11;
            ' every other file goes to both folders.
            Dim dest = If(f.StartsWith("Dorveren.Tests"), {host}, If(f.StartsWith("DorverenAddin"), {current}, {host, current}))
            For Each d In dest
                Directory.CreateDirectory(d)
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f), Path.Combine(d, f))
            Next
        Next
        Dim old = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("Dorveren") With {.Version = New Version(10, 0, 0, 0)}, AssemblyBuilderAccess.Save, older)
        old.DefineDynamicModule("Dorveren", "Dorveren.dll")
        old.DefineVersionInfoResource("Dorveren 10", "10.0.0.0", Nothing, Nothing, Nothing)
        Directory.CreateDirectory(older)
        old.Save("Dorveren.dll")
        Dim old2 = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("Dorveren.Core") With {.Version = New Version(10, 0, 0, 0)}, AssemblyBuilderAccess.Save, older)
        old2.DefineDynamicModule("Dorveren.Core", "Dorveren.Core.dll")
        old2.DefineVersionInfoResource("Dorveren 10", "10.0.0.0", Nothing, Nothing, Nothing)
        old2.Save("Dorveren.Core.dll")
        ' The cache location is taken from this per-user registry value, which the Finally block
        ' removes again.
        Using key = Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Fusion")
            key.SetValue("DownloadCacheLocation", cache)
        End Using
        Dim domain = AppDomain.CreateDomain("cache", Nothing, New AppDomainSetup With {.ApplicationBase = host})
        Try
            ' DoCallBack takes no arguments, so the add-in's path travels in the domain's data.
            ' The callback is Shared so that it can run inside the other domain.
            domain.SetData("addin", Path.Combine(current, "DorverenAddin.dll"))
            domain.DoCallBack(AddressOf CleanCacheOfTheCopy)
        Finally
            ' Unloading the domain releases the assemblies loaded there, so the folders can be
            ' deleted at the end.
            AppDomain.Unload(domain)
            Using key = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Fusion", True)
                key.DeleteValue("DownloadCacheLocation")
            End Using
        End Try
        Assert.True(File.Exists(Path.Combine(current, "DorverenAddin.dll")))
        Assert.False(Directory.Exists(older))
        ' Exactly one line of the cleanup log may name the v10 folder.
        Assert.Single(File.ReadAllLines(Path.Combine(cache, "DorverenCleanup.log")).Where(Function(l) l.Contains("v10")))
        Directory.Delete(root, True)
    End Sub

    Private Shared Sub CleanCacheOfTheCopy()
        ' The add-in type is taken from the v11 copy, not from the test's own assembly. The
        ' private CleanCache runs on an object whose constructor never ran, so CleanCache must not
        ' rely on anything the constructor sets.
        Dim addin = Assembly.LoadFrom(CStr(AppDomain.CurrentDomain.GetData("addin"))).GetType("Dorveren.Addin.ThisAddIn")
        addin.GetMethod("CleanCache", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Runtime.Serialization.FormatterServices.GetUninitializedObject(addin), Nothing)
    End Sub

End Class
