''' <summary>
''' Writes a line with a unique GUID and waits, through Eventually, for it to appear in the file
''' named for today's date.
''' </summary>
Public Class LogTests

    <Fact>
    Public Sub MessageGoesToTheDailyLogFile()
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        Dim Text As String = "log line " & Guid.NewGuid().ToString()

        Assert.True(Connect.StoreMessageToLog(Text))

        Dim FileName As String = Connect.GetLogFileNameByDate(Date.Today)
        Assert.EndsWith(Date.Today.ToString("yyyy_MM_dd") & ".log", FileName)
        Assert.True(Eventually(Function() File.Exists(FileName) AndAlso File.ReadAllText(FileName).Contains(Text)))
    End Sub

    ''' <summary>
    ''' The log is written asynchronously: waits up to five seconds for the condition.
    ''' </summary>
    Friend Shared Function Eventually(ByVal Condition As Func(Of Boolean)) As Boolean
        ' Fifty tries 100 ms apart make the five seconds, and an IOException from the condition
        ' counts as a failed try rather than ending the wait.
        For i As Integer = 1 To 50
            Try
                If Condition() Then Return True
            Catch ex As IOException
            End Try
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

End Class
