' Compile-time stand-in for the outside control library ActiproSoftware.Ribbon.Wpf (namespace
' ActiproSoftware.Windows.Controls.Ribbon.Input), which can't be had here: only the types and
' members Dorveren calls.
Imports System.Windows.Input
Imports System.Windows.Media

Namespace ActiproSoftware.Windows.Controls.Ribbon.Input

    ''' <summary>A routed command that carries its own label, small image and tag.</summary>
    Public Class RibbonCommand
        Inherits RoutedCommand
        Public Sub New(name As String, ownerType As Type)
            MyBase.New(name, ownerType)
        End Sub
        Public Sub New(name As String, ownerType As Type, label As String)
            MyBase.New(name, ownerType)
            Me.Label = label
        End Sub
        Public Property Label As String
        Public Property ImageSourceSmall As ImageSource
        Public Property Tag As Object
    End Class

    Public Class RibbonCommandUIProvider
        Public Sub New(label As String)
            Me.Label = label
        End Sub
        Public Property Label As String
    End Class

    ''' <summary>Gives commands that are not RibbonCommands their label, through a registered provider.</summary>
    Public NotInheritable Class RibbonCommandUIManager
        Private Sub New()
        End Sub
        Private Shared ReadOnly providers As New Dictionary(Of ICommand, RibbonCommandUIProvider)
        Public Shared Sub Register(command As ICommand, provider As RibbonCommandUIProvider)
            providers(command) = provider
        End Sub
    End Class

    Public Interface ICheckableCommandParameter
        Property Handled As Boolean
        Property IsChecked As Boolean
    End Interface

End Namespace
