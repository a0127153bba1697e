Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Runs the tests' window work on one thread, which owns every window (the programs' default
''' form instances are kept per thread), and answers message boxes as a user would.
''' </summary>
Public Module Ui

    Private ReadOnly work As New BlockingCollection(Of Action)
    Private uiThread As Thread
    Private boxTimer As System.Windows.Forms.Timer

    ''' <summary>The text of every message box shown since the list was last cleared.</summary>
    Public ReadOnly messages As New List(Of String)
    ''' <summary>The button a Yes/No message box is answered with.</summary>
    Public answer As String = "Yes"

    Public Sub Run(ByVal action As Action)
        Dim failure As Exception = Nothing
        Dim done As New ManualResetEventSlim
        SyncLock work
            If uiThread Is Nothing Then
                uiThread = New Thread(AddressOf serve)
                uiThread.IsBackground = True
                uiThread.SetApartmentState(ApartmentState.STA)
                uiThread.Start()
            End If
        End SyncLock
        work.Add(Sub()
                     Try
                         action()
                     Catch ex As Exception
                         failure = ex
                     Finally
                         done.Set()
                     End Try
                 End Sub)
        done.Wait()
        If failure IsNot Nothing Then
            ExceptionDispatchInfo.Capture(failure).Throw()
        End If
    End Sub

    Private Sub serve()
        boxTimer = New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler boxTimer.Tick, AddressOf answerBoxes
        boxTimer.Start()
        For Each action As Action In work.GetConsumingEnumerable()
            action()
        Next
    End Sub

    Private Sub answerBoxes(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If f.GetType().Name = "MessageBoxForm" AndAlso f.Visible Then
                messages.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                For Each b As Button In f.Controls.OfType(Of Button)()
                    If b.Text = "OK" Or b.Text = answer Then
                        b.PerformClick()
                        Exit For
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>Lets the windows work for ms milliseconds.</summary>
    Public Sub Pump(ByVal ms As Integer)
        Dim until As Date = Now.AddMilliseconds(ms)
        Do
            Application.DoEvents()
            Thread.Sleep(5)
        Loop While Now < until
    End Sub

    ''' <summary>The first control under root of type T that matches, when a match is given.</summary>
    Public Function Find(Of T As Control)(ByVal root As Control, Optional ByVal match As Func(Of T, Boolean) = Nothing) As T
        For Each c As Control In root.Controls
            If TypeOf c Is T AndAlso (match Is Nothing OrElse match(CType(c, T))) Then
                Return CType(c, T)
            End If
            Dim inner As T = Find(c, match)
            If inner IsNot Nothing Then
                Return inner
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>Calls a control's protected On... method, as the user's mouse or keyboard would.</summary>
    Public Sub Raise(ByVal target As Object, ByVal method As String, ByVal e As EventArgs)
        target.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(target, {e})
    End Sub

    ''' <summary>
    ''' Runs open, which shows a modal T; while it is shown, work gets it, then it is closed.
    ''' </summary>
    Public Sub WhileShown(Of T As Form)(ByVal open As Action, ByVal work As Action(Of T))
        Dim failure As Exception = Nothing
        Dim poll As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler poll.Tick, Sub()
                                  Dim dialog As T = Application.OpenForms.OfType(Of T).FirstOrDefault()
                                  If dialog IsNot Nothing AndAlso dialog.Visible Then
                                      poll.Stop()
                                      Try
                                          work(dialog)
                                      Catch ex As Exception
                                          failure = ex
                                      End Try
                                      dialog.Close()
                                  End If
                              End Sub
        poll.Start()
        open()
        poll.Stop()
        If failure IsNot Nothing Then
            ExceptionDispatchInfo.Capture(failure).Throw()
        End If
    End Sub

    ''' <summary>The menu item of the form's menu with this text.</summary>
    Public Function MenuItem(ByVal form As Form, ByVal text As String) As ToolStripMenuItem
        Dim items As New Stack(Of ToolStripItem)(form.MainMenuStrip.Items.Cast(Of ToolStripItem))
        Do While items.Count > 0
            Dim item As ToolStripMenuItem = TryCast(items.Pop(), ToolStripMenuItem)
            If item IsNot Nothing Then
                If item.Text = text Then
                    Return item
                End If
                For Each inner As ToolStripItem In item.DropDownItems
                    items.Push(inner)
                Next
            End If
        Loop
        Return Nothing
    End Function

End Module
