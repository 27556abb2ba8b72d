Imports System.Reflection
Imports ActiproSoftware.Windows
Imports ActiproSoftware.Windows.Themes

Namespace Wpf
	''' <summary>
	''' Supplies the button-style resource dictionaries for several Excel-style themes, mapping each
	''' XAML file under the executing assembly's Xaml/Resources folder to the theme names it applies
	''' to, and holds that array in a shared field after the first property read.
	''' </summary>
	Friend Class ExcelButtonOverridesThemeCatalog
		Inherits ThemeCatalogBase
		Private Shared dictionaryReferences_Renamed As IEnumerable(Of ThemedResourceDictionaryReference)
		''' <summary>
		''' Built once and shared. The white button styles also serve LicenseWhite, and ExcelColored
		''' has no override.
		''' </summary>
		Public Overrides ReadOnly Property DictionaryReferences() As IEnumerable(Of ThemedResourceDictionaryReference)
			Get
				If dictionaryReferences_Renamed Is Nothing Then
					' Each dictionary's file name is appended to this assembly-based location
					' string.
					Dim basePath As String = ResourceHelper.GetLocationUriStringBase(Assembly.GetExecutingAssembly()) + "Xaml/Resources/"
					' Split() with no arguments splits on whitespace, so "ExcelWhite LicenseWhite"
					' gives two theme names and each single name gives a one-element array.
					dictionaryReferences_Renamed = New ThemedResourceDictionaryReference() _
						{
							New ThemedResourceDictionaryReference() With {
								.LocationUri = New Uri(basePath + "ButtonWhite.xaml", UriKind.RelativeOrAbsolute),
								.Themes = "ExcelWhite LicenseWhite".Split()
							},
							New ThemedResourceDictionaryReference() With {
								.LocationUri = New Uri(basePath + "ButtonLight.xaml", UriKind.RelativeOrAbsolute),
								.Themes = "ExcelLightGray".Split()
							},
							New ThemedResourceDictionaryReference() With {
								.LocationUri = New Uri(basePath + "ButtonDark.xaml", UriKind.RelativeOrAbsolute),
								.Themes = "ExcelDarkGray".Split()
							}
						}
				End If
				Return dictionaryReferences_Renamed
			End Get
		End Property
	End Class
End Namespace
