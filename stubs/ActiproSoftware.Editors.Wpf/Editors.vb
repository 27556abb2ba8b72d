' Compile-time stand-in for the outside control library ActiproSoftware.Editors.Wpf (namespace
' ActiproSoftware.Windows.Controls.Editors), which can't be had here: only the types and members
' Dorveren uses. No templates and no rendering: each control is the plain WPF type it derives from.
Imports System.Windows
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.actiprosoftware.com/winfx/xaml/editors", "ActiproSoftware.Windows.Controls.Editors")>

Namespace ActiproSoftware.Windows.Controls.Editors

    ''' <summary>A list box of enum values; SelectionChanged reports the values.</summary>
    Public Class EnumListBox
        Inherits System.Windows.Controls.ListBox

        Public Shared ReadOnly EnumTypeProperty As DependencyProperty =
            DependencyProperty.Register("EnumType", GetType(Type), GetType(EnumListBox))

        Public Property EnumType As Type
            Get
                Return CType(GetValue(EnumTypeProperty), Type)
            End Get
            Set(value As Type)
                SetValue(EnumTypeProperty, value)
            End Set
        End Property

        Public Shared ReadOnly EnumValueProperty As DependencyProperty =
            DependencyProperty.Register("EnumValue", GetType(Object), GetType(EnumListBox))

        Public Property EnumValue As Object
            Get
                Return GetValue(EnumValueProperty)
            End Get
            Set(value As Object)
                SetValue(EnumValueProperty, value)
            End Set
        End Property
    End Class

    Public Class Int32EditBox
        Inherits System.Windows.Controls.Control

        Public Shared ReadOnly ValueProperty As DependencyProperty =
            DependencyProperty.Register("Value", GetType(Integer?), GetType(Int32EditBox))

        Public Property Value As Integer?
            Get
                Return CType(GetValue(ValueProperty), Integer?)
            End Get
            Set(value As Integer?)
                SetValue(ValueProperty, value)
            End Set
        End Property
    End Class

End Namespace
