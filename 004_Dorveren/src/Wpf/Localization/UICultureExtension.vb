Imports System.Windows.Markup

Namespace Wpf.Localization

  ''' <summary>
  ''' XAML markup extension that gives the My.Resources string named Key in the interface culture,
  ''' e.g. Header="{loc:UICulture Key=obj_Worksheet}".
  ''' </summary>
  <MarkupExtensionReturnType(GetType(String))>
  <Runtime.InteropServices.ComVisible(False)>
  Public Class UICultureExtension
    Inherits MarkupExtension

    Public Sub New()
    End Sub

    Public Sub New(key As String)
      Me.Key = key
    End Sub

    <ConstructorArgument("key")>
    Public Property Key As String

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
      Return LocalizationHelper.GetString(Key)
    End Function

  End Class

End Namespace
