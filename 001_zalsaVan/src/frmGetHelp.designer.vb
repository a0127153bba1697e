<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGetHelp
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmGetHelp))
        Me.webLabel = New System.Windows.Forms.Label()
        Me.emailLabel = New System.Windows.Forms.Label()
        Me.teamViewerLabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'webLabel
        '
        Me.webLabel.AutoSize = True
        Me.webLabel.Location = New System.Drawing.Point(47, 18)
        Me.webLabel.Name = "webLabel"
        Me.webLabel.Size = New System.Drawing.Size(83, 13)
        Me.webLabel.TabIndex = 0
        Me.webLabel.Text = "www.vendor.example"
        '
        'emailLabel
        '
        Me.emailLabel.AutoSize = True
        Me.emailLabel.Location = New System.Drawing.Point(47, 68)
        Me.emailLabel.Name = "emailLabel"
        Me.emailLabel.Size = New System.Drawing.Size(72, 13)
        Me.emailLabel.TabIndex = 1
        Me.emailLabel.Text = "Email Support"
        '
        'teamViewerLabel
        '
        Me.teamViewerLabel.AutoSize = True
        Me.teamViewerLabel.Location = New System.Drawing.Point(47, 107)
        Me.teamViewerLabel.Name = "teamViewerLabel"
        Me.teamViewerLabel.Size = New System.Drawing.Size(69, 13)
        Me.teamViewerLabel.TabIndex = 2
        Me.teamViewerLabel.Text = "Team Viewer"
        '
        'frmGetHelp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(528, 240)
        Me.Controls.Add(Me.teamViewerLabel)
        Me.Controls.Add(Me.emailLabel)
        Me.Controls.Add(Me.webLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmGetHelp"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Get Help!"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents webLabel As System.Windows.Forms.Label
    Friend WithEvents emailLabel As System.Windows.Forms.Label
    Friend WithEvents teamViewerLabel As System.Windows.Forms.Label

End Class
