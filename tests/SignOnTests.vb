''' <summary>
''' Tests drive a late-bound ConnectSQL.SQLConnect object, created by ProgID, through its logon
''' paths: a connection string, connection parameters, and the logon and new-password dialogs.
''' Dialog tests register handlers with WhenShown before the call that opens the dialog, and call
''' CheckDialogs after it, so each handler fills in the form that call shows. Message boxes raised
''' meanwhile are collected in a MessageAnswerer scope and checked afterwards for server error
''' numbers such as 18456 and 18487. Outcomes are confirmed on the server by counting InfoJournal
''' and Sessions rows, and by a fresh logon with the new password.
''' </summary>
Public Class SignOnTests

    ''' <summary>
    ''' Checks that a string logon reports back its server, base, user and password, that a wrong
    ''' password fails with 18456 in Result, and how the Integrated Security keyword is read.
    ''' </summary>
    <Fact>
    Public Sub ConnectByStringReadsBackTheParameters()
        Dim Connect As Object = Logon(NETOnly:=True)
        Assert.Equal("127.0.0.1", Connect.ServerNameSQL)
        Assert.Equal("dealing", Connect.BaseNameSQL)
        Assert.Equal("testuser", Connect.UserNameSQL)
        Assert.Contains("Password=Test123", CStr(Connect.ConnStringNet))
        Assert.False(String.IsNullOrEmpty(Connect.SQLVersion))
        ' The parameter text must carry the same Port value that the other tests use.
        Assert.Contains("Port=" & Port, CStr(Connect.ConnectionParameters(False)))

        ' Result is filled by each call below, so one variable is reused for all of them.
        Dim Result As String = ""
        ' 18456 is the SQL Server number for a failed login; the call returns False and leaves
        ' that number in Result.
        Assert.False(Connect.GetConnectByString(OleString("testuser", "Wrong"), Result, False, False))
        Assert.Contains("18456", Result)

        ' SSPI asks for integrated security as True does.
        Connect.GetConnectByString(OleString("testuser", "Test123") & ";Integrated Security=SSPI", Result, False, False)
        Assert.Contains("Integrated=True", CStr(Connect.ConnectionParameters(False)))
        ' Integrated Security=False switches integrated security back off, so the user and
        ' password log on again; Result is the failure text if they don't.
        Assert.True(Connect.GetConnectByString(OleString("testuser", "Test123") & ";Integrated Security=False", Result, False, False), Result)
    End Sub


    ''' <summary>
    ''' Matching on the type name picks out the form without a reference to its type.
    ''' </summary>
    Private Shared Function IsLogon(ByVal Dialog As Windows.Forms.Form) As Boolean
        Return Dialog.GetType().Name = "frmNewLogin"
    End Function

    Private Shared Function IsNewPassword(ByVal Dialog As Windows.Forms.Form) As Boolean
        Return Dialog.GetType().Name = "frmNewPassword"
    End Function

    ''' <summary>
    ''' A wrong password keeps the logon dialog open with an error, the corrected one logs on, and
    ''' the entered settings are saved for the next client.
    ''' </summary>
    <Fact>
    Public Sub DialogLogonAfterAWrongPasswordSavesTheSettings()
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        ' The count is taken first, over a separate logon, so that the row added by this logon can
        ' be checked.
        Dim Before As Integer = CInt(Scalar(Logon(NETOnly:=True), "SELECT count(*) FROM InfoJournal WHERE UserName = 'testuser'"))
        Connect.DefaultValues("NETConnectionOnly") = False

        Using Answers As New MessageAnswerer
            WhenShown(AddressOf IsLogon, Sub(f)
                                             FillLogon(f, "testuser", "Wrong")
                                             Click(f, "btnOk")
                                             ' A refused password leaves the form visible, so the
                                             ' same dialog is filled again.
                                             Assert.True(f.Visible)
                                             SetText(f, "txtPassword", "Test123")
                                             Submit(f)
                                         End Sub)
            ' InitDBSQL opens the logon dialog, which the handler above answers twice before the
            ' call returns.
            Dim LoggedOn As Boolean = Connect.InitDBSQL(1004, "", False)
            CheckDialogs()
            Assert.True(LoggedOn)
            ' Single asserts that exactly one message was raised, the one for the wrong password.
            Assert.Contains("18456", Answers.Texts.Single())
        End Using
        Assert.Equal("testuser", Connect.UserNameSQL)
        ' Over the wrong and the right attempt together, the journal grows by one row.
        Assert.Equal(Before + 1, CInt(Scalar(Connect, "SELECT count(*) FROM InfoJournal WHERE UserName = 'testuser'")))

        ' A new client reads the saved settings back into the dialog.
        GetType(ConnectSQL.SQLConnect).Assembly.GetType("ConnectSQL.My.MySettings").GetProperty("Default").GetValue(Nothing).Reload()
        ' Reload makes the settings reread their stored values, so the new client sees what the
        ' first logon saved rather than values held in memory.
        Dim Shown As New List(Of String)
        WhenShown(AddressOf IsLogon, Sub(f)
                                         ' The fields are read in this order, which the expected
                                         ' array below follows.
                                         For Each Name As String In {"txtServer", "txtAddress", "txtPort", "txtBase", "txtLogin", "txtPassword"}
                                             Shown.Add(FindControl(f, Name).Text)
                                         Next
                                         ' Cancel makes InitDBSQL return False, which is asserted
                                         ' next.
                                         Click(f, "btnCancel")
                                     End Sub)
        Assert.False(CreateObject("ConnectSQL.SQLConnect").InitDBSQL(1004, "", False))
        CheckDialogs()
        Assert.Equal({"127.0.0.1", "127.0.0.1", Port, "dealing", "testuser", ""}, Shown.ToArray)

        ' With integrated security only, the dialog opens with integrated security on.
        Dim Integrated As Object = CreateObject("ConnectSQL.SQLConnect")
        ' The flag is set on this instance only for the call and is reset right after, together
        ' with EnabledIntegratedSecurity.
        Integrated.DefaultValues("IntegratedSecurityOnly") = True
        Dim Login As String = ""
        WhenShown(AddressOf IsLogon, Sub(f)
                                         Login = FindControl(f, "txtLogin").Text
                                         Click(f, "btnCancel")
                                     End Sub)
        Integrated.InitDBSQL(1004, "", False)
        Integrated.DefaultValues("IntegratedSecurityOnly") = False
        Integrated.DefaultValues("EnabledIntegratedSecurity") = False
        CheckDialogs()
        ' With integrated security, the login field shows this text instead of a user name.
        Assert.Equal("Windows security", Login)
    End Sub

    ''' <summary>
    ''' An expired password raises 18487 first, and then the new-password form opens in the state
    ''' where only the new password is entered.
    ''' </summary>
    <Fact>
    Public Sub ExpiredPasswordIsChangedInTheDialog()
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        Connect.DefaultValues("NETConnectionOnly") = True
        Dim State As Integer = 0
        Using Answers As New MessageAnswerer
            ' The logon form appears first; submitting it leads to this form.
            WhenShown(AddressOf IsNewPassword, Sub(f)
                                                   ' ChangeState is read through late binding, since
                                                   ' the Form type has no such member.
                                                   State = CObj(f).ChangeState
                                                   SetText(f, "txtNewPassword", "Renewed123")
                                                   SetText(f, "txtConfirmPassword", "Renewed123")
                                                   Submit(f)
                                               End Sub)
            WhenShown(AddressOf IsLogon, Sub(f)
                                             FillLogon(f, "expireduser", "Expired123")
                                             Submit(f)
                                         End Sub)
            Dim LoggedOn As Boolean = Connect.InitDBSQL(1004, "", False)
            CheckDialogs()
            Assert.True(LoggedOn, String.Join(" / ", Answers.Texts))
            Assert.Contains("18487", Answers.Texts.First())
        End Using
        ' The expired state: no old password asked.
        Assert.Equal(2, State)
        ' A fresh logon with the renewed password shows that the change reached the server.
        Logon("expireduser", "Renewed123")
    End Sub

    ''' <summary>
    ''' Changes a password twice, once during logon and once through ChangePasswordSQL, checking
    ''' that the dialog refuses a short password and one without letters.
    ''' </summary>
    <Fact>
    Public Sub PasswordIsChangedThroughTheDialog()
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        Connect.DefaultValues("NETConnectionOnly") = True
        Dim ShortRefused As Boolean = False
        Using Answers As New MessageAnswerer
            ' CheckLogon answers 10 for this user: the logon asks for a new password first.
            WhenShown(AddressOf IsNewPassword, Sub(f)
                                                   SetText(f, "txtOldPassword", "Change123")
                                                   SetText(f, "txtNewPassword", "Short12")
                                                   SetText(f, "txtConfirmPassword", "Short12")
                                                   ' Short12 has seven characters and must leave OK
                                                   ' disabled; the flag is asserted once the logon
                                                   ' returns.
                                                   ShortRefused = Not FindControl(f, "btnOk").Enabled
                                                   SetText(f, "txtNewPassword", "Changed123")
                                                   SetText(f, "txtConfirmPassword", "Changed123")
                                                   Submit(f)
                                               End Sub)
            WhenShown(AddressOf IsLogon, Sub(f)
                                             FillLogon(f, "changeuser", "Change123")
                                             Submit(f)
                                         End Sub)
            ' This logon runs the change flow: the logon form, then the new-password form.
            Dim LoggedOn As Boolean = Connect.InitDBSQL(1004, "", False)
            CheckDialogs()
            Assert.True(LoggedOn, String.Join(" / ", Answers.Texts))
            Assert.True(ShortRefused)

            WhenShown(AddressOf IsNewPassword, Sub(f)
                                                   SetText(f, "txtOldPassword", "Changed123")
                                                   ' Digits and punctuation alone are refused: letters are wanted too.
                                                   SetText(f, "txtNewPassword", "1234-5678")
                                                   SetText(f, "txtConfirmPassword", "1234-5678")
                                                   ' Click is used rather than Submit because the form
                                                   ' must stay open after the refused password.
                                                   Click(f, "btnOk")
                                                   Assert.True(f.Visible)
                                                   SetText(f, "txtNewPassword", "Changed456")
                                                   SetText(f, "txtConfirmPassword", "Changed456")
                                                   Submit(f)
                                               End Sub)
            ' ChangePasswordSQL shows the new-password form for the user already logged on and
            ' returns True after the change.
            Dim Changed As Boolean = Connect.ChangePasswordSQL()
            CheckDialogs()
            Assert.True(Changed, String.Join(" / ", Answers.Texts))
        End Using
        ' Logging on with the second new password confirms it on the server.
        Logon("changeuser", "Changed456")
    End Sub

    ''' <summary>
    ''' Changes a password without dialogs, through ChangePasswordBy, and checks that both the
    ''' stored string and a new client use the new one.
    ''' </summary>
    <Fact>
    Public Sub PasswordIsChangedSilently()
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        Dim Result As String = ""
        Connect.DefaultValues("NETConnectionOnly") = True
        ' A service logon (type 2) is admitted for the service-only user.
        Assert.True(Connect.GetConnectByString(OleString("serviceuser", "Service123"), Result, False, False, 2), Result)
        ' Short12 is refused here, as it is in the dialog.
        Assert.False(Connect.ChangePasswordBy("Service123", "Short12", False))
        Assert.True(Connect.ChangePasswordBy("Service123", "Service456", False))
        ' The existing client's connection string now holds the new password.
        Assert.Contains("Password=Service456", CStr(Connect.ConnStringNet))
        ' A new client with the new password shows the change took effect on the server.
        Assert.True(CreateObject("ConnectSQL.SQLConnect").GetConnectByString(OleString("serviceuser", "Service456"), Result, False, False, 2), Result)
    End Sub

    ''' <summary>
    ''' Connects by parameters with protocol 1, giving address and port separately, and with
    ''' protocol 2, giving the server name as address,port.
    ''' </summary>
    <Fact>
    Public Sub ConnectByParametersOverTcpAndMulti()
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        Dim Result As String = ""
        Connect.DefaultValues("NETConnectionOnly") = False
        Assert.True(Connect.GetConnectByParameters(1, "", "dealing", "127.0.0.1", Port, "", "testuser", "Test123", Result), Result)
        ' Under protocol 1 the address and port are joined into Network Address.
        Assert.Contains("Network Address=127.0.0.1," & Port, CStr(Connect.ConnStrToSQL))
        Assert.True(Connect.GetConnectByParameters(2, "127.0.0.1," & Port, "dealing", "", "", "", "testuser", "Test123", Result), Result)
        ' The parameter text starts with the protocol and the server name as they were given.
        Assert.StartsWith("Protocol=2|ServerName=127.0.0.1," & Port, CStr(Connect.ConnectionParameters))

        ' A string that can't be read does not connect with the parameters of the last logon.
        Assert.False(Connect.GetConnectByString("Provider=SQLOLEDB;Password='Test123", Result, False, False))
    End Sub

    ''' <summary>
    ''' Checks that ReconnectSQL opens a new Sessions row and that Unload_AppSQL leaves none open
    ''' for this application id.
    ''' </summary>
    <Fact>
    Public Sub ReconnectAndUnloadCloseTheSession()
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        ' The session queries filter on this application id.
        Connect.CurrentAppID = 4321
        Connect.DefaultValues("NETConnectionOnly") = True
        Dim Result As String = ""
        Dim AllSessions As String = "SELECT count(*) FROM Sessions WHERE Login = 'testuser' AND ApplicationID = 4321"
        ' A session is open while its LogoffTime is still NULL.
        Dim OpenSessions As String = AllSessions & " AND LogoffTime IS NULL"
        Assert.True(Connect.GetConnectByString(OleString("testuser", "Test123"), Result, False, False), Result)
        Dim Before As Integer = CInt(Scalar(Connect, AllSessions))
        ' The string logon opened exactly one session.
        Assert.Equal(1, CInt(Scalar(Connect, OpenSessions)))

        ' A reconnect with logon closes the session and opens a new one.
        Assert.True(Connect.ReconnectSQL(True, False))
        Assert.Equal(1, CInt(Scalar(Connect, OpenSessions)))
        ' The old session was closed and one new row was added, so one stays open.
        Assert.Equal(Before + 1, CInt(Scalar(Connect, AllSessions)))

        Connect.Unload_AppSQL(True)
        ' The count is taken through a new client, since this one has been unloaded.
        Assert.Equal(0, CInt(Scalar(CreateObject("ConnectSQL.SQLConnect"), OpenSessions)))
    End Sub

End Class
