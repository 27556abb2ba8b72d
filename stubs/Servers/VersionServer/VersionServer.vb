' Stands in for the version server (version11.php) that Application.LatestVersion downloads the
' latest release number from (My.Settings.VersionServerUrl). It answers every request with the
' version string it is started with.
' Run: mono VersionServer.exe <port> <version>, then set VersionServerUrl to http://127.0.0.1:<port>/
Imports System.Net
Imports System.Text

Public Module VersionServer

    Public Sub Main(args As String())
        Using Start(CInt(args(0)), args(1))
            Console.WriteLine("Answering " & args(1) & "; Enter stops.")
            Console.ReadLine()
        End Using
    End Sub

    ''' <summary>
    ''' Answers every request on 127.0.0.1:port with the version until the listener is closed.
    ''' </summary>
    Public Function Start(port As Integer, version As String) As HttpListener
        Dim listener = New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Dim reply = Encoding.ASCII.GetBytes(version)
        Call New Threading.Thread(
            Sub()
                Try
                    Do
                        Dim ctx = listener.GetContext()
                        ctx.Response.OutputStream.Write(reply, 0, reply.Length)
                        ctx.Response.Close()
                    Loop
                Catch ex As Exception
                    ' closed
                End Try
            End Sub) With {.IsBackground = True}.Start()
        Return listener
    End Function

End Module
