' Runs one or more TSQL commands or stored procedures described by the property collection
' SetParams, and reports results through SetParams and parent events rather than a return value.
' It reads the top-level settings first and then opens or reuses a connection. It builds a single
' SqlCommand, stores any input tables, and then runs each parameter set in Parameters as a
' numbered step. Each step's text, type, behavior and recordset mode can be overridden with "\i"
' entries. StepComplete can fire after each step, and ExecuteComplete fires at the end and from
' the failure branches that do not go through ParceError. The connection is closed at the end
' unless a transaction or a permanent connection owns it.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Runtime.ExceptionServices
Imports System.Data.SqlClient
Imports System.Threading.Tasks
Imports System.Threading.Tasks.TaskCreationOptions


Partial Public Class DataSourceNET
    Inherits DataSourceBase

    ''' <summary>
    ''' Because this is an Async Sub, callers cannot await it or catch its exceptions, so the
    ''' outcome reaches them only through SetParams and parent events. The attribute lets the Catch
    ''' blocks here also receive corrupted-state exceptions on .NET Framework.
    ''' </summary>
    <HandleProcessCorruptedStateExceptions()>
    Public Async Sub ExecuteEXAsync(SetParams As Object)
        Dim oParams As Object
        Dim PermanentConnect As Boolean = False
        Dim fl_StepNotification As Boolean = False
        ' Zero is CommandBehavior.Default, which is used when no CommandBehavior entry is given.
        Dim CommandBehavior As Integer = 0
        Dim CommandText As String = ""
        Dim fl_NoRecordsets As Boolean = False
        ' A step with no CommandType\i entry and no plain CommandType value runs as a stored
        ' procedure.
        Dim CommandType As Integer = System.Data.CommandType.StoredProcedure
        ' Recordset mode for the current step. It is reset to fl_NoRecordsets before each step, so
        ' unlike text, type and behavior it does not carry over from the previous step.
        Dim fl_StepNoRecordsets As Boolean = False
        ' Step counter starting at 1, matching the "\1" suffixes and the Set_1 key.
        Dim i As Integer = 1
        ' One collection object is reused for every StepComplete event, so a handler that keeps a
        ' reference will see its contents replaced at the next step.
        Dim oStepParams As Object = Main.CommonObject.GetDMProperties
        Dim fl_Refresh As Boolean = True

        '-- Обязательна группа 

            Try
                ' A missing entry or any read error is swallowed here, and the default above stays
                ' in effect.
                CommandBehavior = SetParams.Find("CommandBehavior").Value
            Catch ex As Exception
            End Try
            Try
                CommandType = SetParams.Find("CommandType").Value
            Catch ex As Exception
            End Try
            '-- Не обязательна группа
            Try
                If Not SetParams.Find("PermanentConnect") Is Nothing Then
                    PermanentConnect = SetParams.Find("PermanentConnect").Value
                End If
            Catch ex As Exception
            End Try
            Try
                If Not SetParams.Find("StepNotify") Is Nothing Then
                    fl_StepNotification = SetParams.Find("StepNotify").Value
                End If
            Catch ex As Exception
            End Try
            Try
                If Not SetParams.Find("NoRecordsets") Is Nothing Then
                    fl_NoRecordsets = SetParams.Find("NoRecordsets").Value
                End If
            Catch ex As Exception
            End Try


            Try
                If Not SetParams.Find("Parameters.Refresh") Is Nothing Then
                    fl_Refresh = SetParams.Find("Parameters.Refresh").Value
                End If
            Catch ex As Exception
            End Try
            Try

                If IsNothing(SetParams.Find("CommandText")) Then
                    ParceError(SetParams, Nothing, "Ошибка выполнения команды TSQL." & vbCrLf & "Отсутствует текст команды.", _
                                                "Error execute TSQL command text." & vbCrLf & "Command text is absent.", "ExecuteEXAsync", True, True)
                    Exit Sub
                End If
                ' A CommandText\1 entry takes priority over the plain CommandText. Empty plain
                ' text is rejected only when there are also no input tables, so a call that only
                ' stores tables may pass an empty command.
                If Not IsNothing(SetParams.FindEx("CommandText\1")) Then
                    CommandText = SetParams.FindEx("CommandText\1").Value
                    ' Нет ввода параметров 
                ElseIf Len(SetParams.Find("CommandText").Value) = 0 AndAlso SetParams.Find("InputTables").Value.Count = 0 Then
                    ParceError(SetParams, Nothing, "Ошибка выполнения команды TSQL." & vbCrLf & "Не введен текст команды.", _
                                                "Error execute TSQL command text." & vbCrLf & "Command text is empty.", "ExecuteEXAsync", True, True)
                    Exit Sub
                Else
                    CommandText = SetParams.FindEx("CommandText").Value
                End If

            Catch ex As Exception
                ParceError(SetParams, ex, "Ошибка контроля наличия имени процедуры или текста команды TSQL.", _
                                                "Error Check Procedure Name Or Executing Command Text.", "ExecuteEXAsync", True, True)
                Exit Sub
            End Try
            '
            Try
                ' In a transaction or with a permanent connection, the existing asConnect is
                ' reused and is reopened only when it is missing or closed.
                If vTransactFlag Or PermanentConnect Then ' Если в транзакции - подключение идет из родителя
                    If IsNothing(asConnect) Then
                        If Await ActivateConnectAsync() = False Then

                            ' Each error gets the key Err_ followed by the next number; for
                            ' example, with two entries already present, the new key is Err_3.
                            SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone)
                            SetParams.Add("FatalError", True)
                            DeactivateConnect()
                            SetEventFromParent("ExecuteComplete", SetParams)
                            Exit Sub
                        End If
                    Else
                        If asConnect.State = System.Data.ConnectionState.Closed Then
                            If Await ActivateConnectAsync() = False Then
                                SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone)
                                SetParams.Add("FatalError", True)
                                DeactivateConnect()
                                SetEventFromParent("ExecuteComplete", SetParams)
                                Exit Sub
                            End If
                        End If
                    End If
                Else
                    ' Закрытие коннекта переносится на место выполнения, если это не транзакция и нет постоянного коннекта   
                    If Await ActivateConnectAsync() = False Then
                        SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone)
                        SetParams.Add("FatalError", True)
                        DeactivateConnect()
                        SetEventFromParent("ExecuteComplete", SetParams)
                        Exit Sub
                    End If
                End If
            Catch ex As Exception
                ParceError(SetParams, ex, "Ошибка активизации объекта коннекта.", _
                                                "Error Create Connections Object.", "ExecuteEXAsync", True, True)
                Exit Sub
            End Try

        Try
            ' The timeout comes from the TimeOut property, and this one command object is reused
            ' for every step.
            asSQLCommand = New SqlCommand With {.Connection = asConnect, .CommandTimeout = vProperties("TimeOut").Value}
            ' Attaching the open transaction lets the steps take part in it instead of running
            ' outside it.
            If Not IsNothing(vTransaction) Then
                asSQLCommand.Transaction = vTransaction
            End If

        Catch ex As Exception
            ParceError(SetParams, ex, "Ошибка создания объекта выполнения TSQL команды. Текст команды [" & CommandText & "].", _
                                            "Error Create Command Object. TSQL Command text [" & CommandText & "].", "ExecuteEXAsync", True, True)
            ' A connection is closed here only when this call opened it for itself, never when a
            ' transaction or permanent connection owns it.
            If Not PermanentConnect And Not vTransactFlag Then
                DeactivateConnect()
            End If
            Exit Sub
        End Try
        ' Конец общей группы


        If IsNothing(SetParams.Find("InputTables")) OrElse IsNothing(SetParams.Find("InputTables").Value) OrElse SetParams.Find("InputTables").Value.Count <= 0 Then
        Else
            ' Input tables are stored before any step runs, so the commands can use them; a
            ' failure ends the call before any step executes.
            If Await StoreTablesAsync(SetParams, asSQLCommand) = False Then
                SetParams.Add("FatalError", True)
                If Not PermanentConnect And Not vTransactFlag Then DeactivateConnect()
                SetEventFromParent("ExecuteComplete", SetParams)
                Exit Sub

            End If

        End If
        '-- Установить счетчик шагов 1 если один шаг

        If SetParams.Find("Parameters").Value.Count = 0 Then
            ' With no parameter sets, one empty set is added so that the loop below runs exactly
            ' once.
            SetParams.Find("Parameters").Value.Add("Set_1", Main.CommonObject.GetDMProperties)
        End If

        ' Each entry is one step, and oParams.Value holds that step's parameter values.
        For Each oParams In SetParams.Find("Parameters").Value.PropCollection
            ' Cleared so that the messages gathered during this step belong only to this step.
            vMessagesCollection.Clear()
            Try
                ' When a step has no override, the value from the previous step (or the top-level
                ' setting) is kept. For example, with CommandText\1 = "A" and no CommandText\2,
                ' step 2 runs "A" again.
                CommandBehavior = SetParams.FindEx("CommandBehavior\" & i).Value
            Catch ex As Exception
            End Try
            Try
                CommandText = SetParams.FindEx("CommandText\" & i).Value
            Catch ex As Exception
            End Try
            Try
                CommandType = SetParams.FindEx("CommandType\" & i).Value
            Catch ex As Exception
            End Try
            '
            fl_StepNoRecordsets = fl_NoRecordsets

            Try
                fl_StepNoRecordsets = SetParams.FindEx("NoRecordsets\" & i).Value
            Catch ex As Exception
            End Try
            asSQLCommand.CommandText = CommandText
            asSQLCommand.CommandType = CommandType
            ' Clearing prevents parameters from the previous step from being sent with this one.
            asSQLCommand.Parameters.Clear()


            'Получение параметров процедуры в SQLCommand
            If fl_Refresh And CommandType = System.Data.CommandType.StoredProcedure Then
                Try 'Отработка ошибки извлечения параметров процедуры
                    ' DeriveParameters is synchronous and asks the server for the procedure's
                    ' parameter list, so it runs on the thread pool; its exceptions reach the
                    ' Catch below through Await.
                    Await Task.Run(Sub() SqlCommandBuilder.DeriveParameters(asSQLCommand))
                Catch ex As Exception
                    ParceError(SetParams, ex, "Ошибка получения описания параметров процедуры. Имя процедуры [" & CommandText & "].", _
                                                    "Error obtain parameters collection from server. Procedure name [" & CommandText & "].", "ExecuteEXAsync", True, True)
                    If Not PermanentConnect And Not vTransactFlag Then
                        DeactivateConnect()
                    End If
                    Exit Sub
                End Try

                ' An empty set applies no values and runs the procedure with the derived
                ' parameters as they are.
                If oParams.Value.Count = 0 Then
                ElseIf Not ApplyParameters(asSQLCommand, oParams.Value) Then

                    SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone())
                    SetParams.Add("FatalError", True)
                    If Not PermanentConnect And Not vTransactFlag Then
                        DeactivateConnect()
                    End If
                    SetEventFromParent("ExecuteComplete", SetParams)
                    Exit Sub
                End If
            Else
                ' Used for text commands or when Parameters.Refresh is False; no server
                ' description is fetched, and ApplyParametersWithAdd is handed the step's values.
                If oParams.Value.Count = 0 Then
                ElseIf Not ApplyParametersWithAdd(asSQLCommand, oParams.Value) Then

                    SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone())
                    SetParams.Add("FatalError", True)
                    If Not PermanentConnect And Not vTransactFlag Then
                        DeactivateConnect()
                    End If
                    SetEventFromParent("ExecuteComplete", SetParams)
                    Exit Sub
                End If
            End If

            ' Steps without recordsets use the non-query path, and the others use the reader path,
            ' which alone takes CommandBehavior.
            If fl_StepNoRecordsets Then

                If Await ExecuteNonQueryAsync(asSQLCommand, SetParams, i) Then

                Else
                    SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone())
                    SetParams.Add("FatalError", True)
                    If Not PermanentConnect And Not vTransactFlag Then
                        DeactivateConnect()
                    End If
                    SetEventFromParent("ExecuteComplete", SetParams)
                    Exit Sub
                End If
            Else

                If Await ExecuteReaderAsync(asSQLCommand, SetParams, i, CommandBehavior) Then
                Else
                    SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone())
                    SetParams.Add("FatalError", True)
                    If Not PermanentConnect And Not vTransactFlag Then
                        DeactivateConnect()
                    End If
                    SetEventFromParent("ExecuteComplete", SetParams)
                    Exit Sub
                End If
            End If
            '-- Контроль шагового уведомления
            If fl_StepNotification Then

                ' The step number together with this step's OutputParams\i and Recordsets\i
                ' entries from SetParams, plus a copy of its messages, is passed to the
                ' StepComplete handler.
                oStepParams.Clear()
                oStepParams.Add("StepComplete", i)
                oStepParams.Add("StepParams", SetParams.FindEx("OutputParams\" & i).Value)
                oStepParams.Add("StepRecordsets", SetParams.FindEx("Recordsets\" & i).Value)
                oStepParams.Add("StepMessages", vMessagesCollection.Clone)
                SetEventFromParent("StepComplete", oStepParams)
            End If
            ' A clone is stored because vMessagesCollection is cleared at the start of the next
            ' step.
            SetParams.Find("Messages").Value.Add("Mes_" & i, vMessagesCollection.Clone)
            i += 1
        Next
        '-- Контроль окончания выполнения
        If Not PermanentConnect And Not vTransactFlag Then
            DeactivateConnect()
        End If
        ' Raised only after every step has succeeded, and SetParams then holds the results of all
        ' steps.
        SetEventFromParent("ExecuteComplete", SetParams)
    End Sub
End Class
