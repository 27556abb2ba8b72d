' Caches DPI information for the process, the calling thread and the window whose handle comes
' from My.Globals.xl, along with the system DPI. The shared constructor fills the cache through
' Refresh, which resets every value to an unaware default and then calls newer APIs only when the
' reported OS version is high enough. Cached values stay stale until Refresh is called again.
' WindowDPI and IsMultiMon query the system on each call, and Information gathers everything into
' a multi-line text.
Namespace Wpf
Friend Class DpiHelper
    ''' <summary>
    ''' Typed as Object, so the &gt;= comparisons with Environment.OSVersion.Version are resolved by
    ''' late binding.
    ''' </summary>
    Friend Shared Win81 As Object = New Version("6.3")
    Friend Shared Win10_1607 As Object = New Version("10.0.14393")

    Private Shared _ProcessAwareness As NativeMethods.PROCESS_DPI_AWARENESS
    Private Shared _ExcelAwareness As NativeMethods.DPI_AWARENESS
    Private Shared _ThreadAwareness As NativeMethods.DPI_AWARENESS

    Private Shared _SystemDPI As Int32

    Shared Sub New()
        DpiHelper.Refresh()
    End Sub

    Public Shared Sub Refresh()
        _ProcessAwareness = NativeMethods.PROCESS_DPI_AWARENESS.PROCESS_DPI_UNAWARE
        _ThreadAwareness = NativeMethods.DPI_AWARENESS.DPI_AWARENESS_UNAWARE
        _ExcelAwareness = NativeMethods.DPI_AWARENESS.DPI_AWARENESS_UNAWARE
        _SystemDPI = NativeMethods.LogicalDPI()

        If Environment.OSVersion.Version >= Win81 Then
            Try
                ' IntPtr.Zero asks about the current process; if the call fails, the unaware
                ' default stays.
                NativeMethods.GetProcessDpiAwareness(IntPtr.Zero, _ProcessAwareness)
            Catch ex As Exception

            End Try
        End If

        If Environment.OSVersion.Version >= Win10_1607 Then
            ' One Try covers all three calls, so a failure skips the rest: if the thread query
            ' throws, the system DPI is already updated but the window awareness stays unaware.
            Try
                _SystemDPI = CInt(NativeMethods.GetDpiForSystem())
                _ThreadAwareness = NativeMethods.GetAwarenessFromDpiAwarenessContext(NativeMethods.GetThreadDpiAwarenessContext())
                _ExcelAwareness = NativeMethods.GetAwarenessFromDpiAwarenessContext(NativeMethods.GetWindowDpiAwarenessContext(My.Globals.xl.Handle))
            Catch ex As Exception

            End Try
        End If
    End Sub

    Public Shared Function Information() As String

        Information = $"version : {Environment.OSVersion.Version}
process : {ProcessAwareness.ToDescription}
thread  : {ThreadAwareness.ToDescription}
excel   : {ExcelAwareness.ToDescription}
excelPM : {ExcelIsPerMonitorAware}
threadPM: {ThreadIsPerMonitorAware}
sysdpi  : {SystemDPI}
xlsdpi  : {WindowDPI(My.Globals.xl.Handle)}"

    End Function

    Public Shared ReadOnly Property IsMultiMon As Boolean
        Get
            Return NativeMethods.GetMonitorHandles().Count > 1
        End Get
    End Property

    Public Shared ReadOnly Property ProcessAwareness As NativeMethods.PROCESS_DPI_AWARENESS
        Get
            Return _ProcessAwareness
        End Get
    End Property
    Public Shared ReadOnly Property ExcelAwareness As NativeMethods.DPI_AWARENESS
        Get
            Return _ExcelAwareness
        End Get
    End Property
    Public Shared ReadOnly Property ThreadAwareness As NativeMethods.DPI_AWARENESS
        Get
            Return _ThreadAwareness
        End Get
    End Property

    Public Shared ReadOnly Property ExcelIsPerMonitorAware As Boolean
        Get
            Return ExcelAwareness = NativeMethods.DPI_AWARENESS.DPI_AWARENESS_PER_MONITOR_AWARE
        End Get
    End Property
    Public Shared ReadOnly Property ThreadIsPerMonitorAware As Boolean
        Get
            Return ThreadAwareness = NativeMethods.DPI_AWARENESS.DPI_AWARENESS_PER_MONITOR_AWARE
        End Get
    End Property
    Public Shared ReadOnly Property SystemDPI As Int32
        Get
            Return _SystemDPI
        End Get
    End Property
    Public Shared ReadOnly Property WindowDPI(h As IntPtr) As Int32
        Get
            Try
                ' get the per-screen DPI for xls window (win 1607+)
                If Environment.OSVersion.Version >= Win10_1607 Then
                    ' Three tiers: 10.0.14393 or later asks for the window's own DPI, 6.3 up to
                    ' that version asks for the nearest monitor's DPI, and older versions or any
                    ' exception fall back to the cached system DPI.
                    Return CInt(NativeMethods.GetDpiForWindow(h))
                Else
                    ' get the dpi for the monitor containing the xls window
                    If Environment.OSVersion.Version >= Win81 Then
                        Return NativeMethods.GetDpiForNearestMonitor(h)
                    End If
                End If
            Catch ex As Exception

            End Try
            Return _SystemDPI
        End Get
    End Property

End Class
End Namespace
