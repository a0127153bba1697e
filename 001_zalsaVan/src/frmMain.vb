Option Explicit On

''' <summary>
''' The main window: the menu that opens every other window, the status bar, and the timer that
''' polls the controller.
''' </summary>
Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Index into saveWindow for this window's stored position and size. It is set once from
    ''' frmMainWindowNumber in the constructor.
    ''' </summary>
    Private windowNumber As Integer
    Private mainMenu As MenuStrip
    ''' <summary>
    ''' Only the Boost entry is kept in a field. This lets setupPwmChecks set its check mark; the
    ''' other Windows entries are reachable only through DropDownItems.
    ''' </summary>
    Private menuBoost As ToolStripMenuItem
    Private statusBar As StatusStrip
    Private statusLabel As ToolStripStatusLabel
    ''' <summary>
    ''' Declared WithEvents so the Handles Timer1.Tick clause binds. It stays disabled until Load
    ''' has done the first controller read.
    ''' </summary>
    Friend WithEvents Timer1 As Timer

    Public Sub New()

        windowNumber = frmMainWindowNumber
        Me.Text = "zalsaVan " & versionString
        Me.StartPosition = FormStartPosition.Manual
        Me.Font = New Font("Arial", fontSize8, FontStyle.Regular)

        Timer1 = New Timer
        ' A Windows Forms timer ticks on the UI thread, so a tick that runs longer than 100 ms
        ' simply delays the next one.
        Timer1.Interval = 100

        mainMenu = New MenuStrip
        Me.MainMenuStrip = mainMenu
        Me.Controls.Add(mainMenu)
        Dim windowsMenu As New ToolStripMenuItem("Windows")
        mainMenu.Items.Add(windowsMenu)
        menuBoost = New ToolStripMenuItem("Boost Control", Nothing, Sub() frmBoost.SetupWindow())
        With windowsMenu.DropDownItems
            .Add(menuBoost)
            .Add("Gear", Nothing, Sub() frmGear.SetupWindow())
            .Add("Shift Cut", Nothing, Sub() frmShiftCut.SetupWindow())
            .Add("VDM Data", Nothing, Sub() frmVdmData.setupWindow())
            .Add("Real Time Plot", Nothing, Sub() frmRtp.SetupWindow())
            .Add("Digital Inputs", Nothing, Sub() frmDigitalInput.SetupWindow())
            .Add("Digital Outputs", Nothing, Sub() frmDigitalOutput.SetupWindow())
            .Add("3D Graph", Nothing, Sub() frm3dGraph.SetupWindow())
        End With
        mainMenu.Items.Add("Firmware Update (ETC)", Nothing, AddressOf menuLoadEtc_Click)
        mainMenu.Items.Add("Get Help", Nothing, Sub() frmGetHelp.ShowDialog(Me))
        mainMenu.Items.Add("Exit", Nothing, Sub() Me.Close())

        statusBar = New StatusStrip
        statusLabel = New ToolStripStatusLabel
        statusBar.Items.Add(statusLabel)
        Me.Controls.Add(statusBar)

    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        InitData()
        ' Set before any other window is opened, so during the session a window the user closes is
        ' only hidden.
        overrideDisposeFlag = True
        Me.Top = saveWindow(windowNumber).top
        Me.Left = saveWindow(windowNumber).left
        Me.Width = saveWindow(windowNumber).width
        Me.Height = saveWindow(windowNumber).height

        ' One read happens before polling starts, so the status bar and menu check reflect the
        ' controller at startup. Engine settings are read only if it answered.
        frmEthernet.readRealTimeData()
        If ecuOnline Then
            frmEthernet.readEngineData()
        End If
        setupPwmChecks()
        UpdateStatusBar()
        ' Polling starts last, so no tick can run before the initial reads are done.
        Timer1.Enabled = True

    End Sub

    ''' <summary>
    ''' The other windows only hide while overrideDisposeFlag is set; leaving lets them close.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' The timer is stopped first so no tick updates windows while they close. The flag is
        ' cleared before CloseAllWindows so those windows really close instead of hiding.
        Timer1.Enabled = False
        overrideDisposeFlag = False
        CloseAllWindows()
    End Sub

    Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Sets windowWithFocus to 0, the same value the figure windows leave when they deactivate.
        windowWithFocus = 0
    End Sub

    Private Sub menuLoadEtc_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A new dialog each time, so its Load stops the polling on every opening. Its Load also
        ' closes the other windows, but Mono ignores Close on windows a modal dialog has disabled,
        ' so they are closed before it opens.
        CloseAllWindows()
        ' Using disposes the dialog after ShowDialog returns, because a form shown modally is not
        ' disposed when it closes.
        Using dlg As New frmLoadEtc
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Captured before the read so this tick can detect a change from offline to online.
        Dim wasOnline As Boolean = ecuOnline

        ' While ecuUpdateCodeFlag is set, ticks return without reading or refreshing anything. The
        ' timer keeps firing, so polling resumes on the first tick after the flag clears.
        If ecuUpdateCodeFlag Then
            Return
        End If
        frmEthernet.readRealTimeData()
        ' This branch runs only on the transition. For example, wasOnline False and ecuOnline True
        ' reload engine data and redraw the settings of every visible window. While the link stays
        ' up, only the live updates below run.
        If ecuOnline And Not wasOnline Then
            ' The controller came (back): its settings may differ from the ones shown.
            frmEthernet.readEngineData()
            setupPwmChecks()
            If frmBoost.Visible Then
                frmBoost.UpdateText()
                frmBoost.updateUnits()
            End If
            If frmGear.Visible Then
                frmGear.loadData()
            End If
            If frmShiftCut.Visible Then
                frmShiftCut.loadData()
            End If
            If frmDigitalInput.Visible Then
                frmDigitalInput.UpdateForm()
            End If
            If frmDigitalOutput.Visible Then
                frmDigitalOutput.UpdateForm()
            End If
            If frm3dGraph.Visible Then
                frm3dGraph.reDrawSurface()
            End If
        End If

        ' These run on every tick, online or not, and only for visible windows that show live
        ' values.
        If frmBoost.Visible Then
            frmBoost.updateValues()
        End If
        If frmGear.Visible Then
            frmGear.updateForm()
        End If
        If frmVdmData.Visible Then
            frmVdmData.updateForm()
        End If
        If frmRtp.Visible Then
            frmRtp.updateRealTimeData()
        End If
        UpdateStatusBar()
    End Sub

    Public Sub UpdateStatusBar()
        Dim text As String
        If ecuOnline Then
            text = "Online"
        Else
            text = "Offline"
        End If
        ' A non-empty etcVersionString is appended after four spaces and "ETC", giving for example
        ' "Online    ETC " followed by the version.
        If etcVersionString <> "" Then
            text = text & "    ETC " & etcVersionString
        End If
        statusLabel.Text = text
    End Sub

    Public Sub setupPwmChecks()
        ' A bcEnable above zero checks the Boost Control entry; zero or below unchecks it.
        menuBoost.Checked = engineData.bcEnable > 0
    End Sub

    ''' <summary>
    ''' Closes every open window but this one and the firmware update.
    ''' </summary>
    Public Sub CloseAllWindows()
        ' Forms are collected first and closed in a second loop, because closing one removes it
        ' from Application.OpenForms, and modifying a collection while enumerating it throws.
        Dim forms As New List(Of Form)
        For Each f As Form In Application.OpenForms
            ' frmLoadEtc is skipped so the firmware dialog survives when it calls this itself.
            If Not (TypeOf f Is frmMain Or TypeOf f Is frmLoadEtc) Then
                forms.Add(f)
            End If
        Next
        For Each f As Form In forms
            f.Close()
        Next
    End Sub

    ''' <summary>
    ''' Only YesNo can return Yes or No. Critical and every other type return Ok once the box is
    ''' dismissed. By default a beep sounds first.
    ''' </summary>
    Public Function myMsgBox(ByVal text As String, ByVal type As myMsgBoxType, Optional ByVal beepFlag As Boolean = True) As myMsgBoxAnswer
        If beepFlag Then
            Beep()
        End If
        Select Case type
            Case myMsgBoxType.YesNo
                If MsgBox(text, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "zalsaVan") = MsgBoxResult.Yes Then
                    Return myMsgBoxAnswer.Yes
                End If
                Return myMsgBoxAnswer.No
            Case myMsgBoxType.Critical
                MsgBox(text, MsgBoxStyle.Critical, "zalsaVan")
            Case Else
                MsgBox(text, MsgBoxStyle.OkOnly, "zalsaVan")
        End Select
        Return myMsgBoxAnswer.Ok
    End Function

    ''' <summary>
    ''' Waits n tenths of a second while the windows keep working.
    ''' </summary>
    Public Sub Delay(ByVal n As Integer)
        ' n is in tenths of a second: Delay(5) waits 500 ms by the wall clock. DoEvents lets
        ' painting, input and Timer1 ticks run during the wait, and Sleep(10) stops the loop from
        ' spinning at full CPU.
        Dim endTime As Date = Now.AddMilliseconds(n * 100)
        Do While Now < endTime
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Waits n milliseconds.
    ''' </summary>
    Public Sub Delay1(ByVal n As Integer)
        ' This blocks the UI thread, so unlike Delay nothing paints and no tick runs until it
        ' returns.
        System.Threading.Thread.Sleep(n)
    End Sub

End Class
