' Stand-in for ADO (Microsoft ActiveX Data Objects), a Windows COM library that can't be had here:
' the Recordset with its Fields, and the Stream it saves to. A recordset is always client-side and
' materialised: its rows sit in a DataTable (shared with its clones), seen through its own DataView
' (Filter, Sort) with a cursor position, so it stays readable after ActiveConnection = Nothing.

<ProgId("ADODB.Recordset")>
Public Class Recordset
    Friend Table As New DataTable
    Private mView As DataView
    Private mPos As Integer
    Private mResults As List(Of DataTable)
    Private mIndex As Integer
    Private mFilter As Object = 0
    Public Property ActiveConnection As Object
    Public Property CursorLocation As Integer = 3
    Public Property CursorType As Integer = 3
    Public Property LockType As Integer = 4
    Public ReadOnly Property Fields As Fields

    Public Sub New()
        Fields = New Fields(Me)
    End Sub

    Friend Sub New(Results As List(Of DataTable), Index As Integer, Connection As Connection)
        Me.New()
        Take(Results, Index, Connection)
    End Sub

    Private Sub Take(Results As List(Of DataTable), Index As Integer, Connection As Connection)
        mResults = Results : mIndex = Index : ActiveConnection = Connection
        Attach(Results(Index))
    End Sub

    Private Sub Attach(T As DataTable)
        Table = T
        mView = If(T Is Nothing, Nothing, New DataView(T))
        mFilter = 0 : mPos = 0
    End Sub

    ' One result set of a reader as a table; the column keeps the field's name as its caption (the
    ' column name itself must be unique and not empty) and its ADO type.
    Friend Shared Function Read(r As SqlDataReader) As DataTable
        Dim t As New DataTable
        For i = 0 To r.FieldCount - 1
            Dim Name = r.GetName(i), Column = Name
            If Column = "" OrElse t.Columns.Contains(Column) Then Column = "Expr" & (i + 1)
            Dim c = t.Columns.Add(Column, r.GetFieldType(i))
            c.Caption = Name
            c.ExtendedProperties("Type") = AdoOfColumn(r.GetDataTypeName(i), r.GetFieldType(i))
        Next
        Dim Values(r.FieldCount - 1) As Object
        While r.Read()
            r.GetValues(Values)
            t.Rows.Add(Values)
        End While
        Return t
    End Function

    Public ReadOnly Property State As Integer
        Get
            Return If(mView Is Nothing, 0, 1)
        End Get
    End Property

    Private Function View() As DataView
        If mView Is Nothing Then Throw Fail(3704, "The recordset is closed.")
        Return mView
    End Function

    Friend Function Row() As DataRow
        If BOF OrElse EOF Then Throw NoRecord()
        Return mView(mPos).Row
    End Function

    ' Source: a Command (run now), a Stream written by Save, or nothing for the fields appended.
    Public Sub Open(Optional Source As Object = Nothing, Optional ActiveConnection As Object = Nothing, Optional CursorType As Integer = -1, Optional LockType As Integer = -1, Optional Options As Integer = -1)
        If State = 1 Then Throw Fail(3705, "The recordset is already open.")
        If CursorType <> -1 Then Me.CursorType = CursorType
        If LockType <> -1 Then Me.LockType = LockType
        If TypeOf Source Is Command Then
            Dim rs = CType(Source, Command).Execute()
            Take(rs.mResults, 0, rs.ActiveConnection)
        ElseIf TypeOf Source Is Stream Then
            Using m As New IO.MemoryStream(CType(Source, Stream).Data)
                Attach(New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Deserialize(m))
            End Using
        ElseIf Source Is Nothing Then
            Attach(If(Table, New DataTable))
        Else
            Throw Fail(3001, "Open takes a Command, a Stream or no source here.")
        End If
    End Sub

    Public Sub Close()
        View()
        mView = Nothing
    End Sub

    Public Function NextRecordset(Optional ByRef RecordsAffected As Object = Nothing) As Recordset
        If mResults Is Nothing OrElse mIndex + 1 >= mResults.Count Then Return Nothing
        Return New Recordset(mResults, mIndex + 1, ActiveConnection)
    End Function

    Public ReadOnly Property BOF As Boolean
        Get
            Return View().Count = 0 OrElse mPos < 0
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            Return View().Count = 0 OrElse mPos >= mView.Count
        End Get
    End Property

    Public ReadOnly Property RecordCount As Integer
        Get
            Return View().Count
        End Get
    End Property

    ' 1-based; -1 with no rows, -2 at BOF, -3 at EOF.
    Public Property AbsolutePosition As Integer
        Get
            If View().Count = 0 Then Return -1
            Return If(mPos < 0, -2, If(mPos >= mView.Count, -3, mPos + 1))
        End Get
        Set(value As Integer)
            If value < 1 OrElse value > View().Count Then Throw Fail(3001, "Position " & value & " is out of range.")
            mPos = value - 1
        End Set
    End Property

    Public Sub MoveFirst()
        View()
        mPos = 0
    End Sub

    Public Sub MoveLast()
        mPos = Math.Max(View().Count - 1, 0)
    End Sub

    Public Sub MoveNext()
        If EOF Then Throw NoRecord()
        mPos += 1
    End Sub

    Public Sub MovePrevious()
        If BOF Then Throw NoRecord()
        mPos -= 1
    End Sub

    Public Sub Move(NumRecords As Integer, Optional Start As Object = Nothing)
        mPos = Math.Min(Math.Max(mPos + NumRecords, -1), View().Count)
    End Sub

    ' A filter in DataView syntax; 0 or "" removes it (and reads back as 0). Moves to the first row.
    Public Property Filter As Object
        Get
            Return mFilter
        End Get
        Set(value As Object)
            Dim Text = If(IsNothing(value) OrElse (IsNumeric(value) AndAlso value = 0), "", CStr(value))
            View().RowFilter = Text
            mFilter = If(Text = "", CObj(0), Text)
            mPos = 0
        End Set
    End Property

    Public Property Sort As String
        Get
            Return View().Sort
        End Get
        Set(value As String)
            View().Sort = value
            mPos = 0
        End Set
    End Property

    ' Adds a row (opening a recordset of appended fields) with the values for the fields named, and
    ' makes it the current row.
    Public Sub AddNew(Optional FieldList As Object = Nothing, Optional Values As Object = Nothing)
        If State = 0 Then Open()
        Dim r = Table.NewRow()
        If IsArray(FieldList) Then
            For i = 0 To UBound(FieldList)
                r(Fields.Column(FieldList(i))) = If(Values(i), DBNull.Value)
            Next
        ElseIf FieldList IsNot Nothing Then
            r(Fields.Column(FieldList)) = If(Values, DBNull.Value)
        End If
        Table.Rows.Add(r)
        mPos = mView.Count - 1
        While mPos >= 0 AndAlso mView(mPos).Row IsNot r
            mPos -= 1
        End While
        If mPos < 0 Then mPos = mView.Count
    End Sub

    ' A second cursor over the same rows, without filter or sort, on the first row.
    Public Function Clone(Optional LockType As Integer = -1) As Recordset
        View()
        Dim c As New Recordset With {.ActiveConnection = ActiveConnection, .CursorType = CursorType, .LockType = Me.LockType}
        c.Attach(Table)
        Return c
    End Function

    ' A fields x rows array from the current row on (Rows -1: all that are left); Fields is one
    ' field or an array of them, all when omitted. The cursor moves past the rows read.
    Public Function GetRows(Optional Rows As Integer = -1, Optional Start As Object = Nothing, Optional Fields As Object = Nothing) As Object
        If BOF OrElse EOF Then Throw NoRecord()
        Dim Columns As New List(Of DataColumn)
        If Fields Is Nothing Then
            Columns.AddRange(Table.Columns.Cast(Of DataColumn))
        ElseIf IsArray(Fields) Then
            For Each f In Fields
                Columns.Add(Me.Fields.Column(f))
            Next
        Else
            Columns.Add(Me.Fields.Column(Fields))
        End If
        Dim n = mView.Count - mPos
        If Rows >= 0 AndAlso Rows < n Then n = Rows
        Dim a(Columns.Count - 1, n - 1) As Object
        For j = 0 To n - 1
            For i = 0 To Columns.Count - 1
                a(i, j) = mView(mPos)(Columns(i).Ordinal)
            Next
            mPos += 1
        Next
        Return a
    End Function

    ' Writes the rows the filter lets through, with their fields, into the Stream.
    Public Sub Save(Optional Destination As Object = Nothing, Optional PersistFormat As Integer = 0)
        Dim t = View().ToTable()
        For i = 0 To t.Columns.Count - 1
            t.Columns(i).Caption = Table.Columns(i).Caption
            t.Columns(i).ExtendedProperties("Type") = Table.Columns(i).ExtendedProperties("Type")
        Next
        t.RemotingFormat = SerializationFormat.Binary
        Using m As New IO.MemoryStream
            Dim f As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            f.Serialize(m, t)
            CType(Destination, Stream).Data = m.ToArray()
        End Using
    End Sub
End Class

Public Class Fields
    Implements IEnumerable
    Private ReadOnly mRecordset As Recordset

    Friend Sub New(Owner As Recordset)
        mRecordset = Owner
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return If(mRecordset.Table Is Nothing, 0, mRecordset.Table.Columns.Count)
        End Get
    End Property

    ' By position, or by name ignoring case.
    Friend Function Column(Index As Object) As DataColumn
        Dim t = mRecordset.Table
        If t IsNot Nothing Then
            If TypeOf Index Is String Then
                For Each c As DataColumn In t.Columns
                    If String.Equals(c.Caption, Index, StringComparison.OrdinalIgnoreCase) Then Return c
                Next
                If t.Columns.Contains(Index) Then Return t.Columns(Index)
            ElseIf IsNumeric(Index) AndAlso Index >= 0 AndAlso Index < t.Columns.Count Then
                Return t.Columns(CInt(Index))
            End If
        End If
        Throw Fail(3265, "Field " & Index & " not found in the Fields collection.")
    End Function

    Default Public ReadOnly Property Item(Index As Object) As Field
        Get
            Return New Field(mRecordset, Column(Index))
        End Get
    End Property

    ' ADO type, size and attributes; the size and attributes are not enforced here.
    Public Sub Append(Name As String, Type As Integer, Optional DefinedSize As Integer = 0, Optional Attrib As Integer = -1, Optional FieldValue As Object = Nothing)
        If mRecordset.Table Is Nothing Then mRecordset.Table = New DataTable
        mRecordset.Table.Columns.Add(Name, NetOfAdo(Type)).ExtendedProperties("Type") = Type
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Enumerable.Range(0, Count).Select(Function(i) Item(i)).GetEnumerator()
    End Function
End Class

Public Class Field
    Private ReadOnly mRecordset As Recordset
    Private ReadOnly mColumn As DataColumn

    Friend Sub New(Owner As Recordset, Column As DataColumn)
        mRecordset = Owner : mColumn = Column
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return mColumn.Caption
        End Get
    End Property

    Public ReadOnly Property Type As Integer
        Get
            Return If(mColumn.ExtendedProperties("Type"), 12)
        End Get
    End Property

    Public ReadOnly Property Value As Object
        Get
            Return mRecordset.Row()(mColumn)
        End Get
    End Property
End Class

' Holds what Recordset.Save writes, for Recordset.Open to read back.
<ProgId("ADODB.Stream")>
Public Class Stream
    Friend Data As Byte()
End Class
