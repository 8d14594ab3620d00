' Holds the shared connection state of a database connection module: default settings,
' per-connection parameters, and two late-bound COM objects for service functions and messaging.
' ActivateCommonObject and InitMessenger create those objects once and reuse them on later calls,
' while the matching Deactivate routines drop them. InitRegestry selects a settings group by the
' SpecialKey default, copies the stored last-used SQL Server and PostgreSQL parameters into
' mdConnectionParameters and several module fields, then shows the login form and returns its
' result. Both dictionaries are keyed case-insensitively by setting name, so callers can look
' entries up without matching case.
Imports System.ServiceModel

<ServiceBehavior(ConcurrencyMode:=ConcurrencyMode.Single)> _
Partial Module Main

#Region " Service functions and variables "

    Friend SaveLogInProgressFlag As Boolean = False
    Friend tmrSaveLog As Timers.Timer = Nothing

    ''' <summary>
    ''' Late-bound COM objects created through CreateObject. Nothing means not yet created, and the
    ''' activation functions treat any value other than Nothing as already active.
    ''' </summary>
    Public CommonObject As Object = Nothing
    Public msgMessenger As Object = Nothing

    Public DataBaseKey As String
    Public Change_Password As Boolean = False
    Public StoreFailed As Boolean = False
    Public LogTable As DataTable = Nothing

    Public UserNamePGSQL As String
    Public HostPGSQL As String
    Public PortPGSQL As String
    Public DataBasePGSQL As String
    Public UserNameHSTR As String = ""
    Public ServerNameHSTR As String = ""
    Public AdressHSTR As String = ""
    Public SQLServerHSTR As String = ""
    Public NewPasswordStr As String = ""
    Public Secu_Flag As Boolean

    Public GetNewDataBasePath As String

#End Region

#Region " GetWindowRect declaration "

    Friend Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As Integer) As Integer
    Friend Declare Function GetWindowRect Lib "user32" (ByVal hwnd As Integer, ByVal lpRect As RECT) As Integer

#End Region

    ''' <summary>
    ''' Module-wide settings, each wrapped in a ValueBase so its Value can be read and replaced in
    ''' place. The comparer makes lookups case-insensitive under the current culture, so "timeout"
    ''' finds the "TimeOut" entry. Item throws if a key is absent, so a new setting must be added
    ''' here before any code reads it.
    ''' </summary>
    Public mdDefaultValues As New Dictionary(Of String, Object)(StringComparer.CurrentCultureIgnoreCase) From { _
        {"ConnectionString", New ValueBase(Of String)("")}, _
        {"ConnectionStringNET", New ValueBase(Of String)("")}, _
        {"ConnectionStringPGSQL", New ValueBase(Of String)("")}, _
        {"ConnectionType", New ValueBase(Of Integer)(0)}, _
        {"KeyPath", New ValueBase(Of String)("HKEY_CURRENT_USER\Software\Dealing, Ltd.\Dealing Manager\")}, _
        {"SpecialKey", New ValueBase(Of String)("")}, _
        {"DefaultKeyPath", New ValueBase(Of String)("")}, _
        {"LastConnectionError", New ValueBase(Of String)("")}, _
        {"StoreTiming", New ValueBase(Of Boolean)(False)}, _
        {"BulkCopyTimeout", New ValueBase(Of Integer)(300)}, _
        {"StoreMessages", New ValueBase(Of Boolean)(False)}, _
        {"TimeOut", New ValueBase(Of Integer)(30)}, _
        {"ConnectionTimeOut", New ValueBase(Of Integer)(30)}, _
        {"StopAnyError", New ValueBase(Of Boolean)(False)}, _
        {"MessageRaised", New ValueBase(Of Boolean)(False)}, _
        {"DialogCaption", New ValueBase(Of String)("")}, _
        {"EnabledIntegratedSecurity", New ValueBase(Of Boolean)(False)}, _
        {"StartMessenger", New ValueBase(Of Boolean)(False)}, _
        {"RefreshParameters", New ValueBase(Of Boolean)(True)}, _
        {"LogFileName", New ValueBase(Of String)("DManager")}, _
        {"LogFilePath", New ValueBase(Of String)("")}, _
        {"LogFolderName", New ValueBase(Of String)("LogFiles")}, _
        {"LogLastError", New ValueBase(Of String)("")}, _
        {"LogStoredDB", New ValueBase(Of Integer)(0)}, _
        {"CodeName", New ValueBase(Of String)("windows-1251")}, _
        {"IntegratedSecurityOnly", New ValueBase(Of Boolean)(False)}, _
        {"NETConnectionOnly", New ValueBase(Of Boolean)(False)} _
    }
    ''' <summary>
    ''' Names keys from both dictionaries: LogonType, AdminLogon, ServiceLogon, SQLVersion and
    ''' PGSQLVersion exist only in mdConnectionParameters. A List compares strings case-sensitively
    ''' by default, unlike the dictionaries.
    ''' </summary>
    Public ReadOnlyKeys As New List(Of String) From {"ConnectionString", "ConnectionStringNET", "KeyPath", "SpecialKey", "DefaultKeyPath", "LastConnectionError", _
                                                     "StartMessenger", "LogonType", "AdminLogon", "ServiceLogon", "LogFilePath", "LogLastError", "ConnectionType", _
                                                     "ConnectionStringPGSQL", "PGSQLVersion", "SQLVersion"}
    ''' <summary>
    ''' Parameters of the current connection. The first four entries are taken from mdDefaultValues
    ''' when the module initializes. The rest start empty, False or zero, except ClientEncodingPSQL,
    ''' which starts as Windows-1251, until InitRegestry overwrites many of them from saved
    ''' settings.
    ''' </summary>
    Public mdConnectionParameters As New Dictionary(Of String, Object)(StringComparer.CurrentCultureIgnoreCase) From { _
        {"ConnectionString", mdDefaultValues.Item("ConnectionString")}, _
        {"ConnectionStringNET", mdDefaultValues.Item("ConnectionStringNET")}, _
        {"ConnectionStringPGSQL", mdDefaultValues.Item("ConnectionStringPGSQL")}, _
        {"ConnectionType", mdDefaultValues.Item("ConnectionType")}, _
        {"LogonType", New ValueBase(Of Integer)(0)}, _
        {"AppType", New ValueBase(Of Integer)(0)}, _
        {"Password", New ValueBase(Of String)("")}, _
        {"UserName", New ValueBase(Of String)("")}, _
        {"ServerName", New ValueBase(Of String)("")}, _
        {"Protocol", New ValueBase(Of String)("")}, _
        {"Adress", New ValueBase(Of String)("")}, _
        {"Provider", New ValueBase(Of String)("")}, _
        {"TCPLib", New ValueBase(Of String)("")}, _
        {"MultiLib", New ValueBase(Of String)("")}, _
        {"DataBaseName", New ValueBase(Of String)("")}, _
        {"IntegratedSecutity", New ValueBase(Of Boolean)(False)}, _
        {"SQLVersion", New ValueBase(Of String)("")}, _
        {"Port", New ValueBase(Of String)("")}, _
        {"AdminLogon", New ValueBase(Of Boolean)(False)}, _
        {"ServiceLogon", New ValueBase(Of Boolean)(False)}, _
        {"ServerInstance", New ValueBase(Of String)("")}, _
        {"PortPGSQL", New ValueBase(Of String)("")}, _
        {"PasswordPGSQL", New ValueBase(Of String)("")}, _
        {"UserNamePGSQL", New ValueBase(Of String)("")}, _
        {"DataBaseNamePGSQL", New ValueBase(Of String)("")}, _
        {"HostPGSQL", New ValueBase(Of String)("")}, _
        {"PGSQLVersion", New ValueBase(Of String)("")}, _
        {"IntegratedSecurityPGSQL", New ValueBase(Of Boolean)(False)}, _
        {"PassFilePGSQL", New ValueBase(Of String)("")}, _
        {"SSLModePSQL", New ValueBase(Of Integer)(0)}, _
        {"SSLCertificatePGSQL", New ValueBase(Of String)("")}, _
        {"SSLKeyPSQL", New ValueBase(Of String)("")}, _
        {"SSLPasswordPGSQL", New ValueBase(Of String)("")}, _
        {"RootCertificatePSQL", New ValueBase(Of String)("")}, _
        {"CheckCertificateRevocationPGSQL", New ValueBase(Of Boolean)(False)}, _
        {"KerberosServiceNamePSQL", New ValueBase(Of String)("")}, _
        {"IncludeRealmPGSQL", New ValueBase(Of Boolean)(False)}, _
        {"ClientEncodingPSQL", New ValueBase(Of String)("Windows-1251")} _
    }

    Public Function ActivateCommonObject() As Boolean

        ' An existing object is reused, so repeated calls create at most one instance until
        ' DeactivateCommonObject clears it.
        If Not IsNothing(CommonObject) Then
            Return True
        End If
        Try
            ' If the ProgID cannot be found, CreateObject throws. The Catch below handles that
            ' case as well.
            CommonObject = CreateObject("CommonDealing.Work")
        Catch e As Exception
            ' A culture name such as ru-RU upper-cases to RU-RU and selects the Russian message,
            ' while any other culture gets the English one. The failure is shown through
            ' mdMsgActivate rather than logged.
            If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                mdMsgActivate("Ошибка активизации объекта сервисных функций. [" & e.Message & "].", Nothing)
            Else
                mdMsgActivate("Error Activate Dealing Service Object. [" & e.Message & "].", Nothing)
            End If
            Return False
        End Try

        ' CreateObject returned without throwing, so this is True unless it produced Nothing.
        Return (Not IsNothing(CommonObject))

    End Function

    Public Sub DeactivateCommonObject()
        On Error Resume Next

        If IsNothing(CommonObject) Then
            Exit Sub
        End If
        ' Only the reference is cleared here, and releasing the COM object is left to the runtime.
        ' DeactivateMesenger, by contrast, releases its object explicitly.
        CommonObject = Nothing

    End Sub

    Public Function InitMessenger() As Boolean

        ' When messaging is turned off, the function reports success without creating anything, so
        ' callers need not check the setting themselves. Value is read late-bound and converted to
        ' Boolean by Not.
        If Not mdDefaultValues.Item("StartMessenger").Value Then
            Return True
        End If

        If Not IsNothing(msgMessenger) Then
            Return True
        End If

        Try
            msgMessenger = CreateObject("ServerMessenger.Messenger")
        Catch e As Exception
            ' Unlike ActivateCommonObject, a failure here is written to the log through
            ' mdStoreErrorToLog instead of being shown, with the same Russian-or-English choice by
            ' culture.
            If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                mdStoreErrorToLog(-2, "Ошибка активизации объекта контроля связи с системой. [" & e.Message & "].", -1)
            Else
                mdStoreErrorToLog(-2, "Error Activate Dealing Messages Object. Error Number [" & e.Message & "].", -1)
            End If
            Return False
        End Try

        Return True

    End Function

    Public Sub DeactivateMesenger()
        On Error Resume Next

        If IsNothing(msgMessenger) Then
            Exit Sub
        End If
        ' FinalReleaseComObject drops every runtime reference count on the wrapper at once, so the
        ' COM server can free the object now rather than at garbage collection. The field is then
        ' cleared so that InitMessenger will create a new object on its next call.
        Runtime.InteropServices.Marshal.FinalReleaseComObject(msgMessenger)
        msgMessenger = Nothing

    End Sub

    Public Function InitRegestry() As Boolean

        ' With errors resumed, a setting that is missing or fails its CStr, CBool or CInt
        ' conversion is skipped and the next line runs. The dictionary then keeps its previous
        ' value for that key.
        On Error Resume Next

        ' SettingsKey must be set, and the settings reloaded under it, before the reads below,
        ' because it selects which stored settings group they come from.
        My.Settings.SettingsKey = CStr(mdDefaultValues.Item("SpecialKey").Value)
        My.Settings.Reload()

        ' The full key path is KeyPath followed directly by SpecialKey, with no separator added.
        ' With SpecialKey "Test", the result is the KeyPath text ending in Test.
        mdDefaultValues.Item("DefaultKeyPath").Value = CStr(mdDefaultValues.Item("KeyPath").Value) & CStr(mdDefaultValues.Item("SpecialKey").Value)

#Region " Reading Last Parameters from Registry "

        ' Only these keys are restored. Password, PasswordPGSQL, SSLPasswordPGSQL, PassFilePGSQL,
        ' ServerInstance and the other unlisted keys keep their current values.
        mdConnectionParameters.Item("UserName").Value = CStr(My.Settings.Item("UserName"))
        mdConnectionParameters.Item("ServerName").Value = CStr(My.Settings.Item("ServerName"))
        mdConnectionParameters.Item("DataBaseName").Value = CStr(My.Settings.Item("DataBaseName"))
        mdConnectionParameters.Item("Protocol").Value = CStr(My.Settings.Item("Protocol"))
        mdConnectionParameters.Item("Adress").Value = CStr(My.Settings.Item("Adress"))
        mdConnectionParameters.Item("Port").Value = CStr(My.Settings.Item("Port"))
        mdConnectionParameters.Item("TCPLib").Value = CStr(My.Settings.Item("TCPLib"))
        mdConnectionParameters.Item("MultiLib").Value = CStr(My.Settings.Item("MultiLib"))
        mdConnectionParameters.Item("Provider").Value = CStr(My.Settings.Item("Provider"))
        mdConnectionParameters.Item("IntegratedSecutity").Value = CBool(My.Settings.Item("IntegratedSecutity"))
        mdConnectionParameters.Item("UserNamePGSQL").Value = CStr(My.Settings.Item("UserNamePGSQL"))
        mdConnectionParameters.Item("HostPGSQL").Value = CStr(My.Settings.Item("HostPGSQL"))
        mdConnectionParameters.Item("DataBaseNamePGSQL").Value = CStr(My.Settings.Item("DataBaseNamePGSQL"))
        mdConnectionParameters.Item("PortPGSQL").Value = CStr(My.Settings.Item("PortPGSQL"))
        mdConnectionParameters.Item("IntegratedSecurityPGSQL").Value = CBool(My.Settings.Item("IntegratedSecurityPGSQL"))

        mdConnectionParameters.Item("SSLModePSQL").Value = CInt(My.Settings.Item("SSLModePSQL"))
        mdConnectionParameters.Item("SSLCertificatePGSQL").Value = CStr(My.Settings.Item("SSLCertificatePGSQL"))
        mdConnectionParameters.Item("SSLKeyPSQL").Value = CStr(My.Settings.Item("SSLKeyPSQL"))
        mdConnectionParameters.Item("RootCertificatePSQL").Value = CStr(My.Settings.Item("RootCertificatePSQL"))
        mdConnectionParameters.Item("CheckCertificateRevocationPGSQL").Value = CBool(My.Settings.Item("CheckCertificateRevocationPGSQL"))
        mdConnectionParameters.Item("KerberosServiceNamePSQL").Value = CStr(My.Settings.Item("KerberosServiceNamePSQL"))
        mdConnectionParameters.Item("IncludeRealmPGSQL").Value = CBool(My.Settings.Item("IncludeRealmPGSQL"))
        mdConnectionParameters.Item("ClientEncodingPSQL").Value = CStr(My.Settings.Item("ClientEncodingPSQL"))

        ' These module fields are loaded from their own saved settings, separately from the
        ' dictionary. DataBasePGSQL reads the DataBasePGSQL setting, not DataBaseNamePGSQL.
        UserNameHSTR = CStr(My.Settings.Item("UserNameHSTR"))
        ServerNameHSTR = CStr(My.Settings.Item("ServerNameHSTR"))
        SQLServerHSTR = CStr(My.Settings.Item("SQLServerHSTR"))
        AdressHSTR = CStr(My.Settings.Item("AdressHSTR"))

        UserNamePGSQL = CStr(My.Settings.Item("UserNamePGSQL"))
        HostPGSQL = CStr(My.Settings.Item("HostPGSQL"))
        PortPGSQL = CStr(My.Settings.Item("PortPGSQL"))
        DataBasePGSQL = CStr(My.Settings.Item("DataBasePGSQL"))

#End Region

        ' The dialog opens only after the saved parameters are loaded into shared state. OK
        ' returns True and any other dialog result returns False. Using disposes the form on
        ' either return.
        Using frmLogin As New frmNewLogin
            If frmLogin.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Return True
            Else
                Return False
            End If
        End Using

        Return True

    End Function

End Module
