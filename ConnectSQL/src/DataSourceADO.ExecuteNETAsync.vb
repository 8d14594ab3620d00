' Runs one or more ADO command executions described by a late-bound settings object, one per entry
' in its "Parameters" collection. Global options are read first, the command text is checked, and
' a connection is opened unless an open one is kept by a transaction or the permanent-connect
' option. A single ADODB.Command is then configured for each set using position-indexed overrides,
' can refresh its parameters from the server on a worker thread, and is passed to
' ApplyParamsExecuteAsync. The method shares asConnect, asCommand, vProperties, vAsPause and
' vMessagesCollection with the rest of the class.
Imports System.Drawing.Color
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Collections.ObjectModel
Imports System.Threading.Tasks
Imports Npgsql

Partial Public Class DataSourceADO
    Inherits DataSourceBase

    ''' <summary>
    ''' Refreshes the command's parameters from the server; errors reach the caller.
    ''' </summary>
    Private Sub ReadParamsFromServer()
        ' Runs inside Task.Run from ExecuteNETAsync, after CommandText, CommandType and
        ' ActiveConnection have been set, because ADO needs these to ask the provider for the
        ' parameter list.
        asCommand.Parameters.Refresh()
    End Sub

    ''' <summary>
    ''' On .NET Framework this lets the Catch blocks below also catch corrupted-state exceptions,
    ''' such as access violations that COM calls can raise.
    ''' </summary>
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions>
    Public Async Function ExecuteNETAsync(ByVal SetParams As Object) As Task(Of Boolean)

        Dim NewParams As Object
        ' One-based index of the current parameter set; it builds the "\i" suffix for FindEx keys,
        ' AsNumExec and the "Mes_i" message key.
        Dim i As Integer = 1
        Dim ProcName As String = ""
        ' Written inside the Task.Run lambda and read after the await to see whether a pause was
        ' requested during the parameter refresh.
        Dim blBreak As Boolean = False

        Dim blNoRecordset As Boolean = False
        Dim blROnly As Boolean = False
        ' Together with vTransactFlag, this decides whether an already open connection is reused
        ' and whether the connection is left open on exit.
        Dim blKeepConnected As Boolean = False
        Dim blNotifyStep As Boolean = False
        ' adCmdStoredProc is used when no CommandType option is given.
        Dim iCommandType As Integer = ADODB.CommandTypeEnum.adCmdStoredProc

        NewParams = SetParams
        ' Resets the pause flag so that a pause requested during an earlier run does not stop this
        ' one.
        vAsPause.Flag.Value = False

        ' Each option is read in its own Try block, so a missing key, where Find returns Nothing
        ' and .Value throws, leaves the default False.
        Try
            blNoRecordset = CBool(NewParams.Find("NoRecordsets").Value)
        Catch ex As Exception
        End Try
        Try
            blROnly = CBool(NewParams.Find("ReadOnly").Value)
        Catch ex As Exception
        End Try
        Try
            If Not NewParams.Find("PermanentConnect") Is Nothing Then blKeepConnected = CBool(NewParams.Find("PermanentConnect").Value)
        Catch ex As Exception
        End Try
        Try
            If Not NewParams.Find("StepNotify") Is Nothing Then blNotifyStep = CBool(NewParams.Find("StepNotify").Value)
        Catch ex As Exception
        End Try
        Try
            If Not NewParams.Find("NoRecordsets") Is Nothing Then blNoRecordset = CBool(NewParams.Find("NoRecordsets").Value)
        Catch ex As Exception
        End Try
        Try
            ' Stored in vProperties because that is the flag tested before each set runs; a
            ' per-set "Parameters.Refresh\i" value can override it later.
            If Not NewParams.Find("Parameters.Refresh") Is Nothing Then vProperties.Item("RefreshParameters").Value = NewParams.Find("Parameters.Refresh").Value
        Catch ex As Exception
        End Try

        Try
            If IsNothing(NewParams.Find("CommandText")) Then
                ParceError(NewParams, Nothing, "Ошибка выполнения процедуры или TSQL команды." & vbNewLine & "Отсутствует имя процедуры или текст команда.", "Error execute procedure or TSQL command." & vbNewLine & "Procedure name or command text is absent.", "ExecuteNETAsync", False, True)
                asExecute = False
                Return False
            Else
                ' If "CommandText\1" exists, the loop takes the text from the per-set keys, so the
                ' empty-text check here applies only to the single top-level CommandText.
                If IsNothing(NewParams.FindEx("CommandText\1")) Then
                    If Len(NewParams.Find("CommandText").Value) = 0 Then
                        ParceError(NewParams, Nothing, "Ошибка выполнения процедуры или TSQL команды." & vbNewLine & "Не введено имя процедуры или текст команда.", "Error execute procedure or TSQL command." & vbNewLine & "Procedure name or command text is empty.", "ExecuteNETAsync", False, True)
                        asExecute = False
                        Return False
                    Else
                        ProcName = CStr(NewParams.Find("CommandText").Value)
                    End If
                End If
            End If
        Catch ex As Exception
            ParceError(NewParams, ex, "Ошибка контроля наличия имени процедуры или TSQL команды.", "Error check procedure name or TSQL command.", "ExecuteNETAsync", False, True)
            asExecute = False
            Return False
        End Try

        Main.CommonObject.GetDMProperties()

        Try
            ' A "CommandType\1" value takes precedence over the top-level CommandType; if neither
            ' key exists, the exception is swallowed and adCmdStoredProc stays.
            If IsNothing(NewParams.FindEx("CommandType\1")) Then
                iCommandType = CInt(NewParams.Find("CommandType").Value)
            Else
                iCommandType = CInt(NewParams.FindEx("CommandType\1").Value)
            End If
        Catch ex As Exception
        End Try

        Try
            ' With a transaction or a permanent connection, the connection is opened only when
            ' asConnect is Nothing or closed; otherwise a connection is opened for every call.
            If vTransactFlag Or blKeepConnected Then
                If IsNothing(asConnect) Then
                    If Not Await OpenConnectAsync() Then
                        ' Appends a copy of vLastError under the next key, for example "Err_3"
                        ' when Errors already holds two entries, and marks the result with
                        ' FatalError.
                        NewParams.Find("Errors").Value.Add("Err_" & (NewParams.Find("Errors").Value.Count + 1), vLastError.Clone)
                        NewParams.Add("FatalError", True)
                        Clear()
                        Return False
                    End If

                ElseIf asConnect.State = ADODB.ObjectStateEnum.adStateClosed Then
                    If Not Await OpenConnectAsync() Then
                        NewParams.Find("Errors").Value.Add("Err_" & (NewParams.Find("Errors").Value.Count + 1), vLastError.Clone)
                        NewParams.Add("FatalError", True)
                        Clear()
                        Return False
                    End If
                End If
            Else
                If Not Await OpenConnectAsync() Then
                    NewParams.Find("Errors").Value.Add("Err_" & (NewParams.Find("Errors").Value.Count + 1), vLastError.Clone)
                    NewParams.Add("FatalError", True)
                    Clear()
                    Return False
                End If
            End If
        Catch ex As Exception
            ParceError(NewParams, ex, "Ошибка активизации объекта коннекта.", "Error create connections object.", "ExecuteNETAsync", False, True)
            asExecute = False
            Return False
        End Try

        Try
            ' This one command object is reused for every parameter set, and its timeout comes
            ' from the "TimeOut" property.
            asCommand = CreateObject("ADODB.Command")
            asCommand.CommandTimeout = vProperties.Item("TimeOut").Value
            asCommand.ActiveConnection = asConnect
        Catch ex As Exception
            ParceError(NewParams, ex, "Ошибка создания объекта выполнения процедуры или TSQL команды. Имя процедуры (TSQL команда) [" & ProcName & "].", "Error create command object. Procedure name (TSQL command) [" & ProcName & "].", "ExecuteNETAsync", False, True)
            ' The connection is cleared only when neither a transaction nor the permanent-connect
            ' option needs it afterwards.
            If Not blKeepConnected And Not vTransactFlag Then Clear()
            asExecute = False
            Return False
        End Try

        ' With no parameter sets given, a single "Set_1" set is built from GetDMProperties so the
        ' loop still runs once.
        If NewParams.Find("Parameters").Value.Count = 0 Then
            NewParams.Find("Parameters").Value.Add("Set_1", Main.CommonObject.GetDMProperties)
        End If

        For Each Param In NewParams.Find("Parameters").Value.PropCollection
            AsNumExec = i
            ' Clearing here means the clone added to Messages after this set holds only what was
            ' gathered for this set.
            vMessagesCollection.Clear()

            Dim blNoRS As Boolean
            Try
                blNoRS = CBool(NewParams.FindEx("NoRecordset\" & CStr(i)).Value)
            Catch ex As Exception
            End Try
            Dim blAsync As Boolean
            Try
                blAsync = CBool(NewParams.FindEx("AsyncExecute\" & CStr(i)).Value)
            Catch ex As Exception
            End Try
            Try
                blNoRS = CBool(NewParams.FindEx("NoRecordset\" & CStr(i)).Value)
            Catch ex As Exception
            End Try
            Dim blRO As Boolean
            Try
                blRO = CBool(NewParams.FindEx("ReadOnly\" & CStr(i)).Value)
            Catch ex As Exception
            End Try

            Try
                ' A missing per-set key leaves the earlier value, so set 2 without "CommandText\2"
                ' runs set 1's text again.
                ProcName = NewParams.FindEx("CommandText\" & CStr(i)).Value
            Catch ex As Exception
            End Try
            Try
                iCommandType = CInt(NewParams.FindEx("CommandType\" & CStr(i)).Value)
            Catch ex As Exception
            End Try
            Try
                ' The refresh flag carries over between sets in the same way when
                ' "Parameters.Refresh\i" is missing.
                vProperties.Item("RefreshParameters").Value = NewParams.FindEx("Parameters.Refresh\" & CStr(i)).Value
            Catch ex As Exception
            End Try

            Try
                asCommand.CommandText = ProcName
                asCommand.CommandType = iCommandType
            Catch ex As Exception
                ParceError(NewParams, ex, "Некорректные параметры вызова процедуры или команды TSQ. Имя процедуры (команда TSQL) [" & ProcName & "].", "Parameters of executing procedure or TSQL command is incorrect. Procedure Name (TSQL command) [" & ProcName & "].", "ExecuteNETAsync", False, True)
                If Not blKeepConnected And Not vTransactFlag Then Clear()
                asExecute = False
                Return False
            End Try

            If vProperties.Item("RefreshParameters").Value Then
                Try
                    ' The blocking ADO refresh runs on a thread-pool thread so the caller is not
                    ' blocked, and the pause flag is read right after the refresh.
                    Await Task.Run(Sub()
                                       ReadParamsFromServer()
                                       blBreak = vAsPause.Flag.Value
                                   End Sub)
                    ' A pause stops the run with False and records no error, unlike the other
                    ' failure paths.
                    If blBreak Then
                        If Not blKeepConnected And Not vTransactFlag Then Clear()
                        asExecute = False
                        Return False
                    End If
                Catch ex As Exception
                    ParceError(NewParams, ex, "Ошибка получения описания параметров процедуры или команды TSQL. Имя процедуры (команда TSQL) [" & ProcName & "].", "Error obtaining collection of parameters from server. Procedure Name (TSQL command) [" & ProcName & "].", "ExecuteNETAsync", False, True)
                    If Not blKeepConnected And Not vTransactFlag Then Clear()
                    asExecute = False
                    Return False
                End Try
            End If

            ' Receives this set's values, the whole settings object for error reporting, and the
            ' index i, so it can resolve "\i"-suffixed options.
            Dim ExecuteFlag As Boolean = Await ApplyParamsExecuteAsync(asCommand, Param.Value, NewParams, i)

            If Not ExecuteFlag Then
                If Not blKeepConnected And Not vTransactFlag Then Clear()
                asExecute = False
                Return False
            End If

            NewParams.Find("Messages").Value.Add("Mes_" & CStr(i), vMessagesCollection.Clone())

            i += 1
        Next
        ' On success the connection is deactivated rather than cleared, and only when no
        ' transaction or permanent connection keeps it open.
        If Not blKeepConnected And Not vTransactFlag Then DeactivateConnect()
        asExecute = False
        Return True

    End Function

End Class
