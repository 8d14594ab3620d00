' Wraps one view of a dictionary's data as a COM-visible object that keeps its own clone of a
' recordset, taken either from a parent SingleDic or from a recordset passed in, together with a
' field-information array. InitObject must run first to fill the clone. Refresh later replaces the
' clone, reapplies the stored filter and sort, and raises Change. The properties and Move methods
' read values from the clone and move its cursor. The list-loading and array methods walk a second
' clone, so the caller's current row is left where it was. Errors are caught in place rather than
' raised: most members log them through ConnectSQL.StoreErrorToLog and copy the number,
' description and source into vLastError.
Imports System.Runtime.InteropServices

''' <summary>
''' The three fixed identifiers give the COM class, its default interface and its event interface a
''' stable identity, so COM clients keep binding to the same class and interfaces across builds.
''' </summary>
<ComClass(DictionaryObject.ClassId, DictionaryObject.InterfaceId, DictionaryObject.EventsId)> _
Public Class DictionaryObject
    Public Const ClassId As String = "B0F5421C-A1B0-463E-88D2-02CF0871FE23"
    Public Const InterfaceId As String = "E84CA699-F210-413F-8305-22D915132EF4"
    Public Const EventsId As String = "BE284A66-C59D-4ABC-801D-BF6B21C08026"
    ''' <summary>
    ''' Only Refresh raises this event, after a successful reload; changes to the filter or sort and
    ''' navigation do not raise it.
    ''' </summary>
    Public Event Change()

    ''' <summary>
    ''' vKey and vIndex only identify this object in log messages and through ObjectKey and
    ''' ObjectIndex.
    ''' </summary>
    Private vKey As String
    Private vIndex As Integer
    ''' <summary>
    ''' This is the object's private clone; every read and move below works on its cursor.
    ''' </summary>
    Private vRecordset As Object
    ''' <summary>
    ''' vSort and vFilter hold the values read back from the recordset, not the raw strings the
    ''' caller passed in.
    ''' </summary>
    Private vSort As String
    Private vLastError As dicError
    Private vFilter As String
    ''' <summary>
    ''' vParent is set only when the object is built from a parent, so it stays Nothing for objects
    ''' built from a recordset passed in as InRec.
    ''' </summary>
    Private vParent As SingleDic
    ''' <summary>
    ''' Row 1 of this array holds the field names that Value uses to turn a numeric key into a name.
    ''' </summary>
    Private vFieldsArray As Object


    ''' <summary>
    ''' When OParent is Nothing, InRec must be supplied; if it is also Nothing, the Clone call fails
    ''' and the function logs the error and returns False.
    ''' </summary>
    Friend Function InitObject(ByVal OKey As String, ByVal OIndex As Integer, ByRef OParent As Object, Optional ByRef InRec As Object = Nothing, Optional ByVal FieldsArray As Object = Nothing) As Boolean
        On Error GoTo errInit
        vKey = OKey
        vIndex = OIndex
        If OParent Is Nothing Then
            vRecordset = InRec.Clone()
            vFieldsArray = FieldsArray
        Else
            vParent = OParent
            ' Each object gets its own clone, with its own cursor, filter and sort, so several
            ' objects over the same parent data can navigate independently.
            vRecordset = vParent.GetRecordset().Clone()
            vFieldsArray = vParent.GetAllFieldInfo()
        End If
        ' No filter or sort is applied here; both start empty until they are set through the
        ' properties or reapplied by Refresh.
        Return (True)

errInit:
        vLastError.dicErrNumber = Err.Number
        vLastError.dicErrDescription = Err.Description
        vLastError.dicErrSource = Err.Source
        vLastError.dicErrState = ""
        vLastError.dicNativeError = CStr(0)
        ConnectSQL.StoreErrorToLog(Err.Number, "[Dealing Dictionary] Error Init Directory Object. Directory Index [" & CStr(OIndex) & "] Directory Object [" & OKey & "]." & vbCrLf & Err.Description)
        Err.Clear()
        Return (False)
    End Function
    Friend Function Refresh(ByRef OParent As Object, Optional ByRef InRec As Object = Nothing, Optional ByVal FieldsArray As Object = Nothing) As Boolean
        On Error GoTo errRef
        ' The source is chosen the same way as in InitObject, and it replaces the previous clone
        ' and field array.
        If OParent Is Nothing Then
            vRecordset = InRec.Clone()
            vFieldsArray = FieldsArray
        Else
            vParent = OParent
            vRecordset = vParent.GetRecordset().Clone()
            vFieldsArray = vParent.GetAllFieldInfo()
        End If
        ' Reapplies the filter and sort chosen before the reload to the new clone, so those
        ' settings survive the reload.
        ApplyFilterSort()
        ' A failure in the reload jumps to errRef, so Change is raised only when the reload
        ' succeeded.
        RaiseEvent Change()
        Return (True)

errRef:
        vLastError.dicErrNumber = Err.Number
        vLastError.dicErrDescription = Err.Description
        vLastError.dicErrSource = Err.Source
        vLastError.dicErrState = ""
        vLastError.dicNativeError = CStr(0)
        ConnectSQL.StoreErrorToLog(Err.Number, "[Dealing Dictionary] Error Refresh Directory Object. Directory Index [" & CStr(vIndex) & "] Directory Object [" & vKey & "]." & vbCrLf & Err.Description)
        Err.Clear()
        Return (False)
    End Function

    ''' <summary>
    ''' Each step that fails is logged and skipped through Resume Next, so a bad filter does not
    ''' stop the sort from being applied; sStep names the failing step in the log.
    ''' </summary>
    Private Sub ApplyFilterSort()
        On Error GoTo errSet
        Dim sStep As String

        sStep = "Filter"
        ' A stored filter of "0" is treated as no filter and is cleared to an empty string before
        ' it is applied.
        If vFilter = "0" Then
            vFilter = ""
        End If
        vRecordset.Filter = vFilter
        ' If the assignment above failed, execution resumes here and vFilter takes whatever filter
        ' the recordset still holds, which is how the rejected filter is discarded.
        vFilter = vRecordset.Filter
        sStep = "Sorting"
        vRecordset.Sort = vSort
        ' In the same way, a rejected sort leaves vSort equal to the sort the recordset actually
        ' kept.
        vSort = vRecordset.Sort


        Exit Sub
errSet:
        vLastError.dicErrNumber = Err.Number
        vLastError.dicErrDescription = Err.Description
        vLastError.dicErrSource = Err.Source
        vLastError.dicErrState = ""
        vLastError.dicNativeError = CStr(0)
        ConnectSQL.StoreErrorToLog(Err.Number, "[Dealing Dictionary] Error Apply " & sStep & " Directory Object. Directory Index [" & CStr(vIndex) & "] Directory Object [" & vKey & "]. " & sStep & " Discarded." & vbCrLf & Err.Description)
        Err.Clear()
        Resume Next
    End Sub

    Public ReadOnly Property ObjectKey() As String
        Get
            Return (vKey)
        End Get
    End Property
    Public ReadOnly Property ObjectIndex() As Integer
        Get
            Return (vIndex)
        End Get
    End Property
    ''' <summary>
    ''' Holds the most recent failure from any member; nothing clears it on success, so it can
    ''' describe an older error.
    ''' </summary>
    Public ReadOnly Property LastError() As <MarshalAs(UnmanagedType.Struct)> Object
        Get
            Return (vLastError)
        End Get
    End Property
    ''' <summary>
    ''' Returns the internal clone itself, so filtering or moving through it changes this object's
    ''' own state.
    ''' </summary>
    Public ReadOnly Property IntRecordset() As Object
        Get
            Return (vRecordset)
        End Get
    End Property
    ''' <summary>
    ''' A numeric key is a 1-based column into row 1 of vFieldsArray; for example, Value(3) reads
    ''' the name at vFieldsArray(1, 2) and then that field of the current row. Any other key is used
    ''' directly as the field name.
    ''' </summary>
    Public ReadOnly Property Value(ByVal ParamKey As Object) As Object
        Get
            ' Because errors resume here, an index out of range leaves StrKey empty, and the
            ' property returns Nothing without writing to the log.
            On Error Resume Next
            Dim StrKey As String
            If IsNumeric(ParamKey) Then
                StrKey = vFieldsArray(1, ParamKey - 1)
            Else
                StrKey = ParamKey
            End If
            If Len(StrKey) = 0 Then
                Value = Nothing
            Else
                ' Only a failure reading the field itself is logged and recorded.
                On Error GoTo errGetValueFromKey
                Value = vRecordset.Fields(StrKey).Value
                Exit Property
errGetValueFromKey:
                vLastError.dicErrNumber = Err.Number
                vLastError.dicErrDescription = Err.Description
                vLastError.dicErrSource = Err.Source
                vLastError.dicErrState = ""
                vLastError.dicNativeError = CStr(0)
                ConnectSQL.StoreErrorToLog(Err.Number, "[Dealing Dictionary] Error Get Value From Key. Field Key [" & ParamKey & "] Directory Object [" & vKey & "]." & vbCrLf & Err.Description)
                Err.Clear()
                Value = Nothing
            End If

        End Get
    End Property

    Public Property Filter() As String
        Get
            Filter = vFilter
        End Get
        Set(ByVal Value As String)
            On Error GoTo errSet
            ' If the recordset rejects the value, the handler logs it and resumes at the
            ' read-back, so vFilter still matches the filter the recordset actually holds.
            vRecordset.Filter = Value
            vFilter = vRecordset.Filter
            Exit Property
errSet:
            vLastError.dicErrNumber = Err.Number
            vLastError.dicErrDescription = Err.Description
            vLastError.dicErrSource = Err.Source
            vLastError.dicErrState = ""
            vLastError.dicNativeError = CStr(0)
            ConnectSQL.StoreErrorToLog(Err.Number, "Error Apply New filter. Directory Object [" & vKey & "]." & vbCrLf & Err.Description)
            Resume Next
        End Set
    End Property
    Public Property SortOrder() As String
        Get
            SortOrder = vSort
        End Get
        Set(ByVal Value As String)
            On Error GoTo errSet
            ' A rejected sort order is handled the same way, and vSort keeps the order the
            ' recordset actually holds.
            vRecordset.Sort = Value
            vSort = vRecordset.Sort
            Exit Property
errSet:
            vLastError.dicErrNumber = Err.Number
            vLastError.dicErrDescription = Err.Description
            vLastError.dicErrSource = Err.Source
            vLastError.dicErrState = ""
            vLastError.dicNativeError = CStr(0)
            ConnectSQL.StoreErrorToLog(Err.Number, "Error Apply New Sort Order. Directory Object [" & vKey & "]." & vbCrLf & Err.Description)
            Resume Next
        End Set
    End Property

    Public ReadOnly Property Count(Optional ByVal FieldKey As Object = Nothing) As Integer
        Get
            On Error GoTo errGetCount
            ' Counts the rows of the clone. On error the handler resumes at Exit Property, so the
            ' property returns its default of 0.
            Count = vRecordset.RecordCount
            Exit Property
errGetCount:
            vLastError.dicErrNumber = Err.Number
            vLastError.dicErrDescription = Err.Description
            vLastError.dicErrSource = Err.Source
            vLastError.dicErrState = ""
            vLastError.dicNativeError = CStr(0)
            ConnectSQL.StoreErrorToLog(Err.Number, "Error Get Row Count. Directory Object [" & vKey & "]." & vbCrLf & Err.Description)
            Resume Next
        End Get
    End Property
    ''' <summary>
    ''' The getter returns the 1-based row number, -2 before the first row, -3 past the last row,
    ''' and -1 after a logged error.
    ''' </summary>
    Public Property Position() As Integer
        Get
            On Error GoTo errGetPosition
            If vRecordset.BOF Then Return (-2)
            If vRecordset.EOF Then Return (-3)
            Position = vRecordset.AbsolutePosition
            Exit Property
errGetPosition:
            vLastError.dicErrNumber = Err.Number
            vLastError.dicErrDescription = Err.Description
            vLastError.dicErrSource = Err.Source
            vLastError.dicErrState = ""
            vLastError.dicNativeError = CStr(0)
            ConnectSQL.StoreErrorToLog(Err.Number, "Error Get Row Position. Directory Object [" & vKey & "]." & vbCrLf & Err.Description)
            Position = -1
            Resume Next
        End Get
        Set(ByVal Value As Integer)
            On Error GoTo errSetPosition
            ' Out-of-range values are clamped; with 10 rows, Position = 15 lands on row 10 and
            ' Position = 0 lands on row 1.
            If Value > vRecordset.RecordCount Then
                vRecordset.MoveLast()
                Exit Property
            ElseIf Value < 1 Then
                vRecordset.MoveFirst()
                Exit Property
            End If

            vRecordset.AbsolutePosition = Value
            Exit Property
errSetPosition:
            vLastError.dicErrNumber = Err.Number
            vLastError.dicErrDescription = Err.Description
            vLastError.dicErrSource = Err.Source
            vLastError.dicErrState = ""
            vLastError.dicNativeError = CStr(0)
            ConnectSQL.StoreErrorToLog(Err.Number, "Error Set Row Position. Directory Object [" & vKey & "]." & vbCrLf & Err.Description)
        End Set
    End Property

    ''' <summary>
    ''' GridCol must expose HasValueList and ValueList. The list is cleared before the checks, so a
    ''' False result still leaves the grid column with an empty list.
    ''' </summary>
    Public Function LoadListFromGrid(ByRef GridCol As Object, ByVal fValue As String, ByVal fText As String) As Boolean
        On Error GoTo errDoit
        GridCol.HasValueList = True
        GridCol.ValueList.Clear()
        If vRecordset Is Nothing Then Return (False)
        ' The rows are read only from an open recordset that has at least one row.
        If vRecordset.State <> 1 Then Return (False)
        If vRecordset.EOF And vRecordset.BOF Then Return (False)
        Dim rsTmp As Object
        ' The filter and sort are copied onto a second clone, so the list shows the same rows in
        ' the same order without moving this object's cursor.
        rsTmp = vRecordset.Clone
        rsTmp.Filter = vRecordset.Filter
        rsTmp.Sort = vRecordset.Sort
        rsTmp.MoveFirst()
        Do While Not rsTmp.EOF
            ' Rows where either field is null, or where the text is blank after trimming, are
            ' skipped; the value field is added first and the text second.
            If Not IsDBNull(rsTmp.Fields(fValue).Value) And Not IsDBNull(rsTmp.Fields(fText).Value) Then
                If Len(Trim(rsTmp.Fields(fText).Value)) > 0 Then
                    GridCol.ValueList.Add(rsTmp.Fields(fValue).Value, rsTmp.Fields(fText).Value)
                End If
            End If
            rsTmp.MoveNext()
        Loop
        rsTmp = Nothing
        Return (True)
errDoit:
        ' Errors are cleared and execution resumes at the next statement, so the result can still
        ' be True when some rows were not added.
        Err.Clear()
        Resume Next
    End Function
    ''' <summary>
    ''' Fills a list control through Clear, AddItem, ItemData and NewIndex, walking a second clone
    ''' in the same way as LoadListFromGrid.
    ''' </summary>
    Public Function LoadListFromList(ByRef ListObj As Object, ByVal fText As String, Optional ByVal fData As String = "") As Boolean
        On Error GoTo errDo
        ListObj.Clear()
        If vRecordset Is Nothing Then Return (False)
        If vRecordset.State <> 1 Then Return (False)
        If vRecordset.EOF And vRecordset.BOF Then Return (False)
        Dim rsTmp As Object
        rsTmp = vRecordset.Clone
        rsTmp.Filter = vRecordset.Filter
        rsTmp.Sort = vRecordset.Sort
        rsTmp.MoveFirst()
        If Len(fData) = 0 Then
            Do While Not rsTmp.EOF
                If Not IsDBNull(rsTmp.Fields(fText).Value) Then
                    If Len(Trim(rsTmp.Fields(fText).Value)) > 0 Then
                        ListObj.AddItem(rsTmp.Fields(fText).Value)
                    End If
                End If
                rsTmp.MoveNext()
            Loop
        Else
            Do While Not rsTmp.EOF
                If Not IsDBNull(rsTmp.Fields(fData).Value) And Not IsDBNull(rsTmp.Fields(fText).Value) Then
                    If Len(Trim(rsTmp.Fields(fText).Value)) > 0 Then
                        ListObj.AddItem(rsTmp.Fields(fText).Value)
                        ' NewIndex is the index of the item just added, so each item's data value
                        ' is stored against that item.
                        ListObj.ItemData(ListObj.NewIndex) = rsTmp.Fields(fData).Value
                    End If
                End If
                rsTmp.MoveNext()
            Loop

        End If
        rsTmp = Nothing
        Return (True)
errDo:
        Err.Clear()
        Resume Next
    End Function
    ''' <summary>
    ''' Builds a 2-D array indexed first by position in ParList and then by 0-based row. For
    ''' example, with fields "A" and "B" over 3 rows, the bounds are (1, 2) and ArrValues(1, 2)
    ''' holds field B of the third row. A call with no field keys returns Nothing.
    ''' </summary>
    Public Function GetAnyArray(ByVal ParamArray ParList() As Object) As Object
        Dim ArrValues As Object = Nothing
        On Error GoTo errCPT
        Dim i As Integer, rsTmp As Object

        If UBound(ParList) < 0 Then Return (Nothing)
        If vRecordset Is Nothing Then Return (Nothing)
        If vRecordset.State <> 1 Then Return (Nothing)
        If vRecordset.EOF And vRecordset.BOF Then Return (Nothing)

        rsTmp = vRecordset.Clone
        rsTmp.Filter = vRecordset.Filter
        rsTmp.Sort = vRecordset.Sort
        rsTmp.MoveFirst()
        Dim tmpClass As Object

        tmpClass = CreateObject("DMWrappers.DMOLELib")
        ' From here on, a failure in any single cell is skipped silently; only errors before this
        ' line, such as the clone or CreateObject, reach errCPT and return Nothing.
        On Error Resume Next
        ArrValues = tmpClass.GetDoubleArray(UBound(ParList), rsTmp.RecordCount - 1)
        Do While Not rsTmp.EOF
            For i = 0 To UBound(ParList)
                ' AbsolutePosition is 1-based, so subtracting 1 gives the 0-based row index that
                ' fits the bound passed above.
                ArrValues(i, rsTmp.AbsolutePosition - 1) = rsTmp.Fields(ParList(i)).Value
            Next
            rsTmp.MoveNext()
        Loop

        Return (ArrValues)
errCPT:
        ' The null-conditional is needed because an object built from InRec has no parent.
        ConnectSQL.StoreErrorToLog(Err.Number, "Error Get Variant Array By List Of Fields. Dictionary Key [" & vParent?.DirectoryName & "]. Dictionary Object [" & vKey & "]." & vbCrLf & Err.Description)
        Err.Clear()
        Return (Nothing)
    End Function

    'Navigation only to this object
    Public Function Move(ByVal RowCount As Integer, Optional ByVal FieldKey As Object = Nothing) As Boolean
        On Error GoTo errMove
        ' A relative move that would leave the rows stops at the first or last row. From row 8 of
        ' 10, Move(5) lands on row 10. Before the first row counts as row 0, past the last as 11.
        Dim Pos As Integer = vRecordset.AbsolutePosition
        If vRecordset.BOF Then Pos = 0
        If vRecordset.EOF Then Pos = vRecordset.RecordCount + 1
        If Pos + RowCount > vRecordset.RecordCount Then
            vRecordset.MoveLast()
            Return (True)
        End If
        If Pos + RowCount < 1 Then
            vRecordset.MoveFirst()
            Return (True)
        End If
        ' A plain relative move is reached only when the target row lies between 1 and
        ' RecordCount.
        vRecordset.Move(RowCount)
        Return (True)
errMove:
        vLastError.dicErrNumber = Err.Number
        vLastError.dicErrDescription = Err.Description
        vLastError.dicErrSource = Err.Source
        vLastError.dicErrState = ""
        vLastError.dicNativeError = CStr(0)
        ConnectSQL.StoreErrorToLog(Err.Number, "Error Move To Row Position. Row Position " & CStr(RowCount) & ". Directory Object [" & vKey & "]." & vbCrLf & Err.Description)
        Return (False)
    End Function
    Public Function MoveFirst(Optional ByVal FieldKey As Object = Nothing) As Boolean
        On Error GoTo errMoveFirst
        vRecordset.MoveFirst()
        Return (True)
errMoveFirst:
        vLastError.dicErrNumber = Err.Number
        vLastError.dicErrDescription = Err.Description
        vLastError.dicErrSource = Err.Source
        vLastError.dicErrState = ""
        vLastError.dicNativeError = CStr(0)
        ConnectSQL.StoreErrorToLog(Err.Number, "Error Move To First Row. Directory Object [" & vKey & "]." & vbCrLf & Err.Description)
        Return (False)
    End Function
    Public Function MoveLast(Optional ByVal FieldKey As Object = Nothing) As Boolean
        On Error GoTo errMoveLast
        vRecordset.MoveLast()
        Return (True)
errMoveLast:
        vLastError.dicErrNumber = Err.Number
        vLastError.dicErrDescription = Err.Description
        vLastError.dicErrSource = Err.Source
        vLastError.dicErrState = ""
        vLastError.dicNativeError = CStr(0)
        ConnectSQL.StoreErrorToLog(Err.Number, "Error Move To Last Row. Directory Object [" & vKey & "]." & vbCrLf & Err.Description)
        Return (False)
    End Function
    Public Function MoveNext(Optional ByVal FieldKey As Object = Nothing) As Boolean
        On Error GoTo errMoveNext
        ' MoveNext returns False when the cursor is already past the end or has just stepped off
        ' the last row, so a loop written as Do While MoveNext() stops with the cursor past the
        ' end.
        If vRecordset.EOF Then Return (False)

        vRecordset.MoveNext()
        If vRecordset.EOF Then Return (False)
        Return (True)
errMoveNext:
        vLastError.dicErrNumber = Err.Number
        vLastError.dicErrDescription = Err.Description
        vLastError.dicErrSource = Err.Source
        vLastError.dicErrState = ""
        vLastError.dicNativeError = CStr(0)
        ConnectSQL.StoreErrorToLog(Err.Number, "Error Move To Next Row. Directory Object [" & vKey & "]." & vbCrLf & Err.Description)
        Return (False)
    End Function
    Public Function MovePrevious(Optional ByVal FieldKey As Object = Nothing) As Boolean
        On Error GoTo errMovePrevious

        ' MovePrevious mirrors MoveNext: it returns False at or on reaching the position before
        ' the first row.
        If vRecordset.BOF Then Return (False)

        vRecordset.MovePrevious()
        If vRecordset.BOF Then Return (False)
        Return (True)
errMovePrevious:
        vLastError.dicErrNumber = Err.Number
        vLastError.dicErrDescription = Err.Description
        vLastError.dicErrSource = Err.Source
        vLastError.dicErrState = ""
        vLastError.dicNativeError = CStr(0)
        ConnectSQL.StoreErrorToLog(Err.Number, "Error Move To Previous Row. Directory Object [" & vKey & "]." & vbCrLf & Err.Description)
        Return (False)
    End Function

End Class
