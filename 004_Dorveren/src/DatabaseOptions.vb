''' <summary>
''' The value of a pair's DBOptions when no database option is set (DBOptionFlag has no 0).
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class DatabaseOptions
    Public Const NotSet As DBOptionFlag = 0
End Class
