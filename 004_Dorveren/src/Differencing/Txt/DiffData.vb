' Holds the data a text diff works with: DiffData keeps one input string alongside arrays for its
' split pieces, their integer hashes and a Boolean array Mods, while DiffEdit records one edit as
' a pair of positions plus a pair of lengths. Both types are hidden from COM.
Namespace Differencing.Txt

    <System.Runtime.InteropServices.ComVisible(False)> _
    Class DiffData
        ''' <summary>
        ''' The raw data is string-formated
        ''' </summary>
        ''' <remarks></remarks>
        Private _Raw As String
        ''' <summary>
        ''' Pieces contains all splitted parts in string-format
        ''' </summary>
        ''' <remarks></remarks>
        Private _Pieces() As String
        ''' <summary>
        ''' Hashes c.ts of the Integer-hash-values of mySelfs _Pieces
        ''' </summary>
        ''' <remarks></remarks>
        Private _Hashes() As Integer
        ''' <summary>
        ''' _Mods has the properties of the 'pieces' it mirrors
        ''' </summary>
        ''' <remarks></remarks>
        Private _Mods() As Boolean

        Public Property Raw() As String
            Get
                Return _Raw
            End Get
            Set(ByVal value As String)
                _Raw = value
            End Set
        End Property

        Public Property Pieces() As String()
            Get
                Return _Pieces
            End Get
            Set(ByVal value As String())
                _Pieces = value
            End Set
        End Property

        Public Property Hashes() As Integer()
            Get
                Return _Hashes
            End Get
            Set(ByVal value As Integer())
                _Hashes = value
            End Set
        End Property

        Public Property Mods() As Boolean()
            Get
                Return _Mods
            End Get
            Set(ByVal value As Boolean())
                _Mods = value
            End Set
        End Property

        ''' <summary>
        ''' Only Raw is filled here; Pieces, Hashes and Mods stay Nothing until a caller assigns
        ''' them.
        ''' </summary>
        Public Sub New(ByVal str As String)
            Me._Raw = str
        End Sub

    End Class

    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Class DiffEdit : Inherits ComparableDuo(Of DuoInt)

        ''' <summary>
        ''' Pos reads and writes the base pair's first slot, and Len reads and writes its second.
        ''' </summary>
        Public Property Pos() As DuoInt
            Get
                Return Me.one
            End Get
            Set(ByVal value As DuoInt)
                Me.one = value
            End Set
        End Property

        Public Property Len() As DuoInt
            Get
                Return Me.two
            End Get
            Set(ByVal value As DuoInt)
                Me.two = value
            End Set
        End Property
        ''' <summary>
        ''' Leaves both pairs unassigned for callers that set Pos and Len afterwards.
        ''' </summary>
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Despite the parameter names, src is stored as Pos and tgt as Len.
        ''' </summary>
        Public Sub New(ByVal src As DuoInt, ByVal tgt As DuoInt)
            Me.one = src
            Me.two = tgt
        End Sub
        ''' <summary>
        ''' Regroups per-side values: posA and posB form the Pos pair, and lenA and lenB form the
        ''' Len pair, so (3, 2, 5, 4) gives Pos (3, 5) and Len (2, 4).
        ''' </summary>
        Public Sub New(ByVal posA As Integer, ByVal lenA As Integer, ByVal posB As Integer, ByVal lenB As Integer)
            Me.Pos = New DuoInt(posA, posB)
            Me.Len = New DuoInt(lenA, lenB)
        End Sub
        Public Overrides Function ToString() As String
            Return (String.Format("pos:{0} len:{1}", Pos, Len))
        End Function

    End Class

End Namespace
