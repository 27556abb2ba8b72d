' Multi-value converter giving Collapsed when the first value is true, the second is 0 or more, or
' a third value is given and equals -1; otherwise Visible.
Imports System.Globalization
Imports System.Windows.Data
Namespace Wpf
Friend Class ComboBoxConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Try
            ' Example: (False, -1) yields Visible, while (False, 2) or (True, -1) yields
            ' Collapsed.
            If CBool(values(0)) Then Return Windows.Visibility.Collapsed
            If CInt(values(1)) > -1 Then Return Windows.Visibility.Collapsed
            If values.Length > 2 AndAlso CInt(values(2)) = -1 Then Return Windows.Visibility.Collapsed
        Catch
        End Try
        Return Windows.Visibility.Visible
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        ' One-way only; binding back throws.
        Throw New System.NotImplementedException()
    End Function
End Class
End Namespace
