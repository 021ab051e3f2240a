' Stand-in for ApplicationSettingsBase.Save as My.Settings calls it. Mono's settings provider
' writes every setting that was not assigned since loading as an empty value, so after the first
' save lapMax and the others would be blank. Each setting is assigned its own value before the
' real Save.
Namespace My
    Partial Friend NotInheritable Class MySettings
        Public Shadows Sub Save()
            For Each p As Global.System.Configuration.SettingsProperty In Me.Properties
                Me(p.Name) = Me(p.Name)
            Next
            MyBase.Save()
        End Sub
    End Class
End Namespace
