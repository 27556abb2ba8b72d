' Computes a difference between a source and a target string and reports it as a sequence of
' TextEdit pieces. The constructor splits both texts into tokens, runs SequencerMyers over the
' token hash codes, and maps the resulting token-index edits back to character offsets. It then
' optionally refines case-only changes character by character, or collapses everything into one
' replacement. The enumerators walk the stored edits in order and fill the gaps between them with
' Equal pieces.
Imports Dorveren.Base

Namespace Differencing
Friend Class TxtComparer
    ''' <summary>
    ''' Word separators used when case is checked; the plain set below holds only a space.
    ''' </summary>
    Private Shared ReadOnly sepText As New HashSet(Of Char)({Chr(32), syNBSPACE, "↵"c, "."c, "!"c, "?"c, ";"c, ":"c, ","c, "'"c, Chr(34), "@"c, "="c})
    Private Shared ReadOnly sepBase As New HashSet(Of Char)({Chr(32)})
    ''' <summary>
    ''' Nothing means every character is its own token.
    ''' </summary>
    Private ReadOnly sep As HashSet(Of Char)
    ''' <summary>
    ''' Index 0 holds the source text, index 1 the target text.
    ''' </summary>
    Private ReadOnly txt(1) As String
    ''' <summary>
    ''' Changed regions, each with per-side position and length, ordered along both texts; unchanged
    ''' text lies between them.
    ''' </summary>
    Private edits() As Line

    ''' <summary>
    ''' Returns a single stream in which each change yields its Delete before its Insert.
    ''' </summary>
    Public Shared Function Details(src As String, tgt As String, chkCase As Boolean) As TextEdit()
        Dim cmp As New TxtComparer(src, tgt, chkCase, True)
        Return cmp.EnumDetails.ToArray
    End Function

    ''' <summary>
    ''' Returns the source view (Equal/Delete) at index 0 and the target view (Equal/Insert) at
    ''' index 1.
    ''' </summary>
    Public Shared Function DetailsArray(src As String, tgt As String, chkCase As Boolean) As TextEdit()()
        Dim cmp As New TxtComparer(src, tgt, chkCase, True)
        Dim d(1)() As TextEdit
        d(0) = cmp.EnumDetailsSrc.ToArray
        d(1) = cmp.EnumDetailsTgt.ToArray
        Return d
    End Function

    Public Sub New(src As String, tgt As String, chkCase As Boolean, Optional cnvWord As Boolean = True)
        ' With chkCase off, only spaces split words.
        Me.sep = If(cnvWord, If(chkCase, sepText, sepBase), Nothing)
        txt = {src, tgt}

        Dim asrc() As String = CustomSplit(src)
        Dim atgt() As String = CustomSplit(tgt)

        ' Tokens are compared through their hash codes, so equal tokens map to equal integers.
        Dim mSeq As New SequencerMyers(asrc.Select(Function(e) e.GetHashCode).ToArray, atgt.Select(Function(e) e.GetHashCode).ToArray, True)
        edits = mSeq.Edits.ToArray
        mSeq = Nothing

        If cnvWord Then
            ' Converts token indices into character offsets, so later steps can use Substring on
            ' txt.
            edits = WordToChar(edits, asrc.Select(Function(f) f.Length).ToArray, atgt.Select(Function(f) f.Length).ToArray)
            If chkCase Then CaseCheck()
            If AllEqualsAreSeps() Then
                ' One edit spanning both whole texts marks a full replacement.
                edits = {New Line(0, 0, txt(0).Length, txt(1).Length)}
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces a linked edit whose two sides differ only in letter case with a character-level
    ''' diff of those sides, shifted by the edit's start positions.
    ''' </summary>
    Private Sub CaseCheck()
        Dim l As New List(Of Line)(edits.Length * 2)
        Dim chg As Boolean
        For Each edt In edits
            If edt.IsLinked Then
                Dim tSrc As String = txt(0).Substring(edt.pos(0), edt.len(0))
                Dim tTgt As String = txt(1).Substring(edt.pos(1), edt.len(1))
                If tSrc.Equals(tTgt, StringComparison.CurrentCultureIgnoreCase) Then
                    chg = True
                    ' cnvWord False splits per character, and hashing single characters keeps case
                    ' differences visible.
                    Dim txc As New TxtComparer(tSrc, tTgt, False, False)
                    l.AddRange(txc.edits.Select(Function(c) New Line(edt.pos(0) + c.pos(0), edt.pos(1) + c.pos(1), c.len(0), c.len(1))))
                    txc = Nothing
                    Continue For
                End If
            End If
            l.Add(edt)
        Next
        ' The list is adopted only when at least one edit was split.
        If chg Then edits = l.ToArray
    End Sub

    Private Function AllEqualsAreSeps() As Boolean
        '  //prevzato z: diffCoreMain.js, roughChars
        Dim roughChars As Boolean = Not IsEntire()
        Dim lstPoz As Integer
        For Each edt In edits
            ' Each gap between edits in the source must be empty or exactly one separator. For "a
            ' b" with edits covering "a" and "b", the gap at 1 is " ", so the check holds.
            roughChars = roughChars AndAlso (edt.pos(0) = lstPoz OrElse edt.pos(0) - lstPoz = 1 AndAlso sep.Contains(CChar(txt(0).Substring(lstPoz))))
            lstPoz = edt.pos(0) + edt.len(0)
        Next
        ' The same rule applies to the tail after the last edit.
        roughChars = roughChars AndAlso (txt(0).Length = lstPoz OrElse txt(0).Length - lstPoz = 1 AndAlso sep.Contains(CChar(txt(0).Substring(lstPoz))))
        Return roughChars
    End Function

    Private Function IsEntire() As Boolean
        Return edits.Count = 1 AndAlso edits(0).pos(0) = 0 AndAlso edits(0).pos(1) = 0 AndAlso
               edits(0).len(0) = txt(0).Length AndAlso edits(0).len(1) = txt(1).Length
    End Function

    Private Function CustomSplit(str As String) As String()
        ' If no separator specified, split by every chracter
        If sep Is Nothing Then Return str.Select(Function(e) CStr(e)).ToArray

        ' Array resizing is costly, so a list is better for building results
        Dim s As New List(Of String)(str.Length \ 2)
        ' Position to "carve off" a piece
        Dim start As Integer = 0
        Dim imax As Integer = str.Length - 1
        For i As Integer = 0 To imax
            If sep.Contains(str(i)) Then
                If i > start Then
                    ' Non-separators preceded this separator
                    Dim part As String = str.Substring(start, i - start)

                    ' A separator between two digits does not split, and start is not moved. For
                    ' "3.14 x" the '.' is skipped, giving "3.14", " ", "x".
                    If sep.Count > 1 AndAlso i < str.Length - 1 AndAlso IsNumeric(str(i - 1)) AndAlso
                       IsNumeric(str(i + 1)) Then
                        Continue For
                    End If
                    s.Add(part)
                End If
                ' Add the separator itself, as if it was an empty string
                s.Add(CStr(str(i)))
                ' Prepare "start" for the next piece
                start = i + 1
            End If
        Next


        ' If there are trailing non-separators, add them, too
        If str.Length > start Then
            s.Add(str.Substring(start, str.Length - start))
        End If

        Return s.ToArray
    End Function

    ''' <summary>
    ''' Each token index becomes the summed lengths of the tokens before it. With lengths {2,1,3},
    ''' token position 2 and length 1 become character position 3 and length 3.
    ''' </summary>
    Private Function WordToChar(edt As Line(), sLen As Integer(), tLen As Integer()) As Line()
        Return edt.Select(
            Function(e)
                Return New Line(sLen.Take(e.pos(0)).Sum, tLen.Take(e.pos(1)).Sum, sLen.Skip(e.pos(0)).Take(e.len(0)).Sum,
                                tLen.Skip(e.pos(1)).Take(e.len(1)).Sum)
            End Function).ToArray
    End Function

    Private Iterator Function EnumDetailsTgt() As IEnumerable(Of TextEdit)
        Dim lpos As Integer
        For Each ed In edits
            ' lpos tracks the end of the previous edit on the target side, so the gap before this
            ' edit is unchanged text.
            If ed.pos(1) > lpos Then Yield New TextEdit(EditOperator.Equal, txt(1).Substring(lpos, ed.pos(1) - lpos))
            If ed.len(1) > 0 Then Yield New TextEdit(EditOperator.Insert, txt(1).Substring(ed.pos(1), ed.len(1)))
            lpos = ed.pos(1) + ed.len(1)
        Next
        If txt(1).Length > lpos Then Yield New TextEdit(EditOperator.Equal, txt(1).Substring(lpos))
    End Function

    Private Iterator Function EnumDetails() As IEnumerable(Of TextEdit)
        Dim lpos As Integer
        For Each ed In edits
            If ed.pos(0) > lpos Then Yield New TextEdit(EditOperator.Equal, txt(0).Substring(lpos, ed.pos(0) - lpos))
            If ed.len(0) > 0 Then Yield New TextEdit(EditOperator.Delete, txt(0).Substring(ed.pos(0), ed.len(0)))
            If ed.len(1) > 0 Then Yield New TextEdit(EditOperator.Insert, txt(1).Substring(ed.pos(1), ed.len(1)))
            ' The combined stream advances along the source, because Equal text is taken from
            ' txt(0).
            lpos = ed.pos(0) + ed.len(0)
        Next
        If txt(0).Length > lpos Then Yield New TextEdit(EditOperator.Equal, txt(0).Substring(lpos))
    End Function

    Private Iterator Function EnumDetailsSrc() As IEnumerable(Of TextEdit)
        Dim lpos As Integer
        For Each ed In edits
            If ed.pos(0) > lpos Then Yield New TextEdit(EditOperator.Equal, txt(0).Substring(lpos, ed.pos(0) - lpos))
            If ed.len(0) > 0 Then Yield New TextEdit(EditOperator.Delete, txt(0).Substring(ed.pos(0), ed.len(0)))
            lpos = ed.pos(0) + ed.len(0)
        Next
        If txt(0).Length > lpos Then Yield New TextEdit(EditOperator.Equal, txt(0).Substring(lpos))
    End Function
End Class
End Namespace
