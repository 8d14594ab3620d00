' Runs SQL commands through a SqlDataReader, loads each result set into its own DataTable, and
' files the tables, parameter values and timings into collections on the caller's late-bound
' SetParams object. Each of those entries is keyed by the execution number. Parameters are bound
' either by adding new ones or by assigning values to ones already on the command. Binding errors
' go through ParceError and stop the binding when StopAnyError is set. The file also builds the
' connection string with the configured timeout, records server info messages, and offers
' tick-based timing helpers.
Imports System.Data.SqlClient
Imports System.Threading.Thread
Imports DS = ConnectSQL.ConnectSQL
Imports System.Runtime.InteropServices
Imports System.Runtime.ExceptionServices

Partial Public Class DataSourceNET
    Inherits DataSourceBase
    Implements _DataSourceNET
#Region "DataSourceNET ComObjects"
#End Region
#Region "DataSourceNET Private Functions"
    <HandleProcessCorruptedStateExceptions>
    Private Function ExecuteReader(ByRef ComObj As SqlCommand, ByRef SetParams As Object, ByVal NumExec As Integer,
                                   Optional ByVal ComBehavior As Integer = CommandBehavior.Default) As Boolean
        Dim iNumRec As Integer = 0
        Dim dbReader As SqlDataReader = Nothing
        Dim dbReadTime As Double = 0.0
        Dim coDataTable As New DataTableCOM
        Dim dtStTime As Date = Date.Now
        Dim dbExecTime As Double = 0.0
        Dim sComText As String = ""

        Try
            sComText = ComObj.CommandText
            ' A zero (CommandBehavior.Default) or negative value uses the plain overload. A
            ' positive value is cast to CommandBehavior flags, so 1 means SingleResult.
            If ComBehavior > 0 Then
                dbReader = ComObj.ExecuteReader(CType(ComBehavior, CommandBehavior))
            Else
                dbReader = ComObj.ExecuteReader()
            End If

            ' Covers only the ExecuteReader call, counted from dtStTime.
            dbExecTime = New TimeSpan(Date.Now.Ticks - dtStTime.Ticks).TotalSeconds

            ' DataTable.Load moves the reader to the next result set and closes it after the last
            ' one, which ends the loop. A result with no columns closes the reader at once, so any
            ' result sets after it are not read.
            Do Until (dbReader.IsClosed())
                If dbReader.FieldCount <= 0 Then
                    dbReader.Close()
                Else
                    ' Tables are named Rec_0, Rec_1 and so on, in the order the server returns the
                    ' result sets.
                    coDataTable.DataTableList.Add(New DataTable("Rec_" & iNumRec))
                    ' BeginLoadData turns off notifications, index upkeep and constraints while
                    ' the rows load, and EndLoadData turns them back on.
                    coDataTable.DataTableList.Last.BeginLoadData()
                    coDataTable.DataTableList.Last.Load(dbReader)
                    coDataTable.DataTableList.Last.EndLoadData()
                    iNumRec += 1
                End If
            Loop
            ' The load time is the total elapsed time minus the execute time. For example, 1.250 s
            ' in total with 0.200 s to execute gives 1.050 s.
            dbReadTime = New TimeSpan(Date.Now.Ticks - dtStTime.Ticks).TotalSeconds - dbExecTime
        Catch ex As Exception
            ParceError(SetParams, ex, "Ошибка получения данных. Текст команды [" & sComText & "].",
                       "Error retrieve data.Command Text [" & sComText & "].",
                       "ExecuteReader", False, False)
            ' Closing here is best effort, and any exception from Close is swallowed.
            If Not IsNothing(dbReader) Then
                If Not dbReader.IsClosed Then
                    Try
                        dbReader.Close()
                        dbReader = Nothing
                    Catch exCS As Exception

                    End Try
                End If
            End If
            Return False
        End Try
        ' The loop normally leaves the reader closed already, so this only covers a reader that is
        ' still open.
        If Not (IsNothing(dbReader)) Then
            If Not dbReader.IsClosed Then
                Try
                    dbReader.Close()
                    dbReader = Nothing
                Catch exCS As Exception

                End Try
            End If
        End If

        SetParams.Find("Recordsets").Value.Add("Rec_" & NumExec, coDataTable)

        ' Called after the reader is closed, because SqlCommand fills output and return parameters
        ' only once its reader has been closed.
        SetParams.Find("OutputParams").Value.Add("ParSet_" & NumExec, GetOutputParams(ComObj))

        ' Stored as "exec|load|total" with three decimals each, for example "0.200|1.050|1.250".
        SetParams.Find("Timers").Value.Add("Time_" & NumExec,
                                            Format$(dbExecTime, "#0.000") & "|" &
                                            Format$(dbReadTime, "#0.000") & "|" &
                                            Format$((dbReadTime + dbExecTime), "#0.000"))

        If vProperties("StoreTiming").Value Then
            mdStoreMessageToLog("[ExecuteReader] Data Source NET [" & vObjectName & "]. Result No " & NumExec & "." +
                                vbCrLf & vbTab & "Execute Time: " &
                                Format$(dbExecTime, "#0.000") & " second;" & vbCrLf & vbTab &
                                "Loading Time: " &
                                Format$(dbReadTime, "#0.000") & " second;" & vbCrLf & vbTab &
                                "Common  Time: " &
                                Format$((dbReadTime + dbExecTime), "#0.000") & " second.", -1)
        End If

        Return True
    End Function
    <HandleProcessCorruptedStateExceptions>
    Private Function GetOutputParams(ByRef ComObj As SqlCommand) As Object
        Dim objOutParams As Object = Nothing
        Try
            objOutParams = CommonObject.GETDMProperties()
        Catch ex As Exception
            Return objOutParams
        End Try
        For Each par As SqlParameter In ComObj.Parameters
            Try
                objOutParams.Add(par.ParameterName, par.Value)
            Catch ex As Exception

            End Try
        Next
        Return objOutParams
    End Function
    <HandleProcessCorruptedStateExceptions>
    Private Function ApplyParametersWithAdd(ByRef mComObj As SqlCommand,
                                            ByRef SetParams As Object) As Boolean
        Dim sComText As String = mComObj.CommandText

        If IsNothing(SetParams) Then Return True

        For Each ptr In SetParams.PropCollection
            Try
                mComObj.Parameters.AddWithValue(ptr.Name, ptr.Value)
            Catch ex As Exception
                ParceError(SetParams, ex,
                           "Ошибка добавления параметра [" & ptr.Name & "]. " &
                           " Исполняемый код [" & sComText & "].",
                           "Error Add Parameter [" & ptr.Name & "]. " &
                           "Commant Text [" & sComText & "].",
                           "ApplyParametersWithAdd", False, False)
                If vProperties("StopAnyError").Value Then Return False
            End Try
        Next
        Return True
    End Function
    <HandleProcessCorruptedStateExceptions>
    Private Function ApplyParameters(ByRef mComObj As SqlCommand,
                                     ByRef SetParams As Object) As Boolean
        Dim sComText As String = mComObj.CommandText

        If IsNothing(SetParams) Then Return True

        For Each ptr In SetParams.PropCollection
            Try
                mComObj.Parameters.Item(ptr.Name).Value = ptr.Value
            Catch ex As Exception
                ParceError(SetParams, ex,
                           "Ошибка присвоение значения параметру [" & ptr.Name & "]. " &
                           " Исполняемый код [" & sComText & "].",
                           "Error Apply Parameters Value [" & ptr.Name & "]. " &
                           "Commant Text [" & sComText & "].",
                           "ApplyParameters", False, False)
                If vProperties("StopAnyError").Value Then Return False
            End Try
        Next
        Return True
    End Function
#End Region
    Private Function GetConnectionString() As String

        Dim CnStr As String = vProperties("ConnectionStringNET").Value
        ' An empty setting returns "" without parsing. Otherwise the builder parses the string,
        ' which throws to the caller if it is malformed, and rewrites it with ConnectTimeout taken
        ' from ConnectionTimeOut.
        If CnStr.Length = 0 Then
            Return ""
        End If
        Dim CnStrBuider As New SqlConnectionStringBuilder(CnStr)
        CnStrBuider.ConnectTimeout = vProperties("ConnectionTimeOut").Value
        CnStr = CnStrBuider.ConnectionString
        Return CnStr
    End Function
    <HandleProcessCorruptedStateExceptions>
    Private Sub OnMessageConnect(sender As Object, e As SqlInfoMessageEventArgs)
        On Error Resume Next
        ' Keys are numbered from the current count, so they run Message_1, Message_2 and onward.
        vMessagesCollection.Add("Message_" & vMessagesCollection.Count + 1, e.Message)
        If vProperties("StoreMessages").Value Then
            mdStoreMessageToLog("SQL Message. Data Source NET [" & vObjectName & "]. " & e.Message, -1)
        End If
        If vProperties("MessageRaised").Value Then
            ' Builds a fresh collection for each event, with one Mes_n entry for each SqlError,
            ' and passes it as the Message event.
            Dim objColErr As Object = CommonObject.GetDMProperties()
            For Each err As SqlError In e.Errors
                objColErr.Add("Mes_" & (objColErr.Count + 1), err.Message)
            Next
            SetEventFromParent("Message", objColErr)
        End If
    End Sub
#Region "_DataSourceNET Housekeeping"
    <HandleProcessCorruptedStateExceptions>
    Public Overrides Sub UnloadAll() Implements _DataSourceNET.UnloadAll
        ' Any exception from Dispose is ignored.
        On Error Resume Next
        Me.Dispose()
    End Sub
#End Region
    ''' <summary>
    ''' Не обязательный. Определяме количество тиков, прошедших с текущей даты
    ''' </summary>
    Public Function GetTicsCount() As Double Implements _DataSourceNET.GetTicsCount
        ' Ticks are 100-nanosecond units, returned as a Double.
        Return Date.Now.Ticks
    End Function
    ''' <summary>
    ''' Нужно получить количество секунд с переданной стартовой даты .
    ''' </summary>
    Public Function GetSecondCount(ByVal StartTickCount As Double, Optional ByVal EndTickCount As Double = -1) As Double Implements _DataSourceNET.GetSecondCount
        ' The default -1, or any value of zero or less, measures up to now. For example, a start
        ' of 0 and an end of 25,000,000 gives 2.5 s.
        If EndTickCount > 0 Then
            Return New TimeSpan(EndTickCount - StartTickCount).TotalSeconds
        Else
            Return New TimeSpan(Date.Now.Ticks - StartTickCount).TotalSeconds
        End If
    End Function
End Class
