Option Explicit On

''' <summary>
''' A wireframe of the open-loop duty table (engineData.bcOpenLoopSetPoint) over the RPM axis
''' (to the right) and the boost axis (into the picture), duty upwards.
''' </summary>
Public Class frm3dGraph
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fixed at frm3dGraphWindowNumber. It indexes saveWindow for this form's saved bounds, state
    ''' and open flag, and it is the value windowWithFocus holds while the form is active.
    ''' </summary>
    Private windowNumber As Integer
    Private surfacePen As New Pen(Color.LimeGreen, 1)
    Private axisBrush As New SolidBrush(Color.White)

    Public Sub New()
        windowNumber = frm3dGraphWindowNumber
        Me.Text = "3D Graph"
        Me.StartPosition = FormStartPosition.Manual
        Me.BackColor = Color.Black
        Me.DoubleBuffered = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Font = New Font("Arial", fontSize8, FontStyle.Regular)
    End Sub

    ''' <summary>
    ''' Only invalidates the form. The drawing happens in the Paint handler, so callers can call
    ''' this after any change to the table or its axes.
    ''' </summary>
    Public Sub reDrawSurface()
        Me.Invalidate()
    End Sub

    Private Sub frm3dGraph_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim points(5, 5) As PointF
        Dim col, row As Integer
        Dim rpmMin, rpmMax, boostMin, boostMax, dutyMax As Single
        Dim x, y, z As Single
        ' Leaves 60 pixels on each side, and 80 pixels vertically for the top margin and the two
        ' axis labels at the bottom.
        Dim width As Single = ClientSize.Width - 120
        Dim height As Single = ClientSize.Height - 80

        ' Before InitData sizes the table there is nothing to draw.
        If engineData.bcOpenLoopSetPoint Is Nothing Then
            Return
        End If
        rpmMin = engineData.bcRpmArray.Min : rpmMax = engineData.bcRpmArray.Max
        boostMin = engineData.bcBoostArray.Min : boostMax = engineData.bcBoostArray.Max
        dutyMax = 100

        ' Each axis is scaled to 0..1; equal ends give a flat 0.
        For col = 0 To 5
            For row = 0 To 5
                x = unitScale(engineData.bcRpmArray(col), rpmMin, rpmMax)
                y = unitScale(engineData.bcBoostArray(row), boostMin, boostMax)
                z = unitScale(EcuUnitsToPwm(engineData.bcOpenLoopSetPoint(col, row)), 0, dutyMax)
                ' Oblique projection: RPM moves right over 0.7 of the width; boost moves right
                ' over 0.3 of the width and up over 0.4 of the height; duty moves up over 0.6 of
                ' the height. For example, with a client area of 480 by 400 (width 360, height
                ' 320), x 1, y 0 and a duty of 500 counts (50 %, z 0.5) land at (312, 264).
                points(col, row) = New PointF(60 + x * width * 0.7 + y * width * 0.3, 40 + height - z * height * 0.6 - y * height * 0.4)
            Next
        Next
        ' Joins each point to its neighbour in the next RPM column and in the next boost row,
        ' giving a 6 by 6 mesh. The last column and the last row have no further neighbour.
        For col = 0 To 5
            For row = 0 To 5
                If col < 5 Then
                    e.Graphics.DrawLine(surfacePen, points(col, row), points(col + 1, row))
                End If
                If row < 5 Then
                    e.Graphics.DrawLine(surfacePen, points(col, row), points(col, row + 1))
                End If
            Next
        Next

        e.Graphics.DrawString("RPM " & rpmMin & " - " & rpmMax, Font, axisBrush, 60, ClientSize.Height - 35)
        e.Graphics.DrawString("Boost " & EcuUnitsToPressure(boostMin).ToString("F1") & " - " & EcuUnitsToPressure(boostMax).ToString("F1"), Font, axisBrush, 60, ClientSize.Height - 20)
        e.Graphics.DrawString("Duty 0 - 100 %", Font, axisBrush, 5, 5)
    End Sub

    ''' <summary>
    ''' Maps value linearly so that min gives 0 and max gives 1. The paint code passes each axis
    ''' array's own Min and Max, so RPM and boost points fall within 0..1.
    ''' </summary>
    Private Function unitScale(ByVal value As Single, ByVal min As Single, ByVal max As Single) As Single
        If max = min Then
            Return 0
        End If
        Return (value - min) / (max - min)
    End Function

    Private Sub frmActivated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        windowWithFocus = windowNumber
    End Sub

    Private Sub frmDeactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        windowWithFocus = 0
    End Sub

    ''' <summary>
    ''' Only a close by the user clears the open flag; any other close reason leaves it as it was.
    ''' With overrideDisposeFlag set, the close is cancelled and the form only hidden, so the same
    ''' instance can be shown again.
    ''' </summary>
    Private Sub frmFormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            saveWindow(windowNumber).open = False
        End If
        saveWindow(windowNumber).windowState = Me.WindowState
        If overrideDisposeFlag Then
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The saved bounds are applied only while the form is currently in the normal state. The saved
    ''' window state is applied after them, so a form that goes on to be maximised still holds its
    ''' normal bounds underneath.
    ''' </summary>
    Public Sub SetupWindow()
        saveWindow(windowNumber).open = True
        If WindowState = FormWindowState.Normal Then
            Me.Top = saveWindow(windowNumber).top
            Me.Left = saveWindow(windowNumber).left
            Me.Width = saveWindow(windowNumber).width
            Me.Height = saveWindow(windowNumber).height
        End If
        Me.WindowState = saveWindow(windowNumber).windowState
        Me.Visible = True
        reDrawSurface()
    End Sub

    ''' <summary>
    ''' Saves the bounds only in the normal state, so a maximised size never overwrites the saved
    ''' normal size. The redraw rescales the mesh to the new client area.
    ''' </summary>
    Private Sub frm_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        If WindowState = FormWindowState.Normal Then
            saveWindow(windowNumber).top = Me.Top
            saveWindow(windowNumber).left = Me.Left
            saveWindow(windowNumber).width = Me.Width
            saveWindow(windowNumber).height = Me.Height
        End If
        reDrawSurface()
    End Sub

End Class
