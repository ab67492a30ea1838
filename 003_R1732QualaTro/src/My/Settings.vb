Imports System.Configuration

Namespace My

    ''' <summary>
    ''' Two mends for Mono's settings provider, so that the settings that app.config gives and those
    ''' that the program saves are the ones it reads.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' app.config's appSettings give the settings that point at this machine: each is taken
        ''' wherever a setting came out as its built-in default, that is where no saved value stands
        ''' (PropertyValue, not SerializedValue, which Mono gives as empty for a value no file held).
        ''' The file is opened as it is, not through ConfigurationManager.GetSection, which throws
        ''' under Mono once its web service client has put System.Web's configuration in place.
        ''' </summary>
        Private Sub MySettings_SettingsLoaded(ByVal sender As Object, ByVal e As SettingsLoadedEventArgs) Handles Me.SettingsLoaded
            For Each Element As KeyValueConfigurationElement In ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).AppSettings.Settings
                Dim Value As SettingsPropertyValue = Me.PropertyValues(Element.Key)
                If Value IsNot Nothing AndAlso Equals(CStr(Value.PropertyValue), Value.Property.DefaultValue) Then
                    Value.SerializedValue = Element.Value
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
