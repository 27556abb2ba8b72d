' Compile-time stand-in for the outside control library ActiproSoftware.Editors.Wpf (namespace
' ActiproSoftware.Windows.Controls.Editors), which can't be had here: only the types Dorveren
' uses. No templates and no rendering: each control is the plain WPF type it derives from.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.actiprosoftware.com/winfx/xaml/editors", "ActiproSoftware.Windows.Controls.Editors")>

Namespace ActiproSoftware.Windows.Controls.Editors

    ''' <summary>A list box of enum values; SelectionChanged reports the values.</summary>
    Public Class EnumListBox
        Inherits System.Windows.Controls.ListBox
    End Class

    Public Class Int32EditBox
        Inherits System.Windows.Controls.Control
    End Class

End Namespace
