' Exposes a COM class that lets OLE clients reach a dictionary cache and run SQL procedures whose
' rows fill grid value lists or list objects. Its members rely on state and routines not declared
' in this class body: DicCol, the connection-string and user-name variables, GetDataByProc and the
' activation flag. The constructor starts activation, and the connection-string setters store a
' changed value and then call DicCol.InitSync or DicCol.InitAsync. The loaders walk an ADO
' recordset taken from a procedure or from the cache, keeping rows whose text is not null or
' blank. The array methods copy cached data into a two-dimensional array from a COM helper and
' return that array to the client.
Imports System.Runtime.InteropServices
Imports ConnectSQL

''' <summary>
''' ComClass takes the three GUID constants below, so COM registration uses fixed class, interface
''' and events identifiers; changing any of them changes the identity existing clients are bound to.
''' </summary>
<ComClass(DictionaryClass.ClassId, DictionaryClass.InterfaceId, DictionaryClass.EventsId)> _
Public Class DictionaryClass

    Public Const ClassId As String = "28EF699D-B312-487C-837C-05F66F41D597"
    Public Const InterfaceId As String = "D93E1F37-408E-4A62-8455-6D04B7D1DDFC"
    Public Const EventsId As String = "313A2120-A38F-409E-BA7E-180845290C21"

    ''' <summary>
    ''' Activation is attempted only while isActivated reports False, so later instances do not call
    ''' mdActivateDic again once the flag is set.
    ''' </summary>
    Public Sub New()
        If Not isActivated Then mdActivateDic()
    End Sub

    Property dic_ConnectionString() As String
        'Set persistent database connection string)
        Set(ByVal Value As String)
            ' Resume Next swallows any failure in the comparison, the assignment or InitSync, so
            ' this setter never raises an error to a COM client.
            On Error Resume Next
            ' The new value is compared with what GetConnectionString returns, not with the raw
            ' variable; assigning the current string again skips InitSync entirely.
            If Value <> GetConnectionString() Then
                vConnectionString = Value
                DicCol.InitSync()
            End If
        End Set
        'Get persistent database connection string)
        Get
            dic_ConnectionString = GetConnectionString()
        End Get
    End Property

    Property dic_ConnectionStringNet() As String
        'Set temporary database connection string)
        Set(ByVal Value As String)
            ' As with the persistent string, errors are swallowed and an unchanged value does not
            ' trigger DicCol.InitAsync.
            On Error Resume Next
            If Value <> GetConnectionStringNet() Then
                vConnectionStringNet = Value
                DicCol.InitAsync()
            End If
        End Set
        'Get temporary database connection string)
        Get
            dic_ConnectionStringNet = GetConnectionStringNet()
        End Get
    End Property

    ReadOnly Property dic_ComputerName() As String
        Get
            dic_ComputerName = vCompName
        End Get
    End Property

    Property dic_UserName() As String
        'Set user name (WinNT Format)
        Set(ByVal Value As String)
            On Error Resume Next
            ' The user name is stored only when it differs from GetUserName; unlike the connection
            ' strings, no cache initialisation follows the change.
            If Value <> GetUserName() Then vUserName = Value
        End Set
        'Get user name (WinNT Format)
        Get
            On Error Resume Next
            dic_UserName = GetUserName()
        End Get
    End Property

    ReadOnly Property dic_isActive() As Boolean
        Get
            dic_isActive = isActivated
        End Get
    End Property

    ''' <summary>
    ''' When DicKey is omitted it is Nothing and the keyless dicGetCurrentState overload is used;
    ''' otherwise the state for that key is asked for.
    ''' </summary>
    ReadOnly Property dic_GetDictionaryState(Optional ByVal DicKey As Object = Nothing) As Integer
        Get
            ' Get state of database interface
            If IsNothing(DicKey) Then
                dic_GetDictionaryState = DicCol.dicGetCurrentState()
            Else
                dic_GetDictionaryState = DicCol.dicGetCurrentState(DicKey)
            End If

        End Get
    End Property

    ''' <summary>
    ''' MarshalAs Struct makes the Object result marshal to COM as a VARIANT, so scripting clients
    ''' can read whatever dicGetLastError returns.
    ''' </summary>
    ReadOnly Property dic_GetLastError(Optional ByVal DicKey As Object = Nothing) As <MarshalAs(UnmanagedType.Struct)> Object

        Get
            ' Get last error description
            If IsNothing(DicKey) Then
                dic_GetLastError = DicCol.dicGetLastError
            Else
                dic_GetLastError = DicCol.dicGetLastError(DicKey)
            End If
        End Get
    End Property

    ReadOnly Property Version() As Object

        Get
            Version = New Object() {My.Application.Info.Title, My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Revision, My.Application.Info.DirectoryPath}
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes DebugLog directly, with no other side effect.
    ''' </summary>
    Property prDebugFlag() As Boolean

        Get
            Return DebugLog
        End Get
        Set(ByVal Value As Boolean)
            DebugLog = Value
        End Set
    End Property

    ''' <summary>
    ''' Clears the column's value list before anything else, so every False return leaves it empty.
    ''' State 1 is the ADO adStateOpen value, and EOF and BOF both True mean an empty recordset.
    ''' Rows with a null value or text, or with text blank after trimming, are skipped: rows
    ''' (1,"A"), (2,"  "), (3,Null) add only 1→"A".
    ''' </summary>
    Function dic_LoadListFromGridByComText(ByRef GridCol As Object, ByVal ComText As String, ByVal fValue As String, ByVal fText As String) As Boolean
        'Load listbox from database (SQL procedure) using grid
        On Error GoTo PROC_ERR

        Dim RS As Object

        GridCol.HasValueList = True
        GridCol.ValueList.Clear()

        RS = GetDataByProc(ComText)

        If RS Is Nothing Then Return False
        If RS.State <> 1 Then Return False

        If RS.EOF And RS.BOF Then Return False

        While Not RS.EOF

            '# Check On DbNull Values #
            If Not IsDBNull(RS.Fields(fValue).value) And Not IsDBNull(RS.Fields(fText).value) Then
                If Len(Trim$(RS.Fields(fText).Value)) > 0 Then
                    GridCol.ValueList.Add(RS.Fields(fValue).Value, RS.Fields(fText).Value)
                End If 'Not DbNull
            End If

            RS.MoveNext()
        End While

        Return True

' Clears the error and resumes at the statement after the failing one, so a bad field read does
' not stop the loop and the function does not raise to its caller.
PROC_ERR:
        Err.Clear()
        Resume Next
    End Function

    ''' <summary>
    ''' Works like dic_LoadListFromGridByComText but can narrow and reorder the rows with an ADO
    ''' Filter and Sort, and it uses Resume Next in place of a handler label.
    ''' </summary>
    Function dic_LoadListFromGridByComTextEx(ByRef GridCol As Object, ByVal ComText As String, ByVal fValue As String, ByVal fText As String, Optional ByVal sFilter As String = "", Optional ByVal sSort As String = "") As Boolean
        'Load listbox from database (SQL procedure) using grid
        Dim RS As Object = Nothing

        On Error Resume Next

        GridCol.HasValueList = True
        GridCol.ValueList.Clear()

        ' An empty command text returns False after the value list has already been cleared,
        ' without calling GetDataByProc.
        If ComText.Length <= 0 Then Return False
        RS = GetDataByProc(ComText)

        If RS Is Nothing Then Return False
        If RS.State <> 1 Then Return False

        If RS.EOF And RS.BOF Then Return False
        ' Filter and Sort are applied only after the emptiness test, so a filter that matches
        ' nothing still ends with True and an empty value list.
        If sFilter.Length > 0 Then RS.Filter = sFilter
        If sSort.Length > 0 Then RS.Sort = sSort

        ' Moves to the first row of the filtered and sorted view before walking it.
        RS.MoveFirst()
        While Not RS.EOF

            '# Check On DbNull Values #
            If Not IsDBNull(RS.Fields(fValue).value) And Not IsDBNull(RS.Fields(fText).value) Then
                If Len(Trim$(RS.Fields(fText).Value)) > 0 Then
                    GridCol.ValueList.Add(RS.Fields(fValue).Value, RS.Fields(fText).Value)
                End If
            End If

            RS.MoveNext()
        End While

        Return True

    End Function

    ''' <summary>
    ''' With fData empty, only text is added. Otherwise each added entry also gets its fData value
    ''' in ItemData, and rows where either field is null are skipped.
    ''' </summary>
    Function dic_LoadListFromListByComText(ByRef ListObj As Object, ByVal ComText As String, ByVal fText As String, Optional ByVal fData As String = "") As Boolean
        'Load listbox from database (SQL procedure) using list object
        'Modified(28.03.2008)
        On Error GoTo PROC_ERR
        Dim RS As Object = Nothing

        ListObj.Clear()

        If ComText.Length <= 0 Then Return False
        RS = GetDataByProc(ComText)

        If RS Is Nothing Then Return False
        If RS.State <> 1 Then Return False

        If RS.EOF And RS.BOF Then Return False

        ' The text-only branch returns on its own, so the ItemData loop below runs only when a
        ' data field name is given.
        If fData.Length <= 0 Then
            While Not RS.EOF
                '# Check On DbNull Values #
                If Not IsDBNull(RS.Fields(fText).value) Then

                    If Len(Trim$(RS.Fields(fText).Value)) > 0 Then
                        ListObj.AddItem(RS.Fields(fText).Value)
                    End If

                End If
                RS.MoveNext()
            End While
            Return True
        End If

        While Not RS.EOF

            '# Check On DbNull Values #
            If Not IsDBNull(RS.Fields(fData).value) And Not IsDBNull(RS.Fields(fText).value) Then

                If Len(Trim$(RS.Fields(fText).Value)) > 0 Then
                    ListObj.AddItem(RS.Fields(fText).Value)
                    ' NewIndex is read right after AddItem, so the data value is paired with the
                    ' entry just added.
                    ListObj.ItemData(ListObj.NewIndex) = RS.Fields(fData).Value
                End If

            End If

            RS.MoveNext()
        End While

        Return True

PROC_ERR:
        Err.Clear()
        Resume Next

    End Function

    ''' <summary>
    ''' Combines the list loading of dic_LoadListFromListByComText with the Filter and Sort handling
    ''' of the grid Ex loader, under Resume Next.
    ''' </summary>
    Function dic_LoadListFromListByComTextEx(ByRef ListObj As Object, ByVal ComText As String, ByVal fText As String, Optional ByVal fData As String = "", Optional ByVal sFilter As String = "", Optional ByVal sSort As String = "") As Boolean
        'Load listbox from database (SQL procedure) using list object
        Dim RS As Object = Nothing

        On Error Resume Next

        ListObj.Clear()

        If ComText.Length <= 0 Then Return False
        RS = GetDataByProc(ComText)

        If RS Is Nothing Then Return False
        If RS.State <> 1 Then Return False

        If RS.EOF And RS.BOF Then Return False

        If sFilter.Length > 0 Then RS.Filter = sFilter
        If sSort.Length > 0 Then RS.Sort = sSort

        RS.MoveFirst()

        If Len(fData) = 0 Then
            While Not RS.EOF
                '# Check On DbNull Values #
                If Not IsDBNull(RS.Fields(fText).value) Then

                    If Len(Trim$(RS.Fields(fText).Value)) > 0 Then
                        ListObj.AddItem(RS.Fields(fText).Value)
                    End If

                End If
                RS.MoveNext()
            End While
            Return True
        End If

        While Not RS.EOF

            '# Check On DbNull Values #
            If Not IsDBNull(RS.Fields(fData).value) And Not IsDBNull(RS.Fields(fText).value) Then

                If Len(Trim$(RS.Fields(fText).Value)) > 0 Then
                    ' Unlike the other loaders, the text is converted with CStr before being
                    ' added.
                    ListObj.AddItem(CStr(RS.Fields(fText).Value))
                    ListObj.ItemData(ListObj.NewIndex) = RS.Fields(fData).Value
                End If

            End If
            RS.MoveNext()
        End While

        Return True

    End Function

    ''' <summary>
    ''' Fills the grid value list from the cached recordset for DicKey, not from a procedure call.
    ''' DicKey is late bound, so it must expose a Length member, as a string does.
    ''' </summary>
    Function dic_LoadListFromGrid(ByRef GridCol As Object, ByVal DicKey As Object, ByVal fValue As String, ByVal fText As String) As Boolean
        'Load listbox from dictionary cache object using grid
        Dim RS As Object = Nothing

        On Error GoTo PROC_ERR

        GridCol.HasValueList = True
        GridCol.ValueList.Clear()

        ' An empty key returns False with the value list already cleared.
        If DicKey.Length <= 0 Then Return False
        RS = DicCol.dicGetRecordset(DicKey)

        If RS Is Nothing Then Return False
        If RS.State <> 1 Then Return False

        If RS.EOF And RS.BOF Then Return False

        While Not RS.EOF
            '# Check On DbNull Values #
            If Not IsDBNull(RS.Fields(fValue).value) And Not IsDBNull(RS.Fields(fText).value) Then
                If Len(Trim$(RS.Fields(fText).Value)) > 0 Then
                    GridCol.ValueList.Add(RS.Fields(fValue).Value, RS.Fields(fText).Value)
                End If
            End If

            RS.MoveNext()
        End While

        Return True

PROC_ERR:
        Err.Clear()
        Resume Next
    End Function

    ''' <summary>
    ''' Cached-recordset counterpart of dic_LoadListFromGridByComTextEx: same Filter, Sort and
    ''' MoveFirst steps, with all errors resumed at the next statement.
    ''' </summary>
    Function dic_LoadListFromGridEx(ByRef GridCol As Object, ByVal DicKey As Object, ByVal fValue As String, ByVal fText As String, Optional ByVal sFilter As String = "", Optional ByVal sSort As String = "") As Boolean
        'Load listbox from dictionary cache object using grid
        Dim RS As Object = Nothing

        On Error Resume Next

        GridCol.HasValueList = True
        GridCol.ValueList.Clear()

        If DicKey.Length <= 0 Then Return False
        RS = DicCol.dicGetRecordset(DicKey)

        If RS Is Nothing Then Return False
        If RS.State <> 1 Then Return False

        If RS.EOF And RS.BOF Then Return False

        If Len(sFilter) > 0 Then RS.Filter = sFilter
        If Len(sSort) > 0 Then RS.Sort = sSort

        RS.MoveFirst()

        While Not RS.EOF
            '# Check On DbNull Values #
            If Not IsDBNull(RS.Fields(fValue).value) And Not IsDBNull(RS.Fields(fText).value) Then
                If Len(Trim$(RS.Fields(fText).Value)) > 0 Then
                    GridCol.ValueList.Add(RS.Fields(fValue).Value, RS.Fields(fText).Value)
                End If
            End If

            RS.MoveNext()
        End While

        Return True

    End Function

    ''' <summary>
    ''' The recordset is fetched before the key length is tested, so an empty key still returns
    ''' False whatever dicGetRecordset produced.
    ''' </summary>
    Function dic_LoadListFromList(ByRef ListObj As Object, ByVal DicKey As Object, ByVal fText As String, Optional ByVal fData As String = "") As Boolean
        'Load listbox from dictionary cache object using list object
        Dim RS As Object = Nothing

        On Error Resume Next

        ListObj.Clear()

        RS = DicCol.dicGetRecordset(DicKey)

        If DicKey.Length <= 0 Then Return False

        If RS Is Nothing Then Return False
        If RS.State <> 1 Then Return False

        If RS.EOF And RS.BOF Then Return False

        If Len(fData) = 0 Then

            While Not RS.EOF
                '# Check On DbNull Values #
                If Not IsDBNull(RS.Fields(fText).value) Then

                    If Len(Trim$(RS.Fields(fText).Value)) > 0 Then
                        ListObj.AddItem(RS.Fields(fText).Value)
                    End If

                End If
                RS.MoveNext()
            End While
            Return True
        End If

        On Error GoTo PROC_ERR
        While Not RS.EOF
            '# Check On DbNull Values #
            If Not IsDBNull(RS.Fields(fData).value) And Not IsDBNull(RS.Fields(fText).value) Then

                If Len(Trim$(RS.Fields(fText).Value)) > 0 Then
                    ListObj.AddItem(RS.Fields(fText).Value)
                    ListObj.ItemData(ListObj.NewIndex) = RS.Fields(fData).Value
                End If

            End If
PROC_NEXT:
            RS.MoveNext()
        End While

        Return True

' In the loop over data rows every error resumes at PROC_NEXT, so a row whose fields fail to read
' is skipped and the loop carries on with the next record. Before that loop errors resume next.
PROC_ERR:
        Err.Clear()
        Resume PROC_NEXT

    End Function

    ''' <summary>
    ''' Cached-recordset loader with optional Filter and Sort; the text-only and text-plus-ItemData
    ''' paths match dic_LoadListFromList, with errors resumed at the next statement throughout.
    ''' </summary>
    Function dic_LoadListFromListEx(ByRef ListObj As Object, ByVal DicKey As Object, ByVal fText As String, Optional ByVal fData As String = "", Optional ByVal sFilter As String = "", Optional ByVal sSort As String = "") As Boolean
        'Load listbox from dictionary cache object using list object
        Dim RS As Object = Nothing
        On Error Resume Next

        ListObj.Clear()

        RS = DicCol.dicGetRecordset(DicKey)

        If DicKey.Length <= 0 Then Return False

        If RS Is Nothing Then Return False
        If RS.State <> 1 Then Return False

        If RS.EOF And RS.BOF Then Return False

        If Len(sFilter) > 0 Then RS.Filter = sFilter
        If Len(sSort) > 0 Then RS.Sort = sSort

        ' Repositions at the first row of the filtered and sorted view so neither loop starts part
        ' way through.
        RS.MoveFirst()

        If Len(fData) = 0 Then

            While Not RS.EOF
                '# Check On DbNull Values #
                If Not IsDBNull(RS.Fields(fText).value) Then

                    If Len(Trim$(RS.Fields(fText).Value)) > 0 Then
                        ListObj.AddItem(RS.Fields(fText).Value)
                    End If

                End If
                RS.MoveNext()
            End While
            Return True
        End If

        While Not RS.EOF
            '# Check On DbNull Values #
            If Not IsDBNull(RS.Fields(fData).value) And Not IsDBNull(RS.Fields(fText).value) Then

                If Len(Trim$(RS.Fields(fText).Value)) > 0 Then
                    ListObj.AddItem(RS.Fields(fText).Value)
                    ListObj.ItemData(ListObj.NewIndex) = RS.Fields(fData).Value
                End If

            End If
            RS.MoveNext()
        End While

        Return True

    End Function

    ''' <summary>
    ''' ObjKey and ObjIndex are passed ByRef, so any change dicGetDicObject makes to them reaches
    ''' the caller.
    ''' </summary>
    Function dic_GetDictionaryObject(ByVal BaseKey As Object, ByRef ObjKey As Object, ByRef ObjIndex As Integer) As DictionaryObject
        Return DicCol.dicGetDicObject(BaseKey, ObjKey, ObjIndex)
    End Function

    Function dic_RemoveDictionaryObject(ByVal BaseKey As Object, ByVal ObjKey As Object) As Boolean
        Return DicCol.dicRemoveDicObject(BaseKey, ObjKey)
    End Function

    Function dic_ClearDictionaryObject(ByVal BaseKey As Object) As Boolean
        Return DicCol.dicClearDicObject(BaseKey)
    End Function

    ''' <summary>
    ''' An empty filter takes the whole cached context; otherwise dicGetContextByFlt narrows it
    ''' first. Either result is copied into a helper array for the client.
    ''' </summary>
    Function dic_GetDicArrByFilter(ByVal DicKey As Object, ByVal FilterStr As String) As Object
        'Return any dictionary cache object to External OLE Client by filter
        Dim vDicArr As Object
        Dim vDic As Object
        Dim VBar As Object = Nothing
        Dim xi As Integer
        Dim yi As Integer
        On Error Resume Next

        If FilterStr.Length = 0 Then
            'No filter
            vDic = DicCol.dicGetContext(DicKey)
        Else
            'By filter
            vDic = DicCol.dicGetContextByFlt(DicKey, FilterStr)
        End If

        ' Returns before the COM helper is created when there is nothing to copy.
        If IsNothing(vDic) Then Return Nothing

        ' The helper object is created by its ProgID on each call. Its GetDoubleArray receives the
        ' source's two upper bounds, so the target has the same shape.
        VBar = CreateObject("DMWrappers.DMOLELib")

        vDicArr = VBar.GetDoubleArray(UBound(vDic, 1), UBound(vDic, 2))

        ' The outer loop walks dimension 2 and the inner loop dimension 1: upper bounds 2 and 4
        ' copy 3 × 5 = 15 elements.
        For yi = 0 To UBound(vDic, 2)
            For xi = 0 To UBound(vDic, 1)
                vDicArr(xi, yi) = vDic(xi, yi)
            Next xi
        Next yi

        Return vDicArr
    End Function

    ''' <summary>
    ''' ParList is handed to dicGetAnyArray as one array together with the filter and sort strings.
    ''' The result is copied the same way as in dic_GetDicArrByFilter.
    ''' </summary>
    Function dic_GetAnyArray(ByVal DicKey As Object, ByVal FilterStr As String, ByVal SortStr As String, ByVal ParamArray ParList() As Object) As Object
        'Return any dictionary cache object to External OLE Client by filter
        Dim vDicArr As Object
        Dim vDic As Object
        Dim VBar As Object = Nothing
        Dim xi As Integer
        Dim yi As Integer
        On Error Resume Next

        vDic = DicCol.dicGetAnyArray(DicKey, FilterStr, SortStr, ParList)

        If IsNothing(vDic) Then Return Nothing

        VBar = CreateObject("DMWrappers.DMOLELib")

        vDicArr = VBar.GetDoubleArray(UBound(vDic, 1), UBound(vDic, 2))

        For yi = 0 To UBound(vDic, 2)
            For xi = 0 To UBound(vDic, 1)
                vDicArr(xi, yi) = vDic(xi, yi)
            Next xi
        Next yi

        Return vDicArr
    End Function

    ''' <summary>
    ''' Picks the filtered or unfiltered cached recordset. When none is found, a new open recordset
    ''' with one integer field named "None" and no rows is returned, so the client always receives a
    ''' recordset object.
    ''' </summary>
    Function dic_GetDicRecByFilter(ByVal DicKey As Object, ByVal FilterStr As String) As Object
        'Return any dictionary cache recordset object to External OLE Client by filter
        Dim rsObj As Object
        Dim rsTarget As Object
        On Error Resume Next

        If FilterStr.Length = 0 Then
            'No filter
            rsObj = DicCol.dicGetRecordset(DicKey)
        Else
            'By filter
            rsObj = DicCol.dicGetRecordsetByFlt(DicKey, FilterStr)
        End If

        If IsNothing(rsObj) Then

            rsTarget = CreateObject("ADODB.Recordset")
            rsTarget.Fields.Append("None", adCodes.adInteger)
            rsTarget.Open()

            Return rsTarget
        Else
            Return rsObj
        End If

    End Function

    ''' <summary>
    ''' Passing no key clears every dictionary through dicClear(); passing a key clears only that
    ''' one.
    ''' </summary>
    Function dic_CloseDic(Optional ByVal DicKey As Object = Nothing) As Boolean
        'Close all dictionaries
        If IsNothing(DicKey) Then
            Return DicCol.dicClear()
        End If
        Return DicCol.dicClear(DicKey)
    End Function

    ''' <summary>
    ''' Without a key, DicCol.InitSync is called in place of a per-key refresh; with a key, only
    ''' that dictionary goes through dicRefresh.
    ''' </summary>
    Function dic_RefreshDic(Optional ByVal DicKey As Object = Nothing) As Boolean
        'explicit Refresh Dictionary
        If IsNothing(DicKey) Then
            Return DicCol.InitSync()
        End If
        Return DicCol.dicRefresh(DicKey)
    End Function

    ''' <summary>
    ''' Copies three columns per row from dicGetListOfDic into a helper array.
    ''' </summary>
    Function dic_GetListDictionary() As Object
        'Return list of dictionaries to External OLE Client
        'Modifide(29.03.2005)
        Dim VBar As Object
        Dim vDicArr As Object
        Dim xi As Integer

        On Error GoTo PROC_ERR

        VBar = CreateObject("DMWrappers.DMOLELib")
        vDicArr = DicCol.dicGetListOfDic()

        If IsNothing(vDicArr) Then Return Nothing

        Dim vList As Object = VBar.GetDoubleArray(UBound(vDicArr, 1), UBound(vDicArr, 2))
        ' The function value is set to the same array reference before the loop, so rows written
        ' into vList afterwards are part of the result.
        dic_GetListDictionary = vList

        For xi = 0 To UBound(vDicArr, 2)
            vList(0, xi) = vDicArr(0, xi)
            vList(1, xi) = vDicArr(1, xi)
            vList(2, xi) = vDicArr(2, xi)
        Next xi

        Exit Function

PROC_ERR:
        ' Each error is written to the log with its number and description, then execution resumes
        ' at the next statement, so a failing row does not end the copy.
        ConnectSQL.StoreErrorToLog(Err.Number, "Error Retrieve List Of Dictionary (Varriant Array)." & vbNewLine & Err.Description)
        Err.Clear()
        Resume Next

    End Function

    Function dic_GetDictionaryCount() As Integer
        'Return count of dictionaries
        dic_GetDictionaryCount = DicCol.dicGetDictionaryCount()
    End Function

    ''' <summary>
    ''' Same empty "None" recordset fallback as dic_GetDicRecByFilter, but always unfiltered.
    ''' </summary>
    Function dic_GetDictionaryRec(ByVal DicKey As Object) As Object
        'Return any dictionary cache recordset object to External OLE Client
        On Error Resume Next
        Dim rsObj As Object
        Dim rsTarget As Object

        rsObj = DicCol.dicGetRecordset(DicKey)

        If IsNothing(rsObj) Then

            rsTarget = CreateObject("ADODB.Recordset")
            rsTarget.Fields.Append("None", adCodes.adInteger)
            rsTarget.Open()

            Return rsTarget
        Else
            Return rsObj
        End If

    End Function

    ''' <summary>
    ''' Unfiltered form of dic_GetDicArrByFilter: copies the whole cached context for DicKey into a
    ''' helper array, or returns Nothing when there is none.
    ''' </summary>
    Function dic_GetDictionary(ByVal DicKey As Object) As Object
        'Return any dictionary cache object to External OLE Client
        'Modifide(29.03.2005)
        On Error Resume Next
        Dim vDicArr As Object
        Dim vDic As Object
        Dim VBar As Object
        Dim xi As Integer
        Dim yi As Integer


        vDic = DicCol.dicGetContext(DicKey)
        If IsNothing(vDic) Then Return Nothing

        VBar = CreateObject("DMWrappers.DMOLELib")
        vDicArr = VBar.GetDoubleArray(UBound(vDic, 1), UBound(vDic, 2))

        For yi = 0 To UBound(vDic, 2)
            For xi = 0 To UBound(vDic, 1)
                vDicArr(xi, yi) = vDic(xi, yi)
            Next xi
        Next yi

        Return vDicArr

    End Function

    ''' <summary>
    ''' Behaves the same as dic_CloseDic: no key clears every dictionary, a key clears one.
    ''' </summary>
    Function dic_UnloadDictionary(Optional ByVal DicKey As Object = Nothing) As Boolean
        'Unload any dictionary cache object from External OLE Client
        'Modifide(29.03.2005)
        If IsNothing(DicKey) Then
            Return DicCol.dicClear()
        Else
            Return DicCol.dicClear(DicKey)
        End If


    End Function

    ''' <summary>
    ''' The field description comes back from dicGetFieldInfo unchanged and is marshalled to COM as
    ''' a VARIANT.
    ''' </summary>
    Function dic_GetFieldType(ByVal DicKey As Object, ByVal FieldKey As Object) As <MarshalAs(UnmanagedType.Struct)> Object
        'Variant array = (Name=[String], Converted=[bool], CType=[String])
        Return DicCol.dicGetFieldInfo(DicKey, FieldKey)
    End Function

    ''' <summary>
    ''' Either Nothing return is logged with the dictionary key first. Under Resume Next, Err.Number
    ''' in the second message still holds the last error swallowed before it, such as one from
    ''' GetDoubleArray.
    ''' </summary>
    Function dic_GetAllFieldType(ByVal DicKey As Object) As Object
        'Variant array = (Name=[String], Converted=[bool], CType=[String])
        On Error Resume Next
        Dim VBar As Object

        Dim FldArr As Object
        Dim arrResult As Object

        Dim xi As Integer

        VBar = CreateObject("DMWrappers.DMOLELib")

        FldArr = DicCol.dicGetAllFieldInfo(DicKey)
        If IsNothing(FldArr) Then
            ConnectSQL.StoreMessageToLog("[DictionaryClass.dic_GetAllFieldType] DicCol.dicGetAllFieldInfo return nothing. " & "Dictionary key [" & DicKey & "].")
            Return Nothing
        End If


        arrResult = VBar.GetDoubleArray(UBound(FldArr, 1), UBound(FldArr, 2))

        If arrResult Is Nothing Then
            ConnectSQL.StoreMessageToLog("[DictionaryClass.dic_GetAllFieldType] GetDoubleArray return nothing. " & "Dictionary key [" & DicKey & "]." & " Error number = " & Err.Number & ".")
            Return Nothing
        End If


        ' Only columns 0 to 2 are copied for each field, matching the three-part name, converted
        ' flag and type description.
        For xi = 0 To UBound(FldArr, 2)
            arrResult(0, xi) = FldArr(0, xi)
            arrResult(1, xi) = FldArr(1, xi)
            arrResult(2, xi) = FldArr(2, xi)
        Next xi

        Return arrResult

    End Function

    ''' <summary>
    ''' Errors from mdEndWork are swallowed, so ending work never raises to the COM client.
    ''' </summary>
    Sub dic_EndWork()
        'End work
        On Error Resume Next
        mdEndWork()

    End Sub
End Class
