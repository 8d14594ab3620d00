' Stand-in for ADO (Microsoft ActiveX Data Objects), a Windows COM library that can't be had here:
' what the classes share - ADO's type codes matched to SqlClient and .NET types, and ADO's own errors.

Friend Module Ado
    ' ADO type code, SqlDbType, .NET type of a recordset column. The first row for a code, a SqlDbType
    ' or a .NET type is the one chosen for it.
    Private ReadOnly Map As Object(,) = {
        {3, SqlDbType.Int, GetType(Integer)}, {20, SqlDbType.BigInt, GetType(Long)},
        {2, SqlDbType.SmallInt, GetType(Short)}, {17, SqlDbType.TinyInt, GetType(Byte)},
        {16, SqlDbType.TinyInt, GetType(Short)}, {11, SqlDbType.Bit, GetType(Boolean)},
        {202, SqlDbType.NVarChar, GetType(String)}, {200, SqlDbType.VarChar, GetType(String)},
        {129, SqlDbType.Char, GetType(String)}, {130, SqlDbType.NChar, GetType(String)},
        {201, SqlDbType.Text, GetType(String)}, {203, SqlDbType.NText, GetType(String)},
        {8, SqlDbType.NVarChar, GetType(String)}, {131, SqlDbType.Decimal, GetType(Decimal)},
        {14, SqlDbType.Decimal, GetType(Decimal)}, {6, SqlDbType.Money, GetType(Decimal)},
        {5, SqlDbType.Float, GetType(Double)}, {4, SqlDbType.Real, GetType(Single)},
        {135, SqlDbType.DateTime, GetType(Date)}, {7, SqlDbType.DateTime, GetType(Date)},
        {133, SqlDbType.Date, GetType(Date)}, {134, SqlDbType.Time, GetType(TimeSpan)},
        {72, SqlDbType.UniqueIdentifier, GetType(Guid)}, {204, SqlDbType.VarBinary, GetType(Byte())},
        {128, SqlDbType.Binary, GetType(Byte())}, {205, SqlDbType.Image, GetType(Byte())},
        {12, SqlDbType.Variant, GetType(Object)}, {18, SqlDbType.Int, GetType(UShort)},
        {19, SqlDbType.BigInt, GetType(UInteger)}, {21, SqlDbType.Decimal, GetType(ULong)},
        {135, SqlDbType.SmallDateTime, Nothing}, {135, SqlDbType.DateTime2, Nothing},
        {6, SqlDbType.SmallMoney, Nothing}, {128, SqlDbType.Timestamp, Nothing}, {203, SqlDbType.Xml, Nothing}}

    Private Function Look(Col As Integer, Key As Object, Want As Integer) As Object
        For i = 0 To Map.GetUpperBound(0)
            If Map(i, Col) IsNot Nothing AndAlso Map(i, Col).Equals(Key) Then Return Map(i, Want)
        Next
        Return Nothing
    End Function

    Friend Function NetOfAdo(Code As Integer) As Type
        Return If(CType(Look(0, Code, 2), Type), GetType(Object))
    End Function

    Friend Function SqlOfAdo(Code As Integer) As Object
        Return Look(0, Code, 1)
    End Function

    Friend Function AdoOfSql(T As SqlDbType) As Integer
        Dim c = Look(1, T, 0)
        Return If(c Is Nothing, 12, c)
    End Function

    ' A result column's ADO type from the server's type name, else from its .NET type.
    Friend Function AdoOfColumn(TypeName As String, NetType As Type) As Integer
        Dim n = LCase(TypeName)
        If n = "numeric" Then n = "decimal"
        If n = "sql_variant" Then n = "variant"
        Dim t As SqlDbType
        If [Enum].TryParse(n, True, t) AndAlso Not IsNumeric(n) AndAlso Look(1, t, 0) IsNot Nothing Then Return Look(1, t, 0)
        Dim c = Look(2, NetType, 0)
        Return If(c Is Nothing, 12, c)
    End Function

    ' ADO's own errors carry their number in the 0x800A facility, as Err.Number shows them.
    Friend Function Fail(Number As Integer, Message As String) As COMException
        Return New COMException(Message, &H800A0000 Or Number)
    End Function

    Friend Function NoRecord() As COMException
        Return Fail(3021, "There is no current record: BOF or EOF is True.")
    End Function
End Module
