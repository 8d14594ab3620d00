''' <summary>
''' A caller object that receives the data sources' events (their Parent), and waits that keep the
''' caller's message loop running.
''' </summary>
Public Class EventSink

    Public ReadOnly Received As New List(Of KeyValuePair(Of String, Object))

    Public Sub ObjectsEvents(ByVal ObjectName As String, ByVal EventDetail As Object)
        SyncLock Received
            Received.Add(New KeyValuePair(Of String, Object)(CStr(EventDetail.Find("EventName").Value), EventDetail.Find("Parameters").Value))
        End SyncLock
    End Sub

    ''' <summary>
    ''' The parameters of the first event of that name, waiting up to 20 seconds for it.
    ''' </summary>
    Public Function WaitFor(ByVal EventName As String) As Object
        Dim Found As Object = Nothing
        Assert.True(Pump(Function()
                             SyncLock Received
                                 Found = Received.FirstOrDefault(Function(e) e.Key = EventName).Value
                                 Return Received.Any(Function(e) e.Key = EventName)
                             End SyncLock
                         End Function), EventName & " did not arrive")
        Return Found
    End Function

    Public Shared Function Pump(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 20) As Boolean
        Dim Until As Date = Date.Now.AddSeconds(Seconds)
        Do Until Condition()
            If Date.Now > Until Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

End Class
