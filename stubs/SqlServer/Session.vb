' Stand-in for SQL Server: one client connection — TDS packets, PRELOGIN, LOGIN7 (with password change and
' the refusals 18456/18487/4060), dispatch of requests to a worker, and Attention (cancel).

Partial Public Class Session
    Private ReadOnly _tcp As TcpClient, _s As NetworkStream
    Private _pg As NpgsqlConnection, _user As String = "", _db As String = ""
    Private _pkt As Integer = 4096, _pktId As Integer
    Private ReadOnly _lock As New Object()
    Private _busy As Boolean, _attn As Boolean, _cur As NpgsqlCommand, _task As Task
    Private W As New TdsOut()

    Public Sub New(client As TcpClient)
        _tcp = client : _s = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type, status As Integer
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                If type = 6 Then
                    Attention()
                    Continue Do
                End If
                _task?.Wait()
                If type = &H12 Then
                    PreLogin()
                ElseIf type = &H10 Then
                    If Not Login(msg) Then Exit Do
                ElseIf _pg IsNot Nothing Then
                    SyncLock _lock
                        _busy = True : _attn = False
                    End SyncLock
                    _task = Task.Run(Sub() Request(type, status, msg))
                Else
                    Exit Do
                End If
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        Catch ex As Exception
            Console.WriteLine("session: " & ex.ToString())
        Finally
            Try
                _attn = True
                _cur?.Cancel()
                _task?.Wait()
            Catch
            End Try
            _pg?.Dispose()
            _tcp.Close()
        End Try
    End Sub

    Private Function ReadFull(buf As Byte(), n As Integer) As Boolean
        Dim got = 0
        While got < n
            Dim k = _s.Read(buf, got, n - got)
            If k <= 0 Then Return False
            got += k
        End While
        Return True
    End Function

    ''' <summary>Reads packets up to the end-of-message bit; status keeps the first packet's flags (reset connection).</summary>
    Private Function ReadMessage(ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim ms As New MemoryStream(), hdr(7) As Byte, first = True
        Do
            If Not ReadFull(hdr, 8) Then Return Nothing
            If first Then type = hdr(0) : status = hdr(1) : first = False
            Dim body((hdr(2) * 256 + hdr(3)) - 9) As Byte
            If body.Length > 0 AndAlso Not ReadFull(body, body.Length) Then Return Nothing
            ms.Write(body, 0, body.Length)
        Loop While (hdr(1) And 1) = 0
        Return ms.ToArray()
    End Function

    ''' <summary>Sends W as packets of the agreed size; without eom only whole packets go and the rest stays in W.</summary>
    Private Sub Send(eom As Boolean)
        Dim data = W.Buf.ToArray(), max = _pkt - 8, off = 0
        Do
            Dim n = Math.Min(max, data.Length - off), last = eom AndAlso off + n >= data.Length
            If Not last AndAlso n < max Then Exit Do
            Dim hdr As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(_pktId And &HFF), 0}
            _pktId += 1
            _s.Write(hdr, 0, 8) : _s.Write(data, off, n)
            off += n
            If last Then Exit Do
        Loop
        W.Buf.SetLength(0) : W.Buf.Write(data, off, data.Length - off)
    End Sub

    Private Sub Attention()
        SyncLock _lock
            If _busy Then
                _attn = True
                Try
                    _cur?.Cancel()
                Catch
                End Try
            Else
                ' When nothing is running, the attention is acknowledged at once with a DONE that
                ' carries only the attention bit, with no request to cancel.
                W = New TdsOut() : Done(&HFD, &H20, 0, 0) : Send(True)
            End If
        End SyncLock
    End Sub

    Private Sub PreLogin()
        ' VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS (off)
        Dim opts = {New Byte() {12, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        W = New TdsOut()
        Dim off = opts.Length * 5 + 1
        For i = 0 To opts.Length - 1
            W.B(i) : W.B(off >> 8) : W.B(off) : W.B(0) : W.B(opts(i).Length)
            off += opts(i).Length
        Next
        W.B(&HFF)
        For Each o In opts
            W.Bytes(o)
        Next
        Send(True)
    End Sub

    Private Function LoginField(msg As Byte(), at As Integer, Optional secret As Boolean = False) As String
        Dim off = BitConverter.ToUInt16(msg, at), n = BitConverter.ToUInt16(msg, at + 2) * 2
        If n = 0 OrElse off + n > msg.Length Then Return ""
        Dim b(n - 1) As Byte
        Array.Copy(msg, off, b, 0, n)
        If secret Then
            For i = 0 To n - 1
                Dim x = b(i) Xor &HA5
                b(i) = CByte(((x << 4) Or (x >> 4)) And &HFF)
            Next
        End If
        Return Encoding.Unicode.GetString(b)
    End Function

    Private Function Login(msg As Byte()) As Boolean
        Dim pkt = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(msg, 8)))
        Dim name = LoginField(msg, 40), pw = LoginField(msg, 44, True), app = LoginField(msg, 48)
        Dim db = LoginField(msg, 68), newPw = LoginField(msg, 86, True)
        _user = name.ToLowerInvariant()
        _db = If(db = "", Cfg("Database"), db).ToLowerInvariant()
        W = New TdsOut()
        Dim err As TdsError = Nothing
        ' SQL Server accepts integrated (Windows) logins when this flag is set, but this stub
        ' refuses every such login with 18456 and never contacts PostgreSQL for it.
        If (msg(25) And &H80) <> 0 Then
            err = New TdsError(18456, "Login failed for user ''. Integrated security is not supported.")
        Else
            err = OpenPg(name, pw, newPw, app)
        End If
        If err IsNot Nothing Then
            Console.WriteLine("login refused: " & name & " (" & err.Number & ")")
            Message(&HAA, err.Number, 1, 14, err.Message, "", 0)
            Done(&HFD, 2, 0, 0) : Send(True)
            Return False
        End If
        ' The old database in this change is always reported as master, whatever the login's
        ' default database would be on SQL Server.
        EnvChange(1, Encoding.Unicode.GetBytes(_db), Encoding.Unicode.GetBytes("master"), True)
        EnvChange(7, Collation, {}, False)
        ' The language is fixed to us_english because no language field of LOGIN7 is read, whereas
        ' SQL Server applies the language the client requests.
        EnvChange(2, Encoding.Unicode.GetBytes("us_english"), {}, True)
        Dim ack As New TdsOut()
        ack.B(1) : ack.Bytes({&H74, 0, 0, 4}) : ack.BStr("SQL Server stand-in") : ack.Bytes({12, 0, 7, &HD0})
        W.B(&HAD) : W.U16(CInt(ack.Buf.Length)) : W.Bytes(ack.Buf.ToArray())
        EnvChange(4, Encoding.Unicode.GetBytes(pkt.ToString()), Encoding.Unicode.GetBytes("4096"), True)
        Done(&HFD, 0, 0, 0) : Send(True)
        _pkt = pkt
        Return True
    End Function

    ''' <summary>Opens this client's PostgreSQL session; a LOGIN7 with a new password first checks the old one and sets the new one.</summary>
    Private Function OpenPg(name As String, pw As String, newPw As String, app As String) As TdsError
        Dim refused As New TdsError(18456, "Login failed for user '" & name & "'.")
        Try
            If newPw <> "" Then
                Dim row = Admin("SELECT rolpassword FROM pg_authid WHERE rolname = @p0", _user)
                If row Is Nothing OrElse Not PasswordMatches(row(0), _user, pw) Then Return refused
                Dim alter = Admin("SELECT format('ALTER ROLE %I PASSWORD %L VALID UNTIL ''infinity''', @p0::text, @p1::text)", _user, newPw)
                Admin(CStr(alter(0)))
                pw = newPw
            End If
            _pg = New NpgsqlConnection(PgConnString(_user, pw, _db, app))
            _pg.Open()
            AddHandler _pg.Notice, AddressOf OnNotice
            Return Nothing
        Catch ex As PostgresException When ex.SqlState = "3D000"
            Return New TdsError(4060, "Cannot open database """ & _db & """ requested by the login. The login failed.")
        Catch ex As PostgresException When ex.SqlState.StartsWith("28")
            Try
                Dim row = Admin("SELECT rolpassword, rolvaliduntil < now() FROM pg_authid WHERE rolname = @p0", _user)
                If row IsNot Nothing AndAlso row(1) IsNot DBNull.Value AndAlso CBool(row(1)) AndAlso PasswordMatches(row(0), _user, pw) Then
                    Return New TdsError(18487, "Login failed for user '" & name & "'. Reason: The password of the account has expired.")
                End If
            Catch adminEx As Exception
                Console.WriteLine("admin connection: " & adminEx.Message)
            End Try
            Return refused
        Catch ex As Exception
            Console.WriteLine("login " & name & ": " & ex.Message)
            Return refused
        End Try
    End Function
End Class
