Imports System.Text.RegularExpressions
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

    Public Class Loaded
        Implements IServiceProvider, IHostItemProvider, IDisposable
        Public ReadOnly Xl As New Excel.Application
        Public ReadOnly Addin As Dorveren.Addin.ThisAddIn

        Public Sub New()
            ' A fresh Excel loads a fresh library: drop the instance another test class connected.
            Dorveren.Application.Instance.ExcelInstance = Nothing
            Addin = New Dorveren.Addin.ThisAddIn(New Microsoft.Office.Tools.Excel.ApplicationFactory, Me)
            Dim entry As IEntryPoint = Addin
            entry.Initialize(Me)
            entry.InitializeDataBindings()
            entry.FinishInitialization()
        End Sub

        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return If(serviceType Is GetType(IHostItemProvider), Me, Nothing)
        End Function

        Public Function GetHostObject(primaryType As Type, primaryCookie As String) As Object Implements IHostItemProvider.GetHostObject
            Return Xl
        End Function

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
        Dim callbacks = Regex.Matches(xml, "\b(?:on|get|load)\w*=""(\w+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).Distinct.ToList
        Assert.Contains("OnAction", callbacks)
        Assert.Contains("OnBackstageHide", callbacks)
        For Each name In callbacks
            Assert.NotNull(ribbon.GetType.GetMethod(name))
        Next
    End Sub

    <Fact>
    Public Sub TheAutomationObjectRequiresADeveloperLicence()
        Dim api = CType(CType(host.Addin, IAddInExtension).RequestComAddInAutomationService(), _IVelrerenApplication)
        Assert.Same(Dorveren.Application.InteropInstance, api)
        Assert.Same(host.Xl, Dorveren.Application.Instance.ExcelInstance)
        Assert.Equal("Requires Developer License", Assert.ThrowsAny(Of Exception)(Sub() api.NewProject()).Message)

        Dim feedback As New List(Of String)
        Dim bt = api.NewBatch()
        AddHandler CType(bt, Batch).Feedback, Sub(type, text) feedback.Add(text)
        Assert.False(api.RunBatch(bt))
        Assert.Contains(feedback, Function(f) f.EndsWith("Requires Developer License"))
    End Sub

End Class
