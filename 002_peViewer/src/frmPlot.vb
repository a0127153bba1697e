Option Explicit On

''' <summary>
''' One figure: channels of rawData drawn against time (single, overlay, multi) or the second
''' channel against the first (cross). A left click puts cursor A, a right click cursor B; the
''' readouts above the plot show the time and the values at each.
''' </summary>
Public Class frmPlot
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' frmFigureWindowNumberStart plus the slot, so each myPlot slot has its own saveWindow record
    ''' of position, size, open flag and window state.
    ''' </summary>
    Private windowNumber As Integer
    ''' <summary>
    ''' The myPlot index this figure occupies. FormClosing sets that entry back to Nothing, so
    ''' frmMain's openPlot can reuse the slot.
    ''' </summary>
    Private slot As Integer
    ''' <summary>
    ''' One of the PLOT_TYPE constants. It decides the strip count, the x data, the series count,
    ''' and whether series are drawn as lines or dots.
    ''' </summary>
    Private plotType As Integer
    ''' <summary>
    ''' Parallel with columnIndex: entry i is channel rawData(rawIndex(i)).data(columnIndex(i)). In
    ''' a cross plot, entry 0 is the x channel and entry 1 the y channel.
    ''' </summary>
    Private rawIndex() As Integer
    Private columnIndex() As Integer
    ''' <summary>Cursor A (0) and B (1) in x axis units; NaN until placed.</summary>
    Private cursorX() As Single = {Single.NaN, Single.NaN}
    ''' <summary>
    ''' readout(0) shows cursor A and readout(1) shows cursor B.
    ''' </summary>
    Private readout(1) As Label

    ''' <summary>
    ''' Pixel margins around the plot area. The left margin holds the y labels, which are drawn at x
    ''' = 2.
    ''' </summary>
    Private Const MARGIN_LEFT As Integer = 70
    Private Const MARGIN_RIGHT As Integer = 20
    Private Const MARGIN_TOP As Integer = 10
    Private Const MARGIN_BOTTOM As Integer = 30

    Public Sub New(ByVal slot As Integer, ByVal plotType As Integer, ByVal rawIndex() As Integer, ByVal columnIndex() As Integer)
        Dim names As New List(Of String)
        Dim i As Integer

        Me.slot = slot
        Me.plotType = plotType
        Me.rawIndex = rawIndex
        Me.columnIndex = columnIndex
        windowNumber = frmFigureWindowNumberStart + slot

        For i = 0 To UBound(rawIndex)
            names.Add(channelName(i))
        Next
        Select Case plotType
            Case PLOT_TYPE_SINGLE
                Me.Text = "Single Plot: "
            Case PLOT_TYPE_OVERLAY
                Me.Text = "Overlay Plot: "
            Case PLOT_TYPE_MULTI
                Me.Text = "Multi Plot: "
            Case PLOT_TYPE_CROSS
                Me.Text = "Cross Plot: "
        End Select
        Me.Text &= String.Join(", ", names)
        Me.StartPosition = FormStartPosition.Manual
        Me.BackColor = myColors(PLOT_BACKGROUND_COLOR_INDEX)
        Me.DoubleBuffered = True
        Me.Font = New Font("Arial", fontSize8, FontStyle.Regular)

        ' B is added before A, and the last-added top-docked control takes the topmost place. So A
        ' sits at the very top with B below it, and readout(1).Bottom is the lower edge of both,
        ' as stripRect assumes.
        For i = 1 To 0 Step -1
            readout(i) = New Label
            Me.Controls.Add(readout(i))
            With readout(i)
                .Dock = DockStyle.Top
                .AutoSize = False
                .Height = 18
                ' B's background is the myColors entry after PLOT_POSITION_BACKGROUND_A.
                .BackColor = myColors(PLOT_POSITION_BACKGROUND_A + i)
                .ForeColor = myColors(PLOT_AXIS_COLOR_INDEX)
                .Text = Chr(Asc("A") + i) & ":"
            End With
        Next
    End Sub

    Private Function channelName(ByVal i As Integer) As String
        Return rawData(rawIndex(i)).name(columnIndex(i))
    End Function

    ''' <summary>
    ''' A multi plot has one strip per channel; every other type draws all series in one strip.
    ''' </summary>
    Private Function stripCount() As Integer
        If plotType = PLOT_TYPE_MULTI Then
            Return rawIndex.Length
        End If
        Return 1
    End Function

    Private Function stripRect(ByVal strip As Integer) As Rectangle
        Dim top As Integer = readout(1).Bottom + MARGIN_TOP
        Dim height As Single = (ClientSize.Height - top - MARGIN_BOTTOM) / stripCount()
        ' Example: ClientSize.Height 500 and readout(1).Bottom 36 give top 46. Three strips then
        ' give height (500 - 46 - 30) / 3 = 141.33, so strip 1 starts at CInt(187.33) = 187 and is
        ' CInt(141.33) - 4 = 137 high. The 4 pixels left over separate the strips.
        Return New Rectangle(MARGIN_LEFT, CInt(top + strip * height), ClientSize.Width - MARGIN_LEFT - MARGIN_RIGHT, CInt(height) - 4)
    End Function

    ''' <summary>
    ''' The x values of series i: its file's time, or for a cross plot the first channel.
    ''' </summary>
    Private Function xData(ByVal i As Integer) As Single()
        ' In a cross plot every series uses channel 0 as x. Otherwise x is column 0 of the series'
        ' own file, its time column.
        If plotType = PLOT_TYPE_CROSS Then
            Return rawData(rawIndex(0)).data(columnIndex(0))
        End If
        Return rawData(rawIndex(i)).data(0)
    End Function

    Private Function yChannel(ByVal i As Integer) As Integer
        If plotType = PLOT_TYPE_CROSS Then
            Return 1
        End If
        Return i
    End Function

    Private Function seriesCount() As Integer
        If plotType = PLOT_TYPE_CROSS Then
            Return 1
        End If
        Return rawIndex.Length
    End Function

    ''' <summary>
    ''' Scans the full x arrays on every paint and click. Equal ends are widened by 1 so the
    ''' scalings in Paint and MouseDown never divide by zero; for example, a single sample at t = 2
    ''' gives a range of 2 to 3.
    ''' </summary>
    Private Sub xRange(ByRef min As Single, ByRef max As Single)
        Dim i As Integer
        min = Single.MaxValue
        max = Single.MinValue
        For i = 0 To seriesCount() - 1
            min = Math.Min(min, xData(i).Min())
            max = Math.Max(max, xData(i).Max())
        Next
        If max = min Then
            max = min + 1
        End If
    End Sub

    ''' <summary>
    ''' The y range of a strip: its own channel in a multi plot, else all the plotted channels.
    ''' </summary>
    Private Sub yRange(ByVal strip As Integer, ByRef min As Single, ByRef max As Single)
        Dim i, c As Integer
        min = Single.MaxValue
        max = Single.MinValue
        For i = 0 To seriesCount() - 1
            ' Uses the min and max stored per channel when the file was read, not a fresh scan of
            ' the data.
            If plotType <> PLOT_TYPE_MULTI Or i = strip Then
                c = yChannel(i)
                min = Math.Min(min, rawData(rawIndex(c)).min(columnIndex(c)))
                max = Math.Max(max, rawData(rawIndex(c)).max(columnIndex(c)))
            End If
        Next
        If max = min Then
            max = min + 1
        End If
    End Sub

    Private Function xFormat() As String
        If plotType = PLOT_TYPE_CROSS Then
            Return rawData(rawIndex(0)).format(columnIndex(0))
        End If
        ' Outside cross plots, the time format of entry 0's file labels the x axis, even when an
        ' overlay mixes files.
        Return rawData(rawIndex(0)).format(0)
    End Function

    Private Sub frmPlot_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim g As Graphics = e.Graphics
        Dim axisPen As New Pen(myColors(PLOT_AXIS_COLOR_INDEX))
        Dim axisBrush As New SolidBrush(myColors(PLOT_AXIS_COLOR_INDEX))
        Dim xMin, xMax, yMin, yMax As Single
        Dim rect As Rectangle
        Dim strip, i, c, n As Integer
        Dim x() As Single
        Dim y() As Single
        Dim format As String

        xRange(xMin, xMax)
        For strip = 0 To stripCount() - 1
            rect = stripRect(strip)
            ' A strip this small aborts the whole paint, so no series or cursors are drawn either.
            If rect.Width < 2 Or rect.Height < 2 Then
                Return
            End If
            g.DrawRectangle(axisPen, rect)
            yRange(strip, yMin, yMax)
            c = yChannel(strip)
            format = rawData(rawIndex(c)).format(columnIndex(c))
            g.DrawString(yMax.ToString(format), Font, axisBrush, 2, rect.Top)
            g.DrawString(yMin.ToString(format), Font, axisBrush, 2, rect.Bottom - Font.Height)
        Next
        ' rect still holds the last strip, so the x labels sit under the bottom strip.
        g.DrawString(xMin.ToString(xFormat()), Font, axisBrush, rect.Left, rect.Bottom + 4)
        g.DrawString(xMax.ToString(xFormat()), Font, axisBrush, rect.Right - g.MeasureString(xMax.ToString(xFormat()), Font).Width, rect.Bottom + 4)

        For i = 0 To seriesCount() - 1
            If plotType = PLOT_TYPE_MULTI Then
                strip = i
            Else
                strip = 0
            End If
            rect = stripRect(strip)
            yRange(strip, yMin, yMax)
            c = yChannel(i)
            x = xData(i)
            y = rawData(rawIndex(c)).data(columnIndex(c))
            Dim points(UBound(x)) As PointF
            For n = 0 To UBound(x)
                ' Example: xMin 0, xMax 10, rect.Left 70 and rect.Width 400 put x = 2.5 at 70 +
                ' 0.25 * 400 = 170. Y is inverted, so yMax lands on rect.Top and yMin on
                ' rect.Bottom.
                points(n) = New PointF(rect.Left + (x(n) - xMin) / (xMax - xMin) * rect.Width, rect.Bottom - (y(n) - yMin) / (yMax - yMin) * rect.Height)
            Next
            Dim linePen As New Pen(myColors(PLOT_LINE_1_COLOR_INDEX + i))
            ' DrawLines needs at least two points. A single sample, and every cross plot, is drawn
            ' as 2×2 dots instead.
            If plotType = PLOT_TYPE_CROSS Or points.Length < 2 Then
                For n = 0 To UBound(points)
                    g.FillRectangle(linePen.Brush, points(n).X - 1, points(n).Y - 1, 2, 2)
                Next
            Else
                g.DrawLines(linePen, points)
            End If
            ' In a shared strip each series' name is shifted 100 px further right so the labels do
            ' not overlap. In a multi plot each name sits at its own strip's left.
            g.DrawString(channelName(c), Font, linePen.Brush, rect.Left + 4 + 100 * If(plotType = PLOT_TYPE_MULTI, 0, i), rect.Top + 2)
        Next

        For i = 0 To 1
            If Not Single.IsNaN(cursorX(i)) Then
                ' The cursor spans from the top of strip 0 to the bottom of the last series'
                ' strip, which is the bottom strip, using the same x mapping as the series.
                Dim px As Single = stripRect(0).Left + (cursorX(i) - xMin) / (xMax - xMin) * stripRect(0).Width
                g.DrawLine(New Pen(myColors(CURSOR_A_COLOR_INDEX + i)), px, stripRect(0).Top, px, rect.Bottom)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Left button: cursor A, right button: cursor B, at the x clicked inside the plot.
    ''' </summary>
    Private Sub frmPlot_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Dim cursor As Integer
        Dim xMin, xMax As Single
        ' All strips share strip 0's left and right edges, so only its horizontal extent matters.
        Dim rect As Rectangle = stripRect(0)

        If e.Button = MouseButtons.Left Then
            cursor = 0
        ElseIf e.Button = MouseButtons.Right Then
            cursor = 1
        Else
            Return
        End If
        ' Clicks in the margins leave the cursor unchanged. The click's y position is not used.
        If e.X < rect.Left Or e.X > rect.Right Then
            Return
        End If
        xRange(xMin, xMax)
        ' The inverse of the paint mapping: with the numbers above, e.X = 170 gives 0 + 100 / 400
        ' * 10 = 2.5.
        cursorX(cursor) = xMin + (e.X - rect.Left) / rect.Width * (xMax - xMin)
        ' Only the moved cursor's readout is rewritten; the other keeps its text.
        updateReadout(cursor)
        Invalidate()
    End Sub

    ''' <summary>
    ''' The time and the value of each channel at the sample nearest the cursor.
    ''' </summary>
    Private Sub updateReadout(ByVal cursor As Integer)
        Dim text As String = Chr(Asc("A") + cursor) & ":"
        Dim i, c, n As Integer
        Dim entry As rawDataType

        For i = 0 To seriesCount() - 1
            ' A cross plot has one series, so entry is entry 0's file, and the y channel is read
            ' from that same file. frmMain's CreateCrossPlot requires both channels to come from
            ' one file.
            entry = rawData(rawIndex(i))
            ' Each series finds its own nearest sample, because overlaid files can have different
            ' times. In a cross plot the match is on channel 0, so t is the time of the sample
            ' whose x is nearest.
            n = nearest(xData(i), cursorX(cursor))
            If i = 0 Then
                text &= "  t = " & entry.data(0)(n).ToString(entry.format(0)) & " s"
                If plotType = PLOT_TYPE_CROSS Then
                    text &= "   " & channelName(0) & " = " & entry.data(columnIndex(0))(n).ToString(entry.format(columnIndex(0)))
                End If
            End If
            c = yChannel(i)
            text &= "   " & channelName(c) & " = " & entry.data(columnIndex(c))(n).ToString(entry.format(columnIndex(c)))
        Next
        readout(cursor).Text = text
    End Sub

    ''' <summary>
    ''' A linear scan with no sorting assumed, so it also works on non-monotonic cross-plot x
    ''' values. On a tie the earlier index wins.
    ''' </summary>
    Private Function nearest(ByVal x() As Single, ByVal value As Single) As Integer
        Dim n As Integer
        Dim best As Integer = 0
        For n = 1 To UBound(x)
            If Math.Abs(x(n) - value) < Math.Abs(x(best) - value) Then
                best = n
            End If
        Next
        Return best
    End Function

    Private Sub frmPlot_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        windowWithFocus = windowNumber
    End Sub

    Private Sub frmPlot_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        windowWithFocus = 0
    End Sub

    ''' <summary>
    ''' A figure really closes, and its myPlot slot is free again.
    ''' </summary>
    Private Sub frmPlot_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only a close by the user clears the open flag. A figure closed with the application or
        ' by code keeps it set.
        If e.CloseReason = CloseReason.UserClosing Then
            saveWindow(windowNumber).open = False
        End If
        saveWindow(windowNumber).windowState = Me.WindowState
        ' Frees the slot for openPlot.
        myPlot(slot) = Nothing
    End Sub

    Public Sub SetupWindow()
        saveWindow(windowNumber).open = True
        ' Stored bounds are applied only in the normal state, and the stored window state is
        ' applied after them.
        If WindowState = FormWindowState.Normal Then
            Me.Top = saveWindow(windowNumber).top
            Me.Left = saveWindow(windowNumber).left
            Me.Width = saveWindow(windowNumber).width
            Me.Height = saveWindow(windowNumber).height
        End If
        Me.WindowState = saveWindow(windowNumber).windowState
        Me.Visible = True
    End Sub

    Public Sub SaveFormPosition()
        ' Bounds are saved only in the normal state, so maximizing or minimizing does not
        ' overwrite the stored normal-state size.
        If WindowState = FormWindowState.Normal Then
            saveWindow(windowNumber).top = Me.Top
            saveWindow(windowNumber).left = Me.Left
            saveWindow(windowNumber).width = Me.Width
            saveWindow(windowNumber).height = Me.Height
        End If
    End Sub

    Private Sub frmPlot_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' The strips and all the scaling depend on ClientSize, so any resize needs a full repaint.
        Invalidate()
    End Sub

    Private Sub frmPlot_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        ' ResizeEnd fires once a user move or resize finishes, so the bounds are stored once
        ' rather than on every intermediate size.
        SaveFormPosition()
    End Sub

End Class
