' Opens test connections to SQL Server, PostgreSQL and an ADO (OLE DB) source, reports any
' failure, and handles SQL Server password changes. Each Get*Connect function opens a connection
' from the string it is given, writes the driver's own version of that string back through
' ConString, and closes the connection again. Each returns 0 on success and -1 on failure;
' GetNETConnect and GetOLEConnect also return 2 for one specific error number each. Error text
' goes to LastMessages and then to a message box through mdMsgActivate or to the log, in Russian
' when the current culture name starts with RU. GetNETConnect and mdChangeUserPassword call each
' other: an expired-password error opens the password dialog, and the dialog's result is checked
' by connecting again.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports Npgsql
Imports System.Reflection
Imports System.Collections.Generic
Imports System.ServiceModel

Partial Module Main


    ''' <summary>
    ''' Tests a SqlClient connection and does not keep it. The Using block disposes the connection
    ''' on every exit path, including Exit Function, Continue Do and Exit Do. The Do loop repeats
    ''' only after the user successfully changes an expired password, and each pass uses a freshly
    ''' built ConString.
    ''' </summary>
    Public Function GetNETConnect(ByRef ConString As String, ByRef LastMessages As String, Optional ByVal WithMessages As Boolean = True, Optional ByVal ParentWinHWND As Integer = 0) As Integer
        Dim msgMess As Object

        ' Message parameters are built once, before the loop, so every message shown by this call
        ' uses the same parent window handle.
        msgMess = mdGetMessageParams(False)

        With msgMess
            .Add("ParentHwnd", ParentWinHWND)
        End With

        Do
            Using conSqConnection As New SqlConnection
                Try
                    'Задаем строку соединения
                    conSqConnection.ConnectionString = ConString
                    'Открываем соединение
                    conSqConnection.Open()
                Catch sqlex As SqlException
                    ' Every SqlError in the exception is logged. Only the first one goes into
                    ' LastMessages and decides the return value.
                    For Each ErrItem As SqlError In sqlex.Errors

                        If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                            mdStoreErrorToLog(ErrItem.Number, "[GetNETConnect] Ошибка установления соединения. Ошибка номер " & ErrItem.Number & ". " & ErrItem.Message, -1)
                        Else
                            mdStoreErrorToLog(ErrItem.Number, "[GetNETConnect] SQL Error Open Connection. Error Number " & ErrItem.Number & ". " & ErrItem.Message, -1)
                        End If
                    Next

                    If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                        LastMessages = "Ошибка установления соединения. Ошибка номер " & sqlex.Errors(0).Number & ". " & sqlex.Errors(0).Message
                    Else
                        LastMessages = "SQL Error Open Connection. Error Number " & sqlex.Errors(0).Number & ". " & sqlex.Errors(0).Message
                    End If

                    If WithMessages Then
                        Call mdMsgActivate(LastMessages, msgMess)
                    Else
                        Call mdStoreErrorToLog(-2, "[GetNETConnect] " & LastMessages, -1)
                    End If

                    'Если указано, что пароль просрочен, то отправляем пользователю запрос на изменение пароля
                    If (sqlex.Number = 18487 Or sqlex.Number = 18488) And WithMessages Then
                        ' Only reached when messages are allowed, because the password dialog is
                        ' interactive. The description passed to the dialog depends on which of
                        ' the two error numbers was raised. mdChangeUserPassword runs
                        ' GetNETConnect again internally, so the two functions can nest if the new
                        ' password is rejected in the same way.
                        If Not mdChangeUserPassword(2, IIf(sqlex.Number = 18487, "в связи с истечением срока действия.", "в связи с требованием администратора SQL Server.")) Then
                            GetNETConnect = -1
                            Exit Function
                        Else
                            ' The connection string is rebuilt from the current module settings,
                            ' which a successful password change has just updated, and the next
                            ' pass connects with it.
                            ConString = GetNETConString("", "", False)
                            Continue Do
                        End If
                    Else
                        ' Error number 18456 in the first SqlError gives 2. Any other SQL error,
                        ' including the two password errors when WithMessages is False, gives -1.
                        GetNETConnect = IIf(sqlex.Errors(0).Number = 18456, 2, -1)
                        Exit Function
                    End If
                Catch exp As Exception

                    If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                        LastMessages = "Ошибка установления соединения. " & exp.Message
                    Else
                        LastMessages = "Error Open Connection. " & exp.Message
                    End If

                    If WithMessages Then
                        Call mdMsgActivate(LastMessages, msgMess)
                    Else
                        Call mdStoreErrorToLog(-2, "[GetNETConnect] " & LastMessages, -1)
                    End If

                    ' Failures that are not SqlExceptions, such as a malformed connection string
                    ' rejected by the ConnectionString setter, always return -1 and never retry.
                    GetNETConnect = -1
                    Exit Function
                End Try

                'Получаем уточненную строку соединения
                ConString = conSqConnection.ConnectionString

                ' ServerVersion is only readable while the connection is open, so it has to be
                ' stored here, inside the Using block, before disposal closes the connection.
                mdConnectionParameters("SQLVersion").Value = conSqConnection.ServerVersion

                ' A successful open leaves the loop. The Using block disposes the connection
                ' before the function returns 0.
                Exit Do
            End Using
        Loop

        GetNETConnect = 0
    End Function

    ''' <summary>
    ''' Tests a PostgreSQL connection through Npgsql in one attempt, with no retry or password
    ''' handling. It returns 0 on success and -1 for any failure, never 2.
    ''' </summary>
    Public Function GetPGSQLConnect(ByRef ConString As String, ByRef LastMessages As String, Optional ByVal WithMessages As Boolean = True, Optional ByVal ParentWinHWND As Integer = 0) As Integer
        Dim msgMess As Object

        msgMess = mdGetMessageParams(False)

        With msgMess
            .Add("ParentHwnd", ParentWinHWND)
        End With

        ' The connection is disposed when the Using block ends, so the function only checks that
        ' the server can be reached and records its version.
        Using conSqConnection As New NpgsqlConnection
            Try
                'Задаем строку соединения
                conSqConnection.ConnectionString = ConString
                'Открываем соединение
                conSqConnection.Open()
            Catch sqlex As NpgsqlException

                If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    ' The number in the message is the exception's ErrorCode, not a PostgreSQL
                    ' SQLSTATE.
                    LastMessages = "Ошибка установления соединения (PGSQL). Ошибка номер " & sqlex.ErrorCode & ". " & sqlex.Message
                Else
                    LastMessages = "SQL Error Open Connection (PGSQL). Error Number " & sqlex.ErrorCode & ". " & sqlex.Message
                End If

                If WithMessages Then
                    Call mdMsgActivate(LastMessages, msgMess)
                Else
                    Call mdStoreErrorToLog(-2, "[GetPGSQLConnect] " & LastMessages, -1)
                End If

                GetPGSQLConnect = -1
                Exit Function
            Catch exp As Exception
                If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    LastMessages = "Ошибка установления соединения (PGSQL). " & exp.Message
                Else
                    LastMessages = "Error Open Connection (PGSQL). " & exp.Message
                End If

                If WithMessages Then
                    Call mdMsgActivate(LastMessages, msgMess)
                Else
                    Call mdStoreErrorToLog(-2, "[GetPGSQLConnect] " & LastMessages, -1)
                End If

                GetPGSQLConnect = -1
                Exit Function
            End Try

            'Получаем уточненную строку соединения
            ConString = conSqConnection.ConnectionString


            ' The server version is read while the connection is still open, for the same reason
            ' as the SQLVersion value in GetNETConnect.
            mdConnectionParameters("PGSQLVersion").Value = conSqConnection.ServerVersion
        End Using

        GetPGSQLConnect = 0

    End Function

    ''' <summary>
    ''' Tests an ADO connection created by ProgID. Provider and timeouts come from the module
    ''' settings, not from ConString. Unlike the other two functions, there is no parent window
    ''' parameter, so messages are shown with no message parameters.
    ''' </summary>
    Public Function GetOLEConnect(ByRef ConString As String, ByRef LastMessages As String, Optional ByVal WithMessages As Boolean = True) As Integer

        ' Declared As Object and created through CreateObject, so every member call on it is
        ' late-bound, which depends on Option Strict Off.
        Dim cnConnection As Object
        Dim iErrCode As Integer = 0


        ' Creation fails separately from opening, for example when the ADODB ProgID is not
        ' registered. That case always returns -1.
        Try
            'Создаем объект соединения
            cnConnection = CreateObject("ADODB.Connection")
        Catch exp As Exception
            If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                LastMessages = "Ошибка установления соединения. Не удалось инициализировать OLE объект соединения. " & exp.Message
            Else
                LastMessages = "Error Open Connection. OLE Connection Object Not Initialized. " & exp.Message
            End If

            If WithMessages Then
                Call mdMsgActivate(LastMessages, Nothing)
            Else
                Call mdStoreErrorToLog(-2, "[GetOLEConnect] " & LastMessages, -1)
            End If

            GetOLEConnect = -1
            Exit Function
        End Try

        Try
            cnConnection.Provider = mdConnectionParameters("Provider").Value
            cnConnection.ConnectionString = ConString
            cnConnection.ConnectionTimeout = mdDefaultValues("ConnectionTimeout").Value
            ' A client-side cursor location is set on the connection, so recordsets opened on it
            ' inherit it by default.
            cnConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            cnConnection.CommandTimeout = mdDefaultValues("TimeOut").Value

            cnConnection.Open()

        Catch exp As Exception
            ' Only COM errors carry an ErrorCode. Any other exception leaves iErrCode at 0, which
            ' drops the number from the message and gives -1.
            If Not IsNothing(TryCast(exp, Runtime.InteropServices.COMException)) Then
                iErrCode = CType(exp, Runtime.InteropServices.COMException).ErrorCode
            End If


            If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                LastMessages = "Ошибка установления соединения (OLE объект). " &
                               IIf(iErrCode <> 0, "Ошибка номер " & iErrCode & ". ", "") & exp.Message
            Else
                LastMessages = "Error Open Connection (OLE Object). " &
                               IIf(iErrCode <> 0, "Error Number " & iErrCode & ". ", "") & exp.Message
            End If

            If WithMessages Then
                Call mdMsgActivate(LastMessages, Nothing)
            Else
                Call mdStoreErrorToLog(-2, LastMessages, -1)
            End If


            cnConnection = Nothing
            ' The COM error code -2147217843 gives 2, the same return value GetNETConnect uses for
            ' error 18456. Every other failure gives -1.
            Return IIf(iErrCode = -2147217843, 2, -1)
        End Try

        'Получаем уточненную строку соединения
        ConString = cnConnection.ConnectionString

        Try
            ' Errors while closing are ignored, so once Open has succeeded the result is always 0.
            cnConnection.Close()
        Catch ex As Exception
        End Try

        cnConnection = Nothing

        GetOLEConnect = 0

    End Function

    ''' <summary>
    ''' Lets the user pick a new SQL Server password in frmNewPassword. It returns True only if a
    ''' test connection with that password succeeds. ActivateState is passed to the form as
    ''' ChangeState; GetNETConnect passes 2 when the server reports an expired password.
    ''' </summary>
    Public Function mdChangeUserPassword(Optional ByVal ActivateState As Integer = 1, Optional ByVal PDescr As String = "") As Boolean
        Dim iError As Integer = 0
        Dim ConString As String = ""

        ' Windows authentication has no SQL password to change, so the function refuses and
        ' returns False without showing the dialog.
        If mdConnectionParameters("IntegratedSecutity").Value Then
            If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                Call mdMsgActivate("Функция изменение пароля для Windows Security недоступна.", Nothing)
            Else
                Call mdMsgActivate("Change Password Functions For Windows Security Not Allowed.", Nothing)
            End If

            mdChangeUserPassword = False
            Exit Function
        End If

        'Активизируем пользовательский интерфейс
        Using frmPassword As New frmNewPassword
            frmPassword.ChangeState = ActivateState
            frmPassword.PDescr = PDescr

            If frmPassword.ShowDialog = Windows.Forms.DialogResult.OK Then

                ' NewPasswordStr is read after the dialog closes with OK, and a new SqlClient
                ' string is built around it.
                ConString = GetNETConString("", NewPasswordStr, mdConnectionParameters("IntegratedSecutity").Value)

                ' Messages are always enabled here, so a failed test connection is already
                ' reported to the user by GetNETConnect. That is why only the success message is
                ' shown further down.
                iError = GetNETConnect(ConString, mdDefaultValues("LastConnectionError").Value, True, 0)

                If iError = 0 Then
                    ' The stored password and the .NET connection string are replaced only when
                    ' the test connection succeeds. After a failure the old values stay in place.
                    mdConnectionParameters("Password").Value = NewPasswordStr
                    mdDefaultValues("ConnectionStringNET").Value = ConString

                End If

                'Любой вариант установления связи требует переопределения строки соединения для OLE объекта
                mdDefaultValues("ConnectionString").Value = GetOLEConString("", "", mdConnectionParameters("IntegratedSecutity").Value)

                ' The messenger's connection string is refreshed even after a failure, in which
                ' case it receives the unchanged ConnectionStringNET value.
                If Not IsNothing(msgMessenger) Then msgMessenger.ConnectStringNET = mdDefaultValues("ConnectionStringNET").Value

                Dim msgMess As Object = mdGetMessageParams(False)
                msgMess.Add("CurrentIcon", "Information")

                If iError = 0 Then
                    If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                        Call mdMsgActivate("Пароль пользователя изменен успешно.", msgMess)
                    Else
                        Call mdMsgActivate("Password Changed Successfully.", msgMess)
                    End If
                End If

                Return iError = 0
            Else
                Return False
            End If
        End Using

    End Function

    ''' <summary>
    ''' Non-interactive password change: the change itself is delegated to ChangeUserPassword, then
    ''' checked by connecting with the new password. With WithMessages False, every notice goes to
    ''' the log instead of a message box.
    ''' </summary>
    Public Function mdChangePasswordBy(ByVal OldPassword As String, ByVal NewPassword As String, Optional ByVal WithMessages As Boolean = True) As Boolean
        Dim ConString As String = ""
        Dim iError As Integer = 0


        ' Same refusal as in mdChangeUserPassword, but it honours WithMessages by logging instead
        ' of showing a message.
        If mdConnectionParameters("IntegratedSecutity").Value Then

            If WithMessages Then
                If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    Call mdMsgActivate("Функция изменение пароля для Windows Security недоступна.", Nothing)
                Else
                    Call mdMsgActivate("Change Password Functions For Windows Security Not Allowed.", Nothing)
                End If
            Else
                If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    Call mdStoreMessageToLog("[ChangePasswordBy] Функция изменение пароля для Windows Security недоступна.", -1)
                Else
                    Call mdStoreMessageToLog("[ChangePasswordBy] Change Password Functions For Windows Security Not Allowed.", -1)
                End If
            End If

            mdChangePasswordBy = False
            Exit Function
        End If

        'Меняем пароль
        If ChangeUserPassword(OldPassword, NewPassword, WithMessages) Then
            'Пробуем соединиться с новым паролем
            ConString = GetNETConString("", NewPassword, mdConnectionParameters("IntegratedSecutity").Value)

            ' A failed test connection returns False at once. Unlike mdChangeUserPassword, the OLE
            ' string and the messenger are then left untouched.
            iError = GetNETConnect(ConString, mdDefaultValues("LastConnectionError").Value, WithMessages, 0)

            If iError = 0 Then
                'Меняем пароль в только в случае смены пароля узером
                mdConnectionParameters("Password").Value = NewPassword
                mdDefaultValues("ConnectionStringNET").Value = ConString
            Else
                mdChangePasswordBy = False
                Exit Function
            End If

            'Любой вариант установления связи требует переопределения строки соединения для OLE объекта
            mdDefaultValues("ConnectionString").Value = GetOLEConString("", "", mdConnectionParameters("IntegratedSecutity").Value)

            ' The messenger, when present, takes the new .NET connection string, so its later
            ' connections use the changed password.
            If Not IsNothing(msgMessenger) Then msgMessenger.ConnectStringNET = mdDefaultValues("ConnectionStringNET").Value

            If WithMessages Then
                If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    Call mdMsgActivate("Пароль пользователя изменен успешно.", Nothing)
                Else
                    Call mdMsgActivate("Password Changed Successfully.", Nothing)
                End If
            Else
                If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    Call mdStoreMessageToLog("[ChangePasswordBy] Пароль пользователя изменен успешно.", -1)
                Else
                    Call mdStoreMessageToLog("[ChangePasswordBy] Password Changed Successfully.", -1)
                End If
            End If


            mdChangePasswordBy = True
        Else
            mdChangePasswordBy = False
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Turns an OLE connection string into a SqlClient one. Keys are matched by case-insensitive
    ''' prefix. Password, Persist Security, Initial Catalog, Packet Size, Workstation ID, User ID and
    ''' Application Name elements are copied as is. Integrated Security, Network Address and Data
    ''' Source are rebuilt, and anything else is dropped; Asynchronous Processing, which SqlClient
    ''' refuses, too. Example: "Provider=X;User ID=u;Data Source=S" gives "User ID=u;Data
    ''' Source=S;Application Name=Dealing Manager".
    ''' </summary>
    Public Function GetValidCS(ByVal Connect_StringOLE As String) As String
        ' Holds the OLE string split on semicolons. Any semicolon inside a value therefore splits
        ' that value into separate elements.
        Dim CSElements() As String
        Dim iElementCount As Integer

        'Для строки
        Dim bIntegratedSecurity As Boolean = False
        ' Records that an Asynchronous element was seen. Only bCurrentElement decides whether the
        ' element is copied.
        Dim bAsyncProc As Boolean = False
        ' Reset to True for each element. The matching branch leaves it True for copied keys and
        ' sets it False for keys that are rebuilt or dropped.
        Dim bCurrentElement As Boolean = False

        'Для адреса сети сервера
        Dim sServerNetAddress As String = ""
        Dim sServerName As String = ""

        GetValidCS = ""

        ' With Resume Next, a statement that fails is skipped. For example, a Data Source element
        ' with no "=" makes Split("=")(1) fail, so sServerName keeps its previous value and the
        ' loop goes on.
        On Error Resume Next

        'Разбираем оригинальную строку на элементы
        If Connect_StringOLE.Length <= 0 Then Return ""

        CSElements = Connect_StringOLE.Split(";")

        GetValidCS = ""
        'Перебираем все элементы строки Connect_StringOLE определяем какие подходят для создаваемой строки
        For iElementCount = 0 To CSElements.GetUpperBound(0)

            bCurrentElement = True

            ' Empty branches mean "copy unchanged". Matching is by prefix, so "Persist Security
            ' Info=False" matches "Persist Security", and a key such as "PasswordX" would be
            ' copied too.
            If UCase(CSElements(iElementCount)).StartsWith(UCase("Password")) Then

            ElseIf UCase(CSElements(iElementCount)).StartsWith(UCase("Persist Security")) Then

            ElseIf UCase(CSElements(iElementCount)).StartsWith(UCase("Integrated Security")) Then
                bIntegratedSecurity = True
                bCurrentElement = False

            ElseIf UCase(CSElements(iElementCount)).StartsWith(UCase("Initial Catalog")) Then

            ElseIf UCase(CSElements(iElementCount)).StartsWith(UCase("Network Address")) Then
                sServerNetAddress = Replace(CSElements(iElementCount).Split("=")(1), ":", ",")
                bCurrentElement = False

            ElseIf UCase(CSElements(iElementCount)).StartsWith(UCase("Packet Size")) Then

            ElseIf UCase(CSElements(iElementCount)).StartsWith(UCase("Workstation ID")) Then

            ElseIf UCase(CSElements(iElementCount)).StartsWith(UCase("User ID")) Then

            ElseIf UCase(CSElements(iElementCount)).StartsWith(UCase("Application Name")) Then

            ElseIf UCase(CSElements(iElementCount)).StartsWith(UCase("Data Source")) Then
                sServerName = CSElements(iElementCount).Split("=")(1)
                bCurrentElement = False

            ElseIf UCase(CSElements(iElementCount)).StartsWith(UCase("Asynchronous")) Then
                bAsyncProc = True
                bCurrentElement = False

            Else
                bCurrentElement = False
            End If

            'Выбираем элемент для формируемой строки с условием
            If Not bCurrentElement Then
                'Do Nothing
            ElseIf Len(GetValidCS) > 0 Then
                GetValidCS = GetValidCS & ";" & CSElements(iElementCount)
            Else
                GetValidCS = CSElements(iElementCount)
            End If
        Next

        'Добавляем обязательные элементы
        If bIntegratedSecurity Then
            ' Any Integrated Security element, whatever its value, becomes Integrated
            ' Security=true.
            GetValidCS = GetValidCS & ";Integrated Security=true"
        End If

        'Поддержка соединения с сетью
        If Len(sServerNetAddress) > 0 Then
            If sServerName.Contains("\") Then
                If UCase(sServerName.Split("\")(0)) = UCase(sServerNetAddress) Then
                    GetValidCS = GetValidCS & ";Data Source=tcp:" & sServerName
                Else
                    GetValidCS = GetValidCS & ";Data Source=tcp:" & sServerNetAddress & "\" & sServerName.Split("\")(1)
                End If
            Else
                ' With no instance name, the network address is used unless it equals the server
                ' name. The tcp: prefix forces the TCP protocol in SqlClient.
                If UCase(sServerNetAddress) = UCase(sServerName) Then
                    GetValidCS = GetValidCS & ";Data Source=tcp:" & sServerName
                Else
                    GetValidCS = GetValidCS & ";Data Source=tcp:" & sServerNetAddress
                End If

            End If

        Else
            ' Without a network address, the original server name is added back as it was. If the
            ' OLE string had no Data Source element, it is added with an empty value.
            GetValidCS = GetValidCS & ";Data Source=" & sServerName
        End If

        ' The application name is always appended. Any Application Name element copied earlier
        ' stays in the string as well.
        GetValidCS = GetValidCS & ";Application Name=Dealing Manager"

    End Function


End Module
