Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Mono's settings provider reads the userSettings of the executable's .config, then reads
        ''' them again at the per-user level, where it finds no value and puts back the defaults. So
        ''' once the settings are loaded, the .config's values are set again.
        ''' </summary>
        Private Sub MySettings_SettingsLoaded(sender As Object, e As System.Configuration.SettingsLoadedEventArgs) Handles Me.SettingsLoaded
            Dim section = TryCast(System.Configuration.ConfigurationManager.GetSection("userSettings/mdxReplay.My.MySettings"), System.Configuration.ClientSettingsSection)
            If section Is Nothing Then Return
            For Each element As System.Configuration.SettingElement In section.Settings
                If PropertyValues(element.Name) IsNot Nothing Then PropertyValues(element.Name).SerializedValue = element.Value.ValueXml.InnerText
            Next
        End Sub

    End Class

End Namespace
