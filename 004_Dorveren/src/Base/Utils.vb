' Position arithmetic and list conversions for pairing source and target sequences, plus the Line,
' WideLine and Link types they work on. A Line holds a start and a length for each side indexed by
' SideID. A WideLine adds a type and a hit count, and a Link pairs one source column with one
' target column. ToWideList and ToBaseList fold ordered links into runs of lines that IsSequential
' and IsConcise can check, while Fold and Unfold convert between integer sequences and PosLen
' runs. End and Nxt arithmetic all goes through GetEnd and GetNxt, which leave Integer.MaxValue
' positions unchanged.
Imports System.Runtime.CompilerServices

Namespace Base

    Module Extensions

#Region "PosLen & Lines"

        ''' <summary>
        ''' Prv, End and Nxt give the index before a span, its last index and the index after it;
        ''' pos 4 with len 3 gives 3, 6 and 7.
        ''' </summary>
        <Extension> Function Prv(e As PosLen) As Integer
            Return GetPrv(e.pos)
        End Function

        <Extension> Function [End](e As PosLen) As Integer
            Return GetEnd(e.pos, e.len)
        End Function

        <Extension> Function Nxt(e As PosLen) As Integer
            Return GetNxt(e.pos, e.len)
        End Function

        ''' <summary>
        ''' The same three values for one side of a Line, chosen by id.
        ''' </summary>
        <Extension> Function Prv(e As Line, id As SideID) As Integer
            Return GetPrv(e.pos(id))
        End Function

        <Extension> Function [End](e As Line, id As SideID) As Integer
            Return GetEnd(e.pos(id), e.len(id))
        End Function

        <Extension> Function Nxt(e As Line, id As SideID) As Integer
            Return GetNxt(e.pos(id), e.len(id))
        End Function

        ''' <summary>
        ''' Returns true if both sides of a line are linked
        ''' </summary>
        ''' <param name="e">Line to test</param>
        <Extension> Function IsLinked(e As Line) As Boolean
            ' A line with one side empty, or with lengths that differ, is not linked.
            Return e.len(0) = e.len(1) AndAlso e.len(0) > 0
        End Function

        ''' <summary>
        ''' Each element with its neighbours; the first has no Prv and the last no Nxt.
        ''' </summary>
        <Extension> Iterator Function Extend(Of T)(source As IEnumerable(Of T)) As IEnumerable(Of ExtendedElement(Of T))
            ' The source is materialized once so neighbours can be read by index; for a value type
            ' T a missing neighbour is its default value.
            Dim items = source.ToArray
            For i As Integer = 0 To items.Length - 1
                Yield New ExtendedElement(Of T)(items(i), If(i > 0, items(i - 1), Nothing), If(i < items.Length - 1, items(i + 1), Nothing))
            Next
        End Function

        ''' <summary>
        ''' Without a side, Prv and Nxt return both sides at once as a Link.
        ''' </summary>
        <Extension> Function Prv(e As Line) As Link
            Return PrvLink(e)
        End Function

        <Extension> Function Nxt(e As Line) As Link
            Return NxtLink(e)
        End Function

        <Extension> Function PosLink(e As Line) As Link
            Return New Link(e.pos(0), e.pos(1))
        End Function

        ''' <summary>
        ''' An empty side reports its own pos as its end.
        ''' </summary>
        <Extension> Function EndLink(e As Line) As Link
            Return New Link(GetEnd(e.pos(0), e.len(0)), GetEnd(e.pos(1), e.len(1)))
        End Function

        <Extension> Function PrvLink(e As Line) As Link
            Return New Link(GetPrv(e.pos(0)), GetPrv(e.pos(1)))
        End Function

        <Extension> Function NxtLink(e As Line) As Link
            Return New Link(GetNxt(e.pos(0), e.len(0)), GetNxt(e.pos(1), e.len(1)))
        End Function

        ''' <summary>
        ''' Last index covered, pos + len - 1; an empty span gives pos, and Integer.MaxValue is
        ''' returned unchanged so it cannot overflow.
        ''' </summary>
        Private Function GetEnd(pos As Integer, len As Integer) As Integer
            Return pos + If(pos = Integer.MaxValue, 0, If(len = 0, 0, len - 1))
        End Function

        ''' <summary>
        ''' First index after the span, pos + len; an empty span still advances by 1, and
        ''' Integer.MaxValue stays unchanged.
        ''' </summary>
        Private Function GetNxt(pos As Integer, len As Integer) As Integer
            Return pos + If(pos = Integer.MaxValue, 0, If(len = 0, 1, len))
        End Function

        Private Function GetPrv(pos As Integer) As Integer
            Return pos - 1
        End Function

        ''' <summary>
        ''' Merges links that advance by exactly one on both sides into link-type WideLines whose
        ''' hits count the merged links. Example: (3,5),(4,6),(5,7),(9,8) gives a line at 3/5 with
        ''' length 3 and hits 3, and one at 9/8 with length 1. Only neighbours are merged, so runs
        ''' form only for input in order; empty input returns an empty list.
        ''' </summary>
        <Extension> Function ToWideList(links As IEnumerable(Of Link)) As WideLineList
            Dim lst As New WideLineList
            With links.GetEnumerator
                If .MoveNext() Then
                    ' cur.Nxt is the index just after the current run on each side.
                    Dim cur As New WideLine(.Current.src, .Current.tgt, 1, 1, LineType.link, 1)
                    Do While .MoveNext()
                        If .Current.src = cur.Nxt(SideID.src) AndAlso
                        .Current.tgt = cur.Nxt(SideID.tgt) Then
                            cur.len(0) += 1
                            cur.len(1) += 1
                            cur.hits += 1
                        Else
                            lst.Add(cur)
                            cur = New WideLine(.Current.src, .Current.tgt, 1, 1, LineType.link, 1)
                        End If
                    Loop
                    lst.Add(cur)
                End If
            End With
            Return lst
        End Function

        ''' <summary>
        ''' The same merging as ToWideList, producing plain Lines without a type or hit count.
        ''' </summary>
        <Extension> Function ToBaseList(links As IEnumerable(Of Link)) As LineList
            Dim lst As New LineList
            With links.GetEnumerator
                If .MoveNext() Then
                    Dim cur As New Line(.Current.src, .Current.tgt, 1, 1)
                    Do While .MoveNext()
                        If .Current.src = cur.Nxt(SideID.src) AndAlso
                        .Current.tgt = cur.Nxt(SideID.tgt) Then
                            cur.len(0) += 1
                            cur.len(1) += 1
                        Else
                            lst.Add(cur)
                            cur = New Line(.Current.src, .Current.tgt, 1, 1)
                        End If
                    Loop
                    lst.Add(cur)
                End If
            End With
            Return lst
        End Function

        ''' <summary>
        ''' Each line must start, on both sides, no earlier than the previous line's last index: a
        ''' line at pos 2 with len 3 ends at 4, so a next start of 4 passes and 3 fails. Empty or
        ''' single-line input counts as sequential.
        ''' </summary>
        <Extension> Function IsSequential(lines As IEnumerable(Of Line)) As Boolean
            With lines.GetEnumerator
                If .MoveNext() Then
                    Dim cur As Line = .Current
                    Do While .MoveNext
                        If .Current.pos(0) < cur.[End](SideID.src) OrElse
                        .Current.pos(1) < cur.[End](SideID.tgt) Then
                            Return False
                        End If
                        cur = .Current
                    Loop
                End If
            End With
            Return True
        End Function

        ''' <summary>
        ''' Only neighbours are compared: two adjacent link lines fail, and with CheckMiss two
        ''' adjacent miss lines fail too.
        ''' </summary>
        <Extension> Function IsConcise(lines As IEnumerable(Of WideLine), CheckMiss As Boolean) As Boolean
            With lines.GetEnumerator
                If .MoveNext() Then
                    Dim cur As WideLine = .Current
                    Do While .MoveNext
                        If .Current.type = cur.type Then
                            If .Current.type = LineType.link Then
                                Return False
                            ElseIf CheckMiss AndAlso .Current.type = LineType.miss Then
                                Return False
                            End If
                        End If
                        cur = .Current
                    Loop
                End If
            End With
            Return True
        End Function

        ''' <summary>
        ''' Build a dictionary of unique numeric values
        ''' </summary>
        ''' <param name="raw">Enumeration of integer values</param>
        ''' <param name="Uniques">Exclude replicated values</param>
        ''' <param name="ExcludeNulls">Exclude the 'zero' entry</param>
        ''' <returns>Dictionary between value and first appearance order</returns>
        <Extension> Function ToDistinctDictionary(raw As IEnumerable(Of Integer),
                                                  Uniques As Boolean,
                                                  ExcludeNulls As Boolean) As Dictionary(Of Integer, Integer)
            Dim out As New Dictionary(Of Integer, Integer)
            Dim pos As Integer = 0
            ' In Uniques mode zero and every value seen a second time go into rep, which is
            ' removed afterwards, so a repeated value disappears entirely and zero never survives.
            ' Example: 5,0,7,5,9 gives {7:2, 9:4}; without Uniques it gives {5:0, 0:1, 7:2, 9:4}.
            If Uniques Then
                Dim rep As New HashSet(Of Integer)
                For Each n In raw
                    If n = 0 OrElse out.ContainsKey(n) Then
                        rep.Add(n)
                    Else
                        out.Add(n, pos)
                    End If
                    ' pos counts every input element, skipped ones included, so a stored value is
                    ' the index of the first appearance in raw.
                    pos += 1
                Next
                For Each n In rep : out.Remove(n) : Next
            Else
                For Each n In raw
                    If Not out.ContainsKey(n) Then
                        out.Add(n, pos)
                    End If
                    pos += 1
                Next
            End If
            If ExcludeNulls Then If out.ContainsKey(0) Then out.Remove(0)
            Return out
        End Function

        ''' <summary>
        ''' Compresses a sequence into runs of consecutive ascending integers: 3,4,5,8,9,2 gives
        ''' (3,3),(8,2),(2,1). Values are not sorted first, so their order decides the runs, and the
        ''' source is enumerated more than once.
        ''' </summary>
        <Extension>
        Iterator Function Fold(source As IEnumerable(Of Integer)) As IEnumerable(Of PosLen)
            If source IsNot Nothing AndAlso source.Any Then
                Dim len As Integer = 1
                Dim pos As Integer = source.First
                For Each n In source.Skip(1)
                    If n = pos + len Then
                        len += 1
                    Else
                        Yield New PosLen(pos, len)
                        pos = n
                        len = 1
                    End If
                Next
                Yield New PosLen(pos, len)
            End If
        End Function

        ''' <summary>
        ''' Expands each PosLen back into its integers in order; a length of zero or less yields
        ''' nothing.
        ''' </summary>
        <Extension>
        Iterator Function Unfold(source As IEnumerable(Of PosLen)) As IEnumerable(Of Integer)
            If source IsNot Nothing AndAlso source.Any Then
                Dim pos As Integer
                Dim n2 As Integer
                For Each x In source
                    n2 = x.pos + x.len - 1
                    pos = x.pos
                    Do While pos <= n2
                        Yield pos
                        pos += 1
                    Loop
                Next
            End If
        End Function

#End Region


    End Module

End Namespace

Namespace Base

    ''' <summary>
    ''' Pairs a span in the source with a span in the target; pos and len are indexed by SideID,
    ''' source at 0 and target at 1. The array fields are read-only but their elements can change,
    ''' as ToWideList and ToBaseList change len.
    ''' </summary>
    <Serializable> Class Line : Implements IComparable(Of Line), IEquatable(Of Line),
        IComparer(Of Line), IEqualityComparer(Of Line)

        Protected Friend ReadOnly pos(1) As Integer
        Protected Friend ReadOnly len(1) As Integer

        ''' <summary>
        ''' Copies the array references, so the new line shares pos and len with base and later
        ''' length changes show in both.
        ''' </summary>
        Sub New(base As Line)
            Me.pos = base.pos
            Me.len = base.len
        End Sub

        ''' <summary>
        ''' The length of one side, so line(id) reads it.
        ''' </summary>
        Default Public ReadOnly Property Size(id As SideID) As Integer
            Get
                Return len(id)
            End Get
        End Property

        Sub New(srcPos As Integer, tgtPos As Integer, srcLen As Integer, tgtLen As Integer)
            Me.pos(0) = srcPos
            Me.pos(1) = tgtPos
            Me.len(0) = srcLen
            Me.len(1) = tgtLen
        End Sub

        Public Overrides Function ToString() As String
            ' An empty side prints blank fields, and the ":end" suffix appears only for spans
            ' longer than one.
            Return String.Format("{0,7}{1,-7}  {2,7}{3,-7}  {4,7} {5,7}",
                                 If(len(0) > 0, pos(0), ""),
                                 If(len(0) > 1, ":" & Me.[End](SideID.src), ""),
                                 If(len(1) > 0, pos(1), ""),
                                 If(len(1) > 1, ":" & Me.[End](SideID.tgt), ""),
                                 If(len(0) > 0, len(0), ""),
                                 If(len(1) > 0, len(1), ""))
        End Function

#Region "IComparable, IComparer, IEquatable, IEqualityComparer"

        Public Function CompareTo(other As Line) As Integer Implements IComparable(Of Line).CompareTo
            Dim n As Integer = pos(0).CompareTo(other.pos(0))
            If n = 0 Then n = pos(1).CompareTo(other.pos(1))
            ' On equal positions, equal lengths compare as 0; otherwise a line with a non-zero
            ' source length sorts after, and the source then target lengths decide the rest.
            If n = 0 Then n = (len(0) <> 0).CompareTo(other.len(0) <> 0)
            If n = 0 Then n = len(0).CompareTo(other.len(0))
            If n = 0 Then n = len(1).CompareTo(other.len(1))
            Return n
        End Function

        Public Function Compare(x As Line, y As Line) As Integer Implements IComparer(Of Line).Compare
            Return x.CompareTo(y)
        End Function

        Public Overloads Function Equals(other As Line) As Boolean Implements IEquatable(Of Line).Equals
            Return pos(0).Equals(other.pos(0)) AndAlso
                pos(1).Equals(other.pos(1)) AndAlso
                len(0).Equals(other.len(0)) AndAlso
                len(1).Equals(other.len(1))
        End Function

        Public Overloads Function Equals(x As Line, y As Line) As Boolean Implements IEqualityComparer(Of Line).Equals
            Return x.Equals(y)
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Each side's pos and len go through MakeWord, and the two side hashes are then
            ' combined the same way.
            Dim h As Long = MakeWord(pos(0), len(0))
            Dim n As Integer = h.GetHashCode()
            h = MakeWord(pos(1), len(1))
            h = MakeWord(n, h.GetHashCode())
            Return h.GetHashCode()
        End Function

        Public Overloads Function GetHashCode(obj As Line) As Integer Implements IEqualityComparer(Of Line).GetHashCode
            Return obj.GetHashCode()
        End Function

#End Region

    End Class

    <Serializable> Class WideLine : Inherits Line

        ''' <summary>
        ''' type is what IsConcise tests, such as link or miss; hits counts the links merged into
        ''' the line by ToWideList.
        ''' </summary>
        Friend type As LineType
        Friend hits As Integer

        Sub New(srcPos As Integer, tgtPos As Integer, srcLen As Integer, tgtLen As Integer, type As LineType, hits As Integer)
            MyBase.New(srcPos, tgtPos, srcLen, tgtLen)
            Me.type = type
            Me.hits = hits
        End Sub

        Overloads Function Equals(other As WideLine) As Boolean
            Return MyBase.Equals(CType(other, Line)) AndAlso
                type = other.type AndAlso
                hits = other.hits
        End Function

        ''' <summary>
        ''' Against a plain Line only positions and lengths are compared, while two WideLines must
        ''' also match in type and hits.
        ''' </summary>
        Public Overloads Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj Is WideLine Then
                Return Equals(CType(obj, WideLine))
            ElseIf TypeOf obj Is Line Then
                Return MyBase.Equals(CType(obj, Line))
            Else
                Return False
            End If
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("{0}  {1} {2}", MyBase.ToString, type, hits)
        End Function

    End Class

    ''' <summary>
    ''' One pairing of a source column with a target column, ordered by src and then tgt.
    ''' </summary>
    Friend Class Link : Implements IComparer(Of Link), IComparable(Of Link),
        IEqualityComparer(Of Link), IEquatable(Of Link)

        ''' <summary> Source column number </summary>
        Friend ReadOnly src%

        ''' <summary> Target column number </summary>
        Friend ReadOnly tgt%

        Sub New(src%, tgt%)
            Me.src = src
            Me.tgt = tgt
        End Sub

        Default Public ReadOnly Property Side(id As SideID) As Integer
            Get
                Select Case id
                    Case SideID.src : Return src
                    Case SideID.tgt : Return tgt
                    ' Only the source and target sides exist; any other id throws.
                    Case Else : Throw New ArgumentOutOfRangeException
                End Select
            End Get
        End Property

#Region "IComparable, IComparer, IEquatable, IEqualityComparer"

        Public Function CompareTo(other As Link) As Integer Implements IComparable(Of Link).CompareTo
            Dim n As Integer = src.CompareTo(other.src)
            If n = 0 Then n = tgt.CompareTo(other.tgt)
            Return n
        End Function

        Public Function Compare(x As Link, y As Link) As Integer Implements IComparer(Of Link).Compare
            Return x.CompareTo(y)
        End Function

        Public Overloads Function Equals(other As Link) As Boolean Implements IEquatable(Of Link).Equals
            Return src = other.src AndAlso tgt = other.tgt
        End Function

        Public Overloads Function Equals(x As Link, y As Link) As Boolean Implements IEqualityComparer(Of Link).Equals
            Return x.Equals(y)
        End Function

        Public Overloads Function GetHashCode(obj As Link) As Integer Implements IEqualityComparer(Of Link).GetHashCode
            Return obj.GetHashCode()
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HashIt(src, tgt)
        End Function

#End Region

        Public Overrides Function ToString() As String
            ' src right-aligned and tgt left-aligned in six-character fields around a dot.
            Return String.Format("{0,6}.{1,-6}", src, tgt)
        End Function

    End Class

End Namespace
