''' <summary>
''' Lists the channels of every loaded data set as grid rows and lets the user pick rows to plot.
''' loadRawData adds one row per channel of a rawData entry and stores that entry's index and the
''' channel number in two hidden columns. It then sets updateGridFlag around a Refresh so that the
''' Paint handler fits the column widths. Window bounds, state and the open flag go to the shared
''' saveWindow slot chosen by windowNumber. The plot menu items call frmMain, and FindSelected gives
''' the selected row indexes.
''' </summary>
Public Class frmGrid

    ''' <summary>
    ''' Taken from frmGridWindowNumber at construction. It picks this form's saveWindow slot and is
    ''' the value written to windowWithFocus.
    ''' </summary>
    Private windowNumber As Integer
    ''' <summary>
    ''' True only while loadRawData's Refresh runs, so widths are fitted once per load and not on
    ''' every repaint.
    ''' </summary>
    Private updateGridFlag As Boolean
    Private tsize As SizeF
    ''' <summary>
    ''' The headers array is matched to columns by position, so it must agree with the column
    ''' constants. The two hidden columns carry the rawData index and the channel number for each
    ''' row.
    ''' </summary>
    Private Sub SetupGrid()
        grid.ColumnCount = 9
        grid.RowCount = 0
        grid.Visible = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.RowHeadersWidth = 75
        grid.RowHeadersVisible = False
        Dim headers() As String = {"File", "Name", "Points", "", "", "Min", "Max", "Time Min", "Time Max"}
        For i As Integer = 0 To grid.ColumnCount - 1
            grid.Columns(i).HeaderText = headers(i)
        Next
        grid.Columns(RAW_INDEX_COLUMN).Visible = False
        grid.Columns(COLUMN_INDEX_COLUMN).Visible = False
        AdjustGrid()
    End Sub
    ''' <summary>
    ''' Centers only cells that already exist, which is why loadRawData calls it after enlarging
    ''' RowCount.
    ''' </summary>
    Private Sub AdjustGrid()
        For i As Integer = 0 To grid.ColumnCount - 1
            For j As Integer = 0 To grid.RowCount - 1
                grid.Item(i, j).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            Next
        Next
    End Sub
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        windowNumber = frmGridWindowNumber
        grid.AutoSize = False
    End Sub
    ''' <summary>
    ''' windowWithFocus holds this window's number while the form is active and 0 after it
    ''' deactivates.
    ''' </summary>
    Private Sub frmGrid_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        windowWithFocus = windowNumber
    End Sub
    Private Sub frmGrid_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        windowWithFocus = 0
    End Sub
    ''' <summary>
    ''' Only a user-initiated close clears the open flag, but the window state is stored on every
    ''' close. With overrideDisposeFlag set, the close is cancelled and the form is only hidden, so
    ''' the same instance can be shown again.
    ''' </summary>
    Private Sub frmGrid_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            saveWindow(windowNumber).open = False
        End If
        saveWindow(windowNumber).windowState = Me.WindowState
        If overrideDisposeFlag = True Then
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Index 0 clears the grid first; any other index appends. For example, with 5 existing rows
    ''' and data upper bound 3, rows 5 to 8 are added. Entry 0 supplies the time min and max on
    ''' every row, and its own row is hidden.
    ''' </summary>
    Public Sub loadRawData(ByVal index As Integer)
        Dim c As Long
        If index = 0 Then
            grid.RowCount = 0
        End If
        Dim gridRow As Integer = grid.RowCount
        Dim ub As Integer = UBound(rawData(index).data)
        grid.RowCount = grid.RowCount + ub + 1
        Call AdjustGrid()
        For c = 0 To UBound(rawData(index).data)
            grid.Item(FILE_NAME_COLUMN, gridRow).Value = rawData(index).fileName
            grid.Item(NAME_COLUMN, gridRow).Value = rawData(index).name(c)
            grid.Item(POINTS_COLUMN, gridRow).Value = rawData(index).points
            grid.Item(RAW_INDEX_COLUMN, gridRow).Value = index
            grid.Item(COLUMN_INDEX_COLUMN, gridRow).Value = c
            grid.Item(MIN_TIME_COLUMN, gridRow).value = rawData(index).min(0).ToString(rawData(index).format(0))
            grid.Item(MAX_TIME_COLUMN, gridRow).value = rawData(index).max(0).ToString(rawData(index).format(0))
            grid.Item(MAX_DATA_COLUMN, gridRow).value = rawData(index).max(c).ToString(rawData(index).format(c))
            grid.Item(MIN_DATA_COLUMN, gridRow).value = rawData(index).min(c).ToString(rawData(index).format(c))
            If c = 0 Then
                grid.Rows(gridRow).Visible = False
            Else
                grid.Rows(gridRow).Visible = True
            End If
            gridRow = gridRow + 1
        Next
        ' Refresh paints right away, so the Paint handler sees the flag as True and fits the
        ' widths before it is reset.
        updateGridFlag = True
        Me.Refresh()
        updateGridFlag = False
    End Sub
    ''' <summary>
    ''' The saved bounds are applied only in Normal state, and the saved window state is applied
    ''' afterwards.
    ''' </summary>
    Public Sub SetupWindow()
        saveWindow(windowNumber).open = True
        If WindowState = FormWindowState.Normal Then
            Me.Top = saveWindow(windowNumber).top
            Me.Left = saveWindow(windowNumber).left
            Me.Width = saveWindow(windowNumber).width
            Me.Height = saveWindow(windowNumber).height
        End If
        Me.WindowState = saveWindow(windowNumber).windowState
        Me.Visible = True
        Call SetupGrid()
    End Sub
    ''' <summary>
    ''' Bounds are stored only in Normal state, so a minimized or maximized size never overwrites
    ''' the restore size.
    ''' </summary>
    Public Sub SaveFormPosition()
        If WindowState = FormWindowState.Normal Then
            saveWindow(windowNumber).top = Me.Top
            saveWindow(windowNumber).left = Me.Left
            saveWindow(windowNumber).width = Me.Width
            saveWindow(windowNumber).height = Me.Height
        End If
    End Sub
    Private Sub frmGrid_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Call GridMove()
    End Sub
    Private Sub GridMove()
        ' Leaves a 10-pixel margin on every side of the client area.
        grid.Location = New Point(10, 10)
        grid.Size = New Point(ClientSize.Width - 20, ClientSize.Height - 20)
    End Sub
    Private Sub frmGrid_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        Call SaveFormPosition()
        Me.Refresh()
    End Sub
    Private Sub grid_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles grid.Paint
        ' autofitting the column widths does not work when the grid is not visible.  auto-fitting the
        ' column widths is done when the form is being painted instead of when new data is added to the
        ' grid.  in this manner when we make the form visible by clicking on the taskbar button, the
        ' column widths have already been fitted and good so we can bring up the form.

        If updateGridFlag = True Then
            Dim maxWidth As Integer
            Dim i, j As Integer
            Dim nameSize As SizeF

            maxWidth = 0
            ' Measures every loaded file name, not only the newest, so the column fits all rows.
            ' The factor of 1.1 adds padding.
            For i = 0 To UBound(rawData)
                tsize = e.Graphics.MeasureString(rawData(i).fileName, grid.Font)
                If tsize.Width > maxWidth Then
                    maxWidth = tsize.Width
                End If
            Next
            grid.Columns(FILE_NAME_COLUMN).Width = maxWidth * 1.1

            ' Starting from the header's width keeps the Name column at least as wide as its
            ' header.
            nameSize = e.Graphics.MeasureString("Name", grid.Font)
            maxWidth = nameSize.Width
            For i = 0 To UBound(rawData)
                For j = 0 To UBound(rawData(i).name)
                    tsize = e.Graphics.MeasureString(rawData(i).name(j), grid.Font)
                    If tsize.Width > maxWidth Then
                        maxWidth = tsize.Width
                    End If
                Next
            Next
            grid.Columns(NAME_COLUMN).Width = maxWidth * 1.1
        End If
    End Sub
    ''' <summary>
    ''' Row 0 is the hidden entry-0 row of the first data set, so it is dropped. For example,
    ''' selected rows 0, 3 and 5 return 3 and 5. An empty selection, or one holding only row 0,
    ''' returns an empty array through ReDim to -1.
    ''' </summary>
    Function FindSelected() As Integer()
        Dim Count As Integer
        Dim i As Integer
        ' A local array: inside the function, FindSelected(i) would call the function again.
        Dim selected() As Integer

        ReDim selected(grid.SelectedRows.Count - 1)
        Dim zero As Boolean = False
        For i = 0 To grid.SelectedRows.Count - 1
            selected(i) = grid.SelectedRows(i).Index
            If selected(i) = 0 Then
                zero = True
            End If
        Next

        ' zero of the selected rows is the header so it must be removed!
        Count = 0
        If zero = True Then
            For i = 0 To UBound(selected)
                If selected(i) <> 0 Then
                    selected(Count) = selected(i)
                    Count = Count + 1
                End If
            Next
            ReDim Preserve selected(Count - 1)
        End If
        FindSelected = selected
    End Function

    ''' <summary>
    ''' Rows are only hidden, so the underlying rawData and the row indexes stay unchanged.
    ''' </summary>
    Private Sub menuDeleteRow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuDeleteRow.Click
        Dim i As Integer
        For i = 0 To grid.SelectedRows.Count - 1
            grid.Rows(grid.SelectedRows(i).Index).Visible = False
        Next
    End Sub

    ''' <summary>
    ''' Each plot menu item hands the work to the matching routine on frmMain.
    ''' </summary>
    Private Sub menuSinglePlot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSinglePlot.Click
        frmMain.CreateSinglePlot()
    End Sub

    Private Sub menuOverleyPlot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuOverleyPlot.Click
        frmMain.CreateOverlayPlot()
    End Sub

    Private Sub menuCrossPlot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuCrossPlot.Click
        frmMain.CreateCrossPlot()
    End Sub

    Private Sub menuMultiPlot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuMultiPlot.Click
        frmMain.CreateMultiPlot()
    End Sub
End Class
