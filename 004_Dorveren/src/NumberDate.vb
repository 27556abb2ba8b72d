Imports System.Globalization

''' <summary>
''' Whether a text would read as a number or a date when typed into a cell, in the current
''' culture.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public NotInheritable Class NumberDate

    Private Sub New()
    End Sub

    Public Shared Function IsNumber(s As String) As Boolean
        Dim d As Double
        If String.IsNullOrWhiteSpace(s) Then Return False
        Return Double.TryParse(s.Trim.TrimEnd("%"c), NumberStyles.Any, CultureInfo.CurrentCulture, d)
    End Function

    Public Shared Function IsDate(s As String) As Boolean
        Dim d As Date
        If String.IsNullOrWhiteSpace(s) Then Return False
        Return Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, d)
    End Function

End Class
