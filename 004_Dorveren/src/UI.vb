Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Input
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The running UI: creates the WPF application once, the scroll and close monitors and the
''' manager of the project pane, the custom task pane in MDI Excel (below 15) or the own window in
''' SDI Excel, and hands showing, hiding, focusing and arranging to it.
''' Members a compare reaches without the UI (IsOpen, HideOverlay, ArrangeWindows, Msg) touch no
''' WPF type until a manager exists, so they also run where WPF is missing (Mono).
''' </summary>
<ComVisible(False)>
Public Module UI

    ''' <summary>
    ''' Who owns a message box: Excel's window, the open licence window, or the project pane.
    ''' </summary>
    Friend Enum Owner
        Excel
        License
        Project
    End Enum

    ''' <summary>
    ''' Set by the add-in's backstage callbacks. A pane hidden behind the backstage view is not
    ''' closed.
    ''' </summary>
    Public IsBackStageVisible As Boolean

    ''' <summary>
    ''' Nothing until the first Show or InitForCOM.
    ''' </summary>
    Friend mgr As UX.IManager
    Friend Scroller As UX.ScrollMonitor
    Friend Monitor As UX.CloseMonitor
    ''' <summary>
    ''' Set while the UI moves windows itself, so the moves are not echoed back.
    ''' </summary>
    Friend IsProcessing As Boolean
    Friend IsShowingException As Boolean

    Private _IsShutdown As Boolean
    Private _MessageBoxHandle As IntPtr
    Private _WasTopmost As Boolean
    Private _AnimationDepth As Integer
    Private _Animations As Boolean

#Region "Showing"
    Public Sub Show()
        Try
            Initialize()
            XlCloseEmptyAndProtected()
            ' The pane creates or opens the project when it loads (ProjectControl.LoadProject).
            mgr.Show()
        Catch ex As Exception When IsWpfMissing(ex)
            TT("UI", $"Show:no UI:{ex.Message}")
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    Friend Sub Hide()
        If mgr IsNot Nothing Then mgr.Hide()
    End Sub

    Friend Sub Focus()
        If mgr IsNot Nothing Then mgr.Focus()
    End Sub

    Friend Sub ArrangeWindows()
        If mgr IsNot Nothing Then mgr.Arrange()
    End Sub

    Friend ReadOnly Property IsOpen As Boolean
        Get
            Return mgr IsNot Nothing AndAlso mgr.IsOpen
        End Get
    End Property

    ''' <summary>
    ''' For COM callers: the UI is loaded, without being shown, so that it catches ArrangeWindows,
    ''' and there is a project. Where WPF cannot load (Mono), COM callers go on without the UI.
    ''' </summary>
    Friend Sub InitForCOM()
        Try
            Initialize()
        Catch ex As Exception When IsWpfMissing(ex)
            TT("UI", $"InitForCOM:no UI:{ex.Message}")
        End Try
        If sy.ActiveProject Is Nothing Then Project.Create()
    End Sub

    ''' <summary>
    ''' True for the exceptions a method that uses WPF throws when WPF's assemblies cannot be
    ''' loaded (Mono): the assembly is not found, or a type in a signature cannot load.
    ''' </summary>
    Private Function IsWpfMissing(ex As Exception) As Boolean
        If TypeOf ex Is TypeLoadException Then Return True
        Dim fnf = TryCast(ex, IO.FileNotFoundException)
        Return fnf IsNot Nothing AndAlso If(fnf.FileName, "").StartsWith("Presentation", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Runs once: the WPF application comes first, as every WPF element needs its resources, and
    ''' the monitors before the manager, whose controls hook them.
    ''' </summary>
    Private Sub Initialize()
        If mgr IsNot Nothing Then Return
        If System.Windows.Application.Current Is Nothing Then
            ' The constructor makes it Application.Current.
            Dim wpfApp As New Wpf.Application
        End If
        Scroller = New UX.ScrollMonitor
        Monitor = New UX.CloseMonitor
        If xl.IsMDI Then
            ' The task pane is created by its first Show.
            mgr = New UX.CtpManager
        Else
            mgr = New UX.WndManager
            mgr.Init()
        End If
    End Sub

    ''' <summary>
    ''' From Application.Disconnect: the monitors stop and the manager is disposed, which ends the
    ''' WPF dispatcher.
    ''' </summary>
    Friend Sub ShutDown()
        _IsShutdown = True
        If Monitor IsNot Nothing Then Monitor.IsEnabled = False
        If Scroller IsNot Nothing Then Scroller.IsEnabled = False
        If mgr Is Nothing Then Return
        DirectCast(mgr, IDisposable).Dispose()
        mgr = Nothing
    End Sub

    Friend ReadOnly Property IsShutdown As Boolean
        Get
            Return _IsShutdown
        End Get
    End Property

    Friend ReadOnly Property app As Wpf.Application
        Get
            Return TryCast(System.Windows.Application.Current, Wpf.Application)
        End Get
    End Property

    ''' <summary>
    ''' The own project window in SDI Excel; Nothing in MDI Excel.
    ''' </summary>
    Friend ReadOnly Property Wnd As Wpf.ProjectWindow
        Get
            Return TryCast(mgr, UX.WndManager)?.Wnd
        End Get
    End Property
#End Region

#Region "Overlay and topmost"
    ''' <summary>
    ''' src or tgt hides the overlay only while it shows that side; none (-1) and both hide it
    ''' whichever side it shows. There is no overlay in MDI Excel.
    ''' </summary>
    Friend Sub HideOverlay(side As SideID)
        If mgr Is Nothing Then Return
        HideOverlayWindow(side)
    End Sub

    Private Sub HideOverlayWindow(side As SideID)
        Dim ovl As Wpf.OverlayWindow = TryCast(mgr, UX.WndManager)?.Ovl
        If ovl Is Nothing OrElse Not ovl.IsVisible Then Return
        If (side = SideID.src OrElse side = SideID.tgt) AndAlso ovl.Side <> side Then Return
        ovl.Hide()
    End Sub

    ''' <summary>
    ''' Drops the project window out of the topmost band while a dialog is shown; TopMostRestore
    ''' puts it back. Always paired.
    ''' </summary>
    Friend Sub TopMostKill()
        If Wnd Is Nothing Then Return
        _WasTopmost = Wnd.Topmost
        Wnd.Topmost = False
    End Sub

    Friend Sub TopMostRestore()
        If _WasTopmost AndAlso Wnd IsNot Nothing Then Wnd.Topmost = True
        _WasTopmost = False
    End Sub
#End Region

#Region "Messages"
    ''' <summary>
    ''' The open message box, or IntPtr.Zero. While it is open Excel counts as not ready and the
    ''' project window keeps the box in its band.
    ''' </summary>
    Friend ReadOnly Property MessageBoxHandle As IntPtr
        Get
            Return _MessageBoxHandle
        End Get
    End Property

    ''' <summary>
    ''' Shows a message box. icon, buttons and defaultResult take and the result gives the values
    ''' of WPF's MessageBoxImage, MessageBoxButton and MessageBoxResult; they are typed by value so
    ''' that the callers' methods also load where WPF is missing (Mono). There the text is traced
    ''' and defaultResult returned.
    ''' </summary>
    Friend Function Msg(text As String, ownedBy As Owner, icon As Integer, buttons As Integer, defaultResult As Integer, caption As String) As Integer
        Try
            Return ShowMessageBox(text, ownedBy, icon, buttons, defaultResult, caption)
        Catch ex As Exception When IsWpfMissing(ex)
            TT("UI", $"Msg:{caption}:{text}")
            Return defaultResult
        End Try
    End Function

    Private Function ShowMessageBox(text As String, ownedBy As Owner, icon As Integer, buttons As Integer, defaultResult As Integer, caption As String) As Integer
        Dim ownerWindow As System.Windows.Window = Nothing
        Select Case ownedBy
            Case UI.Owner.Project : If Wnd IsNot Nothing AndAlso Wnd.IsVisible Then ownerWindow = Wnd
            Case UI.Owner.License : ownerWindow = System.Windows.Application.Current?.Windows.OfType(Of Wpf.LicenseWindow).FirstOrDefault(Function(w) w.IsVisible)
        End Select
        ' Excel's window owns a box without owner window: WPF then takes the active window.
        ' The box's handle is looked up once its modal loop runs.
        Dim lookup = System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background,
                                New Action(Sub() _MessageBoxHandle = NativeMethods.FindTopWindow("#32770", caption)))
        Try
            If ownerWindow Is Nothing Then
                Return System.Windows.MessageBox.Show(text, caption, buttons, icon, defaultResult)
            Else
                Return System.Windows.MessageBox.Show(ownerWindow, text, caption, buttons, icon, defaultResult)
            End If
        Finally
            lookup.Abort()
            _MessageBoxHandle = IntPtr.Zero
        End Try
    End Function

    Friend Sub ShowException(e As Exception, Optional sTopic As String = Nothing)
        ' Error reporting must not throw while it formats an already failing state, so every
        ' failing step is skipped.
        On Error Resume Next
        If IsShowingException Then Return

        Dim version = String.Concat(
                    "Windows (", If(Environment.Is64BitOperatingSystem, "64", "32"), "bit)" & vbTab, My.Computer.Info.OSVersion.ToString, vbNewLine,
                    "Excel (", If(Environment.Is64BitProcess, "64", "32"), "bit)" & vbTab & vbTab, ExcelProcessVersion, vbNewLine,
                    "Dorveren" & vbTab & vbTab & vbTab, My.Application.Info.Version.ToString
                )
        If sy.VersionIsUptodate = False Then
            version = String.Concat(version, vbNewLine,
                    "Latest build" & vbTab & vbTab, sy.LatestVersion.ToString
                )
        End If

        Dim sbText = New StringBuilder
        Dim sbData = New StringBuilder

        If sTopic IsNot Nothing Then
            sbText.AppendLine("sTopic:")
            sbText.AppendLine(sTopic)
            sbText.AppendLine()
        End If
        sbText.Append("Error: " & vbTab)
        sbText.AppendLine(e.Message)

        If e.Data IsNot Nothing Then
            Dim de = e.Data.GetEnumerator
            Do While de.MoveNext
                Dim item = de.Current
                ' Data entries with keys of one character or fewer are left out of the report.
                If item.key.ToString.Length > 1 Then
                    sbData.AppendLine(String.Concat(item.Key.ToString, vbTab, item.Value.ToString))
                End If
            Loop
        End If
        If sbData.Length > 0 Then
            sbText.AppendLine("Data:")
            sbText.AppendLine(sbData.ToString)
            sbData.Clear()
        Else
            sbText.AppendLine()
        End If

        Dim ee As Exception = e.InnerException, i As Int32 = 0
        Do While ee IsNot Nothing
            ' Inner exceptions are numbered from 0, outermost first.
            sbText.AppendFormat("Inner:{0} " & vbTab, i)
            sbText.AppendLine(ee.Message)
            If ee.Data IsNot Nothing Then
                Dim de = ee.Data.GetEnumerator
                Do While de.MoveNext
                    Dim item = de.Current
                    If item.key.ToString.Length > 1 Then
                        sbData.AppendLine(String.Concat(item.Key.ToString, vbTab, item.Value.ToString))
                    End If
                Loop
            End If
            If sbData.Length > 0 Then
                sbText.AppendLine("Data:")
                sbText.AppendLine(sbData.ToString)
                sbData.Clear()
            End If
            ee = ee.InnerException
            i += 1
        Loop
        If i > 0 Then sbText.AppendLine()

        sbText.AppendLine(version)
        sbText.AppendLine()
        sbText.AppendLine("Trace:")
        ' The clipboard and the log get the full stack trace. The dialog text gets only the
        ' frames containing "Dorveren", appended after this point.
        Dim s = String.Concat(sbText.ToString, e.StackTrace, vbNewLine)

        System.Windows.Clipboard.Clear()
        System.Windows.Clipboard.SetText(s)
        LogException(s)

        ' Splitting on LF leaves a trailing CR on each frame, which Trim removes.
        Dim code = e.StackTrace.Split(vbLf).Where(Function(line) line.Contains("Dorveren")).ToArray
        For i = 0 To code.Length - 1
            sbText.AppendLine(code(i).Trim)
        Next

        System.Windows.Forms.Application.DoEvents()
        Mouse.OverrideCursor = Nothing
        ' COM callers get the report as an exception message instead of a modal dialog.
        If Application.CalledFromInterop Then
            On Error GoTo 0
            Throw New Exception(sbText.ToString)
        Else
            ' The owner is the project window when it is shown (SDI). Otherwise the dialog has
            ' no owner.
            Dim owner As System.Windows.Window = If(Wnd IsNot Nothing AndAlso Wnd.IsVisible, Wnd, Nothing)
            IsShowingException = True
            Dim dialog As New Wpf.ErrorDialog With {.BoxText = sbText.ToString, .LogText = s, .Owner = owner}
            dialog.ShowDialog()
            dialog = Nothing
            ' Screen updating is restored in case the error struck while it was off.
            xl.ScreenUpdating = True
            If owner IsNot Nothing AndAlso owner.IsVisible Then owner.Activate()
        End If
    End Sub

    Private Function ExcelProcessVersion() As String
        Try
            ' Reports the file version of the host process. If that cannot be read, Excel's
            ' own Version is used, or "Not loaded" without an Excel instance.
            Return System.Diagnostics.Process.GetCurrentProcess.MainModule.FileVersionInfo.FileVersion
        Catch ex As Exception
            If xl Is Nothing Then Return "Not loaded" Else Return xl.Version
        End Try
    End Function

    Private Sub LogException(sError As String)
        Try
            Dim DirTemp As String = My.Computer.FileSystem.SpecialDirectories.Temp
            Dim sFile As String = IO.Path.Combine(DirTemp, "DorverenErrors.txt")
            ' Logging is best effort. A missing temp folder or any I/O error drops the entry
            ' silently.
            If IO.Directory.Exists(DirTemp) = False Then Exit Sub
            ' The header is written only when the file is created. Every later call appends
            ' one entry with its own timestamp.
            If IO.File.Exists(sFile) = False Then
                Dim sw = IO.File.CreateText(sFile)
                sw.WriteLine("Dorveren Error Log")
                sw.WriteLine("Created:" & Now())
                sw.WriteLine("=====================")
                sw.Flush()
                sw.Close()
            End If
            Dim writer As IO.StreamWriter = IO.File.AppendText(sFile)
            writer.WriteLine(sError)
            writer.WriteLine()
            writer.WriteLine("Written:" & Now())
            writer.WriteLine("=====================")
            writer.Flush()
            writer.Close()
        Catch ex As Exception
        End Try

    End Sub
#End Region

#Region "Excel and screen"
    ''' <summary>
    ''' In visible SDI Excel, closes the workbooks never saved and unchanged (Name equals FullName),
    ''' and closes every Protected View window, before a project is shown.
    ''' </summary>
    Friend Sub XlCloseEmptyAndProtected()
        Dim saved As New List(Of Excel.Workbook)
        If xl.IsSDI AndAlso xl.Visible Then
            For Each obj As Excel.Workbook In xl.Workbooks
                If obj.Saved AndAlso obj.Name = obj.FullName Then saved.Add(obj)
            Next
        End If
        Dim protectedWindows = ProtectedVwWindows(xl)
        If saved.Count = 0 AndAlso protectedWindows.Count = 0 Then Return
        xl.ScreenUpdating = False
        ' Protected View windows are closed late-bound.
        For Each obj In protectedWindows
            Call CallByName(obj, "Close", CallType.Method)
        Next
        For Each wb As Excel.Workbook In saved
            ' Zero passes False for SaveChanges, so Excel closes these workbooks without
            ' prompting.
            wb.Close(0)
        Next
        xl.ScreenUpdating = True
        ' Lets Excel finish closing before the windows are placed.
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Excel's window animation is off from the first Disable to the matching last Restore, and
    ''' then back as it was.
    ''' </summary>
    Friend Sub XLAnimation_Disable()
        If _AnimationDepth = 0 Then
            _Animations = xl.EnableAnimations
            If _Animations Then xl.EnableAnimations = False
        End If
        _AnimationDepth += 1
    End Sub

    Friend Sub XLAnimation_Restore()
        If _AnimationDepth = 0 Then Return
        _AnimationDepth -= 1
        If _AnimationDepth = 0 AndAlso _Animations Then xl.EnableAnimations = True
    End Sub

    ''' <summary>
    ''' Pumps the pending window messages; render also lets WPF finish layout and rendering first.
    ''' caller is a trace tag.
    ''' </summary>
    Friend Sub DoEvents(render As Boolean, caller As String)
        If render Then System.Windows.Threading.Dispatcher.CurrentDispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Render, New Action(Sub() TT("UI", $"DoEvents:{caller}")))
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Pixels per device-independent unit: settings hold sizes at scale 1.
    ''' </summary>
    Friend ReadOnly Property DPIScale As Double
        Get
            Return Wpf.DpiHelper.SystemDPI / 96
        End Get
    End Property

    ''' <summary>
    ''' Excel's main window in pixels.
    ''' </summary>
    Friend ReadOnly Property ExcelRect As System.Windows.Rect
        Get
            Return NativeMethods.GetWindowRect(xl.Handle).CastAs
        End Get
    End Property

    ''' <summary>
    ''' Shrinks rc to fit area, then moves it inside.
    ''' </summary>
    Friend Sub FitToScreen(area As System.Windows.Rect, ByRef rc As System.Windows.Rect)
        If area.IsEmpty OrElse rc.IsEmpty Then Return
        rc.Width = Math.Min(rc.Width, area.Width)
        rc.Height = Math.Min(rc.Height, area.Height)
        rc.X = Math.Max(area.Left, Math.Min(rc.X, area.Right - rc.Width))
        rc.Y = Math.Max(area.Top, Math.Min(rc.Y, area.Bottom - rc.Height))
    End Sub
#End Region

End Module
