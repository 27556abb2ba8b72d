' Splits long linked Line entries, in place, into consecutive pieces no longer than a chunk size.
Namespace Base
<Serializable(), DebuggerDisplay("Count:{Count}")> Friend Class LineList
    Inherits List(Of Line)

    Public Overloads Sub Chunk(ByVal chunksize As Integer)
        ' Snapshot with ToArray because the loop removes and inserts items in this list.
        For Each l As Line In (From e As Line In Me Where e.IsLinked AndAlso e.len(0) > chunksize).ToArray()
            Dim nL As New List(Of Line)
            With l
                ' Example: len(0)=10 and chunksize 4 give pieces at offsets 0, 4, 8 with source
                ' lengths 4, 4, 2.
                For inc As Integer = 0 To .len(0) - 1 Step chunksize
                    nL.Add(New Line(.pos(0) + inc, .pos(1) + inc, Math.Min(chunksize, .len(0) - inc), Math.Min(chunksize, .len(1) - inc)))
                Next
            End With
            Dim index As Integer = Me.IndexOf(l)
            Me.RemoveAt(index)
            Me.InsertRange(index, nL)
            nL.Clear()
        Next
    End Sub

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal collection As IEnumerable(Of Line))
        MyBase.New(collection)
    End Sub

#End Region   'Constructor

End Class
End Namespace
