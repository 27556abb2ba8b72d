' Gives the Actipro theme system three button resource dictionaries from this assembly, each tied
' to themes by name. ButtonWhite serves ExcelWhite and LicenseWhite, ButtonLight serves
' ExcelLightGray, and ButtonDark serves ExcelDarkGray.
Imports System.Collections.Generic
Imports System.Reflection
Imports ActiproSoftware.Windows
Imports ActiproSoftware.Windows.Themes

Namespace Wpf

  ''' <summary>
  ''' Represents a theme catalog for theme contributors whose assemblies cannot be analyzed via
  ''' reflection whether or not theme assets are provided.
  ''' </summary>
  Friend Class ExcelTintThemeCatalog : Inherits ThemeCatalogBase
      Public Overrides ReadOnly Property DictionaryReferences() As IEnumerable(Of ThemedResourceDictionaryReference)
          Get
              ' The array is built on the first read and cached in a Shared field, so every
              ' instance returns the same references.
              If dictionaryReferences_Renamed Is Nothing Then
                  ' The base comes from this assembly's location, so each XAML path resolves under
                  ' UI/Xaml/Resources inside it.
                  Dim baseUri As String = ResourceHelper.GetLocationUriStringBase(GetType(ExcelTintThemeCatalog).[Assembly]) & "UI/Xaml/Resources/"
                  ' Split() with no arguments breaks on whitespace, so "ExcelWhite LicenseWhite"
                  ' maps one dictionary to two themes.
                  dictionaryReferences_Renamed = New ThemedResourceDictionaryReference() {New ThemedResourceDictionaryReference() With {.LocationUri = New Uri(baseUri & "ButtonWhite.xaml", UriKind.RelativeOrAbsolute), .Themes = "ExcelWhite LicenseWhite".Split()}, New ThemedResourceDictionaryReference() With {.LocationUri = New Uri(baseUri & "ButtonLight.xaml", UriKind.RelativeOrAbsolute), .Themes = "ExcelLightGray".Split()}, New ThemedResourceDictionaryReference() With {.LocationUri = New Uri(baseUri & "ButtonDark.xaml", UriKind.RelativeOrAbsolute), .Themes = "ExcelDarkGray".Split()}}
              End If

              Return dictionaryReferences_Renamed
          End Get
      End Property

      Private Shared dictionaryReferences_Renamed As IEnumerable(Of ThemedResourceDictionaryReference)
    End Class

End Namespace
