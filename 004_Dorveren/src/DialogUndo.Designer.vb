Partial Class DialogUndo
  Inherits System.Windows.Forms.Form

  'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

  'Wird vom Windows Form-Designer benötigt.
  Private components As System.ComponentModel.IContainer

  'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
  'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
  'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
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
    Me.pnl.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.pnl.Name = "pnl"
    Me.pnl.Size = New System.Drawing.Size(343, 104)
    Me.pnl.TabIndex = 4
    '
    'pic
    '
    Me.pic.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.pic.Location = New System.Drawing.Point(12, 14)
    Me.pic.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.pic.Name = "pic"
    Me.pic.Size = New System.Drawing.Size(42, 41)
    Me.pic.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
    Me.pic.TabIndex = 0
    Me.pic.TabStop = False
    '
    'lbl
    '
    Me.lbl.AutoSize = True
    Me.lbl.Location = New System.Drawing.Point(69, 11)
    Me.lbl.MinimumSize = New System.Drawing.Size(23, 16)
    Me.lbl.Name = "lbl"
    Me.lbl.Size = New System.Drawing.Size(180, 16)
    Me.lbl.TabIndex = 1
    Me.lbl.Text = "Dorveren made some changes"
    '
    'chkOutlining
    '
    Me.chkOutlining.AutoSize = True
    Me.chkOutlining.Checked = True
    Me.chkOutlining.CheckState = System.Windows.Forms.CheckState.Checked
    Me.chkOutlining.Location = New System.Drawing.Point(69, 55)
    Me.chkOutlining.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.chkOutlining.Name = "chkOutlining"
    Me.chkOutlining.Size = New System.Drawing.Size(102, 19)
    Me.chkOutlining.TabIndex = 2
    Me.chkOutlining.Text = "check to undo"
    Me.chkOutlining.UseVisualStyleBackColor = True
    '
    'chkHighlight
    '
    Me.chkHighlight.AutoSize = True
    Me.chkHighlight.Checked = True
    Me.chkHighlight.CheckState = System.Windows.Forms.CheckState.Checked
    Me.chkHighlight.Location = New System.Drawing.Point(69, 36)
    Me.chkHighlight.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.chkHighlight.Name = "chkHighlight"
    Me.chkHighlight.Size = New System.Drawing.Size(102, 19)
    Me.chkHighlight.TabIndex = 1
    Me.chkHighlight.Text = "check to undo"
    Me.chkHighlight.UseVisualStyleBackColor = True
    '
    'btn
    '
    Me.btn.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.btn.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.btn.Location = New System.Drawing.Point(251, 117)
    Me.btn.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.btn.Name = "btn"
    Me.btn.Size = New System.Drawing.Size(78, 26)
    Me.btn.TabIndex = 0
    '
    'DialogUndo
    '
    Me.AcceptButton = Me.btn
    Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
    Me.CancelButton = Me.btn
    Me.ClientSize = New System.Drawing.Size(343, 157)
    Me.Controls.Add(Me.btn)
    Me.Controls.Add(Me.pnl)
    Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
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
  Friend WithEvents btn As System.Windows.Forms.Button
  Friend WithEvents pnl As System.Windows.Forms.Panel
  Friend WithEvents chkOutlining As System.Windows.Forms.CheckBox
  Friend WithEvents chkHighlight As System.Windows.Forms.CheckBox
  Friend WithEvents lbl As System.Windows.Forms.Label
  Private WithEvents pic As System.Windows.Forms.PictureBox
End Class
