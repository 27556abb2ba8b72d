' A header field named by Key at column position Idx. It carries three equality comparers for LINQ
' set operations and joins: exact key, relaxed key and position.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace Linkers
    <ComVisible(False)>
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    <Browsable(False)>
    Public Class DBItem
        Public Key As String
        Public Idx As Integer
        Friend Type As DBItemType
        Friend IdxDupl As Integer = Integer.MaxValue
        Friend IdxOppo As Integer = Integer.MaxValue

        Public Sub New(idx As Integer, key As String)
            Me.Idx = idx
            Me.Key = key
        End Sub

        ''' <summary>
        ''' The index is right-aligned in three characters, so item 7 named Qty prints as "  7:
        ''' Qty".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0,3}: {1}", Idx, Key)
        End Function

        Friend Class KeyCompare
            Implements IEqualityComparer(Of DBItem)

            ''' <summary>
            ''' A Nothing key counts as an empty string, so it equals "". Otherwise keys must match
            ''' exactly, case included.
            ''' </summary>
            Public Overloads Function Equals(x As DBItem, y As DBItem) As Boolean Implements IEqualityComparer(Of DBItem).Equals
                Return String.Equals(If(x.Key, String.Empty), If(y.Key, String.Empty))
            End Function

            Public Overloads Function GetHashCode(obj As DBItem) As Integer Implements IEqualityComparer(Of DBItem).GetHashCode
                Return (If(obj.Key, String.Empty)).GetHashCode()
            End Function
        End Class

        Friend Class RelaxedKeyCompare
            Implements IEqualityComparer(Of DBItem)

            ''' <summary>
            ''' Keys match after trimming and ignoring case by ordinal rules, so " Qty" equals
            ''' "QTY".
            ''' </summary>
            Public Overloads Function Equals(x As DBItem, y As DBItem) As Boolean Implements IEqualityComparer(Of DBItem).Equals
                Return String.Equals(If(x.Key, String.Empty).Trim(), If(y.Key, String.Empty).Trim(), StringComparison.OrdinalIgnoreCase)
            End Function

            ''' <summary>
            ''' The hash applies the same trim and case rule as Equals, which Join and Intersect
            ''' need to find equal items.
            ''' </summary>
            Public Overloads Function GetHashCode(obj As DBItem) As Integer Implements IEqualityComparer(Of DBItem).GetHashCode
                Return StringComparer.OrdinalIgnoreCase.GetHashCode((If(obj.Key, String.Empty)).Trim())
            End Function
        End Class

        Friend Class IdxCompare
            Implements IEqualityComparer(Of DBItem)

            ''' <summary>
            ''' Only positions are compared, so two items with different keys at the same Idx are
            ''' equal.
            ''' </summary>
            Public Overloads Function Equals(x As DBItem, y As DBItem) As Boolean Implements IEqualityComparer(Of DBItem).Equals
                Return x.Idx.Equals(y.Idx)
            End Function

            Public Overloads Function GetHashCode(obj As DBItem) As Integer Implements IEqualityComparer(Of DBItem).GetHashCode
                Return obj.Idx.GetHashCode()
            End Function
        End Class
    End Class
End Namespace
