' Shows a help window listing ways to reach support, and opens the matching web, mail or
' remote-support link when one of three clickable labels is clicked. Load builds the labels, gives
' them their text and then stacks them vertically. Hovering turns a clickable label red, and
' leaving restores the colours saved from webLabel at load. Every click handler routes its link
' through openLink.
Imports System.Text

Public Class frmGetHelp
    ''' <summary>
    ''' These are set only in Load, from webLabel, yet the mouse-leave handlers of all three
    ''' clickable labels restore to them, so they must be captured before any hover can occur.
    ''' </summary>
    Private foreColorSave As Color
    Private backColorSave As Color

    ''' <summary>
    ''' UBound is 5, so six labels exist (indices 0 to 5), but only indices 0 and 1 are given text
    ''' and positions below.
    ''' </summary>
    Dim myLabel(5) As Label

    Private Sub frmGetHelp_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim controlCount As Integer

        ' Each label is added to Controls so that it appears on the form.
        For controlCount = 0 To UBound(myLabel)
            myLabel(controlCount) = New Label
            Me.Controls.Add(myLabel(controlCount))
            With myLabel(controlCount)
                .AutoSize = True
                .Font = New System.Drawing.Font("Arial", fontSize10, System.Drawing.FontStyle.Regular)
            End With
        Next

        With teamViewerLabel
            .AutoSize = True
            .Font = New System.Drawing.Font("Arial", fontSize10, System.Drawing.FontStyle.Regular)
        End With
        With emailLabel
            .AutoSize = True
            .Font = New System.Drawing.Font("Arial", fontSize10, System.Drawing.FontStyle.Regular)
        End With

        With webLabel
            .Font = New System.Drawing.Font("Arial", fontSize10, System.Drawing.FontStyle.Regular)
            foreColorSave = .ForeColor
            backColorSave = .BackColor
        End With

        ' Text must be assigned before the positioning block, because AutoSize labels take their
        ' height from their text and each Location reads the previous label's Bottom.
        myLabel(0).Text = "Ways to get help."
        '          012345678901234567890123456789012345678901234567890123456789
        webLabel.Text = "1) Check out our web site. www.vendor.example (click here)"
        myLabel(1).Text = "2) Call Support 555-010-0199"
        emailLabel.Text = "3) Email Support (click here)"
        teamViewerLabel.Text = "4) Launch TeamViewer (click here)"

        ' Each label sits 10 pixels below the one above. For example, if myLabel(0) at y 15 is 16
        ' pixels high, its Bottom is 31 and webLabel goes at y 41.
        myLabel(0).Location = New Point(10, 15)
        webLabel.Location = New Point(myLabel(0).Left, myLabel(0).Bottom + 10)
        myLabel(1).Location = New Point(webLabel.Left, webLabel.Bottom + 10)
        emailLabel.Location = New Point(myLabel(1).Left, myLabel(1).Bottom + 10)
        teamViewerLabel.Location = New Point(emailLabel.Left, emailLabel.Bottom + 10)

    End Sub

    ''' <summary>
    ''' Only ForeColor changes on hover, while leave resets both ForeColor and BackColor.
    ''' </summary>
    Private Sub webLabel_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles webLabel.MouseHover
        webLabel.ForeColor = Color.Red
    End Sub

    Private Sub webLabel_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles webLabel.MouseLeave
        webLabel.ForeColor = foreColorSave
        webLabel.BackColor = backColorSave
    End Sub

    Private Sub webLabel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles webLabel.Click
        openLink("http://www.vendor.example")
    End Sub

    Private Sub emailLabel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles emailLabel.Click
        ' The query begins with "?" after the address, and "&" separates the body parameter from
        ' the subject.
        Dim uriString As New StringBuilder

        With uriString
            .Append("mailto:support@vendor.example")
            .Append("?subject=support for IG2: " & versionString)
            .Append("&body=my email body message")
        End With

        openLink(uriString.ToString)
    End Sub

    Private Sub emailLabel_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles emailLabel.MouseHover
        emailLabel.ForeColor = Color.Red
    End Sub

    Private Sub emailLabel_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles emailLabel.MouseLeave
        emailLabel.ForeColor = foreColorSave
        emailLabel.BackColor = backColorSave
    End Sub

    Private Sub teamViewerLabel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles teamViewerLabel.Click
        openLink("http://898.tv/vendor-support")
    End Sub

    ''' <summary>
    ''' Opens a link with the desktop's opener. Mono on Linux does not hand a link to it, so there
    ''' the link goes to xdg-open.
    ''' </summary>
    Private Sub openLink(ByVal link As String)
        ' Only Win32Exception triggers the fallback, and any other exception propagates to the
        ' click handler. The quotes keep the whole link one argument.
        Try
            System.Diagnostics.Process.Start(link)
        Catch ex As System.ComponentModel.Win32Exception
            System.Diagnostics.Process.Start("xdg-open", """" & link & """")
        End Try
    End Sub

    Private Sub teamViewerLabel_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles teamViewerLabel.MouseHover
        teamViewerLabel.ForeColor = Color.Red
    End Sub

    Private Sub teamViewerLabel_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles teamViewerLabel.MouseLeave
        teamViewerLabel.ForeColor = foreColorSave
        teamViewerLabel.BackColor = backColorSave
    End Sub
End Class
