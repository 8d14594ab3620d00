' Stand-in for the CommonDealing.Work COM server (the dealing system's service object), which can't
' be had here: it hands out property bags and writes to ConnectSQL's log.
Namespace CommonDealing

    <System.Runtime.InteropServices.ProgId("CommonDealing.Work")>
    Public Class Work

        Private vLog As Object = Nothing

        ''' <summary>
        ''' A new, empty CommonDealing.DMProperties bag.
        ''' </summary>
        Public Function GetDMProperties() As Object
            Return CreateObject("CommonDealing.DMProperties")
        End Function

        Public Function StoreMessageToLog(ByVal Text As String) As Boolean
            Return Log.StoreMessageToLog(Text)
        End Function

        Public Function StoreErrorToLog(ByVal Number As Integer, ByVal Text As String) As Boolean
            Return Log.StoreErrorToLog(Number, Text)
        End Function

        Private ReadOnly Property Log As Object
            Get
                If vLog Is Nothing Then vLog = CreateObject("ConnectSQL.SQLConnect")
                Return vLog
            End Get
        End Property
    End Class

End Namespace
