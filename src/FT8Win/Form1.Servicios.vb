Imports System.IO

Namespace FT8Win
Partial Public Class Form1
    Inherits Form

    ''' <summary>Avance de "Subir log completo a ..." (llega por Progress en el hilo de la ventana).</summary>
    Private Sub MostrarProgresoSubida(texto As String)
        ' Progress callbacks are queued to the window thread and can arrive after the form has
        ' closed, so a disposed form is left untouched instead of writing to its label.
        If Me.IsDisposed Then Return
        lblTx.Text = texto
    End Sub

    ''' <summary>Configurar > Servicios de log: QRZ.com, eQSL y LoTW (TQSL). Los secretos se guardan cifrados.</summary>
    Private Sub MostrarServiciosLog()
        ' Every control is built in code, and the local variables stay readable after ShowDialog
        ' returns because the Using block disposes the dialog only at End Using, after the
        ' settings are copied out.
        Using dlg As New Form()
            dlg.Text = Idioma.Tr("Servicios de log")
            dlg.Icon = IconoSeldetec
            dlg.Font = Me.Font
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.ShowInTaskbar = False
            ' The group boxes stack at y 8, 144 and 275 with heights 130, 125 and 235, so the last
            ' one ends at 510. The buttons at y 522, 28 high, end at 550, inside the 560-pixel
            ' client height.
            dlg.ClientSize = New Size(480, 560)
            Dim nota = Color.DimGray

            ' --- QRZ.com ---
            Dim gQrz As New GroupBox With {.Text = "QRZ.com", .Location = New Point(10, 8), .Size = New Size(460, 130)}
            Dim chkQrz As New CheckBox With {.Text = Idioma.Tr("Subir automaticamente cada QSO a {0}", "QRZ.com"),
                .AutoSize = True, .Location = New Point(12, 20), .Checked = My.Settings.QrzActivo}
            Etiqueta(gQrz, Idioma.Tr("API key del logbook"), 12, 52)
            ' The stored key is kept encrypted and is decrypted here for editing. At save it is
            ' trimmed and encrypted again.
            Dim txtKey As New TextBox With {.Location = New Point(150, 49), .Width = 210,
                .Text = Credenciales.Descifrar(My.Settings.QrzApiKey)}
            Dim btnProbar As New Button With {.Text = Idioma.Tr("Probar"), .Location = New Point(368, 47), .Size = New Size(80, 25)}
            Dim lQrz = Etiqueta(gQrz, Idioma.Tr("NOTA_QRZ", MiCall), 12, 82)
            lQrz.ForeColor = nota
            gQrz.Controls.AddRange(New Control() {chkQrz, txtKey, btnProbar})

            ' --- eQSL ---
            Dim gEqsl As New GroupBox With {.Text = "eQSL", .Location = New Point(10, 144), .Size = New Size(460, 125)}
            Dim chkEqsl As New CheckBox With {.Text = Idioma.Tr("Subir automaticamente cada QSO a {0}", "eQSL"),
                .AutoSize = True, .Location = New Point(12, 20), .Checked = My.Settings.EqslActivo}
            Etiqueta(gEqsl, Idioma.Tr("Usuario"), 12, 52)
            ' Upper casing converts whatever is typed, so the saved user name is always upper
            ' case. It is also trimmed when saved.
            Dim txtUsuario As New TextBox With {.Location = New Point(150, 49), .Width = 140,
                .CharacterCasing = CharacterCasing.Upper, .Text = My.Settings.EqslUsuario}
            Etiqueta(gEqsl, Idioma.Tr("Contrasena"), 12, 80)
            ' Like the QRZ key, the password is decrypted for display but masked on screen.
            Dim txtClave As New TextBox With {.Location = New Point(150, 77), .Width = 140, .UseSystemPasswordChar = True,
                .Text = Credenciales.Descifrar(My.Settings.EqslClave)}
            Dim lEqsl = Etiqueta(gEqsl, Idioma.Tr("El usuario de eQSL normalmente es tu indicativo."), 12, 102)
            lEqsl.ForeColor = nota
            gEqsl.Controls.AddRange(New Control() {chkEqsl, txtUsuario, txtClave})

            ' --- LoTW ---
            Dim gLotw As New GroupBox With {.Text = "LoTW", .Location = New Point(10, 275), .Size = New Size(460, 235)}
            Dim chkLotw As New CheckBox With {.Text = Idioma.Tr("Subir automaticamente cada QSO a {0}", "LoTW"),
                .AutoSize = True, .Location = New Point(12, 20), .Checked = My.Settings.LotwActivo}
            Etiqueta(gLotw, "tqsl.exe", 12, 52)
            Dim txtTqsl As New TextBox With {.Location = New Point(150, 49), .Width = 210, .Text = My.Settings.LotwTqsl}
            Dim btnBuscar As New Button With {.Text = Idioma.Tr("Buscar..."), .Location = New Point(368, 47), .Size = New Size(80, 25)}
            Etiqueta(gLotw, "Station Location", 12, 82)
            Dim txtUbicacion As New TextBox With {.Location = New Point(150, 79), .Width = 210, .Text = My.Settings.LotwUbicacion}
            Etiqueta(gLotw, Idioma.Tr("Desde (opcional)"), 12, 112)
            ' ShowCheckBox lets either bound be left unset. An unchecked picker means no limit and
            ' is saved as an empty string.
            Dim dtpDesde As New DateTimePicker With {.Location = New Point(150, 109), .Width = 140, .Format = DateTimePickerFormat.Custom,
                .CustomFormat = "yyyy-MM-dd", .ShowCheckBox = True}
            Etiqueta(gLotw, Idioma.Tr("Hasta (opcional)"), 12, 142)
            Dim dtpHasta As New DateTimePicker With {.Location = New Point(150, 139), .Width = 140, .Format = DateTimePickerFormat.Custom,
                .CustomFormat = "yyyy-MM-dd", .ShowCheckBox = True}
            ' Each tuple pairs a picker with its stored text, so setting Item1 changes the real
            ' control. Text in exact yyyy-MM-dd form, parsed with the invariant culture so the
            ' machine's locale plays no part, sets the date and checks the box. An empty or
            ' malformed value leaves the box unchecked and the picker on its default date.
            For Each par In {Tuple.Create(dtpDesde, My.Settings.LotwDesde), Tuple.Create(dtpHasta, My.Settings.LotwHasta)}
                Dim f As DateTime
                If DateTime.TryParseExact(par.Item2, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture,
                                          Globalization.DateTimeStyles.None, f) Then
                    par.Item1.Value = f
                    par.Item1.Checked = True
                Else
                    par.Item1.Checked = False
                End If
            Next
            Dim lLotw = Etiqueta(gLotw, Idioma.Tr("NOTA_LOTW"), 12, 172)
            lLotw.ForeColor = nota
            gLotw.Controls.AddRange(New Control() {chkLotw, txtTqsl, btnBuscar, txtUbicacion, dtpDesde, dtpHasta})

            ' Unlike Cancel, Guardar has no DialogResult, so clicking it does not close the dialog
            ' by itself. Only its click handler sets OK, after validation. As the AcceptButton,
            ' Enter goes through the same handler.
            Dim btnOk As New Button With {.Text = Idioma.Tr("Guardar"), .Location = New Point(290, 522), .Size = New Size(85, 28)}
            Dim btnCan As New Button With {.Text = Idioma.Tr("Cancelar"), .Location = New Point(385, 522), .Size = New Size(85, 28),
                .DialogResult = DialogResult.Cancel}
            dlg.Controls.AddRange(New Control() {gQrz, gEqsl, gLotw, btnOk, btnCan})
            dlg.AcceptButton = btnOk
            ' Esc and Cancel return DialogResult.Cancel, which ends the method before any setting
            ' is written.
            dlg.CancelButton = btnCan

            ' Tests the key as typed, not the saved one. The button stays disabled during the
            ' request so a second test cannot start. The await may finish after the dialog was
            ' closed and disposed, so the check stops it from touching dead controls.
            AddHandler btnProbar.Click, Async Sub()
                                            Dim key = txtKey.Text.Trim()
                                            If key = "" Then
                                                MessageBox.Show(dlg, Idioma.Tr("Escribe la API key primero."), NombrePrograma)
                                                Return
                                            End If
                                            btnProbar.Enabled = False
                                            Dim r = Await ServiciosLog.QrzEstadoAsync(key)
                                            If dlg.IsDisposed Then Return
                                            btnProbar.Enabled = True
                                            ' Only a correct result reports the logbook's QSO
                                            ' count. Every status not listed falls into the
                                            ' generic message with the service's own text.
                                            Select Case r.Estado
                                                Case EstadoSubida.Correcto
                                                    MessageBox.Show(dlg, Idioma.Tr("Conexion correcta.") & vbCrLf & Idioma.Tr("QSOs en el logbook: {0}", r.Total), NombrePrograma)
                                                Case EstadoSubida.ErrorAutorizacion
                                                    MessageBox.Show(dlg, Idioma.Tr("No se pudo validar la API key.") & vbCrLf & r.Mensaje, NombrePrograma)
                                                Case EstadoSubida.ErrorRed
                                                    MessageBox.Show(dlg, Idioma.Tr("Error de conexion: {0}", r.Mensaje), NombrePrograma)
                                                Case Else
                                                    MessageBox.Show(dlg, Idioma.Tr("No funciono: {0}", r.Mensaje), NombrePrograma)
                                            End Select
                                        End Sub
            ' The current path preselects the file, and the text box changes only when the user
            ' confirms with OK.
            AddHandler btnBuscar.Click, Sub()
                                            Using abrir As New OpenFileDialog()
                                                abrir.Title = Idioma.Tr("Selecciona tqsl.exe")
                                                abrir.Filter = Idioma.Tr("Programas") & " (*.exe)|*.exe|" & Idioma.Tr("Todos") & " (*.*)|*.*"
                                                If txtTqsl.Text <> "" Then abrir.FileName = txtTqsl.Text
                                                If abrir.ShowDialog(dlg) = DialogResult.OK Then txtTqsl.Text = abrir.FileName
                                            End Using
                                        End Sub
            ' Guardar cierra el cuadro solo si lo activado tiene lo que necesita para subir.
            AddHandler btnOk.Click, Sub()
                                        ' The checks run in order and only the first gap found is
                                        ' shown. For example, QRZ enabled with an empty key
                                        ' reports only that, even if eQSL is also incomplete. The
                                        ' date check runs even when LoTW is off.
                                        Dim falta As String = Nothing
                                        If chkQrz.Checked AndAlso txtKey.Text.Trim() = "" Then
                                            falta = Idioma.Tr("Para subir a QRZ falta la API key.")
                                        ElseIf chkEqsl.Checked AndAlso (txtUsuario.Text.Trim() = "" OrElse txtClave.Text = "") Then
                                            falta = Idioma.Tr("Para subir a eQSL faltan el usuario o la contrasena.")
                                        ElseIf chkLotw.Checked AndAlso txtTqsl.Text.Trim() = "" Then
                                            falta = Idioma.Tr("Para subir a LoTW selecciona el archivo tqsl.exe.")
                                        ElseIf chkLotw.Checked AndAlso txtUbicacion.Text.Trim() = "" Then
                                            falta = Idioma.Tr("Para subir a LoTW falta la Station Location (tal como se llama en TQSL).")
                                        ElseIf dtpDesde.Checked AndAlso dtpHasta.Checked AndAlso dtpDesde.Value.Date > dtpHasta.Value.Date Then
                                            falta = Idioma.Tr("La fecha 'Desde' es posterior a 'Hasta'.")
                                        End If
                                        If falta IsNot Nothing Then
                                            MessageBox.Show(dlg, falta, NombrePrograma)
                                        Else
                                            dlg.DialogResult = DialogResult.OK
                                        End If
                                    End Sub

            ' Any result but OK, including the window's close box, leaves all settings as they
            ' were.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            My.Settings.QrzActivo = chkQrz.Checked
            ' Key, user and password are saved even when their service is unchecked, so turning
            ' the service back on later keeps them.
            My.Settings.QrzApiKey = Credenciales.Cifrar(txtKey.Text.Trim())
            My.Settings.EqslActivo = chkEqsl.Checked
            My.Settings.EqslUsuario = txtUsuario.Text.Trim()
            ' The password is the only text field saved untrimmed, matching the check above, which
            ' rejects only an empty password.
            My.Settings.EqslClave = Credenciales.Cifrar(txtClave.Text)
            My.Settings.LotwActivo = chkLotw.Checked
            My.Settings.LotwTqsl = txtTqsl.Text.Trim()
            My.Settings.LotwUbicacion = txtUbicacion.Text.Trim()
            ' Dates are written in the same invariant yyyy-MM-dd form the loading loop parses, and
            ' an empty string reloads as unchecked.
            My.Settings.LotwDesde = If(dtpDesde.Checked, dtpDesde.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), "")
            My.Settings.LotwHasta = If(dtpHasta.Checked, dtpHasta.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), "")
            ' Nothing persists until Save, so an exception in the assignments above would leave
            ' the stored file unchanged.
            My.Settings.Save()
        End Using
    End Sub

    ''' <summary>
    ''' Uploads every record of the local log to one service. It checks the service is configured
    ''' and the log exists, asks for confirmation with the record count, then awaits the upload with
    ''' progress shown in lblTx and reports the totals.
    ''' </summary>
    Private Async Sub SubirLogCompleto(servicio As String)
        If Not ServicioConfigurado(servicio) Then
            MessageBox.Show(Idioma.Tr("Primero configura {0} en Configurar > Servicios de log.", servicio),
                            NombrePrograma)
            Return
        End If
        ' A missing log file is treated as no QSOs yet.
        Dim ruta = RutaLog()
        ' Only existence is tested here. A log that exists but holds no records still reaches the
        ' confirmation, with a count of zero.
        If Not File.Exists(ruta) Then
            MessageBox.Show(Idioma.Tr("Todavia no hay QSOs en el log."), NombrePrograma)
            Return
        End If
        ' The whole file is read into memory and parsed once. The same record list feeds the
        ' confirmation count, the status line and the upload.
        Dim registros = Adif.Registros(File.ReadAllText(ruta))
        ' Declining returns before anything is sent.
        If MessageBox.Show(Idioma.Tr("CONFIRMAR_LOG_COMPLETO", registros.Count, servicio),
                           NombrePrograma, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        AnotarServicio(servicio & ": " & Idioma.Tr("subiendo el log completo ({0} QSOs)...", registros.Count), 0)
        ' Progress is created here on the UI thread so its callbacks run on that thread.
        Dim progreso As New Progress(Of String)(AddressOf MostrarProgresoSubida)
        ' Duplicates are counted separately from uploads and errors, so records the service
        ' already had are not reported as failures.
        Dim r = Await SubirAServicio(servicio, registros, Nothing, progreso)
        Dim resumen = Idioma.Tr("{0}: log completo -> subidos {1}, ya estaban {2}, errores {3}",
                                servicio, r.Subidos, r.Duplicados, r.Errores)
        ' The second argument is 2 when anything failed, otherwise 1.
        AnotarServicio(resumen, If(r.Errores > 0 OrElse r.Estado = EstadoSubida.ErrorAutorizacion OrElse
                                   r.Estado = EstadoSubida.ErrorRed, 2, 1))
        ' A dialog appears only for authorization or network failures, or when nothing was
        ' uploaded; partial errors are just logged.
        If r.Estado = EstadoSubida.ErrorAutorizacion OrElse r.Estado = EstadoSubida.ErrorRed OrElse
           (r.Estado = EstadoSubida.Error AndAlso r.Subidos = 0) Then
            ' r.Resumen() adds the service's detail under the summary line. For example, a general
            ' error with 0 uploaded opens this dialog, while a general error with 5 uploaded and
            ' some failed records only gets a level-2 status line.
            MessageBox.Show(resumen & vbCrLf & vbCrLf & r.Resumen(), NombrePrograma)
        End If
    End Sub

End Class
End Namespace
