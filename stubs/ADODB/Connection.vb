' Stand-in for ADO (Microsoft ActiveX Data Objects), a Windows COM library that can't be had here:
' the Connection, with its Errors, handing the work on to System.Data.SqlClient. It takes an OLE DB
' string (Provider=SQLOLEDB;Data Source=...;Network Address=host,port;...) and opens SqlClient on it.

<ProgId("ADODB.Connection")>
Public Class Connection
    Friend Sql As SqlConnection
    Friend Tran As SqlTransaction
    Friend Running As SqlCommand
    Private mString As String = ""
    Private mProvider As String = ""

    Public Property ConnectionTimeout As Integer = 15
    Public Property CommandTimeout As Integer = 30
    Public Property CursorLocation As Integer = 2
    ' An ADO isolation level (adXact...), applied by the next BeginTrans.
    Public Property IsolationLevel As Integer = 4096
    Public ReadOnly Property Errors As New Errors

    Private Shared Function Parse(Text As String) As Common.DbConnectionStringBuilder
        Return New Common.DbConnectionStringBuilder With {.ConnectionString = Text}
    End Function

    Public Property Provider As String
        Get
            Dim b = Parse(mString)
            Return If(b.ContainsKey("Provider"), CStr(b("Provider")), mProvider)
        End Get
        Set(value As String)
            mProvider = value
        End Set
    End Property

    ' Reads back with the provider named, as the string that was opened.
    Public Property ConnectionString As String
        Get
            If mProvider <> "" AndAlso Not Parse(mString).ContainsKey("Provider") Then Return "Provider=" & mProvider & ";" & mString
            Return mString
        End Get
        Set(value As String)
            mString = value
        End Set
    End Property

    Public ReadOnly Property State As Integer
        Get
            Return If(Sql IsNot Nothing AndAlso Sql.State = ConnectionState.Open, 1, 0)
        End Get
    End Property

    ' The SqlClient string: Data Source is the Network Address (host,port) when one is given; keys
    ' SqlClient has no use for (Provider, Network Library, OLE DB-only ones) are left out.
    Private Function SqlString(UserID As String, Password As String) As String
        Dim b As New SqlConnectionStringBuilder, Ole = Parse(mString), Address As String = ""
        For Each Key As String In Ole.Keys
            Select Case LCase(Key)
                Case "provider", "network library"
                Case "network address" : Address = Replace(CStr(Ole(Key)), ":", ",")
                Case Else
                    Try
                        b(Key) = Ole(Key)
                    Catch ex As Exception
                    End Try
            End Select
        Next
        If Address <> "" Then b.DataSource = Address
        If UserID <> "" Then b.UserID = UserID
        If Password <> "" Then b.Password = Password
        If ConnectionTimeout > 0 Then b.ConnectTimeout = ConnectionTimeout
        Return b.ConnectionString
    End Function

    Public Sub Open(Optional ConnectionString As String = "", Optional UserID As String = "", Optional Password As String = "", Optional Options As Integer = -1)
        If State = 1 Then Throw Fail(3705, "The connection is already open.")
        If ConnectionString <> "" Then mString = ConnectionString
        Errors.Clear()
        Sql = New SqlConnection(SqlString(UserID, Password))
        AddHandler Sql.InfoMessage, Sub(s, e) Errors.Add(e.Errors, 0)
        Try
            Sql.Open()
        Catch ex As SqlException
            Sql.Dispose()
            Sql = Nothing
            Throw Failed(ex, True)
        End Try
    End Sub

    Public Sub Close()
        Tran = Nothing
        If Sql IsNot Nothing Then Sql.Dispose()
        Sql = Nothing
    End Sub

    Public Sub Cancel()
        If Running IsNot Nothing Then Running.Cancel()
    End Sub

    Public Function BeginTrans() As Integer
        If State <> 1 Then Throw Fail(3709, "The connection is not open.")
        Dim Level = Data.IsolationLevel.ReadCommitted
        Select Case IsolationLevel
            Case -1 : Level = Data.IsolationLevel.Unspecified
            Case 16, 256 : Level = Data.IsolationLevel.ReadUncommitted
            Case 65536 : Level = Data.IsolationLevel.RepeatableRead
            Case 1048576 : Level = Data.IsolationLevel.Serializable
        End Select
        Try
            Tran = Sql.BeginTransaction(Level)
        Catch ex As SqlException
            Throw Failed(ex, False)
        End Try
        Return 1
    End Function

    Public Sub CommitTrans()
        EndTrans(True)
    End Sub

    Public Sub RollbackTrans()
        EndTrans(False)
    End Sub

    Private Sub EndTrans(Commit As Boolean)
        If Tran Is Nothing Then Throw Fail(3, "No transaction is active.")
        Try
            If Commit Then Tran.Commit() Else Tran.Rollback()
        Catch ex As SqlException
            Throw Failed(ex, False)
        Finally
            Tran = Nothing
        End Try
    End Sub

    ' Fills Errors from the server's errors and gives the exception to raise: a refused login has
    ' the OLE DB "authentication failed" code, other failures to open E_FAIL, errors in a command
    ' "errors in command".
    Friend Function Failed(ex As SqlException, Opening As Boolean) As COMException
        Dim Code = If(Opening, &H80004005, &H80040E14)
        For Each e As SqlError In ex.Errors
            If e.Number = 18456 OrElse e.Number = 18487 OrElse e.Number = 18488 Then Code = &H80040E4D
        Next
        Errors.Add(ex.Errors, Code)
        Return New COMException(ex.Message, Code) With {.Source = ex.Source}
    End Function
End Class

Public Class Errors
    Implements IEnumerable
    Private ReadOnly List As New List(Of [Error])

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(Index As Object) As [Error]
        Get
            If Index < 0 OrElse Index >= List.Count Then Throw Fail(3265, "Item " & Index & " not found in the Errors collection.")
            Return List(Index)
        End Get
    End Property

    ' The collection is filled as errors arrive, so there is nothing to fetch.
    Public Sub Refresh()
    End Sub

    Public Sub Clear()
        SyncLock List
            List.Clear()
        End SyncLock
    End Sub

    ' Server messages of class 10 or lower are warnings (SQLState 01000); a refused login is 28000,
    ' another failure to connect 08001.
    Friend Sub Add(Items As SqlErrorCollection, Code As Integer)
        SyncLock List
            For Each e As SqlError In Items
                Dim State = If(e.Class <= 10, "01000", If(Code = &H80040E4D, "28000", If(Code = &H80004005, "08001", "42000")))
                List.Add(New [Error] With {.Number = Code, .NativeError = e.Number, .Source = e.Source, .SQLState = State, .Description = e.Message})
            Next
        End SyncLock
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return List.GetEnumerator()
    End Function
End Class

Public Class [Error]
    Public Property Number As Integer
    Public Property NativeError As Integer
    Public Property Source As String
    Public Property SQLState As String
    Public Property Description As String
End Class
