' Logs the current user on to and off from a SQL Server database through the stored procedures
' CheckLogon and CheckLogOff, each called on its own short-lived connection. CheckLoginSQL opens a
' connection from the shared value "ConnectionStringNET", records the resolved server, runs
' CheckLogon and turns its return code and text into success or failure; on success it then
' activates msgMessenger. Both functions read and write the shared dictionaries mdDefaultValues
' and mdConnectionParameters. Login failures also store their text under "LastConnectionError", so
' callers can read why the last attempt failed. Texts are Russian when the thread culture name
' starts with "RU", English otherwise, and server info messages go to OnMessageConnect while a
' connection is open.
Imports System
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.ServiceModel

Partial Module Main

#Region "Значения по умолчанию"
#End Region

#Region "Параметры подключения"
#End Region

#Region " Check Logon SQL "
    ''' <summary>
    ''' Returns True only for CheckLogon code 5, for code 9 while ServiceLogon is set, or for code
    ''' 10 after an interactive password change succeeds. WithMessages picks between showing errors
    ''' through mdMsgActivate and writing them to the log. Every failure except a declined password
    ''' change also sets LastConnectionError.
    ''' </summary>
    Public Function CheckLoginSQL(Optional WithMessages As Boolean = True) As Boolean
        'Контроль прав входа
        Dim objError As SqlError = Nothing
        ' Holds the message being built, and right after the procedure runs it first holds the
        ' @CheckResult text.
        Dim sERR As String = ""
        ' Receives the procedure's return code, which picks the branch below.
        Dim nReturn As Integer = 0

        Using sqlConnect As New SqlConnection()
            Using sqlCommand As New SqlCommand()
                Try
                    sqlConnect.ConnectionString = mdDefaultValues("ConnectionStringNET").Value
                    sqlConnect.Open()
                    ' Set only after Open succeeds, so ServerInstance is the DataSource of a
                    ' connection that actually opened.
                    mdConnectionParameters("ServerInstance").Value = sqlConnect.DataSource
                    'перехват сообщений SQL
                    AddHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                Catch Err As SqlException
                    ' Every server error is logged, but only the first one goes into the text
                    ' shown to the user and stored as the last error.
                    For Each objError In Err.Errors
                        If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper().StartsWith("RU") = True Then
                            mdStoreErrorToLog(objError.Number, "Контроль прав доступа. Ошибка установления соединения. " & objError.Message, -1)
                        Else
                            mdStoreErrorToLog(objError.Number, "Check Logon. SQL Error Open Connection. " & objError.Message, -1)
                        End If
                    Next
                    If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper().StartsWith("RU") = True Then
                        sERR = "Контроль прав доступа. Ошибка установления соединения. " & Err.Errors(0).Message
                    Else
                        sERR = "Check Logon. Error Open Connection. " & Err.Errors(0).Message
                    End If
                    ' In silent mode nothing more is needed here, because the loop above has
                    ' already logged each error.
                    If WithMessages = True Then mdMsgActivate(sERR, Nothing)
                    mdDefaultValues("LastConnectionError").Value = sERR
                    Return False
                Catch ex As Exception
                    If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper().StartsWith("RU") = True Then
                        sERR = "Контроль прав доступа. Ошибка установления соединения. " & ex.Message
                    Else
                        sERR = "Check Logon. Error Open Connection. " & ex.Message
                    End If
                    ' A non-SQL exception has not been logged yet, so silent mode logs it with
                    ' code -2 instead of showing it.
                    If WithMessages = True Then mdMsgActivate(sERR, Nothing) Else mdStoreErrorToLog(-2, sERR, -1)
                    mdDefaultValues("LastConnectionError").Value = sERR
                    Return False
                End Try

                sqlCommand.Connection = sqlConnect
                ' Timeout is in seconds, so the logon procedure may run up to five minutes before
                ' the call fails.
                sqlCommand.CommandTimeout = 300
                sqlCommand.CommandType = CommandType.StoredProcedure
                sqlCommand.CommandText = "CheckLogon"
                sqlCommand.Parameters.Add("@ApplicationID", SqlDbType.Int)
                sqlCommand.Parameters("@ApplicationID").Value = mdConnectionParameters("AppType").Value
                sqlCommand.Parameters.Add("@ComputerName", SqlDbType.VarChar, 50)
                sqlCommand.Parameters("@ComputerName").Value = Left(System.Environment.MachineName, 128)
                ' @UM is InputOutput: it goes in as the configured user name, and the procedure
                ' may return another form of it, which is copied back on success.
                sqlCommand.Parameters.Add("@UM", SqlDbType.VarChar, 128)
                sqlCommand.Parameters("@UM").Value = mdConnectionParameters("UserName").Value
                sqlCommand.Parameters("@UM").Direction = ParameterDirection.InputOutput
                ' @CheckResult carries the procedure's verdict text back to the client. A
                ' non-empty value overrides the code-based messages.
                sqlCommand.Parameters.Add("@CheckResult", SqlDbType.VarChar, 200)
                sqlCommand.Parameters("@CheckResult").Direction = ParameterDirection.InputOutput
                sqlCommand.Parameters.Add("@RETURN_VALUE", SqlDbType.Int)
                sqlCommand.Parameters("@RETURN_VALUE").Direction = ParameterDirection.ReturnValue

                Try
                    ' Output and return values can be read only after this call completes.
                    sqlCommand.ExecuteNonQuery()
                Catch Err As SqlException
                    For Each objError In Err.Errors
                        ' The log gets the number, procedure and line of each server error, while
                        ' the message text below uses only the first error.
                        mdStoreErrorToLog(objError.Number, "Check Logon. SQL Error Number " & objError.Number & "; Procedure " & objError.Procedure & "; Line Number " & objError.LineNumber & "; " & objError.Message, -1)
                    Next
                    If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper().StartsWith("RU") = True Then
                        sERR = "Ошибка контроля прав доступа. Ошибка № " & Err.Errors(0).Number & "; Процедура " & Err.Errors(0).Procedure & "; Номер строки " & Err.Errors(0).LineNumber & "; " & Err.Errors(0).Message
                    Else
                        sERR = "Check Logon. SQL Error Number " & Err.Errors(0).Number & "; Procedure " & Err.Errors(0).Procedure & "; Line Number " & Err.Errors(0).LineNumber & "; " & Err.Errors(0).Message
                    End If
                    If WithMessages = True Then mdMsgActivate(sERR, Nothing)
                    mdDefaultValues("LastConnectionError").Value = sERR

                    ' Every exit after the handler was attached detaches OnMessageConnect before
                    ' the Using blocks dispose the connection.
                    RemoveHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                    Return False
                Catch ex As Exception
                    If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper().StartsWith("RU") = True Then
                        sERR = "Ошибка контроля прав доступа. " & ex.Message
                    Else
                        sERR = "Error Check Logon. " & ex.Message
                    End If
                    If WithMessages = True Then mdMsgActivate(sERR, Nothing) Else mdStoreErrorToLog(-2, sERR, -1)
                    mdDefaultValues("LastConnectionError").Value = sERR
                    RemoveHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                    Return False
                End Try

                Try
                    ' A NULL @CheckResult reads as an empty text. If an output still cannot be
                    ' read, the exception is swallowed. nReturn then stays 0 and sERR stays "", so
                    ' the login falls through to the generic "Access denied" branch.
                    sERR = sqlCommand.Parameters("@CheckResult").Value.ToString()
                    nReturn = sqlCommand.Parameters("@RETURN_VALUE").Value

                Catch ex As Exception

                End Try

                ' VB's Or/And do not short-circuit, so ServiceLogon is read even when the code is
                ' 5. Example: code 9 with ServiceLogon False skips this branch and fails below,
                ' reporting access denied if @CheckResult is empty.
                If nReturn = 5 Or (nReturn = 9 And mdConnectionParameters("ServiceLogon").Value) Then
                    ' From here on, and in the messenger activation below, the user name is the
                    ' one the server returned.
                    mdConnectionParameters("UserName").Value = sqlCommand.Parameters("@UM").Value
                ElseIf nReturn = 10 Then
                    'необходимо сменить пароль
                    If WithMessages = True Then
                        ' Only interactive mode can prompt for a new password. Success continues
                        ' the login and sets Change_Password; refusal returns False without
                        ' updating LastConnectionError.
                        If mdChangeUserPassword(1, "") = True Then
                            mdConnectionParameters("UserName").Value = sqlCommand.Parameters("@UM").Value
                            Change_Password = True
                        Else
                            RemoveHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                            Return False
                        End If

                    Else
                        ' Without a prompt, a required password change counts as failure and is
                        ' logged as a plain message rather than an error.
                        If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper().StartsWith("RU") = True Then
                            sERR = "Пользователь должен сменить пароль."
                        Else
                            sERR = "User must change Password at next logon."
                        End If
                        mdStoreMessageToLog(sERR, -1)
                        mdDefaultValues("LastConnectionError").Value = sERR
                        RemoveHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                        Return False
                    End If
                Else
                    ' A non-empty @CheckResult text wins over the code-based messages. In silent
                    ' mode it is logged with the return code as the error number.
                    If sERR.Length > 0 Then
                        If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper().StartsWith("RU") = True Then
                            sERR = "Ошибка контроля прав доступа. " & sERR
                        Else
                            sERR = "Error Check Logon. " & sERR
                        End If
                        If WithMessages = True Then mdMsgActivate(sERR, Nothing) Else mdStoreErrorToLog(nReturn, sERR, -1)
                        mdDefaultValues("LastConnectionError").Value = sERR
                        RemoveHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                        Return False
                    Else
                        If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper().StartsWith("RU") = True Then
                            sERR = "Результат контроля прав доступа. "
                            ' Only code 6 gets its own unknown-user text. Every other code,
                            ' including 0 from an unreadable output, gets the generic
                            ' access-denied text.
                            If nReturn = 6 Then
                                sERR = sERR & "Пользователь в системе не зарегистрирован."
                            Else
                                sERR = sERR & "Доступ запрещен."
                            End If
                        Else
                            sERR = "Error Check Logon. "
                            If nReturn = 6 Then
                                sERR = sERR & "Unknown User! Connection failed."
                            Else
                                sERR = sERR & "Access denied!  Connection failed."
                            End If
                        End If
                        If WithMessages = True Then mdMsgActivate(sERR, Nothing) Else mdStoreErrorToLog(nReturn, sERR, -1)
                        mdDefaultValues("LastConnectionError").Value = sERR
                        RemoveHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                        Return False
                    End If
                End If
                ' Success path: the handler is detached before the connection is disposed.
                RemoveHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect

            End Using
        End Using

        ' Runs only after a successful logon, once the connection is closed, and only when a
        ' messenger object exists. It receives both connection strings, the possibly updated user
        ' name and AppType.
        If IsNothing(msgMessenger) = False Then
            Try
                msgMessenger.ConnectStringNET = mdDefaultValues("ConnectionStringNET").Value
                msgMessenger.ActivateMsg(mdDefaultValues("ConnectionString").Value, mdConnectionParameters("UserName").Value, mdConnectionParameters("AppType").Value)
            Catch ex As Exception

                If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper().StartsWith("RU") = True Then
                    mdStoreErrorToLog(-2, "Ошибка активизации объекта контроля связи с системой. " & ex.Message, -1)
                Else
                    mdStoreErrorToLog(-2, "Error Activate Message Object. " & ex.Message, -1)
                End If
            End Try
        End If

        Return True

    End Function
#End Region

#Region " Logoff Message "
    ''' <summary>
    ''' Returns False without contacting the server when AdminLogon is set or ConnectionStringNET is
    ''' empty. Failures are only logged, tagged [CheckLogOffSQL], and never shown to the user or
    ''' stored in LastConnectionError. True means CheckLogOff ran without an exception.
    ''' </summary>
    Public Function CheckLogOffSQL() As Boolean

        If mdConnectionParameters("AdminLogon").Value Then Return False
        If mdDefaultValues("ConnectionStringNET").Value.Length <= 0 Then Return False

        Using sqlConnect As New SqlConnection()
            Using sqlCommand As New SqlCommand()
                Try
                    sqlConnect.ConnectionString = mdDefaultValues("ConnectionStringNET").Value
                    ' Unlike CheckLoginSQL, this does not update ServerInstance.
                    sqlConnect.Open()
                    AddHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                Catch Err As SqlException
                    ' Each server error is logged separately with its own number.
                    For Each objError As SqlError In Err.Errors
                        If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper().StartsWith("RU") = True Then
                            mdStoreErrorToLog(objError.Number, "[CheckLogOffSQL] Завершение работы приложения. Ошибка установления соединения. " & objError.Message, -1)
                        Else
                            mdStoreErrorToLog(objError.Number, "[CheckLogOffSQL] LogOff Not Stored To DB. SQL Error Open Connection. " & objError.Message, -1)
                        End If
                    Next
                    Return False
                Catch ex As Exception
                    If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper().StartsWith("RU") = True Then
                        mdStoreErrorToLog(-2, "[CheckLogOffSQL] Завершение работы приложения. Ошибка установления соединения. " & ex.Message, -1)
                    Else
                        mdStoreErrorToLog(-2, "[CheckLogOffSQL] LogOff Not Stored To DB. Error Open Connection. " & ex.Message, -1)
                    End If
                    Return False
                End Try

                sqlCommand.Connection = sqlConnect
                sqlCommand.CommandTimeout = 300
                sqlCommand.CommandType = CommandType.StoredProcedure
                sqlCommand.CommandText = "CheckLogOff"
                sqlCommand.Parameters.Add("@ApplicationID", SqlDbType.Int)
                sqlCommand.Parameters("@ApplicationID").Value = mdConnectionParameters("AppType").Value
                sqlCommand.Parameters.Add("@ComputerName", SqlDbType.VarChar, 50)
                ' The computer name is cut to 50 characters to match the declared parameter size.
                sqlCommand.Parameters("@ComputerName").Value = Left(System.Environment.MachineName, 50)
                sqlCommand.Parameters.Add("@RETURN_VALUE", SqlDbType.Int)
                sqlCommand.Parameters("@RETURN_VALUE").Direction = ParameterDirection.ReturnValue

                Try
                    sqlCommand.ExecuteNonQuery()
                Catch Err As SqlException
                    ' Errors are iterated as Object, so Number, Procedure and LineNumber are
                    ' resolved late-bound at run time.
                    For Each ojbError As Object In Err.Errors
                        If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper().StartsWith("RU") = True Then
                            mdStoreErrorToLog(ojbError.Number, "[CheckLogOffSQL] Завершение работы приложения. Ошибка № " & ojbError.Number & "; процедура " & ojbError.Procedure & "; строка номер " & ojbError.LineNumber & "; " & ojbError.Message, -1)
                        Else
                            mdStoreErrorToLog(ojbError.Number, "[CheckLogOffSQL] LogOff Not Stored To DB. SQL Err Number " & ojbError.Number & "; Procedure " & ojbError.Procedure & "; Line Number " & ojbError.LineNumber & "; " & ojbError.Message, -1)
                        End If
                    Next
                    RemoveHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                    Return False
                Catch ex As Exception
                    If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper().StartsWith("RU") = True Then
                        mdStoreErrorToLog(-2, "[CheckLogOffSQL] Ошибка завершения работы приложения. " & ex.Message, -1)
                    Else
                        mdStoreErrorToLog(-2, "[CheckLogOffSQL] LogOff Not Stored To DB. " & ex.Message, -1)
                    End If

                    RemoveHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                    Return False
                End Try
                ' Normal path: the handler is detached before disposal, the same as in the error
                ' paths.
                RemoveHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
            End Using

        End Using

        ' Reached only when both opening the connection and executing CheckLogOff succeeded.
        Return True
    End Function

#End Region

End Module
