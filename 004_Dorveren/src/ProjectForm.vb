' Hosts the tool window as a form that follows the other application's windows and keeps their
' window states in step with its own. Showing the form prepares a project, loads the docker layout
' and subclasses the form's handle with Monitor. Hiding it saves the layout, closes the project
' and restores the other windows. Minimize and restore changes pass both ways through dispatcher
' operations, guarded by the shared _StateChanging flag. ExcelMonitor subclasses another window
' and intercepts its system close command.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Windows.Threading
Imports System.Reflection
Imports System.IO
Imports Dorveren.NativeMethods

Partial Class ProjectForm : Inherits System.Windows.Forms.Form
    Private mgr As UIManager.FrmManager
    Private mon As Monitor

    ''' <summary>
    ''' Last Normal-state size seen, so SizeChanged re-arranges the docker only when the size has
    ''' really changed.
    ''' </summary>
    Private _Size As Size
    ''' <summary>
    ''' Last window state seen by SizeChanged, so its sync logic runs once per state change and not
    ''' on every resize.
    ''' </summary>
    Private _State As FormWindowState = FormWindowState.Normal
    ''' <summary>
    ''' True while a state sync posted to the dispatcher is pending; SizeChanged, LocationChanged
    ''' and Excel_WindowStateChange do nothing while it is set.
    ''' </summary>
    Friend _StateChanging As Boolean
    Public Sub New(ByVal fm As UIManager.FrmManager)
        MyBase.New()
        InitializeComponent()
        Me.Text = My.Application.Info.ProductName
        Me.Icon = GetVelrerenIcon()

        mgr = fm
        mon = New Monitor(Me) 'listens for Excel go to front to also bring Velreren up front
        _ProjectWrapper.mForm = Me
        AddHandler My.Globals.sy.WindowStateChange, AddressOf Excel_WindowStateChange
    End Sub
    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim params As System.Windows.Forms.CreateParams = MyBase.CreateParams
            ' ORs one extra style bit into the base style, so the bit is present each time the
            ' handle is created or recreated.
            params.Style = params.Style Or &H20000
            Return params
        End Get
    End Property


    <DllImport("user32.dll")>
    Private Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
    End Function
    Private Shared Function GetVelrerenIcon() As Icon
        Dim bmp As Bitmap = CType(My.Globals.sy.GetNamedResourceObject("velreren11"), Bitmap)
        ' GetHicon creates a native icon handle that this code owns and must destroy.
        Dim hIcon As IntPtr = bmp.GetHicon
        Try
            Using tmp As Icon = Icon.FromHandle(hIcon)
                ' The clone is returned so the result does not depend on hIcon, which the Finally
                ' block destroys even if cloning throws.
                Return CType(tmp.Clone(), Icon)
            End Using
        Finally
            DestroyIcon(hIcon)
        End Try
    End Function
    Private Sub ProjectForm_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Disposed
        RemoveHandler My.Globals.sy.WindowStateChange, AddressOf Excel_WindowStateChange
        mon.ReleaseHandle()
        If Me.Visible Then Me.Hide()
        ' Shutting the wrapper's dispatcher down comes last, after the event handler and the
        ' subclassed handle have been released.
        _ProjectWrapper.Dispatcher.InvokeShutdown()
    End Sub
    Private Sub ProjectForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Me.Visible Then Me.Hide()
        ' A user close is turned into a hide, so the form survives and VisibleChanged saves the
        ' layout and closes the project; other close reasons still dispose the form.
        If e.CloseReason = CloseReason.UserClosing Then e.Cancel = True
        Return
    End Sub
    Private Sub ProjectForm_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.VisibleChanged

        Dim PCWrapper As Wpf.ProjectControl

        If Me.Visible Then
            ' A fresh project is created when none exists or the last one was disposed by an
            ' earlier hide.
            If My.Globals.sy.ActiveProject Is Nothing OrElse My.Globals.sy.ActiveProject.IsDisposed Then
                Project.Create()
            End If
            mgr.docker.Load(Me)
            ' Subclasses the form's own handle so Monitor receives WM_ACTIVATEAPP while the form
            ' is shown.
            mon.AssignHandle(Me.Handle)
            My.Globals.sy.AddinInstance.RibbonGoHome()


            'velreren backgound is always white. MS color gallery causes Me to change to gray/white.
            'resets Me to white
            My.Settings.FormDockPosition = My.Settings.FormDockPosition

            PCWrapper = _ProjectWrapper._ProjectControl
            ' A project with no pairs opens on the first page; with one or more pairs it opens on
            ' the results page.
            If PCWrapper.project.Pairs.Count = 0 Then
                PCWrapper.GoToFirstPage()
            Else
                PCWrapper.GotoResultsPage()
            End If
            PCWrapper = Nothing

        Else 'makeinvisible
            mgr.docker.Save()
            mon.ReleaseHandle()
            My.Globals.sy.Overlay.Hide()
            ' The window handle used for restoring comes from the source file, then the target
            ' file, then My.Globals.sy.ExcelHandle, and is read before p.Close disposes the files.
            Dim base As IntPtr = IntPtr.Zero
            Dim p As Project = My.Globals.sy.ActiveProject
            If p IsNot Nothing AndAlso Not p.IsDisposed Then
                With p.Files
                    If base = IntPtr.Zero Then
                        base = .Source.WindowHandleApp
                    End If
                    If base = IntPtr.Zero Then
                        base = .Target.WindowHandleApp
                    End If
                End With
                p.Close(False) 'clean up
            End If
            If base = IntPtr.Zero Then
                base = My.Globals.sy.ExcelHandle
            End If
            My.Globals.xl.ScreenUpdating = True
            ' Restores the docked windows relative to base; ptrSEQ is cleared afterwards so the
            ' next show starts with an empty sequence.
            mgr.docker.RestoreAll(base)
            mgr.docker.ptrSEQ.Clear()
        End If
        Return
    End Sub
    Private Sub ProjectForm_LocationChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LocationChanged
        If Me.Visible AndAlso Not _StateChanging Then
            ' Only a Normal floating window stores its bounds, so minimized or maximized bounds
            ' never overwrite the saved float rectangle.
            If Me.WindowState = FormWindowState.Normal Then
                With Me
                    Select Case My.Settings.FormDockPosition
                        Case Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionFloating
                            mgr.docker.rcFloat.Rectangle = .DesktopBounds

                    End Select
                End With
            End If
        End If

    End Sub
    Private Sub ProjectForm_SizeChanged(ByVal sender As System.Object, ByVal e As EventArgs) Handles Me.SizeChanged
        If Me.Visible AndAlso Not _StateChanging Then
            If _State <> Me.WindowState Then 'same as LocationChanged uses state
                _State = Me.WindowState
                Dim ap As Project = My.Globals.sy.ActiveProject
                ' With a workbook on either side, the new state is posted to the files at
                ' SystemIdle priority; doPW_Completed clears _StateChanging when it finishes or is
                ' aborted.
                If ap.Files(sideID.src).Workbook IsNot Nothing OrElse ap.Files(sideID.tgt).Workbook IsNot Nothing Then
                    'not coming from Excel only from ICommand
                    _StateChanging = True
                    Try
                        Me.doPW = Me._ProjectWrapper.Dispatcher.BeginInvoke(New dlg(Sub() ap.Files.StateChange(Me._State = FormWindowState.Minimized)), DispatcherPriority.SystemIdle)
                    Catch ex As Exception
                    End Try

                Else 'give no visibile windows on desktop should be closed
                    ' Counts visible windows not already in the target state. Example: the form is
                    ' minimized and three windows are visible, two already minimized, so Vis = 1
                    ' and the main window is minimized too.
                    Dim Vis As Integer = 0
                    Dim xls As Microsoft.Office.Interop.Excel.XlWindowState = If(Me._State = FormWindowState.Minimized, Microsoft.Office.Interop.Excel.XlWindowState.xlMinimized, Microsoft.Office.Interop.Excel.XlWindowState.xlNormal)
                    For Each w As Microsoft.Office.Interop.Excel.Window In My.Globals.xl.Windows
                        If w.Visible And w.WindowState <> xls Then Vis += 1
                    Next
                    If Vis <= 1 Then
                        If Me._State = FormWindowState.Minimized Then
                            ' The ShowMinNoActive and ShowNoActivate commands change the state
                            ' without taking activation away from the form.
                            NativeMethods.ShowWindow(CType(My.Globals.xl.Hwnd, IntPtr), NativeMethods.ShowWindowCommands.ShowMinNoActive)
                        Else
                            NativeMethods.ShowWindow(CType(My.Globals.xl.Hwnd, IntPtr), NativeMethods.ShowWindowCommands.ShowNoActivate)
                        End If
                        My.Globals.xl.ScreenUpdate()
                        System.Windows.Forms.Application.DoEvents()
                    End If
                End If
            End If
            ' Docked layouts are re-arranged after a real resize in Normal state; a floating form
            ' keeps its own size.
            If Me.WindowState = FormWindowState.Normal AndAlso Me._Size <> Me.Size Then 'same as LoctionChanged
                Me._Size = Me.Size
                If My.Settings.FormDockPosition <> Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionFloating Then
                    mgr.docker.Arrange(My.Settings.FormDockPosition, My.Settings.ArrangeStyle)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Both operations share _StateChanging, so a sync started from either side blocks new syncs
    ''' from both sides until it completes or aborts.
    ''' </summary>
    Private WithEvents doXL As System.Windows.Threading.DispatcherOperation
    Private WithEvents doPW As System.Windows.Threading.DispatcherOperation
    ''' <summary>
    ''' Handles Aborted as well as Completed, so the flag is cleared even when the dispatcher drops
    ''' the operation.
    ''' </summary>
    Private Sub doPW_Completed(sender As Object, e As EventArgs) Handles doPW.Completed, doPW.Aborted
        Me._StateChanging = False
        Me.doPW = Nothing
    End Sub
    Private Sub doXL_Completed(sender As Object, e As EventArgs) Handles doXL.Completed, doXL.Aborted
        Me._StateChanging = False
        Me.doXL = Nothing
    End Sub
    Private Sub Excel_WindowStateChange(IsMinimized As Boolean)
        ' While a sync is pending the event is ignored; the form state set by OnExcelStateDelegate
        ' then raises SizeChanged with the flag still set, so no change is posted back.
        If Not _StateChanging Then
            _StateChanging = True
            Me.doXL = Me._ProjectWrapper.Dispatcher.BeginInvoke(New dlg(Sub() Me.OnExcelStateDelegate(IsMinimized)), DispatcherPriority.SystemIdle)
        End If

    End Sub
    Private Sub OnExcelStateDelegate(IsMinimized As Boolean)
        Try
            ' Only Normal and Minimized are swapped; a maximized form is left as it is for either
            ' event value, and any exception is ignored.
            If IsMinimized AndAlso Me.WindowState = FormWindowState.Normal Then
                Me.WindowState = FormWindowState.Minimized

            ElseIf Not IsMinimized AndAlso Me.WindowState = FormWindowState.Minimized Then
                Me.WindowState = FormWindowState.Normal
            End If
        Catch ex As Exception
        Finally
        End Try
    End Sub

    Private Class Monitor : Inherits NativeWindow 'used for Excel go the front
        Private f As ProjectForm
        Public Sub New(ByVal pf As ProjectForm)
            f = pf
        End Sub
        Protected Overrides Sub OnHandleChange()
            MyBase.OnHandleChange()
        End Sub
        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            Select Case CType(m.Msg, NativeMethods.WindowMessages)
                ' wParam zero clears TopMost; only the exact value 1 re-orders the docker windows,
                ' and any other value does nothing. The message always reaches the base WndProc.
                Case NativeMethods.WindowMessages.WM_ACTIVATEAPP
                    Dim wParam As IntPtr = m.WParam 'zero for deactivate; non-zero for activate
                    'lParam is the ThreadId of the message sender
                    If wParam = IntPtr.Zero Then
                        f.TopMost = False
                    ElseIf wParam = New IntPtr(1) Then
                        f.mgr.docker.Zorder()
                    End If

            End Select
            MyBase.WndProc(m)
        End Sub


    End Class

   
End Class

Friend Class ExcelMonitor : Inherits NativeWindow 'used for Excel go the front

    Private Const SC_CLOSE As Integer = &HF060
    Private Const WM_SYSCOMMAND As Integer = &H112
    Private Const WM_CLOSE As Integer = &H10 'with SC_CLOSE=WM_SYSCOMMAND
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Getter returns Zero while no window is subclassed. Setting the current handle again does
    ''' nothing; setting Zero releases it.
    ''' </summary>
    Public Property Pointer As IntPtr
        Get
            Return Me.Handle
        End Get
        Set(value As IntPtr)
            If Not Me.Handle.Equals(value) Then
                If value.Equals(IntPtr.Zero) Then
                    Me.ReleaseHandle()
                Else
                    Me.AssignHandle(value)
                End If
            End If
        End Set
    End Property
    <Security.Permissions.PermissionSet(Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        Select Case m.Msg

            Case WM_SYSCOMMAND
                Select Case m.WParam.ToInt32
                    ' SC_CLOSE is always swallowed: Result is zero and the base WndProc is
                    ' skipped, so the window closes only through Quit when AllowClose is True. The
                    ' handle is released before Quit.
                    Case SC_CLOSE
                        If Me.AllowClose Then
                            ReleaseHandle()
                            My.Globals.xl.Quit()
                        End If
                        m.Result = IntPtr.Zero
                        Return
                End Select
        End Select
        MyBase.WndProc(m)
    End Sub
    Private Function AllowClose() As Boolean
        ' Any failing step is skipped and execution goes on, so the function still reaches Return
        ' True.
        On Error Resume Next
        Dim p As Project = My.Globals.sy.ActiveProject
        If p IsNot Nothing AndAlso Not p.IsDisposed Then
            Dim excelVisible As Boolean = My.Globals.xl.ShowWindowsInTaskbar
            Dim books(1) As Microsoft.Office.Interop.Excel.Workbook
            ' The question is asked only when a workbook is set on either side; answering No, the
            ' default button, cancels the close.
            If Not (p(sideID.src) Is Nothing AndAlso p(sideID.tgt) Is Nothing) Then
                If MsgBox(My.Resources.Dialog_ApplicationClose, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Dorveren 11") = MsgBoxResult.No Then
                    Return False
                Else
                    If excelVisible Then
                        books(0) = p(sideID.src)
                        books(1) = p(sideID.tgt)
                    End If
                End If
            End If
            ' The project is disposed before the remembered workbooks are closed.
            p.Dispose()
            p = Nothing
            If excelVisible Then
                ' When source and target are the same workbook, it is closed only once.
                If books(0) Is books(1) Then
                    If Not books(0) Is Nothing Then
                        books(0).Close()
                    End If
                Else
                    If Not books(1) Is Nothing Then
                        books(1).Close()
                    End If
                    If Not books(0) Is Nothing Then
                        books(0).Close()
                    End If
                End If
            End If
        End If

        Return True
    End Function

End Class
