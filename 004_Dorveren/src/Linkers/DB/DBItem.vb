' Holds one database record as an index and a string key, plus internal fields for its type and
' for the indices of a duplicate and an opposite item. Three nested equality comparers let hashed
' collections match items by exact key, by trimmed case-insensitive key, or by index alone. Both
' key comparers treat a Nothing key as an empty string, so a Nothing key and "" match each other.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace Linkers.DB

    ''' <summary>
    ''' Represent DB record
    ''' </summary>
    <ComVisible(False)>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Class DBItem
        Public Key As String
        Public Idx As Integer

        Friend Type As DBItemType
        Friend IdxDupl As Integer
        Friend IdxOppo As Integer

        Sub New(ByVal idx As Integer, ByVal key As String)
            ' Both link indices start at Integer.MaxValue instead of the default 0, so index 0
            ' stays distinct from an unset link.
            IdxDupl = Integer.MaxValue
            IdxOppo = Integer.MaxValue
            Me.Idx = idx
            Me.Key = key
        End Sub

        Public Overrides Function ToString() As String
            ' Right-aligns the index in three characters, so Idx 7 with Key "abc" gives "  7:
            ' abc".
            Return String.Format("{0,3}: {1}", Idx, Key)
        End Function

        ''' <summary>
        ''' Comparer used to compare items keys
        ''' </summary>
        Friend Class KeyCompare
            Implements IEqualityComparer(Of DBItem)
            Public Overloads Function Equals(x As DBItem, y As DBItem) As Boolean Implements IEqualityComparer(Of DBItem).Equals
                Return String.Equals(If(x.Key, String.Empty), If(y.Key, String.Empty))
            End Function
            Public Overloads Function GetHashCode(obj As DBItem) As Integer Implements IEqualityComparer(Of DBItem).GetHashCode
                Return If(obj.Key, String.Empty).GetHashCode
            End Function
        End Class

        ''' <summary>
        ''' Case insensitive comparer used to compare items keys
        ''' </summary>
        Friend Class RelaxedKeyCompare
            Implements IEqualityComparer(Of DBItem)
            Public Overloads Function Equals(x As DBItem, y As DBItem) As Boolean Implements IEqualityComparer(Of DBItem).Equals
                ' Trims before comparing without case, so " Abc " and "aBC" are equal.
                Return String.Equals(If(x.Key, String.Empty).Trim, If(y.Key, String.Empty).Trim, StringComparison.OrdinalIgnoreCase)
            End Function
            Public Overloads Function GetHashCode(obj As DBItem) As Integer Implements IEqualityComparer(Of DBItem).GetHashCode
                ' Hashes the same trimmed key with the matching case-insensitive comparer, so
                ' items that compare equal also hash equally.
                Return StringComparer.OrdinalIgnoreCase.GetHashCode(If(obj.Key, String.Empty).Trim)
            End Function
        End Class

        ''' <summary>
        ''' Comparer used to compare items index
        ''' </summary>
        Friend Class IdxCompare
            Implements IEqualityComparer(Of DBItem)
            Public Overloads Function Equals(x As DBItem, y As DBItem) As Boolean Implements IEqualityComparer(Of DBItem).Equals
                ' Ignores the key entirely, so two items with different keys but the same Idx
                ' count as one.
                Return x.Idx.Equals(y.Idx)
            End Function
            Public Overloads Function GetHashCode(obj As DBItem) As Integer Implements IEqualityComparer(Of DBItem).GetHashCode
                Return obj.Idx.GetHashCode
            End Function
        End Class

    End Class

End Namespace
