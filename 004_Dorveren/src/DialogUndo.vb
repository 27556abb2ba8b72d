' Builds a question dialog offering to undo a project's highlighting and outlining. Each checkbox
' is enabled only when the project has that kind of markup. The form is centred over the Excel
' window and plays the asterisk sound whenever it is activated.
Imports System.Media
Imports System.Runtime.InteropServices

<ComVisible(False)> _
Partial Public Class DialogUndo

  Public Sub New(ByVal prj As Project)
    InitializeComponent()
    Me.Text = My.Application.Info.ProductName
    '
    Me.btn.Text = My.Resources.obj_Ok : Me.lbl.Text = My.Resources.Dialog_UndoIntro
    Me.chkHighlight.Text = My.Resources.Dialog_UndoHighlighting
    Me.chkOutlining.Text = My.Resources.Dialog_UndoOutlining
    Me.chkHighlight.Enabled = prj.HasHighlights
    Me.chkOutlining.Enabled = prj.HasOutlines
    Me.pic.Image = SystemIcons.Question.ToBitmap
    If xl.IsSDI AndAlso My.Settings.FormDockPosition = Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionFloating Then
      Me.TopMost = True
    ElseIf Debugger.IsAttached Then ' leave visible for the user
      Me.TopMost = True
    End If
    ' center to window
    Me.StartPosition = FormStartPosition.Manual
    Dim rect As NativeMethods.RECT = mgr.ExcelRect
    ' Integer division splits the spare space evenly: a window at left 100 and 1000 wide, with a
    ' 300-wide form, gives 100 + 700 \ 2 = 450.
    Me.Left = rect.Left + (rect.Width - Me.Width) \ 2
    Me.Top = rect.Top + (rect.Height - Me.Height) \ 2
  End Sub

  Private Sub DialogUndo_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
    SystemSounds.Asterisk.Play()
  End Sub

End Class
