Partial Module Main

    ''' <summary>
    ''' Shows msgText in a modal box built from MsgParams (Nothing takes mdGetMessageParams(False)):
    ''' DialogTitle, Buttons (name and caption, in order), CurrentIcon, Default and Cancel (button
    ''' names) and ParentHwnd (0 or -1: no owner). Returns the DialogResult of the chosen button;
    ''' closing the box counts as the Cancel button.
    ''' </summary>
    Public Function mdMsgActivate(ByVal msgText As String, Optional ByVal MsgParams As Object = Nothing) As Integer
        ' Callers that pass no parameters get the shared defaults, so later lookups never run
        ' against Nothing.
        If IsNothing(MsgParams) Then MsgParams = mdGetMessageParams(False)

        ' The Using disposes the form and its child controls after ShowDialog returns. The button
        ' handlers capture frmMessage, so they must not outlive this block.
        Using frmMessage As New Form With {.Text = ParamText(MsgParams, "DialogTitle"),
                                           .ClientSize = New Size(420, 160),
                                           .MinimumSize = New Size(300, 150),
                                           .StartPosition = FormStartPosition.CenterScreen,
                                           .MinimizeBox = False, .MaximizeBox = False,
                                           .ShowInTaskbar = False}
            Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36,
                                                        .FlowDirection = FlowDirection.RightToLeft}
            Dim txtMessage As New TextBox With {.Name = "txtMessage", .Multiline = True, .ReadOnly = True,
                                                .ScrollBars = ScrollBars.Vertical, .Text = msgText,
                                                .Location = New Point(44, 7)}
            Dim picIcon As New PictureBox With {.Location = New Point(7, 7), .Size = New Size(32, 32)}
            ' nResult stays None unless a button click sets it. nCancel is what closing the box
            ' returns, and it is Cancel unless a button named by "Cancel" overrides it.
            Dim nResult As DialogResult = DialogResult.None
            Dim nCancel As DialogResult = DialogResult.Cancel

            ' Any other value, including a missing key that gives "", shows the Error icon.
            Select Case ParamText(MsgParams, "CurrentIcon")
                Case "Information" : picIcon.Image = SystemIcons.Information.ToBitmap
                Case "Question" : picIcon.Image = SystemIcons.Question.ToBitmap
                Case "Warning" : picIcon.Image = SystemIcons.Warning.ToBitmap
                Case Else : picIcon.Image = SystemIcons.Error.ToBitmap
            End Select

            Dim Buttons As New List(Of Button)
            If Not IsNothing(MsgParams.Find("Buttons")) Then
                For Each ButtonItem As Object In MsgParams.Find("Buttons").Value
                    Dim ButtonResult As DialogResult = DialogResult.None
                    ' The button name must parse as a DialogResult member, case ignored. "yes"
                    ' gives Yes, while "Save" leaves None, so clicking it counts as cancelling.
                    [Enum].TryParse(CStr(ButtonItem.Name), True, ButtonResult)
                    Dim btnItem As New Button With {.Name = CStr(ButtonItem.Name), .Text = CStr(ButtonItem.Value), .Tag = ButtonResult}
                    AddHandler btnItem.Click, Sub(sender As Object, e As EventArgs)
                                                  ' The Tag holds the parsed DialogResult, so the
                                                  ' click records it before closing the form.
                                                  nResult = sender.Tag
                                                  frmMessage.Close()
                                              End Sub
                    Buttons.Add(btnItem)
                    ' Matches ignore case. If several buttons match, the last one wins, for Cancel
                    ' as well.
                    If String.Compare(btnItem.Name, ParamText(MsgParams, "Default"), True) = 0 Then frmMessage.AcceptButton = btnItem
                    If String.Compare(btnItem.Name, ParamText(MsgParams, "Cancel"), True) = 0 Then nCancel = ButtonResult
                Next
            End If
            ' Right to left flow: the last button stands leftmost, so the order reads as given.
            Buttons.Reverse()
            pnlButtons.Controls.AddRange(Buttons.ToArray)

            frmMessage.Controls.Add(pnlButtons)
            frmMessage.Controls.Add(txtMessage)
            frmMessage.Controls.Add(picIcon)
            AddHandler frmMessage.Resize, AddressOf frmMessage_Resize
            ' The direct call lays out the controls once before the form is first shown.
            frmMessage_Resize(frmMessage, EventArgs.Empty)
            ' Focus moves to the default button only after the form appears.
            AddHandler frmMessage.Shown, Sub() If Not IsNothing(frmMessage.AcceptButton) Then CType(frmMessage.AcceptButton, Button).Focus()

            Dim hParent As Integer = 0
            If Not IsNothing(MsgParams.Find("ParentHwnd")) Then hParent = CInt(MsgParams.Find("ParentHwnd").Value)
            Dim frmOwner As Control = Nothing
            ' Control.FromHandle returns Nothing for a handle that has no control in this process.
            ' The box then opens without an owner, as for 0 or -1.
            If hParent <> 0 And hParent <> -1 Then frmOwner = Control.FromHandle(New IntPtr(hParent))

            If IsNothing(frmOwner) Then
                frmMessage.ShowDialog()
            Else
                ' The dialog is owned by the form that contains the control, even when the handle
                ' names a child control.
                frmMessage.ShowDialog(frmOwner.FindForm)
            End If

            ' If a click returned None, from an unparsed name, the cancel value is returned as
            ' well. Example: Cancel "No" with the box closed returns No.
            Return IIf(nResult = DialogResult.None, nCancel, nResult)
        End Using
    End Function

    Private Function ParamText(ByVal MsgParams As Object, ByVal Key As String) As String
        ' A missing key returns "", so every text lookup above gives a string.
        If IsNothing(MsgParams.Find(Key)) Then Return ""
        Return CStr(MsgParams.Find(Key).Value)
    End Function

End Module
