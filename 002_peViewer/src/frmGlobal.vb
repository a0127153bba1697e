' Holds the viewer's program-wide state and its defaults: version constants that build the config
' file name, saved geometry for each window slot, screen and printer color tables, printer
' margins, and the loaded data records. InitData sets the message box title and the startup and
' settings folders, then fills the window, color and printer defaults through three helpers. Until
' InitData runs, these tables hold only zeros and empty colors.
Option Explicit On

Imports VB = Microsoft.VisualBasic

Module frmGlobal

    Public myPlot() As frmPlot
    Public Const CFG_FILE_VERSION As Integer = 2
    Public Const SOFTWARE_VERSION_MAJOR As Integer = 1
    Public Const SOFTWARE_VERSION_MINOR As Integer = 13
    Public Const SOFTWARE_VERSION_BUILD As Integer = 1
    ''' <summary>
    ''' Builds the version string from the constants, padding minor and build to two digits: 1, 13
    ''' and 1 give "1.13.01". padZeros must accept each constant as a Byte.
    ''' </summary>
    Public versionString As String = CStr(SOFTWARE_VERSION_MAJOR) & "." & padZeros(SOFTWARE_VERSION_MINOR, 2) & "." & padZeros(SOFTWARE_VERSION_BUILD, 2)
    ''' <summary>
    ''' Puts the version in the config file name, giving "peViewer.1.13.01.cfg", so each version
    ''' reads and writes its own file.
    ''' </summary>
    Public CFG_FILE_NAME = "peViewer." & versionString & ".cfg"
    ''' <summary>
    ''' VB array bounds are upper indices, so arrays sized with this value have 28 entries, 0
    ''' through 27. Slots 0 to 3 are the named forms, 4 to 9 are unused, and slots from 10 upward
    ''' are figure windows.
    ''' </summary>
    Public Const NUMBER_OF_WINDOWS As Integer = 27
    Public Const frmMainWindowNumber As Integer = 0
    Public Const frmGridWindowNumber As Integer = 1
    Public Const frmColorsWindowNumber As Integer = 2
    Public Const frmPageSetupWindowNumber As Integer = 3
    Public Const frmNotUsedStart As Integer = 4
    Public Const frmNotUsedEnd As Integer = 9
    Public Const frmFigureWindowNumberStart As Integer = 10
    Public Const MAX_FIGURES As Integer = 16
    Public Const MAX_FIGURES_STRING As String = "Too many figures! Please close one."
    Public Const MAX_LINES As Integer = 7

    Public overrideDisposeFlag As Boolean
    ''' <summary>
    ''' Holds one geometry and state record per window slot, indexed by the window number constants
    ''' above.
    ''' </summary>
    Public saveWindow(NUMBER_OF_WINDOWS) As windowType
    Public windowWithFocus As Integer
    Public currentFileIndex As Integer
    Public startUpDirectory As String
    Public iniDirectory As String
    Public rawData() As rawDataType

    Public FILE_NAME_COLUMN = 0
    Public NAME_COLUMN = 1
    Public POINTS_COLUMN = 2
    Public RAW_INDEX_COLUMN = 3
    Public COLUMN_INDEX_COLUMN = 4
    Public MIN_DATA_COLUMN = 5
    Public MAX_DATA_COLUMN = 6
    Public MIN_TIME_COLUMN = 7
    Public MAX_TIME_COLUMN = 8
    Public msgBoxTitle As String

    Public Const PLOT_TYPE_SINGLE As Integer = 0
    Public Const PLOT_TYPE_MULTI As Integer = 1
    Public Const PLOT_TYPE_CROSS As Integer = 2
    Public Const PLOT_TYPE_OVERLAY As Integer = 3

    Public fontSize8 = 8.0!
    Public fontSize9 = 9.0!
    Public fontSize10 = 10.0!
    Public fontSize12 = 12.0!

    Public Const CURSOR_A_COLOR_INDEX As Integer = 0
    Public Const CURSOR_B_COLOR_INDEX As Integer = 1
    Public Const PLOT_BACKGROUND_COLOR_INDEX As Integer = 2
    Public Const PLOT_AXIS_COLOR_INDEX As Integer = 3
    Public Const PLOT_LINE_1_COLOR_INDEX As Integer = 4
    Public Const PLOT_LINE_2_COLOR_INDEX As Integer = 5
    Public Const PLOT_LINE_3_COLOR_INDEX As Integer = 6
    Public Const PLOT_LINE_4_COLOR_INDEX As Integer = 7
    Public Const PLOT_LINE_5_COLOR_INDEX As Integer = 8
    Public Const PLOT_LINE_6_COLOR_INDEX As Integer = 9
    Public Const PLOT_LINE_7_COLOR_INDEX As Integer = 10
    Public Const PLOT_LINE_8_COLOR_INDEX As Integer = 11
    Public Const PLOT_POSITION_BACKGROUND_A As Integer = 12
    Public Const PLOT_POSITION_BACKGROUND_B As Integer = 13
    Public Const PRINTER_COLOR_OFFSET_INDEX As Integer = 14
    ''' <summary>
    ''' Sized by the window count, not by the color count, so it also has 28 entries. Screen colors
    ''' use 0 to 13, and printer colors sit 14 higher at the same relative index, ending exactly at
    ''' 27.
    ''' </summary>
    Public myColors(NUMBER_OF_WINDOWS) As System.Drawing.Color
    Public myPrinter As printerType

    Sub InitData()

        msgBoxTitle = "peViewer"
        startUpDirectory = My.Application.Info.DirectoryPath
        iniDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        ' If the per-user application data folder cannot be resolved, settings go next to the
        ' executable instead.
        If iniDirectory <> "" Then
            iniDirectory = iniDirectory & "\EvriVex\"
            ' Creates the settings folder on first run, so later file writes there find it
            ' present.
            If My.Computer.FileSystem.DirectoryExists(iniDirectory) Then
            Else
                System.IO.Directory.CreateDirectory(iniDirectory)
            End If
        Else
            iniDirectory = startUpDirectory
        End If

        ' The three helpers touch separate tables, so their order does not matter.
        SetWindowPositions()
        SetSystemColors()

        SetSystemPrinter()

    End Sub

    Sub SetWindowPositions()

        saveWindow(frmMainWindowNumber).top = 100
        saveWindow(frmMainWindowNumber).left = 100
        saveWindow(frmMainWindowNumber).width = 800
        saveWindow(frmMainWindowNumber).height = 600

        saveWindow(frmGridWindowNumber).top = 10
        saveWindow(frmGridWindowNumber).left = 10
        saveWindow(frmGridWindowNumber).width = 750
        saveWindow(frmGridWindowNumber).height = 300

        saveWindow(frmColorsWindowNumber).top = 10
        saveWindow(frmColorsWindowNumber).left = 10
        saveWindow(frmColorsWindowNumber).width = 300
        saveWindow(frmColorsWindowNumber).height = 100

        saveWindow(frmPageSetupWindowNumber).top = 10
        saveWindow(frmPageSetupWindowNumber).left = 10
        saveWindow(frmPageSetupWindowNumber).width = 300
        saveWindow(frmPageSetupWindowNumber).height = 100

        Dim u As Integer

        ' Spare slots 4 to 9 get small default geometry so every index below the figure range
        ' holds a valid record.
        For u = frmNotUsedStart To frmNotUsedEnd
            saveWindow(u).top = 10
            saveWindow(u).left = 10
            saveWindow(u).width = 300
            saveWindow(u).height = 100
            saveWindow(u).windowState = FormWindowState.Normal
        Next

        ' Cascades the figure windows 20 pixels apart: slot 10 opens at 210,210 and slot 26 at
        ' 530,530. The loop stops at NUMBER_OF_WINDOWS - 1, so slot 27 keeps zero geometry.
        For u = frmFigureWindowNumberStart To (NUMBER_OF_WINDOWS - 1)
            saveWindow(u).top = 10 + 20 * u
            saveWindow(u).left = 10 + 20 * u
            saveWindow(u).width = 800
            saveWindow(u).height = 500
            saveWindow(u).windowState = FormWindowState.Normal
        Next

    End Sub

    Sub SetSystemPrinter()

        ' Defaults are equal margins of 1.0 on all sides, portrait orientation and aspectFlag off.
        myPrinter.marginTop = 1.0!
        myPrinter.marginLeft = 1.0!
        myPrinter.marginBottom = 1.0!
        myPrinter.marginRight = 1.0!
        myPrinter.landscapeFlag = False
        myPrinter.aspectFlag = False

    End Sub

    Sub SetSystemColors()

        myColors(CURSOR_A_COLOR_INDEX) = Color.Red
        myColors(CURSOR_B_COLOR_INDEX) = Color.Lime
        myColors(PLOT_BACKGROUND_COLOR_INDEX) = Color.Black
        myColors(PLOT_AXIS_COLOR_INDEX) = Color.White
        myColors(PLOT_LINE_1_COLOR_INDEX) = Color.Yellow
        myColors(PLOT_LINE_2_COLOR_INDEX) = Color.Magenta
        myColors(PLOT_LINE_3_COLOR_INDEX) = Color.Cyan
        myColors(PLOT_LINE_4_COLOR_INDEX) = Color.Orange
        myColors(PLOT_LINE_5_COLOR_INDEX) = Color.Blue
        myColors(PLOT_LINE_6_COLOR_INDEX) = Color.Lime
        myColors(PLOT_LINE_7_COLOR_INDEX) = Color.Red
        myColors(PLOT_LINE_8_COLOR_INDEX) = Color.White
        myColors(PLOT_POSITION_BACKGROUND_A) = Color.Green
        myColors(PLOT_POSITION_BACKGROUND_B) = Color.Black
        myColors(PRINTER_COLOR_OFFSET_INDEX) = Color.Red
        ' This index works out to 14 + 5 - 4 = 15, the printer slot for cursor B.
        myColors(PRINTER_COLOR_OFFSET_INDEX + PLOT_LINE_2_COLOR_INDEX - PLOT_LINE_1_COLOR_INDEX) = Color.Blue
        myColors(PRINTER_COLOR_OFFSET_INDEX + PLOT_BACKGROUND_COLOR_INDEX) = Color.White
        myColors(PRINTER_COLOR_OFFSET_INDEX + PLOT_AXIS_COLOR_INDEX) = Color.Black
        myColors(PRINTER_COLOR_OFFSET_INDEX + PLOT_LINE_1_COLOR_INDEX) = Color.Green
        myColors(PRINTER_COLOR_OFFSET_INDEX + PLOT_LINE_2_COLOR_INDEX) = Color.Magenta
        myColors(PRINTER_COLOR_OFFSET_INDEX + PLOT_LINE_3_COLOR_INDEX) = Color.Cyan
        myColors(PRINTER_COLOR_OFFSET_INDEX + PLOT_LINE_4_COLOR_INDEX) = Color.Orange
        myColors(PRINTER_COLOR_OFFSET_INDEX + PLOT_LINE_5_COLOR_INDEX) = Color.Blue
        myColors(PRINTER_COLOR_OFFSET_INDEX + PLOT_LINE_6_COLOR_INDEX) = Color.Yellow
        myColors(PRINTER_COLOR_OFFSET_INDEX + PLOT_LINE_7_COLOR_INDEX) = Color.Red
        myColors(PRINTER_COLOR_OFFSET_INDEX + PLOT_LINE_8_COLOR_INDEX) = Color.White
        myColors(PRINTER_COLOR_OFFSET_INDEX + PLOT_POSITION_BACKGROUND_A) = Color.Green
        myColors(PRINTER_COLOR_OFFSET_INDEX + PLOT_POSITION_BACKGROUND_B) = Color.White

    End Sub

    ''' <summary>
    ''' Returns num as a whole-number string, left-padded with zeros to at least length characters.
    ''' The argument converts to Byte, so values above 255 raise an overflow before the body runs.
    ''' </summary>
    Function padZeros(ByVal num As Byte, ByVal length As Integer) As String

        Dim s1 As String
        Dim u As Integer

        s1 = Format(num, "F0")
        ' The loop adds one zero per missing character: 1 with length 2 gives "01". When the text
        ' is already as long as length or longer, as with 123, the loop does not run and nothing
        ' is cut.
        For u = (Len(s1) + 1) To length
            s1 = "0" & s1
        Next
        padZeros = s1

    End Function

End Module

''' <summary>
''' One saved window record: position and size in pixels, the form's window state, and an open flag.
''' Entries of saveWindow are filled with these records.
''' </summary>
Public Structure windowType
    Dim top As Integer
    Dim left As Integer
    Dim width As Integer
    Dim height As Integer
    Dim windowState As FormWindowState
    Dim open As Boolean
End Structure

''' <summary>
''' Page layout settings for printing, held in the single myPrinter value.
''' </summary>
Public Structure printerType
    Dim marginTop As Single
    Dim marginLeft As Single
    Dim marginBottom As Single
    Dim marginRight As Single
    Dim landscapeFlag As Boolean
    Dim aspectFlag As Boolean
End Structure

''' <summary>
''' One data file: name(c), data(c) (one value a sample), min(c), max(c) and format(c) for each
''' channel c; channel 0 is time in seconds.
''' </summary>
Public Structure rawDataType
    Dim fileName As String
    Dim name() As String
    Dim points As Integer
    Dim data()() As Single
    Dim min() As Single
    Dim max() As Single
    Dim format() As String
End Structure
