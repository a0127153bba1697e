' Provides a fixed-size setup window for a gear position sensor. It has a channel selector and,
' for neutral, gears one to eight and reverse, an enable check box and two voltage thresholds.
' loadData copies frmGlobal.engineData into the controls under setupFlag. The event handlers copy
' user edits back, call frmEthernet.writeGear only when a stored byte actually changed, then
' reload. Voltages are held as bytes scaled so 0 to 255 spans 0 to 5 V, and enables as two bit
' masks; SetupFrame must create every control before moveForm or loadData touch them.
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class frmGear
    Dim windowNumber As Integer
    ''' <summary>
    ''' True while controls are being built or filled from engineData; every handler and moveForm
    ''' checks it so programmatic changes are not written back or laid out too early.
    ''' </summary>
    Dim setupFlag As Boolean = True

    Dim channelCombo As MyComboBox
    ''' <summary>
    ''' Six labels: 0 to 3 are captions and column headers (1 is a blank spacer), while 4 and 5 show
    ''' the live voltage and gear from updateForm.
    ''' </summary>
    Dim myLabel(5) As Label
    ''' <summary>
    ''' Indexed by the GEAR_INDEX constants; the same index selects the matching
    ''' engineData.gearMinVolt and gearMaxVolt entries.
    ''' </summary>
    Dim minVolt(9) As MyTextBox
    Dim maxVolt(9) As MyTextBox
    Dim gearCheck(9) As CheckBox
    Dim infoLable As Label

    ''' <summary>
    ''' Neutral is first, the numbered gears follow, and reverse is last. Neutral and reverse are
    ''' bits 0 and 1 of gearEnable(0), while gears one to eight are bits 0 to 7 of gearEnable(1).
    ''' </summary>
    Const GEAR_INDEX_N As Integer = 0
    Const GEAR_INDEX_1 As Integer = 1
    Const GEAR_INDEX_2 As Integer = 2
    Const GEAR_INDEX_3 As Integer = 3
    Const GEAR_INDEX_4 As Integer = 4
    Const GEAR_INDEX_5 As Integer = 5
    Const GEAR_INDEX_6 As Integer = 6
    Const GEAR_INDEX_7 As Integer = 7
    Const GEAR_INDEX_8 As Integer = 8
    Const GEAR_INDEX_R As Integer = 9


    Public Sub New()
        InitializeComponent()
        ' Indexes saveWindow; frmActivated writes it to windowWithFocus.
        windowNumber = 97
        Text = "Setup Gear"

        SetupFrame()

        ' Cleared only after SetupFrame, so Resize events raised before the controls exist return
        ' early from moveForm.
        setupFlag = False
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
    End Sub

    Private Sub frmActivated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        frmGlobal.windowWithFocus = windowNumber
    End Sub

    Private Sub frmDeactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        frmGlobal.windowWithFocus = 0
    End Sub

    Private Sub frmFormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            ' Only a user close marks the window as not open, but the window state is saved for
            ' every close reason.
            frmGlobal.saveWindow(windowNumber).open = False
        End If
        frmGlobal.saveWindow(windowNumber).windowState = WindowState
        ' With overrideDisposeFlag set the close is cancelled and the form only hidden, so the
        ' same instance can be shown again by SetupWindow.
        If frmGlobal.overrideDisposeFlag Then
            e.Cancel = True
            Visible = False
        End If
    End Sub

    Public Sub SetupWindow()
        frmGlobal.saveWindow(windowNumber).open = True

        ' Saved position is applied only in Normal state, and the client size is always forced to
        ' 425 by 400 rather than the saved width and height.
        If WindowState = FormWindowState.Normal Then
            Top = frmGlobal.saveWindow(windowNumber).top
            Left = frmGlobal.saveWindow(windowNumber).left
            ClientSize = New System.Drawing.Size(425, 400)
        End If
        WindowState = frmGlobal.saveWindow(windowNumber).windowState
        Visible = True

        moveForm()
        loadData()
    End Sub

    Public Sub SaveFormPosition()
        ' Bounds are recorded only in Normal state so a minimized or maximized size never
        ' overwrites the restore position.
        If WindowState = FormWindowState.Normal Then
            frmGlobal.saveWindow(windowNumber).top = Top
            frmGlobal.saveWindow(windowNumber).left = Left
            frmGlobal.saveWindow(windowNumber).width = Width
            frmGlobal.saveWindow(windowNumber).height = Height
        End If
    End Sub

    Private Sub frmGear_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        moveForm()
    End Sub

    Private Sub frm_ResizeEnd(ByVal sender As Object, ByVal e As EventArgs) Handles Me.ResizeEnd
        Debug.Print(ClientSize.ToString)
        SaveFormPosition()
        Refresh()
    End Sub

    ''' <summary>
    ''' Each check box and text box carries its gear index in Tag, so one shared handler per kind
    ''' can find its row.
    ''' </summary>
    Private Sub SetupFrame()
        Dim i As Integer
        For i = 0 To UBound(myLabel)
            myLabel(i) = New Label
            Me.Controls.Add(myLabel(i))
            With myLabel(i)
                .AutoSize = True
            End With
        Next

        myLabel(0).Text = "Sensor Channel"
        myLabel(1).Text = ""
        myLabel(2).Text = "Value #1 (v)"
        myLabel(3).Text = "Value #2 (v)"
        myLabel(4).Font = New Font("Arial", CSng(frmGlobal.fontSize10), FontStyle.Regular)
        myLabel(5).Font = New Font("Arial", CSng(frmGlobal.fontSize10), FontStyle.Regular)

        For i = 0 To UBound(gearCheck)
            gearCheck(i) = New CheckBox
            Me.Controls.Add(gearCheck(i))
            With gearCheck(i)
                .AutoSize = True
                .Tag = i
                AddHandler .CheckedChanged, AddressOf gearCheck_CheckedChanged
            End With
        Next
        gearCheck(GEAR_INDEX_N).Text = "Neutral"
        gearCheck(GEAR_INDEX_1).Text = "1st Gear"
        gearCheck(GEAR_INDEX_2).Text = "2nd Gear"
        gearCheck(GEAR_INDEX_3).Text = "3rd Gear"
        gearCheck(GEAR_INDEX_4).Text = "4th Gear"
        gearCheck(GEAR_INDEX_5).Text = "5th Gear"
        gearCheck(GEAR_INDEX_6).Text = "6th Gear"
        gearCheck(GEAR_INDEX_7).Text = "7th Gear"
        gearCheck(GEAR_INDEX_8).Text = "8th Gear"
        gearCheck(GEAR_INDEX_R).Text = "Reverse"


        For i = 0 To UBound(minVolt)
            minVolt(i) = New MyTextBox
            Me.Controls.Add(minVolt(i))
            With minVolt(i)
                .Tag = i
                ' Each box gets a 0 to 5 range and two-decimal format, the span
                ' gearVoltsToEcuUnits maps onto 0 to 255.
                .myMinValue = 0
                .myMaxValue = 5
                .myFormat = "F2"
                .Width = 50
                .TextAlign = HorizontalAlignment.Center
                AddHandler .LostFocus, AddressOf minVoltLostFocus
            End With

            maxVolt(i) = New MyTextBox
            Me.Controls.Add(maxVolt(i))
            With maxVolt(i)
                .Tag = i
                .myMinValue = 0
                .myMaxValue = 5
                .myFormat = "F2"
                .Width = 50
                .TextAlign = HorizontalAlignment.Center
                AddHandler .LostFocus, AddressOf maxVoltLostFocus
            End With

        Next

        channelCombo = New MyComboBox
        Me.Controls.Add(channelCombo)
        With channelCombo
            .Items.Clear()
            .MyFormatFlag = TextFormatFlags.HorizontalCenter
            Dim x As Integer
            ' Item order must match channel numbers, because SelectedIndex is stored directly as
            ' engineData.gearChannel and index 0 is treated as no sensor.
            For x = 0 To UBound(frmGlobal.gearSensorChannelArray)
                .Items.Add(frmGlobal.gearSensorChannelArray(x))
            Next
            AddHandler .SelectedIndexChanged, AddressOf channelComboSelectedIndexChanged
        End With

        ' Explains how the two thresholds combine in each order; moveForm positions this label but
        ' keeps it hidden.
        Dim infoText As String
        infoText = "if  #1 < #2 " & vbCrLf
        infoText &= "#1 < Gear Voltage and Gear Voltage < #2" & vbCrLf
        infoText &= "if #1 > #2 "
        infoText &= "#1 < Gear Voltage or #2 > Gear Voltage"

        infoLable = New Label
        Me.Controls.Add(infoLable)
        With infoLable
            .AutoSize = True
            .Text = infoText
        End With

        loadData()
    End Sub


    ''' <summary>
    ''' A gear's two voltage boxes are enabled only when its enable bit is set and gearChannel is
    ''' above 0.
    ''' </summary>
    Sub setupEnable()
        Dim b As Boolean
        If (frmGlobal.engineData.gearEnable(0) And 1) Then
            If frmGlobal.engineData.gearChannel > 0 Then
                b = True
            Else
                b = False
            End If
        Else
            b = False
        End If
        minVolt(GEAR_INDEX_N).Enabled = b
        maxVolt(GEAR_INDEX_N).Enabled = b


        If (frmGlobal.engineData.gearEnable(0) And 2) Then
            If frmGlobal.engineData.gearChannel > 0 Then
                b = True
            Else
                b = False
            End If
        Else
            b = False
        End If
        minVolt(GEAR_INDEX_R).Enabled = b
        maxVolt(GEAR_INDEX_R).Enabled = b

        Dim j As Integer
        Dim mask As Byte
        ' Bit j of gearEnable(1) belongs to row j+1, e.g. j = 3 gives mask 8 and controls the 4th
        ' Gear boxes at index 4.
        For j = 0 To 7
            mask = 2 ^ j
            If (frmGlobal.engineData.gearEnable(1) And mask) Then
                If frmGlobal.engineData.gearChannel > 0 Then
                    b = True
                Else
                    b = False
                End If
            Else
                b = False
            End If
            minVolt(j + 1).Enabled = b
            maxVolt(j + 1).Enabled = b
        Next
    End Sub


    ''' <summary>
    ''' Raises setupFlag so the Text, SelectedIndex and Checked changes made here fire no writes
    ''' back; the handlers call this after each edit so the boxes show the stored, quantized values.
    ''' </summary>
    Sub loadData()
        setupFlag = True
        Dim i As Integer
        For i = 0 To UBound(frmGlobal.engineData.gearMinVolt)
            ' Shows the stored byte converted back to volts, e.g. a stored 128 displays as 2.51.
            minVolt(i).Text = Format(ecuUnitsToGearVolts(frmGlobal.engineData.gearMinVolt(i)), minVolt(i).myFormat)
            maxVolt(i).Text = Format(ecuUnitsToGearVolts(frmGlobal.engineData.gearMaxVolt(i)), maxVolt(i).myFormat)
        Next
        channelCombo.SelectedIndex = frmGlobal.engineData.gearChannel

        Dim enableFlag As Boolean
        ' With channel 0 every check box is disabled, and setupEnable then disables every voltage
        ' box too.
        If frmGlobal.engineData.gearChannel = 0 Then
            enableFlag = False
        Else
            enableFlag = True
        End If
        For i = 0 To UBound(gearCheck)
            gearCheck(i).Enabled = enableFlag
        Next

        If (frmGlobal.engineData.gearEnable(0) And 1) Then
            gearCheck(GEAR_INDEX_N).Checked = True
        Else
            gearCheck(GEAR_INDEX_N).Checked = False
        End If

        If (frmGlobal.engineData.gearEnable(0) And 2) Then
            gearCheck(GEAR_INDEX_R).Checked = True
        Else
            gearCheck(GEAR_INDEX_R).Checked = False
        End If

        Dim j As Integer
        Dim mask As Byte
        For j = 0 To 7
            mask = 2 ^ j
            If (frmGlobal.engineData.gearEnable(1) And mask) Then
                gearCheck(j + 1).Checked = True
            Else
                gearCheck(j + 1).Checked = False
            End If
        Next

        setupEnable()

        setupFlag = False
    End Sub

    ''' <summary>
    ''' Converts the raw realTimeData.gearBits byte with the same 0 to 5 V scale and shows
    ''' frmGlobal's gear text; both labels are blanked when no channel is set.
    ''' </summary>
    Sub updateForm()
        If frmGlobal.engineData.gearChannel > 0 Then
            myLabel(4).Text = "Volt: " & ecuUnitsToGearVolts(frmGlobal.realTimeData.gearBits).ToString("F2")
            myLabel(5).Text = "Gear: " & frmGlobal.computeGearString()
        Else
            myLabel(4).Text = ""
            myLabel(5).Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Positions each control relative to the one above or beside it. Each row's min and max boxes
    ''' line up under the two headers and are raised by LabelToTextBoxOffset to sit level with the
    ''' check box text.
    ''' </summary>
    Private Sub moveForm()
        If setupFlag Then Return
        myLabel(0).Location = New System.Drawing.Point(10, 10)
        channelCombo.Location = New System.Drawing.Point(myLabel(0).Right + 10, myLabel(0).Top - frmGlobal.LabelToTextBoxOffset)

        myLabel(1).Location = New System.Drawing.Point(10, 40)
        myLabel(2).Location = New System.Drawing.Point(100, myLabel(1).Bottom + 10)
        myLabel(3).Location = New System.Drawing.Point(myLabel(2).Right + 10, myLabel(2).Top)

        gearCheck(0).Location = New System.Drawing.Point(10, myLabel(3).Bottom + 10)
        Dim i As Integer
        For i = 1 To UBound(gearCheck)
            gearCheck(i).Location = New System.Drawing.Point(gearCheck(0).Left, gearCheck(i - 1).Bottom + 10)
        Next


        For i = 0 To UBound(minVolt)
            minVolt(i).Location = New System.Drawing.Point(myLabel(2).Left, gearCheck(i).Top - frmGlobal.LabelToTextBoxOffset)
            maxVolt(i).Location = New System.Drawing.Point(myLabel(3).Left, minVolt(i).Top)
        Next

        myLabel(4).Location = New System.Drawing.Point(maxVolt(1).Right + 30, maxVolt(0).Top)
        myLabel(5).Location = New System.Drawing.Point(myLabel(4).Left, myLabel(4).Bottom + 10)

        infoLable.Location = New System.Drawing.Point(maxVolt(0).Right + 10, maxVolt(0).Top)
        infoLable.Visible = False

    End Sub

    ''' <summary>
    ''' Scales 0 to 5 V onto 0 to 255 with CByte rounding, e.g. 2.5 V gives 127.5, which rounds to
    ''' 128.
    ''' </summary>
    Private Function gearVoltsToEcuUnits(ByVal x As Single) As Byte
        Return CByte((x / 5) * 255)
    End Function

    ''' <summary>
    ''' Inverse scale, e.g. 128 gives about 2.5098 V; one step is about 0.0196 V, so not every
    ''' two-decimal entry survives the round trip.
    ''' </summary>
    Private Function ecuUnitsToGearVolts(ByVal x As Byte) As Single
        Return (x / 255) * 5
    End Function

    Private Sub channelComboSelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If setupFlag Then Return
        ' Reselecting the stored channel does nothing; otherwise the channel is saved and sent,
        ' and loadData re-evaluates every enable for the new channel.
        If frmGlobal.engineData.gearChannel = channelCombo.SelectedIndex Then Return
        frmGlobal.engineData.gearChannel = CByte(channelCombo.SelectedIndex)
        frmEthernet.writeGear()
        loadData()
    End Sub

    Private Sub minVoltLostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim gearIndex As Integer
        ' Tag, set in SetupFrame, is the row index into both minVolt and engineData.gearMinVolt.
        gearIndex = CInt(CType(sender, MyTextBox).Tag)
        If setupFlag = False Then
            Dim temp As Short
            temp = gearVoltsToEcuUnits(minVolt(gearIndex).myValue)
            ' Only a changed byte is sent, but loadData runs either way and rewrites the box, e.g.
            ' typing 2.50 redisplays as 2.51.
            If frmGlobal.engineData.gearMinVolt(gearIndex) <> temp Then
                frmGlobal.engineData.gearMinVolt(gearIndex) = CByte(temp)
                frmEthernet.writeGear()
                Debug.Print("minVolt " & temp & " " & gearIndex)
            End If
            loadData()
        End If
    End Sub

    Private Sub maxVoltLostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim gearIndex As Integer
        ' Same flow as minVoltLostFocus, applied to the upper threshold and gearMaxVolt.
        gearIndex = CInt(CType(sender, MyTextBox).Tag)
        If setupFlag = False Then
            Dim temp As Short
            temp = gearVoltsToEcuUnits(maxVolt(gearIndex).myValue)
            If frmGlobal.engineData.gearMaxVolt(gearIndex) <> temp Then
                frmGlobal.engineData.gearMaxVolt(gearIndex) = CByte(temp)
                frmEthernet.writeGear()
                Debug.Print("maxVolt " & temp & " " & gearIndex)
            End If
            loadData()
        End If
    End Sub


    ''' <summary>
    ''' Rebuilds both enable bytes from all ten check boxes rather than just the one clicked. For
    ''' example, Neutral and Reverse checked give gearEnable(0) = 3, and 1st and 3rd checked give
    ''' gearEnable(1) = 1 + 4 = 5.
    ''' </summary>
    Private Sub gearCheck_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim temp As Byte
        Dim changeFlag As Boolean
        If setupFlag = False Then
            temp = 0
            If gearCheck(GEAR_INDEX_N).Checked Then
                temp = 1
            End If
            If gearCheck(GEAR_INDEX_R).Checked Then
                temp += 2
            End If
            Debug.Print("enable(0) " & Hex(temp))
            If frmGlobal.engineData.gearEnable(0) <> temp Then
                frmGlobal.engineData.gearEnable(0) = temp
                changeFlag = True
            End If

            temp = 0
            Dim i As Integer
            For i = 0 To 7
                If gearCheck(i + 1).Checked Then
                    temp += 2 ^ i
                End If
            Next

            Debug.Print("enable(1) " & Hex(temp))
            If frmGlobal.engineData.gearEnable(1) <> temp Then
                frmGlobal.engineData.gearEnable(1) = temp
                changeFlag = True
            End If
            ' One writeGear covers changes to either byte, and setupEnable then updates which
            ' voltage boxes can be edited.
            If changeFlag Then
                frmEthernet.writeGear()
                setupEnable()
            End If
        End If

        ' Runs even while setupFlag is set, so each Checked change made by loadData also prints
        ' the currently stored masks.
        Debug.Print("gearCheck: setupFlag " & setupFlag & " Enable " & frmGlobal.hex1(frmGlobal.engineData.gearEnable(0)) & " " & frmGlobal.hex1(frmGlobal.engineData.gearEnable(1)))
    End Sub


End Class
