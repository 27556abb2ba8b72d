' Stands in for the activation server (actserver.php) that the licence window posts the activation
' string to (My.Settings.ActivationServerUrl, Wpf/LicenseControl.xaml.vb). It refuses every request:
' it answers "11:", a refusal reply code the client handles (LicenseActivation.Response_11), or the
' code it is started with. It issues no activation key.
' Run: mono ActivationServer.exe <port> [code], then set ActivationServerUrl to http://127.0.0.1:<port>/
Imports System.Net
Imports System.Text

Public Module ActivationServer

    Public Sub Main(args As String())
        Using Start(CInt(args(0)), If(args.Length > 1, args(1), "11"))
            Console.WriteLine("Refusing activations; Enter stops.")
            Console.ReadLine()
        End Using
    End Sub

    ''' <summary>
    ''' Answers every request on 127.0.0.1:port with "code:" until the listener is closed.
    ''' </summary>
    Public Function Start(port As Integer, Optional code As String = "11") As HttpListener
        Dim listener = New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Dim reply = Encoding.ASCII.GetBytes(Integer.Parse(code).ToString("D2") & ":")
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
