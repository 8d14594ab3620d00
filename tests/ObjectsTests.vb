''' <summary>
''' Covers the message box, the DMProperties bags the library hands out, and a table built from a
''' bag of column descriptions. Bags nest by adding one bag as another's value. Find walks names
''' separated by backslashes, while FindEx also takes 1-based positions, as BagRules shows.
''' </summary>
Public Class ObjectsTests

    <Fact>
    Public Sub MessageBoxReturnsTheButtonPressed()
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        Dim Params As Object = Connect.GetMsgParams(True)
        Assert.Equal("OK", Params.FindEx("Buttons\1").Name)
        Assert.Equal("Cancel", Params.FindEx("Buttons\2").Name)

        Dim Shown As New List(Of String)
        ' The answer is armed before MsgActivateEx, whose modal loop then runs the timer that
        ' presses Cancel and records the text.
        PressOnMessage("Cancel", Shown)
        Assert.Equal(CInt(Windows.Forms.DialogResult.Cancel), Connect.MsgActivateEx("Continue?", Params))
        Assert.Equal({"Continue?"}, Shown.ToArray)

        PressOnMessage("OK")
        Assert.Equal(CInt(Windows.Forms.DialogResult.OK), Connect.MsgActivate("Done", 0))
    End Sub

    <Fact>
    Public Sub CommonObjectHandsOutBagsThatFindByPath()
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        Dim Work As Object = Connect.CommonObject
        Assert.Equal("CommonDealing.Work", Work.GetType().FullName)

        Dim Bag As Object = Work.GetDMProperties()
        Bag.Add("A", Work.GetDMProperties())
        Bag.Find("A").Value.Add("B", 42)
        Bag.Add("Buttons", Work.GetDMProperties())
        Bag.Find("Buttons").Value.Add("OK", "Ok")

        Assert.Equal(42, Bag.Find("A\B").Value)
        Assert.Equal("OK", Bag.FindEx("Buttons\1").Name)
        Assert.Null(Bag.Find("A\C"))
    End Sub

    <Fact>
    Public Sub BagRules()
        Dim Bag As Object = CreateObject("CommonDealing.DMProperties")
        Bag.Add("Key", 1)
        Bag.Add("KEY", 2)
        ' Keys ignore case, so adding KEY replaces the value but keeps one entry under the first
        ' spelling, as the names listed below show.
        Assert.Equal(1, Bag.Count)
        Assert.Equal(2, Bag.Find("key").Value)

        Dim Inner As Object = CreateObject("CommonDealing.DMProperties")
        Inner.Add("First", "a")
        Inner.Add("Second", "b")
        Bag.Add("Inner", Inner)
        ' Adding a bag makes its Parent the item that holds it.
        Assert.Same(Bag.Find("Inner"), Inner.Parent)
        Assert.Equal("b", Bag.FindEx("Inner\2").Value)
        Assert.Null(Bag.FindEx("Inner\3"))
        ' Find takes names only, so a position that FindEx accepts finds nothing here.
        Assert.Null(Bag.Find("Inner\2"))

        Dim Copy As Object = Bag.Clone()
        Copy.Find("Inner").Value.Find("First").Value = "changed"
        ' Clone copies nested bags, so changing the copy leaves the original's "a" in place.
        Assert.Equal("a", Bag.Find("Inner\First").Value)
        Dim Names As New List(Of String)
        For Each Item As Object In Copy
            Names.Add(Item.Name)
        Next
        ' Enumeration follows insertion order and keeps the name Key, not the later KEY.
        Assert.Equal(New String() {"Key", "Inner"}, Names.ToArray)
    End Sub

    <Fact>
    Public Sub TableFromColumnsBagFiltersAndSorts()
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        Dim Tables As Object = Connect.GetDataTableCOM()
        Dim Layout As Object = Connect.CommonObject.GetDMProperties()
        Layout.Add("TableName", "Deals")
        Layout.Add("Columns", Connect.CommonObject.GetDMProperties())
        Layout.Find("Columns").Value.Add("ID", Connect.CommonObject.GetDMProperties())
        Layout.Find("Columns\ID").Value.Add("DataType", CInt(TypeCode.Int32))
        Layout.Find("Columns").Value.Add("Name", Connect.CommonObject.GetDMProperties())
        Layout.Find("Columns\Name").Value.Add("DataType", CInt(TypeCode.String))

        Dim Index As Integer = Tables.NewTable(Layout)
        ' The first table gets index 0, and a second NewTable with the same layout gives -1.
        Assert.Equal(0, Index)
        Assert.True(Tables.LoadRowFromArray(Index, 1, "zeta"))
        Assert.True(Tables.LoadRowFromArray(Index, 2, "alpha"))
        Assert.True(Tables.LoadRowFromArray(Index, 3, "beta"))

        Tables.RowFilter(Index) = "ID > 1"
        Tables.Sort(Index) = "Name"
        ' RowFilter drops ID 1 and Sort orders the rest by Name, so row 0 is alpha (ID 2) and row
        ' 1 is beta (ID 3).
        Assert.Equal(2, Tables.RowsCount(Index))
        Assert.Equal("alpha", Tables.GetData(Index, 0, "Name"))
        Assert.Equal(New Object() {3, "beta"}, Tables.GetData(Index, 1))
        Assert.Equal(-1, Tables.NewTable(Layout))
    End Sub

End Class
