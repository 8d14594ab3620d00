Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Security.Permissions

<Serializable> _
<ComClass(DMPropertiesNET.ClassId, DMPropertiesNET.InterfaceId)> _
Public Class DMPropertiesNET
    Implements ISerializable
    ''' <summary>
    ''' These GUIDs are the COM identity; changing them breaks clients registered against the
    ''' current values.
    ''' </summary>
    Public Const ClassId As String = "6679075F-128C-440D-8255-0BE1BBE63A6C"
    Public Const InterfaceId As String = "53CF412D-2621-4577-A8F6-051E5D597182"
    Private PropCol As List(Of DMPropertyNET)
    ''' <summary>
    ''' Entry whose value is this group; Activate on that entry sets it.
    ''' </summary>
    Public Property Parent As DMPropertyNET = Nothing


    Public Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
    End Sub
End Class
