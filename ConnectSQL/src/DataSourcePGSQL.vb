Imports System.Runtime.ExceptionServices
Imports Npgsql
Imports ConnectSQL.Tools

<ComClass(DataSourcePGSQL.ClassId, DataSourcePGSQL.InterfaceId, DataSourcePGSQL.EventsId)>
Public Class DataSourcePGSQL
    Inherits DataSourceBase : Implements IDisposable

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "40aaffcb-b11c-4391-8283-aad8d53f346c"
    Public Const InterfaceId As String = "994f2db2-d7f5-4363-b63e-cfa1534f3cca"
    Public Const EventsId As String = "5cbc3bb9-9a93-4fe0-b6e2-9e5c202af1db"
#End Region

    Private vRetTables As DataTableCOM   'Здесь будет храниться результат запроса.
    Private vInputTables As DataTableCOM ' Здесь храняться входные таблицы.

    Private asConnect As NpgsqlConnection = Nothing
    Private vTransaction As NpgsqlTransaction = Nothing

    Private clSQLVersion As String = ""
    Private asSQLCommand As NpgsqlCommand = Nothing

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    Public Sub New()
        ' The base class receives this class name.
        MyBase.New("DataSourcePGSQL")
    End Sub

    <HandleProcessCorruptedStateExceptions()>
    Public Overrides Sub Dispose() Implements IDisposable.Dispose
        ' A failure in Clear must not stop the base Dispose or SuppressFinalize.
        On Error Resume Next
        Me.Clear()
        MyBase.Dispose()
        GC.SuppressFinalize(Me)
    End Sub

#Region "COM Properties"

    Public Property Parent As Object
        Get
            Return vParent
        End Get
        Set(ByVal value As Object)
            vParent = value
        End Set
    End Property

    'Новые Свойства.
    Default Public Property PropValues(PropKey As String) As Object
        Get
            Return vProperties(PropKey).Value
        End Get
        Set(ByVal value As Object)
            vProperties(PropKey).Value = value
        End Set
    End Property

    Public Property PropDefaultValues(PropKey As String) As Object
        Get
            Return vProperties(PropKey).DefaultValue
        End Get
        Set(ByVal value As Object)
            vProperties(PropKey).DefaultValue = value
        End Set
    End Property

    Public Property PropIsDefault(PropKey As String) As Boolean
        Get
            Return vProperties(PropKey).IsDefault
        End Get
        Set(ByVal value As Boolean)
            vProperties(PropKey).IsDefault = value
        End Set
    End Property

    Public Property ConnectionString As String
        Get
            ' ConnectionString reads and writes the "ConnectionStringPGSQL" property.
            Return vProperties("ConnectionStringPGSQL").Value
        End Get
        Set(ByVal value As String)
            vProperties("ConnectionStringPGSQL").Value = value
        End Set
    End Property

    Public Property ObjectName As String
        Get
            Return vObjectName
        End Get
        Set(ByVal Value As String)
            vObjectName = Value
        End Set
    End Property

    Public ReadOnly Property LastError As Object
        Get
            Return vLastError
        End Get
    End Property

#End Region

#Region "COM Methods"

    Public Sub Cancel()
        On Error Resume Next
        ' While a command runs or a transaction is open, Cancel acts at once by clearing.
        ' Otherwise it only sets vCancel.
        If asExecute Or vTransactFlag Then
            Me.Clear()
        Else
            vCancel = True
        End If
    End Sub

    <HandleProcessCorruptedStateExceptions()>
    Public Sub Clear()
        ' Every step runs even if an earlier one fails. For example, a Nothing command still lets
        ' the flag reset and the rollback happen.
        On Error Resume Next
        asSQLCommand.Cancel()
        asSQLCommand.Dispose()
        asSQLCommand = Nothing
        ' The flag is reset before the rollback, so a failing rollback still leaves it cleared.
        vTransactFlag = False
        If Not IsNothing(vTransaction) Then vTransaction.Rollback()
    End Sub

#End Region

End Class
