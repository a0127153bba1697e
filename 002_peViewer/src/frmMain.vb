Option Explicit On

Imports System.Globalization
Imports System.IO

''' <summary>
''' The main window: File > Open reads data files into rawData and lists their channels in
''' frmGrid, whose menu asks for the plots made here.
''' </summary>
Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private windowNumber As Integer
    Private mainMenu As MenuStrip
    Private myOpenFileDialog As OpenFileDialog

    Public Sub New()
        windowNumber = frmMainWindowNumber
        Me.Text = "peViewer " & versionString
        Me.StartPosition = FormStartPosition.Manual

        mainMenu = New MenuStrip
        Me.MainMenuStrip = mainMenu
        Me.Controls.Add(mainMenu)
        Dim fileMenu As New ToolStripMenuItem("File")
        mainMenu.Items.Add(fileMenu)
        fileMenu.DropDownItems.Add("Open", Nothing, AddressOf menuOpen_Click)
        fileMenu.DropDownItems.Add("Exit", Nothing, Sub() Me.Close())

        myOpenFileDialog = New OpenFileDialog
        With myOpenFileDialog
            .Multiselect = True
            .Filter = "Data files (*.csv;*.txt)|*.csv;*.txt|All Files (*.*)|*.*"
        End With
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        InitData()
        overrideDisposeFlag = True
        ReDim myPlot(MAX_FIGURES - 1)
        Me.Top = saveWindow(windowNumber).top
        Me.Left = saveWindow(windowNumber).left
        Me.Width = saveWindow(windowNumber).width
        Me.Height = saveWindow(windowNumber).height
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        overrideDisposeFlag = False
    End Sub

    Private Sub menuOpen_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If myOpenFileDialog.ShowDialog(Me) = DialogResult.OK Then
            OpenFiles(myOpenFileDialog.FileNames)
        End If
    End Sub

    ''' <summary>
    ''' Reads each file into the next rawData entry and lists it in frmGrid. A file that does not
    ''' read is refused with a message and nothing of it is kept.
    ''' </summary>
    Public Sub OpenFiles(ByVal fileNames() As String)
        Dim entry As rawDataType
        Dim errorText As String

        For Each fileName As String In fileNames
            entry = New rawDataType
            errorText = ReadDataFile(fileName, entry)
            If errorText <> "" Then
                MsgBox(errorText, MsgBoxStyle.Critical, msgBoxTitle)
            Else
                ReDim Preserve rawData(currentFileIndex)
                rawData(currentFileIndex) = entry
                If Not frmGrid.Visible Then
                    frmGrid.Owner = Me
                    frmGrid.SetupWindow()
                End If
                frmGrid.loadRawData(currentFileIndex)
                currentFileIndex += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Comma-separated text: the first line names the channels, the first column is time in
    ''' seconds, then one line a sample with '.' decimals. format(c) is "F" and the most decimals
    ''' seen in the column, at most 4. Returns "" or what is wrong, naming the file and line.
    ''' </summary>
    Private Function ReadDataFile(ByVal fileName As String, ByRef entry As rawDataType) As String
        Dim lines() As String
        Dim fields() As String
        Dim values As New List(Of Single())
        Dim decimals() As Integer
        Dim channels, c, n, dot As Integer
        Dim x As Single

        Try
            lines = File.ReadAllLines(fileName)
        Catch ex As Exception
            Return fileName & ": " & ex.Message
        End Try
        If lines.Length = 0 Then
            Return fileName & ", line 1: no channel names"
        End If
        entry.fileName = Path.GetFileName(fileName)
        entry.name = lines(0).Split(","c)
        channels = entry.name.Length
        For c = 0 To channels - 1
            entry.name(c) = entry.name(c).Trim()
        Next
        ReDim decimals(channels - 1)

        For n = 1 To lines.Length - 1
            If lines(n).Trim() <> "" Then
                fields = lines(n).Split(","c)
                If fields.Length < channels Then
                    Return fileName & ", line " & (n + 1) & ": " & fields.Length & " values for " & channels & " channels"
                End If
                Dim sample(channels - 1) As Single
                For c = 0 To channels - 1
                    If Not Single.TryParse(fields(c).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, x) Then
                        Return fileName & ", line " & (n + 1) & ": '" & fields(c).Trim() & "' is not a number"
                    End If
                    sample(c) = x
                    dot = fields(c).Trim().IndexOf("."c)
                    If dot >= 0 Then
                        decimals(c) = Math.Max(decimals(c), Math.Min(4, fields(c).Trim().Length - dot - 1))
                    End If
                Next
                values.Add(sample)
            End If
        Next
        If values.Count = 0 Then
            Return fileName & ", line 2: no samples"
        End If

        entry.points = values.Count
        ReDim entry.data(channels - 1)
        ReDim entry.min(channels - 1)
        ReDim entry.max(channels - 1)
        ReDim entry.format(channels - 1)
        For c = 0 To channels - 1
            ReDim entry.data(c)(values.Count - 1)
            For n = 0 To values.Count - 1
                entry.data(c)(n) = values(n)(c)
            Next
            entry.min(c) = entry.data(c).Min()
            entry.max(c) = entry.data(c).Max()
            entry.format(c) = "F" & decimals(c)
        Next
        Return ""
    End Function

    Public Sub CreateSinglePlot()
        Dim rows() As Integer = selectedChannels()
        If rows IsNot Nothing Then
            For Each row As Integer In rows
                If Not openPlot(PLOT_TYPE_SINGLE, {row}) Then
                    Exit For
                End If
            Next
        End If
    End Sub

    Public Sub CreateOverlayPlot()
        Dim rows() As Integer = selectedChannels()
        If rows IsNot Nothing Then
            openPlot(PLOT_TYPE_OVERLAY, rows)
        End If
    End Sub

    Public Sub CreateMultiPlot()
        Dim rows() As Integer = selectedChannels()
        If rows IsNot Nothing Then
            openPlot(PLOT_TYPE_MULTI, rows)
        End If
    End Sub

    ''' <summary>
    ''' The second selected channel against the first; both must come from one file.
    ''' </summary>
    Public Sub CreateCrossPlot()
        Dim rows() As Integer = selectedChannels()
        If rows IsNot Nothing Then
            If rows.Length <> 2 OrElse rawIndexOf(rows(0)) <> rawIndexOf(rows(1)) Then
                MsgBox("A cross plot needs exactly two channels of one file.", MsgBoxStyle.Exclamation, msgBoxTitle)
            Else
                openPlot(PLOT_TYPE_CROSS, rows)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The visible selected rows of frmGrid in grid order, or Nothing (after a message) when there
    ''' are none or more than MAX_LINES.
    ''' </summary>
    Private Function selectedChannels() As Integer()
        Dim rows As New List(Of Integer)
        For Each row As Integer In frmGrid.FindSelected()
            If frmGrid.grid.Rows(row).Visible Then
                rows.Add(row)
            End If
        Next
        rows.Sort()
        If rows.Count = 0 Then
            MsgBox("Please select the channels to plot.", MsgBoxStyle.Exclamation, msgBoxTitle)
            Return Nothing
        End If
        If rows.Count > MAX_LINES Then
            MsgBox("Too many channels! Please select at most " & MAX_LINES & ".", MsgBoxStyle.Exclamation, msgBoxTitle)
            Return Nothing
        End If
        Return rows.ToArray()
    End Function

    Private Function rawIndexOf(ByVal row As Integer) As Integer
        Return CInt(frmGrid.grid.Item(RAW_INDEX_COLUMN, row).Value)
    End Function

    ''' <summary>
    ''' Opens a frmPlot of the grid rows in the first free myPlot slot; False when none is free.
    ''' </summary>
    Private Function openPlot(ByVal plotType As Integer, ByVal rows() As Integer) As Boolean
        Dim slot As Integer
        Dim rawIndex(UBound(rows)) As Integer
        Dim columnIndex(UBound(rows)) As Integer
        Dim i As Integer

        slot = Array.IndexOf(myPlot, Nothing)
        If slot < 0 Then
            MsgBox(MAX_FIGURES_STRING, MsgBoxStyle.Exclamation, msgBoxTitle)
            Return False
        End If
        For i = 0 To UBound(rows)
            rawIndex(i) = rawIndexOf(rows(i))
            columnIndex(i) = CInt(frmGrid.grid.Item(COLUMN_INDEX_COLUMN, rows(i)).Value)
        Next
        myPlot(slot) = New frmPlot(slot, plotType, rawIndex, columnIndex)
        myPlot(slot).Owner = Me
        myPlot(slot).SetupWindow()
        Return True
    End Function

End Class
