' Holds a named value that either stands alone or is bound to an entry in a shared dictionary of
' ValueBase objects keyed by name. When bound and marked default, Value reads through to the
' shared entry. Assigning Value stores a local copy and clears the default flag, so later reads
' ignore the shared entry. DefaultValue reads and writes the shared entry itself and refuses
' writes for names in ReadOnlyKeys.
Imports VB = Microsoft.VisualBasic


Friend Class ParameterBase(Of T)

#Region "Properties"

    Private pValue As T
    Private pName As String
    Private isReadOnly As Boolean = False

    Public ReadOnly Property Name() As String
        Get
            Return pName
        End Get
    End Property

    ''' <summary>
    ''' True means Value reads from the shared dictionary entry rather than from pValue.
    ''' </summary>
    Private pDefault As Boolean = True
    Private pCollection As Dictionary(Of String, Object) = Nothing

    Public Property Value() As T
        Get
            If IsNothing(pCollection) Then
                Return pValue
            Else
                If pDefault Then
                    ' The dictionary constructors ensure the key exists, so this lookup finds the
                    ' entry that was found or added there.
                    Return CType(pCollection.Item(pName).Value, T)
                Else
                    Return pValue
                End If
            End If
        End Get
        Set(ByVal mValue As T)
            pValue = mValue
            pDefault = False
        End Set
    End Property

    Public Property IsDefault As Boolean
        Get
            Return pDefault
        End Get
        Set(ByVal value As Boolean)
            pDefault = value
        End Set
    End Property

    Public Property DefaultValue() As T
        Get
            If IsNothing(pCollection) Then
                ' An unbound parameter has no shared default, so the default of T is returned.
                Return CType(Nothing, T)
            Else
                Return CType(pCollection.Item(pName).Value, T)
            End If
        End Get
        Set(ByVal value As T)
            If Not IsNothing(pCollection) Then
                If isReadOnly Then
                    ' Russian cultures get the Russian message; any other culture falls through to
                    ' the English one.
                    If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
                        Throw New Exception("Свойство [" & pName & "] не подлежит изменению.")
                    End If
                    Throw New Exception("Property [" & pName & "] marked as readonly.")
                Else
                    pCollection.Item(pName).Value = value
                End If
            End If
        End Set
    End Property

#End Region

#Region "Constructors"

    Public Sub New(vPname As String)
        pName = vPname
        pDefault = False
    End Sub

    Public Sub New(vPname As String, StartValue As T)
        pName = vPname
        pValue = StartValue
        pDefault = False
    End Sub

    Public Sub New(vPName As String, ByRef vPCollection As Dictionary(Of String, Object))
        pName = vPName
        pCollection = vPCollection
        If pCollection.ContainsKey(vPName) Then
            pValue = CType(pCollection.Item(pName).Value, T)
        Else
            ' The new entry holds pValue, which is still the default of T at this point, for
            ' example Nothing for String.
            pCollection.Add(pName, New ValueBase(Of T)(pValue))
        End If
        isReadOnly = ReadOnlyKeys.Contains(pName)
        pDefault = True
    End Sub

    Public Sub New(vPName As String, StartValue As T, ByRef vPCollection As Dictionary(Of String, Object))
        pName = vPName
        pCollection = vPCollection
        ' An existing entry is left unchanged and IsDefault is False, so Value returns StartValue;
        ' only a new name gets StartValue stored in the shared entry.
        If pCollection.ContainsKey(vPName) Then
            pDefault = False
        Else
            pCollection.Add(pName, New ValueBase(Of T)(StartValue))
            pDefault = True
        End If
        isReadOnly = ReadOnlyKeys.Contains(pName)
        pValue = StartValue
    End Sub

#End Region

End Class
