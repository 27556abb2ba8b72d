' Holds one side's values, their count and a parallel miss array, all False at first, flagging
' values without a match on the other side.
Namespace Base
Partial Friend Class SequencerMyers
    <DebuggerDisplay("Length={vals.Length}")> _
    Private Class Data

        Public ReadOnly len As Integer
        Public ReadOnly vals As Integer()
        Public ReadOnly miss As Boolean()

        Public Sub New(ByVal values As Integer())
            Me.len = values.Length
            Me.vals = values
            Me.miss = New Boolean(values.Length - 1) {}
        End Sub

    End Class
End Class
End Namespace
