' Compile-time stand-in for the outside control library ActiproSoftware.Shared.Wpf (namespace
' ActiproSoftware.Windows.Controls), which can't be had here: only the types and members Dorveren
' calls. No templates and no rendering: each control is the plain WPF type it derives from.
Imports System.Windows

Namespace ActiproSoftware.Windows.Controls

    Public Class AnimatedExpander
        Inherits System.Windows.Controls.Expander
    End Class

    Public Class PopupButton
        Inherits System.Windows.Controls.ContentControl

        Public Shared ReadOnly PopupContentProperty As DependencyProperty =
            DependencyProperty.Register("PopupContent", GetType(Object), GetType(PopupButton))

        Public Property PopupContent As Object
            Get
                Return GetValue(PopupContentProperty)
            End Get
            Set(value As Object)
                SetValue(PopupContentProperty, value)
            End Set
        End Property
    End Class

    Public Class RingSpinner
        Inherits System.Windows.Controls.Control
    End Class

End Namespace

Namespace ActiproSoftware.Windows.Controls.Primitives

    Public Class ElementChrome
        Inherits System.Windows.Controls.Decorator
    End Class

End Namespace
