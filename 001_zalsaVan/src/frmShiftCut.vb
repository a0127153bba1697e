' Builds and runs a settings window for the up shift cut, the up and down shift actuator outputs,
' auto up shift and the down shift blip, and edits fields of the shared engineData record. The
' constructor creates the controls in code through SetupFrame. SetupWindow restores the saved
' placement, calls moveForm for layout and then loadData to copy engineData into the controls.
' Each handler compares the new selection with engineData, stores any change, sends it with
' frmEthernet.writeGear (plus WriteDigitalArrays when digital input or output ownership changes)
' and usually calls loadData to redraw. setupFlag is the shared guard: while it is True, handlers
' ignore events and moveForm does no layout, so loadData's own control writes are not taken as
' user edits.
Public Partial Class frmShiftCut


    Private windowNumber As Integer


    ''' <summary>
    ''' Starts True so that events raised while SetupFrame builds controls are ignored and moveForm
    ''' skips layout, and the constructor clears it afterwards. loadData sets it True again for the
    ''' length of its own control writes, so every handler that tests it treats those writes as not
    ''' coming from the user.
    ''' </summary>
    Private setupFlag As Boolean = True

    ''' <summary>
    ''' Four labels in the General frame: 0 and 1 name the up and down input channel combos, and 2
    ''' and 3 name the up and down reset time combos.
    ''' </summary>
    Private inputChannelLabel(3) As Label
    ''' <summary>
    ''' The index equals the Tag set in SetupFrame and picks the case in
    ''' inputChannelComboSelectedIndexChanged: 0 and 1 select input channels, where item 0 means
    ''' none, and 2 and 3 select reset times.
    ''' </summary>
    Private inputChannelCombo(3) As MyComboBox
    ''' <summary>
    ''' Index 0 holds the up shift input invert flag and index 1 the down shift one, matching the
    ''' Tag read by inputInvertCheck_CheckedChanged.
    ''' </summary>
    Private inputInvertCheck(1) As CheckBox

    ''' <summary>
    ''' Labels 0 and 1 go in the up shift actuator frame, and labels 2 and 3 go in the down shift
    ''' actuator frame.
    ''' </summary>
    Private outputChannelLabel(3) As Label
    ''' <summary>
    ''' Even indexes select an output channel, where item 0 means none, and odd indexes select a
    ''' pulse duration; 0 and 1 belong to the up shift frame, and 2 and 3 to the down shift frame.
    ''' </summary>
    Private outputChannelCombo(3) As MyComboBox
    ''' <summary>
    ''' Created hidden in SetupFrame; index 0 is the up shift output invert and index 1 the down
    ''' shift one.
    ''' </summary>
    Private outputInvertCheck(1) As CheckBox

    ''' <summary>
    ''' Checked means engineData.shiftCutUseGear is 1, which makes loadData show one cut time row
    ''' per gear change instead of a single row.
    ''' </summary>
    Private useGearCheck As CheckBox

    ''' <summary>
    ''' Shown only when loadData finds shiftCutType equal to 4. It holds the angle in degrees,
    ''' converted from ECU units on load and back to ECU units on lost focus.
    ''' </summary>
    Private fixedIgnitionAngle As MyTextBox
    Private fixedIgnitionLabel As Label

    ''' <summary>
    ''' Its selected index is stored directly as engineData.shiftCutType.
    ''' </summary>
    Private typeCombo As MyComboBox

    ''' <summary>
    ''' Label 0 names typeCombo and label k+1 names myCombo(k); moveForm uses this pairing to put
    ''' each combo on its label's row.
    ''' </summary>
    Private myLabel(12) As Label
    ''' <summary>
    ''' Index 0 is the delay. Index k from 1 to 7 edits engineData.shiftCutCutTimeIndex(k - 1), so
    ''' GEAR_3_4 (3) maps to element 2.
    ''' </summary>
    Private myCombo(7) As MyComboBox
    Private Const MY_COMBO_INDEX_DELAY As Integer = 0
    Private Const MY_COMBO_INDEX_GEAR_1_2 As Integer = 1
    Private Const MY_COMBO_INDEX_GEAR_2_3 As Integer = 2
    Private Const MY_COMBO_INDEX_GEAR_3_4 As Integer = 3
    Private Const MY_COMBO_INDEX_GEAR_4_5 As Integer = 4
    Private Const MY_COMBO_INDEX_GEAR_5_6 As Integer = 5
    Private Const MY_COMBO_INDEX_GEAR_6_7 As Integer = 6
    Private Const MY_COMBO_INDEX_GEAR_7_8 As Integer = 7

    ''' <summary>
    ''' The FRAME_ constants below index this array, and moveForm places all six frames.
    ''' </summary>
    Private myFrame(5) As MyFrameBox
    Private Const FRAME_CUT_INDEX As Integer = 0
    Private Const FRAME_UP_INDEX As Integer = 1
    Private Const FRAME_DOWN_INDEX As Integer = 2
    Private Const FRAME_MAIN_INDEX As Integer = 3
    Private Const FRAME_AUTO_INDEX As Integer = 4
    Private Const FRAME_BLIP_INDEX As Integer = 5

    ''' <summary>
    ''' Lists the same input channel names as the shift channel combos, and its index is stored as
    ''' autoShiftEnableChannel.
    ''' </summary>
    Private autoCombo As MyComboBox
    Private autoInvertCheck As CheckBox
    Private autoLabel(2) As Label
    ''' <summary>
    ''' Tag 0 edits the shift RPM, and Tag 1 edits the enable speed.
    ''' </summary>
    Private autoText(1) As MyTextBox

    Private blipLabel(1) As Label
    ''' <summary>
    ''' Index 0 selects the blip output channel, and index 1 selects the blip duration.
    ''' </summary>
    Private blipCombo(1) As MyComboBox

    ''' <summary>
    ''' Builds the controls and leaves setupFlag False, but loads no data and places nothing;
    ''' SetupWindow must be called before the window shows real values.
    ''' </summary>
    Public Sub New()

        ' The Me.InitializeComponent call is required for Windows Forms designer support.
        Me.InitializeComponent()
        ' Indexes this window's entry in saveWindow. It is also the value set into
        ' windowWithFocus on activation.
        windowNumber = 98
        ' SetupFrame replaces this title with a longer one.
        Me.Text = "Shift Cut"

        SetupFrame()

        ' From here on, moveForm lays out controls and the handlers act on user edits.
        setupFlag = False

        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle

    End Sub

    Private Sub frmActivated(ByVal sender As Object, ByVal e As System.EventArgs) _
                    Handles MyBase.Activated

        ' Cleared to 0 on deactivate, so windowWithFocus holds windowNumber only while this
        ' window is active.
        frmGlobal.windowWithFocus = windowNumber

    End Sub

    Private Sub frmDeactivate(ByVal sender As Object, ByVal e As System.EventArgs) _
                    Handles MyBase.Deactivate

        frmGlobal.windowWithFocus = 0

    End Sub

    ''' <summary>
    ''' Only a close by the user marks the window as not open. Other close reasons leave the saved
    ''' open flag as it was, and the window state is saved in every case.
    ''' </summary>
    Private Sub frmFormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) _
                    Handles MyBase.FormClosing

        If e.CloseReason = CloseReason.UserClosing Then
            saveWindow(windowNumber).open = False
        End If
        saveWindow(windowNumber).windowState = Me.WindowState
        ' With overrideDisposeFlag set, closing only hides the form, so this instance and its
        ' controls stay alive for the next SetupWindow call.
        If frmGlobal.overrideDisposeFlag Then
            e.Cancel = True
            Me.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Restores and shows the window and then fills it. The saved top and left are applied only
    ''' while the form is currently Normal, and the saved window state is applied after that.
    ''' moveForm runs before loadData so that controls are placed before they are filled.
    ''' </summary>
    Public Sub SetupWindow()

        ' Marks the saved entry as open again; frmFormClosing clears this only on a user close.
        saveWindow(windowNumber).open = True

        If Me.WindowState = Windows.Forms.FormWindowState.Normal Then

            Me.Top = saveWindow(windowNumber).top
            Me.Left = saveWindow(windowNumber).left
            ' 630 by 455 fits the layout in moveForm: the right column ends at 330 + 290 = 620 and
            ' the blip frame ends at 375 + 75 = 450, which leaves a small margin on each side.
            Me.ClientSize = New System.Drawing.Point(630, 455)

        End If
        Me.WindowState = saveWindow(windowNumber).windowState
        Me.Visible = True

        moveForm()
        loadData()

    End Sub
    ' Code to save position of Window before window is closed.
    Public Sub SaveFormPosition()

        ' Bounds are recorded only in the Normal state, so a maximized or minimized size does not
        ' overwrite the saved normal placement.
        If Me.WindowState = FormWindowState.Normal Then

            saveWindow(windowNumber).top = Me.Top
            saveWindow(windowNumber).left = Me.Left
            saveWindow(windowNumber).width = Me.Width
            saveWindow(windowNumber).height = Me.Height

        End If

    End Sub

    ''' <summary>
    ''' During construction setupFlag is True, so this call does nothing until the constructor has
    ''' finished.
    ''' </summary>
    Private Sub frmShiftCut_Resize(ByVal sender As Object, ByVal e As System.EventArgs) _
                    Handles MyBase.Resize
        moveForm()
    End Sub

    ''' <summary>
    ''' ResizeEnd also fires at the end of a move, so dragging the window updates the saved position
    ''' as well.
    ''' </summary>
    Private Sub frm_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles Me.ResizeEnd

        SaveFormPosition()
        Me.Refresh()

    End Sub

    ''' <summary>
    ''' Creates all frames and controls, fills the combo lists and wires the handlers, but leaves
    ''' positions to moveForm. It runs while setupFlag is still True, so the handlers it wires
    ''' ignore any event raised during construction.
    ''' </summary>
    Private Sub SetupFrame()

        Me.Text = "Shift Cut/Shift Actuator"

        ' The frames are added to the form first. Each later control goes into the frame named by
        ' its FRAME_ index, so its coordinates in moveForm are relative to that frame.
        For i As Integer = 0 To UBound(myFrame)
            myFrame(i) = New MyFrameBox
            Me.Controls.Add(myFrame(i))
        Next

        myFrame(FRAME_CUT_INDEX).Text = "Up Shift Cut"
        myFrame(FRAME_UP_INDEX).Text = "Up Shift Actuator"
        myFrame(FRAME_DOWN_INDEX).Text = "Down Shift Actuator"
        myFrame(FRAME_AUTO_INDEX).Text = "Auto Up Shift"
        myFrame(FRAME_MAIN_INDEX).Text = "General"
        myFrame(FRAME_BLIP_INDEX).Text = "Down Shift Blip"

        For i As Integer = 0 To UBound(inputChannelLabel)
            inputChannelLabel(i) = New Label
            myFrame(FRAME_MAIN_INDEX).Controls.Add(inputChannelLabel(i))
            With inputChannelLabel(i)
                .AutoSize = True
            End With
        Next

        ' These texts are shown before any data loads, and moveForm places the combos against the
        ' width these texts give the labels.
        inputChannelLabel(0).Text = "Up Shift Channel"
        inputChannelLabel(1).Text = "Down Shift Channel"
        inputChannelLabel(2).Text = "Up Shift Reset Time"
        inputChannelLabel(3).Text = "Down Shift Reset Time"

        Dim myString As String
        For i As Integer = 0 To UBound(inputChannelCombo)
            inputChannelCombo(i) = New MyComboBox
            myFrame(FRAME_MAIN_INDEX).Controls.Add(inputChannelCombo(i))
            With inputChannelCombo(i)
                .Tag = i
                .Items.Clear()
                .MyFormatFlag = TextFormatFlags.HorizontalCenter
                ' Combos 0 and 1 list input channels. Combos 2 and 3 list reset times from 0 to
                ' 2000 ms in 50 ms steps, so item 3 reads 150.0 ms, and the value stored is the
                ' item index, not the time.
                If i < 2 Then
                    For ii As Integer = 0 To UBound(shiftCutInputChannelArray)
                        .Items.Add(shiftCutInputChannelArray(ii))
                    Next
                Else
                    For ii As Integer = 0 To 40
                        myString = (ii * 50).ToString("F1") & " ms"
                        .Items.Add(myString)
                    Next
                End If
                ' One handler serves all four combos and tells them apart by Tag.
                AddHandler .SelectedIndexChanged, AddressOf inputChannelComboSelectedIndexChanged
            End With
        Next

        For i As Integer = 0 To UBound(inputInvertCheck)
            inputInvertCheck(i) = New CheckBox
            myFrame(FRAME_MAIN_INDEX).Controls.Add(inputInvertCheck(i))
            With inputInvertCheck(i)
                .Tag = i
                .AutoSize = True
                .Text = "Invert"
                AddHandler .CheckedChanged, AddressOf inputInvertCheck_CheckedChanged
            End With
        Next

        ' Thirteen labels are created and stacked by moveForm, but only labels 0 to 8 get text
        ' here.
        For i As Integer = 0 To UBound(myLabel)
            myLabel(i) = New Label
            myFrame(FRAME_CUT_INDEX).Controls.Add(myLabel(i))
            With myLabel(i)
                .AutoSize = True
            End With
        Next
        myLabel(0).Text = "Type"
        myLabel(1).Text = "Delay from Input Active to Cut"
        myLabel(2).Text = "1st to 2nd Gear Cut Time"
        myLabel(3).Text = "2nd to 3rd Gear Cut Time"
        myLabel(4).Text = "3rd to 4th Gear Cut Time"
        myLabel(5).Text = "4th to 5th Gear Cut Time"
        myLabel(6).Text = "5th to 6th Gear Cut Time"
        myLabel(7).Text = "6th to 7th Gear Cut Time"
        myLabel(8).Text = "7th to 8th Gear Cut Time"

        typeCombo = New MyComboBox
        myFrame(FRAME_CUT_INDEX).Controls.Add(typeCombo)
        With typeCombo
            .Items.Clear()
            .MyFormatFlag = TextFormatFlags.HorizontalCenter
            .Width = 160
            For ii As Integer = 0 To UBound(shiftCutTypeArray)
                .Items.Add(shiftCutTypeArray(ii))
            Next
            ' Stored only on a real change, after which loadData shows or hides the fixed angle
            ' controls.
            AddHandler .SelectedIndexChanged, AddressOf typeComboSelectedIndexChanged
            
        End With

        useGearCheck = New CheckBox
        myFrame(FRAME_CUT_INDEX).Controls.Add(useGearCheck)
        With useGearCheck
            .AutoSize = True
            .Text = "Use Gear Position to Set Cut Time"
            AddHandler .CheckedChanged, AddressOf useGearCheck_CheckedChanged
        End With

        ' All eight combos get the same 41 items, 0 to 200 ms in 5 ms steps. Item 4 reads 20.0 ms,
        ' and 4 is the value stored.
        For i As Integer = 0 To UBound(myCombo)
            myCombo(i) = New MyComboBox
            myFrame(FRAME_CUT_INDEX).Controls.Add(myCombo(i))
            With myCombo(i)
                .Items.Clear()
                .MyFormatFlag = TextFormatFlags.HorizontalCenter
                .Width = 80
                .Tag = i
                AddHandler .SelectedIndexChanged, AddressOf myComboSelectedIndexChanged

                Select Case i
                    Case MY_COMBO_INDEX_DELAY
                        For ii As Integer = 0 To 40
                            myString = (ii * 5).ToString("F1") & " ms"
                            .Items.Add(myString)
                        Next

                    Case Else
                        For ii As Integer = 0 To 40
                            myString = (ii * 5).ToString("F1") & " ms"
                            .Items.Add(myString)
                        Next
                End Select

            End With
        Next

        fixedIgnitionLabel = New Label
        myFrame(FRAME_CUT_INDEX).Controls.Add(fixedIgnitionLabel)
        With fixedIgnitionLabel
            .AutoSize = True
            .Text = "Angle (DBTDC)"
        End With

        ' The text box has limits of -20 to 50. The value shown is converted from ECU units, and
        ' the box stays hidden until loadData sees shiftCutType 4.
        fixedIgnitionAngle = New MyTextBox
        myFrame(FRAME_CUT_INDEX).Controls.Add(fixedIgnitionAngle)
        With fixedIgnitionAngle
            .myMinValue = -20
            .myMaxValue = 50
            .myFormat = "F0"
            .TextAlign = HorizontalAlignment.Center
            .myValue = frmGlobal.EcuUnitsToIgnitionAngle(engineData.shiftCutFixedIgnitionAngle).ToString("F1")
            .Visible = False
            ' Set to the label width because moveForm places the label directly above the box at
            ' the same Left.
            .Width = fixedIgnitionLabel.Width
            AddHandler .LostFocus, AddressOf fixedIgnitionAngleLostFocus
        End With

        ' Labels and combos with an index below 2 go into the up shift frame and the rest into the
        ' down shift frame; for the invert checks, index 0 is up and index 1 is down.
        For i As Integer = 0 To UBound(outputChannelLabel)
            outputChannelLabel(i) = New Label
            If i < 2 Then
                myFrame(FRAME_UP_INDEX).Controls.Add(outputChannelLabel(i))
            Else
                myFrame(FRAME_DOWN_INDEX).Controls.Add(outputChannelLabel(i))
            End If
            With outputChannelLabel(i)
                .AutoSize = True
            End With
        Next

        outputChannelLabel(0).Text = "Channel"
        outputChannelLabel(1).Text = "Duration"
        outputChannelLabel(2).Text = "Channel"
        outputChannelLabel(3).Text = "Duration"

        For i As Integer = 0 To UBound(outputChannelCombo)
            outputChannelCombo(i) = New MyComboBox
            If i < 2 Then
                myFrame(FRAME_UP_INDEX).Controls.Add(outputChannelCombo(i))
            Else
                myFrame(FRAME_DOWN_INDEX).Controls.Add(outputChannelCombo(i))
            End If
            With outputChannelCombo(i)
                .Tag = i
                .Items.Clear()
                .MyFormatFlag = TextFormatFlags.HorizontalCenter

                ' Channel combos list output names, where item 0 means none. Duration lists start
                ' at ii = 1, so item n means (n + 1) * 5 ms: item 0 is 5.0 ms, item 39 is 200.0
                ' ms, and zero cannot be chosen.
                If i = 0 Or i = 2 Then
                    For ii As Integer = 0 To UBound(shiftCutOutputChannelArray)
                        .Items.Add(shiftCutOutputChannelArray(ii))
                    Next

                Else
                    For ii As Integer = 1 To 40
                        myString = (ii * 5).ToString("F1") & " ms"
                        .Items.Add(myString)
                    Next
                End If
                AddHandler .SelectedIndexChanged, AddressOf outputChannelComboSelectedIndexChanged
            End With
        Next

        For i As Integer = 0 To UBound(outputInvertCheck)
            outputInvertCheck(i) = New CheckBox
            If i = 0 Then
                myFrame(FRAME_UP_INDEX).Controls.Add(outputInvertCheck(i))
            Else
                myFrame(FRAME_DOWN_INDEX).Controls.Add(outputInvertCheck(i))
            End If
            With outputInvertCheck(i)
                .Tag = i
                .AutoSize = True
                .Text = "Invert"
                ' The output invert boxes start hidden; loadData sets their checked state and the
                ' up one's Enabled, but not their Visible.
                .Visible = False
                AddHandler .CheckedChanged, AddressOf outputInvertCheck_CheckedChanged
            End With
        Next

        ' Its handler stores the index in autoShiftEnableChannel without marking the input as used
        ' in digitalInputType, unlike the shift channel combos.
        autoCombo = New MyComboBox
        myFrame(FRAME_AUTO_INDEX).Controls.Add(autoCombo)
        With autoCombo
            .Width = 100
            .Items.Clear()
            .MyFormatFlag = TextFormatFlags.HorizontalCenter
            For i As Integer = 0 To UBound(shiftCutInputChannelArray)
                .Items.Add(shiftCutInputChannelArray(i))
            Next
            AddHandler .SelectedIndexChanged, AddressOf autoCombo_SelectedIndexChanged
        End With

        For i As Integer = 0 To UBound(autoLabel)
            autoLabel(i) = New Label
            myFrame(FRAME_AUTO_INDEX).Controls.Add(autoLabel(i))
            With autoLabel(i)
                .AutoSize = True
            End With
        Next

        autoLabel(0).Text = "Enable Channel"
        autoLabel(1).Text = "Shift RPM"
        autoLabel(2).Text = "Enable Speed (MPH)"

        ' Both boxes accept 0 to 30000 and show whole numbers; on lost focus the speed box value
        ' goes through speedToEcuUnits.
        For i As Integer = 0 To UBound(autoText)
            autoText(i) = New MyTextBox
            myFrame(FRAME_AUTO_INDEX).Controls.Add(autoText(i))
            With autoText(i)
                .Tag = i
                .TextAlign = HorizontalAlignment.Center
                .myFormat = "F0"
                .myMinValue = 0
                .myMaxValue = 30000
                AddHandler .LostFocus, AddressOf autoText_lostfocus
            End With
        Next

        autoInvertCheck = New CheckBox
        myFrame(FRAME_AUTO_INDEX).Controls.Add(autoInvertCheck)
        With autoInvertCheck
            .Text = "Invert"
            .AutoSize = True
            AddHandler .CheckedChanged, AddressOf autoInvertCheck_CheckedChanged
        End With

        ' Item 0 of the channel list means no blip output. The duration list uses the same 5 to
        ' 200 ms steps as the actuator durations, so item 0 is 5 ms.
        For i As Integer = 0 To UBound(blipLabel)
            blipLabel(i) = New Label
            myFrame(FRAME_BLIP_INDEX).Controls.Add(blipLabel(i))
            blipCombo(i) = New MyComboBox
            myFrame(FRAME_BLIP_INDEX).Controls.Add(blipCombo(i))
            With blipLabel(i)
                .AutoSize = True
            End With

            With blipCombo(i)
                .Tag = i
                .Items.Clear()
                .MyFormatFlag = TextFormatFlags.HorizontalCenter
                If i = 0 Then
                    For ii As Integer = 0 To UBound(blipOutputChannelArray)
                        .Items.Add(blipOutputChannelArray(ii))
                    Next

                Else
                    For ii As Integer = 1 To 40
                        myString = (ii * 5).ToString("F1") & " ms"
                        .Items.Add(myString)
                    Next
                End If
                AddHandler .SelectedIndexChanged, AddressOf blipCombo_SelectedIndexChanged
            End With
        Next

        blipLabel(0).Text = "Channel"
        blipLabel(1).Text = "Duration"

    End Sub

    ''' <summary>
    ''' Copies engineData into every control. setupFlag stays True throughout, so the SelectedIndex
    ''' and Checked writes below, which raise change events, are not stored back or sent. Each
    ''' stored value is used directly as a list index and must lie inside its combo's item range; if
    ''' an assignment throws, setupFlag stays True and every handler stays inert.
    ''' </summary>
    Public Sub loadData()


        Debug.Print("shiftCut: loadData " & setupFlag)
        setupFlag = True

        inputChannelCombo(0).SelectedIndex = engineData.shiftCutUpChannel
        inputChannelCombo(1).SelectedIndex = engineData.shiftCutDownChannel
        inputChannelCombo(2).SelectedIndex = engineData.shiftCutUpResetTimeIndex
        inputChannelCombo(3).SelectedIndex = engineData.shiftCutDownResetTimeIndex

        ' Channel values are item indexes where 0 means none, and durations are indexes into the 5
        ' ms step lists.
        outputChannelCombo(0).SelectedIndex = engineData.shiftCutUpOutputChannel
        outputChannelCombo(1).SelectedIndex = engineData.shiftCutUpDurationTimeIndex
        outputChannelCombo(2).SelectedIndex = engineData.shiftCutDownOutputChannel
        outputChannelCombo(3).SelectedIndex = engineData.shiftCutDownDurationTimeIndex

        Debug.Print("load Up  " & engineData.shiftCutUpOutputChannel & " " & engineData.shiftCutUpDurationTimeIndex)
        Debug.Print("load Down" & engineData.shiftCutDownOutputChannel & " " & engineData.shiftCutDownDurationTimeIndex)

        Dim enable As Boolean
        If engineData.shiftCutUpChannel > 0 Then
            enable = True
        Else
            enable = False
        End If
        enable = True
        For i As Integer = 0 To UBound(myCombo)
            myCombo(i).Enabled = enable
        Next
        typeCombo.Enabled = enable
        useGearCheck.Enabled = enable
        inputInvertCheck(0).Enabled = enable
        outputInvertCheck(0).Enabled = enable

        ' The delay index goes to combo 0, which matches the MY_COMBO_INDEX_DELAY case in
        ' myComboSelectedIndexChanged.
        myCombo(MY_COMBO_INDEX_DELAY).SelectedIndex = engineData.shiftCutDelayTimeIndex

        ' Combo k reads element k - 1 of shiftCutCutTimeIndex, which matches the write in
        ' myComboSelectedIndexChanged.
        myCombo(MY_COMBO_INDEX_GEAR_1_2).SelectedIndex = engineData.shiftCutCutTimeIndex(MY_COMBO_INDEX_GEAR_1_2 - 1)
        myCombo(MY_COMBO_INDEX_GEAR_2_3).SelectedIndex = engineData.shiftCutCutTimeIndex(MY_COMBO_INDEX_GEAR_2_3 - 1)
        myCombo(MY_COMBO_INDEX_GEAR_3_4).SelectedIndex = engineData.shiftCutCutTimeIndex(MY_COMBO_INDEX_GEAR_3_4 - 1)
        myCombo(MY_COMBO_INDEX_GEAR_4_5).SelectedIndex = engineData.shiftCutCutTimeIndex(MY_COMBO_INDEX_GEAR_4_5 - 1)
        myCombo(MY_COMBO_INDEX_GEAR_5_6).SelectedIndex = engineData.shiftCutCutTimeIndex(MY_COMBO_INDEX_GEAR_5_6 - 1)
        myCombo(MY_COMBO_INDEX_GEAR_6_7).SelectedIndex = engineData.shiftCutCutTimeIndex(MY_COMBO_INDEX_GEAR_6_7 - 1)
        myCombo(MY_COMBO_INDEX_GEAR_7_8).SelectedIndex = engineData.shiftCutCutTimeIndex(MY_COMBO_INDEX_GEAR_7_8 - 1)

        ' Setting this before the visibility checks below is safe, because setupFlag keeps the
        ' type handler from running.
        typeCombo.SelectedIndex = engineData.shiftCutType

        ' enable is reassigned here from shiftCutUseGear and keeps that value down to the
        ' visibility loop further on; the invert blocks in between do not change it.
        If engineData.shiftCutUseGear > 0 Then
            enable = True
            ' Label 2 belongs to myCombo(1). Without gear position, only this row stays visible,
            ' and it is titled as a single cut time.
            myLabel(MY_COMBO_INDEX_GEAR_1_2 + 1).Text = "1st to 2nd Gear Cut Time"
        Else
            enable = False
            myLabel(MY_COMBO_INDEX_GEAR_1_2 + 1).Text = "Cut Time"
        End If
        useGearCheck.Checked = enable


        ' A stored value above 0 shows as checked, and the handlers write back only 1 or 0.
        If engineData.shiftCutUpInvertFlag > 0 Then
            inputInvertCheck(0).Checked = True
        Else
            inputInvertCheck(0).Checked = False
        End If

        If engineData.shiftCutDownInvertFlag > 0 Then
            inputInvertCheck(1).Checked = True
        Else
            inputInvertCheck(1).Checked = False
        End If

        If engineData.shiftCutUpOutputInvertFlag > 0 Then
            outputInvertCheck(0).Checked = True
        Else
            outputInvertCheck(0).Checked = False
        End If

        If engineData.shiftCutDownOutputInvertFlag > 0 Then
            outputInvertCheck(1).Checked = True
        Else
            outputInvertCheck(1).Checked = False
        End If

        ' Rows for 2nd to 3rd through 7th to 8th (combos 2 to 7, labels 3 to 8) are shown only
        ' when gear position is on.
        For i As Integer = MY_COMBO_INDEX_GEAR_2_3 To MY_COMBO_INDEX_GEAR_7_8
            myCombo(i).Visible = enable
            myLabel(i + 1).Visible = enable
        Next

        ' Type 4 is the only value that shows the fixed angle box and its label.
        If engineData.shiftCutType = 4 Then
            fixedIgnitionAngle.Visible = True
            fixedIgnitionLabel.Visible = True
        Else
            fixedIgnitionAngle.Visible = False
            fixedIgnitionLabel.Visible = False
        End If
        ' The text is refreshed even while the box is hidden, so it is current when the type
        ' changes to 4.
        fixedIgnitionAngle.Text = frmGlobal.EcuUnitsToIgnitionAngle(engineData.shiftCutFixedIgnitionAngle).ToString("F1")


        If engineData.autoShiftInvertFlag > 0 Then
            autoInvertCheck.Checked = True
        Else
            autoInvertCheck.Checked = False
        End If

        ' Restores the auto enable channel by index; item 0 is the first entry of the shared input
        ' channel list.
        autoCombo.SelectedIndex = engineData.autoShiftEnableChannel

        ' The RPM is shown as stored, while the speed goes through ecuUnitsToSpeed and is rounded
        ' to a whole number.
        autoText(0).Text = engineData.autoShiftRpm
        autoText(1).Text = frmGlobal.ecuUnitsToSpeed(engineData.autoShiftSpeed).ToString("F0")

        ' blipDuration is an index into the 5 to 200 ms list, so 0 shows 5.0 ms.
        blipCombo(0).SelectedIndex = engineData.blipChannel
        blipCombo(1).SelectedIndex = engineData.blipDuration

        setupFlag = False

    End Sub

    Public Sub updateForm()

    End Sub

    ''' <summary>
    ''' Places all frames and controls with fixed sizes and relative offsets. Later controls are
    ''' placed from the Right and Bottom of earlier ones, so the order of the statements matters.
    ''' Worked through: General is 610 wide at (10, 10), the cut frame starts at y 95, and the right
    ''' column starts at x 330 with the up, down, auto and blip frames at y 95, 180, 265 and 375.
    ''' </summary>
    Private Sub moveForm()

        If setupFlag = False Then

            ' Positions here are form coordinates; positions of controls inside a frame are
            ' relative to that frame.
            myFrame(FRAME_MAIN_INDEX).Location = New Point(10, 10)
            myFrame(FRAME_MAIN_INDEX).Size = New Point(610, 75)

            myFrame(FRAME_CUT_INDEX).Location = New Point(10, myFrame(FRAME_MAIN_INDEX).Bottom + 10)
            myFrame(FRAME_CUT_INDEX).Size = New Point(310, 315)

            myFrame(FRAME_UP_INDEX).Location = New Point(myFrame(FRAME_CUT_INDEX).Right + 10, myFrame(FRAME_CUT_INDEX).Top)
            myFrame(FRAME_UP_INDEX).Size = New Point(290, 75)

            myFrame(FRAME_DOWN_INDEX).Location = New Point(myFrame(FRAME_CUT_INDEX).Right + 10, myFrame(FRAME_UP_INDEX).Bottom + 10)
            myFrame(FRAME_DOWN_INDEX).Size = New Point(290, 75)

            myFrame(FRAME_AUTO_INDEX).Location = New Point(myFrame(FRAME_CUT_INDEX).Right + 10, myFrame(FRAME_DOWN_INDEX).Bottom + 10)
            myFrame(FRAME_AUTO_INDEX).Size = New Point(290, 100)

            myFrame(FRAME_BLIP_INDEX).Location = New Point(myFrame(FRAME_CUT_INDEX).Right + 10, myFrame(FRAME_AUTO_INDEX).Bottom + 10)
            myFrame(FRAME_BLIP_INDEX).Size = New Point(290, 75)

            'MY_FRAME_MAIN INDEX
            inputChannelLabel(0).Location = New Point(10, 20) 'add offset after location of top label
            inputChannelLabel(1).Location = New Point(10, inputChannelLabel(0).Bottom + 15)

            inputChannelCombo(0).Location = New Point(inputChannelLabel(1).Right + 10, inputChannelLabel(0).Top - LabelToTextBoxOffset)
            inputInvertCheck(0).Location = New Point(inputChannelCombo(1).Right + 10, inputChannelLabel(0).Top - LabelToTextBoxOffset)
            inputChannelCombo(1).Location = New Point(inputChannelLabel(1).Right + 10, inputChannelLabel(1).Top - LabelToTextBoxOffset)
            inputInvertCheck(1).Location = New Point(inputChannelCombo(1).Right + 10, inputChannelLabel(1).Top - LabelToTextBoxOffset)

            ' The reset time labels start to the right of the down invert box, on the same rows as
            ' the channel labels.
            inputChannelLabel(2).Location = New Point(inputInvertCheck(1).Right + 10, inputChannelLabel(0).Top)
            inputChannelLabel(3).Location = New Point(inputInvertCheck(1).Right + 10, inputChannelLabel(1).Top)

            inputChannelCombo(2).Location = New Point(inputChannelLabel(3).Right + 10, inputChannelLabel(0).Top - LabelToTextBoxOffset)
            inputChannelCombo(3).Location = New Point(inputChannelLabel(3).Right + 10, inputChannelLabel(1).Top - LabelToTextBoxOffset)

            'MY_FRAME_UP_SHIFT INDEX.
            outputChannelLabel(0).Location = New Point(10, 20)
            outputChannelCombo(0).Location = New Point(outputChannelLabel(0).Right + 10, outputChannelLabel(0).Top - LabelToTextBoxOffset)
            outputInvertCheck(0).Location = New Point(outputChannelCombo(0).Right + 10, outputChannelLabel(0).Top - LabelToTextBoxOffset)

            ' The duration label sits 15 pixels below the channel label, and its combo shares the
            ' channel combo's Left.
            outputChannelLabel(1).Location = New Point(10, outputChannelLabel(0).Bottom + 15)
            outputChannelCombo(1).Location = New Point(outputChannelLabel(0).Right + 10, outputChannelLabel(1).Top - LabelToTextBoxOffset)

            'MY_FRAME_DOWN_SHIFT INDEX.
            outputChannelLabel(2).Location = New Point(10, 20)
            ' The down frame reuses the up frame's label and combo coordinates. Both frames hold
            ' labels with the same texts at the same offsets inside their own frame, so the
            ' resulting values are the same.
            outputChannelCombo(2).Location = New Point(outputChannelLabel(0).Right + 10, outputChannelLabel(0).Top - LabelToTextBoxOffset)
            outputInvertCheck(1).Location = New Point(outputChannelCombo(0).Right + 10, outputChannelLabel(0).Top - LabelToTextBoxOffset)

            outputChannelLabel(3).Location = New Point(10, outputChannelLabel(0).Bottom + 15)
            outputChannelCombo(3).Location = New Point(outputChannelLabel(0).Right + 10, outputChannelLabel(1).Top - LabelToTextBoxOffset)

            'MY_FRAME_SHIFT INDEX
            useGearCheck.Location = New Point(10, 20)


            ' Labels are stacked 15 pixels apart under the gear check box, and each label's Bottom
            ' sets the next label's Top.
            myLabel(0).Location = New Point(10, useGearCheck.Bottom + 10)
            For i As Integer = 1 To UBound(myLabel)
                myLabel(i).Location = New Point(myLabel(i - 1).Left, myLabel(i - 1).Bottom + 15)
            Next

            ' Each combo lines up with the Right of label 1 and sits on the row of label i + 1,
            ' raised by LabelToTextBoxOffset.
            For i As Integer = 0 To UBound(myCombo)
                myCombo(i).Location = New Point(myLabel(1).Right + 10, myLabel(i + 1).Top - LabelToTextBoxOffset)
            Next

            Dim myLeft As Integer
            ' Right-aligns typeCombo 40 pixels short of the delay combo's right edge. For a delay
            ' combo ending at 300 and a width of 160, Left is 100.
            myLeft = myCombo(MY_COMBO_INDEX_DELAY).Right - typeCombo.Width - 40
            typeCombo.Location = New Point(myLeft, myLabel(0).Top - LabelToTextBoxOffset)

            fixedIgnitionAngle.Location = New Point(typeCombo.Right + 10, typeCombo.Top)
            ' The angle label sits just above its box, so it takes no row of its own.
            fixedIgnitionLabel.Location = New Point(fixedIgnitionAngle.Left, fixedIgnitionAngle.Top - fixedIgnitionLabel.Height)

            'MY_FRAME_AUTO INDEX
            autoLabel(0).Location = New Point(10, 20) 'add offset after location of top label
            autoLabel(1).Location = New Point(10, autoLabel(0).Bottom + 15)
            autoLabel(2).Location = New Point(10, autoLabel(1).Bottom + 15)

            ' All auto inputs line up with the Right of label 2, the third auto label.
            autoCombo.Location = New Point(autoLabel(2).Right + 10, autoLabel(0).Top - LabelToTextBoxOffset)
            autoText(0).Location = New Point(autoLabel(2).Right + 10, autoLabel(1).Top - LabelToTextBoxOffset)
            autoText(1).Location = New Point(autoLabel(2).Right + 10, autoLabel(2).Top - LabelToTextBoxOffset)
            autoInvertCheck.Location = New Point(autoCombo.Right + 10, autoCombo.Top)

            'MY_FRAME_BLIP INDEX
            blipLabel(0).Location = New Point(10, 20)
            blipLabel(1).Location = New Point(10, blipLabel(0).Bottom + 15)

            blipCombo(0).Location = New Point(blipLabel(0).Right + 10, blipLabel(0).Top - LabelToTextBoxOffset)
            blipCombo(1).Location = New Point(blipLabel(0).Right + 10, blipLabel(1).Top - LabelToTextBoxOffset)

        End If

    End Sub

    ''' <summary>
    ''' Handles the General frame combos. For channel picks, item n stands for digital input n - 1
    ''' and item 0 for none. Only one input may hold the UP_SHIFT type (or DOWN_SHIFT for the down
    ''' combo): every input of that type is set off first, and then the chosen one is claimed only
    ''' if it is free.
    ''' </summary>
    Private Sub inputChannelComboSelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim i As Integer = CType(sender, MyComboBox).Tag
        Dim updateFlag As Boolean = False
        Dim myData As Byte = inputChannelCombo(i).SelectedIndex

        If setupFlag = False Then

            Select Case i

                Case 0 'Up Shift Channel

                    ' Example: moving the up channel from 2 to 5 turns digitalInputType(1) off. If
                    ' digitalInputType(4) is off, it is marked UP_SHIFT and 5 is stored.
                    If engineData.shiftCutUpChannel <> myData Then

                        For ii As Integer = 0 To UBound(engineData.digitalInputType)
                            If engineData.digitalInputType(ii) = DIGITAL_INPUT_TYPE_UP_SHIFT Then
                                engineData.digitalInputType(ii) = DIGITAL_INPUT_TYPE_OFF
                            End If
                        Next

                        ' Item 0 releases the input: the loop above has already cleared it, so
                        ' only the stored channel is zeroed.
                        If myData > 0 Then
                            If engineData.digitalInputType(myData - 1) = DIGITAL_INPUT_TYPE_OFF Then
                                engineData.digitalInputType(myData - 1) = DIGITAL_INPUT_TYPE_UP_SHIFT
                                engineData.shiftCutUpChannel = myData
                            Else
                                ' The refused pick keeps the stored channel, so its input is claimed again.
                                If engineData.shiftCutUpChannel > 0 Then engineData.digitalInputType(engineData.shiftCutUpChannel - 1) = DIGITAL_INPUT_TYPE_UP_SHIFT
                                frmMain.myMsgBox("This input is already in use!", myMsgBoxType.Critical, False)
                            End If
                        Else
                            engineData.shiftCutUpChannel = 0
                        End If
                        ' Set even when the pick is refused, so the loadData below puts the combo
                        ' back on the stored channel.
                        updateFlag = True

                    End If

                Case 1 'Down Shift Channel

                    If engineData.shiftCutDownChannel <> myData Then

                        For ii As Integer = 0 To UBound(engineData.digitalInputType)
                            If engineData.digitalInputType(ii) = DIGITAL_INPUT_TYPE_DOWN_SHIFT Then
                                engineData.digitalInputType(ii) = DIGITAL_INPUT_TYPE_OFF
                            End If
                        Next

                        ' Same claim rules as the up channel, using the DOWN_SHIFT type.
                        If myData > 0 Then
                            If engineData.digitalInputType(myData - 1) = DIGITAL_INPUT_TYPE_OFF Then
                                engineData.digitalInputType(myData - 1) = DIGITAL_INPUT_TYPE_DOWN_SHIFT
                                engineData.shiftCutDownChannel = myData
                            Else
                                If engineData.shiftCutDownChannel > 0 Then engineData.digitalInputType(engineData.shiftCutDownChannel - 1) = DIGITAL_INPUT_TYPE_DOWN_SHIFT
                                frmMain.myMsgBox("This input is already in use!", myMsgBoxType.Critical, False)
                            End If
                        Else
                            engineData.shiftCutDownChannel = 0
                        End If
                        updateFlag = True

                    End If

                Case 2 'Up Shift Reset Time

                    ' Reset times are stored by index, so item 3 stands for 150 ms.
                    If engineData.shiftCutUpResetTimeIndex <> myData Then
                        engineData.shiftCutUpResetTimeIndex = myData
                        updateFlag = True
                    End If

                Case 3 'Down Shift Reset Time

                    If engineData.shiftCutDownResetTimeIndex <> myData Then
                        engineData.shiftCutDownResetTimeIndex = myData
                        updateFlag = True
                    End If

            End Select

            ' writeGear sends the shift settings, loadData refreshes the combos,
            ' WriteDigitalArrays sends the input types, and an open digital input window is
            ' refreshed to show the new ownership.
            If updateFlag Then

                frmEthernet.writeGear()
                loadData()
                frmEthernet.WriteDigitalArrays()
                If frmDigitalInput.Visible Then frmDigitalInput.UpdateForm()

            End If

        End If

    End Sub

    ' If function returns true then output is not in use and caller is responsible for setting digitalArray.
    ' If function returns false then output is already in use and user is notified.
    Private Function checkOutputChannelInUse(ByVal ch As Byte)

        ' ch is a zero-based output index, so callers pass the combo item minus one. The function
        ' is declared without a return type, so its result is an Object holding the Boolean.
        Dim myFlag As Boolean = False
        If engineData.digitalOutputType(ch) = DIGITAL_OUTPUT_TYPE_OFF Then
            myFlag = True
        Else
            frmMain.myMsgBox("This output is already in use!", myMsgBoxType.Critical, False)
        End If
        Return myFlag

    End Function


    ''' <summary>
    ''' Handles the actuator combos. For channel picks, item 0 releases every output typed for that
    ''' direction. Any other item n claims digital output n - 1 only when checkOutputChannelInUse
    ''' finds it off, after releasing the old output. Durations are stored by index.
    ''' </summary>
    Private Sub outputChannelComboSelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim i As Integer = CType(sender, MyComboBox).Tag
        Dim updateFlag As Boolean = False
        Dim myData As Byte = outputChannelCombo(i).SelectedIndex
        Debug.Print("outCh " & i & " " & myData)

        If setupFlag = False Then

            Select Case i

                Case 0 'Up Shift Channel
                    ' Choosing none is always accepted, and every UP_SHIFTER output is turned off.
                    If myData = 0 Then
                        engineData.shiftCutUpOutputChannel = 0
                        For ii As Integer = 0 To UBound(engineData.digitalOutputType)
                            If engineData.digitalOutputType(ii) = DIGITAL_OUTPUT_TYPE_UP_SHIFTER Then
                                engineData.digitalOutputType(ii) = DIGITAL_OUTPUT_TYPE_OFF
                                updateFlag = True
                            End If
                        Next
                        updateFlag = True
                    Else
                        If engineData.shiftCutUpOutputChannel <> myData Then

                            ' Example: moving the up output from 3 to 6 with output 5 free sets
                            ' output 2 off and output 5 to UP_SHIFTER, and stores 6. If output 5
                            ' is taken, nothing changes and a message is shown.
                            If checkOutputChannelInUse(myData - 1) = True Then
                                'Turn off old dig output
                                For ii As Integer = 0 To UBound(engineData.digitalOutputType)
                                    If engineData.digitalOutputType(ii) = DIGITAL_OUTPUT_TYPE_UP_SHIFTER Then
                                        engineData.digitalOutputType(ii) = DIGITAL_OUTPUT_TYPE_OFF
                                        updateFlag = True
                                    End If
                                Next
                                engineData.shiftCutUpOutputChannel = myData
                                engineData.digitalOutputType(myData - 1) = DIGITAL_OUTPUT_TYPE_UP_SHIFTER
                            End If
                            ' Set even when the output is taken, so the unchanged settings are
                            ' sent again.
                            updateFlag = True
                        End If
                    End If

                Case 1 'Up Shift Duration
                    If engineData.shiftCutUpDurationTimeIndex <> myData Then
                        engineData.shiftCutUpDurationTimeIndex = myData
                        updateFlag = True
                    End If

                Case 2 'Down Shift Channel
                    If myData = 0 Then
                        engineData.shiftCutDownOutputChannel = 0
                        For ii As Integer = 0 To UBound(engineData.digitalOutputType)
                            If engineData.digitalOutputType(ii) = DIGITAL_OUTPUT_TYPE_DOWN_SHIFTER Then
                                engineData.digitalOutputType(ii) = DIGITAL_OUTPUT_TYPE_OFF
                                updateFlag = True
                            End If
                        Next
                        updateFlag = True
                    Else
                        If engineData.shiftCutDownOutputChannel <> myData Then
                            ' Same claim rules as the up channel, using the DOWN_SHIFTER type.
                            If checkOutputChannelInUse(myData - 1) = True Then
                                For ii As Integer = 0 To UBound(engineData.digitalOutputType)
                                    If engineData.digitalOutputType(ii) = DIGITAL_OUTPUT_TYPE_DOWN_SHIFTER Then
                                        engineData.digitalOutputType(ii) = DIGITAL_OUTPUT_TYPE_OFF
                                        updateFlag = True
                                    End If
                                Next

                                engineData.shiftCutDownOutputChannel = myData
                                engineData.digitalOutputType(myData - 1) = DIGITAL_OUTPUT_TYPE_DOWN_SHIFTER
                            End If
                            updateFlag = True
                        End If

                    End If

                ' Down duration indexes use the same 5 to 200 ms list as the up duration.
                Case 3 'Shift Duration Down
                    If engineData.shiftCutDownDurationTimeIndex <> myData Then
                        engineData.shiftCutDownDurationTimeIndex = myData
                        updateFlag = True
                    End If

            End Select

            ' updateAllFormsWithDigitalOutputs lets other windows show the new output ownership.
            If updateFlag Then
                frmEthernet.writeGear()
                frmEthernet.WriteDigitalArrays()
                frmGlobal.updateAllFormsWithDigitalOutputs()
            End If

            ' Runs whether or not anything changed, so a refused pick puts the combo back on the
            ' stored channel.
            loadData()

        End If

    End Sub


    ''' <summary>
    ''' loadData is needed after a type change to show or hide the fixed angle controls.
    ''' </summary>
    Private Sub typeComboSelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If setupFlag = False Then
            If engineData.shiftCutType <> typeCombo.SelectedIndex Then
                engineData.shiftCutType = typeCombo.SelectedIndex
                frmEthernet.writeGear()
                loadData()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Stores 1 or 0; loadData then shows or hides the per-gear rows and renames the first cut time
    ''' label.
    ''' </summary>
    Private Sub useGearCheck_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If setupFlag = False Then
            Dim myData As Byte
            If useGearCheck.Checked = True Then
                myData = 1
            Else
                myData = 0
            End If
            If myData <> engineData.shiftCutUseGear Then
                engineData.shiftCutUseGear = myData
                frmEthernet.writeGear()
                loadData()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Tag 0 writes the up shift flag and any other Tag the down shift flag. Each is stored as 1 or
    ''' 0 and sent only when it differs.
    ''' </summary>
    Private Sub inputInvertCheck_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim i As Integer = CType(sender, CheckBox).Tag
        Dim invertFlag As Boolean = CType(sender, CheckBox).Checked
        Dim myData As Byte

        If setupFlag = False Then
            If invertFlag Then
                myData = 1
            Else
                myData = 0
            End If
            If i = 0 Then
                If myData <> engineData.shiftCutUpInvertFlag Then
                    engineData.shiftCutUpInvertFlag = myData
                    frmEthernet.writeGear()
                    loadData()
                End If
            Else
                If myData <> engineData.shiftCutDownInvertFlag Then
                    engineData.shiftCutDownInvertFlag = myData
                    frmEthernet.writeGear()
                    loadData()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Follows the same pattern as the input invert handler, for the output invert flags.
    ''' </summary>
    Private Sub outputInvertCheck_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim i As Integer = CType(sender, CheckBox).Tag
        Dim invertFlag As Boolean = CType(sender, CheckBox).Checked
        Dim myData As Byte

        If setupFlag = False Then
            If invertFlag Then
                myData = 1
            Else
                myData = 0
            End If
            If i = 0 Then
                If myData <> engineData.shiftCutUpOutputInvertFlag Then
                    engineData.shiftCutUpOutputInvertFlag = myData
                    frmEthernet.writeGear()
                    loadData()
                End If
            Else
                If myData <> engineData.shiftCutDownOutputInvertFlag Then
                    engineData.shiftCutDownOutputInvertFlag = myData
                    frmEthernet.writeGear()
                    loadData()
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' Converts the entered degrees with IgnitionAngleToEcuUnits into a Byte and sends it only if
    ''' it differs. loadData then shows the stored value converted back, so the box shows what the
    ''' ECU units can hold.
    ''' </summary>
    Private Sub fixedIgnitionAngleLostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim myAngle As Single = fixedIgnitionAngle.myValue
        Dim myData As Byte

        If setupFlag = False Then
            myData = IgnitionAngleToEcuUnits(myAngle)
            If myData <> engineData.shiftCutFixedIgnitionAngle Then
                engineData.shiftCutFixedIgnitionAngle = myData
                frmEthernet.writeGear()
                loadData()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Stores the delay or per-gear cut time indexes. It does not call loadData; only writeGear
    ''' follows a change.
    ''' </summary>
    Private Sub myComboSelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim i As Integer = CType(sender, MyComboBox).Tag
        Dim updateFlag As Boolean = False

        If setupFlag = False Then
            Dim myData As Byte = myCombo(i).SelectedIndex
            Select Case i

                Case MY_COMBO_INDEX_DELAY 'Delay
                    If myData <> engineData.shiftCutDelayTimeIndex Then
                        engineData.shiftCutDelayTimeIndex = myData
                        updateFlag = True
                    End If

                Case Else 'Cut Time

                    ' Combo Tag k writes element k - 1, so GEAR_1_2 (Tag 1) writes element 0.
                    Dim ii As Integer = i - 1
                    If myData <> engineData.shiftCutCutTimeIndex(ii) Then
                        engineData.shiftCutCutTimeIndex(ii) = myData
                        updateFlag = True
                    End If

            End Select

            If updateFlag Then frmEthernet.writeGear()

        End If

    End Sub

    ''' <summary>
    ''' Stores the selected index only; this choice does not mark any digital input as used.
    ''' </summary>
    Private Sub autoCombo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If setupFlag = False Then
            If autoCombo.SelectedIndex <> engineData.autoShiftEnableChannel Then
                engineData.autoShiftEnableChannel = autoCombo.SelectedIndex
                frmEthernet.writeGear()
                loadData()
            End If
        End If

    End Sub


    ''' <summary>
    ''' Reads the box as a number. Tag 0 stores the RPM as given, and any other Tag converts the
    ''' speed with speedToEcuUnits before comparing and storing it.
    ''' </summary>
    Private Sub autoText_lostfocus(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim i As Integer = CType(sender, MyTextBox).Tag
        Dim updateFlag As Boolean = False
        ' UShort holds the 0 to 30000 range that both boxes allow.
        Dim myData As UShort

        If setupFlag = False Then

            myData = autoText(i).SingleValue

            Select Case i
                Case 0 'Shift RPM
                    If myData <> engineData.autoShiftRpm Then
                        engineData.autoShiftRpm = myData
                        updateFlag = True
                    End If
                Case Else 'Enable Speed
                    ' Replaces the raw reading taken above, so the comparison is done in ECU
                    ' units.
                    myData = speedToEcuUnits(autoText(i).SingleValue)
                    If myData <> engineData.autoShiftSpeed Then
                        engineData.autoShiftSpeed = myData
                        updateFlag = True
                    End If

            End Select

            If updateFlag Then
                frmEthernet.writeGear()
                loadData()
            End If

        End If


    End Sub

    ''' <summary>
    ''' Stored as 1 or 0 and sent only on a change; loadData then redraws the window.
    ''' </summary>
    Private Sub autoInvertCheck_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim invertChecked As Boolean = autoInvertCheck.Checked
        Dim myData As Byte

        If setupFlag = False Then
            If invertChecked Then
                myData = 1
            Else
                myData = 0
            End If
            If myData <> engineData.autoShiftInvertFlag Then
                engineData.autoShiftInvertFlag = myData
                frmEthernet.writeGear()
                loadData()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Item 0 clears every BLIP output and blipChannel. Item n claims output n - 1 when it is off,
    ''' after releasing the previous BLIP output. A taken output leaves the data unchanged, and
    ''' loadData restores the combo.
    ''' </summary>
    Private Sub blipCombo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim i As Integer = CType(sender, MyComboBox).Tag
        Dim updateFlag As Boolean = False
        Dim myData As Byte = blipCombo(i).SelectedIndex

        If setupFlag = False Then

            Select Case i

                Case 0 'Blip Channel

                    If myData = 0 Then
                        engineData.blipChannel = 0
                        For ii As Integer = 0 To UBound(engineData.digitalOutputType)
                            If engineData.digitalOutputType(ii) = DIGITAL_OUTPUT_TYPE_BLIP Then
                                engineData.digitalOutputType(ii) = DIGITAL_OUTPUT_TYPE_OFF
                                updateFlag = True
                            End If
                        Next
                    Else
                        ' If output channel combo is set to same value as blip channel and checkOutputInUse is disabled
                        ' a "zero" (an error) is written into the gear when both are selected.  Must do the following
                        ' to prevent the error
                        If checkOutputChannelInUse(myData - 1) = True Then
                            For ii As Integer = 0 To UBound(engineData.digitalOutputType)
                                If engineData.digitalOutputType(ii) = DIGITAL_OUTPUT_TYPE_BLIP Then
                                    engineData.digitalOutputType(ii) = DIGITAL_OUTPUT_TYPE_OFF
                                    updateFlag = True
                                End If
                            Next
                            ' The old BLIP output was already set off above, so this adds the new
                            ' one only when the channel really changes.
                            If engineData.blipChannel <> myData Then
                                engineData.blipChannel = myData
                                engineData.digitalOutputType(myData - 1) = DIGITAL_OUTPUT_TYPE_BLIP
                                updateFlag = True
                            End If
                        Else
                            ' The refusal sets no update flag, so nothing is sent; the combo is
                            ' only returned to the stored channel.
                            loadData()
                        End If
                    End If
                Case 1 'Blip Duration
                    If engineData.blipDuration <> myData Then
                        engineData.blipDuration = myData
                        updateFlag = True
                    End If

            End Select

            ' Here WriteDigitalArrays goes out before writeGear. Then this window and any other
            ' windows showing digital outputs are refreshed.
            If updateFlag Then
                frmEthernet.WriteDigitalArrays()
                frmEthernet.writeGear()
                loadData()
                frmGlobal.updateAllFormsWithDigitalOutputs()
            End If

        End If

    End Sub

End Class
