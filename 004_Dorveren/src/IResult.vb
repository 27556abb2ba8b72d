' A comparison result exposes its identity, references, type, two sides, status and count. It can
' select itself, update the side given by an ID, and return a Boolean from Filter for given
' settings.
Imports System.Runtime.InteropServices

<ComVisible(False)>
Public Interface IResult
  ReadOnly Property ID As SideID
  ReadOnly Property Refs As RefPair
  ReadOnly Property Type As ResultType
  ReadOnly Property Source As ResultSide
  ReadOnly Property Target As ResultSide
  ReadOnly Property Status As ResultStatus
  ReadOnly Property Count As Integer
  Sub DoSelect()
  Sub DoUpdate(idToUpdate As SideID)
  Function Filter(settings As Settings) As Boolean
  Function ToString() As String
End Interface
