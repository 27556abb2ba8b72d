' Splits a spreadsheet formula string into classified tokens so that two formulas can be compared
' token by token, with cell ranges optionally treated as interchangeable. FmlParser.ParseFormula
' runs three passes. First, a character scanner with quote, bracket and error states builds raw
' tokens, using a TokenStack to pair each opening paren or brace with its close. Second,
' whitespace between suitable neighbours becomes an intersection operator. Third, each token gets
' its number, logical, range, text or operator kind, and sheet or workbook references are expanded
' through ParseExternal. Results land in the shared lst field: Parse fills it, EqualsOrRanges and
' RangeTokens read it, and Tokens copies it out and then empties it.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization

Namespace Differencing
    ''' <summary>
    ''' One formula piece. The parser changes major, minor and value in place while classifying, so
    ''' a token already stored in the result list can still change when a later token is merged into
    ''' it.
    ''' </summary>
    Friend Class FmlToken
        Public value As String
        Public major As Majors
        Public minor As Minors

        Public Sub New(value As String, major As Majors, Optional minor As Minors = Minors.Default)
            Me.value = value
            Me.major = major
            Me.minor = minor
        End Sub

        ''' <summary>
        ''' Matches only when kind, subkind and text all agree; it takes an FmlToken, so it
        ''' overloads rather than overrides Object.Equals.
        ''' </summary>
        Public Function Equals(other As FmlToken) As Boolean
            Return major = other.major AndAlso minor = other.minor AndAlso value = other.value
        End Function

        ''' <summary>
        ''' Like Equals, but two Range tokens match whatever their text. Because minor must already
        ''' agree, the Range test on this token implies both are ranges: A1:A3 and B1:B3 match,
        ''' while a Range A1 and a Number 5 do not.
        ''' </summary>
        Public Function EqualsOrRange(other As FmlToken) As Boolean
            Return major = other.major AndAlso minor = other.minor AndAlso (value = other.value OrElse minor = Minors.Range)
        End Function

        ''' <summary>
        ''' Hashes the same three fields that Equals compares, through HashIt.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return HashIt(CInt(major), CInt(minor), value.GetHashCode)
        End Function

        Public Overrides Function ToString() As String
            ' Fixed-width columns for debug listings, e.g. "Operand" and "Range" each padded to 16
            ' characters, then "A1".
            Return $"{major,-16}|{minor,-16}|{value}"
        End Function
    End Class

    ''' <summary>
    ''' Holds the tokens of the last parsed formula in lst. Parse replaces them, Tokens hands them
    ''' out and clears them, and the comparison and range queries read whatever Parse left there.
    ''' </summary>
    Friend Class FmlParser

        ''' <summary>
        ''' Stack of open Function or Subexpression start tokens; the overloaded Pop turns the
        ''' opener into its closing partner.
        ''' </summary>
        Private Class TokenStack
            Inherits Stack(Of FmlToken)

            ''' <summary>
            ''' Builds a new End token with the opener's major and the given text, e.g. popping the
            ''' Function Start "SUM(" with ")" yields a Function End ")"; returns Nothing when no
            ''' opener is left.
            ''' </summary>
            Public Overloads Function Pop(value As String) As FmlToken
                If Me.Count = 0 Then
                    Return Nothing
                Else
                    Return New FmlToken(value, MyBase.Pop.major, Minors.End)
                End If
            End Function

            ''' <summary>
            ''' Top opener without removing it, or Nothing at top level; the comma handling uses it
            ''' to tell argument separators from union operators.
            ''' </summary>
            Public Function Current() As FmlToken
                If Me.Count = 0 Then
                    Return Nothing
                Else
                    Return Peek()
                End If
            End Function
        End Class

        ''' <summary>
        ''' List with one forward cursor that starts before the first item; MoveNext advances it,
        ''' and Prv, Cur and Nxt read relative to it, returning Nothing instead of throwing at
        ''' either end.
        ''' </summary>
        Private Class TokenList
            Inherits List(Of FmlToken)

            ''' <summary>
            ''' Cursor position: -1 before the first MoveNext, and Count once iteration has run past
            ''' the end.
            ''' </summary>
            Private index As Integer

            Public Sub New()
                MyBase.New(32)
                index = -1
            End Sub

            Public Sub New(capacity As Integer)
                MyBase.New(capacity)
                index = -1
            End Sub

            Public Overloads Sub Add(token As FmlToken)
                MyBase.Add(token)
            End Sub

            Public Overloads Sub Add(value As String, type As Majors, Optional subtype As Minors = Minors.Default)
                Dim tokTemp As New FmlToken(value, type, subtype)
                MyBase.Add(tokTemp)
            End Sub

            ''' <summary>
            ''' Flushes the builder into a token and empties it, so the scanner can start the next
            ''' token in the same buffer.
            ''' </summary>
            Public Overloads Sub Add(sb As StringBuilder, type As Majors, Optional subtype As Minors = Minors.Default)
                Dim tokTemp As New FmlToken(sb.ToString, type, subtype)
                sb.Length = 0
                MyBase.Add(tokTemp)
            End Sub

            ''' <summary>
            ''' Item before the cursor; valid for cursor positions 1 to Count, so after MoveNext has
            ''' run past the end it still returns the last item.
            ''' </summary>
            Public Function Prv() As FmlToken
                If index <= 0 OrElse index >= Me.Count + 1 Then Return Nothing 'IndexOutOfRangeException
                Return Item(index - 1)
            End Function

            ''' <summary>
            ''' Item under the cursor, or Nothing before the first MoveNext and after the last item.
            ''' </summary>
            Public Function Cur() As FmlToken
                If index <= -1 OrElse index >= Me.Count Then Return Nothing
                Return Item(index)
            End Function

            ''' <summary>
            ''' Item after the cursor, or Nothing when the cursor is on the last item or beyond.
            ''' </summary>
            Public Function Nxt() As FmlToken
                If index <= -2 OrElse index >= Me.Count - 1 Then Return Nothing ' IndexOutOfRangeException
                Return Item(index + 1)
            End Function

            ''' <summary>
            ''' Clamps at Count, so repeated calls past the end keep returning False without moving
            ''' further.
            ''' </summary>
            Public Function MoveNext() As Boolean
                index = Math.Min(Me.Count, index + 1)
                Return (index < Me.Count)
            End Function

            Public Function BOF() As Boolean
                Return (index <= 0)
            End Function

            ''' <summary>
            ''' True on the last item or beyond, and also for an empty list.
            ''' </summary>
            Public Function EOF() As Boolean
                Return (index >= Me.Count - 1)
            End Function

            Public Sub Reset()
                index = -1
            End Sub

            ''' <summary>
            ''' Joins token texts without separators, e.g. "SUM(", "A1", ")" gives "SUM(A1)".
            ''' </summary>
            Public Function ToStringValues() As String
                Dim sb As New StringBuilder
                For Each tok As FmlToken In Me
                    sb.Append(tok.value)
                Next
                Return sb.ToString
            End Function
        End Class

        ''' <summary>
        ''' Allows a decimal point and an exponent but no leading sign or thousands separators; a
        ''' leading sign is always scanned as its own token, so a number token never carries one.
        ''' </summary>
        Private Const cNUMBERSTYLE As NumberStyles = NumberStyles.AllowDecimalPoint Or NumberStyles.AllowExponent
        Private Const cQUOTE_DOUBLE As Char = """"c
        Private Const cQUOTE_SINGLE As Char = "'"c
        Private Const cBRACK_OPEN As Char = "["c
        Private Const cBRACK_CLOSE As Char = "]"c
        Private Const cBRACE_OPEN As Char = "{"c
        Private Const cBRACE_CLOSE As Char = "}"c
        Private Const cPAREN_OPEN As Char = "("c
        Private Const cPAREN_CLOSE As Char = ")"c
        Private Const cSPACE As Char = " "c
        Private Const cCOMMA As Char = ","c
        Private Const cSEMICOLON As Char = ";"c
        Private Const cERROR_START As Char = "#"c

        ''' <summary>
        ''' Token objects here can still be changed later in the same parse when a following token
        ''' is merged into them.
        ''' </summary>
        Private ReadOnly lst As TokenList     ' holds the common tokens

        Public Sub New()
            lst = New TokenList
        End Sub

        ''' <summary>
        ''' Empties the results and releases the list's spare capacity.
        ''' </summary>
        Public Sub Clear()
            lst.Clear()
            lst.TrimExcess()
        End Sub

        ''' <summary>
        ''' A null formula is treated as empty and leaves lst empty; RemoveNullTokens is passed as
        ''' True, so empty-text tokens are always dropped.
        ''' </summary>
        Public Sub Parse(fml As String)
            If fml Is Nothing Then fml = String.Empty
            ParseFormula(fml, True)
        End Sub

        Public Function Tokens(fml As String) As FmlToken()
        ' obtains a token array for the given formula

            If fml Is Nothing Then fml = String.Empty
            Parse(fml)
            Tokens = lst.ToArray
            ' Because the list is cleared after copying, a later EqualsOrRanges or RangeTokens
            ' call on this instance sees no tokens; use Parse when those are needed.
            lst.Clear()
        End Function

        ''' <summary>
        ''' Compares the last parse of both parsers position by position; lengths must agree, and
        ''' ranges match whatever their address. SUM(A1:A3)+1 against SUM(B2:B4)+1 differs only in
        ''' range tokens, so it is True; SUM(A1)+1 against SUM(A1)+2 differs in a Number, so it is
        ''' False.
        ''' </summary>
        Public Function EqualsOrRanges(other As FmlParser) As Boolean
            If lst.Count = other.lst.Count Then
                For i = 0 To lst.Count - 1
                    If Not lst(i).EqualsOrRange(other.lst(i)) Then Return False
                Next
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Sheet-qualified references were split by ParseExternal into Text pieces plus an
        ''' Operand/Range piece such as "!A1", so those appear here as that trailing piece.
        ''' </summary>
        Public Function RangeTokens() As FmlToken()
            Return lst.Where(Function(e) e.minor = Minors.Range AndAlso e.major = Majors.Operand).ToArray
        End Function

        ''' <summary>
        ''' Three passes: characters are scanned into TokenList1, whitespace is resolved into
        ''' TokenList2, and the tokens are then classified and appended to lst. The trim flag drops
        ''' whitespace that does not become an intersection and shortens runs to one character;
        ''' Parse never sets it.
        ''' </summary>
        Private Sub ParseFormula(fml As String, RemoveNullTokens As Boolean, Optional trim As Boolean = False)

            Dim index As Integer

            ' Each flag is set only from the default branch and cleared only in its own branch, so
            ' Select Case True handles exactly one mode per character.
            Dim StateInQuotes As Boolean
            Dim StateInSingleQuotes As Boolean
            Dim StateInBrackets As Boolean
            Dim StateInError As Boolean

        ' initialize
            lst.Clear()  ' remove all common tokens for reprocessing

            Dim sbTOKEN As New StringBuilder(256)
            ' TokenList1 receives the raw scan, TokenList2 the tokens after whitespace resolution,
            ' and TokenStack1 tracks open parens and braces.
            Dim TokenList1 As New TokenList(64)
            Dim TokenList2 As New TokenList(64)
            Dim TokenStack1 As New TokenStack

        ' parse the formula into tokens
            Do While index < fml.Length
                Select Case True
                    ' Inside a double-quoted string every character is copied, and a quote
                    ' followed by another quote is an escaped quote that stays in the text; "a""b"
                    ' stays one token.
                    Case StateInQuotes
                        sbTOKEN.Append(fml.Chars(index))
                        index += 1

                        If fml.Chars(index - 1) = cQUOTE_DOUBLE Then
                            If index < fml.Length AndAlso fml.Chars(index) = cQUOTE_DOUBLE Then
                                sbTOKEN.Append(fml.Chars(index))
                                index += 1
                            Else
                                StateInQuotes = False
                                ' The string becomes a finished Text operand including both
                                ' delimiters; its minor is no longer Default, so the third pass
                                ' leaves it alone.
                                TokenList1.Add(sbTOKEN, Majors.Operand, Minors.Text)
                            End If
                        End If

                    ' A single-quoted name ends without emitting a token. The text stays in the
                    ' buffer, so a following !A1 is appended, and 'My Data'!A1 becomes one operand
                    ' that is later classified as a range and split by ParseExternal.
                    Case StateInSingleQuotes ' PROCESS SINGLE QUOTES - MODE
                        sbTOKEN.Append(fml.Chars(index))
                        index += 1

                        If fml.Chars(index - 1) = cQUOTE_SINGLE Then
                            If index < fml.Length AndAlso fml.Chars(index) = cQUOTE_SINGLE Then
                                sbTOKEN.Append(fml.Chars(index))
                                index += 1
                            Else
                                StateInSingleQuotes = False
                            End If
                        End If

                    ' Bracket mode copies up to and including "]", so spaces, commas or operators
                    ' inside brackets stay part of the operand.
                    Case StateInBrackets ' PROCESS [ ] QUOTES - MODE

                        ' vmArr6c[1][1] and similar case
                        If fml.Chars(index) = cBRACK_OPEN AndAlso index > 0 AndAlso fml.Chars(index - 1) = cBRACK_OPEN Then
                            ' A second "[" right after "[" leaves the mode without consuming it,
                            ' so the default branch reprocesses it and flushes the preceding text.
                            ' T[[Col]] yields the operands "T[", "[Col]" and "]", all marked Text
                            ' later, while A[1][1] stays one operand.
                            StateInBrackets = False
                            Continue Do
                        ElseIf fml.Chars(index) = cBRACK_CLOSE Then
                            StateInBrackets = False
                        End If

                        sbTOKEN.Append(fml.Chars(index))
                        index += 1

                    ' Error literals are collected until the buffer equals one of the known ones;
                    ' shorter prefixes keep reading, and a match ends the mode and emits the
                    ' token.
                    Case StateInError
                        sbTOKEN.Append(fml.Chars(index))
                        index += 1

                        ' Nothing shorter than four characters can match, since the shortest
                        ' literal, #N/A, has four.
                        If sbTOKEN.Length < 4 Then Continue Do

                        Dim errval As String = sbTOKEN.ToString

                        Select Case errval
                            Case "#REF!"
                            ' invalid reference
                                StateInError = False
                                ' #REF! gets its own subkind, so the third pass can join it to a
                                ' preceding sheet prefix or to a following fragment.
                                TokenList1.Add(sbTOKEN, Majors.Operand, Minors.RangeError)
                            Case "#NULL!", "#DIV/0!", "#VALUE!", "#NAME?", "#NUM!", "#N/A"
                                StateInError = False
                                TokenList1.Add(sbTOKEN, Majors.Operand, Minors.Error)
                        End Select

                    Case Else

                        ' check for false exponential math operations

                        If sbTOKEN.Length > 1 Then
                            ' A sign right after a mantissa ending in E belongs to the exponent.
                            ' With "1.5E" buffered, the "-" of 1.5E-3 is appended instead of
                            ' becoming an operator, and the whole token later parses as a number.
                            Select Case fml.Chars(index)
                                Case "+"c, "-"c
                                    If Regex.IsMatch(sbTOKEN.ToString, "^[1-9]{1}(\.[0-9]+)?E{1}$") Then
                                        sbTOKEN.Append(fml.Chars(index))
                                        index += 1
                                        Continue Do
                                    End If
                            End Select
                        End If

                        Select Case fml.Chars(index)
                            Case cQUOTE_DOUBLE
                                ' Text pending before a quote is flushed as Unknown; it stays
                                ' Unknown unless a #REF! follows it.
                                If sbTOKEN.Length > 0 Then TokenList1.Add(sbTOKEN, Majors.Unknown)
                                StateInQuotes = True
                                sbTOKEN.Append(fml.Chars(index))
                                index += 1

                            Case cQUOTE_SINGLE
                                If sbTOKEN.Length > 0 Then TokenList1.Add(sbTOKEN, Majors.Unknown)
                                StateInSingleQuotes = True
                                sbTOKEN.Append(fml.Chars(index))
                                index += 1

                            Case cERROR_START
                                ' Flushing before "#" as Unknown lets Sheet1!#REF! be joined
                                ' again: the third pass appends #REF! to the Unknown "Sheet1!" and
                                ' makes it a range error.
                                If sbTOKEN.Length > 0 Then TokenList1.Add(sbTOKEN, Majors.Unknown)
                                StateInError = True
                                sbTOKEN.Append(fml.Chars(index))
                                index += 1

                            Case cPAREN_OPEN
                                If sbTOKEN.Length > 0 Then ' function name followed by an opening paren
                                    sbTOKEN.Append(fml.Chars(index))
                                    TokenList1.Add(sbTOKEN, Majors.Function, Minors.Start)
                                    ' The function name keeps its "(", as in "SUM(", and that same
                                    ' token object is pushed so the matching close can copy its
                                    ' major.
                                    TokenStack1.Push(TokenList1.Item(TokenList1.Count - 1))
                                Else
                                    ' A bare "(" opens a subexpression; commas directly inside it
                                    ' become union operators.
                                    TokenList1.Add(fml.Chars(index), Majors.Subexpression, Minors.Start)
                                    TokenStack1.Push(TokenList1.Item(TokenList1.Count - 1))
                                End If
                                index += 1

                            Case cPAREN_CLOSE
                                If sbTOKEN.Length > 0 Then TokenList1.Add(sbTOKEN, Majors.Operand) ' missing parameter
                                ' Emits an End token with the opener's major and the text ")", so
                                ' function closes and subexpression closes stay distinguishable.
                                TokenList1.Add(TokenStack1.Pop(fml.Chars(index)))
                                index += 1

                            Case cBRACK_OPEN
                                ' A buffer ending in "[" comes from the reprocessed second bracket
                                ' of "[[" and is flushed on its own.
                                If sbTOKEN.Length <> 0 AndAlso sbTOKEN(sbTOKEN.Length - 1) = cBRACK_OPEN Then
                                    TokenList1.Add(sbTOKEN, Majors.Operand)
                                End If
                                StateInBrackets = True
                                sbTOKEN.Append(fml.Chars(index))
                                index += 1

                            Case cBRACK_CLOSE
                                ' A complete bracketed run followed by another "]" is flushed, so
                                ' the extra "]" starts a token of its own.
                                If sbTOKEN.Length <> 0 AndAlso sbTOKEN(0) = cBRACK_OPEN AndAlso sbTOKEN(sbTOKEN.Length - 1) = cBRACK_CLOSE Then
                                    TokenList1.Add(sbTOKEN, Majors.Operand)
                                End If
                                sbTOKEN.Append(fml.Chars(index))
                                index += 1

                            Case cBRACE_OPEN  ' array
                                If sbTOKEN.Length > 0 Then TokenList1.Add(sbTOKEN, Majors.Unknown)
                                ' An array pushes two openers, the "{" itself and an empty row
                                ' opener, so commas inside see a Function on top and become
                                ' argument separators. {1,2;3,4} scans to "{", "", 1, ",", 2, "",
                                ' ";", "", 3, ",", 4, "", "}".
                                TokenList1.Add(fml.Chars(index), Majors.Function, Minors.Start)
                                TokenStack1.Push(TokenList1.Item(TokenList1.Count - 1))
                                TokenList1.Add("", Majors.Function, Minors.Start)
                                TokenStack1.Push(TokenList1.Item(TokenList1.Count - 1))
                                index += 1

                            Case cBRACE_CLOSE  ' array
                                If sbTOKEN.Length > 0 Then TokenList1.Add(sbTOKEN, Majors.Operand)
                                ' Closing pops the row opener first, then the array opener.
                                TokenList1.Add(TokenStack1.Pop(""))
                                TokenList1.Add(TokenStack1.Pop(fml.Chars(index)))
                                index += 1

                            Case cSEMICOLON    ' array
                                If sbTOKEN.Length > 0 Then TokenList1.Add(sbTOKEN, Majors.Operand)
                                ' A semicolon ends the current row and opens the next, which keeps
                                ' the stack balanced; the empty row tokens are dropped in the
                                ' final step when RemoveNullTokens is set.
                                TokenList1.Add(TokenStack1.Pop(""))
                                TokenList1.Add(fml.Chars(index), Majors.Argument)
                            ' the closing row token was already taken; open a new one for the next row
                                TokenList1.Add("", Majors.Function, Minors.Start)
                                TokenStack1.Push(TokenList1.Item(TokenList1.Count - 1))
                                index += 1

                            Case cSPACE, "↵"c
                            ' spaces have special meanings in excel
                            '  SPACE(" ")      : intersect operator between ranges
                            '  "↵"             : line break within a formula
                            ' consecutive spaces and line breaks form one whitespace token

                                If sbTOKEN.Length > 0 Then TokenList1.Add(sbTOKEN, Majors.Operand)     ' flush the pending operand
                                sbTOKEN.Append(fml.Chars(index))
                                index += 1

                            ' double space or double line break, treat as single
                                Do While index < fml.Length AndAlso {" "c, "↵"c}.Contains(fml.Chars(index))
                                    If Not trim Then sbTOKEN.Append(fml.Chars(index))
                                    index += 1
                                Loop

                                ' A run always becomes one Whitespace token; the second pass
                                ' decides whether it is an intersection.
                                TokenList1.Add(sbTOKEN, Majors.Whitespace)

                            Case "&"c, "*"c, "+"c, "-"c, "/"c, "<"c, "="c, ">"c, "^"c

                            ' check for logical comparison operators
                                Select Case fml.Chars(index)
                                    Case "<"c, ">"c
                                        If index + 1 < fml.Length Then
                                            ' Two-character comparisons are taken whole before the
                                            ' one-character fallback, so a<=b gives "a", "<=", "b"
                                            ' rather than "<" and "=".
                                            Select Case fml.Chars(index) & fml.Chars(index + 1)
                                                Case "<=", "<>", ">="
                                                    If sbTOKEN.Length > 0 Then TokenList1.Add(sbTOKEN, Majors.Operand)    ' for cases like t <3 where "t" is in the buffer
                                                    ' Already marked Logical here, so the third pass's
                                                    ' Default-only check leaves these alone.
                                                    TokenList1.Add(fml.Substring(index, 2), Majors.OperatorInfix, Minors.Logical)
                                                    index += 2
                                                    Continue Do
                                            End Select
                                        End If
                                End Select

                                If sbTOKEN.Length > 0 Then TokenList1.Add(sbTOKEN, Majors.Operand)
                                ' One-character operators start unclassified; the third pass
                                ' decides unary or binary for "-" and "+" and gives the rest a
                                ' subkind.
                                TokenList1.Add(fml.Chars(index), Majors.OperatorInfix)
                                index += 1

                            Case "%"c
                                If sbTOKEN.Length > 0 Then TokenList1.Add(sbTOKEN, Majors.Operand)
                                ' "%" is always postfix: 5% gives the operand 5 and a postfix "%".
                                TokenList1.Add(fml.Chars(index), Majors.OperatorPostfix)
                                index += 1

                            Case cCOMMA
                                If sbTOKEN.Length > 0 Then TokenList1.Add(sbTOKEN, Majors.Operand)
                                ' Inside parentheses that do not belong to a function, a comma is
                                ' the range union; at top level or inside a function or array it
                                ' separates arguments. SUM((A1,B1),C1) gives a union, then an
                                ' argument separator.
                                If TokenStack1.Current IsNot Nothing AndAlso TokenStack1.Current.major <> Majors.Function Then
                                    TokenList1.Add(fml.Chars(index), Majors.OperatorInfix, Minors.Union)
                                Else
                                    TokenList1.Add(fml.Chars(index), Majors.Argument)
                                End If
                                index += 1

                            Case Else
                                sbTOKEN.Append(fml.Chars(index))
                                index += 1
                        End Select
                End Select
            Loop

            ' Whatever is still buffered at the end becomes an operand, such as the trailing 2 in
            ' 1+2.
            If sbTOKEN.Length > 0 Then TokenList1.Add(sbTOKEN, Majors.Operand)

        ' remove consecutive white spaces
            Do While TokenList1.MoveNext
                Dim tokCUR As FmlToken = TokenList1.Cur
                ' Non-whitespace passes through unchanged; only Whitespace tokens are checked
                ' against their neighbours.
                If tokCUR.major <> Majors.Whitespace Then
                    TokenList2.Add(tokCUR)
                    Continue Do
                End If
                Dim tokPRV = TokenList1.Prv
                ' Whitespace stays plain unless the previous token is an operand or a closing
                ' function or subexpression.
                If tokPRV Is Nothing OrElse
                (tokPRV.major <> Majors.Operand AndAlso (tokPRV.minor <> Minors.End OrElse
                                                            (tokPRV.major <> Majors.Function AndAlso tokPRV.major <> Majors.Subexpression))) Then
                    If Not trim Then TokenList2.Add(tokCUR)
                    Continue Do
                End If
                Dim tokNXT = TokenList1.Nxt
                ' The next token must be an operand, or a Start token when the previous token is a
                ' Function or Subexpression.
                If tokNXT Is Nothing OrElse
                (tokNXT.major <> Majors.Operand AndAlso (tokNXT.minor <> Minors.Start OrElse
                                                            (tokPRV.major <> Majors.Function AndAlso tokPRV.major <> Majors.Subexpression))) Then
                    If Not trim Then TokenList2.Add(tokCUR)
                    Continue Do
                End If
                ' A qualifying space becomes an intersection operator that keeps the original
                ' whitespace text: A1:B5 C2:D3 gives a range, an Infix/Intersection " ", and a
                ' range.
                TokenList2.Add(tokCUR.value, Majors.OperatorInfix, Minors.Intersection)

            Loop

        ' identify the correct types of the remaining tokens
            Do While TokenList2.MoveNext
                Dim tokPRV As FmlToken = TokenList2.Prv
                Dim tokCUR As FmlToken = TokenList2.Cur

                Select Case tokCUR.major
                    Case Majors.Operand
                        Select Case tokCUR.minor
                            Case Minors.Default
                                Dim temp As Double
                                ' The sign never reaches this parse, because a leading "-" or "+"
                                ' is a separate token. The formula is the invariant one, so "."
                                ' is the decimal point: 2.5E-3 is a number, not a range.
                                If Double.TryParse(tokCUR.value, cNUMBERSTYLE, CultureInfo.InvariantCulture, temp) Then
                                    ' Anything the invariant parse accepts, such as 42, 3.14 or
                                    ' 2.5E-3, is a Number.
                                    tokCUR.minor = Minors.Number
                                ElseIf tokCUR.value = "TRUE" OrElse tokCUR.value = "FALSE" Then
                                    tokCUR.minor = Minors.Logical
                                ElseIf tokPRV IsNot Nothing AndAlso tokPRV.minor = Minors.RangeError Then
                                    ' a token following a #REF! error belongs to it
                                    tokPRV.value += tokCUR.value
                                    ' The fragment itself is skipped; its text is appended to the
                                    ' #REF! token object, which lst holds by reference if that
                                    ' token was added there, so "#REF!" followed by "A1" reads
                                    ' "#REF!A1".
                                    Continue Do
                                ElseIf ((tokCUR.value.StartsWith("[") AndAlso tokCUR.value.EndsWith("]")) OrElse (tokCUR.value.EndsWith("[")) OrElse tokCUR.value = "]") Then
                                    ' bracketed references are treated as text
                                    tokCUR.minor = Minors.Text
                                Else
                                    ' Any other plain operand is taken as a range or a name, such
                                    ' as A1:B2 or Sheet1!A1; those containing "!" are expanded at
                                    ' the end of this loop.
                                    tokCUR.minor = Minors.Range
                                End If
                            Case Minors.RangeError
                                ' a #REF! error following an unknown token is appended to that token,
                                ' which becomes the range error; otherwise the error is kept as is
                                If tokPRV IsNot Nothing AndAlso tokPRV.major = Majors.Unknown Then
                                    ' A prefix flushed as Unknown before "#", like "Sheet1!",
                                    ' absorbs the #REF!, so Sheet1!#REF! becomes one RangeError
                                    ' operand and the #REF! token itself is skipped.
                                    tokPRV.value += tokCUR.value
                                    tokPRV.major = Majors.Operand
                                    tokPRV.minor = Minors.RangeError
                                    Continue Do
                                End If

                        End Select
                    Case Majors.OperatorInfix
                        Select Case tokCUR.value

                            Case "-"
                                ' A minus after an operand, a postfix % or a closing paren is
                                ' subtraction; at the start or after an operator, opener or
                                ' separator it is negation, as in -A1 or 2*-3.
                                If tokPRV IsNot Nothing AndAlso (tokPRV.major = Majors.Operand _
                                                             OrElse tokPRV.major = Majors.OperatorPostfix _
                                                             OrElse (tokPRV.minor = Minors.End AndAlso _
                                                                    (tokPRV.major = Majors.Function _
                                                                  OrElse tokPRV.major = Majors.Subexpression))) Then
                                    tokCUR.minor = Minors.Math
                                Else
                                    tokCUR.major = Majors.OperatorPrefix
                                End If

                            Case "+"
                            'addition, or a unary plus that does nothing
                                If tokPRV IsNot Nothing AndAlso (tokPRV.major = Majors.Operand _
                                                            OrElse tokPRV.major = Majors.OperatorPostfix _
                                                            OrElse (tokPRV.minor = Minors.End AndAlso _
                                                                (tokPRV.major = Majors.Function _
                                                            OrElse tokPRV.major = Majors.Subexpression))) Then
                                    tokCUR.minor = Minors.Math
                                Else
                                    ' A unary plus does nothing, e.g. the "+" after "=" in =+A1.
                                    tokCUR.major = Majors.Noop
                                End If

                            Case Else
                                ' Only operators not yet classified are touched; the two-character
                                ' comparisons were already set to Logical.
                                Select Case tokCUR.minor
                                    Case Minors.Default
                                        Select Case tokCUR.value.Chars(0)
                                            Case "&"c
                                                tokCUR.minor = Minors.Concatenation
                                            Case "="c, "<"c, ">"c
                                                tokCUR.minor = Minors.Logical
                                            Case Else
                                                tokCUR.minor = Minors.Math
                                        End Select
                                End Select
                        End Select
                    Case Majors.Function
                        ' Function tokens include names like "SUM(", the "{" opener, empty row
                        ' openers and function or array closes; the length check guards the empty
                        ' row tokens.
                        If tokCUR.value.Length > 0 AndAlso tokCUR.value.Chars(0) = "@"c Then
                        ' drop the leading "@" of a function name
                            tokCUR.value = tokCUR.value.Substring(1)
                        End If
                End Select

                ' With RemoveNullTokens set, empty-text tokens such as array row markers are
                ' dropped here; the pieces returned by ParseExternal are added as they are,
                ' including empty ones such as a missing path.
                If Not RemoveNullTokens OrElse tokCUR.value.Length <> 0 Then
                    ' Only Range operands reach ParseExternal, so quoted sheet names and book
                    ' prefixes end up as Text pieces, with the address as the final Range piece.
                    If tokCUR.minor = Minors.Range AndAlso tokCUR.value.Contains("!") Then
                        lst.AddRange(ParseExternal(tokCUR))
                    Else
                        lst.Add(tokCUR)
                    End If
                End If
            Loop

        End Sub

        Private Function ParseExternal(cur As FmlToken) As TokenList

        ' handles ranges that reference a sheet or an external workbook.
        ' the reference and range are combined into one token when found.
        ' this expands that token into tokens representing the parts.
        ' ex: [MyBooksName.xls]Label1!B4:D20 becomes [MyBooksName.xls] (book), Label1 (sheet), !B4:D20 (range) tokens

            Const FF_REFERENCE = "!"c

            ' IndexOf returns -1 when the value contains no "!".
            Const FF_DELIM_SPLIT_MAIN = -1
            Const MI_POS_SPLIT_MAIN_REF = 0
            Const MI_POS_SPLIT_MAIN_RANGE = 1

            Const MI_POS_SPLIT_REF_LB = 0
            Const MI_POS_SPLIT_REF_BOOKNAME = 1
            Const MI_POS_SPLIT_REF_RB = 2
            ' MI_POS_INDEX_RB indexes the two-element position array, while MI_POS_SPLIT_REF_RB
            ' indexes the three-element piece array.
            Const MI_POS_INDEX_RB = 1

            Dim rtc As New TokenList
            ' Holds the closing pieces, the range and any closing quote, so they come out after
            ' the reference pieces, in reverse order of pushing.
            Dim tkstack As New TokenStack

            Dim value = cur.value
            Dim indexes() As Integer = {value.IndexOf(FF_REFERENCE)}
            Dim vals() As String

            If indexes(MI_POS_SPLIT_MAIN_REF) = FF_DELIM_SPLIT_MAIN Then     ' no "!" means its only a range
                rtc.Add(cur)
            Else
                ' Only the first "!" splits, and the range piece keeps the "!" itself: Sheet1!A1
                ' gives "Sheet1" and "!A1".
                vals = {value.Substring(0, indexes(MI_POS_SPLIT_MAIN_REF)), value.Substring(indexes(MI_POS_SPLIT_MAIN_REF))} ' range ! separate

                ' Pushed first, so it is popped last and ends the expansion.
                tkstack.Push(New FmlToken(vals(MI_POS_SPLIT_MAIN_RANGE), Majors.Operand, Minors.Range))

                value = vals(MI_POS_SPLIT_MAIN_REF)

            ' handle the case where the reference is wrapped in single quotes
                If value.StartsWith("'"c) AndAlso value.EndsWith("'"c) Then
                    rtc.Add(New FmlToken("'", Majors.Operand, Minors.Text)) ' quotes become their own tokens around the parts
                    tkstack.Push(New FmlToken("'", Majors.Operand, Minors.Text))
                    ' Trim removes every leading and trailing quote, not just one pair.
                    value = value.Trim("'"c)
                End If

                ' The first "[" and the last "]" bound the book name; anything before it is a path
                ' and anything after it is the sheet.
                indexes = {value.IndexOf("["c), value.LastIndexOf("]"c)}

                If indexes(MI_POS_SPLIT_REF_LB) > -1 AndAlso indexes(MI_POS_INDEX_RB) > -1 Then
                    ' dir\[Book.xlsx]Data gives "dir\", "[Book.xlsx]" and "Data"; with no path the
                    ' first piece is the empty string.
                    vals = {value.Substring(0, indexes(MI_POS_SPLIT_REF_LB)),
                        value.Substring(indexes(MI_POS_SPLIT_REF_LB), indexes(MI_POS_INDEX_RB) + 1 - indexes(MI_POS_SPLIT_REF_LB)),
                        value.Substring(indexes(MI_POS_INDEX_RB) + 1) & ""}
                    rtc.Add(New FmlToken(vals(MI_POS_SPLIT_REF_LB), Majors.Operand, Minors.Text)) ' path if any
                    rtc.Add(New FmlToken(vals(MI_POS_SPLIT_REF_BOOKNAME), Majors.Operand, Minors.Text)) ' [book.xlsx]
                    rtc.Add(New FmlToken(vals(MI_POS_SPLIT_REF_RB), Majors.Operand, Minors.Text)) ' <remainder if any>
                Else
                    rtc.Add(New FmlToken(value, Majors.Operand, Minors.Text)) ' sheet reference without a book
                End If

                ' Pops the closing quote, if one was pushed, and then the range, so 'My Data'!A1
                ' expands to "'", "My Data", "'", "!A1".
                Do While tkstack.Count <> 0
                    rtc.Add(tkstack.Pop)
                Loop
            End If
            Return rtc

        End Function

        Public Overrides Function ToString() As String
        ' for debugging

            Const Separator = "|"c

            ' Renders value(minor) pairs joined by "|", e.g. "SUM((Start)|A1(Range)|)(End)".
            Return Join(lst.Select(Function(e) String.Format("{0}({1})", e.value, e.minor)).ToArray, Separator)

        End Function
    End Class
End Namespace
