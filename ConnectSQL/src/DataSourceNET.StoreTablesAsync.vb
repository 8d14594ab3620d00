Imports System.Data.SqlClient
Imports System.Runtime.ExceptionServices
Imports ConnectSQL.Tools
Imports ConnectSQL.Main

Partial Public Class DataSourceNET
    Inherits DataSourceBase

    ''' <summary>
    ''' Сохранение таблиц в sql     и    создание таблиц. Применяется только при создании новых объектов SQL.
    ''' Асинхронная версия
    ''' </summary>
    ''' <param name="CommandObject">Объект  SqlCommand</param>
    <HandleProcessCorruptedStateExceptions()>
    Public Async Function StoreTablesAsync(ByVal SetParams As Object, ByVal CommandObject As Object) As Task(Of Boolean)
        ' Start time for both timers. Table creation and bulk copy are each measured from this one
        ' moment.
        Dim asDateB As DateTime
        Dim ClTextCommand As String = ""
        Dim ClCreateTablesSec As Double = 0
        Dim ClStoreDataSec As Double = 0

        asDateB = Now

        Dim asSQLCommand As SqlCommand

        'Создаем таблицы если есть такой ключ. Это только при создании объектов SQL.
        'Не делаем проверку на Nothing т.к. ключ существует всегда.
        Dim aInputTables As DataTableCOM
        Try
            asSQLCommand = DirectCast(CommandObject, SqlCommand)
            ' This value is used late-bound as a DataTableCOM. A missing key or a failed cast
            ' stops the method here, before any SQL runs.
            aInputTables = SetParams.Find("InputTables").Value
        Catch ex As Exception
            ParceError(SetParams, ex, "Ошибка подготовки создания таблиц(ы).", "Error prepare create table(s).", "StoreTablesAsync", False, False)
            Return False
        End Try

        'Команда для создания таблиц.
        Try
            ' A missing or unreadable script leaves ClTextCommand empty, so the table creation
            ' step is skipped.
            If Not IsNothing(SetParams.Find("CreateTablesScript")) Then ' найдем команду.
                ClTextCommand = SetParams.Find("CreateTablesScript").Value  'Запишем команду
            End If
        Catch ex As Exception
            'Если ошибка то команды нет. И ладно.
        End Try
        ' With no script, ClCreateTablesSec stays 0 and all elapsed time is counted as store time.
        If ClTextCommand.Length > 0 Then 'Если есть команда, то выполним ее.
            'Создадим таблицы
            Try
                Using ScriptCommand As New SqlCommand(ClTextCommand, asSQLCommand.Connection, asSQLCommand.Transaction)
                    ScriptCommand.CommandTimeout = vProperties("TimeOut").Value
                    ScriptCommand.CommandType = CommandType.Text
                    Await ScriptCommand.ExecuteNonQueryAsync()
                End Using

                ' This span also includes the preparation before the script.
                ClCreateTablesSec = New TimeSpan(Now.Ticks - asDateB.Ticks).TotalSeconds 'Время создания таблицы(ы).
            Catch ex As Exception
                ParceError(SetParams, ex, "Ошибка создания таблиц(ы). Текст команды [" & ClTextCommand & "].", "Error create table(s). Command Text [" & ClTextCommand & "].", "StoreTablesAsync", False, False)
                Return False
            End Try
        End If

        ' Теперь сохраним таблица.
        Using asSQLBulkCopy As SqlBulkCopy = New SqlBulkCopy(asSQLCommand.Connection, SqlBulkCopyOptions.Default, asSQLCommand.Transaction)
            If True Then
                asSQLBulkCopy.BulkCopyTimeout = vProperties("BulkCopyTimeout").Value
                Dim asTablesArray As DataTable() = aInputTables.DataTableArray
                For Each asTable In asTablesArray
                    ' Each DataTable goes to the SQL table named by its TableName, so the names
                    ' must match existing or newly created tables.
                    asSQLBulkCopy.DestinationTableName = asTable.TableName
                    Try
                        ' Tables are copied one at a time. On the first failure the method returns
                        ' False, and tables already copied stay written.
                        Await asSQLBulkCopy.WriteToServerAsync(asTable)
                    Catch ex As Exception
                        ParceError(SetParams, ex, "Ошибка сохранения данных в таблицу. Имя таблицы [" & asTable.TableName & "].", "Error  store data to table. Table name [" & asTable.TableName & "].", "StoreTablesAsync", False, False)
                        Return False
                    End Try
                Next
            End If

        End Using
        ' Store time is total time minus creation time. For example, a total of 5.250 s with 1.200
        ' s creation gives 4.050 s.
        ClStoreDataSec = (New TimeSpan(Now.Ticks - asDateB.Ticks).TotalSeconds) - ClCreateTablesSec
        ' Stored as "create|store|total", e.g. "1.200|4.050|5.250". This step is outside any Try,
        ' so a missing "Timers" entry faults the task.
        SetParams.Find("Timers").Value.Add("Tables", "" & ClCreateTablesSec.ToString("#0.000") & "|" & ClStoreDataSec.ToString("#0.000") & "|" & (ClStoreDataSec + ClCreateTablesSec).ToString("#0.000"))
        If vProperties("StoreTiming").Value Then
            mdStoreMessageToLog("[StoreTablesAsync] Data Source NET [" & vObjectName & "]." & vbCrLf &
                                vbTab & "Create Tables Time: " & ClCreateTablesSec.ToString("#0.000") & " second;" & vbCrLf &
                                vbTab & "Store   Data  Time: " & ClStoreDataSec.ToString("#0.000") & " second;" & vbCrLf &
                                vbTab & "Common  Exec  Time: " & (ClStoreDataSec + ClCreateTablesSec).ToString("#0.000") & " second.", -1)
        End If
        Return True
    End Function

End Class
