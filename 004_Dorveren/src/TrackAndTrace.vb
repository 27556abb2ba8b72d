' Writes diagnostic messages to the registry, to a TraceSource with console and temp-file
' listeners, or to both, depending on a flag value read from the current user's registry. Start
' must run first: it sets the shared Targets, clears the previous run's registry entries and file,
' and builds the trace source. Until then Targets is None and Log does nothing. Log sends each
' message to the enabled targets, and Close flushes and closes the source.
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices

Public Module TrackTraceHelper
    Public Sub TT(source As String, msg As String)
        TrackAndTrace.Log(source, msg)
    End Sub
    Public Sub TT(source As String, msgMask As String, ParamArray args() As Object)
        ' Formatting runs before Log, so a mask that does not match its arguments throws here
        ' rather than inside Log's handler.
        Dim msg As String = String.Format(msgMask, args)
        TrackAndTrace.Log(source, msg)
    End Sub

End Module

<ComVisible(False), Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
Public Class TrackAndTrace
    <ComVisible(False), Flags()>
    Public Enum TraceTargets
        None = 0
        Registry = 1
        Trace = 2
        [Event] = 4
        Full = 7
    End Enum

    Const sREGKEY As String = "Software\Dorveren\Dorveren 11\11.0"
    Const sLOGKEY As String = "Software\Dorveren\Dorveren 11\Trace"

    Public Shared ReadOnly Property Source As System.Diagnostics.TraceSource

    Public Shared ReadOnly Property Targets As TraceTargets

    Public Shared ReadOnly Property LogPath As String

    Public Shared Sub Start()
        Dim sb As String = ""
        Dim clvl As System.Diagnostics.SourceLevels
        Try
            Using key As RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sREGKEY)
                If key IsNot Nothing Then
                    ' A missing key leaves Targets at None, so nothing is logged; a parse failure
                    ' is swallowed by the empty Catch, which keeps whatever was assigned before
                    ' it.
                    _Targets = Integer.Parse(key.GetValue("TraceTargets", "2"))
                    If _Targets <> TraceTargets.None Then
                        clvl = Integer.Parse(key.GetValue("TraceLevel", "15"))
                    End If
                End If
            End Using
        Catch
        End Try

        If Targets.HasFlag(TraceTargets.Registry) Then
            Try
                ' False keeps a missing key from throwing; deleting and then recreating leaves an
                ' empty key for this run's entries.
                Microsoft.Win32.Registry.CurrentUser.DeleteSubKey(sLOGKEY, False)
                Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sLOGKEY)
            Catch ex As Exception
                ' Failures are collected and reported as a single Error entry once setup is done.
                sb &= vbLf & "reg" & vbTab & ex.Message
            End Try
        End If

        If Targets.HasFlag(TraceTargets.Trace) Then
            ' The With clause replaces the switch built from clvl with a SourceSwitch that uses the
            ' same level.
            _Source = New System.Diagnostics.TraceSource("TT", clvl) With {.Switch = New System.Diagnostics.SourceSwitch("SS", clvl.ToString())}
            _LogPath = Path.Combine(Path.GetTempPath, "Dorveren_Trace.log")
            Try
                ' Removes the previous run's file so each run starts a fresh log; a failed delete
                ' is ignored and setup continues.
                If System.IO.File.Exists(LogPath) Then System.IO.File.Delete(LogPath)
            Catch ex As Exception
            End Try
            _Source.Listeners.Add(New System.Diagnostics.ConsoleTraceListener)
            _Source.Listeners.Add(New System.Diagnostics.TextWriterTraceListener(LogPath, "logwriter"))
            System.Diagnostics.Trace.AutoFlush = True
        End If

        If sb.Length > 0 Then
            ' Logged only after setup, so the message can reach the targets that were just
            ' configured.
            Log("TrackTrace", sb, System.Diagnostics.TraceEventType.Error)
        Else
            Log("TrackAndTrace", "Started")
        End If
    End Sub

    Public Shared Sub Close()
        ' Logged before the source is closed, so the message still reaches the listeners.
        Log("TrackAndTrace", "Closing")
        If Source IsNot Nothing Then
            Source.Flush()
            Source.Close()
        End If
    End Sub

    ''' <summary>Log a message to the logfile.</summary>
    ''' <param name="source">Source of the message.</param>
    ''' <param name="message">Message to store in the log file.</param>
    Public Shared Sub Log(source As String, message As String,
                          Optional lvl As System.Diagnostics.TraceEventType = System.Diagnostics.TraceEventType.Information)
        Try
            ' Returns before touching either target when Start found no settings; an exception
            ' from either target is printed to the console with a TT: prefix and does not reach
            ' the caller.
            If Targets = TraceTargets.None Then Return

            If Targets.HasFlag(TraceTargets.Registry) Then LogRegistry(source & "|" & message)
            If Targets.HasFlag(TraceTargets.Trace) Then LogTrace($"{source,-32}: {message}", lvl)
        Catch ex As Exception
            Console.WriteLine("TT:" & ex.Message)
        End Try
    End Sub

    Private Shared Sub LogRegistry(msg As String)
        ' If the trace key is missing, OpenSubKey yields Nothing, and the resulting exception is
        ' caught by Log's handler.
        Using key As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(sLOGKEY, True)
            ' The timestamp is the value name, so an equal stamp would overwrite an entry. The
            ' spin repeats until the clock gives a stamp that is not yet in use.
            Dim stamp As String = GetTimeStamp
            While key.GetValue(stamp) IsNot Nothing
                Threading.Thread.SpinWait(1000)
                stamp = GetTimeStamp
            End While
            key.SetValue(stamp, msg, RegistryValueKind.String)
        End Using
    End Sub

    Private Shared Sub LogTrace(msg As String, lvl As System.Diagnostics.TraceEventType)
        ' Does nothing until Start has built the source; the event id is always 1.
        If Source IsNot Nothing Then Source.TraceEvent(lvl, 1, $"{GetTimeStamp} : {msg}")
    End Sub

    Private Shared Function GetTimeStamp() As String
        ' Local time with six fractional digits; the year-first, fixed-width form makes registry
        ' value names sort in time order.
        GetTimeStamp = Now.ToString("yyyy-MM-dd HH:mm:ss.ffffff")
    End Function

End Class
