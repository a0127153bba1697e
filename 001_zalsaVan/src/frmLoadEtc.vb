' Drives a firmware update of an ETC unit from a form where the user picks a .peb file and watches
' progress text. The update button asks for confirmation and probes the unit. If it reports
' processor mode 2, the button sends one more command and probes again, and only in mode 1 does it
' run the erase and setup steps, each confirmed by waitForResponse seeing the real-time status
' counter change. ReadBinaryFile then loads the whole file, validates it with checkBinaryFile, and
' streams its records to sendEtcWriteFlash. The chosen file name and the ecuUpdateCodeFlag,
' etcFoundFlag and version variables live outside this class and are shared with the rest of the
' program.
Imports System
Imports System.IO
Imports System.Math
Imports System.Threading.Thread
Imports System.Diagnostics.Debug
Imports System.Convert
Imports System.Array
Imports Microsoft.VisualBasic

Imports System.Security.Cryptography

''' <summary>
''' Firmware-load window; ecuUpdateCodeFlag is True from Load until FormClosed, so other code can
''' tell an update window is open.
''' </summary>
Public Class frmLoadEtc
    Inherits System.Windows.Forms.Form

    Dim fileNameText As TextBox
    ''' <summary>
    ''' Created in setupWindow, so the browse handler relies on Load having run first.
    ''' </summary>
    Dim myOpenFileDialog As OpenFileDialog


    Public Sub New()


        MyBase.New()


        InitializeComponent()

        ' add any constructor code after initializeComponent call
    End Sub


    ''' <summary>
    ''' Lays out the controls top to bottom, each placed from the edge of the one before it, then
    ''' sizes the text area to fill the rest.
    ''' </summary>
    Private Sub setupWindow()

        BrowseButton.Location = New Point(10, 10)
        FileTextBox.Location = New Point(BrowseButton.Right + 10, BrowseButton.Top + LabelToTextBoxOffset)
        updateButton.Location = New Point(10, BrowseButton.Bottom + 15)
        infoText.Location = New Point(10, updateButton.Bottom + 15)

        moveForm()


        myOpenFileDialog = New OpenFileDialog()
        With myOpenFileDialog
        End With

    End Sub

    ''' <summary>
    ''' Stretches infoText to the client area with 10-pixel side margins; e.g. client 400x300 and
    ''' updateButton.Bottom 60 puts infoText at top 75 with height 220, ending at 295.
    ''' </summary>
    Private Sub moveForm()

        infoText.Width = ClientSize.Width - 20
        infoText.Height = ClientSize.Height - updateButton.Bottom - 20

    End Sub

    Private Sub BrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseButton.Click

        ' Starts the dialog at the current file name; on cancel the name is kept, and the text box
        ' is refreshed either way.
        myOpenFileDialog.FileName = etcFirmwareUpdateFileName
        myOpenFileDialog.Filter = "peb (*.peb)|*.peb| All Files (*.*)|*.*"
        If myOpenFileDialog.ShowDialog() = DialogResult.OK Then
            etcFirmwareUpdateFileName = myOpenFileDialog.FileName
        End If
        FileTextBox.Text = etcFirmwareUpdateFileName
    End Sub

    Private Sub frmLoadEtc_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        ecuUpdateCodeFlag = False
    End Sub

    Private Sub frmLoadEtc_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ecuUpdateCodeFlag = True
        ' Other windows are closed before layout so nothing else is open while the update runs.
        frmMain.CloseAllWindows()
        setupWindow()

    End Sub

    ''' <summary>
    ''' Reports into the text area whether the last probe found the unit and, if so, whether it is
    ''' in boot-load mode or running a given version.
    ''' </summary>
    Private Sub checkForMode()

        If etcFoundFlag Then

            If etcBootLoadModeFlag Then
                updateInfoText("ETC Found: BootloadMode")
            Else
                fixEtcVersionString()
                updateInfoText("ETC Found: Version " & etcVersionString)
            End If

        Else
            updateInfoText("ETC NOT Found")

        End If

    End Sub

    ''' <summary>
    ''' Builds the dotted version string from the version fields, appending the sub-build field only
    ''' when it is nonzero.
    ''' </summary>
    Public Sub fixEtcVersionString()


        If etcVersionBuildSub = 0 Then
            etcVersionString = etcVersionMajor & "." & padZeros(etcVersionMinor, 2) & "." & padZeros(etcVersionBuild, 2)
        Else
            etcVersionString = etcVersionMajor & "." & padZeros(etcVersionMinor, 2) & "." & padZeros(etcVersionBuild, 2) & "." & padZeros(etcVersionBuildSub, 2)
        End If

    End Sub


    Private Sub frmLoadEtc_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        moveForm()


    End Sub


    ''' <summary>
    ''' Appends one line to the progress text, optionally clearing it first.
    ''' </summary>
    Private Sub updateInfoText(ByVal tmpstr As String, Optional ByVal clearScreen As Boolean = False)


        If clearScreen Then
            infoText.Text = ""
        End If

        infoText.AppendText(tmpstr & vbCrLf)

    End Sub

    ''' <summary>
    ''' Runs the whole update sequence; the result starts as False, so "Fail!" is shown unless every
    ''' step from erase to the last record succeeds.
    ''' </summary>
    Private Sub updateButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles updateButton.Click

        Dim rtn As Boolean = False
        Dim firmwareUpdateAnswer As myMsgBoxAnswer


        firmwareUpdateAnswer = frmMain.myMsgBox("All tuning data will be erased! Be sure to save your tuning file to the PC before continuing." & vbCrLf & "Proceed with Update?", myMsgBoxType.YesNo)

        If firmwareUpdateAnswer = myMsgBoxAnswer.Yes Then

            ' Cleared once the user confirms, since the update erases the tuning data.
            dataChangedFlag = False

            If Trim(etcFirmwareUpdateFileName) = "" Then
                frmMain.myMsgBox("Please select a file?", myMsgBoxType.Ok)
            Else
                frmMain.Cursor = Cursors.WaitCursor

                ' Probe sequence: command 107, a pause, findTheEtc to refresh the found and mode
                ' flags, then command 105. It is repeated below after command 100 when the unit
                ' reports mode 2.
                Call sendEtcCommand(107)
                frmMain.Delay(2)

                Call findTheEtc()
                checkForMode()
                Call sendEtcCommand(105)

                If etcProcessorMode = 2 Then

                    Call sendEtcCommand(100)
                    frmMain.Delay(10)

                    Call sendEtcCommand(107)
                    frmMain.Delay(2)

                    Call findTheEtc()
                    checkForMode()
                    Call sendEtcCommand(105)
                End If

                ' Erase and setup are attempted only when the unit reports mode 1; any other mode
                ' skips straight to the failure message.
                If etcProcessorMode = 1 Or rtn Then

                    updateInfoText("Wait for Flash Erase")
                    Call sendEtcCommand(101)
                    ' Passes the counter's current value, so the wait succeeds only once the unit
                    ' has moved it past the value seen right after command 101.
                    rtn = waitForResponse(realTimeData.etcStatusCounter, 10)

                    If rtn Then
                        updateInfoText("Flash Setup")
                        Call sendEtcCommand(102)
                        rtn = waitForResponse(realTimeData.etcStatusCounter, 10)
                    End If

                    If rtn Then

                        updateInfoText("Sending File")
                        rtn = ReadBinaryFile()
                    End If

                End If

                updateInfoText(vbCrLf & vbCrLf)
                If rtn Then
                    updateInfoText("  Success!!")
                Else
                    updateInfoText("  Fail!")
                End If

            End If

        End If

        ' Runs on every path, including when the user answers No or no file is chosen.
        frmMain.Cursor = Cursors.Default
        frmMain.UpdateStatusBar()

    End Sub

    ''' <summary>
    ''' Polls with command 106 and compares the status counter to the snapshot passed in. It returns
    ''' True as soon as the value differs, and False after maxDelay polls with a 10-unit delay
    ''' between them; with the default of 10 that is at most 10 polls and 9 delays.
    ''' </summary>
    Private Function waitForResponse(ByVal counter As Byte, Optional ByVal maxDelay As Integer = 10) As Boolean

        Dim doneFlag As Boolean
        Dim answeredFlag As Boolean

        doneFlag = False
        answeredFlag = False

        Dim i As Integer = 0

        While doneFlag = False

            Call sendEtcCommand(106)

            If realTimeData.etcStatusCounter <> counter Then
                doneFlag = True
                answeredFlag = True
            Else
                i += 1

                If i < maxDelay Then
                    frmMain.Delay(10)

                Else
                    doneFlag = True

                End If
            End If

        End While

        Debug.Print("WaitForResponse " & answeredFlag & " " & doneFlag & " " & i)

        Return answeredFlag
    End Function

    ''' <summary>
    ''' Reads the whole file, then walks 6-byte record headers from offset 100, each giving a 16-bit
    ''' little-endian page, a length and an area code. Each record is translated and sent to the
    ''' unit. Only a record with length 0 sets the result to success, and that record is still sent.
    ''' </summary>
    Public Function ReadBinaryFile() As Boolean
        'Return value set to False if an error occurs, True otherwise
        Dim PageNum, intLen As Int32
        Dim IOCmd(100) As Byte
        Dim ReadData() As Byte
        Dim DoneFlag, GoodDataFlag, readFlag As Boolean
        Dim FileName As String
        Dim BinFile As System.IO.FileInfo
        Dim lpCount As Byte = 0
        Dim rtnValue As Integer = 0
        Dim endPtr As Integer
        Dim loopCount As Integer
        Dim areaCode As Integer


        'Get the file name
        FileName = etcFirmwareUpdateFileName

        'Open the binary file for input
        BinFile = New System.IO.FileInfo(FileName)

        'Try to read the entire file
        Try
            ' Any read failure leaves a 2-byte array, which checkBinaryFile rejects because it is
            ' under 101 bytes.
            Dim reader As New BinaryReader(BinFile.OpenRead())
            Using reader
                ReadData = reader.ReadBytes(CInt(BinFile.Length))
            End Using
        Catch e As Exception
            MsgBox("File Error!" & vbCrLf & vbCrLf & e.Message)
            ReDim ReadData(1)
            ReadData(1) = 0
        End Try

        'Call the source specific routine to actually check the binary file for errors
        GoodDataFlag = checkBinaryFile(ReadData)

        Debug.Print("ReadFile " & GoodDataFlag)

        updateInfoText("Sending File")

        If GoodDataFlag Then
            'File checks out so try to update the ECU
            'page number in file
            'bytes 0-1 Address
            rtnValue = 0

            'load pointer
            endPtr = 100
            DoneFlag = False
            Do While DoneFlag = False

                ' IO Read:
                'code,type,datalen(2bytes) .........
                'bytes 0-1 Address
                'bytes 2-3 Length
                'byte 4 area code
                'byte 5 reserved

                ' IO Write:
                'code,type,datalen(2bytes) .........
                'bytes 0-1 Address
                'bytes 2-3 Length
                'byte 4 area code
                'byte 5 reserved
                ' data

                If endPtr + 5 > UBound(ReadData) Then
                    updateInfoText(vbCrLf & "Binary File Error")
                    rtnValue = 0
                    Exit Do
                End If

                ' Both bytes of each field are little-endian: bytes 0x00 and 0x80 give page 32768.
                PageNum = ReadData(endPtr) + ReadData(endPtr + 1) * 256
                intLen = ReadData(endPtr + 2) + ReadData(endPtr + 3) * 256
                areaCode = ReadData(endPtr + 4) + ReadData(endPtr + 5) * 256

                ' Area codes 252-255 map to area 0x7F and 248-251 to 0x7E, with the page shifted
                ' by -32768, -16384, 0 or +16384 by position in the group. For example, page
                ' 0x8000 with area 252 is sent as page 0 in area 0x7F.
                Select Case areaCode
                    Case 252
                        areaCode = &H7F
                        PageNum = PageNum - 32768
                    Case 253
                        areaCode = &H7F
                        PageNum = PageNum - 16384
                    Case 254
                        areaCode = &H7F
                    Case 255
                        areaCode = &H7F
                        PageNum = PageNum + 16384

                    Case 248
                        areaCode = &H7E
                        PageNum = PageNum - 32768
                    Case 249
                        areaCode = &H7E
                        PageNum = PageNum - 16384
                    Case 250
                        areaCode = &H7E
                    Case 251
                        areaCode = &H7E
                        PageNum = PageNum + 16384

                    ' Area 0 ends the loop. An unknown area also ends it, unsent and as a failure,
                    ' but the message only appears when the page is nonzero.
                    Case 0
                        ' An area-0 record is still built and sent; it leaves the result at
                        ' success only if its length is also 0.
                        DoneFlag = True
                    Case Else
                        If PageNum <> 0 Then
                            frmMain.myMsgBox("unknown memory location: " & areaCode, myMsgBoxType.Critical)
                        End If
                        DoneFlag = True
                        Exit Do
                End Select

                IOCmd(0) = LowByte(CUShort(PageNum))
                IOCmd(1) = HighByte(CUShort(PageNum))
                IOCmd(2) = ReadData(endPtr + 2)
                IOCmd(3) = ReadData(endPtr + 3)
                IOCmd(4) = LowByte(CUShort(areaCode))
                IOCmd(5) = HighByte(CUShort(areaCode))

                ' The length counts 16-bit words: length 16 gives 38 bytes copied and advances the
                ' pointer from 100 to 138.
                loopCount = intLen * 2 + 6

                ' IOCmd holds 101 bytes, so a length above 44 words (44 gives 94 bytes, ending at
                ' index 99) is rejected along with any record running past the file's end.
                If 6 + loopCount - 1 > UBound(IOCmd) OrElse endPtr + 6 + loopCount - 1 > UBound(ReadData) Then
                    updateInfoText(vbCrLf & "Binary File Error")
                    rtnValue = 0
                    Exit Do
                End If

                For i As Integer = 0 To loopCount - 1
                    IOCmd(6 + i) = ReadData(i + endPtr + 6)
                Next

                endPtr = endPtr + loopCount

                If intLen = 0 Then
                    DoneFlag = True
                    rtnValue = -1
                End If

                If Not DoneFlag Then

                    ' Prints a dot on every third record after the first three, giving progress
                    ' without one line per record.
                    If lpCount = 3 Then
                        lpCount = 0
                        infoText.AppendText(".")
                    End If
                    lpCount += 1

                    ' Lets the form repaint and handle input during the long send loop.
                    Application.DoEvents()

                    readFlag = sendEtcWriteFlash(IOCmd)
                    frmMain.Delay1(1)
                Else
                    ' The final record is sent without the short delay that follows every other
                    ' record.
                    readFlag = sendEtcWriteFlash(IOCmd)
                End If
                ' A record the device did not take ends the update as a failure.
                If Not readFlag Then
                    rtnValue = 0
                    Exit Do
                End If

            Loop

            ' On failure, shows the page and length of the last record handled to help locate the
            ' problem.
            If rtnValue = 0 Then
                updateInfoText("Address " & Hex(PageNum))
                updateInfoText("Length " & Hex(intLen))
            End If

        Else
            'File check failed
            updateInfoText(vbCrLf & "Binary File Error")
            rtnValue = 0
        End If
        Return rtnValue <> 0

    End Function

    ''' <summary>
    ''' Accepts only a file whose upper bound is at least 100, since records start at offset 100,
    ''' and whose bytes 0-2 and 12-14, 16-18 match fixed signature values; byte 15 is not checked.
    ''' </summary>
    Public Function checkBinaryFile(ByVal x() As Byte) As Boolean
        Dim binaryFileOk As Boolean = False


        If UBound(x) < 100 Then 'Make sure file is at least 100 bytes long
            'File is way too short
            binaryFileOk = False
        Else
            If (x(0) = &H50) And (x(1) = &H45) And (x(2) = &H20) Then  'Check the file header signature
                If (x(12) = &H45 And x(13) = &H54 And x(14) = &H43 And x(16) = &H56 And x(17) = &H56 And x(18) = &H54) Then  'Check the ETC identifier
                    binaryFileOk = True
                End If
            Else
                binaryFileOk = False
            End If
        End If

        Return binaryFileOk

    End Function

    ''' <summary>
    ''' Low 8 bits of a 16-bit value: 0x1234 gives 0x34.
    ''' </summary>
    Private Function LowByte(ByVal data As UInt16) As Byte
        Return CByte(data And &HFF)
    End Function

    ''' <summary>
    ''' High 8 bits by integer division: 0x1234 gives 0x12.
    ''' </summary>
    Private Function HighByte(ByVal data As UInt16) As Byte
        Return CByte(data \ 256)
    End Function

End Class
