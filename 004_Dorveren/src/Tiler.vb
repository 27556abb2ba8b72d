' Lays out Excel's workbook windows and the project's WPF window on the monitor nearest a given
' handle. Compute derives the rectangles: work area, docked form, source and target halves, a
' centered report strip and a smaller parking area. Arrange then picks a stage and reconciles the
' Curr dictionary of TilerWindow entries with Excel's visible windows. Update assigns each window
' a Place, and Arrange hides and re-shows windows to set their z-order. Prev keeps the order from
' the previous Arrange, so only windows whose position changed are hidden.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports Excel = Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core

<ComVisible(False)>
Friend Class Tiler
	Friend Manager As UX.WndManager
	Friend rcWork, rcForm, rcMain As NativeMethods.RECT
	Friend rcSrc, rcTgt, rcRept, rcPark As NativeMethods.RECT
	Friend mg As NativeMethods.MARGINS
	''' <summary>
	''' Set in Compute to 48 and 64; the parking rectangle is eight of each narrower and shorter
	''' than the main area.
	''' </summary>
	Friend zoneX, zoneY As Integer
	''' <summary>
	''' Set by the first Arrange that finds the project window visible, so later visible calls take
	''' the Loaded stage instead of reloading.
	''' </summary>
	Friend Shown As Boolean
	Enum Stages
		Load
		Loaded
		Unload
	End Enum
	Enum Places
		Source
		Target
		Report
		Parked
	End Enum
	''' <summary>
	''' Insert-after values used by the z-order calls below.
	''' </summary>
	Friend Shared ReadOnly HWND_TOP As New IntPtr(0)
	Friend Shared ReadOnly HWND_TOPMOST As New IntPtr(-1)
	Friend Shared ReadOnly HWND_NOTOPMOST As New IntPtr(-2)
	''' <summary>
	''' After Arrange, Prev and Curr refer to the same dictionary until Load or Update builds a new
	''' one, so Sync's changes apply to both.
	''' </summary>
	Friend Prev As New Dictionary(Of IntPtr, TilerWindow)
	Friend Curr As New Dictionary(Of IntPtr, TilerWindow)

	''' <summary>
	''' Registers this instance in the shared TilerWindow.Tiler field until Unload clears it.
	''' </summary>
	Sub New(ByVal mgr As UX.WndManager)
		Manager = mgr
		TilerWindow.Tiler = Me
	End Sub
	Public Sub Arrange(ByVal hNear As IntPtr, ByVal prj As Project, ByVal wnd As Wpf.ProjectWindow)
		Dim hApp(2) As IntPtr
		Compute(hNear)
		Dim stage As Stages
		' A missing project or a first visible showing reloads everything; a hidden project window
		' unloads; otherwise the current layout is refreshed.
		If prj Is Nothing OrElse (wnd.IsVisible AndAlso Not Shown) Then
			Shown = True
			stage = Stages.Load
		ElseIf Not wnd.IsVisible Then
			stage = Stages.Unload
		Else
			stage = Stages.Loaded
		End If
		Select Case stage
			Case Stages.Load
				Load()
				' Load moved the old dictionary into Prev; its order is discarded because every
				' window is hidden and re-shown below.
				Prev.Clear()
				If prj IsNot Nothing Then
					hApp(Places.Source) = prj.Files.Source.WindowHandleApp
					hApp(Places.Target) = prj.Files.Target.WindowHandleApp
					hApp(Places.Report) = prj.ReportWorkbook.WindowHandleApp
				End If
				' With no workbook windows, the application window itself takes the Source place.
				If xl.Windows.Count = 0 Then
					hApp(Places.Source) = xl.Handle
				End If
				Update(hApp)
			Case Stages.Unload
				' Places are not reassigned here; the handles already holding Source, Target and
				' Report are read back from Curr. Curr is still the same object as Prev, so no
				' reordering hide happens.
				Sync()
				Refresh()
				For Each pair As KeyValuePair(Of IntPtr, TilerWindow) In Curr
					With pair.Value
						Select Case .Place
							Case Places.Source : hApp(Places.Source) = pair.Key
							Case Places.Target : hApp(Places.Target) = pair.Key
							Case Places.Report : hApp(Places.Report) = pair.Key
						End Select
					End With
				Next
			Case Stages.Loaded
				Sync()
				hApp(Places.Source) = prj.Files.Source.WindowHandleApp
				hApp(Places.Target) = prj.Files.Target.WindowHandleApp
				hApp(Places.Report) = prj.ReportWorkbook.WindowHandleApp
				If xl.Windows.Count = 0 Then
					hApp(Places.Source) = xl.Handle
				End If
				Update(hApp)
		End Select
		' Animation stays off until every window is placed and restored at the end.
		UI.XLAnimation_Disable()
		If wnd.IsVisible Then
			NativeMethods.DwmSquareCorners(wnd.Handle, True, NameOf(Arrange))
			NativeMethods.SetWindowPlace(wnd.Handle, rcForm, NativeMethods.SW.Show)
			NativeMethods.SetZorder(wnd.Handle, HWND_TOPMOST, False)
		End If
		UI.DoEvents(True, NameOf(Arrange))
		Select Case stage
			Case Stages.Load
				For Each h As TilerWindow In Curr.Values.Reverse
					h.Hide()
				Next
			Case Else
				If Not Curr.Keys.SequenceEqual(Prev.Keys) Then
					' For example, Curr [A,B,C] against Prev [B,A,C] hides B and C, in reverse
					' order.
					For Each h In HideToSort(Curr.Keys.ToList(), Prev.Keys.ToList()).AsEnumerable().Reverse()
						Curr(h).Hide()
					Next
				End If
		End Select
		' Only the Source and Target entries count as common; report and parked windows fall into
		' excess.
		Dim common As IntPtr() = (Curr.Keys.Intersect(hApp.Take(2).Except({IntPtr.Zero}))).ToArray()
		Dim excess As IntPtr() = Curr.Keys.Except(common).ToArray()
		' Each common window is inserted below the one before it, starting under the project
		' window, or at topmost when that window is hidden.
		Dim i As IntPtr = If(wnd.IsVisible, wnd.Handle, HWND_TOPMOST)
		For Each h As IntPtr In common
			Curr(h).Show(i)
			i = h
		Next
		xl.ScreenUpdate()
		If excess.Length Then
			For Each h In excess
				Curr(h).Show(HWND_TOP)
			Next
		End If
		' Topmost is cleared in reverse so the windows keep the order just set.
		For Each h As IntPtr In common.Reverse
			NativeMethods.SetZorder(h, HWND_NOTOPMOST, True)
		Next
		If wnd.IsVisible AndAlso My.Settings.FormDockPosition <> Office.MsoCTPDockPosition.msoCTPDockPositionFloating Then
			NativeMethods.SetZorder(wnd.Handle, HWND_NOTOPMOST, True)
		ElseIf Not wnd.IsVisible Then
			' With the project window hidden, focus goes to the first shown tile, else the last
			' excess window, else Excel itself.
			If common.Length Then
				NativeMethods.BringWindowToTop(common.First)
			ElseIf excess.Length Then
				NativeMethods.BringWindowToTop(excess.Last)
			Else
				NativeMethods.BringWindowToTop(xl.Handle)
			End If
		End If

		Prev = Curr
		xl.ScreenUpdate()
		UI.XLAnimation_Restore()
		UI.DoEvents(False, NameOf(Arrange))
	End Sub
	Public Sub Compute(ByVal hNear As IntPtr)
		' Worked example with a 0–1920 wide main area and vertical split: rcSrc.Right becomes 1920
		' − 961 = 959 and rcTgt.Left becomes 960. RoundUp and RoundDn only add or subtract one
		' pixel.
		rcWork = NativeMethods.GetNearestMonitorWorkArea(hNear)
		rcMain = rcWork
		rcForm = GetFormRect(rcWork)
		' A docked form is carved out of the main area, with a one-pixel gap.
		If UI.IsOpen Then
			Select Case My.Settings.FormDockPosition
				Case Office.MsoCTPDockPosition.msoCTPDockPositionLeft
					rcMain.Left = RoundUp(rcForm.Right)
				Case Office.MsoCTPDockPosition.msoCTPDockPositionRight
					rcMain.Right = RoundDn(rcForm.Left)
			End Select
		End If
		rcSrc = rcMain
		rcTgt = rcMain
		Select Case My.Settings.ArrangeStyle
			Case Excel.XlArrangeStyle.xlArrangeStyleHorizontal
				rcSrc.Bottom -= RoundUp(rcMain.Height() \ 2)
				rcTgt.Top = RoundUp(rcSrc.Bottom)
			Case Else
				rcSrc.Right -= RoundUp(rcSrc.Width() \ 2)
				rcTgt.Left = RoundUp(rcSrc.Right)
		End Select
		' On Windows 11 both halves are widened by DPI-based margins.
		If GenericExtensions.IsWin11 Then
			mg = New NativeMethods.MARGINS(NativeMethods.GetDpiForNearestMonitor(hNear))
			ExcelExtensions.Extend(rcSrc, mg)
			ExcelExtensions.Extend(rcTgt, mg)
		End If
		zoneX = 48
		zoneY = 64
		rcPark = rcMain
		rcPark.Resize(rcPark.Left, rcPark.Top, rcPark.Width - 8 * zoneX, rcPark.Height - 8 * zoneY)
		rcRept = rcMain
		' The report rectangle keeps the middle half; for width 1920 each side moves in by 481.
		rcRept.Left += RoundUp(rcMain.Width() \ 4)
		rcRept.Right -= RoundUp(rcMain.Width() \ 4)
	End Sub
	Private Sub Load()
		' Window indexes come from enumeration order before LoadComparer sorts them.
		Prev = Curr
		Curr = GetExcelHandles() _
			.Select(Function(h, i) New TilerWindow(h, i)) _
			.OrderBy(Function(w) w, New LoadComparer()) _
			.ToDictionary(Function(w) w.Handle)
	End Sub
	Public Sub Unload()
		Prev.Clear()
		Curr.Clear()
		Manager = Nothing
		TilerWindow.Tiler = Nothing
	End Sub
	Private Sub Sync()
		' Removes closed windows and appends newly opened ones. New windows get an index of the
		' count plus 99, keeping them apart from the 0-based values Load assigns.
		Dim list As List(Of IntPtr) = GetExcelHandles()
		Dim clsd As IntPtr() = Curr.Keys.Except(list).ToArray()
		Dim open As IntPtr() = list.Except(Curr.Keys).ToArray()
		For Each h As IntPtr In clsd
			Curr.Remove(h)
			If Prev.ContainsKey(h) Then Prev.Remove(h)
		Next
		For Each h As IntPtr In open
			Curr.Add(h, New TilerWindow(h, Curr.Count + 99))
		Next
	End Sub
	Private Sub Refresh()
		For Each w In Curr.Values
			w.Refresh()
		Next
	End Sub
	Private Sub Update(ByVal show() As IntPtr)
		Dim list As List(Of IntPtr) = GetExcelHandles()
		For Each w In Curr.Values
			' The position in the show array becomes the Place: 0 Source, 1 Target, 2 Report, and
			' an absent handle is Parked.
			Select Case Array.IndexOf(show, w.Handle)
				Case -1 : w.Place = Places.Parked
				Case Places.Source : w.Place = Places.Source
				Case Places.Target : w.Place = Places.Target
				Case Places.Report : w.Place = Places.Report
			End Select
			w.Refresh()
		Next
		Curr = Curr.Values _
			.OrderBy(Function(w) w, New LoadedComparer()) _
			.ToDictionary(Function(w) w.Handle)
		' Report windows and parked windows each cycle their own Shift through 0–8; other windows
		' get 0.
		Dim pos, inx, prk As Integer
		pos = 0 : inx = 0 : prk = 0
		For Each w As TilerWindow In Curr.Values
			w.Index = pos
			If w.IsReport Then
				w.Shift = inx Mod 9
				inx += 1
			ElseIf w.Place = Places.Parked Then
				w.Shift = prk Mod 9
				prk += 1
			Else
				w.Shift = 0
			End If
			pos += 1
		Next
	End Sub
	''' <summary>
	''' Walks cur in order and rotates any handle sitting at the wrong index of prv to its end,
	''' collecting the rotated ones. For cur [A,B,C] and prv [B,A,C], B then C are rotated, giving
	''' {B,C}.
	''' </summary>
	Private Function HideToSort(ByVal cur As List(Of IntPtr), ByVal prv As List(Of IntPtr)) As HashSet(Of IntPtr)
		Dim hide As New HashSet(Of IntPtr)
		For Each h In cur
			Dim i As Integer = cur.IndexOf(h)
			Do Until i = prv.IndexOf(h)
				Dim moved As IntPtr = prv(i)
				hide.Add(moved)
				prv.RemoveAt(i)
				prv.Add(moved)
			Loop
		Next
		Return hide
	End Function
	Private Function GetExcelHandles() As List(Of IntPtr)
		' Falls back to the application handle when no workbook window is active or visible;
		' otherwise lists visible windows per workbook by window number.
		If xl.ActiveWindow Is Nothing Then
			Return New IntPtr() {xl.Handle}.ToList()
		Else
			Dim [handles] As List(Of IntPtr)
			[handles] = xl.Workbooks.Cast(Of Excel.Workbook) _
				.SelectMany(Function(wb)
								Return wb.Windows.Cast(Of Excel.Window) _
									.Where(Function(w) w.Visible) _
									.OrderBy(Function(w) w.WindowNumber) _
									.Select(Function(w) w.WindowHandleApp())
							End Function) _
				.ToList()
			If [handles].Count = 0 Then [handles].Add(xl.Handle)
			Return [handles]
		End If
	End Function
	Private Function GetFormRect(ByVal rcWork As NativeMethods.RECT) As NativeMethods.RECT
		Dim rcForm As NativeMethods.RECT
		' Settings hold the form in device-independent units, so the work area is scaled down,
		' laid out, and scaled back to pixels.
		Dim rcArea As Rect = rcWork.CastAs().Scaled(1 / UI.DPIScale)
		Dim r As Rect
		Select Case My.Settings.FormDockPosition
			Case Office.MsoCTPDockPosition.msoCTPDockPositionFloating
				r = My.Settings.FormRect
				UI.FitToScreen(rcArea, r)
				rcForm = r.Scaled(UI.DPIScale).CastAsNative()
			Case Office.MsoCTPDockPosition.msoCTPDockPositionLeft
				r = New Rect(rcArea.Left, rcArea.Top, My.Settings.FormWidth, rcArea.Height)
				rcForm = r.Scaled(UI.DPIScale).CastAsNative()
				If rcForm.Width Mod 1 Then rcForm.Right += 1
			Case Office.MsoCTPDockPosition.msoCTPDockPositionRight
				r = New Rect(rcArea.Right - My.Settings.FormWidth, rcArea.Top, My.Settings.FormWidth, rcArea.Height)
				rcForm = r.Scaled(UI.DPIScale).CastAsNative()
				If rcForm.Width Mod 1 Then rcForm.Left -= 1
		End Select
		Return rcForm
	End Function
	Private Function GetVirtualDesktop() As NativeMethods.RECT
		' Spans every monitor, from the virtual-screen origin and its size.
		Return New NativeMethods.RECT(
			NativeMethods.GetSystemMetrics(NativeMethods.SM.VIRTUALSCREEN_X),
			NativeMethods.GetSystemMetrics(NativeMethods.SM.VIRTUALSCREEN_Y),
			NativeMethods.GetSystemMetrics(NativeMethods.SM.VIRTUALSCREEN_X) + NativeMethods.GetSystemMetrics(NativeMethods.SM.VIRTUALSCREEN_CX),
			NativeMethods.GetSystemMetrics(NativeMethods.SM.VIRTUALSCREEN_Y) + NativeMethods.GetSystemMetrics(NativeMethods.SM.VIRTUALSCREEN_CY)
		)
	End Function
	Private Function RoundUp(ByVal x As Integer) As Integer
		Return x + 1
	End Function
	Private Function RoundDn(ByVal x As Integer) As Integer
		Return x - 1
	End Function
End Class
