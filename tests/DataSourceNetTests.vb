''' <summary>
''' Exercises the .NET data source that SQLConnect hands out after a NET-only logon. The tests cover
''' two-step runs with their own parameter sets, output parameters and the errors of an unknown
''' procedure. They also cover asynchronous runs whose StepComplete and ExecuteComplete events reach
''' an EventSink set as Parent, and runs that first create temporary tables from CreateTablesScript
''' and fill them from InputTables. Tables kept on a permanent connection and transactions are
''' tested too. Results are read with GetData(set, row, column) on the collections found under
''' Recordsets. Upload builds the temporary-table run shared by several tests; CountRows counts
''' TestData rows by name after a rollback or commit.
''' </summary>
Public Class DataSourceNetTests

    <Fact>
    Public Sub TwoStepsRunWithTheirOwnParameters()
        Dim Connect As Object = Logon(NETOnly:=True)
        Dim Source As Object = Connect.GetDataSourceNet()
        ' GetExecCollection already holds CommandType and Parameters collections, so the per-step
        ' entries are added inside them.
        Dim Params As Object = Source.GetExecCollection()
        Dim Texts As Object = CreateObject("CommonDealing.DMProperties")
        Texts.Add("Step_1", "TestSets")
        ' Step 2 reuses the name @MaxID, here as a currency ID: 3 gives Russian Rouble.
        Texts.Add("Step_2", "SELECT Name FROM Currency WHERE ID = @MaxID")
        Params.Add("CommandText", Texts)
        Params.Find("CommandType").Value.Add("Step_1", 4)
        Params.Find("CommandType").Value.Add("Step_2", 1)
        Params.Find("Parameters").Value.Add("Set_1", CreateObject("CommonDealing.DMProperties")).Value.Add("@MaxID", 2)
        Params.Find("Parameters").Value.Add("Set_2", CreateObject("CommonDealing.DMProperties")).Value.Add("@MaxID", 3)

        Assert.True(Source.ExecuteEX(Params))
        ' Step 1's TestSets with @MaxID 2 gives two result sets: set 0, row 1 has code EUR, and
        ' set 1 has 2 rows.
        Dim Sets As Object = Params.FindEx("Recordsets\1").Value
        Assert.Equal(2, Sets.Count)
        Assert.Equal("EUR", Sets.GetData(0, 1, "Code"))
        Assert.Equal(2, Sets.RowsCount(1))
        Assert.Equal("Russian Rouble", Params.FindEx("Recordsets\2").Value.GetData(0, 0, "Name"))
        ' TestSets reports its limit as a message, kept as step 1's first message.
        Assert.Contains("TestSets up to 2", CStr(Params.FindEx("Messages\1\1").Value))
        ' The step-2 timer entry is a text of three parts split by |.
        Assert.Equal(3, CStr(Params.Find("Timers\Time_2").Value).Split("|"c).Length)
    End Sub

    <Fact>
    Public Sub ProcedureGivesOutputParametersAndUnknownOneTheError()
        Dim Connect As Object = Logon(NETOnly:=True)
        Dim Source As Object = Connect.GetDataSourceNet()

        Dim Params As Object = Exec(Source, "TestParams", "@InValue", 20, "@Note", "x")
        Params.Add("InputTables", Nothing)
        Assert.True(Source.ExecProc(Params))
        Assert.Equal(40, Params.Find("OutputParams\ParSet_1\@OutValue").Value)
        Assert.Equal("x+20", Params.Find("OutputParams\ParSet_1\@Note").Value)
        Assert.Equal(21, Params.Find("OutputParams\ParSet_1\@RETURN_VALUE").Value)

        Dim Unknown As Object = Exec(Source, "NoSuchProcedure")
        Assert.False(Source.ExecProc(Unknown))
        ' Besides the False answer, the run marks FatalError and fills Errors with at least one
        ' entry.
        Assert.True(Unknown.Find("FatalError").Value)
        Assert.NotEqual(0, Unknown.Find("Errors").Value.Count)
        Assert.Contains("NoSuchProcedure", CStr(Source.LastError.Find("Err.Description").Value))
    End Sub

    <Fact>
    Public Sub AsyncRunsRaiseStepAndCompleteEvents()
        Dim Connect As Object = Logon(NETOnly:=True)
        Dim Source As Object = Connect.GetDataSourceNet()
        Dim Sink As New EventSink
        Source.Parent = Sink

        Dim Params As Object = Exec(Source, "SELECT Code FROM Currency WHERE ID = @ID", "@ID", 1)
        ' Set_2 runs the same text a second time with @ID 3, and StepNotify asks for a
        ' StepComplete event per step: step 2 gives RUB at the end, step 1 gives USD.
        Params.Find("Parameters").Value.Add("Set_2", CreateObject("CommonDealing.DMProperties")).Value.Add("@ID", 3)
        Params.Find("StepNotify").Value = True
        Assert.True(Source.AsExecCommandText(Params))
        Assert.Equal("RUB", Sink.WaitFor("ExecuteComplete").FindEx("Recordsets\2").Value.GetData(0, 0, "Code"))
        Assert.Equal("USD", Sink.WaitFor("StepComplete").Find("StepRecordsets").Value.GetData(0, 0, "Code"))

        Dim Simply As Object = Connect.GetDataSourceNet()
        Dim SimplySink As New EventSink
        Simply.Parent = SimplySink
        ' The simple asynchronous run reports through ExecuteComplete too; TestParams doubles 4 to
        ' 8.
        Simply.ExecuteEXSimplyAsync(Exec(Simply, "TestParams", "@InValue", 4))
        Assert.Equal(8, SimplySink.WaitFor("ExecuteComplete").Find("OutputParams\ParSet_1\@OutValue").Value)

        ' A step's own AsyncExecute entry of 1 makes ExecuteEX run asynchronously too.
        Dim PerStep As Object = Connect.GetDataSourceNet()
        Dim PerStepSink As New EventSink
        PerStep.Parent = PerStepSink
        Params = Exec(PerStep, "SELECT Code FROM Currency WHERE ID = @ID", "@ID", 2)
        ' CommandType here is one plain value for the run instead of a per-step collection.
        Params.Add("CommandType", 1)
        Params.Add("AsyncExecute", CreateObject("CommonDealing.DMProperties")).Value.Add("Step_1", 1)
        Params.Add("InputTables", Nothing)
        Assert.True(PerStep.ExecuteEX(Params))
        Assert.Equal("EUR", PerStepSink.WaitFor("ExecuteComplete").FindEx("Recordsets\1").Value.GetData(0, 0, "Code"))
    End Sub

    <Fact>
    Public Sub PrivateConnectionRunsCreateTheirTablesFirstAndKeepTheirMessages()
        Dim Connect As Object = Logon(NETOnly:=True)
        Dim Source As Object = Connect.GetDataSourceNet()

        Dim Params As Object = Upload(Source, "#Simply", "simply")
        ' ExecuteEXSimply runs the script, loads the one row and then selects it back from
        ' #Simply.
        Assert.True(Source.ExecuteEXSimply(Params), CStr(Source.LastError.Find("Err.Description").Value))
        Assert.Equal("simply", Params.FindEx("Recordsets\1").Value.GetData(0, 0, "Name"))

        Params = Upload(Source, "#NetAsync", "net async")
        Dim Run As Task(Of Boolean) = Source.ExecuteEXNETAsync(Params)
        Assert.True(EventSink.Pump(Function() Run.IsCompleted))
        Assert.True(Run.Result, CStr(Source.LastError.Find("Err.Description").Value))
        Assert.Equal("net async", Params.FindEx("Recordsets\1").Value.GetData(0, 0, "Name"))

        ' Each result keeps its own run's messages when the same object runs again.
        Dim Simply As Object = Exec(Source, "TestSets", "@MaxID", 1)
        Assert.True(Source.ExecuteEXSimply(Simply))
        Dim NetAsync As Object = Exec(Source, "TestSets", "@MaxID", 2)
        Run = Source.ExecuteEXNETAsync(NetAsync)
        Assert.True(EventSink.Pump(Function() Run.IsCompleted))
        Dim Sink As New EventSink
        Source.Parent = Sink
        Source.ExecuteEXSimplyAsync(Exec(Source, "TestSets", "@MaxID", 3))
        Dim SimplyAsync As Object = Sink.WaitFor("ExecuteComplete")
        Assert.True(Source.ExecuteEXSimply(Exec(Source, "TestSets", "@MaxID", 4)))
        Assert.Contains("TestSets up to 1", CStr(Simply.FindEx("Messages\1\1").Value))
        Assert.Contains("TestSets up to 2", CStr(NetAsync.FindEx("Messages\1\1").Value))
        Assert.Contains("TestSets up to 3", CStr(SimplyAsync.FindEx("Messages\1\1").Value))
    End Sub

    <Fact>
    Public Sub StoredTableIsReadBackOnTheSameConnection()
        Dim Connect As Object = Logon(NETOnly:=True)
        Dim Source As Object = Connect.GetDataSourceNet()

        Dim Params As Object = Upload(Source, "#Stored", "stored")
        ' PermanentConnect keeps the connection open after the run, so #Stored outlives it and the
        ' read below, also permanent, finds it.
        Params.Find("PermanentConnect").Value = True
        Assert.True(Source.StoreTables(Params), CStr(Source.LastError.Find("Err.Description").Value))

        Dim Read As Object = Exec(Source, "SELECT Name, Amount FROM #Stored")
        Read.Find("PermanentConnect").Value = True
        Assert.True(Source.ExecCommandText(Read))
        ' Amount, declared numeric(18, 2), comes back as the Decimal 2.5.
        Assert.Equal(New Object() {"stored", 2.5D}, Read.FindEx("Recordsets\1").Value.GetData(0, 0))

        ' A failed upload, run at once or asynchronously (its failure told by ExecuteComplete), leaves
        ' the permanent connection and its table.
        Dim Sink As New EventSink
        Source.Parent = Sink
        ' The asynchronous form counts as success only if the run starts and its ExecuteComplete
        ' carries no FatalError.
        For Each Run As Func(Of Object, Boolean) In {Function(p) Source.ExecCommandText(p),
                                                   Function(p) Source.AsExecCommandText(p) AndAlso Not Sink.WaitFor("ExecuteComplete").Find("FatalError").Value}
            Dim Failing As Object = Upload(Source, "#Missing", "missing")
            ' An empty script leaves #Missing uncreated, so the run must fail.
            Failing.Find("CreateTablesScript").Value = ""
            Failing.Find("PermanentConnect").Value = True
            Assert.False(Run(Failing))
            ' After either failure #Stored must still be readable on the permanent connection.
            Read = Exec(Source, "SELECT Name FROM #Stored")
            Read.Find("PermanentConnect").Value = True
            Assert.True(Source.ExecCommandText(Read), CStr(Source.LastError.Find("Err.Description").Value))
        Next
        Source.Clear()
    End Sub

    <Fact>
    Public Sub RolledBackInsertIsGoneAndCommittedStays()
        Dim Connect As Object = Logon(NETOnly:=True)
        Dim Source As Object = Connect.GetDataSourceNet()
        ' A fresh name keeps earlier runs' committed rows out of the counts.
        Dim Name As String = "net " & Guid.NewGuid().ToString("N")
        Const Insert As String = "INSERT INTO TestData (Name, Amount) VALUES (@Name, 1)"

        Assert.True(Source.StartTransact())
        Assert.True(Source.ExecCommandText(Exec(Source, Insert, "@Name", Name)))
        Assert.True(Source.RollBackTransact())
        Assert.Equal(0, CountRows(Source, Name))

        Assert.True(Source.StartTransact())
        Assert.True(Source.ExecCommandText(Exec(Source, Insert, "@Name", Name)))
        Assert.True(Source.CommitTransact())
        Assert.Equal(1, CountRows(Source, Name))
    End Sub

    ''' <summary>
    ''' Parameters of a text run that reads Table back, with Table created by the script and filled
    ''' from InputTables (one row: Name, 2.5).
    ''' </summary>
    Private Shared Function Upload(ByVal Source As Object, ByVal Table As String, ByVal Name As String) As Object
        ' Command type 1 marks the SELECT as text; the script creates the table, and the one-row
        ' DataTable, named like it, goes into InputTables.
        Dim Params As Object = Exec(Source, "SELECT Name, Amount FROM " & Table)
        Params.Add("CommandType", 1)
        Params.Find("CreateTablesScript").Value = "CREATE TABLE " & Table & " (Name varchar(50), Amount numeric(18, 2))"
        Dim Rows As New Data.DataTable(Table)
        Rows.Columns.Add("Name", GetType(String))
        Rows.Columns.Add("Amount", GetType(Decimal))
        Rows.Rows.Add(Name, 2.5D)
        Params.Find("InputTables").Value.AddTable(Rows)
        Return Params
    End Function

    Private Shared Function CountRows(ByVal Source As Object, ByVal Name As String) As Integer
        Dim Params As Object = Exec(Source, "SELECT count(*) AS N FROM TestData WHERE Name = @Name", "@Name", Name)
        Assert.True(Source.ExecCommandText(Params))
        ' The count is column N of row 0 of the first set of step 1.
        Return CInt(Params.FindEx("Recordsets\1").Value.GetData(0, 0, "N"))
    End Function

End Class
