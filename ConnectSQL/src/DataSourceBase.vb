' Provides a COM-visible base for data-source objects, keeping an error record, a link to a parent
' object and a table of named settings. Errors pass into ParceError, which fills vLastError from a
' SQL Server, PostgreSQL or other exception and logs it through WriteError. ParceError then
' appends a Clone of the record to the caller's parameter set and can announce ExecuteComplete to
' the parent through SetEventFromParent. The constructor must run first because it adds the two
' keys that ParceError and WriteError look up.
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports Npgsql
Imports System.Threading
Imports System.Runtime.ExceptionServices

<ComVisible(True)> _
Public MustInherit Class DataSourceBase
    Implements IDisposable

    Protected vParent As Object = Nothing
    Protected vExecute As Boolean = False
    Protected vLastError As Object = Nothing
    Protected vCancel As Boolean = False
    Protected asExecute As Boolean = False
    Protected vObjectName As String = "DataSourceBase"
    Protected vExecResult As Object = Nothing
    Protected vTransactFlag As Boolean = False
    Protected vTransLevel As Integer = 0
    Protected vMessagesCollection As Object
    Protected asResult As Object = Nothing
    Protected StartExecTime As Date = Date.Now
    Protected vObjectTypeName As String = "DataSourceBase"

    ''' <summary>
    ''' Adds "Err.Number" and "Err.Description" to vLastError, since every Find in ParceError and
    ''' WriteError uses these exact keys.
    ''' </summary>
    Public Sub New(ByVal mObjectTypeName As Object)
        vObjectTypeName = mObjectTypeName
        vObjectName = mObjectTypeName
        vMessagesCollection = CommonObject.GetDMProperties
        vLastError = CommonObject.GetDMProperties
        vLastError.Add("Err.Number", 0)
        vLastError.Add("Err.Description", "")
    End Sub


    ''' <summary>
    ''' Returns False with no parent. Otherwise it wraps the event name and parameters in one detail
    ''' object, hands it to the parent's late-bound ObjectsEvents and passes the wrapper back
    ''' through the ByRef argument.
    ''' </summary>
    Protected Function SetEventFromParent(ByVal EventName As String, ByRef EventParams As Object) As Boolean
        ' Any error, including one raised by the parent's handler, is skipped, so the function
        ' still reaches Return True.
        On Error Resume Next
        If vParent Is Nothing Then Return False
        Dim EventDetail As Object = CommonObject.GetDMProperties
        EventDetail.Add("EventName", EventName)
        EventDetail.Add("Parameters", EventParams)
        vParent.ObjectsEvents(vObjectName, EventDetail)
        EventParams = EventDetail
        Return True
    End Function
    <HandleProcessCorruptedStateExceptions> _
    Protected Sub ParceError(ByVal SetParams As Object, ByVal ex As Exception, ByVal RuPrefix As String, ByVal EnPrefix As String, Optional ByVal SourceName As String = "", Optional ByVal ExecComp As Boolean = True, Optional ByVal FatalError As Boolean = True)
        On Error Resume Next
        If IsNothing(ex) Then
            vLastError.Find("Err.Number").Value = -2
            ' Text language follows the thread culture, so a name such as "ru-RU" upper-cased to
            ' "RU-RU" selects the Russian prefix and any other culture the English one.
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                vLastError.Find("Err.Description").Value = RuPrefix

            Else
                vLastError.Find("Err.Description").Value = EnPrefix
            End If
        ElseIf Not IsNothing(TryCast(ex, SqlException)) Then
            ' Each SqlError overwrites the record, is logged and is appended to Errors under
            ' "Err_" plus count+1; with two entries already present, the next key is "Err_3".
            For Each sqlErr As SqlError In DirectCast(ex, SqlException).Errors

                vLastError.Find("Err.Number").Value = sqlErr.Number
                If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    vLastError.Find("Err.Description").Value = RuPrefix & vbCrLf & "Имя процедуры [" & sqlErr.Procedure & "]; строка " & sqlErr.LineNumber & "; описание " & sqlErr.Message
                Else
                    vLastError.Find("Err.Description").Value = EnPrefix & vbCrLf & "Procedure name [" & sqlErr.Procedure & "]; line number " & sqlErr.LineNumber & "; message" & sqlErr.Message
                End If
                If IsNothing(SetParams) = False Then
                    SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone)
                End If
                WriteError(SourceName)

            Next
            vLastError.Find("Err.Number").Value = -2
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                vLastError.Find("Err.Description").Value = RuPrefix & vbCrLf & ex.Message

            Else
                vLastError.Find("Err.Description").Value = EnPrefix & vbCrLf & ex.Message
            End If

        ElseIf Not IsNothing(TryCast(ex, NpgsqlException)) Then
            With DirectCast(ex, NpgsqlException)

                ' Only one entry is built for PostgreSQL, with the exception's ErrorCode used as
                ' the number.
                vLastError.Find("Err.Number").Value = .ErrorCode
                If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    vLastError.Find("Err.Description").Value = RuPrefix & vbCrLf & "Код ошибки [" & .ErrorCode & "]; описание " & .Message
                Else
                    vLastError.Find("Err.Description").Value = EnPrefix & vbCrLf & "Error code [" & .ErrorCode & "]; message" & .Message
                End If
            End With
        Else
            ' Any other exception gets number -2 plus its message.
            vLastError.Find("Err.Number").Value = -2
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                vLastError.Find("Err.Description").Value = RuPrefix & vbCrLf & ex.Message
            Else
                vLastError.Find("Err.Description").Value = EnPrefix & vbCrLf & ex.Message
            End If
        End If
        WriteError(SourceName)
        ' Without a parameter set, the error is only logged, and no FatalError flag or event
        ' follows.
        If IsNothing(SetParams) = True Then Exit Sub
        SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone)
        If FatalError Then SetParams.Add("FatalError", True)
        If ExecComp Then
            SetEventFromParent("ExecuteComplete", SetParams)
        End If

    End Sub

    Protected Sub WriteError(Optional ByVal SourceName As String = "")
        On Error Resume Next
        ' The log text is "[" + type + "." + (source + ".") + name + "]." followed by a newline
        ' and the description. With type "X", source "Run" and name "X" it starts "[X.Run.X].";
        ' with an empty source it starts "[X.X].".
        mdStoreErrorToLog(vLastError.Find("Err.Number").Value, CStr(IIf(SourceName.Length > 0, "[" & vObjectTypeName & "." & SourceName & ".", "[" & vObjectTypeName & ".") & vObjectName & "]." & vbCrLf & vLastError.Find("Err.Description").Value), -1)
    End Sub

#Region "Реализация IDisposable"
    <HandleProcessCorruptedStateExceptions> _
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        ' vExecResult and asResult start as Nothing, so their Clear and release calls can fail.
        ' Resume Next keeps those failures from stopping the remaining steps.
        On Error Resume Next
        vParent = Nothing
        vMessagesCollection.Clear()
        vLastError.Clear()
        vExecResult.Clear()
        asResult.Clear()
        Marshal.FinalReleaseComObject(vMessagesCollection)
        vMessagesCollection = Nothing
        Marshal.FinalReleaseComObject(vLastError)
        vLastError = Nothing
        Marshal.FinalReleaseComObject(vExecResult)
        vExecResult = Nothing
        Marshal.FinalReleaseComObject(asResult)
        asResult = Nothing
        System.GC.SuppressFinalize(Me)
    End Sub

#End Region
    <HandleProcessCorruptedStateExceptions> _
    Public Overridable Sub UnloadAll()
        On Error Resume Next
        ' Does nothing in the base class. Derived classes override it.
        Return
    End Sub

    ''' <summary>
    ''' Keys compare case-insensitively under the current culture, so "timeout" finds "TimeOut". The
    ''' three connection-string entries draw on mdConnectionParameters and the others on
    ''' mdDefaultValues.
    ''' </summary>
    Protected vProperties As New Dictionary(Of String, Object)(StringComparer.CurrentCultureIgnoreCase) From {
        {"MessageRaised", New ParameterBase(Of Boolean)("MessageRaised", mdDefaultValues)},
        {"StoreMessages", New ParameterBase(Of Boolean)("StoreMessages", mdDefaultValues)},
        {"StopAnyError", New ParameterBase(Of Boolean)("StopAnyError", mdDefaultValues)},
        {"RefreshParameters", New ParameterBase(Of Boolean)("RefreshParameters", mdDefaultValues)},
        {"TimeOut", New ParameterBase(Of Integer)("TimeOut", mdDefaultValues)},
        {"ConnectionTimeOut", New ParameterBase(Of Integer)("ConnectionTimeOut", mdDefaultValues)},
        {"StoreTiming", New ParameterBase(Of Integer)("StoreTiming", mdDefaultValues)},
        {"BulkCopyTimeout", New ParameterBase(Of Integer)("BulkCopyTimeout", mdDefaultValues)},
        {"ConnectionString", New ParameterBase(Of String)("ConnectionString", mdConnectionParameters)},
        {"ConnectionStringNET", New ParameterBase(Of String)("ConnectionStringNET", mdConnectionParameters)},
        {"ConnectionStringPGSQL", New ParameterBase(Of String)("ConnectionStringPGSQL", mdConnectionParameters)}
    }

End Class
