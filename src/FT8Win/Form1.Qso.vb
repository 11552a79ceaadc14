Imports System.Text.RegularExpressions

Namespace FT8Win
Partial Public Class Form1
    Inherits Form

    '================ PASE AUTOMATICO (QSOs) ================
    ''' <summary>
    ''' Mira un mensaje recibido en busca de QSOs: un CQ, una llamada a
    ''' nosotros o, con doble clic, cualquier otra estacion. Si corresponde,
    ''' arma la respuesta y la deja lista para transmitir en el proximo ciclo.
    ''' </summary>
    Private Sub ResponderA(d As Decodificado, manual As Boolean)
        Dim t = Tokens(d.Texto)
        Dim yo = MiCall
        If t.Length < 2 Then Return

        Dim prox As String = Nothing
        Dim cierra = False

        If t(0) = "CQ" Then
            Dim de = LlamadorDeCQ(t)
            If de = "" OrElse de = yo Then Return
            dxCall = de
            dxGrid = If(EsGrid(t(t.Length - 1)), t(t.Length - 1), "")
            reporteEnviado = FormatoReporte(d.Snr)
            reporteRecibido = ""
            prox = dxCall & " " & yo & " " & MiGrid
        ElseIf t(0) = yo Then
            Dim desde = t(1)
            Dim pasa = If(t.Length >= 3, t(2), "")
            ' A new correspondent clears the grid and both reports so values from the previous
            ' station are not sent to it or carried into its log entry.
            If dxCall <> desde Then
                dxCall = desde
                dxGrid = ""
                reporteEnviado = ""
                reporteRecibido = ""
            End If
            If pasa = "" OrElse EsGrid(pasa) Then
                ' nos llamaron: contestamos con el reporte de la senal recibida
                If pasa <> "" Then dxGrid = pasa
                reporteEnviado = FormatoReporte(d.Snr)
                prox = desde & " " & yo & " " & reporteEnviado
            ElseIf EsReporte(pasa) Then
                ' nos dan reporte: devolvemos el reporte en formato R
                reporteRecibido = pasa
                ' If we never sent a report (we joined mid-sequence), this decode's SNR becomes
                ' the report we send.
                If reporteEnviado = "" Then reporteEnviado = FormatoReporte(d.Snr)
                prox = desde & " " & yo & " R" & reporteEnviado
            ElseIf EsRReporte(pasa) Then
                ' nos confirman el reporte: la secuencia llega a su fin
                reporteRecibido = pasa.Substring(1)
                If reporteEnviado = "" Then reporteEnviado = FormatoReporte(d.Snr)
                prox = desde & " " & yo & " RR73"
                cierra = True
                ' The contact is logged at the moment we answer with RR73, before the message is
                ' sent.
                RegistrarQso()
            ElseIf pasa = "RR73" OrElse pasa = "RRR" Then
                prox = desde & " " & yo & " 73"
                cierra = True
                RegistrarQso()
            ElseIf pasa = "73" Then
                RegistrarQso()
                ' Fin real del QSO. Si transmitimos a mano o hay cola, no limpiamos:
                ' el operador decide el mensaje que sigue.
                If txArmado AndAlso Not manual AndAlso Not chkCola.Checked Then
                    QsoCerrado(Idioma.Tr("QSO con {0} terminado", desde))
                    Return
                End If
                Return
            Else
                ' Any other reply addressed to us is ignored and the state stays as it was.
                Return
            End If
        ElseIf manual Then
            ' Con doble clic podemos llamar a quien queramos aunque no nos haya
            ' contestado: "CALL yo grid".
            Dim otro = t(1)
            If otro = yo Then Return
            dxCall = otro
            dxGrid = If(t.Length >= 3 AndAlso EsGrid(t(2)), t(2), "")
            reporteEnviado = FormatoReporte(d.Snr)
            reporteRecibido = ""
            prox = otro & " " & yo & " " & MiGrid
        Else
            ' Automatic mode only reacts to CQs and to messages addressed to us.
            Return
        End If

        ' A manual answer transmits in the period opposite to the one the message was heard in.
        If manual Then chkPar.Checked = Not EsCicloPar(d.Ciclo)
        ' The station we are now working is removed from the waiting callers.
        llamadores.Remove(dxCall)
        If PrepararTx(prox, cierra) Then
            ' Once the closing message is queued there is no open QSO to show.
            If Not cierra Then MostrarQso()
            If manual AndAlso Not txArmado Then ArmarTx()
        End If
    End Sub

    ''' <summary>
    ''' Separa el mensaje en tokens. El mensaje abreviado de 5 tokens
    ''' ("A RR73; B C -09") se convierte al formato de 3 tokens que el
    ''' programa usa para responder y registrar.
    ''' </summary>
    Private Function Tokens(texto As String) As String()
        ' Angle brackets are dropped so a bracketed call compares equal to the plain one. A
        ' five-token message with "RR73;" second is folded to three tokens: when it starts with
        ' our call it becomes "us other RR73", otherwise "third fourth fifth", so only the part
        ' addressed to us counts.
        Dim partes = texto.Replace("<", "").Replace(">", "").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If partes.Length = 5 AndAlso partes(1) = "RR73;" Then
            Dim yo = MiCall
            Dim otro = partes(3)
            ' A "..." in place of the sending call is replaced by the current dxCall, but only
            ' when the message names us.
            If otro = "..." AndAlso dxCall <> "" Then
                If partes(0) = yo OrElse partes(2) = yo Then otro = dxCall
            End If
            If partes(0) = yo Then Return New String() {yo, otro, "RR73"}
            Return New String() {partes(2), otro, partes(4)}
        End If
        Return partes
    End Function

    Private Shared Function EsGrid(s As String) As Boolean
        ' "RR73" itself matches the grid pattern (R and R fall in A-R, 7 and 3 are digits), so it
        ' has to be excluded by name.
        Return s <> "RR73" AndAlso Regex.IsMatch(s, "^[A-R]{2}[0-9]{2}$")
    End Function

    Private Shared Function EsReporte(s As String) As Boolean
        Return Regex.IsMatch(s, "^[+-][0-9]{2}$")
    End Function

    Private Shared Function EsRReporte(s As String) As Boolean
        Return Regex.IsMatch(s, "^R[+-][0-9]{2}$")
    End Function

    Private Shared Function LlamadorDeCQ(t As String()) As String
        If t.Length = 2 Then Return t(1)
        ' With three tokens the caller is the second token when the last is a grid ("CQ CALL
        ' GRID"), otherwise the third ("CQ X CALL"). With four or more it is always the third
        ' token.
        If t.Length = 3 Then Return If(EsGrid(t(2)), t(1), t(2))
        If t.Length >= 4 Then Return t(2)
        Return ""
    End Function

    Private Shared Function FormatoReporte(snr As Integer) As String
        ' The report is clamped to -30..+49 and written with a sign and two digits: -35 gives
        ' "-30", 5 gives "+05", 0 gives "+00".
        Dim v = Math.Max(-30, Math.Min(49, snr))
        Return If(v >= 0, "+", "-") & Math.Abs(v).ToString("00")
    End Function

    Private Shared Function EsCicloPar(ciclo As Long) As Boolean
        Return ciclo Mod 2L = 0L
    End Function

    ''' <summary>
    ''' Guarda el QSO en curso en el log ADIF (una sola vez cada 10 minutos
    ''' por corresponsal) y lo manda a subir a los servicios.
    ''' </summary>
    Private Sub RegistrarQso()
        If dxCall = "" Then Return
        ' The same station within 10 minutes is not logged again. This lets an "RR73" and the
        ' following "73" both call here and still produce one record. A different call always
        ' logs.
        If dxCall = ultimoRegistrado AndAlso (DateTime.UtcNow - horaUltimoRegistro).TotalMinutes < 10.0 Then Return
        Dim ahora = DateTime.UtcNow
        Dim dial = DialMHz()
        ' The log frequency is the dial plus the audio offset. For example, 14.074 MHz plus 1500
        ' Hz gives 14.075500.
        Dim frec = dial + CDbl(numFrecTx.Value) / 1000000.0
        Dim registro = Campo("CALL", dxCall) & Campo("GRIDSQUARE", dxGrid) &
            If(modoJtty, Campo("MODE", "MFSK") & Campo("SUBMODE", "JTTY"),
               If(modoFT4, Campo("MODE", "MFSK") & Campo("SUBMODE", "FT4"), Campo("MODE", "FT8"))) &
            Campo("RST_SENT", reporteEnviado) & Campo("RST_RCVD", reporteRecibido) &
            Campo("QSO_DATE", ahora.ToString("yyyyMMdd")) & Campo("TIME_ON", ahora.ToString("HHmmss")) &
            Campo("BAND", Banda(dial)) &
            Campo("FREQ", frec.ToString("0.000000", Globalization.CultureInfo.InvariantCulture)) &
            Campo("STATION_CALLSIGN", MiCall) & Campo("MY_GRIDSQUARE", MiGrid) & "<EOR>"
        Try
            Dim ruta = RutaLog()
            ' The ADIF header is written only when the file is first created. Every later record
            ' is appended.
            If Not IO.File.Exists(ruta) Then IO.File.WriteAllText(ruta, Adif.Encabezado())
            IO.File.AppendAllText(ruta, registro & vbCrLf)
            ' These fields and the worked list change only after the append succeeded. A failed
            ' write leaves no trace, so the next attempt is not blocked by the 10-minute rule.
            ultimoRegistrado = dxCall
            ultimoRegistroAdif = registro
            Trabajados.Agregar(dxCall, Banda(dial), dxGrid)
            horaUltimoRegistro = ahora
            lblQso.Text = Idioma.Tr("QSO con {0} registrado en el log", dxCall)
            If modoJtty Then
                AnotarServicio(Idioma.Tr("QSO en JTTY con {0} guardado en el log local (los servicios en linea aun no aceptan JTTY)", dxCall), 0)
                ' Only JTTY contacts advance the serial number, and it stops at the control's
                ' Maximum.
                If numSerie.Value < numSerie.Maximum Then numSerie.Value += 1D
            Else
                SubirQso(registro, dxCall)
            End If
        Catch ex As Exception
            MessageBox.Show(Idioma.Tr("No se pudo guardar el log: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>Ruta del log ADIF en Documentos; si existe el del nombre anterior, se renombra.</summary>
    Private Shared Function RutaLog() As String
        Dim carpeta = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Dim ruta = IO.Path.Combine(carpeta, "Seldetec_log.adi")
        Dim anterior = IO.Path.Combine(carpeta, "FT8Win_log.adi")
        ' The old file is moved only when the new name does not exist yet. If both exist, the old
        ' one is left alone.
        If Not IO.File.Exists(ruta) AndAlso IO.File.Exists(anterior) Then IO.File.Move(anterior, ruta)
        Return ruta
    End Function

    Private Shared Function ServicioActivo(servicio As String) As Boolean
        Select Case servicio
            Case "QRZ"
                Return My.Settings.QrzActivo
            Case "eQSL"
                Return My.Settings.EqslActivo
            Case Else
                ' Any name other than QRZ or eQSL reads the LoTW settings.
                Return My.Settings.LotwActivo
        End Select
    End Function

    Private Shared Function ServicioConfigurado(servicio As String) As Boolean
        Select Case servicio
            Case "QRZ"
                Return Credenciales.Descifrar(My.Settings.QrzApiKey) <> ""
            Case "eQSL"
                Return My.Settings.EqslUsuario <> "" AndAlso Credenciales.Descifrar(My.Settings.EqslClave) <> ""
            Case Else
                Return My.Settings.LotwTqsl <> "" AndAlso My.Settings.LotwUbicacion <> ""
        End Select
    End Function

    ''' <summary>Muestra la ventana de trafico, o la trae al frente si ya esta abierta.</summary>
    Private Sub MostrarTrafico()
        ' A closed window is disposed, so a new one is created instead of reused.
        If ventanaTrafico Is Nothing OrElse ventanaTrafico.IsDisposed Then
            ventanaTrafico = New FrmTrafico()
            ventanaTrafico.Show(Me)
            Return
        End If
        If ventanaTrafico.WindowState = FormWindowState.Minimized Then ventanaTrafico.WindowState = FormWindowState.Normal
        ventanaTrafico.Activate()
    End Sub

    ''' <summary>Escribe una linea en la lista de mensajes, con marca de bien o de error.</summary>
    Private Sub AnotarServicio(texto As String, Optional estado As Integer = 0)
        If Me.IsDisposed Then Return
        ' estado 2 marks an error, 1 marks success, and anything else adds no mark.
        Dim marca = If(estado = 2, MarcaError, If(estado = 1, MarcaBien, ""))
        lstMensajes.Items.Add("*** " & marca & texto)
        lstMensajes.TopIndex = Math.Max(0, lstMensajes.Items.Count - 1)
    End Sub

    ''' <summary>Cuantos QSOs hay en cola de envio, contando todos los servicios.</summary>
    Private Function ContarPendientes() As Integer
        Dim total = 0
        For Each servicio In Servicios
            total += ColaPendientes.Cantidad(servicio)
        Next
        Return total
    End Function

    ''' <summary>Prende o apaga el aviso de QSOs sin subir segun haya en cola.</summary>
    Private Sub ActualizarIndicadorPendientes()
        If Me.IsDisposed Then Return
        Dim n = ContarPendientes()
        lnkPendientes.Visible = n > 0
        If n > 0 Then lnkPendientes.Text = "⚠ " & Idioma.Tr("{0} QSOs sin subir", n)
    End Sub

    Private Sub lnkPendientes_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkPendientes.LinkClicked
        SubirPendientes(False)
    End Sub

    Private Sub LlenarBandas()
        Dim actual = If(cmbBanda.SelectedItem Is Nothing, "20m", cmbBanda.SelectedItem.ToString().Split(" "c)(0))
        cmbBanda.Items.Clear()
        cmbBanda.Items.AddRange(If(modoJtty, FrecuenciasJTTY, If(modoFT4, FrecuenciasFT4, FrecuenciasFT8)))
        For i = 0 To cmbBanda.Items.Count - 1
            ' The selection is matched by band name (the first token), so switching modes keeps
            ' the same band when the new list has it.
            If cmbBanda.Items(i).ToString().Split(" "c)(0) = actual Then cmbBanda.SelectedIndex = i : Exit For
        Next
        ' If the previous band is not in the new list, the first entry is selected.
        If cmbBanda.SelectedIndex < 0 Then cmbBanda.SelectedIndex = 0
    End Sub

    Private Sub cmbModo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbModo.SelectedIndexChanged
        Dim nuevoFT4 = (cmbModo.SelectedIndex = 1)
        Dim nuevoJtty = (cmbModo.SelectedIndex = 2)
        ' Resetting the index below raises this event again. This check makes that second call
        ' return at once.
        If nuevoFT4 = modoFT4 AndAlso nuevoJtty = modoJtty Then Return
        ' Si JTTY no esta disponible, AsegurarJtty ya aviso y volvemos al modo anterior.
        If nuevoJtty AndAlso Not AsegurarJtty() Then
            cmbModo.SelectedIndex = If(modoFT4, 1, 0)
            Return
        End If

        ' Cada modo es un mundo aparte: cambiarlo a mitad de un QSO lo corta
        If txArmado Then DesarmarTx(Idioma.Tr("Modo cambiado: transmision detenida"))
        planActual = Nothing
        llamadores.Clear()
        jttyHilo = Nothing
        modoFT4 = nuevoFT4
        modoJtty = nuevoJtty
        cicloActual = -1
        LlenarBandas()
        chkPar.Text = If(modoFT4, Idioma.Tr("Par (00/15/30/45)"), Idioma.Tr("Par (00/30)"))
        ' Cada modo deja el rectangulo de nuestra transmision del ancho real
        ' de su senal
        cascada.AnchoTxHz = If(modoJtty, AnchoJttyHz, If(modoFT4, 83.0F, 50.0F))
        cascada.Invalidate()
        ' En JTTY no hay columnas par/impar, ni secuencia automatica ni cola
        chkPar.Enabled = Not modoJtty
        chkAutoSeq.Visible = Not modoJtty
        chkCola.Visible = Not modoJtty
        pnlMacros.Visible = modoJtty
        grpQso.Height = If(modoJtty, 248, 160)
        lblTx.Top = If(modoJtty, 178, 90)
        lblAyudaColores.Visible = Not modoJtty
        autoCqActivo = False
        colaJtty.Clear() : ActualizarColaJtty()
        ' A MaxLength of 0 means no limit on the TextBox outside JTTY.
        txtMensaje.MaxLength = If(modoJtty, MaxLetrasJtty, 0)
        lblMensaje.Text = If(modoJtty, Idioma.Tr("Mensaje (Enter = transmitir ya)"), Idioma.Tr("Mensaje (Enter = cambiarlo)"))
        If modoJtty Then
            ' En JTTY el QSO no se sigue paso a paso: el texto arranca con la
            ' primera macro.
            TerminarQso()
            txtMensaje.Text = ExpandirMacro(macroTexto(0))
            lblTx.ForeColor = SystemColors.ControlText
            lblTx.Text = Idioma.Tr("JTTY: escribe y presiona Enter, o usa F1 a F8 (con Shift: banco 2). Doble clic en un mensaje para contestar.")
            If waveIn IsNot Nothing Then IniciarJtty()
        ElseIf MiCall <> "" AndAlso MiGrid <> "" Then
            txtMensaje.Text = "CQ " & MiCall & " " & MiGrid
            lblTx.ForeColor = SystemColors.ControlText
            lblTx.Text = Idioma.Tr("Doble clic en un mensaje para contestar.")
        End If
        lstMensajes.Items.Add("====== " & Idioma.Tr("Modo") & " " & cmbModo.Text & " ======")
        lstMensajes.TopIndex = Math.Max(0, lstMensajes.Items.Count - 1)
    End Sub

    ''' <summary>
    ''' Frecuencia del dial para reportar en el log, en MHz. Prioriza la leida
    ''' por CAT, luego la del campo libre donde el operador puede escribir otra.
    ''' </summary>
    Private Function DialMHz() As Double
        ' Dial priority: the CAT reading, then the typed value (a comma is accepted as the decimal
        ' mark), then the last token of the band entry. If nothing parses, the result is 0, which
        ' Banda maps to "".
        If Cat.Conectado AndAlso dialCatHz > 0 Then Return dialCatHz / 1000000.0
        Dim otra As Double
        Dim escrita = txtDialOtra.Text.Trim().Replace(",", ".")
        If escrita <> "" AndAlso Double.TryParse(escrita, Globalization.NumberStyles.Float,
                Globalization.CultureInfo.InvariantCulture, otra) AndAlso otra > 0 Then Return otra
        If cmbBanda.SelectedItem Is Nothing Then Return 0
        Dim partes = cmbBanda.SelectedItem.ToString().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim mhz As Double
        Double.TryParse(partes(partes.Length - 1), Globalization.NumberStyles.Float,
                        Globalization.CultureInfo.InvariantCulture, mhz)
        Return mhz
    End Function

    '================ LECTURA DE DIAL POR CAT ================
    ''' <summary>
    ''' Con CAT conectado, el campo del dial muestra la frecuencia del radio
    ''' y no se edita; sin CAT vuelve a ser el campo libre.
    ''' </summary>
    Private Sub MostrarEstadoCat()
        If Cat.Conectado Then
            txtDialOtra.ReadOnly = True
            txtDialOtra.BackColor = Color.FromArgb(225, 245, 225)
            txtDialOtra.Text = (dialCatHz / 1000000.0).ToString("0.000###", Globalization.CultureInfo.InvariantCulture)
            ayudaCat.SetToolTip(txtDialOtra, Idioma.Tr("Frecuencia del radio, leida por CAT (Hamlib)."))
            Return
        End If
        ' The text is cleared only if it was showing the CAT frequency. A value the operator typed
        ' is kept.
        If txtDialOtra.ReadOnly Then txtDialOtra.Text = ""
        txtDialOtra.ReadOnly = False
        txtDialOtra.BackColor = SystemColors.Window
        ayudaCat.SetToolTip(txtDialOtra, Idioma.Tr("Otra frecuencia de dial en MHz (ej. 14.080). Si esta vacia se usa la de la lista.") &
            If(My.Settings.CatModelo = 0, "", vbCrLf & Idioma.Tr("CAT desconectado: {0}", Cat.UltimoError)))
    End Sub

    ''' <summary>
    ''' Lo que hay que correr la frecuencia de audio para que el TX caiga
    ''' exacto debajo del mensaje. Cero salvo que haya CAT y el split este puesto.
    ''' </summary>
    Private Function DesplazamientoSplit() As Integer
        If Not Cat.Conectado OrElse Not My.Settings.CatSplit Then Return 0
        Return Cat.DesplazamientoFakeIt(CDbl(numFrecTx.Value))
    End Function

    ''' <summary>El operador arrastro el nivel de salida: se aplica al vuelo.</summary>
    Private Sub trkTx_Scroll(sender As Object, e As EventArgs) Handles trkTx.Scroll
        ActualizarNivelTx()
    End Sub

    ''' <summary>
    ''' Lleva el valor del trackbar al volumen del audio de TX y a la
    ''' etiqueta, en porcentaje y en dB. El 0% (-inf dB) es mudo.
    ''' </summary>
    Private Sub ActualizarNivelTx()
        volumenTx = trkTx.Value / 100.0F
        Dim vol = volumenEnCurso
        If vol IsNot Nothing Then vol.Volume = volumenTx
        ' The level is converted to dB: 50% gives 20*log10(0.5) = -6.0 dB. 0% is shown as -inf
        ' instead of taking Log10(0).
        Dim db = If(trkTx.Value = 0, "-inf", (20.0 * Math.Log10(volumenTx)).ToString("0.0"))
        lblNivelTx.Text = trkTx.Value & "% (" & db & " dB)"
    End Sub

    ''' <summary>Un campo ADIF: "&lt;NOMBRE:largo&gt;valor ". Vacio, no va.</summary>
    Private Shared Function Campo(nombre As String, valor As String) As String
        If String.IsNullOrEmpty(valor) Then Return ""
        ' The length is the character count of the value: Campo("CALL", "X1Y") gives "<CALL:3>X1Y
        ' ". Empty or null values are left out entirely, so an unknown grid or band writes no
        ' field.
        Return "<" & nombre & ":" & valor.Length & ">" & valor & " "
    End Function

    ''' <summary>Nombre de la banda a partir de la frecuencia del dial, en MHz.</summary>
    Private Shared Function Banda(mhz As Double) As String
        Dim limites() As Double = {1.8, 3.5, 5.3, 7.0, 10.1, 14.0, 18.068, 21.0, 24.89, 28.0, 50.0, 70.0, 144.0, 222.0, 420.0, 1240.0}
        Dim hasta() As Double = {2.0, 4.0, 5.45, 7.3, 10.15, 14.35, 18.168, 21.45, 24.99, 29.7, 54.0, 71.0, 148.0, 225.0, 450.0, 1300.0}
        Dim nombres() As String = {"160m", "80m", "60m", "40m", "30m", "20m", "17m", "15m", "12m", "10m", "6m", "4m", "2m", "1.25m", "70cm", "23cm"}
        For i = 0 To limites.Length - 1
            ' Both edges are inclusive. A frequency outside every range returns "", and Campo then
            ' omits BAND.
            If mhz >= limites(i) AndAlso mhz <= hasta(i) Then Return nombres(i)
        Next
        Return ""
    End Function

    '================ PTT ================
    ''' <summary>
    ''' Deja listo el PTT segun lo elegido en el menu Configurar: abre el
    ''' puerto manual, o se asegura de la conexion CAT. Devuelve si la
    ''' transmision puede arrancar.
    ''' </summary>
    Private Function AbrirPuertoPtt() As Boolean
        If lineaPtt = 3 Then
            If Not Cat.Conectado Then
                MessageBox.Show(Idioma.Tr("PTT_CAT_SIN_RADIO"), NombrePrograma)
                Return False
            End If
            mnuPuerto.Enabled = False   ' el puerto lo maneja Hamlib
            Return True
        End If
        If puertoPtt IsNot Nothing AndAlso puertoPtt.IsOpen Then Return True
        If puertoSel = "" Then
            MessageBox.Show(Idioma.Tr("Elige el puerto del PTT en Configurar > Puerto PTT."))
            Return False
        End If
        Try
            puertoPtt = New IO.Ports.SerialPort(puertoSel)
            ' RTS and DTR are set low before Open so the radio is not keyed while the port comes
            ' up.
            puertoPtt.RtsEnable = False : puertoPtt.DtrEnable = False
            puertoPtt.Open() : puertoPtt.RtsEnable = False
            mnuPuerto.Enabled = False   ' no se cambia con la cola de TX armada
            Return True
        Catch ex As Exception
            MessageBox.Show(Idioma.Tr("No se pudo abrir {0}: {1}", puertoSel, ex.Message) _
                & vbCrLf & vbCrLf & Idioma.Tr("Si WSJT-X esta abierto, cierralo: no pueden usar el mismo puerto a la vez."))
            puertoPtt = Nothing
            Return False
        End Try
    End Function

    ''' <summary>Enciende o apaga el PTT segun la linea y la interfaz elegidas.</summary>
    Private Sub Ptt(encendido As Boolean)
        Try
            If lineaPtt = 3 Then
                If Not Cat.PonerPtt(encendido) Then Throw New InvalidOperationException(If(Cat.Conectado, Cat.UltimoError, Idioma.Tr("PTT_CAT_SIN_RADIO")))
                Return
            End If
            If puertoPtt Is Nothing OrElse Not puertoPtt.IsOpen Then Return
            ' lineaPtt 0 keys RTS only, 1 keys DTR only, and any other serial value keys both. 3
            ' goes through CAT instead.
            puertoPtt.RtsEnable = encendido AndAlso lineaPtt <> 1
            puertoPtt.DtrEnable = encendido AndAlso lineaPtt <> 0
        Catch ex As Exception
            ' The operator is told that the radio may not have switched; this may run on the TX thread.
            If Not IsDisposed AndAlso IsHandleCreated Then BeginInvoke(Sub() AnotarServicio("PTT: " & Idioma.Tr("error: {0}", ex.Message), 2))
        End Try
    End Sub

    Private Sub CerrarPuertoPtt()
        ' PTT is dropped before the port closes.
        Ptt(False)
        Try
            If puertoPtt IsNot Nothing Then puertoPtt.Close()
        Catch
        End Try
        puertoPtt = Nothing
        mnuPuerto.Enabled = True
    End Sub

    Private Sub btnTx_Click(sender As Object, e As EventArgs) Handles btnTx.Click
        If txArmado Then
            ' Cancelling a transmission also stops automatic CQ.
            autoCqActivo = False
            DesarmarTx(Idioma.Tr("Transmision cancelada"))
            Return
        End If
        If modoJtty Then TransmitirJtty(txtMensaje.Text, False) : Return
        If AplicarMensajeManual(txtMensaje.Text) Then ArmarTx()
    End Sub

    Private Sub txtMensaje_KeyDown(sender As Object, e As KeyEventArgs) Handles txtMensaje.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Suppressing the key keeps Enter from beeping or reaching the TextBox.
            e.SuppressKeyPress = True
            If modoJtty Then TransmitirJtty(txtMensaje.Text, False) : Return
            If AplicarMensajeManual(txtMensaje.Text) Then
                lblTx.ForeColor = SystemColors.ControlText
                lblTx.Text = Idioma.Tr("Proximo mensaje: {0}", planActual.Texto) _
                    & If(txArmado, "", "  (" & Idioma.Tr("dale Transmitir") & ")")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Toma un mensaje escrito a mano, lo traduce a la secuencia (avanza o
    ''' retrocede segun corresponda) y deja listo el plan. El operador queda
    ''' siempre al tanto del proximo mensaje y decide cuando transmitir.
    ''' </summary>
    Private Function AplicarMensajeManual(texto As String) As Boolean
        texto = texto.Trim().ToUpper()
        Dim t = Tokens(texto)
        Dim cierra = False
        If t.Length >= 1 AndAlso t(0) = "CQ" Then
            ' A CQ typed by hand drops the current QSO.
            TerminarQso()   ' un CQ nuevo suspende el QSO en curso
        ElseIf t.Length >= 3 AndAlso t(1) = MiCall Then
            ' El primer token dice con quien es el QSO; el ultimo confirma el
            ' avance de la secuencia: reporte, reporte en R o cierre.
            If t(0) <> dxCall Then dxCall = t(0) : dxGrid = "" : reporteEnviado = "" : reporteRecibido = ""
            Dim ultimo = t(t.Length - 1)
            If EsReporte(ultimo) Then reporteEnviado = ultimo
            ' An "R" report stores only the report part, without the R.
            If EsRReporte(ultimo) Then reporteEnviado = ultimo.Substring(1)
            If ultimo = "RR73" OrElse ultimo = "RRR" OrElse ultimo = "73" Then cierra = True : RegistrarQso() Else MostrarQso()
        End If
        Return PrepararTx(texto, cierra)
    End Function

    Private Sub MostrarQso()
        If dxCall = "" Then Return
        ' When the QSO has no grid yet, one already seen from this call is used.
        If dxGrid = "" AndAlso gridsVistos.ContainsKey(dxCall) Then dxGrid = gridsVistos(dxCall)
        Dim txt = "QSO: " & dxCall
        Dim pais = Paises.Buscar(dxCall)
        Dim datos As New List(Of String)
        If dxGrid <> "" Then datos.Add(dxGrid)
        If pais <> "" Then datos.Add(pais)
        If datos.Count > 0 Then txt &= "  (" & String.Join(", ", datos) & ")"
        ' Distance and bearing are shown only when our own grid is a valid four-character locator.
        If dxGrid <> "" AndAlso EsGrid(MiGrid) Then
            Dim dist As Double, rumbo As Double
            DistanciaYRumbo(MiGrid, dxGrid, dist, rumbo)
            txt &= vbCrLf & dist.ToString("N0") & " km,  " & Idioma.Tr("rumbo") & " " & rumbo.ToString("0") & "°"
        End If
        lblQso.Text = txt
    End Sub

    Private Sub btnReset_Click(sender As Object, e As EventArgs) Handles btnReset.Click
        Dim anterior = dxCall
        DesarmarTx(If(anterior <> "", Idioma.Tr("QSO con {0} cancelado", anterior), Idioma.Tr("Listo para llamar CQ")))
        TerminarQso()
        llamadores.Clear()
        If modoJtty Then
            autoCqActivo = False : colaJtty.Clear() : ActualizarColaJtty()
            txtMensaje.Text = ExpandirMacro(macroTexto(0)) : Return
        End If
        ' After a reset a CQ is prepared but not armed.
        If MiCall <> "" AndAlso MiGrid <> "" Then PrepararTx("CQ " & MiCall & " " & MiGrid, False)
    End Sub

    Private Sub TerminarQso()
        dxCall = "" : dxGrid = "" : reporteEnviado = "" : reporteRecibido = ""
        lblQso.Text = ""
    End Sub

End Class
End Namespace
