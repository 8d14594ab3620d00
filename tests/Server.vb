''' <summary>
''' Logs ConnectSQL on to the SQL Server stand-in (stubs/SqlServer, started by tests/run.sh) as a COM
''' client does. The logins are those of stubs/SqlServer/schema.sql.
''' </summary>
Friend Module Server

    Friend Const Port As String = "14330"

    Friend Function OleString(ByVal User As String, ByVal Password As String) As String
        Return "Provider=SQLOLEDB;Data Source=127.0.0.1;Initial Catalog=dealing;User ID=" & User &
               ";Password=" & Password & ";Network Address=127.0.0.1," & Port
    End Function

    ''' <summary>
    ''' A SQLConnect logged on by connection string, without the messenger.
    ''' </summary>
    Friend Function Logon(Optional ByVal User As String = "testuser", Optional ByVal Password As String = "Test123",
                          Optional ByVal NETOnly As Boolean = False) As Object
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        Connect.DefaultValues("NETConnectionOnly") = NETOnly
        Dim Result As String = ""
        Assert.True(Connect.GetConnectByString(OleString(User, Password), Result, False, False), Result)
        Return Connect
    End Function

    ''' <summary>
    ''' The first value of the first row that a query with these parameters gives through the
    ''' connection's DataSourceNET.
    ''' </summary>
    Friend Function Scalar(ByVal Connect As Object, ByVal Sql As String, ParamArray NameValues() As Object) As Object
        Dim DataSource As Object = Connect.GetDataSourceNet()
        Dim Params As Object = Exec(DataSource, Sql, NameValues)
        Assert.True(DataSource.ExecCommandText(Params), CStr(DataSource.LastError.Find("Err.Description").Value))
        Return Params.FindEx("Recordsets\1").Value.GetData(0, 0)(0)
    End Function

    ''' <summary>
    ''' Parameters for a one-step DataSourceNET or DataSourceADO run: the command and the step's
    ''' input parameters (Parameters\Set_1).
    ''' </summary>
    Friend Function Exec(ByVal DataSource As Object, ByVal CommandText As String, ParamArray NameValues() As Object) As Object
        Dim Params As Object = DataSource.GetExecCollection()
        Params.Find("CommandText").Value = CommandText
        Dim StepParams As Object = CreateObject("CommonDealing.DMProperties")
        For i As Integer = 0 To NameValues.Length - 2 Step 2
            StepParams.Add(NameValues(i), NameValues(i + 1))
        Next
        Params.Find("Parameters").Value.Add("Set_1", StepParams)
        Return Params
    End Function

    ''' <summary>
    ''' Fills the logon dialog for the stand-in over TCP.
    ''' </summary>
    Friend Sub FillLogon(ByVal Dialog As Windows.Forms.Form, ByVal User As String, ByVal Password As String)
        CType(FindControl(Dialog, "chTCP"), Windows.Forms.CheckBox).Checked = True
        SetText(Dialog, "txtServer", "127.0.0.1")
        SetText(Dialog, "txtAddress", "127.0.0.1")
        SetText(Dialog, "txtPort", Port)
        SetText(Dialog, "txtBase", "dealing")
        SetText(Dialog, "txtLogin", User)
        SetText(Dialog, "txtPassword", Password)
    End Sub

End Module
