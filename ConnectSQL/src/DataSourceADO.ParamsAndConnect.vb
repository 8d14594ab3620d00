' Applies caller-supplied parameter values to an ADO command, executes it, and records output
' parameters, recordsets and timings into the SetParams collection. It also opens and closes the
' ADO connection held in asConnect. ApplyParamsExecute sends each parameter through CheckParams
' before running the command, then appends a "Time_N" entry to the Timers collection. OpenConnect
' first calls Clear when a connection already exists; DeactivateConnect closes and releases it.
' Failures go through ParceError, and vProperties("StopAnyError") decides whether a failure ends
' the run or is recorded and skipped.
Option Strict Off
Option Explicit On

Partial Public Class DataSourceADO
    Inherits DataSourceBase

#Region "Private Functions And Subs"
    ''' <summary>
    ''' Returns False only when assigning a value fails while StopAnyError is on. A Nothing
    ''' parameter, a successful assignment, or a failure with StopAnyError off all return True.
    ''' </summary>
    Private Function CheckParams(ByRef ComObject As Object, Param As Object, ByRef SetParams As Object) As Boolean
        Dim ExecText As String = ""
        Try
            ' CommandText is read only for the error messages; if it can't be read, ExecText stays
            ' empty.
            ExecText = ComObject.CommandText
        Catch ex As Exception

        End Try

        If IsNothing(Param) Then
            CheckParams = True
            Exit Function
        End If

        Try
            ' With RefreshParameters on, an existing command parameter is addressed by index when
            ' its name is numeric (name "2" gives Parameters(2)) and by name otherwise. With it
            ' off, a new parameter built from only the name and value is appended.
            If vProperties("RefreshParameters").Value Then
                If Not IsNumeric(Param.Name) Then
                    ComObject.Parameters(Param.Name).Value = Param.Value
                Else
                    ComObject.Parameters(CInt(Param.Name)).Value = Param.Value
                End If
            Else
                ComObject.Parameters.Append(ComObject.CreateParameter(Param.Name, , , , Param.Value))
            End If
        Catch ex As Exception
            ParceError(SetParams, ex, "Ошибка присвоения значения параметру. Исполняемая команда [" & ExecText & "], Имя (индекс) параметра [" & Param.Name & "].", "Error apply parameters value. Command text [" & ExecText & "], Parameter name (index) [" & Param.Name & "].", "CheckParams", False, False)
            If vProperties("StopAnyError").Value Then
                CheckParams = False
                Exit Function
            End If

            CheckParams = True
            Exit Function
        End Try

        CheckParams = True
    End Function

    Private Function ApplyParamsExecute(ByRef ComObj As Object, ByRef Params As Object, ByRef SetParams As Object, Optional ByVal StepN As Long = 0, Optional ByRef WithError As Boolean = False) As Boolean
        Dim PropCol As Object
        Dim Number As Long
        Dim Description As String
        Dim ExecText As String

        Dim lNoRecordsets As Boolean = False
        Dim dblExecTime As Double = 0
        Dim dblLoadTime As Double = 0
        Dim bRecordsetsStored As Boolean = False

        On Error Resume Next
        ' A per-step key such as "NoRecordsets\3" for step 3 overrides the general "NoRecordsets"
        ' key. Under Resume Next, if neither key exists, lNoRecordsets stays False.
        If IsNothing(SetParams.FindEx("NoRecordsets\" & StepN)) Then
            lNoRecordsets = SetParams.FindEx("NoRecordsets").Value
        Else
            lNoRecordsets = SetParams.FindEx("NoRecordsets\" & StepN).Value
        End If
        On Error GoTo ErrH

        ExecText = ComObj.CommandText

        If Not Params Is Nothing Then
            For Each PropCol In Params.PropCollection
                ' The function exits without assigning a result, so it returns False after
                ' FatalError is added.
                If CheckParams(ComObj, PropCol, SetParams) = False Then
                    SetParams.Add("FatalError", True)
                    Exit Function
                End If
            Next
        End If
        ' StartExecTime is the shared start point for both the execute and the load measurements
        ' below.
        StartExecTime = Now
        If lNoRecordsets Then
            ComObj.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            dblExecTime = New TimeSpan(Now.Ticks - StartExecTime.Ticks).TotalSeconds
            GetOutputParams(ComObj, SetParams)
            ' Each Timers entry is "exec|load|total" with three decimals: exec 1.25 gives
            ' "1.250|0.000|1.250" here, because this branch loads nothing.
            SetParams.Find("Timers").Value.Add("Time_" & StepN, dblExecTime.ToString("#0.000") & "|" & dblLoadTime.ToString("#0.000") & "|" & (dblLoadTime + dblExecTime).ToString("#0.000"))

            If vProperties("StoreTiming").Value Then
                Main.mdStoreMessageToLog("[ApplyParamsExecute] Data Source ADO [" & vObjectName & "]. Result No " & StepN & "." & vbCrLf &
                                    vbTab & "Execute Time: " & dblExecTime.ToString("#0.000") & " second;" & vbCrLf &
                                    vbTab & "Loading Time: " & dblLoadTime.ToString("#0.000") & " second;" & vbCrLf &
                                    vbTab & "Common  Time: " & (dblLoadTime + dblExecTime).ToString("#0.000") & " second.", -1)
            End If

            ApplyParamsExecute = True
            Exit Function
        Else
            Dim objSetResult As Object

            ' When ReadOnly is off, the command opens a client-side static recordset with batch
            ' optimistic locking. Otherwise it uses whatever Execute returns.
            If Not SetParams.Find("ReadOnly").Value Then
                objSetResult = CreateObject("ADODB.Recordset")
                objSetResult.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                objSetResult.CursorType = ADODB.CursorTypeEnum.adOpenStatic
                objSetResult.LockType = ADODB.LockTypeEnum.adLockBatchOptimistic
                objSetResult.Open(ComObj, , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockBatchOptimistic)
            Else
                objSetResult = ComObj.Execute
            End If

            dblExecTime = New TimeSpan(Now.Ticks - StartExecTime.Ticks).TotalSeconds

            GetOutputParams(ComObj, SetParams)

            ' Output parameters are collected before the recordsets are read.
            bRecordsetsStored = GetAllRecordsets(SetParams, objSetResult)

            ' Load time is total elapsed time minus execute time: 3.0 s elapsed with 1.25 s
            ' execute gives 1.75 s load.
            dblLoadTime = New TimeSpan(Now.Ticks - StartExecTime.Ticks).TotalSeconds - dblExecTime

            SetParams.Find("Timers").Value.Add("Time_" & StepN, dblExecTime.ToString("#0.000") & "|" & dblLoadTime.ToString("#0.000") & "|" & (dblLoadTime + dblExecTime).ToString("#0.000"))

            If vProperties("StoreTiming").Value Then
                Main.mdStoreMessageToLog("[ApplyParamsExecute] Data Source ADO [" & vObjectName & "]. Result No " & StepN & "." & vbCrLf &
                                    vbTab & "Execute Time: " & dblExecTime.ToString("#0.000") & " second;" & vbCrLf &
                                    vbTab & "Loading Time: " & dblLoadTime.ToString("#0.000") & " second;" & vbCrLf &
                                    vbTab & "Common  Time: " & (dblLoadTime + dblExecTime).ToString("#0.000") & " second.", -1)
            End If

            ' The step succeeds only when GetAllRecordsets reports that the recordsets were
            ' stored.
            ApplyParamsExecute = bRecordsetsStored
            Exit Function
        End If

        ApplyParamsExecute = True
        Exit Function

ErrH:
        Number = Err.Number
        Description = Err.Description

        ParceError(Nothing, Nothing, "Ошибка выполнения команды [" & ExecText & "]. Ошибка № " & Number & vbCrLf & Description, "Error Execute Command Text [" & ExecText & "]. Error number " & Number & vbCrLf & Description, "ApplyParamsExecute", False, True)
        ' The provider's error details from the command object are added to SetParams. WithError
        ' tells the caller this step failed even if True is returned.
        StoreErrorsByCommandObject(ComObj, SetParams)
        WithError = True
        ' With StopAnyError off, the error is stored in OutputParams as "ParSet_N" with a
        ' FatalError copy, and True is returned so later steps still run.
        If Not vProperties("StopAnyError").Value Then
            SetParams.Find("OutputParams").Value.Add("ParSet_" & StepN, Main.CommonObject.GetDMProperties)
            SetParams.Find("OutputParams").Value.NewItem.Value.Add("FatalError", vLastError.Clone)
        End If

        If Not vProperties("StopAnyError").Value Then
            ApplyParamsExecute = True
            Exit Function
        End If

        ApplyParamsExecute = False
        Exit Function
    End Function

    ''' <summary>
    ''' Takes Main's exec collection and adds a stored-procedure CommandType to it. Resume Next
    ''' means a failing Add still returns the collection.
    ''' </summary>
    Public Function GetExecCollection() As Object
        On Error Resume Next

        Dim Execs As Object = Main.GetExecCollection
        Execs.Add("CommandType", ADODB.CommandTypeEnum.adCmdStoredProc)

        GetExecCollection = Execs
    End Function

    Private Function OpenConnect() As Boolean
        On Error GoTo ErrH

        ' Clear runs before asConnect is replaced by a new object.
        If Not asConnect Is Nothing Then
            Clear()
        End If

        asConnect = CreateObject("ADODB.Connection")

        asConnect.ConnectionString = GetConnectionString()

        asConnect.CursorLocation = ADODB.CursorLocationEnum.adUseClient

        ' ADO measures both timeouts in seconds. ConnectionTimeout covers opening the connection
        ' and CommandTimeout covers commands run on it.
        asConnect.ConnectionTimeout = vProperties("ConnectionTimeOut").Value
        asConnect.CommandTimeout = vProperties("TimeOut").Value

        ' The isolation level and cursor location are set before Open, so they apply to this
        ' connection from the start.
        asConnect.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
        asConnect.Open()

        OpenConnect = True
        Exit Function
ErrH:
        Dim Number As Long = Err.Number
        Dim Description As String = Err.Description

        ' The error is reported and False is returned; asConnect keeps the unopened object.
        ParceError(Nothing, Nothing, "Ошибка установления соединения с БД. Ошибка № " & Number & vbCrLf & Description, "Error open connection object. Error number " & Number & vbCrLf & Description, "OpenConnect", False, False)

        OpenConnect = False
    End Function

    ''' <summary>
    ''' The attribute lets a corrupted-state exception raised by COM during Close or release reach
    ''' the Resume Next handler instead of bypassing it.
    ''' </summary>
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions>
    Private Function DeactivateConnect() As Boolean
        On Error Resume Next

        If IsNothing(asConnect) Then
            DeactivateConnect = True
            Exit Function
        End If

        asConnect.Close()
        ' FinalReleaseComObject drops the runtime wrapper's references to the connection. Setting
        ' asConnect to Nothing makes a later call return True at once.
        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(asConnect)
        asConnect = Nothing
        DeactivateConnect = True
    End Function

#End Region

End Class
