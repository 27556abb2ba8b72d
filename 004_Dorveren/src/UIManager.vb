' Shows and hides the project UI in one of two hosts chosen by IsMDI(xl): a custom task pane run
' by CtpManager, or a standalone ProjectForm run by FrmManager. Show first runs Loader.Initialize
' once, guarded by IsInitialized, which it shares with InitForCOM. It then calls InitExcel to
' close protected view windows and untouched workbooks and to make sure a live project exists,
' creates the matching manager on first use, and shows it. ShowException turns any exception into
' a report that is written to a temp log and the clipboard, then either rethrown for interop
' callers or shown in an ErrorDialog. Disposal passes from UIManager to whichever managers exist.
Imports Microsoft.Office.Core
Imports ActiproSoftware
Imports ActiproSoftware.Windows
Imports ActiproSoftware.Windows.Controls.Ribbon
Imports Microsoft.Office.Tools
Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Input
Imports System.Diagnostics
Imports System.Drawing
Imports System.Windows.Interop
Imports System.Windows.Media
Imports Dorveren.NativeMethods
Imports Dorveren.Wpf
Imports System.Text

''' <summary>
''' Not COM-visible, so this class and its nested managers stay out of the assembly's COM type
''' information.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class UIManager
    Implements IDisposable

    ''' <summary>
    ''' Created on the first Show only when IsMDI(xl) is true; it stays Nothing otherwise.
    ''' </summary>
    Private ctpMgr As CtpManager
    ''' <summary>
    ''' Created by Show or InitForCOM on the non-MDI path; ShowException reads its frm to pick a
    ''' dialog owner.
    ''' </summary>
    Private frmMgr As FrmManager
    ''' <summary>
    ''' Set before the call to Loader.Initialize, so the loader runs at most once whichever of Show
    ''' or InitForCOM comes first, and a failing call is not retried.
    ''' </summary>
    Private IsInitialized As Boolean

    ''' <summary>
    ''' Cleared by OnBackStageHide and by the pane's VisibleChanged handler; while it is True, the
    ''' next hide of the pane only clears it and leaves the project open.
    ''' </summary>
    Property BackStageVisible As Boolean

    ''' <summary>
    ''' False until initialization has happened; after that it checks only the manager for the
    ''' current mode, so a manager of the other mode is ignored.
    ''' </summary>
    ReadOnly Property IsOpen As Boolean
        Get
            If Not IsInitialized Then Return False
            If IsMDI(xl) Then
                Return ctpMgr IsNot Nothing AndAlso Not ctpMgr.IsHidden
            Else
                Return frmMgr IsNot Nothing AndAlso Not frmMgr.IsHidden
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns at once when already open; any failure while initializing or showing is passed to
    ''' ShowException instead of escaping to the caller.
    ''' </summary>
    Sub Show()
        If IsOpen Then Return
        Try
            If Not IsInitialized Then
                IsInitialized = True
                Loader.Initialize(ThemeID)
            End If
            ' Runs on every Show, not just the first, so the workbook cleanup and window placement
            ' repeat each time the UI opens.
            InitExcel()
            If IsMDI(xl) Then
                If ctpMgr Is Nothing Then ctpMgr = New CtpManager(Me)
                ctpMgr.Show()
            Else
                If frmMgr Is Nothing Then frmMgr = New FrmManager(Me)
                frmMgr.Show()
            End If
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when IsOpen; exceptions thrown by either manager's Hide are discarded.
    ''' </summary>
    Sub Hide()
        If IsOpen Then
            Try
                If IsMDI(xl) Then
                    ctpMgr.Hide()
                Else
                    frmMgr.Hide()
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Both managers are tried in turn; the form gets focus only when it exists and is visible.
    ''' </summary>
    Sub Focus()
        If ctpMgr IsNot Nothing Then
            ctpMgr.Focus()
        End If
        If frmMgr IsNot Nothing AndAlso
        frmMgr.frm IsNot Nothing AndAlso frmMgr.frm.Visible Then
            frmMgr.frm.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Prepares state for COM callers without showing anything: the one-time theme setup, a project
    ''' if none is active, and on the SDI path a FrmManager whose form is not yet created.
    ''' </summary>
    Friend Sub InitForCOM()
        If Not IsInitialized Then
            IsInitialized = True
            Loader.Initialize(ThemeID)
        End If
        If sy.ActiveProject Is Nothing Then
            Project.Create()
        End If
        If IsSDI(xl) AndAlso frmMgr Is Nothing Then
            frmMgr = New FrmManager(Me)
        End If
    End Sub

    Private Sub InitExcel()
        ' Collected only in SDI mode with a visible application: workbooks that are saved and
        ' whose Name equals FullName, which holds for a workbook never written to a file because
        ' its FullName has no folder path.
        Dim saved As New List(Of Microsoft.Office.Interop.Excel.Workbook)
        If IsSDI(xl) AndAlso xl.Visible Then
            For Each obj As Microsoft.Office.Interop.Excel.Workbook In xl.Workbooks
                If obj.Saved AndAlso obj.Name = obj.FullName Then saved.Add(obj)
            Next
        End If
        ' Each protected view window is closed late-bound through CallByName.
        For Each obj In ProtectedViewWindows(xl)
            Call CallByName(obj, "Close", CallType.Method)
        Next
        ' ScreenUpdating is off while the collected workbooks close; Close(0) passes SaveChanges
        ' as False, so no save prompt appears.
        If saved.Count > 0 Then
            xl.ScreenUpdating = False
            For Each wb As Microsoft.Office.Interop.Excel.Workbook In saved
                wb.Close(0)
            Next
            saved.Clear()
            xl.ScreenUpdating = True
            ' Pumps messages from the closes before the window is placed.
            System.Windows.Forms.Application.DoEvents()
        End If
        If IsSDI(xl) Then SetWindowPlace(New IntPtr(xl.Hwnd), GetMonitorRect)
        ' A disposed project counts as missing here, so a new one is created.
        If sy.ActiveProject Is Nothing OrElse sy.ActiveProject.IsDisposed Then
            Project.Create()
        End If
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Reapplies the theme from ThemeID when the backstage closes and clears the flag.
    ''' </summary>
    Sub OnBackStageHide()
        ActiproSoftware.Windows.Themes.ThemeManager.CurrentTheme = ThemeID
        BackStageVisible = False
    End Sub

    Friend Shared Sub ShowException(e As Exception, Optional sTopic As String = Nothing)
        ' Every step below is best effort, so a failing clipboard or log write does not stop the
        ' report; error trapping is switched off only for the rethrow.
        On Error Resume Next

        Dim version = String.Concat(
                    "Windows (", If(Environment.Is64BitOperatingSystem, "64", "32"), "bit)" & vbTab, My.Computer.Info.OSVersion.ToString, vbNewLine,
                    "Excel (", If(Environment.Is64BitProcess, "64", "32"), "bit)" & vbTab & vbTab, ExcelProcessVersion, vbNewLine,
                    "Dorveren" & vbTab & vbTab & vbTab, My.Application.Info.Version.ToString
                )
        ' The latest build line is added only when sy.VersionIsUptodate is False.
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

        ' Data entries whose key text is empty or one character long are skipped; a key "A" is
        ' dropped, while a key "Cell" is written as Cell, a tab, and the value.
        If e.Data IsNot Nothing Then
            Dim de = e.Data.GetEnumerator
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
        Else
            sbText.AppendLine()
        End If

        ' Walks the inner chain counting from 0: an exception with two nested inners prints
        ' Inner:0 and Inner:1, and i ends at 2, which adds one blank line after the chain.
        Dim ee As Exception = e.InnerException, i As Int32 = 0
        Do While ee IsNot Nothing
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

        ' Splitting on line feed leaves a carriage return and leading spaces on each frame; Trim
        ' removes both before the frame goes into the dialog text.
        Dim code = e.StackTrace.Split(vbLf).Where(Function(line) line.Contains("Dorveren")).ToArray
        For i = 0 To code.Length - 1
            sbText.AppendLine(code(i).Trim)
        Next

        ' Pumps pending messages and clears any cursor override before the report is shown.
        System.Windows.Forms.Application.DoEvents()
        Mouse.OverrideCursor = Nothing
        ' Interop callers get a new exception carrying the dialog text; trapping is turned off
        ' first, or Resume Next would swallow the Throw.
        If Application.CalledFromInterop Then
            On Error GoTo 0
            Throw New Exception(sbText.ToString)
        Else
            ' The dialog is owned by the project form only in SDI mode when that form exists;
            ' otherwise owner is Nothing.
            Dim owner = If(IsSDI(xl) AndAlso sy.UIManager.frmMgr.frm IsNot Nothing, sy.UIManager.frmMgr.frm, CType(Nothing, ProjectForm))
            Dim dialog As New ErrorDialog(sbText.ToString, s, owner)
            dialog.ShowDialog()
            dialog = Nothing
            ' After the dialog closes, ScreenUpdating is set back on and the window at
            ' sy.ExcelHandle is re-enabled; under Resume Next, a Nothing owner only skips the
            ' Activate.
            On Error Resume Next
            xl.ScreenUpdating = True
            EnableWindow(sy.ExcelHandle, True)
            If owner.Visible Then owner.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Uses the file version of the current process's main module; if reading that fails, falls
    ''' back to xl.Version, or to "Not loaded" when xl is Nothing.
    ''' </summary>
    Friend Shared Function ExcelProcessVersion() As String
        Try
            Return System.Diagnostics.Process.GetCurrentProcess.MainModule.FileVersionInfo.FileVersion
        Catch ex As Exception
            If xl Is Nothing Then Return "Not loaded" Else Return xl.Version
        End Try
    End Function

    ''' <summary>
    ''' Appends to DorverenErrors.txt in the temp folder and writes a header first when the file is
    ''' new. Each entry ends with a timestamp and a separator line. All I/O errors are swallowed, so
    ''' logging cannot raise.
    ''' </summary>
    Private Shared Sub LogException(sError As String)
        Try
            Dim DirTemp As String = My.Computer.FileSystem.SpecialDirectories.Temp
            Dim sFile As String = IO.Path.Combine(DirTemp, "DorverenErrors.txt")
            If IO.Directory.Exists(DirTemp) = False Then Exit Sub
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

    ''' <summary>
    ''' Maps ThemeNumber(xl) to a theme name using the themes table in MDI mode, excelthemes for
    ''' version 15.0, or officethemes for 16.0; for example, 3 in MDI mode gives OfficeBlack. An
    ''' index out of range, any other version, or any other exception ends at "Generic".
    ''' </summary>
    Friend Function ThemeID() As String
        Try
            Dim theme = ThemeNumber(xl)
            Static themes = New String() {
                "OfficeSilver",
                "OfficeBlue",
                "OfficeSilver",
                "OfficeBlack"
            }
            Static excelthemes = New String() {
                "ExcelWhite",
                "ExcelLight",
                "ExcelDark"
            }
            Static officethemes = New String() {
                "ExcelLight",
                "",
                "",
                "ExcelDark",
                "",
                "ExcelWhite"
            }
            If IsMDI(xl) Then Return themes(theme)
            If xl.Version = "15.0" Then Return excelthemes(theme)
            If xl.Version = "16.0" Then Return officethemes(theme)
        Catch ex As Exception
        End Try
        Return "Generic"
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Disposes whichever managers exist, only on the managed path; disposedValue makes repeat
    ''' calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If frmMgr IsNot Nothing Then frmMgr.Dispose()
                If ctpMgr IsNot Nothing Then ctpMgr.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Hosts the WPF ProjectAdorner in the task pane from sy.AddinInstance.TaskPaneBase through an
    ''' ElementHost, and ties opening and closing the project to the pane's visibility through
    ''' VisibleChanged.
    ''' </summary>
    Private Class CtpManager
        Implements IDisposable

        Private mgr As UIManager
        ''' <summary>
        ''' A non-zero Handle marks monitoring as active; VisibleChanged uses it to ignore repeated
        ''' shows and to close the project only once on hide.
        ''' </summary>
        Private mon As New ExcelMonitor
        Private adr As ProjectAdorner
        Private ctl As ProjectControl
        Friend IsHidden As Boolean
        Private WithEvents ctp As CustomTaskPane

        Sub New(uiMgr As UIManager)
            mgr = uiMgr

            ctp = sy.AddinInstance.TaskPaneBase
            ' Position is set before the content is added; SetPosition always leaves the pane
            ' hidden.
            SetPosition()

            With ctp.Control
                .SuspendLayout()
                .Font = New System.Drawing.Font("Segoe UI", 9)
                ' The host fills the pane, so the WPF content resizes with it.
                Dim eh As New System.Windows.Forms.Integration.ElementHost With {.Dock = System.Windows.Forms.DockStyle.Fill}
                adr = New ProjectAdorner
                ctl = adr.ProjectControl
                eh.Child = CType(adr, System.Windows.UIElement)
                .Controls.Add(eh)
                .ResumeLayout(True)
            End With
        End Sub

        ''' <summary>
        ''' Returns early when already visible, so LoadProject runs once for each real show.
        ''' </summary>
        Sub Show()
            If ctp.Visible Then Return
            ctp.Visible = True
            ctl.LoadProject()
        End Sub

        Sub Hide()
            ctp.Visible = False
        End Sub

        ''' <summary>
        ''' Does nothing until the control is loaded. It searches this process's EXCEL2 child
        ''' windows for a MsoCommandBar window titled with the product name. It then activates the
        ''' main window and that bar, gives the bar focus, and finally focuses the WPF control.
        ''' </summary>
        Sub Focus()
            If ctl IsNot Nothing AndAlso ctl.IsLoaded Then
                Dim hwndExcel = New IntPtr(xl.Hwnd)
                Dim lst = GetChildWindows(hwndExcel, Process.GetCurrentProcess.Id, "EXCEL2")
                Dim prentwin As System.IntPtr
                For Each hwnd In lst
                    prentwin = FindWindowEx(hwnd, 0, "MsoCommandBar", My.Application.Info.ProductName)
                    If prentwin <> IntPtr.Zero Then
                        SetActiveWindow(hwndExcel)
                        SetActiveWindow(prentwin)
                        SetFocus(prentwin)
                        ctl.Focus()
                        Exit For
                    End If
                Next
            End If
        End Sub

        Private Sub VisibleChanged(sender As Object, e As EventArgs) Handles ctp.VisibleChanged
            Select Case ctp.Visible
                Case True
                    mgr.BackStageVisible = False
                    ' A non-zero handle means this is a repeat show, so the rest is skipped.
                    If mon.Handle <> IntPtr.Zero Then Exit Sub

                    IsHidden = False
                    If xl.DisplayClipboardWindow Then xl.DisplayClipboardWindow = False
                    If ActiproSoftware.Windows.Themes.ThemeManager.CurrentTheme <> mgr.ThemeID Then ActiproSoftware.Windows.Themes.ThemeManager.CurrentTheme = mgr.ThemeID

                    ' Assigning the handle to mon.Pointer starts monitoring; the hide branch
                    ' resets it to IntPtr.Zero.
                    mon.Pointer = sy.ExcelHandle

                Case False
                    If mgr.BackStageVisible Then
                        mgr.BackStageVisible = False
                        Return
                    End If

                    ' Closes the active project without clearing the UI, then arranges the windows
                    ' using My.Settings.ArrangeStyle.
                    If mon.Handle <> IntPtr.Zero Then
                        IsHidden = True
                        mon.Pointer = IntPtr.Zero
                        sy.ActiveProject.Close(clearUI:=False)
                        xl.Windows.Arrange(My.Settings.ArrangeStyle)
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Sizes are in device pixels scaled from 96 DPI: at 144 DPI the minimum width is
        ''' 350*144/96 = 525. Width is then capped at half the work area, and height runs from a
        ''' scaled 600 up to the work area height.
        ''' </summary>
        Private Sub SetPosition()
            With ctp
                Using gr As Graphics = ctp.Control.CreateGraphics
                    Dim dock = My.Settings.FormDockPosition
                    Dim workArea = My.Computer.Screen.WorkingArea
                    ' Horizontal docking is not allowed, so only left, right or floating positions
                    ' apply.
                    .DockPositionRestrict = MsoCTPDockPositionRestrict.msoCTPDockPositionRestrictNoHorizontal
                    .Width = Math.Max(350 * gr.DpiX / 96, My.Settings.FormSize.Width)
                    .DockPosition = MsoCTPDockPosition.msoCTPDockPositionFloating
                    .Width = Math.Min(workArea.Width \ 2, Math.Max(350 * gr.DpiX / 96, My.Settings.FormSize.Width))
                    .Height = Math.Min(workArea.Height, Math.Max(600 * gr.DpiY / 96, My.Settings.FormSize.Height))
                    If dock = MsoCTPDockPosition.msoCTPDockPositionFloating Then
                        Dim loc As New System.Drawing.Point
                        With My.Settings.FormLocation
                            loc.X = .X
                            loc.Y = .Y
                        End With
                        ' Clamps the saved location inside the work area: with a work area 1920
                        ' wide, a width of 800 and a saved X of 1500, X becomes Min(1500,
                        ' 1920-800) = 1120.
                        loc.X = Math.Min(Math.Max(loc.X, workArea.Left), workArea.Right - .Width)
                        loc.Y = Math.Min(Math.Max(loc.Y, workArea.Top), workArea.Bottom - .Height)
                        ' The pane is briefly made visible around MoveCTP and then hidden again,
                        ' as every branch leaves it hidden.
                        .Visible = True
                        NativeMethods.MoveCTP(ctp.Title, loc)
                        .Visible = False
                    Else
                        .DockPosition = dock
                        .Visible = False
                    End If
                End Using
            End With
        End Sub

        ''' <summary>
        ''' A floating pane stores its size and its command bar's Left and Top; a docked pane
        ''' updates only the stored width and keeps the stored height.
        ''' </summary>
        Private Sub SavePosition()
            With ctp
                My.Settings.FormDockPosition = .DockPosition
                If .DockPosition = MsoCTPDockPosition.msoCTPDockPositionFloating Then
                    Dim cb = xl.CommandBars(.Title)
                    My.Settings.FormSize = New System.Drawing.Size(.Width, .Height)
                    My.Settings.FormLocation = New System.Drawing.Point(cb.Left, cb.Top)
                Else
                    Dim w = My.Settings.FormSize
                    w.Width = .Width
                    My.Settings.FormSize = w
                End If
            End With
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' The position is saved while the pane still holds its current dock state,
                    ' before it is hidden, its WPF dispatcher is shut down, and the pane is
                    ' disposed.
                    SavePosition()

                    ctp.Visible = False
                    ctl.Dispatcher.InvokeShutdown()
                    ctp.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class

    ''' <summary>
    ''' Non-MDI host: the constructor creates a Docker and replaces sy.Overlay with an OverlayWindow
    ''' bound to this manager; the ProjectForm is created on the first Show and reused after that.
    ''' </summary>
    Friend Class FrmManager
        Implements IDisposable

        Friend mgr As UIManager
        Friend frm As ProjectForm
        Friend ctl As ProjectControl
        Friend docker As Docker

        Sub New(uim As UIManager)
            mgr = uim
            docker = New Docker(Me)
            sy.Overlay = New OverlayWindow(Me)
        End Sub

        ''' <summary>
        ''' A form never created counts as hidden, since IsOpen needs an existing visible form.
        ''' </summary>
        ReadOnly Property IsHidden As Boolean
            Get
                Return Not IsOpen
            End Get
        End Property

        ReadOnly Property IsOpen As Boolean
            Get
                Return frm IsNot Nothing AndAlso frm.Visible
            End Get
        End Property

        ''' <summary>
        ''' A visible form returns at once; otherwise the form is shown and LoadProject runs on each
        ''' show.
        ''' </summary>
        Sub Show()
            If frm Is Nothing Then
                frm = New ProjectForm(Me)
                ctl = frm._ProjectWrapper._ProjectControl
            ElseIf frm.Visible Then
                Exit Sub
            End If
            frm.Show()
            ctl.LoadProject()
        End Sub

        Sub Hide()
            If frm IsNot Nothing Then frm.Hide()
            ' Hides the overlay together with the form when it is showing.
            If sy.Overlay IsNot Nothing AndAlso sy.Overlay.IsVisible Then sy.Overlay.Hide()
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If frm IsNot Nothing Then
                        ' A visible form is hidden and messages are pumped before Dispose;
                        ' sy.Overlay is then hidden and set to Nothing.
                        If frm.Visible Then
                            frm.Hide()
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        frm.Dispose()
                    End If
                    If sy.Overlay IsNot Nothing Then
                        If sy.Overlay.IsVisible Then sy.Overlay.Hide()
                        sy.Overlay = Nothing
                    End If
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class

#End Region

End Class
