Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Win32 declarations (user32, gdi32, shcore, dwmapi, kernel32) and the small wrappers the UI and
''' the window placement code call. A zero window handle means "no window": the wrappers return
''' what Win32 returns for an invalid handle without calling it.
''' </summary>
<ComVisible(False)>
Friend NotInheritable Class NativeMethods

    ''' <summary>
    ''' Only shared members are declared, so the private constructor keeps the class from being
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Structures"
    ''' <summary>
    ''' Sequential layout of four 32-bit integers in Left, Top, Right, Bottom order matches the
    ''' Win32 RECT; Right and Bottom are edge coordinates, not width and height.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure RECT
        Public Left, Top, Right, Bottom As Integer

        Public Sub New(left As Integer, top As Integer, right As Integer, bottom As Integer)
            Me.Left = left : Me.Top = top : Me.Right = right : Me.Bottom = bottom
        End Sub

        ''' <summary>
        ''' A Drawing.Rectangle at (10, 20) sized 100 by 50 becomes Left 10, Top 20, Right 110,
        ''' Bottom 70, because Rectangle.Right and Bottom already add the size.
        ''' </summary>
        Public Sub New(r As System.Drawing.Rectangle)
            Me.New(r.Left, r.Top, r.Right, r.Bottom)
        End Sub

        ''' <summary>
        ''' Both edges of each axis shift by the same amount, so width and height stay unchanged.
        ''' </summary>
        Public Sub Move(dx As Integer, dy As Integer)
            Left += dx : Right += dx
            Top += dy : Bottom += dy
        End Sub

        ''' <summary>
        ''' Width and height are turned into edges: Resize(100, 50, 800, 600) gives Right 900 and
        ''' Bottom 650.
        ''' </summary>
        Public Sub Resize(left As Integer, top As Integer, width As Integer, height As Integer)
            Me.Left = left : Me.Top = top
            Right = left + width : Bottom = top + height
        End Sub
    End Structure

    ''' <summary>
    ''' Matches the Win32 POINT layout; MonitorFromPoint takes it by value.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure PT
        Public X, Y As Integer

        Public Sub New(x As Integer, y As Integer)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure MARGINS
        Public leftWidth, rightWidth, topHeight, bottomHeight As Integer

        ''' <summary>
        ''' The invisible resize border Windows 11 draws around a window: 7 pixels at 96 DPI on the
        ''' left, right and bottom edges, none at the top, scaled to the given DPI.
        ''' </summary>
        Public Sub New(dpi As Integer)
            ' Math.Round rounds halves to even: 96 DPI gives 7, 120 DPI gives 8.75 and so 9, and
            ' 144 DPI gives 10.5 and so 10, not 11.
            Dim b As Integer = CInt(Math.Round(7.0 * dpi / 96))
            leftWidth = b : rightWidth = b : bottomHeight = b : topHeight = 0
        End Sub
    End Structure

    ''' <summary>
    ''' Field order and sizes follow the Win32 WINDOWPLACEMENT; showCmd is an Integer-based enum, so
    ''' the layout stays 44 bytes. length must hold that size before the native get or set calls,
    ''' which GetWindowPlace does.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure WINDOWPLACEMENT
        Public length As Integer
        Public flags As Integer
        Public showCmd As SW
        Public minPosition As PT
        Public maxPosition As PT
        Public normalPosition As RECT
    End Structure

    ''' <summary>
    ''' cbSize must be set before GetMonitorInfo; rcWork is the monitor rectangle less taskbars and
    ''' docked bars, and is the only field this class returns.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure MONITORINFO
        Public cbSize As Integer
        Public rcMonitor As RECT
        Public rcWork As RECT
        Public dwFlags As Integer
    End Structure
#End Region

#Region "Enums"
    ''' <summary>
    ''' Show commands for ShowWindow and WINDOWPLACEMENT.showCmd; Hide is also the value of a
    ''' placement that was never filled in.
    ''' </summary>
    Public Enum SW As Integer
        Hide = 0
        ShowNormal = 1
        ShowNoActivate = 4
        Show = 5
        ShowMinNoActive = 7
        Restore = 9
    End Enum

    ''' <summary>
    ''' Flags combined with Or in the SetWindowPos wrappers below; NOMOVE and NOSIZE make the
    ''' position and size arguments ignored.
    ''' </summary>
    <Flags>
    Public Enum SWP As Integer
        NOSIZE = &H1
        NOMOVE = &H2
        NOZORDER = &H4
        NOACTIVATE = &H10
        SHOWWINDOW = &H40
        NOSENDCHANGING = &H400
    End Enum

    ''' <summary>
    ''' Window message numbers, kept here so message handlers can compare against names rather than
    ''' raw numbers.
    ''' </summary>
    Public Enum WM As Integer
        ACTIVATE = &H6
        ACTIVATEAPP = &H1C
        MOUSEACTIVATE = &H21
        ENTERSIZEMOVE = &H231
        EXITSIZEMOVE = &H232
    End Enum

    <Flags>
    Public Enum MouseEventFlags As Integer
        MOUSEEVENTF_LEFTDOWN = &H2
        MOUSEEVENTF_LEFTUP = &H4
    End Enum

    ''' <summary>
    ''' GetSystemMetrics indices for the origin and size of the virtual screen spanning every
    ''' monitor; the origin can be negative when a monitor lies left of or above the primary one.
    ''' </summary>
    Public Enum SM As Integer
        VIRTUALSCREEN_X = 76
        VIRTUALSCREEN_Y = 77
        VIRTUALSCREEN_CX = 78
        VIRTUALSCREEN_CY = 79
    End Enum

    ''' <summary>
    ''' Index values for SetWindowLong, selecting the style or the extended style.
    ''' </summary>
    Public Enum WindowLongs As Integer
        GWL_STYLE = -16
        GWL_EXSTYLE = -20
    End Enum

    <Flags>
    Public Enum WindowStylesEx As Integer
        WS_EX_TRANSPARENT = &H20
        WS_EX_TOOLWINDOW = &H80
    End Enum

    ''' <summary>
    ''' The Description attributes give each awareness level a readable label.
    ''' </summary>
    Public Enum PROCESS_DPI_AWARENESS As Integer
        <Description("unaware")> PROCESS_DPI_UNAWARE = 0
        <Description("system aware")> PROCESS_SYSTEM_DPI_AWARE = 1
        <Description("per monitor aware")> PROCESS_PER_MONITOR_DPI_AWARE = 2
    End Enum

    Public Enum DPI_AWARENESS As Integer
        <Description("invalid")> DPI_AWARENESS_INVALID = -1
        <Description("unaware")> DPI_AWARENESS_UNAWARE = 0
        <Description("system aware")> DPI_AWARENESS_SYSTEM_AWARE = 1
        <Description("per monitor aware")> DPI_AWARENESS_PER_MONITOR_AWARE = 2
    End Enum

    ''' <summary>
    ''' The predefined DPI_AWARENESS_CONTEXT handle values.
    ''' </summary>
    Public Enum DPI_AWARENESS_CONTEXT As Integer
        DPI_AWARENESS_CONTEXT_UNAWARE = -1
        DPI_AWARENESS_CONTEXT_SYSTEM_AWARE = -2
        DPI_AWARENESS_CONTEXT_PER_MONITOR_AWARE = -3
    End Enum
#End Region

#Region "user32"
    ''' <summary>
    ''' With the nearest-monitor option, MonitorFromWindow and MonitorFromPoint return the closest
    ''' monitor instead of none, even for a window or point off every screen.
    ''' </summary>
    Private Const MONITOR_DEFAULTTONEAREST As Integer = 2
    Private Const LOGPIXELSX As Integer = 88
    Private Const VK_ESCAPE As Byte = &H1B
    Private Const KEYEVENTF_KEYUP As Integer = &H2
    ''' <summary>
    ''' Special insertAfter values for SetWindowPos that move a window into or out of the
    ''' always-on-top band.
    ''' </summary>
    Private Shared ReadOnly HWND_TOPMOST As New IntPtr(-1)
    Private Shared ReadOnly HWND_NOTOPMOST As New IntPtr(-2)

    ''' <summary>
    ''' Callback signatures for the two enumerations; returning True keeps the enumeration going,
    ''' returning False stops it.
    ''' </summary>
    Private Delegate Function EnumWindowsProc(hwnd As IntPtr, lParam As IntPtr) As Boolean
    Private Delegate Function MonitorEnumProc(hMonitor As IntPtr, hdc As IntPtr, ByRef rc As RECT, lParam As IntPtr) As Boolean

    <DllImport("user32.dll", EntryPoint:="IsWindowVisible")> Private Shared Function IsWindowVisibleNative(hwnd As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function
    <DllImport("user32.dll")> Public Shared Function IsIconic(hwnd As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function
    <DllImport("user32.dll")> Public Shared Function IsZoomed(hwnd As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function
    <DllImport("user32.dll")> Public Shared Function ShowWindow(hwnd As IntPtr, cmd As SW) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function
    <DllImport("user32.dll")> Public Shared Function BringWindowToTop(hwnd As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function
    <DllImport("user32.dll")> Public Shared Function SetWindowPos(hwnd As IntPtr, insertAfter As IntPtr, x As Integer, y As Integer, cx As Integer, cy As Integer, flags As SWP) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function
    <DllImport("user32.dll")> Public Shared Function SetActiveWindow(hwnd As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll")> Public Shared Function GetDesktopWindow() As IntPtr
    End Function
    <DllImport("user32.dll")> Public Shared Function SetFocus(hwnd As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll")> Public Shared Function GetFocus() As IntPtr
    End Function
    <DllImport("user32.dll")> Public Shared Sub mouse_event(flags As MouseEventFlags, dx As Integer, dy As Integer, data As Integer, extraInfo As IntPtr)
    End Sub
    <DllImport("user32.dll")> Public Shared Function GetSystemMetrics(index As SM) As Integer
    End Function
    ''' <summary>
    ''' Returns the previous value of the chosen long, so a caller can keep the old style and
    ''' restore it later.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetWindowLongW")> Public Shared Function SetWindowLong(hwnd As IntPtr, index As WindowLongs, value As Integer) As Integer
    End Function
    <DllImport("user32.dll")> Public Shared Function PrintWindow(hwnd As IntPtr, hdc As IntPtr, flags As Integer) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Unicode, EntryPoint:="FindWindowExW")> Private Shared Function FindWindowExNative(parent As IntPtr, childAfter As IntPtr, className As String, title As String) As IntPtr
    End Function
    <DllImport("user32.dll", EntryPoint:="GetWindow")> Public Shared Function GetWindowPtr(hwnd As IntPtr, cmd As Integer) As IntPtr
    End Function
    <DllImport("user32.dll")> Public Shared Function GetDpiForSystem() As UInteger
    End Function
    <DllImport("user32.dll")> Public Shared Function GetDpiForWindow(hwnd As IntPtr) As UInteger
    End Function
    <DllImport("user32.dll")> Public Shared Function GetThreadDpiAwarenessContext() As IntPtr
    End Function
    <DllImport("user32.dll")> Public Shared Function GetWindowDpiAwarenessContext(hwnd As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll")> Public Shared Function GetAwarenessFromDpiAwarenessContext(ctx As IntPtr) As DPI_AWARENESS
    End Function
    ''' <summary>
    ''' Kept private so callers pass one of the predefined context values through the typed wrapper
    ''' further down.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetThreadDpiAwarenessContext")> Private Shared Function SetThreadDpiAwarenessContextNative(ctx As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowRect")> Private Shared Function GetWindowRectNative(hwnd As IntPtr, ByRef rc As RECT) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function
    <DllImport("user32.dll")> Private Shared Function GetWindowPlacement(hwnd As IntPtr, ByRef wp As WINDOWPLACEMENT) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function
    <DllImport("user32.dll")> Private Shared Function SetWindowPlacement(hwnd As IntPtr, ByRef wp As WINDOWPLACEMENT) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function
    ''' <summary>
    ''' Writes at most maxCount - 1 characters plus a terminating null and returns the count copied.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Unicode, EntryPoint:="GetWindowTextW")> Private Shared Function GetWindowTextNative(hwnd As IntPtr, sb As StringBuilder, maxCount As Integer) As Integer
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)> Private Shared Function GetWindowTextLength(hwnd As IntPtr) As Integer
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)> Private Shared Function GetClassName(hwnd As IntPtr, sb As StringBuilder, maxCount As Integer) As Integer
    End Function
    <DllImport("user32.dll")> Private Shared Function EnumChildWindows(parent As IntPtr, callback As EnumWindowsProc, lParam As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function
    <DllImport("user32.dll")> Private Shared Function EnumDisplayMonitors(hdc As IntPtr, clip As IntPtr, callback As MonitorEnumProc, lParam As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function
    <DllImport("user32.dll")> Private Shared Function MonitorFromWindow(hwnd As IntPtr, flags As Integer) As IntPtr
    End Function
    <DllImport("user32.dll")> Private Shared Function MonitorFromPoint(pt As PT, flags As Integer) As IntPtr
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Unicode, EntryPoint:="GetMonitorInfoW")> Private Shared Function GetMonitorInfo(hMonitor As IntPtr, ByRef mi As MONITORINFO) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function
    <DllImport("user32.dll")> Private Shared Function GetDC(hwnd As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll")> Private Shared Function ReleaseDC(hwnd As IntPtr, hdc As IntPtr) As Integer
    End Function
    <DllImport("user32.dll")> Private Shared Sub keybd_event(vk As Byte, scan As Byte, flags As Integer, extraInfo As IntPtr)
    End Sub

    ''' <summary>
    ''' AndAlso skips the native call for a zero handle, so no window reads as not visible.
    ''' </summary>
    Public Shared Function IsWindowVisible(hwnd As IntPtr) As Boolean
        Return hwnd <> IntPtr.Zero AndAlso IsWindowVisibleNative(hwnd)
    End Function

    ''' <summary>
    ''' A child window of parent by class and title. The callers look inside an Excel window, so a
    ''' zero parent (no window) finds nothing here, and neither does a system without Windows'
    ''' user32 (Mono maps user32 to a Windows Forms shim that holds no Excel window).
    ''' </summary>
    Public Shared Function FindWindowEx(parent As IntPtr, childAfter As IntPtr, className As String, title As String) As IntPtr
        If parent = IntPtr.Zero OrElse Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return IntPtr.Zero
        Return FindWindowExNative(parent, childAfter, className, title)
    End Function

    ''' <summary>
    ''' A top-level window by class and title.
    ''' </summary>
    Public Shared Function FindTopWindow(className As String, title As String) As IntPtr
        ' A zero parent makes the search cover top-level windows; unlike FindWindowEx there is no
        ' platform check here.
        Return FindWindowExNative(IntPtr.Zero, IntPtr.Zero, className, title)
    End Function

    Public Shared Function GetWindowRect(hwnd As IntPtr) As RECT
        ' rc starts all zero, so a zero handle or a failed call returns an empty rectangle rather
        ' than stale values.
        Dim rc As RECT
        If hwnd <> IntPtr.Zero Then GetWindowRectNative(hwnd, rc)
        Return rc
    End Function

    Public Shared Function GetWindowPlace(hwnd As IntPtr) As WINDOWPLACEMENT
        ' With a zero handle only length is set; every other field stays zero, so showCmd reads as
        ' Hide.
        Dim wp As New WINDOWPLACEMENT With {.length = Marshal.SizeOf(GetType(WINDOWPLACEMENT))}
        If hwnd <> IntPtr.Zero Then GetWindowPlacement(hwnd, wp)
        Return wp
    End Function

    ''' <summary>
    ''' Sets the window's normal (restored) rectangle and show state in one call.
    ''' </summary>
    Public Shared Function SetWindowPlace(hwnd As IntPtr, rc As RECT, cmd As SW) As Boolean
        If hwnd = IntPtr.Zero Then Return False
        ' Reading first keeps length and the minimized and maximized positions; clearing flags
        ' drops any flags that were read back.
        Dim wp As WINDOWPLACEMENT = GetWindowPlace(hwnd)
        wp.flags = 0
        wp.showCmd = cmd
        wp.normalPosition = rc
        Return SetWindowPlacement(hwnd, wp)
    End Function

    Public Shared Function GetWindowText(hwnd As IntPtr) As String
        If hwnd = IntPtr.Zero Then Return String.Empty
        ' The length plus one leaves room for the terminating null: a title of 5 characters gets
        ' capacity 6, passed as maxCount, so the whole title fits.
        Dim sb As New StringBuilder(GetWindowTextLength(hwnd) + 1)
        GetWindowTextNative(hwnd, sb, sb.Capacity)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' All descendants of parent whose window class is className (case-insensitive), in Z order.
    ''' </summary>
    Public Shared Function GetChildWindows(parent As IntPtr, className As String) As List(Of IntPtr)
        Dim found As New List(Of IntPtr)
        If parent = IntPtr.Zero Then Return found
        ' Window class names are at most 256 characters, so one buffer, cleared for each window,
        ' serves every callback.
        Dim sb As New StringBuilder(256)
        ' EnumChildWindows visits children of children too, so the result covers every descendant;
        ' the lambda returns True so the walk never stops early, and it runs synchronously, so
        ' found is complete when the call returns.
        EnumChildWindows(parent, Function(h, l)
                                     sb.Clear()
                                     GetClassName(h, sb, sb.Capacity)
                                     If String.Equals(sb.ToString, className, StringComparison.OrdinalIgnoreCase) Then found.Add(h)
                                     Return True
                                 End Function, IntPtr.Zero)
        Return found
    End Function

    Public Shared Function GetMonitorHandles() As List(Of IntPtr)
        Dim found As New List(Of IntPtr)
        ' A null device context and clip rectangle enumerate every display monitor; rc is not
        ' used, only the handles are kept.
        EnumDisplayMonitors(IntPtr.Zero, IntPtr.Zero, Function(hm As IntPtr, hdc As IntPtr, ByRef rc As RECT, l As IntPtr)
                                                          found.Add(hm)
                                                          Return True
                                                      End Function, IntPtr.Zero)
        Return found
    End Function

    Public Shared Function GetNearestMonitorWorkArea(hwnd As IntPtr) As RECT
        ' The handle comes from the nearest-monitor option, so WorkArea always receives a monitor.
        Return WorkArea(MonitorFromWindow(hwnd, MONITOR_DEFAULTTONEAREST))
    End Function

    Public Shared Function GetNearestMonitorWorkArea(pt As PT) As RECT
        Return WorkArea(MonitorFromPoint(pt, MONITOR_DEFAULTTONEAREST))
    End Function

    Private Shared Function WorkArea(hMonitor As IntPtr) As RECT
        ' cbSize is set to this structure's size, so only these fields are filled. The return
        ' value is ignored, and a failed call leaves rcWork all zero.
        Dim mi As New MONITORINFO With {.cbSize = Marshal.SizeOf(GetType(MONITORINFO))}
        GetMonitorInfo(hMonitor, mi)
        Return mi.rcWork
    End Function

    Public Shared Function GetDpiForNearestMonitor(hwnd As IntPtr) As Integer
        Dim dpiX, dpiY As UInteger
        ' Only the horizontal value is returned; if the call fails, dpiX stays 0 and so does the
        ' result.
        GetDpiForMonitor(MonitorFromWindow(hwnd, MONITOR_DEFAULTTONEAREST), 0, dpiX, dpiY)
        Return CInt(dpiX)
    End Function

    Public Shared Function SetThreadDpiAwarenessContext(ctx As DPI_AWARENESS_CONTEXT) As IntPtr
        ' The negative enum value becomes a pseudo-handle; for example -3 is passed as IntPtr(-3).
        ' The previous thread context is returned as a raw handle.
        Return SetThreadDpiAwarenessContextNative(New IntPtr(ctx))
    End Function

    ''' <summary>
    ''' Places hwnd after insertAfter in the Z order without moving or sizing it; activate also
    ''' activates the window.
    ''' </summary>
    Public Shared Function SetZorder(hwnd As IntPtr, insertAfter As IntPtr, activate As Boolean) As Boolean
        If hwnd = IntPtr.Zero Then Return False
        ' The zero coordinates and size are ignored because of NOMOVE and NOSIZE. With activate
        ' False the flags are &H2 Or &H1 Or &H10, which is &H13.
        Return SetWindowPos(hwnd, insertAfter, 0, 0, 0, 0, SWP.NOMOVE Or SWP.NOSIZE Or If(activate, 0, SWP.NOACTIVATE))
    End Function

    Public Shared Function SetTopMost(hwnd As IntPtr) As Boolean
        ' The topmost variants put the window in the always-on-top band and activate it.
        Return SetZorder(hwnd, HWND_TOPMOST, True)
    End Function

    Public Shared Function SetTopLess(hwnd As IntPtr) As Boolean
        ' NOTOPMOST takes the window out of the topmost band and places it above all other
        ' windows.
        Return SetZorder(hwnd, HWND_NOTOPMOST, True)
    End Function

    Public Shared Function SetTopMostNoActivate(hwnd As IntPtr) As Boolean
        ' These two variants change the band without activating, so keyboard focus stays where it
        ' was.
        Return SetZorder(hwnd, HWND_TOPMOST, False)
    End Function

    Public Shared Function SetTopLessNoActivate(hwnd As IntPtr) As Boolean
        Return SetZorder(hwnd, HWND_NOTOPMOST, False)
    End Function

    ''' <summary>
    ''' The class name of the window that has the keyboard focus, or "NUL" when none has.
    ''' </summary>
    Public Shared Function GetFocusClassName() As String
        ' GetFocus only reports a window attached to the calling thread's message queue, so focus
        ' held by another thread also reads as "NUL".
        Dim h As IntPtr = GetFocus()
        If h = IntPtr.Zero Then Return "NUL"
        Dim sb As New StringBuilder(256)
        GetClassName(h, sb, sb.Capacity)
        Return sb.ToString
    End Function

    Public Shared Sub SendEsc()
        ' A key-down and then a key-up are synthesized, so the receiving window sees one full
        ' Escape press; the input goes to whichever window has keyboard focus.
        keybd_event(VK_ESCAPE, 0, 0, IntPtr.Zero)
        keybd_event(VK_ESCAPE, 0, KEYEVENTF_KEYUP, IntPtr.Zero)
    End Sub

    ''' <summary>
    ''' Moves the floating task pane, the top-level MsoCommandBar window captioned title, to pos.
    ''' </summary>
    Public Shared Function MoveCTP(title As String, pos As System.Windows.Point) As Boolean
        ' A floating task pane is a top-level window of class MsoCommandBar whose title is the
        ' pane caption; a zero handle means no such pane is open.
        Dim h As IntPtr = FindTopWindow("MsoCommandBar", title)
        If h = IntPtr.Zero Then Return False
        ' The size and Z order are kept and the pane is not activated. The WPF point is passed as
        ' raw screen pixels, and CInt rounds halves to even, so 10.5 becomes 10.
        Return SetWindowPos(h, IntPtr.Zero, CInt(pos.X), CInt(pos.Y), 0, 0, SWP.NOSIZE Or SWP.NOZORDER Or SWP.NOACTIVATE)
    End Function
#End Region

#Region "gdi32"
    <DllImport("gdi32.dll")> Public Shared Function DeleteObject(h As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function
    <DllImport("gdi32.dll")> Private Shared Function GetDeviceCaps(hdc As IntPtr, index As Integer) As Integer
    End Function

    ''' <summary>
    ''' The screen's logical DPI. Where the Windows DLLs are missing, 96, the DPI of an unaware
    ''' process, as DpiHelper's defaults assume.
    ''' </summary>
    Public Shared Function LogicalDPI() As Integer
        ' GetDC with a zero handle gets the whole screen's device context; the inner Finally
        ' releases it even if GetDeviceCaps throws.
        Try
            Dim hdc As IntPtr = GetDC(IntPtr.Zero)
            Try
                Return GetDeviceCaps(hdc, LOGPIXELSX)
            Finally
                ReleaseDC(IntPtr.Zero, hdc)
            End Try
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return 96
        End Try
    End Function
#End Region

#Region "shcore"
    ''' <summary>
    ''' Both functions return an HRESULT, where zero means success; setting the process awareness
    ''' fails once the awareness is already fixed for the process.
    ''' </summary>
    <DllImport("shcore.dll")> Public Shared Function GetProcessDpiAwareness(hProcess As IntPtr, ByRef value As PROCESS_DPI_AWARENESS) As Integer
    End Function
    <DllImport("shcore.dll")> Public Shared Function SetProcessDpiAwareness(value As PROCESS_DPI_AWARENESS) As Integer
    End Function
    <DllImport("shcore.dll")> Private Shared Function GetDpiForMonitor(hMonitor As IntPtr, dpiType As Integer, ByRef dpiX As UInteger, ByRef dpiY As UInteger) As Integer
    End Function
#End Region

#Region "dwmapi"
    ''' <summary>
    ''' Attribute identifier and corner-preference values passed to DwmSetWindowAttribute.
    ''' </summary>
    Private Const DWMWA_WINDOW_CORNER_PREFERENCE As Integer = 33
    Private Const DWMWCP_DEFAULT As Integer = 0
    Private Const DWMWCP_DONOTROUND As Integer = 1

    <DllImport("dwmapi.dll")> Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, attribute As Integer, ByRef value As Integer, size As Integer) As Integer
    End Function

    ''' <summary>
    ''' Windows 11: square (True) or the default rounded (False) window corners. caller is a trace
    ''' tag.
    ''' </summary>
    Public Shared Sub DwmSquareCorners(hwnd As IntPtr, square As Boolean, caller As String)
        If hwnd = IntPtr.Zero Then Return
        Dim pref As Integer = If(square, DWMWCP_DONOTROUND, DWMWCP_DEFAULT)
        ' The size 4 is the byte size of the Integer value passed by reference.
        Dim hr As Integer = DwmSetWindowAttribute(hwnd, DWMWA_WINDOW_CORNER_PREFERENCE, pref, 4)
        ' A failing HRESULT is only traced, never raised, so callers cannot tell whether the
        ' corners changed; X8 prints it as eight hex digits.
        If hr <> 0 Then TT("DWM", $"{caller}:SquareCorners({square}) hr={hr:X8}")
    End Sub
#End Region

#Region "kernel32"
    ''' <summary>
    ''' SetLastError lets a caller read the Win32 error through Marshal.GetLastWin32Error after a
    ''' False result.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function GetVolumeInformation(root As String, volName As StringBuilder, volNameSize As Integer, ByRef serial As UIntPtr,
                                                maxComponentLength As UIntPtr, fsFlags As UIntPtr, fsName As StringBuilder, fsNameSize As Integer) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function
#End Region

End Class
