<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProjectForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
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
        Me._ElementHost = New System.Windows.Forms.Integration.ElementHost
        Me._ProjectWrapper = New Dorveren.Wpf.ProjectWrapper
        Me.SuspendLayout()
        '
        ' _ElementHost
        ' 
        Me._ElementHost.Dock = System.Windows.Forms.DockStyle.Fill
        Me._ElementHost.Location = New System.Drawing.Point(0, 0)
        Me._ElementHost.Margin = New System.Windows.Forms.Padding(0)
        Me._ElementHost.Name = "_ElementHost"
        Me._ElementHost.Size = New System.Drawing.Size(300, 520)
        Me._ElementHost.TabIndex = 0
        Me._ElementHost.Child = Me._ProjectWrapper
        ' 
        ' Me
        ' 
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(300, 520)
        Me.Controls.Add(Me._ElementHost)
        Me.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MinimumSize = New System.Drawing.Size(300, 520)
        Me.Name = "ProjectForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.ResumeLayout(False)
    End Sub
    Friend WithEvents _ElementHost As System.Windows.Forms.Integration.ElementHost
    Friend _ProjectWrapper As Dorveren.Wpf.ProjectWrapper

End Class
