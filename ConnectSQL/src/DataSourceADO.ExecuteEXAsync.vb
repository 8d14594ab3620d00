' Runs one stored procedure or TSQL command once for each parameter set in SetParams, and reports
' results through events because an Async Sub gives the caller no task to await. Options are read
' first from global keys, then for each step from FindEx keys ending in the step number; a step
' whose own key is missing keeps the previous value. A shared connection is reused when a
' transaction or permanent connection is in effect, and a new one is opened otherwise. A single
' ADODB command object is created and reconfigured for each step. Each step may refresh parameter
' descriptions, then hands execution to ApplyParamsExecuteAsync and stores that step's messages;
' ExecuteComplete is raised after the last step.
Imports ADODB

Partial Public Class DataSourceADO
    Inherits DataSourceBase

#Region "Execute stored procedure or TSQL command."
#Region "Asyncronius execute procedure."
    ''' <summary>Асинхронное исполнение хранимой процедуры или TSQL команды
    ''' (Метод реализован для лучшей работы с индикатором).</summary>
    ''' <param name="SetParams">Параметры исполнения процедуры:
    ''' (DMCollection)Set_1.Add("Parameters",DMProperties) - список входных параметров</param>
    ''' <remarks>Возможно использование только стандартного IProperty</remarks>
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()>
    Public Async Sub ExecuteEXAsync(ByVal SetParams As Object)

        Dim bNoRecordsets As Boolean
        Dim bReadOnly As Boolean
        Dim bAsyncExecute As Boolean
        ' True makes the connection shared; from command creation onward, each exit skips Clear
        ' and DeactivateConnect when this or vTransactFlag is set, so the connection outlives this
        ' call.
        Dim FlagPermanentConnect As Boolean = False
        Dim StepNotify As Boolean = False
        Dim ErrorFlag As Boolean = False
        Dim SPName As String = ""
        ' Stays adCmdStoredProc when neither CommandType key can be read, because the failing read
        ' is caught below.
        Dim CommandType As Integer = CommandTypeEnum.adCmdStoredProc
        Dim NumExec As Integer = 1

        Try
            ' This read doesn't check for Nothing first, so when the key is absent the exception
            ' is swallowed and bNoRecordsets stays False.
            bNoRecordsets = SetParams.Find("NoRecordsets").Value
        Catch Ex As Exception
        End Try
        Try
            bReadOnly = SetParams.Find("ReadOnly").Value
        Catch Exx As Exception
        End Try
        Try
            ' Find returns Nothing for an absent key, so checking first leaves the default False
            ' without relying on a caught exception.
            If Not SetParams.Find("PermanentConnect") Is Nothing Then
                FlagPermanentConnect = SetParams.Find("PermanentConnect").Value
            End If
        Catch ExPC As Exception
        End Try
        Try
            If Not SetParams.Find("StepNotify") Is Nothing Then
                StepNotify = SetParams.Find("StepNotify").Value
            End If
        Catch ExStN As Exception
        End Try
        Try
            If Not SetParams.Find("NoRecordsets") Is Nothing Then
                bNoRecordsets = SetParams.Find("NoRecordsets").Value
            End If
        Catch Ex2 As Exception
        End Try
        Try
            ' This writes the instance-wide vProperties entry and does not restore it, so the
            ' setting remains on the object after this call returns.
            If Not SetParams.Find("Parameters.Refresh") Is Nothing Then
                vProperties("RefreshParameters").Value = SetParams.Find("Parameters.Refresh").Value
            End If
        Catch ExRP As Exception
        End Try
        Try
            ' An absent CommandText aborts before any connection is opened, and ExecuteComplete is
            ' not raised here.
            If IsNothing(SetParams.Find("CommandText")) Then
                ParceError(SetParams, Nothing, "Ошибка выполнения процедуры или TSQL команды." & vbNewLine & "Отсутствует имя процедуры или текст команда.",
                                              "Error execute procedure or TSQL command." & vbNewLine & "Procedure name or command text is absent.",
                                              "ExecuteEXAsync", True, True)
                asExecute = False
                Exit Sub
            Else
                ' When a per-step "CommandText\1" exists, the global text is neither checked for
                ' emptiness nor copied, and SPName stays empty until the loop reads each step's
                ' own text.
                If IsNothing(SetParams.FindEx("CommandText\1")) Then
                    If Len(SetParams.Find("CommandText").Value) = 0 Then
                        ParceError(SetParams, Nothing, "Ошибка выполнения процедуры или TSQL команды." & vbNewLine & "Не введено имя процедуры или текст команда.",
                                              "Error execute procedure or TSQL command." & vbNewLine & "Procedure name or command text is empty.",
                                              "ExecuteEXAsync", True, True)
                        asExecute = False
                        Exit Sub
                    Else
                        SPName = SetParams.Find("CommandText").Value
                    End If
                End If
            End If
        Catch Ex As Exception
            ParceError(SetParams, Ex, "Ошибка контроля наличия имени процедуры или TSQL команды.",
                                               "Error check procedure name or TSQL command.",
                                               "ExecuteEXAsync", True, True)
            asExecute = False
            Exit Sub
        End Try
        ' Created once and cleared at each step, so a StepComplete handler that keeps this object
        ' sees its contents replaced by the next step.
        Dim StepComplete As Object = Main.CommonObject.GetDMProperties()
        Try
            ' A step-1 value wins over the global key. For example, with only "CommandType"
            ' present, FindEx returns Nothing and the global value is used; with neither key
            ' present, .Value on Nothing throws and the default is kept.
            If IsNothing(SetParams.FindEx("CommandType\1")) Then
                CommandType = SetParams.Find("CommandType").Value
            Else
                CommandType = SetParams.FindEx("CommandType\1").Value
            End If
        Catch Ex As Exception
        End Try

        Try
            ' A shared connection is reopened only if it does not exist yet or is closed; without
            ' sharing, a connection is always opened.
            If vTransactFlag Or FlagPermanentConnect Then

                If IsNothing(asConnect) Then
                    If Not Await OpenConnectAsync() Then
                        ' Records the last error under the next free key; with two entries already
                        ' in Errors the new key is "Err_3". FatalError then tells the
                        ' ExecuteComplete handler that nothing ran.
                        SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone())
                        SetParams.Add("FatalError", True)
                        SetEventFromParent("ExecuteComplete", SetParams)
                        Clear()
                        Exit Sub
                    End If
                ElseIf asConnect.State = ObjectStateEnum.adStateClosed Then
                    If Not Await OpenConnectAsync() Then
                        SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone())
                        SetParams.Add("FatalError", True)
                        Clear()
                        SetEventFromParent("ExecuteComplete", SetParams)
                        Exit Sub
                    End If
                End If

            Else
                If Not Await OpenConnectAsync() Then
                    SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone())
                    SetParams.Add("FatalError", True)
                    Clear()
                    SetEventFromParent("ExecuteComplete", SetParams)
                    Exit Sub
                End If
            End If
        Catch ExConn As Exception
            ParceError(SetParams, ExConn, "Ошибка активизации объекта коннекта.",
                                          "Error create connections object.",
                                          "ExecuteEXAsync", True, True)
            asExecute = False
            Exit Sub
        End Try
        Try
            ' One command object serves every step; only CommandText, CommandType and parameters
            ' change between steps.
            asCommand = CreateObject("ADODB.Command")
            asCommand.CommandTimeout = vProperties("TimeOut").Value
            asCommand.ActiveConnection = asConnect
        Catch Ex As Exception
            ParceError(SetParams, Ex, "Ошибка создания объекта выполнения процедуры или TSQL команды." _
                                     & " Имя процедуры (TSQL команда) [" & SPName & "].",
                                       "Error create command object." _
                                     & " Procedure name (TSQL command) [" & SPName & "].",
                                       "ExecuteEXAsync", True, True)
            If Not (FlagPermanentConnect Or vTransactFlag) Then Clear()
            asExecute = False
            Exit Sub
        End Try
        ' With no parameter sets, an empty "Set_1" is added so the loop still runs the command
        ' once without parameters.
        If SetParams.Find("Parameters").Value.Count = 0 Then
            SetParams.Find("Parameters").Value.Add("Set_1", Main.CommonObject.GetDMProperties())
        End If
        '======================================
        For Each Pr As Object In SetParams.Find("Parameters").Value.PropCollection

            ' AsNumExec exposes the current step number, and the message collection is emptied so
            ' each "Mes_N" entry holds only that step's messages.
            AsNumExec = NumExec
            vMessagesCollection.Clear()
            Try
                bNoRecordsets = SetParams.FindEx("NoRecordset\" & NumExec).Value
            Catch se As Exception
            End Try
            Try
                bAsyncExecute = SetParams.FindEx("AsyncExecute\" & NumExec).Value
            Catch se_2 As Exception
            End Try
            Try
                bNoRecordsets = SetParams.FindEx("NoRecordset\" & NumExec).Value
            Catch se_3 As Exception
            End Try
            Try
                bReadOnly = SetParams.FindEx("ReadOnly\" & NumExec).Value
            Catch se_4 As Exception
            End Try

            ' If "CommandText\2" is absent, the exception is swallowed and step 2 reruns step 1's
            ' procedure with its own parameter set.
            Try
                SPName = SetParams.FindEx("CommandText\" & NumExec).Value
            Catch se_5 As Exception
            End Try

            Try
                CommandType = SetParams.FindEx("CommandType\" & NumExec).Value
            Catch se_6 As Exception
            End Try

            Try
                vProperties("RefreshParameters").Value = SetParams.FindEx("Parameters.Refresh\" & NumExec).Value
            Catch se_7 As Exception
            End Try

            ' Setting an unsupported CommandType or text can throw here; the whole run stops at
            ' this step and earlier steps' results stay in SetParams.
            Try
                asCommand.CommandText = SPName
                asCommand.CommandType = CommandType
            Catch Ex As Exception
                ParceError(SetParams, Ex, "Некорректные параметры вызова процедуры или команды TSQ." _
                                     & " Имя процедуры (команда TSQL) [" & SPName & "].",
                                       "Parameters of executing procedure or TSQL command is uncorrect." _
                                     & " Procedure Name (TSQL command)" _
                                     & " [" & SPName & "].",
                                       "ExecuteEXAsync", True, True)
                If Not (FlagPermanentConnect Or vTransactFlag) Then Clear()
                asExecute = False
                Exit Sub
            End Try

            If vProperties("RefreshParameters").Value Then
                Try
                    ' Parameters.Refresh asks the server for parameter descriptions and runs on
                    ' the thread pool so the caller's thread stays free. vRefreshCommand refers to
                    ' the command during the refresh.
                    Await Task.Run(
                        Sub()
                            Try
                                vRefreshCommand = asCommand
                                vRefreshCommand.Parameters.Refresh()
                            Catch exRefresh As Exception
                                ParceError(SetParams, exRefresh, "Ошибка получения описания параметров процедуры или команды TSQL." _
                                                     & " Имя процедуры (команда TSQL) [" & SPName & "].",
                                                       "Error obtaining collection of parameters from server." _
                                                     & " Procedure Name (TSQL command)" _
                                                     & " [" & SPName & "].",
                                                       "ExecuteEXAsync", True, True)
                                ErrorFlag = True
                            End Try
                        End Sub)
                    ' The lambda cannot Exit Sub for the outer method, so it sets ErrorFlag and
                    ' the failure is acted on after the Await returns.
                    If ErrorFlag Then
                        If Not (FlagPermanentConnect Or vTransactFlag) Then Clear()
                        asExecute = False
                        Exit Sub
                    End If
                Catch ex As Exception
                    ParceError(SetParams, ex, "Ошибка получения описания параметров процедуры или команды TSQL." _
                                         & " Имя процедуры (команда TSQL) [" & SPName & "].",
                                           "Error obtaining collection of parameters from server." _
                                         & " Procedure Name (TSQL command)" _
                                         & " [" & SPName & "].",
                                           "ExecuteEXAsync", True, True)
                    If Not (FlagPermanentConnect Or vTransactFlag) Then Clear()
                    asExecute = False
                    Exit Sub
                End Try
            End If

            ' The step's own parameter set is passed with NumExec. The StepComplete block below
            ' reads this step's results back from SetParams under keys ending in the same number,
            ' such as "OutputParams\1".
            If Not Await ApplyParamsExecuteAsync(asCommand, Pr.Value, SetParams, NumExec) Then
                If Not (FlagPermanentConnect Or vTransactFlag) Then Clear()
                SetEventFromParent("ExecuteComplete", SetParams)
                asExecute = False
                Exit Sub
            End If
            '-------------------------------------------------------------------------
            If StepNotify Then
                ' Step output is sent before the messages are stored and NumExec is advanced, so
                ' the event reports the step that just finished.
                StepComplete.Clear()
                StepComplete.Add("StepComplete", NumExec)
                StepComplete.Add("StepParams", SetParams.FindEx("OutputParams\" & NumExec).Value)
                StepComplete.Add("StepRecordsets", SetParams.FindEx("Recordsets\" & NumExec).Value)
                StepComplete.Add("StepMessages", vMessagesCollection.Clone)
                SetEventFromParent("StepComplete", StepComplete)
            End If
            ' Messages are cloned because vMessagesCollection is cleared at the start of the next
            ' step.
            SetParams.Find("Messages").Value.Add("Mes_" & NumExec, vMessagesCollection.Clone)
            NumExec = NumExec + 1
            '----------------------------------------------------------------
        Next
        '======================================
        SetEventFromParent("ExecuteComplete", SetParams)

        ' A shared connection is left open for later calls or the running transaction; otherwise
        ' it is released after ExecuteComplete has been raised.
        If Not (FlagPermanentConnect Or vTransactFlag) Then
            DeactivateConnect()
        End If
        ' asExecute is reset on this path as on the exits after command setup, while the
        ' connection-failure exits above call Clear instead.
        asExecute = False
    End Sub
#End Region
#End Region

End Class
