' Pairs up the columns of a source range and a target range, then picks key columns for matching
' their rows. The constructor loads a capped number of rows from each side into CellList data. It
' aligns the columns either by position or by repeatedly matching columns whose unique values
' appear on both sides, and stores the result as WideLines in lst. Link_Primary then scores each
' linked column pair through Statistics, whose shared maxDist and maxHits must be set before any
' score is read. From those scores it fills keysP and keysS with at most five columns in total;
' index 0 of each paired array is the source and index 1 the target.
Imports Microsoft.Office.Interop
Imports Dorveren.Base

Namespace Linkers


    ''' <summary>
    ''' All linking runs inside the constructor; callers read LineList, keysP and keysS afterwards.
    ''' </summary>
    Friend Class ColLinker

        ''' <summary>
        ''' Holds per-column counters for one side, or the averaged pair made by CombineStats, and
        ''' turns them into biases and scores between 0 and 1; each score is a geometric mean, so
        ''' any zero factor, such as a dropped column's typeBias, makes it zero.
        ''' </summary>
        Private Structure Statistics

            Public pos As Integer                       ' position in its sheet

            Public cols As Integer                      ' total # columns
            Public rows As Integer                      ' total # rows
            Public bDrop As Boolean                     ' column has been dropped?
            Public nText As Integer                     ' #rows having text values
            Public nNumb As Integer                     ' ... number values
            ''' <summary>
            ''' Counts cells whose xtra marks a formula; it only lowers typeBias.
            ''' </summary>
            Public nFrml As Integer
            Public nDist As Integer                     ' #distinct values
            ''' <summary>
            ''' Distinct non-zero hashes this column shares with its linked column on the other
            ''' side.
            ''' </summary>
            Public nHits As Integer                     ' number of other-side hits

            Public ReadOnly Property nFill As Integer   ' number filled, numb + text
                Get
                    Return nText + nNumb
                End Get
            End Property

            ''' <summary>
            ''' Cells that are neither text nor number are counted as blank here.
            ''' </summary>
            Public ReadOnly Property nBlank As Integer
                Get
                    Return rows - nText - nNumb
                End Get
            End Property

            Public ReadOnly Property fFill As Double
                Get
                    Return If(rows = 0, 0, CDbl(nFill) / rows)
                End Get
            End Property

            Public ReadOnly Property fDist As Double
                Get
                    Return If(nFill = 0, 0, CDbl(nDist) / nFill)
                End Get
            End Property

            ''' <summary>
            ''' A column with at most one distinct value gets 0, so a constant column cannot look
            ''' like a perfect match; e.g. 40 of 50 distinct values found on the other side give
            ''' 0.8.
            ''' </summary>
            Public ReadOnly Property fHits As Double
                Get
                    Return If(nDist <= 1, 0, CDbl(nHits) / nDist)
                End Get
            End Property

            Public ReadOnly Property fText As Double
                Get
                    Return If(nFill = 0, 0, CDbl(nText) / nFill)
                End Get
            End Property

            Public ReadOnly Property fNumb As Double
                Get
                    Return If(nFill = 0, 0, CDbl(nNumb) / nFill)
                End Get
            End Property

            ''' <summary>
            ''' Mostly-text columns get 1, mostly-number columns 0.9 and mixed ones 0.75; any
            ''' formula lowers the first two to 0.8, and dropped columns get 0, which zeroes both
            ''' scores.
            ''' </summary>
            Public ReadOnly Property typeBias As Double
                Get
                    Return If(bDrop, 0,
                        If(fText > 0.9, If(nFrml <> 0, 0.8, 1),
                        If(fNumb > 0.8, If(nFrml <> 0, 0.8, 0.9), 0.75)))
                End Get
            End Property

            Public ReadOnly Property edgeBias As Double
                Get
                    ' The inner If(True, ...) calls evaluate to 8 and cols, so the first eight
                    ' columns get 1.0, the last column 0.95 and all others 0.75.
                    Return If(pos <= If(True, 8, 1), 1.0,
                           If(pos = If(True, cols, cols - 1), 0.95, 0.75))
                End Get
            End Property

            ''' <summary>
            ''' Set by Link_Primary from the linked pairs and shared by every instance, so primBias
            ''' depends on the pairs computed last.
            ''' </summary>
            Public Shared maxHits As Integer
            Public Shared maxDist As Integer

            Public ReadOnly Property primBias As Double
                Get
                    ' Cube root of the distinct ratio, the distinct count relative to the best
                    ' pair, and a hit grade; e.g. fDist 0.9, qDist 1 and fHits 0.92 (grade 0.8)
                    ' give 0.72, whose cube root 0.896 rounds to 0.9.
                    Dim qDist As Double = If(maxDist = 0, 0, CDbl(nDist) / maxDist)
                    ' Grade 1 needs every distinct value hit and more than one hit; below a 0.8
                    ' hit ratio the grade is a flat 0.25.
                    Dim qHits As Double = If(fHits = 1 AndAlso nHits > 1, 1, If(fHits >= 0.9, 0.8, If(fHits >= 0.8, 0.5, 0.25)))
                    Return Math.Round(((fDist * qDist * qHits)) ^ (1 / 3), 1)
                End Get
            End Property

            Public ReadOnly Property secoBias As Double
                Get
                    ' Geometric mean of fill rate and hit rate, so sparse or poorly matched
                    ' columns rank low as secondary keys.
                    Return Math.Round(((fFill * fHits)) ^ 0.5, 1)
                End Get
            End Property

            Public ReadOnly Property ScoreP() As Double
                Get
                    ' E.g. primBias 0.9, edgeBias 1 and typeBias 1 give 0.9^(1/3) = 0.9655,
                    ' rounded to 0.97.
                    Return Math.Round(((primBias * edgeBias * typeBias)) ^ (1 / 3), 2)
                End Get
            End Property

            Public ReadOnly Property ScoreS() As Double
                Get
                    Return Math.Round(((secoBias * edgeBias * typeBias)) ^ (1 / 3), 2)
                End Get
            End Property

            ''' <summary>
            ''' Averages each counter of both sides with integer division, e.g. 51 and 48 distinct
            ''' values give 49; pos and bDrop are left to the caller.
            ''' </summary>
            Public Sub CombineStats(src As Statistics, tgt As Statistics)
                cols = (src.cols + tgt.cols) \ 2
                rows = (src.rows + tgt.rows) \ 2
                nNumb = (src.nNumb + tgt.nNumb) \ 2
                nText = (src.nText + tgt.nText) \ 2
                nFrml = (src.nFrml + tgt.nFrml) \ 2
                nDist = (src.nDist + tgt.nDist) \ 2
                nHits = (src.nHits + tgt.nHits) \ 2

            End Sub

            Public Function XlHeader() As String
                ' Captions follow the field order written by ToExcel.
                Return "  COL, #TXT, #NUM, #NUL, TOTAL, #FRML,#DIST,#HITS,  bCOL, bDAT, bHIT, SCORp,  bSEC, SCORs"
            End Function

            Public Function ToExcel() As String
                ' Biases and scores are printed with the p0 percent format.
                Return String.Format("{0,5},{1,5},{2,5},{3,5},{4,6}, {5,5},{6,5},{7,5}, {8,5:p0},{9,5:p0},{10,5:p0}, {11,5:p0}, {12,5:p0},{13,5:p0}",
                                pos, nText, nNumb, nBlank, rows, nFrml, nDist, nHits, edgeBias, typeBias, primBias, ScoreP, secoBias, ScoreS)
            End Function

            Public Overrides Function ToString() As String
                ' -CShort(bDrop) prints 1 for a dropped column and 0 otherwise, since True
                ' converts to -1.
                Return String.Format("Pos:{0,5} Drop:{1} " &
                                "ScorePS:{2,4:P0} {3,4:P0} " &
                                "BiasPTE:{4,4:p0} {5,4:p0} {6,4:p0} " &
                                "RateFHD:{7,4:P0} {8,4:P0} {9,4:P0} " &
                                "NullFill:{10,4} {11,4} #$ {12,4} {13,4} " &
                                "d:{14,4} h:{15,4}",
                                pos, -CShort(bDrop),
                                ScoreP, ScoreS,
                                primBias, typeBias, edgeBias,
                                fFill, fHits, fDist,
                                nBlank, nNumb + nText, nNumb, nText, nDist, nHits)
            End Function

        End Structure

        Private ReadOnly pair As Pair
        ''' <summary>
        ''' Spans columns 1 to the column count on each side; both linking methods start from it.
        ''' </summary>
        Private ReadOnly bnd As Line
        Private ReadOnly rng(1) As Excel.Range
        Private ReadOnly data(1) As CellList
        ''' <summary>
        ''' Per side, one Statistics per column, addressed by the 1-based column number; index 0
        ''' stays at defaults.
        ''' </summary>
        Private ReadOnly stat(1)() As Statistics

        ''' <summary>
        ''' Link, miss and skip lines in column order once linking has finished.
        ''' </summary>
        Private ReadOnly lst As New WideLineList

        Public ReadOnly Property LineList As LineList
            Get
                ' Projects each WideLine to a plain Line with the same positions and lengths,
                ' dropping type and hits.
                Return New LineList(lst.Select(Function(e) New Line(e.pos(0), e.pos(1), e.len(0), e.len(1))))
            End Get
        End Property

        Friend keysP As New LinkList
        Friend keysS As New LinkList
        Friend Shared verb As Integer

        Public Sub New(ByVal p As Pair)
            verb = 0
            pair = p
            rng(0) = p.Source.Range
            rng(1) = p.Target.Range

            bnd = New Line(1, 1, rng(0).Columns.Count, rng(1).Columns.Count)

            For t As Integer = 0 To 1
                ' The row cap shrinks as the wider side gets more columns, bounding the number of
                ' sampled cells; e.g. 40 columns allow 256 rows, more than 512 columns only 32.
                Dim mxCells = Math.Max(bnd.len(0), bnd.len(1))
                Dim maxCols As Integer = If(mxCells <= 16, 2048,
                                         If(mxCells <= 32, 1024,
                                         If(mxCells <= 128, 256,
                                         If(mxCells <= 256, 128,
                                         If(mxCells <= 512, 64, 32)))))

                Dim lCols = rng(t).Columns.Count
                Dim lRows = Math.Min(rng(t).Rows.Count, maxCols)
                ' Sizing to lCols gives indices 0 to lCols, so columns are addressed by their
                ' 1-based number.
                ReDim stat(t)(lCols)
                For col As Integer = 1 To lCols
                    With stat(t)(col)
                        .pos = col
                        .cols = lCols
                        .rows = lRows
                    End With
                Next
                ' Only the first lRows rows are loaded, so every later count refers to this
                ' sample.
                data(t) = New CellList(rng(t).Resize(lRows))
            Next

            If p.WSOptions.HasFlag(WSOptionFlag.Cols1on1) Then
                Link_Columns1on1()
            Else
                Link_Columns()
            End If

            ' Runs after either linking method because it reads the link lines from lst.
            Link_Primary()

        End Sub

        ''' <summary>
        ''' Breadth-first splitting: each queued column span is matched by GetHits, SequencerLinks
        ''' turns the hits into lines, and the miss spans it leaves are queued again and searched
        ''' within their narrower range, where more values become unique to one column. dLine holds
        ''' the spans already tried, so no span is processed twice.
        ''' </summary>
        Private Sub Link_Columns()
            Dim qLine As New Queue(Of Line)
            Dim dLine As New Queue(Of Line)

            qLine.Enqueue(bnd)
            While qLine.Count > 0
                Dim ln = qLine.Peek
                dLine.Enqueue(qLine.Dequeue)
                ' A queued miss is replaced by the lines it resolves into (or by itself again below).
                lst.RemoveAll(Function(e) e.type = LineType.miss AndAlso e.Equals(ln))

                Dim hits As LinkList = GetHits(ln)
                If hits.Count = 0 Then
                    ' With no hits the whole span becomes one miss line.
                    lst.Add(New WideLine(ln.pos(0), ln.pos(1), ln.len(0), ln.len(1), LineType.miss, 0))
                Else
                    Dim seqr As New SequencerLinks(hits, ln)
                    ' The sequencer's none lines are discarded; its misses are added here and also
                    ' queued below.
                    lst.AddRange(seqr.Lines(False).Where(Function(e) e.type <> LineType.none))

                    For Each m As WideLine In seqr.Lines(False).Where(Function(e) e.type = LineType.miss)
                        If Not dLine.Contains(m) Then
                            qLine.Enqueue(m)
                        End If
                    Next

                End If
            End While

            ' Sorting puts the lines in column order, so the merge below only needs to compare
            ' neighbours.
            lst.Sort()
            Dim mis = lst.Where(Function(e) e.type = LineType.miss).ToArray
            For Each w In mis
                ' A miss that IsLinked reports as linked becomes a link, so it can merge with
                ' adjacent links.
                If w.IsLinked Then
                    w.type = LineType.link
                End If
            Next

            Dim i As Integer = 0
            Dim cur As WideLine
            ' Adjacent lines of the same type are folded into the first by adding their lengths;
            ' e.g. links of widths 3/3 and 2/2 become one 5/5 link. i only advances when the types
            ' differ, so runs of any length collapse.
            While i < lst.Count - 1
                cur = lst(i)
                If cur.type = lst(i + 1).type Then
                    cur.len(0) += lst(i + 1).len(0)
                    cur.len(1) += lst(i + 1).len(1)
                    lst.RemoveAt(i + 1)
                Else
                    i += 1
                End If
                cur = Nothing
            End While

            Dim misses = lst.Where(Function(e) e.type = LineType.miss).ToArray
            For Each x In misses
                ' A miss with unequal non-zero widths, e.g. 3 source and 2 target columns, is
                ' split into a source-only skip of 3/0 followed by a target-only skip of 0/2 that
                ' starts at the source position after the miss.
                If x.len(0) <> x.len(1) AndAlso x.len(0) > 0 AndAlso x.len(1) > 0 Then
                    lst.Insert(lst.IndexOf(x) + 1, New WideLine(x.Nxt(SideID.src), x.pos(1), 0, x.len(1), LineType.skip, 0))
                    x.type = LineType.skip
                    x.len(1) = 0
                End If
            Next

        End Sub

        ''' <summary>
        ''' Pairs columns purely by position; e.g. 10 source and 12 target columns give one link
        ''' over columns 1-10 with 10 hits and a skip from column 11 with widths 0 and 2.
        ''' </summary>
        Private Sub Link_Columns1on1()
            Dim mx As Integer = Math.Min(bnd.len(0), bnd.len(1))

            lst.Add(1, 1, mx, mx, LineType.link, mx)
            If bnd.len(0) > mx OrElse bnd.len(1) > mx Then
                lst.Add(mx + 1, mx + 1, bnd.len(0) - mx, bnd.len(1) - mx, LineType.skip, 0)
            End If

        End Sub

        ''' <summary>
        ''' Does nothing without links. It gathers per-column statistics, scores each linked pair
        ''' and orders the candidates, then adds candidate columns one by one to a composite key,
        ''' keeping those that raise the number of distinct combined values.
        ''' </summary>
        Private Sub Link_Primary()
            Dim lkP As New LinkList(lst.Where(Function(e) (e.type = LineType.link)))
            If lkP.Count <> 0 Then
                Dim lkH(1) As Lookup(Of Integer, Integer)                       ' collect each columns values for stats
                For t As Integer = 0 To 1
                    ' Distinct non-zero hashes per column; cells with hash 0 are left out of the
                    ' distinct and hit counts.
                    lkH(t) = data(t).
                        Where(Function(e) e.hash <> 0).
                        Select(Function(e) New With {Key .col = e.col, Key .hash = e.hash}).
                        Distinct.
                        ToLookup(Function(k) k.col, Function(e) e.hash)

                    For Each cl In lkH(t)
                        stat(t)(cl.Key).nDist = cl.Count
                    Next

                    ' Cells of other types add to neither counter, so they show up as blanks.
                    For Each v In data(t).GroupBy(Function(e) New With {Key e.col, Key e.type}).Select(Function(g) New With {g.Key.col, g.Key.type, .cnt = g.Count}).ToArray
                        With stat(t)(v.col)
                            Select Case v.type
                                Case CellType.Text
                                    .nText = v.cnt
                                Case CellType.Number
                                    .nNumb = v.cnt
                            End Select
                        End With
                    Next

                    For Each v3 In data(t).Where(Function(e) e.xtra = CellType.Formula).GroupBy(Function(e) e.col).Select(Function(g) New With {.col = g.Key, .cnt = g.Count}).ToArray
                        stat(t)(v3.col).nFrml = v3.cnt
                    Next

                Next

                Dim sp(lkP.Count - 1) As Statistics                             ' stat per primary column
                Dim cntDist As Integer

                For iPrim As Integer = 0 To lkP.Count - 1
                    With lkP(iPrim)
                        ' A pair's hits are the distinct hashes its two linked columns share.
                        Dim cntHits = lkH(0)(.src).Intersect(lkH(1)(.tgt)).Count
                        stat(0)(.src).nHits = cntHits
                        stat(1)(.tgt).nHits = cntHits
                        ' The source column supplies pos because CombineStats does not set it.
                        sp(iPrim).pos = .src
                        sp(iPrim).CombineStats(stat(0)(.src), stat(1)(.tgt))
                        ' cntDist counts linked pairs whose averaged fill is zero; it only gates
                        ' the drop pass below.
                        If sp(iPrim).nFill = 0 Then
                            cntDist += 1
                        End If
                    End With
                Next

                ' These shared maxima must be set before any ScoreP is read below.
                Statistics.maxDist = sp.Max(Function(e) e.nDist)
                Statistics.maxHits = sp.Max(Function(e) e.nHits)

                ' Splits the linked pairs, in link order, into runs of filled columns separated by
                ' empty ones and records each run's average fill. When there are several runs,
                ' those averaging at most half of the best run are dropped; e.g. runs averaging
                ' 100 and 40 rows give a threshold of 50, so the second run's columns get typeBias
                ' 0 and score 0.
                If cntDist > 0 AndAlso lkP.Count >= 5 Then       ' find tranches of almost empty columns
                    Dim iBeg, nCols, nRows As Integer
                    Dim lsDrop As New List(Of (s0 As Integer, cnt As Integer, avg As Integer))
                    For iPrim As Integer = 0 To lkP.Count - 1
                        With sp(iPrim)
                            If .nFill = 0 AndAlso nCols > 0 Then
                                lsDrop.Add((iBeg, nCols, nRows \ nCols))
                                nCols = 0 : nRows = 0
                            ElseIf .nFill > 0 Then
                                If nCols = 0 Then iBeg = iPrim
                                nCols += 1
                                nRows += .nFill
                            End If
                        End With
                    Next
                    ' Closes the run still open at the end of the list.
                    If nCols > 0 Then lsDrop.Add((iBeg, nCols, nRows \ nCols))
                    If lsDrop.Count > 1 Then
                        Dim thrshld = lsDrop.Max(Function(z) z.avg) / 2
                        For Each x In lsDrop.Where(Function(z) z.avg <= thrshld)
                            For iPrim As Integer = x.s0 To x.s0 + x.cnt - 1
                                sp(iPrim).bDrop = True
                            Next
                        Next
                    End If
                End If
                ' Ties on score are broken by fill, then by distinct count and hits.
                Dim tr1 = sp.OrderByDescending(Function(e) e.ScoreP).ThenByDescending(Function(e) e.nFill).ThenByDescending(Function(e) e.nHits).Take(32).ToArray
                Dim tr2 = sp.OrderByDescending(Function(e) e.ScoreS).ThenByDescending(Function(e) e.nFill).ThenByDescending(Function(e) e.nDist).ThenByDescending(Function(e) e.nHits).Take(32).ToArray
                ' Candidate order starts with the best primary column, then up to two best
                ' secondary columns not among the top two primary ones, then the rest of the
                ' primary ranking, capped at 32.
                Dim tr0 = tr1.Take(1).Concat(tr2.Except(tr1.Take(2)).Take(2)).ToArray
                Dim lsSort = tr0.Concat(tr1.Except(tr0)).Take(32).ToArray

                If verb <> 0 Then
                    pair.Activate()
                    For Each p In lsSort
                    Next
                End If

                Dim lkS As New LinkList                                         ' secondary list best columns first
                ' Sampled row count of the source; every column shares it.
                Dim nRowsS As Integer = stat(0)(1).rows                     ' total # of rows

                With data(0)
                    ' Collects the source row numbers that hold cells and counts the gaps in a
                    ' range of that many rows starting at the lowest one; if the gaps reach 5% of
                    ' the rows present, both sides are cut to the first 32 rows. E.g. 200 rows
                    ' present with 10 or more gaps triggers the cut.
                    If nRowsS > 32 Then    ' test if source column looks like header
                        Dim nRows0 = .GroupBy(Function(e) e.row).Select(Function(g) g.Key).ToArray
                        If Enumerable.Range(nRows0.Min, nRows0.Count).Except(nRows0).ToArray.Count >= nRows0.Count * 0.05 Then
                            nRowsS = 32
                            data(0).RemoveAll(Function(e) e.row > nRowsS)
                            data(1).RemoveAll(Function(e) e.row > nRowsS)
                        End If
                    End If
                End With

                ' dataC alternates two buffers: one holds the key combined so far, the other
                ' receives it joined with the next column.
                Dim combS As New CellData.HashComparer
                Dim dataC(1)() As CellData                                      '     data tranches, max, for hash combine
                Dim nDataC(1) As Integer                                        '     distinct data counts in dataC
                Dim iStep As Integer
                Dim iDataC As Integer

                For Each ks In lsSort
                    Dim prim = lkP.Find(Function(f) f.src = ks.pos)
                    Dim cells = data(0).Where(Function(e) e.col = ks.pos).ToArray
                    ' The first candidate uses its cells alone; later ones are joined row by row
                    ' with the previous combination, so a row missing a cell on either side is
                    ' dropped.
                    dataC(iDataC) = If(iStep = 0,
                                        cells,
                                        CombineData(cells, dataC(1 - iDataC)))

                    nDataC(iDataC) = dataC(iDataC).Distinct(combS).Count

                    ' The first three candidates always become primary keys. Later ones must raise
                    ' the distinct count by at least 5% of the row count, e.g. 1.6 with 32 rows:
                    ' going from 28 to 30 makes a primary key, 30 to 31 a secondary one, and no
                    ' gain leaves only a fallback when fHits exceeds 0.25.
                    If iStep <= 2 OrElse nDataC(iDataC) - nDataC(1 - iDataC) >= nRowsS * 0.05 Then
                        keysP.Add(prim)
                    ElseIf nDataC(iDataC) - nDataC(1 - iDataC) > 0 Then
                        keysS.Add(prim)
                    ElseIf ks.fHits > 0.25 Then
                        lkS.Add(prim)
                    End If

                    If keysP.Count + keysS.Count = 5 Then Exit For      ' we're done

                    iStep += 1
                    ' Swapping buffers makes the next step combine with this one.
                    iDataC = 1 - iDataC
                Next

                ' Fallbacks fill the remaining places up to five keys, in candidate order.
                If keysP.Count + keysS.Count < 5 AndAlso lkS.Count > 0 Then
                    keysS.AddRange(lkS.Take(5 - keysP.Count - keysS.Count))
                End If

                If verb <> 0 Then
                    Call String.Join(";", keysP.Select(Function(e) e.src))
                    Call String.Join(";", keysS.Select(Function(e) e.src))
                    Call String.Join(";", keysP.Select(Function(e) ExcelFunctions.ColumnLetter(e.src)).ToArray)
                    Call String.Join(";", keysS.Select(Function(e) ExcelFunctions.ColumnLetter(e.src)).ToArray)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Builds one cell per row present in both inputs from the previous value and this column's
        ''' value, keeping the row and column of nxt; any exception yields an empty array, whose
        ''' distinct count of 0 shows no gain.
        ''' </summary>
        Private Function CombineData(nxt As IEnumerable(Of CellData), prv As IEnumerable(Of CellData)) As CellData()
            Try
                Return nxt.Join(prv, Function(n) n.row, Function(p) p.row, Function(n, p) New CellData(n.row, n.col, CStr(p.val), CStr(n.val))).ToArray
            Catch ex As Exception
                Return {}
            End Try
        End Function

        Private Function GetHits(ByVal b As Line) As LinkList          ' collects common column comparison counts to create Wide Links

            Dim c(1)() As CellData
            Dim w(1)() As WideLink

            For t As Integer = 0 To 1
                ' Per side, keeps only hashes whose cells all lie in one column of the span, one
                ' cell each, so a match points to exactly one column.
                c(t) = data(t).Where(Function(e) e.col >= b.pos(t) AndAlso e.col <= b.End(CType(t, SideID))).
                    GroupBy(Function(e) e.hash).
                    Where(Function(g) g.Min(Function(e) e.col) = g.Max(Function(e) e.col)).
                    Select(Function(g) g.First).
                    ToArray
            Next

            ' Source and target cells match when hash and cell type agree; each match yields one
            ' source/target column pair.
            Dim ctWL = c(0).Join(c(1),
                                 Function(s) New With {Key s.hash, Key s.type},
                                 Function(t) New With {Key t.hash, Key t.type},
                                 Function(s, t) New With {.src = s.col, .tgt = t.col})

            ' The number of matches per column pair becomes its hits.
            Dim wL = ctWL.GroupBy(Function(a) New With {Key a.src, Key a.tgt}).
                Select(Function(g) New WideLink(g.Key.src, g.Key.tgt, g.Count)).
                ToArray

            ' For each side, keeps per column the pair with the most hits, the first one on a tie.
            For t As Integer = 0 To 1
                w(t) = wL.GroupBy(Function(e) New With {Key .pos = e(CType(t, SideID))}).
                    Select(Function(g) g.First(Function(e) e.hits = g.Max(Function(a) a.hits))).
                    ToArray
            Next

            ' Only pairs that are best for both their source and target column remain; e.g. source
            ' 2 to target 3 with 40 hits survives only if target 3 has no better source.
            Return New LinkList(w(0).Intersect(w(1)))

        End Function

    End Class

End Namespace
