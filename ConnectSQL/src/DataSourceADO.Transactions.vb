' Manages transactions on the shared ADO connection asConnect and times operations in DateTime
' ticks. StartTransact and StartTransactEx open the connection when it is missing or closed, set
' the isolation level, call BeginTrans, then record vTransactFlag and vTransLevel. CommitTransact
' and RollBackTransact end the transaction and reset those two fields to read-uncommitted.
' Failures go to ParceError with Russian and English texts. StoreErrorsByCommandObject copies a
' command's provider errors into the log, into vLastError and, optionally, into a caller's Errors
' collection.
Partial Public Class DataSourceADO
    Inherits DataSourceBase

#Region "TransactionMetods"
    ' Метод обработки коллекции ошибок после выполнения операции на объектах  Command или Connection
    Private Sub StoreErrorsByCommandObject(ComObj As Object, SetParams As Object)
        ' Any failure while reading the error collection jumps to TrapError and is cleared, so
        ' logging never raises to the caller.
        On Error GoTo TrapError

        Dim ii As Long, lCount As Long

        If ComObj Is Nothing Then Exit Sub
        ' ComObj is late-bound and its errors are reached only through ActiveConnection, so an
        ' object without a connection yields nothing.
        If ComObj.ActiveConnection Is Nothing Then Exit Sub

        lCount = ComObj.ActiveConnection.Errors.Count

        ' Обработка коллекции ошибок
        If lCount > 1 Then
            ' The header language follows the thread culture: "ru-RU" upper-cased starts with "RU"
            ' and gets the Russian header, while "en-US" gets the English one.
            If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper().StartsWith("RU") Then
                mdStoreMessageToLog("[DataSourceADO.StoreErrorsByCommandObject] Коллекция ошибок:", -1)
            Else
                mdStoreMessageToLog("[DataSourceADO.StoreErrorsByCommandObject] Errors Collection:", -1)
            End If

            ' The ADO Errors collection is indexed from zero.
            For ii = 0 To lCount - 1
                mdStoreErrorToLog(ComObj.ActiveConnection.Errors(ii).Number, _
                                "Source: " & ComObj.ActiveConnection.Errors(ii).Source & "; SQLState: " & ComObj.ActiveConnection.Errors(ii).SQLState & "; " & ComObj.ActiveConnection.Errors(ii).Description, _
                                -1)

                ' Сохранение ошибок в вспомогательном классе
                vLastError.Find("Err.Number").Value = ComObj.ActiveConnection.Errors(ii).Number
                ' vLastError is overwritten on each pass, so after the loop it holds the last
                ' error of the collection.
                vLastError.Find("Err.Description").Value = ComObj.ActiveConnection.Errors(ii).Description

                If Not SetParams Is Nothing Then
                    ' The key comes from the current count, so with two entries already present
                    ' the next key is "Err_3". The stored value is vLastError.Clone, taken after
                    ' this error's fields are set.
                    SetParams.Find("Errors").Value.Add("Err_" & (SetParams.Find("Errors").Value.Count + 1), vLastError.Clone)
                End If
            Next ii
        End If

        Exit Sub
    TrapError:
        ' Clearing Err leaves no pending error visible to the caller.
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Начать транзакцию
    ''' </summary>
    Public Function StartTransact() As Boolean
        On Error GoTo TrapError

        ' A missing connection object and a closed connection both go through OpenConnect. If it
        ' fails, False is returned and no transaction begins.
        If IsNothing(asConnect) Then
            ' Если соединение не установлено, то открываем его
            If Not OpenConnect() Then
                StartTransact = False
                Exit Function
            End If
        ElseIf asConnect.State = ADODB.ObjectStateEnum.adStateClosed Then
            ' Если соединение находится в закрытом состоянии, то открываем его
            If Not OpenConnect() Then
                StartTransact = False
                Exit Function
            End If
        End If

        ' ADO applies IsolationLevel to transactions begun afterward, so it must be set before
        ' BeginTrans.
        asConnect.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted

        asConnect.BeginTrans()

        vTransactFlag = True
        ' The level is read back from the connection rather than copied from the constant, so it
        ' holds whatever the provider kept.
        vTransLevel = asConnect.IsolationLevel

        Return True

' After ParceError the function ends without assignment and returns the default False.
TrapError:
        Dim errorNumber As Long = Err.Number
        Dim errorDescription As String = Err.Description
        ParceError(Nothing, Nothing, "Ошибка начала транзакции. Ошибка № " & errorNumber & vbNewLine & errorDescription, "Error begin transaction. Error number " & errorNumber & vbNewLine & errorDescription, "StartTransact", False, False)
    End Function

    ''' <summary>
    ''' Начать транзакцию
    ''' </summary>
    ''' <param name="TransLevel">Режим транзакции при необходимости</param>
    Public Function StartTransactEx(TransLevel As Long) As Boolean
        On Error GoTo TrapError

        If IsNothing(asConnect) Then
            ' Если соединение не установлено, то открываем его
            If Not OpenConnect() Then
                StartTransactEx = False
                Exit Function
            End If

        ElseIf asConnect.State = ADODB.ObjectStateEnum.adStateClosed Then
            ' Если cоединение находится в закрытом состоянии, то открываем его
            If Not OpenConnect() Then
                StartTransactEx = False
                Exit Function
            End If
        End If

        ' TransLevel is assigned directly, so the caller must pass an ADODB.IsolationLevelEnum
        ' value.
        asConnect.IsolationLevel = TransLevel

        asConnect.BeginTrans()

        vTransactFlag = True
        vTransLevel = asConnect.IsolationLevel

        Return True
TrapError:
        Dim errorNumber As Long = Err.Number
        Dim errorDescription As String = Err.Description
        ParceError(Nothing, Nothing, "Ошибка начала транзакции. Ошибка № " & errorNumber & vbNewLine & errorDescription, "Error begin transaction. Error number " & errorNumber & vbNewLine & errorDescription, "StartTransactEx", False, False)
    End Function

    ''' <summary>
    ''' Откатить транзакцию 
    ''' </summary>
    Public Function RollBackTransact() As Boolean
        On Error GoTo TrapError

        ' No state check is made here. If asConnect is Nothing or no transaction is active, the
        ' handler reports the error and returns False.
        asConnect.RollbackTrans()

        RollBackTransact = True

        vTransactFlag = False
        ' The state is reset only after a successful rollback. On error, vTransactFlag and
        ' vTransLevel stay as they were.
        vTransLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted ' Значение по умолчанию

        Exit Function
TrapError:
        Dim errorNumber As Long = Err.Number
        Dim errorDescription As String = Err.Description
        ParceError(Nothing, Nothing, "Ошибка отката транзакции. Ошибка № " & errorNumber & vbNewLine & errorDescription, "Error rollback transaction. Error number " & errorNumber & vbNewLine & errorDescription, "RollBackTransact", False, False)

        RollBackTransact = False
    End Function

    ''' <summary>
    ''' Подтвердить транзакцию
    ''' </summary>
    Public Function CommitTransact() As Boolean
        On Error GoTo TrapError

        asConnect.CommitTrans()

        ' As with rollback, the state is reset only when CommitTrans succeeds.
        vTransactFlag = False
        vTransLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted ' Значение по умолчанию

        CommitTransact = True
        Exit Function
TrapError:
        Dim errorNumber As Long = Err.Number
        Dim errorDescription As String = Err.Description
        ParceError(Nothing, Nothing, "Ошибка подтверждения транзакции. Ошибка № " & errorNumber & vbNewLine & errorDescription, "Error commit transaction. Error number " & errorNumber & vbNewLine & errorDescription, "CommitTransact", False, False)

        CommitTransact = False
    End Function

#End Region

#Region "FuncTimer"
    ''' <summary>
    ''' Возвращает DateTime.Now в тиках
    ''' </summary>
    Public Function GetTicsCount() As Double
        ' Ticks are 100-nanosecond units, so one second equals 10,000,000 ticks.
        GetTicsCount = DateTime.Now.Ticks
    End Function

    ''' <summary>
    ''' Возвращает величину интервала в секундах
    ''' </summary>
    ''' <param name="StartTickCount">Метка начала интервала</param>
    ''' <param name="EndTickCount">Метка конца интервала, если интервал не указан то берется значение DateTime.Now</param>
    Public Function GetSecondCount(StartTickCount As Double, Optional EndTickCount As Double = -1) As Double
        ' The default of -1, or any end value that is not positive, means the current time is
        ' used. A start 10,000,000 ticks before the end gives 1.0 second.
        If EndTickCount > 0 Then
            Return (New TimeSpan(CLng(EndTickCount - StartTickCount))).TotalSeconds
        Else
            Return (New TimeSpan(CLng(DateTime.Now.Ticks - StartTickCount))).TotalSeconds
        End If
    End Function
#End Region

End Class
