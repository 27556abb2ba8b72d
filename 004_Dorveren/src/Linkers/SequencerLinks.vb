#Region " Imports "

Imports System, Microsoft.VisualBasic
Imports System.IO, System.Text
Imports System.Collections.Generic

Imports Microsoft.Office.Interop
Imports Microsoft.Win32

Imports System.Windows

Imports Dorveren.Differencing
Imports Dorveren.Linkers.DB

#End Region  ' Imports

Namespace Linkers

    ''' <summary>
    ''' Reduces a set of links between source and target lines to the longest subset that runs in
    ''' the same order on both sides. It can then list the gaps between the kept links as missing or
    ''' skipped lines inside the given bounds.
    ''' </summary>
    Friend Class SequencerLinks

        Private lst As WideLineList
        Private bnd As Line

#Region " Constructors "

        Sub New(ByVal links As IEnumerable(Of Link), ByVal bounds As Line)
            bnd = bounds
            lst = links.ToWideList
            ' Links that cross each other are dropped here, so Linked and Lines only ever see a
            ' sequence whose target positions follow source order.
            FindSequence()
        End Sub

        Sub New(ByVal src As Dictionary(Of Integer, Integer), ByVal tgt As Dictionary(Of Integer, Integer), ByVal bounds As Line)
            bnd = bounds
            ' Pairs up source and target entries that share a dictionary key; keys present on only
            ' one side produce no link.
            lst = (From s In src Join t In tgt On s.Key Equals t.Key Select New Link(s.Value, t.Value)).ToWideList
            FindSequence()
        End Sub

#End Region  ' Constructors

        Public ReadOnly Property Diffs As IEnumerable(Of WideLine)
            Get
                ' Gaps only, without splitting, so a gap open on both sides comes out as a single
                ' miss line.
                Return From itr In Lines() Where itr.Type <> LineType.link
            End Get
        End Property

        ''' <summary>
        ''' The linked lines that were kept, in order.
        ''' </summary>
        Public ReadOnly Property Links As IEnumerable(Of WideLine)
            Get
                Return lst
            End Get
        End Property

        Public ReadOnly Property Linked As WideLineList
            Get
                Return lst
            End Get
        End Property

        Private Sub FindSequence()
            ' Zero or one link, or links already in order, are kept as they are.
            If lst.Count > 1 AndAlso Not lst.IsSequential Then
                ' Sentinel lines at the bounds give every chain a common start and end; they are
                ' removed again at the end of this method.
                lst.Insert(0, New WideLine(bnd.Prv.src, bnd.Prv.tgt, 1, 1, LineType.bounds, 0))
                lst.Add(New WideLine(bnd.Nxt.src, bnd.Nxt.tgt, 1, 1, LineType.bounds, 0))
                ' prv/nxt of -1 mean "not chained". cumlen/cumhit hold the best length and hit
                ' total that reach this item from its predecessors.
                Dim itm = lst.Select(Function(f, idx) New With {.prv = -1, .idx = idx, .nxt = -1, .len = f(SideID.src), .hit = f.Hits, .cumlen = 0, .cumhit = 0}).ToArray
                Dim start As Integer = -1, Len As Integer
                Dim clen As Integer
                Dim maxLen As Integer = -1, maxHit As Integer = -1
                Dim cnl As Integer = 1

                Dim cns As HashSet(Of Connector) = GetConnectors(lst)

                ' Longest path over the connectors: length wins, and hits break ties between paths
                ' of equal length.
                For Each c As Connector In cns
                    Len = itm(c.prv).cumlen + itm(c.prv).len
                    clen = itm(c.prv).cumhit + itm(c.prv).hit
                    With itm(c.nxt)
                        If Len > .cumlen OrElse (Len = .cumlen AndAlso clen > .cumhit) Then
                            .cumlen = Len
                            .cumhit = clen
                            .prv = c.prv
                            If Len > maxLen OrElse (Len = maxLen AndAlso clen > maxHit) Then
                                start = c.nxt
                                maxLen = Len : maxHit = clen
                            End If
                        End If
                    End With
                Next c

                ' Any value other than -1 marks the item as kept; 0 only ends the walk.
                itm(start).nxt = 0
                ' Walks back from the best end item along prv and marks every item on the chain;
                ' cnl counts them.
                While start > 0 AndAlso itm(start).prv > -1
                    itm(itm(start).prv).nxt = start
                    start = itm(start).prv : cnl += 1
                End While

                If cnl < itm.Length Then
                    ' Removes from the highest index down so the indices of items not yet removed
                    ' stay valid.
                    For Each itr In (From f In itm Where f.nxt = -1 Order By f.idx Descending)
                        lst.RemoveAt(itr.idx)
                    Next
                End If

                ' Drops the two sentinels added above: the last one first, then the first.
                lst.RemoveAt(lst.Count - 1)
                lst.RemoveAt(0)
            End If
        End Sub

        ''' <summary>
        ''' Edge between two list indices, stored with prv &lt;= nxt so that (a,b) and (b,a) are the
        ''' same key.
        ''' </summary>
        Private Structure Connector
            Implements IEqualityComparer(Of Connector), IComparer(Of Connector), IEquatable(Of Connector), IComparable(Of Connector)
            Public ReadOnly prv As Integer
            Public ReadOnly nxt As Integer
            Sub New(ByVal prv As Integer, ByVal nxt As Integer)
                ' Swapping here lets the HashSet merge a connector found from either end into one
                ' entry.
                If nxt < prv Then
                    Me.prv = nxt
                    Me.nxt = prv
                Else
                    Me.prv = prv
                    Me.nxt = nxt
                End If
            End Sub
            Public Function Compare(x As Connector, y As Connector) As Integer Implements IComparer(Of Connector).Compare
                Dim comp As Integer = x.prv.CompareTo(y.prv)
                If comp = 0 Then comp = x.nxt.CompareTo(y.nxt)
                Return comp
            End Function
            Public Function CompareTo(other As Connector) As Integer Implements IComparable(Of Connector).CompareTo
                Return Compare(Me, other)
            End Function
            Public Overloads Function Equals(con As Connector) As Boolean Implements IEquatable(Of Connector).Equals
                Return prv = con.prv AndAlso nxt = con.nxt
            End Function
            Public Overloads Function Equals(x As Connector, y As Connector) As Boolean Implements IEqualityComparer(Of Connector).Equals
                Return x.Equals(y)
            End Function
            Public Overrides Function GetHashCode() As Integer
                ' Hash built from both indices, matching Equals, which compares both.
                Return GenericExtensions.MakeWord(nxt, prv).GetHashCode
            End Function
            Public Overloads Function GetHashCode(con As Connector) As Integer Implements IEqualityComparer(Of Connector).GetHashCode
                Return con.GetHashCode
            End Function
            Public Overrides Function ToString() As String
                Return String.Format("p{0} n{1}", prv, nxt)
            End Function
        End Structure

        ''' <summary>
        ''' Links each line to the nearest line before it with a lower target position and the
        ''' nearest line after it with a higher one.
        ''' </summary>
        Private Function GetConnectors(ByVal lines As WideLineList) As HashSet(Of Connector)
            Dim pos As Integer, nxt As Integer, start As Integer
            Dim cns As New HashSet(Of Connector)
            For i As Integer = 0 To lines.Count - 1
                start = lines(i).Pos(SideID.tgt)
                ' FindLastIndex searches backward starting at i; FindIndex searches forward
                ' starting at i.
                pos = lines.FindLastIndex(i, Function(f) f.Pos(SideID.tgt) < start)
                nxt = lines.FindIndex(i, Function(f) f.Pos(SideID.tgt) > start)
                If pos >= 0 Then cns.Add(New Connector(pos, i))
                If nxt >= 0 Then cns.Add(New Connector(i, nxt))
            Next
            Return cns
        End Function

        ''' <summary>
        ''' Yields the linked lines in order, with a filler line for each gap before, between and
        ''' after them within bnd. With Split, a gap open on both sides comes out as two skip lines:
        ''' first the source-only part, then the target-only part.
        ''' </summary>
        Public Iterator Function Lines(Optional ByVal Split As Boolean = False) As IEnumerable(Of WideLine)
            Dim srcid As Integer = bnd.Pos(SideID.src)
            Dim tgtid As Integer = bnd.Pos(SideID.tgt)
            Dim en As List(Of WideLine).Enumerator = lst.GetEnumerator

            While en.MoveNext
                If Split AndAlso en.Current.Pos(SideID.src) > srcid AndAlso
                    en.Current.Pos(SideID.tgt) > tgtid Then
                    Yield New WideLine(srcid, tgtid, en.Current.Pos(SideID.src) - srcid, 0, LineType.skip, 0)
                    Yield New WideLine(en.Current.Pos(SideID.src), tgtid, 0, en.Current.Pos(SideID.tgt) - tgtid, LineType.skip, 0)
                ElseIf Not (en.Current.Pos(SideID.src) <= srcid AndAlso en.Current.Pos(SideID.tgt) <= tgtid) Then
                    Yield New WideLine(srcid, tgtid, en.Current.Pos(SideID.src) - srcid, en.Current.Pos(SideID.tgt) - tgtid,
                                       If(en.Current.Pos(SideID.src) - srcid > 0 AndAlso
                                          en.Current.Pos(SideID.tgt) - tgtid > 0, LineType.miss, LineType.skip), 0)
                End If
                Yield en.Current
                ' The cursor moves to the end of the link just yielded, so each gap is measured
                ' from that point.
                srcid = en.Current.Nxt(SideID.src)
                tgtid = en.Current.Nxt(SideID.tgt)
            End While

            ' The trailing gap up to the upper bound follows the same rules as the gaps between
            ' links.
            If Split AndAlso srcid < bnd.Nxt(SideID.src) AndAlso tgtid < bnd.Nxt(SideID.tgt) Then
                Yield New WideLine(srcid, tgtid, bnd.Nxt(SideID.src) - srcid, 0, LineType.skip, 0)
                Yield New WideLine(bnd.Nxt(SideID.src), tgtid, 0, bnd.Nxt(SideID.tgt) - tgtid, LineType.skip, 0)
            ElseIf Not (srcid >= bnd.Nxt(SideID.src) AndAlso tgtid >= bnd.Nxt(SideID.tgt)) Then
                Yield New WideLine(srcid, tgtid, bnd.Nxt(SideID.src) - srcid, bnd.Nxt(SideID.tgt) - tgtid,
                                   If(bnd.Nxt(SideID.src) - srcid > 0 AndAlso
                                      bnd.Nxt(SideID.tgt) - tgtid > 0, LineType.miss, LineType.skip), 0)
            End If
        End Function

    End Class

End Namespace
