Option Explicit On

''' <summary>
''' A text box for one number kept within myMinValue..myMaxValue and shown with myFormat.
''' </summary>
Public Class MyTextBox
    Inherits TextBox

    Public myMinValue As Single
    Public myMaxValue As Single
    Public myFormat As String

    ''' <summary>
    ''' The text read as a number (text that is no number reads as 0), clamped into range.
    ''' </summary>
    Public ReadOnly Property SingleValue() As Single
        Get
            Dim x As Single = CSng(Val(Text))
            If x > myMaxValue Then
                x = myMaxValue
            End If
            If x < myMinValue Then
                x = myMinValue
            End If
            Return x
        End Get
    End Property

    Public Property myValue() As Single
        Get
            Return SingleValue
        End Get
        Set(ByVal value As Single)
            Text = value.ToString(myFormat)
        End Set
    End Property

End Class

''' <summary>
''' A drop-down list that draws its items itself, each with MyFormatFlag (e.g. centred).
''' </summary>
Public Class MyComboBox
    Inherits ComboBox

    Public MyFormatFlag As TextFormatFlags

    Public Sub New()
        DropDownStyle = ComboBoxStyle.DropDownList
        DrawMode = DrawMode.OwnerDrawFixed
    End Sub

    Protected Overrides Sub OnDrawItem(ByVal e As DrawItemEventArgs)
        e.DrawBackground()
        If e.Index >= 0 Then
            TextRenderer.DrawText(e.Graphics, Items(e.Index).ToString, e.Font, e.Bounds, e.ForeColor, MyFormatFlag Or TextFormatFlags.VerticalCenter)
        End If
        e.DrawFocusRectangle()
        MyBase.OnDrawItem(e)
    End Sub

End Class

Public Class MyFrameBox
    Inherits GroupBox
End Class

''' <summary>
''' A grid of fixed size that shows values.
''' </summary>
Public Class simpleGrid
    Inherits DataGridView

    Public Sub New()
        AllowUserToAddRows = False
    End Sub

End Class

''' <summary>
''' A table of fixed size whose cells are edited. myEscKeyPressedFlag tells the CellEndEdit
''' handlers that the edit was left with Esc.
''' </summary>
Public Class MyOtherDataGridView
    Inherits DataGridView

    Public myEscKeyPressedFlag As Boolean

    Public Sub New()
        AllowUserToAddRows = False
    End Sub

    Protected Overrides Sub OnCellBeginEdit(ByVal e As DataGridViewCellCancelEventArgs)
        myEscKeyPressedFlag = False
        MyBase.OnCellBeginEdit(e)
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        If keyData = Keys.Escape And IsCurrentCellInEditMode Then
            myEscKeyPressedFlag = True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' A right click keeps the selection for the context menu; Mono's grid would otherwise select
    ''' the cell under the mouse alone. The menu still opens.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then
            MyBase.OnMouseDown(e)
        End If
    End Sub

End Class
