Imports System.Runtime.InteropServices

''' <summary>The source side of a result.</summary>
<Serializable()> <ComVisible(False)>
Public Class ResultSource : Inherits ResultSide

    Public Sub New(res As IResult, value As Object, isFormula As Boolean)
        MyBase.New(res, value, isFormula)
    End Sub

    ''' <summary>
    ''' Always SideID.src, whatever value or formula flag the side was built with; ResultTarget
    ''' differs only in returning SideID.tgt.
    ''' </summary>
    Public Overrides ReadOnly Property ID As SideID
        Get
            Return SideID.src
        End Get
    End Property

End Class
