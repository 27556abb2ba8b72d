' Turns an Excel range into a flat list of per-cell records, each holding its array position,
' cleaned value, value type and, for real formulas, the R1C1 formula text. The list constructor
' reads the range in bulk and copies each merged block's top-left value into the block's other
' cells. It then builds one CellData per cell, column by column. HashComparer matches records by a
' content hash alone.
Imports Excel = Microsoft.Office.Interop.Excel
Namespace Linkers
Friend Class CellList : Inherits Generic.List(Of CellData)
    Public Sub New(ByVal rng As Excel.Range)
        Try
            ' Capacity is preset to the cell count, and the Finally block trims it even when
            ' reading fails.
            Me.Capacity = rng.CountLarge
            Dim mrg As Excel.Range = rng.FindAllMerged 'merged range
            ' Formulas are read only when the range reports some and they are not hidden on a
            ' protected sheet. Otherwise the values-only branch runs.
            If ExcelFunctions.NullOrBoolean(rng.HasFormula) <> 0 AndAlso (Not rng.Worksheet.ProtectContents OrElse ExcelFunctions.NullOrBoolean(rng.FormulaHidden) = 0) Then '''real formulas only (unless hidden on a protected sheet)
                Dim dat(,) As Object, fml(,) As Object
                dat = rng.ReadExcelData(DataProperty.Value2, False) 'use of fml() avoids column/ rows copy/ select/ paste (clears clipboard)
                fml = rng.ReadExcelData(DataProperty.FormulaRC, False)
                ' Both arrays get the same merge fill, so each cell's value and formula stay
                ' aligned.
                If mrg IsNot Nothing Then Merge(rng, mrg, dat) : Merge(rng, mrg, fml)

                ' Columns form the outer loop, so the list is column-major, and row and col hold
                ' array indices rather than sheet coordinates.
                For c As Integer = fml.GetLowerBound(1) To fml.GetUpperBound(1)
                    For r As Integer = fml.GetLowerBound(0) To fml.GetUpperBound(0)
                        Dim commandtext As String = DirectCast(fml(r, c), String)
                        ' Only text starting with = is a formula. Constants come back from
                        ' FormulaRC as plain text and use the value-only constructor.
                        If commandtext.Length AndAlso commandtext.StartsWith("=") Then
                            Add(New CellData(r, c, dat(r, c), commandtext))
                        Else
                            Add(New CellData(r, c, dat(r, c)))
                        End If
                    Next
                Next
            Else ''values only
                Dim vals(,) As Object = rng.ReadExcelData(DataProperty.Value2, False)
                If mrg IsNot Nothing Then Merge(rng, mrg, vals)
                For c As Integer = vals.GetLowerBound(1) To vals.GetUpperBound(1)
                    For r As Integer = vals.GetLowerBound(0) To vals.GetUpperBound(0)
                        Add(New CellData(r, c, vals(r, c)))
                    Next
                Next

            End If
        Catch ex As Exception
            Throw
        Finally
            TrimExcess()
        End Try
    End Sub

    Private Sub Merge(ByVal rng As Excel.Range, ByVal mrg As Excel.Range, ByRef data As Object)
        If mrg Is Nothing Then Exit Sub
        For Each a As Excel.Range In mrg.Areas
            For Each cll As Excel.Range In a.Cells
                ' Converts sheet coordinates into 1-based indices relative to rng. For example,
                ' sheet row 5 in a range starting at row 3 gives r = 3.
                Dim r As Integer = 1 + cll.Row - rng.Row, c As Integer = 1 + cll.Column - rng.Column
                ' Only the top-left cell of a merge area that holds a value fans out. For area
                ' B2:C3 in range A1:D4, r=2 and c=2, and the value is copied to (2,3), (3,2) and
                ' (3,3), while i+j=0 skips the source.
                If data(r, c) IsNot Nothing AndAlso cll.Row = cll.MergeArea.Row AndAlso cll.Column = cll.MergeArea.Column Then
                    Dim rc = cll.MergeArea
                    For i As Integer = 0 To rc.Rows.Count - 1
                        For j As Integer = 0 To rc.Columns.Count - 1
                            ' The empty Catch drops targets beyond the array, which occur when a
                            ' merge area extends past rng.
                            Try : If i + j Then data(r + i, c + j) = data(r, c)
                            Catch ex As Exception
                            End Try
                        Next
                    Next
                    rc = Nothing
                End If
            Next
        Next
    End Sub

End Class

''' <summary>
''' Holds a cell's position, value, type and formula
''' </summary>
''' <remarks></remarks>
Friend Class CellData
    Friend ReadOnly row As Integer, col As Integer
    Friend val As Object, fml As String, type As CellType, xtra As CellType
    Public Sub New(ByVal r As Integer, ByVal c As Integer, ByVal v As Object)
        row = r : col = c
        ' Nothing in this constructor sets type except the CleanValue call.
        val = v : ExcelFunctions.CleanValue(val, True, type)
    End Sub
    Public Sub New(ByVal r As Integer, ByVal c As Integer, ByVal v As Object, ByVal f As String)
        ' xtra marks the formula separately, so type still describes the computed value.
        row = r : col = c : val = v : fml = f : xtra = CellType.Formula
        ExcelFunctions.CleanValue(val, True, type)
    End Sub
    Public Sub New(ByVal r As Integer, ByVal c As Integer, ByVal prv As String, ByVal nxt As String)
        ' Builds a synthetic text cell from two strings joined by a tab, without calling
        ' CleanValue.
        row = r : col = c : val = prv & vbTab & nxt : type = CellType.Text
    End Sub
    Public ReadOnly Property hash() As Integer
        Get
            Select Case type
                Case CellType.Blank : Return 0
                ' Lower-casing makes text hashes case-insensitive, so "Abc" and "abc" match.
                Case CellType.Text : Return DirectCast(val, String).ToLowerInvariant.GetHashCode
                Case Else : Return val?.GetHashCode
            End Select
        End Get
    End Property
    Public Function ToArray() As Object()
        Return New Object() {row, col, hash, type, val}
    End Function
    Public Overrides Function ToString() As String
        Return String.Format("pos{0,9}|{1,-9} {2,-12} {3}", row, col, type, val)
    End Function
    Public Class HashComparer : Implements Collections.Generic.IEqualityComparer(Of CellData)
        Public Overloads Function Equals(ByVal x As CellData, ByVal y As CellData) As Boolean Implements Collections.Generic.IEqualityComparer(Of CellData).Equals
            ' Only hash is compared, so position is ignored.
            Return x.hash.Equals(y.hash)
        End Function

        Public Overloads Function GetHashCode(ByVal obj As CellData) As Integer Implements Collections.Generic.IEqualityComparer(Of CellData).GetHashCode
            Return obj.hash()
        End Function
    End Class
End Class
End Namespace
