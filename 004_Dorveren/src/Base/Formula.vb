' Reads an Excel range's display value and its formula, in neutral and optionally local form,
' splits the neutral formula into tokens and records where each token sits in both strings. The
' constructor reads the range, tokenizes fml(0), indexes the tokens with IndexTokens and then
' IndexLocals, and, when a MapList is given, rewrites each mapped range reference while rebuilding
' both strings and both position arrays in step. IndexLocals needs tok and idx(0) already set.
' LocalSubString relies on the idx(1) spans being laid end to end, which both IndexLocals and the
' rewrite keep.
Imports Office = Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices

Imports Dorveren.Differencing
Imports Dorveren.Linkers

Namespace Base

    ''' <summary>
    ''' Contains the formula of a given excel cell
    ''' </summary>
    Friend Class Formula

        ''' <summary>
        ''' Excel's #N/A text, used for both formula strings when the formula cannot be read.
        ''' </summary>
        Private Shared ReadOnly errNA As String = ExcelFunctions.ExcelErrorName(XLVBError.errNA)

        ''' <summary>
        ''' Index 0 holds the neutral formula and index 1 the local one; index 1 stays empty unless
        ''' local is True.
        ''' </summary>
        Friend ReadOnly fml() As String = {String.Empty, String.Empty}
        ''' <summary>
        ''' IndexTokens treats these token values as laid end to end in fml(0).
        ''' </summary>
        Friend ReadOnly tok() As FmlToken
        Friend ReadOnly val As String = String.Empty
        ''' <summary>
        ''' One PosLen per token for each side, giving its start and length in that side's formula
        ''' string; idx(1) stays Nothing when local is False and may be the same array as idx(0).
        ''' </summary>
        Friend ReadOnly idx(1)() As PosLen

        ''' <summary>
        ''' A single parser shared by every instance.
        ''' </summary>
        Shared ReadOnly parser As New FmlParser

        Sub New(rng As Excel.Range, isA1 As Boolean, local As Boolean, Optional map As MapList = Nothing, Optional side As SideID = SideID.src)

            ' isProt records that the hidden flag was lifted here and must be restored; bHidden
            ' records that the formula stays unreadable.
            Dim isProt As Boolean
            Dim bHidden As Boolean
            Dim hasChg As Boolean

            ' With user-interface-only protection (ProtectionMode) code may unhide the formula for
            ' the read, and the Finally block hides it again; under full protection, or if
            ' unhiding fails, both formulas become #N/A.
            If rng.FormulaHidden AndAlso rng.Worksheet.IsProtected Then
                If rng.Worksheet.ProtectionMode Then
                    Try
                        rng.FormulaHidden = False
                        isProt = True
                    Catch ex As Exception
                        bHidden = True
                    End Try
                Else
                    bHidden = True
                End If
            End If

            Try
                With rng
                    ' The value is read even when the formula is hidden.
                    val = FormatValue(.Value)
                    If bHidden Then
                        fml = {errNA, errNA}
                    Else
                        ' A1 or R1C1 notation is chosen here, and the map rewrite below parses
                        ' references in the same notation.
                        If isA1 Then
                            fml(0) = FormatFormula(.Formula, .HasArray, False)
                            If local Then fml(1) = FormatFormula(.FormulaLocal, .HasArray, True)
                        Else
                            fml(0) = FormatFormula(.FormulaR1C1, .HasArray, False)
                            If local Then fml(1) = FormatFormula(.FormulaR1C1Local, .HasArray, True)
                        End If
                    End If
                End With
            Catch ex As COMException
                ' A COM failure while reading leaves both formula strings as #N/A, though val may
                ' already be set.
                fml = {errNA, errNA}
            Finally
                ' Restores the hidden flag on success and on failure alike.
                If isProt Then rng.FormulaHidden = True
            End Try

            ' Only the neutral formula is tokenized; the local string is indexed against these
            ' same tokens.
            tok = parser.Tokens(fml(0))
            idx(0) = IndexTokens()
            If local Then idx(1) = IndexLocals()

            If map IsNot Nothing Then

                ' Rebuilt strings and spans per side; they replace fml and idx only if at least
                ' one reference changed.
                Dim s1() As Text.StringBuilder = {New Text.StringBuilder(fml(0).Length * 2), New Text.StringBuilder(fml(0).Length * 2)}
                Dim b1() As List(Of PosLen) = {New List(Of PosLen)(tok.Count), New List(Of PosLen)(tok.Count)}

                Dim txt(1) As String
                ' adj holds, per side, the running length difference between the rebuilt and the
                ' original string, so later tokens get shifted starts.
                Dim adj(1) As Integer
                Try
                    With rng
                        Dim m1 As RefParser
                        Dim m2 As RefParser
                        For n As Integer = 0 To tok.Length - 1
                            If tok(n).minor = Minors.Range Then
                                If isA1 Then
                                    m1 = New RefParser(tok(n).value)
                                Else
                                    ' R1C1 references are relative, so the cell's row and column
                                    ' are needed to resolve them.
                                    m1 = New RefParser(tok(n).value, .Row, .Column)
                                End If
                                ' Only references with an empty Ext are looked up in the map;
                                ' others are copied unchanged.
                                If m1.Ext.Length = 0 Then
                                    m2 = map.Locate(side, m1)
                                    If Not m1.Equals(m2) Then
                                        hasChg = True
                                        If isA1 Then
                                            txt(0) = m2.ToString()
                                            If local Then txt(1) = txt(0)
                                        Else
                                            txt(0) = m2.ToString(.Row, .Column, False)
                                            If local Then txt(1) = m2.ToString(.Row, .Column, True)
                                        End If
                                        ' The token is updated too, so tok keeps matching the
                                        ' rewritten fml(0).
                                        tok(n).value = txt(0)
                                        For o As Integer = 0 To If(local, 1, 0)
                                            s1(o).Append(txt(o))
                                            With idx(o)(n)
                                                b1(o).Add(New PosLen(.pos + adj(o), txt(o).Length))            ' add position in the modified array
                                                ' Example: "A1" at pos 5 replaced by "B10" gets
                                                ' PosLen(5, 3) with adj 0, then adj becomes 1, so a
                                                ' following token at 7 moves to 8.
                                                adj(o) += txt(o).Length - .len
                                            End With
                                        Next
                                        ' Skips the verbatim copy below for a rewritten token.
                                        Continue For
                                    End If
                                End If
                            End If
                            ' Unchanged tokens are copied from the original string at their
                            ' indexed span, shifted by the accumulated adj.
                            For o As Integer = 0 To If(local, 1, 0)
                                With idx(o)(n)
                                    s1(o).Append(fml(o).Substring(.pos, .len))
                                    b1(o).Add(New PosLen(.pos + adj(o), .len))
                                End With
                            Next
                        Next
                    End With
                    If hasChg Then
                        For o As Integer = 0 To If(local, 1, 0)
                            fml(o) = s1(o).ToString()
                            idx(o) = b1(o).ToArray
                        Next
                    End If
                Catch ex As Exception
                    Throw
                End Try

            End If

        End Sub

        ''' <summary>
        ''' pos is a token index and len a token count: the result starts at that token in the local
        ''' formula and spans the summed lengths of len tokens. Example: idx(1) = (0,1),(1,4),(5,2)
        ''' with pos 1 and len 2 gives Substring(1, 6). Any failure, such as idx(1) being Nothing,
        ''' returns a fixed message instead of throwing.
        ''' </summary>
        Function LocalSubString(pos As Integer, len As Integer) As String
            Try
                Return fml(1).Substring(idx(1)(pos).pos, idx(1).Skip(pos).Take(len).Sum(Function(c) c.len))
            Catch ex As Exception
                Return "oops! my bad :-("
            End Try
        End Function

        ''' <summary>
        ''' Turns a cell value into display text by its runtime type; Nothing gives the resource
        ''' text for an empty cell.
        ''' </summary>
        Private Shared Function FormatValue(val As Object) As String

            FormatValue = ""

            Select Case True

                Case val Is Nothing
                    FormatValue = My.Resources.obj_Empty

                ' Excel interop returns cell error values such as #N/A as Integer codes, which are
                ' mapped to their names here.
                Case TypeOf val Is Integer              ' Error
                    FormatValue = ExcelFunctions.ExcelErrorName(val)

                Case TypeOf val Is Boolean
                    FormatValue = val.ToString

                Case TypeOf val Is Date
                    With CDate(val)
                        ' A midnight time counts as a pure date and is shown without a time part.
                        If .TimeOfDay = TimeSpan.Zero Then
                            FormatValue = .ToShortDateString
                        Else
                            FormatValue = .ToString
                        End If
                    End With

                Case TypeOf val Is String
                    FormatValue = CStr(val)

                Case TypeOf val Is Double
                    ' "N" formats with group separators and two decimals in the current culture.
                    FormatValue = CDbl(val).ToString("N")

                Case Else
                    FormatValue = CStr(val)

            End Select

        End Function

        ''' <summary>
        ''' Returns s unchanged when it fits in max characters, otherwise its first max characters
        ''' followed by an ellipsis.
        ''' </summary>
        Private Shared Function Truncate(s As String, max As Integer) As String
            If s?.Length <= max Then Return s Else Return s.Substring(0, max) & "…"
        End Function

        Private Shared Function FormatFormula(fml As String, isArray As Boolean, isLocal As Boolean) As String
            ' Line feeds from multi-line formula entry are removed, so both strings are tokenized
            ' and indexed without them.
            If fml.Contains(vbLf) Then fml = fml.Replace(vbLf, "")
            If isArray AndAlso isLocal Then
                ' Array formulas get braces; the local form takes them from intlSeps, the same map
                ' IndexLocals uses.
                FormatFormula = intlSeps("{") & fml & intlSeps("}")
            ElseIf isArray Then
                FormatFormula = "{" & fml & "}"
            Else
                FormatFormula = fml
            End If
        End Function

        ''' <summary>
        ''' Starts are running sums of token lengths: tokens "=", "SUM(", "A1", ")" give (0,1),
        ''' (1,4), (5,2), (7,1).
        ''' </summary>
        Private Function IndexTokens() As PosLen()
            Dim lastPos As Integer
            Return tok.Select(Function(e)
                                  Dim _val As New PosLen(lastPos, e.value.Length)
                                  lastPos += e.value.Length
                                  Return _val
                              End Function).ToArray()
        End Function

        Private Function IndexLocals() As PosLen()

            ' Identical strings reuse the neutral index, so idx(1) and idx(0) become the same
            ' array.
            If fml(0).Equals(fml(1)) Then Return Me.idx(0)

            Dim n As Integer
            Dim lst As New List(Of PosLen)
            Dim iter As Integer

            With Me

                ' iter walks fml(1) while m walks the tokens; each token takes a span n at iter,
                ' and the spans follow one another without gaps.
                For m As Integer = 0 To tok.Length - 1

                    n = .tok(m).value.Length
                    Dim t0 As String = .tok(m).value
                    ' Min keeps the Substring inside fml(1) near its end.
                    Dim t1 As String = .fml(1).Substring(iter, Math.Min(n, .fml(1).Length - iter))

                    If t1 <> t0 Then
                        Select Case True
                            ' Numbers and ranges may read differently in the local form but keep
                            ' the token's length.
                            Case .tok(m).minor = Minors.Number, .tok(m).minor = Minors.Range
                            ' A one-character token whose intlSeps counterpart is the text found
                            ' also keeps length 1.
                            Case n = 1 AndAlso intlSeps.ContainsKey(t0) AndAlso intlSeps(t0).Equals(t1)

                            Case .tok(m).minor = Minors.Start AndAlso
                            .tok(m).major = Majors.Function
                                ' A function start spans up to the next occurrence of its last
                                ' character: for "SUM(" with "SOMME(" at iter, p1 = iter + 5 and n
                                ' = 6. If it is not found after iter, n becomes -1.
                                Dim p1 As Integer = .fml(1).IndexOf(t0.Last, iter)
                                n = If(p1 > iter, p1 + 1 - iter, -1)

                            Case Else
                                n = -1    ' The value was converted from text to number

                        End Select
                        ' Fallback for an unmatched token: the last token takes the rest of the
                        ' string; otherwise the span ends where the next one-character token (or
                        ' its local counterpart) is found, clamped at 0, or keeps the token length
                        ' within the string.
                        If n = -1 Then
                            If m = tok.Length - 1 Then
                                n = .fml(1).Length - iter
                            Else
                                Dim s As String = .tok(m + 1).value
                                If s.Length = 1 Then
                                    Dim p2 As Integer = .fml(1).IndexOf(If(intlSeps.ContainsKey(s), intlSeps(s), s), iter)
                                    n = Math.Max(0, p2 - iter)
                                Else
                                    n = Math.Min(.tok(m).value.Length, .fml(1).Length - iter)
                                End If
                            End If
                        End If
                    End If

                    ' Contiguous spans, which LocalSubString relies on.
                    lst.Add(New PosLen(iter, n))
                    iter += n

                Next

            End With

            Return lst.ToArray

        End Function

    End Class

End Namespace
