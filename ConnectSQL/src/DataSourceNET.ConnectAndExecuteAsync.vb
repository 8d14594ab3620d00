Imports System.Data.SqlClient
Imports System.Runtime.ExceptionServices

Partial Public Class DataSourceNET
    Inherits DataSourceBase
    Implements IDisposable

    <HandleProcessCorruptedStateExceptions>
    Private Async Function ActivateConnectAsync() As Task(Of Boolean)
        Dim sConnectionString As String = ""

        ' Any existing connection is released through DeactivateConnect before a new one is
        ' created, so asConnect never holds two connections.
        If Not IsNothing(asConnect) Then DeactivateConnect()

        'Берем строку описания соединения
        sConnectionString = GetConnectionString()
        ' An empty connection string is reported through ParceError and returns False without
        ' creating a connection object.
        If sConnectionString.Length = 0 Then
            ParceError(Nothing, Nothing, "Ошибка создания объекта соединения с БД." + vbNewLine +
                       "Отсутствует строка описания соединения.", "Error Create Connection Object. " +
                       vbNewLine + "Connection string is absent.", "ActivateConnectAsync", False, False)
            Return False
        End If

        'Создаем объект соединения
        Try
            asConnect = New SqlConnection(sConnectionString)
        Catch ex As Exception
            ParceError(Nothing, ex, "Ошибка создания объекта соединения с БД.", "Error Create Connection Object.", "ActivateConnectAsync", False, False)
            Return False
        End Try

        'Устанавливаем соединение
        Try
            Await asConnect.OpenAsync()
        Catch ex As Exception
            ParceError(Nothing, ex, "Ошибка установления соединения.", "Connection with server is not established.", "ActivateConnectAsync", False, False)
            ' On a failed open the object is disposed and cleared, so asConnect is Nothing
            ' whenever this function returns False.
            asConnect.Dispose()
            asConnect = Nothing
            Return False
        End Try

        ' ServerVersion is read only after a successful open. The InfoMessage handler is also
        ' attached only then, so a failed attempt leaves no handler behind.
        clSQLVersion = asConnect.ServerVersion
        AddHandler asConnect.InfoMessage, AddressOf OnMessageConnect

        Return True

    End Function

    '******************************************************************************
    '*                                                                            *
    '*   Выполнение команды, не требующей возврата результатов.  Установка        *
    '*   значений выходных параметров процедуры (OutPut)                          *
    '*                                                                            *
    '******************************************************************************
    '*                                                                            *
    '*   Входные параметры:                                                       *
    '*     ComObj           - объект команды                                      *
    '*     SetParams        - объект коллекций входных, выходных  параметров,     *
    '*                        результирующих наборов данных и временных отметок   *
    '*     NumExec          - № порядковый выполнения команды.  Используется для  *
    '*                        индексации коллекций выходных параметров и таймеров *
    '*                                                                            *
    '*   Выходные параметры:                                                      *
    '*     SetParams        - объект коллекций входных, выходных  параметров,     *
    '*                        результирующих наборов данных и временных отметок   *
    '*     Результат выполнения: True/False                                       *
    '*                                                                            *
    '*   Замечания: При  положительном  результате  выполнения  команды  значения *
    '*              выходных параметров процедуры записываются  в коллекцию       *
    '*              OutputParams ("ParSet_" + NumExec), а в коллекцию Timers      *
    '*              добавляется время выполнения команды ("Time_" + NumExec)      *
    '*                                                                            *
    '******************************************************************************
    <HandleProcessCorruptedStateExceptions>
    Private Async Function ExecuteNonQueryAsync(ByVal ComObj As SqlCommand,
                                               ByVal SetParams As Object,
                                               ByVal NumExec As Integer) As Task(Of Boolean)
        Dim dtStTime As DateTime = DateTime.Now    'Время начала выполнения
        Dim dbExecTime As Double = 0               'Продолжительность выполнения
        Dim sCMDText As String = ""                'Текст команды

        Try

            sCMDText = ComObj.CommandText
            Dim retCount As Integer = Await ComObj.ExecuteNonQueryAsync()

            ' Wall-clock seconds from DateTime.Now cover only the server call. A two-second call
            ' is stored as "2.000", and the decimal separator follows the current culture.
            dbExecTime = New TimeSpan(DateTime.Now.Ticks - dtStTime.Ticks).TotalSeconds()

        Catch ex As Exception
            ParceError(SetParams, ex, "Ошибка выполнения команды." +
                           " Текст команды [" + sCMDText + "].",
                            "Error execute command. " +
                           "Command Text [" + sCMDText + "].",
                            "ExecuteNonQueryAsync", False, False)
            ' On failure no ParSet_ or Time_ entry is added for this NumExec.
            Return False
        End Try

        'Устанавливаем значения выходных параметров процедуры
        SetParams.Find("OutputParams").Value. _
            Add("ParSet_" + CStr(NumExec), _
             GetOutputParams(ComObj))
        '
        '---------------------------------------------
        '
        '   В коллекцию временных отметок добавляем 
        '   время выполнения команды.
        '
        SetParams.Find("Timers").Value. _
            Add("Time_" + CStr(NumExec), _
            dbExecTime.ToString("#0.000"))
        '
        '---------------------------------------------
        '
        If CBool(vProperties("StoreTiming").Value) Then _
        mdStoreMessageToLog("[ExecuteNonQueryAsync] Data Source NET [" + _
                             vObjectName + "]. Result No " + _
                             CStr(NumExec) + _
                             "." + vbNewLine + vbTab + "Execute Time: " + _
                             dbExecTime.ToString("#0.000") + " second.", -1)

        Return True

    End Function

    '******************************************************************************
    '*                                                                            *
    '*   Выполнение команды с возвратом результатов (Select или OutPut). Запись   *
    '*   данных результатов в виде объекта DataTableCOM в коллекцию Recordsets    *
    '*   выходных параметров процедуры.  Установка значений остальных выходных    *
    '*   параметров процедуры (OutPut)                                            *
    '*                                                                            *
    '******************************************************************************
    '*                                                                            *
    '*   Входные параметры:                                                       *
    '*     ComObj           - объект команды                                      *
    '*     SetParams        - объект коллекций входных, выходных  параметров,     *
    '*                        результирующих наборов данных и временных отметок   *
    '*     NumExec          - № порядковый выполнения команды.  Используется для  *
    '*                        индексации коллекций выходных параметров, наборов   *
    '*                        данных и таймеров                                   *
    '*     ComBehavior      - значение CommandBehavior для выполнения команды,    *
    '*                        может отсутствовать. Значение по умолчанию  = 0     *
    '*     Допустимые значения:                                                   *
    '*                        0 - Без ограничений.                                *
    '*          CommandBehavior.SingleResult (1) - Команда возвращает один        *
    '*                            результирующий набор.                           *
    '*          CommandBehavior.SchemaOnly (2) - Команда возвращает сведения      *
    '*                            о схеме столбцов.                               *
    '*          CommandBehavior.KeyInfo (4) - Команда возвращает сведения         *
    '*                            о схеме столбцов и о первичном ключе.           *
    '*          CommandBehavior.SingleRow (8) - Команда возвращает одну строку.   *
    '*                                                                            *
    '*   Выходные параметры:                                                      *
    '*     SetParams        - объект коллекций входных, выходных  параметров,     *
    '*                        результирующих наборов данных и временных отметок   *
    '*     Результат выполнения: True/False                                       *
    '*                                                                            *
    '*   Замечания: При успешном выполнении команды все результирующие наборы     *
    '*              загружаются в объект DataTableCOM  (таблицы "Rec_" + № на-    *
    '*              бора), который добавляется в коллекцию Recordsets  под име-   *
    '*              нем "Rec_" + CStr(NumExec).  Значения выходных  параметров    *
    '*              процедуры записываются в коллекцию OutputParams.  В коллек-   *
    '*              цию Timers добавляется строка "Time_" + CStr(NumExec) вида    *
    '*              время_выполнения|время_чтения|суммарное_время                 *
    '*                                                                            *
    '******************************************************************************
    <HandleProcessCorruptedStateExceptions>
    Private Async Function ExecuteReaderAsync(ByVal ComObj As SqlCommand,
                               ByVal SetParams As Object,
                              ByVal NumExec As Integer,
                              Optional ByVal ComBehavior As Integer = 0) _
                              As Task(Of Boolean)
        ' Counts tables within this one call and names them Rec_0, Rec_1 and so on. It is separate
        ' from NumExec, which names the whole DataTableCOM entry in Recordsets.
        Dim iNumRec As Integer = 0                  'Счетчик записей (таблиц)
        Dim dbReader As SqlDataReader = Nothing     'Считыватель
        Dim dbReadTime As Double = 0                'Продолжительность чтения резуль-
        '                                         'тирующего множества
        Dim objDT As DataTableCOM = New DataTableCOM '
        ' The start time is taken before the command is sent, so Execute Time includes the network
        ' round trip.
        Dim dtStTime As DateTime = DateTime.Now     'Время начала выполнения
        Dim dbExecTime As Double = 0                'Продолжительность выполнения
        Dim dbTotalTime As Double                   'Суммарное время
        Dim sCMDText As String = ""                 'Текст команды

        Try
            sCMDText = ComObj.CommandText

            ' Выполняем запрос с сервера. 
            If ComBehavior > 0 Then
                dbReader = Await ComObj.ExecuteReaderAsync(ComBehavior)
            Else
                dbReader = Await ComObj.ExecuteReaderAsync()
            End If
            ' Execute time runs from dtStTime until the reader returns. Read time is the rest of
            ' the total. For example, with a total of 1.625 s and an execute time of 0.125 s,
            ' Timers gets "0.125|1.500|1.625".
            dbExecTime = New TimeSpan(DateTime.Now.Ticks - dtStTime.Ticks).TotalSeconds()
            ' Load is synchronous, so it runs on a thread-pool thread. Awaiting it keeps the
            ' caller free while the rows are loaded.
            Await Task.Run(Sub()
                               ' DataTable.Load moves the reader to the next result set after each
                               ' one and closes the reader after the last, so this loop ends once
                               ' every result set has been read. The reader is never closed on
                               ' entry, so at least one table, Rec_0, is always added, even when
                               ' the command returns no result set.
                               Do Until dbReader.IsClosed 'Цикл по числу результирующих мн-в
                                   objDT.DataTableList.Add(New DataTable("Rec_" + CStr(iNumRec)))
                                   objDT.DataTableList.Last.BeginLoadData()
                                   objDT.DataTableList.Last.Load(dbReader)
                                   objDT.DataTableList.Last.EndLoadData()
                                   iNumRec += 1
                               Loop 'Обработка всех резултирующих множеств
                           End Sub)
            dbTotalTime = New TimeSpan(DateTime.Now.Ticks - dtStTime.Ticks).TotalSeconds()
            dbReadTime = dbTotalTime - dbExecTime
        Catch ex As Exception
            ParceError(SetParams, ex, "Ошибка получения данных." +
                           " Текст команды [" + sCMDText + "].",
                            "Error retrieve data. " +
                           "Command Text [" + sCMDText + "].",
                            "ExecuteReaderAsync", False, False)
            ' The reader is closed on failure because the connection cannot run another command
            ' while a reader is open on it. Errors from Close are ignored so that the original
            ' error stays the one reported.
            If Not IsNothing(dbReader) Then
                If Not dbReader.IsClosed() Then
                    Try
                        dbReader.Close()
                        dbReader = Nothing
                    Catch ex0 As Exception
                    End Try
                End If
            End If
            ' On failure nothing is added to Recordsets, OutputParams or Timers for this NumExec,
            ' so callers must check the result before reading those entries.
            Return False
        End Try

        'Закрываем считыватель
        If Not IsNothing(dbReader) Then
            ' Load normally leaves the reader closed, so this only runs if reading stopped early.
            ' SqlCommand fills output parameter values only after its reader is closed, so
            ' GetOutputParams below must run after this point.
            If Not dbReader.IsClosed() Then
                Try
                    dbReader.Close()
                    dbReader = Nothing
                Catch ex As Exception
                End Try
            End If
        End If
        '
        '---------------------------------------------
        '
        SetParams.Find("Recordsets").Value.
              Add("Rec_" + CStr(NumExec), objDT)
        '
        'Устанавливаем значения выходных параметров процедуры
        SetParams.Find("OutputParams").Value.
            Add("ParSet_" + CStr(NumExec),
                GetOutputParams(ComObj))
        '
        '---------------------------------------------
        '
        '   В коллекцию временных отметок добавляем 
        '   время выполнения, время чтения и
        '   суммарное время.
        '
        SetParams.Find("Timers").Value.
            Add("Time_" + CStr(NumExec),
            dbExecTime.ToString("#0.000") + "|" +
            dbReadTime.ToString("#0.000") + "|" +
            (dbReadTime + dbExecTime).ToString("#0.000"))
        '
        '---------------------------------------------
        '
        If CBool(vProperties("StoreTiming").Value) Then _
        mdStoreMessageToLog("[ExecuteReaderAsync] Data Source NET [" +
                             vObjectName + "]. Result No " +
                             CStr(NumExec) +
                             "." + vbNewLine + vbTab + "Execute Time: " +
                             dbExecTime.ToString("#0.000") + " second" +
                             ";" + vbNewLine + vbTab + "Loading Time: " +
                             dbReadTime.ToString("#0.000") + " second" +
                             ";" + vbNewLine + vbTab + "Common  Time: " +
                             (dbReadTime + dbExecTime).ToString("#0.000") +
                             " second.",
                             -1)
        '
        Return True

    End Function

End Class
