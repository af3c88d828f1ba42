Namespace My
    Partial Friend NotInheritable Class MySettings
        ' Mono saves a setting that still holds its default value as empty, which the next run
        ' then reads; so each value is set as it stands before the settings are saved.
        Private Sub MySettings_SettingsSaving(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each value As Global.System.Configuration.SettingsPropertyValue In PropertyValues
                value.PropertyValue = value.PropertyValue
            Next
        End Sub
    End Class
End Namespace
