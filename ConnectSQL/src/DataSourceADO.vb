' Wraps a late-bound COM connection and command object in a COM-visible class whose settings live
' in a keyed property collection from the base class. The Exec and AsExec entry points add an
' async flag and a command type to the caller's parameter collection, then pass it to ExecuteEX or
' ExecuteEXAsync. Cancel, Dispose and UnloadAll all tear down through Clear. Clear cancels the
' command and connection, releases the command, rolls back any open transaction and deactivates
' the connection.
Imports System.Runtime.ExceptionServices
Imports System.Runtime.InteropServices.Marshal
<Microsoft.VisualBasic.ComClass("3F98325A-8481-4C55-988E-0375D43D83F6", "0AD59A4B-E899-4292-92D2-87B0140002B8", "96E43B95-51E6-48AD-A1E7-B5001D555F26")> Partial Public Class DataSourceADO
    Inherits DataSourceBase
    Implements IDisposable
    ''' <summary>
    ''' These three constants repeat the GUIDs given to the ComClass attribute, so both must change
    ''' together.
    ''' </summary>
    Public Const ClassId As String = "3F98325A-8481-4C55-988E-0375D43D83F6"
    Public Const InterfaceId As String = "0AD59A4B-E899-4292-92D2-87B0140002B8"
    Public Const EventsId As String = "96E43B95-51E6-48AD-A1E7-B5001D555F26"
    Public asConnect As Object = Nothing
    Dim asCommand As Object = Nothing
    Dim Disposed As Boolean = False
    Dim AsNumExec As Integer = 0
    ' The command whose parameters are refreshed off the calling thread.
    Dim vRefreshCommand As Object = Nothing
    ' Pause state of a running execution: Cancel sets the flag, ExecuteNETAsync reads it.
    Private ReadOnly vAsPause As New AsPauseState
    Private NotInheritable Class AsPauseState
        Public ReadOnly Flag As New ValueBase(Of Boolean)(False)
    End Class
    Public Sub New()
        MyBase.New("DataSourceADO")
    End Sub
    ''' <summary>
    ''' The attribute lets the error handling in this method also catch corrupted-state exceptions
    ''' that .NET would otherwise not deliver to managed handlers.
    ''' </summary>
    <HandleProcessCorruptedStateExceptions()>
    Overrides Sub Dispose()
        ' Resume Next means MyBase.Dispose still runs even if Clear fails.
        On Error Resume Next
        Clear()
        MyBase.Dispose()
    End Sub
    Public Property Connect As Object
        Get
            Return asConnect
        End Get
        Set(value As Object)
            asConnect = value
        End Set
    End Property
    Public Property Parent As Object
        Get
            Return vParent
        End Get
        Set(value As Object)
            vParent = value
        End Set
    End Property
    Public Property PropValues(PropKey As String) As Object
        Get
            Return vProperties(PropKey).Value
        End Get
        Set(value As Object)
            vProperties(PropKey).Value = value
        End Set
    End Property
    Public Property PropDefaultValues(PropKey As String) As Object
        Get
            Return vProperties(PropKey).DefaultValue
        End Get
        Set(value As Object)
            vProperties(PropKey).DefaultValue = value
        End Set
    End Property
    Public Property PropIsDefault(PropKey As String) As Boolean
        Get
            Return vProperties(PropKey).IsDefault
        End Get
        Set(value As Boolean)
            vProperties(PropKey).IsDefault = value
        End Set
    End Property
    ''' <summary>
    ''' This reads and writes the same "ConnectionString" entry that GetConnectionString returns.
    ''' </summary>
    Public Property ConnectionString As String
        Get
            Return vProperties("ConnectionString").Value
        End Get
        Set(value As String)
            vProperties("ConnectionString").Value = value
        End Set
    End Property
    Public Property ObjectName As String
        Get
            Return vObjectName
        End Get
        Set(value As String)
            vObjectName = value
        End Set
    End Property
    Public ReadOnly Property LastError As Object
        Get
            Return vLastError
        End Get
    End Property
    Public ReadOnly Property AsExecuteState As Boolean
        Get
            Return asExecute
        End Get
    End Property
    Public ReadOnly Property Connected As Boolean
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property ConnectionState As Integer
        Get
            Return 0
        End Get
    End Property
    Private Function GetConnectionString() As String
        Return vProperties("ConnectionString").Value
    End Function
    Public ReadOnly Property TransactFlag As Boolean
        Get
            Return vTransactFlag
        End Get
    End Property
    Public ReadOnly Property TransLevel As Integer
        Get
            Return vTransLevel
        End Get
    End Property
    ''' <summary>
    ''' Returns a five-element array: the assembly name, the major, minor and revision version
    ''' numbers, and the application directory.
    ''' </summary>
    Public ReadOnly Property Version
        Get
            Return New Object() {My.Application.Info.AssemblyName, My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Revision, My.Application.Info.DirectoryPath}
        End Get
    End Property
    ''' <summary>
    ''' Cancel has two modes. While an execution or transaction is active, it tears everything down.
    ''' Otherwise it only sets vCancel for later checks.
    ''' </summary>
    Public Sub Cancel()
        On Error Resume Next
        If asExecute Or vTransactFlag Then
            ' The pause flag is raised before Clear runs, so the running execution can see it
            ' while its objects are released.
            If asExecute Then vAsPause.Flag.Value = True
            Clear()
        Else
            vCancel = True
        End If
    End Sub
    <HandleProcessCorruptedStateExceptions()>
    Overrides Sub UnloadAll()
        On Error Resume Next
        Dispose()
    End Sub
    Public Sub Clear()
        ' Each late-bound call below may fail, for example when asCommand or asConnect is Nothing.
        ' Resume Next skips that step and carries on with the rest of the teardown.
        On Error Resume Next
        asCommand.Cancel()
        asConnect.Cancel()
        FinalReleaseComObject(asCommand)
        asCommand = Nothing
        ' The rollback runs before DeactivateConnect so the open transaction is undone on the
        ' still-active connection.
        If vTransactFlag Then
            asConnect.RollbackTrans()
        End If
        DeactivateConnect()
        asCommand = Nothing
        asExecute = False
    End Sub
    ''' <summary>
    ''' The caller's collection is modified in place: it gains "AsyncExecute" False and
    ''' "CommandType" 4 before ExecuteEX sees it.
    ''' </summary>
    Public Function ExecProc(SetParams As Object) As Boolean
        SetParams.Add("AsyncExecute", False)
        SetParams.Add("CommandType", 4)
        Return ExecuteEX(SetParams)
    End Function
    ''' <summary>
    ''' Returns True as soon as ExecuteEXAsync returns, so the result does not reflect how the
    ''' execution ends.
    ''' </summary>
    Public Function AsExecProc(SetParams As Object) As Boolean
        SetParams.Add("AsyncExecute", True)
        SetParams.Add("CommandType", 4)
        ExecuteEXAsync(SetParams)
        Return True
    End Function
    ''' <summary>
    ''' Same path as ExecProc, but it passes the value 8 as "CommandType".
    ''' </summary>
    Public Function ExecCommandText(SetParams As Object) As Boolean
        SetParams.Add("AsyncExecute", False)
        SetParams.Add("CommandType", 8)
        Return ExecuteEX(SetParams)
    End Function
    ''' <summary>
    ''' Asynchronous form of ExecCommandText. Like AsExecProc, it always returns True.
    ''' </summary>
    Public Function AsExecCommandText(SetParams As Object) As Boolean
        SetParams.Add("AsyncExecute", True)
        SetParams.Add("CommandType", 8)
        ExecuteEXAsync(SetParams)
        Return True
    End Function
End Class
