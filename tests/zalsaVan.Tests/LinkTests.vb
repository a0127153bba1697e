''' <summary>
''' The link to the controller (frmEthernet) against the stand-in.
''' </summary>
Public Class LinkTests

    <Fact>
    Public Sub AWrittenBlockReadsBackFromTheController()
        Ui.Run(Sub()
                   StartProgram()
                   engineData.bcBoostArray = {300, 250, 200, 150, 100, -50}
                   engineData.bcOpenLoopSetPoint(2, 3) = 456
                   Assert.True(frmEthernet.writeBoost())

                   engineData.bcBoostArray = New Int16(5) {}
                   engineData.bcOpenLoopSetPoint = New Int16(5, 5) {}
                   frmEthernet.readEngineData()

                   Assert.Equal(New Int16() {300, 250, 200, 150, 100, -50}, engineData.bcBoostArray)
                   Assert.Equal(456S, engineData.bcOpenLoopSetPoint(2, 3))
               End Sub)
    End Sub

    <Fact>
    Public Sub ALiveValueArrivesInDisplayUnits()
        Ui.Run(Sub()
                   StartProgram()
                   Sensor("boost", 120)
                   Assert.True(ecuOnline)
                   Assert.Equal(12.0!, realTimeData.boostUnits)

                   engineData.systemPressureType = 1
                   Try
                       frmEthernet.readRealTimeData()
                       Assert.Equal(82.7, realTimeData.boostUnits, 1)
                   Finally
                       engineData.systemPressureType = 0
                   End Try
               End Sub)
    End Sub

    <Fact>
    Public Sub WithoutTheControllerWritesFailAndTheProgramIsOffline()
        Ui.Run(Sub()
                   StartProgram()
                   StopStandIn()
                   Try
                       Assert.False(frmEthernet.writeBoost())
                       Ui.Pump(600)
                       Assert.False(ecuOnline)
                       Assert.StartsWith("Offline", forms.frmMain.Controls.OfType(Of StatusStrip).Single().Items(0).Text)
                   Finally
                       StartStandIn()
                   End Try
                   Ui.Pump(600)
                   Assert.True(ecuOnline)
               End Sub)
    End Sub

End Class
