' A map item for a column span on one side, built without a row line. The indexer returns whole
' columns of the list's range for the requested side, and Len returns the column line's length for
' that side.
Imports System.Runtime.InteropServices
Imports SideID = Dorveren.SideID
Imports Range = Microsoft.Office.Interop.Excel.Range

Namespace Linkers
	<ComVisible(False)>
	Friend Class ColMapItem : Inherits MapItem
		Private _ID As SideID
		Friend Sub New(lst As MapList, col As Base.Line, sideId As SideID)
			MyBase.New(lst, Nothing, col)
			_ID = sideId
		End Sub

		Friend Overrides ReadOnly Property ID() As SideID
			Get
				Return _ID
			End Get
		End Property

		Default Friend Overrides ReadOnly Property Rng(sideId As SideID) As Range
			Get
				' The start is clamped to colMax and the count raised to at least 1. For example,
				' pos 12, colMax 10 and len 0 give start 10 and count 1.
				Return GetCols(lst.rng(sideId), Math.Min(col.pos(sideId), lst.colMax(sideId)), Math.Max(1, col.len(sideId)))
			End Get
		End Property

		Friend Overrides ReadOnly Property Len(sideId As SideID) As Integer
			Get
				Return col.len(sideId)
			End Get
		End Property
	End Class
End Namespace
