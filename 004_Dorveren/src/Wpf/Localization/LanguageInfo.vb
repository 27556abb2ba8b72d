' Holds one language as three strings: an ISO code, its native name and its English name, all set
' together by the constructor.
Imports System.Resources
Imports System.Runtime.InteropServices

Namespace Wpf.Localization

  <ComVisible(False)>
  Public Structure LanguageInfo
    Public Property ISO As String
    Public Property Native As String
    Public Property English As String

    Public Sub New(iso As String, native As String, english As String)
      Me.ISO = iso
      Me.Native = native
      Me.English = english
    End Sub
  End Structure

End Namespace
