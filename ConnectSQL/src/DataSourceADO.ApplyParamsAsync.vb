Imports System.Data
Imports System.Security.Cryptography
Imports System.ServiceModel

Imports ConnectSQL.Main

Partial Public Class DataSourceADO
    Inherits DataSourceBase


#Region " Available DataSource methods "


    ''' <summary>
    ''' Приготовить запрос к пересылке в БД
    ''' </summary>
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions>
    Private Async Function ApplyParamsExecuteAsync(ByVal ComObj As Object, ByVal Params As Object,
                                                   ByVal SetParams As Object, Optional ByVal StepN As Long = 0) As Task(Of Boolean)

        ' Накануне получена ссылка на объект а теперь её скидываю в переменную
        Dim Cmd As Object = ComObj,
            sCmdText As String = "",
            Prop As Object = Nothing,
            NoRecordsets As Boolean = False,
            RecSet As Object = Nothing,
            ExecTimeSecs As Double = 0,
            DownTime As Double = 0,
            bRecordsetsStored As Boolean = False

        Try

            ' A per-step key such as "NoRecordsets\2" takes precedence over the general
            ' "NoRecordsets". If neither exists, the exception is swallowed and NoRecordsets
            ' stays False, so the recordset path is used.
            If IsNothing(SetParams.FindEx("NoRecordsets\" & StepN)) Then
                NoRecordsets = SetParams.FindEx("NoRecordsets").Value
            Else
                NoRecordsets = SetParams.FindEx("NoRecordsets\" & StepN).Value
            End If

        Catch ex As Exception

        End Try

        Try

            ' Reading CommandText is the first use of the command object. If it throws,
            ' sCmdText is still empty, so both messages report a missing command object.
            sCmdText = Cmd.CommandText

        Catch ex As Exception

            ParceError(SetParams, ex, _
                       "Ошибка получения команды " & IIf(sCmdText.Length > 0, "[" & sCmdText & "].", "потерян объект выполнения команды."), _
                       "Error retrieve command text " & IIf(sCmdText.Length > 0, "[" & sCmdText & "].", "command object invalid or missing."), _
                       "ApplyParamsExecuteAsync", False, True)

            Return False

        End Try

        If Not Params Is Nothing Then

            For Each Prop In Params.PropCollection

                ' The first parameter that fails stops the step and sets FatalError.
                ' Parameters already applied stay on the command.
                If Not CheckParams(Cmd, Prop, SetParams) Then

                    SetParams.Add("FatalError", True)
                    Return False

                End If

            Next Prop

        End If

        ' The timer starts after parameter binding, so binding time is not counted as
        ' execution time.
        Me.StartExecTime = System.DateTime.Now()

        If NoRecordsets Then

            Try

                ' adExecuteNoRecords runs the command without building a recordset. It runs in
                ' Task.Run so the caller is not blocked while the database works.
                Await Task.Run(Sub() Cmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords))

            Catch ex As Exception

                ParceError(SetParams, ex, _
                          "Ошибка выполнения команды [" & sCmdText & "]. No recordsets.", _
                          "Error execute command Text [" & sCmdText & "]. No recordsets.", _
                          "ApplyParamsExecuteAsync", False, True)

                Me.StoreErrorsByCommandObject(Cmd, SetParams)

                Return False

            End Try

            ' Таймера выполнения команды и загрузки данных, в случае возникновения ошибок,
            ' уже могут быть заглушены в настоящей поэтому, даже в случае исключения, 
            ' проверяю таймер на его присутствие в общем списки таймеров
            Dim TimerFinish As System.DateTime = System.DateTime.Now(),
                ExecTime As New System.TimeSpan(TimerFinish.Ticks - Me.StartExecTime.Ticks)

            ' On this path DownTime stays 0, so the loading time is always 0.000 and the total
            ' equals the execution time. For example, 1.2345 s is stored as
            ' "1.235|0.000|1.235".
            ExecTimeSecs = ExecTime.TotalSeconds

            ' Output parameters are read only after execution finishes. Failures are ignored
            ' so they cannot fail a step that already ran.
            Try
                GetOutputParams(Cmd, SetParams)
            Catch ex As Exception
            End Try


            Try

                ' Timers are recorded only when the caller supplied a "Timers" list. Missing
                ' keys here, or a missing "StoreTiming", are swallowed so the step still
                ' succeeds.
                If Not IsNothing(SetParams.Find("Timers")) Then

                    SetParams.Find("Timers").Value.Add("Time_" & StepN, ExecTimeSecs.ToString("#0.000") & "|" & DownTime.ToString("#0.000") & "|" & (DownTime + ExecTimeSecs).ToString("#0.000"))

                End If

                If Me.vProperties("StoreTiming").Value Then

                    mdStoreMessageToLog("[ApplyParamsExecute] Data Source ADO [" & Me.vObjectName & "]. Result No " & StepN & "." & vbCrLf & _
                                        vbTab & "Execute Time: " & ExecTimeSecs.ToString("#0.000") & " second;" & vbCrLf & _
                                        vbTab & "Loading Time: " & DownTime.ToString("#0.000") & " second;" & vbCrLf & _
                                        vbTab & "Common  Time: " & (DownTime + ExecTimeSecs).ToString("#0.000") & " second.", -1)

                End If

            Catch ex As Exception

                ' Проблемы с таймерами не должны приводить к неудачной обработки очередного шага макроса
                ' 1 Error retrieve Statistic Info
                ' 2 Error store Statistic Info

            End Try

            Return True

        Else

            ' Writable mode opens a client-side static recordset with batch-optimistic
            ' locking, so rows can be edited locally. Read-only mode takes whatever recordset
            ' Execute returns.
            If Not SetParams.Find("ReadOnly").Value Then

                Try

                    ' The object is created late-bound by ProgID, so this fails when ADO is
                    ' not registered on the machine.
                    RecSet = CreateObject("ADODB.Recordset")

                    RecSet.CursorLocation = ADODB.CursorLocationEnum.adUseClient

                    ' establish cursor\lock type
                    RecSet.CursorType = ADODB.CursorTypeEnum.adOpenStatic
                    RecSet.LockType = ADODB.LockTypeEnum.adLockBatchOptimistic

                Catch ex As Exception

                    ParceError(SetParams, ex, _
                               "Ошибка создания объекта ADODB.Recordset при выполнении команды [" & sCmdText & "].", _
                               "Error create ADODB.Recordset object for executing command text [" & sCmdText & "].", _
                               "ApplyParamsExecuteAsync", False, True)

                    Return False

                End Try

                Try

                    ' The cursor and lock types repeat those set just above, so the Open call
                    ' does not override them.
                    Await Task.Run(Sub() RecSet.Open(Cmd, , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockBatchOptimistic))

                Catch ex As Exception

                    ParceError(SetParams, ex, _
                               "Ошибка выполнения команды [" & sCmdText & "] ReadOnly = False.", _
                               "Error execute command Text [" & sCmdText & "] ReadOnly = False.", _
                               "ApplyParamsExecuteAsync", False, True)

                    Me.StoreErrorsByCommandObject(Cmd, SetParams)

                    Return False

                End Try

            Else

                ' приходится открывать каждый раз новый рекордсет, 
                ' потому что при множественной обработке в цикле error set

                Try

                    RecSet = Await Task.Run(Function() Cmd.Execute())

                Catch ex As Exception

                    ParceError(SetParams, ex, _
                               "Ошибка выполнения команды [" & sCmdText & "] ReadOnly = True.", _
                               "Error execute command Text [" & sCmdText & "] ReadOnly = True.", _
                               "ApplyParamsExecuteAsync", False, True)

                    Me.StoreErrorsByCommandObject(Cmd, SetParams)

                    Return False

                End Try

            End If


            ' Таймера выполнения команды и загрузки данных, в случае возникновения ошибок,
            ' уже могут быть заглушены в настоящей поэтому, даже в случае исключения, 
            ' проверяю таймер на его присутствие в общем списки таймеров
            Dim TimerFinish As System.DateTime = System.DateTime.Now(),
                ExecTime As New System.TimeSpan(TimerFinish.Ticks - Me.StartExecTime.Ticks)

            ExecTimeSecs = ExecTime.TotalSeconds

            Try
                GetOutputParams(Cmd, SetParams)
            Catch ex As Exception
            End Try


            ' пока не буду проверять изменилось ли значение в рекордсете,
            ' его проверка может быть поставленной в очередь обработки при исполнении в цикле
            ' и получить стороннее значение, в не предназначенной списке

            ' проверку на обработку наборов отрабатываю до первого,
            ' поэтому записи в лог отчет выполняется при наличии основного рекордсета
            Try


                ' The result of loading the record sets becomes the method's return value, so
                ' True here means the sets were processed, not just that the command ran. Any
                ' exception counts as False.
                bRecordsetsStored = Await GetAllRecordsetsAsync(SetParams, RecSet)


            Catch ex As Exception

                ' При возвращение в начальный набор могут возникать ошибки команды.
                bRecordsetsStored = False

            End Try


            ' отмечаю только загрузку данных при наличии неприкрытого курсора, 
            ' потому что в случае наличия вложенных курсоров - загрузка сразу нескольких
            ' наборов данных не контролируется на уровне рассматриваемого программного дерева
            ' все подчиненные рекордсеты, при наличии вложения - уже заведомо загружены.

            ' можно отслеживать сразу все наборы, но в списки таймера засовывать
            ' как аварийный набор данных для каждого отдельно взятого рекордсета.
            ' Может возникнуть ситуация, когда при множественных рекордсетах
            ' один будет успешно обработан, а вот каккой-либо ошибочно обработан, 
            ' в этом случае пользователю будет предоставлен лог отчет с успешным
            ' описанием обработки всех наборов, даже тех, которые обработаны с ошибкой. 
            ' Поэтому, появиться может только предупреждение, что наборы дублируються
            ' и один из них обработан неправильно.

            Try

                TimerFinish = System.DateTime.Now()
                ExecTime = New System.TimeSpan(TimerFinish.Ticks - Me.StartExecTime.Ticks)
                ' Loading time is total elapsed time minus execution time, so it covers output
                ' parameters and GetAllRecordsetsAsync. For example, 2.0 s to execute and 5.5
                ' s in total gives "2.000|3.500|5.500".
                DownTime = ExecTime.TotalSeconds - ExecTimeSecs

                ' There is no check for "Timers" here. A missing list raises an exception
                ' inside this Try and only skips the timing record.
                SetParams.Find("Timers").Value.Add("Time_" & StepN, ExecTimeSecs.ToString("#0.000") & "|" & DownTime.ToString("#0.000") & "|" & (DownTime + ExecTimeSecs).ToString("#0.000"))

                If Me.vProperties("StoreTiming").Value Then

                    mdStoreMessageToLog("[ApplyParamsExecuteAsync] Data Source ADO [" & Me.vObjectName & "]. Result No " & StepN & "." & vbCrLf & _
                                        vbTab & "Execute Time: " & ExecTimeSecs.ToString("#0.000") & " second;" & vbCrLf & _
                                        vbTab & "Loading Time: " & DownTime.ToString("#0.000") & " second;" & vbCrLf & _
                                        vbTab & "Common  Time: " & (DownTime + ExecTimeSecs).ToString("#0.000") & " second.", -1)

                End If

            Catch ex As Exception

                ' Проблемы с таймерами не должны приводить к неудачной обработки очередного шага макроса
                ' 1 Error retrieve Statistic Info
                ' 2 Error store Statistic Info

            End Try

            Return bRecordsetsStored

        End If

    End Function

#End Region


#Region " Aggregate functionality provided by holded objects "

    ''' <summary>
    ''' Returns False if the connection object cannot be created or opened. Errors are reported
    ''' without step parameters.
    ''' </summary>
    Private Async Function OpenConnectAsync() As Task(Of Boolean)

        ' An existing connection leads to Clear before the new object replaces it.
        If Not Me.asConnect Is Nothing Then Me.Clear()

        Try

            Me.asConnect = CreateObject("ADODB.Connection")


            Me.asConnect.ConnectionString = Me.GetConnectionString()


            ' В случае пересылки командой всех отдельностоящие параметры команды объединяются
            ' и всю работу по подключению к БД и передачи от/к командам управляет объект-соединение (Connection)
            ' настраиваю Timeout на подключение
            Me.asConnect.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            ' The timeouts and cursor location must be set before Open below, because
            ' ConnectionTimeout only affects opening.
            Me.asConnect.ConnectionTimeout = Me.vProperties("ConnectionTimeOut").Value

            ' Timeout на выполнении запроса
            Me.asConnect.CommandTimeout = Me.vProperties("TimeOut").Value

            Me.asConnect.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted


        Catch ex As Exception

            ParceError(Nothing, ex, _
                      "Ошибка создания объекта соединения с БД." & vbCrLf, _
                      "Error create connection object." & vbCrLf, _
                      "OpenConnectAsync", False, False)

            Return False

        End Try

        Try

            ' Open runs in Task.Run to avoid blocking. On failure, asConnect still holds the
            ' unopened object.
            Await Task.Run(Sub() Me.asConnect.Open())

        Catch ex As Exception

            ParceError(Nothing, ex, _
                        "Ошибка установления соединения с БД." & vbCrLf, _
                        "Error open connection object." & vbCrLf, _
                        "OpenConnectAsync", False, False)
            Return False

        End Try

        Return True

    End Function

#End Region


End Class
