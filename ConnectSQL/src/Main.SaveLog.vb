' Sends error messages to a log file, to an in-memory table, or to both, depending on a storage
' mode, and periodically moves the table's rows to the database. mdStoreErrorToLog adds rows to
' LogTable and then calls CheckLogTimer. TimerProc is raised by tmrSaveLog and calls SaveLogAsync
' when LogTable holds rows, then restarts or disposes the timer. SaveLogAsync bulk-loads a copy of
' LogTable into the temp table #LogTable and runs BWClientLog on the same connection.
' SaveLogInProgressFlag marks a running save, and StoreFailed silences repeated failure messages
' until a save succeeds.
Imports System.Data.SqlClient

Partial Module Main

    Public Async Sub mdStoreErrorToLog(ByVal ErrNumber As Integer, ByVal MessageText As String, Optional ByVal vDBStore As Integer = -1)

        Dim StoreTo As Integer

        ' A negative vDBStore means the configured LogStoredDB mode is used. For example, omitting
        ' vDBStore with LogStoredDB = 2 gives StoreTo = 2, so only a table row is added. A mode of
        ' 1 passes both tests and writes to the file and to the table; 0 writes to the file only.
        StoreTo = IIf(vDBStore < 0, mdDefaultValues("LogStoredDB").Value, vDBStore)
        If StoreTo <= 1 Then
            'И сохраняем в лог-файл, если задан путь с именем     
            Dim vStorePrefix As String
            ' An empty path means no log file is configured, so file writing is skipped.
            vStorePrefix = mdGetLogFilePath(Nothing)
            If vStorePrefix.Length > 0 And StoreTo <= 1 Then
                Try
                    ' Each file line holds a millisecond timestamp, a tab, "Error number N.", a
                    ' tab and the message. A failure is recorded in LogLastError instead of being
                    ' raised, because the caller cannot await an Async Sub.
                    Await mdStoreLogAsync(vStorePrefix, DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss.fff") & vbTab & "Error number " & ErrNumber.ToString("G") & "." & vbTab & MessageText)

                Catch ex As Exception
                    mdDefaultValues("LogLastError").Value = ex.Message
                End Try
            End If
        End If

        If StoreTo >= 1 Then
            If CreateLogTable() Then
                ' The values follow the column order of #LogTable: LogDate, AppID, ErrNumber,
                ' MessageText. SqlBulkCopy without column mappings matches columns by position.
                LogTable.Rows.Add(DateTime.Now(), mdConnectionParameters("AppType").Value, ErrNumber, MessageText)
            End If
        End If
        ' The timer check always receives the configured mode, never the per-call vDBStore
        ' override.
        CheckLogTimer(mdDefaultValues("LogStoredDB").Value)

    End Sub

    ''' <summary>
    ''' Each failure path clears SaveLogInProgressFlag, sets StoreFailed and returns early. Only the
    ''' first failure in a run of failures is reported through mdStoreMessageToLog.
    ''' </summary>
    Friend Async Function SaveLogAsync() As Task

        Dim ErrorsString As String

        ErrorsString = ""
        SaveLogInProgressFlag = True

        'Формируем тело таблицы временных БД для сохранения лога в БД
        Using sqlConnectionInsert As New SqlConnection
            Try
                sqlConnectionInsert.ConnectionString = mdDefaultValues("ConnectionStringNET").Value
                Await sqlConnectionInsert.OpenAsync()
            Catch ex As Exception
                If Not StoreFailed Then
                    Call mdStoreMessageToLog("[SaveLogAsync] Error open connection. " & ex.Message, 0)
                End If
                SaveLogInProgressFlag = False
                StoreFailed = True
                Return
            End Try

            ' #LogTable is a session-local temp table. Both the bulk copy and the stored procedure
            ' must therefore run on this same open connection.
            Dim CreateLogTableCommand As String = "CREATE TABLE #LogTable (LogDate DATETIME NOT NULL,AppID INT NOT NULL,ErrNumber INT NULL,MessageText VARCHAR(MAX) NULL)"
            Using command As New SqlCommand(CreateLogTableCommand, sqlConnectionInsert) With {.CommandType = CommandType.Text, .CommandTimeout = 5}
                Try
                    Await command.ExecuteNonQueryAsync
                Catch ex As SqlException
                    If Not StoreFailed Then
                        For Each e As SqlError In ex.Errors
                            If ErrorsString.Length > 0 Then
                                ErrorsString = ErrorsString & vbCrLf
                            End If
                            ' Adds one line per SqlError, and writes "Unknown" when the error
                            ' carries no procedure name.
                            ErrorsString += "Error number " & e.Number & "; Procedure name [" & IIf(e.Procedure.Length = 0, "Unknown", e.Procedure) & "]; Line number " & e.LineNumber & "; Description " & e.Message
                        Next
                        Call mdStoreMessageToLog("[SaveLogAsync] Error create log table. Errors Collection:" & vbCrLf & ErrorsString, 0)
                    End If
                    SaveLogInProgressFlag = False
                    StoreFailed = True
                    Return
                Catch ex As Exception
                    If Not StoreFailed Then
                        Call mdStoreMessageToLog("[SaveLogAsync] Error create log table. " & ex.Message, 0)
                    End If
                    SaveLogInProgressFlag = False
                    StoreFailed = True
                    Return
                End Try

                Using bulkCopy As New SqlBulkCopy(sqlConnectionInsert) With {.DestinationTableName = "#LogTable", .BulkCopyTimeout = 15}
                    ' The rows are copied and LogTable is cleared before the upload. Rows added
                    ' during the await therefore wait for the next save. If the upload fails, the
                    ' copied rows are not put back into LogTable.
                    Using CopyTable As DataTable = LogTable.Copy
                        LogTable.Clear()
                        Try
                            Await bulkCopy.WriteToServerAsync(CopyTable)
                        Catch ex As SqlException
                            If Not StoreFailed Then
                                For Each e As SqlError In ex.Errors
                                    If ErrorsString.Length > 0 Then
                                        ErrorsString = ErrorsString & vbCrLf
                                    End If
                                    ErrorsString += "Error number " & e.Number & "; Procedure name [" & IIf(e.Procedure.Length = 0, "Unknown", e.Procedure) & "]; Line number " & e.LineNumber & "; Description " & e.Message
                                Next
                                Call mdStoreMessageToLog("[SaveLogAsync] Error store log data. Errors Collection:" & vbCrLf & ErrorsString, 0)
                            End If
                            SaveLogInProgressFlag = False
                            StoreFailed = True
                            Return
                        Catch ex As Exception
                            If Not StoreFailed Then
                                Call mdStoreMessageToLog("[SaveLogAsync] Error store log data. " & ex.Message, 0)
                            End If
                            SaveLogInProgressFlag = False
                            StoreFailed = True
                            Return
                        End Try
                    End Using
                End Using

                ' The same command object is reused for BWClientLog, which runs while #LogTable
                ' still exists in this session.
                command.CommandType = CommandType.StoredProcedure
                command.CommandText = "BWClientLog"
                command.CommandTimeout = 15

                Try
                    Await command.ExecuteNonQueryAsync
                Catch ex As SqlException
                    If Not StoreFailed Then
                        For Each e As SqlError In ex.Errors
                            If ErrorsString.Length > 0 Then
                                ErrorsString = ErrorsString & vbCrLf
                            End If
                            ErrorsString += "Error number " & e.Number & "; Procedure name [" & IIf(e.Procedure.Length = 0, "Unknown", e.Procedure) & "]; Line number " & e.LineNumber & "; Description " & e.Message
                        Next
                        Call mdStoreMessageToLog("[SaveLogAsync] Error execute dbo.BWClientLog. Errors Collection:" & vbCrLf & ErrorsString, 0)
                    End If
                    SaveLogInProgressFlag = False
                    StoreFailed = True
                    Return
                Catch ex As Exception
                    If Not StoreFailed Then
                        Call mdStoreMessageToLog("[SaveLogAsync] Error execute dbo.BWClientLog. " & ex.Message, 0)
                    End If
                    StoreFailed = True
                    SaveLogInProgressFlag = False
                    Return
                End Try
            End Using
        End Using

        ' This line is reached only when the table creation, the bulk copy and the procedure call
        ' all succeed. Clearing StoreFailed lets the next failure be reported again.
        StoreFailed = False
        SaveLogInProgressFlag = False
    End Function

    Public Async Sub TimerProc(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)

        'Сохраняем данные в БД только если таблица содержит данные
        If (Not IsNothing(LogTable)) AndAlso (LogTable.Rows.Count <> 0) Then
            Try
                Await SaveLogAsync()
            Catch ex As Exception
                'Ничего не делаем
            End Try
        End If
        ' A mode of 1 or more restarts tmrSaveLog for the next save. A lower mode closes and
        ' releases the timer, which stops periodic saving.
        If mdDefaultValues("LogStoredDB").Value >= 1 Then
            tmrSaveLog.Start()
        Else
            Try
                tmrSaveLog.Close()
                tmrSaveLog.Dispose()
                tmrSaveLog = Nothing
            Catch ex As Exception
                'Ничего не делаем
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Four Integer edge coordinates, stored in the order Left, Top, Right, Bottom.
    ''' </summary>
    Friend Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

End Module
