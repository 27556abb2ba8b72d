' Handles the theme selector and the reset button on the color grid. Both clear cached brush data,
' then reassign each picker's Purpose so its gallery selection is rebuilt from the stored indexes.
Namespace Wpf
Partial Class ColorGrid

    Private Sub themeSelect_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs) Handles themeSelect.SelectionChanged
        If Me.IsLoaded Then
            CType(Resources("dataBrushes"), ColorGridBrushData).ResetPickersBrushes()
            CType(Resources("dataBrushes"), ColorGridBrushData).ResetSelected()
            For Each cp As ColorPicker In _gridPickers.Children.OfType(Of ColorPicker)
                ' Assigning Purpose to itself runs its setter, which re-reads the stored index and
                ' reselects the matching brush.
                cp.Purpose = cp.Purpose
            Next
        End If
    End Sub

    Private Sub btnReset_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnReset.Click
        ' The stored colors are reset first, so the rebuilt selections read the new indexes.
        My.Globals.sy.Colors.Reset()
        CType(Resources("dataBrushes"), ColorGridBrushData).ResetSelected()
        For Each cp As ColorPicker In _gridPickers.Children.OfType(Of ColorPicker)
            cp.Purpose = cp.Purpose
        Next
    End Sub
End Class
End Namespace
