' Docks a manager form beside the Excel windows and tiles the project's source and target workbook
' windows in the space left over. ComputeRectangles turns the dock position and arrange style into
' the shared rectangles, and Arrange then moves, hides or minimizes Excel windows into them. A
' settings change calls Arrange; Load and Save keep the floating bounds in settings. Arrange and
' RestoreAll set the form's _StateChanging flag while they move windows, and Zorder does nothing
' while it is set. ptrSEQ holds the visible window order recorded by the last full arrange.
Imports System.Drawing
Imports Microsoft.Office
Imports Microsoft.Office.Core
Imports XlArrangeStyle = Microsoft.Office.Interop.Excel.XlArrangeStyle
Imports XlWindowState = Microsoft.Office.Interop.Excel.XlWindowState
Imports Dorveren.My
Imports Dorveren.NativeMethods

Friend Class Docker

  ''' <summary>
  ''' ComputeRectangles fills these rectangles; rcFloat keeps the floating bounds while the form is
  ''' docked.
  ''' </summary>
  Friend rcFloat, rcDock,
  rcMain, rcSrc, rcTgt As NativeMethods.RECT
  ''' <summary>
  ''' Arrange compares this list with the current visible windows so it can skip hiding every window
  ''' when nothing changed.
  ''' </summary>
  Friend ptrSEQ As New List(Of IntPtr)

  Private mgr As UIManager.FrmManager

  Sub New(mgr As UIManager.FrmManager)
    Me.mgr = mgr
    ' SettingChanging fires before the new value is stored, so the handler reads the changed
    ' setting from e.NewValue and the other one from Default.
    AddHandler My.MySettings.Default.SettingChanging, AddressOf OnSettingChanging
  End Sub

  Public ReadOnly Property hForm As IntPtr
    Get
      ' Zero when the form is missing or hidden, and callers then skip placing it.
      Return If(mgr.frm Is Nothing OrElse Not mgr.frm.Visible, IntPtr.Zero, mgr.frm.Handle)
    End Get
  End Property
#Region "Event Handlers"

  Sub OnSettingChanging(sender As Object, e As System.Configuration.SettingChangingEventArgs)
    Select Case e.SettingName
      Case "ArrangeStyle"
        Arrange(My.MySettings.Default.FormDockPosition, DirectCast(e.NewValue, XlArrangeStyle))
      Case "FormDockPosition"
        Arrange(DirectCast(e.NewValue, MsoCTPDockPosition), My.MySettings.Default.ArrangeStyle)
    End Select
  End Sub

#End Region ' Event Handlers

#Region "Zorder & Arrange"

  Public Sub Arrange(Dock As MsoCTPDockPosition, Arrange As XlArrangeStyle)

    ' A failing call moves on to the next statement instead of leaving the method, so the flag
    ' resets at the end are still reached.
    On Error Resume Next
    Dim prj = sy.ActiveProject
    If Not xl.Visible OrElse prj Is Nothing OrElse prj.PreventArrange Then Exit Sub

    ComputeRectangles(Dock, Arrange)
    ' Zorder exits while this flag is set, so it does not reorder windows during the moves.
    mgr.frm._StateChanging = True

    If sy.Overlay.IsVisible Then sy.Overlay.Hide()
    mgr.frm.TopMost = Dock = Core.MsoCTPDockPosition.msoCTPDockPositionFloating

    Dim regTAnim As Microsoft.Win32.RegistryKey = Nothing,
      animsOn As Integer

    ' With no windows, or only a hidden personal.xls* workbook, there is nothing to tile. The
    ' Excel application window is hidden, shown again in rcMain and placed just below the form; a
    ' zero hForm means the top of the z order.
    If xl.Windows.Count = 0 OrElse
      (xl.Workbooks.Count = 1 AndAlso xl.Windows.Count = 1 AndAlso
      Not xl.Windows.Item(1).Visible AndAlso
      xl.Workbooks.Item(1).Name.ToLower Like "personal.xls*") Then

      Dim hExcel = CType(xl.Hwnd, IntPtr)
      If hForm <> IntPtr.Zero Then SetWindowPlace(hForm, rcDock, ShowWindowCommands.Show, -1)
      NativeMethods.SetWindowPlace(hExcel, rcMain, ShowWindowCommands.Hide, -1)
      NativeMethods.SetWindowPlace(hExcel, rcMain, ShowWindowCommands.ShowNoActivate, 0)
      SetWindowPos(hExcel, hForm, 0, 0, 0, 0, SWP.NoSize Or SWP.NoMove Or SWP.NoActivate)
      mgr.frm._StateChanging = False
      Exit Sub
    End If

    ' Arrange returns early while PreventArrange is set, and Excel events are off, so window
    ' changes made here do not start another arrange.
    prj.PreventArrange = True
    xl.EnableEvents = False

    Dim ptrXL As New List(Of IntPtr)
    For Each wnd As Microsoft.Office.Interop.Excel.Window In xl.Windows
      If wnd.Visible Then ptrXL.Add(wnd.WindowHandleApp)
    Next

    Dim ptrSRC = prj.Files(sideID.src).WindowHandleApp,
      ptrTGT = prj.Files(sideID.tgt).WindowHandleApp,
      ptrWND As New List(Of IntPtr),
      sameSeq As Boolean,
      r As IEnumerable(Of IntPtr)

    ' Source comes before target. If neither is open, the first visible Excel window gets the
    ' whole main area.
    If ptrSRC <> Nothing Then ptrWND.Add(ptrSRC)
    If ptrTGT <> Nothing Then ptrWND.Add(ptrTGT)
    If ptrWND.Count = 0 AndAlso ptrXL.Count > 0 Then ptrWND.Add(ptrXL.First)

    ' Example: ptrXL = {T,S,X}, ptrSEQ = {T,S,X} and ptrWND = {S,T}. Take(2) reversed gives {S,T},
    ' which matches, so the hide pass is skipped.
    sameSeq = ptrXL.SequenceEqual(ptrSEQ)
    If sameSeq Then
      r = ptrXL.Take(ptrWND.Count)
      r = r.Reverse()
      sameSeq = ptrWND.SequenceEqual(r)
    End If

    If Not sameSeq Then

      ' Taskbar animations are switched off while windows are hidden; they are restored near the
      ' end when they were on.
      regTAnim = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\Advanced", True)
      animsOn = CInt(regTAnim.GetValue("TaskbarAnimations"))
      If animsOn = 1 Then regTAnim.SetValue("TaskbarAnimations", 0, Microsoft.Win32.RegistryValueKind.DWord)

      'Hide all excel windows 
      Dim hdwp = BeginDeferWindowPos(ptrXL.Count)
      For Each h In ptrXL
        DeferWindowPos(hdwp, h, IntPtr.Zero, 0, 0, 0, 0, SWP.NoSize Or SWP.NoMove Or SWP.NoZOrder Or SWP.HideWindow)
      Next
      ' The deferred batch hides all the listed windows in one step.
      EndDeferWindowPos(hdwp)

    End If
    If hForm <> IntPtr.Zero Then
      SetWindowPlace(hForm, rcDock, ShowWindowCommands.Show, -1)
    End If
    ' If source and target share a handle, the source case matches first and rcSrc is used.
    ' Minimized windows are shown without activation.
    For Each h In ptrWND
      Select Case True
      Case h = ptrSRC
      SetWindowPlace(h, rcSrc, ShowWindowCommands.ShowNoActivate, 0)
      Case h = ptrTGT
      SetWindowPlace(h, rcTgt, ShowWindowCommands.ShowNoActivate, 0)
      Case Else
      SetWindowPlace(h, rcMain, ShowWindowCommands.ShowNoActivate, 0)
      End Select
      If IsIconic(h) Then _
        ShowWindow(h, ShowWindowCommands.ShowNA)
    Next


    ' show only first main window and minimize the others
    For Each h In ptrXL.Except(ptrWND)
      ' Windows that are visible and already minimized are left as they are.
      If Not IsWindowVisible(h) OrElse Not IsIconic(h) Then
        SetWindowPlace(h, rcMain, ShowWindowCommands.ShowNoActivate, 0)
        SetWindowPlace(h, rcMain, ShowWindowCommands.ShowMinNoActive, 0)
      End If
    Next
    ' The order is read again only after a hide pass, because it is taken after the moves.
    If Not sameSeq Then
      ptrSEQ.Clear()
      For Each wnd As Microsoft.Office.Interop.Excel.Window In xl.Windows
        If wnd.Visible Then ptrSEQ.Add(wnd.WindowHandleApp)
      Next
    End If
    If ptrSRC <> Nothing Then prj.Files(sideID.src)._wndState = XlWindowState.xlNormal
    If ptrTGT <> Nothing Then prj.Files(sideID.tgt)._wndState = XlWindowState.xlNormal
    If animsOn > 0 Then regTAnim.SetValue("TaskbarAnimations", animsOn, Microsoft.Win32.RegistryValueKind.DWord)
    If regTAnim IsNot Nothing Then regTAnim.Close()
    xl.ScreenUpdate()
    xl.EnableEvents = True
    prj.PreventArrange = False

    If mgr.frm IsNot Nothing Then
      mgr.frm._StateChanging = False
      If mgr.frm.Visible Then _
        mgr.frm.Focus()
    End If

  End Sub

  ''' <summary>
  ''' Each visible Excel window is placed over the whole monitor rectangle, or the application
  ''' window when none is visible. hShow, if given, is then brought to the foreground.
  ''' </summary>
  Public Sub RestoreAll(Optional hShow As IntPtr = Nothing)
    Dim rcMonitor = GetMonitorRect(),
      ptrxl As New List(Of IntPtr)
    For Each wnd As Microsoft.Office.Interop.Excel.Window In xl.Windows
      If wnd.Visible Then ptrxl.Add(wnd.WindowHandleApp)
    Next
    If ptrxl.Count = 0 Then ptrxl.Add(New IntPtr(xl.Hwnd))

    mgr.frm._StateChanging = True
    For Each hExcel In ptrxl
      SetWindowPlace(hExcel, rcMonitor, ShowWindowCommands.ShowNoActivate, -1)
    Next
    mgr.frm._StateChanging = False
    If hShow <> Nothing Then SetForegroundWindow(hShow)

  End Sub

  ''' <summary>
  ''' Example: monitor 0..1920 wide, form 300 wide, docked left, vertical style: rcDock is 0..300,
  ''' rcMain is 300..1920, rcSrc is 300..1110 (1620 \ 2 = 810) and rcTgt is 1110..1920.
  ''' </summary>
  Public Sub ComputeRectangles(Dock As MsoCTPDockPosition, Arrange As XlArrangeStyle)

    Dim rcMonitor = GetMonitorRect(),
      rcForm = GetWindowRect(hForm)

    If mgr.frm IsNot Nothing AndAlso mgr.frm.Visible Then
      ' When the dock position changes, leaving floating saves the current bounds into rcFloat,
      ' and entering floating uses rcFloat as the form rectangle.
      If My.MySettings.Default.FormDockPosition <> Dock Then
        If My.MySettings.Default.FormDockPosition = Core.MsoCTPDockPosition.msoCTPDockPositionFloating Then _
          rcFloat = rcForm
        If Dock = Core.MsoCTPDockPosition.msoCTPDockPositionFloating Then _
          rcForm = rcFloat
      End If
    Else
      ' A missing or hidden form gets a cleared rectangle instead of its window bounds.
      rcForm.Clear()
    End If

    rcDock = rcMonitor
    rcMain = rcMonitor
    Select Case Dock
      Case MsoCTPDockPosition.msoCTPDockPositionLeft
        rcDock.Right = rcDock.Left + rcForm.Width
        rcMain.Left = rcDock.Right
      Case MsoCTPDockPosition.msoCTPDockPositionRight
        rcDock.Left = rcDock.Right - rcForm.Width
        rcMain.Right = rcDock.Left
      Case MsoCTPDockPosition.msoCTPDockPositionFloating
        ' When already floating, the form keeps its current rectangle; otherwise the saved
        ' floating bounds are used.
        rcDock = If(Dock = My.MySettings.Default.FormDockPosition, rcForm, rcFloat)
    End Select

    rcSrc = rcMain
    rcTgt = rcMain
    Select Case Arrange
      Case XlArrangeStyle.xlArrangeStyleHorizontal
        rcSrc.Bottom = rcMain.Top + rcMain.Height \ 2
        rcTgt.Top = rcSrc.Bottom
      Case Else
        rcSrc.Right = rcSrc.Left + rcSrc.Width \ 2
        rcTgt.Left = rcSrc.Right
    End Select

  End Sub

  Public Sub Load(f As ProjectForm)
    Dim rcMonitor = GetMonitorRect()
    
    ' rcFloat is read from settings once. If it lies off the monitor, it is shifted by the gap
    ' between the monitor origin and the nearest work area. If it is still off, it falls back to
    ' 380 wide and monitor height minus 200.
    If rcFloat.IsClear Then
      rcFloat.Point = My.MySettings.Default.FormLocation
      rcFloat.Size = My.MySettings.Default.FormSize

    End If
    If Not rcMonitor.Rectangle.Contains(rcFloat.Rectangle) Then
      Dim rcWorkArea = GetNearestMonitorWorkArea(f.Handle),
        pcOffset = rcMonitor.Point - CType(rcWorkArea.Point, Size)
      rcFloat.Offset(pcOffset)
    End If

    If Not rcMonitor.Rectangle.Contains(rcFloat.Rectangle) Then

      rcFloat.Point = New Point(80, 200)
      rcFloat.Size = CType(New Point(380, rcMonitor.Height - 200), Size)
    End If
    Dim prj = sy.ActiveProject,
      pb As Boolean

    ' PreventArrange stays set while the bounds change so the resize does not start an arrange;
    ' its earlier value is restored afterward.
    pb = prj.PreventArrange
    prj.PreventArrange = True
    f.DesktopBounds = rcFloat.Rectangle
    prj.PreventArrange = pb
  End Sub

  Public Sub Save()
    ' When floating, location and size are both saved. When docked, only the width is updated, the
    ' saved height is kept and the same size is copied into rcFloat.
    If My.MySettings.Default.FormDockPosition = Core.MsoCTPDockPosition.msoCTPDockPositionFloating Then
      My.MySettings.Default.FormLocation = mgr.frm.DesktopLocation
      My.MySettings.Default.FormSize = mgr.frm.DesktopBounds.Size
    Else
      Dim sz = My.MySettings.Default.FormSize
      sz.Width = mgr.frm.DesktopBounds.Width
      My.MySettings.Default.FormSize = sz
      rcFloat.Size = sz
    End If
  End Sub

  ''' <summary>
  ''' Each SetWindowPos call with hForm places that window directly below the form. Going through
  ''' target, source and overlay in that order leaves the overlay nearest the form, then source,
  ''' then target. The overlay is only included when fully opaque, and the source falls back to the
  ''' Excel window. TopMost is dropped during the reordering and set again when floating.
  ''' </summary>
  Public Sub Zorder()

    Dim hForm = mgr.frm.Handle,
      ptrSRC, ptrTGT, ptrS, ptrOverlay As IntPtr

    If mgr.frm._StateChanging OrElse
      hForm = IntPtr.Zero OrElse
      Not IsWindowVisible(hForm) Then Exit Sub

    If sy.Overlay.IsVisible AndAlso sy.Overlay.Opacity = 1 Then _
      ptrOverlay = sy.Overlay.Handle

    If sy.ActiveProject IsNot Nothing AndAlso Not sy.ActiveProject.IsDisposed Then
      With sy.ActiveProject
        ptrSRC = .Files(sideID.src).WindowHandleApp
        ptrTGT = .Files(sideID.tgt).WindowHandleApp
      End With
    End If

    If ptrSRC = Nothing Then ptrSRC = New IntPtr(xl.Hwnd)
    If My.MySettings.Default.FormDockPosition = Core.MsoCTPDockPosition.msoCTPDockPositionFloating Then mgr.frm.TopMost = False
    If GetForegroundWindow() <> hForm Then SetForegroundWindow(hForm)

    'Set Z-ORDER
    For Each ptrS In {ptrTGT, ptrSRC, ptrOverlay}
      If ptrS = IntPtr.Zero OrElse Not IsWindowVisible(ptrS) OrElse IsIconic(ptrS) Then Continue For
      SetWindowPos(ptrS, hForm, 0, 0, 0, 0,
             SWP.NoSize Or
             SWP.NoMove Or
             SWP.NoActivate Or
             SWP.NoSendChanging)
    Next
    If My.MySettings.Default.FormDockPosition = Core.MsoCTPDockPosition.msoCTPDockPositionFloating Then mgr.frm.TopMost = True
  End Sub

#End Region ' Zorder & Arrange

End Class
