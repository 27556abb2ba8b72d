' A map item for a row span on one side, built without a column line. The indexer returns whole
' rows of the list's range for the requested side, and Len returns the row line's length for that
' side.
Imports System.Runtime.InteropServices
Imports SideID = Dorveren.SideID
Imports Range = Microsoft.Office.Interop.Excel.Range

Namespace Linkers
	<ComVisible(False)>
	Friend Class RowMapItem : Inherits MapItem
		Private _ID As SideID
		Friend Sub New(lst As MapList, row As Base.Line, sideId As SideID)
			MyBase.New(lst, row, Nothing)
			_ID = sideId
		End Sub

		Friend Overrides ReadOnly Property ID() As SideID
			Get
				Return Me._ID
			End Get
		End Property

		Default Friend Overrides ReadOnly Property Rng(sideId As SideID) As Range
			Get
				' The start is clamped to rowMax and the count raised to at least 1. For example,
				' pos 8, rowMax 5 and len 0 give start 5 and count 1.
				Return GetRows(lst.rng(sideId), Math.Min(row.pos(sideId), lst.rowMax(sideId)), Math.Max(1, row.len(sideId)))
			End Get
		End Property

		Friend Overrides ReadOnly Property Len(sideId As SideID) As Integer
			Get
				Return row.len(sideId)
			End Get
		End Property
	End Class
End Namespace
