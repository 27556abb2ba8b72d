' Collection base that tracks whether its contents changed since the last Reset and can silence
' collection-changed notifications. Each collection-changed notification passes through the
' OnCollectionChanged override, which updates IsDirty before handing the event to
' ObservableCollection. AddRange uses the suppression flag to add many items and then raises a
' single Reset.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
<ComVisible(False), Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
Public MustInherit Class ObservableCollectionEnhanced(Of T)
    Inherits ObservableCollection(Of T)

    '+---------------------------------------------------------------------------------+
    '| Collection Changed Events
    '+---------------------------------------------------------------------------------+

    Private _CollectionChangedSuppressed As Boolean
    <XmlIgnore()>
    Public Property CollectionChangedSuppressed As Boolean
        Get
            Return _CollectionChangedSuppressed
        End Get
        Set(value As Boolean)
            _CollectionChangedSuppressed = value
        End Set
    End Property

	'+---------------------------------------------------------------------------------+
	'| Is Dirty Events
	'+---------------------------------------------------------------------------------+

	Private _IsDirty As Boolean
	<XmlIgnore()>
	Public Property IsDirty As Boolean
		Get
			Return _IsDirty
		End Get
		Set(value As Boolean)
			' PropertyChanged for IsDirty is raised only on a real change, so setting the same
			' state again stays silent.
			If _IsDirty <> value Then
				_IsDirty = value
				OnPropertyChanged()
			End If
		End Set
	End Property

	<DebuggerStepThrough>
    Protected Friend Overloads Sub OnCollectionChanged(a As NotifyCollectionChangedAction)
        ' The action-only NotifyCollectionChangedEventArgs constructor accepts only Reset, so this
        ' overload suits Reset notifications.
        OnCollectionChanged(New NotifyCollectionChangedEventArgs(a))
    End Sub

    <DebuggerStepThrough>
    Protected Overrides Sub OnCollectionChanged(e As NotifyCollectionChangedEventArgs)
        ' While suppressed, IsDirty is left unchanged and the base event is not raised, so the
        ' notification is lost rather than deferred.
        If Not CollectionChangedSuppressed Then
            Select Case e.Action
                ' Reset marks the collection clean, and every other action, such as Add, Remove,
                ' Replace or Move, marks it dirty.
                Case Is = NotifyCollectionChangedAction.Reset
                    IsDirty = False
                Case Else
                    IsDirty = True
            End Select
            MyBase.OnCollectionChanged(e)
        End If
    End Sub

	<DebuggerStepThrough>
    Protected Friend Sub AddRange(collection As System.Collections.IEnumerable)
        CollectionChangedSuppressed = True
        ' Each Add still runs through the OnCollectionChanged override, but the flag set above
        ' silences it.
        For Each i In collection
            Add(i)
        Next
        CollectionChangedSuppressed = False
        ' Listeners get one Reset instead of one Add per item. Because Reset clears IsDirty, a
        ' collection filled by AddRange reads as not dirty afterwards.
        OnCollectionChanged(NotifyCollectionChangedAction.Reset)
		OnPropertyChanged(NameOf(Count))
	End Sub

	'+---------------------------------------------------------------------------------+
	'| Property Changed Events
	'+---------------------------------------------------------------------------------+

	<System.Diagnostics.DebuggerStepThrough()>
	Protected Friend Sub OnPropertyChanged(<CallerMemberName> Optional propname As String = vbNullString)
		' Forwards to ObservableCollection's protected OnPropertyChanged, which raises
		' PropertyChanged. Without an argument the caller's member name is used, which the IsDirty
		' setter relies on.
		MyBase.OnPropertyChanged(New PropertyChangedEventArgs(propname))
	End Sub

End Class
