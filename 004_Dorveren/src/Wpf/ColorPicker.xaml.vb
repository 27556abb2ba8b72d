' Implements one color picker: a popup gallery of the grid's picker brushes, bound to a single
' ColorPurpose. Setting Purpose selects the brush whose index is stored for that purpose. Choosing
' a gallery item writes that item's index back to storage, and a click closes the popup. The
' DataContext must be a ColorGridBrushData for either direction to work.
Imports System.Windows
Imports System.Windows.Media

Namespace Wpf
Partial Class ColorPicker
    ''' <summary>
    ''' The default is Required. Changes go through OnPurposeChanged into the CLR Purpose property,
    ''' so values set in XAML run the same selection logic.
    ''' </summary>
    Public Shared PurposeProperty As DependencyProperty = DependencyProperty.Register("Purpose", GetType(ColorMap.ColorPurpose), GetType(ColorPicker), New FrameworkPropertyMetadata(ColorMap.ColorPurpose.Required, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf OnPurposeChanged))

    Private Shared Sub OnPurposeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, ColorPicker).Purpose = CType(e.NewValue, ColorMap.ColorPurpose)
    End Sub

    Private _purpose As ColorMap.ColorPurpose

    Public Property Purpose As ColorMap.ColorPurpose
        Get
            Return _purpose
        End Get
        Set(value As ColorMap.ColorPurpose)
            _purpose = value
            ' Without a data context there is no brush list, so only the purpose is recorded.
            If Me.DataContext IsNot Nothing Then
                Dim idx As Integer = My.Globals.sy.Colors.SelectedIndex(_purpose)
                If idx >= 0 Then
                    ' Setting SelectedItem raises SelectedItemChanged, which writes the same index
                    ' back to storage.
                    cpGallery.SelectedItem = (CType(Me.DataContext, ColorGridBrushData)).PickerBrushes(idx)
                Else cpGallery.SelectedItem = Nothing
                End If
            End If

        End Set
    End Property

    Private Sub cpGallery_ItemClick(sender As Object, e As ActiproSoftware.Windows.ObjectItemRoutedEventArgs) Handles cpGallery.ItemClick
        If puPicker.IsPopupOpen Then puPicker.IsPopupOpen = False
    End Sub

    Private Sub cpGallery_PreviewClick(sender As Object, e As ActiproSoftware.Windows.Controls.Ribbon.Controls.ExecuteRoutedEventArgs) Handles cpGallery.PreviewClick
        If puPicker.IsPopupOpen Then puPicker.IsPopupOpen = False
    End Sub

    Private Sub cpGallery_PreviewMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles cpGallery.PreviewMouseDown
        ' Selects the item under the pointer directly and marks the event handled, which stops the
        ' gallery's own mouse handling.
        If Me.cpGallery.ActiveItem IsNot Nothing Then Me.cpGallery.SelectedItem = Me.cpGallery.ActiveItem

        If puPicker.IsPopupOpen Then puPicker.IsPopupOpen = False
        e.Handled = True
    End Sub

    Private Sub cpGallery_SelectedItemChanged(sender As Object, e As ActiproSoftware.Windows.ObjectPropertyChangedRoutedEventArgs) Handles cpGallery.SelectedItemChanged
        ' IndexOf returns -1 for Nothing or for a brush not in the current list, which stores no
        ' color. For example, choosing the fifth brush stores 4.
        Dim idx As Integer = CType(Me.DataContext, ColorGridBrushData).PickerBrushes.IndexOf(CType(Me.cpGallery.SelectedItem, SolidColorBrush))
        My.Globals.sy.Colors.SelectedIndex(_purpose) = idx
        e.Handled = True
    End Sub

    Private Sub btnNoColor_Click(sender As Object, e As ActiproSoftware.Windows.Controls.Ribbon.Controls.ExecuteRoutedEventArgs) Handles btnNoColor.Click
        ' Clearing the selection raises SelectedItemChanged, which stores -1 for this purpose.
        cpGallery.SelectedItem = Nothing
    End Sub

End Class
End Namespace
