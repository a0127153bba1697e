Option Explicit On

Module frmGlobal

    Public Const SOFTWARE_VERSION_MAJOR As Integer = 1
    Public Const SOFTWARE_VERSION_MINOR As Integer = 0
    Public Const SOFTWARE_VERSION_BUILD As Integer = 1
    Public versionString As String = CStr(SOFTWARE_VERSION_MAJOR) & "." & padZeros(SOFTWARE_VERSION_MINOR, 2) & "." & padZeros(SOFTWARE_VERSION_BUILD, 2)

    Public fontSize8 = 8.0!
    Public fontSize10 = 10.0!
    Public LabelToTextBoxOffset As Integer = 3
    Public DISABLE_COLOR As Color = Color.LightGray

    ''' <summary>
    ''' Window numbers index saveWindow; each form keeps its own number.
    ''' </summary>
    Public Const NUMBER_OF_WINDOWS As Integer = 101
    Public Const frmMainWindowNumber As Integer = 0
    Public Const frm3dGraphWindowNumber As Integer = 96
    Public Const frmRtpWindowNumber As Integer = 101

    Public overrideDisposeFlag As Boolean
    Public saveWindow(NUMBER_OF_WINDOWS) As windowType
    Public windowWithFocus As Integer

    ' Controller and ETC state
    Public ecuOnline As Boolean
    ''' <summary>
    ''' While True the main timer leaves the link to the controller alone (firmware update).
    ''' </summary>
    Public ecuUpdateCodeFlag As Boolean
    Public dataChangedFlag As Boolean
    Public etcFoundFlag As Boolean
    Public etcBootLoadModeFlag As Boolean
    Public etcProcessorMode As Byte
    Public etcVersionMajor As Byte
    Public etcVersionMinor As Byte
    Public etcVersionBuild As Byte
    Public etcVersionBuildSub As Byte
    Public etcVersionString As String = ""
    Public etcFirmwareUpdateFileName As String = ""

    Public engineData As engineDataType
    Public realTimeData As realTimeDataType

    Public Const DIGITAL_INPUT_TYPE_OFF As Byte = 0
    Public Const DIGITAL_INPUT_TYPE_UP_SHIFT As Byte = 1
    Public Const DIGITAL_INPUT_TYPE_DOWN_SHIFT As Byte = 2
    Public digitalInputTypeArray() As String = {"Off", "Up Shift", "Down Shift"}

    Public Const DIGITAL_OUTPUT_TYPE_OFF As Byte = 0
    Public Const DIGITAL_OUTPUT_TYPE_BOOST_PWM As Byte = 1
    Public Const DIGITAL_OUTPUT_TYPE_UP_SHIFTER As Byte = 2
    Public Const DIGITAL_OUTPUT_TYPE_DOWN_SHIFTER As Byte = 3
    Public Const DIGITAL_OUTPUT_TYPE_BLIP As Byte = 4
    Public digitalOutputTypeArray() As String = {"Off", "Boost PWM", "Up Shifter", "Down Shifter", "Blip"}

    Public Const BOOST_CHANNEL_NONE As Byte = 0

    ' Combo lists, item 0 first. Output channel N is digitalOutputType(N - 1) and input channel N
    ' is digitalInputType(N - 1).
    Public boostChannelArray() As String = {"None", "Output 1", "Output 2", "Output 3", "Output 4", "Output 5", "Output 6", "Output 7", "Output 8"}
    Public shiftCutOutputChannelArray() As String = boostChannelArray
    Public blipOutputChannelArray() As String = boostChannelArray
    Public shiftCutInputChannelArray() As String = {"None", "Input 1", "Input 2", "Input 3", "Input 4"}
    Public gearSensorChannelArray() As String = {"None", "Analog 1", "Analog 2", "Analog 3", "Analog 4"}
    Public filterTypeArray() As String = {"None", "Light", "Medium", "Heavy"}
    Public pwmFrequencyArray() As String = {"10", "15", "20", "25", "30", "40", "50", "100"}
    ''' <summary>
    ''' Index 4 is the fixed ignition angle type; frmShiftCut shows the angle box only for it.
    ''' </summary>
    Public shiftCutTypeArray() As String = {"Spark Cut", "Fuel Cut", "Spark and Fuel Cut", "Spark Retard", "Fixed Ignition Angle"}
    ''' <summary>
    ''' The order follows frmRtp.getData.
    ''' </summary>
    Public rtpItemArray() As String = {"None", "RPM", "TPS", "MAP", "Lambda 1", "Lambda 2", "Lambda Target", "ETC TPS Target", "VVT Cam 1 Angle", "VVT Cam 1 Target"}

    ' Real time plot setup, one entry a combo (plot * 4 + row).
    Public rtpChannel(15) As Integer
    Public rtpMax(15) As Single
    Public rtpMin(15) As Single
    Public rtpGridFlag As Boolean

    Sub InitData()

        With engineData
            ReDim .bcOpenLoopSetPoint(5, 5)
            ReDim .bcClosedLoopSetPoint(5, 2)
            ReDim .bcRpmArray(5)
            ReDim .bcBoostArray(5)
            ReDim .bcTpsArray(2)
            ReDim .gearEnable(1)
            ReDim .gearMinVolt(9)
            ReDim .gearMaxVolt(9)
            ReDim .shiftCutCutTimeIndex(6)
            ReDim .digitalInputType(3)
            ReDim .digitalOutputType(7)
        End With

        ' The first combo of each plot starts with a channel, so no plot starts collapsed.
        Dim i As Integer
        For i = 0 To 3
            rtpChannel(i * 4) = i + 1
        Next
        For i = 0 To UBound(rtpChannel)
            pickRtpDefaultMaxMin(rtpChannel(i), rtpMax(i), rtpMin(i))
        Next

        SetWindowPositions()
        SetupUnits()

    End Sub

    Sub SetWindowPositions()
        Dim u As Integer

        For u = 0 To NUMBER_OF_WINDOWS
            saveWindow(u).top = 50 + 20 * (u Mod 10)
            saveWindow(u).left = 50 + 20 * (u Mod 10)
            saveWindow(u).width = 400
            saveWindow(u).height = 400
            saveWindow(u).windowState = FormWindowState.Normal
        Next
        ' Low enough that Get Help, centred on the main window, keeps its title bar on the screen.
        saveWindow(frmMainWindowNumber).top = 160
        saveWindow(frmMainWindowNumber).left = 30
        saveWindow(frmMainWindowNumber).width = 600
        saveWindow(frmMainWindowNumber).height = 120
        saveWindow(frm3dGraphWindowNumber).width = 500
        saveWindow(frm3dGraphWindowNumber).height = 450
        ' Wide enough for the time ranges and "Include Grid" right of the fixed labels.
        saveWindow(frmRtpWindowNumber).width = 950
        saveWindow(frmRtpWindowNumber).height = 450

    End Sub

    ''' <summary>
    ''' systemPressureType 1 shows MAP in kPa, anything else in psi.
    ''' </summary>
    Sub SetupUnits()
        With realTimeData
            .rpm.format = "F0" : .rpm.unit = "RPM"
            .tps.format = "F1" : .tps.unit = "%"
            If engineData.systemPressureType = 1 Then
                .map.format = "F0" : .map.unit = "kPa"
            Else
                .map.format = "F1" : .map.unit = "psi"
            End If
            .lambda1.format = "F2" : .lambda1.unit = "Lambda"
            .lambda2.format = "F2" : .lambda2.unit = "Lambda"
            .lambdaControlDesiredLambda.format = "F2" : .lambdaControlDesiredLambda.unit = "Lambda"
            .vdmAccelX.format = "F2" : .vdmAccelX.unit = "g"
            .vdmAccelY.format = "F2" : .vdmAccelY.unit = "g"
            .vdmAccelZ.format = "F2" : .vdmAccelZ.unit = "g"
            .vdmYawRateX.format = "F1" : .vdmYawRateX.unit = "deg/s"
            .vdmYawRateY.format = "F1" : .vdmYawRateY.unit = "deg/s"
            .vdmYawRateZ.format = "F1" : .vdmYawRateZ.unit = "deg/s"
        End With
    End Sub

    ''' <summary>
    ''' Default plot range of each rtpItemArray item.
    ''' </summary>
    Sub pickRtpDefaultMaxMin(ByVal item As Integer, ByRef max As Single, ByRef min As Single)
        Select Case item
            Case 1
                max = 8000 : min = 0
            Case 2, 7
                max = 100 : min = 0
            Case 3
                If engineData.systemPressureType = 1 Then
                    max = 250 : min = 0
                Else
                    max = 30 : min = 0
                End If
            Case 4, 5, 6
                max = 1.5 : min = 0.5
            Case 8, 9
                max = 50 : min = -50
            Case Else
                max = 1 : min = 0
        End Select
    End Sub

    ' Conversions between display units and the controller's units. Pressure shows in psi, or in
    ' kPa when systemPressureType is 1; speed in mph, or km/h when systemDistanceType is not 0.
    Function kpa2psi(ByVal x As Single) As Single
        Return x * 0.145038
    End Function

    Function psi2kpa(ByVal x As Single) As Single
        Return x / 0.145038
    End Function

    ''' <summary>
    ''' 10 counts per psi.
    ''' </summary>
    Function PressureToEcuUnits(ByVal pressure As Single) As Int16
        If engineData.systemPressureType = 1 Then
            pressure = kpa2psi(pressure)
        End If
        Return CShort(pressure * 10)
    End Function

    Function EcuUnitsToPressure(ByVal x As Int16) As Single
        Dim psi As Single = x / 10
        If engineData.systemPressureType = 1 Then
            Return psi2kpa(psi)
        End If
        Return psi
    End Function

    ''' <summary>
    ''' 10 counts per % duty.
    ''' </summary>
    Function PwmToEcuUnits(ByVal x As Single) As Int16
        Return CShort(x * 10)
    End Function

    Function EcuUnitsToPwm(ByVal x As Int16) As Single
        Return x / 10
    End Function

    ''' <summary>
    ''' 10 counts per %.
    ''' </summary>
    Function PercentToEcuUnits(ByVal x As Single) As Int16
        Return CShort(x * 10)
    End Function

    Function EcuUnitsToPercent(ByVal x As Int16) As Single
        Return x / 10
    End Function

    ''' <summary>
    ''' 10 counts per mph.
    ''' </summary>
    Function speedToEcuUnits(ByVal x As Single) As UInt16
        If engineData.systemDistanceType <> 0 Then
            x = x / 1.609344
        End If
        Return CUShort(x * 10)
    End Function

    Function ecuUnitsToSpeed(ByVal x As Integer) As Single
        Dim mph As Single = x / 10
        If engineData.systemDistanceType <> 0 Then
            Return mph * 1.609344
        End If
        Return mph
    End Function

    ''' <summary>
    ''' 2 counts per degree from -20 degrees, so -20 is 0 and 50 is 140.
    ''' </summary>
    Function IgnitionAngleToEcuUnits(ByVal angle As Single) As Byte
        Return CByte((angle + 20) * 2)
    End Function

    Function EcuUnitsToIgnitionAngle(ByVal x As Byte) As Single
        Return x / 2 - 20
    End Function

    Function hex1(ByVal x As Byte) As String
        Return Right("0" & Hex(x), 2)
    End Function

    ''' <summary>
    ''' The first enabled gear (N, 1 to 8, R) whose window holds gearBits: with #1 &lt; #2 the
    ''' voltage must lie between them, with #1 &gt; #2 outside them.
    ''' </summary>
    Function computeGearString() As String
        Dim names() As String = {"N", "1", "2", "3", "4", "5", "6", "7", "8", "R"}
        Dim i As Integer
        Dim enabled As Boolean
        Dim v1, v2, x As Byte

        x = realTimeData.gearBits
        For i = 0 To 9
            Select Case i
                Case 0
                    enabled = (engineData.gearEnable(0) And 1) <> 0
                Case 9
                    enabled = (engineData.gearEnable(0) And 2) <> 0
                Case Else
                    enabled = (engineData.gearEnable(1) And CByte(2 ^ (i - 1))) <> 0
            End Select
            v1 = engineData.gearMinVolt(i)
            v2 = engineData.gearMaxVolt(i)
            If enabled Then
                If (v1 < v2 And v1 < x And x < v2) Or (v1 > v2 And (v1 < x Or v2 > x)) Then
                    Return names(i)
                End If
            End If
        Next
        Return "--"
    End Function

    ''' <summary>
    ''' Refreshes the shown windows that list which job owns each digital output.
    ''' </summary>
    Sub updateAllFormsWithDigitalOutputs()
        If frmBoost.Visible Then
            frmBoost.UpdateText()
        End If
        If frmShiftCut.Visible Then
            frmShiftCut.loadData()
        End If
        If frmDigitalOutput.Visible Then
            frmDigitalOutput.UpdateForm()
        End If
    End Sub

    ''' <summary>
    ''' Left-pads the whole number to at least length digits, e.g. padZeros(1, 2) gives "01".
    ''' </summary>
    Function padZeros(ByVal num As Byte, ByVal length As Integer) As String

        Dim s1 As String
        Dim u As Integer

        s1 = Format(num, "F0")
        For u = (Len(s1) + 1) To length
            s1 = "0" & s1
        Next
        padZeros = s1

    End Function

End Module

Public Enum myMsgBoxType
    Ok
    Critical
    YesNo
End Enum
Public Enum myMsgBoxAnswer
    Ok
    Yes
    No
End Enum

Public Structure windowType
    Dim top As Integer
    Dim left As Integer
    Dim width As Integer
    Dim height As Integer
    Dim windowState As FormWindowState
    Dim open As Boolean
End Structure

''' <summary>
''' The controller's settings in its own units. frmEthernet sends and reads them in blocks, each
''' block's fields in the order declared here.
''' </summary>
Public Structure engineDataType
    ' Block 1: boost control
    Dim bcEnable As Byte
    Dim bcClosedLoopEnable As Byte
    Dim bcChannel As Byte
    Dim bcFilterType As Byte
    Dim bcSpeedEnable As Byte
    Dim bcMaxDuty As Int16
    Dim bcActivatePressure As Int16
    Dim bcOverBoostOffset As Int16
    Dim bcControlDeadband As Int16
    Dim bcQuickSpoolOffset As Int16
    Dim bcControlGainP As UInt16
    Dim bcControlGainI As UInt16
    Dim bcControlGainD As UInt16
    Dim bcMinSpeed As Int16
    Dim bcMaxSpeed As Int16
    Dim bcMinComp As Int16
    Dim bcMaxComp As Int16
    ''' <summary>(RPM index, boost index)</summary>
    Dim bcOpenLoopSetPoint(,) As Int16
    ''' <summary>(RPM index, TPS index)</summary>
    Dim bcClosedLoopSetPoint(,) As Byte
    Dim bcRpmArray() As Int16
    Dim bcBoostArray() As Int16
    Dim bcTpsArray() As Int16

    ' Block 2: gear, shift cut, auto shift and blip
    Dim gearChannel As Byte
    Dim gearEnable() As Byte
    Dim gearMinVolt() As Byte
    Dim gearMaxVolt() As Byte
    Dim shiftCutUpChannel As Byte
    Dim shiftCutDownChannel As Byte
    Dim shiftCutUpResetTimeIndex As Byte
    Dim shiftCutDownResetTimeIndex As Byte
    Dim shiftCutUpInvertFlag As Byte
    Dim shiftCutDownInvertFlag As Byte
    Dim shiftCutUpOutputChannel As Byte
    Dim shiftCutUpDurationTimeIndex As Byte
    Dim shiftCutDownOutputChannel As Byte
    Dim shiftCutDownDurationTimeIndex As Byte
    Dim shiftCutUpOutputInvertFlag As Byte
    Dim shiftCutDownOutputInvertFlag As Byte
    Dim shiftCutType As Byte
    Dim shiftCutUseGear As Byte
    Dim shiftCutDelayTimeIndex As Byte
    Dim shiftCutCutTimeIndex() As Byte
    Dim shiftCutFixedIgnitionAngle As Byte
    Dim autoShiftEnableChannel As Byte
    Dim autoShiftInvertFlag As Byte
    Dim autoShiftRpm As UInt16
    Dim autoShiftSpeed As UInt16
    Dim blipChannel As Byte
    Dim blipDuration As Byte

    ' Blocks 3 and 4: the job of each digital input and output
    Dim digitalInputType() As Byte
    Dim digitalOutputType() As Byte

    ' Block 5: system settings, set on the controller only
    Dim systemPressureType As Byte
    Dim systemDistanceType As Byte
    Dim pwmFrequencyIndexA As Byte
    Dim pwmFrequencyIndexB As Byte
End Structure

Public Structure realTimeChannelType
    Dim cal As Single
    Dim format As String
    Dim unit As String
End Structure

''' <summary>
''' The controller's live values in display units.
''' </summary>
Public Structure realTimeDataType
    Dim rpm As realTimeChannelType
    Dim tps As realTimeChannelType
    Dim map As realTimeChannelType
    Dim boostUnits As Single
    Dim boostRateOfChangeUnits As Single
    Dim lambda1 As realTimeChannelType
    Dim lambda2 As realTimeChannelType
    Dim lambdaControlDesiredLambda As realTimeChannelType
    Dim etcTpsDesiredPercent As Single
    Dim vvtCam1Angle As Single
    Dim vvtCam1AngleDesired As Single
    Dim gearBits As Byte
    Dim bcState As Byte
    Dim bcPwm As Single
    Dim bcOpenLoopSetPoint As Single
    Dim bcClosedLoopSetPoint As Single
    Dim bcClosedLoopError As Single
    Dim bcClosedLoopXp As Int16
    Dim bcClosedLoopXi As Int16
    Dim bcClosedLoopXd As Int16
    Dim bcCompPercent As Single
    Dim slSpeed As UInt16
    ''' <summary>800 counts a second, wraps at 65536.</summary>
    Dim timeCounter As UInt16
    Dim etcStatusCounter As Byte
    Dim vdmAccelX As realTimeChannelType
    Dim vdmAccelY As realTimeChannelType
    Dim vdmAccelZ As realTimeChannelType
    Dim vdmYawRateX As realTimeChannelType
    Dim vdmYawRateY As realTimeChannelType
    Dim vdmYawRateZ As realTimeChannelType
    Dim vdmAccelX1 As Single
    Dim vdmAccelY1 As Single
    Dim vdmAccelZ1 As Single
    Dim vdmYawRateX1 As Single
    Dim vdmYawRateY1 As Single
    Dim vdmYawRateZ1 As Single
    Dim vdmGpsValid As Byte
    Dim vdmGpsGroundSpeed As Single
    Dim vdmGpsLatitude As Double
    Dim vdmGpsLongitude As Double
    Dim vdmGpsHeight As Single
    Dim vdmGpsHeading As Single
    Dim vdmGpsSatellites As Byte
    Dim vdmGpsYear As UInt16
    Dim vdmGpsMonth As Byte
    Dim vdmGpsDay As Byte
    Dim vdmGpsHour As Byte
    Dim vdmGpsMin As Byte
    Dim vdmGpsSec As Byte
End Structure
