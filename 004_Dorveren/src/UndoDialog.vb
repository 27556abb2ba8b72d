' Asks which project formatting to undo. The highlighting and outlining boxes are enabled only
' when the project has highlights or outlines. On load the dialog centers itself over Excel and
' plays the asterisk sound.
Imports System.Drawing
Imports System.Windows.Forms

Public Class UndoDialog
    Public Sub New(prj As Project)
        InitializeComponent()
        StartPosition = FormStartPosition.Manual
        Me.Text = My.Application.Info.ProductName
        btn.Text = My.Resources.obj_Ok
        lbl.Text = My.Resources.Dialog_UndoIntro
        chkHighlight.Text = My.Resources.Dialog_UndoHighlighting
        chkOutlining.Text = My.Resources.Dialog_UndoOutlining
        chkHighlight.Enabled = prj.HasHighlights
        chkOutlining.Enabled = prj.HasOutlines
        pic.Image = SystemIcons.Question.ToBitmap()
        ' Kept on top in SDI with a floating pane, or while a debugger is attached.
        If IsSDI(My.Globals.xl) AndAlso My.Settings.FormDockPosition = Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionFloating Then
            Me.TopMost = True
        ElseIf System.Diagnostics.Debugger.IsAttached Then
            Me.TopMost = True
        End If
    End Sub

    Private Sub DialogUndo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim r As Windows.Rect = UI.ExcelRect
        ' Centers over the Excel rectangle. With Left 100, Width 1000 and a 400-wide dialog, Left
        ' becomes 100 + 600 \ 2 = 400.
        Me.Left = CInt(r.Left + CLng(r.Width - Me.Width) \ 2)
        Me.Top = CInt(r.Top + CLng(r.Height - Me.Height) \ 2)
        Media.SystemSounds.Asterisk.Play()
    End Sub

End Class
