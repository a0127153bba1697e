Public Class MyDataGridView
    Inherits DataGridView

    ''' <summary>
    ''' A right click keeps the selection for the context menu; Mono's grid would otherwise select
    ''' the row under the mouse alone. The menu still opens.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then
            MyBase.OnMouseDown(e)
        End If
    End Sub
End Class
