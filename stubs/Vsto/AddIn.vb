' Stand-in for the outside assembly Microsoft.Office.Tools (VSTO: namespaces Microsoft.Office.Tools,
' .Excel, .Ribbon and Microsoft.VisualStudio.Tools.Applications.Runtime), which can't be had here:
' only the types and members Dorveren calls, plus the entry points its host calls. The host creates
' the add-in with an ApplicationFactory and a service provider that gives an IHostItemProvider (the
' Excel Application) and, if it caches data, an ICachedDataProvider; then it calls IEntryPoint:
' Initialize, InitializeDataBindings, FinishInitialization (raises Startup) and at the end
' OnShutdown (raises Shutdown).
Imports System.ComponentModel

Namespace Microsoft.VisualStudio.Tools.Applications.Runtime

    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute
        Public Sub New(index As Integer)
            Me.Index = index
        End Sub
        Public ReadOnly Property Index As Integer
    End Class

    ''' <summary>What the host calls on an add-in, in this order.</summary>
    Public Interface IEntryPoint
        Sub Initialize(hostContext As IServiceProvider)
        Sub InitializeDataBindings()
        Sub FinishInitialization()
        Sub OnShutdown()
    End Interface

End Namespace

Namespace Microsoft.Office.Tools

    ''' <summary>Gives the host's objects, such as the Excel Application, by type and cookie.</summary>
    Public Interface IHostItemProvider
        Function GetHostObject(primaryType As Type, primaryCookie As String) As Object
    End Interface

    Public Interface ICachedDataProvider
        ReadOnly Property IsCacheInitialized As Boolean
        Sub FillCachedData(component As Object)
        Sub StartCaching(component As Object, memberName As String)
        Sub StopCaching(component As Object, memberName As String)
        Function IsCached(component As Object, memberName As String) As Boolean
        Function NeedsFill(component As Object, memberName As String) As Boolean
    End Interface

    ''' <summary>Creates the add-in's collections of task panes and smart tags.</summary>
    Public Class Factory
        ''' <summary>
        ''' Every argument is ignored in this stub and the collection is bound to no host window, so
        ''' a pane added to it is shown nowhere, unlike VSTO, where the collection made for the
        ''' add-in shows its panes in the Office application's windows.
        ''' </summary>
        Public Function CreateCustomTaskPaneCollection(serviceProvider As IServiceProvider, hostItemProvider As IHostItemProvider,
                                                       primaryCookie As String, identifier As String, containerComponent As Object) As CustomTaskPaneCollection
            Return New CustomTaskPaneCollection
        End Function

        Public Function CreateSmartTagCollection(serviceProvider As IServiceProvider, hostItemProvider As IHostItemProvider,
                                                 primaryCookie As String, identifier As String, containerComponent As Object) As SmartTagCollection
            Return New SmartTagCollection
        End Function
    End Class

    Public Class SmartTagCollection
        Implements ISupportInitialize, IDisposable
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public MustInherit Class AddInBase
        Implements Microsoft.VisualStudio.Tools.Applications.Runtime.IEntryPoint, ISupportInitialize

        Private serviceProvider As IServiceProvider

        Protected Sub New(factory As Factory, serviceProvider As IServiceProvider, primaryCookie As String, identifier As String)
            Me.Factory = factory
            Me.serviceProvider = serviceProvider
            Me.PrimaryCookie = primaryCookie
        End Sub

        Protected ReadOnly Property Factory As Factory
        Protected ReadOnly Property PrimaryCookie As String

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        ''' <summary>The host's cache service, or Nothing when it has none.</summary>
        Protected ReadOnly Property DataHost As ICachedDataProvider
            Get
                Return TryCast(serviceProvider?.GetService(GetType(ICachedDataProvider)), ICachedDataProvider)
            End Get
        End Property

        Protected Function GetHostItem(Of T)(primaryType As Type, primaryCookie As String) As T
            Dim provider = TryCast(serviceProvider?.GetService(GetType(IHostItemProvider)), IHostItemProvider)
            If provider Is Nothing Then Throw New InvalidOperationException("The host gives no IHostItemProvider for '" & primaryCookie & "'.")
            Return CType(provider.GetHostObject(primaryType, primaryCookie), T)
        End Function

        Protected Overridable Sub Initialize()
        End Sub

        Protected Overridable Sub InitializeDataBindings()
        End Sub

        Protected Overridable Sub FinishInitialization()
        End Sub

        Protected Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Function RequestComAddInAutomationService() As Object
            Return Nothing
        End Function

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Private Sub EntryInitialize(hostContext As IServiceProvider) Implements Microsoft.VisualStudio.Tools.Applications.Runtime.IEntryPoint.Initialize
            If hostContext IsNot Nothing Then serviceProvider = hostContext
            Initialize()
        End Sub

        Private Sub EntryInitializeDataBindings() Implements Microsoft.VisualStudio.Tools.Applications.Runtime.IEntryPoint.InitializeDataBindings
            InitializeDataBindings()
        End Sub

        Private Sub EntryFinishInitialization() Implements Microsoft.VisualStudio.Tools.Applications.Runtime.IEntryPoint.FinishInitialization
            FinishInitialization()
        End Sub

        Private Sub EntryOnShutdown() Implements Microsoft.VisualStudio.Tools.Applications.Runtime.IEntryPoint.OnShutdown
            OnShutdown()
        End Sub
    End Class

End Namespace

Namespace Microsoft.Office.Tools.Excel

    Public Class ApplicationFactory
        Inherits Microsoft.Office.Tools.Factory
    End Class

End Namespace

Namespace Microsoft.Office.Tools.Ribbon

    Public Class RibbonFactory
    End Class

    Public MustInherit Class RibbonCollectionBase
        Protected Sub New(factory As RibbonFactory)
            Me.Factory = factory
        End Sub
        Protected ReadOnly Property Factory As RibbonFactory
    End Class

End Namespace
