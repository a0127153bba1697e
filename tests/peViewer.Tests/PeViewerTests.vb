Imports System.Windows.Forms
Imports peViewer

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Every test drives the peViewer windows through Ui.Run, so all of them share one thread and that
''' thread's default form instances. The grid, frmGlobal's arrays and the plot windows therefore
''' carry over from test to test, which is why parallel runs are turned off above.
''' </summary>
Public Class PeViewerTests

    Private Shared Function dataFile(ByVal name As String, ByVal text As String) As String
        Dim fileName As String = Path.Combine(Path.GetTempPath(), name)
        ' Each "|" becomes a line feed so that a whole CSV fits in one string: "time,x|0,1|1,2"
        ' gives a header and two data lines. A trailing "|" leaves an empty last line, which
        ' pv_a.csv uses to show that such a line adds no point.
        File.WriteAllText(fileName, text.Replace("|", vbLf))
        Return fileName
    End Function

    ''' <summary>
    ''' Starts the main window as the program does (once) and opens the files through it.
    ''' </summary>
    Private Shared Sub open(ByVal ParamArray files() As String)
        ' The default instance is the same window in every test that runs on the Ui thread. It is
        ' shown only the first time, and later calls just add files to it.
        Dim main As frmMain = Global.peViewer.My.MyProject.Forms.frmMain
        If Not main.Visible Then
            main.Show()
        End If
        main.OpenFiles(files)
        ' Gives the window's queued messages, and Ui's timer that answers message boxes, time to
        ' run before the caller asserts.
        Ui.Pump(50)
    End Sub

    Private Shared ReadOnly Property grid As MyDataGridView
        Get
            Return Global.peViewer.My.MyProject.Forms.frmGrid.grid
        End Get
    End Property

    ''' <summary>The rows of the file last opened under this name.</summary>
    Private Shared Function fileRows(ByVal fileName As String) As List(Of DataGridViewRow)
        ' The grid holds the rows of every file loaded by any earlier test, and a name can be
        ' loaded more than once. The raw index column tells the loads apart. Max throws if no row
        ' carries the name.
        Dim rows As List(Of DataGridViewRow) = grid.Rows.Cast(Of DataGridViewRow).Where(Function(r) CStr(r.Cells(frmGlobal.FILE_NAME_COLUMN).Value) = fileName).ToList()
        Dim last As Integer = rows.Max(Function(r) CInt(r.Cells(frmGlobal.RAW_INDEX_COLUMN).Value))
        ' Only the rows of the highest raw index are kept, which is the latest load: if rows with
        ' index 0 and 4 carry the name, only those with 4 come back.
        Return rows.Where(Function(r) CInt(r.Cells(frmGlobal.RAW_INDEX_COLUMN).Value) = last).ToList()
    End Function

    Private Shared Sub selectChannels(ByVal fileName As String, ByVal ParamArray names() As String)
        grid.ClearSelection()
        For Each row As DataGridViewRow In fileRows(fileName)
            ' The assignment also deselects this file's rows that are not named. Rows of other
            ' files stay as ClearSelection left them.
            row.Selected = names.Contains(CStr(row.Cells(frmGlobal.NAME_COLUMN).Value))
        Next
    End Sub

    Private Shared Sub plotCommand(ByVal text As String)
        ' Clicks the grid's context menu item by its visible text, as a user would. First throws
        ' if no item has that text.
        Global.peViewer.My.MyProject.Forms.frmGrid.ContextMenuStrip1.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = text).PerformClick()
        Ui.Pump(50)
    End Sub

    Private Shared Function openPlots() As frmPlot()
        ' Only the non-Nothing slots count, so a closed plot must clear its slot;
        ' EachPlotCommandOpensTheSelectedChannels checks this after closing.
        Return frmGlobal.myPlot.Where(Function(p) p IsNot Nothing).ToArray()
    End Function

    Private Shared Sub closePlots()
        For Each plot As frmPlot In openPlots()
            plot.Close()
        Next
    End Sub

    <Fact>
    Public Sub OpenListsTheChannelsOfEachFile()
        Ui.Run(Sub()
                   open(dataFile("pv_a.csv", "time,rpm,tps|0.0,1000,5.5|0.1,2000,10.25|0.25,3000,7|"),
                        dataFile("pv_b.csv", "time, map|0,10|2,20"))

                   Dim a As List(Of DataGridViewRow) = fileRows("pv_a.csv")
                   ' The time column is listed first but its row is hidden; only the data channels
                   ' show.
                   Assert.Equal({"time", "rpm", "tps"}, a.Select(Function(r) CStr(r.Cells(frmGlobal.NAME_COLUMN).Value)))
                   Assert.Equal({False, True, True}, a.Select(Function(r) r.Visible))
                   ' Three points, because the trailing empty line is not counted. Values read as
                   ' whole numbers print without decimals (1000, 3000). A channel with fractions
                   ' prints two: tps 5.5 shows as "5.50" and its times 0 and 0.25 as "0.00" and
                   ' "0.25".
                   Assert.Equal("3", CStr(a(1).Cells(frmGlobal.POINTS_COLUMN).Value))
                   Assert.Equal("1000", CStr(a(1).Cells(frmGlobal.MIN_DATA_COLUMN).Value))
                   Assert.Equal("3000", CStr(a(1).Cells(frmGlobal.MAX_DATA_COLUMN).Value))
                   Assert.Equal("5.50", CStr(a(2).Cells(frmGlobal.MIN_DATA_COLUMN).Value))
                   Assert.Equal("0.00", CStr(a(2).Cells(frmGlobal.MIN_TIME_COLUMN).Value))
                   Assert.Equal("0.25", CStr(a(2).Cells(frmGlobal.MAX_TIME_COLUMN).Value))

                   Dim b As List(Of DataGridViewRow) = fileRows("pv_b.csv")
                   ' The header "time, map" has a space after the comma, yet the channel is named
                   ' "map". Its whole-number times 0 and 2 print as "2".
                   Assert.Equal("map", CStr(b(1).Cells(frmGlobal.NAME_COLUMN).Value))
                   Assert.Equal("2", CStr(b(1).Cells(frmGlobal.MAX_TIME_COLUMN).Value))
               End Sub)
    End Sub

    <Fact>
    Public Sub AFileThatDoesNotReadIsRefusedWhole()
        Ui.Run(Sub()
                   open(dataFile("pv_first.csv", "time,x|0,1|1,2"))
                   Dim files As Integer = frmGlobal.rawData.Length
                   Dim rows As Integer = grid.RowCount
                   Ui.messages.Clear()

                   open(dataFile("pv_word.csv", "time,rpm|0,100|0.1,abc"),
                        dataFile("pv_short.csv", "time,rpm|0,100|0.1"),
                        dataFile("pv_empty.csv", "time,rpm|"))

                   Assert.Equal(3, Ui.messages.Count)
                   Assert.Contains("pv_word.csv, line 3", Ui.messages(0))
                   Assert.Contains("pv_short.csv, line 3", Ui.messages(1))
                   Assert.Contains("pv_empty.csv", Ui.messages(2))
                   Assert.Equal(files, frmGlobal.rawData.Length)
                   Assert.Equal(rows, grid.RowCount)
               End Sub)
    End Sub

    <Theory>
    <InlineData("Single Plot", "Single Plot: rpm|Single Plot: tps")>
    <InlineData("Overlay Plot", "Overlay Plot: rpm, tps")>
    <InlineData("Multi Plot", "Multi Plot: rpm, tps")>
    <InlineData("Cross Plot", "Cross Plot: rpm, tps")>
    Public Sub EachPlotCommandOpensTheSelectedChannels(ByVal command As String, ByVal titles As String)
        Ui.Run(Sub()
                   open(dataFile("pv_plot.csv", "time,rpm,tps|0,1000,5|1,2000,10|2,3000,20"))
                   selectChannels("pv_plot.csv", "rpm", "tps")
                   plotCommand(command)
                   Try
                       ' Single Plot opens one window per selected channel. The other commands
                       ' open one window for both, with the channels listed in the title.
                       Assert.Equal(titles.Split("|"c), openPlots().Select(Function(p) p.Text))
                   Finally
                       ' Closing in Finally keeps a failed assertion from leaving windows behind
                       ' for the next test.
                       closePlots()
                   End Try
                   Assert.Empty(openPlots())
               End Sub)
    End Sub

    <Fact>
    Public Sub ARightClickKeepsTheRowsForThePlotCommand()
        Ui.Run(Sub()
                   open(dataFile("pv_right.csv", "time,rpm,tps,map|0,1,2,3|1,2,3,4"))
                   selectChannels("pv_right.csv", "tps", "map")
                   Dim row As DataGridViewRow = fileRows("pv_right.csv")(3)
                   ' Scrolls the row into view. GetCellDisplayRectangle gives an empty rectangle
                   ' for a row that is not displayed, which would put the click in the wrong
                   ' place.
                   grid.FirstDisplayedScrollingRowIndex = row.Index
                   Dim cell As System.Drawing.Rectangle = grid.GetCellDisplayRectangle(frmGlobal.NAME_COLUMN, row.Index, False)
                   ' A right click on map while tps and map are selected. The expected title still
                   ' holds both channels, so the click must not replace the selection.
                   Ui.Raise(grid, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, cell.X + 5, cell.Y + 5, 0))
                   plotCommand("Overlay Plot")
                   Try
                       Assert.Equal({"Overlay Plot: tps, map"}, openPlots().Select(Function(p) p.Text))
                   Finally
                       closePlots()
                   End Try
               End Sub)
    End Sub

    <Fact>
    Public Sub ACursorReadsTheValuesUnderIt()
        Ui.Run(Sub()
                   open(dataFile("pv_cursor.csv", "time,rpm|0,1000|1,2000|2,3000"))
                   selectChannels("pv_cursor.csv", "rpm")
                   plotCommand("Single Plot")
                   Try
                       Dim plot As frmPlot = openPlots().Single()
                       Dim right As Integer = plot.ClientSize.Width - 21
                       ' A right click 21 pixels in from the client area's right edge sets cursor
                       ' B. Its label is expected to read the last sample, t = 2 and rpm = 3000.
                       Ui.Raise(plot, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, right, 100, 0))
                       Assert.Equal("B:  t = 2 s   rpm = 3000", Ui.Find(Of Label)(plot, Function(l) l.Text.StartsWith("B")).Text)
                   Finally
                       closePlots()
                   End Try
               End Sub)
    End Sub

    <Fact>
    Public Sub PlotCommandsRefuseWhatTheyCannotDraw()
        Ui.Run(Sub()
                   open(dataFile("pv_c.csv", "time,rpm,tps|0,1,2|1,2,3"), dataFile("pv_d.csv", "time,map|0,1|1,2"))
                   Ui.messages.Clear()

                   grid.ClearSelection()
                   ' With nothing selected, Overlay Plot should refuse and ask for a selection.
                   ' Cross Plot is then tried with one channel, and then with one channel from
                   ' each of two files.
                   plotCommand("Overlay Plot")
                   selectChannels("pv_c.csv", "rpm")
                   plotCommand("Cross Plot")
                   selectChannels("pv_c.csv", "rpm")
                   fileRows("pv_d.csv")(1).Selected = True
                   plotCommand("Cross Plot")
                   Assert.Empty(openPlots())

                   selectChannels("pv_c.csv", "rpm")
                   Try
                       ' 0 To MAX_FIGURES runs MAX_FIGURES + 1 times. Only MAX_FIGURES windows may
                       ' open, and the extra command should show MAX_FIGURES_STRING as the fourth
                       ' and last message.
                       For i As Integer = 0 To frmGlobal.MAX_FIGURES
                           plotCommand("Single Plot")
                       Next
                       Assert.Equal(frmGlobal.MAX_FIGURES, openPlots().Length)
                   Finally
                       closePlots()
                   End Try

                   Assert.Equal(4, Ui.messages.Count)
                   Assert.Contains("select", Ui.messages(0))
                   Assert.Contains("two channels of one file", Ui.messages(1))
                   Assert.Contains("two channels of one file", Ui.messages(2))
                   Assert.Equal(frmGlobal.MAX_FIGURES_STRING, Ui.messages(3))
               End Sub)
    End Sub

End Class
