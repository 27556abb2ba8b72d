Namespace Wpf.Localization

  ''' <summary>
  ''' Reads a string of My.Resources in the interface culture.
  ''' </summary>
  <Runtime.InteropServices.ComVisible(False)>
  Friend NotInheritable Class LocalizationHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A key with no string returns the key itself, so a missing resource shows as its name.
    ''' </summary>
    Friend Shared Function GetString(key As String) As String
      If String.IsNullOrEmpty(key) Then Return key
      Return If(My.Resources.ResourceManager.GetString(key, CultureManager.UICulture), key)
    End Function

  End Class

End Namespace
