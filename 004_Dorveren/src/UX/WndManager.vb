' Hosts a WPF project window and an overlay window beside Excel and keeps their visibility, focus,
' stacking and size in step with Excel's windows. Init creates the helper form and both windows,
' and Show displays the form and then the project window. Showing the window queues OnShow, which
' installs a Win32 message hook and subscribes to window-state changes; hiding runs OnHide, which
' undoes this, saves position and settings and closes the active project. Arrange hands layout to
' Tiler and Zorder restacks workbook windows under the project window. The shared IsProcessing
' flag keeps event handlers from reacting to moves and state changes this class starts itself.
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Forms.Integration
Imports System.Windows.Interop
Imports Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel
Imports XLA = Microsoft.Office.Interop.Excel.Application


Namespace UX

    <ComVisible(False)>
    Friend Class WndManager : Implements IManager, IDisposable

        ''' <summary>
        ''' Helper form that is shown before the WPF window; DoFocus moves focus through its handle
        ''' on the way to Wnd.
        ''' </summary>
        Friend Frm As ModelessHelper
        Friend WithEvents Wnd As Wpf.ProjectWindow
        ''' <summary>
        ''' Assigned in OnShow and cleared in OnHide, so a non-Nothing value marks a shown window
        ''' whose teardown has not yet run; the setting handlers below only fire while it is
        ''' assigned.
        ''' </summary>
        Friend WithEvents MyS As My.MySettings

        Friend Ovl As Wpf.OverlayWindow

        ''' <summary>
        ''' Fetched once from Wnd.Handle in OnShow and reused; AddHook and DelHook dereference it,
        ''' so they must not run before the first OnShow.
        ''' </summary>
        Private hSource As HwndSource
        ''' <summary>
        ''' Non-Nothing only while the message hook is installed; Arrange() treats this as proof
        ''' that the window has finished showing.
        ''' </summary>
        Private hHook As HwndSourceHook
        Private _Tiler As New Tiler(Me)

        ''' <summary>
        ''' The Completed and Aborted handlers of both dispatcher operations clear IsProcessing, and
        ''' Shutdown aborts any that are still pending.
        ''' </summary>
        Private WithEvents WPFdo As Threading.DispatcherOperation
        Private WithEvents XLSdo As Threading.DispatcherOperation

        Private verb As Int32
        Private IsDisposed As Boolean

        Public ReadOnly Property Tiler As Tiler
            Get
                Return _Tiler
            End Get
        End Property

        Public ReadOnly Property TopElement As FrameworkElement Implements IManager.TopElement
            Get
                Return Wnd
            End Get
        End Property

        Public ReadOnly Property PrjControl As Wpf.ProjectControl Implements IManager.PrjControl
            Get
                Return Wnd.theProject
            End Get
        End Property

        Public ReadOnly Property IsOpen As Boolean Implements IManager.IsOpen
            Get
                ' Wnd?.IsVisible gives Nothing when Wnd is Nothing, and CBool turns that into
                ' False, so the property never throws.
                Return (Wnd IsNot Nothing AndAlso CBool(Wnd?.IsVisible))
            End Get
        End Property

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Must run before Show, which calls Frm and Wnd without a null check.
        ''' </summary>
        Public Sub Init() Implements IManager.Init
            Frm = New ModelessHelper
            Wnd = New Wpf.ProjectWindow
            Ovl = New Wpf.OverlayWindow

            verb = 0
            TT("UX.Wnd", $"Init<< frm:{Frm IsNot Nothing} wnd:{Wnd IsNot Nothing} ovl:{Ovl IsNot Nothing}")
        End Sub

        Public Sub Show() Implements IManager.Show
            ' If the window is already on screen, it is only refocused and nothing is shown again.
            If If(Wnd?.IsVisible, False) Then
                Focus()
                Return
            End If

            Try
                ' The helper form is shown first, and modeless keyboard interop is enabled before
                ' Wnd.Show so that the WPF window receives keystrokes while it runs inside a
                ' Windows Forms message loop.
                Call XlCloseEmptyAndProtected()
                Call Frm.Show()
                Call ElementHost.EnableModelessKeyboardInterop(Wnd)
                Call Wnd.Show()

                TT("UX.Wnd", "Show<<")

            Catch ex As Exception
                ' On failure the error is logged and reported, and the method returns without
                ' trying to focus.
                TT("UX.Wnd", $"Show.Exception:{ex.Message}")
                MsgBox("Critical Error in WndMgr.Show")
                Return
            End Try

            Focus()
        End Sub

        Public Sub Hide() Implements IManager.Hide
            If Wnd Is Nothing Then
            ElseIf Not Wnd.IsVisible Then
            Else
                ' Hiding raises IsVisibleChanged, which runs OnHide for the real teardown.
                Wnd.Hide()
            End If
        End Sub

        Public Sub Focus() Implements IManager.Focus
            Call DoFocus()
        End Sub

        Public Sub Arrange() Implements IManager.Arrange
            ' Arranges around the project window only after OnShow has installed the hook; before
            ' that, layout is computed around the handle from xl.
            If Wnd IsNot Nothing AndAlso Wnd.IsVisible AndAlso Wnd.IsLoaded AndAlso hHook IsNot Nothing Then
                Arrange(Wnd.Handle)
            Else
                Arrange(xl.Handle)
            End If
        End Sub

        Public Sub Shutdown() Implements IManager.Shutdown
            ' The hook is removed and pending dispatcher operations are aborted first, so no
            ' handler runs during teardown. Aborting also fires the Aborted handlers, which reset
            ' IsProcessing.
            DelHook()
            If XLSdo IsNot Nothing Then XLSdo.Abort()
            If WPFdo IsNot Nothing Then WPFdo.Abort()
            ' MyS is cleared before Wnd is hidden, so the OnHide raised by that hide returns at
            ' once and does not save settings or close the project.
            If MyS IsNot Nothing Then MyS = Nothing
            Tiler.Unload()
            _Tiler = Nothing
            If Wnd IsNot Nothing Then If Wnd.IsVisible Then Wnd.Hide()
            If Wnd IsNot Nothing Then Wnd.Close()
            If Wnd IsNot Nothing Then Wnd = Nothing
            If Ovl IsNot Nothing Then If Ovl.IsVisible Then Ovl.Hide()
            If Ovl IsNot Nothing Then Ovl.Close()
            If Ovl IsNot Nothing Then Ovl = Nothing
            If hSource IsNot Nothing Then If Not hSource.IsDisposed Then hSource.Dispose()
            If hSource IsNot Nothing Then hSource = Nothing
            If Frm IsNot Nothing Then Frm.Close()
            If Frm IsNot Nothing Then Frm.Dispose()
            If Frm IsNot Nothing Then Frm = Nothing
            ' The dispatcher is shut down last, after every window and the helper form are closed.
            app.Dispatcher.InvokeShutdown()
            If verb Then
            Else
            End If
            TT("UX.Wnd", $"Shutdown")
        End Sub


#Region "WndProc"

        ''' <summary>
        ''' Runs queued at SystemIdle priority after the window becomes visible, so Wnd.Handle
        ''' exists by the time the source is taken from it.
        ''' </summary>
        Private Sub OnShow()
            If verb Then
            Else
            End If
            If hSource Is Nothing Then hSource = HwndSource.FromHwnd(Wnd.Handle)
            MyS = My.Settings
            Wnd.IsEnabled = True
            Wnd.theProject.OnShow()
            ' Unsubscribed in OnHide with the same method on the same instance, so repeated show
            ' and hide cycles do not stack handlers.
            AddHandler sy.WindowStateChange, AddressOf OnExcelStateChange
            AddHook()
            Tiler.Shown = False
        End Sub

        Private Sub OnHide()
            ' Every later step still runs when an earlier one throws, so the window is still
            ' hidden and Excel is still re-arranged.
            On Error Resume Next
            ' Returns at once when the teardown has already run (MyS is cleared), so a repeated
            ' call does nothing.
            If MyS Is Nothing Then Return
            ' Disabling Wnd makes DoFocus return False until the next OnShow enables it again.
            Wnd.IsEnabled = False
            Monitor.IsEnabled = False
            Scroller.IsEnabled = False
            DelHook()
            RemoveHandler sy.WindowStateChange, AddressOf OnExcelStateChange
            ' Position and colors are written before MyS.Save so that they are persisted in the
            ' same save.
            SavePosition()
            sy.Colors.Save()
            MyS.Save()
            ' Cleared before Wnd.Hide below; that hide raises IsVisibleChanged again, and the
            ' guard at the top makes the nested OnHide do nothing.
            MyS = Nothing
            If Ovl.IsVisible Then Ovl.Hide()
            ' Pending project dispatcher work is drained before the active project is closed.
            Wnd.theProject.WaitForDispatcherOperations()
            sy.ActiveProject?.Close(False)
            Wnd.theProject.GoToFirstPage()
            If Wnd.Topmost Then Wnd.Topmost = False
            If Wnd.IsVisible Then Wnd.Hide()
            ' With the window gone, Excel's windows are laid out again around the handle from xl
            ' alone.
            Arrange(xl.Handle)
            Tiler.Shown = False
        End Sub

        ''' <summary>
        ''' Does nothing if the hook is already installed, so repeated OnShow calls add only one
        ''' hook.
        ''' </summary>
        Private Sub AddHook()
            If hHook Is Nothing Then
                hHook = AddressOf OnSourceHook
                hSource.AddHook(hHook)
            End If
        End Sub

        ''' <summary>
        ''' Safe to call repeatedly; Shutdown, OnHide and the hook's own exception path all call it.
        ''' </summary>
        Private Sub DelHook()
            If hHook IsNot Nothing Then
                hSource.RemoveHook(hHook)
                hHook = Nothing
            End If
        End Sub

        ''' <summary>
        ''' In floating mode the whole rectangle is saved; in any docked mode only the width is
        ''' saved.
        ''' </summary>
        Public Sub SavePosition()
            If Wnd Is Nothing Then Return
            With Wnd
                If Not .IsLoaded Then Return
                Select Case My.Settings.FormDockPosition
                    Case MsoCTPDockPosition.msoCTPDockPositionFloating
                        My.Settings.FormRect = .Rect
                    Case Else
                        My.Settings.FormWidth = CInt(.Width)
                End Select
            End With
        End Sub

#Region "Excel Hwnd Watching"

        Public Sub Arrange(hNear As IntPtr)
            If verb Then
            Else
            End If

            ' Layout is skipped while Excel is hidden or during shutdown.
            If Not xl.Visible OrElse IsShutdown Then Return

            Dim proj As Project = sy.ActiveProject
            ' Excel events, IsProcessing and animation are switched off around the layout so that
            ' the moves Tiler makes do not set off Wnd's location, size and visibility handlers.
            xl.EnableEvents = False
            IsProcessing = True
            XLAnimation_Disable()
            ' Topmost is dropped and the overlay hidden while windows move; Topmost comes back
            ' below only in floating mode.
            If Wnd.IsVisible Then Wnd.Topmost = False
            If Ovl.IsVisible Then Ovl.Hide()

            If verb Then
            Else
            End If
            ' The project's PreventArrange flag is held for the whole Tiler pass so that the
            ' project does not start an arrange of its own.
            If proj IsNot Nothing Then proj.PreventArrange = True
            Tiler.Arrange(hNear, proj, Wnd)
            If proj IsNot Nothing Then proj.PreventArrange = False
            If verb Then
            Else
            End If

            If Wnd.IsVisible AndAlso My.Settings.FormDockPosition = MsoCTPDockPosition.msoCTPDockPositionFloating Then Wnd.Topmost = True

            XLAnimation_Restore()
            IsProcessing = False
            xl.EnableEvents = True
        End Sub

        ''' <summary>
        ''' Enforce the overlay > wnd > frame(valid == excels visible or first one)
        ''' </summary>
        Public Sub Zorder()
            ' assert that we are visible on screen

            Dim wh As IntPtr = Wnd.Handle
            ' Nothing is restacked during an arrange, or when the project window has no handle or
            ' is not visible.
            If IsProcessing OrElse wh = Nothing OrElse Not IsWindowVisible(wh) Then Return

            Dim eo, pSrc, pTgt, pRep As IntPtr
            If Ovl.IsVisible Then eo = Ovl.Handle
            If sy.ActiveProject IsNot Nothing AndAlso Not sy.ActiveProject.IsDisposed Then
                With sy.ActiveProject
                    pSrc = .Files(SideID.src).WindowHandleApp
                    pTgt = .Files(SideID.tgt).WindowHandleApp
                    pRep = .ReportWorkbook.WindowHandleApp
                End With
            End If
            ' With no source or target workbook window, the handle from xl is stacked in their
            ' place.
            If pSrc = Nothing AndAlso pTgt = Nothing Then pSrc = xl.Handle()

            Dim IsTopMost As Boolean = Wnd.Topmost OrElse My.Settings.FormDockPosition = MsoCTPDockPosition.msoCTPDockPositionFloating
            ' Topmost is cleared for a moment so that the move to the top of the z-order below
            ' lands in the normal band, where the other windows can be placed under it.
            If IsTopMost Then Wnd.Topmost = False

            Call SetWindowPos(wh, New IntPtr, 0, 0, 0, 0, SWP.NOSIZE Or SWP.NOMOVE Or SWP.NOACTIVATE Or SWP.NOSENDCHANGING)

            ' Each handle is inserted directly below Wnd, so later entries push earlier ones down:
            ' the final order from the top is Wnd, overlay, source, target, report. Null, hidden
            ' and minimized windows are skipped.
            For Each hh In {pRep, pTgt, pSrc, eo}
                If hh = Nothing Then Continue For
                If Not IsWindowVisible(hh) Then Continue For
                If IsIconic(hh) Then Continue For

                SetWindowPos(hh, wh, 0, 0, 0, 0, SWP.NOSIZE Or SWP.NOMOVE Or SWP.NOACTIVATE Or SWP.NOSENDCHANGING)
            Next

            If IsTopMost Then Wnd.Topmost = True

            If MessageBoxHandle = Nothing Then Return
            ' An open message box is put in the same topmost or non-topmost band as Wnd.
            If IsTopMost Then SetTopMost(MessageBoxHandle) Else SetTopLess(MessageBoxHandle)

        End Sub

#End Region

        ''' <summary>
        ''' SettingChanging fires before the new value is stored, so MyS.FormDockPosition still
        ''' holds the old mode here.
        ''' </summary>
        Private Sub MyS_SettingChanging(sender As Object, e As configuration.SettingChangingEventArgs) Handles MyS.SettingChanging
            Select Case e.SettingName
                Case "FormDockPosition"
                    Select Case MyS.FormDockPosition
                        Case MsoCTPDockPosition.msoCTPDockPositionFloating
                            ' Leaving floating mode saves the floating rectangle; entering
                            ' floating mode saves the docked width, so each mode keeps its own
                            ' geometry for the next switch.
                            If e.NewValue <> MsoCTPDockPosition.msoCTPDockPositionFloating Then MyS.FormRect = Wnd.Rect
                        Case Else
                            If e.NewValue = MsoCTPDockPosition.msoCTPDockPositionFloating Then MyS.FormWidth = CInt(Wnd.Width)
                    End Select

                    Wnd.SetResizeBorders(e.NewValue)
            End Select
        End Sub

        ''' <summary>
        ''' PropertyChanged fires after the value is stored, so Arrange works with the new style or
        ''' dock position.
        ''' </summary>
        Private Sub MyS_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles MyS.PropertyChanged
            Select Case e.PropertyName
                Case "ArrangeStyle", "FormDockPosition"
                    Arrange()
            End Select
        End Sub

        Private Sub Wnd_Closing(sender As Object, e As CancelEventArgs) Handles Wnd.Closing
            ' Closing is refused with a beep while the active project is executing.
            If sy.ActiveProject IsNot Nothing AndAlso sy.ActiveProject.IsExecuting Then
                Beep()
                e.Cancel = True
                Return
            End If

            ' Closing a visible window becomes a hide, so the window object can be shown again. A
            ' hidden window, as in Shutdown, closes for real.
            If Wnd.IsVisible Then
                OnHide()
                e.Cancel = True
            End If
        End Sub

        Private Sub Wnd_Loaded(sender As Object, e As RoutedEventArgs) Handles Wnd.Loaded
            If verb Then
            Else
            End If

            ' On first load the form rectangle is computed around the handle from xl, and the
            ' window is placed there without being activated.
            Tiler.Compute(xl.Handle)
            SetWindowPlace(Wnd.Handle, Tiler.rcForm, SW.ShowNoActivate)
        End Sub

        Private Sub Wnd_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Wnd.IsVisibleChanged
            If verb Then
            Else
            End If

            ' Visibility changes made during an arrange are ignored.
            If IsProcessing Then Return
            If Wnd.IsVisible Then
                ' Show handling is deferred to SystemIdle so that loading and handle creation
                ' finish first; hide handling runs at once.
                Wnd.Dispatcher.BeginInvoke(New Action(AddressOf OnShow), Threading.DispatcherPriority.SystemIdle)
            Else
                OnHide()
            End If
        End Sub

        Private Sub Wnd_LocationChanged(sender As Object, e As EventArgs) Handles Wnd.LocationChanged
            ' Only a user move of a normal floating window is recorded; moves made by Tiler,
            ' minimize and maximize leave FormRect unchanged.
            If IsProcessing OrElse Not Wnd.IsVisible OrElse Not Wnd.IsLoaded OrElse Wnd.WindowState <> WindowState.Normal OrElse My.Settings.FormDockPosition <> MsoCTPDockPosition.msoCTPDockPositionFloating Then Return
            My.Settings.FormRect = Wnd.Rect
        End Sub

        Private Sub Wnd_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Wnd.SizeChanged
            ' Docked width is not stored here; it is saved on WM.EXITSIZEMOVE once a user resize
            ' ends.
            If IsProcessing OrElse Not Wnd.IsVisible OrElse Not Wnd.IsLoaded OrElse Wnd.WindowState <> WindowState.Normal Then Return
            e.Handled = True
            Select Case My.Settings.FormDockPosition
                Case MsoCTPDockPosition.msoCTPDockPositionFloating
                    My.Settings.FormRect = Wnd.Rect
            End Select
        End Sub

        Private Sub Wnd_StateChanged(sender As Object, e As EventArgs) Handles Wnd.StateChanged
            Dim proj As Project = sy.ActiveProject
            If IsProcessing OrElse proj Is Nothing OrElse Not Wnd.IsVisible Then Return

            ' When the project has a source or target workbook, the minimize or restore is passed
            ' to its files on the dispatcher, and IsProcessing stays set until OnXLSdone clears
            ' it.
            If proj.Files(SideID.src).Workbook IsNot Nothing OrElse proj.Files(SideID.tgt).Workbook IsNot Nothing Then
                IsProcessing = True
                Try
                    XLSdo = Wnd.Dispatcher.BeginInvoke(
                            New Action(Sub() proj.Files.StateChange(Wnd.WindowState = WindowState.Minimized)), Threading.DispatcherPriority.Normal)
                Catch ex As Exception
                End Try
                Return
            End If

            ' Otherwise Excel is changed only when every visible Excel window already has the
            ' target state. For example, minimizing Wnd with one visible workbook still in
            ' xlNormal returns here and leaves Excel alone.
            Dim st As Excel.XlWindowState = If(Wnd.WindowState = WindowState.Minimized, Excel.XlWindowState.xlMinimized, Excel.XlWindowState.xlNormal)
            For Each w As Excel.Window In xl.Windows
                If Not w.Visible Then Continue For
                If w.WindowState = st Then Continue For
                Return
            Next

            ' Excel's main window is minimized or restored without activation and the screen
            ' refreshed.
            ShowWindow(xl.Handle, If(Wnd.WindowState = WindowState.Minimized, SW.ShowMinNoActive, SW.ShowNoActivate))
            xl.ScreenUpdate()
        End Sub

#End Region


#Region "WPF Responces"

        Private Sub OnExcelStateChange(IsMinimized As Boolean)
            ' A state change that arrives while another is being processed is dropped; otherwise
            ' it is queued at ContextIdle and OnWPFdone releases the flag.
            If IsProcessing Then
            Else
                IsProcessing = True
                WPFdo = Wnd.Dispatcher.BeginInvoke(
                        New Action(Sub() ExcelStateChangeDelegate(IsMinimized)), Threading.DispatcherPriority.ContextIdle)
            End If

        End Sub

        ''' <summary>
        ''' Only Normal and Minimized are mirrored from Excel; a maximized project window is left as
        ''' it is.
        ''' </summary>
        Private Sub ExcelStateChangeDelegate(IsMinimized As Boolean)
            Try
                If IsMinimized AndAlso Wnd.WindowState = WindowState.Normal Then
                    Wnd.WindowState = WindowState.Minimized
                ElseIf Not IsMinimized AndAlso Wnd.WindowState = WindowState.Minimized Then
                    Wnd.WindowState = WindowState.Normal
                End If
            Catch ex As Exception
            End Try
        End Sub

        Private Sub OnXLSdone(sender As Object, e As EventArgs) Handles XLSdo.Completed, XLSdo.Aborted
            IsProcessing = False
            XLSdo = Nothing
        End Sub

        Private Sub OnWPFdone(sender As Object, e As EventArgs) Handles WPFdo.Completed, WPFdo.Aborted
            IsProcessing = False
            WPFdo = Nothing
        End Sub

        Private Function OnSourceHook(hwnd As IntPtr, msg As Int32, wParam As IntPtr, lParam As IntPtr, ByRef handled As Boolean) As IntPtr
            Try
                Select Case msg
                    ' When the application is deactivated (wParam 0), Topmost is dropped so that
                    ' the window does not float over other programs, and an open message box is
                    ' lowered with it.
                    Case WM.ACTIVATEAPP '28 0x1C
                        Select Case wParam.ToInt32
                            Case 0
                                If Wnd.Topmost Then
                                    Wnd.Topmost = False
                                    If MessageBoxHandle <> Nothing Then SetTopLess(MessageBoxHandle)
                                End If

                                If verb > 1 Then

                                End If

                            Case 1
                                ' On activation with a zero lParam and a window that is not
                                ' minimized, Zorder restacks the workbook windows beneath it.
                                If lParam = Nothing AndAlso Not IsIconic(Wnd.Handle) Then
                                    Zorder()

                                    If verb > 0 Then

                                    End If

                                ElseIf verb > 1 Then

                                End If
                        End Select

                    ' Returning 4 (MA_NOACTIVATEANDEAT) swallows the click without activating the
                    ' window while a message box is open or DoReady fails.
                    Case WM.MOUSEACTIVATE '33 0x21
                        If IsProcessing Then
                            Return Nothing
                        ElseIf MessageBoxHandle <> Nothing OrElse Not DoReady(xl) Then
                            Beep()
                            handled = True
                            Return New IntPtr(4)
                        End If


                    Case WM.ACTIVATE '6 0x0006
                        If IsProcessing Then Return Nothing
                        Select Case wParam.ToInt32
                            ' For wParam 1 or 2 (active or click-active), focus goes to an open
                            ' message box; otherwise DoFocus runs, with a synthetic click for
                            ' click activation, and if that fails focus goes back to the window in
                            ' lParam.
                            Case 1, 2
                                If Not IsIconic(Wnd.Handle) Then
                                    If MessageBoxHandle <> Nothing Then
                                        Beep()
                                        SetFocus(MessageBoxHandle)
                                        handled = True
                                    ElseIf Not DoFocus(wParam = New IntPtr(2)) Then
                                        Beep()
                                        SetFocus(lParam)
                                        handled = True
                                    End If
                                End If
                        End Select

                    Case WM.ENTERSIZEMOVE '0x0231 561
                        If verb Then
                        Else
                        End If
                        ' A user drag or resize sets IsProcessing so that the location and size
                        ' handlers stay idle until the loop ends.
                        IsProcessing = True

                    Case WM.EXITSIZEMOVE '0x0232 562
                        If verb Then
                        Else
                        End If
                        IsProcessing = False
                        ' In docked mode the final width is saved and Excel's windows are
                        ' re-arranged around the project window.
                        If My.Settings.FormDockPosition <> MsoCTPDockPosition.msoCTPDockPositionFloating Then
                            My.Settings.FormWidth = CInt(Wnd.Width)
                            Arrange(Wnd.Handle)
                        End If

                End Select

            Catch ex As Exception
                ' Any exception removes the hook, which stays off until the next OnShow installs
                ' it again.
                DelHook()
            End Try
        End Function

        Public Function DoFocus(Optional click As Boolean = False) As Boolean
            ' Called from Focus & WM.ACTIVATE.
            ' tricky situation: when Ovl is active WND is not focused until excel window gets a click.

            If Frm Is Nothing OrElse Not Frm.Visible OrElse Wnd Is Nothing OrElse Not Wnd.IsVisible OrElse Not Wnd.IsEnabled Then Return False
            Try
                ' Floating mode is the only mode in which Wnd should be topmost.
                Dim IsTopmost As Boolean = My.Settings.FormDockPosition = MsoCTPDockPosition.msoCTPDockPositionFloating

                Dim hDOF As IntPtr = GetFocus()
                ' If Wnd or the helper form already has focus, Topmost is synced and focus ends on
                ' Wnd without checking DoReady.
                If hDOF.Equals(Wnd.Handle) Then
                    If Wnd.Topmost <> IsTopmost Then Wnd.Topmost = IsTopmost
                    Return True

                ElseIf hDOF.Equals(Frm.Handle) Then
                    If Wnd.Topmost <> IsTopmost Then Wnd.Topmost = IsTopmost

                    SetFocus(Wnd.Handle)
                    Return True

                ElseIf Not DoReady(xl) Then
                    Return False
                End If

                ' Focus passes through the helper form first and then to Wnd.
                Call SetFocus(Frm.Handle)
                Call SetFocus(Wnd.Handle)

                If click Then
                    ' Pending messages are pumped, then a left button down and up is sent at the
                    ' current cursor position with no movement, which gives Excel the click that
                    ' lets Wnd take focus.
                    Forms.Application.DoEvents()
                    Call mouse_event(MouseEventFlags.MOUSEEVENTF_LEFTDOWN, 0, 0, 0, Nothing)
                    Call mouse_event(MouseEventFlags.MOUSEEVENTF_LEFTUP, 0, 0, 0, Nothing)
                End If

                Return True

            Catch ex As Exception
                TT("UX.Wnd", $"Focus ex:{ex.Message}")
                Return False
            End Try

        End Function

#End Region

        ''' <summary>
        ''' Shutdown runs only on the first explicit dispose; IsDisposed is set even when called
        ''' without disposing.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not IsDisposed Then
                If disposing Then
                    Call Shutdown()
                    ' dispose managed state (managed objects).
                End If
            End If
            IsDisposed = True

        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Call Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Namespace
