Public Class SignOnTests

    <Fact>
    Public Sub ConnectByStringReadsBackTheParameters()
        Dim Connect As Object = Logon(NETOnly:=True)
        Assert.Equal("127.0.0.1", Connect.ServerNameSQL)
        Assert.Equal("dealing", Connect.BaseNameSQL)
        Assert.Equal("testuser", Connect.UserNameSQL)
        Assert.Contains("Password=Test123", CStr(Connect.ConnStringNet))
        Assert.False(String.IsNullOrEmpty(Connect.SQLVersion))
        Assert.Contains("Port=" & Port, CStr(Connect.ConnectionParameters(False)))

        Dim Result As String = ""
        Assert.False(Connect.GetConnectByString(OleString("testuser", "Wrong"), Result, False, False))
        Assert.Contains("18456", Result)
    End Sub

End Class
