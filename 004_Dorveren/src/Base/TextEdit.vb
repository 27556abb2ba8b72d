Namespace Base

    ''' <summary>
    ''' Immutable pair of an edit operator and the text it applies to, with value equality over both
    ''' fields.
    ''' </summary>
    Friend Class TextEdit

        Public ReadOnly Opr As EditOperator
        Public ReadOnly Txt As String

        Sub New(opr As EditOperator, txt As String)
            Me.Opr = opr
            Me.Txt = txt
        End Sub

        ''' <summary>
        ''' Equal when operator and text match; GetHashCode uses the same two fields, so equal edits
        ''' hash alike.
        ''' </summary>
        Public Overloads Function Equals(other As TextEdit) As Boolean
            Return other.Opr = Opr AndAlso
                other.Txt = Txt
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            ' A Nothing or non-TextEdit argument is unequal; anything else goes to the typed
            ' overload.
            If obj Is Nothing OrElse TypeOf obj IsNot TextEdit Then
                Return False
            Else
                Return Equals(CType(obj, TextEdit))
            End If
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Hashes the operator by its integer value together with the text's hash, matching the
            ' fields Equals compares.
            Return HashIt(CInt(Opr), Txt.GetHashCode)
        End Function

        Public Overrides Function ToString() As String
            ' The {0,6} spec left-pads the operator's name to at least six characters, and the
            ' text is wrapped in double quotes.
            Return String.Format("Diff({0,6},""{1}"")", Opr, Txt)
        End Function

    End Class

End Namespace
