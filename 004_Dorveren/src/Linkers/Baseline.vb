' Models aligned ranges between a source and a target sequence. BaseLine keeps a position and a
' length per side in two-element arrays, with index 0 for the source and 1 for the target, and
' derives end, previous and next positions through the Functions module. WideLine adds a line type
' and a hit count and can expand itself into per-element Links. Link is one source/target pair
' with a hit count. The Extensions module merges runs of diagonally adjacent Links into lines,
' checks line sequences for order, bounds and repeated types, and indexes integer sequences.
Option Explicit On 
Option Strict On 
Option Infer On 

Namespace Linkers
	Class BaseLine
		Implements IComparable(Of BaseLine), IEquatable(Of BaseLine), IComparer(Of BaseLine), IEqualityComparer(Of BaseLine)
		Protected _pos(1) As Integer
		Protected _len(1) As Integer
		''' <summary>
		''' The new line shares base's position and length arrays rather than copying them, so
		''' setting Pos or Len on either line changes both; ToBase goes through this constructor.
		''' </summary>
		Public Sub New(ByVal [base] As BaseLine)
			_pos = [base]._pos
			_len = [base]._len
		End Sub
		Public Sub New(ByVal srcPos As Integer, ByVal tgtPos As Integer, ByVal srcLen As Integer, ByVal tgtLen As Integer)
			_pos(0) = srcPos
			_pos(1) = tgtPos
			_len(0) = srcLen
			_len(1) = tgtLen
		End Sub
		''' <summary>
		''' This is the default property, so line(side) reads or writes that side's length; the
		''' extension methods grow lines through it.
		''' </summary>
		Default Public Property Len(ByVal id As SideID) As Integer
			Get
				Return _len(CInt(id))
			End Get
			Set(ByVal value As Integer)
				_len(CInt(id)) = value
			End Set
		End Property
		Public Property Pos(ByVal id As SideID) As Integer
			Get
				Return _pos(CInt(id))
			End Get
			Set(ByVal value As Integer)
				_pos(CInt(id)) = value
			End Set
		End Property
		''' <summary>
		''' Gives the inclusive last index through GetEnd: position 5 with length 3 ends at 7, and
		''' an empty side ends at its own position.
		''' </summary>
		Public ReadOnly Property [End](ByVal id As SideID) As Integer
			Get
				Return Functions.GetEnd(_pos(CInt(id)), _len(CInt(id)))
			End Get
		End Property
		Public ReadOnly Property Prv(ByVal id As SideID) As Integer
			Get
				Return Functions.GetPrv(_pos(CInt(id)))
			End Get
		End Property
		Public ReadOnly Property Nxt(ByVal id As SideID) As Integer
			Get
				Return Functions.GetNxt(_pos(CInt(id)), _len(CInt(id)))
			End Get
		End Property
		Public ReadOnly Property IsLinked() As Boolean
			Get
				Return (_len(0) > 0) AndAlso (_len(1) > 0)
			End Get
		End Property
		''' <summary>
		''' Each call builds a new LineSide from the current values, so it does not follow later
		''' changes to this line.
		''' </summary>
		Public ReadOnly Property Src() As LineSide
			Get
				Return New LineSide(_pos(0), _len(0))
			End Get
		End Property
		Public ReadOnly Property Tgt() As LineSide
			Get
				Return New LineSide(_pos(1), _len(1))
			End Get
		End Property
		''' <summary>
		''' The parameterless Pos, End, Prv and Nxt overloads return both sides as one Link whose
		''' hits stay 0.
		''' </summary>
		Public ReadOnly Property Pos() As Link
			Get
				Return New Link(_pos(0), _pos(1))
			End Get
		End Property
		Public ReadOnly Property [End]() As Link
			Get
				Return New Link(Functions.GetEnd(_pos(0), _len(0)), Functions.GetEnd(_pos(1), _len(1)))
			End Get
		End Property
		Public ReadOnly Property Prv() As Link
			Get
				Return New Link(Functions.GetPrv(_pos(0)), Functions.GetPrv(_pos(1)))
			End Get
		End Property
		Public ReadOnly Property Nxt() As Link
			Get
				Return New Link(Functions.GetNxt(_pos(0), _len(0)), Functions.GetNxt(_pos(1), _len(1)))
			End Get
		End Property
		''' <summary>
		''' The columns are the source position, ":end" when the source spans more than one element,
		''' the same pair for the target, and then both lengths; a side of length 0 prints blanks in
		''' its position and length columns.
		''' </summary>
		Public Overrides Function ToString() As String
			Const res As String = ""
			Return System.String.Format("{0,3}{1,-4}  {2,3}{3,-4}  {4,3} {5,3}", _
			 If(_len(0) > 0, CObj(_pos(0)), CObj(res)), _
			  If(_len(0) > 1, ":"c & [End](SideID.src), CObj(res)), _
			   If(_len(1) > 0, CObj(_pos(1)), CObj(res)), _
			    If(_len(1) > 1, ":"c & [End](SideID.tgt), CObj(res)), _
			     If(_len(0) > 0, CObj(_len(0)), CObj(res)), _
			      If(_len(1) > 0, CObj(_len(1)), CObj(res)))
		End Function

		''' <summary>
		''' Orders by source position, then target position; returns 0 exactly when Equals is True.
		''' On equal positions with unequal lengths an empty source sorts after; then the source and
		''' target lengths decide.
		''' </summary>
		Public Function CompareTo(ByVal other As BaseLine) As Integer Implements IComparable(Of BaseLine).CompareTo
			Dim cnd As Boolean = True
			If cnd = (_pos(0) <> other._pos(0)) Then
				Return _pos(0).CompareTo(other._pos(0))
			ElseIf cnd = (_pos(1) <> other._pos(1)) Then
				Return _pos(1).CompareTo(other._pos(1))
			ElseIf cnd = ((_len(0) = other._len(0)) AndAlso (_len(1) = other._len(1))) Then
				Return 0
			Else
				Dim n As Integer = (_len(0) = 0).CompareTo(other._len(0) = 0)
				If n = 0 Then n = _len(0).CompareTo(other._len(0))
				If n = 0 Then n = _len(1).CompareTo(other._len(1))
				Return n
			End If
		End Function

		Public Function Compare(ByVal x As BaseLine, ByVal y As BaseLine) As Integer Implements IComparer(Of BaseLine).Compare
			Return x.CompareTo(y)
		End Function

		Public Overloads Function Equals(ByVal other As BaseLine) As Boolean Implements IEquatable(Of BaseLine).Equals
			Return _pos(0).Equals(other._pos(0)) AndAlso _pos(1).Equals(other._pos(1)) _
			AndAlso _len(0).Equals(other._len(0)) AndAlso _len(1).Equals(other._len(1))
		End Function

		Public Overloads Function Equals(ByVal x As BaseLine, ByVal y As BaseLine) As Boolean Implements IEqualityComparer(Of BaseLine).Equals
			Return x.Equals(y)
		End Function

		''' <summary>
		''' Built only from the four values that Equals compares, so equal lines hash alike; each
		''' side's position and length go through MakeWord, then the two results go through MakeWord
		''' again.
		''' </summary>
		Public Overrides Function GetHashCode() As Integer
			Return GenericExtensions.MakeWord(GenericExtensions.MakeWord(_pos(0), _len(0)).GetHashCode, GenericExtensions.MakeWord(_pos(1), _len(1)).GetHashCode).GetHashCode
		End Function

		Public Overloads Function GetHashCode(ByVal obj As BaseLine) As Integer Implements IEqualityComparer(Of BaseLine).GetHashCode
			Return obj.GetHashCode
		End Function
	End Class
	Class WideLine
		Inherits BaseLine
		Dim _Type As LineType
		Public Property Type() As LineType
			Get
				Return _Type
			End Get
			Set(ByVal value As LineType)
				_Type = value
			End Set
		End Property
		Dim _Hits As Integer
		Public Property Hits() As Integer
			Get
				Return _Hits
			End Get
			Set(ByVal value As Integer)
				_Hits = value
			End Set
		End Property
		Public Sub New(ByVal base As BaseLine, ByVal Type As LineType, ByVal Hits As Integer)
			MyBase.New(base)
			_Type = Type
			_Hits = Hits
		End Sub
		Public Sub New(ByVal srcPos As Integer, ByVal tgtPos As Integer, ByVal srcLen As Integer, ByVal tgtLen As Integer, ByVal Type As LineType, ByVal Hits As Integer)
			MyBase.New(srcPos, tgtPos, srcLen, tgtLen)
			_Type = Type
			_Hits = Hits
		End Sub
		''' <summary>
		''' Here a gap is a line whose type is not link but which still covers elements on both
		''' sides.
		''' </summary>
		Public Function IsGap() As Boolean
			Return (Type <> LineType.link) AndAlso (_len(0) <> 0) AndAlso (_len(1) <> 0)
		End Function
		Public Function ToBase() As BaseLine
			Return New BaseLine(Me)
		End Function
		''' <summary>
		''' Yields one Link per source element along the diagonal and spreads Hits with integer
		''' division, giving at least 1 each; the target length is not used. Example: positions 10,4
		''' with source length 3 and Hits 7 give hts 2, d 6 and links (10,4), (11,5), (12,6). A
		''' source length of 0 makes the division throw DivideByZeroException.
		''' </summary>
		Public Function EnumLinks() As System.Collections.Generic.IEnumerable(Of Link)
			Dim hts As Integer = System.Math.Max(1, Me._Hits \ _len(0))
			Dim d As Integer = _pos(0) - _pos(1)
			Return System.Linq.Enumerable.Range(_pos(0), _len(0)).Select(Function(e As Integer) New Link(e, e - d, hts))
		End Function
	End Class
	<Global.Microsoft.VisualBasic.HideModuleName> _
	Friend Module Functions
		''' <summary>
		''' Position Integer.MaxValue comes back unchanged from GetEnd and GetNxt, so adding a
		''' length to it cannot overflow.
		''' </summary>
		Public Function GetEnd(ByVal pos As Integer, ByVal len As Integer) As Integer
			Return CInt(pos + If(pos = Integer.MaxValue, 0, If(len = 0, 0, CInt(len - 1))))
		End Function
		''' <summary>
		''' Gives the position after the range; an empty range still advances by one, so position 5
		''' gives 6 with length 0 and 8 with length 3.
		''' </summary>
		Public Function GetNxt(ByVal pos As Integer, ByVal len As Integer) As Integer
			Return CInt(pos + If(pos = Integer.MaxValue, 0, If(len = 0, 1, CInt(len))))
		End Function
		Public Function GetPrv(ByVal pos As Integer) As Integer
			Return CInt(pos - 1)
		End Function
	End Module
	''' <summary>
	''' Equality, hashing and CompareTo use only src and tgt; hits is carried along but ignored by
	''' them.
	''' </summary>
	Friend Class Link
		Implements System.Collections.Generic.IComparer(Of Link), IComparable(Of Link), System.Collections.Generic.IEqualityComparer(Of Link), IEquatable(Of Link)
		Private _src, _tgt As Integer
		Private _hits As Integer

		Public Property src() As Integer
			Get
				Return _src
			End Get
			Set(ByVal value As Integer)
				_src = value
			End Set
		End Property
		Public Property tgt() As Integer
			Get
				Return _tgt
			End Get
			Set(ByVal value As Integer)
				_tgt = value
			End Set
		End Property
		Public Property hits() As Integer
			Get
				Return _hits
			End Get
			Set(ByVal value As Integer)
				_hits = value
			End Set
		End Property
		Private Sub New()
		End Sub
		Public Sub New(ByVal src As Integer, ByVal tgt As Integer)
			Me.src = src
			Me.tgt = tgt
		End Sub
		Public Sub New(ByVal src As Integer, ByVal tgt As Integer, ByVal hits As Integer)
			Me.New(src, tgt)
			Me.hits = hits
		End Sub
		Public Function Clone() As Link
			Return New Link(Me.src, Me.tgt, hits)
		End Function

		Public Function Compare(ByVal x As Link, ByVal y As Link) As Integer Implements System.Collections.Generic.IComparer(Of Link).Compare
			Return x.CompareTo(y)
		End Function

		Public Function CompareTo(ByVal other As Link) As Integer Implements IComparable(Of Link).CompareTo
			Dim cmp As Integer = Me.src.CompareTo(other.src)
			If cmp = 0 Then cmp = Me.tgt.CompareTo(other.tgt)
			Return cmp
		End Function
		Public Overloads Function Equals(ByVal x As Link, ByVal y As Link) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of Link).Equals
			Return x.Equals(y)
		End Function
		Public Overloads Function Equals(ByVal other As Link) As Boolean Implements System.IEquatable(Of Link).Equals
			Return (Me.src = other.src) AndAlso (Me.tgt = other.tgt)
		End Function
		Public Overloads Function GetHashCode(ByVal obj As Link) As Integer Implements System.Collections.Generic.IEqualityComparer(Of Link).GetHashCode
			Return obj.GetHashCode
		End Function
		Public Overrides Function GetHashCode() As Integer
			Return MakeWord(Me.src, Me.tgt).GetHashCode
		End Function

		Public Overrides Function ToString() As String
			Return String.Format("{0,6}.{1,-6} {2}", Me.src, Me.tgt, Me.hits)
		End Function
		Public Shared Operator =(ByVal x As Link, ByVal y As Link) As Boolean
			Return x.Equals(y)
		End Operator
		Public Shared Operator <>(ByVal x As Link, ByVal y As Link) As Boolean
			Return Not x.Equals(y)
		End Operator
		''' <summary>
		''' Unlike CompareTo, these operators need the relation on both coordinates, so (1,5) and
		''' (2,3) are neither &lt; nor &gt; each other, although CompareTo ranks (1,5) first.
		''' </summary>
		Public Shared Operator <(ByVal x As Link, ByVal y As Link) As Boolean
			Return x.src < y.src AndAlso x.tgt < y.tgt
		End Operator
		Public Shared Operator >(ByVal x As Link, ByVal y As Link) As Boolean
			Return x.src > y.src AndAlso x.tgt > y.tgt
		End Operator
		Public Shared Operator <=(ByVal x As Link, ByVal y As Link) As Boolean
			Return (x.src <= y.src) AndAlso (x.tgt <= y.tgt)
		End Operator
		Public Shared Operator >=(ByVal x As Link, ByVal y As Link) As Boolean
			Return (x.src >= y.src) AndAlso (x.tgt >= y.tgt)
		End Operator
	End Class
	Friend Module Extensions
		''' <summary>
		''' Merges consecutive links that go one step further on both sides into txt-typed WideLines
		''' and sums their hits. Only neighbours in input order merge, so unsorted input gives more
		''' lines. Example: (3,5), (4,6), (5,9) give a line at 3,5 of length 2 and a line at 5,9 of
		''' length 1. An empty sequence gives an empty list.
		''' </summary>
		<System.Runtime.CompilerServices.Extension()> Public Function ToWideList(ByVal links As System.Collections.Generic.IEnumerable(Of Link)) As WideLineList
			Dim rast As New WideLineList
			Dim lnks As System.Collections.Generic.IEnumerator(Of Link) = links.GetEnumerator
			If lnks.MoveNext Then
				Dim line As New WideLine(lnks.Current.src, lnks.Current.tgt, 1, 1, LineType.txt, lnks.Current.hits)
				Do While lnks.MoveNext
					If (lnks.Current.src = line.Nxt(SideID.src)) AndAlso (lnks.Current.tgt = line.Nxt(SideID.tgt)) Then
						line.Len(SideID.src) += 1
						line.Len(SideID.tgt) += 1
						line.Hits += lnks.Current.hits
					Else
						rast.Add(line)
						line = New WideLine(lnks.Current.src, lnks.Current.tgt, 1, 1, LineType.txt, lnks.Current.hits)
					End If
				Loop
				rast.Add(line)
			End If
			lnks.Dispose()
			Return rast
		End Function
		''' <summary>
		''' Uses the same merging as ToWideList but builds BaseLines, which have no type or hits.
		''' </summary>
		<System.Runtime.CompilerServices.Extension()> Public Function ToBaseList(ByVal links As System.Collections.Generic.IEnumerable(Of Link)) As BaseLineList
			Dim rast As New BaseLineList
			Dim lnks As System.Collections.Generic.IEnumerator(Of Link) = links.GetEnumerator
			If lnks.MoveNext Then
				Dim line As New BaseLine(lnks.Current.src, lnks.Current.tgt, 1, 1)
				Do While lnks.MoveNext
					If (lnks.Current.src = line.Nxt(SideID.src)) AndAlso (lnks.Current.tgt = line.Nxt(SideID.tgt)) Then
						line.Len(SideID.src) += 1
						line.Len(SideID.tgt) += 1
					Else
						rast.Add(line)
						line = New BaseLine(lnks.Current.src, lnks.Current.tgt, 1, 1)
					End If
				Loop
				rast.Add(line)
			End If
			lnks.Dispose()
			Return rast
		End Function
		''' <summary>
		''' Compares each line's Src and Tgt with the previous line's through LineSide's &lt;
		''' operator and stops at the first drop; empty or single-line input counts as sequential.
		''' </summary>
		<System.Runtime.CompilerServices.Extension()> Public Function IsSequential(ByVal lines As System.Collections.Generic.IEnumerable(Of WideLine)) As Boolean
			Dim lns As System.Collections.Generic.IEnumerator(Of WideLine) = lines.GetEnumerator
			If lns.MoveNext Then
				Dim line As WideLine = lns.Current
				Do While lns.MoveNext
					If (lns.Current.Src < line.Src) OrElse (lns.Current.Tgt < line.Tgt) Then
						Return False
					Else
						line = lns.Current
					End If
				Loop
			End If
			lns = Nothing
			Return True
		End Function
		''' <summary>
		''' Also requires that the first line's Pos is not &gt; bounds.Pos and the last line's End
		''' is not &lt; bounds.End. Because those Link operators need both coordinates, a first line
		''' that is past the bounds on only one side still passes. An empty sequence returns True
		''' whatever the bounds.
		''' </summary>
		<System.Runtime.CompilerServices.Extension()> Public Function IsSequentialAndComplete(ByVal lines As System.Collections.Generic.IEnumerable(Of WideLine), ByVal bounds As WideLine) As Boolean
			Dim lns As System.Collections.Generic.IEnumerator(Of WideLine) = lines.GetEnumerator
			If lns.MoveNext Then
				Dim line As WideLine = lns.Current
				If line.Pos > bounds.Pos Then
					Return False
				End If
				Do While lns.MoveNext
					If (lns.Current.Src < line.Src) OrElse (lns.Current.Tgt < line.Tgt) Then
						Return False
					Else
						line = lns.Current
					End If
				Loop
				If line.End < bounds.End Then
					Return False
				End If
			End If
			lns = Nothing
			Return True
		End Function
		''' <summary>
		''' Checks adjacent lines only: two neighbours of type link fail, and with CheckMiss two
		''' neighbours whose type has underlying value 0 also fail; other repeated types pass.
		''' </summary>
		<System.Runtime.CompilerServices.Extension()> Public Function IsConcise(ByVal lines As System.Collections.Generic.IEnumerable(Of WideLine), ByVal CheckMiss As Boolean) As Boolean
			Dim lns As System.Collections.Generic.IEnumerator(Of WideLine) = lines.GetEnumerator
			If lns.MoveNext Then
				Dim line As WideLine = lns.Current
				Do While lns.MoveNext
					If lns.Current.Type = line.Type Then
						If lns.Current.Type = LineType.link Then
							Return False
						ElseIf CheckMiss AndAlso CByte(lns.Current.Type) = 0 Then
							Return False
						End If
					End If
					line = lns.Current
				Loop
			End If
			lns = Nothing
			Return True
		End Function
		''' <summary>
		''' Maps each value to the index of its first occurrence. With ExcludeDuplicates, any value
		''' seen more than once is dropped entirely, and so is 0: raw 4, 0, 7, 4, 9 gives 7 to 2 and
		''' 9 to 4. Without it the same input gives 4 to 0, 0 to 1, 7 to 2 and 9 to 4.
		''' </summary>
		<System.Runtime.CompilerServices.Extension()> Public Function ToDistinctDictionary(ByVal raw As System.Collections.Generic.IEnumerable(Of Integer), ByVal ExcludeDuplicates As Boolean) As System.Collections.Generic.Dictionary(Of Integer, Integer)
			Dim res As New System.Collections.Generic.Dictionary(Of Integer, Integer)
			Dim idx As Integer = 0
			If ExcludeDuplicates Then
				Dim rmv As New System.Collections.Generic.HashSet(Of Integer)
				For Each pos As Integer In raw
					If (pos = 0) OrElse res.ContainsKey(pos) Then
						rmv.Add(pos)
					Else
						res.Add(pos, idx)
					End If
					idx += 1
				Next
				' Removal waits until the whole input has been read, because a duplicate is only
				' recognised after its first copy has been added.
				For Each pos As Integer In rmv
					res.Remove(pos)
				Next
			Else
				For Each pos As Integer In raw
					If Not res.ContainsKey(pos) Then
						res.Add(pos, idx)
					End If
					idx += 1
				Next
			End If
			Return res
		End Function
	End Module
	''' <summary>
	''' Holds plain public counters; ToLink keeps src, tgt and hits and drops nulls and types.
	''' </summary>
	Friend Class LinkWide
		Public src, tgt, hits, nulls, types As Integer
		Public Sub New(ByVal src As Integer, ByVal tgt As Integer, ByVal hits As Integer, ByVal nulls As Integer, ByVal types As Integer)
			Me.src = src
			Me.tgt = tgt
			Me.hits = hits
			Me.nulls = nulls
			Me.types = types
		End Sub
		Public Function ToLink() As Link
			Return New Link(Me.src, Me.tgt, Me.hits)
		End Function
		Public Overrides Function ToString() As String
			Return String.Format("{0,-16} {1,9}/{2,-9} {3,4} {4,4} {5,4}", "src/tgt/hits/nuls/tips", Me.src, Me.tgt, Me.hits, Me.nulls, Me.types)
		End Function
	End Class
End Namespace
