' Runs a batch of workbook comparisons for a host batch object. The host supplies tab-separated
' source/target path pairs, a serialized template project and a report choice, and it receives
' every message and progress value. The constructor deserializes the template once. Compare runs
' Process on every pair, while CompareAndShow runs only the first pair and leaves that project
' open. Process builds a fresh project for each pair from the template, executes it, can save
' marked copies and the report, then closes the project unless it is to be shown. The Project
' field is shared by these methods and the progress handler, and ShutDown releases it along with
' the template.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices

<ComVisible(False)>
Friend Class BatchCompare

    ''' <summary>
    ''' Host interface that supplies the file pairs, template XML and report settings, and receives
    ''' feedback, progress and the current project; every method dereferences it, so none of them
    ''' may run after ShutDown clears it.
    ''' </summary>
    Private batch As _IVelrerenBatch

    ''' <summary>
    ''' Deserialized template whose settings, match options and sheet pairs are copied into each
    ''' pair's project; it stays Nothing if construction failed.
    ''' </summary>
    Private template As Project

    ''' <summary>
    ''' Project for the pair being processed, declared WithEvents so that Project_Progress can
    ''' forward its Progress event; it is reset to Nothing after each pair unless it is kept open
    ''' for showing.
    ''' </summary>
    Private WithEvents Project As Project

    Friend Sub New(batch As _IVelrerenBatch)

        Try
            Me.batch = batch
            ' A failure here is only reported, not rethrown, so the object still exists with
            ' template left Nothing.
            template = Dorveren.Project.DeSerialize(batch.TemplateXML)
        Catch ex As Exception
            batch.OnFeedback(Interop.FeedbackType.error, "Cannot initialize the batch comparer." & vbCrLf & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' With RunShow True, neither the current project nor the template is closed or disposed, so a
    ''' project left open for showing stays usable; only the references held here are dropped.
    ''' </summary>
    Friend Sub ShutDown(Optional RunShow As Boolean = False)

        ' The host's current project is cleared in both modes.
        batch.CurrentProject = Nothing

        If Not RunShow Then 'dispose project

            If Project IsNot Nothing AndAlso Not Project.IsDisposed Then
                Project.Close(True)
                Project.Dispose()
            End If

            template?.Dispose()

        End If

        Project = Nothing

        template = Nothing

        batch = Nothing

    End Sub

    ''' <summary>
    ''' Processes every pair, and Save is passed on to Process. One pair failing does not stop the
    ''' loop, but a cancellation or an unexpected exception ends the whole batch.
    ''' </summary>
    Public Sub Compare(Optional Save As Boolean = False)

        Try

            ' Each entry is "source<TAB>target"; GetFiles called with a side returns that side's
            ' files that were left without a partner.
            Dim pairlist = batch.GetFiles()

            If pairlist.Count = 0 Then
                batch.OnFeedback(Interop.FeedbackType.error, "No filepairs found.")
                Exit Sub
            End If

            ' Argument 0 is a tab, 1 a label left-aligned in 30 characters and 2 a path; e.g.
            ' vbTab, "Source", "a.xlsx" gives three spaces, "Source" plus 24 spaces, a tab, then
            ' "a.xlsx".
            Dim pathFormat = "   {1,-30}{0}{2}"

            Dim srcList = batch.GetFiles(SideID.src)
            Dim tgtList = batch.GetFiles(SideID.tgt)
            If srcList.Length + tgtList.Length > 0 Then
                batch.OnFeedback(Interop.FeedbackType.info, "   Unmatched files:")
                batch.OnFeedback(Interop.FeedbackType.info, $"   {New String("—", 133)}")

                ' Only the first line of each side carries the Source or Target label; later lines
                ' get a blank padded label so the paths stay aligned.
                Dim firstline = True
                For Each src In srcList
                    batch.OnFeedback(Interop.FeedbackType.info, String.Format(pathFormat, vbTab, If(firstline, "Source", ""), src.Trim))
                    firstline = False
                Next

                firstline = True
                For Each tgt In tgtList
                    batch.OnFeedback(Interop.FeedbackType.info, String.Format(pathFormat, vbTab, If(firstline, "Target", ""), tgt.Trim))
                    firstline = False
                Next

                batch.OnFeedback(Interop.FeedbackType.info, vbLf)

            End If

            batch.OnFeedback(Interop.FeedbackType.info, "   Compared files:")
            Dim hasErrors As Boolean
            'errors or not, keep on going!
            For Each paths In pairlist
                ' files(0) is the source and files(1) the target; an entry without a tab makes
                ' files(1) throw, which the general Catch below handles.
                Dim files = paths.Split(vbTab)
                If Not Process(files(0), files(1), Save) Then hasErrors = True
            Next

            If hasErrors = False Then
                batch.OnFeedback(Interop.FeedbackType.info, "Done!")
            Else
                ' With a single failing pair no summary is sent, because Process has already
                ' reported its own error.
                If pairlist.Count > 1 Then
                    batch.OnFeedback(Interop.FeedbackType.error, "Batch has some errors. Please Review.")
                    batch.OnFeedback(Interop.FeedbackType.info, "Done!")
                End If
            End If

        Catch ocx As OperationCanceledException
            ' A cancellation skips the cleanup after the closing label in Process, so the current
            ' pair's project is closed and disposed here instead.
            If Project IsNot Nothing Then
                'cancel attempt to clean up
                batch.OnFeedback(Interop.FeedbackType.info, "Disposing project...")
                Project.UndoOverride = False
                Project.Close(True)
                Project.Dispose()
            End If

            batch.OnFeedback(Interop.FeedbackType.info, "Cancelled!")

        Catch cx As Exception
            ' Outer and inner messages are shown to the user; the full details go to the temp file
            ' whose path DumpError returns.
            Dim msg = "An error occurred in the batch process." & vbCrLf & cx.Message
            If cx.InnerException IsNot Nothing Then
                msg &= vbCrLf & cx.InnerException.Message
            End If
            Dim errfile = DumpError(cx)
            msg &= vbCrLf & "Full exception details saved in " & vbCrLf & errfile
            batch.OnFeedback(Interop.FeedbackType.error, msg)

            ' IsDisposed is checked so that a project already disposed is not closed a second
            ' time.
            If Project IsNot Nothing AndAlso Not Project.IsDisposed Then
                Project.UndoOverride = False
                Project.Close(True)
                Project.Dispose()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Runs only the first pair with Show set, so on success its project stays open and visible;
    ''' returns True only in that case and ignores any further pairs.
    ''' </summary>
    Public Function CompareAndShow() As Boolean

        Try

            Dim pairs = batch.GetFiles()

            If pairs.Count = 0 Then
                batch.OnFeedback(Interop.FeedbackType.error, "No filepairs found.")
                Return False
            End If

            Dim files = pairs.First.Split(vbTab)

            If Process(files(0), files(1), False, True) Then

                batch.OnFeedback(Interop.FeedbackType.info, $"Done:{vbTab}Showing...")

                Return True

            Else
                batch.OnFeedback(Interop.FeedbackType.error, "Something in the batch processing went wrong.")
                Return False

            End If

        Catch ocx As OperationCanceledException
            If Project IsNot Nothing Then
                'cancel attempt to clean up
                batch.OnFeedback(Interop.FeedbackType.info, "Disposing project...")
                Project.UndoOverride = False
                Project.Close(True)
                Project.Dispose()
            End If

            batch.OnFeedback(Interop.FeedbackType.info, "Cancelled!")

        Catch cx As Exception
            Dim msg = "An error occurred in the batch process." & vbCrLf & cx.Message
            If cx.InnerException IsNot Nothing Then
                msg &= vbCrLf & cx.InnerException.Message
            End If
            Dim errfile = DumpError(cx)
            msg &= vbCrLf & "Full exception details saved in " & vbCrLf & errfile
            batch.OnFeedback(Interop.FeedbackType.error, msg)

            If Project IsNot Nothing AndAlso Not Project.IsDisposed Then
                Project.UndoOverride = False
                Project.Close(True)
                Project.Dispose()
            End If

        End Try

        ' Reached only after one of the Catch blocks, since every path through the Try returns.
        Return False

    End Function

    ''' <summary>
    ''' Writes a plain-text dump of the exception (messages, stack, Data entries, source, target
    ''' site and four environment lines) framed by 60-character "=" lines, appends it to
    ''' DorverenBatchErrors.txt in the temp folder and returns that path.
    ''' </summary>
    Public Function DumpError(e As Exception) As String

        Dim sb As New StringBuilder

        Try

            sb.AppendLine()
            sb.AppendLine(New String("="c, 60))
            sb.AppendLine()
            sb.AppendLine("An exception occurred in a Dorveren Batch")
            sb.AppendLine("Time" & vbTab & Now.ToString)
            sb.AppendLine()
            sb.AppendLine("Exception messages:")
            sb.AppendLine("Outer:")
            sb.AppendLine(e.Message)
            sb.AppendLine("Inner:")
            sb.AppendLine(If(e.InnerException Is Nothing, "n/a", e.InnerException.Message))
            sb.AppendLine()
            sb.AppendLine("Stack:")
            sb.AppendLine(e.StackTrace)
            sb.AppendLine()
            sb.AppendLine("Data:")
            If e.Data Is Nothing Then
                sb.AppendLine("n/a")
            ElseIf e.Data.Count = 0 Then
                sb.AppendLine("no data")
            Else
                Dim d = e.Data.GetEnumerator
                While d.MoveNext
                    Dim item = d.Current
                    ' A Data entry whose key or value is Nothing or cannot be converted to text
                    ' becomes a placeholder line instead of ending the dump.
                    Try
                        sb.AppendLine(item.Key.ToString & vbTab & item.Value.ToString)
                    Catch ex As Exception
                        sb.AppendLine("can't dump dataline")
                    End Try
                End While
            End If
            sb.AppendLine()
            sb.AppendLine("Source:")
            sb.AppendLine(If(e.Source, "n/a"))
            sb.AppendLine()
            sb.AppendLine("TargetSite:")
            sb.AppendLine(If(e.TargetSite?.ToString, "n/a"))
            sb.AppendLine()
            sb.AppendLine($"sy:{GetSYInfo()}")
            sb.AppendLine($"xl:{GetXLInfo()}")
            sb.AppendLine($"os:{GetOSInfo()}")
            sb.AppendLine($"rt:{GetRTInfo()}")
            sb.AppendLine(New String("="c, 60))
            sb.AppendLine()

        Catch ex As Exception
            ' If building the text fails, the partial text plus the secondary exception is still
            ' written to the file.
            sb.AppendLine($"dumperror:error:{vbLf}{ex}")
        End Try
        Dim errfile = Path.Combine(Path.GetTempPath, "DorverenBatchErrors.txt")
        ' Errors from writing the file are not caught here and reach the caller, which is itself
        ' inside a Catch.
        File.AppendAllText(errfile, sb.ToString)
        Return errfile

    End Function

    ''' <summary>
    ''' Compares one source/target pair and returns True only if it reaches the end of the With
    ''' block. Failures before execution jump to closing, which disposes the project; exceptions
    ''' from the later steps reach Compare or CompareAndShow.
    ''' </summary>
    Public Function Process(src As String, tgt As String, Optional Save As Boolean = False, Optional Show As Boolean = False) As Boolean

        batch.OnProgress(0)
        batch.OnFeedback(Interop.FeedbackType.info, "   Source".PadRight(33) & vbTab & src & vbCrLf &
                         "   Target".PadRight(33) & vbTab & tgt)
        batch.OnProgress(0.01)

        ' The user's report folder is saved so the per-pair override below can be undone on every
        ' exit path.
        Dim rep = My.Settings.ReportFolder

        Try

            Dorveren.Project.Create()

            ' Any failure while creating, fetching or wrapping the project is reported as a
            ' registration problem and skips to closing.
            Project = My.Globals.sy.ActiveProject

            batch.CurrentProject = Project.ToInterop

        Catch ex As Exception
            batch.OnFeedback(Interop.FeedbackType.error, "BatchCompare:Process:Missing or corrupt OLE registrations. Office and/or Dorveren must be reinstalled.")
            GoTo closing
        End Try

        Try
            With Project

                ' Settings are cloned from the template; only the two file names differ from pair
                ' to pair.
                .Settings.CloneFrom(template.Settings)

                .Files.Source.Name = src
                .Files.Target.Name = tgt

                If Not .Files.IsValid Then
                    batch.OnFeedback(Interop.FeedbackType.error, "Can't load files for this project.")
                    GoTo closing
                End If

                ' For the two XML report types, the batch's report location may replace the user's
                ' ReportFolder for this pair; both the interop and the internal enum values are
                ' accepted.
                Select Case batch.Report
                    Case Interop.ReportType.XmlOnly, Interop.ReportType.XmlWorkbook, ReportType.XmlOnly, ReportType.XmlWorkbook
                        If Not String.IsNullOrEmpty(batch.Rep(False)) Then
                            My.Settings.ReportFolder = batch.Rep(True)
                        End If
                End Select

                .Pairs.MatchInclude = template.Pairs.MatchInclude
                .Pairs.MatchProperty = template.Pairs.MatchProperty
                .Pairs.MatchScope = template.Pairs.MatchScope
                .Pairs.PasswordList = template.Pairs.PasswordList
                Dim hasErrors As Boolean
                ' Template pairs are copied one by one; database pairs carry keys, row and options
                ' instead of worksheet options, and a pair that cannot be added is reported and
                ' flagged while the rest continue.
                If template.Pairs.Count > 0 Then
                    'add pairs from template
                    For Each pair In template.Pairs
                        Try
                            If Not pair.IsDB Then
                                .Pairs.Add(pair.Source.SheetName, pair.Target.SheetName, pair.Source.RangeAddr, pair.Target.RangeAddr, pair.WSOptions, Nothing, Nothing, Nothing)
                            Else
                                .Pairs.Add(pair.Source.SheetName, pair.Target.SheetName, pair.Source.RangeAddr, pair.Target.RangeAddr, Nothing, pair.DBKeys, pair.DBRow, pair.DBOptions)
                            End If
                        Catch ex As Exception
                            hasErrors = True
                            batch.OnFeedback(Interop.FeedbackType.error, $"Pair is invalid: {pair.Source.SheetName} / {pair.Target.SheetName}")
                        End Try
                    Next
                End If
                ' Automatic matching runs only when the template gave no pairs; e.g. if the
                ' template has 2 pairs and both fail, Count is 0 and hasErrors is True, so no
                ' matching is tried and the pair ends with "No matched worksheets".
                If .Pairs.Count = 0 And Not hasErrors Then .Pairs.AddMatched()
                If .Pairs.Count = 0 Then
                    batch.OnFeedback(Interop.FeedbackType.error, "No matched worksheets found.")
                    GoTo closing
                End If

                ' These flags hold only while Execute runs; the Finally resets them even when
                ' Execute throws or is cancelled.
                Application.CalledFromInterop = True
                .IsExecuting = True
                .IsCancelled = False
                Try
                    .Execute(True)
                Finally
                    .IsExecuting = False
                    Application.CalledFromInterop = False
                End Try

                ' Excel is made visible, and pending events are processed both before and after
                ' showing the UI.
                If Show Then
                    My.Globals.xl.Visible = True
                    UI.DoEvents(False, "Process")
                    UI.Show()
                    UI.DoEvents(False, "Process")
                End If

                ' One timestamp serves both the copy paths and the report file name.
                Dim timetag = Now
                If Save Then

                    ' Copies are saved only when the compare marked the workbooks by highlighting
                    ' or outlining.
                    If .Settings.Highlight <> HighlightType.None OrElse .Settings.OutlineIsActive Then

                        Try

                            ' Indexed by SideID and filled by GetAutoSavePaths; an empty entry
                            ' means that side is not saved.
                            Dim savepath = {"", ""}
                            Dim savereport = String.Empty
                            GetAutoSavePaths({.Files(SideID.src).Name, .Files(SideID.tgt).Name}, timetag, savepath)

                            For Each side As SideID In {SideID.src, SideID.tgt}

                                If Not String.IsNullOrEmpty(savepath(side)) Then
                                    ' An existing file stops saving for the remaining side, e.g.
                                    ' if the source copy exists the target is not saved either;
                                    ' the error is reported and the pair can still succeed.
                                    If File.Exists(savepath(side)) Then
                                        Throw New Exception($"File {savepath(side)} exists.")
                                    Else
                                        .Files(side).Workbook.SaveCopyAs(savepath(side))
                                        If String.IsNullOrEmpty(savereport) Then
                                            ' The first saved path gets the "Saved as:" label and
                                            ' later ones blank padding, so both paths line up.
                                            savereport = "   Saved as:".PadRight(33) & vbTab & savepath(side) & vbCrLf
                                        Else
                                            savereport = savereport & "".PadRight(33) & vbTab & savepath(side) & vbCrLf
                                        End If
                                    End If
                                End If

                            Next

                            If Not String.IsNullOrEmpty(savereport) Then
                                batch.OnFeedback(Interop.FeedbackType.info, savereport)
                            End If

                        Catch ex As Exception
                            batch.OnFeedback(Interop.FeedbackType.error, "File save: " & vbCrLf & ex.Message)
                        End Try

                    End If

                End If

                Dim pathFormat = "   {1,-30}{0}{2}"

                Select Case batch.Report 'report type

                    Case Interop.ReportType.XmlOnly, ReportType.XmlOnly
                        If String.IsNullOrEmpty(.ReportXML) Then
                            batch.OnFeedback(Interop.FeedbackType.info, String.Format(pathFormat, vbTab, "Report (XML only) skipped.", vbCrLf))
                        Else
                            batch.OnFeedback(Interop.FeedbackType.info, String.Format(pathFormat, vbTab, "Report (XML only) saved.", .ReportXML & vbCrLf))
                        End If

                    Case Interop.ReportType.XmlWorkbook, ReportType.XmlWorkbook
                        If String.IsNullOrEmpty(.ReportXML) Then
                            batch.OnFeedback(Interop.FeedbackType.info, String.Format(pathFormat, vbTab, "Report (XML workbook) skipped.", vbCrLf))
                        Else
                            If .ReportWorkbook IsNot Nothing Then
                                ' The report workbook is saved beside the XML report under the
                                ' same name with an .xlsx extension, e.g. r.xml becomes r.xlsx.
                                Dim repxl = Path.ChangeExtension(.ReportXML, ".xlsx")
                                .ReportWorkbook.SaveAs(repxl, AddToMru:=False)
                                batch.OnFeedback(Interop.FeedbackType.info, String.Format(pathFormat, vbTab, "Report (XML workbook) saved.", repxl & vbCrLf))
                            End If
                        End If

                    Case Interop.ReportType.Standard, Interop.ReportType.Hyperlinks, ReportType.Standard, ReportType.Hyperlinks 'standard and hyperlink

                        If .ReportWorkbook Is Nothing Then
                            batch.OnFeedback(Interop.FeedbackType.info, String.Format(pathFormat, vbTab, "Report skipped.", vbCrLf))
                        Else
                            Dim dirname = String.Empty
                            Dim fname = String.Empty
                            Dim fpath = String.Empty
                            Try
                                ' If the batch's report location is not an existing directory, it
                                ' is treated as a file path and its folder is used.
                                dirname = batch.Rep(True)
                                If Not Directory.Exists(dirname) Then
                                    dirname = Path.GetDirectoryName(dirname)
                                End If
                                ' Names are lower-cased without extensions, e.g.
                                ' "Dorveren_budget_budget2_(yyyyMMdd-HHmmss).xlsx".
                                fname = String.Format("Dorveren_{0}_{1}_({2}).xlsx", Path.GetFileNameWithoutExtension(src).ToLower, Path.GetFileNameWithoutExtension(tgt).ToLower, timetag.ToString("yyyyMMdd-HHmmss"))
                                fpath = Path.Combine(dirname, fname)
                                .ReportWorkbook.SaveAs(fpath)
                                batch.OnFeedback(Interop.FeedbackType.info, String.Format(pathFormat, vbTab, "Report Saved:", fpath & vbCrLf))
                            Catch ex As Exception
                                ' fpath is still empty here when the failure came before it was
                                ' built.
                                batch.OnFeedback(Interop.FeedbackType.error, String.Format(pathFormat, vbTab, "Report could not be saved.", fpath & vbCrLf))
                            End Try
                        End If

                End Select

                ' The host is notified before Process is set, while the project is still open.
                batch.OnProjectComplete(batch.CurrentProject)

                Process = True

            End With
        Finally
            ' An exception skips closing, so the report folder is restored here as well.
            My.Settings.ReportFolder = rep
        End Try

' Needed for the jump after a failed project creation, which lies outside the Try/Finally that
' restores the folder on the other paths.
closing:
        My.Settings.ReportFolder = rep

        If Project IsNot Nothing Then
            ' The project is kept only when it is to be shown and the run succeeded; it then stays
            ' in the Project field and in batch.CurrentProject until ShutDown.
            If Not Show OrElse Not Process Then
                batch.CurrentProject = Nothing
                Project.UndoOverride = False
                Project.Close(True)
                Project.Dispose()
                Project = Nothing
            End If
        End If

        ' Progress is forced to 1 only for a failed pair.
        If Not Process Then batch.OnProgress(1)

        ' Process is the function's implicit return variable, which stays False unless it was set
        ' at the end of the With block.
        Return Process

    End Function

    ''' <summary>
    ''' Forwards each progress value raised by the current project to the host.
    ''' </summary>
    Private Sub Project_Progress(Perc As Double) Handles Project.Progress

        batch.OnProgress(Perc)

    End Sub

    Private Class PathComparer

        Implements IEqualityComparer(Of String)

        Public Overloads Function Equals(x As String, y As String) As Boolean Implements IEqualityComparer(Of String).Equals
            Return Path.GetFileName(x).Equals(Path.GetFileName(y))
        End Function

        Public Overloads Function GetHashCode(x As String) As Integer Implements IEqualityComparer(Of String).GetHashCode
            Return Path.GetFileName(x).GetHashCode
        End Function
    End Class
End Class
