Imports System.Drawing

''' <summary>
''' The palettes of the highlight colour gallery: the tints of the current theme's six accent
''' colours, then Excel's 56 standard colours. ColorMap stores positions in that combined list.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public NotInheritable Class ColorTables

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each theme lists its Accent 1 to Accent 6.
    ''' </summary>
    Private Shared ReadOnly _Themes As New List(Of KeyValuePair(Of String, Color())) From {
        Theme("Office", &H4472C4, &HED7D31, &HA5A5A5, &HFFC000, &H5B9BD5, &H70AD47),
        Theme("Office 2007 - 2010", &H4F81BD, &HC0504D, &H9BBB59, &H8064A2, &H4BACC6, &HF79646),
        Theme("Grayscale", &HDDDDDD, &HB2B2B2, &H969696, &H808080, &H5F5F5F, &H4D4D4D)}

    ''' <summary>
    ''' Lighter by 80, 60 and 40 percent, as Excel's theme gallery shows them.
    ''' </summary>
    Private Shared ReadOnly _Tints() As Integer = {80, 60, 40}

    Private Shared ReadOnly _Excel() As Integer = {
        &H0, &HFFFFFF, &HFF0000, &HFF00, &HFF, &HFFFF00, &HFF00FF, &HFFFF,
        &H800000, &H8000, &H80, &H808000, &H800080, &H8080, &HC0C0C0, &H808080,
        &H9999FF, &H993366, &HFFFFCC, &HCCFFFF, &H660066, &HFF8080, &H66CC, &HCCCCFF,
        &H80, &HFF00FF, &HFFFF00, &HFFFF, &H800080, &H800000, &H8080, &HFF,
        &HCCFF, &HCCFFFF, &HCCFFCC, &HFFFF99, &H99CCFF, &HFF99CC, &HCC99FF, &HFFCC99,
        &H3366FF, &H33CCCC, &H99CC00, &HFFCC00, &HFF9900, &HFF6600, &H666699, &H969696,
        &H3366, &H339966, &H3300, &H333300, &H993300, &H993366, &H333399, &H333333}

    Private Shared Function Theme(name As String, ParamArray rgb() As Integer) As KeyValuePair(Of String, Color())
        Return New KeyValuePair(Of String, Color())(name, rgb.Select(Function(c) Color.FromArgb(255, Color.FromArgb(c))).ToArray)
    End Function

    Private Shared _ThemeIndex As Integer = -1
    ''' <summary>
    ''' The current theme, kept in My.Settings.HighlightTheme. Out-of-range values give the first.
    ''' </summary>
    Public Shared Property ThemeIndex As Integer
        Get
            If _ThemeIndex < 0 Then _ThemeIndex = My.Settings.HighlightTheme
            If _ThemeIndex < 0 OrElse _ThemeIndex >= _Themes.Count Then _ThemeIndex = 0
            Return _ThemeIndex
        End Get
        Set(value As Integer)
            If value < 0 OrElse value >= _Themes.Count Then value = 0
            _ThemeIndex = value
            My.Settings.HighlightTheme = value
        End Set
    End Property

    Public Shared ReadOnly Property ThemeList As IEnumerable(Of KeyValuePair(Of String, Color()))
        Get
            Return _Themes
        End Get
    End Property

    ''' <summary>
    ''' 18 colours, tint by tint: position t * 6 + a is accent a + 1 lightened by _Tints(t).
    ''' </summary>
    Public Shared ReadOnly Property ThemeColors As IEnumerable(Of KeyValuePair(Of String, Color))
        Get
            Dim accents = _Themes(ThemeIndex).Value
            Dim lst As New List(Of KeyValuePair(Of String, Color))
            For Each t In _Tints
                For a As Integer = 0 To accents.Length - 1
                    lst.Add(New KeyValuePair(Of String, Color)(String.Format("Accent {0}, Lighter {1}%", a + 1, t), Lighter(accents(a), t)))
                Next
            Next
            Return lst
        End Get
    End Property

    Public Shared ReadOnly Property ExcelColors As IEnumerable(Of KeyValuePair(Of String, Color))
        Get
            Return _Excel.Select(Function(c, i) New KeyValuePair(Of String, Color)(String.Format("ColorIndex {0}", i + 1), Color.FromArgb(255, Color.FromArgb(c))))
        End Get
    End Property

    Private Shared Function Lighter(c As Color, percent As Integer) As Color
        Dim f As Func(Of Byte, Integer) = Function(v) CInt(v + (255 - v) * percent / 100)
        Return Color.FromArgb(f(c.R), f(c.G), f(c.B))
    End Function

End Class
