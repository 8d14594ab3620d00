''' <summary>
''' Plays the COM client of the two libraries: logs on (with the dialog, or with the OLE DB string
''' given as the argument), shows the connection, runs one procedure, lists the dictionaries and
''' unloads.
''' </summary>
Module Program

    ''' <summary>
    ''' Returns 1 only when logon fails; a failed procedure run is printed but still ends with 0.
    ''' </summary>
    Function Main(ByVal Args As String()) As Integer
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        Dim Result As String = ""
        Dim Connected As Boolean

        If Args.Length > 0 Then
            ' The first argument is used as the connection string, and Result receives the text
            ' printed if logon fails.
            Connected = Connect.GetConnectByString(Args(0), Result, False, False)
        Else
            Connected = Connect.InitDBSQL()
        End If
        If Not Connected Then
            Console.WriteLine("Logon failed. " & Result)
            Return 1
        End If

        Console.WriteLine("Server:      " & Connect.ServerNameSQL)
        Console.WriteLine("Database:    " & Connect.BaseNameSQL)
        Console.WriteLine("User:        " & Connect.UserNameSQL)
        Console.WriteLine("SQL version: " & Connect.SQLVersion)

        Dim DataSource As Object = Connect.GetDataSourceNet()
        Dim Params As Object = DataSource.GetExecCollection()
        ' The procedure to run is named through the collection's CommandText entry before ExecProc
        ' is called.
        Params.Find("CommandText").Value = "GetCountries"
        Console.WriteLine()
        Console.WriteLine("GetCountries:")
        If DataSource.ExecProc(Params) Then
            ' The first recordset is looked up by path in the same collection that ExecProc
            ' filled.
            Dim Rows As Object = Params.FindEx("Recordsets\1").Value
            For i As Integer = 0 To Rows.RowsCount(0) - 1
                Console.WriteLine("  " & String.Join(vbTab, CType(Rows.GetData(0, i), Object())))
            Next
        Else
            Console.WriteLine("  " & DataSource.LastError.Find("Err.Description").Value)
        End If

        Dim Dictionaries As Object = CreateObject("DealingDicInProc.DictionaryClass")
        ' The dictionary object reuses both connection strings from the existing logon instead of
        ' logging on itself.
        Dictionaries.dic_ConnectionStringNet = Connect.ConnStringNet
        Dictionaries.dic_ConnectionString = Connect.ConnStrToSQL
        Dim List As Object = Dictionaries.dic_GetListDictionary()
        Console.WriteLine()
        Console.WriteLine("Dictionaries (" & Dictionaries.dic_GetDictionaryCount() & "):")
        If IsArray(List) Then
            ' The list is read as a two-dimensional array whose second dimension indexes entries;
            ' when it is not an array, nothing is listed.
            For i As Integer = 0 To UBound(List, 2)
                Console.WriteLine("  " & List(0, i) & vbTab & List(1, i) & vbTab & List(2, i))
            Next
        End If
        Dictionaries.dic_EndWork()

        ' Unloading comes last, after the dictionaries have ended their work.
        Connect.Unload_AppSQL()
        Return 0
    End Function

End Module
