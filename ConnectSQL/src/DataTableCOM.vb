Imports System.Threading

''' <summary>
''' The ComClass attribute exposes this class to COM clients, using the three constants below as its
''' class, interface and events identities.
''' </summary>
<Microsoft.VisualBasic.ComClass(
     DataTableCOM.ClassId,
     DataTableCOM.InterfaceId,
     DataTableCOM.EventsId)>
Public Class DataTableCOM
    Implements IDisposable

#Region "COM Register Functions"
    ''' <summary>
    ''' These identities are what registered COM clients bind to, so changing any of them makes
    ''' existing registrations and callers stop finding the class.
    ''' </summary>
    Public Const ClassId As String = "FB57F0FF-A82B-421E-8352-AFF13D32D1B1"
    Public Const InterfaceId As String = "38FF2603-8459-4416-BF46-D1FD22BB2500"
    Public Const EventsId As String = "39BF240E-2219-4644-8AEE-5918A9A8D69E"

#End Region

    ''' <summary>
    ''' Every public member addresses a table by its position in this list. Removing a table shifts
    ''' every later table down by one, so indices a caller saved earlier can then point at a
    ''' different table.
    ''' </summary>
    Private vDataTableList As List(Of DataTable)
    ''' <summary>
    ''' Most failures set this to -2. The On Error routines store Err.Number instead. The value
    ''' stays until ClearError runs, and only NewTable and GetADODataAsync clear it themselves, so
    ''' other callers should call ClearError first if they want a fresh result.
    ''' </summary>
    Private vLastErrNumber As Int32 = 0
    Private vLastErrDescription As String = ""

    '11-01-2022
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Resume Next keeps going after a failure in Clear, so SuppressFinalize still runs.
        On Error Resume Next
        ' Clear disposes every table in the list. That includes tables a caller passed to
        ' AddTable, because the list holds the same references.
        Clear()
        GC.SuppressFinalize(Me)
    End Sub

    Sub New()
        ' The list is created here and never replaced, so DataTableList always returns this one
        ' instance.
        vDataTableList = New List(Of DataTable)
    End Sub

    ' Error Code
    Public ReadOnly Property ErrorNumber As Int32
        Get
            Return vLastErrNumber
        End Get
    End Property

    ' Error Description
    Public ReadOnly Property ErrorDescription As String
        Get
            Return vLastErrDescription
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy, so adding or removing through it changes this collection
    ''' and its indices directly.
    ''' </summary>
    Public ReadOnly Property DataTableList As List(Of DataTable)
        Get
            Return vDataTableList
        End Get
    End Property

    ''' <summary>
    ''' ToArray builds a new array on each call, but the DataTable objects in it are the same ones
    ''' held in the list.
    ''' </summary>
    Public ReadOnly Property DataTableArray As DataTable()
        Get
            Return vDataTableList.ToArray
        End Get
    End Property

    ' 04-04-2022 Get Table Count
    Public ReadOnly Property Count As Integer
        Get
            Return vDataTableList.Count
        End Get
    End Property

    ' Get Table Rows Count
    Public ReadOnly Property RowsCount(ByVal TableIndex As Int32) As Int32
        Get
            Try
                ' Counts rows seen through DefaultView, so rows hidden by RowFilter and deleted
                ' rows are not counted. For example, ten rows with a filter matching three gives
                ' 3.
                Return vDataTableList(TableIndex).DefaultView.Count
            Catch ex As Exception
                ' An invalid TableIndex gives -1 instead of an exception. The RowFilter, Sort and
                ' TableName accessors do not catch and throw instead.
                Return -1
            End Try
        End Get
    End Property

    ' Get Table Filter
    Public Property RowFilter(ByVal TableIndex As Int32) As String
        Get
            ' The filter is shared by RowsCount, Delete and every GetData overload, because they
            ' all read DefaultView. Changing it changes which row a given RowNumber refers to.
            Return vDataTableList(TableIndex).DefaultView.RowFilter
        End Get
        Set(ByVal value As String)
            vDataTableList(TableIndex).DefaultView.RowFilter = value
        End Set
    End Property

    ' Get Table Sort
    Public Property Sort(ByVal TableIndex As Int32) As String
        Get
            Return vDataTableList(TableIndex).DefaultView.Sort
        End Get
        Set(ByVal value As String)
            ' Setting a sort reorders DefaultView, so row numbers passed to GetData and Delete
            ' follow the sorted order, not the order of Rows.
            vDataTableList(TableIndex).DefaultView.Sort = value
        End Set
    End Property

    ' Get Table Name
    Public ReadOnly Property TableName(ByVal TableIndex As Int32) As String
        Get
            Return vDataTableList.Item(TableIndex).TableName
        End Get
    End Property
    ' Clear Table Collection
    Public Sub Clear()
        ' Resume Next lets the loop move on to the next table when clearing or disposing one of
        ' them fails.
        On Error Resume Next
        For Each vDt As DataTable In vDataTableList
            vDt.Clear()
            vDt.Dispose()
            vDt = Nothing
        Next
        ' The list is emptied only after every table has been cleared and disposed. Afterwards
        ' Count is 0 and every earlier index is invalid.
        vDataTableList.Clear()
    End Sub
    ' Clear Table 
    Public Sub ClearTable(ByVal TableIndex As Int32)
        ' Rows.Clear removes the rows outright and keeps the columns, so the table keeps its
        ' structure and its index in the list.
        vDataTableList(TableIndex).Rows.Clear()
    End Sub
    ' Clear Errors
    Public Sub ClearError()
        vLastErrNumber = 0
        vLastErrDescription = ""
    End Sub

    '31-03-2022
    Public Function NewTable(ByVal TableStructure As Object) As Integer

        ' TableStructure is used late-bound. Find(name) must return an entry with a Value. The
        ' entry "Columns" holds a PropCollection of entries, each with a Name and a Value that has
        ' its own Find. The function returns the new table's index, or -1 with ErrorNumber set to
        ' -2.
        Dim dt As DataTable = Nothing
        Dim vCaseSens As Boolean = False
        Dim vTName As String = ""
        Dim vType As System.Type
        Dim vTypeCode As Integer = 1
        Dim iNewIDX As Integer = -1

        ClearError()

        ' A missing TableName entry makes the late-bound call throw, and the catch swallows it.
        ' The name then stays empty and a generated one is used.
        Try
            vTName = TableStructure.Find("TableName").Value
        Catch ex As Exception

        End Try

        Try
            ' A missing or unreadable CaseSensitive entry leaves the table case-insensitive.
            vCaseSens = TableStructure.Find("CaseSensitive").Value
        Catch ex As Exception

        End Try

        If vTName.Length = 0 Then
            vTName = GetNewTableName()
        End If
        ' FindTable compares names without regard to case. So asking for "orders" while "Orders"
        ' exists is rejected, and the message reports the index of the existing table.
        iNewIDX = FindTable(vTName)
        If iNewIDX >= 0 Then
            vLastErrNumber = -2
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                vLastErrDescription = "Ошибка создания таблицы данных. Таблица с именем [" & vTName & "] уже присутствует в коллекции. Индекс этой таблицы " & iNewIDX & "."
            Else
                vLastErrDescription = "Error Create New Table. Table Name [" & vTName & "] Already Exists. Table Index " & iNewIDX & "."
            End If
            Return -1
        End If

        ' Without a Columns entry nothing is built. The other sections are optional, but this one
        ' is required.
        If IsNothing(TableStructure.Find("Columns")) Then
            vLastErrNumber = -2
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                vLastErrDescription = "Ошибка создания таблицы данных. Наименование [" & vTName & "]. Не найдена коллекция колонок."
            Else
                vLastErrDescription = "Error Create New Table. Table Name [" & vTName & "]. Columns Collection is Absent."
            End If
            Return -1
        End If

        ' Создание коллекции таблицы
        Try
            dt = New DataTable(vTName)
            dt.CaseSensitive = vCaseSens
        Catch ex As Exception
            vLastErrNumber = -2
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                vLastErrDescription = "Ошибка создания таблицы. Наименование [" & vTName & "]. " & ex.Message
            Else
                vLastErrDescription = "Error Create New Table. Table Name [" & vTName & "]." & ex.Message
            End If
            Return -1
        End Try
        ' Добавляем колонки
        For Each vProp In TableStructure.Find("Columns").Value.PropCollection
            Try
                ' The code is reset for each column, so one column's DataType never carries over
                ' to a column that omits it.
                vTypeCode = 1
                Try
                    ' When DataType is missing the code stays 1, which is TypeCode.Object, so the
                    ' column is typed System.Object. A code of 9 gives Int32 and 18 gives String.
                    vTypeCode = vProp.Value.Find("DataType").Value
                Catch ex As Exception

                End Try
                vType = GetTypeByCode(vTypeCode)
                ' Columns.Add throws on a name already in the table. The catch then returns -1
                ' before the table reaches the list, so a half-built table is never stored.
                dt.Columns.Add(vProp.Name, vType)
                If Not IsNothing(vProp.Value.Find("MaxLength")) Then
                    ' MaxLength, DefaultValue and AllowDBNull are applied only when their keys are
                    ' present. Otherwise the DataColumn defaults stay.
                    dt.Columns.Item(vProp.Name).MaxLength = vProp.Value.Find("MaxLength").Value
                End If

                If Not IsNothing(vProp.Value.Find("DefaultValue")) Then
                    dt.Columns.Item(vProp.Name).DefaultValue = vProp.Value.Find("DefaultValue").Value
                End If

                If Not IsNothing(vProp.Value.Find("AllowDBNull")) Then
                    dt.Columns.Item(vProp.Name).AllowDBNull = vProp.Value.Find("AllowDBNull").Value
                End If
            Catch ex As Exception
                vLastErrNumber = -2
                If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    vLastErrDescription = "Ошибка добавления колонки. Имя таблицы [" & vTName & "]. Имя колонки [" & vProp.Name & "]. " & ex.Message
                Else
                    vLastErrDescription = "Error Create New Column. Table Name [" & vTName & "]. Column Name [" & vProp.Name & "]. " & ex.Message
                End If
                Return -1
            End Try
        Next
        ' Проверяем первичный ключ
        If Not IsNothing(TableStructure.Find("PrimaryKey")) Then
            ' Добавляем  поля для индексирования
            Try
                ' The key array is sized from the PrimaryKey entry's Count, and each entry's Name
                ' selects a column that was already added above.
                Dim vPrIDX(TableStructure.Find("PrimaryKey").Value.Count - 1) As DataColumn
                Dim cnt As Integer = 0
                For Each vProp In TableStructure.Find("PrimaryKey").Value.PropCollection
                    vPrIDX(cnt) = dt.Columns.Item(vProp.Name)
                    cnt += 1
                Next
                ' When setting the key fails, the error is recorded but there is no Return. The
                ' table is still added and a valid index comes back, so callers must check
                ' ErrorNumber as well as the result.
                dt.PrimaryKey = vPrIDX
            Catch ex As Exception
                vLastErrNumber = -2
                If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                    vLastErrDescription = "Ошибка создания первичного ключа. Имя таблицы [" & vTName & "]. " & ex.Message
                Else
                    vLastErrDescription = "Error Create Primary Keys. Table Name [" & vTName & "]. " & ex.Message
                End If
            End Try
        End If
        vDataTableList.Add(dt)

        ' The table is new and was just appended, so IndexOf finds it at the last position, which
        ' is Count - 1.
        Return vDataTableList.IndexOf(vDataTableList.Last)

    End Function

    '09-04-2022 Get New Table Name
    Private Function GetNewTableName() As String
        ' Tries Table_0, Table_1 and so on, scanning the whole list again for each candidate.
        Dim vRetName As String = ""
        Dim vIDX As Integer = 0
        While True
            vRetName = "Table_" & vIDX
            For Each vdt As DataTable In vDataTableList
                ' The comparison ignores case. For example, with tables "Table_0" and "table_1",
                ' the candidates 0 and 1 both collide and "Table_2" is returned.
                If vdt.TableName.ToUpper = vRetName.ToUpper Then
                    vIDX += 1
                    ' The jump skips Exit While, so the loop repeats with the next number. Exit
                    ' While is reached only when no table matched the candidate.
                    GoTo NextTable
                End If
            Next
            Exit While
NextTable:

        End While
        Return vRetName
    End Function

    '31-03-2022
    Public Function AddTable(ByRef vTable As DataTable) As Integer
        Try
            ' The caller's table is stored by reference with no check on its name, so two tables
            ' can share a name. FindTable then reports only the first one.
            vDataTableList.Add(vTable)
            ' IndexOf returns the first position of this object. If the same DataTable had already
            ' been added, the earlier position is reported.
            Return vDataTableList.IndexOf(vDataTableList.Last)
        Catch ex As Exception
            vLastErrNumber = -2
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                vLastErrDescription = "Ошибка добавления таблицы. " & ex.Message
            Else
                vLastErrDescription = "Error Add New Table. " & ex.Message
            End If
            Return -1
        End Try
    End Function
    '02-05-2006
    Public Function FindTable(ByVal vTableName As String) As Int32
        Dim dt As DataTable
        ' Resume Next means a failing comparison does not throw out of the function.
        On Error Resume Next
        For Each dt In vDataTableList
            ' Names match without regard to case, and the first match in list order wins.
            If dt.TableName.ToUpper = vTableName.ToUpper Then
                Return vDataTableList.IndexOf(dt)
            End If
        Next
        Return -1
    End Function
    '12-10-2017 Delete Table From Index
    Public Function RemoveTable(ByVal TableIndex As Int32) As Boolean
        Try
            ' RemoveRange throws for an index outside the list, which gives False. The removed
            ' table is not disposed, and every later table's index drops by one.
            vDataTableList.RemoveRange(TableIndex, 1)
        Catch ex As Exception
            vLastErrNumber = -2
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                vLastErrDescription = "Ошибка удаления таблицы данных. " & ex.Message
            Else
                vLastErrDescription = "Error Remove Table. " & ex.Message
            End If
            Return False
        End Try
        Return True
    End Function

    ' 07-11-2013 Make Copy Table
    ' 09-04-2022
    Public Function CopyTable(ByVal SourceIndex As Int32, Optional ByVal NewTableName As String = "") As Integer
        Dim iNewIDX As Integer = -1
        ' An empty name means a fresh unique name from GetNewTableName, so the copy is appended.
        If NewTableName.Length = 0 Then
            NewTableName = GetNewTableName()
        End If
        iNewIDX = FindTable(NewTableName)
        Try
            ' A table that already has NewTableName is replaced in place and keeps its index. For
            ' example, with [A, B], CopyTable(0, "b") returns 1 and the list becomes [A, copy of
            ' A]. The replaced table is not disposed.
            If iNewIDX >= 0 Then
                ' Copy brings over both the structure and all rows of the source table.
                vDataTableList(iNewIDX) = vDataTableList(SourceIndex).Copy
                vDataTableList(iNewIDX).TableName = NewTableName
            Else
                ' An invalid SourceIndex throws here or in the replace branch, and the catch turns
                ' that into -1.
                vDataTableList.Add(vDataTableList(SourceIndex).Copy)
                vDataTableList.Last.TableName = NewTableName
                iNewIDX = vDataTableList.IndexOf(vDataTableList.Last)
            End If
        Catch ex As Exception
            vLastErrNumber = -2
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                vLastErrDescription = "Ошибка создания копии таблицы данных. " & ex.Message
            Else
                vLastErrDescription = "Error Copy Table. " & ex.Message
            End If
            Return -1
        End Try
        Return iNewIDX
    End Function

    ' 07-12-2016 Make Clone Table
    ' 09-04-2022
    Public Function CloneTable(ByVal SourceIndex As Int32, Optional ByVal NewTableName As String = "") As Integer
        Dim iNewIDX As Integer = -1
        If NewTableName.Length = 0 Then
            NewTableName = GetNewTableName()
        End If
        iNewIDX = FindTable(NewTableName)
        Try
            If iNewIDX >= 0 Then
                ' Clone copies only the columns, constraints and key, so the target gets the
                ' source's shape with no rows.
                vDataTableList(iNewIDX) = vDataTableList(SourceIndex).Clone
                vDataTableList(iNewIDX).TableName = NewTableName
            Else
                vDataTableList.Add(vDataTableList(SourceIndex).Clone)
                vDataTableList.Last.TableName = NewTableName
                iNewIDX = vDataTableList.IndexOf(vDataTableList.Last)
            End If
        Catch ex As Exception
            vLastErrNumber = -2
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                vLastErrDescription = "Ошибка создания клона структуры таблицы данных. " & ex.Message
            Else
                vLastErrDescription = "Error Clone Table. " & ex.Message
            End If
            Return -1
        End Try
        Return iNewIDX
    End Function

    ' 07-12-2016 Create New Module COM Object
    Public Function Clone() As DataTableCOM

        ' Builds an independent collection holding structure-only copies of every table, each
        ' keeping its original name.
        Dim vClone As New DataTableCOM
        Try
            For Each vdt As DataTable In vDataTableList
                Dim vTable As DataTable = vdt.Clone
                vTable.TableName = vdt.TableName
                ' AddTable catches its own errors and records them on the new instance, not on
                ' this one, so such a failure does not reach the catch below.
                vClone.AddTable(vTable)
            Next
        Catch ex As Exception
            ' A failure here is recorded on this instance, and the caller gets Nothing instead of
            ' a partly filled clone.
            vLastErrNumber = -2
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                vLastErrDescription = "Ошибка создания клона структуры для всех таблиц данных коллекции. " & ex.Message
            Else
                vLastErrDescription = "Error Clone Table Collection. " & ex.Message
            End If
            Return Nothing
        End Try
        Return vClone

    End Function

    Public Function Copy() As DataTableCOM

        Dim vCopy As New DataTableCOM
        Try
            For Each vdt As DataTable In vDataTableList
                ' Copy duplicates rows as well as structure. Clone just above makes structure
                ' only.
                Dim vTable As DataTable = vdt.Copy
                vTable.TableName = vdt.TableName
                vCopy.AddTable(vTable)
            Next
        Catch ex As Exception
            vLastErrNumber = -2
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                vLastErrDescription = "Ошибка создания копии всех таблиц данных коллекции. " & ex.Message
            Else
                vLastErrDescription = "Error Copy Table Collection. " & ex.Message
            End If
            Return Nothing
        End Try
        Return vCopy

    End Function

    ' 25-04-2021 Merge Datatable Stricture And Data
    Public Function MergeTables(ByVal SourceTable As Integer, ByVal DestTable As Integer, Optional ByVal PreserveChanges As Boolean = False) As Boolean
        Try
            ' DataTable.Merge matches rows by primary key. When the destination has no key, source
            ' rows are appended. With PreserveChanges True, the destination's current values win
            ' for rows it has modified. The source table is left unchanged.
            vDataTableList(DestTable).Merge(vDataTableList(SourceTable), PreserveChanges)
        Catch ex As Exception
            vLastErrNumber = -2
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                vLastErrDescription = "Ошибка объединения данных и структуры двух таблиц коллекции. " & ex.Message
            Else
                vLastErrDescription = "Error Merge Tables. " & ex.Message
            End If
            Return False
        End Try
        Return True

    End Function

    ' 13-04-2021 Delete any row from table by index 
    Public Function Delete(ByVal TableIndex As Integer, ByVal RowIndex As Integer) As Boolean
        Try
            ' RowIndex is a position in DefaultView, after filter and sort, not in Rows.
            ' DataView.Delete marks a row Deleted, which hides it from the view, so RowsCount
            ' drops by one.
            vDataTableList(TableIndex).DefaultView.Delete(RowIndex)
            Return True
        Catch ex As Exception
            vLastErrNumber = -2
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                vLastErrDescription = "Ошибка удаления строки данных таблицы коллекции. " & ex.Message
            Else
                vLastErrDescription = "Error Delete Table Row. " & ex.Message
            End If
            Return False
        End Try
    End Function
    ' 13-04-2021 Delete Rows From Table By Index
    Public Function RemoveRowsAt(ByVal TableIndex As Integer, ByVal StartIndex As Integer) As Boolean
        ' Return True comes before L0, so the handler block runs only when an error jumps there.
        On Error GoTo L0
        ' StartIndex is a position in Rows, ignoring any filter or sort. Exactly one row is
        ' removed there, with no Deleted state kept.
        vDataTableList(TableIndex).Rows.RemoveAt(StartIndex)
        Return True
L0:
        ' The On Error routines store the runtime Err.Number, not the -2 used by the Try/Catch
        ' methods.
        vLastErrNumber = Err.Number
        If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
            vLastErrDescription = "Ошибка удаления группы строк данных таблицы коллекции. " & Err.Description
        Else
            vLastErrDescription = "Error Remove Rows From Table. " & Err.Description
        End If
        Return False
    End Function

    ' 29-11-2016 load Rows to Table
    Public Function LoadRowsFromCollection(ByVal TableIndex As Int32, ByVal DataArray As Object) As Boolean
        On Error GoTo L0
        ' BeginLoadData suspends notifications, index upkeep and constraint checks until
        ' EndLoadData, which checks constraints again and can raise errors of its own.
        vDataTableList(TableIndex).BeginLoadData()
        Dim vRow As Object
        ' DataArray must be enumerable with entries that carry a Value. Each Value that is an
        ' array becomes one row, its items filling columns by position. Entries of any other kind
        ' are skipped.
        For Each vRow In DataArray
            If IsArray(vRow.Value) Then
                vDataTableList(TableIndex).Rows.Add(CType(vRow.Value, Object()))
            End If
        Next
        vDataTableList(TableIndex).EndLoadData()

        Return True
L0:
        vLastErrNumber = Err.Number
        If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
            vLastErrDescription = "Ошибка загрузки двумерного массива данных в таблицу коллекции. " & Err.Description
        Else
            vLastErrDescription = "Error Load Data Collection From Table. " & Err.Description
        End If
        ' Any rows added before the failure stay in the table. The table is taken out of load mode
        ' here so later edits are checked normally.
        EndLoadAfterError(TableIndex)
        Return False
    End Function
    ''' <summary>
    ''' Takes a table whose load failed out of load mode; an error that EndLoadData raises in turn
    ''' is dropped, since the load already reports its own.
    ''' </summary>
    Private Sub EndLoadAfterError(ByVal TableIndex As Int32)
        Try
            ' A second error from EndLoadData would replace the message the caller needs, so it is
            ' ignored.
            vDataTableList(TableIndex).EndLoadData()
        Catch ex As Exception
        End Try
    End Sub
    ' 07-06-2017 load CSV Rows to Table
    Public Function LoadRowsFromStringArray(ByVal TableIndex As Int32, ByVal DataArray As Object, Optional ByVal SplitChar As String = ",") As Boolean
        Dim i As Int32
        On Error GoTo L0
        vDataTableList(TableIndex).BeginLoadData()
        Dim vRow As Object()
        ' Starts at 1, so element 0 is never loaded and can hold a header line. For example,
        ' {"id,name", "1,x", "2,y"} adds two rows.
        For i = 1 To UBound(DataArray)
            ' Each line is split on every occurrence of SplitChar, with no quoting recognized. The
            ' resulting strings are converted to the column types by Rows.Add, and a line with
            ' more fields than there are columns fails the load.
            vRow = Split(DataArray(i), SplitChar)
            vDataTableList(TableIndex).Rows.Add(vRow)
        Next
        vDataTableList(TableIndex).EndLoadData()

        Return True
L0:
        vLastErrNumber = Err.Number
        If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
            vLastErrDescription = "Ошибка загрузки данных CSV формата в таблицу коллекции. " & Err.Description
        Else
            vLastErrDescription = "Error Load String Data Array From Table. " & Err.Description
        End If
        EndLoadAfterError(TableIndex)
        Return False
    End Function
    ' 05-01-2021 -> Load Row to Table From Array
    Public Function LoadRowFromArray(ByVal TableIndex As Int32, ByVal ParamArray DataArray As Object()) As Boolean
        On Error GoTo L0

        ' With ParamArray, a caller can pass the values one by one or as a single array, in column
        ' order.
        vDataTableList(TableIndex).Rows.Add(DataArray)
        Return True
L0:
        vLastErrNumber = Err.Number
        If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
            vLastErrDescription = "Ошибка загрузки одномерного массива данных в таблицу коллекции. " & Err.Description
        Else
            vLastErrDescription = "Error Load Data Array From Table. " & Err.Description
        End If
        Return False
    End Function
    ' 11-01-2022
    Public Function LoadRowsFromADORecordset(ByVal TableIndex As Int32, ByVal ADORecordset As Object) As Boolean

        On Error GoTo L0

        ' An empty recordset has no first row to move to.
        If Not (ADORecordset.BOF And ADORecordset.EOF) Then ADORecordset.MoveFirst()
        Dim vRow As Object
        Dim i As Int32
        ' A single buffer sized to the field count is reused for every row. That works because
        ' Rows.Add copies the values into the new row.
        Dim vCols(ADORecordset.Fields.Count - 1) As Object

        vDataTableList(TableIndex).BeginLoadData()
        While Not ADORecordset.Eof
            For i = 0 To UBound(vCols)
                ' Fields fill columns by position, so the recordset's field order must match the
                ' table's column order.
                vCols(i) = ADORecordset.Fields(i).Value
            Next
            vDataTableList(TableIndex).Rows.Add(vCols)
            ADORecordset.MoveNext()
        End While
        vDataTableList(TableIndex).EndLoadData()

        Return True
L0:
        vLastErrNumber = Err.Number
        If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
            vLastErrDescription = "Ошибка загрузки данных ADODB в таблицу коллекции. " & Err.Description
        Else
            vLastErrDescription = "Error Load ADORecordset Data From Table. " & Err.Description
        End If
        EndLoadAfterError(TableIndex)
        Return False
    End Function
    ' 09-04-2022
    Public Function LoadRowsFromADORecordset(ByVal TableIndex As Integer,
                                             ByVal ADORecordset As Object, ByVal MDSAction As Integer,
                                             Optional ByVal TableName As String = "") As Integer
        Dim vRes As Integer = -1
        Dim vTab As DataTable
        ' A name is needed only when a new table is created. For an existing target the generated
        ' name goes unused.
        If TableName.Length = 0 Then
            TableName = GetNewTableName()
        End If
        If vDataTableList.Count = 0 Then
            ' A new table is always built with AddWithKey, whatever MDSAction says. Errors from
            ' this conversion are not caught here and reach the caller.
            vTab = Main.mdConvertADORecordset(ADORecordset, MissingSchemaAction.AddWithKey)
            vTab.TableName = TableName
            vDataTableList.Add(vTab)
            TableIndex = vDataTableList.IndexOf(vDataTableList.Last)
            vRes = TableIndex
        Else
            ' Any index outside 0 to Count - 1, including a negative one, means the recordset
            ' becomes a new table appended at the end, and its index is returned.
            If TableIndex < 0 OrElse TableIndex > vDataTableList.IndexOf(vDataTableList.Last) Then
                vTab = Main.mdConvertADORecordset(ADORecordset, MissingSchemaAction.AddWithKey)
                vTab.TableName = TableName
                vDataTableList.Add(vTab)
                TableIndex = vDataTableList.IndexOf(vDataTableList.Last)
                vRes = TableIndex
            Else
                vTab = vDataTableList(TableIndex)

                Try
                    ' Rewinding is attempted only when filling an existing table. A recordset that
                    ' cannot move there is still filled from its current position.
                    ADORecordset.MoveFirst()
                Catch
                End Try

                Try
                    vTab.BeginLoadData()
                    ' MDSAction is handed to Main.FillFromADORecordset only on this path, where
                    ' rows go into an existing table.
                    Main.FillFromADORecordset(vTab, ADORecordset, MDSAction)
                    vTab.EndLoadData()
                Catch ex As Exception
                    vLastErrNumber = -2
                    If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                        vLastErrDescription = "Ошибка загрузки данных ADODB в таблицу коллекции. " & ex.Message
                    Else
                        vLastErrDescription = "Error Load ADORecordset Data From Table. " & ex.Message
                    End If
                    Return -1
                End Try

                vRes = TableIndex
            End If
        End If
        Return vRes

    End Function

    ''' <summary>
    ''' Converts the recordset into a new DataTable that is not added to this collection. MSAction
    ''' is forwarded unchanged.
    ''' </summary>
    Public Function ConvertADORecordset(ByRef ADORecordset As Object, Optional ByVal MSAction As Integer = MissingSchemaAction.AddWithKey) As System.Data.DataTable
        Return Main.mdConvertADORecordset(ADORecordset, MSAction)
    End Function

    ' 07-04-2022
    ' 02-05-2006
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()>
    Public Function SerializeAndCompress(ByVal InTable As DataTable, Optional ByVal WeightOfPart As Integer = 0) As Byte()

        GC.Collect()

        Dim Formatter As Runtime.Serialization.Formatters.Binary.BinaryFormatter = New Runtime.Serialization.Formatters.Binary.BinaryFormatter

        Using ms As IO.MemoryStream = New IO.MemoryStream
            ' The final True leaves the MemoryStream open when the GZip stream closes, so its
            ' bytes can still be read after the compressor is done.
            Using Compressor As IO.Compression.GZipStream = New IO.Compression.GZipStream(ms, IO.Compression.CompressionMode.Compress, True)
                Try
                    ' BinaryFormatter writes the whole DataTable, schema and rows, straight into
                    ' the GZip stream. DeCompressAndDeSerialize reverses these steps.
                    Formatter.Serialize(Compressor, InTable)
                Catch ex As Exception
                    vLastErrNumber = -2
                    If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                        vLastErrDescription = "Ошибка сжатия данных таблицы. " & vbNewLine & ex.Message
                    Else
                        vLastErrDescription = "Error Compress Data Of Table." & vbNewLine & ex.Message
                    End If
                    GC.Collect()
                    ' On failure the caller gets Nothing, and ErrorNumber is set to -2.
                    Return Nothing
                End Try
                ' Closing the compressor flushes the last compressed block and the GZip trailer.
                ' ToArray would return an incomplete stream without it.
                Compressor.Close()
                Formatter = Nothing
            End Using
            ms.Position = 0
            GC.Collect()
            Return ms.ToArray()
        End Using

    End Function
    ' 11-01-2022 Serialize And Compress In Memory Stream Table With Index InTableIndex
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()>
    Public Function SerializeAndCompress(ByVal InTableIndex As Integer, Optional ByVal WeightOfPart As Integer = 0) As Byte()

        GC.Collect()

        Dim Formatter As Runtime.Serialization.Formatters.Binary.BinaryFormatter = New Runtime.Serialization.Formatters.Binary.BinaryFormatter

        Using ms As IO.MemoryStream = New IO.MemoryStream
            Using Compressor As IO.Compression.GZipStream = New IO.Compression.GZipStream(ms, IO.Compression.CompressionMode.Compress, True)
                Try
                    ' Same as the overload that takes a DataTable, but takes the table from the
                    ' list. An invalid index raises inside the Try and gives Nothing.
                    Formatter.Serialize(Compressor, vDataTableList(InTableIndex))
                Catch ex As Exception
                    vLastErrNumber = -2
                    If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                        vLastErrDescription = "Ошибка сжатия данных таблицы. " & vbNewLine & ex.Message
                    Else
                        vLastErrDescription = "Error Compress Data Of Table." & vbNewLine & ex.Message
                    End If
                    GC.Collect()
                    Return Nothing
                End Try
                Compressor.Close()
                Formatter = Nothing
            End Using
            ms.Position = 0
            GC.Collect()
            Return ms.ToArray()
        End Using

    End Function

    ' 07-04-2022
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()>
    Public Function DeCompressAndDeSerialize(ByVal inArray As Object) As Object
        ' The binder limits which types the formatter may create from the stream, so only a
        ' DataTable can come back.
        Dim Formatter As Runtime.Serialization.Formatters.Binary.BinaryFormatter = New Runtime.Serialization.Formatters.Binary.BinaryFormatter With {.Binder = New TableBinder}
        Dim Result As DataTable = Nothing
        Dim outfs As IO.MemoryStream = New IO.MemoryStream
        GC.Collect()
        Try
            Using Decompressor As IO.Compression.GZipStream = New IO.Compression.GZipStream(
            New IO.MemoryStream(CType(inArray, Byte())), IO.Compression.CompressionMode.Decompress, False)
                Decompressor.BaseStream.Position = 0
                ' The whole input is decompressed into memory first, and then the formatter reads
                ' from the start of that buffer.
                Decompressor.CopyTo(outfs)
                Decompressor.Close()
                outfs.Position = 0
                ' Deserialize returns Object. Assigning it to a DataTable variable converts it, so
                ' a stream holding anything else fails inside the Try.
                Result = Formatter.Deserialize(outfs)
            End Using
        Catch ex As Exception
            vLastErrNumber = -2
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                vLastErrDescription = "Ошибка распаковки данных. " & vbNewLine & ex.Message
            Else
                vLastErrDescription = "Error Uncompress Data." & vbNewLine & ex.Message
            End If
            Return Nothing
        End Try

        GC.Collect()
        Return Result
    End Function
    ' 11-01-2022
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()>
    Public Function DeCompressAndDeSerialize(ByVal InArray As Object, ByVal TableIndex As Int32) As Boolean
        Dim Formatter As Runtime.Serialization.Formatters.Binary.BinaryFormatter = New Runtime.Serialization.Formatters.Binary.BinaryFormatter With {.Binder = New TableBinder}
        Dim vTabName As String = ""
        ' 02-08-2021
        If vDataTableList.Count = 0 Then
            vTabName = GetNewTableName()
            ' 05-10-2021
            vDataTableList.Add(New DataTable(vTabName))
            ' The function returns only a Boolean, so a caller that passed an invalid index finds
            ' the new table at Count - 1.
            TableIndex = vDataTableList.IndexOf(vDataTableList.Last)
        Else
            If TableIndex < 0 OrElse TableIndex > vDataTableList.IndexOf(vDataTableList.Last) Then
                vTabName = GetNewTableName()
                ' 05-10-2021
                vDataTableList.Add(New DataTable(vTabName))
                TableIndex = vDataTableList.IndexOf(vDataTableList.Last)
            End If
        End If

        Dim outfs As IO.MemoryStream = New IO.MemoryStream

        GC.Collect()
        Try
            Using Decompressor As IO.Compression.GZipStream = New IO.Compression.GZipStream(
            New IO.MemoryStream(CType(InArray, Byte())), IO.Compression.CompressionMode.Decompress, False)
                Decompressor.BaseStream.Position = 0
                Decompressor.CopyTo(outfs)
                Decompressor.Close()
                outfs.Position = 0
                ' The stored table keeps the name it had when serialized, not the placeholder's
                ' generated name. If decompression fails, the empty placeholder stays in the list
                ' and False is returned.
                vDataTableList(TableIndex) = Formatter.Deserialize(outfs)
            End Using
        Catch ex As Exception
            vLastErrNumber = -2
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                vLastErrDescription = "Ошибка распаковки данных. " & vbNewLine & ex.Message
            Else
                vLastErrDescription = "Error Uncompress Data." & vbNewLine & ex.Message
            End If
            Return False
        End Try

        GC.Collect()
        Return True

    End Function

    ' indicates whether the column occurs in the Columns collection of the table.
    Public Function ContainsField(ByVal TableIndex As Int32, ByVal FieldName As String) As Boolean
        ' An invalid TableIndex is not caught and throws to the caller.
        Return vDataTableList(TableIndex).Columns.Contains(FieldName)
    End Function
    ' Get Data From Current Row
    ' 14-05-2015
    Public Function GetData(ByVal TableIndex As Int32, ByVal RowNumber As Int32, ByVal FieldName As String) As Object
        ' RowNumber counts rows in DefaultView order, and an out-of-range number throws. A null
        ' cell comes back as DBNull, not Nothing.
        Return vDataTableList(TableIndex).DefaultView(RowNumber).Item(FieldName)
    End Function
    ' 02-05-2006
    Public Function GetData(ByVal TableIndex As Int32, ByVal RowNumber As Int32) As Object
        ' Returns one row's values as an array in column order.
        Return vDataTableList(TableIndex).DefaultView(RowNumber).Row.ItemArray
    End Function

    ' 14-05-2015
    Public Function GetData(ByVal TableIndex As Int32, ByRef ADORecordset As Object) As Object
        Dim i As Int32
        Dim vCols() As Object
        ' Получаем структуру таблицы
        ReDim vCols(ADORecordset.Fields.Count - 1)
        For i = 0 To ADORecordset.Fields.Count - 1
            vCols(i) = ADORecordset.Fields(i).Name
        Next

        ' When no rows are visible, only the field names are returned and nothing is added to the
        ' recordset.
        If vDataTableList(TableIndex).DefaultView.Count = 0 Then
            Return vCols
        Else
            ' Заносим все строки таблицы
            For i = 0 To vDataTableList(TableIndex).DefaultView.Count - 1
                ' AddNew pairs the field names with the row values by position, so the table's
                ' column order must match the recordset's field order.
                ADORecordset.AddNew(vCols, vDataTableList(TableIndex).DefaultView(i).Row.ItemArray.ToArray)
            Next

            Try
                ADORecordset.MoveFirst()
            Catch ex As Exception

            End Try
            Return vCols
        End If

    End Function
    ' 19-12-2021
    Public Function GetData(ByVal TableIndex As Integer) As Object
        Dim i As Int32 = 0
        Dim vRetObj As Object
        ' For an empty view this creates an empty array, since the upper bound is -1.
        ReDim vRetObj(vDataTableList(TableIndex).DefaultView.Count - 1)

        For i = 0 To vDataTableList(TableIndex).DefaultView.Count - 1
            ' The result is an array of arrays, one array of values for each visible row, in view
            ' order.
            vRetObj(i) = vDataTableList(TableIndex).DefaultView(i).Row.ItemArray
        Next

        Return vRetObj
    End Function
    ' 30-11-2016 Get Require Data in ADO Object
    Public Function GetADORecordset(ByVal TableIndex As Integer) As Object
        Dim oRS As Object = Nothing
        Dim vIDX As Integer = 0

        Try
            ' CreateObject needs ADO to be registered on the machine. The recordset is created
            ' with fields only. It is neither opened nor filled here; GetADODataAsync does both.
            oRS = CreateObject("ADODB.Recordset")
            For Each oCol As DataColumn In vDataTableList(TableIndex).Columns
                Try
                    If oCol.ColumnName.Length <= 0 Then
                        ' This renames the column on the source DataTable itself, not only in the
                        ' recordset, using NoNameCol_0, NoNameCol_1 and so on.
                        oCol.ColumnName = "NoNameCol_" & vIDX
                        vIDX += 1
                    End If
                Catch ex As Exception

                End Try

                Try
                    If oCol.DataType.IsArray Then
                        ' Array columns, such as Byte arrays, are appended with their own type
                        ' code and MaxLength.
                        oRS.Fields.Append(oCol.ColumnName, 204, oCol.MaxLength, 36)
                    Else
                        Select Case System.Type.GetTypeCode(oCol.DataType)
                            Case TypeCode.String
                                ' Only string fields are given a defined size, taken from
                                ' MaxLength.
                                oRS.Fields.Append(oCol.ColumnName, GetADOFieldType(oCol.DataType), oCol.MaxLength, 36)
                            Case Else
                                oRS.Fields.Append(oCol.ColumnName, GetADOFieldType(oCol.DataType), , 36)
                        End Select
                    End If
                Catch ex As Exception
                    ' When appending with the mapped type fails, the field is appended again with
                    ' the code GetADOFieldType uses for Object columns and no size.
                    oRS.Fields.Append(oCol.ColumnName, 12, , 36)
                End Try
            Next
        Catch ex As Exception
            vLastErrNumber = -2
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                vLastErrDescription = "Ошибка получения объекта ADODB.Recordset. " & vbNewLine & ex.Message
            Else
                vLastErrDescription = "Error get ADODB.Recordset." & vbNewLine & ex.Message
            End If
            ' Besides setting ErrorNumber and ErrorDescription, this failure is also written to
            ' the log through Main.
            Main.mdStoreMessageToLog("[DataTableCom.GetADORecordset] " & vLastErrDescription, -1)
            Return Nothing
        End Try

        Return oRS
    End Function
    ' 30-11-2016
    Public Function GetADOFieldType(ByVal NETType As System.Type) As Integer

        ' Maps by TypeCode group. Boolean and the 16- and 32-bit integers all become adInteger,
        ' and Decimal becomes adDouble. For example, Int16 gives adInteger and UInt64 gives
        ' adBigInt.
        Select Case System.Type.GetTypeCode(NETType)
            Case TypeCode.Boolean, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32 'bool, Integer
                Return adCodes.adInteger
            Case TypeCode.Int64, TypeCode.UInt64 'Long
                Return adCodes.adBigInt
            Case TypeCode.Char, TypeCode.Byte
                Return 16
            Case TypeCode.SByte
                Return 2
            Case TypeCode.Single
                Return adCodes.adSingle
            Case TypeCode.DateTime 'Date
                Return adCodes.adDBTimeStamp
            Case TypeCode.Double, TypeCode.Decimal
                Return adCodes.adDouble
            Case TypeCode.Object 'Object
                Return 12
            Case TypeCode.String ' String
                Return adCodes.adVarChar
            Case Else
                ' Type codes with no case of their own, such as DBNull or Empty, get the same code
                ' as Object.
                Return 12
        End Select

    End Function
    ' 06-06-2017
    Public Function GetNETFieldType(ByVal ADOType As Int32) As System.Type
        Try
            ' This is not the exact inverse of GetADOFieldType. A Boolean column goes out as
            ' adInteger and comes back as Int32, and a Decimal goes out as adDouble and comes back
            ' as Double.
            Select Case ADOType
                Case adCodes.adInteger
                    Return Type.GetType("System.Int32", True, True)
                Case adCodes.adBigInt
                    Return Type.GetType("System.Int64", True, True)
                Case adCodes.adBoolean
                    Return Type.GetType("System.Boolean", True, True)
                Case adCodes.adChar, adCodes.adWChar, adCodes.adVarWChar,
                     adCodes.adVarChar, adCodes.adBSTR, 201, 2013
                    Return Type.GetType("System.String", True, True)
                Case adCodes.adDecimal, adCodes.adCurrency, adCodes.adNumeric
                    Return Type.GetType("System.Decimal", True, True)
                Case adCodes.adDate, adCodes.adDBDate, adCodes.adDBTime, adCodes.adDBTimeStamp
                    Return Type.GetType("System.DateTime", True, True)
                Case adCodes.adDouble
                    Return Type.GetType("System.Double", True, True)
                Case 2014, 2015
                    Return Type.GetType("System.Byte[]", True, True)
                Case adCodes.adSingle, 2, 16
                    Return Type.GetType("System.Single", True, True)
                Case adCodes.adUnsignedBigInt
                    Return Type.GetType("System.UInt64", True, True)
                Case adCodes.adUnsignedInt
                    Return Type.GetType("System.UInt32", True, True)
                Case adCodes.adUnsignedSmallInt, adCodes.adUnsignedTinyInt
                    Return Type.GetType("System.UInt16", True, True)
            End Select

        Catch ex As Exception

        End Try

        ' Any ADO code not listed, or a lookup that throws, gives System.Object.
        Return Type.GetType("System.Object", True, True)

    End Function
    Public Function GetTypeByCode(ByVal CodeType As Integer) As System.Type
        Dim vTypeString As String = ""
        Try
            ' A negative code selects a byte-array column, the only type here that TypeCode cannot
            ' name.
            If CodeType < 0 Then
                vTypeString = "System.Byte[]"
            Else
                ' The TypeCode member name is prefixed with "System.". For example, 9 gives
                ' System.Int32 and 16 gives System.DateTime.
                vTypeString = "System." & [Enum].GetName(GetType(TypeCode), CodeType)
            End If

            Return Type.GetType(vTypeString, True, True)
        Catch ex As Exception

        End Try

        ' A number with no TypeCode member, such as 17, leaves the name as just "System.".
        ' Type.GetType then throws, and the column falls back to Object.
        Return Type.GetType("System.Object", True, True)

    End Function
    ' 29-10-2020 Return Current Time in Ticks
    Public Function GetTicsCount() As Double
        ' Ticks are 100-nanosecond units. Stored as a Double of this size, values are spaced 128
        ' ticks apart, so readings are precise to about 13 microseconds.
        Return DateTime.Now.Ticks
    End Function
    ' 29-10-2020 Return Second Between Start And End Tics Count
    Public Function GetSecondCount(ByVal StartTickCount As Double,
                                   Optional EndTickCount As Double = -1) As Double
        ' Any EndTickCount of zero or less, including the default -1, means now. For example, a
        ' gap of 25,000,000 ticks gives 2.5 seconds.
        If EndTickCount > 0 Then
            Return New TimeSpan(CLng(EndTickCount - StartTickCount)).TotalSeconds
        End If
        Return New TimeSpan(CLng(DateTime.Now.Ticks - StartTickCount)).TotalSeconds
    End Function

#Region "DM Functions"
    ' 02-11-2013
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()>
    Public Sub UnloadAll()
        ' Resume Next lets Main.CheckSQLDisconnect run even when Dispose fails.
        On Error Resume Next
        Call Dispose()
        Main.CheckSQLDisconnect()
    End Sub

#End Region

#Region "Convert ADODB.Recordset Async"

    ' 07-04-2022
    Public Async Sub ConvertADORecAsync(ByVal ADORecordset As Object, ByVal intParent As Object,
                                        Optional MSAction As Integer = MissingSchemaAction.AddWithKey)
        Dim vTab As DataTable

        ' As an Async Sub this returns to the COM caller at the first Await. The converted table
        ' is delivered later through the parent's ObjectsEvents callback, not as a return value.
        vTab = Await Main.mdConvertADORecordsetAsync(ADORecordset, MSAction)

        Try
            ' The event arguments are a property collection from Main.CommonObject, with EventName
            ' and Parameters. Here Parameters holds the table itself.
            Dim vArgs As Object = Main.CommonObject.GetDMProperties
            vArgs.Add("EventName", "ConvertADORecordset")
            vArgs.Add("Parameters", vTab)
            ' Any failure while building or raising the event is swallowed, so the caller gets no
            ' event and no error code.
            intParent.ObjectsEvents("DataTableCOM", vArgs)
        Catch ex As Exception

        End Try

    End Sub

#End Region
#Region "GetADORecordset"
    ' 30-04-2013 Get Require Data in ADO Object
    Public Async Sub GetADORecAsync(ByVal TableIndex As Integer, ByVal intParent As Object)
        Dim vRes() As Object

        ' Получаем кол-во таблиц
        ReDim vRes(0)

        Try
            ' A non-negative index builds one recordset. A negative index builds one for every
            ' table at the same time, with results in list order.
            If TableIndex >= 0 Then
                vRes(0) = Await GetADODataAsync(TableIndex)
            Else
                vRes = Await Task.WhenAll(vDataTableList.Select(Function(ntab As DataTable)
                                                                    Return GetADODataAsync(vDataTableList.IndexOf(ntab))
                                                                End Function))
            End If
        Catch ex As Exception
            ' The parent still gets its event, and the error stays in ErrorNumber and ErrorDescription.
            vLastErrNumber = -2
            vLastErrDescription = ex.Message
        End Try


        Try
            Dim vArgs As Object = Main.CommonObject.GetDMProperties
            vArgs.Add("EventName", "GetADOData")
            vArgs.Add("Parameters", Main.CommonObject.GetDMProperties)
            ' Each recordset is keyed Set_ followed by the current count, so they become Set_0,
            ' Set_1 and so on in result order. After an error, Set_0 can be Nothing.
            For Each obj In vRes
                vArgs.Find("Parameters").Value.Add("Set_" & vArgs.Find("Parameters").Value.Count, obj)
            Next
            intParent.ObjectsEvents("DataTableCOM", vArgs)
        Catch ex As Exception

        End Try

    End Sub
    '07-04-2022
    Public Async Function GetADODataAsync(ByVal TableIndex As Integer) As Task(Of Object)
        Dim oRS As Object = Nothing
        Dim vCols() As Object
        Dim i As Int32
        Dim vInsertAsync As Task

        ' Errors are cleared at the start so that ErrorNumber reflects only this build.
        ClearError()
        oRS = GetADORecordset(TableIndex)
        If IsNothing(oRS) Then
            Return Nothing
        End If
        ' Opening with no source or connection gives an in-memory static recordset with batch
        ' locking, and new rows can then be added to it.
        oRS.Open(, , adCodes.adOpenStatic, adCodes.adLockBatchOptimistic)
        ' Получаем структуру таблицы
        ReDim vCols(oRS.Fields.Count - 1)
        For i = 0 To oRS.Fields.Count - 1
            vCols(i) = oRS.Fields(i).Name
        Next

        ' For an empty view the open, empty recordset is returned at once.
        If vDataTableList(TableIndex).DefaultView.Count = 0 Then
            Return oRS
        End If

        Try
            ' Заносим все строки таблицы в Recordset
            vInsertAsync = Task.Run(Sub()
                                        For i = 0 To vDataTableList(TableIndex).DefaultView.Count - 1
                                            oRS.AddNew(vCols, vDataTableList(TableIndex).DefaultView(i).Row.ItemArray.ToArray)
                                        Next
                                    End Sub)
            Await vInsertAsync
        Catch ex As Exception
            vLastErrNumber = -2
            If Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                vLastErrDescription = "Ошибка заполнения данными объекта ADODB.Recordset. " & vbNewLine & ex.Message
            Else
                vLastErrDescription = "Error load data to ADODB.Recordset object." & vbNewLine & ex.Message
            End If
            ' A failure while copying is recorded and logged, but the partly filled recordset is
            ' still returned below.
            Main.mdStoreMessageToLog("[DataTableCom.GetADODataAsync] " & vLastErrDescription, -1)
        End Try

        Try
            ' Rewinding to the first record is attempted so the caller starts reading at the top.
            ' It fails quietly if the recordset cannot move.
            oRS.MoveFirst()
        Catch ex As Exception

        End Try

        Return oRS
    End Function


#End Region

    ''' <summary>
    ''' Lets DeCompressAndDeSerialize read back only what SerializeAndCompress writes: a table and
    ''' the version of its format.
    ''' </summary>
    Private NotInheritable Class TableBinder
        Inherits Runtime.Serialization.SerializationBinder

        ''' <summary>
        ''' BinaryFormatter calls this for each type named in the stream. Only the full type name is
        ''' checked and assemblyName is ignored. Any other type throws, which aborts Deserialize,
        ''' and DeCompressAndDeSerialize reports that as a decompression error.
        ''' </summary>
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            If typeName = GetType(DataTable).FullName Then Return GetType(DataTable)
            If typeName = GetType(Version).FullName Then Return GetType(Version)
            Throw New Runtime.Serialization.SerializationException("Unexpected type " & typeName & ".")
        End Function
    End Class

End Class
