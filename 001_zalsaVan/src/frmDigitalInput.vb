Option Explicit On

''' <summary>
''' Lists each digital input with the job that owns it (engineData.digitalInputType).
''' frmDigitalOutput does the same for the outputs.
''' </summary>
Public Class frmDigitalInput
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Protected so that frmDigitalOutput can replace the 94 set here with its own number. It
    ''' indexes saveWindow.
    ''' </summary>
    Protected windowNumber As Integer
    Private dataGrid As simpleGrid

    Public Sub New()
        windowNumber = 94
        Me.Text = "Digital Inputs"
        Me.StartPosition = FormStartPosition.Manual
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.FormBorderStyle = FormBorderStyle.FixedSingle

        ' A fixed-size, read-only, two-column list. UpdateForm sets its rows and its size, and the
        ' form's client size follows the grid.
        dataGrid = New simpleGrid
        Me.Controls.Add(dataGrid)
        With dataGrid
            .ColumnCount = 2
            .RowHeadersVisible = False
            .ReadOnly = True
            .AllowUserToAddRows = False
            .ScrollBars = ScrollBars.None
            .Columns(0).HeaderText = "Channel"
            .Columns(1).HeaderText = "Type"
            .Columns(0).Width = 100
            .Columns(1).Width = 150
            .Location = New Point(10, 10)
            .Font = New Font("Arial", fontSize10, FontStyle.Regular)
        End With
    End Sub

    ''' <summary>
    ''' These three overridable functions are all UpdateForm needs to list a different channel set;
    ''' frmDigitalOutput swaps the type array, the channel names and the type names.
    ''' </summary>
    Protected Overridable Function channelTypes() As Byte()
        Return engineData.digitalInputType
    End Function

    ''' <summary>
    ''' Adds 1 because item 0 of the channel list is "None", so row 0 shows "Input 1".
    ''' </summary>
    Protected Overridable Function channelName(ByVal channel As Integer) As String
        Return shiftCutInputChannelArray(channel + 1)
    End Function

    Protected Overridable Function typeNames() As String()
        Return digitalInputTypeArray
    End Function

    ''' <summary>
    ''' Rebuilds every row from the current data, one row per channel: 4 inputs or 8 outputs once
    ''' InitData has sized the arrays. A type with no name shows as "Unknown" followed by its two
    ''' hex digits; for example, input type 3 gives "Unknown 03".
    ''' </summary>
    Public Sub UpdateForm()
        Dim types() As Byte = channelTypes()
        Dim names() As String = typeNames()
        Dim row As Integer

        dataGrid.RowCount = types.Length
        For row = 0 To types.Length - 1
            dataGrid(0, row).Value = channelName(row)
            If types(row) <= UBound(names) Then
                dataGrid(1, row).Value = names(types(row))
            Else
                dataGrid(1, row).Value = "Unknown " & hex1(types(row))
            End If
        Next
        ' The width of 253 is the two columns (100 + 150) plus 3. The height is the header plus
        ' every row, so with scroll bars off all rows show at once. The form is then sized to the
        ' grid plus a 10-pixel margin.
        dataGrid.Size = New Size(253, dataGrid.ColumnHeadersHeight + types.Length * dataGrid.RowTemplate.Height + 3)
        Me.ClientSize = New Size(dataGrid.Right + 10, dataGrid.Bottom + 10)
        ' Clears the cell the grid selects by default, so no row looks highlighted.
        dataGrid.ClearSelection()
    End Sub

    Private Sub frmActivated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        windowWithFocus = windowNumber
    End Sub

    Private Sub frmDeactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        windowWithFocus = 0
    End Sub

    ''' <summary>
    ''' Only a user close marks the window as closed. The window state is saved on every close. When
    ''' overrideDisposeFlag is set, the form is hidden rather than disposed.
    ''' </summary>
    Private Sub frmFormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            saveWindow(windowNumber).open = False
        End If
        saveWindow(windowNumber).windowState = Me.WindowState
        If overrideDisposeFlag Then
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Only the position is restored. The size always comes from UpdateForm, which runs last so the
    ''' rows match the current data.
    ''' </summary>
    Public Sub SetupWindow()
        saveWindow(windowNumber).open = True
        If WindowState = FormWindowState.Normal Then
            Me.Top = saveWindow(windowNumber).top
            Me.Left = saveWindow(windowNumber).left
        End If
        Me.WindowState = saveWindow(windowNumber).windowState
        Me.Visible = True
        UpdateForm()
    End Sub

    ''' <summary>
    ''' Records the position only in the normal state; the size is not saved because the form sizes
    ''' itself.
    ''' </summary>
    Private Sub frm_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        If WindowState = FormWindowState.Normal Then
            saveWindow(windowNumber).top = Me.Top
            saveWindow(windowNumber).left = Me.Left
        End If
    End Sub

End Class

''' <summary>
''' Lists each digital output with the job that owns it (engineData.digitalOutputType).
''' </summary>
Public Class frmDigitalOutput
    Inherits frmDigitalInput

    ''' <summary>
    ''' Runs after the base constructor, so this number and title replace 94 and "Digital Inputs".
    ''' The grid built there is reused as it is.
    ''' </summary>
    Public Sub New()
        windowNumber = 95
        Me.Text = "Digital Outputs"
    End Sub

    Protected Overrides Function channelTypes() As Byte()
        Return engineData.digitalOutputType
    End Function

    Protected Overrides Function channelName(ByVal channel As Integer) As String
        ' Output channels use the output list, so row 0 shows "Output 1".
        Return boostChannelArray(channel + 1)
    End Function

    Protected Overrides Function typeNames() As String()
        Return digitalOutputTypeArray
    End Function

End Class
