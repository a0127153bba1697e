''' <summary>
''' Shows live vehicle dynamics readings (three accelerometer axes, three gyro axes and a block of
''' GPS fields) in a fixed three-column grid. Column 0 holds the labels, column 1 the calibrated or
''' GPS value, and column 2 a second set of accel and gyro values. The constructor builds the grid
''' once through setupForm while setupFlag is True, so updateForm and the Resize handler do nothing
''' during construction. After that, updateForm is the refresh entry point and reads
''' frmGlobal.realTimeData. Window placement, the open flag and focus are shared with frmGlobal
''' through saveWindow(windowNumber) and windowWithFocus: setupWindow restores them, and
''' SaveFormPosition and FormClosing record them.
''' </summary>
Public Class frmVdmData
    ''' <summary>
    ''' True only from the start of the constructor until setupForm has finished; while it is set,
    ''' updateForm and the Resize handler return without doing anything.
    ''' </summary>
    Private setupFlag As Boolean
    ''' <summary>
    ''' Index into frmGlobal.saveWindow and the value written to windowWithFocus; the constructor
    ''' fixes it at 100.
    ''' </summary>
    Private windowNumber As Int32

    ''' <summary>
    ''' Grid row indices, with row 0 holding the titles. Rows 4 and 8 get no label and act as blank
    ''' separators, and rows 18 and 19 stay empty.
    ''' </summary>
    Private Const DATA_ROW_ACCEL_X As Integer = 1
    Private Const DATA_ROW_ACCEL_Y As Integer = 2
    Private Const DATA_ROW_ACCEL_Z As Integer = 3

    Private Const DATA_ROW_GYRO_X As Integer = 5
    Private Const DATA_ROW_GYRO_Y As Integer = 6
    Private Const DATA_ROW_GYRO_Z As Integer = 7

    Private Const DATA_ROW_VALID As Integer = 9
    Private Const DATA_ROW_LONGITUDE As Integer = 10
    Private Const DATA_ROW_LATITUDE As Integer = 11
    Private Const DATA_ROW_HEIGHT As Integer = 12
    Private Const DATA_ROW_HEADING As Integer = 13
    Private Const DATA_ROW_SPEED As Integer = 14
    Private Const DATA_ROW_SATILLITES As Integer = 15
    Private Const DATA_ROW_DATE As Integer = 16
    Private Const DATA_ROW_TIME As Integer = 17


    Private myBackColor As Color
    Private myForeColor As Color

    Public Sub New()
        ' Set before InitializeComponent so that any Resize raised while the designer code and
        ' setupForm size the form skips moveForm, and the updateForm call at the end of setupForm
        ' does nothing.
        setupFlag = True

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Text = "Vehicle Dynamics Module Data"

        ' Create a unique window Number
        Me.windowNumber = 100
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        setupForm()
        setupFlag = False
    End Sub

    ''' <summary>
    ''' Builds a 20 by 3 grid with no headers or scrollbars, sizes the control to fit its cells
    ''' exactly, styles every cell, and writes the labels and initial "--" placeholders.
    ''' </summary>
    Public Sub setupForm()

        Dim rowTotalHeight As Int32
        Dim columnTotalWidth As Integer

        Dim rowNumber As Integer
        Dim columnNumber As Integer

        System.Diagnostics.Debug.Print("frmVdmData: setupForm")

        With dataGrid
            .RowCount = 20
            .ColumnCount = 3
            .RowHeadersVisible = False
            .ColumnHeadersVisible = False
            .Visible = True
            .ScrollBars = ScrollBars.None
            .Enabled = True

            rowTotalHeight = 0
            For rowNumber = 0 To .RowCount - 1
                .Rows(rowNumber).Height = 24
                ' Each row adds one extra pixel for its gridline, so 20 rows of 24 give a height
                ' of 20 * 25 = 500.
                rowTotalHeight = rowTotalHeight + .Rows(rowNumber).Height + 1
            Next

            ' Column 2 keeps its default width, which the sum below still includes along with one
            ' gridline pixel per column.
            .Columns(0).Width = 250
            .Columns(1).Width = 100

            columnTotalWidth = 0
            For columnNumber = 0 To .ColumnCount - 1
                columnTotalWidth = columnTotalWidth + .Columns(columnNumber).Width + 1
            Next

            '
            ' Clear the Selection Property
            '
            .ClearSelection()

            .Size = New System.Drawing.Point(columnTotalWidth, rowTotalHeight)

            ' Apply a few cosmetic adjustments... 
            For columnNumber = 0 To .ColumnCount - 1
                For rowNumber = 0 To .RowCount - 1
                    .Item(columnNumber, rowNumber).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    ' This number format only affects values stored as numbers; the strings
                    ' written by updateForm pass through unchanged, so only the GPS valid and
                    ' satellite values, which are stored as read, could be affected.
                    .Item(columnNumber, rowNumber).Style.Format = "F0"
                    .Item(columnNumber, rowNumber).Style.BackColor = Color.Blue
                    .Item(columnNumber, rowNumber).Style.ForeColor = Color.White
                    .Item(columnNumber, rowNumber).Style.Font = New System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Regular)

                    ' Since were "disabling" the cells  we need to 
                    ' Override the properties so they don't turn grey 
                    ' when "disabled"
                    .Item(columnNumber, rowNumber).Style.SelectionBackColor = .Item(columnNumber, rowNumber).Style.BackColor
                    .Item(columnNumber, rowNumber).Style.SelectionForeColor = .Item(columnNumber, rowNumber).Style.ForeColor
                Next
            Next

            ' Define the "Titles" for the table
            .Item(0, 0).Value = "Name"
            .Item(1, 0).Value = "Data"

            .Item(0, DATA_ROW_ACCEL_X).Value = "Accel X (g's)"
            .Item(0, DATA_ROW_ACCEL_Y).Value = "Accel Y (g's)"
            .Item(0, DATA_ROW_ACCEL_Z).Value = "Accel Z (g's)"

            .Item(0, DATA_ROW_GYRO_X).Value = "Gyro X (deg/sec)"
            .Item(0, DATA_ROW_GYRO_Y).Value = "Gyro Y (deg/sec)"
            .Item(0, DATA_ROW_GYRO_Z).Value = "Gyro Z (deg/sec)"

            .Item(0, DATA_ROW_VALID).Value = "GPS Valid"
            .Item(0, DATA_ROW_SPEED).Value = "GPS: Ground Speed (MPH)"
            .Item(0, DATA_ROW_LATITUDE).Value = "GPS: Latitude"
            .Item(0, DATA_ROW_LONGITUDE).Value = "GPS: Longitude"
            .Item(0, DATA_ROW_HEIGHT).Value = "GPS: Altitude (ft)"
            .Item(0, DATA_ROW_HEADING).Value = "GPS: Course (deg)"
            .Item(0, DATA_ROW_SATILLITES).Value = "GPS: Satellites"
            .Item(0, DATA_ROW_DATE).Value = "GPS: Date (UTC)"
            .Item(0, DATA_ROW_TIME).Value = "GPS: Time (UTC)"

            For rowNumber = 1 To .RowCount - 1
                ' In VB an empty (Nothing) value compares equal to "", so the unlabeled separator
                ' rows are left blank.
                If .Item(0, rowNumber).Value <> "" Then
                    .Item(1, rowNumber).Value = "--"
                End If
            Next

        End With

        ' Returns immediately here because setupFlag is still True during construction.
        updateForm()

        Call moveForm()

        Call loadData()

    End Sub

    ''' <summary>
    ''' Refreshes the value columns from frmGlobal.realTimeData when frmGlobal.ecuOnline is set, and
    ''' otherwise resets them. Labels in column 0 are never touched.
    ''' </summary>
    Public Sub updateForm()
        Dim rowNumber As Integer
        Dim tempStr As String
        Dim tempStr1, tempStr2 As String

        ' If setup is done
        If setupFlag = False Then
            With dataGrid
                ' Offline resets column 1 to dashes and clears column 2.
                If frmGlobal.ecuOnline = False Then
                    ' No Data is available
                    ' Initialize all but "Names" to blank
                    For rowNumber = 1 To .RowCount - 1
                        If .Item(0, rowNumber).Value <> "" Then
                            .Item(1, rowNumber).Value = "--"
                            .Item(2, rowNumber).Value = ""
                        End If
                    Next
                Else
                    ' Update the form -- show the live data
                    With dataGrid
                        ' Column 1 takes each sensor's .cal field and column 2 the matching field
                        ' with a "1" suffix, both rounded to two decimals, so 0.987 displays as
                        ' "0.99".
                        .Item(1, DATA_ROW_ACCEL_X).Value = Format(frmGlobal.realTimeData.vdmAccelX.cal, "F2")
                        .Item(1, DATA_ROW_ACCEL_Y).Value = Format(frmGlobal.realTimeData.vdmAccelY.cal, "F2")
                        .Item(1, DATA_ROW_ACCEL_Z).Value = Format(frmGlobal.realTimeData.vdmAccelZ.cal, "F2")

                        .Item(1, DATA_ROW_GYRO_X).Value = Format(frmGlobal.realTimeData.vdmYawRateX.cal, "F2")
                        .Item(1, DATA_ROW_GYRO_Y).Value = Format(frmGlobal.realTimeData.vdmYawRateY.cal, "F2")
                        .Item(1, DATA_ROW_GYRO_Z).Value = Format(frmGlobal.realTimeData.vdmYawRateZ.cal, "F2")

                        .Item(2, DATA_ROW_ACCEL_X).Value = Format(frmGlobal.realTimeData.vdmAccelX1, "F2")
                        .Item(2, DATA_ROW_ACCEL_Y).Value = Format(frmGlobal.realTimeData.vdmAccelY1, "F2")
                        .Item(2, DATA_ROW_ACCEL_Z).Value = Format(frmGlobal.realTimeData.vdmAccelZ1, "F2")

                        .Item(2, DATA_ROW_GYRO_X).Value = Format(frmGlobal.realTimeData.vdmYawRateX1, "F2")
                        .Item(2, DATA_ROW_GYRO_Y).Value = Format(frmGlobal.realTimeData.vdmYawRateY1, "F2")
                        .Item(2, DATA_ROW_GYRO_Z).Value = Format(frmGlobal.realTimeData.vdmYawRateZ1, "F2")


                        .Item(1, DATA_ROW_VALID).Value = frmGlobal.realTimeData.vdmGpsValid
                        ' Any value above zero counts as a fix. Otherwise every GPS row except the
                        ' Valid row shows "--", so stale position values are not left on screen.
                        If frmGlobal.realTimeData.vdmGpsValid > 0 Then
                            .Item(1, DATA_ROW_SPEED).Value = Format(frmGlobal.realTimeData.vdmGpsGroundSpeed, "F0")
                            .Item(1, DATA_ROW_LATITUDE).Value = Format(frmGlobal.realTimeData.vdmGpsLatitude, "F6")
                            .Item(1, DATA_ROW_LONGITUDE).Value = Format(frmGlobal.realTimeData.vdmGpsLongitude, "F6")
                            .Item(1, DATA_ROW_HEIGHT).Value = Format(frmGlobal.realTimeData.vdmGpsHeight, "F0")
                            .Item(1, DATA_ROW_HEADING).Value = Format(frmGlobal.realTimeData.vdmGpsHeading, "F2")
                            .Item(1, DATA_ROW_SATILLITES).Value = frmGlobal.realTimeData.vdmGpsSatellites

                            ' Month and hour are written without padding, while day, minute and
                            ' second are padded to two digits with "0#". Month 3 and day 5 give
                            ' "3/05/" followed by the year as stored, and hour 9, minute 7, second
                            ' 4 give "9:07:04".
                            tempStr1 = frmGlobal.realTimeData.vdmGpsMonth
                            tempStr2 = Format(frmGlobal.realTimeData.vdmGpsDay, "0#")
                            tempStr = tempStr1 & "/" & tempStr2 & "/" & frmGlobal.realTimeData.vdmGpsYear
                            .Item(1, DATA_ROW_DATE).Value = tempStr

                            tempStr1 = frmGlobal.realTimeData.vdmGpsHour
                            tempStr2 = Format(frmGlobal.realTimeData.vdmGpsMin, "0#")
                            tempStr = tempStr1 & ":" & tempStr2 & ":" & Format(frmGlobal.realTimeData.vdmGpsSec, "0#")
                            .Item(1, DATA_ROW_TIME).Value = tempStr
                        Else
                            .Item(1, DATA_ROW_SPEED).Value = "--"
                            .Item(1, DATA_ROW_LATITUDE).Value = "--"
                            .Item(1, DATA_ROW_LONGITUDE).Value = "--"
                            .Item(1, DATA_ROW_HEIGHT).Value = "--"
                            .Item(1, DATA_ROW_HEADING).Value = "--"
                            .Item(1, DATA_ROW_SATILLITES).Value = "--"

                            .Item(1, DATA_ROW_DATE).Value = "--"
                            .Item(1, DATA_ROW_TIME).Value = "--"
                        End If

                    End With
                End If
            End With
        End If

    End Sub

    Private Sub loadData()
    End Sub

    Private Sub moveForm()

    End Sub

    ''' <summary>
    ''' Records this form as the focused window; the Deactivate handler resets the value to 0.
    ''' </summary>
    Private Sub frmVdmData_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Deactivate sets it back to 0.
        frmGlobal.windowWithFocus = windowNumber
    End Sub

    Private Sub frmVdmData_Deactivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        ' forget which window has focus
        frmGlobal.windowWithFocus = 0
    End Sub

    Private Sub frmVdmData_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        ' set window state
        If e.CloseReason = CloseReason.UserClosing Then
            frmGlobal.saveWindow(windowNumber).open = False
        End If

        ' The window state is saved on every kind of close, before any cancel below.
        frmGlobal.saveWindow(windowNumber).windowState = Me.WindowState

        ' When the override is set, the close is cancelled and the form is only hidden, so the
        ' same instance can be shown again through setupWindow.
        If frmGlobal.overrideDisposeFlag = True Then
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Marks the window open, restores the saved position, applies the saved window state and shows
    ''' the form.
    ''' </summary>
    Public Sub setupWindow()

        ' Mark the window open
        frmGlobal.saveWindow(windowNumber).open = True

        '
        ' NOTE: for now were ignoring the Max and Min States...
        '

        '
        ' Only set the locations for the "Normal" state
        ' The "System" will figure out the others from the
        ' normal ones...
        '
        If Me.WindowState = FormWindowState.Normal Then
            ' Only top and left come from saveWindow; width and height are always reset to 375 by
            ' 545, not taken from the saved values.
            Me.Top = frmGlobal.saveWindow(windowNumber).top
            Me.Left = frmGlobal.saveWindow(windowNumber).left
            Me.Width = 375
            Me.Height = 545
        End If

        ' Get back the "current" WindowState
        Me.WindowState = frmGlobal.saveWindow(windowNumber).windowState

        Me.Visible = True

        Call loadData()

        System.Diagnostics.Debug.Print("frmVdmData: SetupWindow")

    End Sub

    Public Sub SaveFormPosition()

        ' Bounds are saved only in the Normal state, so maximized or minimized sizes never
        ' overwrite the saved normal placement.
        If Me.WindowState = FormWindowState.Normal Then
            frmGlobal.saveWindow(windowNumber).top = Me.Top
            frmGlobal.saveWindow(windowNumber).left = Me.Left
            frmGlobal.saveWindow(windowNumber).width = Me.Width
            frmGlobal.saveWindow(windowNumber).height = Me.Height
        End If
    End Sub

    Private Sub frmVdmData_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Skipped while setupFlag is set, so moveForm does not run during construction.
        If setupFlag = False Then
            Call moveForm()
        End If
    End Sub

    ''' <summary>
    ''' ResizeEnd is raised after the user finishes moving or resizing the form, which is when the
    ''' new bounds are saved.
    ''' </summary>
    Private Sub frmVdmData_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        System.Diagnostics.Debug.Print(Me.Width & " " & Me.Height)
        Call SaveFormPosition()
        Me.Refresh()
    End Sub

End Class


Public Structure rtpDataType
  Dim min As Single
  Dim max As Single
  Dim name As String
  Dim type As Byte
  Dim formatStr As String
  Dim unitStr As String
End Structure
