' An immutable position-and-length pair that orders by pos then len and compares and hashes on
' both fields. It also serves as its own comparer and equality comparer. Obsolete operators treat
' two values as ranges, testing whether one lies wholly before or after the other and building the
' gap between them.
Imports System.Collections.Generic

Namespace Base
Friend Class PosLen
    Implements IComparable(Of PosLen)
    Implements IComparer(Of PosLen)
    Implements IEquatable(Of PosLen)
    Implements IEqualityComparer(Of PosLen)


    ''' <summary>
    ''' Set only in the constructor, so hash and ordering stay stable while an instance sits in a
    ''' set or sorted list.
    ''' </summary>
    Friend ReadOnly pos As Int32
    Friend ReadOnly len As Int32

#Region "Comparers"
    Public Function CompareTo(ByVal other As PosLen) As Integer Implements IComparable(Of PosLen).CompareTo
        ' other?.pos passes a boxed value to Int32.CompareTo(Object), so a Nothing other gives a
        ' positive result; len only breaks ties on equal pos.
        CompareTo = Me.pos.CompareTo(other?.pos)
        If CompareTo = 0 Then CompareTo = Me.len.CompareTo(other?.len)
    End Function

    Public Function Compare(ByVal x As PosLen, ByVal y As PosLen) As Integer Implements IComparer(Of PosLen).Compare
        ' Delegates to x, so x must not be Nothing.
        Return x.CompareTo(y)
    End Function

    Public Overloads Function Equals(ByVal other As PosLen) As Boolean Implements IEquatable(Of PosLen).Equals
        ' If other is Nothing the first test is False, so the unguarded other.len is never
        ' reached.
        Return Me.pos.Equals(other?.pos) AndAlso Me.len.Equals(other.len)
    End Function

    Public Overloads Function Equals(ByVal x As PosLen, ByVal y As PosLen) As Boolean Implements IEqualityComparer(Of PosLen).Equals
        'NOTE make sure that x is the ' Me ' object
        Return x.Equals(y)
    End Function

    Public Overloads Function GetHashCode(ByVal obj As PosLen) As Integer Implements IEqualityComparer(Of PosLen).GetHashCode
        Return obj.GetHashCode()
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Equals = obj IsNot Nothing AndAlso TypeOf obj Is PosLen AndAlso Me.Equals(DirectCast(obj, PosLen))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return GenericExtensions.HashIt(pos, len)
    End Function

    Public Overrides Function ToString() As String
        ' pos is right-aligned in five characters: pos 12 and len 3 give "   12=3".
        Return $"{pos, 5}={len}"
    End Function

#End Region   'Compare Constructor

#Region "Operators"

    <Obsolete()> Public Shared Operator =(ByVal x As PosLen, ByVal y As PosLen) As Boolean
        Return x.pos = y.pos AndAlso x.len = y.len
    End Operator

    <Obsolete()> Public Shared Operator <>(ByVal x As PosLen, ByVal y As PosLen) As Boolean
        Return x.pos <> y.pos OrElse Not x.len = y.len
    End Operator

    <Obsolete()> Public Shared Operator >(ByVal x As PosLen, ByVal y As PosLen) As Boolean
        ' This is a range test, not value order: it is true when x starts past y.End.
        Return x.pos > y.End
    End Operator

    <Obsolete()> Public Shared Operator <(ByVal x As PosLen, ByVal y As PosLen) As Boolean
        Return x.End < y.pos
    End Operator

    <Obsolete()> Public Shared Operator >=(ByVal x As PosLen, ByVal y As PosLen) As Boolean
        Return x.pos >= y.End
    End Operator

    <Obsolete()> Public Shared Operator <=(ByVal x As PosLen, ByVal y As PosLen) As Boolean
        Return x.End <= y.pos
    End Operator

    ''' <summary>
    ''' Return the overlapping PosLen data of x subtracted by y;
    ''' </summary>
    <Obsolete()> Public Shared Operator -(ByVal x As PosLen, ByVal y As PosLen) As PosLen
        ' The result starts at y.Nxt with length x.pos - y.Nxt, the space between y and x; equal
        ' or non-ordered inputs throw.
        If x > y Then
            Return New PosLen(y.Nxt, x.pos - y.Nxt)
        ElseIf x = y Then
            Throw New ArgumentException("x equals y: no gap")
        Else
            Throw New ArgumentException("x must be greater than y")
        End If
    End Operator

#End Region   'Operators

#Region "Constructors"

    Public Sub New(ByVal pos As Int32, ByVal len As Int32)
        MyBase.New()
        Me.pos = pos
        Me.len = len
    End Sub

#End Region   'Constructor

End Class
End Namespace
