Namespace My

    ''' <summary>
    ''' Keeps the user's settings in one file per SettingsKey (the SpecialKey), as .NET Framework's
    ''' local file provider keeps one section per key; Mono's provider ignores the key.
    ''' </summary>
    Friend NotInheritable Class KeyedSettingsProvider
        Inherits Global.System.Configuration.SettingsProvider

        Public Overrides Property ApplicationName As String = "ConnectSQL"

        Public Overrides Sub Initialize(ByVal name As String, ByVal config As Specialized.NameValueCollection)
            ' An empty or Nothing name is replaced with "KeyedSettingsProvider" before the base
            ' call, because the base Initialize rejects an empty name.
            MyBase.Initialize(If(String.IsNullOrEmpty(name), "KeyedSettingsProvider", name), config)
        End Sub

        Private Shared Function SettingsFile() As String
            ' The key is read again on every call, so a key set in InitRegestry before Reload
            ' picks the file. For example, key "Prod" gives LocalApplicationData\Dealing
            ' Manager\Settings\Prod.xml, and an empty key gives Default.xml.
            Dim Key As String = MySettings.Default.SettingsKey
            Return Global.System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                "Dealing Manager", "Settings", If(String.IsNullOrEmpty(Key), "Default", Key) & ".xml")
        End Function

        Public Overrides Function GetPropertyValues(ByVal context As Global.System.Configuration.SettingsContext, ByVal collection As Global.System.Configuration.SettingsPropertyCollection) As Global.System.Configuration.SettingsPropertyValueCollection
            Dim Stored As New Dictionary(Of String, String)
            Dim FileName As String = SettingsFile()
            ' When there is no file yet, no value gets a SerializedValue, so every setting falls
            ' back to its declared default.
            If Global.System.IO.File.Exists(FileName) Then
                For Each Item As XElement In XElement.Load(FileName).Elements("setting")
                    ' If the file holds one name twice, the later element's text wins.
                    Stored(Item.@name) = Item.Value
                Next
            End If
            Dim Values As New Global.System.Configuration.SettingsPropertyValueCollection
            For Each Setting As Global.System.Configuration.SettingsProperty In collection
                Dim Value As New Global.System.Configuration.SettingsPropertyValue(Setting)
                If Stored.ContainsKey(Setting.Name) Then
                    Value.SerializedValue = Stored(Setting.Name)
                    ' Values loaded from the file are marked unchanged.
                    Value.IsDirty = False
                End If
                Values.Add(Value)
            Next
            Return Values
        End Function

        Public Overrides Sub SetPropertyValues(ByVal context As Global.System.Configuration.SettingsContext, ByVal collection As Global.System.Configuration.SettingsPropertyValueCollection)
            Dim FileName As String = SettingsFile()
            ' The settings folder is created on first save. If it already exists, nothing happens.
            Global.System.IO.Directory.CreateDirectory(Global.System.IO.Path.GetDirectoryName(FileName))
            Dim Settings As New XElement("settings")
            For Each Value As Global.System.Configuration.SettingsPropertyValue In collection
                ' Every value in the collection is written, not only changed ones. The file is
                ' rebuilt from scratch, so names missing from the collection are dropped.
                Settings.Add(<setting name=<%= Value.Name %>><%= CStr(Value.SerializedValue) %></setting>)
            Next
            ' Save overwrites any existing file for this key.
            Settings.Save(FileName)
        End Sub

    End Class

End Namespace
