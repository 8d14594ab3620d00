' Stand-in for the ServerMessenger.Messenger COM server, the messaging client of a server that
' commands workstations, which can't be had here. It keeps what it is given, answers True to a
' request only while activated, and writes each request to ConnectSQL's log.
Namespace ServerMessenger

    <System.Runtime.InteropServices.ProgId("ServerMessenger.Messenger")>
    Public Class Messenger

        Private vActive As Boolean = False
        Private vLog As Object = Nothing

        Private vConnectString As String = ""
        Private vUserName As String = ""
        Private vAppType As Integer = 0

        Public Property ConnectStringNET As String = ""

        Public Function ActivateMsg(ByVal ConnectString As String, ByVal UserName As String, ByVal AppType As Integer) As Boolean
            vConnectString = ConnectString
            vUserName = UserName
            vAppType = AppType
            vActive = True
            Return Request("ActivateMsg. User [" & UserName & "], application type " & AppType & ".")
        End Function

        Public Function SendNewMessage(ByVal Text As String, Optional ByVal MsgType As Integer = 1002) As Boolean
            Return Request("SendNewMessage. Type " & MsgType & ". " & Text)
        End Function

        Public Function StoreLogFromBase(ByVal LogDate As Date) As Boolean
            Return Request("StoreLogFromBase. " & LogDate.ToString("yyyy-MM-dd"))
        End Function

        Public Function StoreScreenFromBase(Optional ByVal ModeScr As Integer = 1) As Boolean
            Return Request("StoreScreenFromBase. Mode " & ModeScr & ".")
        End Function

        Public Sub UnloadAll()
            Request("UnloadAll.")
            vActive = False
        End Sub

        Private Function Request(ByVal Text As String) As Boolean
            If Not vActive Then Return False
            If vLog Is Nothing Then vLog = CreateObject("ConnectSQL.SQLConnect")
            vLog.StoreMessageToLog("[Messenger] " & Text)
            Return True
        End Function
    End Class

End Namespace
