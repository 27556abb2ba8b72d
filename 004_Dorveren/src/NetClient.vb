' WebClient whose requests force TLS 1.2 and Expect: 100-continue for the whole process through
' ServicePointManager, and time out after 5 seconds on connect and on each read or write.
Imports System.Net
Imports System.Windows

<System.ComponentModel.DesignerCategory("")> _
Class NetClient : Inherits WebClient

    Protected Overrides Function GetWebRequest(ByVal address As Uri) As System.Net.WebRequest

        ServicePointManager.Expect100Continue = True
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim http As HttpWebRequest = CType(MyBase.GetWebRequest(address), HttpWebRequest)
        http.Timeout = 5000 ' Timeout after 5 seconds 
        http.ReadWriteTimeout = 5000
        Return http
    End Function

End Class
