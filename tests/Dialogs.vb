''' <summary>
''' Drives the library's modal dialogs: once a matching form is shown, Act runs on it inside the
''' dialog's own message loop.
''' </summary>
Friend Module Dialogs

    ''' <summary>
    ''' A failure inside Act closes the dialog and is thrown again by the next CheckDialogs.
    ''' </summary>
    Friend Failure As Exception = Nothing

    Friend Sub WhenShown(ByVal Match As Func(Of Form, Boolean), ByVal Act As Action(Of Form))
        Dim Poll As New Timer With {.Interval = 100}
        AddHandler Poll.Tick, Sub()
                                  For Each Shown As Form In Application.OpenForms.Cast(Of Form).ToArray
                                      If Shown.Visible AndAlso Match(Shown) Then
                                          Poll.Stop()
                                          Poll.Dispose()
                                          Try
                                              Act(Shown)
                                          Catch ex As Exception
                                              Failure = ex
                                              Shown.Close()
                                          End Try
                                          Exit For
                                      End If
                                  Next
                              End Sub
        Poll.Start()
    End Sub

    Friend Sub CheckDialogs()
        Dim Thrown As Exception = Failure
        Failure = Nothing
        If Thrown IsNot Nothing Then Throw New Exception("Dialog step failed: " & Thrown.Message, Thrown)
    End Sub

    Friend Function FindControl(ByVal Parent As Control, ByVal Name As String) As Control
        Dim Found As Control() = Parent.Controls.Find(Name, True)
        Return If(Found.Length > 0, Found(0), Nothing)
    End Function

    ''' <summary>
    ''' Presses the named button of the next message box and records the text it showed.
    ''' </summary>
    Friend Sub PressOnMessage(ByVal ButtonName As String, Optional ByVal Shown As List(Of String) = Nothing)
        WhenShown(Function(f) FindControl(f, "txtMessage") IsNot Nothing,
                  Sub(f)
                      If Shown IsNot Nothing Then Shown.Add(FindControl(f, "txtMessage").Text)
                      CType(FindControl(f, ButtonName), Button).PerformClick()
                  End Sub)
    End Sub

    Friend Sub SetText(ByVal Parent As Control, ByVal Name As String, ByVal Text As String)
        FindControl(Parent, Name).Text = Text
    End Sub

    ''' <summary>
    ''' Presses OK; a dialog that stays open (its input refused) is cancelled, so that the test
    ''' fails instead of waiting.
    ''' </summary>
    Friend Sub Submit(ByVal Dialog As Form)
        Click(Dialog, "btnOk")
        If Dialog.Visible Then Click(Dialog, "btnCancel")
    End Sub

    Friend Sub Click(ByVal Parent As Control, ByVal Name As String)
        Dim Target As Button = CType(FindControl(Parent, Name), Button)
        Assert.True(Target.Enabled, Name & " is disabled")
        Target.PerformClick()
    End Sub

End Module

''' <summary>
''' While it lives, presses the named button of every message box shown and keeps their texts.
''' </summary>
Friend NotInheritable Class MessageAnswerer
    Implements IDisposable

    Friend ReadOnly Texts As New List(Of String)
    Private ReadOnly Poll As New Timer With {.Interval = 100}

    Friend Sub New(Optional ByVal ButtonName As String = "OK")
        AddHandler Poll.Tick, Sub()
                                  For Each Shown As Form In Application.OpenForms.Cast(Of Form).ToArray
                                      Dim Message As Control = FindControl(Shown, "txtMessage")
                                      If Shown.Visible AndAlso Message IsNot Nothing AndAlso Shown.Tag Is Nothing Then
                                          Shown.Tag = "answered"
                                          Texts.Add(Message.Text)
                                          CType(FindControl(Shown, ButtonName), Button).PerformClick()
                                      End If
                                  Next
                              End Sub
        Poll.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Poll.Stop()
        Poll.Dispose()
    End Sub

End Class
