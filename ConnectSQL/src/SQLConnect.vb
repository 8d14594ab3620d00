' Exposes connection setup, logging, messaging, compression and message-box services to COM
' clients through one creatable class that mostly reads and writes items of two shared keyed
' collections, mdConnectionParameters and mdDefaultValues. The connect methods fill those items
' from arguments, from a parsed connection string or from discrete parameters, derive the
' AdminLogon and ServiceLogon flags from LogonType, and then call InitRegestry or GetSQLConnect.
' Unload_AppSQL undoes that work in order: it logs off, unloads the messenger, stops the log timer
' and releases the common object, then calls SaveRegistry. Because Option Explicit is Off, a
' misspelt variable name here silently creates a new variable instead of failing to compile.
Option Explicit Off
Imports System.IO.Compression
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading.Thread
Imports System.IO

''' <summary>
''' ComClass ties the class, its default interface and its events interface to the three GUID
''' constants below, so a change to any constant gives COM clients a different identity.
''' </summary>
<ComClass(SQLConnect.ClassId, SQLConnect.InterfaceId, SQLConnect.EventsId)> _
Public Class SQLConnect

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "5A9985D0-7D81-42E4-9D96-BF9566C76F3F"
    Public Const InterfaceId As String = "7C4F3DB9-4A64-4D8B-9746-3F625CDCC526"
    Public Const EventsId As String = "0DDC2F74-8E11-4A1B-B4C4-72985B199951"
#End Region

    ' A creatable COM class must have a Public Sub New()  
    ' with no parameters; otherwise, the class will not be 
    ' registered in the COM registry and will not be creatable via CreateObject. 
    Public Sub New()
        MyBase.New()
        ' Errors from ActivateCommonObject are swallowed, so CreateObject still returns an
        ' instance even if that activation fails.
        On Error Resume Next
        Call ActivateCommonObject()
    End Sub

    ''' <summary>
    ''' The property has no declared type, so it is Object, and it passes on whatever
    ''' Main.CommonObject holds.
    ''' </summary>
    Public ReadOnly Property CommonObject()
        Get
            CommonObject = Main.CommonObject
        End Get
    End Property

    Public Property CultureName() As String
        Get
            ' GetConnectByString and DefaultValues pick their Russian or English error texts from
            ' this culture name. Any name starting with "ru" in any case, such as "ru-RU", selects
            ' the Russian text.
            CultureName = CurrentThread.CurrentCulture.Name
        End Get
        Set(ByVal value As String)
            ' My.Application.ChangeCulture changes the culture of the current thread, so the
            ' getter above reads back the new name at once.
            My.Application.ChangeCulture(value)
        End Set
    End Property

    ''' <summary>
    ''' Prepares a connection that InitRegestry completes. LogonType 0 is the default and makes an
    ''' ordinary logon. Because of Resume Next, an error raised by InitRegestry leaves the Boolean
    ''' result at its default, False.
    ''' </summary>
    Public Function InitDBSQL( Optional ApplicationID As Integer = 1004, _
                               Optional ConnectString As String = "", _
                               Optional StartMes As Boolean = True, _
                               Optional vLogonType As Short = 0  ) As Boolean

        On Error Resume Next
        mdConnectionParameters.Item("LogonType").Value = vLogonType
        mdConnectionParameters.Item("AppType").Value = ApplicationID
        mdDefaultValues.Item("StartMessenger").Value = StartMes
        ' Both flags are cleared before the Select so that a flag from an earlier call cannot
        ' linger. For example, vLogonType 2 gives AdminLogon False and ServiceLogon True, and an
        ' unmatched value such as 5 leaves both False.
        mdConnectionParameters.Item("AdminLogon").Value = False
        mdConnectionParameters.Item("ServiceLogon").Value = False
        Select Case mdConnectionParameters.Item("LogonType").Value
            Case 1
                mdConnectionParameters.Item("AdminLogon").Value = True
            Case 2
                mdConnectionParameters.Item("ServiceLogon").Value = True
        End Select
        ' An empty ConnectString keeps whatever connection string is already stored instead of
        ' clearing it.
        If ConnectString.Length > 0 Then mdDefaultValues.Item("ConnectionString").Value = ConnectString
        InitDBSQL = InitRegestry()

    End Function

    ''' <summary>
    ''' Acts like InitDBSQL with vLogonType 1, except for the default application ID. The logon type
    ''' and both flags are fixed here rather than taken from the caller.
    ''' </summary>
    Public Function InitDBAdminSQL(Optional ApplicationID As Integer = 1002, _
                                   Optional ConnectString As String = "", _
                                   Optional StartMes As Boolean = True) As Boolean

        On Error Resume Next
        mdConnectionParameters.Item("LogonType").Value = 1
        mdConnectionParameters.Item("AppType").Value = ApplicationID
        mdDefaultValues.Item("StartMessenger").Value = StartMes
        mdConnectionParameters.Item("AdminLogon").Value = True
        mdConnectionParameters.Item("ServiceLogon").Value = False
        If ConnectString.Length > 0 Then mdDefaultValues.Item("ConnectionString").Value = ConnectString
        InitDBAdminSQL = InitRegestry()

    End Function

    ''' <summary>
    ''' Acts like InitDBSQL with vLogonType 2: LogonType is fixed at 2 and only ServiceLogon is set,
    ''' with 1003 as the default application ID.
    ''' </summary>
    Public Function InitDBServiceSQL(Optional ApplicationID As Integer = 1003, _
                                     Optional ConnectString As String = "", _
                                     Optional StartMes As Boolean = True) As Boolean

        On Error Resume Next
        mdConnectionParameters.Item("LogonType").Value = 2
        mdConnectionParameters.Item("AppType").Value = ApplicationID
        mdDefaultValues.Item("StartMessenger").Value = StartMes
        mdConnectionParameters.Item("AdminLogon").Value = False
        mdConnectionParameters.Item("ServiceLogon").Value = True
        If ConnectString.Length > 0 Then mdDefaultValues.Item("ConnectionString").Value = ConnectString
        InitDBServiceSQL = InitRegestry()

    End Function

    ''' <summary>
    ''' Reconnects with the parameters already stored. Only when WithLogining is True does it first
    ''' log off and tear down the messenger, so a plain reconnect keeps the messenger running.
    ''' </summary>
    Public Function ReconnectSQL( ByVal WithLogining As Boolean, _
                                  Optional WithMessages As Boolean = True) As Boolean

        On Error Resume Next
        ' Starting at -1 means that if GetSQLConnect raises an error under Resume Next, res keeps
        ' a non-zero value and the method reports failure.
        Dim res As Integer = -1
        If WithLogining Then
            CheckLogOffSQL()
            If Not IsNothing(msgMessenger) Then
                msgMessenger.UnloadAll()
                DeactivateMesenger()
            End If
        End If

        Call mdStoreMessageToLog("Start Reconnect.", -1)

        res = GetSQLConnect(WithMessages, 0)
        Return (res = 0)

    End Function

    ''' <summary>
    ''' Parses an ADO-style connection string into separate connection parameters, connects, and
    ''' returns the stored LastConnectionError text through ConnectResult.
    ''' </summary>
    Public Function GetConnectByString(Con_Str As String, ByRef ConnectResult As String, _
                                       Optional WithMessages As Boolean = False, _
                                       Optional vStartMessenger As Boolean = True, _
                                       Optional vLogonType As Short = 0) As Boolean

        Dim LibPath As String = ""
        Dim res As Integer = -1

        On Error Resume Next
        ' LogonType is reset before the empty-string check, so even the early return below leaves
        ' LogonType at 0.
        mdConnectionParameters.Item("LogonType").Value = 0

        ' An empty string never reaches GetSQLConnect. Only a localized message is returned.
        If Con_Str.Length <= 0 Then
            If CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                ConnectResult = "Ошибка установления соединения с сервером БД. Отсутствуют параметры соединения."
            Else
                ConnectResult = "Error Establishing Database Connections. Connection Parameters is absent."
            End If

            Return False
        End If

        mdDefaultValues.Item("StartMessenger").Value = vStartMessenger
        mdConnectionParameters.Item("LogonType").Value = vLogonType
        mdConnectionParameters.Item("AdminLogon").Value = False
        mdConnectionParameters.Item("ServiceLogon").Value = False
        Select Case mdConnectionParameters.Item("LogonType").Value
            Case 1
                mdConnectionParameters.Item("AdminLogon").Value = True
            Case 2
                mdConnectionParameters.Item("ServiceLogon").Value = True
        End Select

        ' Protocol starts as Multi and becomes TCP only when the loop finds a Network Address key.
        mdConnectionParameters.Item("Protocol").Value = "Multi"
        Dim cnBuilder As New System.Data.Common.DbConnectionStringBuilder() With {.ConnectionString = Con_Str}
        ' A string that can't be read connects with nothing of an earlier connection.
        If cnBuilder Is Nothing Then
            ConnectResult = Err.Description
            Return False
        End If
        Dim cnValue As Object = Nothing
        ' IIf evaluates its arguments left to right, so TryGetValue fills cnValue before cnValue
        ' is read as the second argument. A missing key gives "".
        mdConnectionParameters.Item("Provider").Value = IIf(cnBuilder.TryGetValue("Provider", cnValue), cnValue, "")
        mdConnectionParameters.Item("ServerName").Value = IIf(cnBuilder.TryGetValue("Data Source", cnValue), cnValue, "")

        ' Keys are compared without regard to case, and any key not listed here is ignored.
        For Each elmKey As KeyValuePair(Of String, Object) In cnBuilder
            If 0 = String.Compare("Password", elmKey.Key, True) Then
                mdConnectionParameters.Item("Password").Value = CStr(elmKey.Value)
            ElseIf 0 = String.Compare("Initial Catalog", elmKey.Key, True) Then
                mdConnectionParameters.Item("DataBaseName").Value = CStr(elmKey.Value)
            ElseIf 0 = String.Compare("Network Address", elmKey.Key, True) Then
                ' A "host,port" value is split at the comma. For example, "srv01,1433" gives
                ' Adress "srv01" and Port "1433". Without a comma, the whole value becomes Adress
                ' and Port keeps its earlier value.
                If CStr(elmKey.Value).Contains(",") Then
                    mdConnectionParameters.Item("Port").Value = CStr(elmKey.Value).Split(CChar(","))(1)
                    mdConnectionParameters.Item("Adress").Value = CStr(elmKey.Value).Split(CChar(","))(0)
                Else
                    mdConnectionParameters.Item("Adress").Value = CStr(elmKey.Value)
                End If
                mdConnectionParameters.Item("Protocol").Value = "TCP"
            ElseIf 0 = String.Compare("Network Library", elmKey.Key, True) Then
                LibPath = CStr(elmKey.Value)
            ElseIf 0 = String.Compare("User ID", elmKey.Key, True) Then
                mdConnectionParameters.Item("UserName").Value = CStr(elmKey.Value)
            ElseIf 0 = String.Compare("Integrated Security", elmKey.Key, True) Then
                ' The value counts as integrated security when it equals "SSPI" in any case.
                ' OrElse then skips CBool, which could not convert that text. Otherwise CBool
                ' decides, so "true" gives True and "false" gives False.
                mdConnectionParameters.Item("IntegratedSecutity").Value = (0 = String.Compare("SSPI", CStr(elmKey.Value), True)) OrElse CBool(elmKey.Value)
            End If
        Next

        ' When the string gave no Provider, SQLOLEDB is used.
        mdConnectionParameters.Item("Provider").Value = IIf( _
            (mdConnectionParameters.Item("Provider").Value.Length = 0), _
           "SQLOLEDB", mdConnectionParameters.Item("Provider").Value)

        ' The network library is stored in the slot that matches the chosen protocol and the other
        ' slot is emptied, so ConnectionParameters reports the library that matches the protocol.
        If mdConnectionParameters.Item("Protocol").Value <> "TCP" Then
            mdConnectionParameters.Item("MultiLib").Value = LibPath
            mdConnectionParameters.Item("TCPLib").Value = ""
        Else
            mdConnectionParameters.Item("TCPLib").Value = LibPath
            mdConnectionParameters.Item("MultiLib").Value = ""
        End If

        Call mdStoreMessageToLog("Start Connecting By Connection String.", -1)

        res = GetSQLConnect(WithMessages, 0)
        ' ConnectResult is filled from LastConnectionError whether or not the connect succeeded.
        ConnectResult = CStr(mdDefaultValues.Item("LastConnectionError").Value)

        Return (res = 0)

    End Function

    ''' <summary>
    ''' Connects from separate values. Every connection item is overwritten, so nothing from an
    ''' earlier connection is carried over.
    ''' </summary>
    Public Function GetConnectByParameters( ByVal Protocol As Integer, _
                                            ByVal ServerName As String, _
                                            ByVal BaseName As String, _
                                            ByVal Adress As String, _
                                            ByVal Port As String, _
                                            ByVal NetLib As String, _
                                            ByVal User_Name As String, _
                                            ByVal inPassword As String, _
                                            ByRef ConnectResult As String, _
                                            Optional WithMessages As Boolean = False, _
                                            Optional SQLProvider As String = "SQLOLEDB", _
                                            Optional Integrated As Boolean = False, _
                                            Optional vStartMessenger As Boolean = True, _
                                            Optional vLogonType As Integer = 0) As Boolean

        ' res starts at -1, as in the other connect methods, so a GetSQLConnect that fails with an
        ' error is no success.
        Dim res As Integer = -1

        On Error Resume Next
        mdConnectionParameters.Item("ServerName").Value = ServerName
        ' Only 2 maps to Multi. Any other value, such as 1 or 0, maps to TCP.
        mdConnectionParameters.Item("Protocol").Value = IIf((Protocol = 2), "Multi", "TCP")
        mdConnectionParameters.Item("DataBaseName").Value = BaseName
        mdConnectionParameters.Item("Adress").Value = Adress
        mdConnectionParameters.Item("Port").Value = Port
        mdDefaultValues.Item("StartMessenger").Value = vStartMessenger
        mdConnectionParameters.Item("IntegratedSecutity").Value = Integrated

        If mdConnectionParameters.Item("Protocol").Value <> "TCP" Then
            mdConnectionParameters.Item("MultiLib").Value = NetLib
            mdConnectionParameters.Item("TCPLib").Value = ""
        Else
            mdConnectionParameters.Item("TCPLib").Value = NetLib
            mdConnectionParameters.Item("MultiLib").Value = ""
        End If

        mdConnectionParameters.Item("UserName").Value = User_Name
        mdConnectionParameters.Item("Password").Value = inPassword
        ' An empty SQLProvider falls back to SQLOLEDB, the same default used by
        ' GetConnectByString.
        mdConnectionParameters.Item("Provider").Value = _
            IIf((SQLProvider.Length = 0), "SQLOLEDB", SQLProvider)
        mdConnectionParameters.Item("LogonType").Value = vLogonType

        mdConnectionParameters.Item("AdminLogon").Value = False
        mdConnectionParameters.Item("ServiceLogon").Value = False
        ' The same LogonType-to-flag rule as in InitDBSQL: 1 sets AdminLogon, 2 sets ServiceLogon,
        ' and any other value leaves both False.
        Select Case mdConnectionParameters.Item("LogonType").Value
            Case 1
                mdConnectionParameters.Item("AdminLogon").Value = True
            Case 2
                mdConnectionParameters.Item("ServiceLogon").Value = True
        End Select

        res = GetSQLConnect(WithMessages, 0)
        ConnectResult = CStr(mdDefaultValues.Item("LastConnectionError").Value)

        Return (res = 0)

    End Function

    ''' <summary>
    ''' Builds a pipe-separated Key=Value string with the same field names that
    ''' GetConnectByParameters takes. Protocol is written as 2 for Multi and 1 otherwise, so a
    ''' connection made with Protocol 3 reads back as 1. NetLib comes from the slot that matches the
    ''' protocol. When WithPassword is False, the Password pair is left out entirely.
    ''' </summary>
    Public ReadOnly Property ConnectionParameters(Optional ByVal WithPassword As Boolean = True) As String
        Get
            ConnectionParameters = "Protocol=" & _
                                   IIf((mdConnectionParameters.Item("Protocol").Value = "Multi"), "2", "1") & _
                                   "|ServerName=" & mdConnectionParameters.Item("ServerName").Value & _
                                   "|BaseName=" & mdConnectionParameters.Item("DataBaseName").Value & _
                                   "|Adress=" & mdConnectionParameters.Item("Adress").Value & _
                                   "|Port=" & mdConnectionParameters.Item("Port").Value & _
                                   "|SQLProvider=" & mdConnectionParameters.Item("Provider").Value & _
                                   "|UserName=" & mdConnectionParameters.Item("UserName").Value & _
                                   "|NetLib=" & _
                                   IIf((mdConnectionParameters.Item("Protocol").Value = "Multi"), _
                                       mdConnectionParameters.Item("MultiLib").Value, _
                                       mdConnectionParameters.Item("TCPLib").Value) & _
                                   IIf(WithPassword, "|Password=" & mdConnectionParameters.Item("Password").Value, "") & _
                                   IIf(CBool(mdConnectionParameters.Item("IntegratedSecutity").Value), "|Integrated=True", "|Integrated=False")
        End Get
    End Property

    ''' <summary>
    ''' SaveRegistry runs whether or not WithLogOff is set. The logoff, messenger, log-timer and
    ''' common-object teardown run only when it is True, and in that order.
    ''' </summary>
    Public Sub Unload_AppSQL(Optional ByVal WithLogOff As Boolean = True)

        On Error Resume Next
        If WithLogOff Then
            CheckLogOffSQL()
            If Not IsNothing(msgMessenger) Then
                msgMessenger.UnloadAll()
                DeactivateMesenger()
            End If
            Call CheckLogTimer(0)
            Call DeactivateCommonObject()
        End If

        Call SaveRegistry()

    End Sub

    ''' <summary>
    ''' Returns False when no messenger is active. Otherwise it returns the messenger's result, and
    ''' an error under Resume Next leaves that result False.
    ''' </summary>
    Public Function SetMessage(ByVal MessageText As String, Optional ByVal MsgType As Integer = 1002) As Boolean

        On Error Resume Next
        If IsNothing(msgMessenger) Then Return False

        SetMessage = msgMessenger.SendNewMessage(MessageText, MsgType)

    End Function

    ''' <summary>
    ''' Like SetMessage, this returns False when there is no messenger and otherwise passes on the
    ''' messenger's result.
    ''' </summary>
    Public Function StoreLogFromBase(ByVal LogDate As Date) As Boolean

        On Error Resume Next
        If IsNothing(msgMessenger) Then Return False

        StoreLogFromBase = msgMessenger.StoreLogFromBase(LogDate)

    End Function

    Public Function StoreScreenFromBase(Optional ByVal ModeScr As Integer = 1) As Boolean

        On Error Resume Next
        If IsNothing(msgMessenger) Then Return False

        StoreScreenFromBase = msgMessenger.StoreScreenFromBase(ModeScr)

    End Function

    ''' <summary>
    ''' Forwards to mdChangeUserPassword with the fixed arguments 1 and an empty string.
    ''' </summary>
    Public Function ChangePasswordSQL() As Boolean
        ChangePasswordSQL = mdChangeUserPassword(1, "")
    End Function

    Public Function ChangePasswordBy( ByVal OldPassword As String, _
                                      ByVal NewPassword As String, _
                                      Optional WithMessages As Boolean = True ) As Boolean
        ChangePasswordBy = mdChangePasswordBy(OldPassword, NewPassword, WithMessages)
    End Function

    Public Property IntegratedSecurity() As Boolean
        Get
            ' The value is kept in mdDefaultValues under the key EnabledIntegratedSecurity. It is
            ' separate from the IntegratedSecutity connection item that the connect methods set.
            IntegratedSecurity = mdDefaultValues.Item("EnabledIntegratedSecurity").Value
        End Get
        Set(ByVal value As Boolean)
            mdDefaultValues.Item("EnabledIntegratedSecurity").Value = value
        End Set
    End Property

    Public ReadOnly Property ConnectToSQL()
        Get
            ConnectToSQL = Nothing
        End Get
    End Property

    Public ReadOnly Property ConnStrToSQL() As String
        Get
            ConnStrToSQL = mdDefaultValues.Item("ConnectionString").Value
        End Get
    End Property

    Public ReadOnly Property ConnStringNet() As String
        Get
            ConnStringNet = mdDefaultValues.Item("ConnectionStringNET").Value
        End Get
    End Property

    Public ReadOnly Property UserNameSQL() As String
        Get
            UserNameSQL = mdConnectionParameters.Item("UserName").Value
        End Get
    End Property

    Public ReadOnly Property LogonTypeSQL() As Integer
        Get
            LogonTypeSQL = CInt(mdConnectionParameters.Item("LogonType").Value)
        End Get
    End Property

    Public ReadOnly Property BaseNameSQL() As String
        Get
            BaseNameSQL = mdConnectionParameters.Item("DataBaseName").Value
        End Get
    End Property

    Public ReadOnly Property ServerNameSQL() As String
        Get
            Dim vServerName As String = mdConnectionParameters.Item("ServerName").Value
            ' When ServerName is empty or holds only spaces and double quotes, for example a value
            ' of two quote characters, the ServerInstance item is returned instead.
            If vServerName.Trim(New Char() {" "c, """"c}).Length = 0 Then
                vServerName = mdConnectionParameters.Item("ServerInstance").Value
            End If
            Return vServerName
        End Get
    End Property

    Public ReadOnly Property DefKeyPathSQL() As String
        Get
            DefKeyPathSQL = mdDefaultValues.Item("DefaultKeyPath").Value
        End Get
    End Property

    Public Property SpecialKey() As String
        Get
            SpecialKey = CStr(mdDefaultValues.Item("SpecialKey").Value)
        End Get
        Set(ByVal value As String)
            mdDefaultValues.Item("SpecialKey").Value = value
        End Set
    End Property

    ''' <summary>
    ''' The getter looks in the connection parameters first, so a key present in both collections
    ''' returns its connection-parameter value. The setter writes only to mdDefaultValues. A key
    ''' found only among the connection parameters therefore throws "not found" on set, even though
    ''' the getter can read it.
    ''' </summary>
    Public Property DefaultValues(ByVal PropertyKey As String)
        Get
            If mdConnectionParameters.ContainsKey(PropertyKey) Then
                DefaultValues = mdConnectionParameters.Item(PropertyKey).Value
            ElseIf mdDefaultValues.ContainsKey(PropertyKey) Then
                DefaultValues = mdDefaultValues.Item(PropertyKey).Value
            Else
                If CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    Throw New Exception("Свойство [" & PropertyKey & "] отсутствует в коллекции.")
                Else
                    Throw New Exception("Property [" & PropertyKey & "] not found.")
                End If
            End If
        End Get
        Set(value)
            ' The read-only check runs first and ignores case, so a listed key is refused even
            ' when it exists in mdDefaultValues.
            If ReadOnlyKeys.Contains(PropertyKey, StringComparer.CurrentCultureIgnoreCase) Then
                If CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    Throw New Exception("Свойство [" & PropertyKey & "] не подлежит изменению.")
                Else
                    Throw New Exception("Property [" & PropertyKey & "] marked as readonly.")
                End If
            ElseIf Not mdDefaultValues.ContainsKey(PropertyKey) Then
                If CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    Throw New Exception("Свойство [" & PropertyKey & "] отсутствует в коллекции.")
                Else
                    Throw New Exception("Property [" & PropertyKey & "] not found.")
                End If
            Else
                mdDefaultValues.Item(PropertyKey).Value = value
            End If
        End Set
    End Property

    Public Property SecurityFlag() As Boolean
        Get
            ' This property only passes values to and from the Secu_Flag variable.
            SecurityFlag = Secu_Flag
        End Get
        Set(ByVal value As Boolean)
            Secu_Flag = value
        End Set
    End Property

    Public Property CurrentAppID() As Integer
        Get
            CurrentAppID = CInt(mdConnectionParameters.Item("AppType").Value)
        End Get
        Set(ByVal value As Integer)
            mdConnectionParameters.Item("AppType").Value = value
        End Set
    End Property

    Public Property CaptionDialog() As String
        Get
            CaptionDialog = mdDefaultValues.Item("DialogCaption").Value
        End Get
        Set(ByVal value As String)
            mdDefaultValues.Item("DialogCaption").Value = value
        End Set
    End Property

    Public ReadOnly Property DLLPath() As String
        Get
            ' Gives the file path of the assembly that holds this code.
            DLLPath = Assembly.GetExecutingAssembly.Location
        End Get
    End Property

    Public ReadOnly Property SQLVersion As String
        Get
            ' This reads the collection through its default indexer, the same as calling .Item.
            SQLVersion = mdConnectionParameters("SQLVersion").Value
        End Get
    End Property

    Public ReadOnly Property AppPath() As String
        Get
            AppPath = My.Application.Info.DirectoryPath
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Version = My.Application.Info.Version.ToString()
        End Get
    End Property

    ''' <summary>
    ''' The returned object is typed as Object, so COM clients reach it through late binding.
    ''' </summary>
    Public Function GetDataSourceNet()
        GetDataSourceNet = New DataSourceNET()
    End Function

    Public Function GetDataTableCOM()
        GetDataTableCOM = New DataTableCOM
    End Function

    ''' <summary>
    ''' bData must already be a Byte array, because DirectCast throws for any other type. CompLevel
    ''' is cast to System.IO.Compression.CompressionLevel, so 0 means Optimal, 1 means Fastest and 2
    ''' means NoCompression.
    ''' </summary>
    Public Function CompressData(ByVal bData As Object, _
                                 Optional ByVal CompLevel As Integer = 0, _
                                 Optional ByVal WithMessage As Boolean = False )
        CompressData = mdCompressData(DirectCast(bData, Byte()), _
                                      CType(CompLevel, CompressionLevel), WithMessage)
    End Function

    Public Function DecompressData(ByVal bData As Object, _
                                   Optional ByVal WithMessage As Boolean = False )
        ' As in CompressData, the argument must be a Byte array or DirectCast throws.
        DecompressData = mdDecompressData(DirectCast(bData, Byte()), WithMessage)
    End Function

    Public Function GetSpecialFolderPath(ByVal NumericFolder As Integer) As String
        ' The integer is cast to Environment.SpecialFolder, so 5, for example, gives the user's
        ' documents folder. A number outside the enumeration makes GetFolderPath throw
        ' ArgumentException.
        GetSpecialFolderPath = Environment.GetFolderPath(CType(NumericFolder, Environment.SpecialFolder))
    End Function

    Public Function GetTMPFolderName() As String
        ' Path.GetTempPath returns the temporary folder with a trailing directory separator.
        GetTMPFolderName = Path.GetTempPath
    End Function

    Public Property LogFileName() As String
        Get
            ' The getter does not read back the stored LogFileName item. It returns whatever
            ' mdGetLogFilePath builds when given Nothing.
            LogFileName = mdGetLogFilePath(Nothing)
        End Get
        Set(ByVal value As String)
            mdDefaultValues.Item("LogFileName").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts a Date, or a number read as an OLE Automation date. In that case the whole part
    ''' counts days and the fraction is the time of day, so .5 means noon. Any other input,
    ''' including Nothing, is passed on as Nothing.
    ''' </summary>
    Public Function GetLogFileNameByDate(LogDate As Object) As String

        On Error Resume Next
        If IsDate(LogDate) Then
            GetLogFileNameByDate = mdGetLogFilePath(LogDate)
        ElseIf IsNumeric(LogDate) Then
            GetLogFileNameByDate = mdGetLogFilePath(Date.FromOADate(CDbl(LogDate)))
        Else
            GetLogFileNameByDate = mdGetLogFilePath(Nothing)
        End If

    End Function

    ''' <summary>
    ''' Always returns True, whatever happens while the message is logged.
    ''' </summary>
    Public Function StoreMessageToLog(MessageText As String) As Boolean
        Call mdStoreMessageToLog(MessageText, -1)
        Return True
    End Function

    ''' <summary>
    ''' Always returns True, like StoreMessageToLog, and logs the error with the same -1 argument.
    ''' </summary>
    Public Function StoreErrorToLog(ErrNumber As Integer, _
                                    ErrDescription As String) As Boolean
        Call mdStoreErrorToLog(ErrNumber, ErrDescription, -1)
        Return True
    End Function

    ''' <summary>
    ''' Turns numeric codes into named message parameters before showing the message. Buttons value
    ''' 3 asks for dialog-style parameters, and every other value gets the non-dialog set.
    ''' </summary>
    Public Function MsgActivate( ByVal msgText As String, _
                                 Optional ByVal CurrentIcon As Integer = 1, _
                                 Optional ByVal CurrentButtons As Integer = 1, _
                                 Optional ByVal DefButton As Integer = 1, _
                                 Optional ByVal OwnerForm As Object = Nothing, _
                                 Optional ByVal Err_HelpFile As String = "", _
                                 Optional ByVal Err_HelpContext As Integer = -1, _
                                 Optional ByVal ParentHWND As Integer = -1) As Integer
        Dim MsgParams As Object = Nothing

        If CurrentButtons = 3 Then
            MsgParams = mdGetMessageParams(True)
        Else
            MsgParams = mdGetMessageParams(False)
        End If

        ' Icon codes map as follows: 0 to Information, 1 to Error, 2 to Question and 3 to Warning.
        ' Any other code also falls back to Error.
        Select Case CurrentIcon
            Case 0
                MsgParams.Add("CurrentIcon", "Information")
            Case 1
                MsgParams.Add("CurrentIcon", "Error")
            Case 2
                MsgParams.Add("CurrentIcon", "Question")
            Case 3
                MsgParams.Add("CurrentIcon", "Warning")
            Case Else
                MsgParams.Add("CurrentIcon", "Error")
        End Select

        ' Only DefButton 1 makes OK the default. Every other value makes Cancel the default.
        If DefButton = 1 Then
            MsgParams.Add("Default", "OK")
        Else
            MsgParams.Add("Default", "Cancel")
        End If

        If Not IsNothing(OwnerForm) Then
            ' The owner form is accessed through late binding, so it must expose an hWnd member.
            MsgParams.Add("ParentHWND", OwnerForm.hWnd)
        End If

        ' An explicit ParentHWND is added after the owner form's handle, and the value -1 means
        ' none was given.
        If ParentHWND <> -1 Then MsgParams.Add("ParentHWND", ParentHWND)

        MsgActivate = mdMsgActivate(msgText, MsgParams)

    End Function

    ''' <summary>
    ''' Takes a parameter object the caller built, typically one from GetMsgParams, and passes it to
    ''' mdMsgActivate unchanged. No code is mapped here.
    ''' </summary>
    Public Function MsgActivateEx( ByVal msgText As String, _
                                   Optional ByVal MsgParams As Object = Nothing) As Integer

        MsgActivateEx = mdMsgActivate(msgText, MsgParams)

    End Function

    ''' <summary>
    ''' Returns the same starting parameter set that MsgActivate fills, so callers can add their own
    ''' entries and pass the set to MsgActivateEx.
    ''' </summary>
    Public Function GetMsgParams(Optional ByVal isDialog As Boolean = False) As Object

        GetMsgParams = mdGetMessageParams(isDialog)

    End Function

End Class
