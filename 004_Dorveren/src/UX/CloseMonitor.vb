' Watches Excel for a workbook closing while the monitor is enabled. If the closing workbook is
' the active project's source or target and the project does not allow closing, the user must
' confirm. Cancelling stops the close. Confirming creates a new project and starts a 250 ms timer
' that polls until Excel is ready, then arranges windows and raises the pane again if it was
' lowered for the dialog.
Imports System.Windows

Namespace UX
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class CloseMonitor
    ' ======================================================================
    Private WithEvents xls As Microsoft.Office.Interop.Excel.Application
    Private tmr As Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Enabled means the WithEvents field holds the application, so setting it attaches
    ''' WorkbookBeforeClose and clearing it detaches it. Repeated sets with the same value change
    ''' nothing.
    ''' </summary>
    Public Property IsEnabled As Boolean
        Get
            Return Not IsNothing(xls)
        End Get
        Set(ByVal value As Boolean)
            If value AndAlso IsNothing(xls) Then
                xls = My.Globals.xl
            ElseIf Not (value OrElse IsNothing(xls)) Then
                xls = Nothing
            End If
        End Set
    End Property
    Private ReadOnly Property Prj As Project
        Get
            Return My.Globals.sy.ActiveProject
        End Get
    End Property
    Private Sub WorkbookBeforeClose(ByVal Wb As Microsoft.Office.Interop.Excel.Workbook, ByRef Cancel As Boolean) Handles xls.WorkbookBeforeClose
        Dim fTopmost As Boolean
        ' Closes pass through untouched when there is no live project or it permits closing.
        If IsNothing(Prj) OrElse Prj.IsDisposed OrElse Prj.AllowClose Then
            TT("CloseMonitor", "WkbBefore:ESCAPE") : Return
        ElseIf Wb Is Prj.Files.Source.Workbook OrElse Wb Is Prj.Files.Target.Workbook Then
            TT("CloseMonitor", "WkbBefore:RUN")
            HideOverlay(SideID.none)
            ' Only a floating pane in SDI Excel is lowered from topmost while the message box is
            ' up. fTopmost records whether to raise it again.
            If IsSDI(My.Globals.xl) AndAlso My.Settings.FormDockPosition = Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionFloating Then
                fTopmost = Dorveren.Wnd.Topmost
                Dorveren.Wnd.Topmost = False
            End If
            If Dorveren.Msg(My.Resources.Dialog_WorkbookClose, Owner.Project, MessageBoxImage.Exclamation, MessageBoxButton.OKCancel, MessageBoxResult.Cancel, "Dorveren 11") = MessageBoxResult.Cancel Then
                Cancel = True
                If fTopmost Then Dorveren.Wnd.Topmost = True
                ' On cancel the pane is raised at once, because no timer will run to do it.
                Focus() : Return
            Else
                Project.Create()
                ' The topmost flag travels into the timer, so it is raised only after Excel is
                ' ready and windows are arranged.
                StartTimer(fTopmost)
            End If
        Else
            TT("CloseMonitor", "WkbBefore:IGNORE")
        End If
    End Sub
    Public Sub StartTimer(fTop As Boolean)
        ' Runs on the dispatcher of the pane's top element at Background priority. The lambda
        ' captures fTop for every tick, and each call replaces tmr.
        tmr = New Windows.Threading.DispatcherTimer(New TimeSpan(0, 0, 0, 0, 250), Windows.Threading.DispatcherPriority.Background, New EventHandler(Sub() OnTick(fTop)), Dorveren.mgr.TopElement.Dispatcher)
        tmr.Start()
    End Sub
    Public Sub OnTick(fTop As Boolean)
        ' Timer state before the tick is captured here and traced together with the state after
        ' it.
        Dim s As String = String.Format("tmr:{0} ena:{1}", tmr IsNot Nothing, tmr?.IsEnabled)
        Try
            ' Disabling the monitor stops polling without arranging windows or raising the pane.
            If IsNothing(xls) Then
                tmr.Stop()
                tmr = Nothing
            ElseIf xls.IsReady = True Then
                tmr.Stop()
                tmr = Nothing
                ArrangeWindows()
                If fTop Then Dorveren.Wnd.Topmost = True
            End If
        Catch ex As Exception
            ' A busy Excel is asked again on the next poll. A failed rearrangement is not
            ' repeated, but a lowered pane is raised again.
            TT("CloseMonitor", $"OnTick error {ex.Message}")
            If tmr Is Nothing AndAlso fTop Then Dorveren.Wnd.Topmost = True
        End Try
        TT("CloseMonitor", $"OnTick {s}|{String.Format("tmr:{0} ena:{1}", tmr IsNot Nothing, tmr?.IsEnabled)}")
    End Sub

End Class
End Namespace
