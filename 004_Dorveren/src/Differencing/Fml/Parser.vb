' Splits a spreadsheet formula string into a flat, read-only sequence of Token objects and exposes
' queries over the references it contains. Assigning Formula stores the text, trimmed when Trim is
' set, and runs Parse. Parse fills the collection in three passes. The first is a character
' scanner that builds raw tokens and tracks open functions, subexpressions and array rows on a
' TokenStack. The second turns spaces between operands into intersection operators, and the third
' classifies operands and operators, with TokenList serving as both buffer and cursor.
' HasDifferentStructure compares two parsed formulas token by token while ignoring the text of
' references.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Collections.ObjectModel
Imports System
Imports System.Collections.Generic

Namespace Differencing.Fml
#Disable Warning IDVSSA012
''' <summary>
''' Callers see a read-only collection; Parse fills the wrapped list through the protected Items
''' property, and each assignment to Formula replaces its contents.
''' </summary>
Class Parser
    Inherits ReadOnlyCollection(Of Token)

#Enable Warning IDVSSA012

#Region "Parsing Constants"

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

#End Region

#Region "Classes"

    ''' <summary>
    ''' Holds the Start tokens of open functions, subexpressions and array rows, so that each
    ''' closing character can produce a matching End token.
    ''' </summary>
    Private Class TokenStack
        Inherits Stack(Of Token)

        ''' <summary>
        ''' Discards the popped opener and returns a fresh token with the given text, the opener's
        ''' Type and the End subtype, so a ')' closing 'SUM(' yields a Function End token; returns
        ''' Nothing when nothing is open.
        ''' </summary>
        Public Function Pop(Optional ByVal value As String = "") As Token
            If Me.Count = 0 Then Return Nothing
            Return New Token(value, MyBase.Pop().Type, TokenSubType.[End])
        End Function

        ''' <summary>
        ''' Looks at the innermost open token without removing it, or returns Nothing when the stack
        ''' is empty; the comma rule uses it to tell a union from an argument separator.
        ''' </summary>
        Public Function Current() As Token
            If Me.Count = 0 Then Return Nothing
            Return Me.Peek()
        End Function
    End Class

    ''' <summary>
    ''' Collects tokens in order and carries a cursor (index) that the later passes of Parse use to
    ''' look at the neighbours of the current token.
    ''' </summary>
    Private Class TokenList
        Inherits List(Of Token)

        Public Sub New()
            MyBase.New(32)
        End Sub

        Public Sub New(capacity As Integer)
            MyBase.New(capacity)
        End Sub

        ''' <summary>
        ''' Returns the added token so a caller can push the same instance onto the TokenStack in
        ''' one expression.
        ''' </summary>
        Public Function Add(ByVal token As Token) As Token
            MyBase.Add(token)
            Return token
        End Function

        Public Function Add(ByVal value As String, ByVal type As TokenType, Optional subtype As TokenSubType = TokenSubType.[Default]) As Token
            Dim token As New Token(value, type, subtype)
            MyBase.Add(token)
            Return token
        End Function

        ''' <summary>
        ''' Copies the buffer text into a new token and then empties the buffer, so the scanner can
        ''' flush a token and keep reusing the same StringBuilder.
        ''' </summary>
        Public Function Add(ByRef value As StringBuilder, ByVal type As TokenType, Optional subtype As TokenSubType = TokenSubType.[Default]) As Token
            Dim token As New Token(value.ToString(), type, subtype)
            value.Length = 0
            MyBase.Add(token)
            Return token
        End Function

        ''' <summary>
        ''' Cursor position; -1 means before the first token, so the first MoveNext lands on index
        ''' 0.
        ''' </summary>
        Private index As Integer = -1

        ''' <summary>
        ''' Returns the token just before the cursor, or Nothing at the first position or before the
        ''' start.
        ''' </summary>
        Public Function Prv() As Token
            If Me.index <= 0 OrElse Me.index >= (Me.Count + 1) Then Return Nothing
            Return Me(Me.index - 1)
        End Function

        Public Function Cur() As Token
            If Me.index <= -1 OrElse Me.index >= Me.Count Then Return Nothing
            Return Me(Me.index)
        End Function

        ''' <summary>
        ''' Returns the token just after the cursor, or Nothing when the cursor is on the last
        ''' token.
        ''' </summary>
        Public Function Nxt() As Token
            If Me.index <= -2 OrElse Me.index >= (Me.Count - 1) Then Return Nothing
            Return Me(Me.index + 1)
        End Function

        ''' <summary>
        ''' Advances the cursor but never past Count, so repeated calls at the end keep returning
        ''' False; a While loop over MoveNext visits each token once.
        ''' </summary>
        Public Function MoveNext() As Boolean
            Me.index = Math.Min(Me.Count, (Me.index + 1))
            Return Me.index < Me.Count
        End Function

        Public Function BOF() As Boolean
            Return Me.index <= 0
        End Function

        ''' <summary>
        ''' True when the cursor is on the last token or beyond, which includes an empty list.
        ''' </summary>
        Public Function EOF() As Boolean
            Return Me.index >= (Me.Count - 1)
        End Function

        Public Sub Reset()
            Me.index = -1
        End Sub

        ''' <summary>
        ''' Concatenates the token values in list order, regardless of where the cursor is.
        ''' </summary>
        Public Function ToStringValues() As String

            Dim retVal As New StringBuilder()
            For Each token As Token In Me
                retVal.Append(token.Value)
            Next token

            Return retVal.ToString
        End Function
    End Class

#End Region

    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Private _formula As String
    ''' <summary>
    ''' Must be set before Formula is assigned, because the setter and Parse read it. When True, the
    ''' text is trimmed, runs of spaces collapse to one and whitespace that is not an intersection
    ''' is dropped. The constructor that takes a formula parses with this still False.
    ''' </summary>
    Public Property Trim As Boolean


    Public Sub New()
        MyBase.New(New List(Of Token))
    End Sub

    Public Sub New(ByVal formula As String)
        MyBase.New(New List(Of Token))
        Me.Formula = formula
    End Sub

    ''' <summary>
    ''' References of either kind; the query runs again on each enumeration, so it reflects the
    ''' latest parse.
    ''' </summary>
    Public ReadOnly Property RefsAll As IEnumerable(Of Token)
        Get
            Return Items.Where(Function(e) e.Subtype = TokenSubType.Range OrElse e.Subtype = TokenSubType.RangeError)
        End Get
    End Property

    Public ReadOnly Property RefsValid As IEnumerable(Of Token)
        Get
            Return Items.Where(Function(e) e.Subtype = TokenSubType.Range)
        End Get
    End Property

    Public ReadOnly Property RefsError As IEnumerable(Of Token)
        Get
            Return Items.Where(Function(e) e.Subtype = TokenSubType.RangeError)
        End Get
    End Property

    Public Property Formula() As String
        Get
            Return Me._formula
        End Get
        Set(value As String)
            ' Null, empty and all-whitespace text is rejected before anything is assigned, so the
            ' previous formula and tokens stay in place.
            If String.IsNullOrWhiteSpace(value) Then Throw New ArgumentNullException("formula")
            If Me.Trim Then
                Me._formula = value.Trim
            Else
                Me._formula = value
            End If
            ' Parse is always asked to drop empty-valued tokens here, which removes the markers
            ' around array rows.
            Me.Parse(True)
        End Set
    End Property


    ''' <summary>
    ''' Joins only reference texts; for example '=A1+Sheet2!B2' gives 'A1|Sheet2!B2'.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Join("|", Me.RefsAll.Select(Function(e) e.Value))
    End Function


    ''' <summary>
    ''' Concatenates every token's text; whitespace dropped under Trim and a leading '@' removed
    ''' from a function name make the result differ from the input.
    ''' </summary>
    Public ReadOnly Property FormulaRebuild As String
        Get
            Return String.Join("", Me.Items.Select(Function(e) e.Value))
        End Get
    End Property

    Public ReadOnly Property ItemsArray As Token()
        Get
            Return Me.Items.ToArray
        End Get
    End Property

    ''' <summary>
    ''' Returns True at the first mismatch in token count, reference count, or per-position Type and
    ''' Subtype. Values are compared too, except for Range tokens. So '=SUM(A1:B2)' and
    ''' '=SUM(C3:D4)' give False, while '=SUM(A1)' and '=MAX(A1)' give True because their function
    ''' tokens differ.
    ''' </summary>
    Public Function HasDifferentStructure(other As Parser) As Boolean
        If Me.Count <> other.Count Then Return True
        If Me.RefsAll.Count <> other.RefsAll.Count Then Return True
        For i As Integer = 0 To Me.Count - 1
            If Me(i).Type <> other(i).Type Then Return True
            If Me(i).Subtype <> other(i).Subtype Then Return True
            If Me(i).Value <> other(i).Value AndAlso Me(i).Subtype <> TokenSubType.Range Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' RemoveNullTokens controls whether tokens with empty text, such as the array row markers,
    ''' reach the collection.
    ''' </summary>
    Private Sub Parse(ByVal RemoveNullTokens As Boolean)
        If Me.Count > 0 Then Me.Items.Clear()
        ' At most one of these flags is set at a time; while one is set, characters are copied
        ' into buf without being treated as separators.
        Dim InString As Boolean = False
        Dim InSheetname As Boolean = False
        Dim InStructure As Boolean = False
        Dim InError As Boolean = False
        Dim chars_ As Char() = Me._formula
        Dim pos As Integer = 0
        ' Accumulates the text of the token being built; every flush through TokenList.Add empties
        ' it again.
        Dim buf As New StringBuilder(256)

        Dim list_ As New TokenList
        Dim stack As New TokenStack

        While pos < chars_.Length
            Select Case True
                Case InString
                    buf.Append(chars_(pos))
                    pos += 1
                    ' A doubled quote is an escaped quote and stays in the string, so "a""b" is
                    ' one Text token; a single quote character ends the string and emits it.
                    If chars_(pos - 1) = cQUOTE_DOUBLE Then
                        If pos < chars_.Length AndAlso chars_(pos) = cQUOTE_DOUBLE Then
                            buf.Append(chars_(pos))
                            pos += 1
                        Else
                            InString = False
                            list_.Add(buf, TokenType.Operand, TokenSubType.Text)
                        End If
                    End If

                Case InSheetname
                    buf.Append(chars_(pos))
                    pos += 1
                    ' Doubled single quotes are escapes here. The closing quote only clears the
                    ' flag and emits nothing, so the name and the '!A1' after it form one operand,
                    ' as in 'My Sheet'!A1.
                    If chars_(pos - 1) = cQUOTE_SINGLE Then
                        If pos < chars_.Length AndAlso chars_(pos) = cQUOTE_SINGLE Then
                            buf.Append(chars_(pos))
                            pos += 1
                        Else
                            InSheetname = False
                        End If
                    End If

                Case InStructure
                    buf.Append(chars_(pos))
                    pos += 1
                    ' Everything up to the first ']' joins the current buffer, so R[-2]C is not
                    ' split at the sign or at any comma or space inside the brackets.
                    If chars_(pos - 1) = cBRACK_CLOSE Then InStructure = False

                Case InError
                    buf.Append(chars_(pos))
                    pos += 1
                    ' Checked after every character from the fourth on. '#REF!' becomes a
                    ' RangeError and the other listed literals an Error. Any other text keeps
                    ' being absorbed, up to the end of the formula if nothing matches.
                    If buf.Length >= 4 Then
                        Select Case buf.ToString
                            Case "#REF!"
                                InError = False
                                list_.Add(buf, TokenType.Operand, TokenSubType.RangeError)
                            Case "#NULL!", "#DIV/0!", "#VALUE!", "#NAME?", "#NUM!", "#N/A"
                                InError = False
                                list_.Add(buf, TokenType.Operand, TokenSubType.Error)
                            Case Else
                                'weitersuchen
                        End Select
                    End If

                Case Else
                    ' A sign directly after a mantissa and 'E' stays in the number: buf '2.5E'
                    ' followed by '-' matches the pattern, so '2.5E-3' is one operand and not a
                    ' subtraction. The pattern accepts only a single leading digit from 1 to 9.
                    If buf.Length > 1 Then
                        '2.487523E-14
                        With chars_(pos)
                            If .Equals("+"c) OrElse .Equals("-"c) Then
                                If Regex.IsMatch(buf.ToString, "^[1-9]{1}(\.[0-9]+)?E{1}$") Then
                                    buf.Append(chars_(pos))
                                    pos += 1
                                    Continue While
                                End If
                            End If
                        End With
                    End If


                    Select Case chars_(pos)
                        Case cQUOTE_DOUBLE
                            ' Pending text before a double quote, a single quote, '#' or '{' is
                            ' emitted as Unknown; the third pass later merges an Unknown that is
                            ' directly followed by a #REF! error into one RangeError operand.
                            If buf.Length > 0 Then list_.Add(buf, TokenType.Unknown, TokenSubType.[Default])
                            InString = True
                            buf.Append(chars_(pos))
                            pos += 1

                        Case cQUOTE_SINGLE
                            If buf.Length > 0 Then list_.Add(buf, TokenType.Unknown, TokenSubType.[Default])
                            InSheetname = True
                            buf.Append(chars_(pos))
                            pos += 1

                        Case cERROR_START
                            If buf.Length > 0 Then list_.Add(buf, TokenType.Unknown, TokenSubType.[Default])
                            InError = True
                            buf.Append(chars_(pos))
                            pos += 1

                        ' Unlike the other openers, '[' does not flush buf, so a bracketed part
                        ' stays attached to the text before it.
                        Case cBRACK_OPEN
                            InStructure = True
                            buf.Append(chars_(pos))
                            pos += 1

                        Case cPAREN_OPEN
                            ' Text right before '(' is a function name: 'SUM' plus '(' becomes the
                            ' Function Start token 'SUM(', while a bare '(' opens a Subexpression.
                            ' Either one is pushed so the matching ')' can close it.
                            If buf.Length > 0 Then
                                buf.Append(chars_(pos))
                                stack.Push(list_.Add(buf, TokenType.Function, TokenSubType.Start))
                            Else
                                stack.Push(list_.Add(CStr(chars_(pos)), TokenType.Subexpression, TokenSubType.Start))
                            End If
                            pos += 1

                        Case cPAREN_CLOSE
                            If buf.Length > 0 Then list_.Add(buf, TokenType.Operand, TokenSubType.[Default])
                            ' The End token takes its Type from whatever is innermost on the
                            ' stack.
                            list_.Add(stack.Pop(CStr(chars_(pos))))
                            pos += 1

                        ' An array pushes two openers: '{' itself and an empty-valued row marker.
                        ' ';' closes the current row marker and opens a new one, and '}' pops the
                        ' row marker and then '{'.
                        Case cBRACE_OPEN
                            If buf.Length > 0 Then list_.Add(buf, TokenType.Unknown, TokenSubType.[Default])
                            stack.Push(list_.Add("{", TokenType.Function, TokenSubType.[Start]))
                            stack.Push(list_.Add("", TokenType.Function, TokenSubType.[Start]))
                            pos += 1

                        Case cBRACE_CLOSE
                            If buf.Length > 0 Then list_.Add(buf, TokenType.Operand, TokenSubType.[Default])
                            list_.Add(stack.Pop(""))
                            list_.Add(stack.Pop("}"))
                            pos += 1

                        ' Always pops the innermost opener and pushes a fresh empty one, which
                        ' inside an array separates rows.
                        Case cSEMICOLON
                            If buf.Length > 0 Then list_.Add(buf, TokenType.Operand, TokenSubType.[Default])
                            list_.Add(stack.Pop(""))
                            list_.Add(CStr(chars_(pos)), TokenType.Argument, TokenSubType.[Default])
                            stack.Push(list_.Add("", TokenType.Function, TokenSubType.[Start]))
                            pos += 1

                        Case cSPACE
                            If buf.Length > 0 Then list_.Add(buf, TokenType.Operand, TokenSubType.[Default])
                            buf.Append(chars_(pos))
                            pos += 1
                            ' A run of spaces becomes one Whitespace token; under Trim only the
                            ' first space is kept in its text.
                            While (pos < chars_.Length) AndAlso (chars_(pos) = cSPACE)
                                If Trim = False Then
                                    buf.Append(chars_(pos))
                                End If
                                pos += 1
                            End While
                            list_.Add(buf, TokenType.Whitespace, TokenSubType.[Default])

                        Case "<"c, ">"c, "&"c, "="c, "*"c, "+"c, "-"c, "/"c, "^"c
                            ' Two-character comparisons are recognised only when a next character
                            ' exists, and they are emitted already marked Logical.
                            If (chars_(pos) = "<"c OrElse chars_(pos) = ">"c) AndAlso (pos + 1 < chars_.Length) Then
                                Dim str As String = CStr(chars_(pos)) & CStr(chars_(pos + 1))
                                If str = "<=" OrElse str = "<>" OrElse str = ">=" Then
                                    If buf.Length > 0 Then list_.Add(buf, TokenType.Operand, TokenSubType.[Default])
                                    list_.Add(str, TokenType.OperatorInfix, TokenSubType.Logical)
                                    pos += 2
                                    Continue While
                                End If
                            End If
                            ' Any other operator character, including a '<' or '>' not followed by
                            ' '=' or '>', becomes a one-character infix operator that the third
                            ' pass classifies.
                            If buf.Length > 0 Then list_.Add(buf, TokenType.Operand, TokenSubType.[Default])
                            list_.Add(CStr(chars_(pos)), TokenType.OperatorInfix, TokenSubType.[Default])
                            pos += 1

                        Case "%"c
                            If buf.Length > 0 Then list_.Add(buf, TokenType.Operand, TokenSubType.[Default])
                            list_.Add(CStr(chars_(pos)), TokenType.OperatorPostfix, TokenSubType.[Default])
                            pos += 1

                        Case cCOMMA
                            If buf.Length > 0 Then list_.Add(buf, TokenType.Operand, TokenSubType.[Default])
                            ' A comma directly inside a subexpression is the union operator, as in
                            ' '(A1,B1)'; inside a function call, inside an array or at top level
                            ' it separates arguments.
                            If stack.Current() IsNot Nothing AndAlso (stack.Current().Type <> TokenType.[Function]) Then
                                list_.Add(CStr(chars_(pos)), TokenType.OperatorInfix, TokenSubType.Union)
                            Else
                                list_.Add(CStr(chars_(pos)), TokenType.Argument, TokenSubType.[Default])
                            End If
                            pos += 1

                        Case Else
                            buf.Append(chars_(pos))
                            pos += 1
                    End Select
            End Select
        End While

        ' Flushes text still pending at the end, such as a final reference or an error literal
        ' that never matched.
        If buf.Length > 0 Then list_.Add(buf, TokenType.Operand, TokenSubType.[Default])

        ' Second pass: a space between two operands, or after a closing parenthesis, becomes the
        ' intersection operator, as in 'A1:C3 B2:D4'; other whitespace is kept only when Trim is
        ' False.
        Dim list2_ As New TokenList(list_.Count)

        While list_.MoveNext
            Dim token As Token = list_.Cur

            If token.Type <> TokenType.Whitespace Then
                list2_.Add(token)
            Else
                ' Neighbours come from the raw list, so adjacency is judged before any whitespace
                ' is removed.
                Dim prev As Token = list_.Prv
                If prev IsNot Nothing AndAlso (prev.Type = TokenType.Operand OrElse (prev.Subtype = TokenSubType.[End] AndAlso (prev.Type = TokenType.Function OrElse prev.Type = TokenType.Subexpression))) Then
                    Dim [next] As Token = list_.Nxt
                    If [next] IsNot Nothing AndAlso ([next].Type = TokenType.Operand OrElse ([next].Subtype = TokenSubType.Start AndAlso (prev.Type = TokenType.Function OrElse prev.Type = TokenType.Subexpression))) Then
                        list2_.Add(token.Value, TokenType.OperatorInfix, TokenSubType.Intersection)
                    ElseIf Not Trim Then
                        list2_.Add(token)
                    End If
                ElseIf Not Trim Then
                    list2_.Add(token)
                End If
            End If
        End While
        ' Third pass: classifies tokens and copies them into Items; prev is the previous token of
        ' list2_, even when that token was merged into another.
        While list2_.MoveNext

            Dim prev As Token = list2_.Prv
            Dim current As Token = list2_.Cur

            Select Case current.Type
                Case TokenType.Operand
                    Select Case current.Subtype

                        Case TokenSubType.[Default]
                            'REF.HTTP.RU!R[-2]C|+|R[-3]C|+|R1C|+|R4C|+|R6C
                            Dim number As Double
                            ' Unsigned numbers in invariant format, with an optional decimal point
                            ' and exponent, become Number. Upper-case 'TRUE' and 'FALSE' become
                            ' Logical. Everything else, including names, becomes Range.
                            If Double.TryParse(current.Value, Globalization.NumberStyles.AllowExponent Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, number) Then
                                current.Subtype = TokenSubType.Number
                            ElseIf current.Value = "TRUE" OrElse current.Value = "FALSE" Then
                                current.Subtype = TokenSubType.Logical
                            ElseIf prev IsNot Nothing AndAlso prev.Subtype = TokenSubType.RangeError Then
                                prev.Value &= current.Value
                                Continue While
                            Else
                                current.Subtype = TokenSubType.Range
                            End If

                        Case TokenSubType.RangeError
                            ' 'Sheet1!#REF!' arrives as an Unknown 'Sheet1!' followed by a
                            ' RangeError '#REF!'. The two are merged into the Unknown token, which
                            ' becomes a RangeError operand, and the second token is skipped.
                            If (prev IsNot Nothing AndAlso prev.Type = TokenType.Unknown) Then
                                prev.Value &= current.Value
                                prev.Type = TokenType.Operand
                                prev.Subtype = TokenSubType.RangeError
                                Continue While
                            End If
                    End Select

                Case TokenType.[Function]
                    ' A leading '@' is stripped from function names, so '@SUM(' is stored as
                    ' 'SUM('.
                    If current.Value.Length > 0 Then
                        If current.Value(0) = "@"c Then
                            current.Value = current.Value.Substring(1)
                        End If
                    End If

                Case TokenType.OperatorInfix
                    Select Case current.Value
                        Case "-"
                            ' A minus after an operand, a postfix '%' or a closing parenthesis is
                            ' a subtraction; otherwise it becomes prefix negation, as in '=-A1',
                            ' where it follows '='.
                            If prev IsNot Nothing Then
                                If prev.Type = TokenType.Operand OrElse prev.Type = TokenType.OperatorPostfix OrElse (prev.Subtype = TokenSubType.[End] AndAlso (prev.Type = TokenType.[Function] OrElse prev.Type = TokenType.Subexpression)) Then
                                    current.Subtype = TokenSubType.Math
                                End If
                            End If
                            If current.Subtype <> TokenSubType.Math Then
                                current.Type = TokenType.OperatorPrefix
                            End If

                        Case "+"
                            ' A plus with no left operand, as in '=+A1', becomes Noop; it keeps
                            ' its text and stays in the collection.
                            If prev IsNot Nothing Then
                                If prev.Type = TokenType.Operand OrElse prev.Type = TokenType.OperatorPostfix OrElse (prev.Subtype = TokenSubType.[End] AndAlso (prev.Type = TokenType.[Function] OrElse prev.Type = TokenType.Subexpression)) Then
                                    current.Subtype = TokenSubType.Math
                                End If
                            End If
                            If current.Subtype <> TokenSubType.Math Then
                                current.Type = TokenType.Noop
                            End If

                        Case Else
                            ' Only operators still at Default are classified by their first
                            ' character; two-character comparisons, unions and intersections
                            ' already carry a subtype.
                            If current.Subtype = TokenSubType.[Default] Then
                                Select Case current.Value(0)
                                    Case "&"c
                                        current.Subtype = TokenSubType.Concatenation
                                    Case "="c, ">"c, "<"c
                                        current.Subtype = TokenSubType.Logical
                                    Case Else
                                        current.Subtype = TokenSubType.Math
                                End Select
                            End If
                    End Select

            End Select

            ' Tokens merged into a predecessor never get here because of Continue While;
            ' empty-valued tokens are dropped when RemoveNullTokens is True.
            If Not RemoveNullTokens OrElse current.Value.Length <> 0 Then Items.Add(current)

        End While
    End Sub

End Class
End Namespace
