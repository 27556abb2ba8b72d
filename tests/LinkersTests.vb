Imports Dorveren
Imports Dorveren.Base
Imports Dorveren.Differencing

Public Class LinkersTests

    ''' <summary>
    ''' Renders each Line as "source start,target start:source length,target length", so whole edit
    ''' lists compare as string arrays.
    ''' </summary>
    Private Shared Function Show(lines As IEnumerable(Of Line)) As String()
        Return lines.Select(Function(l) String.Format("{0},{1}:{2},{3}", l.pos(0), l.pos(1), l.len(0), l.len(1))).ToArray
    End Function

    <Fact>
    Public Sub MyersFindsTheChangedAndTheAddedItem()
        ' The 3 at index 2 became 9, giving a one-for-one edit at 2,2; the 6 appended at source 5,
        ' target 5 has source length 0.
        Dim m As New SequencerMyers({1, 2, 3, 4, 5}, {1, 2, 9, 4, 5, 6}, False)
        Assert.Equal({"2,2:1,1", "5,5:0,1"}, Show(m.Edits))
        ' Lines cover both sequences once, in order: a change is a delete then an insert.
        Assert.Equal({"0,0:2,2", "2,2:1,0", "3,2:0,1", "3,3:2,2", "5,5:0,1"}, Show(m.Lines))
    End Sub

    <Fact>
    Public Sub MyersHandlesEmptyAndEqualSequences()
        ' An empty source gives one insert of both target items, an empty target one delete of
        ' both source items, and equal sequences no edits at all.
        Assert.Equal({"0,0:0,2"}, Show(New SequencerMyers({}, {7, 8}, True).Lines))
        Assert.Equal({"0,0:2,0"}, Show(New SequencerMyers({7, 8}, {}, True).Edits))
        Assert.Empty(New SequencerMyers({4, 5, 6}, {4, 5, 6}, True).Edits)
    End Sub

    ''' <summary>
    ''' Lists each token as major kind, minor kind and text, so the whole token stream is checked in
    ''' one array.
    ''' </summary>
    Private Shared Function Tokens(fml As String) As String()
        Return New FmlParser().Tokens(fml).Select(Function(t) String.Format("{0}/{1}/{2}", t.major, t.minor, t.value)).ToArray
    End Function

    <Fact>
    Public Sub FormulaTokenizerSplitsFunctionsOperandsAndOperators()
        ' The leading = is a logical infix operator, a function's name with its open paren and its
        ' closing paren are separate tokens, and the comma between arguments is an Argument token.
        Assert.Equal({"OperatorInfix/Logical/=", "Function/Start/SUM(", "Operand/Range/A1:B2", "Argument/Default/,",
                      "Operand/Number/3", "Function/End/)", "OperatorInfix/Math/*", "Operand/Number/2"},
                     Tokens("=SUM(A1:B2,3)*2"))
    End Sub

    <Fact>
    Public Sub FormulaTokenizerKeepsDecimalsTextErrorsAndSheetsApartFromRanges()
        ' The comma inside the quoted text must not split the arguments, and the minus of the
        ' exponent must stay inside the number.
        Dim t = Tokens("=IF(A1=""a,b"",2.5E-3,#N/A)")
        Assert.Contains("Operand/Text/""a,b""", t)
        Assert.Contains("Operand/Number/2.5E-3", t)
        Assert.Contains("Operand/Error/#N/A", t)
        ' Only references compare equal whatever they point at; a changed constant doesn't.
        Dim a As New FmlParser, b As New FmlParser
        ' Parse keeps its tokens in the instance for EqualsOrRanges; b is parsed again in place
        ' for the second check.
        a.Parse("=A1*0.5") : b.Parse("=C9*0.5")
        Assert.True(a.EqualsOrRanges(b))
        b.Parse("=A1*0.7")
        Assert.False(a.EqualsOrRanges(b))
        ' A quoted sheet name comes out as a text operand without its quotes, and the reference
        ' after it keeps the ! at its start.
        t = Tokens("='My Sheet'!B4+1")
        Assert.Contains("Operand/Text/My Sheet", t)
        Assert.Contains("Operand/Range/!B4", t)
    End Sub

    <Fact>
    Public Sub R1C1ReferenceWithABareROrCStaysOnTheCurrentRowOrColumn()
        ' Read at row 5, column 3: a bare R or C is an offset of zero.
        Assert.Equal({3, 4, 0, 0}, New Linkers.RefParser("R[-1]C", 5, 3).Pos)
        ' The first two entries are column then row: R[-1]C gives column 3 and row 5-1=4, and
        ' RC[2] gives column 3+2=5 and row 5.
        Assert.Equal({5, 5, 0, 0}, New Linkers.RefParser("RC[2]", 5, 3).Pos)
        ' Written back relative to the same row and column, the reference keeps its R1C1 text,
        ' with the bare C left bare.
        Assert.Equal("R[-1]C", New Linkers.RefParser("R[-1]C", 5, 3).ToString(5, 3, False))
    End Sub

End Class
