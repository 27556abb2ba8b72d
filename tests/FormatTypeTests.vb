Imports Dorveren.Com

Public Class FormatTypeTests

    ''' <summary>
    ''' Every cell built here has the same bold font, solid fill and yellow background, so tests
    ''' vary only the font colour and the number format.
    ''' </summary>
    Private Shared Function Cell(fontColor As Integer, numberFormat As String) As FormatType
        Dim f As New FormatType
        f.Number.NumberFormat = numberFormat
        f.Font.Name = "Calibri"
        f.Font.Size = 11
        f.Font.Bold = True
        f.Font.Color.Color = fontColor
        f.Interior.Pattern = 1 ' xlSolid
        f.Interior.Background.Color = &HFFFF ' yellow (BGR)
        Return f
    End Function

    <Fact>
    Public Sub ToTextListsTheChosenParts()
        ' Only the Font and Interior parts are asked for, so the number format gives no line;
        ' splitting on both newline forms keeps the count at two whatever line ending ToText
        ' writes.
        Dim lines = Cell(255, "General").ToText(Formats.Font Or Formats.Interior).Split({vbCrLf, vbLf}, StringSplitOptions.None)
        Assert.Equal(2, lines.Length)
        Assert.Equal("Font:Theme:0 Name:Calibri Size:11", lines(0))
        ' The background set as BGR &HFFFF is printed as RGB #FFFF00; only the start is compared
        ' because the line goes on past Pattern.
        Assert.StartsWith("Interior:Back:#FFFF00 Index:0 Theme:0 Shade:0 Pattern:1 ", lines(1))
    End Sub

    <Fact>
    Public Sub CompareToReportsOnlyTheChosenDifferences()
        Dim a = Cell(255, "0.00")
        Dim b = Cell(0, "General")
        b.Borders.Border1.LineStyle = 1 ' xlContinuous, not compared
        ' Interior differs as well, but Interior is not among the chosen parts, so its flags stay
        ' None just like the Borders flags.
        b.Interior.Pattern = -4142
        Dim r = a.CompareTo(b, Formats.Font Or Formats.Number)
        ' Font colours 255 and 0 differ, which sets both Color and ColorValue; name, size and bold
        ' are equal and add no flag.
        Assert.Equal(FontFlag.Color Or FontFlag.ColorValue, r.Font)
        Assert.Equal(NumberFlag.NumberFormat, r.Number)
        Assert.Equal(BordersFlag.None, r.Borders)
        Assert.Equal(InteriorFlag.None, r.Interior)
    End Sub

    <Fact>
    Public Sub ConvertToStringGivesCaptionsOfTheFlags()
        ' Each set flag becomes its caption and the captions are joined by a comma and a space;
        ' AddIndent reads as "Add indent", not as its member name.
        Assert.Equal("WrapText, Add indent", Converters.ResourceEnumConverterBase.ConvertToString(AlignmentFlag.WrapText Or AlignmentFlag.AddIndent, True))
        Assert.Equal("Pattern, BackgroundIndex", Converters.ResourceEnumConverterBase.ConvertToString(InteriorFlag.Pattern Or InteriorFlag.BackgroundIndex, True))
        ' 004's enums take their captions from 004's own resources, also through the TypeConverter.
        Assert.Equal("Ignore case, Hidden rows", Dorveren.Converters.ResourceEnumConverterBase.ConvertToString(Dorveren.FilterFlag.StringCase Or Dorveren.FilterFlag.HiddenRows, True))
        Assert.Equal("XML only", ComponentModel.TypeDescriptor.GetConverter(GetType(Dorveren.ReportType)).ConvertToString(Dorveren.ReportType.XmlOnly))
    End Sub

End Class
