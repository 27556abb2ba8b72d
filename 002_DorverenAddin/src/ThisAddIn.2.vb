' Ties the add-in's lifetime to Excel and keeps the ClickOnce download cache free of files from
' other builds. Initialization starts tracing and hands this add-in and the Excel object to the
' shared Dorveren application singleton, either directly or lazily when Office requests the
' automation object; disposal undoes this in reverse. Startup runs a background task that deletes
' cached folders holding other builds' DLLs and logs what it removed. The ribbon is created once
' and kept in _ribbon, which the ribbon helper methods use later.
Imports Microsoft.Win32
Imports System.IO, System.Linq.Enumerable
Imports System.Version

Partial Public NotInheritable Class ThisAddIn

#Region "Application Events"

  ''' <summary>
  ''' _initialized is set in Finally, so a failed start is reported once in a message box and is not
  ''' retried by RequestComAddInAutomationService.
  ''' </summary>
  Private Sub ApplicationInitialize()
    Try
      Dorveren.TrackAndTrace.Start()

      With Dorveren.Application.Instance
        .AddinInstance = Me
        .ExcelInstance = Application
      End With

    Catch e As Exception
      MsgBox("Critical Error in Initializer:" & vbLf & e.Message, MsgBoxStyle.Critical, My.Application.Info.ProductName)
    Finally
      _initialized = True
    End Try

  End Sub

  ''' <summary>
  ''' Tears down in the reverse order of ApplicationInitialize: the singleton first, then tracing,
  ''' then a forced collection so pending finalizers run before unload.
  ''' </summary>
  Private Sub ApplicationDispose()
    Dim stw = System.Diagnostics.Stopwatch.StartNew
    Dorveren.Application.Instance.Dispose()
    Dorveren.TrackAndTrace.Close()

    stw.Stop()
    GC.Collect()
    GC.WaitForPendingFinalizers()
  End Sub

#End Region

#Region "ApplicationEvents - Excel"

  Private Sub Me_Startup() Handles Me.Startup
    ' Runs the cache cleanup on a task so disk enumeration does not delay Excel startup.
    Dim cleanup As New Task(AddressOf CleanCache)
    cleanup.Start()
  End Sub

  Private Sub Me_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown
    ' NOTE: Occurs when the application is closing.
    Dim stw = System.Diagnostics.Stopwatch.StartNew
    ' The field is cleared afterwards so no later code in the add-in uses the released COM object.
    System.Runtime.InteropServices.Marshal.ReleaseComObject(Application)
    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(Application)
    Application = Nothing
    stw.Stop()
  End Sub

#End Region

#Region "CreateRibbon"

  ''' <summary>
  ''' Creates the ribbon once and returns the same instance on later calls, so RibbonGoHome and
  ''' RibbonInvalidate act on the ribbon Office received.
  ''' </summary>
  Protected Overrides Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
    If _ribbon Is Nothing Then _ribbon = New VelrerenRibbon
    Return _ribbon
  End Function

#End Region

#Region "Request Addin Interop"

  ''' <summary>
  ''' Initializes on the first request if needed, then logs the request and returns the shared
  ''' interop object.
  ''' </summary>
  Protected Overrides Function RequestComAddInAutomationService() As Object
    '### System callback lol
    If Not _initialized Then ApplicationInitialize()

    Dim interop As Dorveren.Interop.Application = Dorveren.Application.InteropInstance
    interop.TrackAndTrace("ThisAddin", "RequestComAddin<<")
    Return interop
  End Function

#End Region

#Region "Base Methods"
  Public ReadOnly Property TaskPaneBase() As Microsoft.Office.Tools.CustomTaskPane
    Get
      ' On first access it adds a pane hosting an empty UserControl, so index 0 always exists.
      If CustomTaskPanes.Count = 0 Then Call CustomTaskPanes.Add(New System.Windows.Forms.UserControl, My.Application.Info.ProductName)
      Return CustomTaskPanes(0)
    End Get

  End Property
  Public Sub RibbonGoHome()
    _ribbon.GoHome()

  End Sub
  Public Sub RibbonInvalidate()
    _ribbon._ribbon.Invalidate()
  End Sub
#End Region

#Region "Cache Cleanup"
  ''' <summary>
  ''' Two independent Try blocks: the first removes a fixed folder under roaming AppData, and the
  ''' second prunes the cache. Every exception is swallowed because this runs unattended.
  ''' </summary>
  Private Sub CleanCache()
    Try
      Dim f = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SybeNo GmbH")
      If System.IO.Directory.Exists(f) Then System.IO.Directory.Delete(f, True)
    Catch ex As Exception
    End Try

    Try
      Dim cacheLocation = GetCacheLocation()
      Dim cacheDirectory As DirectoryInfo = GetCacheDirectory()

      ' Pruning happens only when the folder two levels above this assembly equals the registered
      ' download cache location, that is, only when the add-in runs from the cache.
      If cacheDirectory.FullName.Equals(cacheLocation.FullName, StringComparison.InvariantCultureIgnoreCase) Then
        Dim asm = Reflection.Assembly.GetAssembly(GetType(Dorveren.Application))
        Dim expectedVelrerenVer = asm.GetName.Version
        ' The expected version for the second file family comes from the first referenced assembly
        ' whose name has that prefix.
        Dim expectedActiproVer = asm.GetReferencedAssemblies.Where(Function(e) e.Name.StartsWith("Actipro")).First.Version
        asm = Nothing

        Dim obsoletes = cacheDirectory.EnumerateFiles("*.dll", System.IO.SearchOption.AllDirectories).
                  Where(Function(e) (e.Name.StartsWith("Dorveren") AndAlso GetFileVersion(e) <> expectedVelrerenVer) OrElse (e.Name.StartsWith("Actipro") AndAlso GetFileVersion(e) <> expectedActiproVer)). _
                  OrderBy(Function(e) e.Name).ThenByDescending(Function(e) e.CreationTime).ToArray

        If obsoletes.Length > 0 Then
          Dim collects As New System.Text.StringBuilder(1024)
          ' Deletion works on whole folders: each folder holding an obsolete DLL, then its parent
          ' once it has no subfolders, then any top-level cache folder left with no files.
          Dim folders = obsoletes.Select(Function(e) e.Directory.FullName).Distinct(StringComparer.OrdinalIgnoreCase).Select(Function(n) New DirectoryInfo(n)).ToArray
          Dim upfolders = obsoletes.Select(Function(e) e.Directory.Parent.FullName).Distinct(StringComparer.OrdinalIgnoreCase).Select(Function(n) New DirectoryInfo(n)).ToArray

          For Each fi In folders
            Try
              fi.Delete(True)
              collects.AppendLine("  \" & RelativePath(cacheDirectory, fi))
            Catch ex As Exception
            End Try
          Next

          For Each fi In upfolders
            If fi.Exists AndAlso fi.EnumerateDirectories.Count = 0 Then
              Try
                fi.Delete(True)
                collects.AppendLine("  \" & RelativePath(cacheDirectory, fi))
              Catch ex As Exception
              End Try
            End If
          Next

          For Each fi In cacheDirectory.GetDirectories
            If fi.EnumerateFiles("*.*", IO.SearchOption.AllDirectories).Count = 0 Then
              Try
                fi.Delete(True)
                collects.AppendLine("  \" & RelativePath(cacheDirectory, fi))
              Catch ex As Exception
              End Try
            End If
          Next

          If collects.Length > 0 Then
            ' The header is "Dorveren Build: <version>", a newline, then the removal sentence with
            ' the current time. The log is appended inside the cache folder, so entries accumulate
            ' across runs.
            collects.Insert(0, String.Format("{1}{2}{0}{3}{4}.{0}", vbNewLine, "Dorveren Build: ", expectedVelrerenVer, "Found and removed copies of other builds in ClickOnce cache on ", Now.ToString))
            collects.AppendLine("===")
            System.IO.File.AppendAllText(System.IO.Path.Combine(cacheDirectory.FullName, "DorverenCleanup.log"), collects.ToString)
          End If
        End If
      End If
    Catch ex As Exception
    End Try
  End Sub

  Private Function GetCacheLocation() As DirectoryInfo
    Dim cacheLocation As DirectoryInfo
    Using registryKey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Fusion")
      cacheLocation = New DirectoryInfo(CType(registryKey.GetValue("DownloadCacheLocation", ""), String))
    End Using
    Return cacheLocation
  End Function
  Private Function RelativePath(ByVal root As DirectoryInfo, ByVal fldr As DirectoryInfo) As String
    ' Strips the root plus one separator: root C:\c and folder C:\c\a\b give "a\b".
    Return (Path.GetFullPath(fldr.FullName).Substring(Path.GetFullPath(root.FullName).Length + 1))
  End Function

  Private Function GetCacheDirectory() As DirectoryInfo
    ' With the assembly at ...\Cache\X\Y\addin.dll, this returns ...\Cache.
    Dim cacheDirectory As DirectoryInfo = New DirectoryInfo(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)).Parent.Parent
    Return cacheDirectory
  End Function
  Private Function GetFileVersion(ByVal f As FileInfo) As System.Version
    ' A product version that System.Version cannot parse throws here, which ends the whole cleanup
    ' in the caller's outer Try.
    Dim fvs = FileVersionInfo.GetVersionInfo(f.FullName).ProductVersion.ToString
    Dim fv As New System.Version(fvs)
    Return fv
  End Function
#End Region

End Class

<System.Diagnostics.DebuggerNonUserCode(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "16.0.0.0")> _
Friend NotInheritable Class ThisRibbonCollection
    Inherits Microsoft.Office.Tools.Ribbon.RibbonCollectionBase

    Friend Sub New(ByVal factory As Microsoft.Office.Tools.Ribbon.RibbonFactory)
        MyBase.New(factory)

    End Sub

End Class
