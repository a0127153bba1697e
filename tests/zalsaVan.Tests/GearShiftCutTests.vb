''' <summary>
''' The Gear and Shift Cut windows, opened from the main menu, against the controller stand-in.
''' </summary>
Public Class GearShiftCutTests

    Private Shared Function combos(ByVal form As Form, ByVal frameTitle As String) As MyComboBox()
        Return Ui.Find(Of MyFrameBox)(form, Function(f) f.Text = frameTitle).Controls.OfType(Of MyComboBox).ToArray()
    End Function

    ''' <summary>Nothing claimed by shift cut, blip or anything else.</summary>
    Private Shared Sub resetShiftCut()
        With engineData
            .shiftCutUpChannel = 0
            .shiftCutDownChannel = 0
            .shiftCutUpOutputChannel = 0
            .blipChannel = 0
            .digitalInputType = New Byte(3) {}
            .digitalOutputType = New Byte(7) {}
        End With
        forms.frmShiftCut.loadData()
        Ui.messages.Clear()
    End Sub

    <Fact>
    Public Sub GearEnablesAndWindowsReachTheController()
        Ui.Run(Sub()
                   StartProgram()
                   Menu("Gear")
                   Dim gear As frmGear = forms.frmGear
                   engineData.gearChannel = 0
                   engineData.gearEnable = New Byte(1) {}
                   gear.loadData()
                   Dim third As CheckBox = Ui.Find(Of CheckBox)(gear, Function(c) c.Text = "3rd Gear")
                   Assert.False(third.Enabled)

                   Ui.Find(Of MyComboBox)(gear).SelectedIndex = 1
                   Assert.True(third.Enabled)
                   third.Checked = True
                   Ui.Find(Of CheckBox)(gear, Function(c) c.Text = "Reverse").Checked = True
                   ' Value #1 and #2 of each gear, in the order N, 1 .. 8, R.
                   Dim volts() As MyTextBox = gear.Controls.OfType(Of MyTextBox).ToArray()
                   volts(6).Text = "2.5"
                   Ui.Raise(volts(6), "OnLostFocus", EventArgs.Empty)
                   volts(7).Text = "4"
                   Ui.Raise(volts(7), "OnLostFocus", EventArgs.Empty)

                   engineData.gearChannel = 0
                   engineData.gearEnable = New Byte(1) {}
                   engineData.gearMinVolt = New Byte(9) {}
                   frmEthernet.readEngineData()
                   Assert.Equal(1, CInt(engineData.gearChannel))
                   Assert.Equal(New Byte() {2, 4}, engineData.gearEnable)
                   Assert.Equal(128, CInt(engineData.gearMinVolt(3)))

                   Sensor("gearBits", 130)
                   Dim live As String = String.Join(" ", gear.Controls.OfType(Of Label).Select(Function(l) l.Text))
                   Assert.Contains("Volt: 2.55", live)
                   Assert.Contains("Gear: 3", live)
                   gear.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub ACutTimeAndTheTypeReachTheController()
        Ui.Run(Sub()
                   StartProgram()
                   Menu("Shift Cut")
                   resetShiftCut()
                   ' The type, the delay, then the cut times.
                   Dim cut() As MyComboBox = combos(forms.frmShiftCut, "Up Shift Cut")
                   cut(2).SelectedIndex = 8
                   cut(0).SelectedIndex = 4
                   Assert.True(Ui.Find(Of MyTextBox)(forms.frmShiftCut).Visible)

                   engineData.shiftCutCutTimeIndex = New Byte(6) {}
                   engineData.shiftCutType = 0
                   frmEthernet.readEngineData()
                   Assert.Equal(8, CInt(engineData.shiftCutCutTimeIndex(0)))
                   Assert.Equal(4, CInt(engineData.shiftCutType))
                   cut(0).SelectedIndex = 0
                   forms.frmShiftCut.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub InputsAndOutputsOwnedElsewhereAreRefused()
        Ui.Run(Sub()
                   StartProgram()
                   Menu("Shift Cut")
                   Menu("Digital Inputs")
                   resetShiftCut()
                   Dim general() As MyComboBox = combos(forms.frmShiftCut, "General")
                   general(1).SelectedIndex = 1
                   Assert.Equal("Down Shift", Ui.Find(Of simpleGrid)(forms.frmDigitalInput)(1, 0).Value)
                   general(0).SelectedIndex = 1
                   Assert.Equal({"This input is already in use!"}, Ui.messages)
                   Assert.Equal(0, CInt(engineData.shiftCutUpChannel))
                   ' A refused pick keeps the channel set before it, and its input.
                   general(0).SelectedIndex = 2
                   general(0).SelectedIndex = 1
                   general(1).SelectedIndex = 2
                   Assert.Equal(3, Ui.messages.Count)
                   Assert.Equal({2, 1}, {CInt(engineData.shiftCutUpChannel), CInt(engineData.shiftCutDownChannel)})
                   Assert.Equal({DIGITAL_INPUT_TYPE_DOWN_SHIFT, DIGITAL_INPUT_TYPE_UP_SHIFT}, engineData.digitalInputType.Take(2))
                   general(0).SelectedIndex = 0

                   Ui.messages.Clear()
                   engineData.digitalOutputType(4) = DIGITAL_OUTPUT_TYPE_BOOST_PWM
                   Dim up() As MyComboBox = combos(forms.frmShiftCut, "Up Shift Actuator")
                   up(0).SelectedIndex = 5
                   Assert.Equal({"This output is already in use!"}, Ui.messages)
                   Assert.Equal(0, CInt(engineData.shiftCutUpOutputChannel))
                   Assert.Equal(0, up(0).SelectedIndex)

                   ' A blip output is claimed, and released again with None.
                   Dim blip() As MyComboBox = combos(forms.frmShiftCut, "Down Shift Blip")
                   blip(0).SelectedIndex = 6
                   Assert.Equal(DIGITAL_OUTPUT_TYPE_BLIP, engineData.digitalOutputType(5))
                   blip(0).SelectedIndex = 0
                   Assert.Equal(0, CInt(engineData.blipChannel))
                   Assert.Equal(DIGITAL_OUTPUT_TYPE_OFF, engineData.digitalOutputType(5))
                   Assert.Equal(0, blip(0).SelectedIndex)

                   general(1).SelectedIndex = 0
                   forms.frmDigitalInput.Close()
                   forms.frmShiftCut.Close()
               End Sub)
    End Sub

End Class
