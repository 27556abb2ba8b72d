Imports System.Globalization
Imports System.Threading

Namespace Wpf.Localization

  ''' <summary>
  ''' Holds the interface culture and tells every listener when it changes: the panes relabel
  ''' themselves and the add-in invalidates its ribbon labels.
  ''' </summary>
  <Runtime.InteropServices.ComVisible(False)>
  Public NotInheritable Class CultureManager

    Private Sub New()
    End Sub

    Public Shared Event UICultureChanged As EventHandler

    Private Shared _UICulture As CultureInfo

    ''' <summary>
    ''' Setting a different culture makes it the thread's UI culture and the culture of
    ''' My.Resources before UICultureChanged is raised, so handlers read the new language.
    ''' </summary>
    Public Shared Property UICulture As CultureInfo
      Get
        Return If(_UICulture, Thread.CurrentThread.CurrentUICulture)
      End Get
      Set(value As CultureInfo)
        If value Is Nothing OrElse value.Equals(_UICulture) Then Return
        _UICulture = value
        Thread.CurrentThread.CurrentUICulture = value
        My.Resources.Culture = value
        RaiseEvent UICultureChanged(Nothing, EventArgs.Empty)
      End Set
    End Property

  End Class

End Namespace
