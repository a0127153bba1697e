<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGrid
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
        Me.components = New System.ComponentModel.Container()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.menuDeleteRow = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuSinglePlot = New System.Windows.Forms.ToolStripMenuItem()
        Me.grid = New peViewer.MyDataGridView()
        Me.menuOverleyPlot = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuCrossPlot = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuMultiPlot = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ContextMenuStrip1.SuspendLayout()
        CType(Me.grid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuSinglePlot, Me.menuOverleyPlot, Me.menuCrossPlot, Me.menuMultiPlot, Me.ToolStripSeparator1, Me.menuDeleteRow})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(187, 142)
        '
        'menuDeleteRow
        '
        Me.menuDeleteRow.Name = "menuDeleteRow"
        Me.menuDeleteRow.Size = New System.Drawing.Size(186, 22)
        Me.menuDeleteRow.Text = "Delete Selected Row(s)"
        '
        'menuSinglePlot
        '
        Me.menuSinglePlot.Name = "menuSinglePlot"
        Me.menuSinglePlot.Size = New System.Drawing.Size(186, 22)
        Me.menuSinglePlot.Text = "Single Plot"
        '
        'grid
        '
        Me.grid.AllowUserToAddRows = False
        Me.grid.AllowUserToDeleteRows = False
        Me.grid.AllowUserToResizeRows = False
        Me.grid.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        Me.grid.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.grid.ColumnHeadersHeight = 25
        Me.grid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.grid.EnableHeadersVisualStyles = False
        Me.grid.Font = New System.Drawing.Font("Arial", 8.0!)
        Me.grid.Location = New System.Drawing.Point(24, 12)
        Me.grid.Name = "grid"
        Me.grid.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.grid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grid.ShowCellErrors = False
        Me.grid.ShowCellToolTips = False
        Me.grid.ShowEditingIcon = False
        Me.grid.ShowRowErrors = False
        Me.grid.Size = New System.Drawing.Size(240, 150)
        Me.grid.TabIndex = 0
        Me.grid.Visible = False
        '
        'menuOverleyPlot
        '
        Me.menuOverleyPlot.Name = "menuOverleyPlot"
        Me.menuOverleyPlot.Size = New System.Drawing.Size(186, 22)
        Me.menuOverleyPlot.Text = "Overlay Plot"
        '
        'menuCrossPlot
        '
        Me.menuCrossPlot.Name = "menuCrossPlot"
        Me.menuCrossPlot.Size = New System.Drawing.Size(186, 22)
        Me.menuCrossPlot.Text = "Cross Plot"
        '
        'menuMultiPlot
        '
        Me.menuMultiPlot.Name = "menuMultiPlot"
        Me.menuMultiPlot.Size = New System.Drawing.Size(186, 22)
        Me.menuMultiPlot.Text = "Multi Plot"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(183, 6)
        '
        'frmGrid
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(429, 256)
        Me.ContextMenuStrip = Me.ContextMenuStrip1
        Me.ControlBox = False
        Me.Controls.Add(Me.grid)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmGrid"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Data To Plot"
        Me.ContextMenuStrip1.ResumeLayout(False)
        CType(Me.grid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grid As peViewer.MyDataGridView
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents menuDeleteRow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuSinglePlot As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuOverleyPlot As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuCrossPlot As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuMultiPlot As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
End Class
