' Shows an error message in a WPF dialog and offers two ways out: opening a recovery web page, or
' sending a problem report. On load, the dialog hides the overlays, drops the topmost state and
' starts a background task that reads the current user's display name and e-mail. Unloading
' restores the topmost state and focus, and clears the flag that marks an exception as being
' shown. The report path builds a self-submitting HTML page, writes it to the temp folder and
' opens it.
Imports System.DirectoryServices.AccountManagement
Imports System.IO
Imports System.Net
Imports System.Text
Namespace Wpf

Friend Class ErrorDialog
    ''' <summary>
    ''' Filled only by the background task in the Loaded handler; it stays empty if the lookup fails
    ''' or has not finished yet.
    ''' </summary>
    Public Property UsrName As String = String.Empty
    Public Property UsrMail As String = String.Empty
    Public Property LogText As String = String.Empty
    ''' <summary>
    ''' BoxText is what the user sees, while LogText is what the report sends; the caller sets both
    ''' before the dialog loads.
    ''' </summary>
    Public Property BoxText As String = String.Empty

    Private Sub ErrorDialog_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.TextBox_Error.Text = BoxText
        If My.Globals.sy.VersionIsUptodate Then Me.Button_Update.Visibility = System.Windows.Visibility.Collapsed
        ' The principal lookup runs off the UI thread so that a slow directory query cannot stall
        ' the dialog. Any exception is swallowed, so name and mail simply stay empty.
        UI.HideOverlay(SideID.Both) : UI.TopMostKill() : Dim t As New Task(Sub()
                                                                                Try : Using p = UserPrincipal.Current
                                                                                        UsrName = p.DisplayName
                                                                                        UsrMail = p.EmailAddress
                                                                                    End Using
                                                                                Catch ex As Exception
                                                                                End Try
                                                                            End Sub) : t.Start()
    End Sub

    Private Sub ErrorDialog_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        UI.TopMostRestore() : UI.Focus() : UI.IsShowingException = False
    End Sub

    Private Sub Close_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Close()
    End Sub

    Private Sub Update_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim resurl_en As String = "https://www.vendor.example/recover", resurl_de As String = "https://www.vendor-de.example/wiederherstellen"
        ' Only an exact "de" language code selects the German page; any other value falls back to
        ' the English one.
        Dim psi As ProcessStartInfo : Select Case My.Globals.sy.UILanguage
            Case "de" : psi = New ProcessStartInfo(resurl_de)
            Case Else : psi = New ProcessStartInfo(resurl_en)
        End Select
        ' Marking the event handled stops the routed click from bubbling further before the dialog
        ' closes.
        Process.Start(psi) : e.Handled = True : Me.Close()
    End Sub

    Private Sub Report_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim sb As New StringBuilder
        With sb
            .AppendLine("<!doctype html><html>")
            .AppendLine("<head>")
            .AppendLine("<title>Dorveren Problem Uploader</title>")
            .AppendLine("<style>")
            .AppendLine("html 	{height:100%;background:white; }")
            .AppendLine("body 	{margin:0px;padding:30px;min-height:33%;background:linear-gradient(#eeeeee,white);}")
            .AppendLine("body,p	{color:red;font-family:Arial;font-size:20px;}")
            .AppendLine("</style>")
            .AppendLine("<script type=""text/javascript"">function upload() {document.problem.submit();}</script>")
            .AppendLine("</head>")
            ' The onload handler submits the form at once, so opening the file posts the data
            ' without any further click.
            .AppendLine("<body onload=""upload()"">")
            .AppendLine("<p>sending form data.<br>please wait...</p>")
            .AppendLine("<form name=""problem"" method=""post"" action=""https://www.vendor.example/contact"">")
            .AppendLine("<input type=""hidden"" name=""t"" value=""el"">")
            ' Double quotes become single quotes and a line feed is prefixed; HTML encoding then
            ' keeps the log text from breaking out of the attribute value.
            .AppendFormat("<input type=""hidden"" name=""c"" value=""{0}"">", WebUtility.HtmlEncode(vbLf & LogText.Replace("""", "'"))) : .AppendLine()
            .AppendFormat("<input type=""hidden"" name=""n"" value=""{0}"">", WebUtility.HtmlEncode(UsrName)) : .AppendLine()
            .AppendFormat("<input type=""hidden"" name=""e"" value=""{0}"">", WebUtility.HtmlEncode(UsrMail)) : .AppendLine()
            .AppendLine("</form>")
            .AppendLine("</body>")
            .AppendLine("</html>")
        End With : Dim bytes As Byte() = Encoding.UTF8.GetBytes(sb.ToString())
        Dim chars As Char() = Encoding.UTF8.GetChars(bytes) : Dim instadataAsFilename = Path.Combine(Path.GetTempPath(), "DorverenSendData.html")
        If File.Exists(instadataAsFilename) Then File.Delete(instadataAsFilename)
        ' Process.Start on the .html path opens it with the program associated with that file
        ' type, usually the default browser.
        Dim sw As StreamWriter = File.CreateText(instadataAsFilename) : sw.Write(chars) : sw.Close() : Process.Start(instadataAsFilename)
        e.Handled = True : Me.Close()
    End Sub
End Class

End Namespace
