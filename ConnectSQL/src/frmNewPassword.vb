' Implements a password-change dialog that localizes its captions by the thread culture and shares
' one set of handlers across its three text boxes and two buttons. CheckState runs on every text
' change and enables OK only when the entries are complete and consistent. On OK, the click
' handler validates the entries, then calls ChangeUserPassword or ChangeExpPassword depending on
' ChangeState. After a successful call it stores the new password in NewPasswordStr and closes
' with DialogResult.OK. ChangeState 2 drops the old-password requirement and disables that box on
' activation.
Imports System.Threading

Friend Class frmNewPassword
    ''' <summary>
    ''' Minimum length of the new password, read once in the constructor and used by CheckState.
    ''' </summary>
    Private PasswordLen As Integer
    ''' <summary>
    ''' Set when a box gains focus and cleared by the next mouse or key release, so only the first
    ''' click after entering keeps the whole text selected.
    ''' </summary>
    Private ControlName As String = "" 'Имя последнего активного контрола
    ''' <summary>
    ''' 2 means the old password is neither required nor checked and the expired-password call is
    ''' used; any other value goes through the ordinary change.
    ''' </summary>
    Public ChangeState As Integer = 1 'Тип смены пароля
    ''' <summary>
    ''' Passed unchanged to ChangeExpPassword when ChangeState is 2.
    ''' </summary>
    Public PDescr As String = ""

    Public Sub New()

        On Error Resume Next

        Call InitializeComponent()

        ' Any culture whose name starts with "ru" gets Russian captions; every other culture gets
        ' English.
        If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
            Me.lblOldPassword.Text = "Старый:"
            Me.lblNewPassword.Text = "Новый:"
            Me.lblConfirmPassword.Text = "Повтор:"
            Me.Text = "Смена пароля пользователя"
        Else
            Me.lblOldPassword.Text = "Old:"
            Me.lblNewPassword.Text = "New:"
            Me.lblConfirmPassword.Text = "Confirm:"
            Me.Text = "Change User Password"
        End If
        ' Must be read before CheckState runs at the end of the constructor, or the length test
        ' would compare against zero.
        PasswordLen = GetLenghtPSW()
        AddHandler Me.txtConfirmPassword.TextChanged, AddressOf txtDialog_TextChanged
        AddHandler Me.txtConfirmPassword.MouseUp, AddressOf txtDialog_MouseUp
        AddHandler Me.txtConfirmPassword.Enter, AddressOf txtDialog_Enter
        AddHandler Me.txtConfirmPassword.KeyUp, AddressOf txtDialog_KeyUp
        AddHandler Me.txtNewPassword.TextChanged, AddressOf txtDialog_TextChanged
        AddHandler Me.txtNewPassword.MouseUp, AddressOf txtDialog_MouseUp
        AddHandler Me.txtNewPassword.Enter, AddressOf txtDialog_Enter
        AddHandler Me.txtNewPassword.KeyUp, AddressOf txtDialog_KeyUp
        AddHandler Me.txtOldPassword.TextChanged, AddressOf txtDialog_TextChanged
        AddHandler Me.txtOldPassword.MouseUp, AddressOf txtDialog_MouseUp
        AddHandler Me.txtOldPassword.Enter, AddressOf txtDialog_Enter
        AddHandler Me.txtOldPassword.KeyUp, AddressOf txtDialog_KeyUp

        AddHandler Me.btnCancel.Click, AddressOf btnDialog_Click
        AddHandler Me.btnOk.Click, AddressOf btnDialog_Click

        ' Sets the initial state of OK, which starts disabled because all boxes are empty.
        Call CheckState()

    End Sub

    Private Sub btnDialog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        On Error Resume Next

        If sender.Equals(Me.btnOk) Then
            ' The old entry must equal the password held in the current connection parameters,
            ' unless ChangeState is 2.
            If (Me.txtOldPassword.Text <> mdConnectionParameters("Password").Value) And (ChangeState <> 2) Then
                If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    mdMsgActivate("Некорректно введен старый пароль." & vbCrLf & _
                        "Проверьте раскладку клавиатуры и попробуйте еще раз.", Nothing)
                Else
                    mdMsgActivate("Old Password is Invalid." & vbCrLf & _
                        "Check the Keyboard Layout and Try Again.", Nothing)
                End If
                Exit Sub
            ElseIf (Me.txtOldPassword.Text = Me.txtNewPassword.Text) And (ChangeState <> 2) Then
                If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    mdMsgActivate("Некорректно введен новый пароль." & vbCrLf & _
                        "Новый пароль совпадает со старым.", Nothing)
                Else
                    mdMsgActivate("New Password is Invalid." & vbCrLf & _
                        "The New Password is the same as the Old.", Nothing)
                End If
                Exit Sub
            ElseIf IsNumeric(Me.txtNewPassword.Text) Then
                If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    mdMsgActivate("Новый пароль слишком прост." & vbCrLf & _
                          "По условиям комплектования паролей он должен содержать как числовые, так и буквенные символы.", Nothing)
                Else
                    mdMsgActivate("The New Password is Too Simple." & vbCrLf & _
                          "The New Password Must Contain Both Numbers and Letters.", Nothing)
                End If
            ElseIf Me.txtNewPassword.Text Like "*#*" = False OrElse Not Me.txtNewPassword.Text.Any(AddressOf Char.IsLetter) Then
                If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    mdMsgActivate("Новый пароль слишком прост." & vbCrLf & _
                         "По условиям комплектования паролей он должен содержать как числовые, так и буквенные символы.", Nothing)
                    Exit Sub
                Else
                    mdMsgActivate("The New Password is Too Simple." & vbCrLf & _
                         "The New Password Must Contain Both Numbers and Letters.", Nothing)
                    Exit Sub
                End If

            Else
                ' A False result from either call leaves the dialog open, so NewPasswordStr is
                ' only assigned after a successful change.
                If ChangeState <> 2 Then
                    If Not ChangeUserPassword(Me.txtOldPassword.Text, Me.txtNewPassword.Text, True) Then Exit Sub
                Else
                    If Not ChangeExpPassword(Me.txtNewPassword.Text, True, Me.PDescr) Then Exit Sub
                End If
                NewPasswordStr = Me.txtNewPassword.Text
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
            End If

        ElseIf sender.Equals(Me.btnCancel) Then

            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Close()

        End If

    End Sub

    Private Sub CheckState()

        On Error Resume Next
        ' Example with PasswordLen 8: new "abc12345", confirm "abc12345" and old "x" enable OK; an
        ' empty old box disables it unless ChangeState is 2; any mismatch with the confirmation
        ' disables it.
        Me.btnOk.Enabled = (Me.txtNewPassword.Text.Length >= PasswordLen) And _
            (Me.txtOldPassword.Text.Length > 0 Or ChangeState = 2) And _
            Me.txtConfirmPassword.Text.Length > 0 And _
            Me.txtNewPassword.Text = Me.txtConfirmPassword.Text

    End Sub

    Private Sub txtDialog_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        On Error Resume Next

        Call CheckState()
    End Sub

    ''' <summary>
    ''' A click that gives focus places the caret and undoes the selection made on Enter, so the
    ''' selection is restored on that first left release only.
    ''' </summary>
    Private Sub txtDialog_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        On Error Resume Next

        'Перехватываем клик мышкой
        If e.Button = System.Windows.Forms.MouseButtons.Left And Me.ControlName = sender.Name Then sender.SelectAll()
        ControlName = ""
    End Sub

    Private Sub txtDialog_Enter(ByVal sender As Object, ByVal e As System.EventArgs)

        On Error Resume Next

        ' Records which box was entered so that MouseUp can recognise the focusing click.
        ControlName = sender.Name
        sender.SelectAll()

    End Sub

    Private Sub txtDialog_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

        On Error Resume Next

        ' After typing, later clicks position the caret normally instead of selecting everything.
        ControlName = ""
    End Sub

    Private Sub frmNewPassword_Activated(sender As Object, e As EventArgs) Handles Me.Activated

        ' Sizes the form so the bottom margin under OK equals the old-password box's top offset
        ' and the right margin equals OK's left offset; the border sizes are added back from the
        ' difference between the form size and the client size.
        Me.Height = btnOk.Top + btnOk.Height + (Me.Height - ClientSize.Height) + txtOldPassword.Top
        Me.Width = txtOldPassword.Left + txtOldPassword.Width + (Me.Width - ClientSize.Width) + btnOk.Left
        If ChangeState = 2 Then
            txtOldPassword.Enabled = False
        End If
    End Sub
End Class
