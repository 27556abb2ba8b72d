' ComboBox with type-ahead filtering over its items. While the drop-down is open, typed characters
' gather in a prefix, and a filter on the source's default collection view keeps only items whose
' Name starts with that prefix, ignoring case. Delete-like keys clear the prefix, Back or Left
' shortens it, and Tab closes the list. When the list is closed, Up and Down open it. The filter
' is attached whenever ItemsSource changes, and the prefix is reset each time the drop-down opens
' or closes.
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Threading
Imports System.Runtime.InteropServices

Namespace Wpf
<ComVisible(False)> _
<EditorBrowsable(EditorBrowsableState.Never)> _
<Browsable(False)>
Public Class FilteredComboBox
    Inherits ComboBox

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The typed prefix; it only grows while the drop-down is open.
    ''' </summary>
    Private input As String = String.Empty

    Public Sub InvokeEvents()
        ' Invoking an empty action at ContextIdle blocks until the dispatcher has run its pending
        ' work of higher priority, such as layout and input.
        Dispatcher.Invoke(Sub() Return, DispatcherPriority.ContextIdle)
    End Sub

    Friend ReadOnly Property View As ICollectionView
        Get
            ' GetDefaultView gives the shared default view for the source, so the filter applies
            ' wherever that view is shown.
            Return If(Me.ItemsSource Is Nothing, Nothing, System.Windows.Data.CollectionViewSource.GetDefaultView(Me.ItemsSource))
        End Get
    End Property

    Public Shared ReadOnly DropDownOnFocusProperty As DependencyProperty = _
 DependencyProperty.Register("DropDownOnFocus", GetType(Boolean), _
 GetType(FilteredComboBox), New UIPropertyMetadata(False))
    Public Property DropDownOnFocus() As Boolean
        <DebuggerStepThrough()> _
        Get
            Return CBool(GetValue(DropDownOnFocusProperty))
        End Get
        <DebuggerStepThrough()> _
        Set(ByVal value As Boolean)
            SetValue(DropDownOnFocusProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Clearing and refreshing before opening means the list always opens unfiltered.
    ''' </summary>
    Protected Overrides Sub OnDropDownOpened(e As EventArgs)
        input = String.Empty
        RefreshFilter()
        MyBase.OnDropDownOpened(e)
        InvokeEvents()
    End Sub
    Protected Overrides Sub OnDropDownClosed(e As EventArgs)
        input = String.Empty
        MyBase.OnDropDownClosed(e)
    End Sub


    Protected Overrides Sub OnGotFocus(ByVal e As RoutedEventArgs)
        InvokeEvents()
        MyBase.OnGotFocus(e)
        InvokeEvents()
        ' Keyboard focus is taken before opening; if opening fails, the prefix is reset and the
        ' filter reapplied.
        If DropDownOnFocus AndAlso Not IsDropDownOpen Then
            Try
                Keyboard.Focus(Me)
                IsDropDownOpen = True
            Catch ex As Exception
                input = String.Empty
                RefreshFilter()
            End Try
        End If
        ' Marks the focus event handled so it goes no further.
        e.Handled = True
    End Sub

    Friend Sub RefreshFilter()

        Try
            If View IsNot Nothing Then
                View.Refresh()
                ' Refresh reruns FilterPredicate over every item; focus is reclaimed so keystrokes
                ' keep arriving here, and any failure is ignored.
                Keyboard.Focus(Me)
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Function FilterPredicate(value As Object) As Boolean
        ' Null items are always hidden; an empty prefix shows everything else. With prefix "sh",
        ' "Sheet1" and "SHEETS" both pass.
        If value Is Nothing Then Return False
        If input.Length = 0 Then Return True
        ' DirectCast requires every item to be a SheetSide.
        Return DirectCast(value, Dorveren.SheetSide).Name.ToLowerInvariant.StartsWith(input.ToLowerInvariant)
    End Function

    Protected Overrides Sub OnItemsSourceChanged(oldValue As System.Collections.IEnumerable, newValue As System.Collections.IEnumerable)
        ' The old view loses its filter so it no longer consults this control; the new view gets
        ' the filter before the base class takes the source.
        Dim views(1) As ICollectionView
        If oldValue IsNot Nothing Then
            views(0) = CollectionViewSource.GetDefaultView(oldValue)
            If views(0) IsNot Nothing Then views(0).Filter = Nothing
        End If
        If newValue IsNot Nothing Then
            views(1) = CollectionViewSource.GetDefaultView(newValue)
            If views(1) IsNot Nothing Then views(1).Filter = AddressOf FilterPredicate
        End If
        MyBase.OnItemsSourceChanged(oldValue, newValue)
    End Sub
    Private Sub Control_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        Dim doRefresh As Boolean
        If (MyBase.IsDropDownOpen) Then
            Select Case e.Key
                ' These keys empty the prefix and clear the selection; the view is refreshed only
                ' if there was a prefix.
                Case Key.Delete, Key.Clear, Key.Escape, System.Windows.Input.Key.OemClear, System.Windows.Input.Key.Cancel
                    e.Handled = True
                    doRefresh = input.Length > 0
                    If doRefresh Then input = String.Empty
                    If SelectedIndex > -1 Then SelectedIndex = -1
                ' Drops the last character, so "she" becomes "sh"; with an empty prefix nothing
                ' changes.
                Case Key.Back, Key.Left
                    e.Handled = True
                    doRefresh = input.Length > 0
                    If doRefresh Then input = input.Substring(0, input.Length - 1)
                Case System.Windows.Input.Key.Tab, System.Windows.Input.Key.OemBackTab
                    e.Handled = True
                    MyBase.IsDropDownOpen = False
            End Select
            If doRefresh Then RefreshFilter()
        Else
            Select Case e.Key
                ' With the list closed, the arrows open it instead of moving the selection.
                Case System.Windows.Input.Key.Up, System.Windows.Input.Key.Down
                    e.Handled = True
                    MyBase.IsDropDownOpen = True
            End Select
        End If
    End Sub
    Private Sub Control_PreviewTextInput(sender As Object, e As System.Windows.Input.TextCompositionEventArgs) Handles Me.PreviewTextInput
        If MyBase.IsDropDownOpen AndAlso (e.Text IsNot Nothing) AndAlso (e.Text.Length > 0) Then
            input += e.Text
            RefreshFilter()
            ' Items reflects the filtered view. If a new character leaves no match, it is removed
            ' again and a beep sounds; "sh" plus "x" with no match returns to "sh".
            If Items.Count = 0 AndAlso input.Length > 0 Then
                input = input.Substring(0, input.Length - 1)
                RefreshFilter()
                Beep()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a synthetic KeyDown for the key and pushes it through the input manager; does nothing
    ''' without a primary keyboard and active source.
    ''' </summary>
    Private Shared Sub Send(ByVal key As Key)
        If (Keyboard.PrimaryDevice IsNot Nothing) AndAlso (Keyboard.PrimaryDevice.ActiveSource IsNot Nothing) Then
            Dim args As New KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, key) With _
                {.RoutedEvent = Keyboard.KeyDownEvent}
            InputManager.Current.ProcessInput(args)
        End If
    End Sub
End Class
End Namespace
