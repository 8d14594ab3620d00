' A named entry whose value may be any object, including a nested DMPropertiesNET group, with a
' back-reference to the group that owns it. Activate gives a fresh entry its name and value once.
' After that the name is fixed, and Value, like SetParent, refuses changes while ReadOnly is true.
' Serialization stores the name, the read-only flag and the value under fixed keys. Every error is
' thrown with Russian text when the current culture name starts with "RU", and with English text
' otherwise.
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Runtime.Serialization

<Serializable> _
<ComClass(DMPropertyNET.ClassId, DMPropertyNET.InterfaceId)> _
<ProgId("CommonDealing.DMProperty")> _
Public Class DMPropertyNET
    Implements ISerializable
    Public Const ClassId As String = "C8D8ECFC-C8B9-4DF3-8A4F-2A9E5D938EAC"
    Public Const InterfaceId As String = "749885BC-261A-4B6E-97DD-2DDE1F17A856"
    Private vValue As Object = Nothing
    Private vPropertyName As String = ""
    Private _ReadOnly As Boolean = False
    Private _Parent As DMPropertiesNET = Nothing
    Sub New()


    End Sub

    ''' <summary>
    ''' Restores an entry from the "Name", "ReadOnly" and "Value" keys that GetObjectData writes.
    ''' </summary>
    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        vPropertyName = info.GetString("Name")
        _ReadOnly = info.GetBoolean("ReadOnly")
        vValue = info.GetValue("Value", System.Type.GetType("System.Object"))
    End Sub

    Public Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", vPropertyName)
        info.AddValue("ReadOnly", _ReadOnly)
        info.AddValue("ValueType", vValue?.GetType)
        info.AddValue("Value", vValue)

    End Sub

    ''' <summary>
    ''' Must be called once on a fresh entry. A non-empty name marks the entry as activated, so a
    ''' second call throws, and an empty name is rejected.
    ''' </summary>
    Public Sub Activate(sName As String, sValue As Object)
        'check copy
        If vPropertyName.Length > 0 Then
            If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") = True Then
                Throw New Exception("Объект активизирован ранее.")
            Else
                Throw New Exception("Object already activated.")
            End If
        End If
        'Name check
        If sName.Length = 0 Then
            If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") = True Then
                Throw New Exception("Наименование (ключ) объект обязательно.")
            Else
                Throw New Exception("Object name (key) required.")
            End If
        End If

        vPropertyName = sName
        vValue = sValue
        ' Only a value whose exact type is ConnectSQL.DMPropertiesNET, resolved by name, gets its
        ' Parent pointed back at this entry.
        If vValue IsNot Nothing AndAlso vValue.GetType Is System.Type.GetType("ConnectSQL.DMPropertiesNET") Then
            vValue.Parent = Me
        End If
    End Sub

    ReadOnly Property isParent() As Boolean
        Get
            If IsNothing(vValue) Then
                Return False
            ElseIf vValue.GetType Is System.Type.GetType("ConnectSQL.DMPropertiesNET") Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Codes are 0 for Nothing, 2 for anything IsNumeric accepts (so the string "12" gives 2), 1
    ''' for a nested group and 3 otherwise. The numeric test runs before the group test.
    ''' </summary>
    ReadOnly Property ValueType() As Integer
        Get
            If IsNothing(vValue) Then
                Return 0
            ElseIf IsNumeric(vValue) = True Then
                Return 2
            ElseIf vValue.GetType Is System.Type.GetType("ConnectSQL.DMPropertiesNET") Then
                Return 1
            Else
                Return 3
            End If
        End Get
    End Property

    Public Property Value As Object
        Get
            Return vValue
        End Get
        Set(value As Object)
            ' Add in the group class assigns Value when the key already exists, so calling Add
            ' with the key of a read-only entry throws here.
            If _ReadOnly = True Then
                If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") = True Then
                    Throw New Exception("Значение не может быть изменено, измените свойство ReadOnly и попробуйте ещё.")
                Else
                    Throw New Exception("This value marked as readonly, change ReadOnly property and try again.")
                End If
            End If
            vValue = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return vPropertyName
        End Get
        Set(value As String)
            ' A name can be set only while it is empty, so once Activate or this setter has given
            ' one, later assignments are silently ignored.
            If vPropertyName.Length = 0 Then vPropertyName = value
        End Set
    End Property

    Public Overloads Property [ReadOnly] As Boolean
        Get
            Return Me._ReadOnly
        End Get
        Set
            Me._ReadOnly = Value
        End Set
    End Property

    Public Overloads Property Parent() As DMPropertiesNET
        Get
            Return _Parent
        End Get
        Set(value As DMPropertiesNET)
            _Parent = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces the value with a new empty group and returns it, under the same read-only rule as
    ''' Value. The new group's Parent is left unset.
    ''' </summary>
    Public Function SetParent() As Object
        If _ReadOnly = True Then
            If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") = True Then
                Throw New Exception("Значение не может быть изменено, измените свойство ReadOnly и попробуйте ещё.")
            Else
                Throw New Exception("This value marked as readonly, change ReadOnly property and try again.")
            End If
        End If
        vValue = New DMPropertiesNET()
        Return vValue
    End Function
End Class
