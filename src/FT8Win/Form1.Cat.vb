Namespace FT8Win
Partial Public Class Form1

    '================ RADIO POR CAT (Hamlib) ================

    ''' <summary>Conecta el radio con lo guardado en Configurar > Radio (CAT). Modelo 0 = sin CAT.</summary>
    Private Sub ConectarCat()
        ' Cat.Conectar also disconnects first, but this call is needed too: with model 0 Conectar
        ' is never reached, and the old rigctld must still be closed.
        Cat.Desconectar()
        ' The dial is cleared so a frequency from an earlier connection is never shown or
        ' followed; it is set again only after a successful connect.
        dialCatHz = 0
        Dim s = My.Settings
        ' Model 0 means no CAT, and AndAlso skips Conectar entirely for it. CarpetaHamlib falls
        ' back to the bundled or WSJT-X folder when the saved one has no rigctld.exe.
        If s.CatModelo <> 0 AndAlso Cat.Conectar(Cat.CarpetaHamlib(s.CatHamlib), s.CatModelo, s.CatPuerto,
                                                 s.CatVelocidad, s.CatModoRadio) Then
            ' Cat.Frecuencia holds the dial that Conectar read with its first "f" query, so the
            ' band list can follow the radio at once.
            dialCatHz = Cat.Frecuencia
            SeguirBandaDelRadio()
        End If
        ' Runs whether the connect worked, failed or was skipped, so the status always matches the
        ' new state.
        MostrarEstadoCat()
    End Sub

    ''' <summary>El radio cambio de frecuencia (llega desde el hilo del CAT).</summary>
    Private Sub Cat_FrecuenciaCambio(hz As Long)
        ' dialCatHz is written on the CAT thread before the form checks, so the value is current
        ' even while the window closes. Controls are only touched inside BeginInvoke, on the
        ' window thread.
        dialCatHz = hz
        If IsDisposed OrElse Not IsHandleCreated Then Return
        BeginInvoke(Sub()
                        SeguirBandaDelRadio()
                        MostrarEstadoCat()
                    End Sub)
    End Sub

    ''' <summary>rigctld se cerro o el radio dejo de responder (llega desde el hilo del CAT).</summary>
    Private Sub Cat_Desconectado(motivo As String)
        ' Clearing dialCatHz here matters because the TX code only shifts the VFO when the dial is
        ' above 0.
        dialCatHz = 0
        If IsDisposed OrElse Not IsHandleCreated Then Return
        BeginInvoke(Sub()
                        MostrarEstadoCat()
                        lblTx.ForeColor = Color.Red
                        lblTx.Text = Idioma.Tr("CAT desconectado: {0}", motivo)
                    End Sub)
    End Sub

    ''' <summary>Con CAT, la lista de bandas muestra la banda en que esta el radio.</summary>
    Private Sub SeguirBandaDelRadio()
        ' The dial is converted to MHz for Banda, e.g. 7074000 Hz gives 7.074. The method returns
        ' early on an unknown band or one already selected, so SelectedIndex is only set when it
        ' really changes.
        Dim nombre = Banda(dialCatHz / 1000000.0)
        If nombre = "" OrElse (cmbBanda.SelectedItem IsNot Nothing AndAlso
                               cmbBanda.SelectedItem.ToString().Split(" "c)(0) = nombre) Then Return
        For i = 0 To cmbBanda.Items.Count - 1
            ' Only the first word of an item is compared, e.g. "40m" from "40m  7.074".
            If cmbBanda.Items(i).ToString().Split(" "c)(0) = nombre Then
                ' If BandaElegida runs for this change, the flag makes it return at once. Without
                ' it, following the radio to a band would send that band's default dial back to
                ' the radio and override the operator's tuning.
                cambiandoDesdeCat = True
                cmbBanda.SelectedIndex = i
                cambiandoDesdeCat = False
                Exit For
            End If
        Next
    End Sub

    ''' <summary>El operador eligio una banda: con CAT el radio va a su frecuencia de dial.</summary>
    Private Sub BandaElegida(sender As Object, e As EventArgs)
        ' Band changes made by the program, changes without a radio, and an empty selection never
        ' move the VFO.
        If cambiandoDesdeCat OrElse Not Cat.Conectado OrElse cmbBanda.SelectedItem Is Nothing Then Return
        ' "40m  7.074": el ultimo dato es el dial en MHz.
        Dim partes = cmbBanda.SelectedItem.ToString().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim mhz As Double
        ' InvariantCulture keeps "7.074" parsing as 7.074 on systems that use a comma for
        ' decimals. An unparsable or non-positive value leaves the radio where it is.
        If Not Double.TryParse(partes(partes.Length - 1), Globalization.NumberStyles.Float,
                               Globalization.CultureInfo.InvariantCulture, mhz) OrElse mhz <= 0 Then Return
        ' Rounding keeps 7.074 MHz at exactly 7074000 Hz, despite binary rounding in the product.
        Dim hz = CLng(Math.Round(mhz * 1000000.0))
        ' dialCatHz changes only if rigctld replies RPRT 0. PonerFrecuencia also stores the value,
        ' so the next poll does not report it as a change made on the radio.
        If Cat.PonerFrecuencia(hz) Then dialCatHz = hz
        MostrarEstadoCat()
    End Sub

    ''' <summary>Configurar > Radio (CAT)...</summary>
    Private Sub MostrarCat()
        Using frm As New Form
            frm.Text = Idioma.Tr("Radio (CAT)") : frm.Icon = IconoSeldetec : frm.Font = Font
            frm.FormBorderStyle = FormBorderStyle.FixedDialog : frm.StartPosition = FormStartPosition.CenterParent
            frm.MinimizeBox = False : frm.MaximizeBox = False : frm.ShowInTaskbar = False
            frm.AutoScaleMode = AutoScaleMode.None
            Dim s = My.Settings

            Etiqueta(frm, Idioma.Tr("Carpeta de Hamlib (la que tiene rigctld.exe, normalmente 'bin')"), 12, 12)
            ' The typed folder goes through CarpetaHamlib each time, so a folder without
            ' rigctld.exe is replaced by a fallback, not rejected.
            Dim txtCarpeta As New TextBox With {.Text = s.CatHamlib, .Location = New Point(12, 32), .Width = 380}
            Dim btnBuscar As New Button With {.Text = Idioma.Tr("Buscar..."), .Location = New Point(398, 30), .Size = New Size(90, 25)}
            Dim lblHamlib As New Label With {.AutoSize = False, .Location = New Point(12, 60), .Size = New Size(476, 48), .ForeColor = Color.DimGray}
            frm.Controls.Add(txtCarpeta) : frm.Controls.Add(btnBuscar) : frm.Controls.Add(lblHamlib)

            Etiqueta(frm, Idioma.Tr("Radio"), 12, 117)
            Dim cmbRadio As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(130, 114), .Width = 358}
            Dim modelos As New List(Of Integer)
            frm.Controls.Add(cmbRadio)

            Etiqueta(frm, Idioma.Tr("Puerto CAT"), 12, 147)
            ' This combo stays editable, so a port that GetPortNames does not list can still be
            ' typed, and the saved port shows even when it is absent.
            Dim cmbPuerto As New ComboBox With {.Location = New Point(130, 144), .Width = 160, .Text = s.CatPuerto}
            cmbPuerto.Items.AddRange(IO.Ports.SerialPort.GetPortNames())
            frm.Controls.Add(cmbPuerto)
            If cmbPuerto.Items.Count = 0 Then Etiqueta(frm, Idioma.Tr("no hay puertos COM"), 298, 147).ForeColor = Color.DimGray

            Etiqueta(frm, Idioma.Tr("Velocidad"), 12, 177)
            Dim cmbVelocidad As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(130, 174), .Width = 100}
            cmbVelocidad.Items.AddRange(New Object() {1200, 2400, 4800, 9600, 19200, 38400, 57600, 115200})
            ' The speed is matched as a boxed Integer. A saved speed that is not in the list
            ' leaves SelectedIndex at -1, and the next line falls back to 9600.
            cmbVelocidad.SelectedItem = s.CatVelocidad
            If cmbVelocidad.SelectedIndex < 0 Then cmbVelocidad.SelectedItem = 9600
            frm.Controls.Add(cmbVelocidad)

            ' Modo de Hamlib que se pone al conectar ("" = no se toca).
            Etiqueta(frm, Idioma.Tr("Modo del radio"), 12, 207)
            ' This array runs parallel to cmbModoRadio's items: index 0 is "" (mode untouched), 1
            ' is USB, 2 is PKTUSB. Saving and Probar both read it by the combo index.
            Dim modosHamlib() As String = {"", "USB", "PKTUSB"}
            Dim cmbModoRadio As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(130, 204), .Width = 250}
            cmbModoRadio.Items.AddRange(New Object() {Idioma.Tr("No cambiar el modo"), "USB", Idioma.Tr("DATA (USB de datos, PKTUSB)")})
            ' An unknown saved mode gives IndexOf -1, and Math.Max turns it into 0, "no change".
            cmbModoRadio.SelectedIndex = Math.Max(0, Array.IndexOf(modosHamlib, s.CatModoRadio))
            frm.Controls.Add(cmbModoRadio)

            Dim chkSplit As New CheckBox With {.Text = Idioma.Tr("Split (Fake It): mover el VFO para que el audio TX quede entre 1500 y 2000 Hz"),
                .Checked = s.CatSplit, .AutoSize = False, .Location = New Point(12, 234), .Size = New Size(476, 34)}
            frm.Controls.Add(chkSplit)

            frm.Controls.Add(New Label With {.Text = Idioma.Tr("NOTA_CAT"), .AutoSize = False, .ForeColor = Color.DimGray,
                .Location = New Point(12, 272), .Size = New Size(476, 84)})
            ' The status shows the live connection, "sin CAT" for model 0, or the last error that
            ' Cat recorded.
            Dim lblEstado As New Label With {.AutoSize = False, .Location = New Point(12, 360), .Size = New Size(476, 20),
                .Text = If(Cat.Conectado, Idioma.Tr("conectado al radio ({0} MHz)", (dialCatHz / 1000000.0).ToString("0.000###", Globalization.CultureInfo.InvariantCulture)),
                           If(s.CatModelo = 0, Idioma.Tr("sin CAT"), Idioma.Tr("error al conectar: {0}", Cat.UltimoError)))}
            frm.Controls.Add(lblEstado)

            Dim btnProbar As New Button With {.Text = Idioma.Tr("Probar"), .Location = New Point(12, 388), .Size = New Size(95, 30)}
            Dim btnGuardar As New Button With {.Text = Idioma.Tr("Guardar"), .Location = New Point(292, 388), .Size = New Size(95, 30)}
            Dim btnCancelar As New Button With {.Text = Idioma.Tr("Cancelar"), .Location = New Point(393, 388), .Size = New Size(95, 30),
                .DialogResult = DialogResult.Cancel}
            frm.Controls.Add(btnProbar) : frm.Controls.Add(btnGuardar) : frm.Controls.Add(btnCancelar)
            frm.AcceptButton = btnGuardar : frm.CancelButton = btnCancelar
            frm.ClientSize = New Size(500, 432)

            ' La lista de radios sale del rigctld de la carpeta; se rehace al cambiar de carpeta.
            Dim cargarModelos = Sub()
                                    ' The current selection is kept across reloads. On the first
                                    ' load SelectedIndex is -1, so the saved model is used.
                                    Dim elegido = If(cmbRadio.SelectedIndex >= 0, modelos(cmbRadio.SelectedIndex), s.CatModelo)
                                    Dim usada = Cat.CarpetaHamlib(txtCarpeta.Text.Trim())
                                    ' Red means no rigctld.exe was found anywhere. The note is
                                    ' blank only when the typed folder itself is used.
                                    lblHamlib.ForeColor = If(usada = "", Color.Red, Color.DimGray)
                                    lblHamlib.Text = If(usada = "", Idioma.Tr("NO_HAMLIB"),
                                        If(usada = Cat.CarpetaIncluida(), Idioma.Tr("Control de radios: Hamlib incluido con Seldetec."),
                                        If(usada <> txtCarpeta.Text.Trim(), Idioma.Tr("Control de radios: se usa el Hamlib de WSJT-X instalado en esta PC."), "")))
                                    ' Items and modelos are rebuilt together, so combo index i
                                    ' always maps to model number modelos(i). Entry 0,
                                    ' "(Ninguno)", is model 0.
                                    cmbRadio.Items.Clear() : modelos.Clear()
                                    cmbRadio.Items.Add("(" & Idioma.Tr("Ninguno") & ")") : modelos.Add(0)
                                    If usada <> "" Then
                                        For Each m In Cat.Modelos(usada)
                                            cmbRadio.Items.Add(m.Value & "  (" & m.Key & ")") : modelos.Add(m.Key)
                                        Next
                                    End If
                                    ' Un modelo guardado que esta lista no tiene se conserva.
                                    If Not modelos.Contains(elegido) Then cmbRadio.Items.Add("(" & elegido & ")") : modelos.Add(elegido)
                                    ' If the saved model 3073 is missing from the list, "(3073)"
                                    ' is appended and selected, so saving does not silently change
                                    ' it.
                                    cmbRadio.SelectedIndex = modelos.IndexOf(elegido)
                                End Sub
            cargarModelos()
            AddHandler btnBuscar.Click, Sub()
                                            Using dlg As New FolderBrowserDialog With {.Description = Idioma.Tr("Carpeta de Hamlib"), .SelectedPath = txtCarpeta.Text}
                                                If dlg.ShowDialog(frm) = DialogResult.OK Then txtCarpeta.Text = dlg.SelectedPath : cargarModelos()
                                            End Using
                                        End Sub
            ' Leaving the text box reloads the list, so a typed folder takes effect without
            ' Buscar.
            AddHandler txtCarpeta.Leave, Sub() cargarModelos()

            ' Lo elegido esta completo para conectar: radio de la lista y puerto si no es un modelo virtual (< 100).
            Dim completo = Function(probando As Boolean) As Boolean
                               ' Probar needs a real radio. Guardar accepts "(Ninguno)", because
                               ' saving model 0 is how CAT is turned off.
                               If cmbRadio.SelectedIndex < 0 Then
                                   MessageBox.Show(Idioma.Tr("Elige un radio de la lista (o '(Ninguno)')."), NombrePrograma) : Return False
                               End If
                               Dim m = modelos(cmbRadio.SelectedIndex)
                               If probando AndAlso m = 0 Then
                                   MessageBox.Show(Idioma.Tr("Elige un radio de la lista."), NombrePrograma) : Return False
                               End If
                               If m >= 100 AndAlso cmbPuerto.Text.Trim() = "" Then
                                   MessageBox.Show(Idioma.Tr("Elige el puerto CAT."), NombrePrograma) : Return False
                               End If
                               Return True
                           End Function

            ' Probar replaces the live connection with unsaved values. This flag makes Cancel
            ' still reconnect with the saved settings afterwards.
            Dim probado = False
            AddHandler btnProbar.Click, Sub()
                                            If Not completo(True) Then Return
                                            probado = True
                                            frm.Cursor = Cursors.WaitCursor
                                            ' The test uses the dialog's current values, not
                                            ' My.Settings; Cat.Conectar closes any earlier rigctld
                                            ' first. It runs on the window thread and can take up
                                            ' to about 10 s, hence the wait cursor.
                                            Dim ok = Cat.Conectar(Cat.CarpetaHamlib(txtCarpeta.Text.Trim()), modelos(cmbRadio.SelectedIndex),
                                                                  cmbPuerto.Text.Trim(), CInt(cmbVelocidad.SelectedItem), modosHamlib(cmbModoRadio.SelectedIndex))
                                            frm.Cursor = Cursors.Default
                                            If ok Then
                                                dialCatHz = Cat.Frecuencia
                                                lblEstado.Text = Idioma.Tr("conectado al radio ({0} MHz)", (Cat.Frecuencia / 1000000.0).ToString("0.000###", Globalization.CultureInfo.InvariantCulture))
                                                MessageBox.Show(Idioma.Tr("El radio responde. Frecuencia: {0} MHz",
                                                    (Cat.Frecuencia / 1000000.0).ToString("0.000###", Globalization.CultureInfo.InvariantCulture)), NombrePrograma)
                                            Else
                                                lblEstado.Text = Idioma.Tr("error al conectar: {0}", Cat.UltimoError)
                                                MessageBox.Show(Cat.UltimoError, NombrePrograma)
                                            End If
                                        End Sub
            AddHandler btnGuardar.Click, Sub()
                                             If completo(False) Then frm.DialogResult = DialogResult.OK
                                         End Sub

            ' Settings are written only when Guardar passed its checks and closed the dialog with
            ' OK.
            If frm.ShowDialog(Me) = DialogResult.OK Then
                s.CatHamlib = txtCarpeta.Text.Trim()
                s.CatModelo = modelos(cmbRadio.SelectedIndex)
                s.CatPuerto = cmbPuerto.Text.Trim()
                s.CatVelocidad = CInt(cmbVelocidad.SelectedItem)
                s.CatModoRadio = modosHamlib(cmbModoRadio.SelectedIndex)
                s.CatSplit = chkSplit.Checked
                s.Save()
                LlenarMenuPuertos()
            ElseIf Not probado Then
                ' Cancel without a test leaves the current connection exactly as it was.
                Return
            End If
            ' Guardado o probado: se vuelve a conectar con lo guardado.
            ConectarCat()
        End Using
    End Sub

End Class
End Namespace
