' Hosts the Excel add-in and creates the shared Dorveren.Application once, either on startup or
' when a COM client asks for the add-in's automation object. It stores that engine in My.Globals
' and gives it the add-in and the Excel instance. Initialization also queues a background task
' that deletes copies of older builds from the per-user assembly download cache and appends a log
' of what it removed. The ribbon object is created once and reused, and the task pane collection
' gets one placeholder pane when first used. Shutdown disposes the engine before the smart tags
' and task panes, then forces a full garbage collection.
Imports System.IO
Imports Microsoft.Win32
Imports System.Text
Imports System.Reflection

''' <summary>
''' main Excel-Addin class, manages resources and global properties
''' </summary>
<Global.System.Runtime.InteropServices.ComVisible(False), Global.Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0), Global.System.Security.Permissions.PermissionSetAttribute(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Public NotInheritable Class ThisAddIn
  Inherits Microsoft.Office.Tools.AddInBase

  ''' <summary>
  ''' Either Startup or RequestComAddInAutomationService can run first, so both check for Nothing
  ''' and InitializeDorveren runs only once while it succeeds.
  ''' </summary>
  Private Sub ThisAddIn_Startup() Handles Me.Startup
    If My.Globals.Dorveren Is Nothing Then
      InitializeDorveren()
    End If
  End Sub

  ''' <summary>
  ''' Disposes the engine when it was created; it is disposed before the smart tags and task panes.
  ''' </summary>
  Private Sub BeginShutdown()
    If My.Globals.Dorveren IsNot Nothing Then
      My.Globals.Dorveren.Dispose()
    End If
  End Sub

  ''' <summary>
  ''' base class TaskPane, for event subscriptions etc
  ''' </summary>
  Public ReadOnly Property TaskPaneBase As Microsoft.Office.Tools.CustomTaskPane
    Get
      ' On first access an empty UserControl titled with the product name is added, so callers
      ' always get a pane to attach events to; after that the pane at index 0 is returned.
      If Me.CustomTaskPanes.Count = 0 Then
        Me.CustomTaskPanes.Add(New System.Windows.Forms.UserControl, My.Application.Info.ProductName)
      End If
      Return Me.CustomTaskPanes.Item(0)
    End Get
  End Property

  Private Sub Me_Shutdown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shutdown
    ' Releases unused runtime callable wrappers, then runs a blocking collection that waits for
    ' finalizers, so COM references to Excel objects are released before the host unloads. Any
    ' exception is ignored so shutdown carries on.
    Try
      Runtime.InteropServices.Marshal.CleanupUnusedObjectsInCurrentContext()
      GC.Collect()
      GC.WaitForPendingFinalizers()
      GC.WaitForFullGCComplete()
      GC.GetTotalMemory(True)
    Catch ex As Exception

    End Try

  End Sub


  ''' <summary>
  ''' Holds the single ribbon instance handed to Office; RibbonGoHome calls into this same object.
  ''' </summary>
  Private myRibbon As VelrerenRibbon
  ''' <summary>
  ''' creates Ribbon UI
  ''' </summary>
  Protected Overrides Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
    If myRibbon Is Nothing Then
      myRibbon = New VelrerenRibbon
    End If
    Return myRibbon
  End Function

  ''' <summary>
  ''' Start the Addon
  ''' </summary>
  Protected Overrides Function RequestComAddInAutomationService() As Object
    ' A COM client may request automation before Startup has run, so the engine is created here if
    ' needed; clients receive its ToInterop result rather than the .NET object.
    If My.Globals.Dorveren Is Nothing Then
      InitializeDorveren()
    End If
    Return My.Globals.Dorveren.ToInterop
  End Function

  Public Sub RibbonGoHome()
    ' myRibbon is assigned only in CreateRibbonExtensibilityObject, so this relies on Office
    ' having requested the ribbon first.
    myRibbon.GoHome()
  End Sub

  Private Sub InitializeDorveren()
    ' The engine is stored globally before its add-in and Excel references are set. Cache cleanup
    ' is queued on the default thread pool scheduler so file deletions don't hold up Excel. Any
    ' failure shows a critical message box instead of propagating into the host.
    Try
      My.Globals.Dorveren = Dorveren.Application.Instance
      My.Globals.Dorveren.AddinInstance = Me
      My.Globals.Dorveren.ExcelInstance = Me.Application
      Task.Factory.StartNew(AddressOf CleanCache, Threading.CancellationToken.None, TaskCreationOptions.None, TaskScheduler.[Default])

    Catch ex As Exception
      MsgBox("Critical Error in Initializer:" & vbLf & ex.Message, MsgBoxStyle.Critical, My.Application.Info.ProductName)
    End Try
  End Sub

  ''' <summary>
  ''' removes all older builds placed in the Fusion cache by Office
  ''' </summary>
  Private Sub CleanCache()
    Try
      ' Recursively removes a per-user application data folder with a fixed name; a failure here
      ' is ignored and does not stop the cache scan below.
      Dim newloc As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Example Software Ltd")
      If Directory.Exists(newloc) Then
        Directory.Delete(newloc, True)
      End If
    Catch ex As Exception

    End Try


    Try
      ' Cleanup continues only when the folder two levels above the running assembly equals the
      ' registry cache location, compared case-insensitively; e.g. an assembly in C:\Cache\a\b
      ' gives C:\Cache.
      Dim cLoc As DirectoryInfo = GetCacheLocation() ' get cache location from registry
      Dim workDirectory As DirectoryInfo = GetCacheDirectory()

      If workDirectory.FullName.Equals(cLoc.FullName, StringComparison.OrdinalIgnoreCase) Then
        ' The versions to keep are the running engine assembly's version and the version the
        ' engine references for the assembly group whose name starts with the fixed prefix.
        Dim velrerenVersion As Version = Assembly.GetAssembly(GetType(Dorveren.Application)).GetName.Version
        Dim apVersion As Version = (From asnm In Assembly.GetAssembly(GetType(Dorveren.Application)).GetReferencedAssemblies() Where asnm.Name.StartsWith("Actipro")).First.Version

        ' now the olderCopies is a collection of all older assembly copies BUT the most current revision of the same build
        Dim olderCopies = workDirectory.EnumerateFiles("*.dll", SearchOption.AllDirectories).Where(Function(f As FileInfo)
                                                                                                      Return (f.Name.StartsWith("Dorveren") AndAlso GetFileVersion(f) <> velrerenVersion) OrElse (f.Name.StartsWith("Actipro") AndAlso GetFileVersion(f) <> apVersion)
                                                                                                    End Function).OrderBy(Function(e) e.Name).ThenByDescending(Function(f) f.CreationTime).ToArray
        If olderCopies.Length > 0 Then
          Dim log As New StringBuilder(1024)
          ' Deletion works on three levels: each folder holding an old copy, then the parents of
          ' those folders once they have no subfolders left, then any top-level cache folder that
          ' holds no files. Each delete is tried on its own, so one locked folder doesn't stop the
          ' rest, and only successful deletes are logged.
          Dim folderlist = olderCopies.Select(Function(oc) oc.Directory.FullName).Distinct(StringComparer.OrdinalIgnoreCase).Select(Function(n) New DirectoryInfo(n)).ToArray
          Dim toplist = olderCopies.Select(Function(oc) oc.Directory.Parent.FullName).Distinct(StringComparer.OrdinalIgnoreCase).Select(Function(n) New DirectoryInfo(n)).ToArray
          For Each dir As DirectoryInfo In folderlist
            Try
              dir.Delete(True)
              log.AppendLine("  \" & RelativePath(workDirectory, dir))
            Catch ex As Exception

            End Try
          Next
          For Each dir In toplist
            ' Exists guards against a parent that is already gone, for example one that was also
            ' in folderlist.
            If dir.Exists AndAlso dir.EnumerateDirectories.Count = 0 Then
              Try
                dir.Delete(True)
                log.AppendLine("  \" & RelativePath(workDirectory, dir))
              Catch ex As Exception

              End Try
            End If
          Next
          For Each dir In workDirectory.GetDirectories
            ' Files are counted recursively, so a tree that contains only empty subfolders is
            ' removed too.
            If dir.EnumerateFiles("*.*", SearchOption.AllDirectories).Count = 0 Then
              Try
                dir.Delete(True)
                log.AppendLine("  \" & RelativePath(workDirectory, dir))
              Catch ex As Exception

              End Try
            End If
          Next
          If log.Length > 0 Then
            ' Format placeholders: {0} is the newline, {1}{2} the label and running build version,
            ' and {3}{4} the message and the current time. The header goes before the listed
            ' folders, a "===" line closes the entry, and the whole entry is appended to a log
            ' file in the cache root.
            log.Insert(0, String.Format("{1}{2}{0}{3}{4}.{0}", vbNewLine, "Dorveren Build: ", velrerenVersion, "Found and removed copies of older builds in fusion cache on ", Now.ToString))
            log.AppendLine("===")
            File.AppendAllText(Path.Combine(workDirectory.FullName, "DorverenCleanup.log"), log.ToString)
          End If
        End If
      End If

    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' get user folder for fusion cache
  ''' </summary>
  Private Function GetCacheLocation() As DirectoryInfo
    ' Reads the per-user DownloadCacheLocation value from the Fusion registry key; CleanCache
    ' compares the resulting folder with the working directory.
    Using vr As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Fusion")
      Dim loc As String = vr.GetValue("DownloadCacheLocation", "")
      GetCacheLocation = New DirectoryInfo(loc)
      vr.Close()
    End Using
  End Function

  ''' <summary>
  ''' returns the relative path of fldr to root (root has no trailing "\")
  ''' </summary>
  Private Function RelativePath(root As DirectoryInfo, fldr As DirectoryInfo) As String
    ' Both paths are normalized, then the root length plus one character for the separator is cut
    ' off. For example, root C:\Cache and folder C:\Cache\a\b give "a\b", and the caller adds a
    ' leading "  \".
    Return Path.GetFullPath(fldr.FullName).Substring(Path.GetFullPath(root.FullName).Length + 1)
  End Function

  ''' <summary>
  ''' find the cache folder of the current Dorveren build
  ''' </summary>
  Private Function GetCacheDirectory() As DirectoryInfo
    ' Starts from the folder of the executing assembly and goes up two parents; that is the level
    ' CleanCache compares with the registry location and scans.
    GetCacheDirectory = New DirectoryInfo(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location))
    Return GetCacheDirectory.Parent.Parent
  End Function

  ''' <summary>
  ''' returns the file version of a file (assumes dll or exe)
  ''' </summary>
  Private Function GetFileVersion(f As FileInfo) As Version
    ' Uses the product version parts rather than the file version parts, so cached dlls are
    ' compared with assembly versions on their product number.
    Dim fileversion As FileVersionInfo = FileVersionInfo.GetVersionInfo(f.FullName)
    Return New Version(fileversion.ProductMajorPart,
                       fileversion.ProductMinorPart,
                       fileversion.ProductBuildPart,
                       fileversion.ProductPrivatePart)
  End Function

  ''' <summary>
  ''' These are set in Initialize and InitializeControls and stay Nothing until then; OnShutdown
  ''' disposes the two collections.
  ''' </summary>
  Friend WithEvents CustomTaskPanes As Microsoft.Office.Tools.CustomTaskPaneCollection
  Friend WithEvents VstoSmartTags As Microsoft.Office.Tools.SmartTagCollection
  Friend WithEvents Application As Microsoft.Office.Interop.Excel.Application

  <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Public Sub New(ByVal factory As Microsoft.Office.Tools.Excel.ApplicationFactory, ByVal serviceProvider As System.IServiceProvider)
    ' Globals.Factory must be set here because InitializeControls uses it to create the task pane
    ' and smart tag collections.
    MyBase.New(factory, serviceProvider, "AddIn", "ThisAddIn")
    Globals.Factory = factory
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Protected Overrides Sub Initialize()
    MyBase.Initialize()
    ' Excel is bound and Globals.ThisAddIn is set before the collections exist. InitializeControls
    ' must run before BeginInitialization or EndInitialization touch CustomTaskPanes and
    ' VstoSmartTags.
    Me.Application = Me.GetHostItem(Of Microsoft.Office.Interop.Excel.Application)(GetType(Microsoft.Office.Interop.Excel.Application), "Application")
    Globals.ThisAddIn = Me
    System.Windows.Forms.Application.EnableVisualStyles()
    InitializeCachedData()
    InitializeControls()
    InitializeComponents()
    InitializeData()
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Protected Overrides Sub FinishInitialization()
    ' OnStartup raises the Startup event, which runs ThisAddIn_Startup and so the first engine
    ' initialization.
    Me.OnStartup()
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Protected Overrides Sub InitializeDataBindings()
    ' Data binding is bracketed by BeginInit/EndInit on the add-in and both collections;
    ' EndInitialization closes them in the reverse order.
    Me.BeginInitialization()
    Me.BindToData()
    Me.EndInitialization()
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Private Sub InitializeCachedData()
    ' Cached data is filled only when a DataHost exists and its cache is already initialized.
    If (Not (Me.DataHost) Is Nothing) AndAlso Me.DataHost.IsCacheInitialized Then
      Me.DataHost.FillCachedData(Me)
    End If
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Private Sub InitializeData()
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Private Sub BindToData()
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
  Private Sub StartCaching(ByVal MemberName As String)
    ' These caching helpers forward to DataHost with this add-in as the owning object, naming
    ' members by string.
    Me.DataHost.StartCaching(Me, MemberName)
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
  Private Sub StopCaching(ByVal MemberName As String)
    Me.DataHost.StopCaching(Me, MemberName)
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
  Private Function IsCached(ByVal MemberName As String) As Boolean
    Return Me.DataHost.IsCached(Me, MemberName)
  End Function

  <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Private Sub BeginInitialization()
    Me.BeginInit()
    Me.CustomTaskPanes.BeginInit()
    Me.VstoSmartTags.BeginInit()
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Private Sub EndInitialization()
    Me.VstoSmartTags.EndInit()
    Me.CustomTaskPanes.EndInit()
    Me.EndInit()
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Private Sub InitializeControls()
    ' Both collections are created by the factory with this add-in as their owner.
    Me.CustomTaskPanes = Globals.Factory.CreateCustomTaskPaneCollection(Nothing, Nothing, "CustomTaskPanes", "CustomTaskPanes", Me)
    Me.VstoSmartTags = Globals.Factory.CreateSmartTagCollection(Nothing, Nothing, "VstoSmartTags", "VstoSmartTags", Me)
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Private Sub InitializeComponents()
  End Sub

  <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
  Private Function NeedsFill(ByVal MemberName As String) As Boolean
    Return Me.DataHost.NeedsFill(Me, MemberName)
  End Function

  <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
  Protected Overrides Sub OnShutdown()
    ' The engine is disposed first through BeginShutdown, then the smart tags, then the task
    ' panes, and the base class shutdown runs last.
    Me.BeginShutdown()
    Me.VstoSmartTags.Dispose()
    Me.CustomTaskPanes.Dispose()
    MyBase.OnShutdown()
  End Sub

End Class
