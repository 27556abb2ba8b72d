Imports Dorveren

Public Class EquivalentsTests

    <Fact>
    Public Sub DataParsesPairsAndSkipsMalformedRecords()
        ' Of five semicolon records only the two comma pairs count, and Data writes them back with
        ' the first field upper-cased.
        Dim eq As New Equivalents With {.Data = "yes,Y;no,N;a,b,c;bad;"}
        Assert.Equal(2, eq.Count)
        Assert.Equal(New Equivalent("no", "N"), eq(1))
        Assert.Equal("YES,Y;NO,N", eq.Data)
    End Sub

End Class
