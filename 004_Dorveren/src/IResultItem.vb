' Contract for a result entry: read-only identity, type, side and status properties, plus methods
' to select it, update one side with optional notification, test it against Settings and render it
' as text.
Imports Dorveren.Linkers
Imports System.Runtime.InteropServices
<ComVisible(False)> _
Public Interface IResultItem
    ReadOnly Property sid As SideID
    ReadOnly Property Refs As RefPair

    ReadOnly Property Type As ResultType
    ReadOnly Property Source As ResultSide
    ReadOnly Property Target As ResultSide
    ReadOnly Property Status As ResultStatus
    ReadOnly Property Count As Integer
    Sub DoSelect()
    Sub DoUpdate(idToUpdate As SideID, Optional notify As Boolean = False)
    Function Filter(ByRef s As Settings) As Boolean
    Function ToString() As String
End Interface
