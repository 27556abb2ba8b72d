' Turns a header range of an Excel sheet into a list of uniquely named fields. The constructor
' runs its steps in a fixed order over one shared text grid. ReadValues fills the grid from the
' range. DoMergedCells and DoCenteredCells spread merged and centered labels. DoEmptyColumns names
' blank columns and counts text per row and column. DoFieldsAndHashes builds, for each row, one
' name per column joining that row's text with the rows below, then picks the row whose names are
' most distinct. GetFields returns that row's names, numbered from 1 and made unique.
Imports Dorveren.Linkers
Imports Excel = Microsoft.Office.Interop.Excel

Namespace Linkers.DB
    Friend Class FieldBuilder
        Const DBFLDSEPARATOR As String = "|"

        Private ReadOnly hdr As Microsoft.Office.Interop.Excel.Range
        ''' <summary>
        ''' Raw Value2 array of the header. ReadValues stores val(r, c) at str(r - 1, c - 1), so it
        ''' relies on both lower bounds being 1.
        ''' </summary>
        Private val As Object(,)
        ''' <summary>
        ''' Display text of each header cell, 0-based. Every later step reads and edits this grid,
        ''' not the sheet.
        ''' </summary>
        Private str As String(,)
        ''' <summary>
        ''' minC and minR are the sheet column and row of the header's top-left cell, used to turn a
        ''' cell's sheet position into a str index.
        ''' </summary>
        Private minC, numC, minR, numR As Integer
        ''' <summary>
        ''' After DoEmptyColumns, cntC and cntR count non-empty str cells per column and per row.
        ''' cntU counts distinct joined names per row.
        ''' </summary>
        Private cntC, cntR, cntU As Integer()
        ''' <summary>
        ''' Per row, the set and the ordered list of joined names, one list entry per column. Both
        ''' stay Nothing for rows with no text.
        ''' </summary>
        Private aHsh As HashSet(Of String)()
        Private aFld As List(Of String)()

        ''' <summary>
        ''' Row of aFld that GetFields returns, or -1 before DoFieldsAndHashes has set it, in which
        ''' case GetFields returns an empty list.
        ''' </summary>
        Friend useR As Integer

        Public Sub New(Header As Microsoft.Office.Interop.Excel.Range)
            hdr = Header
            ReadValues()
            DoMergedCells()
            DoCenteredCells()
            DoEmptyColumns()
            DoFieldsAndHashes()
        End Sub

        ''' <summary>
        ''' Strings have line feeds shown as ↵ and are trimmed. Over 64 characters they are cut to
        ''' 63 plus …, so a 70-character label ends up 64 long. Non-strings go through CStr, and any
        ''' failure leaves [err] in the cell.
        ''' </summary>
        Public Sub ReadValues()
            useR = -1

            minC = hdr.Column
            minR = hdr.Row
            val = hdr.GetValue2(True)
            numR = val.GetLength(0)
            numC = val.GetLength(1)
            ReDim str(numR - 1, numC - 1)
            Dim s As String

            For r As Integer = val.GetLowerBound(0) To val.GetUpperBound(0)
                For c As Integer = val.GetLowerBound(1) To val.GetUpperBound(1)
                    Try
                        If val(r, c) Is Nothing Then
                            s = String.Empty
                        ElseIf TypeOf val(r, c) IsNot String Then
                            s = CStr(val(r, c))
                        Else
                            s = CStr(val(r, c))
                            If s.Contains(vbLf) Then
                                s = s.Replace(vbLf, "↵")
                            End If
                            s = s.Trim()

                            If s.Length > 64 Then
                                s = Left(s, 63).Trim() & "…"
                            End If
                        End If

                    Catch ex As Exception
                        s = "[err]"
                    End Try

                    str(r - 1, c - 1) = s
                Next
            Next
        End Sub

        ''' <summary>
        ''' Exits for a single cell, and when MergeCells is False, which Excel returns only if no
        ''' cell of the range is merged. A partly merged range returns another value and goes on.
        ''' </summary>
        Public Sub DoMergedCells()
            If hdr.Rows.Count = 1 AndAlso hdr.Columns.Count = 1 Then Exit Sub

            If hdr.MergeCells.Equals(False) Then Exit Sub

            Dim merged As Excel.Range = ExcelFunctions.FindAllMerged(hdr)
            If merged Is Nothing Then Exit Sub

            For Each area As Excel.Range In merged.Areas
                For Each cell As Excel.Range In area.Cells
                    Dim mc As Excel.Range = cell.MergeArea
                    ' Only the merge's top-left cell moves its text, so the other cells of the
                    ' area do not copy the emptied text over it.
                    If cell.Row <> mc.Row OrElse cell.Column <> mc.Column Then Continue For

                    Try
                        ' The merge's text moves to the bottom row of its area, clipped to the
                        ' header, and is copied across all its columns. In a two-row header, a
                        ' merge over C1:E2 names C2, D2 and E2. A merge starting above or left of
                        ' the header has its top-left cell outside it and is skipped above.
                        Dim r As Integer = mc.Row - minR
                        Dim c As Integer = mc.Column - minC
                        Dim R2 As Integer = Math.Min(r + mc.Rows.Count - 1, str.GetUpperBound(0))
                        Dim cMax As Integer = Math.Min(c + mc.Columns.Count - 1, str.GetUpperBound(1))
                        Dim s As String = str(r, c)
                        str(r, c) = String.Empty

                        For c2 As Integer = c To cMax
                            str(R2, c2) = s
                        Next
                    Catch ex As Exception

                    End Try
                Next
            Next
        End Sub

        Public Sub DoCenteredCells()
            If hdr.Rows.Count = 1 AndAlso hdr.Columns.Count = 1 Then Exit Sub

            Dim centered As Excel.Range = ExcelFunctions.FindAllCentered(hdr)
            If centered Is Nothing Then Exit Sub

            For Each area As Excel.Range In centered.Areas
                For Each cell As Excel.Range In area.Cells
                    Try
                        Dim r As Integer = cell.Row - minR
                        Dim c As Integer = cell.Column - minC

                        ' Each copy reads the cell to its left, so cells visited left to right
                        ' pass one label along a run of empty centered cells. A centered cell in
                        ' the header's first column is never filled.
                        If c > 0 AndAlso str(r, c).Length = 0 AndAlso str(r, c - 1).Length > 0 Then
                            str(r, c) = str(r, c - 1)
                        End If
                    Catch ex As Exception

                    End Try
                Next
            Next
        End Sub

        Public Sub DoEmptyColumns()
            ReDim cntR(numR - 1)
            ReDim cntC(numC - 1)
            Dim emptyNo = 1

            ' A column with no text in any row gets the obj_Column resource text plus a running
            ' number in its bottom row, so the first two blank columns get 1 and 2. Here cntC
            ' serves only as a found-text flag and is reset to 0 before the count below.
            For c As Integer = 0 To numC - 1
                For r As Integer = numR - 1 To 0 Step -1
                    If str(r, c).Length Then
                        cntC(c) = 1
                        Exit For
                    End If
                Next

                If cntC(c) = 0 Then
                    str(numR - 1, c) = My.Resources.obj_Column & emptyNo
                    emptyNo += 1
                Else
                    cntC(c) = 0
                End If
            Next

            ' The count runs after the naming, so every column holds at least one text cell. Rows
            ' left at zero are skipped by DoFieldsAndHashes.
            For r As Integer = numR - 1 To 0 Step -1
                For c As Integer = 0 To numC - 1
                    If str(r, c).Length Then
                        cntR(r) += 1
                        cntC(c) += 1
                    End If
                Next
            Next
        End Sub

        Public Sub DoFieldsAndHashes()
            Dim sb As New Text.StringBuilder(2048)

            ReDim cntU(numR - 1)
            ReDim aHsh(numR - 1)
            ReDim aFld(numR - 1)

            For r As Integer = numR - 1 To 0 Step -1
                If cntR(r) <> 0 Then
                    aHsh(r) = New HashSet(Of String)
                    aFld(r) = New List(Of String)
                End If
            Next

            For c As Integer = 0 To numC - 1
                sb.Length = 0

                ' Walking up from the bottom, each row's name is its cell text put before the name
                ' below, joined by |. For example, Sales over Q1 gives Q1 for the bottom row and
                ' Sales|Q1 for the top. An empty cell above text still adds the separator, giving
                ' |Q1, which GetFields trims.
                For r As Integer = numR - 1 To 0 Step -1
                    If cntR(r) = 0 Then Continue For

                    If sb.Length > 0 Then sb.Insert(0, DBFLDSEPARATOR)
                    sb.Insert(0, str(r, c))
                    aFld(r).Add(sb.ToString)

                    If aHsh(r).Add(sb.ToString) Then cntU(r) += 1
                Next
            Next

            ' The bottom row is kept unless a higher row has strictly more distinct names, so ties
            ' go to the lower row. For example, with Sales, Sales, Cost over Q1, Q2, Q1, the
            ' bottom row has 2 distinct names and the top row 3, so the top row is used.
            useR = numR - 1

            Dim mx = cntU(useR)

            For r As Integer = numR - 2 To 0 Step -1
                If cntR(r) <> 0 AndAlso cntU(r) > mx Then
                    useR = r
                    mx = cntU(r)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Idx counts header columns from 1, and | is trimmed from both ends of each name. Names
        ''' equal after trimming and upper-casing are grouped, and all but the first get (2), (3)
        ''' and so on, so Qty, qty, QTY become Qty, qty(2), QTY(3).
        ''' </summary>
        Public Function GetFields() As List(Of DBItem)
            If useR < 0 Then Return New List(Of DBItem)()

            Dim dbFlds = aFld(useR).Select(Function(f, i) New DBItem(i + 1, f.Trim("|"c))).ToList
            Dim grps = dbFlds.GroupBy(Function(f) f.Key.Trim.ToUpperInvariant).ToArray

            For Each g In grps.Where(Function(e) e.Count > 1)
                Dim x As Integer = 2

                For Each dup In g.Skip(1)
                    dup.Key = String.Format("{0}({1})", dup.Key, x)
                    x += 1
                Next
            Next

            Return dbFlds
        End Function
    End Class
End Namespace
