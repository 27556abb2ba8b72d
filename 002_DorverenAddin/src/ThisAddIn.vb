' Wires Office startup and shutdown to the shared Dorveren.Application singleton. The singleton is
' initialised lazily the first time Office requests the COM automation object. The class also
' hands out one ribbon instance and one custom task pane. At startup a background task prunes
' other builds from the deployment cache: when this assembly lives inside the registry-configured
' download cache, it deletes the folders of DLLs whose file version differs from the running build
' or its referenced library, then empty parent and root folders, and appends a log.
Imports System.IO
Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Microsoft.Office
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools.Excel
Imports Microsoft.Win32

Partial Public NotInheritable Class ThisAddIn

    ''' <summary>
    ''' Passes the add-in and Excel to the singleton. _initialized is set in Finally, so a failure
    ''' is reported once and not retried by later automation requests.
    ''' </summary>
    Private Sub ApplicationInitialize()
        Try
            TrackAndTrace.Start()
            With Dorveren.Application.Instance
                .AddinInstance = Me
                .ExcelInstance = Me.Application
            End With
        Catch ex As Exception
            MsgBox("Critical Error in Initializer:" & vbLf & ex.Message, MsgBoxStyle.Critical, My.Application.Info.ProductName)
        Finally
            _initialized = True
        End Try
    End Sub

    ''' <summary>
    ''' Releases in reverse order of ApplicationInitialize, then forces a collection so finalizers
    ''' of released wrappers run.
    ''' </summary>
    Private Sub ApplicationDispose()
        Dorveren.Application.Instance.Dispose()
        TrackAndTrace.Close()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    Private Sub Me_Startup() Handles Me.Startup
        ' Runs the cleanup on a thread-pool task so Excel startup isn't blocked. CleanCache
        ' catches its own exceptions.
        Dim cleanupTask = New Task(Sub() CleanCache())
        cleanupTask.Start()
    End Sub

    Private Sub Me_Shutdown(sender As Object, e As EventArgs) Handles Me.Shutdown
        ' Drops the runtime wrapper around Excel so the process is not kept alive by this add-in.
        If System.Runtime.InteropServices.Marshal.IsComObject(Me.Application) Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(Me.Application)
            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(Me.Application)
        End If
        Me.Application = Nothing
    End Sub


    Private _ribbon As VelrerenRibbon
    ''' <summary>
    ''' Returns the same instance on repeated calls; RibbonGoHome and RibbonInvalidate reach the
    ''' ribbon through _ribbon.
    ''' </summary>
    Protected Overrides Function CreateRibbonExtensibilityObject() As IRibbonExtensibility
        If _ribbon Is Nothing Then
            _ribbon = New VelrerenRibbon()
        End If
        Return _ribbon
    End Function

    Private _initialized As Boolean
    ''' <summary>
    ''' Office calls this to get the object other code reaches through the COM add-in.
    ''' Initialisation runs here before the singleton's interop object is returned.
    ''' </summary>
    Protected Overrides Function RequestComAddInAutomationService() As Object
        If Me._initialized = False Then ApplicationInitialize()
        Dim app = Dorveren.Application.InteropInstance
        app.TrackAndTrace("AddIn", "RequestComAddin<<")
        Return app
    End Function

    Public ReadOnly Property TaskPaneBase As Microsoft.Office.Tools.CustomTaskPane
        Get
            ' Creates a placeholder pane with an empty UserControl on first access, so index 0 is
            ' then always available.
            If CustomTaskPanes.Count = 0 Then
                Me.CustomTaskPanes.Add(New UserControl, My.Application.Info.ProductName)
            End If
            Return CustomTaskPanes.Item(0)
        End Get
    End Property

    Public Sub RibbonGoHome()
        Me._ribbon.GoHome()

    End Sub
    Public Sub RibbonInvalidate()
        Me._ribbon._ribbon.Invalidate()
    End Sub

    '''<summary>Try to delete other local versions of the assembly.</summary>
    Private Sub CleanCache()
        ' Each phase has its own Try, so failing to remove the old AppData folder doesn't stop the
        ' cache pruning below.
        Try
            'legacy code below 1.9.97.23
            Dim locTemp = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Fabrikam Software AG")
            If Directory.Exists(locTemp) Then
                Directory.Delete(locTemp, True)
            End If
        Catch ex As Exception

        End Try

        Try
            Dim ccache = GetCacheLocation()
            Dim cache = GetCacheDirectory()
            ' Pruning happens only when the running assembly sits in the configured cache. A build
            ' run from another folder has a different grandparent, so nothing is deleted.
            If cache.FullName.Equals(ccache.FullName, StringComparison.InvariantCultureIgnoreCase) Then
                Dim asm = Assembly.GetAssembly(GetType(Dorveren.Application))
                Dim syn_version = asm.GetName().Version
                ' The expected library version comes from this assembly's reference metadata, so
                ' any copy on disk with another file version counts as stale.
                Dim act_version = asm.GetReferencedAssemblies().Where(Function(e) e.Name.StartsWith("Actipro", StringComparison.InvariantCultureIgnoreCase)).First.Version
                Dim synq As IEnumerable(Of FileInfo)
                Dim synarr As FileInfo()

                'query Dorveren*.dll and Actipro*.dll for different versions. Then put the matching files in synarr, so their parent directories can be deleted.
                synq = cache.EnumerateFiles("*.dll", SearchOption.AllDirectories).Where(Function(e) (e.Name.StartsWith("Dorveren", StringComparison.InvariantCultureIgnoreCase) AndAlso GetFileVersion(e) <> syn_version) OrElse (e.Name.StartsWith("Actipro", StringComparison.InvariantCultureIgnoreCase) AndAlso GetFileVersion(e) <> act_version)).OrderBy(Function(e) e.Name).ThenByDescending(Function(e) e.CreationTime)
                ' Materialised once because it is enumerated twice below.
                synarr = synq.ToArray
                Dim dircount = 0
                If synarr.Length > 0 Then
                    Dim log As New Text.StringBuilder(1024)
                    'add parent directory (version cache level) for each different file version detected into log
                    Dim dirs = synarr.Select(Function(e) e.Directory).GroupBy(Function(d) d.FullName, StringComparer.OrdinalIgnoreCase).Select(Function(g) g.First).ToArray
                    For Each d In dirs
                        Try
                            d.Delete(True)
                            log.AppendLine("  \" & RelativePath(cache, d))
                            dircount += 1
                        Catch ex As Exception
                        End Try
                    Next

                    'add parent directory (version group level) for each directory detected above into log
                    Dim updirs = synarr.Select(Function(e) e.Directory.Parent).GroupBy(Function(d) d.FullName, StringComparer.OrdinalIgnoreCase).Select(Function(g) g.First).ToArray
                    For Each d In updirs
                        If d.Exists Then 'could have been deleted previously by above loop
                            If d.EnumerateDirectories.Count = 0 Then 'only delete dirs without subdirs
                                Try
                                    d.Delete(True)
                                    log.AppendLine("  \" & RelativePath(cache, d))
                                    dircount += 1
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    Next

                    ' Finally removes any top-level cache folder holding no files at any depth.
                    For Each c In cache.GetDirectories()
                        If c.EnumerateFiles("*.*", SearchOption.AllDirectories).Count = 0 Then
                            Try
                                c.Delete(True) 'delete empty root level dirs
                                log.AppendLine("  \" & RelativePath(cache, c))
                                dircount += 1
                            Catch ex As Exception
                            End Try
                        End If
                    Next

                    ' The log is non-empty only if some deletion succeeded, because lines are
                    ' appended only after Delete returns.
                    If log.Length > 0 Then
                        Dorveren.Application.InteropInstance.TrackAndTrace("AddIn", $"CacheCleanup done. {dircount} folders removed.")
                        ' The header is prepended last, once the list is complete. The file sits
                        ' at the cache root and grows across runs.
                        log.Insert(0, $"Dorveren Build: {syn_version}{vbNewLine}Found and removed copies of other builds in ClickOnce cache on {Now.ToString}.{vbNewLine}")
                        log.AppendLine("===")
                        IO.File.AppendAllText(Path.Combine(cache.FullName, "DorverenCleanup.log"), log.ToString)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Function GetCacheDirectory() As DirectoryInfo
        ' For example, a DLL in C:\c\g\v yields C:\c.
        Return New IO.DirectoryInfo(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).Parent.Parent 'up 2 levels 2 ensure to include group subdir in correct relative path
    End Function
    Private Function GetCacheLocation() As DirectoryInfo
        Using key = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Fusion") ' HKEY_CURRENT_USER 
            ' Returns Nothing when the key is missing.
            Return If(key IsNot Nothing, New IO.DirectoryInfo(CStr(key.GetValue("DownloadCacheLocation", ""))), Nothing)
        End Using
    End Function
    Private Function RelativePath(root As DirectoryInfo, fldr As DirectoryInfo) As String
        ' Strips the root and its separator, so root C:\c and folder C:\c\g\v give g\v. The folder
        ' must lie under the root.
        Return Path.GetFullPath(fldr.FullName).Substring(Path.GetFullPath(root.FullName).Length + 1)
    End Function
    Private Function GetFileVersion(f As FileInfo) As Version
        ' Parses ProductVersion. A string that doesn't parse throws, which ends the whole cleanup
        ' through the outer Catch.
        Return New Version(FileVersionInfo.GetVersionInfo(f.FullName).ProductVersion)
    End Function

End Class
