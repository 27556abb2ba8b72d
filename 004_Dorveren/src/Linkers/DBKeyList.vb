Imports System.Runtime.InteropServices
Imports System.ComponentModel

Namespace Linkers
	#Region "DBKeyList"
	''' <summary> DBKeyList ist die Auflistung der Schlüsselspalten der DB.
	'''  Die Schlüsselspalten können über die «<c>DBKeys</c>»-Eigenschaft manuell
	'''  eingestellt werden oder automatisch ermittelt werden oder beides -
	''' </summary>
	<ComVisible(False)>
	<Browsable(False)>
	<EditorBrowsable(EditorBrowsableState.Never)>
	Public Class DBKeyList : Inherits ObservableCollectionEnhanced(Of DBItem)
		Private ReadOnly _pair As Pair
		Friend Sub New(p As Pair)
			Me._pair = p
		End Sub

		''' <summary>
		''' Does nothing, leaving the current keys in place, while the source has no range. Entries
		''' of sKeys must match a field's Idx text exactly. Entries that match no field are dropped,
		''' and duplicate entries add that field twice.
		''' </summary>
		Friend Sub Build(ByVal sKeys As String)
			If (Me._pair.Source.Range Is Nothing) Then Return
			' Suppressed for the whole rebuild, so Clear and AddRange raise no change notices on
			' the pair one by one.
			Me._pair.PropertyChangedSuppressed = True
			Clear()
			If (Not String.IsNullOrWhiteSpace(sKeys)) Then
				Dim aActive As String() = Split(sKeys, ";")
				Dim aDB = _pair.Source.DBFields
				If (aDB IsNot Nothing) Then
					AddRange(From aa In aActive
					         Join dbi In aDB
					            On aa Equals dbi.Idx.ToString()
					         Select dbi)
				End If
			End If
			Me._pair.PropertyChangedSuppressed = False
		End Sub

		''' <summary>
		'''  The List of DB-fields aggregated into the <see cref="Pair.DBKeys"/> outregister - property.
		'''  <list type="definition">
		'''   <listheader> Elements of the list are: </listheader>
		'''   <item>
		'''    <term>DBItem</term>
		'''    <description>Index of the selected DB-field.</description>
		'''   </item>
		'''  </list>
		''' </summary>
		''' <remarks> These entries <b>are</b> binded to the URs sublist - items.
		''' This must be done per code in the respective link - option dialog. <br/>
		''' </remarks>
		Protected Overrides Sub OnCollectionChanged(e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
			If Not CollectionChangedSuppressed Then
				With Me._pair
					' Writes DBKeys back only when the text differs, so an unchanged list doesn't
					' call the setter again. While CollectionChangedSuppressed is set, neither
					' DBKeys nor listeners are updated.
					If (.DBKeys <> Me.ToString) Then .DBKeys = Me.ToString
				End With
				MyBase.OnCollectionChanged(e)
			End If
		End Sub

		''' <summary>
		''' Gives the same format Build parses. For example, fields with Idx 2 and 5 give "2;5".
		''' </summary>
		Public Overrides Function ToString() As String
			Return If(Me.Count = 0, String.Empty,
			          String.Join(";", From it As DBItem In Me.Items Select it.Idx))
		End Function

		''' <summary>
		''' One key per line, joined with vbLf.
		''' </summary>
		Public Function ToReportString() As String
			Return If(Me.Count = 0, String.Empty,
			          String.Join(vbLf, From it As DBItem In Me.Items Select it.Key))
		End Function

	End Class
	#End Region
End Namespace
