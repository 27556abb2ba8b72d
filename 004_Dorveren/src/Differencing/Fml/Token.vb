' A formula piece is kept as its text plus a type and a subtype, and two tokens count as equal
' only when all three match.
Namespace Differencing.Fml
    Class Token
        Public Value As String
        Public Type As TokenType
        Public Subtype As TokenSubType
        ''' <summary>
        ''' Subtype falls back to TokenSubType.Default when a caller passes only the value and the
        ''' type.
        ''' </summary>
        Public Sub New(ByVal value As String, ByVal type As TokenType, Optional ByVal subtype As TokenSubType = TokenSubType.Default)
            Me.Value = value
            Me.Type = type
            Me.Subtype = subtype
        End Sub
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            ' Anything that is not a Token, including Nothing, is unequal.
            If Not TypeOf obj Is Token Then Return False
            Return Equals(CType(obj, Token))
        End Function

        Public Overloads Function Equals(ByVal other As Token) As Boolean
            Return Me.Type = other.Type AndAlso Me.Subtype = other.Subtype AndAlso Me.Value = other.Value
        End Function
        Public Overrides Function GetHashCode() As Integer
            ' The hash is built from the same three fields that Equals compares, so equal tokens
            ' give equal hashes.
            Return GenericExtensions.HashIt(CInt(Me.Type), CInt(Me.Subtype), Value.GetHashCode)
        End Function
        Public Overrides Function ToString() As String
            ' Fixed-width padded columns (16, 16, 32) keep printed token lists aligned for
            ' reading.
            Return String.Format("|{0,-16}|{1,-16}|{2,-32}|", Me.Type, Me.Subtype, Me.Value)
        End Function
    End Class
End Namespace
