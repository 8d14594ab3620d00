' Holds the process-wide state and shared helpers of the dictionary component. It lazily creates
' the ConnectSQL and CommonDealing objects, caches connection strings and the user name, reports
' to the Windows event log, and converts between ADO recordsets and DataTables. mdActivateDic must
' run first: it creates ConnectSQL and CommonDealing, builds DicCol and calls its InitSync, and
' mdEndWork releases them again. The Get* accessors prefer the v* fields and otherwise ask
' ConnectSQL, creating it on demand. The data helpers need ConnectSQL already present and run a
' command through its data source, handing back either a filled ADO recordset or the raw result
' object.
Imports System.ServiceModel
Imports System.Reflection
Imports ConnectSQL
Imports System.Runtime.ExceptionServices
Imports System.Runtime.InteropServices

''' <summary>
''' All fields below are shared, mutable module state with no locking of their own, so this
''' single-concurrency setting is what keeps service calls from touching them at once.
''' </summary>
<ServiceBehavior(ConcurrencyMode:=ConcurrencyMode.Single)> _
Friend Module DicModule

    ''' <summary>
    ''' Nothing until mdActivateDic builds it, and set back to Nothing by mdEndWork.
    ''' </summary>
    Public DicCol As AllDic

    ''' <summary>
    ''' True only between a call to mdActivateDic and the next call to mdEndWork.
    ''' </summary>
    Public isActivated As Boolean = False
    Public DebugLog As Boolean = False

    ''' <summary>
    ''' When non-empty, these override fields win over ConnectSQL: the Get* accessors return them
    ''' directly, and vConnectionStringNet is also pushed into each data source built by
    ''' GetDataByProc and GetDataByProcNET.
    ''' </summary>
    Public vConnectionString As String = ""
    Public vUserName As String = ""
    Public vConnectionStringNet As String = ""
    Public vCompName As String = ""

    ''' <summary>
    ''' Used both as the event source name and in every SaveEvent entry. ActivateEventSource
    ''' registers it if it is missing.
    ''' </summary>
    Public EventLogName As String = "Dealing Manager"
    Public ConnectSQL As ConnectSQL.SQLConnect = Nothing
    ''' <summary>
    ''' Late-bound COM object created at most once by ActivateCommonObject and cleared by mdEndWork.
    ''' </summary>
    Public CommonDealing As Object = Nothing
    <ComVisible(True)> _
    Public Enum dicKeyType
        dicKeyName = 0
        dicKeyField = 1
    End Enum
    <ComVisible(True)> _
    Public Enum dicDictionaryState
        dicStateClosed = 0
        dicStateInit = 1
        dicStateOpen = 2
        dicStateExecuting = 3
        dicStateError = 4
        dicStateNothing = 5
        dicStateFull = 6
    End Enum

    <ComVisible(True)> _
    Public Structure dicError
        Public dicErrNumber As Integer
        Public dicErrDescription As String
        Public dicErrSource As String
        Public dicErrState As String
        Public dicNativeError As String
    End Structure

    <ComVisible(True)> _
    Public Structure dicFltVarType
        Public dicFilterStr As String
        Public dicVariant As Object
    End Structure
    <ComVisible(True)> _
    Public Structure dicFltRecType
        Public dicFilterStr As String
        Public dicRecordset As Object
    End Structure
    <ComVisible(True)> _
    Public Structure dicFieldsType
        Public dicfIndex As Integer
        Public dicfName As String
        Public dicfType As Integer
    End Structure

    <ComVisible(True)> _
    Public Structure dicNameFromID
        Public Dic_Name As String
        Public Dic_ID As Integer

    End Structure

    ''' <summary>
    ''' SourceExists is outside the Try, so an exception from it reaches the caller. Only the
    ''' creation step is guarded. An empty log name makes CreateEventSource place the source in the
    ''' Application log.
    ''' </summary>
    Public Function ActivateEventSource() As Boolean
        If (EventLog.SourceExists(EventLogName)) Then
            Return True
        Else
            Try
                EventLog.CreateEventSource(EventLogName, "")
            Catch ex As Exception
                Return False
            End Try
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns False instead of throwing, so it can be called from Catch blocks without raising a
    ''' second error. Entries default to the Error type.
    ''' </summary>
    Public Function SaveEvent(ByVal EventText As String, Optional ByVal EventType As EventLogEntryType = EventLogEntryType.Error) As Boolean
        If Not ActivateEventSource() Then
            Return False
        End If
        Try
            EventLog.WriteEntry(EventLogName, EventText, EventType)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Each call creates a fresh late-bound instance. It returns Nothing if the ProgID cannot be
    ''' created, so callers must test the result.
    ''' </summary>
    Public Function mdGetDMProperties() As Object
        Try
            Return CreateObject("CommonDealing.DMProperties")
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function mdGetDMProperty() As Object
        Try
            Return CreateObject("CommonDealing.DMProperty")
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Idempotent: a second call returns True at once. A creation failure goes to the event log,
    ''' and the return value simply reports whether the object now exists.
    ''' </summary>
    Private Function ActivateCommonObject() As Boolean
        If CommonDealing IsNot Nothing Then
            Return True
        End If
        Try
            CommonDealing = CreateObject("CommonDealing.Work")
        Catch ex As Exception
            SaveEvent("[Dealing Dictionary] Error activate CommonObject. " & ex.Message)
        End Try

        Return CommonDealing IsNot Nothing
    End Function


    ''' <summary>
    ''' Failures are written to the event log rather than through ConnectSQL, because ConnectSQL is
    ''' the object that failed to appear.
    ''' </summary>
    Friend Function ActivateConnect() As Boolean
        If ConnectSQL IsNot Nothing Then
            Return True
        End If
        Try
            ConnectSQL = New ConnectSQL.SQLConnect
        Catch ex As Exception
            SaveEvent("[Dealing Dictionary] Error activate ConnectionObject. " & ex.Message)
        End Try
        Return ConnectSQL IsNot Nothing
    End Function

    Public Function GetCurrentComputer() As String
        Return Environment.MachineName
    End Function

    Public Function GetConnectionString() As String
        ' If ActivateConnect fails, ConnectSQL stays Nothing and reading ConnStrToSQL raises.
        ' Resume Next then leaves outConnectStr as Nothing, Len gives 0, the ConnectSQL log call
        ' is skipped too, SaveEvent still records the problem, and Nothing is returned.
        On Error Resume Next

        ' A preset override is returned without creating ConnectSQL at all.
        If Len(vConnectionString) > 0 Then
            Return vConnectionString
        End If

        If ConnectSQL Is Nothing Then
            ActivateConnect()
        End If

        Dim outConnectStr As String = ConnectSQL.ConnStrToSQL
        If Len(outConnectStr) = 0 Then
            ConnectSQL.StoreMessageToLog("[Dealing Dictionary] Connection String Not Presents.")
            SaveEvent("[Dealing Dictionary] Connection string not presents.")
        End If

        Return outConnectStr
    End Function

    Public Function GetConnectionStringNet() As String
        On Error Resume Next

        ' Same fallback order as GetConnectionString, but it reads the .NET-style string from
        ' ConnStringNet.
        If vConnectionStringNet.Length > 0 Then
            Return vConnectionStringNet
        End If

        If ConnectSQL Is Nothing Then
            ActivateConnect()
        End If

        Dim outConnectStr As String = ConnectSQL.ConnStringNet
        If Len(outConnectStr) = 0 Then
            ConnectSQL.StoreMessageToLog("[Dealing Dictionary] Connection StringNet Not Presents.")
            SaveEvent("[Dealing Dictionary] NET connection string not presents.")
        End If

        Return outConnectStr


    End Function

    Public Function GetUserName() As String
        On Error Resume Next

        ' Unlike the two connection-string getters, an empty user name is logged only through
        ' ConnectSQL and never to the event log.
        If Len(vUserName) > 0 Then
            Return vUserName
        End If

        If ConnectSQL Is Nothing Then
            ActivateConnect()
        End If

        Dim outUserName As String = ConnectSQL.UserNameSQL
        If Len(outUserName) = 0 Then
            ConnectSQL.StoreMessageToLog("[Dealing Dictionary] User Name Not Presents.")
        End If

        Return outUserName
    End Function

    Public Function mdActivateDic() As Boolean
        ' With Resume Next, every step is attempted even if an earlier one failed, and the
        ' function always returns True. isActivated is therefore no proof that ConnectSQL or
        ' DicCol exist.
        On Error Resume Next
        ActivateConnect()
        ActivateCommonObject()
        vCompName = GetCurrentComputer()
        ' Needs ConnectSQL, so it must come after ActivateConnect.
        ConnectSQL.StoreMessageToLog("[Dealing Dictionary] Start Processing. Version " & My.Application.Info.Version.ToString & ".")

        DicCol = New AllDic
        ' DebugLog is reset on each activation, so any earlier setting does not survive a restart.
        DebugLog = False

        ' InitSync runs on the freshly built collection, before isActivated is raised.
        DicCol.InitSync()

        isActivated = True
        mdActivateDic = True

    End Function

    Public Sub mdEndWork()
        On Error Resume Next
        DicCol = Nothing
        isActivated = False
        ' The closing message is logged before ConnectSQL is released, because ConnectSQL is the
        ' logger.
        ConnectSQL.StoreMessageToLog("[Dealing Dictionary] End Processing. Version " & My.Application.Info.Version.ToString & ".")
        ConnectSQL = Nothing
        CommonDealing = Nothing
    End Sub

    ''' <summary>
    ''' Copies a recordset by saving it into an ADODB.Stream and reopening the stream as a static
    ''' recordset. The copy is a separate object from InRec, and its lock type comes from ModeNew,
    ''' which defaults to batch optimistic.
    ''' </summary>
    Public Function GetCopyRec(ByRef InRec As Object, Optional ByVal ModeNew As Integer = adCodes.adLockBatchOptimistic) As Object
        On Error Resume Next
        Dim rstSt As Object
        rstSt = CreateObject("ADODB.Stream")
        InRec.Save(rstSt)
        Dim outRec As Object
        outRec = CreateObject("ADODB.Recordset")
        outRec.Open(rstSt, , adCodes.adOpenStatic, ModeNew)


        Return outRec
    End Function


    ''' <summary>
    ''' Each step may fail, for example when the object has no ActiveConnection. Resume Next still
    ''' reaches ReleaseComObject and the ByRef reset, which clears the caller's variable. The
    ''' attribute lets corrupted-state exceptions from the COM call reach this method's handler.
    ''' </summary>
    <HandleProcessCorruptedStateExceptions()> Public Sub DeactivateComObj(ByRef ComObj As Object)
        On Error Resume Next
        ComObj.ActiveConnection.Close()
        ComObj.Close()
        Runtime.InteropServices.Marshal.ReleaseComObject(ComObj)
        ComObj = Nothing
    End Sub

    ''' <summary>
    ''' Unlike the Get* accessors, this does not call ActivateConnect. Without a prior mdActivateDic
    ''' it returns Nothing.
    ''' </summary>
    Public Function GetDataByProc(ByVal ComText As String) As Object
        Dim DS As Object = Nothing
        Dim ComObj As Object = Nothing
        On Error Resume Next

        If IsNothing(ConnectSQL) Then
            Return Nothing
        End If

        DS = ConnectSQL.GetDataSourceNet
        DS.ObjectName = "[Dealing Dictionary] GetDataByProc"
        If vConnectionStringNet.Length > 0 Then
            DS.ConnectionStringNET = vConnectionStringNet
        End If

        ' The execution collection starts with CommandText, NoRecordsets and CommandType entries,
        ' which are overwritten here. AsyncExecute is added, so the command runs synchronously.
        ComObj = DS.GetExecCollection
        ComObj.Find("CommandText").Value = ComText

        ComObj.Find("NoRecordsets").Value = False
        ComObj.Find("CommandType").Value = 1
        ComObj.Add("AsyncExecute", False)


        If Not DS.ExecuteEXSimply(ComObj) Then
            Return Nothing
        End If

        Dim ExecObj As Object = Nothing

        ' Takes only the first result set and ignores any later ones.
        ExecObj = ComObj.FindEx("Recordsets\1").Value

        If IsNothing(ExecObj) Then
            Return Nothing
        End If

        Dim rstGetData As Object = Nothing
        ' The ADO recordset for result 0 is obtained and opened before GetData copies that
        ' result's rows into it.
        rstGetData = ExecObj.GetADORecordset(0)
        rstGetData.Open()


        ExecObj.GetData(0, rstGetData)

        Return rstGetData
    End Function

    ''' <summary>
    ''' Runs the command exactly as GetDataByProc does, but returns the raw first result object for
    ''' the caller to read.
    ''' </summary>
    Public Function GetDataByProcNET(ByVal ComText As String) As Object
        Dim DS As Object = Nothing
        Dim ComObj As Object = Nothing
        On Error Resume Next

        If IsNothing(ConnectSQL) Then
            Return Nothing
        End If

        DS = ConnectSQL.GetDataSourceNet
        DS.ObjectName = "[Dealing Dictionary] GetDataByProcNET"
        If vConnectionStringNet.Length > 0 Then
            DS.ConnectionStringNET = vConnectionStringNet
        End If

        ComObj = DS.GetExecCollection
        ComObj.Find("CommandText").Value = ComText

        ComObj.Find("NoRecordsets").Value = False
        ComObj.Find("CommandType").Value = 1
        ComObj.Add("AsyncExecute", False)


        If Not DS.ExecuteEXSimply(ComObj) Then
            Return Nothing
        End If

        Dim ExecObj As Object = Nothing

        ExecObj = ComObj.FindEx("Recordsets\1").Value

        Return ExecObj
    End Function

    ''' <summary>
    ''' Refreshes the connection's Errors collection first. It then writes a header and one line per
    ''' error only when the count is above one.
    ''' </summary>
    Public Sub StoreErrorsByConnectionObject(ByVal ComObj As Object)
        On Error Resume Next
        If ComObj Is Nothing Then
            Return
        End If

        ComObj.Errors.Refresh()
        Dim NumOfErr As Integer = ComObj.Errors.Count
        If NumOfErr > 1 Then
            ConnectSQL.StoreMessageToLog("Dealing Dictionary. Command Text [" & ComObj.CommandText & "]. Errors Collection")
            For Each myNewError As Object In ComObj.Errors
                ConnectSQL.StoreErrorToLog(myNewError.Number, "Source: " & myNewError.Source & "; SQLState: " & myNewError.SQLState & "; " & myNewError.Description)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads the errors through the command's ActiveConnection and logs them once there is at least
    ''' one. A command with no connection is ignored.
    ''' </summary>
    Public Sub StoreErrorsByCommandObject(ByVal ComObj As Object)
        On Error Resume Next
        If ComObj Is Nothing Then
            Return
        End If
        If ComObj.ActiveConnection Is Nothing Then
            Return
        End If

        Dim NumOfErr As Integer = ComObj.ActiveConnection.Errors.Count
        If NumOfErr > 0 Then
            ConnectSQL.StoreMessageToLog("Dealing Dictionary. Command Text [" & ComObj.CommandText & "]. Errors Collection")
            For Each myNewError As Object In ComObj.ActiveConnection.Errors
                ConnectSQL.StoreErrorToLog(myNewError.Number, "Source: " & myNewError.Source & "; SQLState: " & myNewError.SQLState & "; " & myNewError.Description)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills a new DataTable from an ADO recordset, from its first row, through ConnectSQL (OLE DB
    ''' adapters are not there under Mono). Returns Nothing, and ConnectSQL logs, if the fill
    ''' throws, for example on a key conflict added by AddWithKey.
    ''' </summary>
    Public Function ConvertADORecordset(ByRef ADORecordset As Object, Optional ByVal MSAction As Integer = MissingSchemaAction.AddWithKey) As DataTable
        ' ConnectSQL must already exist, since the conversion is done through its GetDataTableCOM
        ' helper.
        Dim rstResult As DataTable = Nothing

        Try
            rstResult = ConnectSQL.GetDataTableCOM().ConvertADORecordset(ADORecordset, MSAction)
        Catch ex As Exception
            ConnectSQL.StoreMessageToLog("Dealing Dictionary. Command Text Error Convert ADORecordset Data From Table. " & ex.Message)
            Return Nothing
        End Try


        Return rstResult
    End Function

    ''' <summary>
    ''' Builds an ADO recordset from a DataTable by appending one field per column. Array and string
    ''' columns keep MaxLength, and a column whose Append throws falls back to type 12. rstArray
    ''' collects the names in column order, which matches each row's ItemArray. For columns Id
    ''' (Int32) and Name (String, MaxLength 50), the fields become adInteger and adVarChar(50), and
    ''' rstArray is {"Id", "Name"}.
    ''' </summary>
    Public Function ConvertDataTable(ByRef InTable As DataTable) As Object

        Dim rstADO As Object = Nothing
        Dim rstArray As Object = Nothing
        Try
            rstADO = CreateObject("ADODB.Recordset")
            For Each column As DataColumn In InTable.Columns
                Try

                    If column.DataType.IsArray Then
                        rstADO.Fields.Append(column.ColumnName, 204, column.MaxLength, 36)
                    Else
                        If Type.GetTypeCode(column.DataType) = TypeCode.String Then
                            rstADO.Fields.Append(column.ColumnName, GetADOFieldType(column.DataType), column.MaxLength, 36)
                        Else
                            rstADO.Fields.Append(column.ColumnName, GetADOFieldType(column.DataType), , 36)
                        End If
                    End If


                Catch ex As Exception
                    rstADO.Fields.Append(column.ColumnName, 12, , 36)
                End Try


                ' Grows the name array one slot per column, so its upper bound always equals the
                ' column index just added.
                If IsNothing(rstArray) Then
                    rstArray = New Object(0) {}
                Else
                    ReDim Preserve rstArray(UBound(rstArray) + 1)
                End If

                rstArray(UBound(rstArray)) = column.ColumnName


            Next


        Catch ex As Exception
            ' Only failures while creating the recordset or defining its fields return Nothing.
            ' Errors from Open, AddNew or MoveFirst below are outside the Try and reach the
            ' caller.
            Return Nothing
        End Try

        rstADO.Open()
        For i As Integer = 0 To InTable.Rows.Count - 1
            ' AddNew pairs each name in rstArray with the value at the same position in the row.
            rstADO.AddNew(rstArray, InTable.Rows(i).ItemArray.ToArray())
        Next
        ' Leaves the recordset positioned on the first row for the caller.
        rstADO.MoveFirst()

        Return rstADO
    End Function

    ''' <summary>
    ''' Maps a .NET type to an ADO field type code through its TypeCode. Boolean and all 16- and
    ''' 32-bit integers share adInteger, Decimal becomes adDouble, and Object or any unlisted code
    ''' becomes 12. For example, Type.GetType("System.Decimal") yields adDouble.
    ''' </summary>
    Public Function GetADOFieldType(ByVal NETType As Type) As Integer
        Select Case Type.GetTypeCode(NETType)
            Case TypeCode.Object
                Return 12 ' adVariant
            Case TypeCode.Boolean
                Return adCodes.adInteger
            Case TypeCode.Char
                Return 16 ' adTinyInt
            Case TypeCode.SByte
                Return 2 ' adSmallInt
            Case TypeCode.Byte
                Return 16 ' adTinyInt
            Case TypeCode.Int16
                Return adCodes.adInteger
            Case TypeCode.UInt16
                Return adCodes.adInteger
            Case TypeCode.Int32
                Return adCodes.adInteger
            Case TypeCode.UInt32
                Return adCodes.adInteger
            Case TypeCode.Int64
                Return adCodes.adBigInt
            Case TypeCode.UInt64
                Return adCodes.adBigInt
            Case TypeCode.Single
                Return adCodes.adSingle
            Case TypeCode.Double
                Return adCodes.adDouble
            Case TypeCode.Decimal
                Return adCodes.adDouble
            Case TypeCode.DateTime
                Return adCodes.adDBTimeStamp
            Case TypeCode.String
                Return adCodes.adVarChar
            Case Else
                Return 12 ' adVariant
        End Select

    End Function

    ''' <summary>
    ''' Maps an ADO type code back to a .NET type. It is not the inverse of GetADOFieldType: Boolean
    ''' goes out as adInteger and comes back as Int32. Type.GetType is called with throwOnError and
    ''' ignoreCase set, and any unlisted code or failed lookup ends at System.Object.
    ''' </summary>
    Public Function GetNETFieldType(ByVal ADOType As Integer) As Type
        Try
            Select Case ADOType
                Case adCodes.adInteger
                    Return Type.GetType("System.Int32", True, True)
                Case adCodes.adBigInt
                    Return Type.GetType("System.Int64", True, True)
                Case adCodes.adBoolean
                    Return Type.GetType("System.Boolean", True, True)
                Case adCodes.adBSTR,
                    adCodes.adChar,
                    adCodes.adWChar,
                    adCodes.adVarChar,
                    201,
                    adCodes.adVarWChar,
                    203
                    Return Type.GetType("System.String", True, True)
                Case adCodes.adCurrency,
                    adCodes.adNumeric,
                    adCodes.adDecimal
                    Return Type.GetType("System.Decimal", True, True)
                Case adCodes.adDate,
                    adCodes.adDBTimeStamp,
                    adCodes.adDBDate,
                    adCodes.adDBTime
                    Return Type.GetType("System.DateTime", True, True)
                Case adCodes.adDouble
                    Return Type.GetType("System.Double", True, True)
                Case 204,
                    205
                    Return Type.GetType("System.Byte[]", True, True)
                Case adCodes.adSingle,
                    2,
                    16
                    Return Type.GetType("System.Single", True, True)
                Case adCodes.adUnsignedBigInt
                    Return Type.GetType("System.UInt64", True, True)
                Case adCodes.adUnsignedInt
                    Return Type.GetType("System.UInt32", True, True)
                Case adCodes.adUnsignedTinyInt,
                    adCodes.adUnsignedSmallInt
                    Return Type.GetType("System.UInt16", True, True)
            End Select

        Catch ex As Exception

        End Try
        Return Type.GetType("System.Object", True, True)

    End Function


End Module
