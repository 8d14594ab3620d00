' Writes log messages to a dated text file and, depending on the LogStoredDB setting, to the
' in-memory LogTable, whose rows are saved through SaveLogAsync either at once or after a one-shot
' 30-second timer. mdStoreMessageToLog is the entry point: it resolves the path with
' mdGetLogFilePath, appends the line through mdStoreLogAsync, adds a LogTable row, then calls
' CheckLogTimer. mdGetLogFilePath keeps the folder it settles on in
' mdDefaultValues("LogFilePath"), so later calls reuse it. The module also builds the property set
' for message dialogs, converts an ADO recordset into a DataTable on a worker thread, and lays out
' the message form on resize.
Imports System.IO
Imports System.Net.Mail
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Timers
Imports ConnectSQL.AutomatedTradeServerWCF
Imports ConnectSQL.BackOffice
Imports ConnectSQL.BackOfficeWCF
Imports ConnectSQL.ConnectionClass
Imports ConnectSQL.CorpClientDataWCF
Imports ConnectSQL.FinInstrWCF
Imports ConnectSQL.Main
Imports ConnectSQL.MarketDataWCF
Imports ConnectSQL.ReferenceData
Imports MainWeb.DealingWeb

Partial Module Main


    ''' <summary>
    ''' Always returns True. While SaveLogInProgressFlag is set it returns at once, starting neither
    ''' a save nor a timer.
    ''' </summary>
    Function CheckLogTimer(ByVal DBStore As Integer) As Boolean

        If SaveLogInProgressFlag Then Return True

        ' A mode below 1 saves at once and returns when the save has ended. The save runs on the
        ' thread pool, so it needs no message loop of the calling thread, and its exceptions are
        ' swallowed as in TimerProc. Otherwise saving is deferred to a 30-second timer, created
        ' only while tmrSaveLog is Nothing, so later messages in that window reuse the pending timer.
        If DBStore < 1 Then
            If (Not IsNothing(LogTable)) AndAlso (LogTable.Rows.Count <> 0) Then
                Try : Task.Run(Function() SaveLogAsync()).Wait() : Catch ex As Exception : End Try
            End If
        Else

            If IsNothing(tmrSaveLog) Then
                ' 30000 ms is 30 seconds. AutoReset False makes Elapsed fire once; a new timer is
                ' created only after tmrSaveLog is set back to Nothing.
                tmrSaveLog = New System.Timers.Timer(30000)
                AddHandler tmrSaveLog.Elapsed, New ElapsedEventHandler(AddressOf TimerProc)
                tmrSaveLog.AutoReset = False ' делает событие однократным
                tmrSaveLog.Start()
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns the full log file path for ODate (today when omitted), creating folders and an empty
    ''' file as needed, or an empty string on any failure or when LogFileName is blank. The name is
    ''' LogFileName followed by the date as yyyy_MM_dd and ".log", so base name "App" gives "App"
    ''' plus that date plus ".log".
    ''' </summary>
    Function mdGetLogFilePath(Optional ODate = Nothing) As String

        Dim CommonAppData As String = mdDefaultValues("LogFilePath").Value
        Dim CurrentFileName As String = mdDefaultValues("LogFileName").Value
        Dim FolderName As String = mdDefaultValues("LogFolderName").Value

        Dim LogDate As Date = IIf(Not IsNothing(ODate), CDate(ODate), Date.Today)

        If CurrentFileName.Trim.Length = 0 Then
            Return ""
        End If

        CurrentFileName &= LogDate.ToString("yyyy_MM_dd") & ".log"

        ' The configured folder is used only if it exists; otherwise the setting is cleared so
        ' this and later calls fall through to the per-user folder search.
        If CommonAppData.Length > 0 Then
            Try

                If Directory.Exists(CommonAppData) Then

                    ' A backslash is inserted only when the folder lacks a trailing one. The file
                    ' is created empty and its handle disposed at once, so the returned path names
                    ' an existing file.
                    If Not File.Exists(CommonAppData & IIf(CommonAppData.EndsWith("\"), "", "\") & CurrentFileName) Then
                        Try
                            File.Create(CommonAppData & IIf(CommonAppData.EndsWith("\"), "", "\") & CurrentFileName).Dispose()
                        Catch ex As Exception
                            Return ""
                        End Try
                    End If

                    Return CommonAppData & IIf(CommonAppData.EndsWith("\"), "", "\") & CurrentFileName
                Else
                    mdDefaultValues("LogFilePath").Value = ""
                End If
            Catch ex As Exception
                mdDefaultValues("LogFilePath").Value = ""
            End Try
        End If

        Try
            ' Fallback order is local application data, then roaming application data, then the
            ' temp path; an empty or missing result ends in an empty string.
            CommonAppData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            If CommonAppData.Length = 0 Then CommonAppData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        Catch ex As Exception
            Return ""
        End Try

        If CommonAppData.Length = 0 Then
            CommonAppData = Path.GetTempPath
        End If


        If CommonAppData.Length = 0 Then
            Return ""
        Else

            Try
                If Not Directory.Exists(CommonAppData) Then
                    Return ""
                End If

            Catch ex As Exception
                Return ""
            End Try


            ' Logs go into a "Dealing Manager" subfolder, plus an optional LogFolderName subfolder
            ' beneath it; each is created if missing. FolderName gets no trailing backslash here;
            ' the return line adds it.
            CommonAppData = CommonAppData & IIf(CommonAppData.EndsWith("\"), "", "\") & "Dealing Manager" & "\"

            If Not Directory.Exists(CommonAppData) Then
                Try
                    Directory.CreateDirectory(CommonAppData)
                Catch ex As Exception
                    Return ""
                End Try
            End If

            If FolderName.Trim.Length > 0 Then
                CommonAppData &= FolderName
                If Not Directory.Exists(CommonAppData) Then
                    Try
                        Directory.CreateDirectory(CommonAppData)
                    Catch ex As Exception
                        Return ""
                    End Try
                End If
            End If

            ' Storing the resolved folder sends the next call down the configured-folder branch,
            ' skipping this search.
            mdDefaultValues("LogFilePath").Value = CommonAppData

            Return CommonAppData & IIf(CommonAppData.EndsWith("\"), "", "\") & CurrentFileName
        End If
    End Function
    ''' <summary>
    ''' Builds a late-bound CommonDealing.DMProperties set, or returns Nothing if that class can't
    ''' be created. A dialog gets OK and Cancel buttons, a Question icon and Cancel mapped to
    ''' Cancel; otherwise only OK, an Error icon and Cancel mapped to OK, so dismissing the box
    ''' counts as OK. Default is OK in both cases.
    ''' </summary>
    Public Function mdGetMessageParams(Optional isDialog As Boolean = False) As Object

        Dim queryMessageButtons As Object = Nothing
        Try
            queryMessageButtons = CreateObject("CommonDealing.DMProperties")
        Catch ex As Exception
            Return Nothing
        End Try

        queryMessageButtons.Add("DialogTitle", "Dealing Manager")
        queryMessageButtons.Add("Buttons", CreateObject("CommonDealing.DMProperties"))
        queryMessageButtons.Find("Buttons").Value.Add("OK", "OK")
        If isDialog Then
            queryMessageButtons.Add("CurrentIcon", "Question")
            queryMessageButtons.Find("Buttons").Value.Add("Cancel", "Cancel")
            queryMessageButtons.Add("Cancel", "Cancel")
        Else
            queryMessageButtons.Add("Cancel", "OK")
            queryMessageButtons.Add("CurrentIcon", "Error")
        End If

        queryMessageButtons.Add("Default", "OK")
        Return queryMessageButtons

    End Function

    ''' <summary>
    ''' Returns the filled DataTable, or Nothing after logging the error in Russian or English
    ''' according to the current culture.
    ''' </summary>
    Public Async Function mdConvertADORecordsetAsync(ADORecordset As Object, Optional MSAction As Integer = MissingSchemaAction.AddWithKey) As Task(Of DataTable)

        Dim dt As New DataTable
        Dim nCnt As Integer = 0


        Try
            ' Rewinds the recordset so the fill starts at its first row; a failure of MoveFirst is
            ' ignored and the fill still runs.
            ADORecordset.MoveFirst()
        Catch ex As Exception

        End Try

        Try
            'Обработаем исключение
            ' Fill runs on a worker thread. BeginLoadData suspends constraint and index checks
            ' until EndLoadData. An exception inside the delegate surfaces at Await and is
            ' handled below.
            Await Task.Run(Sub()
                               dt.BeginLoadData()
                               nCnt = FillFromADORecordset(dt, ADORecordset, MSAction)
                               dt.EndLoadData()
                           End Sub)
            'keep track of any exceptions thrown by the delegate
        Catch ex As Exception
            If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                mdStoreMessageToLog("Ошибка асинхронной конвертации данных ADODB в таблицу данных. " & ex.Message)
            Else
                mdStoreMessageToLog("Error Async Convert ADORecordset Data From Table. " & ex.Message)
            End If
            Return Nothing
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' A negative vDBStore means use LogStoredDB. Values 0 or 1 write to the file and values of 1
    ''' or more add a LogTable row, so 1 does both. The file line is a timestamp to milliseconds, a
    ''' tab and the text. As an Async Sub, callers don't wait for the write, and a failed write is
    ''' only recorded in LogLastError.
    ''' </summary>
    Async Sub mdStoreMessageToLog(MessageText As String, Optional vDBStore As Integer = -1)
        Dim vDBStoreCurrent As Integer = IIf(vDBStore < 0, mdDefaultValues("LogStoredDB").Value, vDBStore)
        Dim LogFilePath As String = mdGetLogFilePath()

        If LogFilePath.Length > 0 And vDBStoreCurrent <= 1 Then

            Try
                Await mdStoreLogAsync(LogFilePath, Date.Now.ToString("dd/MM/yyyy HH:mm:ss.fff") & vbTab & MessageText)


            Catch ex As Exception
                mdDefaultValues("LogLastError").Value = ex.Message
            End Try
        End If

        If vDBStoreCurrent >= 1 Then

            If CreateLogTable() Then
                LogTable.Rows.Add(Date.Now, mdConnectionParameters("AppType").Value, 0, MessageText)
            End If
        End If

        ' CheckLogTimer gets the configured LogStoredDB, not vDBStoreCurrent, so an explicit
        ' vDBStore does not change whether the save is immediate or deferred.
        CheckLogTimer(mdDefaultValues("LogStoredDB").Value)
    End Sub
    Private Async Function mdStoreLogAsync(LogFilename As String, MessageText As String) As Task

        ' Opens the file in append mode with the encoding named by CodeName; Using closes it after
        ' each line, so every message reopens the file.
        Using swLogFile As New StreamWriter(LogFilename, True, System.Text.Encoding.GetEncoding(mdDefaultValues("CodeName").Value))
            If Err().Number = 0 Then
                Await swLogFile.WriteLineAsync(MessageText)
            Else
                Await swLogFile.WriteLineAsync(MessageText)
            End If

        End Using


    End Function
    ''' <summary>
    ''' On Error Resume Next skips the resize if the form has no txtMessage control. The text box
    ''' takes the client width minus 51 and the client height minus the first control's height and
    ''' 14; a 400 by 300 client with a 40-high first control gives 349 by 246.
    ''' </summary>
    Private Sub frmMessage_Resize(sender As Object, e As System.EventArgs)
        On Error Resume Next
        sender.Controls("txtMessage").Size = New Size(sender.ClientSize.Width - 19 - 32, sender.ClientSize.Height - sender.Controls(0).Size.Height - 14)
    End Sub
End Module
