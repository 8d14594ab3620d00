' Runs a SQL command, a stored procedure unless told otherwise, against the database without
' blocking the caller, and reports the outcome by raising "ExecuteComplete" with the same
' SetParams object. ExecuteEXSimplyAsync reads its options from the late-bound SetParams. It opens
' a connection and optionally uploads input tables. It then either derives the procedure's
' parameters from the server and fills them, or adds the supplied parameters directly. Finally it
' runs a non-query or a reader. While the connection is open, server info messages go through
' OnMessageConnect into the instance field vMessagesCollection, which each call clears and later
' copies into SetParams. As an Async Sub it cannot be awaited, so callers learn of completion only
' from the event.
Imports System.Data.SqlClient

Partial Public Class DataSourceNET
    Inherits DataSourceBase
#Region "Асинхронные Методы."

    ''' <summary>
    ''' Lets this method's Catch blocks receive process-corrupted-state exceptions, which the .NET
    ''' Framework runtime otherwise does not deliver to managed handlers.
    ''' </summary>
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions>
    Public Async Sub ExecuteEXSimplyAsync(SetParams As Object)

        'Добавление возможности  выполнения не запроса а таблицы
        Dim intCommandBehavior As Integer = 0
        ' Stays empty if no "CommandText" entry can be read, so the command would run with empty
        ' text.
        Dim strExecute As String = ""
        Dim blnNoRecordsets As Boolean = False
        ' Default when "CommandType" is missing or unreadable.
        Dim intCommandType As Integer = CommandType.StoredProcedure
        ' Controls whether parameters are derived from the server. It only matters when the
        ' command type is StoredProcedure.
        Dim blnRefreshParameters As Boolean = True
        Dim blnFatalError As Boolean = False

        ' Each option is read in its own Try with an empty Catch, so a missing or unconvertible
        ' entry keeps the default above. Here Find has no Nothing check, so a missing
        ' "CommandBehavior" throws and is swallowed.
        Try
            intCommandBehavior = CInt(SetParams.Find("CommandBehavior").Value)
        Catch ex As Exception

        End Try

        Try
            If SetParams.Find("NoRecordsets") IsNot Nothing Then
                blnNoRecordsets = SetParams.Find("NoRecordsets").Value
            End If
        Catch ex As Exception

        End Try
        Try
            If SetParams.Find("Parameters.Refresh") IsNot Nothing Then
                blnRefreshParameters = SetParams.Find("Parameters.Refresh").Value
            End If
        Catch ex As Exception

        End Try

        ' Read after the Find lookup, so a value found by FindEx overrides the one found by Find.
        Try
            intCommandBehavior = CInt(SetParams.FindEx("CommandBehavior").Value)
        Catch ex As Exception

        End Try

        Try
            strExecute = SetParams.FindEx("CommandText").Value
        Catch ex As Exception

        End Try
        Try
            intCommandType = SetParams.FindEx("CommandType").Value
        Catch ex As Exception

        End Try

        Using clSQLConnection As New SqlConnection
            Try

                clSQLConnection.ConnectionString = GetConnectionString()
                Await clSQLConnection.OpenAsync
            Catch ex As Exception
                ' On a failed connect the error goes to ParceError and the method leaves without
                ' raising ExecuteComplete itself.
                ParceError(SetParams, ex,
                           "Ошибка создания соединения с БД.", "Error connect to database.",
                           "ExecuteEXSimplyAsync", True, True)
                Exit Sub
            End Try

            ' Cleared before the handler is attached so the messages reported at the end come only
            ' from this run.
            vMessagesCollection.Clear()

            clSQLVersion = clSQLConnection.ServerVersion

            ' Every exit below removes this handler again before leaving.
            AddHandler clSQLConnection.InfoMessage, AddressOf Me.OnMessageConnect
            Using clSQLCommand As New SqlCommand
                With clSQLCommand
                    .Connection = clSQLConnection
                    ' The timeout is taken from the instance's "TimeOut" property.
                    .CommandTimeout = vProperties("TimeOut").Value
                    .CommandText = strExecute
                End With
                ' The empty Then branch means tables are stored only when "InputTables" exists,
                ' has a value and holds at least one item.
                If IsNothing(SetParams.Find("InputTables")) OrElse
                    IsNothing(SetParams.Find("InputTables").Value) OrElse
                    SetParams.Find("InputTables").Value.Count <= 0 Then
                Else
                    ' On failure the call is marked FatalError and completion is raised at once,
                    ' before any parameter work.
                    If Not Await StoreTablesAsync(SetParams, clSQLCommand) Then
                        SetParams.Add("FatalError", True)
                        SetEventFromParent("ExecuteComplete", SetParams)
                        RemoveHandler clSQLConnection.InfoMessage, AddressOf Me.OnMessageConnect
                        Exit Sub
                    End If
                End If
                'Проверка наличия у DMComplexArgument коллекции параметров
                If SetParams.Find("Parameters").Value.Count = 0 Then
                    ' Guarantees a first parameter set, so the later FindEx("Parameters\1")
                    ' lookups find one even when the caller supplied none.
                    SetParams.Find("Parameters").Value.Add("Set_1", Main.CommonObject.GetDMProperties)
                End If
                clSQLCommand.CommandType = CType(intCommandType, CommandType)

                ' Only stored procedures can be described by DeriveParameters. That call makes a
                ' blocking round trip to the server, so it runs on a thread-pool thread.
                If blnRefreshParameters And intCommandType = CommandType.StoredProcedure Then
                    ' I move call of "DeriveParameters" to thread from threadpool for minimize losts of 
                    'IO Thread Peeping time
                    Try

                        ' Errors inside the lambda are handled there and signalled through the
                        ' captured blnFatalError, because the lambda swallows them and the Await
                        ' would not rethrow them.
                        Await Task.Run(Sub()
                                           Try
                                               SqlCommandBuilder.DeriveParameters(clSQLCommand)
                                           Catch ex As Exception
                                               ParceError(SetParams, ex,
                                                          "Ошибка получения описания параметров процедуры." _
                                                          + " Имя процедуры [" + strExecute +
                                                          "].",
                                                          "Error Obtain Parameters Collection From Server" +
                                                          ". Procedure Name [" +
                                                          strExecute + "]." _
                                                          , "ExecuteEXSimplyAsync", True, True)
                                               blnFatalError = True
                                           End Try
                                       End Sub)

                        ' As with a failed connect, a derive failure leaves without raising
                        ' ExecuteComplete from this method.
                        If blnFatalError Then
                            RemoveHandler clSQLConnection.InfoMessage, AddressOf Me.OnMessageConnect
                            Exit Sub
                        End If

                    Catch ex As Exception
                        ParceError(SetParams, ex,
                                   "Ошибка получения описания параметров процедуры." _
                                   + " Имя процедуры [" + strExecute +
                                   "].",
                                   "Error Obtain Parameters Collection From Server" +
                                   ". Procedure Name [" +
                                   strExecute + "]." _
                                   , "ExecuteEXSimplyAsync", True, True)

                        RemoveHandler clSQLConnection.InfoMessage, AddressOf Me.OnMessageConnect

                        Exit Sub
                    End Try

                    'В этом случае Возвращать объект параметров смысла не имеет, 
                    'поэтому делаем переприсвоение в таком же порядке

                    If SetParams.FindEx("Parameters\1").Value.Count = 0 Then
                    Else
                        ' Copies values from the first parameter set onto the derived parameters.
                        ' On failure vLastError is cloned into "Errors" under the next number, for
                        ' example two existing errors give "Err_3".
                        If Not ApplyParameters(clSQLCommand, SetParams.FindEx("Parameters\1").Value) Then
                            SetParams.Find("Errors").Value.Add("Err_" &
                                                               (SetParams.Find("Errors").Value.Count + 1),
                                                               vLastError.Clone())
                            SetParams.Add("FatalError", True)
                            SetEventFromParent("ExecuteComplete", SetParams)
                            RemoveHandler clSQLConnection.InfoMessage, AddressOf Me.OnMessageConnect
                            Exit Sub
                        End If
                    End If
                Else

                    'В этом случае Возвращать объект параметров смысла не имеет, 
                    'поэтому делаем переприсвоение в таком же порядке
                    'So, Value Here Consists of Input parameters only, but after Apply - of all

                    If SetParams.FindEx("Parameters\1").Value.Count = 0 Then
                    Else
                        ' With no derived parameters, the supplied set must create the command's
                        ' parameters as well as give their values.
                        If Not ApplyParametersWithAdd(clSQLCommand, SetParams.FindEx("Parameters\1").Value) Then

                            SetParams.Find("Errors").Value.Add("Err_" &
                                                               (SetParams.Find("Errors").Value.Count + 1),
                                                               vLastError.Clone())

                            SetParams.Add("FatalError", True)
                            SetEventFromParent("ExecuteComplete", SetParams)

                            RemoveHandler clSQLConnection.InfoMessage, AddressOf Me.OnMessageConnect

                            Exit Sub
                        End If
                    End If

                End If

                ' "NoRecordsets" selects a non-query run. Otherwise a reader runs with the
                ' CommandBehavior read above.
                If blnNoRecordsets Then

                    If Not Await ExecuteNonQueryAsync(clSQLCommand,
                                                      SetParams, 1) Then

                        ' Same error recording as for parameter failures: the clone of vLastError
                        ' is added under "Err_" plus the next count.
                        SetParams.Find("Errors").Value.Add("Err_" &
                                                           (SetParams.Find("Errors").Value.Count + 1),
                                                           vLastError.Clone())

                        SetParams.Add("FatalError", True)
                        SetEventFromParent("ExecuteComplete", SetParams)

                        RemoveHandler clSQLConnection.InfoMessage, AddressOf Me.OnMessageConnect

                        Exit Sub
                    End If

                Else

                    ' The reader path also receives intCommandBehavior. Its failure is handled
                    ' like the non-query path.
                    If Not Await ExecuteReaderAsync(clSQLCommand,
                       SetParams, 1, intCommandBehavior) Then ' Here we add Restoring Structure of Tables

                        SetParams.Find("Errors").Value.Add("Err_" &
                    (SetParams.Find("Errors").Value.Count + 1),
                    vLastError.Clone())
                        SetParams.Add("FatalError", True)
                        SetEventFromParent("ExecuteComplete", SetParams)
                        RemoveHandler clSQLConnection.InfoMessage, AddressOf Me.OnMessageConnect

                        Exit Sub
                    End If

                End If
            End Using
            ' Runs after the command is disposed but while the connection is still open, on the
            ' success path only.
            RemoveHandler clSQLConnection.InfoMessage, AddressOf Me.OnMessageConnect
        End Using

        ' The Clone of the collected messages is stored as "Messages_1", so SetParams does not
        ' hold the instance field that the next call clears.
        SetParams.Find("Messages").Value.Add("Messages_1", vMessagesCollection.Clone())
        ' Completion on the success path. Unlike the failure paths, no "FatalError" entry is
        ' added.
        SetEventFromParent("ExecuteComplete", SetParams)
    End Sub
#End Region

End Class
