' Duo(Of T) stores a pair of values in two protected slots and gives them value equality, hashing
' and a short text form. ComparableDuo adds ordering: pairs sort by the first value and then by
' the second, and the relational operators are built on that rule. DuoInt, DuoStr, BegEnd and
' PosLen expose the same two slots under their own property names, so all of them sort by their
' first property and then by their second. The parameterless constructors leave both slots at the
' default of T.
Namespace Differencing

  Friend MustInherit Class ComparableDuo(Of T As IComparable(Of T))
    Inherits Duo(Of T)
    Implements IComparable(Of ComparableDuo(Of T))

    Public Sub New()
    End Sub
    Public Sub New(itm1 As T, itm2 As T)
      MyBase.New(itm1, itm2)
    End Sub

    Public Function CompareTo(other As ComparableDuo(Of T)) As Integer Implements IComparable(Of ComparableDuo(Of T)).CompareTo
      ' Lexicographic order, for example (1,5) against (1,3): the first values tie at 0, then 5
      ' against 3 is positive, so (1,5) sorts after (1,3), while (0,9) sorts before (1,0). For
      ' DuoStr, a first value of Nothing throws here.
      Dim comp As Integer = one.CompareTo(other.one)
      If comp <> 0 Then
        Return comp
      End If
      Return two.CompareTo(other.two)
    End Function

    ''' <summary>
    ''' These operators call CompareTo on x, so the left operand must not be Nothing.
    ''' </summary>
    Public Shared Operator <(x As ComparableDuo(Of T), y As ComparableDuo(Of T)) As Boolean
      Return x.CompareTo(y) < 0
    End Operator
    Public Shared Operator >(x As ComparableDuo(Of T), y As ComparableDuo(Of T)) As Boolean
      Return x.CompareTo(y) > 0
    End Operator
    Public Shared Operator <=(x As ComparableDuo(Of T), y As ComparableDuo(Of T)) As Boolean
      Return x.CompareTo(y) <= 0
    End Operator
    Public Shared Operator >=(x As ComparableDuo(Of T), y As ComparableDuo(Of T)) As Boolean
      Return x.CompareTo(y) >= 0
    End Operator

  End Class

  Friend MustInherit Class Duo(Of T)
    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Protected one As T
    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Protected two As T

    Public Sub New()
    End Sub
    Public Sub New(itm1 As T, itm2 As T)
      one = itm1
      two = itm2
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
      ' Only Duo(Of T) is checked, not the subclass, so a DuoInt and a BegEnd that hold the same
      ' two integers compare as equal.
      If TypeOf obj Is Duo(Of T) Then
        Dim ob As Duo(Of T) = DirectCast(obj, Duo(Of T))
        ' With reference types such as String, a slot that holds Nothing throws when Equals is
        ' called on it.
        Return one.Equals(ob.one) AndAlso two.Equals(ob.two)
      End If
      Return False
    End Function

    Public Overloads Function Equals(other As Duo(Of T)) As Boolean
      Return one.Equals(other.one) AndAlso two.Equals(other.two)
    End Function

    Public Overrides Function ToString() As String
      ' One = 3 and two = 7 give "   3:7   ". The first value is right-aligned and the second is
      ' left-aligned, each in four characters.
      Return String.Format("{0,4}:{1,-4}", one, two)
    End Function
    Public Overrides Function GetHashCode() As Integer
      Return HashIt(one.GetHashCode(), two.GetHashCode())
    End Function

    ''' <summary>
    ''' Resolves to the Duo(Of T) overload of Equals, which reads y.one, so neither operand may be
    ''' Nothing.
    ''' </summary>
    Public Shared Operator =(x As Duo(Of T), y As Duo(Of T)) As Boolean
      Return x.Equals(y)
    End Operator
    Public Shared Operator <>(x As Duo(Of T), y As Duo(Of T)) As Boolean
      Return Not x.Equals(y)
    End Operator

  End Class

  Friend Class DuoInt
    Inherits ComparableDuo(Of Integer)
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Src uses the first slot and Tgt the second, so DuoInt sorts by Src and then by Tgt.
    ''' </summary>
    Property Src As Integer
      Get
        Return one
      End Get
      Set(value As Integer)
        one = value
      End Set
    End Property
    Property Tgt As Integer
      Get
        Return two
      End Get
      Set(value As Integer)
        two = value
      End Set
    End Property
    Public Sub New(src As Integer, tgt As Integer)
      one = src
      two = tgt
    End Sub
  End Class

  Friend Class DuoStr
    Inherits ComparableDuo(Of String)
    Public Sub New()
    End Sub
    Property Src As String
      Get
        Return one
      End Get
      Set(value As String)
        one = value
      End Set
    End Property
    Property Tgt As String
      Get
        Return two
      End Get
      Set(value As String)
        two = value
      End Set
    End Property
    Public Sub New(src As String, tgt As String)
      one = src
      two = tgt
    End Sub
  End Class

  Friend Class BegEnd
    Inherits ComparableDuo(Of Integer)
    Public Sub New()
    End Sub
    Public Property Beg As Integer
      Get
        Return one
      End Get
      Set(value As Integer)
        one = value
      End Set
    End Property
    ''' <summary>
    ''' The brackets are needed because End is a Visual Basic keyword. Nothing checks that End is at
    ''' least Beg.
    ''' </summary>
    Public Property [End] As Integer
      Get
        Return two
      End Get
      Set(value As Integer)
        two = value
      End Set
    End Property
    Public Sub New(beg As Integer, [end] As Integer)
      one = beg
      two = [end]
    End Sub
  End Class

  Friend Class PosLen
    Inherits ComparableDuo(Of Integer)
    Public Sub New()
    End Sub
    Public Property Pos As Integer
      Get
        Return one
      End Get
      Set(value As Integer)
        one = value
      End Set
    End Property
    ''' <summary>
    ''' Len is stored as given, and the code does not check that it is non-negative.
    ''' </summary>
    Public Property Len As Integer
      Get
        Return two
      End Get
      Set(value As Integer)
        two = value
      End Set
    End Property
    Public Sub New(pos As Integer, len As Integer)
      one = pos
      two = len
    End Sub
  End Class

End Namespace
