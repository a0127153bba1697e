' Edits a boost-control configuration held in the shared engineData structure and shows its live
' values from realTimeData. SetupWindow builds every control once through SetupFrame, and
' UpdateText then copies engineData into the grids, text boxes, combos and checkboxes. Edits flow
' back through the CellEndEdit, LostFocus, CheckedChanged and SelectedIndexChanged handlers, which
' convert display units to ECU units, store the result in engineData and call
' frmEthernet.writeBoost. The setupFlag field gates most handlers, so control changes made while
' the form is being built do not reach engineData. The five table grids share one set of
' selected-region limits and one gridWithFocus marker, which the cell edits and the smoothing
' commands read after a FindMaxMinSelectedRegion call fills them.
Imports System
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Windows.Forms
Public Class frmBoost
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Index into the global saveWindow array, where this form keeps its open flag, position and
    ''' window state; updateForm sets it to 99.
    ''' </summary>
    Private windowNumber As Integer ' refence to global window structure
    ''' <summary>
    ''' True from construction until SetupWindow first builds the controls. While it is set,
    ''' handlers and UpdateText leave engineData alone, so filling combos and boxes during
    ''' SetupFrame cannot write anything back.
    ''' </summary>
    Private setupFlag As Boolean    ' true if setting up form

    ' Frames
    Private frame(5) As MyFrameBox
    ''' <summary>
    ''' Indices into frame. FRAME_INDEX_SETUP is also the array's upper bound, so frame holds six
    ''' boxes. The RPM, BOOST and TPS values double as the frameIndex argument of adjustPwmXYArray
    ''' and as the auto-fill button tags.
    ''' </summary>
    Private Const FRAME_INDEX_OL As Integer = 0
    Private Const FRAME_INDEX_BOOST As Integer = 1
    Private Const FRAME_INDEX_RPM As Integer = 2
    Private Const FRAME_INDEX_TPS As Integer = 3
    Private Const FRAME_INDEX_CL As Integer = 4
    Private Const FRAME_INDEX_SETUP As Integer = 5

    ''' <summary>
    ''' olGrid and clGrid are six-column tables with six and three rows. boostGrid (six rows) and
    ''' rpmGrid (six columns) are the row and column axes that boostLookup uses for olGrid. tpsGrid
    ''' has clGrid's three rows and shares its colours. WithEvents binds the Handles clauses below
    ''' to whichever instance is assigned.
    ''' </summary>
    Private WithEvents olGrid As MyOtherDataGridView
    Private WithEvents clGrid As MyOtherDataGridView
    Private WithEvents boostGrid As MyOtherDataGridView
    Private WithEvents rpmGrid As MyOtherDataGridView
    Private WithEvents tpsGrid As MyOtherDataGridView
    ''' <summary>
    ''' Index 0 is the overall enable and index 1 the closed-loop enable. Each box's Tag holds its
    ''' index, so myEnableCheckChanged can tell them apart.
    ''' </summary>
    Private myEnable(1) As CheckBox

    ''' <summary>
    ''' Bounding rectangle of the current selection, shared by all five grids and filled by the
    ''' FindMaxMinSelectedRegion routines. The boost and TPS finders set only the row limits and the
    ''' RPM finder only the column limits; the other pair keeps whatever it held before.
    ''' </summary>
    Private selectedRowMax As Integer ' limit of selected rows
    Private selectedRowMin As Integer ' limit of selected rows
    Private selectedColMax As Integer ' limit of selected cols
    Private selectedColMin As Integer ' limit of selected cols

    ''' <summary>
    ''' Which table raised the last GotFocus event, as one of the grid constants below. Smooth,
    ''' SmoothR and SmoothC branch on it, and frmActivated resets it to NO_GRID.
    ''' </summary>
    Private gridWithFocus As Byte ' current grid with focus
    Private Const NO_GRID As Integer = 0
    Private Const OPEN_LOOP_GRID As Integer = 1
    Private Const BOOST_GRID As Integer = 2
    Private Const RPM_GRID As Integer = 3
    Private Const TPS_GRID As Integer = 4
    Private Const CLOSED_LOOP_GRID As Integer = 5

    ''' <summary>
    ''' Indices of the open-loop cells that bracket the live operating point, found by boostLookup.
    ''' The X pair indexes the boost axis (grid rows) and the Y pair the RPM axis (grid columns).
    ''' </summary>
    Private lookupX1 As Byte
    Private lookupX2 As Byte
    Private lookupY1 As Byte
    Private lookupY2 As Byte
    ''' <summary>
    ''' Live inputs of the last lookup: xValue is the boost already converted to ECU units, and
    ''' yValue is the RPM.
    ''' </summary>
    Private xValue As Single
    Private yValue As Single

    ''' <summary>
    ''' Cell colours for the open-loop table and its axes. setupEnables sets them to the active
    ''' colours or to DISABLE_COLOR according to bcEnable, and the CellEndEdit handlers restore them
    ''' after an edit has painted a cell white.
    ''' </summary>
    Private gridColorA As Color
    Private axisColorA As Color

    ''' <summary>
    ''' Colours for the closed-loop table and the TPS axis. They are active only when bcEnable and
    ''' bcClosedLoopEnable are both non-zero.
    ''' </summary>
    Private gridColorB As Color
    Private axisColorB As Color

    ''' <summary>
    ''' Pixel position that updateCursorDot computes for the operating point on olGrid; -10 marks
    ''' the dot as off the grid.
    ''' </summary>
    Private cursorDotX As Single
    Private cursorDotY As Single

    Private PenB2 As Pen = New Pen(Color.Blue, 2)

    ' Auto fill
    Private afFrame As MyFrameBox
    Private afButton(2) As Button
    Private afLabel(1) As Label
    Private afText(1) As MyTextBox

    ' Data Grid
    Private dataGrid As simpleGrid


    ''' <summary>
    ''' Row indices of the read-only live data grid. DATA_ROW_LAST is the row count, not a row.
    ''' </summary>
    Private Const DATA_ROW_STATE As Integer = 0
    Private Const DATA_ROW_BOOST As Integer = 1
    Private Const DATA_ROW_BOOST_TARGET As Integer = 2
    Private Const DATA_ROW_BOOST_ERROR As Integer = 3
    Private Const DATA_ROW_BOOST_RATE As Integer = 4
    Private Const DATA_ROW_RPM As Integer = 5
    Private Const DATA_ROW_TPS As Integer = 6
    Private Const DATA_ROW_PWM As Integer = 7
    Private Const DATA_ROW_PWM_OPEN_LOOP As Integer = 8
    Private Const DATA_ROW_P_TERM As Integer = 9
    Private Const DATA_ROW_I_TERM As Integer = 10
    Private Const DATA_ROW_D_TERM As Integer = 11
    Private Const DATA_ROW_SPEED As Integer = 12
    Private Const DATA_ROW_COMP As Integer = 13
    Private Const DATA_ROW_FREQ As Integer = 14
    Private Const DATA_ROW_LAST As Integer = 15

    ' Tabs
    Private WithEvents pwmTabControl As TabControl = New TabControl
    Private basicTab As TabPage
    Private advancedTab As TabPage

    ' info Text
    Private infoText As TextBox

    Private myChannelCombo As MyComboBox
    Private myChannelLabel As Label

    Private myFilterCombo As MyComboBox
    Private myFilterLabel As Label

    ''' <summary>
    ''' Setup text boxes and their labels, addressed by the INDEX_ constants below.
    ''' </summary>
    Private myLabel(7) As Label
    Private myText(7) As MyTextBox

    ''' <summary>
    ''' Order matters: setupEnables enables indices 2 to 7 only when closed loop is on, and
    ''' SetupFrame stacks the labels in this order.
    ''' </summary>
    Private Const INDEX_MAX_DUTY As Integer = 0
    Private Const INDEX_ENABLE_P As Integer = 1
    Private Const INDEX_OVER_BOOST As Integer = 2
    Private Const INDEX_QUICK_SPOOL_OFFSET As Integer = 3
    Private Const INDEX_DEADBAND As Integer = 4
    Private Const INDEX_P As Integer = 5
    Private Const INDEX_I As Integer = 6
    Private Const INDEX_D As Integer = 7

    Private speedFrame As MyFrameBox
    Private speedEnable As CheckBox
    Private speedLabel(3) As Label
    Private speedText(3) As MyTextBox

    ''' <summary>
    ''' Indices into speedLabel and speedText. Each box also stores its index in Tag, which
    ''' speedTextLostFocus reads back.
    ''' </summary>
    Private Const SPEED_INDEX_MIN_S As Integer = 0
    Private Const SPEED_INDEX_MIN_C As Integer = 1
    Private Const SPEED_INDEX_MAX_S As Integer = 2
    Private Const SPEED_INDEX_MAX_C As Integer = 3


    ''' <summary>
    ''' Builds only the designer part. The runtime controls are created later by SetupWindow, so
    ''' setupFlag is left True here to make the first SetupWindow call run SetupFrame.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Sets windowNumber, which frmActivated, frmFormClosing and SetupWindow use to index
        ' saveWindow.
        updateForm()
        setupFlag = True ' add some items to controls at startup but don't let the change start any movement
        Me.Text = "Boost Control"

        ' reduce flicker
        Me.DoubleBuffered = True


    End Sub
    Public Sub updateForm()

        windowNumber = 99
    End Sub

    Private Sub frmActivated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        ' Marks this form as the active window for the rest of the program.
        windowWithFocus = windowNumber
        ' After switching windows, a smoothing command reports No grid until a table is clicked
        ' again.
        gridWithFocus = NO_GRID
        If frm3dGraph.Visible Then
            frm3dGraph.reDrawSurface()
        End If
    End Sub

    ''' <summary>
    ''' Clears the global focus marker so that no window claims focus while this one is inactive.
    ''' </summary>
    Private Sub frmDeactivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        windowWithFocus = 0
    End Sub

    ''' <summary>
    ''' Only a user close marks the window as closed in saveWindow, so closes for other reasons keep
    ''' the saved open flag. The window state is recorded in every case.
    ''' </summary>
    Private Sub frmFormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) _
        Handles MyBase.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            saveWindow(windowNumber).open = False
        End If
        saveWindow(windowNumber).windowState = Me.WindowState
        ' With overrideDisposeFlag set, the close is cancelled and the form is only hidden. The
        ' next SetupWindow call then reuses this same instance, its controls and its cleared
        ' setupFlag.
        If overrideDisposeFlag Then
            e.Cancel = True
            Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Shows the form and makes it reflect engineData. It can be called repeatedly; only the first
    ''' call builds the controls.
    ''' </summary>
    Public Sub SetupWindow()

        saveWindow(windowNumber).open = True
        ' The saved position and the fixed 1075 by 450 client size apply only in the Normal state.
        ' This matches SaveFormPosition, which stores bounds only in that state.
        If WindowState = FormWindowState.Normal Then
            Me.Top = saveWindow(windowNumber).top
            Me.Left = saveWindow(windowNumber).left
            Me.ClientSize = New Point(1075, 450)
        End If
        Me.WindowState = saveWindow(windowNumber).windowState
        Me.Visible = True

        ' setupFlag must be cleared after SetupFrame but before UpdateText, because UpdateText
        ' does nothing while the flag is set. SetupFrame already runs updateUnits and
        ' setupEnables, so only the later showings call them here.
        If setupFlag Then              ' if still setting up... for the first time
            Me.SuspendLayout()
            SetupFrame()               ' set up grids and lables on the frame
            setupFlag = False
            UpdateText()               ' set up values based on the data structure
            Me.ResumeLayout()
        Else
            UpdateText()               ' set up values based on the data structure
            setupEnables()
            updateUnits()
        End If

        Me.Visible = True
        updateForm()

    End Sub
    ''' <summary>
    ''' Runs after each resize. Minimized or maximized bounds are not stored, so the next
    ''' SetupWindow restores the last normal-state placement.
    ''' </summary>
    Public Sub SaveFormPosition()

        If Me.WindowState = FormWindowState.Normal Then
            saveWindow(windowNumber).top = Me.Top
            saveWindow(windowNumber).left = Me.Left
            saveWindow(windowNumber).width = Me.Width
            saveWindow(windowNumber).height = Me.Height
        End If

    End Sub

    Private Sub frm_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles MyBase.ResizeEnd
        SaveFormPosition()
        Refresh()
    End Sub

    ''' <summary>
    ''' Recolours the tables and axes and enables the closed-loop settings according to the two
    ''' enable flags in engineData. It runs on the first build, after either flag changes and
    ''' whenever the form is shown again.
    ''' </summary>
    Private Sub setupEnables()
        Dim row As Integer
        Dim col As Integer

        ' set enables and disables
        Dim state As Integer
        Dim co As Boolean

        ' bcEnable is treated as a flag: any non-zero value counts as on.
        If engineData.bcEnable > 0 Then
            gridColorA = Color.Aquamarine
            axisColorA = Color.SkyBlue
        Else
            gridColorA = DISABLE_COLOR
            axisColorA = DISABLE_COLOR

        End If

        ' color grid to show active sections
        For col = 0 To olGrid.ColumnCount - 1
            For row = 0 To olGrid.RowCount - 1
                olGrid(col, row).Style.BackColor = gridColorA
            Next
        Next
        For col = 0 To boostGrid.ColumnCount - 1
            For row = 0 To boostGrid.RowCount - 1
                boostGrid(col, row).Style.BackColor = axisColorA
            Next
        Next
        For col = 0 To rpmGrid.ColumnCount - 1
            For row = 0 To rpmGrid.RowCount - 1
                rpmGrid(col, row).Style.BackColor = axisColorA
            Next
        Next

        ' The closed-loop colours need both flags, so turning the master enable off greys the
        ' closed-loop table and TPS axis even while bcClosedLoopEnable stays set.
        If engineData.bcClosedLoopEnable > 0 And engineData.bcEnable > 0 Then
            gridColorB = Color.Aquamarine
            axisColorB = Color.SkyBlue
            co = True
        Else
            gridColorB = DISABLE_COLOR
            axisColorB = DISABLE_COLOR
            co = False
        End If

        For col = 0 To clGrid.ColumnCount - 1
            For row = 0 To clGrid.RowCount - 1
                clGrid(col, row).Style.BackColor = gridColorB
            Next
        Next
        For col = 0 To tpsGrid.ColumnCount - 1
            For row = 0 To tpsGrid.RowCount - 1
                tpsGrid(col, row).Style.BackColor = axisColorB
            Next
        Next
        For state = 2 To 7
            myLabel(state).Enabled = co
            myText(state).Enabled = co
        Next
        ' Mono does not repaint a cell whose colour changed.
        For Each grid As MyOtherDataGridView In {olGrid, boostGrid, rpmGrid, clGrid, tpsGrid}
            grid.Invalidate()
        Next

    End Sub

    ''' <summary>
    ''' Relabels the frames, the gain labels and the speed labels for the unit systems in
    ''' engineData; the values themselves are converted by UpdateText. systemPressureType 1 selects
    ''' kPa and any other value psi. systemDistanceType 0 selects mph and any other value km/h.
    ''' </summary>
    Public Sub updateUnits()
        If engineData.systemPressureType = 1 Then
            frame(FRAME_INDEX_BOOST).Text = "Boost (kPa)"
            frame(FRAME_INDEX_CL).Text = "Target Boost Table (kPa)"
            myLabel(INDEX_P).Text = "Control Gain P (%/kPa)"
            myLabel(INDEX_I).Text = "Control Gain I (%/(kPa-sec)"
            myLabel(INDEX_D).Text = "Control Gain D (%/(kPa/sec)"
        Else
            frame(FRAME_INDEX_BOOST).Text = "Boost (psi)"
            frame(FRAME_INDEX_CL).Text = "Target Boost Table (psi)"
            myLabel(INDEX_P).Text = "Control Gain P (%/psi)"
            myLabel(INDEX_I).Text = "Control Gain I (%/(psi-sec)"
            myLabel(INDEX_D).Text = "Control Gain D (%/(psi/sec)"

        End If
        If engineData.systemDistanceType = 0 Then
            ' The speed caption of the data grid is set here rather than in setupLables because it
            ' carries the unit.
            dataGrid(0, DATA_ROW_SPEED).Value = "Speed (mph)"
            speedLabel(SPEED_INDEX_MIN_S).Text = "Min Speed (mph)"
            speedLabel(SPEED_INDEX_MIN_C).Text = "Boost Compensation (%) at Min Speed"
            speedLabel(SPEED_INDEX_MAX_S).Text = "Max Speed (mph)"
            speedLabel(SPEED_INDEX_MAX_C).Text = "Boost Compensation (%) at Max Speed"
        Else
            dataGrid(0, DATA_ROW_SPEED).Value = "Speed (km/h)"
            speedLabel(SPEED_INDEX_MIN_S).Text = "Min Speed (km/h)"
            speedLabel(SPEED_INDEX_MIN_C).Text = "Boost Compensation (%) at Min Speed"
            speedLabel(SPEED_INDEX_MAX_S).Text = "Max Speed (km/h)"
            speedLabel(SPEED_INDEX_MAX_C).Text = "Boost Compensation (%) at Max Speed"
        End If

    End Sub
    ''' <summary>
    ''' Creates and lays out every runtime control once. Positions are computed from the sizes and
    ''' edges of controls placed earlier, so moving a block shifts everything laid out after it.
    ''' Handlers are attached with AddHandler while setupFlag is still True, so they do not write
    ''' back during the build. The routine ends by setting captions, units and colours and by
    ''' clearing the default selections.
    ''' </summary>
    Private Sub SetupFrame()
        Dim height As Single
        Dim width As Single
        Dim row, col As Integer
        Dim i As Integer
        Dim offset As Integer

        Me.Font = New Font("Arial", fontSize8, FontStyle.Regular)

        ' Both checkboxes share one handler, which reads the array index back from Tag.
        For i = 0 To UBound(myEnable)
            myEnable(i) = New CheckBox
            Me.Controls.Add(myEnable(i))
            With myEnable(i)
                .Tag = i
                .AutoSize = True
            End With
            AddHandler myEnable(i).CheckedChanged, AddressOf myEnableCheckChanged
        Next
        myEnable(0).Location = New Point(10, 5)
        myEnable(1).Location = New Point(100, 5)
        myEnable(0).Text = "Enable"
        myEnable(1).Text = "Closed Loop Enable"

        ' Tab Control
        pwmTabControl = New TabControl
        ' Assigning a new instance to the WithEvents field moves the pwmTab_DrawItem binding onto
        ' this control.
        Me.Controls.Add(pwmTabControl)
        With pwmTabControl
            .Appearance = TabAppearance.Normal
            ' With owner drawing, pwmTab_DrawItem paints the tab captions.
            .DrawMode = TabDrawMode.OwnerDrawFixed
            .SizeMode = TabSizeMode.Fixed
            .ItemSize = New Size(100, 20)
        End With

        basicTab = New TabPage
        pwmTabControl.Controls.Add(basicTab)
        basicTab.Text = "Setup"
        advancedTab = New TabPage
        pwmTabControl.Controls.Add(advancedTab)
        advancedTab.Text = "Advanced"

        ' Two-column live display. Column 0 holds captions from setupLables and updateUnits, and
        ' column 1 holds values from displayState and updateValues.
        dataGrid = New simpleGrid
        Me.Controls.Add(dataGrid)
        With dataGrid
            .RowCount = DATA_ROW_LAST
            .ColumnCount = 2
            .RowHeadersVisible = False
            .ColumnHeadersVisible = False
            .Visible = True
            .ScrollBars = ScrollBars.None
            ' Disabled, so the live values can be neither selected nor edited.
            .Enabled = False
            ' The control size is the sum of the row heights and column widths plus one pixel each
            ' for grid lines. Fifteen rows of 24 give 375 high, and columns of 180 and 100 give
            ' 282 wide, so no scroll bars are needed.
            height = 0
            For row = 0 To .RowCount - 1
                .Rows(row).Height = 24
                height += .Rows(row).Height + 1
            Next
            .Columns(0).Width = 180
            .Columns(1).Width = 100
            width = 0
            For col = 0 To .ColumnCount - 1
                width += .Columns(col).Width + 1
            Next
            .ClearSelection()
            .Size = New Point(CInt(width), CInt(height))
            For col = 0 To .ColumnCount - 1
                For row = 0 To .RowCount - 1
                    .Item(col, row).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    .Item(col, row).Style.Format = "F0"
                    .Item(col, row).Style.BackColor = Color.Blue
                    .Item(col, row).Style.ForeColor = Color.White
                    .Item(col, row).Style.Font = New Font("Arial", fontSize10, FontStyle.Regular)
                    ' Selection colours equal the normal colours, so a selected cell looks no
                    ' different from the others.
                    .Item(col, row).Style.SelectionBackColor = .Item(col, row).Style.BackColor
                    .Item(col, row).Style.SelectionForeColor = .Item(col, row).Style.ForeColor
                Next
            Next
        End With
        ' All six frames go on the Setup tab; the auto-fill frame and the advanced tab's frame are
        ' created separately.
        For i = 0 To UBound(frame)
            frame(i) = New MyFrameBox
            basicTab.Controls.Add(frame(i))
        Next

        '******* olGrid Grid *******
        olGrid = New MyOtherDataGridView
        frame(FRAME_INDEX_OL).Controls.Add(olGrid)
        With olGrid
            .RowCount = 6
            .ColumnCount = 6
            .RowHeadersVisible = False
            .ColumnHeadersVisible = False
            .Visible = True
            ' The grid is sized from its default row height: six columns of 50 pixels plus 6 for
            ' borders gives 306 wide.
            height = .Rows(0).Height
            width = 50
            .Size = New Point(CInt(width * 6.0 + 6.0), CInt(height * 6 + 6))
            For col = 0 To .ColumnCount - 1
                .Columns(col).Width = CInt(width)
                For row = 0 To .RowCount - 1
                    .Item(col, row).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    .Item(col, row).Style.Format = "F0"
                Next
            Next
        End With

        '******* clGrid Grid *******
        clGrid = New MyOtherDataGridView
        frame(FRAME_INDEX_CL).Controls.Add(clGrid)
        With clGrid
            .RowCount = 3
            .ColumnCount = 6
            .RowHeadersVisible = False
            .ColumnHeadersVisible = False
            .Visible = True
            height = .Rows(0).Height
            width = 50
            .Size = New Point(CInt(width * 6.0 + 6.0), CInt(height * 3 + 3))
            For col = 0 To .ColumnCount - 1
                .Columns(col).Width = CInt(width)
                For row = 0 To .RowCount - 1
                    .Item(col, row).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    .Item(col, row).Style.Format = "F0"
                Next
            Next
        End With

        '******* Boost Grid *******
        boostGrid = New MyOtherDataGridView
        frame(FRAME_INDEX_BOOST).Controls.Add(boostGrid)
        With boostGrid
            .RowCount = 6
            .ColumnCount = 1
            .RowHeadersVisible = False
            .ColumnHeadersVisible = False
            .Visible = True
            .ScrollBars = ScrollBars.None
            height = .Rows(0).Height
            width = 50
            ' This width is provisional. It is reset below to fit inside the boost frame once that
            ' frame's width is known.
            .Size = New Point(CInt(width + 5), CInt(height * 6 + 6))
            For col = 0 To .ColumnCount - 1
                .Columns(col).Width = CInt(width)
                For row = 0 To .RowCount - 1
                    .Item(col, row).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    .Item(col, row).Style.Format = "F0"
                Next
            Next
        End With

        '******* rpmGrid Grid *******
        rpmGrid = New MyOtherDataGridView
        frame(FRAME_INDEX_RPM).Controls.Add(rpmGrid)
        With rpmGrid
            .RowCount = 1
            .ColumnCount = 6
            .RowHeadersVisible = False
            .ColumnHeadersVisible = False
            .Visible = True
            .ScrollBars = ScrollBars.None
            height = .Rows(0).Height
            width = 50
            .Size = New Point(CInt(width * 6.0 + 6.0), CInt(height + 6))
            For col = 0 To .ColumnCount - 1
                .Columns(col).Width = CInt(width)
                For row = 0 To .RowCount - 1
                    .Item(col, row).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    .Item(col, row).Style.Format = "F0"
                Next
            Next
        End With

        '******* TPS Grid *******
        tpsGrid = New MyOtherDataGridView
        frame(FRAME_INDEX_TPS).Controls.Add(tpsGrid)
        With tpsGrid
            .RowCount = 3
            .ColumnCount = 1
            .RowHeadersVisible = False
            .ColumnHeadersVisible = False
            .Visible = True
            .ScrollBars = ScrollBars.None
            height = .Rows(0).Height
            width = 50
            .Size = New Point(CInt(width + 5), CInt(height * 3 + 3))
            For col = 0 To .ColumnCount - 1
                .Columns(col).Width = CInt(width)
                For row = 0 To .RowCount - 1
                    .Item(col, row).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    .Item(col, row).Style.Format = "F0"
                Next
            Next
        End With

        ' Each grid sits at the same offset inside its own frame box.
        olGrid.Location = New Point(10, 20)
        clGrid.Location = New Point(10, 20)
        boostGrid.Location = New Point(10, 20)
        rpmGrid.Location = New Point(10, 20)
        tpsGrid.Location = New Point(10, 20)

        dataGrid.Location = New Point(10, myEnable(0).Bottom + 5)


        ' Grid Frames
        frame(FRAME_INDEX_RPM).Text = "RPM"
        frame(FRAME_INDEX_TPS).Text = "TPS (%)"
        ' Frames are chained. The boost frame is at the top left, the open-loop frame to its
        ' right, the closed-loop and RPM frames stacked under the open-loop frame, and the TPS
        ' frame under the boost frame. Each uses the edges of frames placed before it, and height
        ' still holds the TPS grid's row height.
        frame(FRAME_INDEX_BOOST).Location = New Point(10, 10)
        frame(FRAME_INDEX_OL).Size = New Point(olGrid.Width + 25, olGrid.Bottom + 10)
        frame(FRAME_INDEX_BOOST).Size = New Point(100, frame(FRAME_INDEX_OL).Height)
        frame(FRAME_INDEX_OL).Location = New Point(frame(FRAME_INDEX_BOOST).Right + 10, 10)

        frame(FRAME_INDEX_CL).Location = New Point(frame(FRAME_INDEX_OL).Left, frame(FRAME_INDEX_OL).Bottom + 10)
        frame(FRAME_INDEX_CL).Size = New Point(frame(FRAME_INDEX_OL).Width, CInt(height + 80))
        frame(FRAME_INDEX_RPM).Location = New Point(frame(FRAME_INDEX_CL).Left, frame(FRAME_INDEX_CL).Bottom + 10)
        frame(FRAME_INDEX_RPM).Size = New Point(frame(FRAME_INDEX_CL).Width, CInt(height + 40))
        frame(FRAME_INDEX_TPS).Location = New Point(frame(FRAME_INDEX_BOOST).Left, frame(FRAME_INDEX_BOOST).Bottom + 10)
        frame(FRAME_INDEX_TPS).Size = New Point(frame(FRAME_INDEX_BOOST).Width, frame(FRAME_INDEX_CL).Height)

        ' Sets the open-loop frame's title, which depends on the closed-loop flag.
        fixOpenLoop()

        ' The one-column axis grids are set 20 pixels narrower than their frames, with their
        ' single column 2 pixels narrower than the grid. For the 100-pixel boost frame this gives
        ' an 80-pixel grid with a 78-pixel column.
        boostGrid.Width = frame(FRAME_INDEX_BOOST).Width - 20
        boostGrid.Columns(0).Width = boostGrid.Width - 2
        tpsGrid.Width = frame(FRAME_INDEX_TPS).Width - 20
        tpsGrid.Columns(0).Width = tpsGrid.Width - 2

        ' The tab control fills the client area to the right of the live data grid, with 10-pixel
        ' margins.
        pwmTabControl.Location = New Point(dataGrid.Right + 10, 10)
        pwmTabControl.Height = ClientSize.Height - 20
        pwmTabControl.Width = ClientSize.Width - dataGrid.Width - 30

        'setup Basic Grid
        offset = 15
        ' The setup frame sits right of the open-loop frame and reaches down to the TPS frame's
        ' bottom, less offset.
        With frame(FRAME_INDEX_SETUP)
            .Text = "Setup"
            .Location = New Point(frame(FRAME_INDEX_OL).Right + 10, (frame(FRAME_INDEX_OL).Top))
            .Width = 250
            .Height = frame(FRAME_INDEX_TPS).Bottom - frame(FRAME_INDEX_OL).Top - offset
        End With

        ' Channel Defintion
        myChannelLabel = New Label
        frame(FRAME_INDEX_SETUP).Controls.Add(myChannelLabel)
        With myChannelLabel
            .AutoSize = True
            .Text = "Channel"
            .Location = New Point(10, 20)
        End With
        myChannelCombo = New MyComboBox
        frame(FRAME_INDEX_SETUP).Controls.Add(myChannelCombo)
        With myChannelCombo
            .MyFormatFlag = TextFormatFlags.HorizontalCenter
            .Items.Clear()
            .Width = 170
            ' Combo positions map one-to-one to bcChannel values: UpdateText assigns bcChannel
            ' directly as SelectedIndex, and the handler reads SelectedIndex back.
            For col = 0 To UBound(boostChannelArray)
                .Items.Add(boostChannelArray(col))
            Next col
            ' Right-aligns the combo 10 pixels inside the frame and raises it by
            ' LabelToTextBoxOffset to line up with its label's text.
            .Location = New Point(frame(FRAME_INDEX_SETUP).Width - .Width - 10, myChannelLabel.Top - LabelToTextBoxOffset)
            AddHandler .SelectedIndexChanged, AddressOf mychannelCombo_SelectedIndexChanged
        End With

        ' filter
        myFilterLabel = New Label
        frame(FRAME_INDEX_SETUP).Controls.Add(myFilterLabel)
        With myFilterLabel
            .AutoSize = True
            .Text = "Filter"
            .Location = New Point(10, myChannelLabel.Bottom + 10)
        End With
        myFilterCombo = New MyComboBox
        frame(FRAME_INDEX_SETUP).Controls.Add(myFilterCombo)
        With myFilterCombo
            .MyFormatFlag = TextFormatFlags.HorizontalCenter
            .Items.Clear()
            .Width = 170
            ' Positions map one-to-one to bcFilterType values in the same way.
            For col = 0 To UBound(filterTypeArray)
                .Items.Add(filterTypeArray(col))
            Next col
            .Location = New Point(frame(FRAME_INDEX_SETUP).Width - .Width - 10, myFilterLabel.Top - LabelToTextBoxOffset)
            AddHandler .SelectedIndexChanged, AddressOf myFilterCombo_SelectedIndexChanged
        End With

        ' duty cycle
        For i = 0 To UBound(myLabel)
            myLabel(i) = New Label
            frame(FRAME_INDEX_SETUP).Controls.Add(myLabel(i))
            With myLabel(i)
                .AutoSize = True
            End With
        Next

        myLabel(INDEX_MAX_DUTY).Text = "Max Duty Cycle (%)"
        myLabel(INDEX_ENABLE_P).Text = "Activate Pressure "
        myLabel(INDEX_OVER_BOOST).Text = "Overboost Protect Offset"
        myLabel(INDEX_QUICK_SPOOL_OFFSET).Text = "Quick Spool Offset"
        myLabel(INDEX_DEADBAND).Text = "Control Deadband"
        myLabel(INDEX_MAX_DUTY).Location = New Point(10, myFilterLabel.Bottom + 15)
        ' Labels stack 10 pixels apart, each below the previous one's bottom; the text boxes then
        ' align to their labels' tops.
        For i = 1 To UBound(myLabel)
            myLabel(i).Location = New Point(10, myLabel(i - 1).Bottom + 10)
        Next

        ' Each box's Tag is its INDEX_ constant, which myText_LostFocus uses to pick the
        ' engineData field.
        For i = 0 To UBound(myText)
            myText(i) = New MyTextBox
            frame(FRAME_INDEX_SETUP).Controls.Add(myText(i))
            With myText(i)
                .TextAlign = HorizontalAlignment.Center
                .Width = 80
                .Tag = i
                .Location = New Point(frame(FRAME_INDEX_SETUP).Width - .Width - 10, myLabel(i).Top - LabelToTextBoxOffset)
                AddHandler .LostFocus, AddressOf myText_LostFocus
            End With
        Next
        ' Limits and formats here are in display units; myText_LostFocus converts the box's
        ' myValue to ECU units.
        With myText(INDEX_MAX_DUTY)
            .myMinValue = 0
            .myMaxValue = 100
            .myFormat = "F1"
        End With
        With myText(INDEX_P)
            .myMinValue = 0
            .myMaxValue = 20
            .myFormat = "F1"
        End With
        With myText(INDEX_I)
            .myMinValue = 0
            .myMaxValue = 100
            .myFormat = "F0"
        End With
        With myText(INDEX_D)
            .myMinValue = 0
            .myMaxValue = 100
            .myFormat = "F0"
        End With
        With myText(INDEX_ENABLE_P)
            .myMinValue = 0
            .myMaxValue = 1000
            .myFormat = "F1"
        End With

        With myText(INDEX_OVER_BOOST)
            .myMinValue = 0
            .myMaxValue = 1000
            .myFormat = "F1"
        End With


        With myText(INDEX_DEADBAND)
            .myMinValue = 0
            .myMaxValue = 1000
            .myFormat = "F1"
        End With

        With myText(INDEX_QUICK_SPOOL_OFFSET)
            .myMinValue = 0
            .myMaxValue = 1000
            .myFormat = "F1"
        End With

        'Auto Fill
        afFrame = New MyFrameBox
        ' The top sits offset pixels above the RPM frame's top, which leaves the frame 10 pixels
        ' under the setup frame; it takes the setup frame's width.
        basicTab.Controls.Add(afFrame)
        afFrame.Text = "Auto Fill"
        afFrame.Location = New Point(frame(FRAME_INDEX_RPM).Right + 10, frame(FRAME_INDEX_RPM).Top - offset)
        afFrame.Size = New Point(frame(FRAME_INDEX_SETUP).Width, frame(FRAME_INDEX_RPM).Height + offset)

        For row = 0 To 2
            afButton(row) = New Button
            afFrame.Controls.Add(afButton(row))
            With afButton(row)
                .AutoSize = True
                .Font = New Font("Arial", fontSize8, FontStyle.Regular)
                .Width = 50
                .Height = 10
                AddHandler .Click, AddressOf afbuttonClick
            End With
        Next
        afButton(0).Text = "RPM"
        afButton(1).Text = "Boost"
        afButton(2).Text = "TPS"
        ' The tags are frame indices, which afbuttonClick passes straight to adjustPwmXYArray:
        ' Boost is 1, RPM 2 and TPS 3.
        afButton(0).Tag = FRAME_INDEX_RPM
        afButton(1).Tag = FRAME_INDEX_BOOST
        afButton(2).Tag = FRAME_INDEX_TPS

        ' afText(0) ends up beside the label reading Max and afText(1) beside Min. Limits of plus
        ' and minus 30000 cover the RPM clamp range.
        For row = 0 To 1
            afText(row) = New MyTextBox
            afFrame.Controls.Add(afText(row))
            With afText(row)
                .Font = New Font("Arial", fontSize8, FontStyle.Regular)
                .TextAlign = HorizontalAlignment.Center
                .myMaxValue = 30000
                .myMinValue = -30000
                .Width = 50
            End With
            afLabel(row) = New Label
            afFrame.Controls.Add(afLabel(row))
            afLabel(row).AutoSize = True
            afLabel(row).Font = New Font("Arial", fontSize8, FontStyle.Regular)
        Next
        afLabel(0).Text = "Max"
        afLabel(1).Text = "Min"
        ' The default fill range is 100 and 0.
        afText(0).Text = "100.0"
        afText(1).Text = "0.0"
        afLabel(0).Location = New Point(10, 25)
        afLabel(1).Location = New Point(10, afLabel(0).Bottom + 15)
        afText(0).Location = New Point(afLabel(0).Right + 10, afLabel(0).Top - LabelToTextBoxOffset)
        afText(1).Location = New Point(afLabel(0).Right + 10, afLabel(1).Top - LabelToTextBoxOffset)
        afButton(0).Location = New Point(afText(0).Right + 10, 15)
        afButton(1).Location = New Point(afButton(0).Right + 10, 15)
        afButton(2).Location = New Point(afButton(0).Right - 20, afButton(1).Bottom + 10)

        ' Tab 2

        speedFrame = New MyFrameBox
        advancedTab.Controls.Add(speedFrame)
        With speedFrame
            .Text = "Boost by Speed"
            .Location = New Point(10, 10)
            .Size = New Point(300, 150)
        End With

        ' speed enable
        speedEnable = New CheckBox
        speedFrame.Controls.Add(speedEnable)
        With speedEnable
            .Text = "Enable"
            .AutoSize = True
        End With
        AddHandler speedEnable.CheckedChanged, AddressOf speedEnableCheckChanged

        ' speed ranges
        For i = 0 To UBound(speedLabel)
            speedLabel(i) = New Label
            speedFrame.Controls.Add(speedLabel(i))
            With speedLabel(i)
                .AutoSize = True
            End With

            speedText(i) = New MyTextBox
            speedFrame.Controls.Add(speedText(i))
            With speedText(i)
                .Tag = i
                .TextAlign = HorizontalAlignment.Center
                .Width = 75
            End With
            ' Tag holds the SPEED_INDEX_ constant that speedTextLostFocus reads back.
            AddHandler speedText(i).LostFocus, AddressOf speedTextLostFocus
        Next

        speedLabel(SPEED_INDEX_MIN_S).Text = "Min Speed"
        speedLabel(SPEED_INDEX_MIN_C).Text = "Boost Compensation (%) at Min Speed"
        speedLabel(SPEED_INDEX_MAX_S).Text = "Max Speed"
        speedLabel(SPEED_INDEX_MAX_C).Text = "Boost Compensation (%) at Max Speed"

        speedEnable.Location = New Point(10, 20)
        speedLabel(0).Location = New Point(10, speedEnable.Bottom + 10)
        For i = 1 To UBound(speedLabel)
            speedLabel(i).Location = New Point(speedLabel(0).Left, speedLabel(i - 1).Bottom + 10)
        Next
        For i = 0 To UBound(speedText)
            ' Every speed box is placed right of label 1, one of the two longest captions, so all
            ' four boxes line up in one column.
            speedText(i).Location = New Point(speedLabel(1).Right + 10, speedLabel(i).Top - LabelToTextBoxOffset)
        Next

        With speedText(SPEED_INDEX_MIN_S)
            .myMaxValue = 3000
            .myMinValue = 0
            .myFormat = "F1"
        End With
        With speedText(SPEED_INDEX_MAX_S)
            .myMaxValue = 3000
            .myMinValue = 0
            .myFormat = "F1"
        End With
        With speedText(SPEED_INDEX_MIN_C)
            .myMaxValue = 100
            .myMinValue = 0
            .myFormat = "F1"
        End With
        With speedText(SPEED_INDEX_MAX_C)
            .myMaxValue = 100
            .myMinValue = 0
            .myFormat = "F1"
        End With

        'Axis label for tables
        setupLables()

        '***************** setupInfoText  *****************************************
        infoText = New TextBox
        Me.Controls.Add(infoText)
        With infoText
            .Multiline = True
            .ScrollBars = ScrollBars.Vertical
            .ReadOnly = True
            .TabStop = False
            .Location = New Point(10, dataGrid.Bottom + 10)
            .Width = dataGrid.Width
            .Height = ClientSize.Height - dataGrid.Bottom - 20
        End With
        updateInfoText()
        infoText.Visible = False
        ' Units and colours are applied here on the first build; later showings get them from
        ' SetupWindow's else branch.
        updateUnits()
        setupEnables()
        ' Clears the default current-cell selection each grid receives when it is created.
        boostGrid.ClearSelection()
        rpmGrid.ClearSelection()
        olGrid.ClearSelection()
        tpsGrid.ClearSelection()
        clGrid.ClearSelection()
    End Sub
    ''' <summary>
    ''' Retitles the open-loop table to match bcClosedLoopEnable. It is called during setup, from
    ''' UpdateText and when the closed-loop box changes.
    ''' </summary>
    Private Sub fixOpenLoop()
        If engineData.bcClosedLoopEnable > 0 Then
            frame(FRAME_INDEX_OL).Text = "Feedforward Duty Cycle (%)"
        Else
            frame(FRAME_INDEX_OL).Text = "Open Loop Duty Cycle (%)"
        End If
    End Sub
    Private Sub updateInfoText()
        Dim LFstring As String

        LFstring = vbCrLf & "Configure PWM Frequency In: " & vbCrLf & "  - Tuning" & vbCrLf _
            & "  - Digital Outputs" & vbCrLf & "  - On/Off Control"
        infoText.Text = LFstring

    End Sub
    ''' <summary>
    ''' Copies every stored setting from engineData into the controls, converting ECU units to
    ''' display units, then refreshes the live values and captions. Assigning Checked and
    ''' SelectedIndex here can raise the change handlers; those handlers find engineData already
    ''' matching the control and store nothing new for that field. It does nothing while setupFlag
    ''' is set.
    ''' </summary>
    Public Sub UpdateText()

        Dim col, row As Integer
        Dim Value As Single
        Dim w As Integer

        If Not setupFlag Then ' don't update if setting up

            ' set up olGrid with the stored data
            For col = 0 To olGrid.ColumnCount - 1
                For row = 0 To olGrid.RowCount - 1
                    ' Open-loop cells show duty cycle to one decimal. Closed-loop cells use the
                    ' byte pressure scale of EcuUnitsToPressureByte.
                    Value = EcuUnitsToPwm(engineData.bcOpenLoopSetPoint(col, row))
                    olGrid.Item(col, row).Value = Value.ToString("F1")
                Next
            Next
            ' set up clGrid with the stored data
            For col = 0 To clGrid.ColumnCount - 1
                For row = 0 To clGrid.RowCount - 1
                    Value = EcuUnitsToPressureByte(engineData.bcClosedLoopSetPoint(col, row))
                    clGrid.Item(col, row).Value = Value.ToString(realTimeData.map.format)
                Next
            Next

            For w = 0 To boostGrid.RowCount - 1
                Value = EcuUnitsToPressure(engineData.bcBoostArray(w))
                boostGrid.Item(0, w).Value = Value.ToString("F1")
            Next
            For w = 0 To tpsGrid.RowCount - 1
                Value = EcuUnitsToPercent(engineData.bcTpsArray(w))
                tpsGrid.Item(0, w).Value = Value.ToString("F1")
            Next
            ' RPM axis values are shown unscaled as whole numbers.
            For w = 0 To rpmGrid.ColumnCount - 1
                rpmGrid.Item(w, 0).Value = engineData.bcRpmArray(w).ToString("F0")
            Next

            If engineData.bcEnable > 0 Then
                myEnable(0).Checked = True
            Else
                myEnable(0).Checked = False
            End If
            If engineData.bcClosedLoopEnable > 0 Then
                myEnable(1).Checked = True
            Else
                myEnable(1).Checked = False
            End If
            fixOpenLoop()

            myChannelCombo.SelectedIndex = engineData.bcChannel
            myFilterCombo.SelectedIndex = engineData.bcFilterType

            myText(INDEX_MAX_DUTY).Text = EcuUnitsToPwm(engineData.bcMaxDuty).ToString("F1")
            ' Pressure settings display in the formats given to their boxes in SetupFrame.
            myText(INDEX_ENABLE_P).Text = EcuUnitsToPressure(engineData.bcActivatePressure).ToString(myText(INDEX_ENABLE_P).myFormat)
            myText(INDEX_OVER_BOOST).Text = EcuUnitsToPressure(engineData.bcOverBoostOffset).ToString(myText(INDEX_OVER_BOOST).myFormat)
            myText(INDEX_DEADBAND).Text = EcuUnitsToPressure(engineData.bcControlDeadband).ToString(myText(INDEX_DEADBAND).myFormat)
            myText(INDEX_QUICK_SPOOL_OFFSET).Text = EcuUnitsToPressure(engineData.bcQuickSpoolOffset).ToString(myText(INDEX_QUICK_SPOOL_OFFSET).myFormat)
            ' Gains are stored as integers and scaled for display by ecuUnitsToBcControlGain.
            myText(INDEX_P).Text = ecuUnitsToBcControlGain(engineData.bcControlGainP).ToString("F1")
            myText(INDEX_I).Text = ecuUnitsToBcControlGain(engineData.bcControlGainI).ToString("F1")
            myText(INDEX_D).Text = ecuUnitsToBcControlGain(engineData.bcControlGainD).ToString("F1")

            speedText(SPEED_INDEX_MIN_S).Text = (ecuUnitsToSpeed(engineData.bcMinSpeed).ToString("F1"))
            speedText(SPEED_INDEX_MAX_S).Text = (ecuUnitsToSpeed(engineData.bcMaxSpeed).ToString("F1"))
            speedText(SPEED_INDEX_MIN_C).Text = (EcuUnitsToPercent(engineData.bcMinComp).ToString("F1"))
            speedText(SPEED_INDEX_MAX_C).Text = (EcuUnitsToPercent(engineData.bcMaxComp).ToString("F1"))
            If engineData.bcSpeedEnable > 0 Then
                speedEnable.Checked = True
            Else
                speedEnable.Checked = False
            End If

            ' updateValues runs the lookup and the live display; setupLables then rewrites the
            ' column-0 captions of the data grid.
            updateValues()
            setupLables()

        End If
    End Sub

    ''' <summary>
    ''' Converts a stored gain to display units. In psi mode the stored value is in tenths, so 25
    ''' shows as 2.5. With systemPressureType 1, the result is also multiplied by kpa2psi(1.0), the
    ''' inverse of the factor that bcControlGainToEcuUnits applies.
    ''' </summary>
    Private Function ecuUnitsToBcControlGain(ByVal x As UInt16) As Single
        Dim gain As Single
        If engineData.systemPressureType = 1 Then
            gain = kpa2psi(1.0) / 10.0
        Else
            gain = 1.0 / 10.0
        End If
        ecuUnitsToBcControlGain = x * gain
    End Function
    ''' <summary>
    ''' Inverse of ecuUnitsToBcControlGain: in psi mode, 2.5 becomes 25. The Single result is
    ''' converted to Int16 on return, rounding to nearest with ties to even. The box limits of 20
    ''' and 100 keep the scaled gains well inside the Int16 range.
    ''' </summary>
    Private Function bcControlGainToEcuUnits(ByVal x As Single) As Int16
        Dim gain As Single
        If engineData.systemPressureType = 1 Then
            gain = 10.0 / kpa2psi(1.0)
        Else
            gain = 10.0
        End If
        bcControlGainToEcuUnits = x * gain

    End Function

    Private Sub resetDigitalOutput()
        Dim i As Integer
        If engineData.bcEnable = 0 Then
            For i = 0 To UBound(engineData.digitalOutputType)
                If engineData.digitalOutputType(i) = DIGITAL_OUTPUT_TYPE_BOOST_PWM Then
                    engineData.digitalOutputType(i) = DIGITAL_OUTPUT_TYPE_OFF
                    frmEthernet.WriteDiagnosticOutputs()
                    If frmDigitalOutput.Visible Then
                        frmDigitalOutput.UpdateForm()
                    End If
                End If
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Handles both enable boxes, told apart by Tag. Only a real difference from engineData
    ''' triggers writeBoost and recolouring, so the Checked assignments in UpdateText send no flag
    ''' change.
    ''' </summary>
    Private Sub myEnableCheckChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim state As Integer
        Dim changed As Boolean = False
        Dim tempByte As Byte

        If Not setupFlag Then
            state = CType(CType(sender, CheckBox).Tag, Integer)
            If myEnable(state).Checked Then
                tempByte = 1
            Else
                tempByte = 0
            End If
            Select Case state
                Case 0
                    If engineData.bcEnable <> tempByte Then
                        engineData.bcEnable = tempByte
                        changed = True
                    End If
                    ' Runs even when bcEnable did not change. With flag 0, an output that is
                    ' already in use makes fixOutputChannel reset the boost channel to none.
                    fixOutputChannel(0)
                    updateAllFormsWithDigitalOutputs()
                Case 1
                    If engineData.bcClosedLoopEnable <> tempByte Then
                        engineData.bcClosedLoopEnable = tempByte
                        changed = True
                        fixOpenLoop()
                    End If
            End Select
            If changed = True Then
                frmEthernet.writeBoost()
                setupEnables()
            End If
        End If
        ' Lies outside the setupFlag check, so it runs on every change of either box.
        frmMain.setupPwmChecks()
    End Sub
    ''' <summary>
    ''' Each table's GotFocus clears the selection in the other four. Only one grid then holds a
    ''' selection when a command reads gridWithFocus and the selected region.
    ''' </summary>
    Private Sub olGridGotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles olGrid.GotFocus
        boostGrid.ClearSelection()
        rpmGrid.ClearSelection()
        tpsGrid.ClearSelection()
        clGrid.ClearSelection()
        gridWithFocus = OPEN_LOOP_GRID
    End Sub
    Private Sub clGridGotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles clGrid.GotFocus
        boostGrid.ClearSelection()
        rpmGrid.ClearSelection()
        tpsGrid.ClearSelection()
        olGrid.ClearSelection()
        gridWithFocus = CLOSED_LOOP_GRID
    End Sub
    Private Sub boostGridGotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles boostGrid.GotFocus
        olGrid.ClearSelection()
        rpmGrid.ClearSelection()
        clGrid.ClearSelection()
        tpsGrid.ClearSelection()
        gridWithFocus = BOOST_GRID
    End Sub
    Private Sub rpmGridGotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rpmGrid.GotFocus
        boostGrid.ClearSelection()
        olGrid.ClearSelection()
        clGrid.ClearSelection()
        tpsGrid.ClearSelection()
        gridWithFocus = RPM_GRID
    End Sub
    Private Sub tpsGridGotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tpsGrid.GotFocus
        boostGrid.ClearSelection()
        olGrid.ClearSelection()
        clGrid.ClearSelection()
        rpmGrid.ClearSelection()
        gridWithFocus = TPS_GRID
    End Sub
    ''' <summary>
    ''' The selection rectangle is captured when editing starts, because CellEndEdit writes the
    ''' typed value into every cell of it. The white background marks the cell being edited until
    ''' CellEndEdit restores its colour.
    ''' </summary>
    Private Sub olGrid_CellBeginEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellCancelEventArgs) Handles olGrid.CellBeginEdit
        olGrid(e.ColumnIndex, e.RowIndex).Style.BackColor = Color.White
        FindMaxMinSelectedRegionOpenLoop()
    End Sub
    ''' <summary>
    ''' Applies the typed duty cycle to the whole rectangle captured at begin-edit, including
    ''' unselected cells inside it. With cells (0,0) and (2,2) selected, all nine cells from column
    ''' 0 to 2 and row 0 to 2 receive the value.
    ''' </summary>
    Private Sub olGrid_CellEndEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles olGrid.CellEndEdit
        Dim Value As Single
        Dim col, row As Integer
        Dim color As Color
        If Not setupFlag Then

            If engineData.bcEnable > 0 Then
                color = gridColorA
            Else
                color = DISABLE_COLOR
            End If
            olGrid(e.ColumnIndex, e.RowIndex).Style.BackColor = color

            ' The grid's myEscKeyPressedFlag marks a cancelled edit; in that case nothing is
            ' stored or sent.
            If Not olGrid.myEscKeyPressedFlag Then
                Try
                    ' Text that will not convert falls back to the edited cell's stored value, so
                    ' the rectangle is filled with that value.
                    Value = CType(olGrid(e.ColumnIndex, e.RowIndex).Value, Single)
                Catch
                    Value = EcuUnitsToPwm(engineData.bcOpenLoopSetPoint(e.ColumnIndex, e.RowIndex))
                End Try

                ' These limits come from olGrid_CellBeginEdit, not from the selection at the end
                ' of the edit.
                For row = selectedRowMin To selectedRowMax
                    For col = selectedColMin To selectedColMax
                        engineData.bcOpenLoopSetPoint(col, row) = PwmToEcuUnits(Value)
                        ' Each cell shows the value read back from engineData after the round trip
                        ' through PwmToEcuUnits, which is the value actually held.
                        olGrid(col, row).Value = (EcuUnitsToPwm(engineData.bcOpenLoopSetPoint(col, row)).ToString("F1"))
                    Next col

                Next row
                ' UpdateText refreshes every control from engineData before writeBoost sends the
                ' table.
                UpdateText()
                frmEthernet.writeBoost()
            End If
        End If

    End Sub
    Private Sub clGrid_CellBeginEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellCancelEventArgs) Handles clGrid.CellBeginEdit
        clGrid(e.ColumnIndex, e.RowIndex).Style.BackColor = Color.White
        FindMaxMinSelectedRegionClosedLoop()

    End Sub
    ''' <summary>
    ''' Fills the rectangle like the open-loop handler, but through the byte pressure scale. In psi
    ''' mode, typing 12.34 stores 62, which shows as 12.4 (see PressureToEcuUnitsByte).
    ''' </summary>
    Private Sub clGrid_CellEndEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles clGrid.CellEndEdit
        Dim Value As Single
        Dim col, row As Integer
        Dim color As Color

        If engineData.bcClosedLoopEnable > 0 Then
            color = gridColorB
        Else
            color = DISABLE_COLOR
        End If
        clGrid(e.ColumnIndex, e.RowIndex).Style.BackColor = color

        If Not clGrid.myEscKeyPressedFlag Then
            Try
                Value = CType(clGrid(e.ColumnIndex, e.RowIndex).Value, Single)
            Catch
                Value = EcuUnitsToPressureByte(engineData.bcClosedLoopSetPoint(e.ColumnIndex, e.RowIndex))
            End Try

            For row = selectedRowMin To selectedRowMax
                For col = selectedColMin To selectedColMax
                    engineData.bcClosedLoopSetPoint(col, row) = PressureToEcuUnitsByte(Value)
                    clGrid(col, row).Value = (EcuUnitsToPressureByte(engineData.bcClosedLoopSetPoint(col, row)).ToString("F1"))
                Next col
            Next row
            UpdateText()
            frmEthernet.writeBoost()
        End If

    End Sub
    ''' <summary>
    ''' Reduces the selected cells to their bounding rectangle. The first selected cell seeds all
    ''' four limits and each further cell widens them, so the order of SelectedCells does not
    ''' matter. With no selection, the limits keep the values from the last call on any grid.
    ''' </summary>
    Private Sub FindMaxMinSelectedRegionOpenLoop()
        Dim i, col, row As Integer
        Dim k As Integer

        k = olGrid.GetCellCount(DataGridViewElementStates.Selected)

        If k <> 0 Then
            selectedRowMax = olGrid.SelectedCells(0).RowIndex
            selectedRowMin = olGrid.SelectedCells(0).RowIndex
            selectedColMax = olGrid.SelectedCells(0).ColumnIndex
            selectedColMin = olGrid.SelectedCells(0).ColumnIndex
            If k >= 2 Then

                For i = 1 To k - 1
                    row = olGrid.SelectedCells(i).RowIndex
                    col = olGrid.SelectedCells(i).ColumnIndex
                    If selectedRowMax < row Then
                        selectedRowMax = row
                    End If
                    If selectedRowMin > row Then
                        selectedRowMin = row
                    End If
                    If selectedColMax < col Then
                        selectedColMax = col
                    End If
                    If selectedColMin > col Then
                        selectedColMin = col
                    End If
                Next i

            End If

        End If

    End Sub
    ''' <summary>
    ''' Runs the same scan over clGrid, sharing the four limit fields with the open-loop table.
    ''' </summary>
    Private Sub FindMaxMinSelectedRegionClosedLoop()
        Dim i, col, row As Integer
        Dim k As Integer

        k = clGrid.GetCellCount(DataGridViewElementStates.Selected)

        If k <> 0 Then
            selectedRowMax = clGrid.SelectedCells(0).RowIndex
            selectedRowMin = clGrid.SelectedCells(0).RowIndex
            selectedColMax = clGrid.SelectedCells(0).ColumnIndex
            selectedColMin = clGrid.SelectedCells(0).ColumnIndex
            If k >= 2 Then

                For i = 1 To k - 1
                    row = clGrid.SelectedCells(i).RowIndex
                    col = clGrid.SelectedCells(i).ColumnIndex
                    If selectedRowMax < row Then
                        selectedRowMax = row
                    End If
                    If selectedRowMin > row Then
                        selectedRowMin = row
                    End If
                    If selectedColMax < col Then
                        selectedColMax = col
                    End If
                    If selectedColMin > col Then
                        selectedColMin = col
                    End If
                Next i

            End If

        End If

    End Sub
    ''' <summary>
    ''' Row-only scan for the one-column boost axis; the column limits are left as they were.
    ''' </summary>
    Private Sub FindMaxMinSelectedRegionBoost()
        Dim i, row As Integer
        Dim k As Integer

        k = boostGrid.GetCellCount(DataGridViewElementStates.Selected)

        If k <> 0 Then
            selectedRowMax = boostGrid.SelectedCells(0).RowIndex
            selectedRowMin = boostGrid.SelectedCells(0).RowIndex
            If k >= 2 Then

                For i = 1 To k - 1
                    row = boostGrid.SelectedCells(i).RowIndex
                    If selectedRowMax < row Then
                        selectedRowMax = row
                    End If
                    If selectedRowMin > row Then
                        selectedRowMin = row
                    End If
                Next i

            End If

        End If

    End Sub
    ''' <summary>
    ''' Row-only scan for the one-column TPS axis; the column limits are left as they were.
    ''' </summary>
    Private Sub FindMaxMinSelectedRegionTps()
        Dim i, row As Integer
        Dim k As Integer

        k = tpsGrid.GetCellCount(DataGridViewElementStates.Selected)

        If k <> 0 Then
            selectedRowMax = tpsGrid.SelectedCells(0).RowIndex
            selectedRowMin = tpsGrid.SelectedCells(0).RowIndex
            If k >= 2 Then

                For i = 1 To k - 1
                    row = tpsGrid.SelectedCells(i).RowIndex
                    If selectedRowMax < row Then
                        selectedRowMax = row
                    End If
                    If selectedRowMin > row Then
                        selectedRowMin = row
                    End If
                Next i

            End If

        End If

    End Sub
    ''' <summary>
    ''' Column-only scan for the one-row RPM axis; the row limits are left as they were.
    ''' </summary>
    Private Sub FindMaxMinSelectedRegionRpm()
        Dim i, col As Integer
        Dim k As Integer

        k = rpmGrid.GetCellCount(DataGridViewElementStates.Selected)

        If k <> 0 Then
            selectedColMax = rpmGrid.SelectedCells(0).ColumnIndex
            selectedColMin = rpmGrid.SelectedCells(0).ColumnIndex
            If k >= 2 Then

                For i = 1 To k - 1
                    col = rpmGrid.SelectedCells(i).ColumnIndex
                    If selectedColMax < col Then
                        selectedColMax = col
                    End If
                    If selectedColMin > col Then
                        selectedColMin = col
                    End If
                Next i

            End If

        End If

    End Sub
    ''' <summary>
    ''' Smooths the selection of the grid that last had focus by straight-line interpolation between
    ''' its end cells, stores the result in engineData, sends it and redisplays it. In a table, a
    ''' single row or column is interpolated along its length. A larger rectangle has its top and
    ''' bottom rows interpolated, then every column in range when at least one row lies between
    ''' them. Each axis grid is interpolated along its one row or column.
    ''' </summary>
    Public Sub Smooth()
        Dim j As Integer
        Select Case gridWithFocus
            Case NO_GRID
                MsgBox("No grid")
            Case OPEN_LOOP_GRID

                FindMaxMinSelectedRegionOpenLoop()
                ' A single selected cell has equal row and column limits; SmoothRow then sees a
                ' delta of 0 and changes nothing.
                If selectedRowMax = selectedRowMin Then
                    SmoothRowOpenLoop(selectedRowMax, selectedColMin, selectedColMax)
                ElseIf selectedColMax = selectedColMin Then
                    SmoothColOpenLoop(selectedColMax, selectedRowMin, selectedRowMax)
                Else
                    ' The Smooth routines read their end values from the grid cells as displayed.
                    ' The grid is refreshed from engineData only by the UpdateText below.
                    SmoothRowOpenLoop(selectedRowMin, selectedColMin, selectedColMax)
                    SmoothRowOpenLoop(selectedRowMax, selectedColMin, selectedColMax)

                    If selectedRowMin + 1 < selectedRowMax Then
                        For j = selectedColMin To selectedColMax
                            SmoothColOpenLoop(j, selectedRowMin, selectedRowMax)
                        Next j
                    End If
                End If
                frmEthernet.writeBoost()
                UpdateText()

            Case CLOSED_LOOP_GRID

                FindMaxMinSelectedRegionClosedLoop()
                If selectedRowMax = selectedRowMin Then
                    SmoothRowClosedLoop(selectedRowMax, selectedColMin, selectedColMax)
                ElseIf selectedColMax = selectedColMin Then
                    SmoothColClosedLoop(selectedColMax, selectedRowMin, selectedRowMax)
                Else
                    SmoothRowClosedLoop(selectedRowMin, selectedColMin, selectedColMax)
                    SmoothRowClosedLoop(selectedRowMax, selectedColMin, selectedColMax)

                    If selectedRowMin + 1 < selectedRowMax Then
                        For j = selectedColMin To selectedColMax
                            SmoothColClosedLoop(j, selectedRowMin, selectedRowMax)
                        Next j
                    End If
                End If
                frmEthernet.writeBoost()
                UpdateText()
            Case BOOST_GRID
                FindMaxMinSelectedRegionBoost()
                SmoothBoost(selectedRowMin, selectedRowMax)
                frmEthernet.writeBoost()
                UpdateText()
            Case RPM_GRID
                FindMaxMinSelectedRegionRpm()
                SmoothRpm(selectedColMin, selectedColMax)
                frmEthernet.writeBoost()
                UpdateText()
            Case TPS_GRID
                FindMaxMinSelectedRegionTps()
                SmoothTps(selectedRowMin, selectedRowMax)
                frmEthernet.writeBoost()
                UpdateText()
            Case Else
                MsgBox("Unknown ")
        End Select

    End Sub
    ''' <summary>
    ''' Row-wise variant: each selected row of a table is interpolated across the selected columns
    ''' on its own. The axis grids are handled as in Smooth.
    ''' </summary>
    Public Sub SmoothR()
        Dim j As Integer
        Select Case gridWithFocus
            Case NO_GRID
                MsgBox("No grid")
            Case OPEN_LOOP_GRID
                FindMaxMinSelectedRegionOpenLoop()
                For j = selectedRowMin To selectedRowMax
                    SmoothRowOpenLoop(j, selectedColMin, selectedColMax)
                Next j
                frmEthernet.writeBoost()
                UpdateText()
            Case CLOSED_LOOP_GRID
                FindMaxMinSelectedRegionClosedLoop()
                For j = selectedRowMin To selectedRowMax
                    SmoothRowClosedLoop(j, selectedColMin, selectedColMax)
                Next j
                frmEthernet.writeBoost()
                UpdateText()
            Case BOOST_GRID
                FindMaxMinSelectedRegionBoost()
                SmoothBoost(selectedRowMin, selectedRowMax)
                frmEthernet.writeBoost()
                UpdateText()
            Case RPM_GRID
                FindMaxMinSelectedRegionRpm()
                SmoothRpm(selectedColMin, selectedColMax)
                frmEthernet.writeBoost()
                UpdateText()
            Case TPS_GRID
                FindMaxMinSelectedRegionTps()
                SmoothTps(selectedRowMin, selectedRowMax)
                frmEthernet.writeBoost()
                UpdateText()
            Case Else
                MsgBox("Unknown ")
        End Select
    End Sub
    ''' <summary>
    ''' Column-wise variant: each selected column of a table is interpolated down the selected rows
    ''' on its own. The axis grids are handled as in Smooth.
    ''' </summary>
    Public Sub SmoothC()
        Dim j As Integer
        Select Case gridWithFocus
            Case NO_GRID
                MsgBox("No grid")
            Case OPEN_LOOP_GRID
                FindMaxMinSelectedRegionOpenLoop()
                For j = selectedColMin To selectedColMax
                    SmoothColOpenLoop(j, selectedRowMin, selectedRowMax)
                Next j
                frmEthernet.writeBoost()
                UpdateText()
            Case CLOSED_LOOP_GRID
                FindMaxMinSelectedRegionClosedLoop()
                For j = selectedColMin To selectedColMax
                    SmoothColClosedLoop(j, selectedRowMin, selectedRowMax)
                Next j
                frmEthernet.writeBoost()
                UpdateText()
            Case BOOST_GRID
                FindMaxMinSelectedRegionBoost()
                SmoothBoost(selectedRowMin, selectedRowMax)
                frmEthernet.writeBoost()
                UpdateText()
            Case RPM_GRID
                FindMaxMinSelectedRegionRpm()
                SmoothRpm(selectedColMin, selectedColMax)
                frmEthernet.writeBoost()
                UpdateText()
            Case TPS_GRID
                FindMaxMinSelectedRegionTps()
                SmoothTps(selectedRowMin, selectedRowMax)
                frmEthernet.writeBoost()
                UpdateText()
            Case Else
                MsgBox("Unknown ")
        End Select
    End Sub

    ''' <summary>
    ''' Replaces the cells from rowMin to rowMax in one column with evenly spaced values between the
    ''' two displayed end cells. End values of 10 and 40 over rows 0 to 3 give a step of 10 and the
    ''' values 10, 20, 30 and 40. Only engineData is written; the grid changes on the next
    ''' UpdateText. Equal limits leave the column untouched.
    ''' </summary>
    Private Sub SmoothColOpenLoop(ByVal col As Integer, ByVal rowMin As Integer, ByVal rowMax As Integer)
        Dim temp, tempStep, Max, Min As Single
        Dim i As Integer
        Dim delta As Integer = rowMax - rowMin

        If delta <> 0 Then
            Max = CSng(olGrid(col, rowMax).Value)
            Min = CSng(olGrid(col, rowMin).Value)
            tempStep = (Max - Min) / delta

            For i = rowMin To rowMax
                temp = Min + tempStep * (i - rowMin)
                engineData.bcOpenLoopSetPoint(col, i) = PwmToEcuUnits(temp)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Same interpolation for a closed-loop column, stored through PressureToEcuUnitsByte, so each
    ''' result is clamped and quantized to that byte scale.
    ''' </summary>
    Private Sub SmoothColClosedLoop(ByVal col As Integer, ByVal rowMin As Integer, ByVal rowMax As Integer)
        Dim temp, tempStep, Max, Min As Single
        Dim i As Integer
        Dim delta As Integer = rowMax - rowMin

        If delta <> 0 Then
            Max = CSng(clGrid(col, rowMax).Value)
            Min = CSng(clGrid(col, rowMin).Value)
            tempStep = (Max - Min) / delta

            For i = rowMin To rowMax
                temp = Min + tempStep * (i - rowMin)
                engineData.bcClosedLoopSetPoint(col, i) = PressureToEcuUnitsByte(temp)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Row counterpart of SmoothColOpenLoop: cells colMin to colMax of one row get evenly spaced
    ''' values between the two end cells.
    ''' </summary>
    Private Sub SmoothRowOpenLoop(ByVal row As Integer, ByVal colMin As Integer, ByVal colMax As Integer)
        Dim temp, tempStep, Max, Min As Single
        Dim i As Integer

        Dim delta As Integer = colMax - colMin

        If delta <> 0 Then
            Max = CSng(olGrid(colMax, row).Value)
            Min = CSng(olGrid(colMin, row).Value)

            tempStep = (Max - Min) / delta
            For i = colMin To colMax
                temp = Min + tempStep * (i - colMin)
                engineData.bcOpenLoopSetPoint(i, row) = PwmToEcuUnits(temp)
            Next

        End If
    End Sub
    ''' <summary>
    ''' Row counterpart for the closed-loop table, stored on the byte pressure scale.
    ''' </summary>
    Private Sub SmoothRowClosedLoop(ByVal row As Integer, ByVal colMin As Integer, ByVal colMax As Integer)
        Dim temp, tempStep, Max, Min As Single
        Dim i As Integer

        Dim delta As Integer = colMax - colMin

        If delta <> 0 Then
            Max = CSng(clGrid(colMax, row).Value)
            Min = CSng(clGrid(colMin, row).Value)

            tempStep = (Max - Min) / delta
            For i = colMin To colMax
                temp = Min + tempStep * (i - colMin)
                engineData.bcClosedLoopSetPoint(i, row) = PressureToEcuUnitsByte(temp)
            Next

        End If
    End Sub
    ''' <summary>
    ''' Interpolates the selected boost-axis rows and stores each value through adjustPwmXYArray
    ''' with the ordering check overridden. Each value is stored after range clamping, whatever its
    ''' neighbours hold.
    ''' </summary>
    Private Sub SmoothBoost(ByVal rowMin As Integer, ByVal rowMax As Integer)
        Dim temp, tempStep, Max, Min As Single
        Dim i As Integer
        Dim delta As Integer = rowMax - rowMin

        If delta <> 0 Then
            Max = CSng(boostGrid(0, rowMax).Value)
            Min = CSng(boostGrid(0, rowMin).Value)

            tempStep = (Max - Min) / delta

            For i = rowMin To rowMax
                temp = Min + tempStep * (i - rowMin)
                adjustPwmXYArray(temp, i, FRAME_INDEX_BOOST, True)

            Next
        End If

    End Sub
    ''' <summary>
    ''' Same interpolation for the TPS axis; adjustPwmXYArray clamps each value to 0 to 100 percent.
    ''' </summary>
    Private Sub SmoothTps(ByVal rowMin As Integer, ByVal rowMax As Integer)
        Dim temp, tempStep, Max, Min As Single
        Dim i As Integer
        Dim delta As Integer = rowMax - rowMin

        If delta <> 0 Then
            Max = CSng(tpsGrid(0, rowMax).Value)
            Min = CSng(tpsGrid(0, rowMin).Value)

            tempStep = (Max - Min) / delta

            For i = rowMin To rowMax
                temp = Min + tempStep * (i - rowMin)
                adjustPwmXYArray(temp, i, FRAME_INDEX_TPS, True)

            Next
        End If

    End Sub
    ''' <summary>
    ''' Same interpolation for the RPM axis; adjustPwmXYArray clamps each value to 0 to 30000.
    ''' </summary>
    Private Sub SmoothRpm(ByVal colMin As Integer, ByVal colMax As Integer)
        Dim temp, tempStep, Max, Min As Single
        Dim i As Integer
        Dim delta As Integer = colMax - colMin

        If delta <> 0 Then
            Max = CSng(rpmGrid(colMax, 0).Value)
            Min = CSng(rpmGrid(colMin, 0).Value)

            tempStep = (Max - Min) / delta

            For i = colMin To colMax
                temp = Min + tempStep * (i - colMin)
                adjustPwmXYArray(temp, i, FRAME_INDEX_RPM, True)

            Next
        End If

    End Sub
    ''' <summary>
    ''' Captures the selected rows for the fill done in CellEndEdit.
    ''' </summary>
    Private Sub boostGrid_CellBeginEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellCancelEventArgs) Handles boostGrid.CellBeginEdit
        boostGrid(e.ColumnIndex, e.RowIndex).Style.BackColor = Color.White
        FindMaxMinSelectedRegionBoost()
    End Sub
    ''' <summary>
    ''' Stores the typed boost value into each selected row through adjustPwmXYArray with the
    ''' ordering check on. A value that would break the decreasing axis is refused with a message,
    ''' and that row keeps its old value. The UpdateText that follows rewrites every axis cell from
    ''' engineData.
    ''' </summary>
    Private Sub boostGrid_CellEndEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles boostGrid.CellEndEdit
        Dim Value As Single
        Dim row As Integer
        Dim color As Color

        If Not setupFlag Then
            If engineData.bcEnable > 0 Then
                color = axisColorA
            Else
                color = DISABLE_COLOR
            End If
            boostGrid(0, e.RowIndex).Style.BackColor = color

            If Not boostGrid.myEscKeyPressedFlag Then
                Try
                    Value = CType(boostGrid(0, e.RowIndex).Value, Single)
                Catch
                    Value = EcuUnitsToPressure(engineData.bcBoostArray(e.RowIndex))
                End Try

                ' Each row is checked against its neighbours as they stand after earlier rows in
                ' this loop have been stored.
                For row = selectedRowMin To selectedRowMax
                    adjustPwmXYArray(Value, row, FRAME_INDEX_BOOST, False)
                    boostGrid(0, row).Value = (EcuUnitsToPressure(engineData.bcBoostArray(e.RowIndex)).ToString("F1"))
                Next row

                UpdateText()
                frmEthernet.writeBoost()
            End If

        End If

    End Sub
    Private Sub rpmGrid_CellBeginEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellCancelEventArgs) Handles rpmGrid.CellBeginEdit
        rpmGrid(e.ColumnIndex, e.RowIndex).Style.BackColor = Color.White
        FindMaxMinSelectedRegionRpm()
    End Sub
    ''' <summary>
    ''' Same flow for the RPM axis, whose check requires increasing values. With an axis of 1000 to
    ''' 6000 in steps of 1000, typing 2500 in column 2 is accepted, since it lies between 2000 and
    ''' 4000, while 4500 is refused.
    ''' </summary>
    Private Sub rpmGrid_CellEndEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles rpmGrid.CellEndEdit
        Dim Value As Single
        Dim color As Color
        Dim col As Integer

        If engineData.bcEnable > 0 Then
            color = axisColorA
        Else
            color = DISABLE_COLOR
        End If
        rpmGrid(e.ColumnIndex, 0).Style.BackColor = color

        If Not rpmGrid.myEscKeyPressedFlag Then
            Try
                Value = CType(rpmGrid(e.ColumnIndex, 0).Value, Single)
            Catch
                Value = engineData.bcRpmArray(e.ColumnIndex)
            End Try

            ' update all of the cells in the row
            For col = selectedColMin To selectedColMax
                adjustPwmXYArray(Value, col, FRAME_INDEX_RPM, False)
                rpmGrid(col, 0).Value = (engineData.bcRpmArray(e.ColumnIndex).ToString("F0"))
            Next col

            UpdateText()
            frmEthernet.writeBoost()
        End If

    End Sub
    Private Sub tpsGrid_CellBeginEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellCancelEventArgs) Handles tpsGrid.CellBeginEdit
        tpsGrid(e.ColumnIndex, e.RowIndex).Style.BackColor = Color.White
        FindMaxMinSelectedRegionTps()
    End Sub
    ''' <summary>
    ''' Same flow for the TPS axis, which must decrease from row 0 onward and is clamped to 0 to 100
    ''' percent.
    ''' </summary>
    Private Sub tpsGrid_CellEndEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles tpsGrid.CellEndEdit
        Dim Value As Single
        Dim row As Integer
        Dim color As Color
        If engineData.bcEnable > 0 Then
            color = axisColorB
        Else
            color = DISABLE_COLOR
        End If
        tpsGrid(0, e.RowIndex).Style.BackColor = color

        If Not tpsGrid.myEscKeyPressedFlag Then

            Try
                Value = CType(tpsGrid(0, e.RowIndex).Value, Single)
            Catch
                Value = EcuUnitsToPercent(engineData.bcTpsArray(e.RowIndex))
            End Try

            For row = selectedRowMin To selectedRowMax
                adjustPwmXYArray(Value, row, FRAME_INDEX_TPS, False)
                tpsGrid(0, row).Value = EcuUnitsToPercent(engineData.bcTpsArray(e.RowIndex)).ToString("F1")
            Next row

            UpdateText()
            frmEthernet.writeBoost()
        End If

    End Sub
    ''' <summary>
    ''' Clamps one axis value, converts it to ECU units and stores it at index in the axis array
    ''' chosen by frameIndex. Unless overRideCheck is set, the value must keep the axis ordered
    ''' against its neighbours in engineData: RPM must increase with index, while boost and TPS must
    ''' decrease. End entries are compared with their single neighbour. A failed check leaves the
    ''' array unchanged and shows a message.
    ''' </summary>
    Private Sub adjustPwmXYArray(ByVal value As Single, ByVal index As Integer, ByVal frameIndex As Byte, Optional ByVal overRideCheck As Boolean = False)
        Dim max As Byte
        Dim ecuValue As Int16
        Dim changed As Boolean

        ' range check and conversion from float to Int
        Select Case frameIndex
            Case FRAME_INDEX_RPM
                ' Clamp ranges are in display units: RPM 0 to 30000, TPS 0 to 100 percent, and
                ' boost plus or minus 3000 in the current pressure unit.
                If value > 30000 Then
                    value = 30000
                End If
                If value < 0 Then
                    value = 0
                End If
                ecuValue = CShort(value)
                ' UBound of the chosen array gives the last index, which identifies the end entry.
                max = UBound(engineData.bcRpmArray)
            Case FRAME_INDEX_TPS
                If value < 0 Then
                    value = 0
                End If
                If value > 100 Then
                    value = 100
                End If
                ecuValue = PercentToEcuUnits(value)
                max = UBound(engineData.bcTpsArray)
            Case FRAME_INDEX_BOOST
                If value < -3000 Then
                    value = -3000
                End If
                If value > 3000 Then
                    value = 3000
                End If
                ecuValue = PressureToEcuUnits(value)
                max = UBound(engineData.bcBoostArray)
            Case Else
                ' An unknown frameIndex only shows a message; the second Select has no matching
                ' case, so nothing is stored.
                MsgBox("adjustPwm " & frameIndex)
        End Select

        changed = False
        Select Case frameIndex
            Case FRAME_INDEX_RPM
                If index = 0 Then
                    ' check next higher value (must be smaller)
                    If ecuValue < engineData.bcRpmArray(1) Then
                        changed = True
                    End If
                ElseIf index = max Then
                    ' check next lower value (must be higher)
                    If ecuValue > engineData.bcRpmArray(max - 1) Then
                        changed = True
                    End If
                Else
                    ' The comparisons are strict, so a value equal to a neighbour is refused.
                    If ecuValue > engineData.bcRpmArray(index - 1) And ecuValue < engineData.bcRpmArray(index + 1) Then
                        changed = True
                    End If
                End If
                If changed Or overRideCheck Then
                    engineData.bcRpmArray(index) = ecuValue

                Else
                    frmMain.myMsgBox("RPM axis must be increasing", myMsgBoxType.Ok, False)
                End If
            Case FRAME_INDEX_BOOST
                If index = 0 Then
                    ' check next higher value (must be smaller)
                    If ecuValue > engineData.bcBoostArray(1) Then
                        changed = True
                    End If
                ElseIf index = max Then
                    ' check next lower value (must be higher)
                    If ecuValue < engineData.bcBoostArray(max - 1) Then
                        changed = True
                    End If
                Else
                    If ecuValue < engineData.bcBoostArray(index - 1) And ecuValue > engineData.bcBoostArray(index + 1) Then
                        changed = True
                    End If
                End If
                If changed Or overRideCheck Then
                    engineData.bcBoostArray(index) = ecuValue
                Else
                    frmMain.myMsgBox("Boost axis must be decreasing", myMsgBoxType.Ok, False)
                End If
            Case FRAME_INDEX_TPS
                If index = 0 Then
                    ' check next higher value (must be smaller)
                    If ecuValue > engineData.bcTpsArray(1) Then
                        changed = True
                    End If
                ElseIf index = max Then
                    ' check next lower value (must be higher)
                    If ecuValue < engineData.bcTpsArray(max - 1) Then
                        changed = True
                    End If
                Else
                    If ecuValue < engineData.bcTpsArray(index - 1) And ecuValue > engineData.bcTpsArray(index + 1) Then
                        changed = True
                    End If
                End If
                If changed Or overRideCheck Then
                    engineData.bcTpsArray(index) = ecuValue
                Else
                    frmMain.myMsgBox("TPS axis must be decreasing", myMsgBoxType.Ok, False)
                End If
        End Select

    End Sub
    ''' <summary>
    ''' Paints the four open-loop cells at the lookup indices: red for the current operating point,
    ''' or the normal table colour to clear the previous one. boostLookup calls it with True before
    ''' moving the indices and with False after. It does nothing while offline or with boost control
    ''' disabled.
    ''' </summary>
    Private Sub HighlightGrid(ByVal backGroundFlag As Boolean)
        Dim color As Color
        If ecuOnline Then
            If engineData.bcEnable > 0 Then
                Me.SuspendLayout()
                If backGroundFlag Then
                    color = gridColorA
                Else
                    color = Color.Red
                End If

                ' The indexer takes column then row, so the RPM indices pick the column and the
                ' boost indices the row.
                olGrid(lookupY1, lookupX1).Style.BackColor = color
                olGrid(lookupY1, lookupX2).Style.BackColor = color
                olGrid(lookupY2, lookupX1).Style.BackColor = color
                olGrid(lookupY2, lookupX2).Style.BackColor = color
                ' Mono does not repaint a cell whose colour changed.
                olGrid.Invalidate()

                updateCursorDot()
                Me.ResumeLayout()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Finds the open-loop cells that bracket the live RPM and boost. lookupY1 ends at the last RPM
    ''' axis index whose value is below the live RPM. With an axis of 1000 to 6000 in steps of 1000
    ''' and 3500 rpm, indices 0 to 2 qualify, giving Y1 = 2 and Y2 = 3. Below the first entry both
    ''' stay 0. Boost works the same way on its decreasing axis, keeping the last index whose value
    ''' still exceeds the live boost.
    ''' </summary>
    Private Sub boostLookup()
        Dim i As Integer
        Dim high As Byte

        HighlightGrid(True)

        ' The RPM scan uses the boost axis's upper bound, so both axes are scanned over the same
        ' index range.
        high = UBound(engineData.bcBoostArray)

        ' find Y co-ord
        lookupY1 = 0
        lookupY2 = 0
        yValue = realTimeData.rpm.cal
        For i = 0 To high
            If yValue > engineData.bcRpmArray(i) Then
                lookupY1 = CByte(i)
                lookupY2 = lookupY1 + 1
            End If
        Next i


        ' find x co-ord
        xValue = PressureToEcuUnits(realTimeData.boostUnits)

        high = UBound(engineData.bcBoostArray)
        lookupX1 = 0
        lookupX2 = 0
        For i = 0 To high
            If xValue < engineData.bcBoostArray(i) Then
                lookupX1 = CByte(i)
                lookupX2 = lookupX1 + 1
            End If
        Next i

        ' When the live value lies beyond the end of an axis, clamping leaves both indices on the
        ' last cell.
        If lookupY2 > high Then
            lookupY2 = high
        End If

        If lookupX2 > high Then
            lookupX2 = high
        End If

        HighlightGrid(False)

    End Sub
    ''' <summary>
    ''' Estimates a pixel position on olGrid for the operating point from the display rectangle of a
    ''' cell next to the lower lookup indices, then offsets it within that cell. A rectangle at the
    ''' grid's left or top edge sets the matching coordinate to -10, which marks the dot as hidden.
    ''' </summary>
    Private Sub updateCursorDot()

        Dim x1, y1 As Integer
        Dim width, height As Single
        Dim x, y, tempx, tempy As Single
        Dim xLow, xHigh, yLow, yHigh As Single
        Dim rect As Rectangle

        ' adjust for row header widths
        ' if up to last column then the shift is the width of the first cell
        ' if right on last cell width is one less
        x1 = lookupY1 + 1
        y1 = lookupX1 + 1
        width = olGrid.Columns(2).Width
        height = olGrid.Rows(2).Height

        x = olGrid.RowHeadersWidth + width * x1

        y = olGrid.ColumnHeadersHeight + height * y1

        ' The four branches choose a cell that exists: the one past both lookup indices, or one
        ' column or row back when the next index would pass the grid's end. The half-cell offsets
        ' change to match the chosen cell.
        If x1 < olGrid.RowCount And y1 < olGrid.ColumnCount Then
            rect = olGrid.GetCellDisplayRectangle(x1, y1, True)
            x = rect.Left + rect.Width - width * 3 / 2
            y = rect.Top + rect.Height - height / 2
        ElseIf x1 >= olGrid.ColumnCount And y1 < olGrid.RowCount Then
            rect = olGrid.GetCellDisplayRectangle(x1 - 1, y1, True)
            x = rect.Left + rect.Width - width * 1 / 2
            y = rect.Top + rect.Height - height / 2
        ElseIf x1 < olGrid.ColumnCount And y1 >= olGrid.RowCount Then
            rect = olGrid.GetCellDisplayRectangle(x1, y1 - 1, True)
            x = rect.Left + rect.Width - width * 3 / 2
            y = rect.Top + rect.Height + height / 2
        Else
            rect = olGrid.GetCellDisplayRectangle(x1 - 1, y1 - 1, True)
            x = rect.Left + rect.Width - width * 1 / 2
            y = rect.Top + rect.Height + height / 2
        End If

        ' add distance from last boost rate cell and edge of cell using min and max values
        tempx = yValue
        If (yHigh = yLow) Then
            tempy = 0.0
        Else
            tempy = (tempx - yLow) / (yHigh - yLow) * width
            If (rect.X = 0) Then  ' adjust if looked up in top row
                tempy = -x + 5
            End If
        End If
        x = x + tempy

        tempx = xValue
        If xLow = xHigh Then
            tempy = -height
        Else
            tempy = -(tempx - xLow) / (xHigh - xLow) * height
        End If

        y = y + tempy

        If rect.X < 2 Then  ' turn off if looked up in left hand edge column
            cursorDotX = -10
        Else
            cursorDotX = x
        End If
        If rect.Y < 2 Then  ' turn off if looked up in left hand edge column
            cursorDotY = -10
        Else
            cursorDotY = y
        End If

    End Sub
    Private Sub olGrid_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles olGrid.Paint
        If ecuOnline Then

        End If
    End Sub

    ''' <summary>
    ''' Fills a whole axis with evenly spaced values between the two auto-fill boxes, stored with
    ''' the ordering check overridden, then redisplays and sends them. Max is read from afText(1)
    ''' and Min from afText(0), so the fill runs only when afText(0) holds the larger number. With
    ''' the defaults 100 and 0, Boost gets 100, 80, 60, 40, 20, 0; RPM gets 0, 20, 40, 60, 80, 100;
    ''' and TPS gets 100, 50, 0.
    ''' </summary>
    Private Sub afbuttonClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim temp, tempStep, Max, Min As Single
        Dim tag As Integer
        Dim i As Integer

        tag = CType(CType(sender, Button).Tag, Integer)

        Max = afText(1).SingleValue
        Min = afText(0).SingleValue

        If Max < Min Then
            i = 5
            Select Case tag
                ' The cases are the frame indices stored in the button tags: 1 is boost, 2 RPM and
                ' 3 TPS. The loops write six boost and RPM entries and three TPS entries.
                Case 1
                    temp = Max
                    tempStep = (Max - Min) / i

                    For i = 0 To 5
                        temp = Min + tempStep * i
                        adjustPwmXYArray(temp, i, tag, True)
                    Next
                Case 2
                    temp = Min
                    tempStep = (Min - Max) / i
                    For i = 0 To 5
                        temp = Max + tempStep * i
                        adjustPwmXYArray(temp, i, tag, True)
                    Next
                Case 3
                    temp = Max
                    tempStep = (Max - Min) / 2
                    For i = 0 To 2
                        temp = Min + tempStep * i
                        adjustPwmXYArray(temp, i, tag, True)
                    Next
                Case Else
                    MsgBox("Not Done " & tag)
            End Select

            UpdateText()
            frmEthernet.writeBoost()
        Else
            ' Equal values also end here, because the fill requires Max strictly below Min.
            frmMain.myMsgBox("min must be less than max", myMsgBoxType.Ok, False)
        End If

    End Sub

    ''' <summary>
    ''' The three menu entries map to the three smoothing commands.
    ''' </summary>
    Private Sub menuSmooth_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles menuSmooth.Click
        Smooth()
    End Sub

    Private Sub menuSmoothR_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles menuSmoothR.Click
        SmoothR()
    End Sub

    Private Sub menuSmoothC_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles menuSmoothC.Click
        SmoothC()
    End Sub
    ''' <summary>
    ''' Refreshes the live part of the form: moves the open-loop highlight, fills the data grid,
    ''' then shows the PWM frequency of the selected channel. Channels 1, 2, 5 and 6 take their
    ''' frequency from pwmFrequencyIndexA and the other channels from pwmFrequencyIndexB. Channel 0
    ''' shows Not Defined, and a disabled controller shows --.
    ''' </summary>
    Public Sub updateValues()

        Dim tempString As String
        Dim channel As Byte

        boostLookup()
        displayState()

        channel = engineData.bcChannel
        If engineData.bcEnable > 0 Then
            If channel > 0 Then
                If channel = 1 Or channel = 2 Or channel = 5 Or channel = 6 Then
                    tempString = pwmFrequencyArray(engineData.pwmFrequencyIndexA) & " Hz"
                Else
                    tempString = pwmFrequencyArray(engineData.pwmFrequencyIndexB) & " Hz"
                End If
            Else
                tempString = "Not Defined"
            End If
        Else
            tempString = "--"
        End If

        dataGrid(1, DATA_ROW_FREQ).Value = tempString

    End Sub
    ''' <summary>
    ''' Fills column 1 of the data grid. Offline, every value becomes -- and State shows Offline.
    ''' With boost control disabled, State shows Disabled and the other values --. Online and
    ''' enabled, bcState codes 0 to 7 are named, any other code is shown as Unknown with its hex
    ''' value, and the live numbers follow.
    ''' </summary>
    Public Sub displayState()

        Dim row As Integer
        Dim tempSingle As Single
        If Not ecuOnline Then
            For row = 0 To dataGrid.RowCount - 1
                ' A caption that is empty or unset gets an empty value instead of --.
                If dataGrid(0, row).Value = "" Then
                    dataGrid(1, row).Value = ""
                Else
                    dataGrid(1, row).Value = "--"
                End If
            Next row
            dataGrid(1, DATA_ROW_STATE).Value = "Offline"
        ElseIf engineData.bcEnable = 0 Then
            dataGrid(1, DATA_ROW_STATE).Value = "Disabled"
            For row = 1 To dataGrid.RowCount - 1
                If dataGrid(0, row).Value = "" Then
                    dataGrid(1, row).Value = ""
                Else
                    dataGrid(1, row).Value = "--"
                End If
            Next row
        Else

            Select Case realTimeData.bcState
                Case 0
                    dataGrid(1, DATA_ROW_STATE).Value = "Not Enabled"
                Case 1
                    dataGrid(1, DATA_ROW_STATE).Value = "No RPM"
                Case 2
                    dataGrid(1, DATA_ROW_STATE).Value = "Not Active"
                Case 3
                    dataGrid(1, DATA_ROW_STATE).Value = "Quick Spool"
                Case 4
                    dataGrid(1, DATA_ROW_STATE).Value = "Control"
                Case 5
                    dataGrid(1, DATA_ROW_STATE).Value = "In Range"
                Case 6
                    dataGrid(1, DATA_ROW_STATE).Value = "Over Boost"
                Case 7
                    dataGrid(1, DATA_ROW_STATE).Value = "Open Loop"
                Case Else
                    dataGrid(1, DATA_ROW_STATE).Value = "Unknown " & hex1(realTimeData.bcState)
            End Select

            dataGrid(1, DATA_ROW_BOOST).Value = realTimeData.boostUnits.ToString("F1")
            dataGrid(1, DATA_ROW_BOOST_RATE).Value = realTimeData.boostRateOfChangeUnits.ToString("F1")
            dataGrid(1, DATA_ROW_PWM).Value = realTimeData.bcPwm.ToString("F1")
            dataGrid(1, DATA_ROW_BOOST_ERROR).Value = realTimeData.bcClosedLoopError.ToString("F1")
            dataGrid(1, DATA_ROW_BOOST_TARGET).Value = realTimeData.bcClosedLoopSetPoint.ToString(realTimeData.map.format)
            dataGrid(1, DATA_ROW_PWM_OPEN_LOOP).Value = realTimeData.bcOpenLoopSetPoint.ToString("F1")
            dataGrid(1, DATA_ROW_RPM).Value = realTimeData.rpm.cal.ToString("F0")
            dataGrid(1, DATA_ROW_TPS).Value = realTimeData.tps.cal.ToString("F1")

            tempSingle = realTimeData.bcClosedLoopXp / 100
            dataGrid(1, DATA_ROW_P_TERM).Value = tempSingle.ToString("F1")

            tempSingle = realTimeData.bcClosedLoopXi / 100
            dataGrid(1, DATA_ROW_I_TERM).Value = tempSingle.ToString("F1")

            tempSingle = realTimeData.bcClosedLoopXd / 20
            dataGrid(1, DATA_ROW_D_TERM).Value = tempSingle.ToString("F1")

            tempSingle = ecuUnitsToSpeed(realTimeData.slSpeed)
            dataGrid(1, DATA_ROW_SPEED).Value = tempSingle.ToString("F1")

            dataGrid(1, DATA_ROW_COMP).Value = realTimeData.bcCompPercent.ToString("F1")
        End If

        ' Row 8 is DATA_ROW_PWM_OPEN_LOOP; its caption follows the closed-loop flag, like the
        ' open-loop frame title.
        If engineData.bcClosedLoopEnable > 0 Then
            dataGrid(0, 8).Value = "FeedForward PWM"
        Else
            dataGrid(0, 8).Value = "OpenLoop PWM"
        End If

    End Sub
    ''' <summary>
    ''' Writes the fixed captions in column 0. The speed caption is left to updateUnits because it
    ''' carries a unit.
    ''' </summary>
    Private Sub setupLables()

        ' Data Grid Col 0
        dataGrid(0, DATA_ROW_STATE).Value = "State"
        dataGrid(0, DATA_ROW_RPM).Value = "RPM"
        dataGrid(0, DATA_ROW_BOOST).Value = "Boost"
        dataGrid(0, DATA_ROW_BOOST_RATE).Value = "Boost Rate"
        dataGrid(0, DATA_ROW_BOOST_TARGET).Value = "Boost Target"
        dataGrid(0, DATA_ROW_BOOST_ERROR).Value = "Error"
        dataGrid(0, DATA_ROW_TPS).Value = "TPS"
        dataGrid(0, DATA_ROW_PWM).Value = "PWM Duty Cycle (%)"
        dataGrid(0, DATA_ROW_PWM_OPEN_LOOP).Value = "OpenLoop PWM"
        dataGrid(0, DATA_ROW_P_TERM).Value = "P Term"
        dataGrid(0, DATA_ROW_I_TERM).Value = "I Term"
        dataGrid(0, DATA_ROW_D_TERM).Value = "D Term"
        dataGrid(0, DATA_ROW_COMP).Value = "Compensation (%)"
        dataGrid(0, DATA_ROW_FREQ).Value = "PWM Frequency"

    End Sub

    ''' <summary>
    ''' Moves boost control to another output when the chosen one is free; the combo index minus one
    ''' is the digitalOutputType slot. For a busy output, a message is shown and UpdateText puts the
    ''' combo back to the stored channel. On success the channel is stored, fixOutputChannel(1)
    ''' updates the output markings, and both the boost settings and the digital output arrays are
    ''' sent.
    ''' </summary>
    Private Sub mychannelCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim channel As Byte = CByte(myChannelCombo.SelectedIndex)
        Dim outputChannel As Byte
        Dim changed As Boolean

        If Not setupFlag Then
            ' Reselecting the stored channel, as UpdateText does, passes straight through with
            ' changed left False.
            If channel <> engineData.bcChannel Then
                If channel = BOOST_CHANNEL_NONE Then
                    changed = True
                Else
                    outputChannel = channel - 1
                    If engineData.digitalOutputType(outputChannel) = DIGITAL_OUTPUT_TYPE_OFF Then
                        changed = True
                    Else
                        frmMain.myMsgBox("This Output is Currently being used!", myMsgBoxType.Critical, False)
                        UpdateText()
                    End If
                End If
            End If
            If changed Then
                engineData.bcChannel = channel
                fixOutputChannel(1)
                frmEthernet.writeBoost()
                frmEthernet.WriteDigitalArrays()
                updateAllFormsWithDigitalOutputs()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Stores and sends the filter type only when it differs, so the SelectedIndex assignment in
    ''' UpdateText has no effect here.
    ''' </summary>
    Private Sub myFilterCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim flag As Byte
        If Not setupFlag Then
            flag = CByte(myFilterCombo.SelectedIndex)
            If engineData.bcFilterType <> flag Then
                engineData.bcFilterType = flag
                frmEthernet.writeBoost()
                UpdateText()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Converts the box's value to ECU units for the field its Tag names, and stores and sends it
    ''' only if the integer result differs. UpdateText always runs afterwards, so the box shows the
    ''' stored value: a gain of 2.57 in psi mode becomes 26 and shows as 2.6.
    ''' </summary>
    Private Sub myText_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
        Dim tag As Integer = CType(CType(sender, MyTextBox).Tag, Integer)
        Dim value As Single
        Dim ivalue As Int16
        Dim changed As Boolean = False

        If Not setupFlag Then
            value = myText(tag).myValue
            Select Case tag
                Case INDEX_MAX_DUTY
                    ivalue = PwmToEcuUnits(value)
                    If ivalue <> engineData.bcMaxDuty Then
                        engineData.bcMaxDuty = ivalue
                        changed = True
                    End If
                Case INDEX_ENABLE_P
                    ivalue = PressureToEcuUnits(value)
                    If ivalue <> engineData.bcActivatePressure Then
                        engineData.bcActivatePressure = ivalue
                        changed = True
                    End If
                Case INDEX_OVER_BOOST
                    ivalue = PressureToEcuUnits(value)
                    If ivalue <> engineData.bcOverBoostOffset Then
                        engineData.bcOverBoostOffset = ivalue
                        changed = True
                    End If
                Case INDEX_DEADBAND
                    ivalue = PressureToEcuUnits(value)
                    If ivalue <> engineData.bcControlDeadband Then
                        engineData.bcControlDeadband = ivalue
                        changed = True
                    End If
                Case INDEX_P
                    ivalue = bcControlGainToEcuUnits(value)
                    If ivalue <> engineData.bcControlGainP Then
                        engineData.bcControlGainP = ivalue
                        changed = True
                    End If
                Case INDEX_I
                    ivalue = bcControlGainToEcuUnits(value)
                    If ivalue <> engineData.bcControlGainI Then
                        engineData.bcControlGainI = ivalue
                        changed = True
                    End If
                Case INDEX_D
                    ivalue = bcControlGainToEcuUnits(value)
                    If ivalue <> engineData.bcControlGainD Then
                        engineData.bcControlGainD = ivalue
                        changed = True
                    End If
                Case INDEX_QUICK_SPOOL_OFFSET
                    ivalue = PressureToEcuUnits(value)
                    If ivalue <> engineData.bcQuickSpoolOffset Then
                        engineData.bcQuickSpoolOffset = ivalue
                        changed = True
                    End If
                Case Else
                    MsgBox("not Defined")
            End Select
            If changed Then
                frmEthernet.writeBoost()
            End If
            UpdateText()
        End If
    End Sub
    ''' <summary>
    ''' Owner-draws each tab caption centred in its bounds, in bold for the selected tab. The
    ''' temporary font and StringFormat are disposed on every call, because DrawItem runs at every
    ''' repaint. While setupFlag is set, nothing is drawn.
    ''' </summary>
    Private Sub pwmTab_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles pwmTabControl.DrawItem
        Dim tabCtrl As TabControl

        Dim tabFont As Font
        Dim stringF As StringFormat = New StringFormat()
        Dim tabname As String
        Dim tabBounds As Rectangle
        If Not setupFlag Then
            tabCtrl = CType(sender, TabControl)
            stringF.Alignment = StringAlignment.Center
            stringF.LineAlignment = StringAlignment.Center
            tabname = tabCtrl.TabPages(e.Index).Text
            tabBounds = New Rectangle(e.Bounds.Left, e.Bounds.Top, e.Bounds.Width, e.Bounds.Height)
            If (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
                tabFont = New Font(tabCtrl.Font, FontStyle.Bold)
                e.Graphics.DrawString(tabname, tabFont, Brushes.Black, CType(tabBounds, RectangleF), stringF)
            Else
                tabFont = New Font(tabCtrl.Font, FontStyle.Regular)
                e.Graphics.DrawString(tabname, tabFont, Brushes.Black, CType(tabBounds, RectangleF), stringF)
            End If
            tabFont.Dispose()
        End If
        stringF.Dispose()
    End Sub


    ''' <summary>
    ''' Packs a pressure into one byte at 0.2 psi per count. With systemPressureType 1 the value is
    ''' first converted to psi; it is then clamped to 0 to 50 and multiplied by 5, so the byte
    ''' ranges from 0 to 250. For example, 12.34 psi gives 61.7, which is stored as 62, and 60 psi
    ''' is clamped to 250.
    ''' </summary>
    Public Function PressureToEcuUnitsByte(ByVal pressure As Single) As Byte
        Dim temp As Single
        If engineData.systemPressureType = 1 Then
            temp = kpa2psi(pressure)
        Else
            temp = pressure
        End If

        If temp > 50 Then
            temp = 50
        End If
        If temp < 0 Then
            temp = 0
        End If
        PressureToEcuUnitsByte = CByte(temp * 5)
    End Function
    ''' <summary>
    ''' Inverse of PressureToEcuUnitsByte: converts to kPa when systemPressureType is 1, then
    ''' divides by 5. In psi mode a stored 62 shows as 12.4.
    ''' </summary>
    Public Function EcuUnitsToPressureByte(ByVal pressure As Byte) As Single
        Dim temp As Single
        If engineData.systemPressureType = 1 Then
            temp = psi2kpa(pressure)
        Else
            temp = pressure
        End If
        EcuUnitsToPressureByte = temp / 5
    End Function
    ''' <summary>
    ''' Keeps digitalOutputType consistent with the boost settings. When boost control is enabled
    ''' and a channel is chosen, the matching output is claimed if it is off. If another use holds
    ''' it, a message is shown, and myFlag 0 (the enable box) resets bcChannel to none and sends it.
    ''' Any other output still marked boost PWM is then released. When boost control is disabled,
    ''' every boost PWM output is released. The arrays are sent only if an entry changed.
    ''' </summary>
    Private Sub fixOutputChannel(ByVal myFlag As Byte)
        Dim channel As Byte
        Dim i As Integer
        Dim changed As Boolean = False

        If Not setupFlag Then
            If engineData.bcEnable > 0 Then
                channel = engineData.bcChannel
                ' Slot channel - 1 is the output that the chosen channel drives.
                If channel <> BOOST_CHANNEL_NONE Then
                    If engineData.digitalOutputType(channel - 1) <> DIGITAL_OUTPUT_TYPE_BOOST_PWM Then
                        If engineData.digitalOutputType(channel - 1) = DIGITAL_OUTPUT_TYPE_OFF Then
                            engineData.digitalOutputType(channel - 1) = DIGITAL_OUTPUT_TYPE_BOOST_PWM
                            changed = True
                        Else
                            frmMain.myMsgBox("This Output is currently being used!", myMsgBoxType.Critical, False)
                            If myFlag = 0 Then
                                engineData.bcChannel = BOOST_CHANNEL_NONE
                                frmEthernet.writeBoost()
                            End If
                            UpdateText()
                        End If
                    End If
                End If
                For i = 0 To UBound(engineData.digitalOutputType)
                    If i <> channel - 1 Then
                        If engineData.digitalOutputType(i) = DIGITAL_OUTPUT_TYPE_BOOST_PWM Then
                            engineData.digitalOutputType(i) = DIGITAL_OUTPUT_TYPE_OFF
                            changed = True
                        End If
                    End If
                Next
            Else
                For i = 0 To UBound(engineData.digitalOutputType)
                    If engineData.digitalOutputType(i) = DIGITAL_OUTPUT_TYPE_BOOST_PWM Then
                        engineData.digitalOutputType(i) = DIGITAL_OUTPUT_TYPE_OFF
                        changed = True
                    End If
                Next
            End If
            If changed Then
                frmEthernet.WriteDigitalArrays()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores a speed-compensation setting from its box when the converted value differs. The two
    ''' compensation boxes go through PercentToEcuUnits, and the two speeds through speedToEcuUnits
    ''' with conversion to Int16. UpdateText then reformats every box from engineData.
    ''' </summary>
    Private Sub speedTextLostFocus(ByVal sender As Object, ByVal e As EventArgs)
        Dim tag As Integer
        Dim value As Single
        Dim ivalue As Int16
        Dim changed As Boolean = False
        If Not setupFlag Then
            tag = CType(CType(sender, MyTextBox).Tag, Integer)
            value = speedText(tag).SingleValue
            Select Case tag
                Case SPEED_INDEX_MAX_C
                    ivalue = PercentToEcuUnits(value)
                    If ivalue <> engineData.bcMaxComp Then
                        engineData.bcMaxComp = ivalue
                        changed = True
                    End If
                Case SPEED_INDEX_MIN_C
                    ivalue = PercentToEcuUnits(value)
                    If ivalue <> engineData.bcMinComp Then
                        engineData.bcMinComp = ivalue
                        changed = True
                    End If

                Case SPEED_INDEX_MAX_S
                    ivalue = CType(speedToEcuUnits(value), Int16)
                    If ivalue <> engineData.bcMaxSpeed Then
                        engineData.bcMaxSpeed = ivalue
                        changed = True
                    End If
                Case SPEED_INDEX_MIN_S
                    ivalue = CType(speedToEcuUnits(value), Int16)
                    If ivalue <> engineData.bcMinSpeed Then
                        engineData.bcMinSpeed = ivalue
                        changed = True
                    End If

            End Select
        End If
        If changed Then
            frmEthernet.writeBoost()
        End If
        UpdateText()
    End Sub
    ''' <summary>
    ''' Stores the speed-compensation enable as 1 or 0 and sends it only on a real change.
    ''' </summary>
    Private Sub speedEnableCheckChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not setupFlag Then
            Dim tempByte As Byte
            If speedEnable.Checked Then
                tempByte = 1
            Else
                tempByte = 0
            End If

            If engineData.bcSpeedEnable <> tempByte Then
                engineData.bcSpeedEnable = tempByte
                frmEthernet.writeBoost()
            End If
        End If
    End Sub
End Class
