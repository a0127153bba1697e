Imports System.Configuration

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program as a user does: the controller stand-in (in this process, on the port of
''' the tests' App.config), then the main window, once for all tests.
''' </summary>
Friend Module Session

    Private standInStarted As Boolean

    Friend ReadOnly Property forms As Global.zalsaVan.My.MyProject.MyForms
        Get
            Return Global.zalsaVan.My.MyProject.Forms
        End Get
    End Property

    Public Sub StartStandIn()
        If Not standInStarted Then
            Global.ecu.Program.Start(CInt(ConfigurationManager.AppSettings("ecuPort")))
            standInStarted = True
        End If
    End Sub

    Public Sub StopStandIn()
        Global.ecu.Program.Stop()
        standInStarted = False
    End Sub

    Public Sub StartProgram()
        StartStandIn()
        If Not forms.frmMain.Visible Then
            forms.frmMain.Show()
        End If
        Ui.Pump(300)
    End Sub

    ''' <summary>Clicks the main window's menu item.</summary>
    Public Sub Menu(ByVal text As String)
        Ui.MenuItem(forms.frmMain, text).PerformClick()
        Ui.Pump(100)
    End Sub

    ''' <summary>Sets a value of the stand-in (raw controller units) and lets the program poll it.</summary>
    Public Sub Sensor(ByVal name As String, ByVal value As Long)
        Global.ecu.Program.SetValue(name & " " & value)
        Ui.Pump(400)
    End Sub

End Module
