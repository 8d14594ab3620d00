Partial Module Main

    ''' <summary>
    ''' OLE DB connection string built from mdConnectionParameters. An empty UID or PSW falls back to
    ''' the stored UserName or Password. GetConnectByString parses this form back.
    ''' </summary>
    Public Function GetOLEConString(Optional ByVal UID As String = "", _
                                    Optional ByVal PSW As String = "", _
                                    Optional ByVal Integrated As Boolean = False) As String
        Dim sProvider As String = CStr(mdConnectionParameters("Provider").Value)
        Dim sConString As String = "Provider=" & IIf(sProvider.Length = 0, "SQLOLEDB", sProvider) & _
                                   ";Data Source=" & mdConnectionParameters("ServerName").Value & _
                                   ";Initial Catalog=" & mdConnectionParameters("DataBaseName").Value

        If Integrated Then
            sConString &= ";Integrated Security=SSPI"
        Else
            sConString &= ";User ID=" & IIf(UID.Length = 0, mdConnectionParameters("UserName").Value, UID) & _
                          ";Password=" & IIf(PSW.Length = 0, mdConnectionParameters("Password").Value, PSW)
        End If
        sConString &= ";Persist Security Info=True"

        If mdConnectionParameters("Protocol").Value = "TCP" Then
            sConString &= ";Network Address=" & mdConnectionParameters("Adress").Value & _
                          IIf(CStr(mdConnectionParameters("Port").Value).Length = 0, "", "," & mdConnectionParameters("Port").Value) & _
                          ";Network Library=" & mdConnectionParameters("TCPLib").Value
        ElseIf CStr(mdConnectionParameters("MultiLib").Value).Length > 0 Then
            sConString &= ";Network Library=" & mdConnectionParameters("MultiLib").Value
        End If

        Return sConString
    End Function

    ''' <summary>
    ''' SqlClient connection string for the same parameters as GetOLEConString.
    ''' </summary>
    Public Function GetNETConString(Optional ByVal UID As String = "", _
                                    Optional ByVal PSW As String = "", _
                                    Optional ByVal Integrated As Boolean = False) As String
        Return GetValidCS(GetOLEConString(UID, PSW, Integrated))
    End Function

    ''' <summary>
    ''' Connects with the stored parameters: SqlClient, then ADO unless NETConnectionOnly, then
    ''' PostgreSQL when HostPGSQL is set, starts the messenger and runs CheckLogon unless AdminLogon.
    ''' Returns 0 when connected, 2 when the login was refused (the user may retry), any other value
    ''' on failure; the reason stays in LastConnectionError.
    ''' </summary>
    Public Function GetSQLConnect(Optional ByVal WithMessages As Boolean = True, _
                                  Optional ByVal ParentWinHWND As Integer = 0) As Integer
        Dim iResult As Integer
        Dim sConString As String
        Dim sMessages As String = ""
        Dim bIntegrated As Boolean = CBool(mdConnectionParameters("IntegratedSecutity").Value)

        mdDefaultValues("LastConnectionError").Value = ""
        mdDefaultValues("ConnectionString").Value = GetOLEConString("", "", bIntegrated)
        mdDefaultValues("ConnectionStringNET").Value = GetNETConString("", "", bIntegrated)

        sConString = mdDefaultValues("ConnectionStringNET").Value
        iResult = GetNETConnect(sConString, sMessages, WithMessages, ParentWinHWND)
        If iResult <> 0 Then
            mdDefaultValues("LastConnectionError").Value = sMessages
            Return iResult
        End If
        mdDefaultValues("ConnectionStringNET").Value = sConString

        If Not mdDefaultValues("NETConnectionOnly").Value Then
            sConString = mdDefaultValues("ConnectionString").Value
            iResult = GetOLEConnect(sConString, sMessages, WithMessages)
            If iResult <> 0 Then
                mdDefaultValues("LastConnectionError").Value = sMessages
                Return iResult
            End If
            mdDefaultValues("ConnectionString").Value = sConString
        End If

        If CStr(mdConnectionParameters("HostPGSQL").Value).Length > 0 Then
            sConString = GETPGSQLConString()
            mdDefaultValues("ConnectionStringPGSQL").Value = sConString
            If GetPGSQLConnect(sConString, sMessages, WithMessages, ParentWinHWND) = 0 Then
                mdDefaultValues("ConnectionStringPGSQL").Value = sConString
            End If
        End If

        Call InitMessenger()

        If Not mdConnectionParameters("AdminLogon").Value Then
            If Not CheckLoginSQL(WithMessages) Then Return -1
        End If

        Return 0
    End Function

    ''' <summary>
    ''' The dialog's SaveLists writes through this too: the SQL Server parameters and the history
    ''' lists, under the current SpecialKey. The PostgreSQL settings are never written.
    ''' </summary>
    Public Sub SaveRegistry()
        On Error Resume Next
        ' The key is set before any item is written, so every value below is stored under it.
        My.Settings.SettingsKey = mdDefaultValues.Item("SpecialKey").Value

        ' The password is not among the values written to settings.
        My.Settings.Item("UserName") = mdConnectionParameters.Item("UserName").Value
        My.Settings.Item("ServerName") = mdConnectionParameters.Item("ServerName").Value
        My.Settings.Item("DataBaseName") = mdConnectionParameters.Item("DataBaseName").Value
        My.Settings.Item("Protocol") = mdConnectionParameters.Item("Protocol").Value
        My.Settings.Item("Adress") = mdConnectionParameters.Item("Adress").Value
        My.Settings.Item("Port") = mdConnectionParameters.Item("Port").Value
        My.Settings.Item("TCPLib") = mdConnectionParameters.Item("TCPLib").Value
        My.Settings.Item("MultiLib") = mdConnectionParameters.Item("MultiLib").Value
        My.Settings.Item("Provider") = mdConnectionParameters.Item("Provider").Value
        My.Settings.Item("IntegratedSecutity") = mdConnectionParameters.Item("IntegratedSecutity").Value

        My.Settings.Item("UserNameHSTR") = UserNameHSTR
        My.Settings.Item("ServerNameHSTR") = ServerNameHSTR
        My.Settings.Item("SQLServerHSTR") = SQLServerHSTR
        My.Settings.Item("AdressHSTR") = AdressHSTR

        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Runs when a COM client unloads an object: flushes what the log still holds.
    ''' </summary>
    Public Sub CheckSQLDisconnect()
        On Error Resume Next
        Call CheckLogTimer(0)
    End Sub

    ''' <summary>
    ''' Info messages of the module's own connections go to the log when StoreMessages is on.
    ''' </summary>
    Public Sub OnMessageConnect(sender As Object, e As System.Data.SqlClient.SqlInfoMessageEventArgs)
        On Error Resume Next
        If mdDefaultValues("StoreMessages").Value Then
            mdStoreMessageToLog("SQL Message. " & e.Message, -1)
        End If
    End Sub

End Module
