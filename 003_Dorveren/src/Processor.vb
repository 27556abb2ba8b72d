Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Joins the console to the library: holds the Batch the settings go to, owns the Excel instance it
''' starts (never in the constructor, which runs before the licence check), and prints the Batch's
''' feedback and writes it to the log= file.
''' </summary>
Public Class Processor

    Public WithEvents Batch As New Interop.Batch(Nothing)

    Private xlApp As Excel.Application
    ''' <summary>Set once Run&amp;Show has shown a result: Close then leaves Excel to the user.</summary>
    Private shown As Boolean

    ''' <summary>True while a progress line is open, so the next text needs a line feed first.</summary>
    Public Property needFeed As Boolean

    Public Sub Compare(save As Boolean)
        Start()
        Batch.IsCancelled = False
        Dorveren.Application.InteropInstance.RunBatch(Batch, save)
        EndLine()
    End Sub

    ''' <summary>Runs the first pair and shows it. XIT: the console exits afterwards.</summary>
    Public Function RunAndShow(XIT As Boolean) As Boolean
        Start()
        Batch.IsCancelled = False
        shown = Dorveren.Application.InteropInstance.RunAndShow(Batch)
        EndLine()
        Return shown
    End Function

    Public Sub View()
        Console.WriteLine(Batch)
    End Sub

    ''' <summary>Lists the matched pairs, then the files on one side only.</summary>
    Public Sub Files()
        Dim pairs = Batch.GetFiles()
        Console.WriteLine("Matched files ({0}):", pairs.Length)
        For Each p In pairs
            Console.WriteLine("   " & p.Replace(vbTab, vbTab & "<=> "))
        Next
        Dim others = Batch.GetFiles(SideID.src).Concat(Batch.GetFiles(SideID.tgt)).ToArray
        If others.Length = 0 Then Return
        Console.WriteLine("Unmatched files ({0}):", others.Length)
        For Each f In others
            Console.WriteLine("   " & f.Trim)
        Next
    End Sub

    Public Sub ShowXML()
        Console.WriteLine(Batch.TemplateXML)
    End Sub

    ''' <summary>Starts the owned Excel, connects the library to it and loads the add-in macros.</summary>
    Public Sub Start()
        If xlApp IsNot Nothing Then Return
        xlApp = New Excel.Application
        Try
            Dorveren.Application.Instance.ExcelInstance = xlApp
        Catch
            Close(False)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Disconnects and quits the owned Excel; with leave (or after Run&amp;Show) it stays open for the
    ''' user. Safe to call twice and from two threads (Ctrl-C and ProcessExit).
    ''' </summary>
    Public Sub Close(leave As Boolean)
        Dim x = Threading.Interlocked.Exchange(xlApp, Nothing)
        If x Is Nothing Then Return
        Try
            If Not (leave OrElse shown) Then My.Macros.Unload()
            Dorveren.Application.Instance.ExcelInstance = Nothing
            If leave OrElse shown Then x.Visible = True Else x.Quit()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    Public Sub XLShow()
        If xlApp Is Nothing Then Console.WriteLine("No Excel instance loaded.") Else xlApp.Visible = True
    End Sub

    Public Sub XLHide()
        If xlApp Is Nothing Then Console.WriteLine("No Excel instance loaded.") Else xlApp.Visible = False
    End Sub

    Private Sub Batch_Progress(perc As Double) Handles Batch.Progress
        Console.Write(vbCr & "   {0,4:P0}", perc)
        needFeed = True
    End Sub

    Private Sub Batch_Feedback(type As Interop.FeedbackType, text As String) Handles Batch.Feedback
        If type = Interop.FeedbackType.warning OrElse type = Interop.FeedbackType.error Then text = type.ToString.ToUpper & ": " & text
        Write(text)
    End Sub

    Private Sub Batch_ProjectComplete() Handles Batch.ProjectComplete
        With Batch.CurrentProject.Results
            Write(String.Format("   {0,-30}{1}{2} contents, {3} values, {4} formats, {5}/{6} missing rows, {7}/{8} missing columns",
                                "Differences:", vbTab, .DifferentContents, .DifferentValues, .DifferentFormats,
                                .MissingRows(SideID.src), .MissingRows(SideID.tgt), .MissingCols(SideID.src), .MissingCols(SideID.tgt)))
        End With
    End Sub

    ''' <summary>Prints a line and appends it to the log= file, when one is set.</summary>
    Private Sub Write(text As String)
        EndLine()
        Console.WriteLine(text)
        If String.IsNullOrEmpty(Batch.Log()) Then Return
        Try
            IO.File.AppendAllText(Batch.Log(True), $"{Now:yyyy-MM-dd HH:mm:ss}{vbTab}{text}{vbCrLf}")
        Catch ex As Exception
            Console.WriteLine("Log: " & ex.Message)
        End Try
    End Sub

    Private Sub EndLine()
        If needFeed Then Console.WriteLine()
        needFeed = False
    End Sub

End Class
