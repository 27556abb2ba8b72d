Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<System.Runtime.InteropServices.ComVisible(False)>
Partial Class UndoDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Catch
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnl = New System.Windows.Forms.Panel()
        Me.pic = New System.Windows.Forms.PictureBox()
        Me.lbl = New System.Windows.Forms.Label()
        Me.chkOutlining = New System.Windows.Forms.CheckBox()
        Me.chkHighlight = New System.Windows.Forms.CheckBox()
        Me.btn = New System.Windows.Forms.Button()
        Me.pnl.SuspendLayout()
        CType(Me.pic, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnl
        '
        Me.pnl.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnl.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.pnl.Controls.Add(Me.pic)
        Me.pnl.Controls.Add(Me.lbl)
        Me.pnl.Controls.Add(Me.chkOutlining)
        Me.pnl.Controls.Add(Me.chkHighlight)
        Me.pnl.Location = New System.Drawing.Point(0, 0)
        Me.pnl.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.pnl.Name = "pnl"
        Me.pnl.Size = New System.Drawing.Size(686, 208)
        Me.pnl.TabIndex = 4
        '
        'pic
        '
        Me.pic.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.pic.Location = New System.Drawing.Point(24, 28)
        Me.pic.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.pic.Name = "pic"
        Me.pic.Size = New System.Drawing.Size(84, 82)
        Me.pic.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pic.TabIndex = 0
        Me.pic.TabStop = False
        '
        'lbl
        '
        Me.lbl.AutoSize = True
        Me.lbl.Location = New System.Drawing.Point(138, 22)
        Me.lbl.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lbl.MinimumSize = New System.Drawing.Size(46, 32)
        Me.lbl.Name = "lbl"
        Me.lbl.Size = New System.Drawing.Size(366, 32)
        Me.lbl.TabIndex = 1
        Me.lbl.Text = "Dorveren made some changes"
        '
        'chkOutlining
        '
        Me.chkOutlining.AutoSize = True
        Me.chkOutlining.Checked = True
        Me.chkOutlining.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkOutlining.Location = New System.Drawing.Point(205, 143)
        Me.chkOutlining.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.chkOutlining.Name = "chkOutlining"
        Me.chkOutlining.Size = New System.Drawing.Size(200, 36)
        Me.chkOutlining.TabIndex = 2
        Me.chkOutlining.Text = "check to undo"
        Me.chkOutlining.UseVisualStyleBackColor = True
        '
        'chkHighlight
        '
        Me.chkHighlight.AutoSize = True
        Me.chkHighlight.Checked = True
        Me.chkHighlight.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkHighlight.Location = New System.Drawing.Point(205, 105)
        Me.chkHighlight.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.chkHighlight.Name = "chkHighlight"
        Me.chkHighlight.Size = New System.Drawing.Size(200, 36)
        Me.chkHighlight.TabIndex = 1
        Me.chkHighlight.Text = "check to undo"
        Me.chkHighlight.UseVisualStyleBackColor = True
        '
        'btn
        '
        Me.btn.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btn.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btn.Location = New System.Drawing.Point(502, 234)
        Me.btn.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.btn.Name = "btn"
        Me.btn.Size = New System.Drawing.Size(156, 52)
        Me.btn.TabIndex = 0
        '
        'UndoDialog
        '
        Me.AcceptButton = Me.btn
        Me.AutoScaleDimensions = New System.Drawing.SizeF(192.0!, 192.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.CancelButton = Me.btn
        Me.ClientSize = New System.Drawing.Size(686, 314)
        Me.Controls.Add(Me.btn)
        Me.Controls.Add(Me.pnl)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogUndo"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.pnl.ResumeLayout(False)
        Me.pnl.PerformLayout()
        CType(Me.pic, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btn As Button
    Friend WithEvents pnl As Panel
    Friend WithEvents chkOutlining As CheckBox
    Friend WithEvents chkHighlight As CheckBox
    Friend WithEvents lbl As Label
    Private WithEvents pic As PictureBox
End Class
