' Runs one or more stored procedures or TSQL commands over ADODB, one step for each entry in the
' "Parameters" collection of the SetParams object. Options are read first, each with a silent
' fallback to its default. The command text is then checked, and a connection is opened or reused
' depending on the transaction flag and PermanentConnect. A single Command object is then reused
' across steps: keys suffixed "\n" override settings per step, and binding and running are handed
' to ApplyParamsExecute. Failures append an error to "Errors" and set "FatalError", while
' asynchronous requests are passed to ExecuteEXAsync or ContinueAsync.
Imports System.Runtime.ExceptionServices

Partial Public Class DataSourceADO
    Inherits DataSourceBase
    Implements IDisposable

#Region "Main functionality"
    '---------------------------------------------
    <HandleProcessCorruptedStateExceptions()> _
    Public Function ExecuteEX(ByVal SetParams As Object) As Boolean 'Execute Procedure. Return true if procedure is executed
        ' False means the connection is released after the run unless PermanentConnect is set or a
        ' transaction is active.
        Dim KeepConnect As Boolean = False
        Dim lAsyncRequest As Boolean
        Dim ProcedureName As String = ""
        ' Stored procedure is the default; the CommandType keys can override it.
        Dim CommandType As Integer = ADODB.CommandTypeEnum.adCmdStoredProc
        ' 1-based step index, used as the suffix in keys such as "CommandText\2" and "Mes_2".
        Dim StepInProcess As Integer = 1
        Dim StepNotify As Boolean = False
        Dim Steps As Object
        Dim NoRecordsets As Boolean
        Dim ReadOnlyMode As Boolean

        ' Stays False on every early error exit.
        ExecuteEX = False

        'Check input parameters
        Try : lAsyncRequest = SetParams.Find("AsyncExecute").Value : Catch ex As Exception : End Try
        ' An async request is dispatched before any validation, so True here only means it was
        ' handed off.
        If lAsyncRequest Then
            ExecuteEXAsync(SetParams)
            Return True
        End If

        ' Each option read sits in an empty Try, so a missing key or a failed conversion leaves
        ' the default in place.
        Try : NoRecordsets = SetParams.Find("NoRecordsets").Value : Catch ex As Exception : End Try
        Try : ReadOnlyMode = SetParams.Find("ReadOnly").Value : Catch ex As Exception : End Try
        Try
            If Not SetParams.Find("PermanentConnect") Is Nothing Then KeepConnect = SetParams.Find("PermanentConnect").Value
        Catch ex As Exception : End Try
        Try
            If Not SetParams.Find("StepNotify") Is Nothing Then StepNotify = SetParams.Find("StepNotify").Value
        Catch ex As Exception : End Try
        Try
            If Not SetParams.Find("NoRecordsets") Is Nothing Then NoRecordsets = SetParams.Find("NoRecordsets").Value
        Catch ex As Exception : End Try
        Try
            ' The refresh flag is written into vProperties, so it remains set on this object after
            ' the call.
            If Not SetParams.Find("Parameters.Refresh") Is Nothing Then vProperties.Item("RefreshParameters").Value = SetParams.Find("Parameters.Refresh").Value
        Catch ex As Exception : End Try
        'Check procidure name
        Try
            ' With no CommandText key at all the run is fatal. It records error code -2 with a
            ' message chosen by whether the culture name starts with "RU", appends it to Errors
            ' and sets FatalError.
            If IsNothing(SetParams.Find("CommandText")) Then
                vLastError.Find("Err.Number").Value = -2
                If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") = True Then
                    vLastError.Find("Err.Description").Value = "Ошибка выполнения процедуры или TSQL команды." + Chr(13) + Chr(10) + "Отсутствует имя процедуры или текст команда."
                Else
                    vLastError.Find("Err.Description").Value = "Error execute procedure or TSQL command." + Chr(13) + Chr(10) + "Procedure name or command text is absent."
                End If
                ' The key is built from the current count, so with two errors already stored the
                ' new one is "Err_3".
                SetParams.Find("Errors").Value.Add("Err_" & (SetParams.Find("Errors").Value.Count + 1), vLastError.Clone)
                SetParams.Add("FatalError", True)
                WriteError("ExecuteEx")
                Return False
            End If
            ' When "CommandText\1" exists the top-level text is not checked here; an empty
            ' top-level text fails only when no step-1 text is given.
            If IsNothing(SetParams.FindEx("CommandText\1")) Then
                If Len(SetParams.Find("CommandText").Value) = 0 Then
                    vLastError.Find("Err.Number").Value = -2
                    If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") = True Then
                        vLastError.Find("Err.Description").Value = "Ошибка выполнения процедуры или TSQL команды." + Chr(13) + Chr(10) + "Не введен текст команды."
                    Else
                        vLastError.Find("Err.Description").Value = "Error execute procedure or TSQL command." + Chr(13) + Chr(10) + "Procedure name or command text is empty."
                    End If
                    SetParams.Find("Errors").Value.Add("Err_" & (SetParams.Find("Errors").Value.Count + 1), vLastError.Clone)
                    SetParams.Add("FatalError", True)
                    WriteError("ExecuteEx")
                    Return False
                Else
                    ProcedureName = SetParams.Find("CommandText").Value
                End If
            End If
        Catch ex As Exception
            ParceError(SetParams, ex, "Ошибка контроля наличия имени процедуры или TSQL команды.", "Error check procedure name or TSQL command.", "ExecuteEx", False, True)
            Return False
        End Try

        ' One property object is shared by every StepComplete event and is cleared before each
        ' use.
        Steps = Main.CommonObject.GetDMProperties() 'Object whish execution steps
        'Find procedure type
        Try
            ' "CommandType\1" takes priority over the top-level key; if both reads fail the
            ' stored-procedure default stays.
            If IsNothing(SetParams.FindEx("CommandType\1")) Then
                CommandType = SetParams.Find("CommandType").Value
            Else
                CommandType = SetParams.FindEx("CommandType\1").Value
            End If
        Catch ex As Exception
        End Try
        'Check of establish connect
        Try
            ' In a transaction or with a permanent connection, the existing asConnect is reused
            ' and opened only when missing or closed.
            If vTransactFlag Or KeepConnect Then 'Transaction connection
                If IsNothing(asConnect) Then 'Tranzcation connect not exist, need create it
                    'Create and open connect
                    If Not Me.OpenConnect Then
                        SetParams.Find("Errors").Value.Add("Err_" & (SetParams.Find("Errors").Value.Count + 1), vLastError.Clone)
                        SetParams.Add("FatalError", True)
                        Me.Clear()
                        Return False
                    End If
                Else
                    ' The Then branch is empty on purpose: an open connection or a successful
                    ' reopen needs no action, so only a failed reopen reaches Else.
                    If asConnect.State <> ADODB.ObjectStateEnum.adStateClosed OrElse Me.OpenConnect Then
                    Else
                        SetParams.Find("Errors").Value.Add("Err_" & (SetParams.Find("Errors").Value.Count + 1), vLastError.Clone)
                        SetParams.Add("FatalError", True)
                        Me.Clear()
                        Return False
                    End If
                End If
            Else 'Simple connect
                ' Without a transaction or PermanentConnect, a connection is opened on every call.
                If Not Me.OpenConnect Then
                    SetParams.Find("Errors").Value.Add("Err_" & (SetParams.Find("Errors").Value.Count + 1), vLastError.Clone)
                    SetParams.Add("FatalError", True)
                    Me.Clear()
                    Return False
                End If
            End If
        Catch ex As Exception
            ParceError(SetParams, ex, "Ошибка активизации объекта соединения с БД.", "Error create connections object.", "ExecuteEx", False, True)
            Return False
        End Try

        'Create command object
        Try
            ' One Command serves all steps; its text, type and parameters are reset in each pass.
            ' The timeout comes from the "TimeOut" property.
            asCommand = CreateObject("ADODB.Command")
            asCommand.CommandTimeout = vProperties.Item("TimeOut").Value
            asCommand.ActiveConnection = asConnect
        Catch ex As Exception
            ParceError(SetParams, ex, "Ошибка создания объекта выполнения процедуры или TSQL команды. Имя процедуры (TSQL команда) [" & ProcedureName & "].", _
                       "Error create command object. Procedure name (TSQL command) [" & ProcedureName & "].", "ExecuteEx", False, True)
            ' On failure only a simple connection is cleared, so a transaction or permanent
            ' connection survives for the caller.
            If Not KeepConnect And Not vTransactFlag Then Me.Clear()
            Return False
        End Try

        'Add to main params object Step command params 'occassional step of executing command params (not for all parameters command, only for done step)
        If SetParams.Find("Parameters").Value.Count = 0 Then SetParams.Find("Parameters").Value.Add("Set_1", Main.CommonObject.GetDMProperties())

        'Main step of execute process
        For Each DmPar In SetParams.Find("Parameters").Value.PropCollection
            'Fill user post-parameters of executing command 
            AsNumExec = StepInProcess
            ' Cleared per step so that "Mes_n" holds only the messages of step n.
            vMessagesCollection.Clear()

            ' A missing per-step key keeps the previous step's value, so settings carry forward.
            ' For example, with "CommandText\1" set and "CommandText\2" absent, step 2 runs step
            ' 1's text.
            Try : NoRecordsets = SetParams.FindEx("NoRecordset\" & StepInProcess).Value : Catch ex As Exception : End Try
            ' A per-step async flag hands the remaining work to ContinueAsync at this step.
            Try : lAsyncRequest = SetParams.FindEX("AsyncExecute\" & StepInProcess).Value : Catch ex As Exception : End Try
            Try : NoRecordsets = SetParams.FindEx("NoRecordset\" & StepInProcess).Value : Catch ex As Exception : End Try
            Try : ReadOnlyMode = SetParams.FindEx("ReadOnly\" & StepInProcess).Value : Catch ex As Exception : End Try
            Try : ProcedureName = SetParams.FindEx("CommandText\" & StepInProcess).Value : Catch ex As Exception : End Try
            Try : CommandType = SetParams.FindEx("CommandType\" & StepInProcess).Value : Catch ex As Exception : End Try
            Try : vProperties.Item("RefreshParameters").Value = SetParams.FindEx("Parameters.Refresh\" & StepInProcess).Value : Catch ex As Exception : End Try
            Try
                asCommand.CommandText = ProcedureName
                asCommand.CommandType = CommandType
            Catch ex As Exception
                ParceError(SetParams, ex, "Некорректные параметры вызова процедуры или команды TSQ. Имя процедуры (команда TSQL) [" & ProcedureName & "].", _
                           "Parameters of executing procedure or TSQL command is incorrect. Procedure Name (TSQL command) [" & ProcedureName & "].", "ExecuteEx", False, True)
                If Not KeepConnect And Not vTransactFlag Then Me.Clear()
                Return False
            End Try
            'Filling common parameters from procedure
            If vProperties.Item("RefreshParameters").Value Then
                Try
                    asCommand.Parameters.Refresh()
                Catch ex As Exception
                    ParceError(SetParams, ex, "Ошибка получения описания параметров процедуры или команды TSQL. Имя процедуры (команда TSQL) [" & ProcedureName & "].", _
                               "Error obtaining collection of parameters from server. Procedure Name (TSQL command) [" & ProcedureName & "].", "ExecuteEx", False, True)
                    If Not KeepConnect And Not vTransactFlag Then Me.Clear()
                    Return False
                End Try
            End If


            If lAsyncRequest Then
                ' Returns at once; later steps and releasing the connection are not handled in
                ' this method.
                Me.ContinueAsync(SetParams, StepInProcess, asCommand)
                Return True
            Else
                ' A False result sets FatalError and abandons the remaining steps, while output
                ' already stored for earlier steps stays in SetParams.
                If ApplyParamsExecute(asCommand, DmPar.Value, SetParams, StepInProcess, False) = False Then 'User parameters or other stuff
                    SetParams.Add("FatalError", True)
                    If Not KeepConnect And Not vTransactFlag Then Me.Clear()
                    Return False
                End If
            End If

            ' Output parameters and recordsets are read back from SetParams under "OutputParams\n"
            ' and "Recordsets\n" after ApplyParamsExecute has run.
            If StepNotify Then 'Return values steps variable to main procedure
                Steps.Clear() 'Init variable whith steps

                'Add step description to parent object
                'Out params collection
                'RecordSet object
                'Messages oollection

                Steps.Add("StepComplete", StepInProcess)
                Steps.Add("StepParams", SetParams.FindEx("OutputParams\" & StepInProcess).Value)
                Steps.Add("StepRecordsets", SetParams.FindEx("Recordsets\" & StepInProcess).Value)
                Steps.Add("StepMessages", vMessagesCollection.Clone)

                ' The parent is notified once per completed step, in step order.
                SetEventFromParent("StepComplete", Steps)
            End If

            ' Messages are stored for every step whether or not StepNotify is set.
            SetParams.Find("Messages").Value.Add("Mes_" & StepInProcess, vMessagesCollection.Clone)

            StepInProcess += 1
        Next
        ' The success path releases a simple connection with DeactivateConnect, while error paths
        ' use Clear.
        If Not KeepConnect And Not vTransactFlag Then Me.DeactivateConnect()
        ' True only after every step has passed through ApplyParamsExecute without a False result.
        Return True
    End Function
    '---------------------------------------------
#End Region


End Class
