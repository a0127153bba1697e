' Stand-in for the engine controller, a device that is not here. It answers zalsaVan's requests
' over UDP on 127.0.0.1 so the program can run: it keeps the blocks written to it, reports the
' values typed on its standard input as live data, and plays the ETC's side of a firmware update.
' It is not the controller's firmware and controls nothing.

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Module Program

    Public Const DEFAULT_PORT As Integer = 5555

    ' The real-time record: each value's name and size in bytes, in the order zalsaVan reads it,
    ' raw controller units, little-endian.
    Private ReadOnly realTimeFields() As String = {
        "rpm 2", "tps 2", "map 2", "boost 2", "boostRate 2", "lambda1 2", "lambda2 2",
        "lambdaControlDesiredLambda 2", "etcTpsDesiredPercent 2", "vvtCam1Angle 2", "vvtCam1AngleDesired 2",
        "gearBits 1", "bcState 1", "bcPwm 2", "bcOpenLoopSetPoint 2", "bcClosedLoopSetPoint 2",
        "bcClosedLoopError 2", "bcClosedLoopXp 2", "bcClosedLoopXi 2", "bcClosedLoopXd 2",
        "bcCompPercent 2", "slSpeed 2", "timeCounter 2", "etcStatusCounter 1",
        "vdmAccelX 2", "vdmAccelY 2", "vdmAccelZ 2", "vdmYawRateX 2", "vdmYawRateY 2", "vdmYawRateZ 2",
        "vdmAccelX1 2", "vdmAccelY1 2", "vdmAccelZ1 2", "vdmYawRateX1 2", "vdmYawRateY1 2", "vdmYawRateZ1 2",
        "vdmGpsValid 1", "vdmGpsGroundSpeed 2", "vdmGpsLatitude 4", "vdmGpsLongitude 4", "vdmGpsHeight 2",
        "vdmGpsHeading 2", "vdmGpsSatellites 1", "vdmGpsYear 2", "vdmGpsMonth 1", "vdmGpsDay 1",
        "vdmGpsHour 1", "vdmGpsMin 1", "vdmGpsSec 1"}
    ' Block 5, the controller's own settings.
    Private ReadOnly systemFields() As String = {"systemPressureType 1", "systemDistanceType 1", "pwmFrequencyIndexA 1", "pwmFrequencyIndexB 1"}

    Private ReadOnly values As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly blocks As New Dictionary(Of Byte, Byte())
    ''' <summary>Every flash record received, in order.</summary>
    Public ReadOnly flashRecords As New List(Of Byte())
    Private bootloadMode As Boolean
    Private statusCounter As Byte
    Private statusRaiseAt As Long = -1
    Private ReadOnly clock As Stopwatch = Stopwatch.StartNew()
    Private server As UdpClient

    Sub Main(ByVal args() As String)
        Dim port As Integer = DEFAULT_PORT
        Dim line As String

        If args.Length > 0 Then
            port = CInt(args(0))
        End If
        Start(port)
        Console.WriteLine("ECU stand-in on 127.0.0.1:" & port & ". Set a value with: NAME VALUE")
        line = Console.ReadLine()
        Do While line IsNot Nothing
            Console.WriteLine(SetValue(line))
            line = Console.ReadLine()
        Loop
        ' Standard input is closed: go on answering.
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub Start(ByVal port As Integer)
        Dim listener As New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
        server = listener
        Dim t As New Thread(Sub() serve(listener))
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub [Stop]()
        server.Close()
    End Sub

    ''' <summary>
    ''' Takes "NAME VALUE" (raw controller units) for a real-time or system value.
    ''' </summary>
    Public Function SetValue(ByVal line As String) As String
        Dim parts() As String = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        Dim value As Long

        If parts.Length <> 2 OrElse Not Long.TryParse(parts(1), value) OrElse fieldSize(parts(0)) = 0 Then
            Return "? NAME VALUE, NAME one of: " & String.Join(" ", realTimeFields) & " " & String.Join(" ", systemFields)
        End If
        SyncLock values
            values(parts(0)) = value
        End SyncLock
        Return parts(0) & " = " & value
    End Function

    Private Function fieldSize(ByVal name As String) As Integer
        For Each field As String In realTimeFields.Concat(systemFields)
            If String.Equals(field.Split(" "c)(0), name, StringComparison.OrdinalIgnoreCase) Then
                Return CInt(field.Split(" "c)(1))
            End If
        Next
        Return 0
    End Function

    Private Sub serve(ByVal listener As UdpClient)
        Dim client As IPEndPoint = Nothing
        Dim request() As Byte
        Dim reply() As Byte
        Dim packet() As Byte

        Do
            Try
                request = listener.Receive(client)
            Catch ex As ObjectDisposedException
                Return
            Catch ex As SocketException
                If listener.Client Is Nothing Then
                    Return
                End If
                Continue Do
            End Try
            If request.Length >= 4 Then
                Dim data(request.Length - 5) As Byte
                Array.Copy(request, 4, data, 0, data.Length)
                SyncLock values
                    reply = answer(request(0), request(1), data)
                End SyncLock
                ReDim packet(3 + reply.Length)
                packet(0) = request(0)
                packet(1) = request(1)
                packet(2) = CByte(reply.Length And &HFF)
                packet(3) = CByte(reply.Length \ 256)
                Array.Copy(reply, 0, packet, 4, reply.Length)
                listener.Send(packet, packet.Length, client)
            End If
        Loop
    End Sub

    Private Function answer(ByVal code As Byte, ByVal type As Byte, ByVal data() As Byte) As Byte()
        ' Erase and flash setup are reported done (status counter raised) about 0.3 s after
        ' they arrive.
        If statusRaiseAt >= 0 AndAlso clock.ElapsedMilliseconds >= statusRaiseAt Then
            statusCounter = CByte((statusCounter + 1) And &HFF)
            statusRaiseAt = -1
        End If

        Select Case code
            Case 1 ' find: bootload flag, version major, minor, build, build sub
                Return New Byte() {If(bootloadMode, CByte(1), CByte(0)), 2, 5, 3, 0}
            Case 2 ' real-time record
                Return record(realTimeFields)
            Case 3 ' read block
                If type = 5 Then
                    Return record(systemFields)
                End If
                If blocks.ContainsKey(type) Then
                    Return blocks(type)
                End If
            Case 4 ' write block
                blocks(type) = data
                Console.WriteLine("write block " & type & ": " & BitConverter.ToString(data))
            Case 5 ' ETC command
                Console.WriteLine("ETC command " & type)
                Select Case type
                    Case 100
                        bootloadMode = True
                    Case 101, 102
                        statusRaiseAt = clock.ElapsedMilliseconds + 300
                End Select
                Return New Byte() {If(bootloadMode, CByte(1), CByte(2)), statusCounter}
            Case 6 ' flash record: address, length, area, reserved, data
                flashRecords.Add(data)
                If data.Length >= 6 Then
                    Console.WriteLine("flash record address " & Hex(data(0) + data(1) * 256) & " length " & (data(2) + data(3) * 256) & " area " & (data(4) + data(5) * 256))
                    If data(4) = 0 And data(5) = 0 Then
                        bootloadMode = False
                        Console.WriteLine("update finished, " & flashRecords.Count & " records")
                    End If
                End If
        End Select
        Return New Byte() {}
    End Function

    Private Function record(ByVal fields() As String) As Byte()
        Dim stream As New MemoryStream
        Dim name As String
        Dim size, i As Integer
        Dim value As Long

        For Each field As String In fields
            name = field.Split(" "c)(0)
            size = CInt(field.Split(" "c)(1))
            value = 0
            values.TryGetValue(name, value)
            If name = "timeCounter" Then
                ' 800 counts a second
                value = CLng(clock.ElapsedMilliseconds * 0.8) And &HFFFF
            ElseIf name = "etcStatusCounter" Then
                value = statusCounter
            End If
            For i = 0 To size - 1
                stream.WriteByte(CByte((value >> (8 * i)) And &HFF))
            Next
        Next
        Return stream.ToArray()
    End Function

End Module
