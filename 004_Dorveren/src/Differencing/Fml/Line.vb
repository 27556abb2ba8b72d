Imports Dorveren.Differencing.Operation

Namespace Differencing.Fml
    ''' <summary>
    ''' This class is derived from ComparableDuo(Of Link)
    ''' It carries a position- and a length-Link
    ''' </summary>
    Friend Class Line : Inherits ComparableDuo(Of Link)
        ''' <summary>
        ''' A0 := Len(Ref1) = Len(Fml1)
        ''' An := Len(Ref n) = Len(Fml n)
        ''' x
        ''' Len(c1r1) = A0 + A1 + ... + An := A0 + Sum(A1;An)
        '''</summary>
        Public Sub New(ByVal sPos As Integer, ByVal tPos As String, ByVal sLen As Integer, ByVal tLen As Integer)
            ' Pos pairs the start offsets in the two formulas. Len pairs their lengths.
            Me.one = New Link(sPos, tPos)
            Me.two = New Link(sLen, tLen)
        End Sub

        ''' <summary>
        ''' Returns line with real start- and endcolumn in c1r1-formula
        ''' </summary>
        Public ReadOnly Property Pos() As Link
            Get
                Return one
            End Get
        End Property

        ''' <summary>
        ''' Returns length of reference with ref (x &lt; 0) or without (x == 0) absolute switches
        ''' </summary>
        Public ReadOnly Property Len() As Link
            Get
                Return two
            End Get
        End Property

        Public ReadOnly Property Type() As Operation
            Get
                ' The sign of the target length against the source length: a shorter target gives
                ' -1, an equal one 0, a longer one 1. It is returned as Operation.
                Return two.Tgt.CompareTo(two.Src)
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' This shows the longer of the two lengths, so inserts and deletes print their full
            ' size.
            Return String.Format("{0} {1,-4} {2}", Me.Type, Math.Max(two.Src, two.Tgt), one)
        End Function
    End Class

    ''' <summary>
    ''' A Link consists of the source- and target-length the element is getting transformed from - and to;
    ''' it may be related to a reference in a formula as well as to the start and end of this reference within a formula
    ''' </summary>
    Class Link : Inherits ComparableDuo(Of Integer)
        Public Sub New(ByVal src As Integer, ByVal tgt As Integer)
            Me.one = src : Me.two = tgt
        End Sub
        Property Src() As Integer
            Get
                Return one
            End Get
            Set(ByVal value As Integer)
                one = value
            End Set
        End Property
        Property Tgt() As Integer
            Get
                Return two
            End Get
            Set(ByVal value As Integer)
                two = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A Side is defined by its position in a string and its length - it may be related to a reference in a formula as well as to a formula inside a cell
    ''' </summary>
    Friend Class Side : Inherits ComparableDuo(Of Integer)
        ''' <summary>
        ''' Pos is a zero-based offset into the formula text and Len a character count, as passed to
        ''' Substring.
        ''' </summary>
        Public Sub New(ByVal p As Integer, ByVal l As Integer)
            Me.one = p : Me.two = l
        End Sub
        Property Pos() As Integer
            Get
                Return one
            End Get
            Set(ByVal value As Integer)
                one = value
            End Set
        End Property
        Property Len() As Integer
            Get
                Return two
            End Get
            Set(ByVal value As Integer)
                two = value
            End Set
        End Property
    End Class

End Namespace
