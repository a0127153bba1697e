''' <summary>
''' The Boost Control window, opened from the main menu, against the controller stand-in.
''' </summary>
Public Class BoostTests

    ''' <summary>
    ''' Runs StartProgram, opens the window through its main menu item, and returns the frmBoost
    ''' instance that the helpers below search.
    ''' </summary>
    Private Shared Function boostWindow() As frmBoost
        StartProgram()
        Menu("Boost Control")
        Return forms.frmBoost
    End Function

    Private Shared Function frame(ByVal title As String) As MyFrameBox
        ' Find searches depth first and returns the first match, or Nothing when no frame has this
        ' caption.
        Return Ui.Find(Of MyFrameBox)(forms.frmBoost, Function(f) f.Text = title)
    End Function

    Private Shared Function table(ByVal title As String) As MyOtherDataGridView
        ' The first grid found inside the frame, so each frame's table must come before any other
        ' grid it contains.
        Return Ui.Find(Of MyOtherDataGridView)(frame(title))
    End Function

    Private Shared Function channelCombo() As MyComboBox
        Return Ui.Find(Of MyComboBox)(frame("Setup"))
    End Function

    Private Shared Function enableCheck() As CheckBox
        Return Ui.Find(Of CheckBox)(forms.frmBoost, Function(c) c.Text = "Enable")
    End Function

    ''' <summary>Types text into a cell as a user does: begins the edit, types and leaves it.</summary>
    Private Shared Sub typeInto(ByVal grid As MyOtherDataGridView, ByVal col As Integer, ByVal row As Integer, ByVal text As String)
        ' BeginEdit acts on the current cell, so the cell is made current first. EndEdit then
        ' commits the text as leaving the cell would, and Pump lets the handlers and any message
        ' box run.
        grid.CurrentCell = grid(col, row)
        grid.BeginEdit(True)
        grid.EditingControl.Text = text
        grid.EndEdit()
        Ui.Pump(50)
    End Sub

    ''' <summary>Boost control off, no channel, every output free.</summary>
    Private Shared Sub reset()
        engineData.bcEnable = 0
        engineData.bcChannel = 0
        engineData.digitalOutputType = New Byte(7) {}
        engineData.bcRpmArray = New Int16() {1000, 2000, 3000, 4000, 5000, 6000}
        engineData.bcBoostArray = New Int16() {200, 160, 120, 80, 40, 0}
        ' Writes these values out through frmEthernet, so that a later readEngineData brings them
        ' back.
        frmEthernet.writeBoost()
        frmEthernet.WriteDigitalArrays()
        forms.frmBoost.UpdateText()
        ' Clears the list so that each test counts only its own message boxes.
        Ui.messages.Clear()
    End Sub

    <Fact>
    Public Sub AutoFillOfTheRpmAxisReachesTheController()
        Ui.Run(Sub()
                   boostWindow()
                   reset()
                   Dim boxes() As MyTextBox = frame("Auto Fill").Controls.OfType(Of MyTextBox).ToArray()
                   ' The first box is the maximum and the second the minimum, as the refusal below
                   ' shows. Six columns from 1500 to 6500 step by (6500 - 1500) / 5 = 1000, which
                   ' puts column 2 at 3500.
                   boxes(0).Text = "6500"
                   boxes(1).Text = "1500"
                   Ui.Find(Of Button)(frame("Auto Fill"), Function(b) b.Text = "RPM").PerformClick()
                   Assert.Equal("3500", table("RPM")(2, 0).Value)

                   engineData.bcRpmArray = New Int16(5) {}
                   frmEthernet.readEngineData()
                   Assert.Equal(New Int16() {1500, 2500, 3500, 4500, 5500, 6500}, engineData.bcRpmArray)

                   boxes(1).Text = "7000"
                   Ui.Find(Of Button)(frame("Auto Fill"), Function(b) b.Text = "RPM").PerformClick()
                   ' A minimum of 7000 above the maximum of 6500 is refused with one message.
                   Assert.Equal({"min must be less than max"}, Ui.messages)
               End Sub)
    End Sub

    <Fact>
    Public Sub AnAxisValueOutOfOrderIsRefused()
        Ui.Run(Sub()
                   boostWindow()
                   reset()
                   ' 500 at column 2 would fall below column 1's 2000. It is refused, and both the
                   ' array and the cell keep 3000.
                   typeInto(table("RPM"), 2, 0, "500")
                   Assert.Equal({"RPM axis must be increasing"}, Ui.messages)
                   Assert.Equal(3000S, engineData.bcRpmArray(2))
                   Assert.Equal("3000", table("RPM")(2, 0).Value)

                   ' Far below the range, the last boost entry is held at -3000 psi, still decreasing.
                   Ui.messages.Clear()
                   typeInto(table("Boost (psi)"), 0, 5, "-5000")
                   Assert.Empty(Ui.messages)
                   ' Boost is stored in tenths of a psi, so -3000 psi is stored as -30000.
                   Assert.Equal(-30000S, engineData.bcBoostArray(5))

                   ' Text that is no number keeps the stored value.
                   engineData.bcTpsArray = New Int16() {800, 500, 0}
                   forms.frmBoost.UpdateText()
                   typeInto(table("Boost (psi)"), 0, 0, "abc")
                   typeInto(table("TPS (%)"), 0, 0, "abc")
                   Assert.Empty(Ui.messages)
                   Assert.Equal(200S, engineData.bcBoostArray(0))
                   Assert.Equal(800S, engineData.bcTpsArray(0))
               End Sub)
    End Sub

    <Fact>
    Public Sub EscLeavesATableEditWithoutWriting()
        Ui.Run(Sub()
                   boostWindow()
                   reset()
                   Dim grid As MyOtherDataGridView = table("Open Loop Duty Cycle (%)")
                   ' Duty cycle is also stored in tenths: 42 % is stored as 420.
                   typeInto(grid, 1, 1, "42")
                   Assert.Equal(420S, engineData.bcOpenLoopSetPoint(1, 1))

                   grid.CurrentCell = grid(1, 1)
                   grid.BeginEdit(True)
                   grid.EditingControl.Text = "77"
                   ' ProcessCmdKey is protected, so it is called through reflection with an empty
                   ' Message to simulate Escape. The flag it sets must stop the EndEdit below from
                   ' storing 77.
                   grid.GetType().GetMethod("ProcessCmdKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, {New Message(), Keys.Escape})
                   Assert.True(grid.myEscKeyPressedFlag)
                   grid.EndEdit()
                   Assert.Equal(420S, engineData.bcOpenLoopSetPoint(1, 1))
               End Sub)
    End Sub

    <Fact>
    Public Sub AChannelWhoseOutputIsInUseIsRefused()
        Ui.Run(Sub()
                   boostWindow()
                   reset()
                   engineData.digitalOutputType(2) = DIGITAL_OUTPUT_TYPE_UP_SHIFTER
                   ' Combo index n selects digitalOutputType(n - 1), with 0 meaning no channel.
                   ' Index 3 is output 2, which the up shifter holds, so the choice is refused and
                   ' both the combo and bcChannel go back to 0.
                   channelCombo().SelectedIndex = 3
                   Assert.Equal({"This Output is Currently being used!"}, Ui.messages)
                   Assert.Equal(0, CInt(engineData.bcChannel))
                   Assert.Equal(0, channelCombo().SelectedIndex)
               End Sub)
    End Sub

    <Fact>
    Public Sub EnableClaimsTheOutputAndTicksTheMenu()
        Ui.Run(Sub()
                   boostWindow()
                   reset()
                   ' The Digital Outputs window is opened first, so that its grid shows the new
                   ' use of output 1 (combo index 2).
                   Menu("Digital Outputs")
                   channelCombo().SelectedIndex = 2
                   enableCheck().Checked = True
                   Assert.Equal(DIGITAL_OUTPUT_TYPE_BOOST_PWM, engineData.digitalOutputType(1))
                   Assert.True(Ui.MenuItem(forms.frmMain, "Boost Control").Checked)
                   Assert.Equal("Boost PWM", Ui.Find(Of simpleGrid)(forms.frmDigitalOutput)(1, 1).Value)
                   engineData.digitalOutputType = New Byte(7) {}
                   frmEthernet.readEngineData()
                   Assert.Equal(DIGITAL_OUTPUT_TYPE_BOOST_PWM, engineData.digitalOutputType(1))

                   enableCheck().Checked = False
                   Assert.Equal(DIGITAL_OUTPUT_TYPE_OFF, engineData.digitalOutputType(1))
                   Assert.False(Ui.MenuItem(forms.frmMain, "Boost Control").Checked)
                   ' Closed so that later tests do not start with this window open.
                   forms.frmDigitalOutput.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub ARightClickKeepsTheCellsForInterpolateByRow()
        Ui.Run(Sub()
                   boostWindow()
                   reset()
                   Dim grid As MyOtherDataGridView = table("Open Loop Duty Cycle (%)")
                   ' Ends of row 0 are set to 10 and 50, stored as 100 and 500.
                   typeInto(grid, 0, 0, "10")
                   typeInto(grid, 4, 0, "50")
                   grid.Focus()
                   grid.ClearSelection()
                   For col As Integer = 0 To 4
                       grid(col, 0).Selected = True
                   Next
                   Dim cell As Rectangle = grid.GetCellDisplayRectangle(2, 0, False)
                   ' The right click lands inside the selection. The selection must survive it, so
                   ' that interpolation fills the whole row in steps of (500 - 100) / 4 = 100.
                   Ui.Raise(grid, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, cell.X + 5, cell.Y + 5, 0))
                   forms.frmBoost.gridMenuStrip.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = "Interpolate by Row").PerformClick()

                   engineData.bcOpenLoopSetPoint = New Int16(5, 5) {}
                   frmEthernet.readEngineData()
                   Assert.Equal({100S, 200S, 300S, 400S, 500S}, Enumerable.Range(0, 5).Select(Function(c) engineData.bcOpenLoopSetPoint(c, 0)))
               End Sub)
    End Sub

    <Fact>
    Public Sub ColouredTablesRepaintAtOnce()
        Ui.Run(Sub()
                   boostWindow()
                   reset()
                   channelCombo().SelectedIndex = 1
                   enableCheck().Checked = True
                   Dim repainted As New List(Of String)
                   ' Invalidated fires when a table is marked for repainting. Here it records
                   ' which tables repaint at once after a live value or a mode change.
                   AddHandler table("Open Loop Duty Cycle (%)").Invalidated, Sub() repainted.Add("duty")
                   AddHandler table("Target Boost Table (psi)").Invalidated, Sub() repainted.Add("target")
                   Sensor("rpm", 4500)
                   Assert.Contains("duty", repainted)

                   Dim closedLoop As CheckBox = Ui.Find(Of CheckBox)(forms.frmBoost, Function(c) c.Text = "Closed Loop Enable")
                   closedLoop.Checked = True
                   Assert.Contains("target", repainted)
                   ' Closed loop and boost control are turned back off, since this state carries
                   ' into the next test.
                   closedLoop.Checked = False
                   enableCheck().Checked = False
               End Sub)
    End Sub

    <Fact>
    Public Sub LiveValuesShowAndMarkTheDutyCells()
        Ui.Run(Sub()
                   boostWindow()
                   reset()
                   Dim data As simpleGrid = Ui.Find(Of simpleGrid)(forms.frmBoost)
                   Sensor("bcState", 4)
                   Assert.Equal("Disabled", data(1, 0).Value)

                   channelCombo().SelectedIndex = 1
                   enableCheck().Checked = True
                   Sensor("rpm", 2500)
                   Sensor("boost", 100)
                   Assert.Equal("Control", data(1, 0).Value)
                   ' A raw boost of 100 shows as 10.0 psi, and rpm shows unscaled in row 5.
                   Assert.Equal("10.0", data(1, 1).Value)
                   Assert.Equal("2500", data(1, 5).Value)
                   ' 2500 RPM lies between columns 1 and 2; 10 psi between boost rows 2 (12) and 3 (8).
                   Dim grid As MyOtherDataGridView = table("Open Loop Duty Cycle (%)")
                   For Each cell As DataGridViewCell In {grid(1, 2), grid(1, 3), grid(2, 2), grid(2, 3)}
                       Assert.Equal(Color.Red, cell.Style.BackColor)
                   Next
                   ' A cell just outside the four that surround the operating point must not be
                   ' marked.
                   Assert.NotEqual(Color.Red, grid(3, 3).Style.BackColor)
                   enableCheck().Checked = False
               End Sub)
    End Sub

End Class
