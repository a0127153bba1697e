''' <summary>
''' Shows up to sixteen live values from frmGlobal.realTimeData as scrolling traces in four stacked
''' plot windows, four traces per window, with two draggable cursors for reading past samples. A
''' timer tick reads each channel through getData into the sample buffer in graphData, first filling
''' it from index 0 and afterwards shifting it left one place per tick, then repaints the form.
''' Painting runs ScalePlot to turn raw samples into pixel coordinates using the window geometry
''' MoveGrid computed, draws traces and cursors, then refreshes the cursor and interval labels.
''' Channel choices, limits and the grid setting live in frmGlobal, and setupFinishedFlag keeps
''' event handlers idle until construction has built every control.
''' </summary>
Public Class frmRtp

    ''' <summary>
    ''' One trace color per row within a plot window; rows 0 to 3 are used, so row 0 of every window
    ''' draws in white.
    ''' </summary>
    Dim plotColor(NUM_SUB_PLOTS) As Color
    ''' <summary>
    ''' X offsets inside the left panel for the unit, value, cursor A and cursor B label columns;
    ''' PANEL_EDGE is the panel's width, and the plot windows start at that x.
    ''' </summary>
    Const UNIT_LOCATION = 150
    Const VALUE_LOCATION = 190
    Const CURSOR_A_LOCATION = 240
    Const CURSOR_B_LOCATION = 290
    Const PANEL_EDGE = 340
    Const NUM_PLOTS = 4
    Const NUM_SUB_PLOTS = 4

    Dim cursorAColor As Color = Color.Red
    Dim cursorAPen As New Pen(cursorAColor, 1)
    Dim cursorBColor As Color = Color.Blue
    Dim cursorBPen As New Pen(cursorBColor, 1)
    Dim gridBackgroundColor As Color = Me.BackColor
    Dim gridColor As Color = Color.Black
    Dim plotBackgroundColor As Color = Color.Black
    Dim plotLineColor As Color = Color.LimeGreen
    Dim plotLinePen As New Pen(plotLineColor, 1)
    Dim plotGridColor As Color = Color.Green
    Dim plotGridPen As New Pen(plotGridColor, 0.1)
    Dim plotGridPen1 As New Pen(Color.LightGreen, 0.1)
    Dim windowNumber As Integer

    Dim startButton As Button
    Dim startFlag As Boolean
    Dim setupFinishedFlag As Boolean
    ''' <summary>
    ''' Holds the sample buffer and its pixel geometry; InitGraphicsData sizes its arrays before
    ''' anything else touches them.
    ''' </summary>
    Dim graphData As realTimeGraphTypeNew
    ''' <summary>
    ''' Next buffer position the timer writes to while the buffer is still filling; it stops
    ''' advancing at maxDataLength.
    ''' </summary>
    Dim currentDataIndex As Integer
    ''' <summary>
    ''' True while samples are appended at currentDataIndex; False once the buffer is full and each
    ''' new sample shifts the older ones left.
    ''' </summary>
    Dim fillingBufferFlag As Boolean

    Dim gridCheckBox As CheckBox

    Dim timeRange(4) As RadioButton
    Dim timeRangeLabel As Label
    Dim timeLabel As Label

    Dim channelCombo(15) As MyComboBox
    Dim setupButton(15) As Button
    Dim cursorLabel(2) As Label
    Dim valueLabel(2) As Label
    Dim currentUnitLabel(15) As Label
    Dim currentValueLabel(15) As Label
    Dim cursorALabel(15) As Label
    Dim cursorBLabel(15) As Label

    ''' <summary>
    ''' Display format and unit per selectable item, indexed by the item number stored in
    ''' frmGlobal.rtpChannel rather than by channel slot.
    ''' </summary>
    Dim channelFormat(30) As String
    Dim channelUnit(30) As String

    Dim mouseX As Integer
    Dim mouseY As Integer
    Dim mouseDownFlag As Boolean
    ''' <summary>
    ''' Pixel x where cursor A was last drawn, used by PlotMouseDown to decide whether a press grabs
    ''' this cursor.
    ''' </summary>
    Dim cursorAx As Single
    Dim moveCursorAFlag As Boolean
    Dim cursorBx As Single
    Dim moveCursorBFlag As Boolean
    Dim movePlotFlag As Boolean
    Dim plotX1 As Integer
    Dim plotX2 As Integer

    ''' <summary>
    ''' One panel per plot window inside LeftPanel, each holding that window's four channel rows.
    ''' </summary>
    Dim plotPanel(NUM_PLOTS - 1) As Panel
    ''' <summary>
    ''' Number of sample steps across the plot width; a time range button sets it to its tag times
    ''' 10.
    ''' </summary>
    Dim maxDataLength As Integer

    ''' <summary>
    ''' Y arrays are indexed (sample, window, row), xData is indexed (sample, window), and yMin and
    ''' yMax are indexed (window, row).
    ''' </summary>
    Private Structure realTimeGraphTypeNew
        Dim xRaw() As Single
        Dim yRaw(,,) As Single
        Dim xData(,) As Single
        Dim yData(,,) As Single
        Dim timeCounter() As Single

        ''' <summary>
        ''' indexEnd is the last sample index drawn; indexMax is the last index ScalePlot converts
        ''' and a cursor may reach.
        ''' </summary>
        Dim indexEnd As Integer
        Dim indexMax As Integer
        Dim xMin As Single
        Dim xMax As Single

        Dim yMin(,) As Single
        Dim yMax(,) As Single

        Dim windowLeft() As Integer
        Dim windowTop() As Integer
        Dim windowHeight() As Integer
        Dim windowWidth() As Integer

        ''' <summary>
        ''' Cursor positions are sample indexes, not pixels.
        ''' </summary>
        Dim cursorAIndex As Integer
        Dim cursorBIndex As Integer
    End Structure

    Public Sub New()
        MyBase.New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Handlers fired while SetupFrame builds and selects controls check this flag and do
        ' nothing until it turns True below.
        setupFinishedFlag = False

        ' Add any initialization after the InitializeComponent() call.
        Me.DoubleBuffered = True
        ' The form repaints on every timer tick and on each mouse move during a cursor drag, so
        ' double buffering keeps the traces from flickering.
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)

        plotColor(0) = Color.White
        plotColor(1) = Color.Yellow
        plotColor(2) = Color.Green
        plotColor(3) = Color.Aquamarine

        ' The buffers must exist first, because SetupFrame ends by calling setupMaxMin, which
        ' writes into yMin and yMax.
        InitGraphicsData()
        SetupFrame()

        Me.Text = "Real Time Plot"
        Me.windowNumber = frmGlobal.frmRtpWindowNumber

        startFlag = False
        ' From here on the combo, radio button and check box handlers act on user changes.
        setupFinishedFlag = True
        ' Samples arrive at the main form's timer rate, one per tick.
        Timer1.Interval = frmMain.Timer1.Interval
    End Sub

    ''' <summary>
    ''' Every buffer holds indexes 0 to 2048, above index 600, the most that the longest time range
    ''' (tag 60 times 10) reaches; the dimensions of size 4 match the four windows and four rows.
    ''' </summary>
    Private Sub InitGraphicsData()
        ReDim graphData.xRaw(2048)
        ReDim graphData.timeCounter(2048)
        ReDim graphData.yRaw(2048, 3, 3)
        ReDim graphData.xData(2048, 3)
        ReDim graphData.yData(2048, 3, 3)
        ReDim graphData.yMin(3, 3)
        ReDim graphData.yMax(3, 3)
        ReDim graphData.windowHeight(3)
        ReDim graphData.windowLeft(3)
        ReDim graphData.windowTop(3)
        ReDim graphData.windowWidth(3)
    End Sub

    Private Sub frmActivated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Tells the rest of the program which saved window has focus; Deactivate resets it to 0.
        frmGlobal.windowWithFocus = windowNumber
    End Sub

    Private Sub frmDeactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        frmGlobal.windowWithFocus = 0
    End Sub

    Private Sub frmFormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only a close by the user marks the window as not open, so a close for any other reason
        ' leaves it marked for restoring.
        If e.CloseReason = CloseReason.UserClosing Then
            frmGlobal.saveWindow(windowNumber).open = False
        End If
        ' The window state is saved for every close reason.
        frmGlobal.saveWindow(windowNumber).windowState = Me.WindowState

        ' With the flag set the form is hidden instead of closed, so this instance and its
        ' buffered samples stay alive.
        If frmGlobal.overrideDisposeFlag = True Then
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub

    ' Globally call these when window movement should be made
    Public Sub SetupWindow()
        ' Saved bounds apply only in the Normal state; the saved window state is then applied, and
        ' layout and unit labels are rebuilt for the restored size.
        frmGlobal.saveWindow(windowNumber).open = True
        If (Me.WindowState = FormWindowState.Normal) Then
            Me.Top = frmGlobal.saveWindow(windowNumber).top
            Me.Left = frmGlobal.saveWindow(windowNumber).left
            Me.Width = frmGlobal.saveWindow(windowNumber).width
            Me.Height = frmGlobal.saveWindow(windowNumber).height
        End If
        Me.WindowState = frmGlobal.saveWindow(windowNumber).windowState
        Me.Visible = True

        MoveGrid()
        fixUnits()
    End Sub

    Public Sub SaveFormPosition()
        ' Only Normal bounds are stored, so maximizing does not overwrite the size the window
        ' returns to.
        If (Me.WindowState = FormWindowState.Normal) Then
            frmGlobal.saveWindow(windowNumber).top = Me.Top
            frmGlobal.saveWindow(windowNumber).left = Me.Left
            frmGlobal.saveWindow(windowNumber).width = Me.Width
            frmGlobal.saveWindow(windowNumber).height = Me.Height
        End If
    End Sub

    Private Sub frmRtp_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' Traces, grid lines and cursors are drawn straight on the form to the right of LeftPanel;
        ' the plot panels only host the channel controls.
        DrawGraph(e.Graphics)
    End Sub

    Private Sub frm_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        ' Layout is redone once the user finishes resizing, and the repaint rescales every trace
        ' to the new window sizes.
        SaveFormPosition()
        MoveGrid()
        Me.Refresh()
    End Sub

    Private Sub buildComboNew()
        ' Highest item index of frmGlobal.rtpItemArray, used to range-check stored selections.
        Dim rtpItemArrayMax As Byte = UBound(frmGlobal.rtpItemArray)
        Dim i As Integer, j As Integer, k As Integer

        ' Add items to combo
        For i = 0 To UBound(channelCombo)
            channelCombo(i).Items.Clear()
            For j = 0 To UBound(frmGlobal.rtpItemArray)
                channelCombo(i).Items.Add(frmGlobal.rtpItemArray(j))
            Next
        Next

        ' Select the current config data
        For k = 0 To UBound(frmGlobal.rtpChannel)
            ' A stored item outside the list is replaced by item 0 in both the combo and
            ' frmGlobal.rtpChannel, so the stored setting matches what the combo shows.
            If frmGlobal.rtpChannel(k) <= rtpItemArrayMax And frmGlobal.rtpChannel(k) >= 0 Then
                channelCombo(k).SelectedIndex = frmGlobal.rtpChannel(k)
            Else
                channelCombo(k).SelectedIndex = 0
                frmGlobal.rtpChannel(k) = 0
            End If
        Next

        fixUnits()

    End Sub

    ' These set so history always shows the unit as it was when
    ' plotted rather than the current unit
    Private Sub fixUnits()
        Dim i As Integer

        ' Unit settings in frmGlobal are refreshed first, so the formats and units copied below
        ' are current.
        frmGlobal.SetupUnits()

        ' Every item starts with format "F0" and no unit, item 0 is cleared, and only items 1 to 7
        ' are overwritten below.
        channelFormat(0) = ""
        channelUnit(0) = ""
        For i = 1 To UBound(channelFormat)
            channelFormat(i) = "F0"
            channelUnit(i) = ""
        Next

        channelFormat(1) = frmGlobal.realTimeData.rpm.format
        channelUnit(1) = frmGlobal.realTimeData.rpm.unit

        channelFormat(2) = frmGlobal.realTimeData.tps.format
        channelUnit(2) = frmGlobal.realTimeData.tps.unit

        channelFormat(3) = frmGlobal.realTimeData.map.format
        channelUnit(3) = frmGlobal.realTimeData.map.unit

        channelFormat(4) = frmGlobal.realTimeData.lambda1.format
        channelUnit(4) = frmGlobal.realTimeData.lambda1.unit

        ' Items 4, 5 and 6 all take lambda1's format and unit, item 7 takes tps's, and items 8 and
        ' 9 keep "F0" with no unit.
        channelFormat(5) = frmGlobal.realTimeData.lambda1.format
        channelUnit(5) = frmGlobal.realTimeData.lambda1.unit

        channelFormat(6) = frmGlobal.realTimeData.lambda1.format
        channelUnit(6) = frmGlobal.realTimeData.lambda1.unit

        channelFormat(7) = frmGlobal.realTimeData.tps.format
        channelUnit(7) = frmGlobal.realTimeData.tps.unit
    End Sub

    Private Sub SetupFrame()
        Dim channelIndex As Integer
        Dim plotIndex As Integer
        Dim rowIndex As Integer
        Dim labelY As Integer
        Dim rowIndex1 As Integer
        Dim channelMenuWidth As Integer

        ' Start toggles sampling through startStop.
        startButton = New System.Windows.Forms.Button
        startButton.Text = "Start"
        startButton.Font = New System.Drawing.Font("Arial", frmGlobal.fontSize8, FontStyle.Regular)
        LeftPanel.Controls.Add(startButton)
        AddHandler startButton.Click, AddressOf startButtonClick


        gridCheckBox = New CheckBox
        Me.Controls.Add(gridCheckBox)
        With gridCheckBox
            .Text = "Include Grid"
            .AutoSize = True
            .ForeColor = Color.White
            .BackColor = plotBackgroundColor
            AddHandler .Click, AddressOf gridCheck_click
        End With

        ' timeLabel later shows the A to B interval written by updateCursors.
        timeLabel = New Label
        timeLabel.Text = "Interval A->B:"
        Me.Controls.Add(timeLabel)
        timeLabel.ForeColor = Color.White
        timeLabel.BackColor = plotBackgroundColor
        timeLabel.AutoSize = False
        timeLabel.Width = UNIT_LOCATION
        timeLabel.Font = New System.Drawing.Font("Arial", frmGlobal.fontSize8, FontStyle.Regular)
        timeRangeLabel = New Label
        timeRangeLabel.Text = "Time Range:"
        Me.Controls.Add(timeRangeLabel)
        timeRangeLabel.ForeColor = Color.White
        timeRangeLabel.BackColor = plotBackgroundColor
        timeRangeLabel.AutoSize = True
        timeRangeLabel.Font = New System.Drawing.Font("Arial", frmGlobal.fontSize8, FontStyle.Regular)
        For labelY = 0 To 3
            timeRange(labelY) = New RadioButton
            Me.Controls.Add(timeRange(labelY))
            timeRange(labelY).ForeColor = Color.White
            timeRange(labelY).BackColor = plotBackgroundColor
            timeRange(labelY).AutoSize = True
            timeRange(labelY).Font = New System.Drawing.Font("Arial", frmGlobal.fontSize8, FontStyle.Regular)
            AddHandler timeRange(labelY).CheckedChanged, AddressOf timeRangeChanged
        Next
        ' Each tag is a range length; timeRangeChanged multiplies it by 10 to get the number of
        ' sample steps, so 15 gives 150.
        timeRange(0).Tag = 5
        timeRange(1).Tag = 15
        timeRange(2).Tag = 30
        timeRange(3).Tag = 60
        ' Mono keeps an AutoSize button at its first width, so each gets its real width here.
        For labelY = 0 To 3
            timeRange(labelY).Text = timeRange(labelY).Tag
            timeRange(labelY).Size = timeRange(labelY).PreferredSize
        Next
        gridCheckBox.Size = gridCheckBox.PreferredSize
        ' setupFinishedFlag is still False, so any CheckedChanged raised here is ignored; the
        ' matching length of 150 comes from maxDataLength = UNIT_LOCATION further down.
        timeRange(1).Select()

        ' Dashed pens for the window borders and the optional quarter lines drawn in DrawGraph.
        plotGridPen.DashStyle = Drawing2D.DashStyle.Dash
        plotGridPen1.DashStyle = Drawing2D.DashStyle.Dash

        For plotIndex = 0 To UBound(plotPanel)
            plotPanel(plotIndex) = New Panel
            LeftPanel.Controls.Add(plotPanel(plotIndex))
            With plotPanel(plotIndex)
                ' Tag holds the window number.
                .Tag = plotIndex
                .BorderStyle = BorderStyle.FixedSingle
                AddHandler .Paint, AddressOf plotPanel_Paint
            End With
        Next

        ' Channel slots are numbered window * 4 + row, so window 2, row 1 is slot 9; the same
        ' numbering indexes frmGlobal.rtpChannel, rtpMin and rtpMax.
        channelIndex = 0
        For plotIndex = 0 To 3
            For rowIndex = 0 To 3
                channelCombo(channelIndex) = New MyComboBox
                plotPanel(plotIndex).Controls.Add(channelCombo(channelIndex))
                channelCombo(channelIndex).Font = New System.Drawing.Font("Arial", frmGlobal.fontSize8, FontStyle.Regular)
                channelCombo(channelIndex).Width = 130
                ' Tag carries the slot number so the shared SelectedIndexChanged handler knows
                ' which setting to update.
                channelCombo(channelIndex).Tag = channelIndex
                channelCombo(channelIndex).MyFormatFlag = TextFormatFlags.HorizontalCenter
                AddHandler channelCombo(channelIndex).SelectedIndexChanged, AddressOf channelSelectedIndexChanged

                setupButton(channelIndex) = New Button
                plotPanel(plotIndex).Controls.Add(setupButton(channelIndex))
                With setupButton(channelIndex)
                    ' The same slot number tells setupbutton_click which limits to edit; the
                    ' button is a square sized from the first combo's height.
                    .Tag = channelIndex
                    .Text = ""
                    .Height = channelCombo(0).Height
                    .Width = channelCombo(0).Height
                    AddHandler .Click, AddressOf setupbutton_click
                End With

                channelIndex = channelIndex + 1
            Next
        Next

        channelMenuWidth = 48

        ' Add Labels
        LeftPanel.BackColor = Me.BackColor
        ' Column headings above the plot panels, placed at the column offsets by MoveGrid.
        For labelY = 0 To UBound(valueLabel)
            valueLabel(labelY) = New Label
            LeftPanel.Controls.Add(valueLabel(labelY))
            With valueLabel(labelY)
                .TextAlign = ContentAlignment.MiddleCenter
                .AutoSize = False
                .Width = channelMenuWidth
                .Font = New System.Drawing.Font("Arial", frmGlobal.fontSize8, FontStyle.Bold)
            End With
        Next
        valueLabel(0).Text = "Unit"
        valueLabel(1).Text = "Value"

        For labelY = 0 To 1
            cursorLabel(labelY) = New Label
            LeftPanel.Controls.Add(cursorLabel(labelY))
            With cursorLabel(labelY)
                .TextAlign = ContentAlignment.MiddleCenter
                .AutoSize = False
                .Width = channelMenuWidth
                cursorLabel(labelY).Font = New System.Drawing.Font("Arial", frmGlobal.fontSize8, FontStyle.Bold)
            End With
        Next
        cursorLabel(0).Text = "Cursor" + ControlChars.CrLf + "A"
        cursorLabel(1).Text = "Cursor" + ControlChars.CrLf + "B"
        cursorLabel(0).ForeColor = cursorAColor
        cursorLabel(1).ForeColor = cursorBColor

        channelIndex = 0
        For plotIndex = 0 To 3
            For rowIndex1 = 0 To 3

                ' Per-slot labels for the current value, the unit and the values under cursors A
                ' and B; MoveGrid sets their positions.
                currentValueLabel(channelIndex) = New Label
                plotPanel(plotIndex).Controls.Add(currentValueLabel(channelIndex))
                With currentValueLabel(channelIndex)
                    .Font = New System.Drawing.Font("Arial", frmGlobal.fontSize8, FontStyle.Bold)
                    .Text = ""
                    .AutoSize = False
                    .Width = channelMenuWidth
                    .TextAlign = ContentAlignment.MiddleCenter
                    .BackColor = plotPanel(plotIndex).BackColor
                End With

                currentUnitLabel(channelIndex) = New Label
                plotPanel(plotIndex).Controls.Add(currentUnitLabel(channelIndex))
                With currentUnitLabel(channelIndex)
                    .Font = New System.Drawing.Font("Arial", frmGlobal.fontSize8, FontStyle.Bold)
                    .Text = ""
                    .AutoSize = False
                    .Width = channelMenuWidth
                    .TextAlign = ContentAlignment.MiddleCenter
                    .BackColor = plotPanel(plotIndex).BackColor
                End With

                cursorALabel(channelIndex) = New Label
                plotPanel(plotIndex).Controls.Add(cursorALabel(channelIndex))
                With cursorALabel(channelIndex)
                    .Font = New System.Drawing.Font("Arial", frmGlobal.fontSize8, FontStyle.Bold)
                    .Text = ""
                    .AutoSize = False
                    .Width = channelMenuWidth
                    .TextAlign = ContentAlignment.MiddleCenter
                    .BackColor = plotPanel(plotIndex).BackColor
                End With

                cursorBLabel(channelIndex) = New Label
                plotPanel(plotIndex).Controls.Add(cursorBLabel(channelIndex))
                With cursorBLabel(channelIndex)
                    .Font = New System.Drawing.Font("Arial", frmGlobal.fontSize8, FontStyle.Bold)
                    .Text = ""
                    .AutoSize = False
                    .Width = channelMenuWidth
                    .TextAlign = ContentAlignment.MiddleCenter
                    .BackColor = plotPanel(plotIndex).BackColor
                End With

                channelIndex = channelIndex + 1
            Next
        Next

        ' The form turns black so the grid and trace colors drawn in DrawGraph show against it,
        ' while LeftPanel keeps the color it took above.
        Me.BackColor = plotBackgroundColor
        gridCheckBox.Checked = frmGlobal.rtpGridFlag
        ' Starts at 150 sample steps, the same length the 15 range button gives.
        maxDataLength = UNIT_LOCATION

        ' The combos are loaded while setupFinishedFlag is still False, so their
        ' SelectedIndexChanged handler does not overwrite the stored limits with defaults.
        buildComboNew()

        setupMaxMin()
    End Sub

    Private Sub setupMaxMin()
        Dim channel As Integer, index As Integer, item As Integer

        ' The x range always spans 0 to maxDataLength sample steps, so the last sample lands on
        ' the window's right edge.
        graphData.xMin = 0
        graphData.xMax = maxDataLength

        channel = 0
        ' Copies the stored limits of slot window * 4 + row into yMin and yMax at (window, row).
        For index = 0 To 3
            For fNum = 0 To 3
                item = frmGlobal.rtpChannel(channel)
                graphData.yMin(index, fNum) = frmGlobal.rtpMin(channel)
                graphData.yMax(index, fNum) = frmGlobal.rtpMax(channel)
                channel += 1
            Next
        Next

        ' Cursors start at samples 10 and 20; because this also runs after a channel or limit
        ' change, such changes move both cursors back there.
        graphData.indexMax = maxDataLength
        graphData.cursorAIndex = 10
        graphData.cursorBIndex = 20
    End Sub

    Private Sub timeRangeChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If setupFinishedFlag Then
            Dim RB As RadioButton = sender
            If RB.Checked = True Then
                ' For example, the 30 button gives 300 sample steps; the x scale and the last
                ' convertible index follow it.
                maxDataLength = RB.Tag * 10
                graphData.xMax = maxDataLength

                graphData.indexMax = maxDataLength
                ' A shorter range keeps both indexes inside its positions.
                If currentDataIndex > maxDataLength Then currentDataIndex = maxDataLength
                If graphData.indexEnd > maxDataLength Then graphData.indexEnd = maxDataLength

                ' Filling resumes at the clamped currentDataIndex: a longer range appends from
                ' where the old one ended until the new length is reached, while a shorter one
                ' ends the fill on the next tick.
                fillingBufferFlag = True
            End If
        End If
    End Sub

    Private Sub channelSelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If setupFinishedFlag Then
            Dim channelCombo As MyComboBox = sender
            Dim channelIndex As Integer = channelCombo.Tag
            Dim comboIndex As Integer = Me.channelCombo(channelIndex).SelectedIndex
            ' The combo index is stored as this slot's item number.
            frmGlobal.rtpChannel(channelIndex) = comboIndex

            ' Default limits for the new item are picked through frmGlobal for this slot's max and
            ' min entries.
            frmGlobal.pickRtpDefaultMaxMin(comboIndex, frmGlobal.rtpMax(channelIndex), frmGlobal.rtpMin(channelIndex))

            ' Choosing any item other than 0 sets indexEnd to 0, so no trace is drawn until the
            ' next tick sets it again.
            If comboIndex <> 0 Then
                graphData.indexEnd = 0
            End If

            ' Limits are reloaded, and layout is rebuilt because item 0 in a window's first slot
            ' collapses that window.
            setupMaxMin()
            MoveGrid()
            Me.Refresh()
        End If
    End Sub

    Private Sub startStop()
        startFlag = Not (startFlag)
        If startFlag Then
            Timer1.Enabled = True
            startButton.Text = "Stop"

            ' Each start refills the buffer from index 0; older samples stay in the arrays, but
            ' after the first tick indexEnd follows the new writes, so they are not drawn.
            fillingBufferFlag = True
            currentDataIndex = 0
        Else
            Timer1.Enabled = False
            startButton.Text = "Start"
        End If
    End Sub

    Private Sub startButtonClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        startStop()
    End Sub

    Private Sub MoveGrid()
        Dim panel_top As Single
        Dim label_top As Single
        Dim panel_edge As Single

        Dim setupLabelHeight As Integer
        Dim rowIndex As Integer
        Dim channelIndex As Integer

        Dim graphHeight As Single
        Dim plotCount As Single
        Dim plotHeight As Single

        ' Layout waits until construction has finished, since every control it moves is created in
        ' SetupFrame.
        If setupFinishedFlag = False Then Exit Sub

        startButton.Location = New Point(35, 5)

        timeLabel.Location = New Point(345, 5)

        timeRangeLabel.Location = New Point(timeLabel.Right + 50, 5)
        timeRange(0).Location = New Point(timeRangeLabel.Right + 10, 5)
        For rowIndex = 1 To 3
            timeRange(rowIndex).Location = New Point(timeRange(rowIndex - 1).Right + 10, 5)
        Next
        gridCheckBox.Location = New Point(timeRange(3).Right + 20, 5)

        ' Set for scaling.
        LeftPanel.Location = New Point(0, 0)
        LeftPanel.Height = Me.ClientSize.Height
        ' Qualified: the local panel_edge hides the constant here, as names ignore case.
        LeftPanel.Width = frmRtp.PANEL_EDGE

        ' Setup dimensions for the 4 windows
        With graphData
            ' Windows start at x = PANEL_EDGE and fill the rest of the client width.
            panel_top = LeftPanel.Top
            panel_edge = LeftPanel.Left + LeftPanel.Width
            plotCount = 0
            ' A window whose first slot (0, 4, 8 or 12) holds item 0 gets only the 30 pixel strip,
            ' and the open windows share what remains.
            For rowIndex = 0 To 12 Step 4
                If frmGlobal.rtpChannel(rowIndex) = 0 Then
                    plotCount += 1
                End If
            Next
            setupLabelHeight = 30
            ' 40 pixels of the height are kept for the top row of controls; windows start at y =
            ' 35.
            graphHeight = LeftPanel.Height - 40

            ' plotCount counts collapsed plots. With a client height of 440, graphHeight is 400,
            ' and one collapsed plot gives (400 - 30) / 3 = 123.3 per plot. When all four are
            ' collapsed no case matches, but plotHeight is then not used.
            Select Case plotCount
                Case 0
                    plotHeight = graphHeight / 4
                Case 1
                    plotHeight = (graphHeight - setupLabelHeight) / 3
                Case 2
                    plotHeight = (graphHeight - setupLabelHeight * 2) / 2
                Case 3
                    plotHeight = graphHeight - setupLabelHeight * 3

            End Select

            ' Windows stack downward, each top being the previous top plus its height; with 400
            ' pixels and windows 0 and 2 open, each open one is (400 - 60) / 2 = 170 high and the
            ' tops are 35, 205, 235 and 405.
            channelIndex = 0
            For rowIndex = 0 To 12 Step 4
                .windowLeft(channelIndex) = panel_edge
                .windowWidth(channelIndex) = ClientSize.Width - panel_edge
                If frmGlobal.rtpChannel(rowIndex) = 0 Then
                    .windowHeight(channelIndex) = setupLabelHeight
                Else
                    .windowHeight(channelIndex) = plotHeight
                End If
                If channelIndex = 0 Then
                    .windowTop(channelIndex) = 35 + panel_top
                Else
                    .windowTop(channelIndex) = .windowTop(channelIndex - 1) + .windowHeight(channelIndex - 1)
                End If
                channelIndex = channelIndex + 1
            Next

            valueLabel(0).Location = New Point(UNIT_LOCATION + 2, 5)
            valueLabel(1).Location = New Point(VALUE_LOCATION + 2, 5)
            cursorLabel(0).Location = New Point(CURSOR_A_LOCATION + 2, 5)
            cursorLabel(1).Location = New Point(CURSOR_B_LOCATION + 2, 5)

            ' Each plot panel lines up with its window's top and is 2 pixels shorter, which leaves
            ' a gap between panels.
            For channelIndex = 0 To 3
                panel_top = .windowTop(channelIndex)
                plotPanel(channelIndex).Location = New Point(0, panel_top)
                plotPanel(channelIndex).Height = .windowHeight(channelIndex) - 2
                plotPanel(channelIndex).Width = LeftPanel.Width
            Next

            channelIndex = 0
            For plotIndex = 0 To 3
                ' Rows inside a panel are spaced by the combo height plus 5.
                label_top = 0
                For rowLabel = 0 To 3
                    cursorALabel(channelIndex).Text = "A"
                    cursorBLabel(channelIndex).Text = "B"
                    currentValueLabel(channelIndex).Text = ""
                    ' The unit label is looked up by the slot's item number; the value is cleared
                    ' and the cursor labels reset until the next tick and paint fill them.
                    currentUnitLabel(channelIndex).Text = channelUnit(frmGlobal.rtpChannel(channelIndex))
                    setupButton(channelIndex).Location = New Point(1, label_top + 1)
                    channelCombo(channelIndex).Location = New Point(setupButton(channelIndex).Right + 1, label_top + 3)

                    currentUnitLabel(channelIndex).Location = New Point(UNIT_LOCATION + 1, label_top)
                    cursorALabel(channelIndex).Location = New Point(CURSOR_A_LOCATION + 1, label_top)
                    cursorBLabel(channelIndex).Location = New Point(CURSOR_B_LOCATION + 1, label_top)
                    currentValueLabel(channelIndex).Location = New Point(VALUE_LOCATION + 1, label_top)
                    channelIndex += 1
                    label_top = label_top + channelCombo(0).Height + 5
                Next
            Next
        End With
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' With 150 steps the ticks fill indexes 0 to 150, and the tick that writes 150 ends
        ' filling, so every later tick scrolls.
        LoadGraphicsData(currentDataIndex)
        If currentDataIndex >= maxDataLength Then
            fillingBufferFlag = False
        Else
            currentDataIndex += 1
        End If

        ' The repaint runs DrawGraph, which rescales the whole buffer.
        Me.Refresh()

    End Sub

    Private Sub DrawAnalogGraph(ByVal e As System.Drawing.Graphics, ByVal windowNumber As Integer, ByVal lineNumber As Integer)
        Dim index As Integer
        Dim lineWidth As Single

        lineWidth = 1
        ' A pen is made per call with the row's color and disposed at the end, so the shared
        ' plotLinePen is left unchanged.
        Dim myLinePen As New Pen(plotLineColor, lineWidth)
        myLinePen.Color = plotColor(lineNumber)

        ' Joins samples 0 to indexEnd in order; with indexEnd 0 no segment is drawn.
        For index = 0 To graphData.indexEnd - 1
            e.DrawLine(myLinePen, _
            graphData.xData(index, windowNumber), _
            graphData.yData(index, windowNumber, lineNumber), _
            graphData.xData(index + 1, windowNumber), _
            graphData.yData(index + 1, windowNumber, lineNumber))
        Next
        myLinePen.Dispose()

    End Sub

    Private Sub LoadGraphicsData(ByVal index As Integer)
        Dim plotIndex As Integer
        Dim rowIndex As Integer
        Dim channelIndex As Integer, tmpIndex As Integer

        ' Once full, every sample and its time stamp move one place toward index 0, dropping the
        ' oldest, and the new sample goes at maxDataLength.
        If fillingBufferFlag = False Then
            For rowIndex = 0 To 3
                For tmpIndex = 0 To maxDataLength - 1
                    graphData.yRaw(tmpIndex, 0, rowIndex) = graphData.yRaw(tmpIndex + 1, 0, rowIndex)
                    graphData.yRaw(tmpIndex, 1, rowIndex) = graphData.yRaw(tmpIndex + 1, 1, rowIndex)
                    graphData.yRaw(tmpIndex, 2, rowIndex) = graphData.yRaw(tmpIndex + 1, 2, rowIndex)
                    graphData.yRaw(tmpIndex, 3, rowIndex) = graphData.yRaw(tmpIndex + 1, 3, rowIndex)
                Next
            Next
            ' The time stamps move once a tick, like the samples.
            For tmpIndex = 0 To maxDataLength - 1
                graphData.timeCounter(tmpIndex) = graphData.timeCounter(tmpIndex + 1)
            Next
            ' The argument is replaced, so the caller's index has no effect once the buffer is
            ' full.
            index = maxDataLength
            graphData.timeCounter(index) = frmGlobal.realTimeData.timeCounter
        Else
            ' xRaw is written only while filling; after that it already holds 0 to maxDataLength
            ' and stays fixed while the y values scroll.
            graphData.xRaw(index) = index
            graphData.timeCounter(index) = frmGlobal.realTimeData.timeCounter
        End If
        ' indexEnd follows the last written index, which DrawAnalogGraph and updateCursors treat
        ' as the end of valid data.
        graphData.indexEnd = index

        channelIndex = 0
        For plotIndex = 0 To 3
            For rowIndex = 0 To 3
                ' Item 0 stores 0, so an unused slot still holds a value.
                graphData.yRaw(index, plotIndex, rowIndex) = getData(frmGlobal.rtpChannel(channelIndex))

                If frmGlobal.rtpChannel(channelIndex) = 0 Then
                    currentValueLabel(channelIndex).Text = ""
                    currentValueLabel(channelIndex).BackColor = gridBackgroundColor
                Else
                    currentValueLabel(channelIndex).Text = _
                        graphData.yRaw(index, plotIndex, rowIndex).ToString(channelFormat(frmGlobal.rtpChannel(channelIndex)))
                    ' The value label's background matches the trace color of its row.
                    currentValueLabel(channelIndex).BackColor = plotColor(rowIndex)
                End If
                channelIndex += 1
            Next
        Next

    End Sub

    Private Function getData(ByVal index As Integer) As Single

        ' Maps an item number to its live value; item 0 and any number above 9 give 0.
        Select Case index
            Case 0
                Return 0.0
            Case 1
                Return frmGlobal.realTimeData.rpm.cal
            Case 2
                Return frmGlobal.realTimeData.tps.cal
            Case 3
                Return frmGlobal.realTimeData.map.cal
            Case 4
                Return frmGlobal.realTimeData.lambda1.cal
            Case 5
                Return frmGlobal.realTimeData.lambda2.cal
            Case 6
                Return frmGlobal.realTimeData.lambdaControlDesiredLambda.cal
            Case 7
                Return frmGlobal.realTimeData.etcTpsDesiredPercent
            Case 8
                Return frmGlobal.realTimeData.vvtCam1Angle
            Case 9
                Return frmGlobal.realTimeData.vvtCam1AngleDesired
            Case Else
                Return 0.0
        End Select
    End Function

    Public Sub updateRealTimeData()
        Dim rowIndex As Integer

        Dim item As Integer, data As Single
        ' Updates all sixteen value labels without touching the buffer; item numbers of 0 or below
        ' leave the label blank.
        For rowIndex = 0 To UBound(channelCombo)
            item = frmGlobal.rtpChannel(rowIndex)
            data = getData(item)

            If item <= 0 Then
                currentValueLabel(rowIndex).Text = ""
            Else
                currentValueLabel(rowIndex).Text = data.ToString(channelFormat(item))
            End If
        Next

    End Sub

    Private Sub updateCursors()
        Dim deltaIndex As Long
        Dim deltaTime As Single
        Dim cursorAvalid As Boolean
        Dim cursorBvalid As Boolean
        Dim plotIndex As Integer
        Dim rowIndex As Integer
        Dim item As Integer

        ' Update cursor labels


        cursorAvalid = False
        cursorBvalid = False
        plotIndex = 0
        For rowIndex = 0 To 3
            For fNum = 0 To 3
                item = frmGlobal.rtpChannel(plotIndex)
                ' Unused slots have their labels blanked and set to the grid background color.
                If item = 0 Then
                    currentValueLabel(plotIndex).Text = ""
                    cursorALabel(plotIndex).Text = ""
                    cursorBLabel(plotIndex).Text = ""
                    cursorALabel(plotIndex).BackColor = gridBackgroundColor
                    cursorBLabel(plotIndex).BackColor = gridBackgroundColor
                Else
                    ' Set colors of cursor lable.
                    cursorALabel(plotIndex).BackColor = plotColor(fNum)
                    cursorBLabel(plotIndex).BackColor = plotColor(fNum)

                    ' Cursor a
                    If (graphData.indexEnd < graphData.cursorAIndex) Then
                        ' A cursor past the last written sample leaves that slot's label blank.
                        cursorALabel(plotIndex).Text = ""
                    Else
                        ' Values come from yRaw at the cursor index, formatted with the item's
                        ' format.
                        cursorALabel(plotIndex).Text = _
                             graphData.yRaw(graphData.cursorAIndex, rowIndex, fNum).ToString(channelFormat(item))
                        cursorAvalid = True
                    End If

                    ' Cursor b
                    If (graphData.indexEnd < graphData.cursorBIndex) Then
                        cursorBLabel(plotIndex).Text = ""
                    Else
                        cursorBLabel(plotIndex).Text = _
                                graphData.yRaw(graphData.cursorBIndex, rowIndex, fNum).ToString(channelFormat(item))
                        cursorBvalid = True
                    End If
                End If

                plotIndex += 1
            Next
        Next

        ' Cursor A -> B time interval
        If (cursorAvalid And cursorBvalid) Then
            ' The interval appears only when some slot has both cursors on written data; only the
            ' sign of this pixel distance is used, telling whether B lies right or left of A.
            deltaIndex = graphData.xData(graphData.cursorBIndex, 0) - graphData.xData(graphData.cursorAIndex, 0)
            ' The counter difference is divided by 800 and shown with two decimals; counters of
            ' 1600 at A and 2400 at B give 1.00.
            deltaTime = (graphData.timeCounter(graphData.cursorBIndex) - _
                         graphData.timeCounter(graphData.cursorAIndex)) / 800

            ' When the counter difference has the opposite sign to the cursor order, 81.91875 is
            ' added or subtracted; with B right of A and a difference of -1.50, the shown interval
            ' is 80.42.
            If deltaIndex > 0 Then
                If deltaTime < 0 Then
                    deltaTime = 81.91875 + deltaTime
                End If
            End If
            If deltaIndex < 0 Then
                If deltaTime > 0 Then
                    deltaTime = deltaTime - 81.91875
                End If
            End If
            timeLabel.Text = "Interval A->B: " + deltaTime.ToString("F2")
        Else
            timeLabel.Text = ""
        End If
    End Sub

    Private Sub DrawGraph(ByVal e As System.Drawing.Graphics)
        Dim x_cursor As Single
        Dim y_cursor1 As Single
        Dim y_cursor2 As Single
        Dim rowIndex As Integer
        Dim plotIndex As Integer
        Dim columnIndex As Integer
        Dim channelIndex As Integer
        Dim y_grid As Single

        If setupFinishedFlag = False Then Exit Sub
        SuspendLayout()
        ' Every paint converts the whole buffer to pixels from the current geometry and limits, so
        ' a resize or new limits take effect at once.
        ScalePlot()

        '  Draw the black background grids and set up for multiple windows screen configuration.
        channelIndex = 0
        For plotIndex = 0 To 3
            ' Top border of each window, drawn even for a collapsed window.
            e.DrawLine(plotGridPen, graphData.windowLeft(plotIndex), _
                       graphData.windowTop(plotIndex), graphData.windowLeft(plotIndex) + graphData.windowWidth(plotIndex), graphData.windowTop(plotIndex))
            ' With the grid on, an open window gets dashed lines at a quarter, half and three
            ' quarters of its height, at 60, 85 and 110 for a window at top 35 with height 100.
            If gridCheckBox.Checked Then
                If Not frmGlobal.rtpChannel(channelIndex) = 0 Then
                    y_grid = graphData.windowTop(plotIndex) + graphData.windowHeight(plotIndex) / 4
                    e.DrawLine(plotGridPen1, graphData.windowLeft(plotIndex), y_grid, _
                               graphData.windowLeft(plotIndex) + graphData.windowWidth(plotIndex), y_grid)
                    y_grid = graphData.windowTop(plotIndex) + graphData.windowHeight(plotIndex) / 2
                    e.DrawLine(plotGridPen1, graphData.windowLeft(plotIndex), y_grid, _
                               graphData.windowLeft(plotIndex) + graphData.windowWidth(plotIndex), y_grid)
                    y_grid = graphData.windowTop(plotIndex) + graphData.windowHeight(plotIndex) * 3 / 4
                    e.DrawLine(plotGridPen1, graphData.windowLeft(plotIndex), y_grid, _
                               graphData.windowLeft(plotIndex) + graphData.windowWidth(plotIndex), y_grid)
                End If
            End If
            ' channelIndex steps by 4, so it reads each window's first slot.
            channelIndex = channelIndex + 4
        Next

        ' Closing line along the bottom of the last window.
        e.DrawLine(plotGridPen, graphData.windowLeft(3), _
                   graphData.windowTop(3) + graphData.windowHeight(3), graphData.windowLeft(3) + graphData.windowWidth(3), graphData.windowTop(3) + graphData.windowHeight(3))

        channelIndex = 0
        For rowIndex = 0 To 3
            For columnIndex = 0 To 3
                ' A trace is drawn only when its slot has an item and the window's first combo is
                ' not 0, so a collapsed window draws nothing even if its other slots are set.
                If Not frmGlobal.rtpChannel(channelIndex) = 0 Then
                    If Not channelCombo(rowIndex * 4).SelectedIndex = 0 Then
                        DrawAnalogGraph(e, rowIndex, columnIndex)
                    End If
                End If
                channelIndex = channelIndex + 1
            Next
        Next

        ' Draw cursors
        If graphData.cursorAIndex <= graphData.indexMax Then
            ' A cursor past indexMax, as after a shorter time range, is not drawn and keeps its
            ' old hit-test x; while dragging the line follows the mouse, otherwise it sits at the
            ' sample's x, which all windows share since they have the same left and width.
            If moveCursorAFlag Then
                x_cursor = mouseX
            Else
                x_cursor = graphData.xData(graphData.cursorAIndex, 0)
            End If
            y_cursor1 = graphData.windowTop(0)
            ' The line spans from the top of window 0 to the bottom of window 3.
            y_cursor2 = graphData.windowTop(3) + graphData.windowHeight(3)
            e.DrawLine(cursorAPen, x_cursor, y_cursor1, x_cursor, y_cursor2)
            ' Stored for hit-testing in PlotMouseDown and for snapping in AdjustCursor.
            cursorAx = x_cursor
        End If

        If graphData.cursorBIndex <= graphData.indexMax Then
            If moveCursorBFlag Then
                x_cursor = mouseX
            Else
                x_cursor = graphData.xData(graphData.cursorBIndex, 0)
            End If
            y_cursor1 = graphData.windowTop(0)
            y_cursor2 = graphData.windowTop(3) + graphData.windowHeight(3)
            e.DrawLine(cursorBPen, x_cursor, y_cursor1, x_cursor, y_cursor2)
            cursorBx = x_cursor
        End If

        ResumeLayout()
        ' Labels are refreshed after drawing, from the cursor indexes as they stand.
        updateCursors()
    End Sub

    Private Sub ScalePlot()
        Dim index As Integer
        Dim fNum As Integer
        Dim rowIndex As Integer

        ' Equal limits would divide by zero below, so yMin moves to one below yMax.
        For fNum = 0 To 3
            For rowIndex = 0 To 3
                If graphData.yMin(rowIndex, fNum) = graphData.yMax(rowIndex, fNum) Then
                    graphData.yMin(rowIndex, fNum) = graphData.yMax(rowIndex, fNum) - 1
                End If
            Next
        Next

        ' X pixel = windowLeft + (xRaw - xMin) * windowWidth / (xMax - xMin); with left 340, width
        ' 600 and xMax 150, sample 75 lands at 640.
        For fNum = 0 To UBound(graphData.yRaw, 2)
            For index = 0 To graphData.indexMax
                graphData.xData(index, fNum) = _
                    graphData.windowLeft(fNum) + _
                    (graphData.xRaw(index) - graphData.xMin) * _
                    graphData.windowWidth(fNum) / _
                    (graphData.xMax - graphData.xMin)
            Next
        Next

        ' Y counts up from the window bottom: with top 35, height 100, limits 0 to 8000 and a
        ' value of 2000, y is 135 - 25 = 110; values outside the limits fall outside the window.
        For rowIndex = 0 To 3
            For fNum = 0 To UBound(graphData.yRaw, 2)
                For index = 0 To graphData.indexMax
                    graphData.yData(index, rowIndex, fNum) = _
                        (graphData.windowTop(rowIndex) + _
                            graphData.windowHeight(rowIndex)) - _
                            graphData.windowHeight(rowIndex) * _
                            (graphData.yRaw(index, rowIndex, fNum) - _
                             graphData.yMin(rowIndex, fNum)) / _
                            (graphData.yMax(rowIndex, fNum) - _
                             graphData.yMin(rowIndex, fNum))
                Next
            Next
        Next

    End Sub

    Private Sub PlotMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        mouseDownFlag = True
        ' A press within 5 pixels of cursor A grabs A; B is checked only when A is not close, so A
        ' wins when both lines are near.
        If Math.Abs(e.X - cursorAx) < 5 Then
            moveCursorAFlag = True
        ElseIf Math.Abs(e.X - cursorBx) < 5 Then
            moveCursorBFlag = True
        End If
    End Sub

    Private Sub PlotMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' Without a grabbed cursor, moving the mouse does nothing.
        If moveCursorAFlag Or moveCursorBFlag Then
            mouseX = e.X
            Me.Refresh()
        End If
    End Sub

    Private Sub PlotMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        mouseDownFlag = False
        ' On release the dragged cursor snaps to a sample through AdjustCursor.
        If moveCursorAFlag Then
            moveCursorAFlag = False
            AdjustCursor(0)
        End If
        If moveCursorBFlag Then
            moveCursorBFlag = False
            AdjustCursor(1)
        End If
    End Sub

    Private Sub AdjustCursor(ByVal index As Integer)
        Dim x As Single
        Dim foundFlag As Boolean
        Dim d1 As Single
        Dim d2 As Single
        Dim lp As Integer
        Dim ip As Integer

        ' Index 0 is cursor A and 1 is cursor B.
        Select Case index
            Case 0
                x = cursorAx
            Case 1
                x = cursorBx
            Case Else
                x = 0
                MsgBox("Unknown Cursor")
        End Select

        ' Searches left to right for the sample pair whose x positions bracket the cursor x.
        lp = 0 : foundFlag = False
        While lp < graphData.indexMax And foundFlag = False
            If (x >= graphData.xData(lp, 0)) And (x < graphData.xData(lp + 1, 0)) Then
                foundFlag = True : ip = lp
            End If
            lp = lp + 1
        End While
        If foundFlag = True Then
            d1 = Math.Abs(x - graphData.xData(ip, 0))
            d2 = Math.Abs(x - graphData.xData(ip + 1, 0))
            ' The nearer sample wins; with samples at 340 and 344 and the cursor at 343, d1 is 3
            ' and d2 is 1, so the right one is taken.
            If d1 > d2 Then ip = ip + 1
            Select Case index
                Case 0
                    graphData.cursorAIndex = ip : Me.Refresh()
                Case 1
                    graphData.cursorBIndex = ip : Me.Refresh()
            End Select
        Else
            ' Left of the first sample or at or past the last pair, the cursor goes to indexEnd,
            ' the newest written sample.
            Select Case index
                Case 0
                    graphData.cursorAIndex = graphData.indexEnd : Me.Refresh()
                Case 1
                    graphData.cursorBIndex = graphData.indexEnd : Me.Refresh()
            End Select
        End If
    End Sub

    Private Sub moveCursors(ByVal x As Integer, ByVal flag As Boolean)
        ' flag True moves cursor B, otherwise A; the result is clamped to 0 through indexMax.
        If flag Then
            graphData.cursorBIndex = graphData.cursorBIndex + x
            If graphData.cursorBIndex < 0 Then graphData.cursorBIndex = 0
            If graphData.cursorBIndex > graphData.indexMax Then graphData.cursorBIndex = graphData.indexMax
        Else
            graphData.cursorAIndex = graphData.cursorAIndex + x
            If graphData.cursorAIndex < 0 Then graphData.cursorAIndex = 0
            If graphData.cursorAIndex > graphData.indexMax Then graphData.cursorAIndex = graphData.indexMax
        End If
    End Sub

    Public Overloads Function NotInUse(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Dim bFoundKey As Boolean
        Dim bShiftKey As Boolean
        Dim iKeyData As Long

        ' Sets the inital conditions
        bFoundKey = True
        NotInUse = True

        ' Is the ShiftKey down?
        If (keyData And Keys.Shift) > 0 Then
            ' Shift selects cursor B instead of A.
            bShiftKey = True
        Else
            bShiftKey = False
        End If

        ' Get non moidifier key code
        iKeyData = keyData And Keys.KeyCode

        ' Left and Right move the chosen cursor by one sample, then labels and drawing are
        ' updated; other keys change nothing here.
        Select Case iKeyData
            Case Keys.Left
                bFoundKey = True
                moveCursors(-1, bShiftKey)
            Case Keys.Right
                moveCursors(1, bShiftKey)
                bFoundKey = True
            Case Else
                bFoundKey = False
        End Select

        If bFoundKey Then
            updateCursors()
            Me.Refresh()
        End If

        ' The key is still passed to the base form's ProcessCmdKey, and its result is returned.
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub plotPanel_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs)

    End Sub

    Private Sub LeftPanel_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles LeftPanel.Paint

    End Sub

    Private Sub setupbutton_click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim changeConfig As Boolean
        Dim dlg As frmRtpSetup
        changeConfig = False
        ' Sampling stops while the dialog is open and restarts after, which through startStop
        ' refills the buffer from index 0.
        If startFlag Then
            changeConfig = True
            startStop()
        End If

        Dim channelIndex As Integer = DirectCast(sender, Button).Tag
        Dim configIndex As Integer = frmGlobal.rtpChannel(channelIndex)

        Dim myData As rtpDataType
        ' The dialog gets the slot's limits and the item's name, format and unit; only max and min
        ' are read back.
        myData.max = frmGlobal.rtpMax(channelIndex)
        myData.min = frmGlobal.rtpMin(channelIndex)
        myData.name = frmGlobal.rtpItemArray(configIndex)
        myData.formatStr = channelFormat(configIndex)
        myData.unitStr = channelUnit(configIndex)
        dlg = New frmRtpSetup(myData)
        If setupFinishedFlag = True Then
            dlg.ShowDialog(Me)
            If DialogResult.OK = dlg.DialogResult Then
                frmGlobal.rtpMax(channelIndex) = dlg.myData.max
                frmGlobal.rtpMin(channelIndex) = dlg.myData.min
                ' New limits take effect at the next paint; setupMaxMin also returns both cursors
                ' to samples 10 and 20.
                setupMaxMin()
            Else
                Debug.Print("dlg: Fail")
            End If
        End If
        ' The dialog is disposed whether or not it was accepted.
        dlg.Dispose()

        If changeConfig = True Then
            startStop()
        End If
    End Sub

    Private Sub gridCheck_click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If setupFinishedFlag Then
            ' The check state is stored in frmGlobal.rtpGridFlag, with a repaint, only when it
            ' differs from the stored value.
            If Not gridCheckBox.Checked = frmGlobal.rtpGridFlag Then
                frmGlobal.rtpGridFlag = gridCheckBox.Checked
                Me.Refresh()
            End If
        End If
    End Sub

End Class
