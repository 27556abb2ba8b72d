' Diff pairs an Operation with a piece of text as a read-only value whose equality and hash depend
' on both parts. Code that produces or checks difference results can compare and hash Diff
' instances as values, and ToString gives a fixed-width form for display.
Namespace Differencing

    ''' <summary>
    ''' Represents a single difference result.
    ''' </summary>
  <Runtime.InteropServices.ComVisible(False)> _
  <System.ComponentModel.Browsable(False)> _
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
  Public Class Diff

        Public ReadOnly Property Type() As Operation
            Get
                Return _Type
            End Get
        End Property
        ''' <summary>
        ''' Set only by the constructor, so a Diff never changes after creation.
        ''' </summary>
        Private _Type As Operation

        Public ReadOnly Property Text() As String
            Get
                Return _Text
            End Get
        End Property
        Private _Text As String

        ''' <summary>
        ''' Constructor.  Initializes the diff with a value.
        ''' </summary>
        Public Sub New(type As Operation, text As String)
            _Type = type
            _Text = text
        End Sub

        ''' <summary>
        ''' Display the operation and text of this diff.
        ''' </summary>
        ''' <returns></returns>
        Public Overrides Function ToString() As String
            ' The ",6" pads the operation name on the left to at least six characters, so short
            ' names line up in listings.
            Return String.Format("Diff({0,6},""{1}"")", _Type.ToString(), _Text)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            ' Returns False for Nothing or for any object that is not a Diff, so the typed
            ' overload is only reached with a real Diff.
            Return TypeOf obj Is Diff AndAlso Equals(DirectCast(obj, Diff))
        End Function

        Public Overloads Function Equals(other As Diff) As Boolean
            ' Expects other to be non-Nothing, because reading other.Type would otherwise throw.
            Return other.Type = _Type AndAlso other.Text = _Text
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Text that is Nothing adds 0 to the hash instead of calling GetHashCode on a null
            ' reference.
            Return HashIt(_Type, If(_Text Is Nothing, 0, _Text.GetHashCode()))
        End Function
    End Class
End Namespace
