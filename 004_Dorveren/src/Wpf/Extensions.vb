Imports System.Windows

Namespace Wpf
  Module extensions

    <System.Runtime.CompilerServices.Extension()> Friend Sub SetValueEx(ByVal element As DependencyObject, ByVal [property] As DependencyProperty, ByVal value As Object)
      ' Converts to the property's type under invariant culture before SetValue, so the result
      ' does not depend on the user's locale.
      Dim uvc As New UniversalValueConverter : Dim u = uvc.Convert(value, [property].PropertyType, Nothing, Globalization.CultureInfo.InvariantCulture)
      element.SetValue([property], u)
    End Sub

  End Module
End Namespace
