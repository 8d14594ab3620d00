''' <summary>
''' Logs on through the login dialog with PostgreSQL settings saved, then checks the PostgreSQL
''' side: its version, its connection string, and that a refused PostgreSQL password is logged while
''' the SQL Server logon keeps working. The settings are written straight into the library's saved
''' settings and reset to an empty host in Finally, where one more dialog logon is cancelled.
''' </summary>
Public Class PostgreSqlTests

    Private Shared Sub SaveSettings(ByVal Host As String)
        ' The settings class is reached by reflection from the library's assembly, then written
        ' and saved.
        Dim Settings As Object = GetType(ConnectSQL.SQLConnect).Assembly.GetType("ConnectSQL.My.MySettings").GetProperty("Default").GetValue(Nothing)
        Settings("HostPGSQL") = Host
        Settings("PortPGSQL") = "5432"
        Settings("DataBaseNamePGSQL") = "dealing"
        Settings("UserNamePGSQL") = "testuser"
        Settings.Save()
    End Sub

    Private Shared Function DialogLogon(ByVal Connect As Object) As Boolean
        WhenShown(Function(f) f.GetType().Name = "frmNewLogin",
                  Sub(f)
                      FillLogon(f, "testuser", "Test123")
                      Submit(f)
                  End Sub)
        ' The dialog answer is armed before InitDBSQL so that it runs inside the modal loop, and
        ' CheckDialogs then rethrows any failure from it.
        DialogLogon = Connect.InitDBSQL(1004, "", False)
        CheckDialogs()
    End Function

    <Fact>
    Public Sub LogonAlsoOpensPostgreSql()
        Dim Connect As Object = Logon(NETOnly:=True)
        Connect.Unload_AppSQL(False)
        SaveSettings("127.0.0.1")
        ' Unloading after a string logon leaves the saved PostgreSQL settings as they were.
        Connect.Unload_AppSQL(False)
        Try
            ' Npgsql takes the password from the environment when the string gives none.
            Environment.SetEnvironmentVariable("PGPASSWORD", "Test123")
            Assert.True(DialogLogon(Connect))
            Assert.StartsWith("15", CStr(Connect.DefaultValues("PGSQLVersion")))
            Assert.Contains("Host=127.0.0.1", CStr(CreateObject("ConnectSQL.DataSourcePGSQL").ConnectionString))

            ' A refused PostgreSQL logon leaves the SQL Server logon working and is logged.
            Environment.SetEnvironmentVariable("PGPASSWORD", "Wrong")
            ' Clearing the pools makes the next open use the new password instead of reusing a
            ' pooled connection.
            Type.GetType("Npgsql.NpgsqlConnection, Npgsql").GetMethod("ClearAllPools").Invoke(Nothing, Nothing)
            Assert.True(Connect.ReconnectSQL(False, False))
            Assert.True(EventSink.Pump(Function() File.ReadAllText(Connect.LogFileName).Contains("[GetPGSQLConnect] SQL Error Open Connection (PGSQL)")))
        Finally
            Environment.SetEnvironmentVariable("PGPASSWORD", Nothing)
            SaveSettings("")
            WhenShown(Function(f) f.GetType().Name = "frmNewLogin", Sub(f) Click(f, "btnCancel"))
            Connect.InitDBSQL(1004, "", False)
        End Try
    End Sub

End Class
