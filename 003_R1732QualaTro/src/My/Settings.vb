Imports System.Configuration

Namespace My

    ''' <summary>
    ''' Two mends for Mono's settings provider, so that the settings that app.config gives and those
    ''' that the program saves are the ones it reads.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Mono reads app.config's userSettings, then lets the user files' level put each built-in
        ''' default back over them: the app.config value is taken again wherever a setting came out
        ''' as its built-in default.
        ''' </summary>
        Private Sub MySettings_SettingsLoaded(ByVal sender As Object, ByVal e As SettingsLoadedEventArgs) Handles Me.SettingsLoaded
            Dim Section As ClientSettingsSection = TryCast(ConfigurationManager.GetSection("userSettings/" & GetType(MySettings).FullName), ClientSettingsSection)
            If Section Is Nothing Then Return
            For Each Element As SettingElement In Section.Settings
                Dim Value As SettingsPropertyValue = Me.PropertyValues(Element.Name)
                If Value IsNot Nothing AndAlso Equals(Value.SerializedValue, Value.Property.DefaultValue) Then
                    Value.SerializedValue = Element.Value.ValueXml.InnerText
                End If
            Next
        End Sub

        ''' <summary>
        ''' Mono writes a setting that still holds its default as an empty value, which the next
        ''' start then reads instead of the default: each value is set again before a save, so
        ''' every one is written as it stands.
        ''' </summary>
        Private Sub MySettings_SettingsSaving(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each Value As SettingsPropertyValue In Me.PropertyValues
                Value.PropertyValue = Value.PropertyValue
            Next
        End Sub

    End Class

End Namespace
