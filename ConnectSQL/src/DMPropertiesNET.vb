Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Security.Permissions

<Serializable> _
<ComClass(DMPropertiesNET.ClassId, DMPropertiesNET.InterfaceId)> _
<ProgId("CommonDealing.DMProperties")> _
Public Class DMPropertiesNET
    Implements ISerializable, IEnumerable
    ''' <summary>
    ''' These GUIDs are the COM identity; changing them breaks clients registered against the
    ''' current values.
    ''' </summary>
    Public Const ClassId As String = "6679075F-128C-440D-8255-0BE1BBE63A6C"
    Public Const InterfaceId As String = "53CF412D-2621-4577-A8F6-051E5D597182"
    Private PropCol As New List(Of DMPropertyNET)
    Private vNewItem As DMPropertyNET = Nothing
    ''' <summary>
    ''' Entry whose value is this group; Activate on that entry sets it.
    ''' </summary>
    Public Property Parent As DMPropertyNET = Nothing

    ''' <summary>
    ''' Adds an entry, or replaces the value of the entry with the same key (case-insensitive), and
    ''' returns it.
    ''' </summary>
    Public Function Add(ByVal Key As String, Optional ByVal Value As Object = Nothing) As Object
        Dim Item As DMPropertyNET = FindItem(Me, Key)
        If IsNothing(Item) Then
            Item = New DMPropertyNET With {.Parent = Me}
            Item.Activate(Key, Value)
            PropCol.Add(Item)
        Else
            Item.Value = Value
            If TypeOf Value Is DMPropertiesNET Then Value.Parent = Item
        End If
        vNewItem = Item
        Return Item
    End Function

    ''' <summary>
    ''' The entry at Path, or Nothing. "A\B" looks B up in the group held by A.
    ''' </summary>
    Public Function Find(ByVal Path As String) As Object
        Return FindPath(Path, False)
    End Function

    ''' <summary>
    ''' Like Find, and a numeric segment is the N-th entry (from 1): "Recordsets\1".
    ''' </summary>
    Public Function FindEx(ByVal Path As String) As Object
        Return FindPath(Path, True)
    End Function

    Private Function FindPath(ByVal Path As String, ByVal ByIndex As Boolean) As DMPropertyNET
        Dim Group As DMPropertiesNET = Me
        Dim Item As DMPropertyNET = Nothing
        If IsNothing(Path) Then Return Nothing
        For Each Segment As String In Path.Split("\"c)
            If IsNothing(Group) Then Return Nothing
            Dim Index As Integer
            If ByIndex AndAlso Integer.TryParse(Segment, Index) Then
                Item = If(Index >= 1 And Index <= Group.PropCol.Count, Group.PropCol(Index - 1), Nothing)
            Else
                Item = FindItem(Group, Segment)
            End If
            If IsNothing(Item) Then Return Nothing
            Group = TryCast(Item.Value, DMPropertiesNET)
        Next
        Return Item
    End Function

    Private Shared Function FindItem(ByVal Group As DMPropertiesNET, ByVal Key As String) As DMPropertyNET
        Return Group.PropCol.Find(Function(p) String.Compare(p.Name, Key, True) = 0)
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return PropCol.Count
        End Get
    End Property

    ''' <summary>
    ''' The entry last added or replaced by Add.
    ''' </summary>
    Public ReadOnly Property NewItem As Object
        Get
            Return vNewItem
        End Get
    End Property

    Public ReadOnly Property PropCollection As Object
        Get
            Return PropCol
        End Get
    End Property

    Public Sub Clear()
        PropCol.Clear()
        vNewItem = Nothing
    End Sub

    ''' <summary>
    ''' A copy in which nested groups are copied too.
    ''' </summary>
    Public Function Clone() As Object
        Dim Copy As New DMPropertiesNET
        For Each Item As DMPropertyNET In PropCol
            Copy.Add(Item.Name, If(TypeOf Item.Value Is DMPropertiesNET, Item.Value.Clone(), Item.Value)).ReadOnly = Item.ReadOnly
        Next
        Return Copy
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return PropCol.GetEnumerator()
    End Function


    Public Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
    End Sub
End Class
