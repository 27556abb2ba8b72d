Imports Excel = Microsoft.Office.Interop.Excel

Namespace Differencing.Fml
    Class Translator
        Friend Tokens() As Token
        Friend Formula() As Translation = New Translation(3) {}
        Private Shared xlIntl As Dictionary(Of Char, Char) = LoadIntl()

        Public Sub New(ByVal rng As Excel.Range)

            'relication of rng's formula to later find conversion table
            Dim fmls(3) As String
            ' Only the first cell is read, so a multi-cell range is treated as its top-left cell.
            rng = rng.Cells(1)
            Try
                fmls(0) = rng.Formula
                fmls(1) = rng.FormulaR1C1
                fmls(2) = rng.FormulaLocal
                fmls(3) = rng.FormulaR1C1Local
            Catch ex As Exception
            End Try

            'inserting (chained) translations into class and flatten feeds
            For i = 0 To 3
                ' FlattenFeeds keeps the text length, so character offsets still line up between
                ' notations. Braces go on all four notations so every formula gains the same
                ' leading offset.
                fmls(i) = FlattenFeeds(fmls(i))
                'wrapping array formulas in braces
                If rng.HasArray Then fmls(i) = "{" & fmls(i) & "}"
            Next

            Formula(0) = New Translation(fmls(0))
            Formula(1) = New Translation(fmls(1))
            Formula(2) = New Translation(fmls(2))
            Formula(3) = New Translation(fmls(3))

            'tokenize formula
            Tokens = New Parser(Formula(0).fml).ToArray

            'doing the real translation work
            Translate_enA1()
            ' The order is required. enRC and lcA1 are aligned against the chain that
            ' Translate_enA1 builds for Formula(0). Translate_lcRC reads the chains of Formula(1)
            ' and Formula(2), so it must run last.
            Translate_enRC()
            Translate_lcA1()
            Translate_lcRC()
        End Sub

#Region " Conversions "

        Private Sub Translate_enA1()

            Dim pos As Integer, len As Integer
            Dim stack = New List(Of Side)
            For Each tok In Tokens
                len = tok.Value.Length
                ' Positions are cumulative token lengths. For example, tokens "=", "SUM(", "A1",
                ' ")" give sides (0,1), (1,4), (5,2), (7,1). These index Formula(0).Fml only if
                ' the token values concatenate back to the formula text.
                stack.Add(New Side(pos, len))
                pos += len
            Next
            Formula(0).Chain = stack.ToArray

        End Sub

        Private Sub Translate_lcA1()

            'translation target
            Dim tgt As Translation = Formula(2)

            'en-A1 won't be changed
            Dim src As Translation = Formula(0)

            'EasyWin-Fix
            If tgt.fml.Equals(src.fml) Then

                ' Identical texts share the same Side array instead of a copy.
                tgt.Chain = src.Chain

            Else

                Dim stack As New List(Of Side)
                Dim shadow As Integer, pos As Integer

                For Each xtd In src.Chain.Extend

                    Try
                        ' Each side starts from zero and is set by exactly one branch below.
                        shadow = 0

                        'multi-character-members (referencing i.e. sheet's name 'formula1' as ranges 'A1' etc.)
                        Dim tmp As String = src.Fml.Substring(xtd.Cur.Pos, xtd.Cur.Len)

                        ' Math.Min keeps Substring inside the target text near its end, so a
                        ' short tail compares unequal instead of throwing.
                        If tgt.Fml.Substring(pos, Math.Min(xtd.Cur.Len, tgt.Fml.Length - pos)) = tmp Then

                            'accepting adjacent matching sides as is
                            shadow = xtd.Cur.Len

                        Else

                            'accept deafult length (1) as reference value
                            Dim re As Integer = 1

                            'check to see if formula is at end of formula
                            If xtd.Nxt Is Nothing Then

                                'in a way of being safe we accept the rest of formula as is
                                re = tgt.Fml.Length - pos

                            Else

                                'jumping to next cell pointer formula syntax might indicate target char to search for
                                Dim target As String = src.Fml.Substring(xtd.Nxt.Pos, xtd.Nxt.Len)

                                'don't write language specific data, when allowed to be written as code-syntax only
                                If tmp.Length = 1 _
                                    AndAlso xlIntl.ContainsKey(tmp) AndAlso tgt.Fml.IndexOf(xlIntl.Item(tmp), pos) = pos Then

                                    'the localized char sits right here, we'll accept the default length

                                ElseIf tmp.EndsWith("(") AndAlso tgt.Fml.IndexOf("(", pos) > pos Then

                                    'discovery in context of only existing '('
                                    re = tgt.Fml.IndexOf("(", pos) + 1 - pos

                                ElseIf IsNumeric(tmp) Then

                                    ' Numbers keep their English length, since xlIntl swaps the
                                    ' decimal separator one character for one.
                                    re = xtd.Cur.Len

                                ElseIf target.Length = 1 AndAlso xlIntl.ContainsKey(target) AndAlso tgt.Fml.IndexOf(xlIntl.Item(target), pos) > pos Then

                                    'discovery in context of functiontoken 'target'
                                    re = tgt.Fml.IndexOf(xlIntl.Item(target), pos) - pos

                                ElseIf tmp.Length = 1 Then

                                    'inserting single sided char in localized formula
                                    re = 1

                                Else

                                    ' With no anchor found, the side takes the English token
                                    ' length.
                                    re = xtd.Cur.Len

                                End If

                            End If

                            'store current shadowed value befor incrementing pos
                            'accept the part as modified
                            shadow = re

                        End If

                        stack.Add(New Side(pos, shadow))
                        pos += shadow

                    Catch ex As Exception

                    End Try

                Next

                tgt.Chain = stack.ToArray

            End If

        End Sub

        Private Sub Translate_enRC()
            'translation target
            Dim tgt As Translation = Formula(1)

            'en-A1 won't be changed
            Dim src As Translation = Formula(0)

            'EasyWin-Fix - formulas might not be localized
            If tgt.fml.Equals(src.fml) Then

                tgt.Chain = src.Chain

            Else

                Dim stack As New List(Of Side)
                Dim i As Integer, shadow As Integer, pos As Integer

                For Each xtd In src.Chain.Extend

                    Try

                        shadow = 0

                        'multi-character-members (referencing i.e. sheet's name 'formula1' as ranges 'A1' etc.)
                        Dim tmp As String = src.fml.Substring(xtd.Cur.Pos, xtd.Cur.Len)


                        ' Math.Min keeps Substring inside the R1C1 text near its end, so a short
                        ' tail compares unequal instead of throwing.
                        If tgt.fml.Substring(pos, Math.Min(xtd.Cur.Len, tgt.fml.Length - pos)) = tmp Then

                            'append matching sides as is
                            shadow = xtd.Cur.Len

                        Else

                            'check to see if formula is at end of formula
                            If xtd.Nxt Is Nothing Then

                                'it is
                                shadow = tgt.Fml.Length - pos

                            Else

                                'jumping to next cell pointer formula syntax might indicate target char to search for
                                Dim target As String = src.fml.Substring(xtd.Nxt.Pos, xtd.Nxt.Len)

                                ' Both notations are English, so the next token is searched
                                ' verbatim. For example, "A1" against "R1C1" followed by ")" finds
                                ' ")" 4 characters ahead, giving a shadow of 4. A hit exactly at
                                ' pos is not used, so the shadow stays above zero.
                                If tgt.fml.IndexOf(target, pos) > pos Then

                                    'discovery in context of functiontoken 'target'
                                    shadow = tgt.fml.IndexOf(target, pos) - pos

                                Else
                                    'inserting all chars (formula contains syntax from other languages)
                                    shadow = xtd.Cur.Len

                                End If

                            End If

                        End If

                        'flag the part's state
                        stack.Add(New Side(pos, shadow))

                        pos += shadow
                        i += 1

                    Catch ex As Exception

                    End Try

                Next

                tgt.Chain = stack.ToArray

            End If

        End Sub

        Private Sub Translate_lcRC()

            ' The Formula(2) chain is the reference here, and the chain for Formula(3) is what
            ' gets built. en0 supplies the English R1C1 segment for the same token index.
            Dim en0, tgt, src As Translation
            en0 = Formula(1)
            tgt = Formula(2)
            src = Formula(3)

            'EasyWin-Fix; shortcuts accelerate performance significantly
            If src.Fml.Equals(tgt.Fml) Then

                src.Chain = tgt.Chain

            Else

                Dim stack As New List(Of Side)

                Dim pos As Integer, shadow As Integer = -0, sp As Integer = 0

                ' sp is the offset in the local R1C1 text and pos is the token index. They advance
                ' together only when a side is added.
                For Each xtd In tgt.Chain.Extend

                    Try

                        shadow = 0

                        'int. R1C1 might be multi-character-members
                        Dim tk As String = tgt.Fml.Substring(xtd.Cur.Pos, xtd.Cur.Len)

                        If src.fml.Substring(sp, Math.Min(xtd.Cur.Len, src.fml.Length - sp)) = tk Then

                            shadow = xtd.Cur.Len

                        Else

                            If xtd.Nxt Is Nothing Then

                                shadow = src.Fml.Length - sp

                            Else

                                'jumping to next cell pointer lc-formula syntaxhelps to indicate target char to search for
                                Dim target As String = tgt.Fml.Substring(xtd.Nxt.Pos, xtd.Nxt.Len)

                                If target.Length = 1 Then

                                    ' xlIntl maps R, C, [ and ] one character to one. A localized
                                    ' R1C1 range therefore has the same length as its English R1C1
                                    ' segment.
                                    If target = xlIntl("["c) OrElse target = xlIntl("]"c) _
                                        OrElse Tokens(pos).Subtype = TokenSubType.Range Then

                                        'incrementing pos and translator pointer to pass localized rangereference shadowly
                                        shadow = en0(pos).Length

                                    End If

                                End If

                                If shadow = 0 AndAlso src.fml.IndexOf(target, sp) > sp Then

                                    'discovery in context of functiontoken 'target'
                                    shadow = src.fml.IndexOf(target, sp) - sp

                                ElseIf shadow = 0 Then

                                    'inserting all chars that syntax says are not to be localized
                                    shadow = xtd.Cur.Len

                                End If

                            End If

                        End If

                        ' This throw sends a side running past the end into the catch. It is
                        ' dropped, and neither sp nor pos advances.
                        If sp + shadow > src.Fml.Length Then Throw New Exception

                        stack.Add(New Side(sp, shadow))
                        sp += shadow
                        pos += 1


                    Catch ex As Exception

                    End Try

                Next

                src.Chain = stack.ToArray

            End If
        End Sub
#End Region

        Private Function FlattenFeeds(ByVal value As String) As String
            ' CrLf becomes two spaces and a lone Cr or Lf one space, so the length never changes.
            Return value.Replace(ControlChars.CrLf, "  ").Replace(ControlChars.Cr, " ").Replace(ControlChars.Lf, " ")
        End Function

        Class Translation
            Public ReadOnly Fml As String
            Public Chain() As Side

            Public Sub New(ByVal fml As String)
                Me.Fml = fml
            End Sub

            ''' <summary>
            ''' Any failure yields the literal text "error" instead of an exception. Failures
            ''' include no chain yet, an index out of range, or a side beyond Fml.
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal idx As Integer) As String
                Get
                    Try
                        Dim tmp = Chain(idx)
                        Return Me.Fml.Substring(tmp.Pos, tmp.Len)
                    Catch ex As Exception
                        Return "error"
                    End Try

                End Get
            End Property
            Public Overrides Function ToString() As String
                Dim x As New Text.StringBuilder

                For Each s In Chain
                    ' Zero-length sides are skipped and each part gets a trailing bar, e.g.
                    ' "=|SUM(|A1|)|".
                    If s.Len <> Nothing Then x.Append(Me.Fml.Substring(s.Pos, s.Len) & "|")
                Next
                Return x.ToString
            End Function
        End Class

        ''' <summary>
        ''' This runs once, when the shared field is first initialized. It reads Excel's regional
        ''' settings at that moment, so later changes are not picked up.
        ''' </summary>
        Private Shared Function LoadIntl() As Dictionary(Of Char, Char)

            Dim rv As New Dictionary(Of Char, Char)

            With My.Globals.xl

                rv.Add(".", .International(Excel.XlApplicationInternational.xlDecimalSeparator))
                rv.Add(",", .International(Excel.XlApplicationInternational.xlListSeparator))
                rv.Add(";", .International(Excel.XlApplicationInternational.xlRowSeparator))
                ' Parentheses map to themselves, so lookups for them always succeed.
                rv.Add("(", "(")
                rv.Add(")", ")")
                rv.Add("R", .International(Excel.XlApplicationInternational.xlUpperCaseRowLetter))
                rv.Add("C", .International(Excel.XlApplicationInternational.xlUpperCaseColumnLetter))
                rv.Add("[", .International(Excel.XlApplicationInternational.xlLeftBracket))
                rv.Add("]", .International(Excel.XlApplicationInternational.xlRightBracket))
                rv.Add("{", .International(Excel.XlApplicationInternational.xlLeftBrace))
                rv.Add("}", .International(Excel.XlApplicationInternational.xlRightBrace))

            End With

            Return rv

        End Function


    End Class

End Namespace
