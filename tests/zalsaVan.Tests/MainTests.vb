''' <summary>
''' The main window: its menu, the polling of the controller, and leaving the program.
''' </summary>
Public Class MainTests

    <Fact>
    Public Sub EveryMenuItemOpensItsWindow()
        Ui.Run(Sub()
                   StartProgram()
                   Dim windows As New Dictionary(Of String, Form) From {
                       {"Boost Control", forms.frmBoost}, {"Gear", forms.frmGear}, {"Shift Cut", forms.frmShiftCut},
                       {"VDM Data", forms.frmVdmData}, {"Real Time Plot", forms.frmRtp}, {"Digital Inputs", forms.frmDigitalInput},
                       {"Digital Outputs", forms.frmDigitalOutput}, {"3D Graph", forms.frm3dGraph}}
                   For Each window As KeyValuePair(Of String, Form) In windows
                       Menu(window.Key)
                       Assert.True(window.Value.Visible, window.Key)
                   Next
                   Assert.Equal({"Input 1", "Input 2", "Input 3", "Input 4"}, Ui.Find(Of simpleGrid)(forms.frmDigitalInput).Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(0).Value))

                   ' Exit really closes every window.
                   Ui.MenuItem(forms.frmMain, "Exit").PerformClick()
                   Ui.Pump(100)
                   Assert.All(windows.Values, Sub(w) Assert.True(w.IsDisposed))
               End Sub)
    End Sub

    <Fact>
    Public Sub AControllerComingBackIsReadAgain()
        Ui.Run(Sub()
                   StartProgram()
                   Menu("Gear")
                   engineData.gearChannel = 2
                   frmEthernet.writeGear()
                   engineData.gearChannel = 0
                   forms.frmGear.loadData()

                   StopStandIn()
                   Ui.Pump(600)
                   Assert.False(ecuOnline)
                   StartStandIn()
                   Ui.Pump(600)
                   Assert.True(ecuOnline)
                   Assert.Equal(2, CInt(engineData.gearChannel))
                   Assert.Equal(2, Ui.Find(Of MyComboBox)(forms.frmGear).SelectedIndex)
                   forms.frmGear.Close()
               End Sub)
    End Sub

End Class
