' Runs a console front end that configures and drives a shared Processor, whose Batch holds the
' settings and whose methods do the compare work. Main checks the license edition, prepares the
' console and installs exit and Ctrl-C hooks, then applies command-line arguments through
' ProcessArgs and ProcessArg. After that it loops in GetInput, where ProcessInp turns each typed
' command into a Processor call or a setting change. Environment.ExitCode is shared state: any
' nonzero value makes Done true and ends the input loop. Shutdown is reached from process exit,
' fatal errors and console close, and it runs its cleanup only once.
Imports System.Runtime.InteropServices
Imports System.Text
Public Class Program

    ''' <summary>
    ''' Windows console API imports; the enum values are the control codes the system passes to the
    ''' registered handler.
    ''' </summary>
    Private Class NativeMethods

        <DllImport("kernel32.dll", EntryPoint:="SetConsoleCtrlHandler")> _
        Friend Shared Function SetConsoleCtrlHandler(ByVal HandlerRoutine As ConsoleCtrlDelegate, ByVal Add As Boolean) As Boolean
        End Function

        Friend Enum CtrlTypes As UInteger
            CTRL_C_EVENT = 0
            CTRL_BREAK_EVENT = 1
            CTRL_CLOSE_EVENT = 2
            CTRL_LOGOFF_EVENT = 5
            CTRL_SHUTDOWN_EVENT = 6
        End Enum

        Friend Delegate Function ConsoleCtrlDelegate(ByVal CtrlType As CtrlTypes) As Boolean

    End Class

    ''' <summary>
    ''' Kept in a shared field so the delegate handed to native code stays reachable for the whole
    ''' run; a collected delegate would leave Windows calling a dead callback.
    ''' </summary>
    Private Shared ccHandler As NativeMethods.ConsoleCtrlDelegate

    ''' <summary>
    ''' Single Processor shared by every command; Shutdown sets it to Nothing.
    ''' </summary>
    Private Shared prc As Processor = New Processor
    <STAThread>
    Public Shared Sub Main(ByVal cmdArgs As String())
        ' License probe mode: runs before any console setup and exits at once with code 0 for a
        ' Developer edition or 9 otherwise, so a calling script can test the result.
        If cmdArgs?.Length = 1 AndAlso cmdArgs(0).Equals("checklic", StringComparison.InvariantCultureIgnoreCase) Then
            Environment.ExitCode = If(prc.Batch.BaseApp.License.Edition = Licensing.Editions.Developer, 0, 9)
            Console.WriteLine($"CheckLic:{Environment.ExitCode} Not a valid Developer license.")
            Environment.Exit(Environment.ExitCode)
        End If
        InitConsole()

        ' Any edition other than Developer stops here with exit code 9 after a pause for the user.
        If prc.Batch.BaseApp.License.Edition <> Licensing.Editions.Developer Then
            Console.WriteLine("Developer License is required to run this utility")
            Console.WriteLine("Press any to exit.")
            Console.ReadLine()
            Environment.ExitCode = 9
            Return
        End If

        ' A carriage return, 60 spaces and another carriage return blank the current console line.
        Console.Write(vbCr & StrDup(60, " ") & vbCr)
        Try
            ' With arguments, the settings are applied and listed, and commands may run; without
            ' them, only the current batch is printed before the prompt.
            If cmdArgs.Length > 0 Then

                ProcessArgs(cmdArgs)

            Else
                Console.WriteLine(prc.Batch)

            End If
            Console.WriteLine()
            GetInput()

        Catch ex As Exception
            Console.WriteLine("ERROR:" & vbCrLf & ex.Message)
            Console.WriteLine()
            Console.WriteLine("Paused. Press Any Key to exit")
            Console.ReadLine()
        Finally
            ' Every path out of Main ends here, and Environment.Exit raises ProcessExit, so
            ' OnProcessExit runs Shutdown.
            Environment.Exit(Environment.ExitCode)
        End Try
    End Sub

    Public Shared Sub InitConsole()
        ' Errors are ignored so that resizing failures, for example when output is redirected or
        ' the screen is too small, do not stop startup.
        On Error Resume Next
        Console.Title = "Dorveren 11"
        ' The window is made at least 140 by 40 and the buffer at least 720 rows. The buffer
        ' height is never below the window height, which the console requires.
        Console.SetWindowSize(Math.Max(140, Console.WindowWidth), Math.Max(40, Console.WindowHeight))
        Console.SetBufferSize(Math.Max(140, Console.WindowWidth), Math.Max(720, Console.WindowHeight))
        API_Color.Set()

        Console.Clear()
        Console.WriteLine(My.Application.Info.Title)
        Console.WriteLine()

        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
        AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf OnProcessExit

        ' Registers OnConsoleCtrl so Ctrl-C and Ctrl-Break cancel the batch instead of killing the
        ' process.
        ccHandler = AddressOf OnConsoleCtrl
        NativeMethods.SetConsoleCtrlHandler(ccHandler, True)
        GC.KeepAlive(ccHandler)

    End Sub

    ''' <summary>
    ''' Polls for input rather than blocking in ReadLine, so the loop can also end when something
    ''' else sets a nonzero ExitCode, such as the console close handler.
    ''' </summary>
    Public Shared Sub GetInput()
        Try
            Console.Write("=> ")
            Dim sInp As String = String.Empty
            ' Leaves when ProcessInp returns False or when Done becomes true through a nonzero
            ' exit code.
            While Not Done
                If Console.KeyAvailable Then
                    sInp = Console.ReadLine()
                    If String.IsNullOrWhiteSpace(sInp) Then
                        Beep()
                        Console.Write(vbCr & "=> ")
                    Else
                        If ProcessInp(sInp) Then
                            Console.Write("=> ")
                            sInp = String.Empty
                        Else
                            Done = True
                        End If
                    End If
                Else
                    If Environment.ExitCode <> 0 Then
                        Done = True
                    End If
                End If
                ' Waits 200 ms per pass so polling does not keep a CPU core busy.
                System.Threading.Thread.Sleep(200)
            End While
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Shared _done As Boolean
    ''' <summary>
    ''' True once _done is set or once any code path sets a nonzero Environment.ExitCode; setting it
    ''' to False cannot clear the second condition.
    ''' </summary>
    Public Shared Property Done As Boolean
        Get
            Return Environment.ExitCode <> 0 OrElse _done
        End Get
        Set(value As Boolean)
            _done = value
        End Set
    End Property
    ''' <summary>
    ''' Returns False only for the exit words or a True result from RunAndShow, which end the input
    ''' loop; any other input, including a failing one, returns True.
    ''' </summary>
    Public Shared Function ProcessInp(ByVal sInp As String) As Boolean

        If String.IsNullOrWhiteSpace(sInp) Then Return True

        Try
            ' Commands match case-insensitively, and most accept a bare, dash or slash form;
            ' "files" has no dash form.
            Select Case sInp.ToLower
                Case "x", "-x", "/x", "exit"
                    Return False

                Case "?", "-?", "/?", "help"
                    ShowUsage()

                Case "!", "-!", "/!", "more"
                    ShowUsageExtended()

                Case "c", "-c", "/c", "comp"
                    prc.Compare(False)

                Case "cs", "-cs", "/cs", "save"
                    prc.Compare(True)

                Case "rs", "-rs", "/rs", "run"
                    ' A True result from RunAndShow is negated to False, which ends the input
                    ' loop.
                    Return Not prc.RunAndShow(False)

                Case "v", "-v", "/v", "view"
                    prc.View()

                Case "f", "/f", "files"
                    prc.Files()

                Case "l", "-l", "/l", "load"
                    prc.Start()

                Case "u", "-u", "/u", "unload"
                    prc.Close(False)

                Case "cls"
                    Console.Clear()

                Case "dir"
                    ShowDirContent("")

                Case "xml"
                    prc.ShowXML()

                Case "xlshow"
                    prc.XLShow()

                Case "xlhide"
                    prc.XLHide()
                Case Else
                    ' "dir " followed by text passes the rest, trimmed, as a path or filter; for
                    ' example "dir src /d" passes "src /d". Anything else is treated as a
                    ' key=value setting.
                    If sInp.ToLower Like "dir *" Then
                        ShowDirContent(sInp.Substring(3).Trim)
                    Else
                        ProcessArg(sInp)
                    End If
            End Select
        Catch ex As Exception
            Console.WriteLine("Error in Processinput:")
            Console.WriteLine(ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Arguments containing "=" are settings and the rest are commands. Settings are all applied
    ''' first; commands run only if every setting succeeded and the batch reports itself valid.
    ''' </summary>
    Public Shared Sub ProcessArgs(ByVal args As String())

        Dim lst = args.ToList
        Dim argv = lst.Where(Function(f) f.Contains("=")).ToList
        Dim cmd = lst.Except(argv).ToList
        Dim idx = 0
        ' dir= is moved to the front and xml= right after it, so they are applied before src=,
        ' tgt= and the rest. For example, "src=a xml=p dir=w c" is applied as dir=w, xml=p, src=a,
        ' followed by the command c.
        Dim sArg = FindArg(argv, "dir=")
        If Not String.IsNullOrEmpty(sArg) Then
            argv.Remove(sArg)
            argv.Insert(idx, sArg)
            idx += 1
        End If

        sArg = FindArg(argv, "xml=")
        If Not String.IsNullOrEmpty(sArg) Then
            argv.Remove(sArg)
            argv.Insert(idx, sArg)
        End If

        Dim success = True

        ' Runs every setting even after one fails, so all invalid ones are reported in one pass.
        For Each sArg In argv
            If Not ProcessArg(sArg) Then success = False
        Next

        If Not success Then Console.WriteLine()

        Console.WriteLine(prc.Batch)
        If success AndAlso cmd.Count <> 0 Then
            If prc.Batch.IsValid() Then


                ' Each command flag is set by an exact, case-insensitive token; for example "C"
                ' and "/c" both select compare.
                Dim XIT = cmd.Any(Function(e) "-x /x x exit".Split().Contains(e, StringComparer.InvariantCultureIgnoreCase))
                Dim compare = cmd.Any(Function(e) "-c /c c comp".Split().Contains(e, StringComparer.InvariantCultureIgnoreCase))
                Dim save = cmd.Any(Function(e) "-cs /cs cs save".Split().Contains(e, StringComparer.InvariantCultureIgnoreCase))
                Dim RUN = cmd.Any(Function(e) "-rs /rs rs run".Split().Contains(e, StringComparer.InvariantCultureIgnoreCase))

                ' Compare and save take priority over run. If run is requested but RunAndShow
                ' returns False, control goes back to Main and the prompt.
                If compare OrElse save Then
                    prc.Compare(save)
                    If XIT Then
                        Environment.Exit(Environment.ExitCode)
                    End If
                ElseIf RUN Then
                    If prc.RunAndShow(XIT) Then
                        Environment.ExitCode = 0
                        Environment.Exit(Environment.ExitCode)
                    End If
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Matches the key at the start of an item, with or without a leading slash or dash. The match
    ''' is case-sensitive, and the first match in list order wins.
    ''' </summary>
    Public Shared Function FindArg(ByVal lst As List(Of String), cmd As String) As String
        Return lst.Find(Function(f) f.StartsWith(cmd) OrElse f.StartsWith("/" & cmd) OrElse f.StartsWith("-" & cmd))
    End Function

    ''' <summary>
    ''' Strips one leading slash or dash, then splits at the first "=" only, so "src=a=b" sets src
    ''' to "a=b". Keys are lowercased, while values are kept as typed.
    ''' </summary>
    Public Shared Function ProcessArg(ByVal sArg As String) As Boolean
        sArg = sArg.Trim()
        If sArg.StartsWith("/") OrElse sArg.StartsWith("-") Then sArg = sArg.Substring(1)

        If sArg.Contains("=") = False Then
            Console.WriteLine("Invalid command '{0}'", sArg)
            Return False
        End If

        Dim idx = sArg.IndexOf("="c)
        Dim sCmd = sArg.Substring(0, idx).ToLowerInvariant
        Dim sVal = sArg.Substring(idx + 1)

        Try
            With prc.Batch
                Select Case sCmd
                    Case "m"
                        ' A non-numeric value makes Int32.Parse throw; the Catch below reports the
                        ' error and returns False.
                        .Match = CType(Int32.Parse(sVal), MatchType)
                        Return True
                    Case "r"
                        .Report = CType(Int32.Parse(sVal), ReportType)
                        Return True
                    Case "h"
                        .Highlight = CType(Int32.Parse(sVal), HighlightType)
                        Return True
                    Case "dir"
                        .Dir = sVal
                        Return True
                    Case "xml"
                        .Xml(False) = sVal
                        Return True
                    Case "src"
                        .Src(False) = sVal
                        Return True
                    Case "tgt"
                        .Tgt(False) = sVal
                        Return True
                    Case "log"
                        .Log(False) = sVal
                        Return True
                    Case "rep"
                        .Rep(False) = sVal
                        Return True
                    Case Else
                        Console.WriteLine("Invalid command '{0}'", sArg)
                        Return False
                End Select
            End With
        Catch ex As Exception
            Console.WriteLine("Command '{0}' produced following error:", sArg)
            Console.WriteLine(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Left-aligns the first column in 8 characters and puts a tab before the description.
    ''' </summary>
    Private Const fmtBase As String = "   {0,-8}" & vbTab & "{1}"
    Private Const fmtLine As String = fmtBase & vbCrLf

    Public Shared Sub ShowUsage()

        Dim sb = New StringBuilder()
        sb.AppendLine("Usage:")
        sb.AppendLine("VELREREN [dir=] src= tgt= [xml=] [rep=] [log=] [Tools] [Commands]")
        sb.AppendLine()
        sb.AppendFormat(fmtLine, "dir=", "Parent folder.  optional. All paths are relative to this parent.")
        sb.AppendFormat(fmtLine, "src=", "Source file(s). required. Use folder or wildcards to compare matched files or 1 to many.")
        sb.AppendFormat(fmtLine, "tgt=", "Target file(s). required. Use folder or wildcards to compare matched files or 1 to many.")
        sb.AppendFormat(fmtLine, "xml=", "Project file.   optional. Use for complex settings and pair selection.")
        sb.AppendFormat(fmtLine, "rep=", "Reports folder. optional.")
        sb.AppendFormat(fmtLine, "log=", "Log file.       optional.")
        sb.AppendLine()
        sb.AppendLine("Tools")
        sb.AppendFormat(fmtLine, "M=", "Matching.  1=AllByName, 2=AllByIndex, -1=FirstByName, -2=FirstByIndex.")
        sb.AppendFormat(fmtLine, "R=", "Report.    0=None, 1=Standard, 2=Hyperlinks, 3=XmlWkb, 4=XmlOnly.")
        sb.AppendFormat(fmtLine, "  ", "           NOTE:use negative values to suppress reports with 0 diffs.")
        sb.AppendFormat(fmtLine, "H=", "Highlight. 0=None, 1=Standard, 2=Clear&Highlight. NOTE:use cmd -cs to save!")
        sb.AppendLine()
        sb.AppendLine("Commands")
        sb.AppendFormat(fmtLine, "c", "Compare.    Starts compare process. Use Ctrl-C or Ctrl-Break to interrupt.")
        sb.AppendFormat(fmtLine, "cs", "Comp&Save.  Starts compare process and saves highlighted or outlined files.")
        sb.AppendFormat(fmtLine, "rs", "Run&Show.   Runs the first set in batch, shows UI and exits.")
        sb.AppendFormat(fmtLine, "x", "Exit.")
        sb.AppendFormat(fmtLine, "f", "Files.      Display the files that will be compared.")
        sb.AppendFormat(fmtLine, "v", "View.       Display the variables.")
        sb.AppendFormat(fmtLine, "!", "More commands..")
        sb.AppendFormat(fmtLine, "?", "Help.")
        sb.AppendLine()
        Console.WriteLine(sb.ToString())
    End Sub
    Public Shared Sub ShowUsageExtended()
        Dim sb = New StringBuilder()
        sb.AppendLine("More commands")
        sb.AppendFormat(fmtLine, "cls", "Clears the screen.")
        sb.AppendFormat(fmtLine, "dir", "Shows content of directory")
        sb.AppendFormat(fmtLine, "xml", "Shows xml content of the template")
        sb.AppendFormat(fmtLine, "l", "Loads excel instance")
        sb.AppendFormat(fmtLine, "u", "Unloads excel instance")
        sb.AppendFormat(fmtLine, "xlShow", "Shows the owned excel instance (if available)")
        sb.AppendFormat(fmtLine, "xlHide", "Hides the owned excel instance (if available)")
        sb.AppendLine()
        Console.WriteLine(sb.ToString())
    End Sub

    ''' <summary>
    ''' A trailing "/d" lists directories instead of files; "/f" or no suffix lists files. The
    ''' remaining text is "", "src", "tgt", an absolute path, or a path relative to the batch Dir.
    ''' </summary>
    Public Shared Sub ShowDirContent(ByVal args As String)
        Dim sPath = args
        Dim fileLook = String.Empty
        Dim getDir As Boolean
        Try

            ' Checks only the suffix; the first matching case wins, and a path with neither suffix
            ' is left unchanged.
            Select Case True
                Case sPath.ToLowerInvariant.EndsWith("/f")
                    sPath = sPath.Substring(0, sPath.Length - 2).Trim
                Case sPath.ToLowerInvariant.EndsWith("/d")
                    getDir = True
                    sPath = sPath.Substring(0, sPath.Length - 2).Trim
            End Select


            Select Case sPath.ToLowerInvariant
                Case ""
                    fileLook = prc.Batch.Dir
                Case "src"
                    fileLook = prc.Batch.Src(True)
                Case "tgt"
                    fileLook = prc.Batch.Tgt(True)
                Case Else
                    If IO.Path.IsPathRooted(sPath) Then
                        fileLook = sPath
                    Else
                        fileLook = IO.Path.Combine(prc.Batch.Dir, sPath)
                    End If
            End Select

        Catch ex As Exception
            ' Any failure while resolving the path falls back to listing the batch Dir.
            fileLook = prc.Batch.Dir
        End Try

        Dim lstNames As IEnumerable(Of String)
        Dim sDir, sFile As String
        Try
            ' The last path segment acts as the search pattern. For example, "C:\w\*.txt" lists
            ' "*.txt" in "C:\w", while a path ending in a separator has an empty segment and lists
            ' everything.
            sDir = IO.Path.GetDirectoryName(fileLook)
            sFile = IO.Path.GetFileName(fileLook)
            If getDir Then
                lstNames = If(sFile.Length = 0,
                     IO.Directory.EnumerateDirectories(sDir),
                     IO.Directory.EnumerateDirectories(sDir, sFile))
            Else
                lstNames = If(sFile.Length = 0,
                     IO.Directory.EnumerateFiles(sDir),
                     IO.Directory.EnumerateFiles(sDir, sFile))
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return
        End Try

        ' Count enumerates the sequence once here, and the loop below enumerates it again.
        If lstNames Is Nothing OrElse lstNames.Count = 0 Then
            Console.WriteLine(If(getDir, "Directory", "File") & " not found.")
            Return
        End If
        Console.WriteLine("Found in {0}:", sDir)
        ' Pauses after each screenful; a 40-row window pauses every 38 names, and Esc stops the
        ' listing.
        Dim nRows = Console.WindowHeight - 2
        Dim rowIdx = 0
        For Each name In lstNames
            rowIdx += 1
            If getDir Then
                Console.WriteLine("   " & IO.Path.GetFileName(name) & "\")
            Else
                Console.WriteLine("   " & IO.Path.GetFileName(name))
            End If
            If nRows > 0 AndAlso rowIdx >= nRows Then
                rowIdx = 0
                Console.Write("** Press any key to continue. Esc to exit.")
                Dim cki = Console.ReadKey(False)
                Console.Write(vbCr & StrDup(60, " ") & vbCr)
                If cki.Key = ConsoleKey.Escape Then Return
            End If

        Next

    End Sub
    ''' <summary>
    ''' Setting prc to Nothing makes later calls do nothing, because several exit paths can reach
    ''' this method.
    ''' </summary>
    Public Shared Sub Shutdown()
        If prc IsNot Nothing Then
            API_Color.Reset()
            prc.Close(False)
            prc = Nothing

        End If
    End Sub

    Private Shared Sub OnProcessExit(sender As Object, e As EventArgs)
        Shutdown()
    End Sub

    ''' <summary>
    ''' A terminating exception exits with code 9 after cleanup; otherwise the process exits with
    ''' code 1 after a pause, without running Shutdown directly.
    ''' </summary>
    Private Shared Sub OnUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        If e.IsTerminating Then
            Console.WriteLine("Unhandled exception. Terminating!")
            Console.WriteLine(e.ExceptionObject.ToString)
            Shutdown()
            Console.ReadLine()
            Environment.Exit(9)
        Else
            Console.WriteLine(e.ExceptionObject.ToString())
            Console.WriteLine("Exiting: Press Enter to continue")
            Console.ReadLine()
            Environment.Exit(1)
        End If
    End Sub

    ''' <summary>
    ''' Returning True tells Windows the event was handled; the default False passes it on to the
    ''' next handler.
    ''' </summary>
    Private Shared Function OnConsoleCtrl(ctrl As NativeMethods.CtrlTypes) As Boolean
        Select Case ctrl
            ' Ctrl-C and Ctrl-Break only set IsCancelled on the batch, so running work can stop
            ' while the process stays alive.
            Case NativeMethods.CtrlTypes.CTRL_BREAK_EVENT, NativeMethods.CtrlTypes.CTRL_C_EVENT
                OnConsoleCtrl = True
                If prc.needFeed Then Console.Write(vbCrLf & "Cancelling...")
                prc.Batch.IsCancelled = True

            ' For close, logoff or shutdown, this path cleans up and sets exit code 9, which also
            ' makes Done true.
            Case NativeMethods.CtrlTypes.CTRL_CLOSE_EVENT, NativeMethods.CtrlTypes.CTRL_LOGOFF_EVENT, NativeMethods.CtrlTypes.CTRL_SHUTDOWN_EVENT
                OnConsoleCtrl = True
                Done = True
                Shutdown()
                Environment.ExitCode = 9

            Case Else

        End Select

    End Function

End Class
