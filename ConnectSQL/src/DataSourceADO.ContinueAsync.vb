' Runs a sequence of stored-procedure or T-SQL steps on the shared ADO command object asCommand.
' It starts at step StartNumExec and ends at the count of the "Parameters" entry in SetParams.
' Call-wide settings are read first, and then each step overrides them with keys suffixed by its
' number. Each step sets the command text and type, can refresh the parameter list from the server
' on a background task, and hands execution to ApplyParamsExecuteAsync. Progress is reported only
' through SetEventFromParent events (StepComplete per step, ExecuteComplete at the end), since an
' Async Sub cannot be awaited by its caller.
Imports System.Runtime.InteropServices ' Для работы с iDispatch
Imports System.Data.Common ' Для класса DbDataAdapter

Imports System.Threading.Tasks
Imports System.Runtime.CompilerServices

Partial Public Class DataSourceADO
    Inherits DataSourceBase
    Implements System.IDisposable

#Region " Обработка асинхронного выполнения запроса "
    ''' <summary>
    ''' Функция асинхронного запуска выполнения запроса или хранимой процедуры
    ''' </summary>
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions>
    Public Async Sub ContinueAsync(SetParams As Object, StartNumExec As Integer, ComObject As Object)
        ' - Переменные
        Dim asNoRecordsets As Boolean
        Dim asReadOnly As Boolean
        Dim asAsyncExecute As Boolean
        ' Defaults when SetParams lacks the key: the connection is released after the run and no
        ' per-step events are raised.
        Dim setActiveParamsPermanent = False
        Dim setActiveStepNotify = False
        Dim asCommandText As String = ""
        ' Stored procedure is assumed when neither CommandType nor CommandType\1 can be read.
        Dim asCommandType As Integer = ADODB.CommandTypeEnum.adCmdStoredProc
        Dim curNumExec As Integer = 1
        Dim asErrorOccur = False
        ' Marks a run in progress; every Exit Sub below and the normal end set it back to False.
        asExecute = True

        ' Параметры из коллекции
        Try
            ' Each lookup sits in its own empty Try, so a missing key or an unconvertible value
            ' keeps the default and the remaining settings are still read.
            asNoRecordsets = SetParams.Find("NoRecordsets").Value
        Catch
        End Try
        Try
            asReadOnly = SetParams.Find("ReadOnly").Value
        Catch
        End Try

        Try
            If Not SetParams.Find("PermanentConnect") Is Nothing Then
                setActiveParamsPermanent = SetParams.Find("PermanentConnect").Value
            End If
        Catch
        End Try

        Try
            If Not SetParams.Find("StepNotify") Is Nothing Then
                setActiveStepNotify = SetParams.Find("StepNotify").Value
            End If
        Catch
        End Try

        Try
            If Not SetParams.Find("NoRecordsets") Is Nothing Then
                asNoRecordsets = SetParams.Find("NoRecordsets").Value
            End If
        Catch
        End Try

        ' Обновление параметров хранимой процедуры или запроса после выполнения
        Try
            If Not SetParams.Find("Parameters.Refresh") Is Nothing Then
                ' Kept in vProperties rather than a local, so the flag outlives this call; the
                ' per-step key read in the loop can change it again.
                vProperties("RefreshParameters").Value = SetParams.Find("Parameters.Refresh").Value
            End If
        Catch
        End Try


        ' *** Если параметры не установлены получим их с клиента ***

        Try
            ' The plain CommandText key wins when it holds a value, otherwise step 1's key is
            ' used; CommandType below is chosen the other way round, with CommandType\1 first.
            If IsNothing(SetParams.Find("CommandText").Value) Then
                asCommandText = SetParams.FindEx("CommandText\1").Value
            Else
                asCommandText = SetParams.Find("CommandText").Value
            End If
        Catch
        End Try

        Try
            If IsNothing(SetParams.FindEx("CommandType\1")) Then
                asCommandType = SetParams.Find("CommandType").Value
            Else
                asCommandType = SetParams.FindEx("CommandType\1").Value
            End If
        Catch
        End Try

        Dim StepComplete = CommonObject.GetDMProperties()
        ' The upper bound is evaluated once on entry; StartNumExec 2 with a count of 3 runs steps
        ' 2 and 3, and a start above the count skips straight to disconnect and ExecuteComplete.
        For curNumExec = StartNumExec To SetParams.Find("Parameters").Value.Count
            Me.AsNumExec = curNumExec
            ' Cleared per step so the messages stored under Mes_N at the end of the iteration
            ' belong to that step only.
            vMessagesCollection.Clear()

            ' - Наполним коллекции 
            Try
                ' Locals are not reset between iterations, so a step without its own key inherits
                ' the previous step's value; with CommandText\2 missing, step 2 reruns step 1's
                ' text.
                asNoRecordsets = SetParams.FindEx("NoRecordset\" & curNumExec).Value
            Catch

            End Try
            Try
                asAsyncExecute = SetParams.FindEx("AsyncExecute\" & curNumExec).Value
            Catch

            End Try
            Try
                asNoRecordsets = SetParams.FindEx("NoRecordset\" & curNumExec).Value
            Catch

            End Try
            Try
                asReadOnly = SetParams.FindEx("ReadOnly\" & curNumExec).Value
            Catch

            End Try
            Try
                asCommandText = SetParams.FindEx("CommandText\" & curNumExec).Value
            Catch

            End Try
            Try
                asCommandType = SetParams.FindEx("CommandType\" & curNumExec).Value
            Catch

            End Try
            Try
                vProperties("RefreshParameters").Value = SetParams.FindEx("Parameters.Refresh\" & curNumExec).Value
            Catch
            End Try

            ' - Установка команды на сервере. Использование при обработки асинхронного выполнения

            Try
                ' A failure here is reported through ParceError and the sequence stops at this
                ' step.
                asCommand.CommandText = asCommandText
                asCommand.CommandType = asCommandType
            Catch ex As Exception
                ParceError(SetParams, ex, "Некорректные параметры вызова процедуры или команды TSQ. Имя процедуры (команда TSQL) [" & asCommandText & "].", "Parameters of executing procedure or TSQL command is incorrect. Procedure Name (TSQL command) [" & asCommandText & "].", "ContinueAsync", True, True)
                ' The connection is released only when no permanent connection was requested and
                ' no transaction is open, so an open transaction keeps its connection.
                If Not setActiveParamsPermanent And Not vTransactFlag Then
                    [Clear]()
                End If
                asExecute = False
                Exit Sub
            End Try


            ' *** Обновим коллекцию параметров 

            If vProperties("RefreshParameters").Value Then
                Try
                    ' Refresh runs on a pool thread; its errors are caught inside and flagged
                    ' through the captured asErrorOccur, which is checked only after the Await
                    ' returns.
                    Await Task.Run(New Action(
                       Sub()
                           Try
                               asCommand.Parameters.Refresh()
                           Catch ex As Exception
                               ParceError(SetParams, ex, "Ошибка получения описания параметров процедуры или команды TSQL. Имя процедуры (команда TSQL) [" & asCommandText & "].", "Error obtaining collection of parameters from server. Procedure Name (TSQL command) [" & asCommandText & "].", "ContinueAsync", True, True)
                               asErrorOccur = True
                           End Try
                       End Sub))
                    If asErrorOccur Then
                        If Not setActiveParamsPermanent And Not vTransactFlag Then
                            [Clear]()
                        End If
                        asExecute = False
                        Exit Sub
                    End If
                Catch ex As Exception
                    ' Catches failures of the task itself, since Refresh errors are absorbed by
                    ' the inner handler.
                    ParceError(SetParams, ex, "Ошибка получения описания параметров процедуры или команды TSQL. Имя процедуры (команда TSQL) [" & asCommandText & "].", "Error obtaining collection of parameters from server. Procedure Name (TSQL command) [" & asCommandText & "].", "ContinueAsync", True, True)
                    If Not setActiveParamsPermanent And Not vTransactFlag Then
                        [Clear]()
                    End If
                    asExecute = False
                    Exit Sub
                End Try
            End If

            ' *** Заполним коллекцию параметров
            If Not Await ApplyParamsExecuteAsync(asCommand, SetParams.FindEx("Parameters\" & curNumExec).Value, SetParams, curNumExec) Then
                ' A False result from ApplyParamsExecuteAsync ends the sequence; unlike the
                ' earlier failure exits, this one raises ExecuteComplete before leaving.
                If Not setActiveParamsPermanent And Not vTransactFlag Then
                    Me.[Clear]()
                End If
                Me.SetEventFromParent("ExecuteComplete", SetParams)
                asExecute = False
                Exit Sub
            End If

            If setActiveStepNotify Then
                ' - Возвращаем событие о свершении части кода 
                StepComplete.Clear()
                ' The same StepComplete collection is cleared and refilled for each step, carrying
                ' the step number with that step's OutputParams, Recordsets and messages.
                StepComplete.Add("StepComplete", curNumExec)
                StepComplete.Add("StepParams", SetParams.FindEx("OutputParams\" & curNumExec).Value)
                StepComplete.Add("StepRecordsets", SetParams.FindEx("Recordsets\" & curNumExec).Value)
                StepComplete.Add("StepMessages", vMessagesCollection.Clone())

                Me.SetEventFromParent("StepComplete", StepComplete)
            End If
            ' Messages accumulate in the caller's Messages collection under Mes_ plus the step
            ' number, Mes_3 for the third step, whether or not StepNotify is on.
            SetParams.Find("Messages").Value.Add("Mes_" & CStr(curNumExec), vMessagesCollection.Clone())
        Next

        ' Удаление подключения
        If Not setActiveParamsPermanent And Not vTransactFlag Then
            Me.DeactivateConnect()
        End If
        ' ExecuteComplete passes SetParams itself, which by now holds the per-step messages.
        Me.SetEventFromParent("ExecuteComplete", SetParams)
        asExecute = False

    End Sub
#End Region

End Class
