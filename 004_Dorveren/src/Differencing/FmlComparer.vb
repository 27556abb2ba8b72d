Imports Microsoft.Office.Interop
Imports Dorveren.Base
Imports Dorveren.Linkers

Namespace Differencing


    ''' <summary>
    ''' One-way comparison between two formulas.  
    ''' Result is an ordered array of EditOperators.
    ''' </summary>
    Class FmlComparer


        ''' <summary>
        ''' Read once, on first use of the class, from Excel's reference style at that moment; a
        ''' later switch between A1 and R1C1 is not picked up.
        ''' </summary>
        Friend Shared isA1 As Boolean = (My.Globals.xl.ReferenceStyle = Excel.XlReferenceStyle.xlA1)
        Private ReadOnly src As Formula
        Private ReadOnly tgt As Formula
        Private ReadOnly edits() As Line




        ''' <summary>
        ''' Get differences between two strings.
        ''' </summary>
        ''' <param name="srcFml">Source string to compare</param>
        ''' <param name="tgtFml">Target string to compare</param>
        Public Shared Function Details(srcFml As String, tgtFml As String, srcRng As Excel.Range, tgtRng As Excel.Range) As TextEdit()
            Try
                Dim src As New Formula(srcRng, isA1, True, Nothing, SideID.src)
                Dim tgt As New Formula(tgtRng, isA1, True, Nothing, SideID.src)

                Dim cmp As New FmlComparer(src, tgt) ' One way comparison of both formulas.
                Return cmp.EnumDetails.ToArray()

            Catch ex As Exception
                ' Any failure falls back to replacing the whole formula, so the caller always gets
                ' something it can display.
                Return {New TextEdit(EditOperator.Delete, srcFml), New TextEdit(EditOperator.Insert, tgtFml)} ' additional failsafe.

            End Try
        End Function


        ''' <summary>
        ''' Get differences between two strings.
        ''' Returns first list as claimed by Src; 2nd list claimed by Tgt.
        ''' </summary>
        Public Shared Function DetailsArray(srcFml As String, tgtFml As String, srcRng As Excel.Range,
                                            tgtRng As Excel.Range, map As MapList,
                                            ByRef isShifted As Boolean, ByRef isError As Boolean) As TextEdit()()
            Dim src As Formula = Nothing
            Dim tgt As Formula = Nothing
            Try
                ' Set before anything can throw, so the caller still sees the shift state if
                ' parsing fails.
                isShifted = map.rowsShifted OrElse map.colsShifted
                ' Only the source is read through the map, so its references are adjusted to line
                ' up with the target's shifted rows or columns.
                src = New Formula(srcRng, isA1, True, If(isShifted, map, Nothing), SideID.src)
                tgt = New Formula(tgtRng, isA1, True, Nothing, SideID.src)

                ' One way comparison of both formulas.
                Dim cmp As New FmlComparer(src, tgt)
                ' Both lists come from the same edits, but the source list reads pos(0)/len(0) and
                ' the target list reads pos(1)/len(1).
                Dim edSrcO As TextEdit() = cmp.EnumDetailsSrcOnly.ToArray()
                Dim edTgtO As TextEdit() = cmp.EnumDetailsTgtOnly.ToArray()

                ' text-compare the former src-tok values.
                Dim edSrcSplit As TextEdit()
                Dim edTgtSplit As TextEdit()
                ' Values are compared as text only when both are strings.
                If TypeOf src.val Is String AndAlso TypeOf tgt.val Is String Then
                    Dim aDetils As TextEdit()() = TxtComparer.DetailsArray(src.val, tgt.val, True)
                    edSrcSplit = aDetils(0)
                    edTgtSplit = aDetils(1)
                Else ' fallback alternative for original approach... previous behavior when not both text.
                    Dim aDetils(1)() As TextEdit ' retain structure.
                    edSrcSplit = {New TextEdit(EditOperator.Delete, src.val)}
                    edTgtSplit = {New TextEdit(EditOperator.Insert, tgt.val)}
                End If

                ' Order is fixed: source tokens, target tokens, source value split, target value
                ' split.
                Return {edSrcO, edTgtO, edSrcSplit, edTgtSplit} ' Success! Return results when detailed with edits.

            Catch ex As Exception
                ' Only ever set to True, never cleared, so the caller must pass False in.
                isError = True
                Return New TextEdit()() {
                      New TextEdit() {New TextEdit(EditOperator.Delete, srcFml)}, ' Deleted from Src.
                      New TextEdit() {New TextEdit(EditOperator.Insert, tgtFml)}, ' Inserted into Tgt.
                      New TextEdit() {New TextEdit(EditOperator.Delete, src.val)}, ' Deleted from Src.
                      New TextEdit() {New TextEdit(EditOperator.Insert, tgt.val)} ' Inserted into Tgt.
                      }
            End Try
        End Function


        ''' <summary>
        ''' One way comparison while initializing.
        ''' </summary>
        ''' <remarks>Because consolidating with the main class might be too messy</remarks>
        Sub New(srcFml As Formula, tgtFml As Formula)
            Try
                src = srcFml
                tgt = tgtFml

                ' Tokens count as equal when their hash codes match, so FmlToken hashing decides
                ' what counts as unchanged.
                Dim iSrcVal As Integer() = (From c As FmlToken In src.tok Select h = c.GetHashCode()).ToArray()
                Dim iTgtVal As Integer() = (From c As FmlToken In tgt.tok Select h = c.GetHashCode()).ToArray()

                ' One way comparison: Get the differences on the src (left) side only.
                Dim seq As SequencerMyers = New SequencerMyers(iSrcVal, iTgtVal, False)
                edits = seq.Edits.ToArray()
                seq = Nothing ' release potential MyersOptions in "seq".


            Catch ex As Exception
                ' Rethrown so the shared callers drop into their whole-formula fallback.
                Throw
            End Try
        End Sub


        ' What is missing in src
        Private Iterator Function EnumDetailsTgtOnly() As IEnumerable(Of TextEdit)


            Dim eds() As Line = edits
            ' Token cursor in the target; the edits must be in ascending order and must not
            ' overlap.
            Dim s0 As Integer = 0
            For Each ed As Line In eds
                ' everything before the current change is equal:
                If ed.pos(1) > s0 Then
                    Yield New TextEdit(EditOperator.Equal, tgt.LocalSubString(s0, ed.pos(1) - s0))
                End If

                ' the current change:
                If ed.len(1) > 0 Then
                    Yield New TextEdit(EditOperator.Insert, tgt.LocalSubString(ed.pos(1), ed.len(1)))
                End If

                ' continue from the end of the current change:
                s0 = ed.pos(1) + ed.len(1)
            Next ed

            ' rest of target text, if any (after last insert and/or equal tok):
            If tgt.tok.Length > s0 Then
                Yield New TextEdit(EditOperator.Equal, tgt.LocalSubString(s0, tgt.tok.Length - s0))
            End If

        End Function


        ''' <summary>
        ''' Merged view in source order: equal and deleted runs come from src, inserted runs from
        ''' tgt.
        ''' </summary>
        Private Iterator Function EnumDetails() As IEnumerable(Of TextEdit)

            Dim eds() As Line = edits
            Dim s0 As Integer = 0
            ' Example: src has 5 tokens, one edit with pos = (2, 2) and len = (1, 2) gives Equal
            ' 0-1, Delete src 2, Insert tgt 2-3, then Equal src 3-4.
            For Each ed As Line In eds
                ' everything before the current change is equal:
                If ed.pos(0) > s0 Then
                    Yield New TextEdit(EditOperator.Equal, src.LocalSubString(s0, ed.pos(0) - s0))
                End If

                ' the current change:

                If ed.len(0) > 0 Then
                    Yield New TextEdit(EditOperator.Delete, src.LocalSubString(ed.pos(0), ed.len(0)))
                End If
                If ed.len(1) > 0 Then
                    Yield New TextEdit(EditOperator.Insert, tgt.LocalSubString(ed.pos(1), ed.len(1)))
                End If

                ' continue from the end of the current change:
                s0 = ed.pos(0) + ed.len(0)
            Next ed

            ' rest of source text, if any (after last delete and/or equal tok):
            If src.tok.Length > s0 Then
                Yield New TextEdit(EditOperator.Equal, src.LocalSubString(s0, src.tok.Length - s0))
            End If

        End Function

        ' What is claimed to be in src, but does not align with the target
        Private Iterator Function EnumDetailsSrcOnly() As IEnumerable(Of TextEdit)

            Dim eds() As Line = edits
            Dim s0 As Integer = 0
            For Each ed As Line In eds
                ' everything before the current change is equal:
                If ed.pos(0) > s0 Then
                    Yield New TextEdit(EditOperator.Equal, src.LocalSubString(s0, ed.pos(0) - s0))
                End If

                ' the current change:
                If ed.len(0) > 0 Then
                    Yield New TextEdit(EditOperator.Delete, src.LocalSubString(ed.pos(0), ed.len(0)))
                End If

                ' continue from the end of the current change:
                s0 = ed.pos(0) + ed.len(0)
            Next ed

            ' rest of source text, if any (after last delete and/or equal tok):
            If src.tok.Length > s0 Then
                Yield New TextEdit(EditOperator.Equal, src.LocalSubString(s0, src.tok.Length - s0))
            End If

        End Function

    End Class

End Namespace
