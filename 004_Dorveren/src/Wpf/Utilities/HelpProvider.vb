Imports System.Windows
Imports System.Windows.Input

Namespace Wpf.Utilities

  ''' <summary>
  ''' Attaches a help topic to an element. F1 (ApplicationCommands.Help) on an element opens the
  ''' help page of the nearest topic from the focused element up to that element.
  ''' </summary>
  <Runtime.InteropServices.ComVisible(False)>
  Friend NotInheritable Class HelpProvider

    Private Sub New()
    End Sub

    Public Shared ReadOnly HelpTopicProperty As DependencyProperty =
      DependencyProperty.RegisterAttached("HelpTopic", GetType(String), GetType(HelpProvider), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.Inherits))

    Public Shared Function GetHelpTopic(element As DependencyObject) As String
      Return CStr(element.GetValue(HelpTopicProperty))
    End Function

    Public Shared Sub SetHelpTopic(element As DependencyObject, topic As String)
      element.SetValue(HelpTopicProperty, topic)
      Dim uie As UIElement = TryCast(element, UIElement)
      If uie Is Nothing Then Return
      ' One binding per element, however often its topic is set.
      If uie.CommandBindings.OfType(Of CommandBinding).Any(Function(cb) cb.Command Is ApplicationCommands.Help) Then Return
      uie.CommandBindings.Add(New CommandBinding(ApplicationCommands.Help, AddressOf OnHelp))
    End Sub

    Private Shared Sub OnHelp(sender As Object, e As ExecutedRoutedEventArgs)
      ' The topic is inherited, so the source of the command carries the nearest one.
      Dim topic As String = GetHelpTopic(If(TryCast(e.OriginalSource, DependencyObject), CType(sender, DependencyObject)))
      If String.IsNullOrEmpty(topic) Then Return
      Dim site As String = If(My.Globals.sy.UILanguage.Equals("de", StringComparison.OrdinalIgnoreCase),
                              "https://hilfe11.docs.example/index.html?", "https://help11.docs.example/index.html?")
      Process.Start(New ProcessStartInfo(site & topic & ".htm"))
      e.Handled = True
    End Sub

  End Class

End Namespace
