' Provides WPF extension helpers. One sets a dependency property after converting the value to the
' property's type, and the other finds the ScrollViewer inside a DataGrid.
Imports System.Windows

Namespace Wpf
  Module extensions

    <System.Runtime.CompilerServices.Extension()> Friend Sub SetValueEx(ByVal element As DependencyObject, ByVal [property] As DependencyProperty, ByVal value As Object)
      ' The converter receives the property's declared type and the invariant culture rather than
      ' the current one.
      Dim uvc As New UniversalValueConverter : Dim u = uvc.Convert(value, [property].PropertyType, Nothing, Globalization.CultureInfo.InvariantCulture)
      element.SetValue([property], u)
    End Sub

    ''' <summary>
    ''' The ScrollViewer inside a DataGrid's template, or Nothing before the template is applied.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Friend Function GetScrollViewer(ByVal grid As Controls.DataGrid) As Controls.ScrollViewer
      If Media.VisualTreeHelper.GetChildrenCount(grid) = 0 Then Return Nothing
      ' If the first child of the template is not a Decorator, TryCast and ?. return Nothing
      ' instead of throwing.
      Dim border = TryCast(Media.VisualTreeHelper.GetChild(grid, 0), Controls.Decorator)
      Return TryCast(border?.Child, Controls.ScrollViewer)
    End Function

  End Module
End Namespace
