' Stand-in for SQL Server: a console program that listens on 127.0.0.1 and speaks TDS 7.4 to SqlClient,
' handing every request to PostgreSQL through Npgsql (one PostgreSQL session per client connection).
' Usage: dotnet SqlServer.dll [settings file] [Key=Value ...]   (keys: see SqlServer.conf)

Module Program
    Public ReadOnly Cfg As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"ListenPort", "14330"}, {"PgHost", "127.0.0.1"}, {"PgPort", "5432"}, {"Database", "dealing"},
        {"AdminUser", "postgres"}, {"AdminPassword", ""}}

    Sub Main(args As String())
        For Each a In args
            If a.Contains("="c) Then Cfg(a.Substring(0, a.IndexOf("="c)).Trim()) = a.Substring(a.IndexOf("="c) + 1).Trim() Else ReadSettings(a)
        Next
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        ' Binds only to the loopback address and to the configured port (14330 unless set), so
        ' only clients on the same machine can connect, unlike SQL Server, which can accept remote
        ' connections and uses 1433 by default.
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(Cfg("ListenPort")))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & Cfg("ListenPort") & ", PostgreSQL at " & Cfg("PgHost") & ":" & Cfg("PgPort"))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New Session(client).Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub ReadSettings(path As String)
        For Each line In File.ReadAllLines(path)
            Dim l = line.Trim()
            If l = "" OrElse l.StartsWith("#") OrElse Not l.Contains("="c) Then Continue For
            Cfg(l.Substring(0, l.IndexOf("="c)).Trim()) = l.Substring(l.IndexOf("="c) + 1).Trim()
        Next
    End Sub

    Public Function PgConnString(user As String, password As String, db As String, Optional app As String = "") As String
        Return New NpgsqlConnectionStringBuilder With {.Host = Cfg("PgHost"), .Port = CInt(Cfg("PgPort")), .Username = user,
            .Password = password, .Database = db, .Pooling = False, .CommandTimeout = 0, .Enlist = False,
            .ApplicationName = Left(app, 60), .IncludeErrorDetail = True}.ConnectionString
    End Function

    ''' <summary>Runs one query on the admin connection (used only for expired and changed passwords).</summary>
    Public Function Admin(sql As String, ParamArray prms As Object()) As Object()
        Using cn As New NpgsqlConnection(PgConnString(Cfg("AdminUser"), Cfg("AdminPassword"), "postgres")),
              cmd As New NpgsqlCommand(sql, cn)
            cn.Open()
            For i = 0 To prms.Length - 1
                cmd.Parameters.AddWithValue("p" & i, prms(i))
            Next
            Using r = cmd.ExecuteReader()
                If Not r.Read() Then Return Nothing
                Dim v(r.FieldCount - 1) As Object
                r.GetValues(v)
                Return v
            End Using
        End Using
    End Function

    ''' <summary>Checks a password against the role's stored SCRAM-SHA-256 or md5 verifier.</summary>
    Public Function PasswordMatches(stored As Object, user As String, password As String) As Boolean
        If Not TypeOf stored Is String Then Return False
        If CStr(stored).StartsWith("md5") Then
            Return stored = "md5" & Convert.ToHexString(MD5.HashData(Encoding.UTF8.GetBytes(password & user))).ToLowerInvariant()
        End If
        Dim m = Regex.Match(stored, "^SCRAM-SHA-256\$(\d+):([^$]+)\$([^:]+):")
        If Not m.Success Then Return False
        Dim salted = Rfc2898DeriveBytes.Pbkdf2(Encoding.UTF8.GetBytes(password), Convert.FromBase64String(m.Groups(2).Value),
                                               CInt(m.Groups(1).Value), HashAlgorithmName.SHA256, 32)
        Dim clientKey = HMACSHA256.HashData(salted, Encoding.ASCII.GetBytes("Client Key"))
        Return Convert.ToBase64String(SHA256.HashData(clientKey)) = m.Groups(3).Value
    End Function
End Module
