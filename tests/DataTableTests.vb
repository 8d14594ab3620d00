''' <summary>
''' Exercises the table collection that SQLConnect hands out through GetDataTableCOM, with every
''' table built by the Currencies helper so that ID is its primary key. The first test carries one
''' pair of tables through loading, copying, deleting, merging and clearing, and each step relies on
''' the rows the step before left behind, so the steps must keep their order. The second packs a
''' table to bytes and reads it back both as a DataTable and into another collection.
''' </summary>
Public Class DataTableTests

    <Fact>
    Public Sub TablesAreCopiedDeletedAndMerged()
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        Dim Tables As Object = Connect.GetDataTableCOM()
        Dim First As Integer = Tables.AddTable(Currencies("First"))
        Dim Rows As Object = Connect.CommonObject.GetDMProperties()
        Rows.Add("Row_1", New Object() {1, "USD"})
        Rows.Add("Row_2", New Object() {2, "EUR"})
        Assert.True(Tables.LoadRowsFromCollection(First, Rows))
        ' A row that does not fit fails the load, and the key is checked again after it.
        Dim Misfit As Object = Connect.CommonObject.GetDMProperties()
        Misfit.Add("Row_1", New Object() {"x", "GBP"})
        Assert.False(Tables.LoadRowsFromCollection(First, Misfit))
        ' ID 1 is already present from Rows, so the key refuses this row too.
        Assert.False(Tables.LoadRowFromArray(First, New Object() {1, "USD"}))

        Dim Second As Integer = Tables.CopyTable(First, "Second")
        Assert.Equal(Second, Tables.FindTable("second"))
        Assert.True(Tables.Delete(Second, 0))
        Assert.True(Tables.LoadRowsFromStringArray(Second, New String() {"ID,Code", "3,GBP"}))
        Assert.Equal(2, Tables.RowsCount(First))

        ' First holds IDs 1 and 2, and Second holds 2 and 3 once its first row went. Merged, First
        ' holds 1, 2 and 3, and dropping index 0 leaves the EUR and GBP rows asserted below.
        Assert.True(Tables.MergeTables(Second, First))
        Assert.True(Tables.RemoveRowsAt(First, 0))
        Assert.Equal(New Object() {New Object() {2, "EUR"}, New Object() {3, "GBP"}}, Tables.GetData(First))

        Dim Copy As Object = Tables.Copy()
        Tables.Clear()
        Assert.Equal(0, Tables.Count)
        Assert.Equal("GBP", Copy.GetData(Copy.FindTable("First"), 1, "Code"))
    End Sub

    <Fact>
    Public Sub TableSurvivesSerializeAndCompress()
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        Dim Tables As Object = Connect.GetDataTableCOM()
        Dim Source As Data.DataTable = Currencies("Packed")
        Source.Rows.Add(1, "USD")
        Source.Rows.Add(2, DBNull.Value)
        Dim Packed As Byte() = Tables.SerializeAndCompress(Tables.AddTable(Source))

        Dim Back As Data.DataTable = Tables.DeCompressAndDeSerialize(Packed)
        Assert.Equal("Packed", Back.TableName)
        Assert.Equal("ID", Back.PrimaryKey.Single().ColumnName)
        Assert.Equal(Source.Rows(1).ItemArray, Back.Rows(1).ItemArray)

        Dim Other As Object = Connect.GetDataTableCOM()
        ' Other holds no tables yet, so the loaded table is read back at index 0.
        Assert.True(Other.DeCompressAndDeSerialize(Packed, -1))
        Assert.Equal("USD", Other.GetData(0, 0, "Code"))
    End Sub

    Private Shared Function Currencies(ByVal Name As String) As Data.DataTable
        Dim Table As New Data.DataTable(Name)
        Table.Columns.Add("ID", GetType(Integer))
        Table.Columns.Add("Code", GetType(String))
        Table.PrimaryKey = {Table.Columns("ID")}
        Return Table
    End Function

End Class
