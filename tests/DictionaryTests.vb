''' <summary>
''' The dictionaries (DealingDicInProc.DictionaryClass) read from the SQL Server stand-in through
''' BGGetBaseGlossary, as a client uses them over a logged-on ConnectSQL.
''' </summary>
Public Class DictionaryTests

    ''' <summary>
    ''' A DictionaryClass handed the connection strings of a logged-on SQLConnect, once the
    ''' dictionaries it loads at once (Currency, Country) have come in.
    ''' </summary>
    Private Shared Function Dictionaries(ByVal Connect As Object) As Object
        Dim Dic As Object = CreateObject("DealingDicInProc.DictionaryClass")
        Dic.dic_ConnectionStringNet = Connect.ConnStringNet
        Dic.dic_ConnectionString = Connect.ConnStrToSQL
        ' Polls up to 100 times at 100 ms, about ten seconds, until the overall state and those of
        ' Currency and Country all read 2. If they never do, the object is still returned and the
        ' test's own asserts fail.
        For i As Integer = 1 To 100
            If Dic.dic_GetDictionaryState() = 2 AndAlso Dic.dic_GetDictionaryState("Currency") = 2 AndAlso
               Dic.dic_GetDictionaryState("Country") = 2 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return Dic
    End Function

    ''' <summary>
    ''' What a caller's grid column offers: HasValueList and a ValueList of value/text pairs.
    ''' </summary>
    Public Class GridColumn
        Public Property HasValueList As Boolean
        Public ReadOnly Property ValueList As New ValueItems
    End Class

    Public Class ValueItems
        Public ReadOnly Items As New List(Of String)

        Public Sub Clear()
            Items.Clear()
        End Sub

        Public Sub Add(ByVal Value As Object, ByVal Text As Object)
            ' Keeps each pair as one string, so Add(1, "US Dollar") stores "1=US Dollar", the form
            ' the grid assertion compares.
            Items.Add(Value & "=" & Text)
        End Sub
    End Class

    ''' <summary>
    ''' What a caller's list box offers: Clear, AddItem, NewIndex and ItemData.
    ''' </summary>
    Public Class ListBox
        Public ReadOnly Items As New List(Of String)
        Public ReadOnly Data As New List(Of String)

        Public Sub Clear()
            Items.Clear()
            Data.Clear()
        End Sub

        Public Sub AddItem(ByVal Text As Object)
            Items.Add(Text)
            Data.Add(Nothing)
        End Sub

        Public ReadOnly Property NewIndex As Integer
            Get
                ' Data grows with Items, so ItemData(NewIndex) can be set right after AddItem. The
                ' index is that of the item just added, or -1 when the list is empty.
                Return Items.Count - 1
            End Get
        End Property

        Public Property ItemData(ByVal Index As Integer) As Object
            Get
                Return Data(Index)
            End Get
            Set(ByVal Value As Object)
                Data(Index) = Value
            End Set
        End Property
    End Class

    <Fact>
    Public Sub ConnectionStringsLoadTheListAndAnUnknownNameIsAnError()
        Dim Dic As Object = Dictionaries(Logon())
        Assert.Equal(3, Dic.dic_GetDictionaryCount())

        Dim List As Object = Dic.dic_GetListDictionary()
        Dim Names As New List(Of String)
        ' The list is two-dimensional with entries along the second dimension, and row 1 of the
        ' first dimension holds each name.
        For i As Integer = 0 To UBound(List, 2)
            Names.Add(List(1, i))
        Next
        Names.Sort()
        Assert.Equal({"Counterparty", "Country", "Currency"}, Names.ToArray)

        ' A name with no dictionary reads state 4 and keeps its own error text, while the call
        ' without a name reports error number -1.
        Assert.Equal(4, Dic.dic_GetDictionaryState("Rates"))
        Assert.Equal("Directory [Rates] not Present.", Dic.dic_GetLastError("Rates").dicErrDescription)
        Assert.Equal(-1, Dic.dic_GetLastError().dicErrNumber)
    End Sub

    <Fact>
    Public Sub FilterKeepsTheMatchingRows()
        Dim Dic As Object = Dictionaries(Logon())
        Assert.Equal(3, Dic.dic_GetDictionaryRec("Counterparty").RecordCount)

        Dim Active As Object = Dic.dic_GetDicRecByFilter("Counterparty", "Active = True")
        ' Two of the three counterparties pass the filter, and the first of them is First Bank.
        Assert.Equal(2, Active.RecordCount)
        Assert.Equal("First Bank", Active.Fields("Name").Value)
    End Sub

    <Fact>
    Public Sub ArraysSpanFieldsByRowsAndFieldsKeepTheirTypes()
        Dim Dic As Object = Dictionaries(Logon())
        Dim All As Object = Dic.dic_GetDictionary("Counterparty")
        ' Fields run along the first dimension and rows along the second, so UBound 4 and 2 give
        ' five fields by three rows.
        Assert.Equal(4, UBound(All, 1))
        Assert.Equal(2, UBound(All, 2))

        Dim Active As Object = Dic.dic_GetAnyArray("Counterparty", "Active = True", "Name DESC", "Name", "CreditLimit")
        ' Two fields by two active rows, sorted by Name descending, so Second Bank comes first.
        Assert.Equal(1, UBound(Active, 1))
        Assert.Equal(1, UBound(Active, 2))
        Assert.Equal("Second Bank", Active(0, 0))
        ' A filter naming no known field gives Nothing rather than an empty array.
        Assert.Null(Dic.dic_GetAnyArray("Counterparty", "Nonsense = 1", "", "Name"))

        Assert.Equal(131, Dic.dic_GetFieldType("Counterparty", "CreditLimit").dicfType)
    End Sub

    <Fact>
    Public Sub CallersListsGetTheDictionaryNames()
        Dim Dic As Object = Dictionaries(Logon())
        Dim List As New ListBox
        ' Name fills the items and Code their ItemData. Excluding RU and sorting by Name
        ' descending leaves United States before United Kingdom.
        Assert.True(Dic.dic_LoadListFromListEx(List, "Country", "Name", "Code", "Code <> 'RU'", "Name DESC"))
        Assert.Equal({"United States", "United Kingdom"}, List.Items.ToArray)
        Assert.Equal({"US", "GB"}, List.Data.ToArray)
        ' A key without a Length (the ID 3 of Country) is refused, as the other loaders refuse it.
        Assert.False(Dic.dic_LoadListFromList(List, 3, "Name"))

        Dim Column As New GridColumn
        ' ID becomes each value and Name its text, and the load also sets HasValueList.
        Assert.True(Dic.dic_LoadListFromGridByComText(Column, "SELECT ID, Name FROM Currency WHERE ID < 3 ORDER BY ID", "ID", "Name"))
        Assert.True(Column.HasValueList)
        Assert.Equal({"1=US Dollar", "2=Euro"}, Column.ValueList.Items.ToArray)
    End Sub

    <Fact>
    Public Sub CursorMovesAndFilters()
        Dim Dic As Object = Dictionaries(Logon())
        Dim Key As Object = ""
        Dim Index As Integer = 0
        Dim Cursor As Object = Dic.dic_GetDictionaryObject("Country", Key, Index)
        ' Key goes in empty and comes back as DicObj_Country_ followed by the Index the same call
        ' returns.
        Assert.Equal("DicObj_Country_" & Index, Key)
        Assert.Equal(3, Cursor.Count)
        Assert.True(Cursor.MoveLast())
        Assert.Equal("US", Cursor.Value("Code"))
        ' MoveNext from the last row returns False.
        Assert.False(Cursor.MoveNext())

        Cursor.Filter = "Code <> 'GB'"
        Cursor.SortOrder = "Name"
        ' With GB filtered out, two countries remain, and Russia sorts before United States, so
        ' one MoveNext reaches the second of them at Position 2.
        Assert.Equal(2, Cursor.Count)
        Assert.Equal("Russia", Cursor.Value(2))
        Assert.True(Cursor.MoveNext())
        Assert.Equal(2, Cursor.Position)
        Assert.Equal("United States", Cursor.Value("Name"))

        Assert.True(Dic.dic_RemoveDictionaryObject("Country", Key))
        Assert.True(Dic.dic_ClearDictionaryObject("Country"))
        Key = ""
        ' Once the object is removed and the dictionary's objects are cleared, an empty key asks
        ' for a new one.
        Assert.NotNull(Dic.dic_GetDictionaryObject("Country", Key, Index))
    End Sub

    <Fact>
    Public Sub RefreshSeesAnAddedRowInEveryViewAndEndWorkUnloads()
        Dim Connect As Object = Logon()
        Dim Dic As Object = Dictionaries(Connect)
        Assert.True(Dic.dic_CloseDic("Currency"))
        ' The closed dictionary still answers with all four Currency rows, and the array's
        ' second-dimension bound of 3 matches them.
        Assert.Equal(4, Dic.dic_GetDictionaryRec("Currency").RecordCount)
        Assert.Equal(3, UBound(Dic.dic_GetDictionary("Currency"), 2))
        Assert.Equal(3, UBound(Dic.dic_GetDicArrByFilter("Currency", "ID > 0"), 2))
        Assert.Equal(4, Dic.dic_GetDicRecByFilter("Currency", "ID > 0").RecordCount)
        Dim Cursor As Object = Dic.dic_GetDictionaryObject("Currency", "", 0)
        Dim Changes As Integer = 0
        ' Interlocked keeps the count right if Change is raised on another thread.
        AddHandler CType(Cursor, DealingDicInProc.DictionaryObject).Change, Sub() Threading.Interlocked.Increment(Changes)

        Dim Source As Object = Connect.GetDataSourceNet()
        ' The row goes straight into the database through the connection's DataSourceNET, so only
        ' a refresh can bring it into the dictionary.
        Assert.True(Source.ExecCommandText(Exec(Source, "INSERT INTO Currency (ID, Code, Name) VALUES (@ID, @Code, @Name)",
                                                "@ID", 9, "@Code", "CHF", "@Name", "Swiss Franc")))
        Try
            ' This refresh of one dictionary has finished when it returns: every view and the open
            ' cursor already show five rows, and Change has fired once.
            Assert.True(Dic.dic_RefreshDic("Currency"))
            Assert.Equal(5, Dic.dic_GetDictionaryRec("Currency").RecordCount)
            Assert.Equal(4, UBound(Dic.dic_GetDictionary("Currency"), 2))
            Assert.Equal(4, UBound(Dic.dic_GetDicArrByFilter("Currency", "ID > 0"), 2))
            Assert.Equal(5, Dic.dic_GetDicRecByFilter("Currency", "ID > 0").RecordCount)
            Assert.Equal(5, Cursor.Count)
            Assert.Equal(1, Changes)
        Finally
            ' Deleting ID 9 restores the four Currency rows that the later asserts count on.
            Source.ExecCommandText(Exec(Source, "DELETE FROM Currency WHERE ID = @ID", "@ID", 9))
        End Try

        ' Reloading them all refreshes a loaded dictionary asynchronously; its cursor tells when.
        Assert.True(Dic.dic_RefreshDic())
        ' Pumping messages lets the second Change arrive, and the counts below are read only after
        ' it.
        Assert.True(EventSink.Pump(Function() Changes = 2))
        Assert.Equal(3, UBound(Dic.dic_GetDictionary("Currency"), 2))
        Assert.Equal(3, UBound(Dic.dic_GetDicArrByFilter("Currency", "ID > 0"), 2))
        Assert.Equal(4, Cursor.Count)
        Assert.True(Dic.dic_UnloadDictionary())
        Dic.dic_EndWork()
        Assert.False(Dic.dic_isActive)
    End Sub

    <Fact>
    Public Sub EndingWhileTheyLoadEndsQuietly()
        Dim Connect As Object = Logon()
        Dim Dic As Object = CreateObject("DealingDicInProc.DictionaryClass")
        ' A NET string other than ConnectSQL's starts a load of its own (AllDic.InitAsync).
        Dic.dic_ConnectionStringNet = Connect.ConnStringNet & ";Application Name=Ending"
        ' EndWork and the unload of the connection come straight after the string is set, while
        ' that load may still be running.
        Dic.dic_EndWork()
        Connect.Unload_AppSQL()
        ' The loads still running end now: a failure escaping one of them would end the test run.
        Threading.Thread.Sleep(3000)
        Assert.False(Dic.dic_isActive)
    End Sub

End Class
