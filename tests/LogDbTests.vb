''' <summary>
''' Checks that client log lines reach the ClientLog table and that logging on starts the messenger.
''' The first test turns LogStoredDB on only for its own run and reads the row back through Scalar,
''' matching the unique text it wrote. The second logs on with the messenger and looks for its
''' request in the log file.
''' </summary>
Public Class LogDbTests

    <Fact>
    Public Sub LogLinesReachTheDatabase()
        Dim Connect As Object = Logon(NETOnly:=True)
        Dim Text As String = "db log " & Guid.NewGuid().ToString("N")
        Connect.DefaultValues("LogStoredDB") = 2
        Try
            Connect.StoreErrorToLog(77, Text)
            ' A COM client unloading an object flushes the log before the unload returns.
            Connect.GetDataTableCOM().UnloadAll()
            Assert.Equal(1, CInt(Scalar(Connect, "SELECT count(*) FROM ClientLog WHERE MessageText LIKE @Text", "@Text", "%" & Text)))
            Assert.Equal(77, CInt(Scalar(Connect, "SELECT ErrNumber FROM ClientLog WHERE MessageText LIKE @Text", "@Text", "%" & Text)))
        Finally
            ' Setting the value back to 0 in Finally keeps later tests from writing to the
            ' database log.
            Connect.DefaultValues("LogStoredDB") = 0
        End Try
    End Sub

    <Fact>
    Public Sub MessengerStartsAtLogonAndPassesRequests()
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        Dim Result As String = ""
        Dim Text As String = "to all " & Guid.NewGuid().ToString("N")
        Assert.True(Connect.GetConnectByString(OleString("testuser", "Test123"), Result, False, True), Result)
        Try
            Assert.True(Connect.SetMessage(Text))
            Assert.True(Connect.StoreLogFromBase(Date.Today))
            Assert.True(Connect.StoreScreenFromBase(2))
            Assert.True(EventSink.Pump(Function() File.ReadAllText(Connect.LogFileName).Contains("[Messenger] SendNewMessage. Type 1002. " & Text)))
        Finally
            Connect.Unload_AppSQL(True)
        End Try
        ' After the unload with True, SetMessage is refused.
        Assert.False(Connect.SetMessage(Text))
    End Sub

End Class
