''' <summary>
''' The user's highlight colour for each purpose, kept in My.Settings.HighlightColors as one
''' token per purpose, separated by ";": "tNN" is position NN of ColorTables.ThemeColors, "xNN"
''' position NN of ColorTables.ExcelColors, an empty token no colour.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class ColorMap

    ''' <summary>
    ''' Source and target side of each result kind, in the order of HighlightFlag. Required is
    ''' the columns missing on the source side and the pickers' default.
    ''' </summary>
    Public Enum ColorPurpose
        Required = 0
        TgtCols = 1
        SrcRows = 2
        TgtRows = 3
        SrcCont = 4
        TgtCont = 5
        SrcVals = 6
        TgtVals = 7
        SrcFmts = 8
        TgtFmts = 9
        SrcCmts = 10
        TgtCmts = 11
        SrcName = 12
        TgtName = 13
    End Enum

    Private Const TK_THEME As Char = "t"c
    Private Const TK_EXCEL As Char = "x"c

    Private _tokens() As String

    Public Sub New()
        Load(My.Settings.HighlightColors)
    End Sub

    Private Sub Load(text As String)
        Dim n As Integer = [Enum].GetValues(GetType(ColorPurpose)).Length
        Dim t() As String = If(text, "").Split(";"c)
        ReDim Preserve t(n - 1)
        _tokens = t.Select(Function(s) If(s, "").Trim).ToArray
    End Sub

    ''' <summary>
    ''' The position in the picker list (theme colours, then Excel colours); -1 for no colour.
    ''' </summary>
    Public Property SelectedIndex(purpose As ColorPurpose) As Integer
        Get
            Dim tk As String = _tokens(purpose)
            Dim i As Integer
            If tk.Length < 2 OrElse Not Integer.TryParse(tk.Substring(1), i) Then Return -1
            Select Case tk(0)
                Case TK_THEME : If i < ColorTables.ThemeColors.Count Then Return i
                Case TK_EXCEL : If i < ColorTables.ExcelColors.Count Then Return ColorTables.ThemeColors.Count + i
            End Select
            Return -1
        End Get
        Set(value As Integer)
            Dim nTheme As Integer = ColorTables.ThemeColors.Count
            If value < 0 OrElse value >= nTheme + ColorTables.ExcelColors.Count Then
                _tokens(purpose) = ""
            ElseIf value < nTheme Then
                _tokens(purpose) = String.Format("{0}{1:00}", TK_THEME, value)
            Else
                _tokens(purpose) = String.Format("{0}{1:00}", TK_EXCEL, value - nTheme)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Excel colour value (red + green * 256 + blue * 65536) of the purpose, or Nothing for no
    ''' colour.
    ''' </summary>
    Public Function GetColor(purpose As ColorPurpose) As Object
        Dim i As Integer = SelectedIndex(purpose)
        If i < 0 Then Return Nothing
        Dim c = ColorTables.ThemeColors.Concat(ColorTables.ExcelColors)(i).Value
        Return CInt(c.R) + CInt(c.G) * 256 + CInt(c.B) * 65536
    End Function

    ''' <summary>
    ''' The colour of a result kind on side 0 (source) or 1 (target). Whole sheets and duplicate
    ''' records take the row colours.
    ''' </summary>
    Public Function GetColor(type As ResultType, side As Integer) As Object
        Dim p As ColorPurpose
        Select Case type
            Case ResultType.MissingCol : p = ColorPurpose.Required
            Case ResultType.DifferentContent : p = ColorPurpose.SrcCont
            Case ResultType.DifferentValue : p = ColorPurpose.SrcVals
            Case ResultType.DifferentFormat : p = ColorPurpose.SrcFmts
            Case ResultType.DifferentComment : p = ColorPurpose.SrcCmts
            Case ResultType.DifferentName : p = ColorPurpose.SrcName
            Case Else : p = ColorPurpose.SrcRows
        End Select
        Return GetColor(CType(p + If(side = SideID.tgt, 1, 0), ColorPurpose))
    End Function

    ''' <summary>
    ''' Back to the factory colours; Save stores them.
    ''' </summary>
    Public Sub Reset()
        Load(CStr(My.Settings.Properties(NameOf(My.Settings.HighlightColors)).DefaultValue))
    End Sub

    Public Sub Save()
        My.Settings.HighlightColors = String.Join(";", _tokens)
    End Sub

End Class
