''' <summary>
''' Holds shared constants and a check that disallows diagnostics while a process named procmon
''' runs.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class CompilerUtils
    Friend Const VFULL As String = "ALSTO2TPE4ZCXK5VALJBW"
    Friend Const VPREF As String = "2222222;Z3VED24;CTCE2II"
    Friend Const Switch As Boolean = False
    Friend Const Editor As System.ComponentModel.EditorBrowsableState = System.ComponentModel.EditorBrowsableState.Never
    Friend Shared Function DiagnosticsAllowed() As Boolean
        ' The array Length converts to Boolean, so any matching process, one or more, returns
        ' False.
        If System.Diagnostics.Process.
           GetProcessesByName("procmon").
           Length Then
            Return False
        Else
            Return True
        End If
    End Function
End Class
