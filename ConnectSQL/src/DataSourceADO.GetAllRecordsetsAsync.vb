' Gathers every result set an ADO command returned into one property collection and appends it to
' the caller's "Recordsets" parameter. It walks the chain with NextRecordset, keeps the open ones,
' then detaches each from its connection. An error reports the command text and ends the walk, but
' what was gathered is still stored.
Imports System.Runtime.CompilerServices
Imports System.Runtime.ExceptionServices
Imports System.Runtime.InteropServices

Partial Public Class DataSourceADO
    Inherits DataSourceBase
    Implements IDisposable

#Region "Public Methods"

#Region "Get All Recordsets"
    ''' <summary>
    ''' Заполнение всех наборов из командной строки в коллекцию наборов данных
    ''' </summary>
    <HandleProcessCorruptedStateExceptions>
    Private Async Function GetAllRecordsetsAsync(SetParams, InRec) As Task(Of Boolean)
        ' Заполнение всех наборов из командной строки
        Dim RecordSet As Object = InRec
        ' Цикл по количеству передаваемых наборов
        Dim numRS As Long = 0
        Dim VCommand As String = TryCast(SetParams.Find("CommandText").Value, String)
        Dim Params As Object = CommonObject.GetDMProperties
        While Not IsNothing(RecordSet)
            Try
                ' Closed recordsets are skipped without advancing the counter, so keys stay
                ' contiguous: open, closed, open gives Rec_0 and Rec_1.
                If RecordSet.State = ADODB.ObjectStateEnum.adStateOpen Then
                    Params.Add("Rec_" & CStr(numRS), RecordSet)
                    numRS = numRS + 1
                End If
                ' ADO returns Nothing after the last result set, which ends the loop; the blocking
                ' call runs on the thread pool.
                RecordSet = Await Task.Run(Function() RecordSet.NextRecordset)
            Catch ex As Exception
                ParceError(SetParams, ex, "Ошибка выполнения команды [" & VCommand & "]." & vbCrLf, "Error Execute Command Text [" & VCommand & "]." & vbCrLf, "GetAllRecordsetsAsync", False, True)
                StoreErrorsByConnectionObject(RecordSet.ActiveConnection, SetParams)
                Exit While
            End Try
        End While
        ' Возвращение параетров доступа из коллекции
        For Each PK As Object In Params.PropCollection
            Try
                ' Setting ActiveConnection to Nothing disconnects each kept recordset; a failure
                ' here is only logged and the remaining recordsets are still processed.
                PK.Value.ActiveConnection = Nothing
            Catch ex As Exception
                mdStoreMessageToLog("[GetAllRecordsetsAsync] ActiveConnection = Nothing " & ex.Message, -1)
            End Try
        Next
        Try
            ' The key is one past the current count, so two stored collections give RecSet_3; a
            ' failure here makes the function return False.
            SetParams.Find("Recordsets").Value.Add("RecSet_" & (SetParams.Find("Recordsets").Value.Count + 1), Params)
        Catch exc As Exception
            Return False
        End Try
        Return True
    End Function
#End Region


#End Region

End Class
