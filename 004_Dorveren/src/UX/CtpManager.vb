' Hosts a WPF ProjectControl inside an Office custom task pane and manages the pane's lifetime,
' its saved dock or float position, and the tiling of Excel windows around the active project.
' Init wraps the control in an ElementHost on the pane. Show runs Init lazily, then LoadPosition,
' then makes the pane visible. The VisibleChanged handler uses IsClosed to tell a real open or
' close from a temporary hide, and LoadPosition sets IsPositioning so its own visibility toggles
' are ignored there. A small borderless off-screen tool-window form is also defined.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools
Imports System.Runtime.InteropServices
Imports System.Windows.Threading
Imports Dorveren.Wpf

Namespace UX

    ''' <summary>
    ''' Kept out of COM type exposure even though the add-in itself is COM-facing.
    ''' </summary>
    <ComVisible(False)>
    Friend Class CtpManager : Implements IDisposable, IManager
        Private WithEvents Ctp As CustomTaskPane
        Private WithEvents Ctl As ProjectControl
        Private WithEvents Rib As ActiproSoftware.Windows.Controls.Ribbon.Ribbon
        ''' <summary>
        ''' True means the next switch to visible is a fresh open that runs Ctl.OnShow. False means
        ''' the pane was only hidden temporarily.
        ''' </summary>
        Private IsClosed As Boolean
        ''' <summary>
        ''' Set only while LoadPosition runs, so Ctp_VisibleChanged ignores the visibility flips it
        ''' causes.
        ''' </summary>
        Private IsPositioning As Boolean

        Public ReadOnly Property TopElement As Windows.FrameworkElement Implements IManager.TopElement
            Get
                Return Ctl
            End Get
        End Property

        Public ReadOnly Property PrjControl As ProjectControl Implements IManager.PrjControl
            Get
                Return Ctl
            End Get
        End Property

        ''' <summary>
        ''' DirectCast throws if TaskPaneBase is not a CustomTaskPane. The layout is suspended while
        ''' the host is built, and ResumeLayout(True) then performs a single layout pass.
        ''' </summary>
        Public Sub Init() Implements IManager.Init

            ' Makes the first visible transition run the full open path in Ctp_VisibleChanged.
            IsClosed = True

            Ctp = DirectCast(sy.AddinInstance.TaskPaneBase, CustomTaskPane)
            With Ctp.Control
                .SuspendLayout()
                Ctl = New ProjectControl
                Rib = Ctl.theRibbon

                ' The AdornerDecorator gives the hosted WPF tree an adorner layer, because
                ' ElementHost supplies no window-level one.
                Dim d As New Windows.Documents.AdornerDecorator With {
                    .Child = Ctl
                }
                Dim h As New Windows.Forms.Integration.ElementHost With {
                    .Child = d,
                    .Dock = DockStyle.Fill,
                    .Margin = New Padding(0, 0, 0, 0)
                }
                .Controls.Add(h)

                ' AutoScroll shows scrollbars once the pane is smaller than 330 x 602 after
                ' scaling by UI.DPIScale.
                .AutoScrollMinSize = New Windows.Size(330, 602).Scaled(UI.DPIScale).CastAs

                .AutoScroll = True
                .ResumeLayout(True)

            End With
            TrackTraceHelper.TT("UX.CTP", String.Format("Init<< ctp:{0} ctl:{1}", Ctp IsNot Nothing, Ctl IsNot Nothing))

        End Sub

        ''' <summary>
        ''' Keeps the minimum scroll size in step with the ribbon: when minimized the height becomes
        ''' 514, otherwise 602, and the width stays 330, with the same scaling as Init.
        ''' </summary>
        Private Sub Rib_IsMinimizedChanged(sender As Object, e As ActiproSoftware.Windows.BooleanPropertyChangedRoutedEventArgs) Handles Rib.IsMinimizedChanged
            Ctp.Control.AutoScrollMinSize = New Windows.Size(330, If(e.NewValue, 514, 602)).Scaled(UI.DPIScale).CastAs
        End Sub

        Public ReadOnly Property IsOpen As Boolean Implements IManager.IsOpen

            Get
                Return Ctp IsNot Nothing AndAlso Ctp.Visible
            End Get
        End Property

        ''' <summary>
        ''' LoadPosition restores the visibility it found, so the pane is still hidden here. Setting
        ''' Visible afterwards raises VisibleChanged outside IsPositioning, and the open logic runs.
        ''' </summary>
        Public Sub Show() Implements IManager.Show
            If Ctp Is Nothing Then Init()
            LoadPosition()
            Ctp.Visible = True
        End Sub

        Public Sub Hide() Implements IManager.Hide
            If (Ctp IsNot Nothing) AndAlso Ctp.Visible Then
                Ctp.Visible = False
            End If
        End Sub

        Public Sub Focus() Implements IManager.Focus
            Try
                ' Activating the desktop window and then xl.Handle forces a real activation change
                ' before focus moves. The pane's command bar, looked up by title, gets focus
                ' first, then the WPF control. Any exception is swallowed.
                If Ctp.Visible AndAlso (Ctl IsNot Nothing) AndAlso Ctl.IsLoaded Then
                    NativeMethods.SetActiveWindow(NativeMethods.GetDesktopWindow())
                    NativeMethods.SetActiveWindow(xl.Handle)
                    If Not Ctl.IsEnabled Then Ctl.IsEnabled = True
                    xl.CommandBars(Ctp.Title).Controls.Item(1).SetFocus()
                    Ctl.Focus()
                End If
            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' On Error Resume Next lets each failing COM call fall through to the next statement, so
        ''' one bad window does not stop the arrangement. The screen-updating state is captured
        ''' first and restored at the end.
        ''' </summary>
        Public Sub Arrange() Implements IManager.Arrange
            Dim names() As String = {String.Empty, String.Empty}
            Dim wds As New List(Of Excel.Window)
            Dim prj As Project
            Dim su As Boolean

            On Error Resume Next
            prj = sy.ActiveProject
            su = xl.ScreenUpdating
            If su Then xl.ScreenUpdating = False

            If prj IsNot Nothing Then
                ' Records the captions of the project's two windows so they are left out of the
                ' generic window list below.
                For sd As SideID = SideID.src To SideID.tgt
                    names(sd) = If(prj.Window(sd) Is Nothing, String.Empty, prj.Window(sd).Caption)
                Next
            End If

            ' Collects visible windows that are neither project window nor in a window-protected
            ' workbook. Every visible window, project ones included, is taken out of the maximized
            ' state.
            For Each wd As Excel.Window In xl.VisibleWindows
                With wd
                    If .Caption <> names(0) AndAlso
                   .Caption <> names(1) AndAlso
                    Not .Workbook.ProtectWindows Then
                        wds.Add(wd)
                    End If
                    If .WindowState = Excel.XlWindowState.xlMaximized _
                    Then .WindowState = Excel.XlWindowState.xlNormal
                End With
            Next

            If wds.Count > 0 Then
                Dim i As Integer = 0
                ' Minimizes the collected windows in caption order and staggers them at offsets 0,
                ' 1, 2 and so on, then tiles from the first one.
                For Each wd As Excel.Window In From f In wds Order By f.Caption
                    With wd
                        .WindowState = Excel.XlWindowState.xlMinimized
                        .Top = i
                        .Left = i
                        i += 1
                    End With
                Next
                wds.First.Activate()
                xl.Windows.Arrange(Excel.XlArrangeStyle.xlArrangeStyleTiled)
                Dim h As Double = wds.First.Height
            End If

            If prj IsNot Nothing Then

                ' Activates tgt before src, so src ends up as the active window before the final
                ' arrange.
                For sd As SideID = SideID.tgt To SideID.src Step -1
                    Dim wnd As Excel.Window = prj.Window(sd)
                    If wnd IsNot Nothing Then
                        wnd.WindowState = Excel.XlWindowState.xlNormal
                        wnd.Activate()
                    End If
                Next

            End If

            If xl.ActiveWindow IsNot Nothing Then
                xl.Windows.Arrange(My.Settings.ArrangeStyle)
            End If

            If prj IsNot Nothing Then

                ' Xor is True only when exactly one project window exists. That window then gets
                ' only half of its arranged space.
                If (prj.Window(SideID.src) Is Nothing) Xor
                (prj.Window(SideID.tgt) Is Nothing) Then

                    ' Example for the vertical style: if only src exists at width 800, it becomes
                    ' 400 and keeps the left half. If only tgt exists, it becomes 400 and Left
                    ' moves right by 400. Other styles halve the height in the same way.
                    Select Case My.Settings.ArrangeStyle
                        Case Excel.XlArrangeStyle.xlArrangeStyleVertical
                            If prj.Window(SideID.tgt) Is Nothing _
                        Then prj.Window(SideID.src).Width /= 2
                            If prj.Window(SideID.src) Is Nothing _
                        Then
                                prj.Window(SideID.tgt).Width /= 2
                                prj.Window(SideID.tgt).Left += prj.Window(SideID.tgt).Width
                            End If
                        Case Else
                            If prj.Window(SideID.tgt) Is Nothing _
                        Then
                                prj.Window(SideID.src).Height /= 2
                            End If
                            If prj.Window(SideID.src) Is Nothing _
                        Then
                                prj.Window(SideID.tgt).Height /= 2
                                prj.Window(SideID.tgt).Top += prj.Window(SideID.tgt).Height
                            End If
                    End Select

                End If

                ' The report window spans the full usable height. Its horizontal placement depends
                ' on the sheet count: one sheet gets Left 100 and Width 600, two sheets get Left 0
                ' and Width 1120 or 880 depending on HasDBpairs. Any other count keeps its current
                ' left and width.
                If prj.ReportWorkbook IsNot Nothing Then
                    With prj.ReportWorkbook.Windows.Item(1)
                        .WindowState = Excel.XlWindowState.xlNormal
                        .Top = 0
                        .Height = xl.UsableHeight
                        Select Case prj.ReportWorkbook.Worksheets.Count
                            Case 1
                                .Left = 100
                                .Width = 600
                            Case 2
                                .Left = 0
                                .Width = If(prj.Pairs.HasDBpairs, 1120, 880)
                                .ScrollWorkbookTabs(, Excel.Constants.xlAbove)
                        End Select
                    End With
                End If

            End If
            ' Puts screen updating back as it was found. When it was already off, xl.ScreenUpdate
            ' is called instead.
            xl.ScreenUpdating = su
            If Not su Then xl.ScreenUpdate()

        End Sub

        ''' <summary>
        ''' FormRect is stored in unscaled units. It is fitted to the nearest monitor's work area in
        ''' the same units, then multiplied by UI.DPIScale. FormWidth is scaled the same way.
        ''' </summary>
        Friend Sub LoadPosition()
            If Ctp IsNot Nothing Then
                Dim shown As Boolean = Ctp.Visible
                Dim scale = UI.DPIScale, r As Windows.Rect = My.Settings.FormRect
                UI.FitToScreen(NativeMethods.GetNearestMonitorWorkArea(xl.Handle).CastAs.Scaled(1 / scale), r)
                r = r.Scaled(scale)
                Dim w As Double = My.Settings.FormWidth * scale
                IsPositioning = True
                Ctp.Visible = True
                ' Restricting to no horizontal docking keeps the pane off the top and bottom
                ' edges.
                Ctp.DockPositionRestrict = MsoCTPDockPositionRestrict.msoCTPDockPositionRestrictNoHorizontal
                ' The pane first passes through the mode opposite to the saved one and gets that
                ' mode's size, then switches to the saved mode and is sized again. For a saved
                ' floating position, it docks left at width w, then floats at r.
                Select Case My.Settings.FormDockPosition
                    Case MsoCTPDockPosition.msoCTPDockPositionFloating
                        Ctp.DockPosition = MsoCTPDockPosition.msoCTPDockPositionLeft
                        Ctp.Width = CInt(w)
                    Case Else
                        Ctp.DockPosition = MsoCTPDockPosition.msoCTPDockPositionFloating
                        Ctp.Width = CInt(r.Width)
                        Ctp.Height = CInt(r.Height)
                End Select

                Ctp.DockPosition = My.Settings.FormDockPosition

                Select Case Ctp.DockPosition
                    Case MsoCTPDockPosition.msoCTPDockPositionFloating
                        Ctp.Width = CInt(r.Width)
                        Ctp.Height = CInt(r.Height)
                        ' A floating pane is moved through its window title to the saved top-left
                        ' corner.
                        NativeMethods.MoveCTP(Ctp.Title, r.TopLeft)
                    Case Else
                        Ctp.Width = CInt(w)
                End Select
                ' Restores the visibility found on entry, so LoadPosition never shows or hides the
                ' pane by itself.
                Ctp.Visible = shown
                IsPositioning = False
            End If
        End Sub

        ''' <summary>
        ''' Stores values divided by UI.DPIScale, the inverse of LoadPosition. For example, a docked
        ''' width of 660 at scale 1.5 is saved as 440. The floating position comes from the command
        ''' bar that has the pane's title.
        ''' </summary>
        Private Sub SavePosition()

            If Ctp IsNot Nothing Then
                With Ctp
                    My.Settings.FormDockPosition = .DockPosition
                    If .DockPosition = MsoCTPDockPosition.msoCTPDockPositionFloating Then
                        Dim bar As CommandBar = xl.CommandBars(.Title)
                        My.Settings.FormRect = New Windows.Rect(CDbl(bar.Left), CDbl(bar.Top), .Width, .Height).Scaled(1 / UI.DPIScale)
                    Else
                        My.Settings.FormWidth = CInt(.Width / UI.DPIScale)
                    End If
                End With
            End If

        End Sub

        ''' <summary>
        ''' Hiding first raises VisibleChanged, which closes the project and saves position and
        ''' settings while the pane still exists. Setting Ctp to Nothing makes IsOpen False and
        ''' makes Show rebuild through Init.
        ''' </summary>
        Public Sub Shutdown() Implements IManager.Shutdown

            If Ctp IsNot Nothing Then
                Ctp.Visible = False
                ' Queues shutdown of the control's dispatcher at Input priority without waiting.
                ' UI.app's dispatcher is then shut down synchronously.
                Ctl.Dispatcher.BeginInvokeShutdown(DispatcherPriority.Input)
                Ctp.Dispose()
                Ctp = Nothing
                [UI].app.Dispatcher.InvokeShutdown()
            End If
        End Sub

        Private Sub Ctp_VisibleChanged(sender As Object, e As EventArgs) Handles Ctp.VisibleChanged
            If Not IsPositioning Then

                ' When shown, the clipboard window is hidden. A fresh open closes empty and
                ' protected workbooks via UI and calls OnShow. A reshow after a temporary hide
                ' only re-enables the scroller when UI.Scroller.IsAllowed permits.
                Select Case Ctp.Visible
                    Case True

                        If xl.DisplayClipboardWindow Then xl.DisplayClipboardWindow = False
                        If IsClosed Then
                            IsClosed = False
                            UI.XlCloseEmptyAndProtected()
                            Call Ctl.OnShow()
                        Else
                            [UI].Scroller.IsEnabled = [UI].Scroller.IsAllowed
                        End If
                    Case False

                        ' Hiding for the backstage view counts as temporary: IsClosed stays False,
                        ' so reappearing takes the light path above.
                        If [UI].IsBackStageVisible Then
                            [UI].Scroller.IsEnabled = False
                            Exit Sub
                        End If

                        IsClosed = True
                        [UI].Scroller.IsEnabled = False
                        [UI].Monitor.IsEnabled = False

                        ' Pending dispatcher work on the control finishes before the active
                        ' project is closed, its position saved, and the control reset to its
                        ' first page. After that, settings are persisted and windows rearranged,
                        ' and any arrange failure is ignored.
                        Ctl.WaitForDispatcherOperations()
                        If sy.ActiveProject IsNot Nothing _
                                Then sy.ActiveProject.Close(False)
                        SavePosition()
                        Ctl.GoToFirstPage()
                        My.Settings.Save()

                        Try
                            If xl.ActiveWindow IsNot Nothing Then
                                If xl.IsReady Then xl.Windows.Arrange(My.Settings.ArrangeStyle)
                            End If
                        Catch ex As Exception

                        End Try

                End Select

            End If

        End Sub

        ''' <summary>
        ''' Despite its name, this handles Ctl.MouseEnter. Focus is pulled only when keyboard focus
        ''' is not already inside the control.
        ''' </summary>
        Private Sub Ctp_MouseEnter(sender As Object, e As Windows.Input.MouseEventArgs) Handles Ctl.MouseEnter
            If Not Ctl.IsKeyboardFocusWithin Then UI.Focus()
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Shutdown runs only on the first Dispose(True). Later calls find disposedValue set
            ' and do nothing.
            If Not Me.disposedValue Then
                If disposing Then
                    Shutdown()
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Ensures a modal form stays in front of all applications (even when the application has focus.)
    ''' </summary>
    Friend Class ModelessHelper : Inherits Form
        ''' <summary>
        ''' A 32 x 32 borderless form placed at -32000, -32000, so it stays off-screen. It has no
        ''' icon or taskbar entry. Using the back color as the transparency key makes its surface
        ''' transparent.
        ''' </summary>
        Sub New()
            SuspendLayout()
            FormBorderStyle = FormBorderStyle.None
            StartPosition = FormStartPosition.Manual
            Size = New Point(32, 32)
            Location = New Point(-32000, -32000)
            ShowIcon = False
            ShowInTaskbar = False
            Text = "VelrerenFocusForm"
            TransparencyKey = BackColor
            ResumeLayout()
        End Sub

        ''' <summary>
        ''' Turns the helper form into a modeless window that can't receive focus
        ''' </summary>
        Protected Overrides ReadOnly Property CreateParams() As CreateParams
            Get
                ' These styles are applied when the window handle is created. The tool-window
                ' style also keeps the form out of the Alt+Tab list.
                Dim res = MyBase.CreateParams
                res.Style = res.Style And Not &H10000   ' Remove WS_TABSTOP
                res.ExStyle = res.ExStyle Or &H80        ' add WS_EX_TOOLWINDOW
                Return res
            End Get
        End Property

    End Class

End Namespace
