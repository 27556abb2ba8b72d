Imports System.Collections.ObjectModel
Imports System.Text

<System.Runtime.InteropServices.ComVisible(False)>
Public Class Equivalents
    Inherits ObservableCollection(Of Equivalent)

    Const REC_DELIM = ";"
    ''' <summary>
    ''' Equivalent.ToString joins the two values with this delimiter.
    ''' </summary>
    Friend Const FLD_DELIM = ","

    Sub New()
        MyBase.New
    End Sub

    Public Property Data As String
        Get
            Return Me.ToString
        End Get
        Set(value As String)
            ' Null or empty leaves the list unchanged. Parsed pairs are added to the existing
            ' items, not put in their place.
            If Not String.IsNullOrEmpty(value) Then
                Try
                    Dim c As String() = New String() {}
                    ' A trailing ";" is dropped so that Split does not yield an empty last record.
                    If value.EndsWith(REC_DELIM) Then
                        c = Split(value.Substring(0, value.Length - 1), REC_DELIM)
                    Else
                        c = Split(value, REC_DELIM)
                    End If
                    For Each s As String In c
                        If s.Contains(FLD_DELIM) Then
                            Dim s1 As String() = Split(s, FLD_DELIM)
                            ' A record needs exactly two fields; "a,b,c" is skipped. A value
                            ' containing ',' or ';' does not read back as the same pair.
                            If s1.Count = 2 Then
                                MyBase.Add(New Equivalent(s1(0), s1(1)))
                            End If
                        End If
                    Next
                Catch ex As Exception

                End Try
            End If
        End Set
    End Property

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(256)
        For Each itm In MyBase.Items
            sb.Append(itm.ToString)
            sb.Append(REC_DELIM)
        Next
        If sb.Length > 0 Then
            ' Removes the last ";". For example, pairs (A,B),(C,D) give "A,B;C,D", and an empty
            ' list gives "".
            sb.Length -= 1
        End If
        Return sb.ToString
    End Function

End Class

<System.Runtime.InteropServices.ComVisible(False)>
Public Class Equivalent
    Implements IEquatable(Of Equivalent)

    Private _ValueA As String = String.Empty, _ValueB As String = String.Empty

    Sub New()
        MyBase.New
    End Sub

    Sub New(A As String, B As String)
        MyBase.New
        ValueA = A
        ValueB = B
    End Sub

    Public Property ValueA As String
        Get
            Return _ValueA
        End Get
        Set(value As String)
            ' Stored upper-case, and null becomes "". Exact compares are therefore
            ' case-insensitive.
            _ValueA = If(value, "").ToUpperInvariant
        End Set
    End Property
    Public Property ValueB As String
        Get
            Return _ValueB
        End Get
        Set(value As String)
            _ValueB = If(value, "").ToUpperInvariant
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return String.Format("{0}{1}{2}", ValueA, Equivalents.FLD_DELIM, ValueB)
    End Function

    ''' <summary>
    ''' Tries exact, then swapped, then wildcard in both orders, then masking. The first hit wins.
    ''' </summary>
    Public Overloads Function Equals(other As Equivalent) As Boolean Implements IEquatable(Of Equivalent).Equals

        If other.ValueA.Equals(ValueA) AndAlso other.ValueB.Equals(ValueB) Then
            Return True
        ElseIf other.ValueA.Equals(ValueB) AndAlso other.ValueB.Equals(ValueA) Then
            Return True
        ElseIf MatchWildcard(other.ValueA, ValueA) AndAlso MatchWildcard(other.ValueB, ValueB) Then
            Return True 'Wildcard match
        ElseIf MatchWildcard(other.ValueA, ValueB) AndAlso MatchWildcard(other.ValueB, ValueA) Then
            Return True 'Wildcard match
        ElseIf IsWildcard(ValueA) AndAlso IsWildcard(ValueB) Then
            If ReplaceWildcard(other.ValueA, ValueA).Equals(ReplaceWildcard(other.ValueB, ValueB)) Then
                Return True 'Wildcard match
            ElseIf ReplaceWildcard(other.ValueA, ValueB).Equals(ReplaceWildcard(other.ValueB, ValueA)) Then
                Return True 'Wildcard match
            End If
        End If
        Return False
    End Function

    Private Shared Function IsWildcard(s As String) As Boolean
        Return s.StartsWith("*") AndAlso s.EndsWith("*")
    End Function

    Private Shared Function ReplaceWildcard(value As String, equi As String) As String
        Dim s As String = equi
        ' "*" or "**" has no inner text, so the value stays unchanged.
        If s.Length <= 2 Then
            Return value
        Else
            s = s.Substring(1, s.Length - 2)
            Dim rep As New String("X"c, s.Length)
            Return value.Replace(s, rep)
        End If
    End Function


    ''' Returns true if value "text" matches a "pattern" where pattern can be anything:
    ''' "a", "a*", "*a", "a*b*c", etc. "?" means any symbol.
    ''' Function does not use Regex and catastrophic backtracking. Can be safely used with 
    ''' any user input. Params: ignorecase := true - Regex(pattern, IgnoreCase) same meaning.
    ''' cCard - any symbol, sCard - any string.
    Private Shared Function MatchWildcard(text As String, pattern As String, Optional ignoreCase As Boolean = True, Optional cCard As Char = "?"c, Optional sCard As Char = "*"c) As Boolean
        ' Null values never match
        If text Is Nothing OrElse pattern Is Nothing Then
            Return False
        End If

        ' Backtracking will be performed for every '*' char found in pattern.
        ' Each backtrack entry consists of two numbers: text char index and wildcard char index.
        Dim backtrackingTextIndex((text.Length + 1) * (pattern.Length + 1) - 1) As Integer
        Dim backtrackingPatternIndex(backtrackingTextIndex.Length - 1) As Integer
        Dim backtrackPos As Integer = -1
        Dim textPos As Integer = 0
        Dim pPos As Integer = 0

        ' State matrix avoids processing the same state twice
        Dim matrix(text.Length, pattern.Length) As Boolean

        If ignoreCase Then
            text = text.ToLower()
            pattern = pattern.ToLower()
        End If

        ' Same char, same index
        While textPos < text.Length AndAlso pPos < pattern.Length AndAlso pattern(pPos) <> sCard AndAlso (text(textPos) = pattern(pPos) OrElse pattern(pPos) = cCard)
            ' Same char, same index
            textPos += 1
            pPos += 1
        End While


        ' Now, if we are at end of both pattern and text
        '- at beginning of the pattern, but it's an asterix - it automatically matches
        matrix(textPos, pPos) = (pPos = pattern.Length OrElse pattern(pPos) = sCard)
        If matrix(textPos, pPos) Then
            ' On a local variable this is a plain pre-increment that returns the new value.
            backtrackPos = Threading.Interlocked.Increment(backtrackPos)
            backtrackingTextIndex(backtrackPos) = textPos
            backtrackingPatternIndex(backtrackPos) = pPos
        End If

        Dim fLoop As Boolean = False

        While backtrackPos >= 0 AndAlso Not fLoop
            ' Pull next unprocessed state from backtrack data
            textPos = backtrackingTextIndex(backtrackPos)
            ' Pops the top entry. After the decrement, backtrackPos + 1 is the slot just read for
            ' textPos, so both indexes come from the same entry.
            pPos = backtrackingPatternIndex(Math.Max(Threading.Interlocked.Decrement(backtrackPos), backtrackPos + 1))

            ' Success condition: end of both text and pattern
            If textPos = text.Length AndAlso pPos = pattern.Length Then
                fLoop = True
                Exit While
            End If

            ' Trailing wildcard matches the rest of the text
            If pPos = pattern.Length - 1 Then
                fLoop = True
                Exit While
            End If

            ' The '*' at pPos takes text(textPos..i-1), and the segment after it is tried from
            ' each start i.
            For i As Integer = textPos To text.Length - 1
                Dim curPos As Integer = i
                Dim cpPos As Integer = pPos + 1

                While curPos < text.Length AndAlso cpPos < pattern.Length AndAlso pattern(cpPos) <> sCard AndAlso (text(curPos) = pattern(cpPos) OrElse pattern(cpPos) = cCard)
                    ' Same char, same index
                    curPos += 1
                    cpPos += 1
                End While

                ' Same termination condition as above, but with the following inverted cpPos compare
                If (cpPos = pattern.Length AndAlso curPos = text.Length) OrElse (cpPos < pattern.Length AndAlso pattern(cpPos) = sCard) Then
                    If Not matrix(curPos, cpPos) Then
                        matrix(curPos, cpPos) = True
                        backtrackPos = Threading.Interlocked.Increment(backtrackPos)
                        backtrackingTextIndex(backtrackPos) = curPos
                        backtrackingPatternIndex(backtrackPos) = cpPos
                    End If
                End If
            Next
        End While

        Return fLoop
    End Function

End Class
