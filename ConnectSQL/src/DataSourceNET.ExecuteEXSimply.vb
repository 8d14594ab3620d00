' Runs one SQL command or stored procedure described by a settings object, and writes the outcome
' back into that object. Settings are read first. A connection is then opened and server info
' messages are routed to OnMessageConnect. Next, optional input tables are stored and parameters
' filled, and the command runs as a non-query or through a reader. Every failure after the handler
' is attached detaches it and returns False. Success stores the collected messages under Messages.
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.ComClassAttribute
Imports System.Runtime.CompilerServices
Imports System.Runtime.ExceptionServices
Imports ConnectSQL.CommonServer

Partial Public Class DataSourceNET
    Inherits DataSourceBase

#Region "Свойства/Properties"
#End Region

#Region "Методы/Functions"
    ''' <summary>
    ''' This attribute lets the Catch blocks here also receive corrupted-state exceptions, such as
    ''' access violations, which the runtime otherwise keeps from managed handlers.
    ''' </summary>
    <HandleProcessCorruptedStateExceptions>
    Public Function ExecuteEXSimply(SetParams As Object) As Boolean
        Dim CommandBehavior As Integer = 0
        Dim CommandText As String = ""
        Dim NoRecordsets As Boolean = False
        ' A stored procedure is the default when the settings give no CommandType.
        Dim CommandType As Integer = System.Data.CommandType.StoredProcedure
        Dim RefreshParameters As Boolean = True

        ' Each setting is read in its own empty Try, so a missing or unconvertible entry keeps the
        ' default above. CommandBehavior is read twice, and a value found by FindEx overwrites one
        ' found by Find.
        Try : CommandBehavior = SetParams.Find("CommandBehavior").Value : Catch ex As Exception : End Try
        Try : If SetParams.Find("NoRecordsets") IsNot Nothing Then : NoRecordsets = SetParams.Find("NoRecordsets").Value : End If : Catch ex As Exception : End Try
        Try : If SetParams.Find("Parameters.Refresh") IsNot Nothing Then : RefreshParameters = SetParams.Find("Parameters.Refresh").Value : End If : Catch ex As Exception : End Try
        Try : CommandBehavior = SetParams.FindEx("CommandBehavior").Value : Catch ex As Exception : End Try
        Try : CommandText = SetParams.FindEx("CommandText").Value : Catch ex As Exception : End Try
        Try : CommandType = SetParams.FindEx("CommandType").Value : Catch ex As Exception : End Try

        ' If the connection string from GetConnectionString cannot be set or opened, ParceError
        ' records the error and False is returned before the message collection is cleared.
        Using DBConnection As New SqlConnection
            Try
                DBConnection.ConnectionString = GetConnectionString()
                DBConnection.Open()
            Catch mExcp As Exception
                ParceError(SetParams, mExcp, "Ошибка создания соединения с БД.", "Error create connection object.", "ExecuteEXSimply", False, True)
                Return False
            End Try

            vMessagesCollection.Clear()

            clSQLVersion = DBConnection.ServerVersion
            AddHandler DBConnection.InfoMessage, AddressOf OnMessageConnect

            ' The timeout comes from the instance's TimeOut property on every call.
            Using DBCommand As New SqlCommand With {.Connection = DBConnection, .CommandTimeout = vProperties("TimeOut").Value, .CommandText = CommandText}

                ' Tables are stored only when InputTables exists, has a value and holds at least
                ' one item. If StoreTables fails, FatalError is set and Exit Function returns the
                ' Boolean default, False.
                If Not IsNothing(SetParams.Find("InputTables")) AndAlso Not IsNothing(SetParams.Find("InputTables").Value) AndAlso
                    Not (SetParams.Find("InputTables").Value.Count <= 0) Then If Not StoreTables(SetParams, DBCommand) Then SetParams.Add("FatalError", True) : RemoveHandler DBConnection.InfoMessage, AddressOf OnMessageConnect : Exit Function

                ' With no parameter sets given, a default set named Set_1 is built from
                ' Main.CommonObject.GetDMProperties before the Parameters\1 lookups below.
                If SetParams.Find("Parameters").Value.Count = 0 Then
                    SetParams.Find("Parameters").Value.Add(
                        "Set_1",
                        Main.CommonObject.GetDMProperties)
                End If

                DBCommand.CommandType = CommandType

                ' For a stored procedure with refresh on, DeriveParameters fetches the parameter
                ' list from the server, which needs the open connection and the CommandType set
                ' above. ApplyParameters then fills those parameters. In every other case
                ' ApplyParametersWithAdd is used. In both branches an empty first set jumps
                ' straight to execution.
                If RefreshParameters And CommandType = System.Data.CommandType.StoredProcedure Then
                    Try
                        SqlCommandBuilder.DeriveParameters(DBCommand)
                    Catch mExcp As Exception
                        ParceError(SetParams, mExcp, "Ошибка получения описания параметров процедуры. Имя процедуры [" & CommandText & "].", "Error obtain parameters collection from server. Procedure name [" & CommandText & "].", "ExecuteEXSimply", False, True)
                        RemoveHandler DBConnection.InfoMessage, AddressOf OnMessageConnect
                        Return False
                    End Try

                    If SetParams.FindEx("Parameters\1").Value.Count = 0 Then : GoTo ConstInputParameters
                    ElseIf Not ApplyParameters(DBCommand, SetParams.FindEx("Parameters\1").Value) Then
                        ' The key counts from the current size, so with two errors already stored
                        ' this one becomes Err_3.
                        SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone)
                        SetParams.Add("FatalError", True)
                        RemoveHandler DBConnection.InfoMessage, AddressOf OnMessageConnect
                        Return False
                    End If

                ElseIf SetParams.FindEx("Parameters\1").Value.Count = 0 Then : GoTo ConstInputParameters
                ElseIf Not ApplyParametersWithAdd(DBCommand, SetParams.FindEx("Parameters\1").Value) Then
                    SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone)
                    SetParams.Add("FatalError", True)
                    RemoveHandler DBConnection.InfoMessage, AddressOf OnMessageConnect
                    Return False
                End If

ConstInputParameters:
                ' NoRecordsets selects ExecuteNonQuery. Otherwise ExecuteReader runs with the
                ' CommandBehavior read from the settings.
                If NoRecordsets Then
                    If Not ExecuteNonQuery(DBCommand, SetParams, 1) Then
                        SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone)
                        SetParams.Add("FatalError", True)
                        RemoveHandler DBConnection.InfoMessage, AddressOf OnMessageConnect
                        Return False
                    Else : GoTo FinallyLine
                    End If
                ElseIf Not ExecuteReader(DBCommand, SetParams, 1, CommandBehavior) Then
                    SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone)
                    SetParams.Add("FatalError", True)
                    RemoveHandler DBConnection.InfoMessage, AddressOf OnMessageConnect
                    Return False
                End If
FinallyLine:
            End Using

            ' The success path reaches this point through FinallyLine, and the handler is detached
            ' before the connection is disposed.
            RemoveHandler DBConnection.InfoMessage, AddressOf OnMessageConnect
        End Using

        ' Messages are stored only on success; every failure returns before this line.
        SetParams.Find("Messages").Value.Add("Messages_1", vMessagesCollection.Clone())
        Return True
    End Function

#End Region

End Class 'DataSourceNET
