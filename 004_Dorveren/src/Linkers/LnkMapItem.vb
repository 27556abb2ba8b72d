' A map item that pairs a row line with a column line. Its ID is fixed at lnk, and its range is
' the area at those lines' positions and lengths on the requested side.
Imports System.Runtime.InteropServices
Imports SideID = Dorveren.SideID

Namespace Linkers
	<ComVisible(False)>
	Friend Class LnkMapItem : Inherits MapItem
		Friend Sub New(lst As MapList, row As Base.Line, col As Base.Line)
			MyBase.New(lst, row, col)
		End Sub

		Friend Overrides ReadOnly Property ID() As SideID
			Get
				Return SideID.lnk
			End Get
		End Property

		Default Friend Overrides ReadOnly Property Rng(sideId As SideID) As Microsoft.Office.Interop.Excel.Range
			Get
				' Unlike row and column items, nothing here is clamped to a maximum or raised to a
				' minimum.
				Return GetArea(lst.rng(sideId), row.pos(sideId), col.pos(sideId), row.len(sideId), col.len(sideId))
			End Get
		End Property

		Friend Overrides ReadOnly Property Len(sideId As SideID) As Integer
			Get
				' This is -1 for every side; the area's size comes from row.len and col.len
				' instead.
				Return -1
			End Get
		End Property
	End Class
End Namespace
