Public Class AdoTests

    <Fact>
    Public Sub TableGoesToRecordsetAndBack()
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        Dim Tables As Object = Connect.GetDataTableCOM()
        Dim Source As New Data.DataTable("Deals")
        Source.Columns.Add("ID", GetType(Integer))
        Source.Columns.Add("Name", GetType(String))
        Source.Columns.Add("Made", GetType(Date))
        Source.Columns.Add("Rate", GetType(Double))
        Source.Columns.Add("Share", GetType(Single))
        Source.Rows.Add(1, "first", #2024-01-02 10:30:00#, 1.25, 0.5F)
        Source.Rows.Add(2, "second", #2024-02-03#, 2.5, 1.75F)
        ' AddTable returns the index through which the later calls address this table.
        Dim Index As Integer = Tables.AddTable(Source)

        Dim Recordset As Object = Tables.GetADORecordset(Index)
        ' GetData, given the index and the recordset, is expected to give back the column names in
        ' source order.
        Assert.Equal({"ID", "Name", "Made", "Rate", "Share"}, Tables.GetData(Index, Recordset))
        Assert.Equal(2, Recordset.RecordCount)
        ' Names, column types and both rows are compared, so the round trip must keep Integer,
        ' String, Date, Double and Single rather than widening them.
        Dim SameAsSource As Action(Of Data.DataTable) =
            Sub(Back)
                Assert.Equal({"ID", "Name", "Made", "Rate", "Share"}, (From c As Data.DataColumn In Back.Columns Select c.ColumnName).ToArray)
                Assert.Equal({GetType(Integer), GetType(String), GetType(Date), GetType(Double), GetType(Single)}, (From c As Data.DataColumn In Back.Columns Select c.DataType).ToArray)
                Assert.Equal(Source.Rows(0).ItemArray, Back.Rows(0).ItemArray)
                Assert.Equal(Source.Rows(1).ItemArray, Back.Rows(1).ItemArray)
            End Sub
        SameAsSource(Tables.ConvertADORecordset(Recordset))

        ' The recordset's rows go into a new table, then again into that table and into the first.
        Dim Loaded As Integer = Tables.LoadRowsFromADORecordset(-1, Recordset, 4)
        SameAsSource(Tables.DataTableList(Loaded))
        Assert.Equal(Loaded, Tables.LoadRowsFromADORecordset(Loaded, Recordset, 4))
        Assert.Equal(4, Tables.RowsCount(Loaded))
        ' Without the third argument the call answers True instead of an index; the first table
        ' had 2 rows, so its row 3 is the recordset's second row.
        Assert.True(Tables.LoadRowsFromADORecordset(Index, Recordset))
        Assert.Equal(Source.Rows(1).ItemArray, Tables.DataTableList(Index).Rows(3).ItemArray)

        ' The asynchronous conversions answer through the caller's ObjectsEvents.
        Dim Sink As New EventSink
        ' ConvertADORecAsync answers with a ConvertADORecordset event carrying the table,
        ' GetADORecAsync with a GetADOData event whose Set_0 entry holds the recordset.
        Tables.ConvertADORecAsync(Recordset, Sink)
        SameAsSource(Sink.WaitFor("ConvertADORecordset"))
        Tables.GetADORecAsync(Index, Sink)
        SameAsSource(Tables.ConvertADORecordset(Sink.WaitFor("GetADOData").Find("Set_0").Value))
    End Sub

    <Fact>
    Public Sub ProcedureGivesRowsAndOutputParameters()
        Dim Connect As Object = Logon()
        Dim Ado As Object = CreateObject("ConnectSQL.DataSourceADO")

        ' With @MaxID 2, TestSets yields two currency rows, the first USD.
        Dim Sets As Object = Exec(Ado, "TestSets", "@MaxID", 2)
        Assert.True(Ado.ExecProc(Sets))
        Dim Currencies As Object = Sets.FindEx("Recordsets\1\1").Value
        Assert.Equal(2, Currencies.RecordCount)
        Assert.Equal("USD", Currencies.Fields("Code").Value)

        ' TestParams doubles @InValue into @OutValue, appends +20 to @Note and returns @InValue
        ' plus one: 20 gives 40, x+20 and 21.
        Dim Outputs As Object = Exec(Ado, "TestParams", "@InValue", 20, "@Note", "x")
        Assert.True(Ado.ExecProc(Outputs))
        Assert.Equal(40, Outputs.Find("OutputParams\ParSet_1\@OutValue").Value)
        Assert.Equal("x+20", Outputs.Find("OutputParams\ParSet_1\@Note").Value)
        Assert.Equal(21, Outputs.Find("OutputParams\ParSet_1\@RETURN_VALUE").Value)

        ' In steps, CommandText and CommandType hold a value a step, and each step keeps its results.
        Dim Synchronous As Object = Steps(Ado)
        Assert.True(Ado.ExecuteEX(Synchronous))
        Dim Asynchronous As Object = Steps(Ado)
        Dim Run As Task(Of Boolean) = Ado.ExecuteNETAsync(Asynchronous)
        Assert.True(EventSink.Pump(Function() Run.IsCompleted))
        Assert.True(Run.Result, CStr(Ado.LastError.Find("Err.Description").Value))
        For Each Params As Object In {Synchronous, Asynchronous}
            ' Step 1 ran TestSets with @MaxID 3, giving 3 rows; step 2 ran TestParams with 6, so
            ' its output set, the second, holds 12; Recordsets has one entry per step.
            Assert.Equal(3, Params.FindEx("Recordsets\1\1").Value.RecordCount)
            Assert.Equal(12, Params.FindEx("OutputParams\2").Value.Find("@OutValue").Value)
            Assert.Equal(2, Params.Find("Recordsets").Value.Count)
        Next
    End Sub

    Private Shared Function Steps(ByVal Ado As Object) As Object
        ' Exec supplies step 1's parameters; the per-step collections give each step its text and
        ' command type 4, and Set_2 gives step 2 its own @InValue.
        Dim Params As Object = Exec(Ado, "TestSets", "@MaxID", 3)
        Dim Texts As Object = CreateObject("CommonDealing.DMProperties")
        Texts.Add("Step_1", "TestSets")
        Texts.Add("Step_2", "TestParams")
        Params.Add("CommandText", Texts)
        Dim Types As Object = CreateObject("CommonDealing.DMProperties")
        Types.Add("Step_1", 4)
        Types.Add("Step_2", 4)
        Params.Add("CommandType", Types)
        Params.Find("Parameters").Value.Add("Set_2", CreateObject("CommonDealing.DMProperties")).Value.Add("@InValue", 6)
        Return Params
    End Function

    <Fact>
    Public Sub UnknownProcedureGivesFalseAndTheError()
        Dim Connect As Object = Logon()
        Dim Ado As Object = CreateObject("ConnectSQL.DataSourceADO")
        Dim Params As Object = Exec(Ado, "NoSuchProcedure")
        ' An unknown procedure makes ExecProc answer False rather than throw, and the server's
        ' message, naming the procedure, lands in LastError.
        Assert.False(Ado.ExecProc(Params))
        Assert.Contains("NoSuchProcedure", CStr(Ado.LastError.Find("Err.Description").Value))
    End Sub

    <Fact>
    Public Sub AsyncRunsReportTheirResult()
        Dim Connect As Object = Logon()
        Dim Ado As Object = CreateObject("ConnectSQL.DataSourceADO")
        Dim Sink As New EventSink
        ' Setting Parent routes this object's completion events to the sink.
        Ado.Parent = Sink

        ' AsExecProc only answers whether the run started; the outputs, 5 doubled to 10, come with
        ' the ExecuteComplete event.
        Assert.True(Ado.AsExecProc(Exec(Ado, "TestParams", "@InValue", 5)))
        Dim Done As Object = Sink.WaitFor("ExecuteComplete")
        Assert.Equal(10, Done.Find("OutputParams\ParSet_1\@OutValue").Value)

        Dim Params As Object = Exec(Ado, "TestParams", "@InValue", 7)
        Dim Run As Task(Of Boolean) = Ado.ExecuteNETAsync(Params)
        Assert.True(EventSink.Pump(Function() Run.IsCompleted))
        Assert.True(Run.Result)
        Assert.Equal(14, Params.Find("OutputParams\ParSet_1\@OutValue").Value)

        ' Steps handed on to the asynchronous run keep their own Parameters.Refresh: the procedure
        ' reads its parameters from the server, the text takes the step's own.
        Dim PerStep As Object = CreateObject("ConnectSQL.DataSourceADO")
        Dim PerStepSink As New EventSink
        PerStep.Parent = PerStepSink
        Params = Steps(PerStep)
        ' Step 2 becomes a text query of command type 1 with its own @ID 2, so its recordset's
        ' first code is EUR, while step 1 still gives 3 rows.
        Params.Find("CommandText").Value.Add("Step_2", "SELECT Code FROM Currency WHERE ID = @ID")
        Params.Find("CommandType").Value.Add("Step_2", 1)
        Params.Find("Parameters").Value.Add("Set_2", CreateObject("CommonDealing.DMProperties")).Value.Add("@ID", 2)
        ' AsyncExecute for step 1 turns ExecuteEX into an asynchronous run, so the results are
        ' read from the ExecuteComplete event.
        Params.Add("AsyncExecute", CreateObject("CommonDealing.DMProperties")).Value.Add("Step_1", True)
        Dim Refresh As Object = Params.Add("Parameters.Refresh", CreateObject("CommonDealing.DMProperties")).Value
        Refresh.Add("Step_1", True)
        Refresh.Add("Step_2", False)
        Assert.True(PerStep.ExecuteEX(Params))
        Dim Stepped As Object = PerStepSink.WaitFor("ExecuteComplete")
        Assert.Equal(3, Stepped.FindEx("Recordsets\1\1").Value.RecordCount)
        Assert.Equal("EUR", Stepped.FindEx("Recordsets\2\1").Value.Fields("Code").Value)
    End Sub

    <Fact>
    Public Sub RolledBackInsertIsGoneAndCommittedStays()
        Dim Connect As Object = Logon()
        Dim Ado As Object = CreateObject("ConnectSQL.DataSourceADO")
        ' A fresh name per run keeps committed rows of earlier runs out of the counts.
        Dim Name As String = "ado " & Guid.NewGuid().ToString("N")
        Const Insert As String = "INSERT INTO TestData (Name, Amount) VALUES (@Name, 1)"

        Assert.True(Ado.StartTransact())
        Assert.True(Ado.ExecCommandText(WithName(Ado, Insert, Name)))
        Assert.True(Ado.RollBackTransact())
        Assert.Equal(0, CountRows(Ado, Name))

        ' StartTransactEx takes an isolation level; 4096 is ADO's read-committed value.
        Assert.True(Ado.StartTransactEx(4096))
        Assert.True(Ado.ExecCommandText(WithName(Ado, Insert, Name)))
        Assert.True(Ado.CommitTransact())
        Assert.Equal(1, CountRows(Ado, Name))
    End Sub

    ''' <summary>
    ''' A text run with the step parameter @Name. A text command has no parameters to refresh from
    ''' the server, so the step's are appended to it.
    ''' </summary>
    Private Shared Function WithName(ByVal Ado As Object, ByVal Sql As String, ByVal Name As String) As Object
        Dim Params As Object = Exec(Ado, Sql, "@Name", Name)
        Params.Find("Parameters.Refresh").Value = False
        Return Params
    End Function

    Private Shared Function CountRows(ByVal Ado As Object, ByVal Name As String) As Integer
        Dim Params As Object = WithName(Ado, "SELECT count(*) AS N FROM TestData WHERE Name = @Name", Name)
        Assert.True(Ado.ExecCommandText(Params))
        ' The count comes back as field N of the first recordset of the only step.
        Return CInt(Params.FindEx("Recordsets\1\1").Value.Fields("N").Value)
    End Function

End Class
