' Stand-in for SQL Server: running requests on PostgreSQL — SQL batches, RPC (procedures = PostgreSQL functions,
' sp_executesql, the DeriveParameters metadata call), transaction manager requests and SqlBulkCopy's bulk load.

Partial Public Class Session
    Private _inTx As Boolean, _txId As Long, _bulk As String, _quiet As Boolean

    Private Const ProcWhere As String = "lower(p.proname) = lower(@n) AND pg_function_is_visible(p.oid) AND p.prokind = 'f'"
    Private Const DeriveSql As String =
        "SELECT '@RETURN_VALUE'::text AS ""PARAMETER_NAME"", 4::int2 AS ""PARAMETER_TYPE"", 8::int2 AS ""MANAGED_DATA_TYPE"", " &
        "NULL::int4 AS ""CHARACTER_MAXIMUM_LENGTH"", 10::int2 AS ""NUMERIC_PRECISION"", 0::int2 AS ""NUMERIC_SCALE"", 0::int8 AS ord " &
        "FROM pg_proc p WHERE p.oid = (SELECT p.oid FROM pg_proc p WHERE " & ProcWhere & " ORDER BY p.oid LIMIT 1) UNION ALL " &
        "SELECT '@' || coalesce(nullif(a.n, ''), 'p' || a.o), CASE a.m WHEN 'b' THEN 2 WHEN 'o' THEN 3 ELSE 1 END::int2, " &
        "(CASE format_type(a.t, NULL) WHEN 'integer' THEN 8 WHEN 'smallint' THEN 16 WHEN 'bigint' THEN 0 WHEN 'boolean' THEN 2 " &
        "WHEN 'numeric' THEN 5 WHEN 'double precision' THEN 6 WHEN 'real' THEN 13 WHEN 'date' THEN 31 WHEN 'bytea' THEN 21 " &
        "WHEN 'uuid' THEN 14 WHEN 'timestamp without time zone' THEN 4 WHEN 'timestamp with time zone' THEN 4 ELSE 12 END)::int2, " &
        "CASE WHEN format_type(a.t, NULL) IN ('integer','smallint','bigint','boolean','numeric','double precision','real','date','uuid'," &
        "'timestamp without time zone','timestamp with time zone') THEN NULL ELSE 0 END::int4, 28::int2, 10::int2, a.o " &
        "FROM pg_proc p, unnest(coalesce(p.proallargtypes, p.proargtypes::oid[]), p.proargnames, p.proargmodes::text[]) WITH ORDINALITY a(t, n, m, o) " &
        "WHERE p.oid = (SELECT p.oid FROM pg_proc p WHERE " & ProcWhere & " ORDER BY p.oid LIMIT 1) " &
        "AND coalesce(a.m, 'i') IN ('i', 'b', 'o', 'v') AND lower(coalesce(a.n, '')) <> 'return_value' ORDER BY ord"

    Private Class Prm
        Public Name As String, IsOut, IsDefault As Boolean, Value As Object
    End Class

    Private Class ProcInfo
        Public Schema, Name, RetType As String, RetSet As Boolean, ArgNames, ArgModes, ArgTypes As String()
    End Class

    Private Sub Request(type As Integer, status As Integer, msg As Byte())
        W = New TdsOut()
        Try
            If (status And &H8) <> 0 Then ResetSession()
            Select Case type
                Case 1 : Batch(Encoding.Unicode.GetString(msg, Headers(msg), msg.Length - Headers(msg)), Nothing, &HFD)
                Case 3 : Rpc(New TdsIn(msg, Headers(msg)))
                Case 14 : TransactionRequest(New TdsIn(msg, Headers(msg)))
                Case 7 : BulkLoad(New TdsIn(msg))
                Case Else : Throw New TdsError(50000, "Unsupported request type " & type & ".")
            End Select
        Catch ex As Exception
            If Not _attn Then WriteError(ex, "") : Done(&HFD, 2, 0, 0)
        End Try
        Try
            SyncLock _lock
                If _attn Then Done(&HFD, &H20, 0, 0)
                Send(True)
                _busy = False : _attn = False
            End SyncLock
        Catch ex As Exception
            _tcp.Close()
        End Try
    End Sub

    Private Function Headers(msg As Byte()) As Integer
        Return If(msg.Length >= 4, BitConverter.ToInt32(msg, 0), 0)
    End Function

    ''' <summary>A pooled connection taken again: roll back and drop what the last user left (temp tables included).</summary>
    Private Sub ResetSession()
        NonQuery("ROLLBACK")
        NonQuery("DISCARD ALL")
        _inTx = False
    End Sub

    ' ---- tokens ----
    Private Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        W.B(token) : W.U16(status) : W.U16(curCmd) : W.I64(count)
    End Sub

    Private Sub Message(token As Integer, number As Integer, state As Integer, cls As Integer, text As String, proc As String, line As Integer)
        Dim m As New TdsOut()
        m.I32(number) : m.B(state) : m.B(cls) : m.UsStr(text) : m.BStr("127.0.0.1") : m.BStr(Left(proc, 128)) : m.I32(line)
        W.B(token) : W.U16(CInt(m.Buf.Length)) : W.Bytes(m.Buf.ToArray())
    End Sub

    Private Sub EnvChange(type As Integer, newVal As Byte(), oldVal As Byte(), chars As Boolean)
        Dim d = If(chars, 2, 1)
        W.B(&HE3) : W.U16(3 + newVal.Length + oldVal.Length)
        W.B(type) : W.B(newVal.Length \ d) : W.Bytes(newVal) : W.B(oldVal.Length \ d) : W.Bytes(oldVal)
    End Sub

    Private Shared Function WhereOf(where As String, ByRef proc As String) As Integer
        Dim m = Regex.Match(If(where, ""), "function (?:\w+\.)?(\w+)\(.*?\) line (\d+)")
        If Not m.Success Then Return 0
        If Not String.Equals(proc, m.Groups(1).Value, StringComparison.OrdinalIgnoreCase) Then proc = m.Groups(1).Value
        Return CInt(m.Groups(2).Value)
    End Function

    Private Sub OnNotice(sender As Object, e As NpgsqlNoticeEventArgs)
        If _quiet Then Return
        Dim proc = "", line = WhereOf(e.Notice.Where, proc)
        Message(&HAB, 0, 1, 0, e.Notice.MessageText, proc, line)
    End Sub

    Private Sub WriteError(ex As Exception, proc As String)
        ' Only the ten PostgreSQL SQLSTATE codes listed below get a SQL Server error number; any
        ' other failure gives 50000. Every error goes out with state 1 and class 16, unlike SQL
        ' Server, which sends each error's own state and severity.
        Dim number = 50000, line = 0, text = ex.Message
        Dim pe = TryCast(ex, PostgresException)
        If pe IsNot Nothing Then
            text = pe.MessageText
            line = WhereOf(pe.Where, proc)
            Select Case pe.SqlState
                Case "42P01" : number = 208
                Case "42703" : number = 207
                Case "42883" : number = 2812
                Case "42601" : number = 102
                Case "42501" : number = 229
                Case "23505" : number = 2627
                Case "23502" : number = 515
                Case "23503" : number = 547
                Case "22012" : number = 8134
                Case "40P01" : number = 1205
            End Select
        ElseIf TypeOf ex Is TdsError Then
            number = CType(ex, TdsError).Number
        Else
            Console.WriteLine("request: " & ex.ToString())
        End If
        Message(&HAA, number, 1, 16, text, proc, line)
    End Sub

    ' ---- PostgreSQL access ----
    Private Sub NonQuery(sql As String)
        _quiet = True
        Try
            Using cmd As New NpgsqlCommand(sql, _pg)
                cmd.ExecuteNonQuery()
            End Using
        Finally
            _quiet = False
        End Try
    End Sub

    ''' <summary>Runs one statement; returns its columns and rows, or Nothing and the row count for a statement without rows.</summary>
    Private Function Query(sql As String, prms As IEnumerable(Of NpgsqlParameter), ByRef rows As List(Of Object()), ByRef affected As Integer) As Col()
        Using cmd As New NpgsqlCommand(sql, _pg)
            If prms IsNot Nothing Then cmd.Parameters.AddRange(prms.ToArray())
            _cur = cmd
            Try
                If _attn Then Throw New OperationCanceledException()
                Using r = cmd.ExecuteReader()
                    affected = r.RecordsAffected
                    If r.FieldCount = 0 Then Return Nothing
                    Dim schema = r.GetColumnSchema()
                    Dim cols = Enumerable.Range(0, r.FieldCount).Select(
                        Function(i) ColFor(r.GetName(i), r.GetDataTypeOID(i), schema(i).ColumnSize, schema(i).NumericScale)).ToArray()
                    rows = New List(Of Object())()
                    While Not _attn AndAlso r.Read()
                        Dim v(r.FieldCount - 1) As Object
                        r.GetValues(v)
                        rows.Add(v)
                    End While
                    For i = 0 To cols.Length - 1
                        Dim k = i
                        FitScale(cols(k), rows.Select(Function(x) x(k)))
                    Next
                    Return cols
                End Using
            Finally
                _cur = Nothing
            End Try
        End Using
    End Function

    ''' <summary>Runs a statement and writes its result set (or its row count) to the response.</summary>
    Private Sub Run(sql As String, prms As IEnumerable(Of NpgsqlParameter), doneToken As Integer)
        Dim rows As List(Of Object()) = Nothing, affected = -1
        Dim cols = Query(sql, prms, rows, affected)
        If cols Is Nothing Then
            Done(doneToken, If(affected >= 0, &H11, 1), 0, Math.Max(affected, 0))
            Return
        End If
        WriteSet(cols, rows, doneToken)
    End Sub

    Private Sub WriteSet(cols As Col(), rows As List(Of Object()), doneToken As Integer)
        W.B(&H81) : W.U16(cols.Length)
        For Each c In cols
            W.I32(0) : W.U16(1) : WriteTypeInfo(W, c) : W.BStr(c.Name)
        Next
        For Each row In rows
            If _attn Then Return
            W.B(&HD1)
            For i = 0 To cols.Length - 1
                WriteValue(W, cols(i), row(i))
            Next
            If W.Buf.Length > 65536 Then Send(False)
        Next
        Done(doneToken, &H11, &HC1, rows.Count)
    End Sub

    ''' <summary>One statement of a request: inside a transaction a savepoint keeps an error from spoiling it.</summary>
    Private Function Guarded(action As Action, proc As String, doneToken As Integer) As Boolean
        Dim sp = _inTx
        Try
            If sp Then NonQuery("SAVEPOINT tds_stmt")
            action()
            If sp Then NonQuery("RELEASE SAVEPOINT tds_stmt")
            Return True
        Catch ex As Exception When Not TypeOf ex Is IOException
            If sp Then
                Try
                    NonQuery("ROLLBACK TO SAVEPOINT tds_stmt")
                Catch
                End Try
            End If
            If Not _attn Then WriteError(ex, proc) : Done(doneToken, 3, 0, 0)
            Return False
        End Try
    End Function

    Private Function MakeParams(ps As IEnumerable(Of Prm)) As List(Of NpgsqlParameter)
        Return ps.Select(Function(p)
                             Dim np As New NpgsqlParameter(p.Name.TrimStart("@"c), If(p.Value, DBNull.Value))
                             If TypeOf p.Value Is String Then np.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Unknown
                             Return np
                         End Function).ToList()
    End Function

    ' ---- SQL batch ----
    Private Sub Batch(sql As String, prms As List(Of Prm), doneToken As Integer)
        Dim stmts = SqlText.Split(sql, If(_inTx, 1, 0)), fmtOnly = False
        For Each s In stmts
            If _attn Then Exit For
            ' Any SET option switched ON or OFF is accepted and ignored, apart from FMTONLY. So
            ' SET NOCOUNT ON, for example, does not stop the row counts that SQL Server would then
            ' leave out.
            Dim m = Regex.Match(s, "^SET\s+(\w+)\s+(ON|OFF)$", RegexOptions.IgnoreCase)
            If m.Success Then
                If m.Groups(1).Value.ToUpperInvariant() = "FMTONLY" Then fmtOnly = m.Groups(2).Value.ToUpperInvariant() = "ON"
                Continue For
            End If
            m = Regex.Match(s, "^insert\s+bulk\s+(.+?)\s*\(", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then
                _bulk = m.Groups(1).Value
                Done(doneToken, 1, 0, 0)
                Continue For
            End If
            Dim stmt = s
            m = Regex.Match(s, "^EXEC\s+([\w.""]+)\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success AndAlso stmts.Count = 1 AndAlso Regex.IsMatch(s, "^[\w.]+$") AndAlso FindProc(s) IsNot Nothing Then
                m = Regex.Match(s, "^([\w.]+)()$")
            End If
            If m.Success Then
                Dim name = LastPart(m.Groups(1).Value), args = m.Groups(2).Value
                If name.ToLowerInvariant().StartsWith("sp_tablecollations") Then
                    ' The collation columns are always NULL here, where SQL Server returns each
                    ' column's collation.
                    Dim table = LastPart(args.Trim().Trim("'"c).Replace("''", "'")).TrimStart("#"c)
                    Guarded(Sub() Run("SELECT a.attnum::int AS colid, a.attname::text AS name, NULL::bytea AS tds_collation_100, " &
                                      "NULL::text AS collation_name FROM pg_attribute a WHERE a.attrelid = to_regclass(@t) " &
                                      "AND a.attnum > 0 AND NOT a.attisdropped ORDER BY a.attnum",
                                      {New NpgsqlParameter("t", table)}, doneToken), "", doneToken)
                Else
                    Dim callArgs = SplitArgs(args).Select(Function(a) Regex.Replace(Regex.Replace(a, "\s+OUT(PUT)?$", "", RegexOptions.IgnoreCase),
                                                                                  "^@(\w+)\s*=\s*", "$1 => ")).ToList()
                    If Guarded(Sub() CallProc(name, callArgs, Nothing, Nothing), name, &HFF) Then Done(&HFE, 1, 0, 0)
                End If
                Continue For
            End If
            ' FMTONLY here only wraps SELECT statements in LIMIT 0. Other statements still run,
            ' where SQL Server returns only metadata and executes none of them.
            If fmtOnly AndAlso Regex.IsMatch(s, "^SELECT\b", RegexOptions.IgnoreCase) Then stmt = "SELECT * FROM (" & s & ") AS fmtonly LIMIT 0"
            Guarded(Sub() Run(stmt, If(prms Is Nothing, Nothing, MakeParams(prms)), doneToken), "", doneToken)
        Next
        If doneToken = &HFD Then Done(&HFD, 0, 0, 0)
    End Sub

    ' ---- RPC ----
    Private Sub Rpc(r As TdsIn)
        Dim nameLen = r.U16(), name As String, procId = 0
        If nameLen = &HFFFF Then
            procId = r.U16() : name = "sp_id" & procId
        Else
            name = Encoding.Unicode.GetString(r.Take(nameLen * 2))
        End If
        r.U16()
        Dim ps As New List(Of Prm)()
        While r.More AndAlso r.D(r.P) <> &H80 AndAlso r.D(r.P) <> &HFF
            Dim p As New Prm With {.Name = r.BStr()}
            Dim flags = r.B()
            p.IsOut = (flags And 1) <> 0 : p.IsDefault = (flags And 2) <> 0
            p.Value = ReadValue(r, ReadTypeInfo(r))
            ps.Add(p)
        End While
        Dim shortName = LastPart(name).ToLowerInvariant(), ok = True
        If procId = 10 OrElse shortName = "sp_executesql" Then
            Batch(CStr(ps(0).Value), ps.Skip(2).ToList(), &HFF)
            ' The return status after sp_executesql is always 0 in this stub.
            W.B(&H79) : W.I32(0)
        ElseIf shortName.StartsWith("sp_procedure_params_") Then
            ok = Guarded(Sub() Run(DeriveSql, {New NpgsqlParameter("n", LastPart(CStr(ps(0).Value)))}, &HFF), name, &HFF)
            W.B(&H79) : W.I32(0)
        Else
            Dim prms = ps.Select(Function(p, i) New NpgsqlParameter("p" & i, If(p.Value, DBNull.Value))).ToList()
            ok = Guarded(Sub() CallProc(name, Nothing, prms, ps), LastPart(name), &HFF)
        End If
        Done(&HFE, If(ok, 0, 2), 0, 0)
    End Sub

    Private Function FindProc(name As String) As ProcInfo
        Using cmd As New NpgsqlCommand("SELECT n.nspname, p.proname, format_type(p.prorettype, NULL), p.proretset, " &
            "coalesce(p.proargnames, '{}'), coalesce(p.proargmodes::text[], '{}'), ARRAY(SELECT format_type(t, NULL) FROM " &
            "unnest(coalesce(p.proallargtypes, p.proargtypes::oid[])) WITH ORDINALITY u(t, o) ORDER BY o) " &
            "FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace WHERE " & ProcWhere & " ORDER BY p.oid LIMIT 1", _pg)
            cmd.Parameters.AddWithValue("n", LastPart(name))
            _quiet = True
            Try
                Using r = cmd.ExecuteReader()
                    If Not r.Read() Then Return Nothing
                    Return New ProcInfo With {.Schema = r.GetString(0), .Name = r.GetString(1), .RetType = r.GetString(2), .RetSet = r.GetBoolean(3),
                        .ArgNames = r.GetFieldValue(Of String())(4), .ArgModes = r.GetFieldValue(Of String())(5), .ArgTypes = r.GetFieldValue(Of String())(6)}
                End Using
            Finally
                _quiet = False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Runs procedure P as the PostgreSQL function P. args are SQL texts (EXEC in a batch); for RPC the client's
    ''' parameters go by name, cast to the argument types. OUT/INOUT arguments come back as output parameters,
    ''' an OUT return_value (or an integer result) as the return status; SETOF refcursor gives one result set per cursor.
    ''' </summary>
    Private Sub CallProc(name As String, args As List(Of String), prms As List(Of NpgsqlParameter), ps As List(Of Prm))
        Dim pi = FindProc(name)
        If pi Is Nothing Then Throw New TdsError(2812, "Could not find stored procedure '" & LastPart(name) & "'.")
        Dim mode = Function(i As Integer) If(i < pi.ArgModes.Length, pi.ArgModes(i), "i")
        Dim argNo = Function(n As String) Array.FindIndex(pi.ArgNames, Function(a) String.Equals(a, n.TrimStart("@"c), StringComparison.OrdinalIgnoreCase))
        If ps IsNot Nothing Then
            args = New List(Of String)()
            For i = 0 To ps.Count - 1
                Dim k = argNo(ps(i).Name)
                If ps(i).IsDefault OrElse (k >= 0 AndAlso mode(k) = "o") Then Continue For
                If k < 0 AndAlso ps(i).IsOut Then Continue For
                args.Add(Q(If(k >= 0, pi.ArgNames(k), ps(i).Name.TrimStart("@"c))) & " => " &
                         If(k >= 0, "CAST(@p" & i & " AS " & pi.ArgTypes(k) & ")", "@p" & i))
            Next
        End If
        Dim sql = "SELECT * FROM " & Q(pi.Schema) & "." & Q(pi.Name) & "(" & String.Join(", ", args) & ")"
        Dim hasOut = pi.ArgModes.Any(Function(m) m = "o" OrElse m = "b")
        Dim status = 0, outs As New Dictionary(Of String, (Col, Object))(StringComparer.OrdinalIgnoreCase)
        If pi.RetSet AndAlso pi.RetType = "refcursor" Then
            Dim own = Not _inTx
            If own Then NonQuery("BEGIN")
            Try
                Dim rows As List(Of Object()) = Nothing, affected = 0
                Query(sql, prms, rows, affected)
                For Each c In rows
                    If _attn Then Exit For
                    Run("FETCH ALL FROM " & Q(CStr(c(0))), Nothing, &HFF)
                    NonQuery("CLOSE " & Q(CStr(c(0))))
                Next
                If own Then NonQuery("COMMIT")
            Catch
                If own Then NonQuery("ROLLBACK")
                Throw
            End Try
        ElseIf pi.RetSet OrElse (Not hasOut AndAlso pi.RetType <> "integer" AndAlso pi.RetType <> "void") Then
            Run(sql, prms, &HFF)
        Else
            Dim rows As List(Of Object()) = Nothing, affected = 0
            Dim cols = Query(sql, prms, rows, affected)
            If cols IsNot Nothing AndAlso rows.Count > 0 AndAlso pi.RetType <> "void" Then
                For i = 0 To cols.Length - 1
                    If Not hasOut OrElse cols(i).Name.ToLowerInvariant() = "return_value" Then
                        status = If(IsDBNull(rows(0)(i)), 0, CInt(rows(0)(i)))
                    Else
                        outs(cols(i).Name) = (cols(i), rows(0)(i))
                    End If
                Next
            End If
        End If
        W.B(&H79) : W.I32(status)
        If ps Is Nothing Then Return
        For i = 0 To ps.Count - 1
            Dim o As (Col, Object) = Nothing
            If Not ps(i).IsOut OrElse Not outs.TryGetValue(ps(i).Name.TrimStart("@"c), o) Then Continue For
            Dim c = o.Item1
            If c.T = &HE7 AndAlso TypeOf o.Item2 Is String AndAlso CStr(o.Item2).Length <= 4000 Then c.Size = 8000
            W.B(&HAC) : W.U16(i) : W.BStr(ps(i).Name) : W.B(1) : W.I32(0) : W.U16(1)
            WriteTypeInfo(W, c) : WriteValue(W, c, o.Item2)
        Next
    End Sub

    ' ---- transactions ----
    Private Sub TransactionRequest(r As TdsIn)
        ' Level 5, which is snapshot in the request, becomes PostgreSQL REPEATABLE READ here
        ' rather than SQL Server's snapshot isolation.
        Dim levels = {"", " ISOLATION LEVEL READ UNCOMMITTED", " ISOLATION LEVEL READ COMMITTED", " ISOLATION LEVEL REPEATABLE READ",
                      " ISOLATION LEVEL SERIALIZABLE", " ISOLATION LEVEL REPEATABLE READ"}
        Dim kind = r.U16()
        Dim tmName = Function() Encoding.Unicode.GetString(r.Take(r.B()))   ' SqlClient sends the name's length in bytes
        Select Case kind
            Case 5 ' begin
                Dim level = r.B()
                NonQuery("BEGIN" & levels(Math.Min(level, 5)))
                _inTx = True : _txId += 1
                EnvChange(8, BitConverter.GetBytes(_txId), {}, False)
            Case 7, 8 ' commit, rollback
                Dim name = tmName()
                If kind = 8 AndAlso name <> "" Then
                    NonQuery("ROLLBACK TO SAVEPOINT " & Q(name))
                Else
                    NonQuery(If(kind = 7, "COMMIT", "ROLLBACK"))
                    _inTx = False
                    EnvChange(If(kind = 7, 9, 10), {}, BitConverter.GetBytes(_txId), False)
                    If r.More AndAlso (r.B() And 1) <> 0 Then
                        NonQuery("BEGIN" & levels(Math.Min(r.B(), 5)))
                        _inTx = True : _txId += 1
                        EnvChange(8, BitConverter.GetBytes(_txId), {}, False)
                    End If
                End If
            Case 9 ' save
                NonQuery("SAVEPOINT " & Q(tmName()))
            ' Only begin (5), commit (7), rollback (8) and save (9) are handled. Any other
            ' transaction manager request, such as promote, fails with 50000 here, unlike SQL
            ' Server.
            Case Else
                Throw New TdsError(50000, "Unsupported transaction request " & kind & ".")
        End Select
        Done(&HFD, 0, 0, 0)
    End Sub

    ' ---- bulk load (after "insert bulk T (...)") ----
    Private Sub BulkLoad(r As TdsIn)
        If r.B() <> &H81 OrElse _bulk Is Nothing Then Throw New TdsError(4804, "Bulk load data was not preceded by insert bulk.")
        Dim cols(r.U16() - 1) As Col
        For i = 0 To cols.Length - 1
            r.I32() : r.U16()
            cols(i) = ReadTypeInfo(r)
            cols(i).Name = r.BStr()
        Next
        Dim sql = "INSERT INTO " & _bulk & " (" & String.Join(", ", cols.Select(Function(c) Q(c.Name))) & ") VALUES (" &
                  String.Join(", ", cols.Select(Function(c, i) "@p" & i)) & ")"
        Dim count = 0
        Dim ok = Guarded(Sub()
                             If Not _inTx Then NonQuery("BEGIN")
                             Try
                                 ' Each row is written with its own INSERT statement rather than
                                 ' as a bulk operation. All the rows of one load share a single
                                 ' transaction, so a failure in any row rolls back the whole load.
                                 While r.More AndAlso r.D(r.P) = &HD1
                                     r.B()
                                     Dim vals = cols.Select(Function(c) ReadValue(r, c)).ToList()
                                     Using cmd As New NpgsqlCommand(sql, _pg)
                                         For i = 0 To vals.Count - 1
                                             cmd.Parameters.AddWithValue("p" & i, vals(i))
                                         Next
                                         cmd.ExecuteNonQuery()
                                     End Using
                                     count += 1
                                 End While
                                 If Not _inTx Then NonQuery("COMMIT")
                             Catch
                                 If Not _inTx Then NonQuery("ROLLBACK")
                                 Throw
                             End Try
                         End Sub, "", &HFD)
        _bulk = Nothing
        If ok Then Done(&HFD, &H10, 0, count) Else Done(&HFD, 2, 0, 0)
    End Sub
End Class
