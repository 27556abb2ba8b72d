' Matches the rows of a source range to the rows of a target range. Each side's cells in the
' chosen field columns are read once into a Data object as normalised strings, and each row is
' keyed by a hash of its first N fields. Link runs a fixed series of passes (unique keys, blank
' rows, equal-shaped gaps, Myers diff, field-by-field scoring, positional fill), and each pass
' writes matches into the two oppo arrays. Between passes GetLines recomputes the gaps that are
' still unmatched, and linking stops as soon as none remain. LineList reports the result as runs
' of matched and unmatched rows, or pairs rows purely by position when Rows1on1 is set.
Imports Dorveren.Base
Imports Microsoft.Office.Interop

Namespace Linkers

 Friend Class RowLinker

  Private ReadOnly pair              As Pair
  Private ReadOnly bounds            As Line

  Private ReadOnly progress          As Boolean
  ''' <summary>
  ''' The status line is updated only when the shorter side has more than this many rows.
  ''' </summary>
  Private ReadOnly minProgress       As Integer = 64000
  ''' <summary>
  ''' LinkMyers skips any gap that has more rows than this on either side.
  ''' </summary>
  Private ReadOnly maxLinkKeys       As Integer = 16384
  ''' <summary>
  ''' Row limit for LinkFields, which compares every unlinked row pair field by field, so the cost
  ''' grows with the field count; for example, 8 fields allow 256 rows per side.
  ''' </summary>
  Private ReadOnly maxLinkFlds       As Integer
  ''' <summary>
  ''' Primary column pairs come first and secondary ones after, so the first numPrim entries are the
  ''' primary fields and a key over n fields always uses the first n columns.
  ''' </summary>
  Private ReadOnly arrFlds           As Link()
  Private ReadOnly numPrim           As Integer
  Private ReadOnly numFlds           As Integer
  Private ReadOnly numTodo           As Integer

  Private ReadOnly src               As Data
  Private ReadOnly tgt               As Data

  ' temp
  Private ReadOnly verb              As Integer = 0
  Private stag                         As String
  ''' <summary>
  ''' Unmatched gaps with rows on both sides. It is refreshed by Link_Progress only after a pass
  ''' reports a change.
  ''' </summary>
  Private gaps()                       As Line = {}

  ''' <summary>
  ''' With Rows1on1 set, no cell data is read and nothing is linked; LineList then pairs rows by
  ''' position alone.
  ''' </summary>
  Public Sub New(ByVal p As Pair,
                 ByVal colPrim As LinkList,
                 ByVal colSeco As LinkList)
   pair = p
   ' Zero-based span covering every row of both ranges. The passes and GetLines work inside it.
   bounds = New Line(0, 0, p.Source.Range.Rows.Count, p.Target.Range.Rows.Count)

   arrFlds = colPrim.Concat(colSeco).ToArray()
   numPrim = colPrim.Count
   numFlds = arrFlds.Length
   ' numTodo is the most rows that can ever be linked and serves as the progress total.
   numTodo = Math.Min(bounds.len(0), bounds.len(1))
   maxLinkFlds = 2048 \ Math.Max(1, numFlds)
   progress = numTodo > minProgress

   If Not p.WSOptions.HasFlag(WSOptionFlag.Rows1on1) Then
    src = New Data(Me, SideID.src)
    tgt = New Data(Me, SideID.tgt)
    Link()
   End If
  End Sub

  Public ReadOnly Property LineList() As LineList
   Get
    If pair.WSOptions.HasFlag(WSOptionFlag.Rows1on1) Then
     Dim min As Integer = Math.Min(bounds.len(0), bounds.len(1))
     ' Otherwise the shared prefix is paired and the rest becomes one line, with one-based
     ' positions; for example, 10 source rows against 7 target rows give Line(1,1,7,7) and
     ' Line(8,8,3,0).
     If bounds.IsLinked Then Return New LineList({New Line(1, 1, bounds.len(0), bounds.len(1))})
     Return New LineList({
                          New Line(1, 1, min, min),
                          New Line(min + 1,
                                   min + 1,
                                   bounds.len(0) - min,
                                   bounds.len(1) - min)
                         })
    End If
    ' One-based lines over the whole range, alternating matched runs and source-only or
    ' target-only runs.
    Return New LineList(GetLines(False, 1))
   End Get
  End Property

#Region "Link"

  ''' <summary>
  ''' Reports progress as the count of linked source rows. When ret says the last pass changed
  ''' something, it rebuilds gaps from scratch and keeps only gaps with rows on both sides, since
  ''' one-sided gaps can't be linked. Returns True when no such gap is left, which ends Link.
  ''' </summary>
  Private Function Link_Progress(ByVal stage As String,
                                 ByRef ret As Boolean) As Boolean
   Dim svd As Integer = src.oppo.Count(Function(z) z > -1)
   If progress Then My.Globals.Status(My.Resources.Status_Linking, pair.Source.SheetName, svd, numTodo)
   If ret Then
    gaps = GetLines(True).Where(Function(z) z.len(0) > 0 AndAlso z.len(1) > 0).ToArray()
    ret = False
   End If
   Return gaps.Length = 0
  End Function

  ''' <summary>
  ''' Debug aid that breaks into the debugger once for each of the first gaps, so they can be
  ''' inspected.
  ''' </summary>
  Private Sub DumpGaps(Optional take As Int32 = 20)
   For Each l As Line In gaps.Take(take)
#If DEBUG Then
    Stop
#End If
   Next l
  End Sub

  ''' <summary>
  ''' Runs the passes from strict to loose. Each later pass works only on the gaps left by the
  ''' earlier ones, and done collects whether anything changed so that gaps get refreshed.
  ''' </summary>
  Private Sub Link()
   If progress Then My.Globals.Status(My.Resources.Status_Linking, pair.Source.SheetName, 0, numTodo)

   ' Pass 1: Full Sweep
   stag = "A0:FullSweep"
   src.SetKeys(bounds.pos(0), bounds.len(0), numFlds)
   tgt.SetKeys(bounds.pos(1), bounds.len(1), numFlds)

   ' gaps is still empty here. If done stays False, Link_Progress returns True and linking ends,
   ' so the checks below decide whether the two sides share enough keys to be worth continuing.
   Dim done As Boolean = LinkUniq(bounds, numFlds)

   If Not done Then
    Dim hash As IEnumerable(Of Int32) = Linq.Enumerable.Distinct(src.hash)
    Dim hasht As IEnumerable(Of Int32) = Linq.Enumerable.Distinct(tgt.hash)

    ' Continue when any full-field key hash occurs on both sides, even if none of them was unique.
    done = hash.Count > 0 AndAlso hasht.Count > 0 AndAlso hash.Intersect(hasht).Any()

    If Not done AndAlso numFlds > 1 Then
     ' if there are Duplicate Fields and little Fields, there is little Data for Uniq-Keys
     ' check for duplicates on first field
     Dim hsrc() As Int32 = CType(src.hash.Clone(), Int32())
     Dim htgt() As Int32 = CType(tgt.hash.Clone(), Int32())
     ' Retry with keys built from the first field only. The full-field hashes saved above are
     ' restored afterwards, so later passes still see full keys.
     src.SetKeys(bounds.pos(0), bounds.len(0), 1)
     tgt.SetKeys(bounds.pos(1), bounds.len(1), 1)
     hash = Linq.Enumerable.Distinct(src.hash)
     hasht = Linq.Enumerable.Distinct(tgt.hash)
     done = hash.Count > 0 AndAlso hasht.Count > 0 AndAlso hash.Intersect(hasht).Any()

     ' return to original
     src.hash = hsrc
     tgt.hash = htgt

    ElseIf Not done Then
     ' With a single field and no shared key, only small ranges of equal size (10 rows or fewer)
     ' go on.
     done = bounds.len(0) <= 10 AndAlso bounds.len(0) = bounds.len(1)
    End If
   End If

   ' Final Sort Pass
   If Link_Progress(stag, done) Then Return

   If verb > 1 Then DumpGaps()

   ' Pass 2: Uniq
   stag = "A1:FullUniq"
   For Each gap As Line In gaps
    ' LinkUniq is placed before OrElse so it runs on every gap even once done is True.
    done = LinkUniq(gap, numFlds) OrElse done
   Next gap
   If Link_Progress(stag, done) Then Return

   If verb > 1 Then DumpGaps()

   ' Pass 3: Null
   stag = "A2:FullNull"
   For Each gap As Line In gaps
    done = LinkNull(gap) OrElse done
   Next gap
   If Link_Progress(stag, done) Then Return

   ' Final Sort Pass
   If verb > 1 Then DumpGaps()

   ' Pass 4: gaps with equal all fields
   stag = "A9:FillEqualGaps"
   ' Pairs rows by position in gaps that repeat the same offset and size, as long as the rows
   ' don't clearly conflict.
   done = FillEqualGaps() OrElse done
   If Link_Progress(stag, done) Then Return

   ' Pass 5: Myers
   stag = "B0:FullMyers"
   For Each gap As Line In gaps
    done = LinkMyers(gap, numFlds) OrElse done
   Next gap
   If Link_Progress(stag, done) Then Return

   ' Final Sort Pass
   If verb > 1 Then DumpGaps()

   ' Pass 6 = Primary Uniq?
   If numPrim <> numFlds AndAlso numPrim > 1 Then
    stag = "C0:PrimUniq"
    For Each gap As Line In gaps
     ' Primary-only keys for the gap's rows, restored to full keys right after, so other gaps and
     ' passes are not affected.
     src.SetKeys(gap.pos(0), gap.len(0), numPrim)
     tgt.SetKeys(gap.pos(1), gap.len(1), numPrim)
     done = LinkUniq(gap, numPrim) OrElse done
     src.SetKeys(gap.pos(0), gap.len(0), numFlds)
     tgt.SetKeys(gap.pos(1), gap.len(1), numFlds)
    Next gap
    If Link_Progress(stag, done) Then Return
   End If

   ' Final Sort Pass
   If verb > 1 Then DumpGaps()

   ' Pass 7: Solo Uniq
   If numPrim <> numFlds Then
    stag = "C1:SoloUniq"
    For Each gap As Line In gaps
     src.SetKeys(gap.pos(0), gap.len(0), 1)
     tgt.SetKeys(gap.pos(1), gap.len(1), 1)
     done = LinkUniq(gap, 1) OrElse done
     src.SetKeys(gap.pos(0), gap.len(0), numFlds)
     tgt.SetKeys(gap.pos(1), gap.len(1), numFlds)
    Next gap
    If Link_Progress(stag, done) Then Return

    ' Final Sort Pass
    If verb > 1 Then DumpGaps()
   End If

   If numFlds > 1 Then
    ' Pass 8: All Fields
    stag = "D0:PartFlds"
    For Each gap As Line In gaps
     done = LinkFields(gap) OrElse done
    Next gap
    ' Forced True so that gaps are rebuilt after LinkFields. That pass can link rows or mark them
    ' -2.
    done = True
    If Link_Progress(stag, done) Then Return

    ' Final Sort Pass
    If verb > 0 Then DumpGaps()

    ' Pass 9: Solo Myers
    stag = "D1:SoloMyers"
    For Each gap As Line In gaps
     src.SetKeys(gap.pos(0), gap.len(0), 1)
     tgt.SetKeys(gap.pos(1), gap.len(1), 1)
     done = LinkMyers(gap, 1) OrElse done
     src.SetKeys(gap.pos(0), gap.len(0), numFlds)
     tgt.SetKeys(gap.pos(1), gap.len(1), numFlds)
    Next gap
    If Link_Progress(stag, done) Then Return

    ' Final Sort Pass
    If verb > 1 Then DumpGaps()
   End If

   ' Pass 10: Fill Gaps
   stag = "E0:FillGaps"
   ' The FillGaps result is not used; Link_Progress reuses done from the earlier passes.
   FillGaps()
   If Link_Progress(stag, done) Then Return

   stag = "F0:FindSwaps"
  End Sub

  ''' <summary>
  ''' Links rows of the given span by hash. Hashes are copied into slices, so SequencerLinks works
  ''' with slice-relative positions, which are shifted back by bnd.pos. Returns True when the
  ''' sequencer produced any run, even if KeysEqual then rejected every row in it.
  ''' </summary>
  Private Function LinkUniq(ByVal bnd As Line,
                            ByVal nFlds As Integer) As Boolean
   Dim hash((bnd.len(0)) - 1) As Integer
   Array.Copy(src.hash, bnd.pos(0), hash, 0, bnd.len(0))
   Dim hast((bnd.len(1)) - 1) As Integer
   Array.Copy(tgt.hash, bnd.pos(1), hast, 0, bnd.len(1))

   Dim hs As Dictionary(Of Int32, Int32) = hash.ToDistinctDictionary(True, True)
   Dim ht As Dictionary(Of Int32, Int32) = hast.ToDistinctDictionary(True, True)

   ' Joins the two distinct dictionaries on hash value, so each pair holds a source index and a
   ' target index whose rows hash alike.
   Dim result As IEnumerable(Of Link) = hs.Join(ht, Function(z) z.Key, Function(z) z.Key, Function(s, t) New Link(s.Value, t.Value))
   Dim sequence As New SequencerLinks(result, New Line(0, 0, bnd.len(0), bnd.len(1)))

   Dim done As Boolean = sequence.Links.Any
   For Each item As WideLine In sequence.Links
    For j As Integer = 0 To item.len(0) - 1
     Dim s As Integer = bnd.pos(0) + item.pos(0) + j
     Dim t As Integer = bnd.pos(1) + item.pos(1) + j
     ' Hash collisions are filtered out by comparing the first nFlds field strings themselves.
     If KeysEqual(s, t, nFlds) Then
      src.oppo(s) = t
      tgt.oppo(t) = s
     End If
    Next j
   Next item

   Return done
  End Function

  ''' <summary>
  ''' Pairs blank rows (hash 0) at the edges of a gap. Working forward from the start, this is done
  ''' only if the gap begins at the range start or the row before it is linked on both sides;
  ''' working backward from the end, only if the gap reaches the range end or the row after it is
  ''' linked. Pairing stops at the first row that is not blank or is already linked.
  ''' </summary>
  Private Function LinkNull(ByVal bnd As Line) As Boolean
   Dim done As Boolean

   Dim l As Link = bnd.PrvLink()
   Dim h As Link = bnd.NxtLink()
   If (l.src < bounds.pos(0) AndAlso l.tgt < bounds.pos(1)) OrElse
        (src.oppo(l.src) >= 0 AndAlso tgt.oppo(l.tgt) >= 0) Then
    ' stuff at start
    Dim p As Link = bnd.PosLink()
    Dim inx As Integer = 0
    Do While p.src + inx < h.src AndAlso
         p.tgt + inx < h.tgt AndAlso
         src.hash(p.src + inx) = 0 AndAlso
         tgt.hash(p.tgt + inx) = 0 AndAlso
         src.oppo(p.src + inx) < 0 AndAlso
         tgt.oppo(p.tgt + inx) < 0

     src.oppo(p.src + inx) = p.tgt + inx
     tgt.oppo(p.tgt + inx) = p.src + inx
     inx += 1
     If Not done Then done = True
    Loop
   End If

   If (h.src > bounds.End(SideID.src) AndAlso h.tgt > bounds.End(SideID.tgt)) OrElse
        (src.oppo(h.src) >= 0 AndAlso tgt.oppo(h.tgt) >= 0) Then
    ' stuff at end
    Dim e As Link = bnd.EndLink()
    Dim inx As Integer = 0
    ' The backward walk counts inx down from EndLink, so it pairs blank rows at the tail until it
    ' reaches the link before the gap.
    Do While e.src + inx > l.src AndAlso
         e.tgt + inx > l.tgt AndAlso
         src.hash(e.src + inx) = 0 AndAlso
         tgt.hash(e.tgt + inx) = 0 AndAlso
         src.oppo(e.src + inx) < 0 AndAlso
         tgt.oppo(e.tgt + inx) < 0

     src.oppo(e.src + inx) = e.tgt + inx
     tgt.oppo(e.tgt + inx) = e.src + inx
     inx -= 1
     If Not done Then done = True
    Loop
   End If

   Return done
  End Function

  ''' <summary>
  ''' Runs a Myers diff on the hash slices of the span and links rows inside matching runs. Returns
  ''' True if any matching run exists, even when no row in it passed the checks.
  ''' </summary>
  Private Function LinkMyers(ByVal bnd As Line,
                             ByVal nFlds As Integer) As Boolean
   If bnd.len(0) > maxLinkKeys OrElse
      bnd.len(1) > maxLinkKeys Then
    Return False
   End If

   Dim hs((bnd.len(0)) - 1) As Integer
   Array.Copy(src.hash, bnd.pos(0), hs, 0, bnd.len(0))
   Dim ht((bnd.len(1)) - 1) As Integer
   Array.Copy(tgt.hash, bnd.pos(1), ht, 0, bnd.len(1))

   Dim ret As Boolean
   Dim myr As New SequencerMyers(hs, ht, True)
   For Each lineRes As Line In myr.Lines().Where(Function(e) e.IsLinked)
    If Not ret Then ret = True
    Dim oS As Integer = bnd.pos(0) + lineRes.pos(0)
    Dim oT As Integer = bnd.pos(1) + lineRes.pos(1)
    For inx As Integer = 0 To lineRes.len(0) - 1
     ' Blank rows (hash 0) are never linked here; LinkNull and FillGaps handle them instead.
     If KeysEqual(oS + inx, oT + inx, nFlds) AndAlso src.hash(oS + inx) <> 0 Then
      src.oppo(oS + inx) = oT + inx
      tgt.oppo(oT + inx) = oS + inx
     End If
    Next inx
   Next lineRes
   myr = Nothing
   Return ret
  End Function

  ''' <summary>
  ''' Scores every unlinked row pair by counting equal fields, keeps only mutual best pairs, orders
  ''' them with SequencerLinks, then recurses into any sub-gap that still has candidates.
  ''' </summary>
  Private Function LinkFields(ByVal bnd As Line) As Boolean
   ' last resort, requires (many) fields
   If bnd.len(0) > maxLinkFlds OrElse
      bnd.len(1) > maxLinkFlds Then Return False

   Dim lenSrc As Integer = Math.Max(bnd.len(0), bnd.len(1))
   Dim lenTgt As Integer = Math.Min(bnd.len(0), bnd.len(1))
   ' For example, 6 fields give CInt(2.75) = 3 and 5 fields give CInt(2.25) = 2, so a candidate
   ' needs more hits than that.
   Dim minHits As Integer = Math.Max(1, CInt((numFlds - 0.5) / 2))
   Dim sequences As New List(Of WideLink)(lenTgt * lenSrc)

   ' source
   For s As Integer = bnd.pos(0) To bnd.End(SideID.src)
    If src.oppo(s) = -1 Then
     ' target
     For j As Integer = bnd.pos(1) To bnd.End(SideID.tgt)
      If tgt.oppo(j) = -1 Then
       Dim numHits As Integer = 0
       Dim numNulls As Integer = 0
       Dim numTypes As Integer = 0

       For f As Integer = 0 To numFlds - 1
        If Not src.flds(s, f) = tgt.flds(j, f) Then Continue For
        numHits += 1
        If src.typs(s, f) = tgt.typs(j, f) Then numTypes += 1
        ' numNulls counts matching fields that are both empty, so that rows agreeing only on
        ' blanks can be rejected below.
        If src.flds(s, f).Length = 0 Then numNulls += 1
       Next f

       If numHits > 0 Then
        sequences.Add(New WideLink(s - bnd.pos(0),
                                   j - bnd.pos(1),
                                   numHits,
                                   numNulls,
                                   numTypes))
       End If
      End If
     Next j
    End If
   Next s

   If sequences.Count = 0 Then
    ' A single-row pair where either row has every field Empty is left alone for later passes
    ' instead of being marked.
    If bnd.IsLinked AndAlso bnd.len(0) = 1 Then
     Dim nbl(1) As Integer
     For f As Integer = 0 To numFlds - 1
      If src.typs(bnd.pos(0), f) = 0 Then nbl(0) += 1
      If tgt.typs(bnd.pos(1), f) = 0 Then nbl(1) += 1
     Next f
     If nbl(0) = numFlds OrElse nbl(1) = numFlds Then Return False
    End If

    ' -2 marks rows as having no counterpart. LinkFields, FillEqualGaps and FillGaps only fill
    ' rows at -1, so these stay unlinked, although GetLines still counts them as gap rows.
    For s As Integer = bnd.pos(0) To bnd.End(SideID.src)
     src.oppo(s) = -2
    Next s
    For t As Integer = bnd.pos(1) To bnd.End(SideID.tgt)
     tgt.oppo(t) = -2
    Next t
    Return True
   End If

   ' ordered unique on source
   Dim uniqS As List(Of WideLink) =
        sequences _
        .Where(Function(e) e.numhits > e.nulls AndAlso
                            e.numhits > minHits) _
        .ToList

   ' Candidates must have more hits than matching blanks and more than minHits.
   If uniqS.Count = 0 Then Return False
   ' For each source row, the pair with the highest score; sm1 does the same for each target row.
   ' The intersection keeps only pairs that are best for both sides.
   Dim sm0 As Link() =
        uniqS.OrderBy(Function(e) e.src) _
            .ThenByDescending(Function(e) e.score) _
            .GroupBy(Function(e) e.src) _
            .Select(Function(g) CType(g.First, Link)) _
            .ToArray

   ' ordered unique on target
   Dim sm1 As Link() =
        uniqS.OrderBy(Function(e) e.tgt) _
            .ThenByDescending(Function(e) e.score) _
            .GroupBy(Function(e) e.tgt) _
            .Select(Function(g) CType(g.First, Link)) _
            .ToArray

   Dim sm2 As IEnumerable(Of Link) =
       If(bnd.len(0) <= bnd.len(1),
          sm0.Intersect(sm1),
          sm1.Intersect(sm0))

   ' Runs come back relative to the span, and every row in them is linked without any further
   ' field check.
   Dim lines As New SequencerLinks(sm2, New Line(0, 0, bnd.len(0), bnd.len(1)))
   ' apply lines
   Dim sum As Integer
   For Each item As WideLine In lines.Links
    For j As Integer = 0 To item.len(0) - 1
     Dim s As Integer = item.pos(0) + bnd.pos(0) + j
     Dim t As Integer = item.pos(1) + bnd.pos(1) + j
     src.oppo(s) = t
     tgt.oppo(t) = s
     sum += 1
    Next j
   Next item

   Dim bReturn As Boolean
   ' Fewer links than the shorter side means some rows are left over. The search recurses only
   ' into diffs that still hold candidate pairs strictly inside their borders.
   If sum < lenTgt Then
    For Each diff As WideLine In lines.Diffs.Where(Function(f) f.len(0) > 0 AndAlso f.len(1) > 0)
     If sequences.Where(Function(e) e.src > diff.Prv(SideID.src) AndAlso
                                    e.src < diff.Nxt(SideID.src) AndAlso
                                    e.tgt > diff.Prv(SideID.tgt) AndAlso
                                    e.tgt < diff.Nxt(SideID.tgt)).Count > 0 Then

      ' Or instead of OrElse, so the recursive call runs even once bReturn is True.
      bReturn = bReturn Or
                LinkFields(New Line(diff.pos(0) + bnd.pos(0),
                                    diff.pos(1) + bnd.pos(1),
                                    diff.len(0),
                                    diff.len(1)))
     Else
      bReturn = bReturn OrElse
               sum > 0
     End If
    Next diff

   ElseIf Not bReturn Then
    bReturn = sum > 0
   End If
   Return bReturn
  End Function

  Private Function FillEqualGaps() As Boolean
   Dim ret As Boolean = False
   Dim avail = gaps.Where(Function(e) e.IsLinked)
   Dim sameS = avail.GroupBy(Function(e) New With {Key .Skew = e.pos(0) - e.pos(1), Key .Len = e.len(0)})
   ' With a single group of same offset and length, that group is used; otherwise only shapes that
   ' occur in more than one gap are filled.
   Dim groups = If(sameS.Count = 1, sameS, sameS.Where(Function(g) g.Count > 1))

   For Each group In groups
    ret = True
    For Each item In group
     Dim curS As Line = item
     For k As Integer = 0 To curS.len(0) - 1
      ' Rows are paired by position, and only when both are unlinked and their fields don't
      ' conflict too much.
      If src.oppo(curS.pos(0) + k) = -1 AndAlso
         tgt.oppo(curS.pos(1) + k) = -1 AndAlso
         KeysNotUnequal(curS.pos(0) + k, curS.pos(1) + k, numFlds) Then
       src.oppo(curS.pos(0) + k) = curS.pos(1) + k
       tgt.oppo(curS.pos(1) + k) = curS.pos(0) + k
      End If
     Next k
    Next item
   Next group

   Return ret
  End Function

  ''' <summary>
  ''' Last positional pass: in each gap accepted by IsLinked, rows that are still -1 on both sides
  ''' are paired by offset.
  ''' </summary>
  Private Function FillGaps() As Boolean
   Dim ret As Boolean = False
   For Each gap As Line In gaps.Where(Function(e) e.IsLinked)
    ret = True
    Dim curS As Line = gap
    For k As Integer = 0 To curS.len(0) - 1
     If src.oppo(curS.pos(0) + k) = -1 AndAlso
        tgt.oppo(curS.pos(1) + k) = -1 Then
      src.oppo(curS.pos(0) + k) = curS.pos(1) + k
      tgt.oppo(curS.pos(1) + k) = curS.pos(0) + k
     End If
    Next k
   Next gap

   Return ret
  End Function

  ''' <summary>
  ''' Exact comparison of the first f normalised field strings.
  ''' </summary>
  Private Function KeysEqual(ByVal s As Integer,
                             ByVal t As Integer,
                             ByVal f As Integer) As Boolean
   For i As Integer = 0 To f - 1
    If Not src.flds(s, i) = tgt.flds(t, i) Then Return False
   Next i
   Return True
  End Function

  ''' <summary>
  ''' Counts fields where both values are non-empty and differ, and fails once that count reaches f
  ''' \ 2. A blank against a value never counts. For example, with f = 4 the second conflict fails,
  ''' while with f = 1 or 3 the first conflict fails.
  ''' </summary>
  Private Function KeysNotUnequal(ByVal s As Integer,
                                  ByVal t As Integer,
                                  ByVal f As Integer) As Boolean
   Dim d As Integer
   For i As Integer = 0 To f - 1
    If Not src.flds(s, i) = tgt.flds(t, i) AndAlso
       Not String.IsNullOrEmpty(src.flds(s, i)) AndAlso
       Not String.IsNullOrEmpty(tgt.flds(t, i)) Then
     d += 1
     If d >= f \ 2 Then Return False
    End If
   Next i
   Return True
  End Function

#End Region

  ''' <summary>
  ''' Cell data for one side, indexed by zero-based row within the range and by field position in
  ''' arrFlds.
  ''' </summary>
  <Diagnostics.DebuggerDisplay("Rows={flds.GetLength(0)} Flds={flds.GetLength(1)}")>
  Private Class Data
   ''' <summary>
   ''' oppo holds the linked row on the other side, -1 for unlinked, or -2 when LinkFields found no
   ''' counterpart.
   ''' </summary>
   Public oppo() As Integer
   Public hash() As Integer
   Public flds(,) As String
   Public typs(,) As Byte
   ''' <summary>
   ''' Shared by both sides and reused on each GetKeys call.
   ''' </summary>
   Private Shared ReadOnly sb As New System.Text.StringBuilder(1024)

   Public Sub New(ByVal parent As RowLinker,
                  ByVal id As SideID)
    ' The column on this side for each field, in arrFlds order, so flds column c matches field c
    ' on the other side.
    Dim cols As Integer() = (From f In parent.arrFlds Select If(id = SideID.src, f.src, f.tgt)).ToArray
    Dim sheet As Excel.Range = parent.pair(id).Range
    Dim mer As Excel.Range = Nothing
    Dim val As String
    Dim code As TypeCode
    Dim lastRow As Integer = sheet.Rows.Count - 1
    Dim lCol As Integer = parent.numFlds - 1

    Dim rows As Excel.Range = If(sheet.Rows.Count < 10, sheet.GetRows(3, sheet.Rows.Count), sheet.GetRows(10, sheet.Rows.Count))
    ' Merged areas are collected only when the MergeCells check on the first rows passes;
    ' otherwise mer stays Nothing and no fill-down is done.
    If NullOrBoolean(rows.MergeCells) Then mer = FindAllMerged(rows.Cells)
    rows = Nothing

    ReDim hash(lastRow)
    oppo = Linq.Enumerable.Repeat(-1, hash.Length).ToArray
    ReDim flds(lastRow, lCol)
    ReDim typs(lastRow, lCol)

    For c As Integer = 0 To cols.Length - 1
     Dim row As Integer = -1
     Dim arr(,) As Object = sheet.GetCols(cols(c), 1).GetValue(False)
     Dim mergedRows As New HashSet(Of Integer)

     If mer IsNot Nothing Then
      Dim int As Excel.Range = My.Globals.xl.Intersect(mer, sheet.GetCols(cols(c), 1))
      If int IsNot Nothing Then
       For Each area As Excel.Range In int.Areas
        For Each item As Excel.Range In area.Cells
         If NullOrBoolean(item.MergeCells) AndAlso
            item.MergeArea.Rows.Count > 1 Then

          For Each mr As Excel.Range In item.MergeArea.Rows
           ' Records each row of a vertical merge below its top row, relative to the range, so
           ' those empty cells take the value above.
           If mr.Row > item.MergeArea.Row Then mergedRows.Add(mr.Row - sheet.Row)
          Next mr
         End If
        Next item
       Next area
      End If
     End If

     For Each elem In arr
      Try
       row += 1
       ' Inside a merge, an empty cell copies the value and type of the row above, so merged
       ' groups key alike.
       If elem Is Nothing AndAlso
          row > 0 AndAlso
          mergedRows.Contains(row) Then
        flds(row, c) = flds(row - 1, c)
        typs(row, c) = typs(row - 1, c)
        Continue For

       ElseIf elem Is Nothing Then
        code = TypeCode.Empty
        val = String.Empty

       ElseIf TypeOf elem Is Double Then
        code = TypeCode.Double
        ' Absolute value, so numbers that differ only in sign compare equal.
        val = Math.Abs(CDbl(elem)).ToString

       ElseIf TypeOf elem Is String Then
        code = TypeCode.String
        val = CStr(elem)
        If val.Length > 64 Then val = val.Substring(0, 64)
        ' Text is cut to 64 characters, with whitespace compacted and case folded, so small
        ' formatting differences still match.
        val = val.CompactWhiteSpace(True).ToLowerInvariant

       ElseIf TypeOf elem Is Date Then
        ' patch to clean numeric-dates with miliseconds
        code = TypeCode.Double
        Dim d As Date = CDate(elem)
        ' Dates with no time part keep only the date, so a date cell compares equal whatever time
        ' formatting it carries.
        val = If(d.TimeOfDay = TimeSpan.Zero, d.ToShortDateString, d.ToString)

       ElseIf TypeOf elem Is Decimal Then
        code = TypeCode.Double
        val = Math.Abs(CDec(elem)).ToString

       ElseIf TypeOf elem Is Boolean Then
        code = TypeCode.Double
        ' CInt(True) is -1, so True becomes "1" and False becomes "0". Booleans, dates and
        ' decimals are all typed as Double.
        val = Math.Abs(CInt(elem)).ToString

       Else
        code = Type.GetTypeCode(elem.GetType)
        val = elem.ToString
       End If

      Catch ex As Exception
       ' When a conversion throws, the raw ToString text is stored instead.
       val = elem.ToString
      End Try

      flds(row, c) = val
      typs(row, c) = code
     Next elem
    Next c
   End Sub

#Region "SetKeys"

   ''' <summary>
   ''' Rewrites hash for rows pos to pos+len-1 using the first numFlds fields. Link calls it to
   ''' narrow keys for one gap and then restore them.
   ''' </summary>
   Public Sub SetKeys(ByVal pos As Integer,
                      ByVal len As Integer,
                      ByVal numFlds As Integer)
    For p As Integer = pos To pos + len - 1
     hash(p) = GetKeys(p, numFlds)
    Next p
   End Sub

   Private Function GetKeys(ByVal idx As Integer,
                            ByVal numFlds As Integer) As Int32
    sb.Length = 0
    For i As Integer = 0 To numFlds - 1
     sb.Append(flds(idx, i))
     sb.Append(vbTab)
    Next i

    ' Only tabs means every field was empty, so blank rows get the hash 0 that LinkNull and
    ' LinkMyers look for.
    If sb.Length = numFlds Then Return 0
    Return sb.ToString.GetHashCode
   End Function

#End Region

  End Class

#Region "getLines"

  ''' <summary>
  ''' Walks both sides together. For example, source oppo {0,-1,-1,3} and target oppo {0,-1,3} with
  ''' GapsOnly give one gap, Line(1,1,2,1). Without GapsOnly it yields the matched run, then a
  ''' source-only line and a target-only line, shifted by base.
  ''' </summary>
  Private Iterator Function GetLines(ByVal GapsOnly As Boolean,
                                     Optional ByVal base As Integer = 0) As IEnumerable(Of Line)
   Dim s As Integer = bounds.pos(0)
   Dim t As Integer = bounds.pos(1)
   Dim p As Integer = bounds.Nxt(SideID.src)
   Dim q As Integer = bounds.Nxt(SideID.tgt)
   Dim S0, T0 As Integer
   Dim r As Line

   Do While s < p AndAlso t < q
    ' advance to first gap == oppo index is -1
    S0 = s
    T0 = t
    ' Rows linked on both sides are assumed to be in the same order, so the two indexes advance in
    ' step.
    Do While s < p AndAlso t < q AndAlso
         src.oppo(s) >= 0 AndAlso
         tgt.oppo(t) >= 0

     s += 1
     t += 1
    Loop
    If S0 < s AndAlso T0 < t Then
     If Not GapsOnly Then
      ' on first >=0: yield previous gap
      r = New Line(S0 + base, T0 + base, s - S0, t - T0)
      Yield r
     End If
     S0 = s
     T0 = t
    End If

    ' advance until oppo index is >=0
    Do While s < p AndAlso src.oppo(s) < 0
     s += 1
    Loop
    ' A source-only line has zero target length, since t has not moved since T0.
    If Not GapsOnly AndAlso S0 < s Then
     r = New Line(S0 + base, T0 + base, s - S0, t - T0)
     Yield r
     S0 = s
    End If

    ' advance until oppo index is >=0
    Do While t < q AndAlso tgt.oppo(t) < 0
     t += 1
    Loop
    If Not GapsOnly AndAlso T0 < t Then
     r = New Line(S0 + base, T0 + base, s - S0, t - T0)
     Yield r
     T0 = t
    End If

    ' yield last gap
    If (GapsOnly AndAlso S0 < s) OrElse
       T0 < t Then
     ' In GapsOnly mode, one line spans the unlinked rows of both sides at once.
     r = New Line(S0, T0, s - S0, t - T0)
     Yield r
    End If
   Loop
  End Function

#End Region

 End Class

End Namespace
