' Callback shape for looking up a resource by resx name, key and culture, returned through ByRef.
Imports System.Globalization

Namespace Wpf.Localization
  Friend Delegate Sub GetResourceHandler(resxName As String, key As String, culture As CultureInfo, ByRef o As Object)
End Namespace
