Imports System.Threading
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Namespace FT8Win
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Barra de nivel del canal de recepcion
    'Menu de salidas de audio
    'Si hay una prueba de PTT teclada ahora mismo
    'Control del tono de audio que genera FT8
    'Pantalla que informa de lo que la propia maquina esta transmitiendo
    'Frecuencia de audio que maneja la maquina
    'Si usamos el interfaz JTTY en lugar del FT8
    'Maximo de caracteres de un mensaje JTTY
    'Estaciones que aun no se han atendido
    'CQ automatico
    'Tasa de muestreo de la salida de audio de transmision
    'Si hay transmision armada o en curso y el volumen con el que se esta emitiendo
    'Frecuencia tal cual la tiene la maquina para restaurarla al llevar el VFO
    'Generador de tono para sintonizar (Tune)
    'Datos de la estacion con la que se trabaja, para los %H %L del JTTY

    Private Sub AvisoJtty(texto As String)
        lblTx.ForeColor = SystemColors.ControlText
        ' Text is only assigned when it changes, since RevisarCqAuto calls this again and again.
        If lblTx.Text <> texto Then lblTx.Text = texto
    End Sub

    'Llamar a una estacion con el CQ, o responder con el intercambio, segun toque
    Private Sub EnviarMacro(indice As Integer, Optional automatico As Boolean = False)
        ' Only JTTY mode and indexes 0..15, the 16 macros, are accepted.
        If Not modoJtty OrElse indice < 0 OrElse indice >= NumMacros Then Exit Sub
        Dim raw = If(macroTexto(indice), "")
        If raw.Trim = "" Then Exit Sub
        ' %H needs a station, so dxCall must be set first.
        If raw.Contains("%H") AndAlso dxCall = "" Then
            AvisoJtty(Idioma.Tr("Primero doble clic en un mensaje de la estacion (o escribe el mensaje a mano)."))
            Exit Sub
        End If
        Dim atiendeA As Boolean = raw.Contains("%Q")
        If atiendeA AndAlso colaJtty.Count = 0 Then
            AvisoJtty(Idioma.Tr("No hay ninguna estacion en cola para atender."))
            Exit Sub
        End If
        Dim texto = ExpandirMacro(raw)
        Dim esCq = automatico OrElse
                   (chkAutoCq.Checked AndAlso Array.IndexOf(texto.Split(" "c), "CQ") >= 0 AndAlso Not atiendeA)
        If Not TransmitirJtty(texto, esCq) Then
            autoCqActivo = False
            Exit Sub
        End If
        If esCq Then
            ' An automatic call adds one to the count, while a CQ sent by hand restarts it at 1.
            ' This way RevisarCqAuto's limit of 30 counts from the last manual call.
            cqAutoHechos = If(automatico, cqAutoHechos + 1, 1)
            autoCqActivo = True
        End If
        'Si la macro cierra el QSO, se guarda en el log y se limpian los datos de la estacion
        If raw.Contains("%L") AndAlso dxCall <> "" Then
            ' Logging and clearing come before the %Q step below. A macro with both %L and %Q
            ' therefore logs the old station before the next one from the queue becomes dxCall.
            RegistrarQso() : dxCall = "" : dxGrid = "" : reporteEnviado = "" : reporteRecibido = ""
        End If
        If atiendeA Then
            ' The queue is not empty here, because the %Q check above returned early on an empty
            ' queue.
            dxCall = colaJtty(0) : colaJtty.RemoveAt(0)
            ActualizarColaJtty()
            ' A 599 in the sent text is recorded as the report given.
            If Array.IndexOf(texto.Split(" "c), "599") >= 0 Then reporteEnviado = "599"
            MostrarQso()
        End If
    End Sub

    'Llamada periodica: avanza el CQ automatico mientras espera la respuesta
    Private Sub RevisarCqAuto()
        If Not chkAutoCq.Checked Then
            autoCqActivo = False : Exit Sub
        End If
        ' Seconds left until the next automatic call. Zero or less means it is due now.
        Dim espera = (proximoCqAuto - Date.UtcNow).TotalSeconds
        If espera > 0 Then
            AvisoJtty(Idioma.Tr("CQ automatico: siguiente llamada en {0} s (Esc para detenerlo)",
                                CInt(Math.Ceiling(espera))))
        ElseIf cqAutoHechos >= MaxCqAuto Then
            autoCqActivo = False
            AvisoJtty(Idioma.Tr("CQ automatico detenido despues de {0} llamadas.", MaxCqAuto))
        Else
            EnviarMacro(0, True)
        End If
    End Sub

    'Una estacion manda algo en modo JTTY: responde al que toca o la mete en cola
    Private Sub RevisarLlamadaJtty(d As Decodificado, banda As String)
        Dim palabras = d.Texto.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If palabras.Length = 0 Then Exit Sub
        Dim miIndicativo = MiCall
        Dim diceMiCall = Array.IndexOf(palabras, miIndicativo) >= 0
        ' Within 56.4 Hz either side of the TX audio frequency, or whatever CercaDeRx accepts,
        ' counts as near.
        Dim textoProximo = CercaDeRx(d) OrElse Math.Abs(d.Freq - CSng(numFrecTx.Value)) <= 56.4F
        Dim responderA As String = ""
        If palabras.Length = 1 Then
            'Mensaje de una sola palabra cerca de nuestra frecuencia poco despues de un CQ: nos responden
            If textoProximo AndAlso (DateTime.UtcNow - ultimoCqJtty).TotalSeconds < 90 Then
                responderA = EmisorJtty(d.Texto, False)
            End If
        ElseIf diceMiCall AndAlso Array.IndexOf(palabras, "CQ") < 0 Then
            'Mensaje con mi indicativo que no es un CQ
            responderA = EmisorJtty(d.Texto, False)
        End If

        'Con un QSO abierto, recogemos el reporte y el grid de la otra estacion
        If dxCall <> "" AndAlso (diceMiCall OrElse textoProximo) Then
            ' The report and grid are only taken when the sender is unknown or is the current
            ' station. A third station's grid is never stored as dxGrid.
            If (responderA = "" OrElse responderA = dxCall) AndAlso (d.Emisor = "" OrElse d.Emisor = dxCall) Then
                If palabras.Length > 1 Then
                    If Array.IndexOf(palabras, "599") >= 0 OrElse Array.IndexOf(palabras, "5NN") >= 0 Then reporteRecibido = "599"
                    For Each p In palabras
                        ' Our own grid and RR73 are skipped, and the grid is only reassigned when
                        ' it changes.
                        If EsGrid(p) AndAlso p <> MiGrid AndAlso p <> "RR73" AndAlso dxGrid <> p Then
                            dxGrid = p : MostrarQso() 'actualizamos el grid de la estacion con la que tenemos QSO
                        End If
                    Next
                End If
            End If
        End If
        ' The first caller becomes the QSO station. Later callers are queued once each, with no
        ' duplicates.
        If responderA <> "" AndAlso responderA <> dxCall Then
            If autoCqActivo Then autoCqActivo = False 'Paramos el CQ, nos estan llamando
            If dxCall = "" Then
                dxCall = responderA : PonerFrecRx(d.Freq) : MostrarQso()
                ' The message box is not overwritten while a transmission is running.
                If Not txEnCurso Then txtMensaje.Text = ExpandirMacro(macroTexto(1))
                AvisoJtty(Idioma.Tr("{0} te llama: F2 para darle el intercambio.", responderA))
            ElseIf Not colaJtty.Contains(responderA) Then
                colaJtty.Add(responderA) : ActualizarColaJtty()
            End If
        End If
    End Sub

    'Editor de las macros
    Private Sub EditarMacros()
        Using frm As New Form
            frm.Text = Idioma.Tr("Macros de JTTY") : frm.Icon = IconoSeldetec : frm.Font = Font
            frm.FormBorderStyle = FormBorderStyle.FixedDialog : frm.StartPosition = FormStartPosition.CenterParent
            frm.MinimizeBox = False : frm.MaximizeBox = False : frm.ShowInTaskbar = False
            frm.AutoScaleMode = AutoScaleMode.None
            Dim txtNombre(NumMacros - 1) As TextBox, txtTexto(NumMacros - 1) As TextBox
            Dim c As Integer
            frm.Controls.Add(New Label() With {.Text = Idioma.Tr("Tecla"), .AutoSize = True, .Location = New Point(12, 10)})
            frm.Controls.Add(New Label() With {.Text = Idioma.Tr("Nombre"), .AutoSize = True, .Location = New Point(90, 10)})
            frm.Controls.Add(New Label() With {.Text = Idioma.Tr("Texto que se transmite"), .AutoSize = True, .Location = New Point(180, 10)})
            c = 30
            For i = 0 To NumMacros - 1
                ' A 10 px gap separates the F keys from the Shift+F keys.
                If i = 8 Then c += 10
                frm.Controls.Add(New Label() With {.Text = If(i >= 8, "Shift+", "") & "F" & (i Mod 8 + 1),
                    .AutoSize = True, .Location = New Point(12, c + 3)})
                txtNombre(i) = New TextBox() With {.Text = macroNombre(i),
                    .MaxLength = 7, .Location = New Point(90, c), .Width = 80}
                txtTexto(i) = New TextBox() With {.Text = macroTexto(i), .MaxLength = 100,
                    .Location = New Point(180, c), .Width = 326,
                    .CharacterCasing = CharacterCasing.Upper, .Font = New Font("Consolas", 9.5F)}
                frm.Controls.Add(txtNombre(i)) : frm.Controls.Add(txtTexto(i))
                c += 26
            Next
            c += 10
            frm.Controls.Add(New Label() With {.Text = Idioma.Tr("Intercambio (%E)"), .AutoSize = True,
                .Location = New Point(12, c + 3)})
            Dim txtIntercambio As New TextBox() With {.Text = intercambioJtty, .MaxLength = 30,
                .Location = New Point(180, c), .Width = 150, .CharacterCasing = CharacterCasing.Upper, .Font = New Font("Consolas", 9.5F)}
            frm.Controls.Add(txtIntercambio)
            c += 34
            frm.Controls.Add(New Label() With {.Text = Idioma.Tr("AYUDA_MACROS"), .AutoSize = False,
                .ForeColor = Color.DimGray, .Location = New Point(12, c), .Size = New Size(496, 112)})
            c += 120
            Dim btnRestaurar As New Button() With {.Text = Idioma.Tr("Restaurar originales"),
                .Size = New Size(170, 30), .Location = New Point(12, c)}
            Dim btnAceptar As New Button() With {.Text = Idioma.Tr("Aceptar"),
                .Size = New Size(95, 30), .Location = New Point(312, c), .DialogResult = DialogResult.OK}
            Dim btnCancelar As New Button() With {.Text = Idioma.Tr("Cancelar"),
                .Size = New Size(95, 30), .Location = New Point(413, c), .DialogResult = DialogResult.Cancel}
            frm.ClientSize = New Size(520, c + 30 + 14)
            AddHandler btnRestaurar.Click, Sub()
                                               For i = 0 To NumMacros - 1
                                                   txtNombre(i).Text = MacrosPorDefecto()(i)(0) : txtTexto(i).Text = MacrosPorDefecto()(i)(1)
                                               Next
                                               txtIntercambio.Text = IntercambioPorDefecto()
                                           End Sub
            frm.Controls.Add(btnRestaurar) : frm.Controls.Add(btnAceptar) : frm.Controls.Add(btnCancelar)
            frm.AcceptButton = btnAceptar : frm.CancelButton = btnCancelar
            ' Cancel leaves the macros and the exchange as they were.
            If frm.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            For i = 0 To NumMacros - 1
                ' Names and texts are stored trimmed and then saved.
                macroNombre(i) = txtNombre(i).Text.Trim : macroTexto(i) = txtTexto(i).Text.Trim
            Next
            intercambioJtty = txtIntercambio.Text.Trim
            GuardarMacros() : ActualizarBotonesMacro()
        End Using
    End Sub

    'F1-F8 y Shift+F1-F8 cuando la ventana principal tiene el foco
    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If modoJtty Then
            If e.KeyCode >= Keys.F1 AndAlso e.KeyCode <= Keys.F8 AndAlso (e.Modifiers = 0 OrElse
                                                                        e.Modifiers = Keys.Shift) Then
                'F1..F8 macros 1..8, Shift+F1..F8 macros 9..16
                e.Handled = True : e.SuppressKeyPress = True
                ' F1..F8 give indexes 0..7 and Shift adds 8, so the 16 macros map to 0..15. For
                ' example, Shift+F3 gives 2 + 8 = 10. Any other modifier, such as Ctrl, falls
                ' through untouched.
                EnviarMacro(CInt(e.KeyCode - Keys.F1) + If(e.Modifiers = Keys.Shift, 8, 0))
            ElseIf e.KeyCode = Keys.Escape AndAlso e.Modifiers = 0 AndAlso (txEnCurso OrElse autoCqActivo) Then
                e.Handled = True
                ' The auto CQ state is saved before clearing it, so the right message is shown
                ' when no transmission is running.
                Dim parabaAuto = autoCqActivo : autoCqActivo = False
                If txEnCurso Then
                    DesarmarTx(Idioma.Tr("Transmision cancelada"))
                ElseIf parabaAuto Then
                    AvisoJtty(Idioma.Tr("CQ automatico detenido."))
                End If
            End If
        End If
    End Sub

    'Transmite un mensaje JTTY: primero en el hilo de la ventana, luego la salida de radio y el audio en uno auxiliar
    Private Function TransmitirJtty(texto As String, Optional seguirAuto As Boolean = False) As Boolean
        ' The text is trimmed and set to upper case before anything is checked or sent.
        texto = If(texto, "").Trim.ToUpperInvariant
        If texto = "" Then Return False
        If txEnCurso Then
            lblTx.ForeColor = SystemColors.ControlText
            lblTx.Text = Idioma.Tr("Ya hay una transmision en curso (Esc o 'Cancelar TX' para cortarla).")
            Return False
        End If
        If MiCall = "" Then
            MessageBox.Show(Idioma.Tr("Escribe tu indicativo y tu grid en Configurar > Mi estacion."))
            Return False
        End If
        If salidaSel < 0 Then
            MessageBox.Show(Idioma.Tr("Elige la salida de audio en Configurar > Salida de audio.")) : Return False
        End If
        If Not AsegurarJtty() Then Return False
        'No se transmite con la prueba de PTT ni con Tune activos
        If pruebaPttActiva Then TerminarPruebaPtt("")
        If tuneActivo Then DetenerTune("")
        Dim desp = DesplazamientoSplit()
        Dim frec = CSng(numFrecTx.Value)
        'La onda la genera el motor JTTY
        Dim mostrado As String = ""
        Dim onda As Single() = Nothing
        Try
            ' The JTTY engine is only used under jttyCandado. mostrado receives the text as the
            ' engine will actually send it.
            SyncLock jttyCandado : onda = jtty.Transmitir(texto, frec - desp, mostrado) : End SyncLock
            mostrado = LimpiarJtty(mostrado)
        Catch ex As Exception
            MessageBox.Show(Idioma.Tr("Error al transmitir: {0}", ex.Message)) : Return False
        End Try
        ' An empty wave means the engine rejected the text.
        If onda Is Nothing OrElse onda.Length = 0 Then
            MessageBox.Show(Idioma.Tr("Ese texto no se puede enviar en JTTY (maximo {0} caracteres).", MaxLetrasJtty), NombrePrograma)
            Return False
        End If
        ' The PTT port is opened before any TX state is set. If it fails, nothing is left armed.
        If Not AbrirPuertoPtt() Then Return False
        'Si el mensaje lleva el reporte 599, lo damos por enviado
        Dim palabras = mostrado.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If dxCall <> "" AndAlso Array.IndexOf(palabras, "599") >= 0 Then reporteEnviado = "599"
        If Array.IndexOf(palabras, "CQ") >= 0 Then
            ' This holds the moment the CQ audio ends, not when it starts. For example, 120000
            ' samples at 12000 Hz give now + 10 s. The 90 s reply window in RevisarLlamadaJtty
            ' counts from there.
            ultimoCqJtty = DateTime.UtcNow.AddSeconds(onda.Length / CDbl(SampleRate))
        End If
        ' A transmission that is not part of the automatic CQ stops it.
        If Not seguirAuto Then autoCqActivo = False
        ' Date.MaxValue keeps the automatic CQ from firing again until a new time is set for the
        ' next call.
        proximoCqAuto = Date.MaxValue
        txArmado = True : txEnCurso = True
        btnTx.Text = Idioma.Tr("Cancelar TX") : btnTx.BackColor = Color.Orange
        mnuSalida.Enabled = False : numFrecTx.Enabled = False
        txtMensaje.Text = mostrado : txtMensaje.SelectAll()
        Dim dur = onda.Length / CDbl(SampleRate)
        lblTx.ForeColor = Color.Red
        lblTx.Text = $"TX JTTY ({dur:F0} s)  {mostrado}"
        lstMensajes.Items.Add(New Decodificado() With {.Hora = DateTime.UtcNow, .EsTx = True, .EsJtty = True,
                                                     .Completo = True, .Freq = frec, .Texto = mostrado})
        lstMensajes.TopIndex = Math.Max(0, lstMensajes.Items.Count - 1)
        ' The output is copied now, so the background thread keeps the device chosen at the start
        ' even if salidaSel later changes.
        Dim dispositivo = salidaSel
        Task.Run(Sub() TransmitirJttyFondo(onda, desp, dispositivo))
        Return True
    End Function

    'Hilo de la transmision JTTY con salida de radio y audio
    Private Sub TransmitirJttyFondo(onda As Single(), desplazamiento As Integer, dispositivo As Integer)
        Dim cancelado As Boolean = False
        ' The dial frequency is captured before the shift so Finally restores it. For example,
        ' 14074000 + 1500 is sent, and 14074000 is restored afterwards.
        Dim dialOrig As Long = dialCatHz
        Try
            If Cat.Conectado AndAlso desplazamiento <> 0 AndAlso dialOrig > 0 Then
                vfoDesplazado = True : Cat.PonerFrecuencia(dialOrig + desplazamiento)
            End If
            ' After keying, 150 ms pass before audio starts so the radio is already in TX.
            Ptt(True) : Thread.Sleep(150)
            Dim origen = New MuestrasFijas(onda, SampleRate, 0.9F)
            ' The 12000 Hz wave is resampled to 48000 Hz, four output samples for each input
            ' sample.
            Dim remuestreo = New NAudio.Wave.SampleProviders.WdlResamplingSampleProvider(origen, SampleRateTx)
            Dim volumen = New NAudio.Wave.SampleProviders.VolumeSampleProvider(remuestreo) With {.Volume = volumenTx}
            volumenEnCurso = volumen
            ' 2400 samples at 48000 Hz give one level reading every 50 ms.
            Dim medidor = New NAudio.Wave.SampleProviders.MeteringSampleProvider(volumen, 2400)
            AddHandler medidor.StreamVolume, AddressOf MedidorTx_StreamVolume
            ' The level bar is a control, so it is changed through BeginInvoke from this thread.
            mostrandoTx = True : BeginInvoke(Sub() barraNivel.EsTx = True)
            Using salida As New WaveOutEvent()
                salida.DeviceNumber = dispositivo : salida.DesiredLatency = 100 : salida.NumberOfBuffers = 2
                salida.Init(medidor) : salida.Play()
                ' This is a 3 s guard after the wave's length. A 12.6 s message stops at 15.6 s at
                ' the latest, even if playback never reports stopped.
                Dim limite = DateTime.UtcNow.AddSeconds(onda.Length / CDbl(SampleRate) + 3)
                Do While salida.PlaybackState = PlaybackState.Playing AndAlso txArmado AndAlso
                         DateTime.UtcNow < limite
                    Thread.Sleep(20)
                Loop
                ' Cancelling is detected by txArmado going False. Only an uncancelled message gets
                ' 80 ms more before Stop.
                cancelado = Not txArmado : If Not cancelado Then Thread.Sleep(80)
                salida.Stop()
            End Using
            RemoveHandler medidor.StreamVolume, AddressOf MedidorTx_StreamVolume
        Catch ex As Exception
            cancelado = True
            If Not IsDisposed AndAlso IsHandleCreated Then
                Dim msg = ex.Message : BeginInvoke(Sub() MessageBox.Show(Idioma.Tr("Error durante la transmision: {0}", msg)))
            End If
        Finally
            ' Finally always drops PTT, restores a shifted VFO and clears the TX flags, also after
            ' an error.
            volumenEnCurso = Nothing : Ptt(False)
            If vfoDesplazado Then Cat.PonerFrecuencia(dialOrig) : vfoDesplazado = False
            txArmado = False : txEnCurso = False : mostrandoTx = False
            ' FinTx runs on the window thread, and only while the form still exists.
            If Not IsDisposed AndAlso IsHandleCreated Then BeginInvoke(Sub() FinTx(cancelado))
        End Try
    End Sub


    Private Sub btnTune_Click(sender As Object, e As EventArgs) Handles btnTune.Click
        If tuneActivo Then
            DetenerTune(Idioma.Tr("Tune detenido"))
        Else
            IniciarTune()
        End If
    End Sub

    Private Sub IniciarTune()
        If txArmado OrElse txEnCurso Then
            MessageBox.Show(Idioma.Tr("Cancela la transmision antes de usar Tune."), NombrePrograma)
            Exit Sub
        End If
        If salidaSel < 0 Then
            MessageBox.Show(Idioma.Tr("Elige la salida de audio en Configurar > Salida de audio."), NombrePrograma)
            Exit Sub
        End If
        'Se termina la prueba de PTT si esta activa
        If pruebaPttActiva Then TerminarPruebaPtt("")
        If Not AbrirPuertoPtt() Then Exit Sub
        Try
            'Onda sinusoidal pura a la frecuencia de TX
            tuneGenerador = New SignalGenerator(SampleRateTx, 1) With {
                .Type = SignalGeneratorType.Sin, .Frequency = CDbl(numFrecTx.Value), .Gain = 0.9}
            Dim volumen = New NAudio.Wave.SampleProviders.VolumeSampleProvider(tuneGenerador) With {.Volume = volumenTx}
            volumenEnCurso = volumen
            Dim medidor = New NAudio.Wave.SampleProviders.MeteringSampleProvider(volumen, 2400)
            AddHandler medidor.StreamVolume, AddressOf MedidorTx_StreamVolume
            tuneSalida = New WaveOutEvent() With {.DeviceNumber = salidaSel, .DesiredLatency = 100,
                                                  .NumberOfBuffers = 2}
            tuneSalida.Init(medidor)
            Ptt(True) : tuneSalida.Play()
        Catch ex As Exception
            ' When setup fails, tuneActivo is still False here, so DetenerTune only releases the
            ' audio objects and PTT. The port is closed explicitly.
            DetenerTune("") : CerrarPuertoPtt()
            MessageBox.Show(Idioma.Tr("No se pudo iniciar Tune: {0}", ex.Message), NombrePrograma)
            Exit Sub
        End Try
        ' tuneActivo is only set once the tone is playing.
        tuneActivo = True : inicioTune = DateTime.UtcNow : mostrandoTx = True
        barraNivel.EsTx = True
        btnTune.BackColor = Color.Red : btnTune.ForeColor = Color.White
        btnTune.Text = "Tune  (" & MaxTuneSeg & " s)" : btnTx.Enabled = False
        btnCQ.Enabled = False
        mnuSalida.Enabled = False : lblTx.ForeColor = Color.Red
        lblTx.Text = Idioma.Tr("TUNE: transmitiendo tono en {0} Hz. Clic en Tune para detenerlo.", numFrecTx.Value)
    End Sub

    Private Sub DetenerTune(motivo As String)
        ' Callers pass "" when Tune may be off. The buttons and labels are only reset if Tune was
        ' really on.
        Dim estabaActivo = tuneActivo  'Para no reponerlo si no esta transmitiendo
        tuneActivo = False : Ptt(False)
        Try
            If tuneSalida IsNot Nothing Then tuneSalida.Stop() : tuneSalida.Dispose()
        Catch : End Try
        tuneSalida = Nothing : tuneGenerador = Nothing : volumenEnCurso = Nothing
        If estabaActivo Then
            ' The PTT port stays open while a transmission is armed.
            If Not txArmado Then CerrarPuertoPtt()
            mostrandoTx = False : barraNivel.EsTx = False
            btnTune.BackColor = SystemColors.Control : btnTune.ForeColor = SystemColors.ControlText
            btnTune.UseVisualStyleBackColor = True : btnTune.Text = "Tune" : btnTx.Enabled = True
            btnCQ.Enabled = True
            mnuSalida.Enabled = True
            If motivo <> "" Then lblTx.ForeColor = SystemColors.ControlText : lblTx.Text = motivo
        End If
    End Sub

    'Nivel de la salida de TX (0-100) para la barra de nivel
    Private Sub MedidorTx_StreamVolume(sender As Object, e As NAudio.Wave.SampleProviders.StreamVolumeEventArgs)
        If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
        ' The peak of channel 0 is scaled to 0..100 for the bar. For example, 0.45 gives 45.
        Dim pico = CInt(e.MaxSampleValues(0) * 100.0F)
        BeginInvoke(Sub() barraNivel.Pico = pico)
    End Sub

    'Espera hasta el momento indicado
    Private Shared Sub EsperarHasta(momento As Date)
        Dim resto = momento - DateTime.UtcNow
        ' Coarse sleep until about 20 ms before the moment, then poll every millisecond for
        ' accuracy. With 500 ms left it sleeps 480 ms. With 30 ms or less it only polls.
        If resto.TotalMilliseconds > 30 Then Thread.Sleep(resto.Subtract(TimeSpan.FromMilliseconds(20)))
        Do While DateTime.UtcNow < momento : Thread.Sleep(1) : Loop
    End Sub

    'Muestra en pantalla el mensaje que se esta transmitiendo
    Private Sub MostrarTx(plan As PlanTx, inicioCiclo As Date)
        If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
        BeginInvoke(Sub()
                        ' This is checked again on the window thread, since the transmission may
                        ' have ended before the call runs.
                        If Not txArmado OrElse plan Is Nothing Then Exit Sub
                        Dim emitido = (DateTime.UtcNow - inicioCiclo).TotalSeconds
                        ' Up to AudioMsj seconds the display stays at OffsetAudio, then it
                        ' advances from there. With AudioMsj 0.5, OffsetAudio 0 and 2.0 s elapsed
                        ' it shows 1.5.
                        Dim mostrado = If(emitido > plan.AudioMsj, emitido - plan.AudioMsj + plan.OffsetAudio, plan.OffsetAudio)
                        Dim nombre As String = ""
                        For i = 0 To plan.InicioTxSeg.Count - 1
                            ' The last entry whose start is within 0.1 s of the shown time gives
                            ' the name.
                            If plan.InicioTxSeg(i) <= mostrado + 0.1 Then nombre = plan.NombreTx(i)
                        Next
                        lblTx.Text = $"TX  {mostrado:F1}/{plan.AudioMsj:F1} s  {nombre}"
                    End Sub)
    End Sub

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.SuspendLayout()
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "Pakö "
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
