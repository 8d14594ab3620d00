' Keeps one dictionary in memory: a data set loaded by name through the BGGetBaseGlossary
' procedure or through the command text in DicSource, plus a parsed list of its columns. Refresh
' and RefreshAsync run the command, sort the returned sets into a field list, a message set and
' the data recordset, then set State and refresh every DictionaryObject registered through
' GetDicObject. The getters load on first use: each calls Refresh when no recordset is held, then
' hands out clones, arrays or DataTables built from it. Filtered recordsets and arrays are cached
' per filter string, and a refresh drops these caches along with the array and table forms. Caught
' failures are written to LastError and logged.
Imports ConnectSQL

''' <summary>
''' One instance per dictionary name; vRecordset is the shared source that every getter reads and
''' clones from.
''' </summary>
Friend Class SingleDic
    Private vName As String = ""
    Private vID As Int32 = 0
    Private vVariant As Object = Nothing
    Private vRecordset As Object = Nothing
    Private vDescription As String = ""
    ''' <summary>
    ''' Closed until DicActivate sets Init; a refresh ends in Open, Nothing or Error.
    ''' </summary>
    Private vDicState As DicModule.dicDictionaryState = DicModule.dicDictionaryState.dicStateClosed
    Private vSettings As Object = Nothing
    Private vLastRefresh As DateTime

    ''' <summary>
    ''' Field list as a 2-D array with columns in the second dimension, so ReDim Preserve can grow
    ''' it. Row 0 holds the 1-based position, row 1 the name, row 2 the type.
    ''' </summary>
    Private vListFields As Object = Nothing
    ''' <summary>
    ''' Same fields keyed by name, compared case-insensitively, so "name" finds a field stored as
    ''' "Name".
    ''' </summary>
    Private vFieldsCol As Dictionary(Of String, DicModule.dicFieldsType) = New Dictionary(Of String, DicModule.dicFieldsType)(StringComparer.CurrentCultureIgnoreCase)
    ''' <summary>
    ''' Cache of filtered recordsets keyed by filter string, emptied by Refresh and RefreshAsync.
    ''' </summary>
    Private vFilterCol As Dictionary(Of String, DicModule.dicFltRecType) = New Dictionary(Of String, DicModule.dicFltRecType)(StringComparer.CurrentCultureIgnoreCase)
    ''' <summary>
    ''' Cache of filtered value arrays keyed by filter string, emptied together with vFilterCol.
    ''' </summary>
    Private vFltVarCol As Dictionary(Of String, DicModule.dicFltVarType) = New Dictionary(Of String, DicModule.dicFltVarType)(StringComparer.CurrentCultureIgnoreCase)
    ''' <summary>
    ''' vDicObjectCol and vDicIndexesCol hold the same objects, one keyed by object key and one by
    ''' index; AddNewObject and RemoveDicObject change both together.
    ''' </summary>
    Private vDicObjectCol As Dictionary(Of String, DictionaryObject) = New Dictionary(Of String, DictionaryObject)(StringComparer.CurrentCultureIgnoreCase)
    Private vDicIndexesCol As Dictionary(Of Int32, DictionaryObject) = New Dictionary(Of Int32, DictionaryObject)
    ''' <summary>
    ''' Only ever grows, so an index freed by RemoveDicObject is not handed out again.
    ''' </summary>
    Private LastIndex As Int32 = 0

    Private vOptional As Boolean = False
    Private vDicSource As String = ""
    Private vTableList As New List(Of System.Data.DataTable)
    Private vMainTable As System.Data.DataTable = Nothing

    Private vFieldRec As Object

    ''' <summary>
    ''' One shared record that each caught failure overwrites, so it only shows the latest error.
    ''' </summary>
    Private vLastError As DicModule.dicError = New DicModule.dicError With {.dicErrNumber = 0, .dicErrDescription = "", .dicErrSource = "", .dicErrState = "", .dicNativeError = ""}


    ''' <summary>
    ''' ParList names the columns to return; an empty or missing list returns Nothing before any
    ''' load is attempted.
    ''' </summary>
    Public Function GetAnyArray(ByVal FilterStr As String, ByVal SortStr As String, ByVal ParamArray ParList() As Object) As Object
        Dim tmpRec As Object = Nothing

        If ParList Is Nothing Then Return Nothing
        If UBound(ParList) < 0 Then Return Nothing
        ' A refresh runs only when neither form of the data is held; a table without a recordset
        ' is converted in the next step instead of being reloaded.
        If vMainTable Is Nothing And vRecordset Is Nothing Then Refresh()
        If vRecordset Is Nothing Then vRecordset = DicModule.ConvertDataTable(vMainTable)
        If vRecordset Is Nothing OrElse vRecordset.RecordCount = 0 Then Return Nothing

        ' Filter and sort are applied to a clone, so vRecordset and its cursor are left untouched
        ' for other callers.
        tmpRec = vRecordset.Clone()

        ' A bad filter is logged and returns Nothing, as GetRecByFilter does. A bad sort is logged
        ' and the call goes on with the clone unsorted, so the rows can come in another order.
        Try
            tmpRec.Filter = FilterStr
        Catch ex As Exception
            vLastError.dicErrNumber = -2
            vLastError.dicErrDescription = ex.Message
            vLastError.dicErrSource = ex.Source
            vLastError.dicErrState = ""
            vLastError.dicNativeError = 0
            DicModule.ConnectSQL.StoreErrorToLog(-2, "[GetAnyArray] Error Apply Filter [" + FilterStr + "]. Dictionary Key [" + vName + "]. " + vbNewLine + vLastError.dicErrDescription)
            Return Nothing
        End Try

        Try
            tmpRec.Sort = SortStr
        Catch ex As Exception
            vLastError.dicErrNumber = -2
            vLastError.dicErrDescription = ex.Message
            vLastError.dicErrSource = ex.Source
            vLastError.dicErrState = ""
            vLastError.dicNativeError = 0
            DicModule.ConnectSQL.StoreErrorToLog(-2, "[GetAnyArray] Error Apply Sort Order [" + SortStr + "]. Dictionary Key [" + vName + "]. " + vbNewLine + vLastError.dicErrDescription)
        End Try

        ' GetRows with -1 reads every row from the current position, returning an array indexed by
        ' the listed columns and then by row.
        Return tmpRec.GetRows(-1, , ParList)
    End Function

    ''' <summary>
    ''' Both arguments are ByRef: a lookup by key fills in the index and a lookup by index fills in
    ''' the key, so the caller always learns both.
    ''' </summary>
    Public Function GetDicObject(ByRef ObjKey As String, ByRef ObjIndex As Int32) As DictionaryObject
        On Error Resume Next
        If vRecordset Is Nothing Then Refresh()
        If vRecordset Is Nothing Then Return Nothing

        ' The key is tried before the index, so a known key wins even when the index passed
        ' belongs to another object.
        If vDicObjectCol.ContainsKey(ObjKey) Then
            ObjIndex = vDicObjectCol(ObjKey).ObjectIndex
            Return vDicObjectCol.Item(ObjKey)
        End If

        If vDicIndexesCol.ContainsKey(ObjIndex) Then
            ObjKey = vDicIndexesCol(ObjIndex).ObjectKey
            Return vDicIndexesCol.Item(ObjIndex)
        End If

        ' Neither key nor index matched, so a new object is made with the next index and its key
        ' and index are written back to the caller.
        Dim tmpDicObj As DictionaryObject = AddNewObject()
        If tmpDicObj Is Nothing Then Return Nothing

        ObjKey = tmpDicObj.ObjectKey
        ObjIndex = tmpDicObj.ObjectIndex

        Return tmpDicObj
    End Function


    ''' <summary>
    ''' Makes and registers a DictionaryObject whose key is built from the dictionary name and a new
    ''' index.
    ''' </summary>
    Private Function AddNewObject() As DictionaryObject
        On Error GoTo L0

        ' With vName "Cur" and LastIndex 3 this gives index 4 and the key "DicObj_Cur_4".
        Dim tmpIndex As Int32 = LastIndex + 1

        ' LastIndex moves on before InitObject runs, so an index is used up even when
        ' initialisation fails and Nothing is returned.
        LastIndex = tmpIndex
        Dim tmpObjKey As String = "DicObj_" & vName & "_" & CStr(tmpIndex)
        Dim tmpObj As New DictionaryObject

        ' The object is registered in the two collections only after InitObject succeeds.
        If Not tmpObj.InitObject(tmpObjKey, tmpIndex, Me, Nothing, Nothing) Then Return Nothing

        vDicObjectCol.Add(tmpObjKey, tmpObj)
        vDicIndexesCol.Add(tmpIndex, tmpObj)

        Return tmpObj
L0:
        vLastError.dicErrNumber = Err.Number
        vLastError.dicErrDescription = Err.Description
        vLastError.dicErrSource = Err.Source
        vLastError.dicErrState = ""
        vLastError.dicNativeError = 0
        DicModule.ConnectSQL.StoreErrorToLog(Err.Number, "Error Add New Dictionary Object. Dictionary Name [" + vName + "]." + vbNewLine + Err.Description)
        Return Nothing

    End Function


    ''' <summary>
    ''' ObjKey may be an object key or a numeric index; IfExistsDicObj turns either form into the
    ''' object key.
    ''' </summary>
    Public Function RemoveDicObject(ByVal ObjKey As Object) As Boolean
        On Error GoTo L0

        Dim tmpObjKey As String = IfExistsDicObj(ObjKey)

        ' An empty key means no object matched, so nothing is removed and False is returned.
        If Len(tmpObjKey) = 0 Then Return False

        ' The index entry is removed first because its index is read from the object still held in
        ' vDicObjectCol.
        vDicIndexesCol.Remove(vDicObjectCol.Item(tmpObjKey).ObjectIndex)
        vDicObjectCol.Remove(tmpObjKey)

        Return True

L0:
        vLastError.dicErrNumber = Err.Number
        vLastError.dicErrDescription = Err.Description
        vLastError.dicErrSource = Err.Source
        vLastError.dicErrState = ""
        vLastError.dicNativeError = 0
        DicModule.ConnectSQL.StoreErrorToLog(Err.Number, "Error Remove Dictionary Object. Dictionary Name [" + vName + "]." + vbNewLine + Err.Description)
        Return False
    End Function


    ''' <summary>
    ''' Drops every registered object; afterwards refreshes no longer reach any of them.
    ''' </summary>
    Public Function ClearDicObjects() As Boolean
        On Error GoTo L0
        If vDicObjectCol Is Nothing Then Return True

        Dim DicObj As Object

        For Each DicObj In vDicIndexesCol
            RemoveDicObject(DicObj)
        Next DicObj

        ' Afterwards both collections are empty, and RefreshAllDicObj has nothing to refresh.
        vDicIndexesCol.Clear()
        vDicObjectCol.Clear()

        Return True

L0:
        vLastError.dicErrNumber = Err.Number
        vLastError.dicErrDescription = Err.Description
        vLastError.dicErrSource = Err.Source
        vLastError.dicErrState = ""
        vLastError.dicNativeError = 0
        DicModule.ConnectSQL.StoreErrorToLog(Err.Number, "Error Remove All Dictionary Object. Dictionary Name [" + vName + "]." + vbNewLine + Err.Description)
        ' Resume Next goes on with the statement after the one that failed instead of leaving the
        ' method.
        Resume Next
    End Function


    ''' <summary>
    ''' Calls Refresh on each registered object with this dictionary as its source, once new data
    ''' has been loaded.
    ''' </summary>
    Private Function RefreshAllDicObj() As Boolean
        On Error GoTo L0
        If vDicObjectCol Is Nothing Then Return True

        Dim DicObj As DictionaryObject

        ' Errors are logged and Resume Next moves on, so one failing object does not stop the
        ' loop.
        For Each DicObj In vDicObjectCol.Values
            DicObj.Refresh(Me, Nothing, Nothing)
        Next DicObj

        Return True

L0:
        vLastError.dicErrNumber = Err.Number
        vLastError.dicErrDescription = Err.Description
        vLastError.dicErrSource = Err.Source
        vLastError.dicErrState = ""
        vLastError.dicNativeError = 0
        DicModule.ConnectSQL.StoreErrorToLog(Err.Number, "Error Refresh All Dictionary Object. Dictionary Name [" + vName + "]." + vbNewLine + Err.Description)
        Resume Next
    End Function


    ''' <summary>
    ''' Returns the object key for a key or an index, or an empty string when nothing matches,
    ''' because On Error Resume Next skips the failed lookup.
    ''' </summary>
    Private Function IfExistsDicObj(ByVal ObjKey As Object) As String
        Dim tmpStr As String = ""

        On Error Resume Next

        ' Numeric values, numeric strings included, are looked up as indexes; any other value is
        ' looked up as a key.
        If IsNumeric(ObjKey) Then
            tmpStr = vDicIndexesCol.Item(ObjKey).ObjectKey
        Else
            tmpStr = vDicObjectCol.Item(ObjKey).ObjectKey
        End If

        Return tmpStr
    End Function


    ''' <summary>
    ''' FieldKey is a 1-based position or a field name; the field list is built from the recordset
    ''' if not yet parsed.
    ''' </summary>
    Public Function GetFieldName(ByVal FieldKey As Object) As String
        On Error Resume Next
        If vListFields Is Nothing Then ParceFieldsByRec()

        If IsNumeric(FieldKey) Then
            ' Position 1 reads vListFields(1, 0), the first field's name.
            Return vListFields(1, (FieldKey - 1))
        End If

        ' Returns the name as stored, so a key in another case still gives the stored spelling; an
        ' unknown name leaves the result as Nothing.
        Return vFieldsCol.Item(FieldKey).dicfName
    End Function

    Public Event RefreshContext(ByVal DirID As Int32, ByVal DirName As String)

    ''' <summary>
    ''' Replaces the data with a clone of InRec; the field list must already be parsed.
    ''' </summary>
    Private Function RefulVariant(ByVal InRec As Object) As Boolean
        On Error GoTo L0

        If InRec Is Nothing Then
            DicModule.CommonDealing.StoreMessageToLog("Error Refull List Of Variant. Dictionary Name [" + vName + "]." + vbNewLine + "Input Data IS NOTHING.")
            Return False
        End If

        ' Data and state are reset before the field-list check, so a failed fill leaves the
        ' dictionary closed with no recordset.
        vVariant = Nothing
        vRecordset = Nothing
        vDicState = DicModule.dicDictionaryState.dicStateClosed


        If IsNothing(vListFields) Then
            DicModule.CommonDealing.StoreMessageToLog("Error Refull List Of Variant. Dictionary Name [" + vName + "]." + vbNewLine + "List Of Fields is Empty.")
            Return False
        End If

        ' Cloning leaves the caller's recordset and its cursor apart from the one kept here.
        vRecordset = InRec.Clone()
        vDicState = DicModule.dicDictionaryState.dicStateOpen
        RefreshAllDicObj()
        Return True

L0:
        vLastError.dicErrNumber = Err.Number
        vLastError.dicErrDescription = Err.Description
        vLastError.dicErrSource = Err.Source
        vLastError.dicErrState = ""
        vLastError.dicNativeError = 0
        DicModule.CommonDealing.StoreErrorToLog(Err.Number, "Error Refull List Of Variant. Dictionary Name [" + vName + "]." + vbNewLine + Err.Description)
        Err.Clear()
        Return False
    End Function


    ''' <summary>
    ''' Rebuilds vVariant, a value array of all rows over the parsed columns, converting vMainTable
    ''' to a recordset when only the table is held.
    ''' </summary>
    Private Function ReloadVariantArray() As Boolean
        Dim tmpArray As Object
        Dim tmpFields As Object
        Dim cntr As Int32
        Dim FieldCnt As Int32

        If IsNothing(vMainTable) And IsNothing(vRecordset) Then Return False
        If IsNothing(vRecordset) Then vRecordset = DicModule.ConvertDataTable(vMainTable)
        If vListFields Is Nothing Then ParceFieldsByRec()

        ' Upper bound of the second dimension: with 3 fields this is 2 and the name list gets 3
        ' slots.
        FieldCnt = UBound(vListFields, 2)

        tmpFields = New Object(FieldCnt) {}

        For cntr = 0 To FieldCnt
            tmpFields(cntr) = vListFields(1, cntr)
        Next

        ' GetRows reads from the current row on, so the cursor is moved to the start first to get
        ' every row.
        vRecordset.MoveFirst()

        Try
            tmpArray = vRecordset.GetRows(-1, , tmpFields)
        Catch ex As Exception
            vLastError.dicErrNumber = -2
            vLastError.dicErrDescription = ex.Message
            vLastError.dicErrSource = ex.Source
            vLastError.dicErrState = ""
            vLastError.dicNativeError = 0
            DicModule.CommonDealing.StoreErrorToLog(-2, "[ReloadVariantArray] Error Refull List Of Variant. Dictionary Name [" + vName + "]." + vbNewLine + Err.Description)
            Return False
        End Try

        vVariant = tmpArray
        Return True
    End Function


    ''' <summary>
    ''' FNum is a 0-based slot in vListFields; the value is read by field name and, if that yields
    ''' Nothing, by ordinal.
    ''' </summary>
    Private Function GetValueFromF(ByRef InRec As Object, ByVal FNum As Int16) As Object
        Dim FieldNum As Int16
        Dim FieldName As String
        On Error Resume Next

        If vListFields Is Nothing Then ParceFieldsByRec()

        ' The stored position is 1-based, so a stored 3 becomes ordinal 2; a missing entry gives
        ' -1.
        If IsNothing(vListFields(0, FNum)) Then
            FieldNum = -1
        Else
            FieldNum = (vListFields(0, FNum) - 1)
        End If

        If IsNothing(vListFields(1, FNum)) Then
            FieldName = ""
        Else
            FieldName = vListFields(1, FNum)
        End If
        On Error Resume Next
        Dim tmpValue As Object = InRec.Fields(FieldName).Value

        ' The ordinal is only tried when the lookup by name yields nothing.
        If IsNothing(tmpValue) Then
            tmpValue = InRec.Fields(FieldNum).Value
        End If

        Return tmpValue
    End Function


    ''' <summary>
    ''' Builds the field list either from a description recordset with one row per field (columns
    ''' NP, NameP, DataType) or, with SelfRecord, from FRec's own columns numbered from 1.
    ''' </summary>
    Private Function ParceField(ByVal FRec As Object, Optional ByVal SelfRecord As Boolean = False) As Boolean
        Dim FieldList As Object = Nothing
        Dim FInfo As DicModule.dicFieldsType

        On Error Resume Next

        If FRec Is Nothing Then Return False

        FRec.MoveFirst()

        ' An empty description set returns False before anything is cleared, so the previous field
        ' list stays in place.
        If FRec.RecordCount = 0 And Not SelfRecord Then
            Return False
        End If

        On Error GoTo L0
        ' From here any failure, such as a duplicate field name in vFieldsCol.Add, jumps to L0 and
        ' leaves vListFields as Nothing.
        vFieldsCol.Clear()
        vListFields = Nothing

        If Not SelfRecord Then
            Do While Not FRec.EOF
                If IsNothing(FieldList) Then
                    FieldList = New Object(3, 0) {}
                Else
                    ' ReDim Preserve can only grow the last dimension, so each field is added as a
                    ' new column of the 4-row array.
                    ReDim Preserve FieldList(3, UBound(FieldList, 2) + 1)
                End If

                FieldList(0, UBound(FieldList, 2)) = FRec.Fields("NP").Value
                FInfo.dicfIndex = FRec.Fields("NP").Value
                FieldList(1, UBound(FieldList, 2)) = FRec.Fields("NameP").Value
                FInfo.dicfName = FRec.Fields("NameP").Value
                FieldList(2, UBound(FieldList, 2)) = FRec.Fields("DataType").Value
                FInfo.dicfType = FRec.Fields("DataType").Value

                vFieldsCol.Add(FInfo.dicfName, FInfo)

                FRec.MoveNext()
            Loop
        Else
            ' Positions count from 1 in the order of FRec.Fields.
            Dim fCnt As Int32 = 1
            Dim Fld As Object

            For Each Fld In FRec.Fields
                If IsNothing(FieldList) Then
                    FieldList = New Object(3, 0) {}
                Else
                    ReDim Preserve FieldList(3, UBound(FieldList, 2) + 1)
                End If

                FieldList(0, UBound(FieldList, 2)) = fCnt
                FInfo.dicfIndex = fCnt
                FieldList(1, UBound(FieldList, 2)) = Fld.Name
                FInfo.dicfName = Fld.Name
                FieldList(2, UBound(FieldList, 2)) = Fld.Type
                FInfo.dicfType = Fld.Type

                vFieldsCol.Add(FInfo.dicfName, FInfo)
                fCnt += 1
            Next
        End If

        ' The array is published only after every field has been read.
        vListFields = FieldList
        Return True
L0:
        vLastError.dicErrNumber = Err.Number
        vLastError.dicErrDescription = Err.Description
        vLastError.dicErrSource = Err.Source
        vLastError.dicErrState = ""
        vLastError.dicNativeError = 0
        DicModule.CommonDealing.StoreErrorToLog(Err.Number, "[ParceField] Error Refull List Of Fields. Dictionary Name [" + vName + "]." + vbNewLine + Err.Description)
        Err.Clear()
        Return False
    End Function


    Public ReadOnly Property pOptional() As Boolean
        Get
            Return vOptional
        End Get
    End Property


    Public ReadOnly Property DirectoryName() As String
        Get
            Return vName
        End Get
    End Property


    Public ReadOnly Property LastError() As DicModule.dicError
        Get
            Return vLastError
        End Get
    End Property


    Public ReadOnly Property DirectoryID() As Int32
        Get
            Return vID
        End Get
    End Property


    Public ReadOnly Property State() As DicModule.dicDictionaryState
        Get
            Return vDicState
        End Get
    End Property


    Public Property DicSource() As String
        Get
            Return vDicSource
        End Get
        Set(ByVal value As String)
            vDicSource = value
        End Set
    End Property


    ''' <summary>
    ''' Stores name and ID and marks the dictionary as initialised; with RefreshImm 2 it is
    ''' required, with any other value optional.
    ''' </summary>
    Public Function DicActivate(ByVal DID As Int32, ByVal DName As String, ByVal FieldRecord As Object, Optional ByVal DataRecord As Object = Nothing, Optional ByVal SettingRecord As Object = Nothing, Optional ByRef RefreshImm As Int32 = 2) As Boolean
        vName = DName
        vID = DID
        ' vOptional lets RefreshAsynhr skip the load of an optional dictionary that has no data
        ' yet.
        vOptional = Not (RefreshImm = 2)
        vDicState = DicModule.dicDictionaryState.dicStateInit

        ' A background load starts only when FieldRecord is Nothing and RefreshImm is 2; otherwise
        ' the data waits for the first getter that calls Refresh.
        If FieldRecord Is Nothing Then
            If RefreshImm = 2 Then
                DicActivate = RefreshAsynhr(True)
            Else
                DicActivate = True
            End If
        End If

        Return True
    End Function


    ''' <summary>
    ''' Each call returns a new clone, so moving or filtering it does not disturb vRecordset or
    ''' other callers.
    ''' </summary>
    Public Function GetRecordset() As Object
        On Error Resume Next
        If vRecordset Is Nothing Then Refresh()
        If vRecordset Is Nothing Then Return Nothing

        Return vRecordset.Clone()
    End Function


    ''' <summary>
    ''' Returns the cached DataTable, building it from the recordset on first use with its rows
    ''' marked Added.
    ''' </summary>
    Public Function GetDataTable() As Object
        On Error Resume Next
        If IsNothing(vRecordset) Then
            Refresh()
        End If

        If IsNothing(vMainTable) Then
            If IsNothing(vRecordset) Then
            Else
                ' The converted table is cached, so later calls keep returning this table until
                ' the next Refresh.
                vMainTable = ConvertADORecordset(vRecordset, Data.DataRowState.Added)
            End If
        End If

        Return vMainTable
    End Function


    ''' <summary>
    ''' Filters the cached table's DefaultView and returns ToTable, a new table with only the
    ''' matching rows.
    ''' </summary>
    Public Function GetDataTableByFilter(ByVal FltStr As String) As Object
        If IsNothing(vRecordset) Then
            Refresh()
        End If

        If IsNothing(vMainTable) Then
            If IsNothing(vRecordset) Then
                Return Nothing
            Else
                vMainTable = ConvertADORecordset(vRecordset, Data.DataRowState.Added)
            End If
        End If

        Try
            ' The sort is cleared so the copy keeps the table's own row order.
            vMainTable.DefaultView.Sort = ""
            vMainTable.DefaultView.RowFilter = FltStr
        Catch ex As Exception
            vLastError.dicErrNumber = -2
            vLastError.dicErrDescription = ex.Message
            vLastError.dicErrSource = ex.Source
            vLastError.dicErrState = ""
            vLastError.dicNativeError = 0
            DicModule.CommonDealing.StoreErrorToLog(-2, "[GetDataTableByFilter] Error Get Filtred Recordset. Filter String [" & FltStr & "]. Dictionary Name [" + vName + "]." + vbNewLine + ex.Message)
            Return Nothing
        End Try

        ' The filter stays set on the shared table's DefaultView after this call returns.
        Return vMainTable.DefaultView.ToTable
    End Function


    ''' <summary>
    ''' Keys compare case-insensitively, so filters that differ only in case share one cache entry.
    ''' </summary>
    Private Function IfExistsRecFilter(ByVal FltStr As String) As Boolean
        If IsNothing(vFilterCol) Then Return False
        If vFilterCol.Count = 0 Then Return False
        On Error Resume Next
        Return vFilterCol.ContainsKey(FltStr)
    End Function


    Public Function GetRecByFilter(ByVal FilterStr As String) As Object
        Dim tmpRecset As Object = Nothing
        Dim tmpFltRec As DicModule.dicFltRecType

        If vRecordset Is Nothing Then Refresh()
        If vRecordset Is Nothing Then Return Nothing

        ' Results are cached per filter string. A cached entry is served without reading
        ' vRecordset again until the next Refresh empties these caches.
        If IfExistsRecFilter(FilterStr) Then
            Return vFilterCol.Item(FilterStr).dicRecordset.Clone()
        Else
            tmpRecset = vRecordset.clone

            Try
                tmpRecset.Filter = FilterStr
            Catch ex As Exception
                vLastError.dicErrNumber = -2
                vLastError.dicErrDescription = ex.Message
                vLastError.dicErrSource = ex.Source
                vLastError.dicErrState = ""
                vLastError.dicNativeError = 0
                DicModule.CommonDealing.StoreErrorToLog(-2, "[GetRecByFilter] Error Get Filtred Recordset. Filter String [" & FilterStr & "]. Dictionary Name [" + vName + "]." + vbNewLine + ex.Message)
                Return Nothing
            End Try

            tmpFltRec.dicFilterStr = FilterStr
            ' The cache keeps its own copy of the filtered rows instead of the clone that holds
            ' the filter.
            tmpFltRec.dicRecordset = DicModule.GetCopyRec(tmpRecset, adCodes.adLockBatchOptimistic)
            vFilterCol.Add(FilterStr, tmpFltRec)

            ' Callers get a clone so their cursor moves do not affect the cached copy.
            Return tmpFltRec.dicRecordset.Clone()
        End If
    End Function


    ''' <summary>
    ''' Returns the full value array, building it after a load when it is missing; it stays Nothing
    ''' when nothing could be loaded.
    ''' </summary>
    Public Function GetVariant() As Object
        If vRecordset Is Nothing Then Refresh()
        If vVariant Is Nothing Then ReloadVariantArray()
        Return vVariant
    End Function


    Private Function IfExistsVarFilter(ByVal FltStr As String) As Boolean
        If vFltVarCol Is Nothing Then Return False
        If vFltVarCol.Count = 0 Then Return False
        On Error Resume Next
        Return vFltVarCol.ContainsKey(FltStr)
    End Function


    ''' <summary>
    ''' Like GetRecByFilter, but caches and returns a value array over the parsed columns instead of
    ''' a recordset.
    ''' </summary>
    Public Function GetVarByFilter(ByVal FilterStr As String) As Object
        Dim tmpVar As Object = Nothing
        Dim tmpRecset As Object = Nothing
        Dim tmpFltVar As DicModule.dicFltVarType

        If vRecordset Is Nothing Then Refresh()
        If vRecordset Is Nothing Then Return Nothing

        If IfExistsVarFilter(FilterStr) Then
            ' The cached array itself is returned, so every caller with this filter gets the same
            ' array object.
            Return vFltVarCol.Item(FilterStr).dicVariant
        Else
            tmpRecset = vRecordset.Clone()

            Try
                tmpRecset.Filter = FilterStr
            Catch ex As Exception
                vLastError.dicErrNumber = -2
                vLastError.dicErrDescription = ex.Message
                vLastError.dicErrSource = ex.Source
                vLastError.dicErrState = ""
                vLastError.dicNativeError = 0
                DicModule.CommonDealing.StoreErrorToLog(-2, "Error Get Filtred Array. Filter String [" & FilterStr & "]. Dictionary Name [" + vName + "]." + vbNewLine + ex.Message)
                Return Nothing
            End Try

            ' The column list comes from the parsed field list, which a previous load or parse
            ' must have built.
            Dim FieldCnt As Int32 = UBound(vListFields, 2)
            Dim tmpFields As Object = New Object(FieldCnt) {}
            Dim i As Int32

            For i = 0 To FieldCnt
                tmpFields(i) = vListFields(1, i)
            Next

            tmpRecset.MoveFirst()
            tmpVar = tmpRecset.GetRows(-1, , tmpFields)
            tmpFltVar.dicFilterStr = FilterStr
            tmpFltVar.dicVariant = tmpVar
            ' The array is cached under the filter string and kept until the next refresh.
            vFltVarCol.Add(FilterStr, tmpFltVar)

            Return tmpVar
        End If
    End Function


    ''' <summary>
    ''' Key_Index is a 1-based position or a name, mapped to a name first and then looked up in
    ''' vFieldsCol.
    ''' </summary>
    Public Function GetFieldInfo(ByVal Key_Index As Object) As DicModule.dicFieldsType
        Dim FieldKey As String

        On Error GoTo L0
        If vListFields Is Nothing Then ParceFieldsByRec()

        If IsNothing(vListFields) Then
            Return New DicModule.dicFieldsType With {.dicfIndex = -1, .dicfName = ""}
        End If


        If IsNumeric(Key_Index) Then
            FieldKey = vListFields(1, (Key_Index - 1))
        Else
            FieldKey = Key_Index
        End If

        Return vFieldsCol.Item(FieldKey)

' Any failure, including an unknown name or position, returns index -1 with an empty name instead
' of raising.
L0:
        Err.Clear()
        Return New DicModule.dicFieldsType With {.dicfIndex = -1, .dicfName = ""}
    End Function


    ''' <summary>
    ''' Returns the internal field array itself, not a copy, or Nothing when no field list can be
    ''' built.
    ''' </summary>
    Public Function GetAllFieldInfo() As Object
        On Error GoTo L0
        If vListFields Is Nothing Then ParceFieldsByRec()

        If IsNothing(vListFields) Then
            Return Nothing
        End If

        Return vListFields
L0:
        Err.Clear()
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads the dictionary synchronously and sets State; RefreshAsync does the same work without
    ''' blocking.
    ''' </summary>
    Public Function Refresh() As Boolean
        Dim tmpDTC As Object

        ' Dropping the old recordset first lets the loop below pick up the new data set. It also
        ' means a failed execute leaves no recordset behind. The array, table and filter caches
        ' built from it go with it.
        vRecordset = Nothing
        vVariant = Nothing : vMainTable = Nothing : vFilterCol.Clear() : vFltVarCol.Clear()
        ' The Using block disposes the data source after the returned sets have been taken from
        ' it.
        Using CmndADO As Global.ConnectSQL.DataSourceADO = New Global.ConnectSQL.DataSourceADO With {.ObjectName = "[Dealing Dictionary {" + vName + "}]"}
            If DicModule.vConnectionString.Length > 0 Then
                CmndADO.ConnectionString = DicModule.vConnectionString
            End If

            tmpDTC = CmndADO.GetExecCollection()
            tmpDTC.Find("NoRecordsets").Value = False
            tmpDTC.Add("AsyncExecute", False)

            ' A non-empty DicSource is run as the command text; otherwise BGGetBaseGlossary is
            ' called with the dictionary name as @BGName1.
            If vDicSource.Length > 0 Then
                tmpDTC.Add("CommandType").Value = 8
                tmpDTC.Find("CommandText").Value = vDicSource
            Else
                tmpDTC.Add("CommandType").Value = 4
                tmpDTC.Find("CommandText").Value = "BGGetBaseGlossary"
                Dim tmpParams As Object = DicModule.mdGetDMProperties()
                tmpParams.Add("@BGName1", vName)
                tmpDTC.Find("Parameters").Value.Add("Set_1", tmpParams)
            End If

            ' On failure the source's error is copied into LastError, State becomes Error and the
            ' method returns before any result is read.
            If Not CmndADO.ExecuteEX(tmpDTC) Then
                vLastError.dicErrNumber = CmndADO.LastError.Find("Err.Number").Value
                vLastError.dicErrDescription = CmndADO.LastError.Find("Err.Description").Value
                vLastError.dicErrSource = ""
                vLastError.dicErrState = ""
                vLastError.dicNativeError = 0
                DicModule.ConnectSQL.StoreMessageToLog("Error Refresh. Dealing Dictionary [" + vName + "]." + vbNewLine + vLastError.dicErrDescription)
                vDicState = DicModule.dicDictionaryState.dicStateError
                Return False
            End If

            ' Cleared here so that only an error CheckMessage records below is kept at the end.
            vDicState = DicModule.dicDictionaryState.dicStateInit
            If vDicSource.Length > 0 Then
                Try
                    vRecordset = tmpDTC.FindEX("Recordsets\1\1").Value
                Catch ex As Exception
                End Try

                vFieldRec = Nothing
            Else
                Dim tmpFieldRec As Object = Nothing
                Dim tmpMesRec As Object = Nothing

                ' Each returned set is claimed once: the first one shaped like a field list, then
                ' the first shaped like a message set, and the first set that is neither becomes
                ' the data.
                For Each fld In tmpDTC.FindEX("Recordsets\1").Value.PropCollection
                    ' CheckFields runs before the other checks and parses the field list into
                    ' vListFields as a side effect.
                    If IsNothing(tmpFieldRec) And CheckFields(fld.Value) Then
                        tmpFieldRec = fld.Value
                    ElseIf IsNothing(tmpMesRec) And CheckMessage(fld.Value) Then
                        tmpMesRec = fld.Value
                    ElseIf IsNothing(vRecordset) Then
                        vRecordset = fld.Value
                    End If
                Next

                ' Only the procedure path keeps a field-list set; with a custom command the fields
                ' are later derived from the data.
                vFieldRec = tmpFieldRec
            End If
        End Using

        If vDicState = DicModule.dicDictionaryState.dicStateError Then
            ' A message set with a non-zero RetValue keeps the error that CheckMessage recorded.
        ElseIf IsNothing(vRecordset) Then
            vDicState = DicModule.dicDictionaryState.dicStateNothing
        Else
            vDicState = DicModule.dicDictionaryState.dicStateOpen
            RefreshAllDicObj()
        End If

        ' Returns True even when no data set came back. State tells dicStateOpen, dicStateNothing
        ' and dicStateError apart.
        Return True
    End Function


    ''' <summary>
    ''' Starts RefreshAsync without waiting; True means the load was started or skipped, not
    ''' finished, and State shows the outcome.
    ''' </summary>
    Public Function RefreshAsynhr(Optional ByVal ReqRefresh As Boolean = True) As Boolean
        ' Without a connection string nothing is started and False is returned.
        If Len(DicModule.GetConnectionString()) = 0 Then Return False
        ' With ReqRefresh False, an optional dictionary that has no data yet is left unloaded.
        If Not ReqRefresh Then If vOptional And vRecordset Is Nothing Then Return True

        RefreshAsync()

        Return True
    End Function


    ''' <summary>
    ''' Builds the field list from the recordset's own columns, numbered from 1 in their order.
    ''' </summary>
    Public Sub ParceFieldsByRec()
        Dim tmpInfo As DicModule.dicFieldsType
        Dim tmpArray As Object = Nothing
        Dim fld As Object

        ' With no recordset or no columns it returns at once and leaves the field data as it was.
        If IsNothing(vRecordset) Then Return
        If vRecordset.Fields.Count = 0 Then Return

        vFieldsCol.Clear()

        For Each fld In vRecordset.Fields
            If IsNothing(tmpArray) Then
                tmpArray = New Object(3, 0) {}
            Else
                ReDim Preserve tmpArray(3, UBound(tmpArray, 2) + 1)
            End If

            tmpInfo = New DicModule.dicFieldsType
            ' Fields ID and Name give column 0 = (1, "ID") and column 1 = (2, "Name").
            tmpArray(0, UBound(tmpArray, 2)) = UBound(tmpArray, 2) + 1
            tmpInfo.dicfIndex = UBound(tmpArray, 2) + 1
            tmpArray(1, UBound(tmpArray, 2)) = fld.Name
            tmpInfo.dicfName = fld.Name
            tmpArray(2, UBound(tmpArray, 2)) = fld.Type
            tmpInfo.dicfType = fld.Type
            vFieldsCol.Add(tmpInfo.dicfName, tmpInfo)
        Next

        vListFields = tmpArray
    End Sub


    ''' <summary>
    ''' Tells whether a set is the procedure's message set: exactly three columns named BGCount,
    ''' RetValue and StrMsg, in that order.
    ''' </summary>
    Private Function CheckMessage(ByVal MesRec As Object) As Boolean
        Try
            Dim st As StringComparer = StringComparer.CurrentCultureIgnoreCase

            If MesRec.Fields.Count = 0 Then
                Return False
            ElseIf MesRec.Fields.Count <> 3 Then
                Return False
            ElseIf st.Compare(MesRec.Fields(0).Name, "BGCount") <> 0 Or st.Compare(MesRec.Fields(1).Name, "RetValue") <> 0 Or st.Compare(MesRec.Fields(2).Name, "StrMsg") <> 0 Then
                ' Поле не определённое как поле с сообщениями
                Return False
            End If


            Dim CountOfRecords As Int32 = 0
            Dim tmpRetValue As Int32 = 0
            Dim tmpStrMsg As String = ""

            ' Only the current row is read; DBNull values are taken as 0 or an empty string.
            If Not IsDBNull(MesRec.Fields("BGCount").Value) Then CountOfRecords = MesRec.Fields("BGCount").Value
            If Not IsDBNull(MesRec.Fields("RetValue").Value) Then tmpRetValue = MesRec.Fields("RetValue").Value
            If Not IsDBNull(MesRec.Fields("StrMsg").Value) Then tmpStrMsg = MesRec.Fields("StrMsg").Value

            ' A non-zero RetValue is logged, copied into LastError and sets State to Error, which
            ' Refresh then keeps.
            If tmpRetValue <> 0 Then
                DicModule.ConnectSQL.StoreErrorToLog(tmpRetValue, "Procedure [BGGetBaseGlossary] Return Any Error. Dictionary Name [" + vName + "]." + vbNewLine & IIf(tmpStrMsg.Length = 0, "Error description not present.", tmpStrMsg))
                vLastError.dicErrNumber = tmpRetValue
                vLastError.dicErrDescription = tmpStrMsg
                vLastError.dicErrSource = "Procedure [BGGetBaseGlossary]"
                vLastError.dicErrState = ""
                vLastError.dicNativeError = 0
                vDicState = DicModule.dicDictionaryState.dicStateError
                Return True
            Else
                ' A zero RetValue still claims the set as a message set and is only logged when
                ' DebugLog is on.
                If DicModule.DebugLog Then DicModule.CommonDealing.StoreMessageToLog("Procedure [BGGetBaseGlossary] Return Message. Dictionary Name [" + vName + "]." + vbNewLine + tmpStrMsg)
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Tells whether a set is a field list (columns IDBG, NameP, NP, DataType in that order) and,
    ''' if so, parses it into vFieldsCol and vListFields.
    ''' </summary>
    Private Function CheckFields(ByVal FieldsRec As Object) As Boolean
        Dim st As StringComparer = StringComparer.CurrentCultureIgnoreCase
        Dim tmpGLSFields As Object = Nothing
        Dim tmpFInfo As DicModule.dicFieldsType

        Try
            ' Any failure while checking the shape means the set is not a field list and is left
            ' for the data slot.
            If FieldsRec.Fields.Count = 0 Then
                Return False
            ElseIf FieldsRec.Fields.Count <> 4 Then
                Return False
            ElseIf st.Compare(FieldsRec.Fields(0).Name, "IDBG") <> 0 Or st.Compare(FieldsRec.Fields(1).Name, "NameP") <> 0 Or st.Compare(FieldsRec.Fields(2).Name, "NP") <> 0 Or st.Compare(FieldsRec.Fields(3).Name, "DataType") <> 0 Then
                ' Поле не определённое как поле списка колонок
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

        ' Once the shape matches, the set is claimed even if reading it fails, so it is never
        ' taken as data.
        vFieldsCol.Clear()

        Try
            FieldsRec.MoveFirst()
        Catch ex As Exception
            Return True
        End Try

        Try
            Do While Not FieldsRec.EOF
                If IsNothing(tmpGLSFields) Then
                    tmpGLSFields = New Object(3, 0) {}
                Else
                    ReDim Preserve tmpGLSFields(3, UBound(tmpGLSFields, 2) + 1)
                End If

                tmpFInfo = New DicModule.dicFieldsType
                tmpGLSFields(0, UBound(tmpGLSFields, 2)) = FieldsRec.Fields("NP").Value
                tmpFInfo.dicfIndex = FieldsRec.Fields("NP").Value
                tmpGLSFields(1, UBound(tmpGLSFields, 2)) = FieldsRec.Fields("NameP").Value
                tmpFInfo.dicfName = FieldsRec.Fields("NameP").Value
                tmpGLSFields(2, UBound(tmpGLSFields, 2)) = FieldsRec.Fields("DataType").Value
                tmpFInfo.dicfType = FieldsRec.Fields("DataType").Value

                vFieldsCol.Add(tmpFInfo.dicfName, tmpFInfo)

                FieldsRec.MoveNext()
            Loop
        Catch ex As Exception
            ' A failure partway through leaves vFieldsCol with the rows read so far while
            ' vListFields keeps its previous value.
            Return True
        End Try

        ' The array is replaced only after every row is read, so the two field stores agree on
        ' success.
        vListFields = tmpGLSFields
        Return True
    End Function


    ''' <summary>
    ''' Drops registered objects, data and cached forms and sets State to Closed.
    ''' </summary>
    Public Function Clear() As Boolean
        ' Resume Next lets each step run even when the recordset or table is already Nothing.
        On Error Resume Next
        ClearDicObjects()
        vRecordset.Close()
        vRecordset = Nothing
        vFieldsCol.Clear()
        vVariant = Nothing
        vMainTable.Clear()
        vMainTable.Dispose()
        vMainTable = Nothing
        vDicState = DicModule.dicDictionaryState.dicStateClosed
        Return True
    End Function


    ''' <summary>
    ''' Same load as Refresh, awaited on ExecuteNETAsync; the caller gets control back at the first
    ''' Await.
    ''' </summary>
    Public Async Sub RefreshAsync()
        ' Its exceptions are swallowed, as TimerProc's are in ConnectSQL: one escaping an Async Sub
        ' would be unhandled and end the client, for example when work ends during a load.
        Try
            ' As in Refresh, the old recordset and the caches built from it are dropped so the loop
            ' below picks up the new data set.
            vRecordset = Nothing
            vVariant = Nothing : vMainTable = Nothing : vFilterCol.Clear() : vFltVarCol.Clear()
            ' While the await is pending vRecordset is Nothing, so a getter called meanwhile runs
            ' a synchronous Refresh of its own.
            Using CmndADO As Global.ConnectSQL.DataSourceADO = New Global.ConnectSQL.DataSourceADO With {.ObjectName = "[Dealing Dictionary {" + vName + "}]"}
                If DicModule.vConnectionString.Length > 0 Then CmndADO.ConnectionString = DicModule.vConnectionString

                Dim tmpDTC As Object = CmndADO.GetExecCollection()
                tmpDTC.Find("NoRecordsets").Value = False
                tmpDTC.Add("AsyncExecute", False)
                ' The parameter set is added up front and filled with @BGName1 only on the
                ' procedure path.
                tmpDTC.Find("Parameters").Value.Add("Set_1", DicModule.mdGetDMProperties())

                If vDicSource.Length > 0 Then
                    tmpDTC.Add("CommandType").Value = 8
                    tmpDTC.Find("CommandText").Value = vDicSource
                Else
                    tmpDTC.Add("CommandType").Value = 4
                    tmpDTC.Find("CommandText").Value = "BGGetBaseGlossary"
                    tmpDTC.Find("Parameters\Set_1").Value.Add("@BGName1", vName)
                End If

                ' On failure LastError and State are set as in Refresh and the load stops.
                If Not Await CmndADO.ExecuteNETAsync(tmpDTC) Then
                    vLastError.dicErrNumber = CmndADO.LastError.Find("Err.Number").Value
                    vLastError.dicErrDescription = CmndADO.LastError.Find("Err.Description").Value
                    vLastError.dicErrSource = ""
                    vLastError.dicErrState = ""
                    vLastError.dicNativeError = 0
                    DicModule.ConnectSQL.StoreMessageToLog("Error Refresh. Dealing Dictionary [" + vName + "]." + vbNewLine + vLastError.dicErrDescription)
                    vDicState = DicModule.dicDictionaryState.dicStateError
                    Return
                End If

                vDicState = DicModule.dicDictionaryState.dicStateInit
                If vDicSource.Length > 0 Then
                    Try
                        vRecordset = tmpDTC.FindEX("Recordsets\1\1").Value
                    Catch ex As Exception
                    End Try
                Else
                    Dim tmpFieldRec As Object = Nothing
                    Dim tmpMesRec As Object = Nothing

                    ' Returned sets are sorted as in Refresh: field list first, then message set,
                    ' then the first remaining set as data.
                    For Each fld In tmpDTC.FindEX("Recordsets\1").Value.PropCollection
                        If IsNothing(tmpFieldRec) And CheckFields(fld.Value) Then
                            tmpFieldRec = fld.Value
                        ElseIf IsNothing(tmpMesRec) And CheckMessage(fld.Value) Then
                            tmpMesRec = fld.Value
                        ElseIf IsNothing(vRecordset) Then
                            vRecordset = fld.Value
                        End If
                    Next
                End If
            End Using

            If vDicState = DicModule.dicDictionaryState.dicStateError Then
                ' As in Refresh, the error CheckMessage recorded is kept.
            ElseIf IsNothing(vRecordset) Then
                vDicState = DicModule.dicDictionaryState.dicStateNothing
            Else
                vDicState = DicModule.dicDictionaryState.dicStateOpen
                RefreshAllDicObj()
            End If
        Catch ex As Exception
        End Try
    End Sub


End Class
