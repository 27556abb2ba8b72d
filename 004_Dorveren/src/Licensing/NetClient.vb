' Makes every request from this WebClient give up after 5000 milliseconds, both waiting for a
' response and reading or writing data.
Imports System.Net

Namespace Licensing
Friend Class NetClient
    Inherits System.Net.WebClient
    Protected Overrides Function GetWebRequest(ByVal address As Uri) As System.Net.WebRequest
        ' The cast only succeeds for http or https addresses; other schemes throw
        ' InvalidCastException.
        Dim request As System.Net.HttpWebRequest = DirectCast(MyBase.GetWebRequest(address), System.Net.HttpWebRequest)
        request.Timeout = 5000
        request.ReadWriteTimeout = 5000
        Return request
    End Function
End Class
End Namespace
