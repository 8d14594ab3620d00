' Bulk-loads in-memory DataTables into SQL Server tables, optionally running a table-creation
' script first, and records how long each phase took. One StoreTables overload borrows the
' connection and transaction of a command supplied by the caller. The other works through the
' class's own connection asConnect, opening it with ActivateConnect and closing it with
' DeactivateConnect unless a transaction flag or PermanentConnect asks for it to stay open. Both
' overloads read their inputs by name from SetParams, report failures through ParceError and
' return False, and on success add a "Tables" timer entry. ExecuteNonQuery runs one prepared
' command and records its output parameters and time under keys numbered by NumExec.
Imports System.Data.SqlClient
Imports System.Runtime.ExceptionServices

Partial Public Class DataSourceNET
    Inherits DataSourceBase

#Region "Enums"
#End Region 'Enums

#Region "Property"
#End Region

#Region "Variables"
#End Region 'Variables

#Region "Methods"

    <HandleProcessCorruptedStateExceptions>
    Public Function AsExecuteEX(SetParams As Object) As Boolean

        ' The parameter set is marked with "AsyncExecute" and passed to ExecuteEXAsync; True is
        ' returned without inspecting anything that call yields.
        SetParams.Add("AsyncExecute", True)

        Me.ExecuteEXAsync(SetParams)

        Return True

    End Function

    ''' <summary>
    ''' This overload uses the connection and transaction of CommandObject, so it never opens or
    ''' closes a connection itself; the caller owns them.
    ''' </summary>
    Public Function StoreTables(ByRef SetParams As Object, ByRef CommandObject As Object) As Boolean

        Dim sCreateTablesScript As String = ""
        Dim ComObj As SqlCommand

        Dim dsInputTables As DataTableCOM

        Dim dbCreateTime As Double = 0.0
        Dim dbStoreTime As Double = 0.0
        Dim dtStartExec As Date

        dtStartExec = DateTime.Now

        Try
            ' A CommandObject that is not a SqlCommand, or a missing InputTables entry, fails here
            ' and ends the call before any SQL runs.
            ComObj = CommandObject
            dsInputTables = SetParams.Find("InputTables").Value
        Catch ex As Exception
            ParceError(SetParams, ex, "Ошибка подготовки создания таблиц(ы).",
                       "Error prepare create table(s).", "StoreTables", False, False)
            Return False
        End Try

        Try
            ' A missing CreateTablesScript, or any failure while reading it, leaves the script
            ' empty, and table creation is then skipped silently.
            If Not IsNothing(SetParams.Find("CreateTablesScript")) Then
                sCreateTablesScript = SetParams.Find("CreateTablesScript").Value
            End If
        Catch ex As Exception

        End Try

        If sCreateTablesScript.Length > 0 Then
            Try
                ' The script runs on the same connection and transaction as the bulk copy below,
                ' so the tables it creates are visible to the copy.
                Using ScriptCommand As New SqlCommand(sCreateTablesScript, ComObj.Connection, ComObj.Transaction)
                    ScriptCommand.CommandTimeout = vProperties.Item("TimeOut").Value
                    ScriptCommand.CommandType = CommandType.Text
                    ScriptCommand.ExecuteNonQuery()
                End Using
                'Создание таблиц
                dbCreateTime = (New TimeSpan(DateTime.Now.Ticks - dtStartExec.Ticks)).TotalSeconds
            Catch ex As Exception
                ParceError(SetParams, ex, "Ошибка создания таблиц(ы). Текст команды [" & sCreateTablesScript & "].",
                           "Error create table(s). Command Text [" & sCreateTablesScript & "].", "StoreTables", False, False)
                Return False
            End Try
        End If

        ' One SqlBulkCopy is reused for every table. Each destination is named by the DataTable's
        ' TableName, so those names must match tables on the server. No column mappings are set,
        ' so columns are matched by position.
        Using SqlB As New SqlBulkCopy(ComObj.Connection, SqlBulkCopyOptions.Default, ComObj.Transaction)
            SqlB.BulkCopyTimeout = vProperties.Item("BulkCopyTimeout").Value
            For Each dt As System.Data.DataTable In dsInputTables.DataTableArray
                SqlB.DestinationTableName = dt.TableName
                Try
                    SqlB.WriteToServer(dt)
                Catch ex As Exception

                    ' The first table that fails stops the loop. Tables already written stay in
                    ' place unless the caller rolls back its transaction.
                    ParceError(SetParams, ex, "Ошибка сохранения данных в таблицу.  Имя таблицы [" & dt.TableName & "].",
                               "Error store data to table. Table name [" & dt.TableName & "].", "StoreTables", False, False)
                    Return False
                End Try
            Next
        End Using

        ' dbCreateTime stays 0 when no script ran, so dbStoreTime then covers the whole elapsed
        ' time. Example: 5.2 s total with 1.5 s of table creation gives dbStoreTime 3.7.
        dbStoreTime = (New TimeSpan(DateTime.Now.Ticks - dtStartExec.Ticks)).TotalSeconds - dbCreateTime

        ' The entry reads create|store|total in seconds with three decimals, for example
        ' "1.500|3.700|5.200". SetParams must hold a Timers collection, because this lookup is
        ' outside any Try.
        SetParams.Find("Timers").Value.Add("Tables", dbCreateTime.ToString("#0.000") & "|" & dbStoreTime.ToString("#0.000") & "|" & (dbStoreTime + dbCreateTime).ToString("#0.000"))

        ' The StoreTiming property decides whether the same three timings are also written to the
        ' log as text.
        If CBool(vProperties.Item("StoreTiming").Value) Then
            Dim sTiming As String = "[StoreTables] Data Source NET [" & vObjectName & "]." & vbCrLf
            sTiming &= vbTab & "Create Tables Time: " & dbCreateTime.ToString("#0.000") & " second;" & vbCrLf
            sTiming &= vbTab & "Store   Data  Time: " & dbStoreTime.ToString("#0.000") & " second;" & vbCrLf
            sTiming &= vbTab & "Common  Exec  Time: " & (dbStoreTime + dbCreateTime).ToString("#0.000") & " second."

            mdStoreMessageToLog(sTiming, -1)
        End If

        Return True

    End Function

    ''' <summary>
    ''' This overload works through the class's own connection asConnect and transaction
    ''' vTransaction rather than a caller's command.
    ''' </summary>
    Public Function StoreTables(ByRef SetParams As Object) As Boolean

        Dim sCreateTablesScript As String = ""
        Dim dsInputTables As DataTableCOM

        ' If PermanentConnect is missing or cannot be converted, the value stays False and the
        ' connection is closed when the call ends.
        Dim bKeepConnect As Boolean = False

        Try
            bKeepConnect = CBool(SetParams.Find("PermanentConnect").Value)
        Catch ex As Exception

        End Try

        Dim dbCreateTime As Double = 0.0
        Dim dbStoreTime As Double = 0.0
        Dim dtStartExec As Date

        dtStartExec = DateTime.Now

        ' When a transaction is active or the connection should be kept, an existing open
        ' asConnect is reused and a new one is made only if it is Nothing or Closed. Otherwise
        ' ActivateConnect runs every time, and it discards any old connection first. On failure
        ' vLastError is copied into Errors under the next number, so with two errors already
        ' present the key is Err_3, and FatalError is set.
        If vTransactFlag Or bKeepConnect Then
            If IsNothing(asConnect) Then
                If Not ActivateConnect() Then
                    SetParams.Find("Errors").Value.Add("Err_" & (SetParams.Find("Errors").Value.Count + 1), vLastError.Clone)
                    SetParams.Add("FatalError", True)
                    DeactivateConnect()
                    Return False
                End If
            ElseIf asConnect.State = System.Data.ConnectionState.Closed Then
                If Not ActivateConnect() Then
                    SetParams.Find("Errors").Value.Add("Err_" & (SetParams.Find("Errors").Value.Count + 1), vLastError.Clone)
                    SetParams.Add("FatalError", True)
                    DeactivateConnect()
                    Return False
                End If
            End If
        Else
            If Not ActivateConnect() Then
                SetParams.Find("Errors").Value.Add("Err_" & (SetParams.Find("Errors").Value.Count + 1), vLastError.Clone)
                SetParams.Add("FatalError", True)
                DeactivateConnect()
                Return False
            End If
        End If

        Try
            dsInputTables = SetParams.Find("InputTables").Value
        Catch ex As Exception
            ParceError(SetParams, ex, "Ошибка подготовки создания таблиц(ы).",
                       "Error prepare create table(s).", "StoreTables", False, False)
            ' The connection is closed on an early exit only when this call owns it, that is, when
            ' neither PermanentConnect nor the transaction flag is set.
            If Not bKeepConnect And Not vTransactFlag Then DeactivateConnect()
            Return False
        End Try

        If Not IsNothing(SetParams.Find("CreateTablesScript")) Then
            sCreateTablesScript = SetParams.Find("CreateTablesScript").Value
        End If

        If sCreateTablesScript.Length > 0 Then
            Try
                ' vTransaction is passed so that the script joins the class's transaction,
                ' matching the bulk copy that follows.
                Using ComObj As New SqlCommand(sCreateTablesScript, asConnect, vTransaction)
                    ComObj.CommandTimeout = vProperties.Item("TimeOut").Value
                    ComObj.CommandType = CommandType.Text
                    ComObj.ExecuteNonQuery()
                End Using
                'Создание таблиц
                dbCreateTime = (New TimeSpan(DateTime.Now.Ticks - dtStartExec.Ticks)).TotalSeconds
            Catch ex As Exception
                ParceError(SetParams, ex, "Ошибка создания таблиц(ы). Текст команды [" & sCreateTablesScript & "].",
                           "Error create table(s). Command Text [" & sCreateTablesScript & "].", "StoreTables", False, False)
                If Not bKeepConnect And Not vTransactFlag Then DeactivateConnect()
                Return False
            End Try
        End If

        ' The bulk copy is enlisted in the same transaction as the creation script, and the first
        ' failing table ends the method in the same way as in the other overload.
        Using SqlB As New SqlBulkCopy(asConnect, SqlBulkCopyOptions.Default, vTransaction)
            SqlB.BulkCopyTimeout = vProperties.Item("BulkCopyTimeout").Value
            For Each dt As System.Data.DataTable In dsInputTables.DataTableArray
                SqlB.DestinationTableName = dt.TableName
                Try
                    SqlB.WriteToServer(dt)
                Catch ex As Exception

                    ParceError(SetParams, ex, "Ошибка сохранения данных в таблицу.  Имя таблицы [" & dt.TableName & "].",
                      "Error store data to table. Table name [" & dt.TableName & "].", "StoreTables", False, False)
                    If Not bKeepConnect And Not vTransactFlag Then DeactivateConnect()
                    Return False
                End Try
            Next
        End Using

        dbStoreTime = (New TimeSpan(DateTime.Now.Ticks - dtStartExec.Ticks)).TotalSeconds - dbCreateTime

        ' The connection is closed before the timings are recorded, so the closing time is not
        ' counted in dbStoreTime.
        If Not bKeepConnect And Not vTransactFlag Then DeactivateConnect()

        SetParams.Find("Timers").Value.Add("Tables", dbCreateTime.ToString("#0.000") & "|" & dbStoreTime.ToString("#0.000") & "|" & (dbStoreTime + dbCreateTime).ToString("#0.000"))

        If CBool(vProperties.Item("StoreTiming").Value) Then
            Dim sTiming As String = "[StoreTables] Data Source NET [" & vObjectName & "]." & vbCrLf
            sTiming &= vbTab & "Create Tables Time: " & dbCreateTime.ToString("#0.000") & " second;" & vbCrLf
            sTiming &= vbTab & "Store   Data  Time: " & dbStoreTime.ToString("#0.000") & " second;" & vbCrLf
            sTiming &= vbTab & "Common  Exec  Time: " & (dbStoreTime + dbCreateTime).ToString("#0.000") & " second."

            mdStoreMessageToLog(sTiming, -1)
        End If

        Return True

    End Function

#Region "Service Methods"
    ''' <summary>
    ''' Any existing connection is released first, so each successful call leaves exactly one fresh,
    ''' open connection in asConnect.
    ''' </summary>
    <HandleProcessCorruptedStateExceptions>
    Private Function ActivateConnect() As Boolean

        Dim sConnect As String = ""

        If Not IsNothing(asConnect) Then
            DeactivateConnect()
        End If

        sConnect = GetConnectionString()

        ' An empty connection string is reported with Nothing for SetParams, so the error goes
        ' only through ParceError's own handling and the caller copies vLastError.
        If sConnect.Length = 0 Then
            ParceError(Nothing, Nothing, "Ошибка создания объекта соединения с БД." & vbCrLf & "Отсутствует строка описания соединения.",
                       "Error Create Connection Object. " & vbCrLf & "Connection string is absent.", "ActivateConnect", False, False)
            Return False
        End If

        Try
            asConnect = New SqlConnection(sConnect)
        Catch ex As Exception
            ParceError(Nothing, ex, "Ошибка создания объекта соединения с БД.", "Error Create Connection Object.", "ActivateConnect", False, False)
            Return False
        End Try

        Try
            asConnect.Open()
        Catch ex As Exception
            ParceError(Nothing, ex, "Ошибка установления соединения.", "Connection with server is not established.", "ActivateConnect", False, False)
            ' If Open fails, the half-built connection is disposed and set to Nothing, so a later
            ' IsNothing(asConnect) check sees no connection.
            Call asConnect.Dispose()
            asConnect = Nothing
            Return False
        End Try
        clSQLVersion = asConnect.ServerVersion
        ' The InfoMessage handler is attached only after a successful open, and DeactivateConnect
        ' removes it before disposing the connection.
        AddHandler asConnect.InfoMessage, AddressOf OnMessageConnect

        Return True

    End Function

    ''' <summary>
    ''' The method releases the cached command and the connection and always returns True.
    ''' </summary>
    <HandleProcessCorruptedStateExceptions>
    Private Function DeactivateConnect() As Boolean

        ' With On Error Resume Next, each later cleanup step still runs even if an earlier one
        ' throws, for example Close on a broken connection.
        On Error Resume Next

        ' With no connection, asSQLCommand is left untouched.
        If IsNothing(asConnect) Then Return True
        If IsNothing(asSQLCommand) Then
        Else
            asSQLCommand.Dispose()
            asSQLCommand = Nothing
        End If
        RemoveHandler asConnect.InfoMessage, AddressOf OnMessageConnect
        asConnect.Close()
        asConnect.Dispose()
        asConnect = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Runs an already prepared command and stores its output parameters as ParSet_N and its time
    ''' as Time_N. For example, NumExec 3 taking 0.25 s gives ParSet_3 and Time_3 = "0.250".
    ''' SetParams must hold OutputParams and Timers collections.
    ''' </summary>
    <HandleProcessCorruptedStateExceptions>
    Private Function ExecuteNonQuery(ByRef ComObj As SqlCommand, ByRef SetParams As Object, NumExec As Integer) As Boolean

        Dim dtStart As Date = DateTime.Now
        Dim dbTm As Double = 0.0
        Dim sCommandText As String = ""

        Try
            ' The command text is captured before execution so that the error message can quote
            ' it.
            sCommandText = ComObj.CommandText
            ComObj.ExecuteNonQuery()
            dbTm = (New TimeSpan(DateTime.Now.Ticks - dtStart.Ticks)).TotalSeconds
        Catch ex As Exception
            ' On failure nothing is added under this NumExec, so the numbered keys can have gaps.
            ParceError(SetParams, ex, "Ошибка выполнения команды. Текст команды [" & sCommandText & "].",
                       "Error execute command.Command Text [" & sCommandText & "].", "ExecuteNonQuery", False, False)
            Return False
        End Try

        SetParams.Find("OutputParams").Value.Add("ParSet_" & NumExec, GetOutputParams(ComObj))

        SetParams.Find("Timers").Value.Add("Time_" & NumExec, dbTm.ToString("#0.000"))

        If CBool(vProperties.Item("StoreTiming").Value) Then
            mdStoreMessageToLog("[ExecuteNonQuery] Data Source NET [" & vObjectName & "]. Result No " & NumExec & "." & vbCrLf & vbTab &
                    "Execute Time: " & dbTm.ToString("#0.000") & " second.", -1)
        End If

        Return True

    End Function

#End Region

#End Region 'Methods

End Class
