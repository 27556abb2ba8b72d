' Compile-time stand-in for the outside control library ActiproSoftware.Shared.Wpf (namespace
' ActiproSoftware.Windows), which can't be had here: only the types and members Dorveren calls.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.actiprosoftware.com/winfx/xaml/shared", "ActiproSoftware.Windows")>
<Assembly: XmlnsDefinition("http://schemas.actiprosoftware.com/winfx/xaml/shared", "ActiproSoftware.Windows.Controls")>
<Assembly: XmlnsDefinition("http://schemas.actiprosoftware.com/winfx/xaml/shared", "ActiproSoftware.Windows.DocumentManagement")>
<Assembly: XmlnsDefinition("http://schemas.actiprosoftware.com/winfx/xaml/themes", "ActiproSoftware.Windows.Themes")>

Namespace ActiproSoftware.Windows

    Public Class BooleanPropertyChangedRoutedEventArgs
        Inherits RoutedEventArgs
        Public Sub New(routedEvent As RoutedEvent, oldValue As Boolean, newValue As Boolean)
            MyBase.New(routedEvent)
            Me.OldValue = oldValue
            Me.NewValue = newValue
        End Sub
        Public ReadOnly Property OldValue As Boolean
        Public ReadOnly Property NewValue As Boolean
    End Class

    Public Class ObjectPropertyChangedRoutedEventArgs
        Inherits RoutedEventArgs
        Public Sub New(routedEvent As RoutedEvent, oldValue As Object, newValue As Object)
            MyBase.New(routedEvent)
            Me.OldValue = oldValue
            Me.NewValue = newValue
        End Sub
        Public ReadOnly Property OldValue As Object
        Public ReadOnly Property NewValue As Object
    End Class

    Public Class ObjectItemRoutedEventArgs
        Inherits RoutedEventArgs
        Public Sub New(routedEvent As RoutedEvent, item As Object)
            MyBase.New(routedEvent)
            Me.Item = item
        End Sub
        Public ReadOnly Property Item As Object
    End Class

    Public NotInheritable Class ResourceHelper
        Private Sub New()
        End Sub
        ''' <summary>The pack URI base of an assembly's resources, "pack://application:,,,/Name;component/".</summary>
        Public Shared Function GetLocationUriStringBase(asm As Assembly) As String
            Return "pack://application:,,,/" & asm.GetName().Name & ";component/"
        End Function
    End Class

End Namespace
