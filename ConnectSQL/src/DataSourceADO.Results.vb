' Gathers the results of an executed ADO command into the SetParams property collection: output
' parameters under "OutputParams", open recordsets under "Recordsets" and provider errors under
' "Errors". Each call appends one entry keyed by that collection's count plus one, so repeated
' calls add entries rather than replace them. Errors are absorbed by On Error handlers instead of
' reaching the caller.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Runtime.ExceptionServices
Imports System.Data.SqlClient
Imports System.Security.Permissions
Imports System.ComponentModel

Partial Public Class DataSourceADO
        Inherits DataSourceBase
    Implements IDisposable

#Region "Private Sub and Functions"

    Private Function GetOutputParams(
                                ByRef ComObj As Object,
                                ByRef SetParams As Object) As Boolean
        ' A failure at any step skips only that step, so a partly filled parameter set can still
        ' be appended.
        On Error Resume Next

        Dim DMParam As Object = CommonObject.GetDMProperties

        For Each objParam As Object In ComObj.Parameters

            DMParam.Add(objParam.Name, objParam.Value)
        Next

        ' With two sets already present, the new key is "ParSet_3".
        SetParams.Find("OutputParams").Value.Add("ParSet_" & SetParams.Find("OutputParams").Value.Count + 1, DMParam)
    End Function


    <HandleProcessCorruptedStateExceptions()>
    Private Function GetAllRecordsets(ByRef SetParams As Object,
                                               ByRef InRec As Object) As Boolean
        '¦ Get count recordsets
        Dim lErNum As Long
        Dim sErDescr As String
        Dim numRS As Long = 0

        On Error GoTo ErrHandlerExec

        Dim strQuery As String = TryCast(SetParams.Find("CommandText").Value, String)
        Dim vSet As Object = CommonObject.GetDMProperties

        ' Находим все Recordsets
        Do While Not IsNothing(InRec)
            ' Closed recordsets, such as those ADO returns for statements without rows, are
            ' skipped, and numRS grows only for open ones so keys run without gaps from "Rec_0".
            If InRec.State = ADODB.ObjectStateEnum.adStateOpen Then
                vSet.Add("Rec_" & numRS, InRec)
                numRS += 1
            End If

            ' The loop ends when NextRecordset returns Nothing.
            InRec = InRec.NextRecordset
        Loop

' Reached normally or through Resume after an error, so recordsets gathered before a failure are
' still stored and the function returns True.
ErrHandler:
        On Error Resume Next
        For Each c As Object In vSet.PropCollection
            c.Value.ActiveConnection = Nothing
        Next

        SetParams.Find("Recordsets").Value.Add("RecSet_" & SetParams.Find("Recordsets").Value.Count + 1, vSet)

        GetAllRecordsets = True
        Exit Function
ErrHandlerExec:
        lErNum = Err.Number
        sErDescr = Err.Description

        ParceError(SetParams,
                           Nothing,
                           "Ошибка выполнения команды [" & strQuery & "]. Ошибка № " & lErNum & vbCrLf & sErDescr,
                           "Error Execute Command Text [" & strQuery & "]. Error number " & lErNum & vbCrLf & sErDescr,
                           "GetAllRecordsets",
                           False,
                           True)

        ' Errors are read from the connection of the recordset that was current when the failure
        ' happened.
        StoreErrorsByConnectionObject(InRec.ActiveConnection, SetParams)
        Resume ErrHandler
    End Function
    <HandleProcessCorruptedStateExceptions()>
    Private Sub StoreErrorsByConnectionObject(
                                         ByVal ComObj As Object,
                                         ByVal SetParams As Object)
        On Error GoTo ErrHandler

        If ComObj Is Nothing Then Exit Sub

        ComObj.Errors.Refresh()

        Dim lCount As Long = ComObj.Errors.Count

        ' Ошибок нет, выходим
        If lCount <= 1 Then
            Exit Sub
        Else
            ' A culture such as "ru-RU" selects the Russian header.
            If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper().StartsWith("RU") Then
                mdStoreMessageToLog("[DataSourceADO.StoreErrorsByConnectionObject] Коллекция ошибок:", -1)
            Else
                mdStoreMessageToLog("[DataSourceADO.StoreErrorsByConnectionObject] Errors Collection:", -1)
            End If
        End If

        For lLoop As Long = 0 To lCount - 1
            mdStoreErrorToLog(ComObj.Errors(lLoop).Number, "Source: " & ComObj.Errors(lLoop).Source & "; SQLState: " & ComObj.Errors(lLoop).SQLState & "; " & ComObj.Errors(lLoop).Description, -1)
            vLastError.Find("Err.Number").Value = ComObj.Errors(lLoop).Number
            vLastError.Find("Err.Description").Value = ComObj.Errors(lLoop).Description

            If Not SetParams Is Nothing Then
                SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone)
            End If
        Next

        Exit Sub

ErrHandler:
        ' Failures while reading the errors are cleared here, so this routine does not raise into
        ' its caller.
        Err.Clear()
        Exit Sub
    End Sub

#End Region

End Class
