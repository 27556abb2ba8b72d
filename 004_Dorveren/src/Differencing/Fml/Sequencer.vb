Namespace Differencing.Fml
  ''' <summary>
  ''' Aligns two key sequences: elements flagged in sMiss or tMiss have no partner, the rest pair up
  ''' in order.
  ''' </summary>
  Friend Class Sequencer
    Private sKeys As Integer()
    Private tKeys As Integer()
    Private sMiss As Boolean()
    Private tMiss As Boolean()
    Private fwd As Integer()
    Private rev As Integer()
    Private sUP As Integer
    Private tUP As Integer

    Public Sub New(src As IEnumerable(Of Integer), tgt As IEnumerable(Of Integer))
      Me.New(src.ToArray(), tgt.ToArray())
    End Sub

    Public Sub New(source As Integer(), target As Integer())
      sKeys = source
      tKeys = target

      ' Flags start False, meaning matched; the search sets True for misses.
      sMiss = New Boolean(source.Length - 1) {}
      tMiss = New Boolean(target.Length - 1) {}

      sUP = sKeys.Length
      tUP = tKeys.Length

      ' Sized sUP + tUP + 2 and used around the middle slot; e.g. 3 and 2 keys give slots 0 to 6,
      ' middle 3.
      fwd = New Integer(sUP + tUP + 1) {}
      rev = New Integer(sUP + tUP + 1) {}

      ' FindSwaps reworks the misses found here, so it must come second.
      FindSequence(0, 0, sUP, tUP)
      FindSwaps()

      ' Throw away our work space.  We don't need it any more.
      fwd = Nothing
      rev = Nothing
    End Sub

    ''' <summary>
    ''' Returns a string representation of this sequencer's 
    ''' results.
    ''' </summary>
    ''' <returns>This sequencer as a string.</returns>
    Public Overrides Function ToString() As String
      ' With no lines the result is just two line feeds.
      Return vbLf + String.Join(vbLf, Lines().Select(Function(e) e.ToString())) + vbLf
    End Function


    ''' <summary>
    ''' Yields runs in order. A run with both lengths positive matches; one with a zero length
    ''' exists on one side only. With misses at source 1 and target 2 of three keys each: (0,0,1,1),
    ''' (1,1,1,0), (2,1,1,1), (3,2,0,1).
    ''' </summary>
    Public Iterator Function Lines() As IEnumerable(Of Line)
      Dim match1 As Integer = 0
      Dim match2 As Integer = 0
      Dim spos As Integer = 0
      Dim tpos As Integer = 0

      Do While match1 < sUP OrElse match2 < tUP
        ' Skip the run of matching elements.
        Do While match1 < sUP AndAlso match2 < tUP AndAlso Not sMiss(match1) AndAlso Not tMiss(match2)
          match1 += 1
          match2 += 1
        Loop

        ' Matched runs advance both sides equally, so the two lengths are equal here.
        If spos < match1 AndAlso tpos < match2 Then
          Yield New Line(spos, tpos, match1 - spos, match2 - tpos)
          spos = match1
          tpos = match2
        End If

        ' Fast forward past all misses.
        Do While match1 < sUP AndAlso sMiss(match1)
          match1 += 1
        Loop

        If spos < match1 Then
          ' tpos already equals match2 here, so the target length is zero.
          Yield New Line(spos, tpos, match1 - spos, match2 - tpos)
          spos = match1
        End If

        ' Fast forward past all misses.
        Do While match2 < tUP AndAlso tMiss(match2)
          match2 += 1
        Loop

        If tpos < match2 Then
          ' spos already equals match1 here, so the source length is zero.
          Yield New Line(spos, tpos, match1 - spos, match2 - tpos)
          tpos = match2
        End If
      Loop
    End Function

    ''' <summary>
    ''' Determines the longest diagonal sequences through the weave and
    ''' stores everything else as misses, using a bi-directional
    ''' divide and conquer search for the longest common subsequence.
    ''' </summary>
    ''' <param name="spos">
    ''' Index [inclusive, 0-based] to the starting point for comparing
    ''' this and the weave.
    ''' </param>
    ''' <param name="tpos">
    ''' Index [inclusive, 0-based] to the starting point for comparing
    ''' the weave from the original.
    ''' </param>
    ''' <param name="sTo">
    ''' Index [exclusive, 0-based] to the ending point for comparing
    ''' this to the weave.
    ''' </param>
    ''' <param name="tTo">
    ''' Index [exclusive, 0-based] to the ending point for comparing
    ''' the weave to the original.
    ''' </param>
    ''' <remarks>
    ''' <see href="https://en.wikipedia.org/wiki/Hirschberg%27s_algorithm"/>
    ''' </remarks>
    Private Sub FindSequence(spos As Integer, tpos As Integer, sTo As Integer, tTo As Integer)
      ' Bypass any elements which clearly match from the start of the two
      ' lists.
      Do While spos < sTo AndAlso tpos < tTo AndAlso sKeys(spos) = tKeys(tpos)
        spos += 1
        tpos += 1
      Loop

      ' Bypass any elements which clearly match from the end of the two
      ' lists.
      Do While spos < sTo AndAlso tpos < tTo AndAlso sKeys(sTo - 1) = tKeys(tTo - 1)
        sTo -= 1
        tTo -= 1
      Loop

      'Simple cases for spos = sTo or tpos = tTo
      If spos = sTo Then
        'Remaining elements in the other sparse array are misses.
        While tpos < tTo
          tMiss(tpos) = True
          tpos += 1
        End While
        Return
      ElseIf tpos = tTo Then
        'Remaining elements in our string are misses.
        While spos < sTo
          sMiss(spos) = True
          spos += 1
        End While
        Return
      End If

      ' Find the middle snake that splits the search.
      Dim FM As Integer
      Dim TM As Integer
      ' Reached only with a key left on each side and differing first and last keys. Trimmed
      ' elements are never flagged, so they stay matched.
      FindSnake(spos, tpos, sTo, tTo, FM, TM)

      ' Break the search up into two searches, one from the start of the 
      ' 2 strings to the beginning of the snake, and one from there 
      ' to the end of the two strings.
      FindSequence(spos, tpos, FM, TM)
      FindSequence(FM, TM, sTo, tTo)
    End Sub

    ''' <summary>
    ''' Locate the middle snake between this and the weave, searching
    ''' from the upper left and the lower right corner of the 2 sparse arrays.  
    ''' Stores the split point.
    ''' </summary>
    ''' <param name="spos">
    ''' Index [inclusive, 0-based] to the starting point for comparing
    ''' this and the weave.
    ''' </param>
    ''' <param name="tpos">
    ''' Index [inclusive, 0-based] to the starting point for comparing
    ''' the weave from the original.
    ''' </param>
    ''' <param name="sTo">
    ''' Index [exclusive, 0-based] to the ending point for comparing
    ''' this to the weave.
    ''' </param>
    ''' <param name="tTo">
    ''' Index [exclusive, 0-based] to the ending point for comparing
    ''' the weave to the original.
    ''' </param>
    ''' <param name="FM">Set to the split point in the source.</param>
    ''' <param name="TM">Set to the split point in the target.</param>
    ''' <remarks>
    ''' This is the O(n+d) bi-directional search.
    ''' </remarks>
    Private Sub FindSnake(spos As Integer, tpos As Integer, sTo As Integer, tTo As Integer, ByRef FM As Integer, ByRef TM As Integer)
      ' The forward path starts at the upper left corner, the reverse from the
      ' lower right corner.
      Dim fsnake As Integer = spos - tpos
      ' Diagonals are numbered x - y; fsnake above is the top-left corner's diagonal, rsnake the
      ' bottom-right's.
      Dim rsnake As Integer = sTo - tTo
      ' An odd gap means the paths can meet only after a forward step, an even one only after a
      ' reverse step.
      Dim odd As Boolean = ((rsnake - fsnake) Mod 2) <> 0

      ' Subtracting the corner diagonal puts each path's starting diagonal on the middle slot.
      Dim MidAB As Integer = fwd.GetUpperBound(0) \ 2
      Dim MidA As Integer = MidAB - fsnake
      Dim MidB As Integer = MidAB - rsnake

      ' Half the remaining length, rounded up: 3 and 2 keys give 3.
      Dim D As Integer = (sTo - spos + tTo - tpos + 1) \ 2

      ' forward path
      fwd(MidAB + (1)) = spos
      ' With the forward seed, makes step K = 0 start at x = spos going forward and x = sTo in
      ' reverse.
      rev(MidAB - (1)) = sTo

      Dim x As Integer
      Dim y As Integer
      Dim forward As Integer

      ' For each increase in the number of diff elements . . .
      For K As Integer = 0 To D
        Dim kstart As Integer = fsnake - K
        Dim kstp As Integer = fsnake + K

        ' forward path
        For kk As Integer = kstart To kstp Step 2
          ' forward:  continue down or to the right?
          If kk = fsnake - K Then
            ' downward
            forward = fwd(MidA + kk + 1)
          Else
            ' to the right
            forward = fwd(MidA + kk - 1) + 1
            ' Take the step reaching the larger x; a tie goes downward.
            If kk < fsnake + K AndAlso fwd(MidA + kk + 1) >= forward Then
              ' downward
              forward = fwd(MidA + kk + 1)
            End If
          End If

          x = forward
          y = x - kk

          ' Find the end of the diagonal.
          Do While x < sTo AndAlso y < tTo AndAlso sKeys(x) = tKeys(y)
            x += 1
            y += 1
          Loop

          ' Keeps the furthest x reached on this diagonal; y is x - kk.
          fwd(MidA + kk) = x
          ' Checks only diagonals the reverse path reached in K - 1 steps.
          If odd AndAlso rsnake - K < kk AndAlso kk < rsnake + K _
              AndAlso fwd(MidA + kk) >= rev(MidB + kk) Then
            ' The split is where this forward snake ends.
            FM = fwd(MidA + kk)
            TM = fwd(MidA + kk) - kk
            Return
          End If
        Next

        ' reverse path
        Dim rstart As Integer = rsnake - K
        Dim rstp As Integer = rsnake + K
        For kk As Integer = rstart To rstp Step 2
          ' reverse:  continue up or to the left?
          If kk = rsnake + K Then
            ' up
            forward = rev(MidB + kk - 1)
          Else
            ' to the left
            forward = rev(MidB + kk + 1) - 1
            ' Take the step reaching the smaller x; a tie stays to the left.
            If kk > rsnake - K AndAlso rev(MidB + kk - 1) < forward Then
              ' up
              forward = rev(MidB + kk - 1)
            End If
          End If

          x = forward
          y = x - kk

          ' Find the end of the diagonal.
          Do While x > spos AndAlso y > tpos AndAlso sKeys(x - 1) = tKeys(y - 1)
            x -= 1
            y -= 1
          Loop

          rev(MidB + kk) = x
          ' Checks only diagonals the forward path reached in K steps.
          If Not odd AndAlso fsnake - K <= kk AndAlso kk <= fsnake + K AndAlso fwd(MidA + kk) >= rev(MidB + kk) Then
            FM = fwd(MidA + kk)
            TM = fwd(MidA + kk) - kk
            Return
          End If
        Next
      Next

      ' No middle snake was found.
      Throw New ApplicationException("oops!")
    End Sub

    ''' <summary>
    ''' In each sequence, a run of misses whose first key equals the key just after the run shifts
    ''' one place right: that first element becomes matched and the later one missed. The number of
    ''' misses stays the same and the matched keys read the same in order. E.g. keys 4,6,4 with the
    ''' first two missed end with the last two missed.
    ''' </summary>
    Private Sub FindSwaps()
      For k = 0 To 1
        Dim ks = If(k = 0, sKeys, tKeys)
        Dim ms = If(k = 0, sMiss, tMiss)
        Dim pos As Integer = 0
        Dim nxt As Integer = 0
        Dim l As Integer = ks.Length

        Do While pos < l
          ' Find the next missing element.
          Do While pos < l AndAlso Not ms(pos)
            pos += 1
          Loop

          ' Find the first element after this run of misses.
          nxt = pos
          Do While nxt < l AndAlso ms(nxt)
            nxt += 1
          Loop

          If nxt < l AndAlso ks(pos) = ks(nxt) Then
            ' Found an item to swap.
            ms(pos) = False
            ms(nxt) = True
          Else
            ' There was no item to swap. Fast forward to the next miss.
            pos = nxt
          End If
        Loop
      Next
    End Sub
  End Class
End Namespace
