' Keeps a registry of dictionary objects (SingleDic), each reachable through two maps that hold
' the same instance: a case-insensitive name map and an integer ID map. LoadAllData, or
' LoadAllDataAsync, runs the stored procedure BGGetBaseGlossary through DataSourceNET and copies
' its result sets into vDicTables. It then finds the status, list and procedure tables by their
' columns and creates one dictionary per enabled list row through Add or AddAsync. The dic*
' methods accept a key that is numeric (looked up by ID) or text (looked up by name) and forward
' the call to that SingleDic. Failures are written to vLastError, and overall progress to
' vDicState: init while rows are scanned, open when loading finishes, error on failure.
Imports ConnectSQL

Friend Class AllDic

    ''' <summary>
    ''' Name index. With CurrentCultureIgnoreCase, "Rates" and "RATES" are the same key. Add and
    ''' AddAsync insert into this map and into mDicIDs together, so each entry has a twin in the ID
    ''' map that holds the same SingleDic.
    ''' </summary>
    Public mDicCollection As New Dictionary(Of String, SingleDic)(System.StringComparer.CurrentCultureIgnoreCase)
    ''' <summary>
    ''' ID index. Every key for which IsNumeric is true is routed here by the dic* methods,
    ''' including numeric strings such as "12".
    ''' </summary>
    Public mDicIDs As New Dictionary(Of Integer, SingleDic)

    ''' <summary>
    ''' Name of the dictionary most recently registered by Add or AddAsync. It is reset to "" when
    ''' an activation fails and is exposed through KeyNewDictionary.
    ''' </summary>
    Private vNewKey As String = ""
    ''' <summary>
    ''' ID paired with vNewKey. The value -1 means no dictionary is currently recorded as new.
    ''' </summary>
    Private vNewID As Integer = -1

    ''' <summary>
    ''' Index within vDicTables of the table that has a BGName column. It stays -1 until a load
    ''' finds such a table.
    ''' </summary>
    Private vDicRec As Integer = -1

    ''' <summary>
    ''' Registry-wide error record, returned by dicGetLastError when no key is given. Each failure
    ''' path overwrites its fields one by one, so only the most recent failure is kept.
    ''' </summary>
    Private vLastError As New dicError With {.dicErrDescription = "", .dicErrNumber = 0}
    ''' <summary>
    ''' Late-bound copy of the procedure's result sets. The loaders call Count, ContainsField,
    ''' GetData, DataTableList and Clear on it, and each load replaces the previous copy.
    ''' </summary>
    Public vDicTables As Object = Nothing

    ''' <summary>
    ''' Registry state reported by dicGetCurrentState when called without a key. The loaders move it
    ''' from init to open, and any recorded failure sets it to error.
    ''' </summary>
    Public vDicState As dicDictionaryState = dicDictionaryState.dicStateClosed
    ''' <summary>
    ''' Creates one SingleDic, assigns its source procedure name and activates it with the given ID,
    ''' name, field, data and IniState. On success it is registered under both keys and recorded as
    ''' the newest. Returns True on success or when the name already exists, and False when
    ''' activation fails or a runtime error is raised. The two activation branches differ only in
    ''' whether RecData is forwarded.
    ''' </summary>
    Public Function Add(Dic_ID As Integer, _
                       Dic_Name As String, _
                       RecField As Object, _
                       Optional RecData As Object = Nothing, _
                       Optional RecSetting As Object = Nothing, _
                       Optional ByRef IniState As Integer = 2, _
                       Optional ByVal DicSource As String = "") As Boolean

        ' Every runtime error below, including the one raised for a duplicate ID, jumps to errAdd.
        ' errAdd changes the state of the whole registry, not just this dictionary.
        On Error GoTo errAdd

        ' An existing name has RefreshAsync called without awaiting it and is reported as
        ' success, leaving vNewKey, vNewID and the ID map untouched. A new name with an ID already
        ' in mDicIDs fails through errAdd before either map changes.
        If mDicCollection.ContainsKey(Dic_Name) Then
            mDicCollection(Dic_Name).RefreshAsync()
            Return True
        End If
        ' Raising the error here, rather than returning, sends a name that is new but has an
        ' already-used ID through the same logging path as any other failure.
        If mDicIDs.ContainsKey(Dic_ID) Then Err.Raise(457, , "Dictionary ID " & Dic_ID & " is already loaded.")

        Dim iDic As New SingleDic

        iDic.DicSource = DicSource
        If IsNothing(RecData) Then
            If iDic.DicActivate(Dic_ID, Dic_Name, RecField, Nothing, Nothing, IniState) Then
                ' The name was checked above and the ID was checked on the previous step, so both
                ' inserts are expected to succeed together.
                mDicCollection.Add(Dic_Name, iDic)
                mDicIDs.Add(Dic_ID, iDic)
                vNewKey = Dic_Name
                vNewID = Dic_ID
                ' Only the local reference is dropped. The instance stays alive through the two
                ' maps.
                iDic = Nothing
                Return True
            Else
                ' Failed activation: the object is discarded, the newest-dictionary markers are
                ' reset and neither map is changed.
                iDic = Nothing
                vNewKey = ""
                vNewID = -1
                Return False
            End If
        Else

            If iDic.DicActivate(Dic_ID, Dic_Name, RecField, RecData, Nothing, IniState) Then
                mDicCollection.Add(Dic_Name, iDic)
                mDicIDs.Add(Dic_ID, iDic)
                vNewKey = Dic_Name
                vNewID = Dic_ID
                iDic = Nothing
                Return True
            Else
                iDic = Nothing
                vNewKey = ""
                vNewID = -1
                Return False
            End If
        End If

        Exit Function
' Copies the Err fields into vLastError, logs the failure with the dictionary name through
' ConnectSQL, clears Err, marks the registry state as error and returns False.
errAdd:
        vLastError.dicErrNumber = Err.Number
        vLastError.dicErrDescription = Err.Description
        vLastError.dicErrSource = Err.Source
        vLastError.dicErrState = ""
        vLastError.dicNativeError = 0
        ConnectSQL.StoreErrorToLog(Err.Number, "Error Add New Dictionary Object. Name [" & Dic_Name & "]." & vbCrLf & Err.Description)
        Err.Clear()
        iDic = Nothing
        vDicState = dicDictionaryState.dicStateError
        vNewKey = ""
        vNewID = -1
        Return False
    End Function

    ''' <summary>
    ''' Returns "" after a failed activation. When AddAsync rows run in parallel, the row that
    ''' writes last determines this value.
    ''' </summary>
    Public ReadOnly Property KeyNewDictionary As String
        Get
            KeyNewDictionary = vNewKey
        End Get
    End Property

    ''' <summary>
    ''' Because this is an Async Sub, callers cannot await it and must poll the state instead.
    ''' AddAsync reports a row failure as False rather than throwing, and the results are not
    ''' inspected. So the state becomes open even if some rows were not loaded; only an exception,
    ''' such as a null table, leads to the error state.
    ''' </summary>
    Public Async Sub AddAllAsync(inTable As DataTable)
        Try
            ' Select with AddressOf is lazy. No AddAsync call starts until ToArray enumerates the
            ' query on the next line, and at that point every row starts at once.
            Dim AddTasks As IEnumerable(Of Threading.Tasks.Task(Of Boolean)) = (From iRow As DataRow In inTable.Rows).Select(AddressOf AddAsync)
            Await Threading.Tasks.Task.WhenAll(AddTasks.ToArray)
            vDicState = dicDictionaryState.dicStateOpen
        Catch ex As Exception
            ConnectSQL?.StoreErrorToLog(-2, "[AllDic] AddAllAsync. Error add dictionary objects. " & ex.Message)
            vLastError.dicErrNumber = -2
            vLastError.dicErrDescription = "Error get data source object. " & ex.Message
            vLastError.dicErrSource = "[AllDic] AddAllAsync"
            vLastError.dicErrState = ""
            vLastError.dicNativeError = 0
            vDicState = dicDictionaryState.dicStateError
        End Try
    End Sub

    ''' <summary>
    ''' Runs each row on the thread pool through Task.Run. The lambda returns the
    ''' TaskCompletionSource's task, which Task.Run unwraps into this Boolean. Every failure inside
    ''' the lambda is caught, so the returned task completes with a result instead of faulting.
    ''' </summary>
    Public Async Function AddAsync(TableRow As DataRow) As Threading.Tasks.Task(Of Boolean)
        Return Await Threading.Tasks.Task.Run(Of Boolean)(
            Function()
                Dim itIni As Integer = 2
                Dim itId As Integer = 0
                Dim itName As String = ""
                Dim itVisible As Boolean = False
                Dim itProcName As String = ""
                Dim iDic As SingleDic
                ' The completion source is set exactly once on each path. Its task is returned
                ' already completed.
                Dim ts As New Threading.Tasks.TaskCompletionSource(Of Boolean)

                Try
                    ' All five fields are read in one Try, so the first failing read stops the
                    ' rest. For example, if reading Optional fails, ID, name and Enable keep their
                    ' read values, while IniState stays 2 and the procedure name stays empty.
                    itId = TableRow.Item("IDBG")
                    itName = TableRow.Item("BGName")
                    ' Only an Enable value of 2 makes the row load. Any other value, or a failed
                    ' read, leaves itVisible False and the row returns False.
                    itVisible = TableRow.Item("Enable") = 2
                    ' An Optional value of 2 yields IniState 1. Any other value yields 2; for
                    ' example, Optional = 0 gives 2.
                    itIni = IIf(TableRow.Item("Optional") = 2, 1, 2)
                    itProcName = TableRow.Item("ProcName")
                Catch
                End Try

                If itVisible Then
                    Try
                        ' This lock on the name map is shared with the insert block further down,
                        ' so only one row at a time checks or inserts a name.
                        SyncLock mDicCollection
                            If mDicCollection.ContainsKey(itName) Then
                                ' An existing name is refreshed without awaiting the refresh, and
                                ' the row reports True without creating a new object.
                                mDicCollection(itName).RefreshAsync()
                                ts.SetResult(True)
                                Return ts.Task
                            End If
                        End SyncLock

                        iDic = New SingleDic
                        iDic.DicSource = itProcName
                        ' DicActivate runs outside the lock, so rows activate in parallel; the
                        ' lock guards only the name check and the two map inserts. A name or ID
                        ' another row took meanwhile throws before either map changes.
                        ts.SetResult(iDic.DicActivate(itId, itName, Nothing, Nothing, Nothing, itIni))
                        ' The task was completed on the previous step, so reading Result does not
                        ' block.
                        If ts.Task.Result Then
                            SyncLock mDicCollection
                                If mDicIDs.ContainsKey(itId) Then Throw New ArgumentException("Dictionary ID " & itId & " is already loaded.")
                                mDicCollection.Add(itName, iDic)
                                mDicIDs.Add(itId, iDic)
                                ' With rows running in parallel, the last successful row to enter
                                ' this lock sets vNewKey and vNewID. A later failed row can still
                                ' reset them to "" and -1.
                                vNewKey = itName
                                vNewID = itId
                            End SyncLock
                            iDic = Nothing
                        Else
                            iDic = Nothing
                            vNewKey = ""
                            vNewID = -1
                        End If
                    Catch ex As Exception
                        ' TrySetResult is used because the result may already have been set by the
                        ' activation step before the exception. In that case the earlier value is
                        ' kept and this call has no effect.
                        ts.TrySetResult(False)
                    End Try
                Else
                    ' Disabled row: nothing is created and the result is False.
                    ts.SetResult(False)
                End If

                Return ts.Task
            End Function)
    End Function

    ''' <summary>
    ''' Synchronous entry point. An exception that escapes LoadAllData is logged, stored in
    ''' vLastError with number -2, sets the error state and returns False.
    ''' </summary>
    Public Function InitSync() As Boolean
        Try
            InitSync = LoadAllData()
        Catch ex As Exception
            ConnectSQL.StoreErrorToLog(-2, "[AllDic] InitSync. " & ex.Message)

            vLastError.dicErrNumber = -2
            vLastError.dicErrDescription = ex.Message
            vLastError.dicErrSource = "[AllDic] InitSync"
            vLastError.dicErrState = ""
            vLastError.dicNativeError = 0

            vDicState = dicDictionaryState.dicStateError
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fire-and-forget entry point. The Boolean from LoadAllDataAsync is discarded, so callers
    ''' learn the outcome only through dicGetCurrentState and dicGetLastError. Exceptions, which
    ''' this loader does not catch around its data source block, end up here.
    ''' </summary>
    Friend Async Sub InitAsync()
        Try
            Await LoadAllDataAsync()
        Catch ex As Exception
            ConnectSQL?.StoreErrorToLog(-2, "[AllDic] InitAsync. " & ex.Message)

            vLastError.dicErrNumber = -2
            vLastError.dicErrDescription = ex.Message
            vLastError.dicErrSource = "[AllDic] InitAsync"
            vLastError.dicErrState = ""
            vLastError.dicNativeError = 0

            vDicState = dicDictionaryState.dicStateError
        End Try
    End Sub

    ''' <summary>
    ''' Asynchronous counterpart of LoadAllData. It executes the procedure with ExecuteEXNETAsync
    ''' and creates dictionaries in parallel through AddAsync. Unlike the synchronous loader, it
    ''' does not look up a missing procedure name in the procedure table, because AddAsync uses the
    ''' row's ProcName as read. It also adds CommandText and CommandType to the command collection
    ''' instead of setting existing entries.
    ''' </summary>
    Friend Async Function LoadAllDataAsync() As Threading.Tasks.Task(Of Boolean)

        ' ConnectSQL is checked only after ActivateConnect. If it is still Nothing, the method
        ' returns False without recording an error or changing the state.
        ActivateConnect()

        If IsNothing(ConnectSQL) Then
            Return False
        End If

        Dim idbCommand As Object = Nothing

        Using iDataSource As New DataSourceNET With {.ObjectName = "[Dealing Dictionary] AllDicInit"}
            ' A non-empty vConnectionStringNet overrides the data source's own string. If both are
            ' empty, the method returns False without recording an error.
            If vConnectionStringNet.Length > 0 Then
                iDataSource.ConnectionStringNET = vConnectionStringNet
            ElseIf iDataSource.ConnectionStringNET.Length = 0 Then
                Return False
            End If
            idbCommand = iDataSource.GetExecCollection
            idbCommand.Add("CommandText", "BGGetBaseGlossary")
            idbCommand.Find("NoRecordsets").Value = False
            idbCommand.Add("CommandType", 4)
            idbCommand.Add("AsyncExecute", False) 'Await Ожидание выполнения
            ' On failure, the number and description from the data source's LastError are logged
            ' and copied into vLastError, and the state becomes error.
            If Not Await iDataSource.ExecuteEXNETAsync(idbCommand) Then
                ConnectSQL.StoreErrorToLog(iDataSource.LastError.Find("Err.Number").Value, "[AllDic] LoadAllData. Error get data. " & iDataSource.LastError.Find("Err.Description").Value)
                vLastError.dicErrNumber = iDataSource.LastError.Find("Err.Number").Value
                vLastError.dicErrDescription = iDataSource.LastError.Find("Err.Description").Value
                vLastError.dicErrSource = "DataSourceNet"
                vLastError.dicErrState = ""
                vLastError.dicNativeError = 0

                vDicState = dicDictionaryState.dicStateError
                Return False
            End If

            Try
                ' The result sets are read from the command collection under the "Recordsets\1"
                ' path. Any failure while reading or copying them is logged with number -2.
                Using dtcOut As DataTableCOM = idbCommand.FindEx("Recordsets\1").Value
                    If IsNothing(vDicTables) Then
                    Else
                        vDicTables.Clear()
                        vDicTables = Nothing
                    End If
                    ' The copy is taken before the Using block disposes dtcOut; the previous tables
                    ' are cleared first so only the new result set is kept.
                    vDicTables = dtcOut.Copy
                End Using
            Catch ex As Exception
                ConnectSQL.StoreErrorToLog(-2, "[AllDic] LoadAllData. Error load initial data. " & ex.Message)
                vLastError.dicErrNumber = -2
                vLastError.dicErrDescription = "Error load initial data. " & ex.Message
                vLastError.dicErrSource = "[AllDic] LoadAllData"
                vLastError.dicErrState = ""
                vLastError.dicNativeError = 0

                vDicState = dicDictionaryState.dicStateError
                Return False
            End Try

        End Using

        ' These locals hold table indexes within vDicTables, with -1 meaning the table was not
        ' found.
        Dim ErrNumber As Integer = 0
        Dim ErrDescription As String = ""
        Dim RetValue As Integer = -1
        Dim BGName As Integer = -1
        Dim ProcName As Integer = -1

        ' The state stays init from the table scan until all rows have been processed.
        vDicState = dicDictionaryState.dicStateInit
        ' Each table is classified by the first matching column, checked in the order RetValue,
        ' BGName, ProcName. A table with both BGName and ProcName counts as the list table, and
        ' when several tables match the same column the last one wins. Example: tables with
        ' columns [RetValue], [BGName, ProcName] and [IDBG, ProcName] give RetValue=0, BGName=1,
        ' ProcName=2.
        For iTable As Integer = 0 To vDicTables.Count - 1
            If vDicTables.ContainsField(iTable, "RetValue") Then
                RetValue = iTable
            ElseIf vDicTables.ContainsField(iTable, "BGName") Then
                BGName = iTable
            ElseIf vDicTables.ContainsField(iTable, "ProcName") Then
                ProcName = iTable
            End If
        Next
        vDicRec = BGName

        ' Only the first row of the status table is read. Any error while reading it is ignored
        ' and loading continues.
        If RetValue >= 0 Then
            Try
                ErrNumber = vDicTables.GetData(RetValue, 0, "RetValue")
                ErrDescription = vDicTables.GetData(RetValue, 0, "StrMsg")

                ' The Integer is tested as a Boolean, so any nonzero RetValue, such as 5 or -1,
                ' aborts the load with StrMsg as the description.
                If ErrNumber Then
                    ConnectSQL.StoreErrorToLog(ErrNumber, "[AllDic] LoadAllData. Procedure [BGGetBaseGlossary] Return Any Error. All Dealing Dictionary. " & ErrDescription)
                    vLastError.dicErrNumber = ErrNumber
                    vLastError.dicErrDescription = ErrDescription
                    vLastError.dicErrSource = "Procedure [BGGetBaseGlossary]"
                    vLastError.dicErrState = ""
                    vLastError.dicNativeError = 0

                    vDicState = dicDictionaryState.dicStateError
                    Return False
                End If

            Catch ex As Exception

            End Try
        Else

        End If

        ' Without a table that has a BGName column there is no list of dictionaries, so the load
        ' fails with -2.
        If BGName < 0 Then
            ErrDescription = "Procedure [BGGetBaseGlossary]. All Dealing Dictionary. Information about dictionaries corrupted or not completed."
            ConnectSQL.StoreErrorToLog(-2, ErrDescription)
            vLastError.dicErrDescription = ErrDescription
            vLastError.dicErrNumber = -2
            vLastError.dicErrSource = "Procedure [BGGetBaseGlossary]"
            vLastError.dicErrState = ""
            vLastError.dicNativeError = 0

            vDicState = dicDictionaryState.dicStateError
            Return False
        End If

        ' Поехали в цикл по строкам Таблицы и инициируем словари
        ' второй прогон
        Dim AddTasks As IEnumerable(Of Threading.Tasks.Task(Of Boolean)) = (From iRow As DataRow In CType(vDicTables.DataTableList(BGName), DataTable).Rows).Select(AddressOf AddAsync)
        ' Calling ToArray starts AddAsync for every row. The per-row results are not inspected
        ' before the state is set to open.
        Await Threading.Tasks.Task.WhenAll(AddTasks.ToArray)

        vDicState = dicDictionaryState.dicStateOpen
        Return True
    End Function

    ''' <summary>
    ''' Synchronous loader. It runs the procedure with ExecuteEXSimply inside a Try that turns any
    ''' exception into error -2. It then classifies the tables as the async loader does and creates
    ''' dictionaries one row at a time through Add, using the procedure table to fill in missing
    ''' procedure names.
    ''' </summary>
    Public Function LoadAllData() As Boolean

        ActivateConnect()

        If IsNothing(ConnectSQL) Then
            Return False
        End If

        Dim idbCommand As Object = Nothing

        Try
            Using iDataSource As New DataSourceNET With {.ObjectName = "[Dealing Dictionary] AllDicInit"}
                If vConnectionStringNet.Length > 0 Then
                    iDataSource.ConnectionStringNET = vConnectionStringNet
                ElseIf iDataSource.ConnectionStringNET.Length = 0 Then
                    Return False
                End If
                idbCommand = iDataSource.GetExecCollection
                ' Find(...).Value requires that the collection returned by GetExecCollection
                ' already contains CommandText, NoRecordsets and CommandType. AsyncExecute is
                ' added instead.
                idbCommand.Find("CommandText").Value = "BGGetBaseGlossary"
                idbCommand.Find("NoRecordsets").Value = False
                idbCommand.Find("CommandType").Value = 4
                idbCommand.Add("AsyncExecute", False) 'Await Ожидание выполнения
                ' On this failure path vLastError is filled in but nothing is written to the
                ' ConnectSQL log.
                If Not iDataSource.ExecuteEXSimply(idbCommand) Then
                    vLastError.dicErrNumber = iDataSource.LastError.Find("Err.Number").Value
                    vLastError.dicErrDescription = "Error execute data source object. " & iDataSource.LastError.Find("Err.Description").Value
                    vLastError.dicErrSource = "[AllDic] LoadAllData"
                    vLastError.dicErrState = ""
                    vLastError.dicNativeError = 0

                    vDicState = dicDictionaryState.dicStateError
                    Return False
                End If

                Try
                    Using dtcOut As DataTableCOM = idbCommand.FindEx("Recordsets\1").Value
                        If IsNothing(vDicTables) Then
                        Else
                            vDicTables.Clear()
                            vDicTables = Nothing
                        End If
                        ' As in the async loader, the previous tables are cleared before the copy
                        ' replaces them.
                        vDicTables = dtcOut.Copy
                    End Using
                Catch ex As Exception
                    ConnectSQL.StoreErrorToLog(-2, "[AllDic] LoadAllData. Error load initial data. " & ex.Message)
                    vLastError.dicErrNumber = -2
                    vLastError.dicErrDescription = "Error load initial data. " & ex.Message
                    vLastError.dicErrSource = "[AllDic] LoadAllData"
                    vLastError.dicErrState = ""
                    vLastError.dicNativeError = 0

                    vDicState = dicDictionaryState.dicStateError
                    Return False
                End Try

            End Using
        Catch ex As Exception
            ConnectSQL.StoreErrorToLog(-2, "[AllDic] LoadAllData. Error get data source object. " & ex.Message)
            vLastError.dicErrNumber = -2
            vLastError.dicErrDescription = "Error get data source object. " & ex.Message
            vLastError.dicErrSource = "[AllDic] LoadAllData"
            vLastError.dicErrState = ""
            vLastError.dicNativeError = 0

            vDicState = dicDictionaryState.dicStateError
            Return False
        End Try

        Dim ErrNumber As Integer = 0
        Dim ErrDescription As String = ""
        Dim RetValue As Integer = -1
        Dim BGName As Integer = -1
        Dim ProcName As Integer = -1
        vDicState = dicDictionaryState.dicStateInit
        For iTable As Integer = 0 To vDicTables.Count - 1
            If vDicTables.ContainsField(iTable, "RetValue") Then
                RetValue = iTable
            ElseIf vDicTables.ContainsField(iTable, "BGName") Then
                BGName = iTable
            ElseIf vDicTables.ContainsField(iTable, "ProcName") Then
                ProcName = iTable
            End If
        Next
        vDicRec = BGName

        If RetValue >= 0 Then
            Try
                ErrNumber = vDicTables.GetData(RetValue, 0, "RetValue")
                ErrDescription = vDicTables.GetData(RetValue, 0, "StrMsg")

                If ErrNumber Then
                    ConnectSQL.StoreErrorToLog(ErrNumber, "[AllDic] LoadAllData. Procedure [BGGetBaseGlossary] Return Any Error. All Dealing Dictionary. " & ErrDescription)
                    vLastError.dicErrNumber = ErrNumber
                    vLastError.dicErrDescription = ErrDescription
                    vLastError.dicErrSource = "Procedure [BGGetBaseGlossary]"
                    vLastError.dicErrState = ""
                    vLastError.dicNativeError = 0

                    vDicState = dicDictionaryState.dicStateError
                    Return False
                End If

            Catch ex As Exception

            End Try
        Else

        End If

        If BGName < 0 Then
            ErrDescription = "Procedure [BGGetBaseGlossary]. All Dealing Dictionary. Information about dictionaries corrupted or not completed."
            ConnectSQL.StoreErrorToLog(-2, ErrDescription)
            vLastError.dicErrDescription = ErrDescription
            vLastError.dicErrNumber = -2
            vLastError.dicErrSource = "Procedure [BGGetBaseGlossary]"
            vLastError.dicErrState = ""
            vLastError.dicNativeError = 0

            vDicState = dicDictionaryState.dicStateError
            Return False
        End If

        Dim itIni As Integer = 2
        Dim itId As Integer = 0
        Dim itName As String = ""
        Dim itVisible As Boolean = False
        Dim itProcName As String = ""

        ' Поехали в цикл по строкам Таблицы и инициируем словари
        ' второй прогон
        For Each iRow As DataRow In CType(vDicTables.DataTableList(BGName), DataTable).Rows
            ' The per-row values are reset at the top of each iteration. Otherwise a row whose
            ' read fails partway would inherit the previous row's ID, name or procedure.
            itIni = 2
            itId = 0
            itName = ""
            itVisible = False
            itProcName = ""
            Try
                itId = iRow.Item("IDBG")
                itName = iRow.Item("BGName")
                itVisible = iRow.Item("Enable") = 2
                itIni = IIf(iRow.Item("Optional") = 2, 1, 2)
                itProcName = iRow.Item("ProcName")
            Catch
            End Try

            ' Если имя процедуры посторйки пустое, то пробуем прочитать запись таблицы Directories
            ' так как процедуры по умолчанию могут быть прописаны в БД
            If itProcName.Length = 0 And ProcName > 0 Then
                ' The fallback runs only when the procedure index is above zero, so a procedure
                ' table found at index 0 is not consulted. The filter string is built from the ID;
                ' for example, ID 5 gives "IDBG = 5". The filter stays on the table's DefaultView
                ' after the loop.
                CType(vDicTables.DataTableList(ProcName), DataTable).DefaultView.RowFilter = "IDBG = " & itId

                ' Exactly one matching row is required. With zero or several matches the procedure
                ' name stays empty.
                If CType(vDicTables.DataTableList(ProcName), DataTable).DefaultView.Count = 1 Then
                    Try
                        itProcName = CType(vDicTables.DataTableList(ProcName), DataTable).DefaultView.Item(0).Item("ProcName")
                    Catch
                    End Try
                End If
            End If

            ' Попытка инициации словаря
            If itVisible Then
                Try
                    ' A failing Add sets vDicState to error through errAdd, but the state is
                    ' overwritten with open after the loop. Per-row failures are therefore visible
                    ' only in vLastError and the log.
                    Add(itId, itName, Nothing, Nothing, Nothing, itIni, itProcName)
                Catch
                End Try
            End If
        Next

        vDicState = dicDictionaryState.dicStateOpen
        Return True
    End Function

    ''' <summary>
    ''' Routing depends on IsNumeric, so the numeric string "12" is always looked up as ID 12 and
    ''' never as a name. A dictionary whose name looks numeric can be reached only by its ID. With
    ''' On Error Resume Next, a failing CInt, for example on "1E10", leaves the result False.
    ''' </summary>
    Public Function IfExistsDic(itemKey As Object) As Boolean
        On Error Resume Next

        If IsNumeric(itemKey) Then
            IfExistsDic = mDicIDs.ContainsKey(CInt(itemKey))
        Else
            IfExistsDic = mDicCollection.ContainsKey(CStr(itemKey))
        End If

    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown key. ParList is passed on as one array, and any error raised
    ''' by GetAnyArray is suppressed, again leaving Nothing.
    ''' </summary>
    Public Function dicGetAnyArray(ByVal DicKey As Object, ByVal FilterStr As String, ByVal SortStr As String, ByVal ParamArray ParList() As Object) As Object
        On Error Resume Next

        If Not IfExistsDic(DicKey) Then
            Exit Function
        End If

        If IsNumeric(DicKey) Then
            dicGetAnyArray = mDicIDs(CInt(DicKey)).GetAnyArray(FilterStr, SortStr, ParList)
        Else
            dicGetAnyArray = mDicCollection(CStr(DicKey)).GetAnyArray(FilterStr, SortStr, ParList)
        End If

    End Function

    ''' <summary>
    ''' Same routing as IfExistsDic. An unknown key, or an error in GetVariant, gives Nothing.
    ''' </summary>
    Public Function dicGetContext(ByVal DicKey As Object) As Object
        On Error Resume Next

        If Not IfExistsDic(DicKey) Then
            Exit Function
        End If

        If IsNumeric(DicKey) Then
            dicGetContext = mDicIDs(CInt(DicKey)).GetVariant
        Else
            dicGetContext = mDicCollection(CStr(DicKey)).GetVariant
        End If

    End Function

    ''' <summary>
    ''' Forwards the filter text unchanged to GetVarByFilter. Errors are suppressed and give
    ''' Nothing.
    ''' </summary>
    Public Function dicGetContextByFlt(ByVal DicKey As Object, ByVal FilterStr As String) As Object
        On Error Resume Next

        If Not IfExistsDic(DicKey) Then
            Exit Function
        End If

        If IsNumeric(DicKey) Then
            dicGetContextByFlt = mDicIDs(CInt(DicKey)).GetVarByFilter(FilterStr)
        Else
            dicGetContextByFlt = mDicCollection(CStr(DicKey)).GetVarByFilter(FilterStr)
        End If
    End Function

    ''' <summary>
    ''' Returns the dictionary's own GetRecordset result, or Nothing for an unknown key or a
    ''' suppressed error.
    ''' </summary>
    Public Function dicGetRecordset(ByVal DicKey As Object) As Object
        On Error Resume Next

        If Not IfExistsDic(DicKey) Then
            Exit Function
        End If

        If IsNumeric(DicKey) Then
            dicGetRecordset = mDicIDs(CInt(DicKey)).GetRecordset
        Else
            dicGetRecordset = mDicCollection(CStr(DicKey)).GetRecordset
        End If

    End Function

    ''' <summary>
    ''' Filtered variant of dicGetRecordset, passing FilterStr unchanged to GetRecByFilter.
    ''' </summary>
    Public Function dicGetRecordsetByFlt(ByVal DicKey As Object, ByVal FilterStr As String) As Object
        On Error Resume Next

        If Not IfExistsDic(DicKey) Then
            Exit Function
        End If

        If IsNumeric(DicKey) Then
            dicGetRecordsetByFlt = mDicIDs(CInt(DicKey)).GetRecByFilter(FilterStr)
        Else
            dicGetRecordsetByFlt = mDicCollection(CStr(DicKey)).GetRecByFilter(FilterStr)
        End If

    End Function

    ''' <summary>
    ''' fKey is forwarded as given, and its meaning is left to GetFieldInfo.
    ''' </summary>
    Public Function dicGetFieldInfo(ByVal DicKey As Object, ByVal fKey As Object) As Object
        On Error Resume Next

        If Not IfExistsDic(DicKey) Then
            Exit Function
        End If

        If IsNumeric(DicKey) Then
            dicGetFieldInfo = mDicIDs(CInt(DicKey)).GetFieldInfo(fKey)
        Else
            dicGetFieldInfo = mDicCollection(CStr(DicKey)).GetFieldInfo(fKey)
        End If

    End Function

    ''' <summary>
    ''' Returns GetAllFieldInfo for the selected dictionary, or Nothing when the key is unknown.
    ''' </summary>
    Public Function dicGetAllFieldInfo(ByVal DicKey As Object) As Object
        On Error Resume Next

        If Not IfExistsDic(DicKey) Then
            Exit Function
        End If

        If IsNumeric(DicKey) Then
            dicGetAllFieldInfo = mDicIDs(CInt(DicKey)).GetAllFieldInfo
        Else
            dicGetAllFieldInfo = mDicCollection(CStr(DicKey)).GetAllFieldInfo
        End If
    End Function

    ''' <summary>
    ''' Turns either kind of key into a name. A numeric key goes through dicGetKeyByID; any other
    ''' key is converted to text as is.
    ''' </summary>
    Private Function GetDicName(ByVal DicKey As Object) As String
        On Error Resume Next

        If IsNumeric(DicKey) Then
            GetDicName = dicGetKeyByID(CInt(DicKey))
        Else
            GetDicName = CStr(DicKey)
        End If
    End Function

    Public Function dicGetKeyByID(ByVal DicID As Integer) As String
        On Error Resume Next
        ' An ID missing from the map raises an error that is suppressed, so the result stays
        ' Nothing.
        dicGetKeyByID = mDicIDs(DicID).DirectoryName
    End Function

    ''' <summary>
    ''' Without a key it returns the registry state. An unknown key records error -1 in vLastError
    ''' and returns the error state. Otherwise it returns that dictionary's own State.
    ''' </summary>
    Public Function dicGetCurrentState(Optional ByVal DicKey As Object = Nothing) As Integer
        On Error Resume Next

        If IsNothing(DicKey) Then
            dicGetCurrentState = vDicState
            Exit Function
        End If

        If Not IfExistsDic(DicKey) Then
            vLastError.dicErrNumber = -1
            vLastError.dicErrDescription = "Directory [" & DicKey & "] not Present."
            vLastError.dicErrSource = "Dealing Directories"
            vLastError.dicErrState = ""
            vLastError.dicNativeError = 0

            dicGetCurrentState = dicDictionaryState.dicStateError
            Exit Function
        End If

        If IsNumeric(DicKey) Then
            dicGetCurrentState = mDicIDs(CInt(DicKey)).State
        Else
            dicGetCurrentState = mDicCollection(CStr(DicKey)).State
        End If

    End Function

    ''' <summary>
    ''' Without a key it returns vLastError. Unlike dicGetCurrentState, an unknown key produces a
    ''' fresh error object and leaves vLastError unchanged.
    ''' </summary>
    Public Function dicGetLastError(Optional ByVal DicKey As Object = Nothing) As Object

        If IsNothing(DicKey) Then
            dicGetLastError = vLastError
            Exit Function
        End If

        If Not IfExistsDic(DicKey) Then
            dicGetLastError = New dicError With {.dicErrNumber = -1,
                                                 .dicErrDescription = "Directory [" & DicKey & "] not Present.",
                                                 .dicErrSource = "Dealing Directories",
                                                 .dicErrState = "",
                                                 .dicNativeError = 0}

            Exit Function
        End If

        If IsNumeric(DicKey) Then
            dicGetLastError = mDicIDs(CInt(DicKey)).LastError
        Else
            dicGetLastError = mDicCollection(CStr(DicKey)).LastError
        End If
    End Function

    ''' <summary>
    ''' Without a key it clears every dictionary. An unknown key records error -1 and returns False
    ''' through the default result. Neither path changes vDicState.
    ''' </summary>
    Public Function dicClear(Optional ByVal DicKey As Object = Nothing) As Boolean

        On Error GoTo errClear

        If IsNothing(DicKey) Then
            dicClear = ClearAllDic()
            Exit Function
        End If

        If Not IfExistsDic(DicKey) Then

            vLastError.dicErrNumber = -1
            vLastError.dicErrDescription = "Directory [" & DicKey & "] not Present."
            vLastError.dicErrSource = "Dealing Directories"
            vLastError.dicErrState = ""
            vLastError.dicNativeError = 0

            Exit Function
        End If

        If IsNumeric(DicKey) Then
            mDicIDs(CInt(DicKey)).Clear()
        Else
            mDicCollection(CStr(DicKey)).Clear()
        End If
        Return True
        Exit Function
' Logs the failure with the key it was given. The function then ends with its default result,
' False.
errClear:
        vLastError.dicErrNumber = Err.Number
        vLastError.dicErrDescription = Err.Description
        vLastError.dicErrSource = Err.Source
        vLastError.dicErrState = ""
        vLastError.dicNativeError = 0

        ConnectSQL.StoreErrorToLog(Err.Number, "Error Clear Dictionary Object. Dictionary Name [" & DicKey & "]." & vbCrLf & Err.Description)
        Err.Clear()
    End Function

    ''' <summary>
    ''' Dic_Name follows the loop so the log names the dictionary whose Clear failed. It starts as
    ''' "All Dictionary" for an error raised before the first one. The first failure ends the loop,
    ''' so later dictionaries are not cleared, and both maps keep all their entries.
    ''' </summary>
    Private Function ClearAllDic() As Boolean
        Dim Dic_Name As String = "All Dictionary"

        On Error GoTo errClear

        Dim iDic As SingleDic
        For Each iDic In mDicCollection.Values
            Dic_Name = iDic.DirectoryName
            iDic.Clear()
        Next iDic
        Return True
        Exit Function
errClear:
        vLastError.dicErrNumber = Err.Number
        vLastError.dicErrDescription = Err.Description
        vLastError.dicErrSource = Err.Source
        vLastError.dicErrState = ""
        vLastError.dicNativeError = 0

        ConnectSQL.StoreErrorToLog(Err.Number, "Error Clear Dictionary Object. Dictionary Name [" & Dic_Name & "]." & vbCrLf & Err.Description)
    End Function
    ''' <summary>
    ''' 1 - directory ID
    ''' 2 - directory Name
    ''' 3 - directory State
    ''' 4 - directory last error
    ''' </summary>
    Public Function dicGetListOfDic() As Object
        ' Builds a two-dimensional array with four rows indexed 0 to 3 and one column per
        ' dictionary, in the name map's enumeration order. Example: three dictionaries give
        ' Object(3, 2), and arrDic(1, 0) holds the first name. With no dictionaries the upper
        ' bound is -1, giving an array with no columns.
        Dim arrDic As Object = Nothing

        Dim iRow As Integer = 0
        arrDic = New Object(3, mDicCollection.Count - 1) {} '0 - ID dic; 1 - Name dic; 2 - State of dic
        ' обойдем все объекты  словаря
        For Each iDic As SingleDic In mDicCollection.Values
            arrDic(0, iRow) = iDic.DirectoryID
            arrDic(1, iRow) = iDic.DirectoryName
            arrDic(2, iRow) = iDic.State
            arrDic(3, iRow) = iDic.LastError
            iRow += 1
        Next iDic

        Return arrDic
    End Function

    ''' <summary>
    ''' Calls the synchronous Refresh, unlike the unawaited RefreshAsync used when Add meets an
    ''' existing name. An unknown key records error -1 and returns False.
    ''' </summary>
    Public Function dicRefresh(ByVal DicKey As Object) As Boolean
        On Error Resume Next

        If Not IfExistsDic(DicKey) Then

            vLastError.dicErrNumber = -1
            vLastError.dicErrDescription = "Directory [" & DicKey & "] not Present."
            vLastError.dicErrSource = "Dealing Directories"
            vLastError.dicErrState = ""
            vLastError.dicNativeError = 0

            Exit Function
        End If

        If IsNumeric(DicKey) Then
            dicRefresh = mDicIDs(CInt(DicKey)).Refresh
        Else
            dicRefresh = mDicCollection(CStr(DicKey)).Refresh
        End If

    End Function

    ''' <summary>
    ''' ObjKey and ObjIndex are passed on by reference, so any value GetDicObject assigns to them
    ''' reaches the caller.
    ''' </summary>
    Public Function dicGetDicObject(ByVal DicKey As Object, ByRef ObjKey As String, ByRef ObjIndex As Integer) As DictionaryObject
        On Error Resume Next

        If Not IfExistsDic(DicKey) Then
            vLastError.dicErrNumber = -1
            vLastError.dicErrDescription = "Directory [" & DicKey & "] not Present."
            vLastError.dicErrSource = "Dealing Directories"
            vLastError.dicErrState = ""
            vLastError.dicNativeError = 0

            Exit Function
        End If

        If IsNumeric(DicKey) Then
            dicGetDicObject = mDicIDs(CInt(DicKey)).GetDicObject(ObjKey, ObjIndex)
        Else
            dicGetDicObject = mDicCollection(CStr(DicKey)).GetDicObject(ObjKey, ObjIndex)
        End If

    End Function

    ''' <summary>
    ''' An unknown key records error -1 and returns False. Errors raised inside RemoveDicObject are
    ''' suppressed and also leave False.
    ''' </summary>
    Public Function dicRemoveDicObject(ByVal DicKey As Object, ByVal ObjKey As Object) As Boolean
        On Error Resume Next

        If Not IfExistsDic(DicKey) Then
            vLastError.dicErrNumber = -1
            vLastError.dicErrDescription = "Directory [" & DicKey & "] not Present."
            vLastError.dicErrSource = "Dealing Directories"
            vLastError.dicErrState = ""
            vLastError.dicNativeError = 0

            Exit Function
        End If

        If IsNumeric(DicKey) Then
            dicRemoveDicObject = mDicIDs(CInt(DicKey)).RemoveDicObject(ObjKey)
        Else
            dicRemoveDicObject = mDicCollection(CStr(DicKey)).RemoveDicObject(ObjKey)
        End If


    End Function

    ''' <summary>
    ''' This method has no On Error statement, so an exception from ClearDicObjects propagates to
    ''' the caller instead of being suppressed.
    ''' </summary>
    Public Function dicClearDicObject(ByVal DicKey As Object) As Boolean

        If Not IfExistsDic(DicKey) Then
            vLastError.dicErrNumber = -1
            vLastError.dicErrDescription = "Directory [" & DicKey & "] not Present."
            vLastError.dicErrSource = "Dealing Directories"
            vLastError.dicErrState = ""
            vLastError.dicNativeError = 0

            Exit Function
        End If

        If IsNumeric(DicKey) Then
            dicClearDicObject = mDicIDs(CInt(DicKey)).ClearDicObjects()
        Else
            dicClearDicObject = mDicCollection(CStr(DicKey)).ClearDicObjects()
        End If

    End Function

    ''' <summary>
    ''' The name map is created at declaration. It can be Nothing only if a caller replaced this
    ''' public field.
    ''' </summary>
    Public Function dicGetDictionaryCount() As Integer

        If mDicCollection Is Nothing Then
            dicGetDictionaryCount = 0
        Else
            dicGetDictionaryCount = mDicCollection.Count
        End If

    End Function
End Class
