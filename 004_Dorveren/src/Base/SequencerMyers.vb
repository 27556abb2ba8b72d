Namespace Base
''' <summary>
'''   ''WhafEver!'' : a general data comparison algorithm
'''               based on an O(NP) comparison algorithm.
'''
'''   there are three major components to the solution:
'''      1) FindSequence: split the data into equal subsets and search for differences
'''      2) FindSnake:    from the mid-point of the subset, work outwards until starting point is found
'''      3) src and tgt:  positional data of the source and target
'''                       The 'snake' probes these for matching values 
'''
'''   The differences are used to build replacement mappings
''' </summary>
Partial Friend Class SequencerMyers
#Region "Declarations"

    Private ReadOnly src As Data
    Private ReadOnly tgt As Data
    Private ReadOnly fVec As Integer() ' vector going forward thru the data
    Private ReadOnly rVec As Integer() ' vector going backwards thru the data

#End Region   'Declarations

#Region "Constructor & Destructor"

    Public Sub New(ByVal source As Integer(), ByVal target As Integer(), ByVal swap As Boolean)
        MyBase.New()                                ' nothing to call, but let's be nice

        Me.src = New Data(source)                  ' save the source data
        Me.tgt = New Data(target)                  ' save the target data
        'we are using a general array this will be a bit simpler
        'Since line items should be kept together
        Me.fVec = New Integer(src.len + tgt.len + 1) {}     ' to prevent array/index overflows on unusual data sets
        Me.rVec = New Integer(src.len + tgt.len + 1) {}     ' .... same

        ' Sets every miss flag; FindSwaps must come after because it only moves flags that are
        ' already set.
        FindSequence(0, 0, src.len, tgt.len)        ' Run the algorithm
        If swap Then FindSwaps()                    ' look for swapped line items: they present as a move, then an edit
    End Sub

#End Region   'Compare Constructor

#Region "Methods"


    ''' <summary>
    ''' Flags unmatched items in src(sFm..sTo-1) and tgt(tFm..tTo-1); the To bounds are exclusive.
    ''' Source {1,2,3} against target {1,4,3} trims to sFm=tFm=1, sTo=tTo=2.
    ''' </summary>
    Private Sub FindSequence(ByVal sFm As Integer, ByVal tFm As Integer, ByVal sTo As Integer, ByVal tTo As Integer)
        ' strip out the data that matches exactly ....
        ' saves accessing memory
        While sFm < sTo AndAlso tFm < tTo AndAlso src.vals(sFm) = tgt.vals(tFm)
            sFm += 1
            tFm += 1
        End While

        ' Items kept by either trim stay unflagged, as matches.
        While sFm < sTo AndAlso tFm < tTo AndAlso src.vals(sTo - 1) = tgt.vals(tTo - 1)
            sTo -= 1
            tTo -= 1
        End While
        ' all the data is contained in the start and end points

        If sFm = sTo Then
            While tFm < tTo
                tgt.miss(tFm) = True           ' pure addition
                tFm += 1
            End While
        ElseIf tFm = tTo Then
            While sFm < sTo
                src.miss(sFm) = True           ' pure deletion
                sFm += 1
            End While
        Else
            ' Data to Compare
            Dim c, d As Integer
            ' (c, d) is where the forward and reverse searches met; the two halves on either side
            ' are then solved on their own.
            FindSnake(sFm, tFm, sTo, tTo, c, d)          ' find an edit

            FindSequence(sFm, tFm, c, d)               ' search the sub-tree: lower left
            FindSequence(c, d, sTo, tTo)               ' search the sub-tree: upper right
        End If
    End Sub

#Region "FindSnake"
    ' expand a 'snake' from the mid-point of the vectors until zero is reached on either side L + R - 2*Score = 0
    ' return the starting point from [x*,y*] 
    Private Sub FindSnake(ByVal sFm As Integer, ByVal tFm As Integer, ByVal sTo As Integer, ByVal tTo As Integer, ByRef retS As Integer, ByRef retT As Integer)
        Dim fSnk, rSnk As Integer               ' source row/line in each vector
        ' k is the diagonal x - y; k1 is the start corner of this range, k2 the end corner.
        Dim k1 As Integer = sFm - tFm           ' source column in source, target data, 
        Dim k2 As Integer = sTo - tTo           ' forward 
        ' Parity of k2 - k1 decides which pass tests for a meeting: the forward pass when odd, the
        ' reverse pass when even.
        Dim odd As Boolean = (k2 - k1) Mod 2 <> 0   'test for odd diagonals
        ' With kf1 and kf2, diagonal k1 (forward) and k2 (reverse) both sit at slot fOff.
        Dim fOff As Integer = fVec.GetUpperBound(0) \ 2          ' vector index offset at middle of A, B
        Dim kf1 As Integer = fOff - k1                        ' kr1 would be the same: reverse 
        Dim kf2 As Integer = fOff - k2                        '  this is forward comparisons

        ' Half the combined length, rounded up: 3 and 4 items give (3 + 4 + 1) \ 2 = 4.
        Dim maxD As Integer = (sTo - sFm + tTo - tFm + 1) \ 2
        ' Seeds for round 0: forward reads slot fOff + 1 as its start x, reverse reads fOff - 1 as
        ' its end x.
        fVec(fOff + 1) = sFm          ' initialize points
        rVec(fOff - 1) = sTo

        For d As Integer = 0 To maxD
            For fK As Integer = k1 - d To k1 + d Step 2            ' scan across d diagonals in K
                ' set endpoint position of a snake to (source) X coordinate
                If fK = k1 - d OrElse (fK <> k1 + d AndAlso fVec(kf1 + fK - 1) < fVec(kf1 + fK + 1)) Then
                    fSnk = fVec(kf1 + fK + 1)              ' no backtrack
                Else                                            ' UP is backtrack: forward
                    fSnk = fVec(kf1 + fK - 1) + 1
                End If

                Dim fLin = fSnk - fK                            ' starting Line (Y=0) computed from X=0 vector + K
                While fSnk < sTo AndAlso fLin < tTo AndAlso src.vals(fSnk) = tgt.vals(fLin)
                    fSnk += 1
                    fLin += 1
                End While

                fVec(kf1 + fK) = fSnk
                ' Odd case: the reverse pass has only finished round d - 1, so only diagonals
                ' strictly inside k2 ± d can overlap. The split is the forward end of this snake.
                If odd AndAlso (k2 - d < fK) AndAlso (fK < k2 + d) AndAlso (fVec(kf1 + fK) >= rVec(kf2 + fK)) Then
                    retS = fVec(kf1 + fK)
                    retT = fVec(kf1 + fK) - fK
                    Return
                End If
            Next

            For rk As Integer = k2 - d To k2 + d Step 2             ' scan across d diagonals in k
                ' Mirror of the forward choice: keep x from k - 1 at the upper edge or when it
                ' lies further back than k + 1 minus one; otherwise take k + 1 minus one.
                If rk = k2 + d OrElse (rk <> k2 - d AndAlso rVec(kf2 + rk - 1) < rVec(kf2 + rk + 1) - 1) Then
                    rSnk = rVec(kf2 + rk - 1)
                Else
                    rSnk = rVec(kf2 + rk + 1) - 1
                End If

                Dim rLin As Integer = rSnk - rk
                While rSnk > sFm AndAlso rLin > tFm AndAlso src.vals(rSnk - 1) = tgt.vals(rLin - 1)
                    rSnk -= 1
                    rLin -= 1
                End While

                rVec(kf2 + rk) = rSnk
                ' Even case: forward round d is complete, so k1 ± d is tested inclusively; the
                ' split is still the forward end point on that diagonal.
                If (Not odd) AndAlso (k1 - d <= rk AndAlso rk <= k1 + d) AndAlso (fVec(kf1 + rk) >= rVec(kf2 + rk)) Then
                    retS = fVec(kf1 + rk)
                    retT = fVec(kf1 + rk) - rk
                    Return
                End If
            Next
        Next
        ' Reached only if no overlap was found in rounds 0 to maxD.
        Throw New ApplicationException("oops!")      ' should never happen
    End Sub
#End Region   'Methods:FindSnake

#Region "FindSwaps"
    Private Sub FindSwaps()
        For Each d As Data In {src, tgt}
            Dim i As Int32 = 0
            Dim j As Int32 = 0
            Dim max As Int32 = d.vals.Length
            While i < max
                ' skip to the next insert
                While i < max AndAlso Not d.miss(i)
                    i += 1
                End While

                ' look for subsequent delete
                j = i
                While j < max AndAlso d.miss(j)
                    j += 1
                End While

                ' Item i takes item j's place in the matched order; everything between them is
                ' flagged, so no match is crossed. The run shifts right by one and i is not
                ' advanced, so it can shift again: vals {7, 8, 7}, miss {T, T, F} becomes {F, T,
                ' T}.
                If j < max AndAlso d.vals(i) = d.vals(j) Then
                    ' Swap found
                    d.miss(i) = False
                    d.miss(j) = True
                Else
                    ' No swap: resume after the run, at an unflagged item or max.
                    i = j
                End If
            End While
        Next
    End Sub
#End Region   'Methods:FindSwaps

#End Region


#Region "OverLoads"

    Public Overrides Function ToString() As String
        Return vbLf + String.Join(vbLf, Edits().Select(Function(e) e.ToString())) + vbLf
    End Function

#End Region

#Region "Other"

    'I think that the Sequencer data should always begin at the beginning of each (Source/Target) but not be guaranteed to end 
    '   at the end of either or both, also for good measure we will guarantee that the 
    '   first and last Lines do not begin in an Equal segment
    'This should be useful and more reliable when using a limiting factor(s) such as a "compare byte array" chunk size
    ''' <summary>
    ''' This enumerator creates "Edit" <see cref="Line">Lines</see> which contain only 'Miss/Change/Gap" data. 
    ''' The calling method is responsible for adding any  offset defined by the calling context
    ''' </summary>
    ''' <returns>each element contains only 'Miss/Change/Gap"<see cref="Line">Lines</see></returns>
    Friend Iterator Function Edits() As IEnumerable(Of Line)
        ' Steps through unflagged items on both sides in pairs, which needs equal unflagged counts
        ' per side; FindSequence gives that and a swap trades one flag for another.
        Dim sIdx As Integer = 0, tIdx As Integer = 0
        Dim s0 As Integer = 0, t0 As Integer = 0
        Dim ln As Line
        Do While sIdx < src.len OrElse tIdx < tgt.len
            While sIdx < src.len AndAlso tIdx < tgt.len AndAlso Not (src.miss(sIdx)) AndAlso Not tgt.miss(tIdx)
                sIdx += 1
                tIdx += 1
            End While

            s0 = sIdx
            While sIdx < src.len AndAlso src.miss(sIdx)
                sIdx += 1
            End While

            t0 = tIdx
            While tIdx < tgt.len AndAlso tgt.miss(tIdx)
                tIdx += 1
            End While
            ' One Line per gap holding both sides: a change when both lengths are non-zero, a pure
            ' insert or delete when one is 0. Miss {F,T,T,F} against {F,T,F} gives Line(1, 1, 2,
            ' 1).
            If s0 < sIdx OrElse t0 < tIdx Then
                ln = New Line(s0, t0, sIdx - s0, tIdx - t0)
                Yield ln
            End If
        Loop
    End Function

    ''' <summary>
    ''' Compose edit records: contiguous runs of Common, Miss on Source, Miss(Change) on Target AND Miss (Change) on Source, Missing on Target;
    ''' </summary>
    ''' <remarks>2019-12-31 The lines will be mutually exclusive and (currently)do not overlap</remarks>
    ''' <returns> the resultant set
    '''  of compare records</returns>
    Friend Iterator Function Lines() As IEnumerable(Of Line)
        ' Unlike Edits, common runs are yielded too, and a change splits into a source-only Line
        ' followed by a target-only Line, so the Lines cover each sequence once, in order.
        Dim sIdx As Integer = 0, tIdx As Integer = 0
        Dim s0 As Integer = 0, t0 As Integer = 0
        Dim ln As Line
        Do While sIdx < src.len OrElse tIdx < tgt.len
            While sIdx < src.len AndAlso tIdx < tgt.len AndAlso Not src.miss(sIdx) AndAlso Not tgt.miss(tIdx)
                sIdx += 1
                tIdx += 1
            End While
            ' Both indices moved together, so both lengths are equal.
            If s0 < sIdx AndAlso t0 < tIdx Then
                ln = New Line(s0, t0, sIdx - s0, tIdx - t0) ' guaranteed to be a common section
                Yield ln
                s0 = sIdx
                t0 = tIdx
            End If

            While sIdx < src.len AndAlso src.miss(sIdx)
                sIdx += 1
            End While
            If s0 < sIdx Then
                ' tIdx has not moved since t0 was last set, so the target length is 0.
                ln = New Line(s0, t0, sIdx - s0, tIdx - t0) ' guaranteed to be an gap in Target
                Yield ln
                s0 = sIdx
            End If

            While tIdx < tgt.len AndAlso tgt.miss(tIdx)
                tIdx += 1
            End While
            If t0 < tIdx Then
                ' s0 equals sIdx here, so the source length is 0.
                ln = New Line(s0, t0, sIdx - s0, tIdx - t0) ' guaranteed to be an gap in Source
                Yield ln
                t0 = tIdx
            End If
        Loop
    End Function

#End Region   'Methods

End Class
End Namespace
