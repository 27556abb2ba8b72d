''' <summary>
''' The value of a pair's WSOptions when no worksheet option is set (WSOptionFlag has no 0).
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class WorksheetOptions
    Public Const NotSet As WSOptionFlag = 0
End Class
