' Runs one SQL Server command described by a late-bound options object, and writes errors, a fatal
' flag and server messages back into that same object. ExecuteEXNETAsync reads its options and
' opens a connection. It may store input tables, then binds the Parameters\1 set, either after
' deriving a stored procedure's parameters from the server or directly, and then calls
' ExecuteNonQueryAsync or ExecuteReaderAsync. OnMessageConnect collects server info messages into
' vMessagesCollection while the connection is open. Every failure returns False after recording
' its error, and success returns True.
Imports System.Data.SqlClient

Partial Public Class DataSourceNET
    Inherits DataSourceBase
    Implements IDisposable

    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()> _
    Public Async Function ExecuteEXNETAsync(ByVal SetParams As Object) As Task(Of Boolean)

        Dim vParamss As Object
        vParamss = SetParams

        ' Defaults used when an option is absent or unreadable: behavior 0, empty command text,
        ' result sets expected, stored procedure, and parameters derived from the server.
        Dim _CommandBehavior As Integer = 0
        Dim _vCommandText As String = ""
        Dim _bNoRecordsets As Boolean = False

        Dim _vCommand_CommandType As Integer = CommandType.StoredProcedure

        Dim _ParametersRefresh As Boolean = True
        Dim bFatalError As Boolean = False

        ' Each option read has its own empty Catch, so an option that fails to read keeps its
        ' default and the remaining reads still run.
        Try
            _CommandBehavior = vParamss.Find("CommandBehavior").Value
        Catch vException As Exception

        End Try

        Try
            If Not vParamss.Find("NoRecordsets") Is Nothing Then
                _bNoRecordsets = vParamss.Find("NoRecordsets").Value
            End If
        Catch vException As Exception

        End Try

        Try
            If Not vParamss.Find("Parameters.Refresh") Is Nothing Then
                _ParametersRefresh = vParamss.Find("Parameters.Refresh").Value
            End If
        Catch vException As Exception

        End Try


        ' CommandBehavior is read a second time through FindEx, and when that read succeeds it
        ' overrides the value from Find above.
        Try
            _CommandBehavior = vParamss.FindEx("CommandBehavior").Value
        Catch vException As Exception

        End Try

        Try
            _vCommandText = vParamss.FindEx("CommandText").Value
        Catch vException As Exception

        End Try

        Try
            _vCommand_CommandType = vParamss.FindEx("CommandType").Value
        Catch vException As Exception

        End Try
        '===============================================================================================
        Using vConnection As New SqlConnection

            Try

                vConnection.ConnectionString = GetConnectionString()

                Await vConnection.OpenAsync()

            Catch vException As Exception
                ParceError(vParamss, vException, "Ошибка создания соединения с БД.", "Error connect to database.", "ExecuteEXNETAsync", False, True)
                Return False
            End Try
            ' Messages left from an earlier call on this instance are cleared before the handler
            ' is attached.
            vMessagesCollection.Clear()

            clSQLVersion = vConnection.ServerVersion

            ' Добавляем обработчик информационных сообщений сервера
            AddHandler vConnection.InfoMessage, AddressOf OnMessageConnect

            Using vCommand = New SqlCommand With {.Connection = vConnection,
                .CommandTimeout = vProperties("TimeOut").Value,
                .CommandText = _vCommandText}

                ' Input tables are stored only when the option exists, has a value and holds at
                ' least one entry. A failed store sets FatalError and returns before any
                ' parameters are bound.
                If Not IsNothing(vParamss.Find("InputTables")) AndAlso Not IsNothing(vParamss.Find("InputTables").Value) AndAlso vParamss.Find("InputTables").Value.Count > 0 Then
                    If Not Await StoreTablesAsync(vParamss, vCommand) Then
                        vParamss.Add("FatalError", True)
                        RemoveHandler vConnection.InfoMessage, AddressOf OnMessageConnect
                        Return False
                    End If
                End If

                ' An empty Parameters collection gets a default set named Set_1 from
                ' GetDMProperties, so it is not empty when Parameters\1 is read.
                If vParamss.Find("Parameters").Value.Count = 0 Then
                    vParamss.Find("Parameters").Value.Add("Set_1", Main.CommonObject.GetDMProperties())
                End If

                vCommand.CommandType = _vCommand_CommandType

                If ((_ParametersRefresh) And (_vCommand_CommandType = CommandType.StoredProcedure)) Then

                    Try

                        ' DeriveParameters is synchronous and queries the server, so it runs on
                        ' the thread pool to keep the caller from blocking.
                        Await Task.Run(Sub() SqlCommandBuilder.DeriveParameters(vCommand))

                        If bFatalError Then
                            RemoveHandler vConnection.InfoMessage, AddressOf OnMessageConnect
                            Return False
                        End If

                    Catch vException As Exception

                        ParceError(vParamss, vException, "Ошибка получения описания параметров процедуры. Имя процедуры [" & _vCommandText & "].", "Error Obtain Parameters Collection From Server. Procedure Name [" & _vCommandText & "].", "ExecuteEXNETAsync", False, True)
                        RemoveHandler vConnection.InfoMessage, AddressOf OnMessageConnect
                        Return False

                    End Try

                    If vParamss.FindEx("Parameters\1").Value.Count <> 0 Then

                        If Not ApplyParameters(vCommand, vParamss.FindEX("Parameters\1").Value) Then

                            ' The error key continues the existing numbering: with two entries
                            ' already in Errors, this copy of vLastError is stored as Err_3.
                            vParamss.Find("Errors").Value.Add("Err_" & vParamss.Find("Errors").Value.Count + 1, vLastError.Clone)
                            vParamss.Add("FatalError", True)
                            RemoveHandler vConnection.InfoMessage, AddressOf OnMessageConnect

                            Return False

                        End If

                    End If

                ElseIf vParamss.FindEx("Parameters\1").Value.Count <> 0 Then

                    ' Used when refresh is off or the command is not a stored procedure, so no
                    ' parameters were derived from the server.
                    If Not ApplyParametersWithAdd(vCommand, vParamss.FindEX("Parameters\1").Value) Then

                        vParamss.Find("Errors").Value.Add("Err_" & vParamss.Find("Errors").Value.Count + 1, vLastError.Clone)
                        vParamss.Add("FatalError", True)
                        RemoveHandler vConnection.InfoMessage, AddressOf OnMessageConnect

                        Return False

                    End If

                End If

                ' NoRecordsets selects ExecuteNonQueryAsync, and otherwise ExecuteReaderAsync also
                ' receives the CommandBehavior option.
                If _bNoRecordsets Then

                    If Not Await ExecuteNonQueryAsync(vCommand, vParamss, 1) Then

                        vParamss.Find("Errors").Value.Add("Err_" & vParamss.Find("Errors").Value.Count + 1, vLastError.Clone)
                        vParamss.Add("FatalError", True)
                        RemoveHandler vConnection.InfoMessage, AddressOf OnMessageConnect

                        Return False

                    End If

                Else

                    If Not Await ExecuteReaderAsync(vCommand, vParamss, 1, _CommandBehavior) Then

                        vParamss.Find("Errors").Value.Add("Err_" & vParamss.Find("Errors").Value.Count + 1, vLastError.Clone)
                        vParamss.Add("FatalError", True)
                        RemoveHandler vConnection.InfoMessage, AddressOf OnMessageConnect

                        Return False

                    End If

                End If

            End Using

            ' Reached only on success, and every earlier exit after the handler was attached also
            ' detaches it.
            RemoveHandler vConnection.InfoMessage, AddressOf OnMessageConnect

        End Using

        ' Server messages are returned only on success, as a clone of vMessagesCollection stored
        ' under the key Messages_1.
        vParamss.Find("Messages").Value.Add("Messages_1", vMessagesCollection.Clone())

        Return True

    End Function

End Class
