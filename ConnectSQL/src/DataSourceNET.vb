Imports System.Data.SqlClient
Imports System.EventArgs
Imports System.Runtime.ExceptionServices


''' <summary>
''' Провайдер .NET
''' </summary>
<Microsoft.VisualBasic.ComClass("001B4E31-FF8F-4587-A533-BA4DA03A39F3", _
          "80845D84-D7AF-4393-B0E9-CCB6802C7196", _
          "CF2F6A9D-73D0-43CE-B25D-0623522751B9")> _
Partial Public Class DataSourceNET
    Inherits DataSourceBase

    '====================================================================================================
    '== Get Public const keeper class
    '====================================================================================================
    Public Const ClassId As String = "001B4E31-FF8F-4587-A533-BA4DA03A39F3"
    ''' <summary>
    ''' These three values must stay equal to the GUIDs in the ComClass attribute. COM clients are
    ''' registered against them.
    ''' </summary>
    Public Const InterfaceId As String = "80845D84-D7AF-4393-B0E9-CCB6802C7196"
    Public Const EventsId As String = "CF2F6A9D-73D0-43CE-B25D-0623522751B9"


#Region " Private data "

    ''' <summary>
    ''' Таблица возвращаемых данных
    ''' </summary>
    Dim vRetTables As DataTableCOM

    ''' <summary>
    ''' Метод передаваемых парметров
    ''' </summary>
    Dim vInputTables As DataTableCOM


    ''' <summary>
    ''' Подключение
    ''' </summary>
    Dim asConnect As SqlConnection = Nothing

    ''' <summary>
    ''' Транзакция
    ''' </summary>
    Dim vTransaction As SqlTransaction = Nothing

#End Region
    ''' <summary>
    ''' Версия Sql-сервера куда коннектимся
    ''' </summary>
    Dim clSQLVersion As String = ""

#Region " Public member "


    ''' <summary>
    ''' Команда выполнения SQL
    ''' </summary>
    Private asSQLCommand As SqlCommand = Nothing

    ''' <summary>
    ''' Конструктор
    ''' </summary>
    Public Sub New()
        MyBase.New("DataSourceNET")
    End Sub

    ''' <summary>
    ''' Деструктор
    ''' </summary>
    <HandleProcessCorruptedStateExceptions()>
    Public Overrides Sub Dispose()
        'Очистка ресурсов
        'при ошибке очистки очищаем дальше.
        On Error Resume Next
        ' Errors are skipped, so the base Dispose and SuppressFinalize still run when Clear fails.
        Clear()
        MyBase.Dispose()
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Получение или задание родителя
    ''' </summary>
    Public Property Parent() As Object
        Get
            Parent = vParent
        End Get
        Set(ByVal value As Object)
            vParent = value
        End Set
    End Property

    ''' <summary>
    ''' Получение или задание значения по коллекции "Значений"
    ''' </summary>
    ''' <param name="PropKey">Имя ключа из обынй коллекции значений</param>
    ''' <value>Значение ключа</value>
    Public Property PropValues(ByVal PropKey As String)
        Get
            PropValues = vProperties.Item(PropKey).Value
        End Get
        Set(ByVal value)
            vProperties.Item(PropKey).Value = value
        End Set
    End Property

    ''' <summary>
    ''' Получение или задание по значения по умолчанию значения по коллекции "Значений"
    ''' </summary>
    ''' <param name="PropKey">Имя ключа из обынй коллекции значений</param>
    ''' <value>Значение ключа</value>
    Public Property PropDefaultValues(ByVal PropKey As String)
        Get
            PropDefaultValues = vProperties.Item(PropKey).DefaultValue
        End Get
        Set(ByVal value)
            vProperties.Item(PropKey).DefaultValue = value
        End Set
    End Property

    ''' <summary>
    ''' Получение статуса "значение по умоллчанию" по значения из коллекции "значения"
    ''' </summary>
    ''' <param name="PropKey">Имя ключа из обынй коллекции значений</param>
    ''' <value>Значение ключа</value>
    Public Property PropIsDefault(ByVal PropKey As String) As Boolean
        Get
            PropIsDefault = vProperties.Item(PropKey).IsDefault
        End Get
        Set(ByVal value As Boolean)
            vProperties.Item(PropKey).IsDefault = value
        End Set
    End Property

    ''' <summary>
    ''' Возвращает или задает строку подключения
    ''' </summary>
    Public Property ConnectionString As String
        Get
            ConnectionString = vProperties.Item("ConnectionString").Value
        End Get
        Set(ByVal value As String)
            vProperties.Item("ConnectionString").Value = value
            ' The raw value and the converted one are stored together. Setting ConnectionString
            ' later overwrites any value written through ConnectionStringNET.
            vProperties.Item("ConnectionStringNET").Value = Main.GetValidCS(value)
        End Set
    End Property

    ''' <summary>
    ''' Возвращает или задает имя объекта
    ''' </summary>
    Public Property ObjectName() As String
        Get
            ObjectName = vObjectName
        End Get
        Set(ByVal value As String)
            vObjectName = value
        End Set
    End Property

    ''' <summary>
    ''' Возвращает описание последнйей ошибки
    ''' </summary>
    Public ReadOnly Property LastError()
        Get
            LastError = vLastError
        End Get
    End Property

    ''' <summary>
    ''' Возвращает состояние запущена ли транзакция
    ''' </summary>
    Public ReadOnly Property TransactFlag() As Boolean
        Get
            If IsNothing(vTransaction) Then Return False
            ' ADO.NET sets Connection to Nothing once a transaction is committed or rolled back,
            ' so a finished transaction reads as not running.
            If IsNothing(vTransaction.Connection) Then Return False

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Возвращает  состояние подключение активно/неактивно
    ''' </summary>
    Public ReadOnly Property Connected() As Boolean
        Get
            If IsNothing(asConnect) Then Return False
            If asConnect.State = System.Data.ConnectionState.Open Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Возвращает состояние выполнения операции или 0 если подключение не было активировано
    ''' </summary>
    Public ReadOnly Property ConnectionState() As Integer
        Get
            ' A missing connection returns 0, the same as ConnectionState.Closed, so callers
            ' cannot tell the two apart.
            If IsNothing(asConnect) Then
                Return 0
            Else
                Return asConnect.State
            End If
        End Get

    End Property

    ''' <summary>
    ''' Возвращает режим выполнение запросов ассинхронно, на выполнение операции получать уведомление 
    ''' </summary>
    Public ReadOnly Property AsExecuteState As Boolean
        Get
            AsExecuteState = Me.asExecute
        End Get
    End Property

    ''' <summary>
    ''' Возвращает версию сервера Sql
    ''' </summary>
    Public ReadOnly Property SQLVersion() As String
        Get
            Return clSQLVersion
        End Get
    End Property

    ''' <summary>
    ''' Возвращает или задает строку подключения
    ''' </summary>
    Public Property ConnectionStringNET As String
        Get
            ConnectionStringNET = vProperties.Item("ConnectionStringNET").Value
        End Get
        Set(ByVal value As String)
            ' Only the converted key is written, so ConnectionString keeps its old value.
            vProperties.Item("ConnectionStringNET").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Возвращает версию 
    ''' </summary>
    Public ReadOnly Property Version() As String
        Get
            Return My.Application.Info.Version.ToString
        End Get
    End Property

    ''' <summary>
    ''' Возврашает инвормацию о версии
    ''' </summary>
    Public ReadOnly Property OldVersion()
        Get
            On Error Resume Next
            ' Bounds 0 to 4 give five elements: name, major, minor, revision and directory. The
            ' build number is not included.
            Dim lsBuf(4)
            lsBuf(0) = My.Application.Info.AssemblyName
            lsBuf(1) = My.Application.Info.Version.Major
            lsBuf(2) = My.Application.Info.Version.Minor
            lsBuf(3) = My.Application.Info.Version.Revision
            lsBuf(4) = My.Application.Info.DirectoryPath
            OldVersion = lsBuf
        End Get
    End Property



    ''' <summary>
    ''' Отмена выполнение текущей команды
    ''' </summary>
    Public Sub Cancel()
        'Очистка ресурсов
        'при ошибке очистки очищаем дальше.
        On Error Resume Next
        ' During background execution or an open transaction, cancelling releases everything
        ' through Clear, including a rollback. Otherwise only the flag is set and the running loop
        ' has to notice it.
        If asExecute = True Or vTransactFlag = True Then
            Me.Clear()
        Else
            vCancel = True  'true если идет выполнение и нужно его отменить
        End If
    End Sub

    ''' <summary>
    ''' Очтстка свойств
    ''' </summary>
    <HandleProcessCorruptedStateExceptions()>
    Public Sub Clear()
        'при ошибке очистки очищаем дальше.
        On Error Resume Next
        ' With On Error Resume Next each step still runs when asSQLCommand is Nothing, so the
        ' transaction and the connection are always released.
        asSQLCommand.Cancel()
        asSQLCommand.Dispose()
        asSQLCommand = Nothing
        vTransactFlag = False
        If Not IsNothing(vTransaction) Then
            ' Rollback must come before DeactivateTransact, which closes the connection the
            ' transaction needs.
            vTransaction.Rollback()
            DeactivateTransact()
        End If
        DeactivateConnect()

    End Sub

    ''' <summary>
    ''' Применение транзакции
    ''' </summary>
    <HandleProcessCorruptedStateExceptions()>
    Public Function CommitTransact() As Boolean
        ' The flag is cleared before the checks, so it is False even when the method returns early
        ' with no transaction.
        Me.vTransactFlag = False
        If IsNothing(vTransaction) Then
            CommitTransact = False
            Exit Function
        End If

        If IsNothing(vTransaction.Connection) Then
            CommitTransact = False
            Exit Function
        End If

        Try
            vTransaction.Commit()
            CommitTransact = True
        Catch ex As Exception
            ParceError(Nothing, ex, "Ошибка завершения транзакции.", "Error commit transaction.", "CommitTransact", False, True)
            CommitTransact = False
        Finally
            ' Runs after both success and failure, so every commit attempt closes the connection.
            ' The next StartTransact reopens it through ActivateConnect.
            DeactivateTransact()
        End Try
    End Function

    ''' <summary>
    ''' Отмена транзакции
    ''' </summary>
    <HandleProcessCorruptedStateExceptions()>
    Public Function RollBackTransact() As Boolean
        ' The flag is cleared before the checks, so it is False even when the method returns early
        ' with no transaction.
        Me.vTransactFlag = False
        If IsNothing(vTransaction) Then
            RollBackTransact = False
            Exit Function
        End If

        If IsNothing(vTransaction.Connection) Then
            RollBackTransact = False
            Exit Function
        End If

        Try
            vTransaction.Rollback()
            RollBackTransact = True
        Catch ex As Exception
            ParceError(Nothing, ex, "Ошибка отката транзакции.", "Error rollback transaction.", "RollBackTransact", False, True)
            RollBackTransact = False
        Finally
            ' Runs after both success and failure, so every rollback attempt closes the
            ' connection. The next StartTransact reopens it through ActivateConnect.
            DeactivateTransact()
        End Try
    End Function

    ''' <summary>
    ''' Начало транзакции с уровнем по умолчанию ReadUncommitted
    ''' </summary>
    <HandleProcessCorruptedStateExceptions()>
    Public Function StartTransact() As Boolean

        ' The Nothing check must stay before the State check, which would fail on a missing
        ' connection.
        If IsNothing(asConnect) Then
            'Связывание
            If ActivateConnect() = False Then
                StartTransact = False
                Exit Function
            End If
        End If

        'Связывание
        If asConnect.State <> System.Data.ConnectionState.Open Then
            If ActivateConnect() = False Then
                StartTransact = False
                Exit Function
            End If
        End If


        Try
            ' The level is fixed at ReadUncommitted, so reads inside this transaction can see
            ' uncommitted changes of other sessions.
            vTransaction = asConnect.BeginTransaction(IsolationLevel.ReadUncommitted)
        Catch ex As Exception
            DeactivateTransact()
            ParceError(Nothing, ex, "Ошибка начала стандартной транзакции, уровень [" & [Enum].GetName(GetType(IsolationLevel), IsolationLevel.ReadUncommitted) & "].", "Error start standard transacion, level [" & [Enum].GetName(GetType(IsolationLevel), IsolationLevel.ReadUncommitted) & "].", "StartTransact", False, True)
            Return False
        End Try

        vTransactFlag = True
        StartTransact = True

    End Function

    ''' <summary>
    ''' Начало транзакции с уровнем, который передается параметром 
    ''' </summary>
    ''' <param name="TransLevel">Уровень транакции, соответсвует значения по умолчанию System.Data.IsolationLevel</param>
    <HandleProcessCorruptedStateExceptions()>
    Public Function StartTransact(ByVal TransLevel As Integer) As Boolean

        'Приведение уровня к сиситемному.
        Dim vLevel As IsolationLevel
        Try
            vLevel = CType(TransLevel, IsolationLevel)
            ' Any integer converts to IsolationLevel without complaint, so this handler rarely
            ' fires. The value is the enum's flag value, not an index: 4096 gives ReadCommitted
            ' and 1048576 gives Serializable, while 2 is undefined and is passed on to
            ' BeginTransaction.
            [Enum].GetName(GetType(IsolationLevel), vLevel)
        Catch ex As Exception
            ParceError(Nothing, ex, "Ошибка начала транзакции, уровень [" & TransLevel & "] не является корректным.", "Error start transacion, level [" & TransLevel & "] not found.", "StartTransact", False, True)
            Return False
        End Try

        If IsNothing(asConnect) Then
            'Связывание
            If ActivateConnect() = False Then
                StartTransact = False
                Exit Function
            End If
        End If

        'Связывание
        If asConnect.State <> System.Data.ConnectionState.Open Then
            If ActivateConnect() = False Then
                StartTransact = False
                Exit Function
            End If
        End If

        Try
            vTransaction = asConnect.BeginTransaction(vLevel)
        Catch ex As Exception
            DeactivateTransact()
            ParceError(Nothing, ex, "Ошибка начала транзакции, уровень [" & [Enum].GetName(GetType(IsolationLevel), vLevel) & "].", "Error start transacion, level [" & [Enum].GetName(GetType(IsolationLevel), vLevel) & "].", "StartTransact", False, True)
            Return False
        End Try

        vTransactFlag = True
        StartTransact = True

    End Function

    ''' <summary>
    ''' Деактивация связи с транзакцией
    ''' </summary>
    Private Sub DeactivateTransact()
        'При ошибки очищаем.
        On Error Resume Next
        vTransactFlag = False
        ' Errors are skipped here, so Dispose and the reset to Nothing still run when there is no
        ' transaction or its Connection is already Nothing.
        vTransaction.Connection.Close()
        vTransaction.Dispose()
        vTransaction = Nothing

    End Sub

    ''' <summary>
    ''' Возвращает пустую структуру параметров метода выполнения
    ''' DataSourceNETExec.ConnectState
    ''' DataSourceNETExec.TimeOut
    ''' DataSourceNETExec.AsExecute
    ''' DataSourceNETExec.ConnectString
    ''' DataSourceNETExec.ReturnParam
    ''' DataSourceNETExec.Params
    ''' </summary>
    Function GetExecCollection()
        'Возврат структуры установок
        On Error Resume Next
        ' Errors are skipped, so a failed Add returns the collection without that key.
        Dim lsColl = Main.GetExecCollection
        lsColl.Add("InputTables", New DataTableCOM)
        lsColl.Add("CommandType", Main.CommonObject.GetDMProperties)
        Return lsColl
    End Function


    ''' <summary>
    ''' Выполнение  процедуры, при выполнении каждой строки в таблице, с параметрами из 
    ''' Формирование ConnectSql параметров.
    ''' </summary>
    ''' <param name="SetParams">Параметры.</param>
    Public Function ExecProc(ByVal SetParams) As Boolean
        SetParams.Add("AsyncExecute", False)
        ' 4 is CommandType.StoredProcedure. The keys are added to the caller's collection, so
        ' reusing it for another call adds them again.
        SetParams.Add("CommandType", 4)
        ExecProc = Me.ExecuteEX(SetParams)
    End Function

    ''' <summary>
    ''' Ассинхронное выполнение  процедуры, при выполнении каждой строки в таблице, с параметрами из 
    ''' Формирование ConnectSql параметров.
    ''' </summary>
    ''' <param name="SetParams">Параметры.</param>
    Public Function AsExecProc(ByVal SetParams) As Boolean
        SetParams.Add("AsyncExecute", True)
        SetParams.Add("CommandType", 4)
        ExecuteEXAsync(SetParams)
        ' True only means the run was handed to ExecuteEXAsync. It says nothing about the outcome.
        Return True
    End Function

    ''' <summary>
    ''' Выполнение команды, при выполнении каждой строки в таблице, с параметрами из 
    ''' Формирование ConnectSql параметров.
    ''' </summary>
    ''' <param name="SetParams">Параметры.</param>
    Public Function ExecCommandText(ByVal SetParams) As Boolean
        SetParams.Add("AsyncExecute", False)
        ' 1 is CommandType.Text. The keys are added to the caller's collection, so reusing it for
        ' another call adds them again.
        SetParams.Add("CommandType", 1)
        Return Me.ExecuteEX(SetParams)
    End Function

    ''' <summary>
    ''' Ассинхронное выполнение команды, при выполнении каждой строки в таблице, с параметрами из 
    ''' Формирование ConnectSql параметров.
    ''' </summary>
    ''' <param name="SetParams">Параметры.</param>
    Public Function AsExecCommandText(ByVal SetParams) As Boolean
        SetParams.Add("AsyncExecute", True)
        SetParams.Add("CommandType", 1)
        ExecuteEXAsync(SetParams)
        ' True only means the run was handed to ExecuteEXAsync. It says nothing about the outcome.
        Return True
    End Function


#End Region

End Class
