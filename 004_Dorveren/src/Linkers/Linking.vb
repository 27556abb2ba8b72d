' Compares two integer key sequences with a linear-space middle-snake diff and turns matched and
' unmatched runs into WideLine records. It also defines list types that filter, split and convert
' those records, an interval type for one side of a line, and a parser for spreadsheet A1
' references. SequencerMyers does all its work in its constructor. FindSequence recursively trims
' common ends and splits at middle points found by FindSnake, marking unmatched keys in per-side
' miss flags; FindSwaps then slides unmatched runs right over equal keys. The Lines iterator later
' reads only those flags to emit link and miss blocks, so the scratch vectors are released once
' construction ends.
Namespace Linkers
	
	''' <summary>
	''' Description of Sequencer.
	''' </summary>
	Friend Class SequencerMyers
		
		''' <summary>
		''' Each Data holds one side's keys and one miss flag per key; the flags are the only result
		''' kept after construction, and everything Lines yields is derived from them.
		''' </summary>
		Private sData, tData As Data
		''' <summary>
		''' Forward and reverse furthest-reaching source positions, indexed by diagonal (source
		''' index minus target index) plus an offset; sized sUP + tUP + 2 so every diagonal of the
		''' whole graph fits.
		''' </summary>
		Private fVector, rVector As Integer()
		''' <summary>
		''' Key counts of each side, kept because Lines needs them as iteration bounds after the
		''' vectors are released.
		''' </summary>
		Private sUP, tUP As Integer
		
		''' <summary>
		''' Unmatched blocks, re-enumerated lazily from the miss flags each time the property is
		''' read.
		''' </summary>
		Public ReadOnly Property Diffs As IEnumerable(Of WideLine)
			Get
				Return Lines.Where( Function(e) e.Type <> LineType.link)
			End Get
		End Property

		Public ReadOnly Property Links As IEnumerable(Of WideLine)
			Get
				Return Lines.Where( Function(e) e.Type = LineType.link)
			End Get
		End Property

		''' <summary>
		''' Only the dictionary keys take part; the values are ignored and the order is whatever
		''' Keys enumerates.
		''' </summary>
		Public Sub New(source As Dictionary(Of Integer, Integer), target As Dictionary(Of Integer, Integer))
			Me.New(source.Keys.ToArray(), target.Keys.ToArray())
		End Sub
		
		Public Sub New(source As IEnumerable(Of Integer), target As IEnumerable(Of Integer))
			Me.New(source.ToArray(), target.ToArray())
		End Sub
		
		Public Sub New(source As Integer(), target As Integer())
			sData = New Data(source)
			tData = New Data(target)
			
			'initialize vectors
			sUP = sData.keys.Length
			tUP = tData.keys.Length
			' An upper bound of sUP + tUP + 1 gives sUP + tUP + 2 slots; FindSnake centres its
			' diagonal offsets on half that bound, e.g. 3 and 2 keys give bound 6 and centre 3.
			fVector = New Integer(sUP + tUP +1) {}
			rVector = New Integer(sUP + tUP +1) {}
			
			'find the sequence
			FindSequence(0, 0, sUP, tUP)
			
			'find the change positions
			FindSwaps()
			
			'free space
			fVector = Nothing
			rVector = Nothing
			
		End Sub
		
		' Myers algorithm : find 1 line in the edit graph and the reverse path
		Private Sub FindSequence(sFm As Integer, tFm As Integer, sTo As Integer, tTo As Integer)
			
			' match starting sub-sequences (forward)
			While sFm < sTo AndAlso tFm < tTo AndAlso sData.keys(sFm) = tData.keys(tFm)
				' Stripping equal ends keeps FindSnake working on a range whose first and last
				' pairs differ; stripped keys keep their miss flag False.
				sFm += 1 : tFm += 1
			End While
			
			' match ending sub-sequences (reverse)
			While sFm < sTo AndAlso tFm < tTo AndAlso sData.keys(sTo - 1) = tData.keys(tTo - 1)
				sTo -= 1 : tTo -= 1
			End While
			
			'no change : get ouf of here
			If sFm = sTo Then
				While tFm < tTo
					tData.miss(tFm) = True
					tFm+=1
				End While
			'insertion : get ouf of here
			ElseIf tFm = tTo Then
				While sFm < sTo
					sData.miss(sFm) = True
					sFm+=1
				End While

			'sequence of differences : looks for the point where the path crosses
			Else
				Dim sMid, tMid As Integer
				FindSnake(sFm, tFm, sTo, tTo, sMid, tMid)
				' The first half ends at the middle point and the second starts there, so the two
				' calls cover the range without overlap.
				FindSequence(sFm, tFm, sMid, tMid)
				FindSequence(sMid, tMid, sTo, tTo)
			End If

		End Sub
		
		' Myers algorithm : find crossing point in the edit graph, forward & reverse paths
		Private Sub FindSnake(sFm As Integer, tFm As Integer, sTo As Integer, tTo As Integer, ByRef retS As Integer, ByRef retT As Integer)
			Dim sX, tX As Integer
			
			' sZ is the diagonal of the forward start corner and tZ that of the reverse start
			' corner; their difference is the length imbalance of the two ranges.
			Dim sZ As Integer = sFm - tFm
			Dim tZ As Integer = sTo - tTo
			
			' With an odd imbalance the paths first overlap while extending forward, with an even
			' one while extending backward, so only one overlap test is active per call. Example:
			' 3 source and 2 target keys from 0 give sZ 0, tZ 1, odd.
			Dim odd As Boolean = (tZ - sZ) Mod 2 <> 0
			Dim sVec As Integer = fVector.GetUpperBound(0) \ 2
			' tVec and rVec shift the offset so each start diagonal maps to the centre slot,
			' letting negative diagonals index the arrays.
			Dim tVec As Integer = sVec - sZ
			Dim rVec As Integer = sVec - tZ
			' Half the combined range length, rounded up, bounds the round at which the two paths
			' must meet; for 3 and 2 keys that is (5 + 1) \ 2 = 3.
			Dim maxD As Integer = (sTo - sFm + tTo - tFm + 1) \ 2
			
			' starting point
			fVector(sVec+1) = sFm
			' Seed the slots just beside the start diagonals so that at d = 0 the forward pass
			' reads sFm and the reverse pass reads sTo, starting each path at its own corner.
			rVector(sVec-1) = sTo
			
			' try enough to find a match
			For d As Integer = 0 To maxD
				
				' forward path, note the way FVector is updated for a delete and a insert
				' for the rev path, rVec is FVec in the forward path for a reversed graph
				' (for the top to bottom, left to right rule used in NW)
				For z As Integer = sZ - d To sZ + d Step 2
					
					' find the end and start of the (partial) snake
					' (down=insert, right=delete, up=delete, left=insert)
					If z = sZ - d Then
						' On the lowest diagonal of this round the only predecessor is diagonal z
						' + 1, reached by a target step that leaves the source position unchanged.
						sX = fVector(tVec + z + 1)
					Else
						' Otherwise take a source step from diagonal z - 1, unless diagonal z + 1
						' already reaches as far or further, in which case the target step from it
						' wins.
						sX = fVector(tVec + z - 1) + 1
						If z < sZ +d AndAlso fVector(tVec + z + 1) >= sX Then
							sX = fVector(tVec + z + 1)
						End If
					End If
					' The target position follows from the diagonal: tX = sX - z.
					tX = sX - z
					
					' delete, insert
					While sX < sTo AndAlso tX < tTo AndAlso sData.keys(sX) = tData.keys(tX)
						sX += 1 : tX += 1
					End While
					' Store the furthest point reached on this diagonal after following the run of
					' equal keys.
					fVector(tVec + z) = sX
					
					' oddity in Myers' original code : see Hunt and Mcilroy
					' oddity in Myers' linear space code ...
					If odd AndAlso (tZ - d < z AndAlso z < tZ + d) AndAlso fVector(tVec + z) >= rVector(rVec + z) Then
						' The overlapping forward end becomes the split point; its target
						' coordinate is recovered from the diagonal.
						retS = fVector(tVec + z)
						retT = fVector(tVec + z) - z
						
						Return
					End If

				Next
				
				' reverse path
				For z As Integer = tZ - d To tZ + d Step 2
					
					' find the end and start of the (partial) snake
					' (up=delete, left=insert, down=insert, right=delete)
					If z = tZ + d Then
						' On the highest reverse diagonal the only predecessor is z - 1; elsewhere
						' step back one source position from z + 1, unless z - 1 already reaches
						' further back.
						sX = rVector(rVec + z - 1)
					Else
						sX = rVector(rVec + z + 1) - 1
						If z > tZ - d AndAlso rVector(rVec + z - 1) < sX Then
							sX = rVector(rVec + z - 1)
						End If
					End If
					tX = sX - z
					
					' reverse insert, reverse delete
					While sX > sFm AndAlso tX > tFm AndAlso sData.keys(sX - 1) = tData.keys(tX-1)
					    sX -= 1 : tX -= 1
					End While
					' The reverse vector keeps the smallest source position reached on each
					' diagonal, so overlap means the forward value is at or beyond it.
					rVector(rVec + z) = sX
					
					' oddity in Myers' original code : see Hunt and Mcilroy
					' oddity in Myers' linear space code ...
					If (Not odd) AndAlso (sZ - d <= z AndAlso z <= sZ + d) AndAlso fVector(tVec + z) >= rVector(rVec + z) Then
						retS = fVector(tVec + z)
						retT = fVector(tVec + z) - z
						
						Return
					End If
				Next
				
			Next
			
			' Raised only when the loops finish without the two paths overlapping within maxD
			' rounds.
			Throw New ApplicationException("oops!")
		End Sub
		
		' computes the swap of 2 differences : "A B" can be matched "B A"
		Private Sub FindSwaps()
			' Each side is processed independently with the same scan, first the source flags and
			' then the target flags.
			For Each data As Data In New Data() { sData, tData }
				Dim i, x As Integer
				
				i = 0
				While i < data.keys.Length
				
					While i < data.keys.Length AndAlso Not ( data.miss(i) )
						i+=1
					End While
					
					' i is the first unmatched key and x the first matched key after that run.
					x = i
					While x < data.keys.Length AndAlso data.miss(x)
						x+=1
					End While
					
					' When the key right after the run equals the run's first key, the unmatched
					' run shifts one place right and i stays put so the shift can repeat. Example:
					' keys 5,7,5,9 with flags T,T,F,F become F,T,T,F, then 7 differs from 9 and
					' the scan moves on.
					If x < data.keys.Length AndAlso data.keys(i) = data.keys(x)
						data.miss(i) = False
						data.miss(x) = True
					Else
						' No shift is possible, so resume scanning after the run.
						i = x
					End If
					
				End While
				
			Next
			
		End Sub
		
		
		<DebuggerDisplay("Length={keys.Length}")>
		Private Class Data
			Public keys As Integer()
			Public miss As Boolean()
			
			Public Sub New(keys As Integer())
				Me.keys = keys
				' One flag per key, all False until FindSequence marks the unmatched ones.
				Me.miss = New Boolean(keys.Length-1) {}
			End Sub
		End Class

		Public Overrides Function ToString() As String
			' Blocks are wrapped in line feeds, one per line, with Split left False.
			Return vbLf + String.Join(vbLf, Lines.Select( Function(e) e.ToString() )) + vbLf
		End Function
		
		''' <summary>
		''' Walks both flag arrays together and yields alternating blocks: a link for each run of
		''' keys matched on both sides, then a miss for the unmatched keys that follow. With Split,
		''' the unmatched source run and target run come out as separate blocks; otherwise they form
		''' one block spanning both sides.
		''' </summary>
		Private Iterator Function Lines(Optional ByVal Split As Boolean = False) As IEnumerable(Of WideLine)
			
			Dim iX, iY As Integer '' Iterator current pos
			' oX and oY mark where the next block starts, while iX and iY run ahead to where it
			' ends.
			Dim oX, oY As Integer '' Edit graph current pos
            
            While (iX<sUP OrElse iY<tUP)	'' Boucle arretée lorsque Toutes les entrées ont été lues
					
                ' Matched keys pair in order, so both sides advance in lockstep and a link always
                ' has equal lengths on both sides.
                While iX < sUP AndAlso iY < tUP AndAlso	Not sData.miss(iX) AndAlso Not tData.miss(iY)
                    iX+=1 : iY+=1
				End While
                
                If oX < iX AndAlso oY < iY
                    ' The hit count of a link is its length.
                    Yield New WideLine(oX, oY, iX - oX, iY - oY, LineType.link, iX - oX)
                    oX = iX : oY = iY '' Update current offset
                End If
				
				' Source-only keys are consumed before target-only keys, so a block never
				' interleaves them.
				While iX < sUP AndAlso sData.miss(iX)
                    iX+=1
				End While

				' The split source block has target length zero because oY has not moved past iY
				' yet.
				If Split AndAlso oX < iX '' Petit sommet, créé du miss depuis iterX jusqu'à ce que le prochain sommet provienne du target
                    Yield New WideLine(oX, oY, iX - oX, iY - oY, LineType.miss, 0)
					oX = iX '' Update current offset
				End If
				
				''## Update iterY jusqu'à en provenance de target ##''
				While iY < tUP AndAlso tData.miss(iY)
                    iY+=1
				End While
								
				' The split target block has source length zero because oX was just moved to iX;
				' Continue restarts the matching scan.
				If Split AndAlso oY < iY '' Petit sommet, créé du miss depuis iterY jusqu'à ce que le prochain sommet provienne de si
                    Yield New WideLine(oX, oY, iX - oX, iY - oY, LineType.miss, 0)
					oY = iY
					Continue While
				End If
				
				
                ' Skip when nothing remains to emit: with Split both runs have already gone out,
                ' and without it both sides are still at the block start.
                If  (Split OrElse oX >= iX) AndAlso  oY >= iY
                    Continue While
                End If
                
				' Example: source keys 2..3 and target key 2 unmatched give one miss at (2,2) with
				' lengths 2 and 1.
				Yield New WideLine(oX, oY, iX - oX, iY - oY, LineType.miss, 0) '' Sommet complet, créé du miss depuis iterX,iterY jusqu'à ce que le prochain sommet provienne de si ET target
                oX = iX: oY = iY
                
			End While
			
		End Function
		
	End Class
    
	<DebuggerDisplay("Count:{Count}")>
	Friend Class BaseLineList
		Inherits List(Of BaseLine)

		Public Sub New()
		End Sub
		Public Sub New(Collection As IEnumerable(Of BaseLine))
			MyBase.New(Collection)
		End Sub
		
		''' <summary>
		''' Splits every linked line whose source-side value exceeds chunksize into consecutive
		''' pieces, offsetting both sides by the same amount and replacing the original in place.
		''' Example: source length 10 and chunksize 4 give pieces at offsets 0, 4 and 8 with source
		''' lengths 4, 4 and 2.
		''' </summary>
		Public Sub Chunk(chunksize As Integer)
			
			' The filter result is copied to an array first because the loop body edits the list
			' being filtered.
			For Each line As BaseLine In ( From item In Linked Where item(SideID.src) > chunksize ).ToArray()
				Dim lst As New List(Of BaseLine)
				
                With line
                    Dim i As Integer = .Len(SideID.src) - 1
                    For c As Integer = 0 To i Step chunksize
                        lst.Add(New BaseLine(.Pos(SideID.src) + c, .Pos(SideID.tgt)+c, Math.Min(chunksize, .Len(SideID.src) - c), Math.Min(chunksize, .Len(SideID.tgt) - c)))
                    Next
				End With
                
                ' The pieces take the original's position, so the list keeps its order.
                Dim idx As Integer = IndexOf(line)
                RemoveAt(idx)
                InsertRange(idx, lst)
                lst.Clear()
			Next
		End Sub

        Public ReadOnly Property Linked As IEnumerable(Of BaseLine)
            Get
                ' A line counts as linked when its indexer gives the same value for both sides.
                Return Me.Where( Function(e) e(SideID.src)=e(SideID.tgt) )
            End Get
        End Property
     
        Public ReadOnly Property Missed As IEnumerable(Of BaseLine)
            Get
                Return Me.Where( Function(e) e(SideID.src)<>e(SideID.tgt) )
            End Get
        End Property

	End Class


    ''' <summary>
    ''' The debugger shows the items flat, plus linked and unlinked subsets, through DebugView.
    ''' </summary>
    <DebuggerDisplay("Count:{Count}")>
    <DebuggerTypeProxy(GetType(DebugView))>	
    Friend Class WideLineList
        Inherits List(Of WideLine)
        
        Friend Class DebugView
            <DebuggerBrowsable(DebuggerBrowsableState.Never)>
            Private lst As WideLineList
            Public Sub New(ByVal lst As WideLineList)
                Me.lst = lst
            End Sub
            < DebuggerBrowsable(DebuggerBrowsableState.RootHidden)>
            Public ReadOnly Property Lines As WideLine()
                Get
                    Return Me.lst.ToArray()
                End Get
            End Property

            Public ReadOnly Property Linked As WideLine()
                Get
                    Return lst.Linked.ToArray()
                End Get
            End Property

            Public ReadOnly Property NotLinked As WideLine()
                Get
                    Return lst.NotLinked.ToArray()
                End Get
            End Property
            
        End Class
        
        Public Sub New()
		End Sub
        Public Sub New(Collection As IEnumerable(Of WideLine))
            MyBase.New(Collection)
        End Sub

        Public Overloads Sub Add(sPos As Integer, tPos As Integer , sLen As Integer , tLen As Integer, type As LineType, hits As Integer)
            MyBase.Add( New WideLine(sPos, tPos, sLen, tLen, type, hits) )
		End Sub

        Public Function ToBase() As BaseLineList
            ' Each WideLine is converted through the BaseLine constructor that takes one.
            Return New BaseLineList( From e In Me Select New BaseLine(e) )
        End Function
        
        Public ReadOnly Property Linked As IEnumerable(Of WideLine)
            Get
                Return Me.Where( Function(e) e.Type = LineType.link )
            End Get
        End Property
        
        Public ReadOnly Property NotLinked As IEnumerable(Of WideLine)
            Get
                Return Me.Where( Function(e) e.Type <> LineType.link )
            End Get
        End Property
        
        Public ReadOnly Property Missed As IEnumerable(Of WideLine)
            Get
                Return Me.Where( Function(e) e.Type = LineType.miss )
            End Get
        End Property
        
        Public ReadOnly Property NotMissed As IEnumerable(Of WideLine)
            Get
                Return Me.Where( Function(e) e.Type <> LineType.miss )
            End Get
        End Property
        
    End Class
	
	''' <summary>
	''' One side of a line, given as a start position and length. Equality and sort order use both
	''' fields, while the relational operators compare interval starts and ends.
	''' </summary>
	Friend Class LineSide
        Implements IComparable(Of LineSide)
        Implements IEquatable(Of LineSide)
        Implements IComparer(Of LineSide)
        Implements IEqualityComparer(Of LineSide)

''' PROPS ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
		Friend Property pos As Integer
		Friend Property len As Integer
		
		Public ReadOnly Property [end] As Integer
			Get
				' End, previous and next positions are derived by Functions helpers from pos and
				' len.
				Return Functions.GetEnd(pos, len)
			End Get
		End Property
		
		Public ReadOnly Property prv As Integer
			Get
				Return Functions.GetPrv(pos)
			End Get
		End Property

		Public ReadOnly Property nxt As Integer
			Get
				Return Functions.GetNxt(pos, len)
			End Get
		End Property
		
''' CONSTRUCTOR '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
		Public Sub New( pos As Integer, Optional len As Integer = 1 )
			Me.pos  = pos
			Me.len  = len
		End Sub

''' METHODS ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
		Public Function CompareTo(other As LineSide) As Integer Implements IComparable(Of LineSide).CompareTo
            ' Orders by start position, then by length for equal starts.
            Dim result = Me.pos.CompareTo(other.pos)
            If (result = 0)
                return Me.len.CompareTo(other.len)
            End If
            return result			
		End Function

		Public Function Compare(x As LineSide, y As LineSide) As Integer Implements IComparer(Of LineSide).Compare
            ' The comparer form delegates to x, so x must not be Nothing.
            Return x.CompareTo(y) 
		End Function

		Public Overloads Function Equals(other As LineSide) As Boolean Implements IEquatable(Of LineSide).Equals
            Return If(Me.pos.Equals(other.pos), Me.len.Equals(other.len), False)
		End Function

		Public Overloads Function Equals(x As LineSide, y As LineSide) As Boolean Implements IEqualityComparer(Of LineSide).Equals
            Return x.Equals(y)
		End Function

		Public Overloads Function GetHashCode(obj As LineSide) As Integer Implements IEqualityComparer(Of LineSide).GetHashCode
			Return obj.GetHashCode()
		End Function

		Public Overrides Function GetHashCode() As Integer
			' The hash combines pos and len through MakeWord, matching Equals, which compares
			' both.
			Return GenericExtensions.MakeWord(Me.pos,Me.len).GetHashCode()
		End Function

		Public Overrides Function ToString() As String
			Return String.Format("{0}:{1}", pos, len)
		End Function
        
        Public Shared Operator =(x As LineSide, y As LineSide) As Boolean
            return x.pos = y.pos AndAlso x.len = y.len
        End Operator

        Public Shared Operator <>(x As LineSide, y As LineSide) As Boolean
            return x.pos <> y.pos OrElse Not x.len = y.len
        End Operator
        
        Public Shared Operator >(x As LineSide, y As LineSide) As Boolean
            ' Interval order: x > y means x starts after y's end and x < y means x ends before y
            ' starts; the >= and <= forms also allow touching at that boundary.
            Return x.pos > y.end
        End Operator
        
        Public Shared Operator <(x As LineSide, y As LineSide) As Boolean
            Return x.end < y.pos
        End Operator
        
        Public Shared Operator >=(x As LineSide, y As LineSide) As Boolean
            Return x.pos >= y.end
        End Operator
        
        Public Shared Operator <=(x As LineSide, y As LineSide) As Boolean
            Return x.end <= y.pos
        End Operator
        
        ''' <summary>
        ''' Returns the gap between y and a later x, beginning at y.nxt and running up to x.pos;
        ''' equal sides, or an x that is not after y, throw.
        ''' </summary>
        Public Shared Operator -(x As LineSide, y As LineSide) As LineSide
            If (x > y) Then
				Return New LineSide(y.nxt, x.pos - y.nxt)
            ElseIf (x = y) Then
                Throw New ArgumentException("x equals y: no gap")
            End If
            Throw New ArgumentException("x must be greater than y")            
        End Operator
			
    End Class
	
    ''' <summary>
    ''' The debugger shows the links as a flat array.
    ''' </summary>
    <DebuggerDisplay("Count:{Count}")>
    <DebuggerTypeProxy(GetType(DebugView))>	
	Friend Class LinkList
		Inherits List(Of Link)
		
		Friend Class DebugView
			<DebuggerBrowsable(DebuggerBrowsableState.Never)>
			Private lst As LinkList
			Public Sub New(ByVal lst As LinkList)
				Me.lst = lst
			End Sub
            < DebuggerBrowsable(DebuggerBrowsableState.RootHidden)>
			Public ReadOnly Property Links As Link()
				Get
					Return Me.lst.ToArray()
				End Get
			End Property
		End Class
		
		Public Sub New()	
		End Sub
		
		Public Sub New(capacity As Integer)
			MyBase.New(capacity)
		End Sub
		
		Public Sub New( Collection As IEnumerable(Of Link))
			MyBase.New()
			AddRange(Collection)
		End Sub
		
        Public Overloads Sub Add(ByVal src As Integer, ByVal tgt As Integer)
            ' Shorthand that wraps a source and target index in a new Link.
            MyBase.Add(New Link(src, tgt))
        End Sub
        
	End Class
	
	
	Friend Class SrcMapItem
		Inherits MapItem
		''' <summary>
		''' Fixes the side to source for the shared MapItem logic; TgtMapItem below is the target
		''' counterpart.
		''' </summary>
		Friend Overrides ReadOnly Property Sid As SideID
			Get
				Return SideID.src
			End Get
		End Property
		
'''' CONSTRUCTOR ''''''''''
		Friend Sub New(lst As MapList, row As BaseLine, col As BaseLine)
			MyBase.New(lst, row, col)
		End Sub
	End Class
	
	Friend Class TgtMapItem
		Inherits MapItem
		Friend Overrides ReadOnly Property Sid As SideID
			Get
				Return SideID.tgt
			End Get
		End Property

'''' CONSTRUCTOR ''''''''''
		Friend Sub New(lst As MapList, row As BaseLine, col As BaseLine)
			MyBase.New(lst, row, col)
		End Sub
	End Class	
	
	
#Region "REF POSITION"
	''' <summary>
	''' A very large factor from Excel limitation to cells number (see http://office.microsoft.com/fr-fr/excel-2007-help/excel-specifications-and-limits-HP010073849.aspx?CTT=1)
	''' 16,384 columns by 1,048,576 rows
	''' </summary>
	Friend Class RefPos
		
        ''' <summary>
        ''' Slots hold start column, start row, end column and end row; Abs flags the same four
        ''' slots as $-absolute, and a zero position means that part is absent.
        ''' </summary>
        Friend ReadOnly Pos As Integer() = New Integer(3) {}
        Friend ReadOnly Abs As Boolean() = New Boolean(3) {}
        ''' <summary>
        ''' Holds any sheet prefix through the last '!' and, after a failed parse, the text that
        ''' could not be read.
        ''' </summary>
        Friend ReadOnly Ext As String = String.Empty
			
		
		Public Sub New(ref As String)
			' Empty or Nothing input leaves every part zero and Ext empty.
			If ref Is Nothing OrElse ref.Length = 0 Then
				Return
			End If

            ''## Ext
            Dim ptIdx As Integer = ref.LastIndexOf("!")
            If ptIdx<>-1
                ' A reference ending in '!' keeps the whole text as Ext and has no positions.
                If ptIdx = ref.Length-1
                    Ext = ref
                    Return
                End If
                Ext = ref.Substring(0, ptIdx+1)
                ref = ref.Substring(ptIdx+1)
            End If

			' Letters gather a column name and digits gather a row; '$', ':' or the switch from
			' letters to digits flushes the pending part into slot stp or stp + 1, where stp is 0
			' for the first corner and 2 after ':'.
			Dim buff As String = String.Empty, stp As Integer, isAbs, isC, isR As Boolean
			Try
				For Each c As Char In ref
					If c = "$"
                        If isC Then
                            If isAbs Then Abs(0+stp) = True
                            Me.Pos(0+stp) = ExcelFunctions.ColumnNumber(buff)
                            isC = False : buff = "" 
                        ElseIf isR Then
                            If isAbs Then Abs(1+stp) = True
                            Me.Pos(1+stp) = Integer.Parse(buff)
                            isR = False : buff = "" 
                        End If
                        ' A '$' makes the next part absolute.
                        isAbs = True
                    ElseIf c = ":"
                        ' Only one ':' is allowed.
                        If stp>0 Then Throw New Exception("::")
						If isC Then
							If isAbs Then Abs(0+stp) = True
							Me.Pos(0+stp) = ExcelFunctions.ColumnNumber(buff)
                            isC = False : buff = "" 
                        ElseIf isR Then
							If isAbs Then Abs(1+stp) = True
							Me.Pos(1+stp) = Integer.Parse(buff)
                            isR = False : buff = "" 
						End If
                        isAbs = False : stp=2
					ElseIf (c >= Chr(65) And c <= Chr(90) OrElse c >= Chr(97) And c <= Chr(122))
                        ' Letters after digits are rejected, so a row can never come before its
                        ' column.
                        If isR Then Throw New Exception("9a")
                        If Not isC Then isC = True
						buff += CStr(c)
					ElseIf (c >= Chr(48) And c <= Chr(57))
                        If isC Then
							If isAbs Then Abs(0+stp) = True
                            ' The first digit ends the column part; isAbs is cleared, so the row
                            ' is relative unless it has its own '$'.
                            Me.Pos(0+stp) = ExcelFunctions.ColumnNumber(buff)
                            isC = False : isAbs = False : buff = "" 
                        End If
                        If Not isR Then isR = True
                        buff += CStr(c)
                    Else
                        Throw New Exception("?"&c)
                    End If
                Next
                ' Flush whatever part is still pending at the end of the text.
                If isC
                    If isAbs Then Abs(0+stp) = True
                    Me.Pos(0+stp) = ExcelFunctions.ColumnNumber(buff)
                ElseIf isR
                    If isAbs Then Abs(1+stp) = True
                    Me.Pos(1+stp) = Integer.Parse(buff)
				End If
                ' A single cell is stored as a range from itself to itself. Example: B3 copies its
                ' column and row into slots 2 and 3, while $B$3:C7 sets Abs for slots 0 and 1 and
                ' rows 3 and 7.
                If stp=0
                    Me.Pos(2) = Me.Pos(0)
                    Me.Pos(3) = Me.Pos(1)
                End If
            Catch e As Exception
                ' Any parse error resets every part to zero and appends the unread text to Ext, so
                ' ToString returns the original text.
                Me.Pos = New Integer(3) {}
                Me.Abs = New Boolean(3) {}
                Me.Ext += ref
			End Try
		End Sub
		
		Private Sub New(rp As RefPos)            
			' The arrays are cloned so the copy can be changed without touching the original.
			Me.Pos = CType(rp.Pos.Clone(), Integer())
            Me.Abs = CType(rp.Abs.Clone(), Boolean())
			Ext = CStr(rp.Ext.Clone())
		End Sub	
		
		Public Function Clone() As RefPos
			Return New RefPos(Me)
		End Function
		
		''' <summary>
		''' A negative part makes the reference invalid; zero is allowed and means absent.
		''' </summary>
		Public Function IsValid() As Boolean
			For i As Integer = 0 to 3
				If Me.Pos(i) < 0
					Return False
				End If
			Next
			Return True
		End Function
		
		Public Overrides Function ToString() As String
			Dim sb As System.Text.StringBuilder
			
			' With no start column and no start row there is no cell part, so only Ext is
			' returned; this covers empty input and failed parses.
			If Me.Pos(0)= 0 AndAlso Me.Pos(1)=0
				Return Ext	
			ElseIf Not Me.IsValid()
				Return "#REF!"				
			Else
				sb = New Text.StringBuilder(32)
				For i As Integer = 0 To 1
					' Absent parts stored as zero are skipped together with their '$'; even slots
					' are columns rendered as letters and odd slots are rows.
					If Abs(i) AndAlso Pos(i)>0 Then sb.Append("$"c)
					If Pos(i)>0 Then sb.Append(If(i Mod 2 = 0, ExcelFunctions.ColumnLetter(Me.Pos(i)), CObj(Me.Pos(i))))
				Next
				' The end corner is written when it differs from the start or has an absent part,
				' so column-only or row-only ranges such as 3:5 keep their colon.
				If Me.Pos(2)=0 OrElse Me.Pos(3)=0 OrElse Me.Pos(2)<>Me.Pos(0) OrElse Me.Pos(3)<>Me.Pos(1)
					sb.Append(":")
					For i As Integer = 2 To 3
						If Abs(i) AndAlso Pos(i)>0 Then sb.Append("$"c)
						If Pos(i)>0 Then sb.Append(If(i Mod 2 = 0, ExcelFunctions.ColumnLetter(Me.Pos(i)), CObj(Me.Pos(i))))
					Next
				End If
				Return sb.ToString
			End If
			
		End Function
		
		
		Public Function Equals(obj As RefPos) As Boolean
			' Equal when all four parts, all four absolute flags and the prefix match.
			Return (Me.Pos.SequenceEqual(obj.Pos) AndAlso Me.Abs.SequenceEqual(obj.Abs) AndAlso Me.Ext.Equals(obj.Ext))
		End Function
		
	End Class
#End Region
	
End Namespace
