Imports System.ServiceModel
Imports System.Threading
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.ExceptionServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Imports Microsoft.Win32

Imports Npgsql
Imports NpgsqlTypes

Imports System.Data.OleDb
Imports System.Data.SqlTypes
Imports System.Data.SqlClient

Imports System.IO.Compression

Partial Module Main

#Region "Common COM-Connection Object"

#End Region

    ''' <summary>
    ''' Builds the default set of execution settings as a CommonObject.GetDMProperties collection.
    ''' Parameters, Errors, Messages, Recordsets, OutputParams and Timers each get a separate, new
    ''' collection of their own. Scalar settings start as empty text, False, True or 0.
    ''' </summary>
    Public Function GetExecCollection() As Object
        ' On Error Resume Next skips any Add that fails, so the caller still gets the collection
        ' with the other keys.
        On Error Resume Next
        Dim Execs As Object = CommonObject.GetDMProperties
        Execs.Add("CommandText", "")
        Execs.Add("CreateTablesScript", "")
        Execs.Add("InputTables", Nothing)
        Execs.Add("NoRecordsets", False)
        Execs.Add("ReadOnly", True)
        Execs.Add("StepNotify", False)
        Execs.Add("Parameters", CommonObject.GetDMProperties)
        Execs.Add("Errors", CommonObject.GetDMProperties)
        Execs.Add("Messages", CommonObject.GetDMProperties)
        Execs.Add("Recordsets", CommonObject.GetDMProperties)
        Execs.Add("OutputParams", CommonObject.GetDMProperties)
        Execs.Add("FatalError", False)
        Execs.Add("PermanentConnect", False)

        Execs.Add("CommandType", 8)
        Execs.Add("Parameters.Refresh", True)
        Execs.Add("CommandBehavior", 0)

        Execs.Add("Timers", CommonObject.GetDMProperties)
        Execs.Add("AsyncExecute", False)

        Return Execs
    End Function

    ''' <summary>
    ''' Converts an ADO recordset into a new DataTable through FillFromADORecordset. By default
    ''' (AddWithKey) every field becomes a column whose type comes from the field's ADO type.
    ''' Returns Nothing if filling fails.
    ''' </summary>
    Public Function mdConvertADORecordset(ByVal ADORecordset As Object, Optional ByVal MSAction As Integer = MissingSchemaAction.AddWithKey) As DataTable
        Dim TempTable As New DataTable

        Try
            ' Rewinds the recordset so conversion starts at the first record. If the rewind fails,
            ' the error is ignored and reading starts at the current position.
            ADORecordset.MoveFirst()
        Catch ex As Exception

        End Try

        Try
            ' BeginLoadData suspends notifications, index upkeep and constraint checks until
            ' EndLoadData.
            TempTable.BeginLoadData()
            FillFromADORecordset(TempTable, ADORecordset, MSAction)
            TempTable.EndLoadData()
        Catch ex As Exception
            ' Any culture whose name starts with "RU" gets the Russian text. Mode -1 lets the log
            ' routine take its mode from LogStoredDB.
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                mdStoreMessageToLog("Ошибка конвертации данных ADODB в таблицу данных. " & ex.Message, -1)
            Else
                mdStoreMessageToLog("Error Convert ADORecordset Data From Table. " & ex.Message, -1)
            End If

            Return Nothing
        End Try

        Return TempTable
    End Function

    ''' <summary>
    ''' Adds the rows of an ADO recordset, from its current position, to a table. A field without a
    ''' column of its name is added, skipped or refused as MSAction says. Returns the rows added.
    ''' </summary>
    Friend Function FillFromADORecordset(ByVal Table As DataTable, ByVal ADORecordset As Object, ByVal MSAction As MissingSchemaAction) As Integer
        Dim Columns As New List(Of KeyValuePair(Of Integer, DataColumn))
        Dim nRows As Integer = 0
        ' DataTableCOM is used here only to map ADO field types to .NET types. It is disposed
        ' before any rows are read.
        Using TypeSource As New DataTableCOM
            For i As Integer = 0 To ADORecordset.Fields.Count - 1
                Dim Field As Object = ADORecordset.Fields(i)
                ' Columns are matched to fields by name. A table that already has columns keeps
                ' them, so the recordset may fill an existing schema.
                Dim Column As DataColumn = Table.Columns(CStr(Field.Name))
                If IsNothing(Column) Then
                    Select Case MSAction
                        Case MissingSchemaAction.Ignore
                            Continue For
                        Case MissingSchemaAction.Error
                            Throw New InvalidOperationException("Missing the DataColumn '" & Field.Name & "' in the DataTable '" & Table.TableName & "'.")
                        Case Else
                            ' Any other action, including Add and AddWithKey, creates the column.
                            ' MissingSchemaAction.AddWithKey therefore adds no key information
                            ' here.
                            Column = Table.Columns.Add(Field.Name, TypeSource.GetNETFieldType(Field.Type))
                    End Select
                End If
                ' Each field index is stored with its column, so ignored fields are never read in
                ' the row loop. Field order and column order may differ.
                Columns.Add(New KeyValuePair(Of Integer, DataColumn)(i, Column))
            Next
        End Using
        Do While Not ADORecordset.EOF
            Dim Row As DataRow = Table.NewRow()
            For Each Column As KeyValuePair(Of Integer, DataColumn) In Columns
                Dim Value As Object = ADORecordset.Fields(Column.Key).Value
                ' A Nothing value is stored as DBNull, the form a DataRow needs for a missing
                ' value.
                Row(Column.Value) = If(IsNothing(Value), DBNull.Value, Value)
            Next
            Table.Rows.Add(Row)
            nRows += 1
            ' MoveNext before EOF is checked again. The recordset ends up at EOF, so a second fill
            ' reads nothing unless the caller rewinds.
            ADORecordset.MoveNext()
        Loop
        Return nRows
    End Function

    ''' <summary>
    ''' Estimates the fixed bytes per row from the column types and returns them. Each column whose
    ''' size varies by row goes into ListFloatCol as {name, kind}: "S" for strings and "O" for
    ''' Object columns. StepByStepSerialize measures these per row. Example: Int32 + Double + String
    ''' with MaxLength 50 gives 4 + 8 + 100 = 112.
    ''' </summary>
    Public Function GetFixTablePart(ByVal InTable As DataTable, ByVal ListFloatCol As List(Of String())) As Integer
        Dim FixSize As Integer = 0

        For Each InColumn As DataColumn In InTable.Columns
            Select Case System.Type.GetTypeCode(InColumn.DataType)
                Case TypeCode.SByte, TypeCode.Byte
                    FixSize += 1
                Case TypeCode.Boolean, TypeCode.Int32, System.TypeCode.UInt32, TypeCode.Single
                    FixSize += 4
                Case TypeCode.Char
                    FixSize += 2
                Case TypeCode.DateTime, TypeCode.Int64, System.TypeCode.UInt64, TypeCode.Double
                    FixSize += 8
                Case TypeCode.Decimal
                    FixSize += 16
                Case TypeCode.String
                    ' Only strings with a declared MaxLength from 1 to 200 count as fixed, at two
                    ' bytes per character. The default MaxLength of -1 makes a column variable
                    ' ("S").
                    If (InColumn.MaxLength <= 200) And (InColumn.MaxLength > 0) Then
                        FixSize += InColumn.MaxLength * 2
                    Else
                        ListFloatCol.Add(New String() {InColumn.ColumnName, "S"})
                    End If
                Case TypeCode.Object
                    ListFloatCol.Add(New String() {InColumn.ColumnName, "O"})
                ' Type codes not listed above, such as Int16 or UInt16, are counted at a flat 32
                ' bytes.
                Case Else
                    If Not InColumn.DataType.Equals(System.Type.GetType("System.Byte[]", True)) Then
                        FixSize += 32
                    Else
                        If (InColumn.MaxLength <= 200) And (InColumn.MaxLength > 0) Then
                            FixSize += InColumn.MaxLength
                        Else
                            ListFloatCol.Add(New String() {InColumn.ColumnName, "B"})
                        End If
                    End If
            End Select
        Next

        Return FixSize
    End Function

    <HandleProcessCorruptedStateExceptions()> _
    Public Function StepByStepSerialize(ByVal InTable As DataTable, ByRef IsError As Integer, Optional ByVal RowsPart As Integer = 5000000) As Object
        ' Clone copies only the schema, so TempTable takes each chunk's rows with InTable's column
        ' layout.
        Dim TempTable As DataTable = InTable.Clone
        Dim FixSize As Long = 0
        Dim FloatSize As Long = 0
        Dim ListFloatCol As New List(Of String())
        Dim ListPackage As New List(Of Byte())
        Dim psBinaryFormatter As New BinaryFormatter()
        IsError = 0
        Dim memStream As MemoryStream = Nothing

        ' An empty table is serialized whole, schema only, as a single package with IsError = 1.
        ' This matches the single-chunk form ADODeserialize accepts.
        If InTable.Rows.Count = 0 Then
            memStream = New MemoryStream()
            ' leaveOpen True keeps memStream usable after the gzip stream is closed.
            Using GZipStream As New GZipStream(memStream, CompressionLevel.Optimal, True)
                Try
                    psBinaryFormatter.Serialize(GZipStream, InTable)
                Catch ex As Exception
                    If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper = "RU-RU" Then
                        mdMsgActivate("Ошибка обработки данных таблицы. " & vbNewLine & ex.Message, Nothing)
                    Else
                        mdMsgActivate("Error Processed Data Of Table." & vbNewLine & ex.Message, Nothing)
                    End If
                    mdStoreMessageToLog("[StepByStepSerialize] Single Step. Description: " & ex.Message, -1)
                    Return Nothing
                End Try

                ' Closing the gzip stream writes the final compressed block and footer before
                ' ToArray reads the buffer.
                GZipStream.Close()
            End Using
            IsError = 1
            memStream.Position = 0

            Return memStream.ToArray
        End If

        ' With CurrentRows, a row drops out of the view as soon as it is deleted. DefaultView(0)
        ' then always refers to the next row to copy.
        InTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
        FixSize = GetFixTablePart(InTable, ListFloatCol)
        Do While InTable.Rows.Count > 0
            GC.Collect()

            TempTable.BeginLoadData()

            FloatSize = 0
            ' The size test runs before each row is added, so every chunk gets at least one row
            ' and may pass RowsPart by the last row's size. Example: FixSize 112 with no variable
            ' columns and RowsPart 5,000,000 gives 44,643 rows and 5,000,016 bytes per chunk.
            Do While (FloatSize < RowsPart And InTable.DefaultView.Count > 0)
                ' ItemArray copies the row's values, so the copy survives the row's deletion from
                ' InTable.
                TempTable.Rows.Add(InTable.DefaultView(0).Row.ItemArray)
                FloatSize += FixSize
                For Each FloatItem As String() In ListFloatCol
                    ' Null variable values add nothing. Strings count two bytes per character,
                    ' arrays count their Length, and other Object values count 32.
                    If Not IsDBNull(InTable.DefaultView(0)(FloatItem(0))) Then
                        If FloatItem(1) = "S" Then
                            FloatSize += InTable.DefaultView(0)(FloatItem(0)).Length * 2
                        ElseIf FloatItem(1) = "B" Then
                            FloatSize += InTable.DefaultView(0)(FloatItem(0)).Length
                        ElseIf (FloatItem(1) = "O") And (TypeName(InTable.DefaultView(0)(FloatItem(0))) = "String") Then
                            FloatSize += InTable.DefaultView(0)(FloatItem(0)).Length * 2
                        ElseIf (FloatItem(1) = "O") And (InTable.DefaultView(0)(FloatItem(0)).GetType.IsArray = True) Then
                            FloatSize += InTable.DefaultView(0)(FloatItem(0)).Length
                        Else
                            FloatSize += 32
                        End If
                    End If
                Next
                ' Delete marks the row in InTable. AcceptChanges after the chunk drops the marked
                ' rows, which lets the outer loop end once InTable is empty.
                InTable.DefaultView(0).Row.Delete()
            Loop

            TempTable.EndLoadData()
            ' AcceptChanges also commits every other pending change in InTable, not only the
            ' deletions.
            InTable.AcceptChanges()
            GC.Collect()

            ' IsError counts the chunks built so far. The failure log below uses it as the step
            ' number.
            IsError += 1
            memStream = New MemoryStream()
            Using GZipStream As New GZipStream(memStream, CompressionLevel.Optimal, True)
                Try
                    psBinaryFormatter.Serialize(GZipStream, TempTable)
                Catch ex As Exception
                    If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper = "RU-RU" Then
                        mdMsgActivate("Ошибка обработки данных таблицы. " & vbNewLine & ex.Message, Nothing)
                    Else
                        mdMsgActivate("Error Processed Data Of Table." & vbNewLine & ex.Message, Nothing)
                    End If
                    mdStoreMessageToLog("[StepByStepSerialize] Step [" & IsError & "]. Description: " & ex.Message, -1)
                    IsError = -1
                    Return Nothing
                End Try

                GZipStream.Close()
            End Using
            ListPackage.Add(memStream.ToArray)
            memStream.Close()
            memStream.Dispose()
            memStream = Nothing
            ' Clearing keeps TempTable's schema for the next chunk.
            TempTable.Rows.Clear()
            GC.Collect()
        Loop

        ' Exactly one chunk is returned unwrapped, so the reader gets a DataTable directly rather
        ' than a list.
        If IsError = 1 Then
            psBinaryFormatter = Nothing

            Return ListPackage(0)
        Else
            ' Several chunks are wrapped in a second gzip layer. Each list item is itself a gzip
            ' of one DataTable.
            memStream = New MemoryStream()
            Try
                Using GZipStream As New GZipStream(memStream, CompressionLevel.Optimal, True)
                    psBinaryFormatter.Serialize(GZipStream, ListPackage)
                    GZipStream.Close()
                End Using
            Catch ex As Exception
                If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper = "RU-RU" Then
                    mdMsgActivate("Ошибка обработки данных таблицы. " & vbNewLine & ex.Message, Nothing)
                Else
                    mdMsgActivate("Error Processed Data Of Table." & vbNewLine & ex.Message, Nothing)
                End If
                mdStoreMessageToLog("[StepByStepSerialize] Step [" & IsError & "]. Description: " & ex.Message, -1)
                IsError = -1
                Return Nothing
            End Try
            ListPackage.Clear()
            ListPackage = Nothing
            psBinaryFormatter = Nothing

            memStream.Position = 0

            Return memStream.ToArray
        End If
    End Function

    <HandleProcessCorruptedStateExceptions()> _
    Public Function ADODeserialize(ByVal sContext As Byte()) As Object
        Dim ListPackage As New List(Of Byte())
        Dim ADORecordset As Object = Nothing
        Dim binary_formatter As New BinaryFormatter

        Dim TablesCOM As New DataTableCOM
        Dim UnzipObj As Object = Nothing

        Dim dtStream As MemoryStream = New MemoryStream()
        GC.Collect()
        Try
            ' leaveOpen False closes the source MemoryStream along with the gzip stream. dtStream
            ' is rewound before deserializing so reading starts at the beginning.
            Using gZipStream As New GZipStream(New MemoryStream(sContext), CompressionMode.Decompress, False)
                gZipStream.BaseStream.Position = 0
                gZipStream.CopyTo(dtStream)
                gZipStream.Close()
                dtStream.Position = 0

                UnzipObj = binary_formatter.Deserialize(dtStream)
            End Using
        Catch ex As Exception
            If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper = "RU-RU" Then
                mdMsgActivate("Ошибка распаковки данных. " & vbNewLine & ex.Message, Nothing)
            Else
                mdMsgActivate("Error Uncompress Data." & vbNewLine & ex.Message, Nothing)
            End If
            mdStoreMessageToLog("[CustDeserialize] Compressed = 3 (2). Description: " & ex.Message, -1)
            Return Nothing
        End Try

        GC.Collect()

        ' Anything that is not a List(Of Byte()) is cast to DataTable. Any other type fails the
        ' cast and lands in the Catch below.
        If IsNothing(TryCast(UnzipObj, List(Of Byte()))) Then
            GC.Collect()
            Try
                TablesCOM.AddTable(CType(UnzipObj, DataTable))
                ADORecordset = TablesCOM.GetADORecordset(0)
                ' The recordset is opened static with batch optimistic locking before GetData
                ' receives it with table 0.
                ADORecordset.Open(, , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockBatchOptimistic)
                TablesCOM.GetData(0, ADORecordset)
                TablesCOM.Clear()
                TablesCOM = Nothing
            Catch ex As Exception
                If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper = "RU-RU" Then
                    mdMsgActivate("Ошибка распаковки данных таблицы. " & vbNewLine & ex.Message, Nothing)
                Else
                    mdMsgActivate("Error Uncompress Data Of Table." & vbNewLine & ex.Message, Nothing)
                End If
                mdStoreMessageToLog("[CustDeserialize] Compressed = 1 (2). Description: " & ex.Message, -1)
                Return Nothing
            End Try
            GC.Collect()

            Return ADORecordset
        End If
        ' Each chunk is handled in turn and read from table index 0. Clear runs before the next
        ' chunk's AddTable.
        For Each itemPackage As Byte() In UnzipObj
            GC.Collect()
            dtStream = New MemoryStream()
            Using gZipStream As New GZipStream(New MemoryStream(itemPackage), CompressionMode.Decompress, False)
                gZipStream.BaseStream.Position = 0
                gZipStream.CopyTo(dtStream)
                gZipStream.Close()
            End Using
            dtStream.Position = 0

            Try
                TablesCOM.AddTable(CType(binary_formatter.Deserialize(dtStream), DataTable))
                ' Only the first chunk creates and opens the recordset. Every later chunk is
                ' passed to GetData with that same recordset.
                If IsNothing(ADORecordset) Then
                    ADORecordset = TablesCOM.GetADORecordset(0)
                    ADORecordset.Open(, , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockBatchOptimistic)
                End If
                TablesCOM.GetData(0, ADORecordset)
                TablesCOM.Clear()
            Catch ex As Exception
                If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper = "RU-RU" Then
                    mdMsgActivate("Ошибка распаковки данных таблицы. " & vbNewLine & ex.Message, Nothing)
                Else
                    mdMsgActivate("Error Uncompress Data Of Table." & vbNewLine & ex.Message, Nothing)
                End If
                mdStoreMessageToLog("[CustDeserialize] Compressed = 2. Description: " & ex.Message, -1)
                Return Nothing
            End Try

            dtStream.Close()
            dtStream.Dispose()
            dtStream = Nothing
            GC.Collect()
        Next

        TablesCOM = Nothing
        UnzipObj = Nothing

        Return ADORecordset
    End Function

    ''' <summary>
    ''' Gzips bData at CompLevel and returns the compressed bytes, or Nothing on any error,
    ''' including Nothing input. WithMessage shows the error to the user; otherwise it is only
    ''' logged.
    ''' </summary>
    Public Function mdCompressData(ByVal bData As Byte(), _
                                   Optional ByVal CompLevel As CompressionLevel = CompressionLevel.Optimal, _
                                   Optional ByVal WithMessage As Boolean = False) As Object

        Try
            Dim memStream As New IO.MemoryStream
            ' Leaving the Using block flushes the gzip footer into memStream, which leaveOpen True
            ' keeps readable for ToArray.
            Using GZPStream As New System.IO.Compression.GZipStream(memStream, CompLevel, True)
                GZPStream.Write(bData, 0, bData.Length)
            End Using
            memStream.Position = 0

            Return memStream.ToArray
        Catch ex As Exception
            ' Russian text is chosen only for the exact culture name RU-RU. Other cultures get the
            ' English text.
            If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper = "RU-RU" And WithMessage = True Then
                mdMsgActivate("Ошибка упаковки данных. " & vbNewLine & ex.Message, Nothing)
            ElseIf System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper = "RU-RU" Then
                mdStoreMessageToLog("[CompressData] Ошибка упаковки данных. " & vbNewLine & ex.Message, -1)
            ElseIf WithMessage Then
                mdMsgActivate("Error Compress Data." & vbNewLine & ex.Message, Nothing)
            Else
                mdStoreMessageToLog("[CompressData] Error Compress Data." & vbNewLine & ex.Message, -1)
            End If

            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Decompresses gzip bytes and returns them, or Nothing if bData is Nothing or not valid gzip.
    ''' Errors are shown or logged as in mdCompressData.
    ''' </summary>
    Public Function mdDecompressData(ByVal bData As Byte(), _
                                     Optional ByVal WithMessage As Boolean = False) As Object

        Try
            Dim outS As New MemoryStream
            Using InS = New GZipStream(New MemoryStream(bData), CompressionMode.Decompress, True)
                InS.CopyTo(outS)
                outS.Position = 0

                ' ToArray copies the bytes before the Using block disposes the gzip stream, so
                ' returning from inside the block is sound.
                Return outS.ToArray
            End Using
        Catch ex As Exception
            If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper = "RU-RU" And WithMessage = True Then
                mdMsgActivate("Ошибка упаковки данных. " & vbNewLine & ex.Message, Nothing)
            ElseIf System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper = "RU-RU" Then
                mdStoreMessageToLog("[DecompressData] Ошибка упаковки данных. " & vbNewLine & ex.Message, -1)
            ElseIf WithMessage Then
                mdMsgActivate("Error Decompress Data." & vbNewLine & ex.Message, Nothing)
            Else
                mdStoreMessageToLog("[DecompressData] Error Decompress Data." & vbNewLine & ex.Message, -1)
            End If

            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Ensures the shared LogTable exists with its four columns and returns True, or False if that
    ''' fails. A table that already has columns is left unchanged. The column order matches the
    ''' values mdStoreMessageToLog adds per row.
    ''' </summary>
    Public Function CreateLogTable() As Boolean
        Try
            If IsNothing(LogTable) Then
                ' CaseSensitive False makes string comparisons in the table, such as filters and
                ' sorts, ignore case.
                LogTable = New DataTable("#LogTable")
                LogTable.CaseSensitive = False
            ElseIf LogTable.Columns.Count > 0 Then
                Return True
            End If

            LogTable.Columns.Add("LogDate", System.Type.GetType("System.DateTime", True, True))
            LogTable.Columns.Add("AppID", System.Type.GetType("System.Int32", True, True))
            LogTable.Columns.Add("ErrNumber", System.Type.GetType("System.Int32", True, True))
            LogTable.Columns.Add("MessageText", System.Type.GetType("System.String", True, True))

            Return True
        Catch ex As Exception
            ' Mode 0 writes this error to the file only. The logger then does not call
            ' CreateLogTable again for this message.
            mdStoreMessageToLog("[CreateLogTable] Error create LogTable. " & ex.Message, 0)
            Return False
        End Try
    End Function

End Module
