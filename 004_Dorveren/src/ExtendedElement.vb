''' <summary>
''' Holds three read-only values of one type, Cur, Prv and Nxt, fixed once by the constructor.
''' </summary>
Friend Class ExtendedElement(Of T)
    Public ReadOnly Cur As T
    Public ReadOnly Prv As T
    Public ReadOnly Nxt As T
    Public Sub New(cur As T, prv As T, nxt As T)
        Me.Cur = cur
        Me.Prv = prv
        Me.Nxt = nxt
    End Sub
End Class
