' Base class for objects that report property changes through INotifyPropertyChanged. It includes
' a switch that silences those notifications, and it derives from StandardOleMarshalObject.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.ComponentModel
<ComVisible(False), Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
Public MustInherit Class ObservableBase
	Inherits System.Runtime.InteropServices.StandardOleMarshalObject
	Implements INotifyPropertyChanged

	Public Event PropertyChanged As PropertyChangedEventHandler _
			Implements INotifyPropertyChanged.PropertyChanged

	Private _PropertyChangedSuppressed As Boolean
	<Xml.Serialization.XmlIgnore>
	Public Property PropertyChangedSuppressed As Boolean
		Get
			Return _PropertyChangedSuppressed
		End Get
		Set(value As Boolean)
			_PropertyChangedSuppressed = value
		End Set
	End Property

	Public Sub OnPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = vbNullString)
		' Suppressed notifications are dropped, not queued. When a property setter calls this
		' without an argument, the compiler supplies that property's name.
		If Not PropertyChangedSuppressed Then
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
		End If
	End Sub

End Class
