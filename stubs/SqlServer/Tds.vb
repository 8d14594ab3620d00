' Stand-in for SQL Server: TDS wire helpers — token writer, message reader, column types and their
' value encodings (PostgreSQL values to TDS and the client's TDS parameters/bulk rows to .NET values).

''' <summary>Builds the tokens of one response message.</summary>
Public Class TdsOut
    Public ReadOnly Buf As New MemoryStream()
    Public Sub B(v As Integer)
        Buf.WriteByte(CByte(v And &HFF))
    End Sub
    Public Sub U16(v As Integer)
        B(v) : B(v >> 8)
    End Sub
    Public Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub I64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub Bytes(d As Byte())
        Buf.Write(d, 0, d.Length)
    End Sub
    Public Sub BStr(s As String)
        s = If(s, "") : B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsStr(s As String)
        s = If(s, "") : U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
End Class

''' <summary>Reads the payload of one request message.</summary>
Public Class TdsIn
    Public D As Byte(), P As Integer
    Public Sub New(data As Byte(), Optional start As Integer = 0)
        D = data : P = start
    End Sub
    Public ReadOnly Property More As Boolean
        Get
            Return P < D.Length
        End Get
    End Property
    Public Function B() As Integer
        P += 1 : Return D(P - 1)
    End Function
    Public Function U16() As Integer
        P += 2 : Return D(P - 2) Or (CInt(D(P - 1)) << 8)
    End Function
    Public Function I32() As Integer
        P += 4 : Return BitConverter.ToInt32(D, P - 4)
    End Function
    Public Function I64() As Long
        P += 8 : Return BitConverter.ToInt64(D, P - 8)
    End Function
    Public Function Take(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(D, P, r, 0, n) : P += n
        Return r
    End Function
    Public Function BStr() As String
        Return Encoding.Unicode.GetString(Take(B() * 2))
    End Function
    Public Function UsStr() As String
        Return Encoding.Unicode.GetString(Take(U16() * 2))
    End Function
End Class

''' <summary>A column or parameter type: TDS type byte, length, precision, scale, collation.</summary>
Public Class Col
    Public Name As String = "", T As Integer, Size As Integer, Prec As Integer, Scale As Integer, Coll As Byte()
    Public ReadOnly Property Plp As Boolean
        Get
            Return T = &HF1 OrElse (UShortLen(T) AndAlso Size = &HFFFF)
        End Get
    End Property
End Class

Public Module Tds
    ''' <summary>Server collation: Cyrillic_General_CI_AS (LCID 0x419, code page 1251).</summary>
    Public ReadOnly Collation As Byte() = {&H19, &H4, &HD0, 0, 0}
    Private ReadOnly Day0 As New DateTime(1, 1, 1), Day1900 As New DateTime(1900, 1, 1)

    Public Function UShortLen(t As Integer) As Boolean
        Return t = &HA5 OrElse t = &HA7 OrElse t = &HAD OrElse t = &HAF OrElse t = &HE7 OrElse t = &HEF
    End Function

    Private Function FixedLen(t As Integer) As Integer
        Select Case t
            Case &H30, &H32 : Return 1
            Case &H34 : Return 2
            Case &H38, &H3A, &H3B, &H7A : Return 4
            Case &H3C, &H3D, &H3E, &H7F : Return 8
            Case Else : Return -1
        End Select
    End Function

    ''' <summary>TYPE_INFO as the client sends it (RPC parameters, bulk load metadata).</summary>
    Public Function ReadTypeInfo(r As TdsIn) As Col
        Dim c As New Col With {.T = r.B()}
        c.Size = FixedLen(c.T)
        Select Case c.T
            Case &H30, &H32, &H34, &H38, &H3A, &H3B, &H7A, &H3C, &H3D, &H3E, &H7F, &H1F, &H28
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F, &H25, &H2D : c.Size = r.B()
            Case &H27, &H2F : c.Size = r.B() : c.Coll = r.Take(5)
            Case &H6A, &H6C, &H37, &H3F : c.Size = r.B() : c.Prec = r.B() : c.Scale = r.B()
            Case &H29, &H2A, &H2B : c.Scale = r.B()
            Case &HA5, &HAD : c.Size = r.U16()
            Case &HA7, &HAF, &HE7, &HEF : c.Size = r.U16() : c.Coll = r.Take(5)
            Case &H22 : c.Size = r.I32()
            Case &H23, &H63 : c.Size = r.I32() : c.Coll = r.Take(5)
            Case &HF1 : If r.B() <> 0 Then r.BStr() : r.BStr() : r.UsStr()
            ' Any type byte not listed here is refused with error 206, whereas SQL Server accepts
            ' further parameter types.
            Case Else : Throw New TdsError(206, "Unsupported parameter type 0x" & Hex(c.T) & ".")
        End Select
        Return c
    End Function

    ''' <summary>One value of type c as the client sends it; DBNull for NULL.</summary>
    Public Function ReadValue(r As TdsIn, c As Col) As Object
        Dim raw As Byte()
        If c.Plp Then
            If r.I64() = -1 Then Return DBNull.Value
            Dim ms As New MemoryStream()
            Do
                Dim n = r.I32()
                If n = 0 Then Exit Do
                ms.Write(r.Take(n), 0, n)
            Loop
            raw = ms.ToArray()
        ElseIf UShortLen(c.T) Then
            Dim n = r.U16()
            If n = &HFFFF Then Return DBNull.Value
            raw = r.Take(n)
        ElseIf c.T = &H22 OrElse c.T = &H23 OrElse c.T = &H63 Then
            Dim n = r.I32()
            If n = -1 Then Return DBNull.Value
            raw = r.Take(n)
        ElseIf c.T = &H1F Then
            Return DBNull.Value
        ElseIf FixedLen(c.T) > 0 Then
            raw = r.Take(c.Size)
        Else
            Dim n = r.B()
            If n = 0 Then Return DBNull.Value
            raw = r.Take(n)
        End If
        Return Decode(c, raw)
    End Function

    Private Function LE(raw As Byte(), off As Integer, n As Integer) As Long
        Dim v As Long = 0
        For i = n - 1 To 0 Step -1
            v = (v << 8) Or raw(off + i)
        Next
        Return v
    End Function

    Private Function Decode(c As Col, raw As Byte()) As Object
        Select Case c.T
            Case &H30 : Return CShort(raw(0))
            Case &H32, &H68 : Return raw(0) <> 0
            Case &H34, &H38, &H7F, &H26
                Select Case raw.Length
                    Case 1 : Return CShort(raw(0))
                    Case 2 : Return BitConverter.ToInt16(raw, 0)
                    Case 4 : Return BitConverter.ToInt32(raw, 0)
                    Case Else : Return BitConverter.ToInt64(raw, 0)
                End Select
            Case &H3B, &H3E, &H6D
                If raw.Length = 4 Then Return BitConverter.ToSingle(raw, 0)
                Return BitConverter.ToDouble(raw, 0)
            Case &H3C, &H7A, &H6E
                If raw.Length = 4 Then Return BitConverter.ToInt32(raw, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(raw, 0)) << 32) Or BitConverter.ToUInt32(raw, 4)) / 10000D
            Case &H3A, &H3D, &H6F
                If raw.Length = 4 Then Return Day1900.AddDays(BitConverter.ToUInt16(raw, 0)).AddMinutes(BitConverter.ToUInt16(raw, 2))
                Return Day1900.AddDays(BitConverter.ToInt32(raw, 0)).AddTicks(CLng(BitConverter.ToUInt32(raw, 4) * 10000000.0 / 300))
            Case &H6A, &H6C, &H37, &H3F
                Dim m(15) As Byte
                Array.Copy(raw, 1, m, 0, Math.Min(16, raw.Length - 1))
                ' Only the low 12 of up to 16 mantissa bytes reach the Decimal, and a scale above
                ' 28 makes this constructor throw, while SQL Server keeps 38 digits and scales up
                ' to 38.
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), raw(0) = 0, CByte(c.Scale))
            Case &H24 : Return New Guid(raw)
            Case &H28 : Return Day0.AddDays(LE(raw, 0, 3))
            Case &H29 : Return TimeSpan.FromTicks(LE(raw, 0, raw.Length) * CLng(10 ^ (7 - c.Scale)))
            Case &H2A : Return Day0.AddDays(LE(raw, raw.Length - 3, 3)).AddTicks(LE(raw, 0, raw.Length - 3) * CLng(10 ^ (7 - c.Scale)))
            Case &H2B
                Dim n = raw.Length - 5
                Dim utc = Day0.AddDays(LE(raw, n, 3)).AddTicks(LE(raw, 0, n) * CLng(10 ^ (7 - c.Scale)))
                Return DateTime.SpecifyKind(utc, DateTimeKind.Utc)
            Case &HE7, &HEF, &H63, &HF1 : Return Encoding.Unicode.GetString(raw)
            Case &HA7, &HAF, &H23, &H27, &H2F
                ' The code page comes from the collation's LCID alone, 1251 for 0x419 and 1252 for
                ' every other, whereas SQL Server decodes with each collation's own code page.
                Dim lcid = If(c.Coll Is Nothing, &H419, (c.Coll(0) Or (CInt(c.Coll(1)) << 8) Or (CInt(c.Coll(2) And &HF) << 16)))
                Return Encoding.GetEncoding(If(lcid = &H419, 1251, 1252)).GetString(raw)
            Case Else : Return raw
        End Select
    End Function

    ''' <summary>The TDS type that carries a PostgreSQL column (type oid, typmod facts from the row description).</summary>
    Public Function ColFor(name As String, oid As UInteger, size As Integer?, scale As Integer?) As Col
        Dim c As New Col With {.Name = If(name = "?column?", "", name)}
        Select Case oid
            Case 21 : c.T = &H26 : c.Size = 2
            Case 23 : c.T = &H26 : c.Size = 4
            Case 20, 26 : c.T = &H26 : c.Size = 8
            Case 16 : c.T = &H68 : c.Size = 1
            Case 700 : c.T = &H6D : c.Size = 4
            Case 701 : c.T = &H6D : c.Size = 8
            Case 1700, 790 : c.T = &H6A : c.Prec = 38 : c.Scale = If(oid = 790, 4, Math.Min(If(scale, -1), 28))
            Case 1082 : c.T = &H28
            Case 1083 : c.T = &H29 : c.Scale = 7
            Case 1114, 1184 : c.T = &H2A : c.Scale = 7
            Case 2950 : c.T = &H24 : c.Size = 16
            Case 17 : c.T = &HA5 : c.Size = &HFFFF
            Case Else
                c.T = &HE7 : c.Size = &HFFFF : c.Coll = Collation
                If (oid = 1043 OrElse oid = 1042) AndAlso size.GetValueOrDefault > 0 AndAlso size.Value <= 4000 Then c.Size = size.Value * 2
        End Select
        Return c
    End Function

    ''' <summary>Unconstrained numeric columns get the largest scale found in their values.</summary>
    Public Sub FitScale(c As Col, values As IEnumerable(Of Object))
        If c.T <> &H6A OrElse c.Scale >= 0 Then Return
        c.Scale = 0
        For Each v In values
            If TypeOf v Is Decimal Then c.Scale = Math.Min(20, Math.Max(c.Scale, (Decimal.GetBits(CDec(v))(3) >> 16) And &HFF))
        Next
    End Sub

    Public Sub WriteTypeInfo(w As TdsOut, c As Col)
        w.B(c.T)
        Select Case c.T
            Case &H26, &H68, &H6D, &H24 : w.B(c.Size)
            Case &H6A : w.B(17) : w.B(c.Prec) : w.B(c.Scale)
            Case &H29, &H2A : w.B(c.Scale)
            ' The fixed Collation is written whatever c.Coll holds, so every text column reports
            ' one collation, where SQL Server sends each column's own.
            Case &HE7 : w.U16(c.Size) : w.Bytes(Collation)
            Case &HA5 : w.U16(c.Size)
        End Select
    End Sub

    Private Sub WriteLE(w As TdsOut, v As Long, n As Integer)
        For i = 1 To n
            w.B(CInt(v And &HFF)) : v >>= 8
        Next
    End Sub

    Public Function AsText(v As Object) As String
        If TypeOf v Is String Then Return v
        If TypeOf v Is Array AndAlso Not TypeOf v Is Byte() Then
            Return "{" & String.Join(",", CType(v, Array).Cast(Of Object).Select(Function(x) AsText(x))) & "}"
        End If
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Sub WriteValue(w As TdsOut, c As Col, v As Object)
        If v Is Nothing OrElse IsDBNull(v) Then
            If c.Plp Then
                w.I64(-1)
            ElseIf UShortLen(c.T) Then
                w.U16(&HFFFF)
            Else
                w.B(0)
            End If
            Return
        End If
        Select Case c.T
            Case &H26
                w.B(c.Size) : WriteLE(w, Convert.ToInt64(v), c.Size)
            Case &H68
                w.B(1) : w.B(If(CBool(v), 1, 0))
            Case &H6D
                w.B(c.Size)
                w.Bytes(If(c.Size = 4, BitConverter.GetBytes(CSng(v)), BitConverter.GetBytes(CDbl(v))))
            Case &H6A
                Dim d = Decimal.Round(CDec(v), c.Scale)
                Dim m = BigInteger.Parse(Math.Abs(d).ToString("F" & c.Scale, Globalization.CultureInfo.InvariantCulture).Replace(".", ""))
                Dim mb(15) As Byte, src = m.ToByteArray()
                Array.Copy(src, mb, Math.Min(16, src.Length))
                w.B(17) : w.B(If(d < 0, 0, 1)) : w.Bytes(mb)
            Case &H24
                w.B(16) : w.Bytes(CType(v, Guid).ToByteArray())
            Case &H28
                w.B(3) : WriteLE(w, (CDate(v).Date - Day0).Days, 3)
            Case &H29
                w.B(5) : WriteLE(w, CType(v, TimeSpan).Ticks Mod TimeSpan.TicksPerDay, 5)
            Case &H2A
                Dim d As DateTime = v
                If d.Kind = DateTimeKind.Utc Then d = d.ToLocalTime()
                w.B(8) : WriteLE(w, d.TimeOfDay.Ticks, 5) : WriteLE(w, (d.Date - Day0).Days, 3)
            Case Else
                Dim data = If(c.T = &HA5, CType(v, Byte()), Encoding.Unicode.GetBytes(AsText(v)))
                If Not c.Plp Then
                    w.U16(data.Length) : w.Bytes(data)
                    Return
                End If
                w.I64(data.Length)
                If data.Length > 0 Then w.I32(data.Length) : w.Bytes(data)
                w.I32(0)
        End Select
    End Sub
End Module

''' <summary>An error the stand-in reports itself, with its SQL Server error number.</summary>
Public Class TdsError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class
