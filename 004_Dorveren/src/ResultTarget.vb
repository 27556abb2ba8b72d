Imports System.Runtime.InteropServices

''' <summary>The target side of a result.</summary>
<Serializable()> <ComVisible(False)>
Public Class ResultTarget : Inherits ResultSide

    Public Sub New(res As IResult, value As Object, isFormula As Boolean)
        MyBase.New(res, value, isFormula)
    End Sub

    ''' <summary>
    ''' Always SideID.tgt; the class adds nothing else to ResultSide beyond passing its constructor
    ''' arguments on.
    ''' </summary>
    Public Overrides ReadOnly Property ID As SideID
        Get
            Return SideID.tgt
        End Get
    End Property

End Class
