''' <summary>
''' Checks DefaultValues keys, culture-dependent messages, the PostgreSQL login form and SpecialKey.
''' Each test that changes a value puts the old one back, either in Finally or at its end.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub ReadOnlyKeyIsRefusedAndSettableKeyKept()
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        ' A read-only key throws on assignment and the message names it, while an unknown key
        ' throws even on reading.
        Dim Refused As Exception = Assert.ThrowsAny(Of Exception)(Sub() Connect.DefaultValues("SQLVersion") = "11.0")
        Assert.Contains("SQLVersion", Refused.Message)
        Assert.ThrowsAny(Of Exception)(Function() Connect.DefaultValues("NoSuchKey"))

        Dim Saved As Integer = Connect.DefaultValues("TimeOut")
        ' Keys ignore case, so writing timeout changes TimeOut.
        Connect.DefaultValues("timeout") = 45
        Assert.Equal(45, Connect.DefaultValues("TimeOut"))
        Connect.DefaultValues("TimeOut") = Saved
    End Sub

    <Fact>
    Public Sub MessagesFollowTheCulture()
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        Dim Saved As String = Connect.CultureName
        Dim Result As String = ""
        Try
            Connect.CultureName = "ru-RU"
            ' An empty connection string fails and leaves in Result the connection error, in the
            ' culture just set.
            Assert.False(Connect.GetConnectByString("", Result))
            Assert.StartsWith("Ошибка установления соединения", Result)

            Connect.CultureName = "en-US"
            Assert.Equal("en-US", Connect.CultureName)
            Assert.False(Connect.GetConnectByString("", Result))
            Assert.StartsWith("Error Establishing Database Connections", Result)
        Finally
            Connect.CultureName = Saved
        End Try
    End Sub

    <Fact>
    Public Sub PostgreSqlLoginDialogOpensAndCloses()
        For Each ButtonName As String In {"btnOK", "btnCancel"}
            Dim Login As Object = CreateObject("ConnectSQL.PGSQLLogin")
            Dim Seen As New List(Of String)
            WhenShown(Function(f) f Is Login,
                      Sub(f)
                          For Each Name As String In {"txtAddress", "txtPort", "txUser"}
                              If FindControl(f, Name) IsNot Nothing Then Seen.Add(Name)
                          Next
                          If f.Icon IsNot Nothing Then Seen.Add("Icon")
                          ' A click at the button's centre presses what lies there.
                          Dim Target As Control = FindControl(f, ButtonName)
                          ' GetChildAtPoint finds what sits at the button's centre, so the test
                          ' fails if something else covers the button there.
                          CType(f.GetChildAtPoint(New Drawing.Point(Target.Left + Target.Width \ 2, Target.Top + Target.Height \ 2)), Windows.Forms.Button).PerformClick()
                      End Sub)
            Dim Expected As Windows.Forms.DialogResult = If(ButtonName = "btnOK", Windows.Forms.DialogResult.OK, Windows.Forms.DialogResult.Cancel)
            Assert.Equal(Expected, Login.ShowDialog())
            ' Both passes must find the three fields and an icon.
            Assert.Equal({"txtAddress", "txtPort", "txUser", "Icon"}, Seen.ToArray)
            Login.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub SpecialKeyKeepsSettingsApart()
        Dim Connect As Object = Logon(NETOnly:=True)
        Dim KeyA As String = "A" & Guid.NewGuid().ToString("N")
        Dim Logins As New List(Of String)
        Try
            Connect.SpecialKey = KeyA
            Connect.Unload_AppSQL(False)
            ' A fresh B key has no saved login, so its dialog shows an empty one. Switching back
            ' to KeyA shows testuser, saved under that key when the connection was unloaded with
            ' it set.
            For Each Key As String In {"B" & Guid.NewGuid().ToString("N"), KeyA}
                Connect.SpecialKey = Key
                WhenShown(Function(f) f.GetType().Name = "frmNewLogin",
                          Sub(f)
                              Logins.Add(FindControl(f, "txtLogin").Text)
                              Click(f, "btnCancel")
                          End Sub)
                ' Cancelling the dialog makes InitDBSQL return False.
                Assert.False(Connect.InitDBSQL(1004, "", False))
                CheckDialogs()
            Next
            ' DefKeyPathSQL ends with the key that was set last.
            Assert.EndsWith(KeyA, CStr(Connect.DefKeyPathSQL))
        Finally
            ' Clearing SpecialKey in Finally undoes the key for later tests.
            Connect.SpecialKey = ""
        End Try
        Assert.Equal({"", "testuser"}, Logins.ToArray)
    End Sub

End Class
