<System.Runtime.InteropServices.ComVisible(False), _
 Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0), _
 System.Security.Permissions.PermissionSetAttribute(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Partial NotInheritable Class ThisAddIn

  Inherits Microsoft.Office.Tools.AddInBase

#Region "Designer Initialization"

  <System.Diagnostics.DebuggerNonUserCode(), _
   System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Public Sub New(ByVal factory As Microsoft.Office.Tools.Excel.ApplicationFactory, ByVal serviceProvider As System.IServiceProvider)
    MyBase.New(factory, serviceProvider, "AddIn", "ThisAddIn")
    Globals.Factory = factory
  End Sub

#End Region

  <System.Diagnostics.DebuggerNonUserCode(), _
   System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "16.0.0.0"), _
   System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Protected Overrides Sub Initialize()
    MyBase.Initialize()
    Me.Application = Me.GetHostItem(Of Global.Microsoft.Office.Interop.Excel.Application)(GetType(Global.Microsoft.Office.Interop.Excel.Application), "Application")
    Globals.ThisAddIn = Me

    Windows.Forms.Application.EnableVisualStyles()
    Me.InitializeCachedData()
    Me.InitializeControls()
    Me.InitializeComponents()
    Me.InitializeData()

  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), _
   System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "16.0.0.0"), _
   System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Protected Overrides Sub FinishInitialization()
    Me.OnStartup()

  End Sub

#Region "Data Binding"

  <System.Diagnostics.DebuggerNonUserCode(), _
   System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "16.0.0.0"), _
   System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Protected Overrides Sub InitializeDataBindings()
    Me.BeginInitialization()
    Me.BindToData()
    Me.EndInitialization()
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), _
   System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "16.0.0.0"), _
   System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Private Sub InitializeCachedData()
    If (Not (Me.DataHost) Is Nothing) AndAlso Me.DataHost.IsCacheInitialized Then
      Me.DataHost.FillCachedData(Me)
    End If
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), _
   System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "16.0.0.0"), _
   System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Private Sub InitializeData()
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), _
   System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "16.0.0.0"), _
   System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Private Sub BindToData()
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), _
   System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
  Private Sub StartCaching(ByVal MemberName As String)
    Me.DataHost.StartCaching(Me, MemberName)
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), _
   System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
  Private Sub StopCaching(ByVal MemberName As String)
    Me.DataHost.StopCaching(Me, MemberName)
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), _
   System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
  Private Function IsCached(ByVal MemberName As String) As Boolean
    Return Me.DataHost.IsCached(Me, MemberName)
  End Function
#End Region

  <System.Diagnostics.DebuggerNonUserCode(), _
   System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "16.0.0.0"), _
   System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Private Sub BeginInitialization()
    Me.BeginInit()
    Me.CustomTaskPanes.BeginInit()
    Me.VstoSmartTags.BeginInit()
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), _
   System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "16.0.0.0"), _
   System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Private Sub EndInitialization()
    Me.VstoSmartTags.EndInit()
    Me.CustomTaskPanes.EndInit()
    Me.EndInit()
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), _
   System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "16.0.0.0"), _
   System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Private Sub InitializeControls()
    Me.CustomTaskPanes = Globals.Factory.CreateCustomTaskPaneCollection(Nothing, Nothing, "CustomTaskPanes", "CustomTaskPanes", Me)
    Me.VstoSmartTags = Globals.Factory.CreateSmartTagCollection(Nothing, Nothing, "VstoSmartTags", "VstoSmartTags", Me)
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), _
   System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "16.0.0.0"), _
   System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Private Sub InitializeComponents()
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), _
   System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
  Private Function NeedsFill(ByVal MemberName As String) As Boolean
    Return Me.DataHost.NeedsFill(Me, MemberName)
  End Function

  <System.Diagnostics.DebuggerNonUserCode(), _
   System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "16.0.0.0"), _
   System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Protected Overrides Sub OnShutdown()
    ApplicationDispose()
    Me.VstoSmartTags.Dispose()
    Me.CustomTaskPanes.Dispose()
    MyBase.OnShutdown()
  End Sub

End Class
