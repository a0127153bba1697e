Option Explicit On

Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The link to the controller: UDP to ecuAddress:ecuPort of App.config, one datagram a request
''' and one reply. A packet, both ways: byte 0 code, byte 1 type, bytes 2-3 data length
''' (little-endian), then the data.
''' </summary>
Module frmEthernet

    ''' <summary>
    ''' Request codes travel in byte 0. A reply is accepted as the answer only if it carries the
    ''' same code and type.
    ''' </summary>
    Private Const CODE_FIND As Byte = 1
    Private Const CODE_REAL_TIME As Byte = 2
    Private Const CODE_READ_BLOCK As Byte = 3
    Private Const CODE_WRITE_BLOCK As Byte = 4
    Private Const CODE_ETC_COMMAND As Byte = 5
    Private Const CODE_WRITE_FLASH As Byte = 6

    ''' <summary>
    ''' Block numbers travel in byte 1 of read and write requests, and blockFields gives each
    ''' block's field list. readEngineData walks them from BLOCK_BOOST to BLOCK_SYSTEM, so the
    ''' numbers must run without gaps.
    ''' </summary>
    Private Const BLOCK_BOOST As Byte = 1
    Private Const BLOCK_GEAR As Byte = 2
    Private Const BLOCK_DIGITAL_INPUT As Byte = 3
    Private Const BLOCK_DIGITAL_OUTPUT As Byte = 4
    Private Const BLOCK_SYSTEM As Byte = 5

    ' A request unanswered for this long finds the controller gone.
    Private Const REPLY_TIMEOUT As Integer = 200

    ''' <summary>
    ''' Created on the first transfer and then kept. The address and port are read from App.config
    ''' only at that point, so later changes to those settings are not picked up.
    ''' </summary>
    Private ecuClient As UdpClient
    Private ecuEndPoint As IPEndPoint

    ''' <summary>
    ''' Sends one request and returns the data of its reply, or Nothing when none came.
    ''' </summary>
    Private Function transfer(ByVal code As Byte, ByVal type As Byte, Optional ByVal data() As Byte = Nothing) As Byte()
        Dim packet() As Byte
        Dim reply() As Byte
        Dim length As Integer = 0
        Dim sender As IPEndPoint = Nothing

        If ecuClient Is Nothing Then
            ecuEndPoint = New IPEndPoint(IPAddress.Parse(ConfigurationManager.AppSettings("ecuAddress")), CInt(ConfigurationManager.AppSettings("ecuPort")))
            ecuClient = New UdpClient()
            ecuClient.Client.ReceiveTimeout = REPLY_TIMEOUT
        End If
        If data IsNot Nothing Then
            length = data.Length
        End If
        ' A four-byte header, then the data. For example, 300 data bytes give 44 in byte 2 and 1
        ' in byte 3.
        ReDim packet(3 + length)
        packet(0) = code
        packet(1) = type
        packet(2) = CByte(length And &HFF)
        packet(3) = CByte(length \ 256)
        If length > 0 Then
            Array.Copy(data, 0, packet, 4, length)
        End If

        Try
            ' A timeout or other socket error, while sending or while waiting, ends the request
            ' with Nothing. Each Receive waits at most REPLY_TIMEOUT, so skipping stale replies
            ' can stretch the total wait.
            ecuClient.Send(packet, packet.Length, ecuEndPoint)
            ' A late reply to an earlier request is passed over.
            Do
                reply = ecuClient.Receive(sender)
            Loop Until reply.Length >= 4 AndAlso reply(0) = code AndAlso reply(1) = type
        Catch ex As SocketException
            Return Nothing
        End Try
        ' The length comes from the reply header. If the datagram holds fewer bytes, only those
        ' are copied and the rest stay 0; for example, a header length of 10 with 6 data bytes
        ' leaves the last 4 as 0. A length of 0 gives an empty array, not Nothing.
        length = reply(2) + reply(3) * 256
        ReDim data(length - 1)
        Array.Copy(reply, 4, data, 0, Math.Min(length, reply.Length - 4))
        Return data
    End Function

    ''' <summary>
    ''' Packs the block's fields from engineData in blockFields order and sends them. True only
    ''' means that the controller answered a write with that code and block.
    ''' </summary>
    Private Function writeBlock(ByVal block As Byte) As Boolean
        Dim io As New blockIo(Nothing)
        blockFields(block, io)
        Return transfer(CODE_WRITE_BLOCK, block, io.ToArray()) IsNot Nothing
    End Function

    Public Function writeBoost() As Boolean
        Return writeBlock(BLOCK_BOOST)
    End Function

    Public Function writeGear() As Boolean
        Return writeBlock(BLOCK_GEAR)
    End Function

    ''' <summary>
    ''' Uses And, not AndAlso, and writes the input block first, so the output block is still sent
    ''' when the input write gets no answer. The result is True only if both writes were answered.
    ''' </summary>
    Public Function WriteDigitalArrays() As Boolean
        Dim inputFlag As Boolean = writeBlock(BLOCK_DIGITAL_INPUT)
        Return writeBlock(BLOCK_DIGITAL_OUTPUT) And inputFlag
    End Function

    Public Function WriteDiagnosticOutputs() As Boolean
        Return writeBlock(BLOCK_DIGITAL_OUTPUT)
    End Function

    ''' <summary>
    ''' Reads every block into engineData. A block the controller never stored comes back empty
    ''' and leaves its fields as they are.
    ''' </summary>
    Public Sub readEngineData()
        Dim block As Byte
        Dim data() As Byte

        ' Each block is a separate request, so a block that gets no answer is skipped while the
        ' others still load.
        For block = BLOCK_BOOST To BLOCK_SYSTEM
            data = transfer(CODE_READ_BLOCK, block)
            If data IsNot Nothing AndAlso data.Length > 0 Then
                blockFields(block, New blockIo(data))
            End If
        Next
        ' Runs after every read so that MAP's unit follows a newly read systemPressureType.
        SetupUnits()
    End Sub

    ''' <summary>
    ''' Reads the live values into realTimeData; ecuOnline follows whether the controller answered.
    ''' </summary>
    Public Sub readRealTimeData()
        ' ecuOnline becomes False only when no reply came at all.
        Dim data() As Byte = transfer(CODE_REAL_TIME, 0)
        ecuOnline = data IsNot Nothing
        If ecuOnline Then
            realTimeRecord(New BinaryReader(New MemoryStream(data)))
        End If
    End Sub

    Public Sub findTheEtc()
        Dim data() As Byte = transfer(CODE_FIND, 0)
        ' A reply shorter than 5 bytes counts as not found and leaves the version fields as the
        ' last successful find set them.
        etcFoundFlag = data IsNot Nothing AndAlso data.Length >= 5
        If etcFoundFlag Then
            etcBootLoadModeFlag = data(0) <> 0
            etcVersionMajor = data(1)
            etcVersionMinor = data(2)
            etcVersionBuild = data(3)
            etcVersionBuildSub = data(4)
        End If
    End Sub

    ''' <summary>
    ''' The reply carries the ETC's processor mode (1 bootload, 2 application) and its status
    ''' counter.
    ''' </summary>
    Public Sub sendEtcCommand(ByVal command As Byte)
        ' The command byte travels as the packet type, so the reply must echo it. A short or
        ' missing reply leaves etcProcessorMode and the counter unchanged.
        Dim data() As Byte = transfer(CODE_ETC_COMMAND, command)
        If data IsNot Nothing AndAlso data.Length >= 2 Then
            etcProcessorMode = data(0)
            realTimeData.etcStatusCounter = data(1)
        End If
    End Sub

    Public Function sendEtcWriteFlash(ByVal record() As Byte) As Boolean
        ' True when the controller answered; the reply's data is not examined.
        Return transfer(CODE_WRITE_FLASH, 0, record) IsNot Nothing
    End Function

    ''' <summary>
    ''' The fields of each block, in the order of engineDataType; io writes or reads them.
    ''' </summary>
    Private Sub blockFields(ByVal block As Byte, ByVal io As blockIo)
        ' One list serves both directions: in write mode io appends each field, and in read mode
        ' it overwrites each field. Adding, removing or reordering a line therefore changes that
        ' block's byte layout for both sends and reads, and the layout must match the
        ' controller's.
        With engineData
            Select Case block
                Case BLOCK_BOOST
                    io.field(.bcEnable)
                    io.field(.bcClosedLoopEnable)
                    io.field(.bcChannel)
                    io.field(.bcFilterType)
                    io.field(.bcSpeedEnable)
                    io.field(.bcMaxDuty)
                    io.field(.bcActivatePressure)
                    io.field(.bcOverBoostOffset)
                    io.field(.bcControlDeadband)
                    io.field(.bcQuickSpoolOffset)
                    io.field(.bcControlGainP)
                    io.field(.bcControlGainI)
                    io.field(.bcControlGainD)
                    io.field(.bcMinSpeed)
                    io.field(.bcMaxSpeed)
                    io.field(.bcMinComp)
                    io.field(.bcMaxComp)
                    ' 72 bytes: 36 Int16 values in .NET row-major order, with the boost index
                    ' varying fastest, i.e. (0,0), (0,1) .. (0,5), (1,0).
                    io.field(.bcOpenLoopSetPoint)
                    ' 18 bytes, one for each (RPM, TPS) cell.
                    io.field(.bcClosedLoopSetPoint)
                    io.field(.bcRpmArray)
                    io.field(.bcBoostArray)
                    io.field(.bcTpsArray)
                Case BLOCK_GEAR
                    io.field(.gearChannel)
                    io.field(.gearEnable)
                    io.field(.gearMinVolt)
                    io.field(.gearMaxVolt)
                    io.field(.shiftCutUpChannel)
                    io.field(.shiftCutDownChannel)
                    io.field(.shiftCutUpResetTimeIndex)
                    io.field(.shiftCutDownResetTimeIndex)
                    io.field(.shiftCutUpInvertFlag)
                    io.field(.shiftCutDownInvertFlag)
                    io.field(.shiftCutUpOutputChannel)
                    io.field(.shiftCutUpDurationTimeIndex)
                    io.field(.shiftCutDownOutputChannel)
                    io.field(.shiftCutDownDurationTimeIndex)
                    io.field(.shiftCutUpOutputInvertFlag)
                    io.field(.shiftCutDownOutputInvertFlag)
                    io.field(.shiftCutType)
                    io.field(.shiftCutUseGear)
                    io.field(.shiftCutDelayTimeIndex)
                    io.field(.shiftCutCutTimeIndex)
                    io.field(.shiftCutFixedIgnitionAngle)
                    io.field(.autoShiftEnableChannel)
                    io.field(.autoShiftInvertFlag)
                    io.field(.autoShiftRpm)
                    io.field(.autoShiftSpeed)
                    io.field(.blipChannel)
                    io.field(.blipDuration)
                Case BLOCK_DIGITAL_INPUT
                    io.field(.digitalInputType)
                Case BLOCK_DIGITAL_OUTPUT
                    io.field(.digitalOutputType)
                Case BLOCK_SYSTEM
                    io.field(.systemPressureType)
                    io.field(.systemDistanceType)
                    io.field(.pwmFrequencyIndexA)
                    io.field(.pwmFrequencyIndexB)
            End Select
        End With
    End Sub

    ''' <summary>
    ''' The real-time record, every value in the controller's units, converted on arrival.
    ''' </summary>
    Private Sub realTimeRecord(ByVal r As BinaryReader)
        ' Fields are read strictly in sequence, so this order and each read's width define the
        ' record layout. Pressure values pass through EcuUnitsToPressure and so arrive in psi or
        ' kPa according to systemPressureType.
        With realTimeData
            .rpm.cal = r.ReadUInt16()
            .tps.cal = EcuUnitsToPercent(r.ReadInt16())
            .map.cal = EcuUnitsToPressure(r.ReadInt16())
            .boostUnits = EcuUnitsToPressure(r.ReadInt16())
            .boostRateOfChangeUnits = EcuUnitsToPressure(r.ReadInt16())
            ' lambda: 1000 counts per lambda
            .lambda1.cal = r.ReadUInt16() / 1000
            .lambda2.cal = r.ReadUInt16() / 1000
            .lambdaControlDesiredLambda.cal = r.ReadUInt16() / 1000
            .etcTpsDesiredPercent = EcuUnitsToPercent(r.ReadInt16())
            ' cam angles: 10 counts per degree
            .vvtCam1Angle = r.ReadInt16() / 10
            .vvtCam1AngleDesired = r.ReadInt16() / 10
            ' The raw reading that computeGearString compares with each gear's voltage window.
            .gearBits = r.ReadByte()
            .bcState = r.ReadByte()
            .bcPwm = EcuUnitsToPwm(r.ReadInt16())
            .bcOpenLoopSetPoint = EcuUnitsToPwm(r.ReadInt16())
            .bcClosedLoopSetPoint = EcuUnitsToPressure(r.ReadInt16())
            .bcClosedLoopError = EcuUnitsToPressure(r.ReadInt16())
            .bcClosedLoopXp = r.ReadInt16()
            .bcClosedLoopXi = r.ReadInt16()
            .bcClosedLoopXd = r.ReadInt16()
            .bcCompPercent = EcuUnitsToPercent(r.ReadInt16())
            .slSpeed = r.ReadUInt16()
            .timeCounter = r.ReadUInt16()
            .etcStatusCounter = r.ReadByte()
            ' accelerations: 1000 counts per g; yaw rates: 10 counts per deg/s
            .vdmAccelX.cal = r.ReadInt16() / 1000
            .vdmAccelY.cal = r.ReadInt16() / 1000
            .vdmAccelZ.cal = r.ReadInt16() / 1000
            .vdmYawRateX.cal = r.ReadInt16() / 10
            .vdmYawRateY.cal = r.ReadInt16() / 10
            .vdmYawRateZ.cal = r.ReadInt16() / 10
            .vdmAccelX1 = r.ReadInt16() / 1000
            .vdmAccelY1 = r.ReadInt16() / 1000
            .vdmAccelZ1 = r.ReadInt16() / 1000
            .vdmYawRateX1 = r.ReadInt16() / 10
            .vdmYawRateY1 = r.ReadInt16() / 10
            .vdmYawRateZ1 = r.ReadInt16() / 10
            .vdmGpsValid = r.ReadByte()
            ' GPS: speed 10 counts per mph, position in 1e-7 degrees, height in ft, course 100
            ' counts per degree
            .vdmGpsGroundSpeed = r.ReadUInt16() / 10
            ' Dividing by a Double keeps full precision; for example, 515000000 reads as 51.5
            ' degrees.
            .vdmGpsLatitude = r.ReadInt32() / 10000000.0
            .vdmGpsLongitude = r.ReadInt32() / 10000000.0
            .vdmGpsHeight = r.ReadInt16()
            .vdmGpsHeading = r.ReadUInt16() / 100
            .vdmGpsSatellites = r.ReadByte()
            .vdmGpsYear = r.ReadUInt16()
            .vdmGpsMonth = r.ReadByte()
            .vdmGpsDay = r.ReadByte()
            .vdmGpsHour = r.ReadByte()
            .vdmGpsMin = r.ReadByte()
            .vdmGpsSec = r.ReadByte()
        End With
    End Sub

    ''' <summary>
    ''' Writes fields to a block (made with Nothing) or reads them from one, little-endian; arrays
    ''' go in their storage order.
    ''' </summary>
    Private Class blockIo
        ''' <summary>
        ''' The constructor sets exactly one of reader and writer. The field overloads test writer
        ''' to choose the direction.
        ''' </summary>
        Private ReadOnly reader As BinaryReader
        Private ReadOnly stream As New MemoryStream
        Private ReadOnly writer As BinaryWriter

        ''' <summary>
        ''' Nothing gives a writer over the internal stream; any array gives a reader over that
        ''' array instead.
        ''' </summary>
        Public Sub New(ByVal data() As Byte)
            If data Is Nothing Then
                writer = New BinaryWriter(stream)
            Else
                reader = New BinaryReader(New MemoryStream(data))
            End If
        End Sub

        ''' <summary>
        ''' Meaningful only in write mode. In read mode the internal stream is never written, so
        ''' this returns an empty array.
        ''' </summary>
        Public Function ToArray() As Byte()
            Return stream.ToArray()
        End Function

        ''' <summary>
        ''' ByRef lets the read direction store straight into the engineData field passed in.
        ''' </summary>
        Public Sub field(ByRef x As Byte)
            If writer Is Nothing Then
                x = reader.ReadByte()
            Else
                writer.Write(x)
            End If
        End Sub

        Public Sub field(ByRef x As Int16)
            If writer Is Nothing Then
                x = reader.ReadInt16()
            Else
                writer.Write(x)
            End If
        End Sub

        Public Sub field(ByRef x As UInt16)
            If writer Is Nothing Then
                x = reader.ReadUInt16()
            Else
                writer.Write(x)
            End If
        End Sub

        ''' <summary>
        ''' Arrays pass by reference, so reading fills the existing array in place. Its size, set by
        ''' InitData, fixes how many bytes are read or written; for example, digitalOutputType takes
        ''' 8 bytes. The array must already exist, because its byte length is taken first.
        ''' </summary>
        Public Sub field(ByVal x As Array)
            Dim bytes(Buffer.ByteLength(x) - 1) As Byte
            If writer Is Nothing Then
                bytes = reader.ReadBytes(bytes.Length)
                Buffer.BlockCopy(bytes, 0, x, 0, bytes.Length)
            Else
                Buffer.BlockCopy(x, 0, bytes, 0, bytes.Length)
                writer.Write(bytes)
            End If
        End Sub
    End Class

End Module
