' Compile-time stand-in for the outside control library ActiproSoftware.DataGrid.Contrib.Wpf
' (namespace ActiproSoftware.Windows.Controls.DataGrid), which can't be had here: only the type
' Dorveren uses. No templates and no rendering: it is the plain WPF DataGrid.
Namespace ActiproSoftware.Windows.Controls.DataGrid

    Public Class ThemedDataGrid
        Inherits System.Windows.Controls.DataGrid
    End Class

End Namespace
