Imports System.Reflection

''' <summary>
''' The VDM Data and Real Time Plot windows, opened from the main menu, against the stand-in.
''' </summary>
Public Class VdmRtpTests

    Private Shared Function privateField(ByVal target As Object, ByVal name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Public).GetValue(target)
    End Function

    <Fact>
    Public Sub LiveVdmValuesShowInTheGrid()
        Ui.Run(Sub()
                   StartProgram()
                   Menu("VDM Data")
                   Dim grid As DataGridView = forms.frmVdmData.dataGrid
                   Sensor("vdmAccelX", 1500)
                   Sensor("vdmYawRateZ1", -255)
                   Sensor("vdmGpsValid", 0)
                   Assert.Equal("1.50", grid(1, 1).Value)
                   Assert.Equal("-25.50", grid(2, 7).Value)
                   Assert.Equal("--", grid(1, 11).Value)

                   Sensor("vdmGpsLatitude", 515000000)
                   Sensor("vdmGpsMonth", 3)
                   Sensor("vdmGpsDay", 5)
                   Sensor("vdmGpsYear", 2026)
                   Sensor("vdmGpsValid", 1)
                   Assert.Equal("51.500000", grid(1, 11).Value)
                   Assert.Equal("3/05/2026", grid(1, 16).Value)
                   Sensor("vdmGpsValid", 0)
                   forms.frmVdmData.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub AStartedPlotSamplesTheLiveValues()
        Ui.Run(Sub()
                   StartProgram()
                   Menu("Real Time Plot")
                   Sensor("rpm", 4321)
                   Dim start As Button = Ui.Find(Of Button)(forms.frmRtp, Function(b) b.Text = "Start")
                   start.PerformClick()
                   Ui.Pump(500)
                   start.PerformClick()
                   Dim graph As Object = privateField(forms.frmRtp, "graphData")
                   Assert.True(CInt(privateField(graph, "indexEnd")) > 0)
                   ' The first plot's first row is RPM.
                   Assert.Equal(4321.0!, CType(privateField(graph, "yRaw"), Single(,,))(1, 0, 0))
                   forms.frmRtp.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub TheTimeRangesAndIncludeGridLieInsideTheOpenedWindow()
        Ui.Run(Sub()
                   StartProgram()
                   Menu("Real Time Plot")
                   Dim boxes() As ButtonBase = forms.frmRtp.Controls.OfType(Of ButtonBase).ToArray()
                   Assert.Equal(5, boxes.Length)
                   For Each box As ButtonBase In boxes
                       Assert.InRange(box.Right, 0, forms.frmRtp.ClientSize.Width)
                   Next
                   forms.frmRtp.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub TheSetupDialogRefusesLimitsOutOfOrder()
        Ui.Run(Sub()
                   StartProgram()
                   Dim dialog As New frmRtpSetup(New rtpDataType With {.max = 100, .min = 0, .name = "RPM", .formatStr = "F0"})
                   dialog.Show()
                   Dim boxes() As MyTextBox = dialog.Controls.OfType(Of MyTextBox).ToArray()
                   Ui.messages.Clear()
                   boxes(0).Text = "-5"
                   Ui.Raise(boxes(0), "OnLostFocus", EventArgs.Empty)
                   boxes(1).Text = "100"
                   Ui.Raise(boxes(1), "OnLostFocus", EventArgs.Empty)
                   Assert.Equal({"Max needs to be greater than min!", "Min needs to be less than max!"}, Ui.messages)
                   Assert.Equal("100", boxes(0).Text)
                   Assert.Equal("0", boxes(1).Text)

                   boxes(0).Text = "8000"
                   Ui.Raise(boxes(0), "OnLostFocus", EventArgs.Empty)
                   Assert.Equal(8000.0!, dialog.myData.max)
                   dialog.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub TheCursorIntervalStaysRightOnceThePlotScrolls()
        Ui.Run(Sub()
                   StartProgram()
                   Menu("Real Time Plot")
                   Dim rtp As frmRtp = forms.frmRtp
                   Ui.Find(Of Button)(rtp, Function(b) b.Text = "Start").PerformClick()
                   rtp.Timer1.Enabled = False
                   ' 180 ticks of 0.1 s: the 151 samples of the 15 s range are filled, then scrolled.
                   For tick As Integer = 0 To 179
                       realTimeData.timeCounter = CUShort(tick * 80)
                       Ui.Raise(rtp.Timer1, "OnTick", EventArgs.Empty)
                   Next
                   ' Cursors A and B sit 10 samples apart.
                   Assert.Equal("Interval A->B: 1.00", Ui.Find(Of Label)(rtp, Function(l) l.Text.StartsWith("Interval")).Text)
                   ' The 5 s range then draws its own 51 samples only.
                   Ui.Find(Of RadioButton)(rtp, Function(r) r.Text = "5").Checked = True
                   Ui.Raise(rtp.Timer1, "OnTick", EventArgs.Empty)
                   Assert.Equal(50, CInt(privateField(privateField(rtp, "graphData"), "indexEnd")))
                   Ui.Find(Of Button)(rtp, Function(b) b.Text = "Stop").PerformClick()
                   Ui.Find(Of RadioButton)(rtp, Function(r) r.Text = "15").Checked = True
                   rtp.Close()
               End Sub)
    End Sub

End Class
