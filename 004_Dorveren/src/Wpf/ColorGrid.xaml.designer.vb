Namespace Wpf
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ColorGrid
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents _cg As Global.Dorveren.Wpf.ColorGrid

    Friend WithEvents Colors As Global.System.Windows.Controls.StackPanel

    Friend WithEvents _spHL As Global.System.Windows.Controls.StackPanel

    Friend WithEvents _gridPickers As Global.System.Windows.Controls.Grid

    Friend WithEvents btnReset As ActiproSoftware.Windows.Controls.Ribbon.Controls.Button

    Friend WithEvents _spTH As Global.System.Windows.Controls.StackPanel

    Friend WithEvents themeSelect As ActiproSoftware.Windows.Controls.Ribbon.Controls.ComboBox
End Class
End Namespace
