' Stand-in for ADO (Microsoft ActiveX Data Objects), a Windows COM library that can't be had here:
' the Command with its Parameters, run through System.Data.SqlClient on the Connection (inside its
' transaction). Every result set is read at once into a client-side Recordset.

<ProgId("ADODB.Command")>
Public Class Command
    Private mConnection As Connection
    Private mRunning As SqlCommand

    Public Property CommandText As String = ""
    ' 1 text, 4 stored procedure, 8 unknown: text, or a procedure when it is a bare name.
    Public Property CommandType As Integer = 8
    Public Property CommandTimeout As Integer = 30
    Public ReadOnly Property Parameters As Parameters

    Public Sub New()
        Parameters = New Parameters(Me)
    End Sub

    Public Property ActiveConnection As Object
        Get
            Return mConnection
        End Get
        Set(value As Object)
            mConnection = value
        End Set
    End Property

    Friend ReadOnly Property Conn As Connection
        Get
            Return mConnection
        End Get
    End Property

    Friend ReadOnly Property IsProcedure As Boolean
        Get
            Return CommandType = 4 OrElse (CommandType = 8 AndAlso Text.RegularExpressions.Regex.IsMatch(Trim(CommandText), "^[\w.\[\]#@$]+$"))
        End Get
    End Property

    Friend Function Connected() As Connection
        If mConnection Is Nothing OrElse mConnection.State <> 1 Then Throw Fail(3709, "The command's connection is not open.")
        mConnection.Errors.Clear()
        Return mConnection
    End Function

    Friend Function NewSql() As SqlCommand
        Dim cn = Connected()
        Return New SqlCommand(CommandText, cn.Sql, cn.Tran) With {.CommandTimeout = CommandTimeout,
            .CommandType = If(IsProcedure, Data.CommandType.StoredProcedure, Data.CommandType.Text)}
    End Function

    Public Function CreateParameter(Optional Name As String = "", Optional Type As Integer = 0, Optional Direction As Integer = 1, Optional Size As Integer = 0, Optional Value As Object = Nothing) As Parameter
        Dim p As New Parameter(New SqlParameter With {.ParameterName = Name})
        If Type <> 0 Then p.Type = Type
        p.Direction = Direction
        If Size <> 0 Then p.Size = Size
        If Value IsNot Nothing Then p.Value = Value
        Return p
    End Function

    ' Parameters, when given, are values for the parameters in order (the return value skipped).
    ' Options 128 (adExecuteNoRecords) runs without a recordset and returns Nothing. Output
    ' parameters and the return value are read back once the results are in.
    Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional Parameters As Object = Nothing, Optional Options As Integer = -1) As Recordset
        Dim cn = Connected(), c = NewSql(), Results As New List(Of DataTable), NoRecords = Options <> -1 AndAlso (Options And 128) <> 0
        If IsArray(Parameters) Then
            Dim k = 0
            For Each p In Me.Parameters.List
                If p.Direction <> 4 AndAlso k <= UBound(Parameters) Then p.Value = Parameters(k) : k += 1
            Next
        End If
        For Each p In Me.Parameters.List
            c.Parameters.Add(p.ForCall())
        Next
        mRunning = c : cn.Running = c
        Try
            If NoRecords Then
                RecordsAffected = c.ExecuteNonQuery()
            Else
                Using r = c.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then Results.Add(Recordset.Read(r))
                    Loop While r.NextResult()
                    r.Close()
                    RecordsAffected = r.RecordsAffected
                End Using
            End If
        Catch ex As SqlException
            Throw cn.Failed(ex, False)
        Finally
            mRunning = Nothing : cn.Running = Nothing
        End Try
        For i = 0 To c.Parameters.Count - 1
            If c.Parameters(i).Direction <> ParameterDirection.Input Then Me.Parameters.List(i).Value = c.Parameters(i).Value
        Next
        If NoRecords Then Return Nothing
        ' A run without any result set gives one closed recordset.
        If Results.Count = 0 Then Results.Add(Nothing)
        Return New Recordset(Results, 0, cn)
    End Function

    Public Sub Cancel()
        If mRunning IsNot Nothing Then mRunning.Cancel()
    End Sub
End Class

Public Class Parameters
    Implements IEnumerable
    Private ReadOnly mCommand As Command
    Friend ReadOnly List As New List(Of Parameter)

    Friend Sub New(Owner As Command)
        mCommand = Owner
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    ' By position, or by name ignoring case and a leading "@".
    Default Public ReadOnly Property Item(Index As Object) As Parameter
        Get
            If TypeOf Index Is String Then
                For Each p In List
                    If String.Equals(p.Name.TrimStart("@"c), CStr(Index).TrimStart("@"c), StringComparison.OrdinalIgnoreCase) Then Return p
                Next
            ElseIf Index >= 0 AndAlso Index < List.Count Then
                Return List(Index)
            End If
            Throw Fail(3265, "Parameter " & Index & " not found in the Parameters collection.")
        End Get
    End Property

    Public Sub Append(Obj As Object)
        List.Add(Obj)
    End Sub

    ' A procedure's parameters come from the server, @RETURN_VALUE first; a text command has none.
    Public Sub Refresh()
        Dim Found As New List(Of Parameter)
        If mCommand.IsProcedure Then
            Dim c = mCommand.NewSql()
            Try
                SqlCommandBuilder.DeriveParameters(c)
            Catch ex As SqlException
                Throw mCommand.Conn.Failed(ex, False)
            End Try
            Dim Derived(c.Parameters.Count - 1) As SqlParameter
            c.Parameters.CopyTo(Derived, 0)
            c.Parameters.Clear()
            For Each p In Derived
                Found.Add(New Parameter(p))
            Next
        End If
        List.Clear()
        List.AddRange(Found)
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return List.GetEnumerator()
    End Function
End Class

Public Class Parameter
    Private ReadOnly P As SqlParameter

    Friend Sub New(Inner As SqlParameter)
        P = Inner
    End Sub

    Public Property Name As String
        Get
            Return P.ParameterName
        End Get
        Set(value As String)
            P.ParameterName = value
        End Set
    End Property

    Public Property Type As Integer
        Get
            Return AdoOfSql(P.SqlDbType)
        End Get
        Set(value As Integer)
            If SqlOfAdo(value) IsNot Nothing Then P.SqlDbType = SqlOfAdo(value)
        End Set
    End Property

    ' ADO's 1 input, 2 output, 3 input/output, 4 return value.
    Public Property Direction As Integer
        Get
            Return If(P.Direction = ParameterDirection.ReturnValue, 4, P.Direction)
        End Get
        Set(value As Integer)
            P.Direction = If(value = 4, ParameterDirection.ReturnValue, value)
        End Set
    End Property

    Public Property Size As Integer
        Get
            Return P.Size
        End Get
        Set(value As Integer)
            P.Size = value
        End Set
    End Property

    Public Property Value As Object
        Get
            Return P.Value
        End Get
        Set(value As Object)
            P.Value = value
        End Set
    End Property

    ' A copy for one run; a value never given (Nothing) lets the procedure use its default.
    Friend Function ForCall() As SqlParameter
        Return CType(P, ICloneable).Clone()
    End Function
End Class
