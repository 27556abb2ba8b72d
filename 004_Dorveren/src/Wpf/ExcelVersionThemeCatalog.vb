' Supplies the Actipro theme system with the XAML resource dictionaries matching the running Excel
' major version. The list is built on first access and cached in a shared field. Version 15 maps
' one file to three themes; version 16 maps two files, splitting the colored theme into its own
' dictionary.
Imports System.Reflection
Imports ActiproSoftware.Windows
Imports ActiproSoftware.Windows.Themes

Namespace Wpf
	Friend Class ExcelVersionThemeCatalog
		Inherits ThemeCatalogBase
		Private Shared dictionaryReferences_Renamed As IEnumerable(Of ThemedResourceDictionaryReference)
		Public Overrides ReadOnly Property DictionaryReferences() As IEnumerable(Of ThemedResourceDictionaryReference)
			Get
				If dictionaryReferences_Renamed Is Nothing Then
					Dim basePath As String = ResourceHelper.GetLocationUriStringBase(Assembly.GetExecutingAssembly()) + "Xaml/Resources/"
					Dim excelVersion As Double = xl.VersionNumber
					' Any other version leaves the cache Nothing, so the property returns Nothing
					' and repeats this check on every access.
					Select Case excelVersion
						Case 15 : dictionaryReferences_Renamed = New ThemedResourceDictionaryReference() _
							{
								New ThemedResourceDictionaryReference() With {
									.LocationUri = New Uri(basePath + "Excel15.xaml", UriKind.RelativeOrAbsolute),
									.Themes = "ExcelWhite ExcelLightGray ExcelDarkGray".Split()
								}
							}
						Case 16 : dictionaryReferences_Renamed = New ThemedResourceDictionaryReference() _
							{
								New ThemedResourceDictionaryReference() With {
									.LocationUri = New Uri(basePath + "Excel16.xaml", UriKind.RelativeOrAbsolute),
									.Themes = "ExcelWhite ExcelDarkGray".Split()
								},
								New ThemedResourceDictionaryReference() With {
									.LocationUri = New Uri(basePath + "Excel16colored.xaml", UriKind.RelativeOrAbsolute),
									.Themes = "ExcelColored".Split()
								}
							}
					End Select
				End If
				Return dictionaryReferences_Renamed
			End Get
		End Property
	End Class
End Namespace
