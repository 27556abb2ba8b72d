Namespace Wpf
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ColorPicker
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents puPicker As ActiproSoftware.Windows.Controls.Ribbon.Controls.PopupButton

    Friend WithEvents cpGallery As ActiproSoftware.Windows.Controls.Ribbon.Controls.ColorPickerGallery

    Friend WithEvents btnNoColor As ActiproSoftware.Windows.Controls.Ribbon.Controls.Button
End Class
End Namespace
