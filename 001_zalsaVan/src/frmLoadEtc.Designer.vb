<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLoadEtc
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLoadEtc))
        Me.FileTextBox = New System.Windows.Forms.TextBox
        Me.BrowseButton = New System.Windows.Forms.Button
        Me.updateButton = New System.Windows.Forms.Button
        Me.infoText = New System.Windows.Forms.TextBox
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'FileTextBox
        '
        Me.FileTextBox.Location = New System.Drawing.Point(214, 119)
        Me.FileTextBox.Name = "FileTextBox"
        Me.FileTextBox.Size = New System.Drawing.Size(220, 20)
        Me.FileTextBox.TabIndex = 7
        '
        'BrowseButton
        '
        Me.BrowseButton.Location = New System.Drawing.Point(281, 50)
        Me.BrowseButton.Name = "BrowseButton"
        Me.BrowseButton.Size = New System.Drawing.Size(68, 23)
        Me.BrowseButton.TabIndex = 6
        Me.BrowseButton.Text = "Browse"
        Me.BrowseButton.UseVisualStyleBackColor = True
        '
        'updateButton
        '
        Me.updateButton.Location = New System.Drawing.Point(166, 80)
        Me.updateButton.Name = "updateButton"
        Me.updateButton.Size = New System.Drawing.Size(150, 23)
        Me.updateButton.TabIndex = 5
        Me.updateButton.Text = "Update Firmware (ETC)"
        Me.updateButton.UseVisualStyleBackColor = True
        '
        'infoText
        '
        Me.infoText.Location = New System.Drawing.Point(166, 160)
        Me.infoText.Multiline = True
        Me.infoText.Name = "infoText"
        Me.infoText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.infoText.Size = New System.Drawing.Size(348, 265)
        Me.infoText.TabIndex = 4
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'frmLoadEtc
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(680, 475)
        Me.Controls.Add(Me.FileTextBox)
        Me.Controls.Add(Me.BrowseButton)
        Me.Controls.Add(Me.updateButton)
        Me.Controls.Add(Me.infoText)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmLoadEtc"
        Me.Text = "ETC Firmware Update"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents FileTextBox As System.Windows.Forms.TextBox
    Friend WithEvents BrowseButton As System.Windows.Forms.Button
    Friend WithEvents updateButton As System.Windows.Forms.Button
    Friend WithEvents infoText As System.Windows.Forms.TextBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
End Class
