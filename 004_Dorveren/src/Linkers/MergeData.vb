' Records where a merged block of Excel cells sits inside a containing range, as 1-based row and
' column offsets with row and column spans. adr packs the row and column positions into one Long
' through GenericExtensions.MakeWord, giving a single key per block.
Imports System, Microsoft.VisualBasic
Imports Microsoft.Office.Interop


Namespace Linkers

    Friend Class MergeData

        Friend ReadOnly row As PosLen
        Friend ReadOnly col As PosLen

        Public ReadOnly Property adr As Long
            Get
                Return GenericExtensions.MakeWord(row.pos, col.pos)
            End Get
        End Property

        Sub New(ByRef rRange As Excel.Range, ByRef rCells As Excel.Range)
            ' Offsets are 1-based, so a range starting at row 5 with cells at row 7 gives pos 3.
            row = New PosLen(rCells.Row - rRange.Row + 1, rCells.Rows.Count)
            col = New PosLen(rCells.Column - rRange.Column + 1, rCells.Columns.Count)
        End Sub

        Friend Property src As CellData

        Public Overrides Function ToString() As String
            Return String.Format("{0,-18} pos{1,9}|{2,-9} len{3,9}|{4,-9}",
                                 adr, row.pos, col.pos, row.len, col.len)
        End Function

    End Class

End Namespace
