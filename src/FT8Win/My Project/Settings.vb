Namespace My

    ' Eventos de la configuracion.
    Partial Friend NotInheritable Class MySettings

        ' Mono guarda vacia una opcion que sigue con su valor por defecto (y un texto vuelve vacio
        ' al arrancar): cada una se asigna de nuevo antes de guardar, asi se escribe su valor.
        Private Sub MySettings_SettingsSaving(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each propiedad As System.Configuration.SettingsProperty In Properties
                Me(propiedad.Name) = Me(propiedad.Name)
            Next
        End Sub
    End Class
End Namespace
