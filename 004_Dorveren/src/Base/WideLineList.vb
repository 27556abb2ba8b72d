' A list of WideLine records whose Add overload builds each one from source and target positions
' and lengths, a LineType and a hit count.
Imports System.Collections.Generic

Namespace Base
<Serializable(), DebuggerDisplay("Count:{Count}")> Friend Class WideLineList
    Inherits List(Of WideLine)

#Region "Methods"

    Public Overloads Sub Add(ByVal sPos As Int32, ByVal tPos As Int32, ByVal sLen As Int32, ByVal tLen As Int32, ByVal type As LineType, ByVal hits As Int32)
        MyBase.Add(New WideLine(sPos, tPos, sLen, tLen, type, hits))
    End Sub

#End Region   'Methods

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region   'Constructor

End Class
End Namespace
