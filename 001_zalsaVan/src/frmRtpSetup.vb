''' <summary>
''' Lets the user edit the max and min of an rtpDataType record. Load builds every control at
''' runtime: an OK button, an info label and two labelled MyTextBox fields. Each field's Tag (0 for
''' max, 1 for min) sends its LostFocus event to one shared handler. That handler writes the new
''' value into myData only if max stays greater than min, then redisplays both values. OK only sets
''' DialogResult, because each edit is already stored in myData when its field loses focus.
''' </summary>
Public Class frmRtpSetup
    Public myData As rtpDataType
    Private myButton As Button
    Private infoLabel As Label
    ''' <summary>
    ''' Index 0 is max and index 1 is min, and the Tag values set in Load depend on that order.
    ''' </summary>
    Private myText(1) As MyTextBox
    Private myLabel(1) As Label

    Public Sub New(ByRef data As rtpDataType)
        InitializeComponent()
        myData = data

    End Sub

    Private Sub frmRtpSetup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = myData.name

        myButton = New Button()
        Me.Controls.Add(myButton)
        With myButton
            .Width = 30
            .Text = "OK"
            ' Centres the button across the width and places it 10 pixels above the bottom edge,
            ' using its default height.
            .Location = New Point(CInt((Me.ClientSize.Width - .Width) / 2), Me.ClientSize.Height - Me.myButton.Height - 10)
            AddHandler .Click, AddressOf Me.myButton_click
        End With

        'Now we put the label that tell user to define the max and min for the RPM led.
        'First define it.
        infoLabel = New Label()
        Me.Controls.Add(infoLabel)
        With infoLabel
            .AutoSize = True
            .Text = "Please define the max and min for " + myData.name
            .Location = New Point(10, 10)
        End With

        'Now define two textboxes and their data check event
        Dim i As Integer
        ' UBound(myLabel) is 1, so this builds two label and textbox pairs.
        For i = 0 To UBound(myLabel)
            myLabel(i) = New Label()
            Me.Controls.Add(myLabel(i))
            With myLabel(i)
                .AutoSize = True
            End With

            myText(i) = New MyTextBox
            Me.Controls.Add(myText(i))
            With myText(i)
                'format the textAlignment
                .TextAlign = HorizontalAlignment.Center
                .myMinValue = -100000
                .myMaxValue = 100000

                'Put a tag value on the textBox to distinguish the text value are for max or min
                .Tag = i
                AddHandler .LostFocus, AddressOf Me.myText_lostFocus
            End With
        Next
        myLabel(0).Text = "Max"
        myLabel(1).Text = "Min"
        myText(0).Text = myData.max.ToString(myData.formatStr)
        myText(1).Text = myData.min.ToString(myData.formatStr)

        With myLabel(0)
            .Location = New Point(10, 50)
        End With

        With myLabel(1)
            ' Puts the min label 15 pixels below the max label, and each textbox is then aligned
            ' to its label's Top.
            .Location = New Point(10, myLabel(0).Bottom + 15)
        End With

        With myText(0)
            .Location = New Point(100, myLabel(0).Top + frmGlobal.LabelToTextBoxOffset)
        End With
        With myText(1)
            .Location = New Point(100, myLabel(1).Top + frmGlobal.LabelToTextBoxOffset)
        End With


    End Sub
    Private Sub myButton_click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    Private Sub myText_lostFocus(ByVal sender As Object, ByVal e As EventArgs)
        ' Tag holds the index set in Load, and it both selects the textbox and chooses the case
        ' below.
        Dim textIndex As Object = CType(sender, MyTextBox).Tag
        Dim newValue As Single = myText(CInt(textIndex)).SingleValue
        Select Case textIndex
            Case 0
                'Change the max value
                If newValue > myData.min Then
                    myData.max = newValue
                Else
                    frmMain.myMsgBox("Max needs to be greater than min!", myMsgBoxType.Ok, False)
                End If
            Case 1
                'Change the min value
                If newValue < myData.max Then
                    myData.min = newValue
                Else
                    frmMain.myMsgBox("Min needs to be less than max!", myMsgBoxType.Ok, False)
                End If
        End Select
        ' Both fields are refreshed after every edit, so a rejected entry reverts to the stored
        ' value and an accepted one is reformatted with formatStr.
        myText(0).Text = myData.max.ToString(myData.formatStr)
        myText(1).Text = myData.min.ToString(myData.formatStr)
    End Sub

End Class
