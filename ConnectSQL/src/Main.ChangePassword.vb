' Two routines call the SQL Server stored procedure ChangeUserLogon, and a third builds an Npgsql
' connection string. ChangeUserPassword opens a session with the stored .NET connection string and
' passes the old and new passwords. If the login itself is rejected because the password expired
' or must be changed, it hands over to ChangeExpPassword instead. mdStoreChangeUserPassword opens
' a session through GetNETConString with the new password and records a change outcome with
' @Action 2. After the call, both routines read @CheckResult and the return code, and they attach
' OnMessageConnect only between a successful Open and their exit.
Imports System.Data.SqlClient
Imports Npgsql

Partial Module Main

#Region "Public Variables: Особые учетные записи"
#End Region

#Region "Functions: Смена пароля пользователя"
    ''' <summary>
    ''' Записать результат смены пароля пользователем
    ''' </summary>
    ''' <param name="NewPsw">Новый пароль</param>
    ''' <param name="PDescr">Описание пароля</param>
    ''' <returns>Функция возвращает True в случае выполения без ошибок и False - в противном случае</returns>
    Public Function mdStoreChangeUserPassword(NewPsw As String, Optional PDescr As String = "") As Boolean
        ' Запись результата смены пароля пользователя
        Dim nRes As Integer = -1                             ' Результат выполнения хранимой процедуры
        Dim sError As String = ""                            ' Наименование ошибки, если она случилась
        ' The new password goes into the connection-string builder with no user override and
        ' integrated security off, so the session that records the result is opened with the new
        ' password. A login failure at Open returns False before the procedure is ever called.
        Dim sConn As String = GetNETConString("", NewPsw, False)
        Using sqlConnect As New SqlConnection
            Using sqlComm As New SqlCommand
                Try
                    sqlConnect.ConnectionString = sConn
                    sqlConnect.Open()
                    ' The handler is attached only after Open succeeds, so info messages raised
                    ' during login are not routed to OnMessageConnect. This is also why the two
                    ' Catch blocks below need no RemoveHandler, while every later exit path
                    ' removes it before returning.
                    AddHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                Catch err As SqlException
                    ' Each SqlError in the collection is logged separately under its own number,
                    ' so one failed Open can produce several log entries.
                    For Each er As SqlError In err.Errors
                        ' The culture name is uppercased before the test, so "ru-RU" becomes
                        ' "RU-RU" and takes the Russian text. "en-US", or the invariant culture
                        ' with its empty name, falls to the English text.
                        If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                            mdStoreErrorToLog(er.Number, "[mdStoreChangeUserPassword] Запись результата изменения пароля. " & "Ошибка установления соединения. " & er.Message, -1)
                        Else
                            mdStoreErrorToLog(er.Number, "[mdStoreChangeUserPassword] Store change users password. " & "SQL Error Open Connection. " & er.Message, -1)
                        End If
                    Next
                    Return False
                Catch Err As Exception
                    If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                        mdStoreMessageToLog("[mdStoreChangeUserPassword] Запись результата изменения пароля. " & "Ошибка установления соединения. " & Err.Message, -1)
                    Else
                        mdStoreMessageToLog("[mdStoreChangeUserPassword] Store change users password. " & "Error Open Connection. " & Err.Message, -1)
                    End If
                    Return False
                End Try
                sqlComm.Connection = sqlConnect
                sqlComm.CommandTimeout = 300         ' Длительность выполнения команды 300 секунд
                sqlComm.CommandType = CommandType.StoredProcedure
                sqlComm.CommandText = "ChangeUserLogon"                             ' Наименование хранимой процедуры - смена пароля пользователем
                sqlComm.Parameters.Add("@Action", SqlDbType.Int)                    ' Код действия ("1" Смена пароля, "2" Запись результата изменения пароля)
                sqlComm.Parameters("@Action").Value = 2                             ' Запись результата изменения пароля
                sqlComm.Parameters.Add("@OLDPSW", SqlDbType.VarChar, 100)           ' Описание пароля пользователя в БД
                ' Here @OLDPSW carries the description PDescr, not an old password. It is sent as
                ' an empty string when the caller omits the argument.
                sqlComm.Parameters("@OLDPSW").Value = PDescr
                sqlComm.Parameters.Add("@CheckResult", SqlDbType.VarChar, 2000)     ' Результат смены пароля (в случае неуспешного выполнения смены пароля возвращаем описание проблемы) 
                ' @CheckResult is InputOutput and seeded with an empty string, so the procedure
                ' can overwrite it with up to 2000 characters of problem text, which is read back
                ' after execution.
                sqlComm.Parameters("@CheckResult").Direction = ParameterDirection.InputOutput
                sqlComm.Parameters("@CheckResult").Value = ""
                sqlComm.Parameters.Add("@RETURN_VALUE", SqlDbType.Int)               ' Код результата выполнения процедуры
                ' The ReturnValue parameter receives the procedure's RETURN code. Zero is the only
                ' value treated as success further down.
                sqlComm.Parameters("@RETURN_VALUE").Direction = ParameterDirection.ReturnValue
                Try
                    sqlComm.ExecuteNonQuery()       ' Запись результата смены пароля
                Catch ex As SqlException
                    ' Each error is logged with its procedure name and line number, which locates
                    ' the failure inside the stored procedure rather than in this client code.
                    For Each er As SqlError In ex.Errors
                        If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                            mdStoreErrorToLog(er.Number, "[mdStoreChangeUserPassword] Смена пароля пользователем. " & "Ошибка № " & er.Number & "; процедура " & er.Procedure & "; строка номер " & er.LineNumber & "; " & er.Message, -1)
                        Else
                            mdStoreErrorToLog(er.Number, "[mdStoreChangeUserPassword] Change Users Password. " & "SQL Err Number " & er.Number & "; Procedure " & er.Procedure & "; Line Number " & er.LineNumber & "; " & er.Message, -1)
                        End If
                    Next
                    RemoveHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                    Return False
                Catch Err As Exception
                    If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                        mdStoreMessageToLog("[mdStoreChangeUserPassword] Ошибка записи результата смены пароля пользователем. " & Err.Message, -1)
                    Else
                        mdStoreMessageToLog("[mdStoreChangeUserPassword] Error store change users password. " & Err.Message, -1)
                    End If
                    RemoveHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                    Return False
                End Try
                ' Получаем выходные параметры
                Try
                    ' A NULL @CheckResult reads as an empty text.
                    sError = sqlComm.Parameters("@CheckResult").Value.ToString()
                    ' If the return value is DBNull, CInt throws, the empty Catch swallows it, and
                    ' nRes keeps its initial -1, so the call counts as failed. @CheckResult is
                    ' read first, so any text it holds still reaches the log.
                    nRes = CInt(sqlComm.Parameters("@RETURN_VALUE").Value)
                Catch ex As Exception
                End Try
                ' Example: the procedure returns 1 and leaves @CheckResult empty. The log then
                ' gets the routine tag, the failure phrase and the "description is absent"
                ' fallback, and the function returns False even though ExecuteNonQuery raised
                ' nothing.
                If nRes <> 0 Then    ' В процедуре произошла ошибка
                    ' Сообщаем клиентской части о случившейся проблеме
                    If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                        sError = "[mdStoreChangeUserPassword] " & "Ошибка записи результата смены пароля пользователем. " & IIf(sError.Length = 0, "Описание ошибки отсутствует.", sError)
                    Else
                        sError = "[mdStoreChangeUserPassword] " & "Store error change users password. " & IIf(sError.Length = 0, "Error description is absent.", sError)
                    End If
                    mdStoreMessageToLog(sError, -1)
                    RemoveHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                    Return False
                End If
                ' On success the handler is removed before logging, and the Using blocks dispose
                ' the command and connection before True is returned.
                RemoveHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    mdStoreMessageToLog("[mdStoreChangeUserPassword] Запись результата смены пароля пользователем прошла успешно.", -1)
                Else
                    mdStoreMessageToLog("[mdStoreChangeUserPassword] Store users password changed succesfuly.", -1)
                End If
            End Using
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Returns True only when the connection opens, ChangeUserLogon runs without an exception, and
    ''' its return code is 0. When the login is rejected as expired or must-change, the result of
    ''' ChangeExpPassword is returned instead. WithMessages chooses between showing problems through
    ''' mdMsgActivate and only logging them, but SQL errors are logged either way.
    ''' </summary>
    Public Function ChangeUserPassword(OldPassword As String, _
                                       NewPassword As String, _
                                       Optional WithMessages As Boolean = True) As Boolean
        ' Смена пароля пользователя
        Dim nRes As Integer = -1                             ' Результат выполнения хранимой процедуры
        Dim sError As String = ""                            ' Наименование ошибки, если она случилась
        Using sqlConnect As New SqlConnection
            Using sqlComm As New SqlCommand
                Try
                    ' Unlike mdStoreChangeUserPassword, this session opens with the stored
                    ' ConnectionStringNET value, that is, with the credentials currently
                    ' configured.
                    sqlConnect.ConnectionString = mdDefaultValues("ConnectionStringNET").Value
                    sqlConnect.Open()
                    AddHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                Catch ex As SqlException
                    ' SqlException.Number is the number of the first error. SQL Server raises
                    ' 18487 for an expired login password and 18488 when the password must be
                    ' changed, and either way no session opens. The change is therefore delegated
                    ' with only the new password, WithMessages and a Russian reason phrase;
                    ' OldPassword is not passed on.
                    If ex.Number = 18487 Then
                        Return ChangeExpPassword(NewPassword, WithMessages, "в связи с истечением срока действия.")
                    ElseIf ex.Number = 18488 Then
                        Return ChangeExpPassword(NewPassword, WithMessages, "в связи с требованием администратора SQL Server.")
                    Else
                        For Each er As SqlError In ex.Errors
                            If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                                mdStoreErrorToLog(er.Number, "[ChangeUserPassword] Смена пароля пользователем. " & "Ошибка установления соединения. " & er.Message, -1)
                            Else
                                mdStoreErrorToLog(er.Number, "[ChangeUserPassword] Change Users Password. " & "SQL Error Open Connection. " & er.Message, -1)
                            End If
                        Next
                        If WithMessages Then
                            If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                                ' Every error was logged above, but only the first one in the
                                ' collection is shown to the user.
                                mdMsgActivate("Смена пароля пользователем. " & "Ошибка установления соединения. " & ex.Errors(0).Message, Nothing)
                            Else
                                mdMsgActivate("Change Users Password. " & "SQL Error Open Connection. " & ex.Errors(0).Message, Nothing)
                            End If
                        End If
                        Return False
                    End If
                Catch err As Exception
                    ' For failures that are not SqlException, the message goes either to the user
                    ' or to the log, never to both. This differs from the SqlException path, which
                    ' always logs.
                    If WithMessages Then
                        If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                            mdMsgActivate("Смена пароля пользователем. " & "Ошибка установления соединения. " & err.Message, Nothing)
                        Else
                            mdMsgActivate("Change Users Password. " & "Error Open Connection. " & err.Message, Nothing)
                        End If
                    Else
                        If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                            mdStoreMessageToLog("[ChangeUserPassword] Смена пароля пользователем. " & "Ошибка установления соединения. " & err.Message, -1)
                        Else
                            mdStoreMessageToLog("[ChangeUserPassword] Change Users Password. " & "Error Open Connection. " & err.Message, -1)
                        End If
                    End If
                    Return False
                End Try
                sqlComm.Connection = sqlConnect
                sqlComm.CommandTimeout = 300         ' Длительность выполнения команды 300 секунд
                sqlComm.CommandType = CommandType.StoredProcedure
                sqlComm.CommandText = "ChangeUserLogon"             ' Наименование хранимой процедуры - смена пароля пользователем
                sqlComm.Parameters.Add("@OLDPSW", SqlDbType.VarChar, 100)                ' Описание пароля пользователя в БД
                ' Unlike mdStoreChangeUserPassword, no @Action parameter is added here. The old
                ' and new passwords travel in @OLDPSW and @NewI, each declared as VarChar(100).
                sqlComm.Parameters("@OLDPSW").Value = OldPassword
                sqlComm.Parameters.Add("@NewI", SqlDbType.VarChar, 100)               ' Новый пароль пользователя
                sqlComm.Parameters("@NewI").Value = NewPassword
                sqlComm.Parameters.Add("@CheckResult", SqlDbType.VarChar, 2000)                ' Результат смены пароля (в случае неуспешного выполнения смены пароля возвращается описание проблемы) 
                sqlComm.Parameters("@CheckResult").Direction = ParameterDirection.InputOutput
                sqlComm.Parameters("@CheckResult").Value = ""
                sqlComm.Parameters.Add("@RETURN_VALUE", SqlDbType.Int)             ' Код результата выполнения процедуры
                sqlComm.Parameters("@RETURN_VALUE").Direction = ParameterDirection.ReturnValue
                Try
                    sqlComm.ExecuteNonQuery()    ' Смена пароля
                Catch ex As SqlException
                    For Each er As SqlError In ex.Errors
                        If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                            mdStoreErrorToLog(er.Number, "[ChangeUserPassword] Смена пароля пользователем. " & "Ошибка № " & er.Number & "; процедура " & er.Procedure & "; строка номер " & er.LineNumber & "; " & er.Message, -1)
                        Else
                            mdStoreErrorToLog(er.Number, "[ChangeUserPassword] Change Users Password. " & "SQL Err Number " & er.Number & "; Procedure " & er.Procedure & "; Line Number " & er.LineNumber & "; " & er.Message, -1)
                        End If
                    Next
                    ' The log already holds every error with its location, so the user sees only
                    ' the number, procedure, line and message of the first one.
                    If WithMessages Then
                        If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                            mdMsgActivate("Смена пароля пользователем. " & "Ошибка № " & ex.Errors(0).Number & "; процедура " & ex.Errors(0).Procedure & "; строка номер " & ex.Errors(0).LineNumber & "; " & ex.Errors(0).Message, Nothing)
                        Else
                            mdMsgActivate("Change Users Password. " & "SQL Err Number " & ex.Errors(0).Number & "; Procedure " & ex.Errors(0).Procedure & "; Line Number " & ex.Errors(0).LineNumber & "; " & ex.Errors(0).Message, Nothing)
                        End If
                    End If
                    RemoveHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                    Return False
                Catch Err As Exception
                    If WithMessages Then
                        If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                            mdMsgActivate("Ошибка смены пароля пользователем. " & Err.Message, Nothing)
                        Else
                            mdMsgActivate("Error Change Users Password. " & Err.Message, Nothing)
                        End If
                    Else
                        If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                            mdStoreMessageToLog("[ChangeUserPassword] Ошибка смены пароля пользователем. " & Err.Message, -1)
                        Else
                            mdStoreMessageToLog("[ChangeUserPassword] Error Change Users Password. " & Err.Message, -1)
                        End If
                    End If
                    RemoveHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                    Return False
                End Try
                ' Получаем выходные параметры
                Try
                    ' As above, a NULL @CheckResult reads as an empty text.
                    sError = sqlComm.Parameters("@CheckResult").Value.ToString()
                    ' As in mdStoreChangeUserPassword, an unreadable return value leaves nRes at
                    ' -1, and the change is then reported as failed.
                    nRes = CInt(sqlComm.Parameters("@RETURN_VALUE").Value)
                Catch err As Exception
                End Try
                If nRes <> 0 Then ' В процедуре произошла ошибка
                    ' Сообщаем клиентской части о случившейся проблеме
                    If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                        sError = "Ошибка смены пароля пользователем. " & IIf(sError.Length = 0, "Описание ошибки отсутствует.", sError)
                    Else
                        sError = "Error Change Users Password. " & IIf(sError.Length = 0, "Error Description Is Absent.", sError)
                    End If
                    ' The composed text goes to the user when WithMessages is set and to the log
                    ' otherwise. The routine tag is prepended in both cases.
                    If WithMessages Then
                        mdMsgActivate("[ChangeUserPassword] " & sError, Nothing)
                    Else
                        mdStoreMessageToLog("[ChangeUserPassword] " & sError, -1)
                    End If
                    RemoveHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                    Return False
                End If
                RemoveHandler sqlConnect.InfoMessage, AddressOf OnMessageConnect
                ' The success entry is logged whatever WithMessages is set to. Unlike the failure
                ' entries, it carries no routine tag.
                If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    mdStoreMessageToLog("Смена пароля пользователем прошла успешно.", -1)
                Else
                    mdStoreMessageToLog("Users Password Changed Succesfuly.", -1)
                End If
            End Using
        End Using
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Builds an Npgsql connection string. A non-empty UID overrides the configured user name, and
    ''' a non-empty PSW overrides the configured password. Integrated switches to integrated
    ''' security with Kerberos settings instead of a password.
    ''' </summary>
    Public Function GETPGSQLConString(Optional ByVal UID As String = "", _
                                      Optional ByVal PSW As String = "", _
                                      Optional ByVal Integrated As Boolean = False) As String
        ' Строка соединения с сервером PostgreSQL с указанием программы подключения к серверу.
        ' Программой, устанавливающей соединение с сервером, является "Dealing Manager"
        On Error Resume Next
        ' Configuration values are assigned straight to typed builder properties and converted
        ' implicitly, with the timeout coming from mdDefaultValues and everything else from
        ' mdConnectionParameters. PersistSecurityInfo keeps the password in the connection string
        ' after opening, and IncludeErrorDetail lets server error details appear in exceptions.
        Dim nPSQLConStr As New NpgsqlConnectionStringBuilder() With {.ApplicationName = "Dealing Manager", _
                                                               .Timeout = mdDefaultValues("ConnectionTimeOut").Value, _
                                                               .Host = mdConnectionParameters("HostPGSQL").Value, _
                                                               .Port = mdConnectionParameters("PortPGSQL").Value, _
                                                               .Database = mdConnectionParameters("DataBaseNamePGSQL").Value, _
                                                               .IncludeErrorDetail = True, _
                                                               .PersistSecurityInfo = True, _
                                                               .Username = IIf(UID.Length > 0, UID, mdConnectionParameters("UserNamePGSQL").Value), _
                                                               .IntegratedSecurity = Integrated, _
                                                               .SslMode = mdConnectionParameters("SSLModePSQL").Value}
        ' Kerberos service name and realm handling are applied only for integrated security, and
        ' in that case neither a password nor a pass file is set.
        If nPSQLConStr.IntegratedSecurity Then
            nPSQLConStr.KerberosServiceName = mdConnectionParameters("KerberosServiceNamePSQL").Value
            nPSQLConStr.IncludeRealm = mdConnectionParameters("IncludeRealmPGSQL").Value
        Else
            ' Определяем чем будем аутентифицироваться на сервере PostgreSQL
            If CStr(mdConnectionParameters("PassFilePGSQL").Value).Length > 0 Then
                nPSQLConStr.Passfile = mdConnectionParameters("PassFilePGSQL").Value
            Else
                nPSQLConStr.Password = IIf(PSW.Length > 0, PSW, mdConnectionParameters("PasswordPGSQL").Value)
            End If
        End If
        ' The empty Then branch leaves certificate settings unset when SSL is disabled. Every
        ' other SSL mode receives the client certificate, key, key password, root certificate and
        ' revocation check.
        If nPSQLConStr.SslMode = SslMode.Disable Then
        Else
            nPSQLConStr.SslCertificate = mdConnectionParameters("SSLCertificatePGSQL").Value
            nPSQLConStr.SslKey = mdConnectionParameters("SSLKeyPSQL").Value
            nPSQLConStr.SslPassword = mdConnectionParameters("SSLPasswordPGSQL").Value
            nPSQLConStr.RootCertificate = mdConnectionParameters("RootCertificatePSQL").Value
            nPSQLConStr.CheckCertificateRevocation = mdConnectionParameters("CheckCertificateRevocationPGSQL").Value
        End If
        ' Client encoding is always taken from configuration, and ConnectionString serializes
        ' every property that was set above.
        nPSQLConStr.ClientEncoding = mdConnectionParameters("ClientEncodingPSQL").Value
        Return nPSQLConStr.ConnectionString
    End Function

End Module
