' Builds the Configure, Log, About and Language menus and lets the user choose the capture and
' playback devices, serial port, PTT line and station call/grid. It also runs a PTT test and
' receive capture. IniciarCaptura resets the cycle state and starts a NAudio WaveInEvent. Each
' DataAvailable block is assigned to a time slot counted from Epoca and converted to floats, which
' feed both the per-cycle buffer and the FFT waterfall. Once a complete receive cycle has enough
' samples, a snapshot is decoded on a background task by the native FT8 library. Results and level
' updates return to the UI thread through BeginInvoke, guarded by IsDisposed/IsHandleCreated.
Imports System.ComponentModel
Imports NAudio.Wave
Imports System.IO.Ports
Imports NAudio.Dsp
Imports NAudio.Wave.SampleProviders

Namespace FT8Win
Partial Public Class Form1
    Inherits Form

    ' ----- Configuración de estación (Mi estación) ------------------------

    Private Sub ArmarMenu()
        ' Configurar
        Dim cfg As New Windows.Forms.ToolStripMenuItem(Idioma.Tr("Configurar"))
        mnuProbarPtt.Text = Idioma.Tr("Probar PTT")
        cfg.DropDownItems.Add(mnuEstacion)                 ' fila de etiqueta (se rellena abajo)
        cfg.DropDownItems.Add(New Windows.Forms.ToolStripSeparator)
        ' Fills in the label of the mnuEstacion row added just above, and pushes the current call
        ' and grid into PskReporter.
        ActualizarEstacion()
        cfg.DropDownItems.Add(mnuEntrada)
        cfg.DropDownItems.Add(mnuSalida)
        cfg.DropDownItems.Add(mnuPuerto)
        cfg.DropDownItems.Add(New Windows.Forms.ToolStripSeparator)
        cfg.DropDownItems.Add(mnuProbarPtt)
        cfg.DropDownItems.Add(Idioma.Tr("Probar recepcion JTTY (sin radio)"), Nothing, Sub() ProbarJtty())
        cfg.DropDownItems.Add(New Windows.Forms.ToolStripSeparator)
        cfg.DropDownItems.Add(Idioma.Tr("Radio (CAT)..."), Nothing, Sub() MostrarCat())

        ' PSKReporter (reportar lo que escuchas a pskreporter.info)
        cfg.DropDownItems.Add(mnuPsk)
        mnuPsk.Text = Idioma.Tr("Reportar a PSKReporter")
        mnuPsk.CheckOnClick = True
        mnuPsk.ToolTipText = Idioma.Tr("Envia a pskreporter.info las estaciones que Seldetec escucha (cada 5 minutos). Aparecen en el mapa de PSKReporter como escuchadas por tu indicativo.")
        ' The toggle goes through CambioConfig, the same handler PonerFrecRx calls directly with a
        ' Nothing sender.
        AddHandler mnuPsk.CheckedChanged, AddressOf CambioConfig

        cfg.DropDownItems.Add(Idioma.Tr("Servicios de log (QRZ, eQSL, LoTW)..."), Nothing, Sub() MostrarServiciosLog())
        menuPrincipal.Items.Add(cfg)

        ' Log
        Dim log As New Windows.Forms.ToolStripMenuItem("Log")
        log.DropDownItems.Add(Idioma.Tr("Ver trafico con los servidores..."), Nothing, Sub() MostrarTrafico())
        log.DropDownItems.Add(New Windows.Forms.ToolStripSeparator)
        Dim pend As New Windows.Forms.ToolStripMenuItem(Idioma.Tr("Subir pendientes"))
        AddHandler pend.Click, Sub() SubirPendientes()
        log.DropDownItems.Add(pend)
        log.DropDownItems.Add(New Windows.Forms.ToolStripSeparator)
        ' Servicios is indexed by position, so entries 0, 1 and 2 must stay in the QRZ.com, eQSL,
        ' LoTW order used by these three items.
        log.DropDownItems.Add(Idioma.Tr("Subir log completo a {0}", "QRZ.com"), Nothing, Sub() SubirLogCompleto(Servicios(0)))
        log.DropDownItems.Add(Idioma.Tr("Subir log completo a {0}", "eQSL"), Nothing, Sub() SubirLogCompleto(Servicios(1)))
        log.DropDownItems.Add(Idioma.Tr("Subir log completo a {0}", "LoTW"), Nothing, Sub() SubirLogCompleto(Servicios(2)))
        log.DropDownItems.Add(New Windows.Forms.ToolStripSeparator)
        log.DropDownItems.Add(Idioma.Tr("Log adicional para colores (ya trabajados)..."), Nothing, Sub() ElegirLogColores())
        log.DropDownItems.Add(Idioma.Tr("Recargar cty.dat y logs"), Nothing, Sub() RecargarColores())
        log.DropDownItems.Add(New Windows.Forms.ToolStripSeparator)
        log.DropDownItems.Add(Idioma.Tr("Abrir carpeta del log"), Nothing,
                              Sub()
                                  Dim ruta As String = RutaLog()
                                  ' If the log file exists, Explorer opens with it selected;
                                  ' otherwise only its folder opens. Both paths are quoted so
                                  ' spaces survive.
                                  If IO.File.Exists(ruta) Then
                                      Process.Start("explorer.exe", "/select,""" & ruta & """")
                                      Return
                                  End If
                                  Process.Start("explorer.exe", """" & IO.Path.GetDirectoryName(ruta) & """")
                              End Sub)
        ' MenuLogAbriendo runs every time the Log dropdown is about to show, before its items are
        ' displayed.
        AddHandler log.DropDownOpening, AddressOf MenuLogAbriendo
        menuPrincipal.Items.Add(log)

        ' Acerca de
        Dim acerca As New Windows.Forms.ToolStripMenuItem(Idioma.Tr("Acerca de"))
        AddHandler acerca.Click, Sub() MostrarAcercaDe()
        menuPrincipal.Items.Add(acerca)

        ' Idioma: se marca el Idioma.Codigo actual.
        Dim menuIdioma As New Windows.Forms.ToolStripMenuItem(Idioma.Tr("Idioma"))
        For Each lang In Idioma.Disponibles
            ' code is declared inside the loop body, so each Click lambda captures its own
            ' language key rather than the last one.
            Dim code As String = lang.Key
            Dim it As New Windows.Forms.ToolStripMenuItem(lang.Value)
            it.Checked = (code = Idioma.Codigo)
            AddHandler it.Click, Sub() CambiarIdioma(code)
            menuIdioma.DropDownItems.Add(it)
        Next
        menuPrincipal.Items.Add(menuIdioma)

        ' Barra de menús
        MainMenuStrip = menuPrincipal
        Me.Controls.Add(menuPrincipal)

        ' Valores por defecto. El USB si hay, si no el primero.
        entradaSel = ElegirPorDefecto(WaveInEvent.DeviceCount,
                                      Function(i) WaveInEvent.GetCapabilities(i).ProductName)
        salidaSel = ElegirPorDefecto(WaveOut.DeviceCount,
                                     Function(i) WaveOut.GetCapabilities(i).ProductName)
        Dim puertos() As String = PuertosOrdenados()
        ' After PuertosOrdenados the first entry is the lowest-numbered port, e.g. COM3 before
        ' COM10; with no ports, puertoSel keeps its previous value.
        If puertos.Length > 0 Then puertoSel = puertos(0)

        ' The menus are filled after the defaults are set, so their check marks and titles reflect
        ' the chosen indices.
        LlenarMenuEntrada()
        LlenarMenuSalida()
        LlenarMenuPuertos()
    End Sub

    Private Sub ActualizarEstacion()
        PskReporter.MiIndicativo = miCallValor
        PskReporter.MiGrid = miGridValor
        PskReporter.Software = "Seldetec " & VersionPrograma
        ' The label reads like "Mi estacion:  CALL  (GRID)..." in the current language.
        mnuEstacion.Text = Idioma.Tr("Mi estacion") & ":  " & miCallValor & "  (" & miGridValor & ")..."
        Me.Text = TituloPrograma
    End Sub

    Private Sub mnuEstacion_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuEstacion.Click
        Using dlg As New Windows.Forms.Form()
            dlg.Text = Idioma.Tr("Mi estacion")
            dlg.Icon = IconoSeldetec
            dlg.Font = Me.Font
            dlg.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
            dlg.StartPosition = Windows.Forms.FormStartPosition.CenterParent
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.ClientSize = New Drawing.Size(270, 130)

            Etiqueta(dlg, Idioma.Tr("Indicativo"), 15, 20)
            Dim eIndic As New Windows.Forms.TextBox With {.Location = New Drawing.Point(95, 17),
                                                          .Width = 150, .CharacterCasing = CharacterCasing.Upper,
                                                          .Text = miCallValor}
            dlg.Controls.Add(eIndic)

            Etiqueta(dlg, Idioma.Tr("Grid (4 car.)"), 15, 52)
            Dim eGrid As New Windows.Forms.TextBox With {.Location = New Drawing.Point(95, 49),
                                                         .Width = 70, .MaxLength = 4,
                                                         .CharacterCasing = CharacterCasing.Upper,
                                                         .Text = miGridValor}
            dlg.Controls.Add(eGrid)

            Dim btnOk As New Windows.Forms.Button With {.Text = Idioma.Tr("Aceptar"),
                                                        .Location = New Drawing.Point(95, 90), .Size = New Drawing.Size(75, 27)}
            ' Only Cancel carries a DialogResult. btnOk has none, so the dialog returns OK only
            ' through what Validar does on click.
            Dim btnCan As New Windows.Forms.Button With {.Text = Idioma.Tr("Cancelar"),
                                                         .Location = New Drawing.Point(175, 90), .Size = New Drawing.Size(75, 27),
                                                         .DialogResult = Windows.Forms.DialogResult.Cancel}
            dlg.Controls.Add(btnOk)
            dlg.Controls.Add(btnCan)
            dlg.AcceptButton = btnOk
            dlg.CancelButton = btnCan

            AddHandler btnOk.Click, Sub() Validar(dlg, eIndic, eGrid)

            If dlg.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then Exit Sub

            ' The old default CQ text is built before the values change, so the message box can be
            ' compared with what the default used to be.
            Dim mensajeActual As String = "CQ " & miCallValor & " " & miGridValor
            miCallValor = eIndic.Text.Trim().ToUpper()
            miGridValor = eGrid.Text.Trim().ToUpper()
            ActualizarEstacion()
            ' Si el mensaje era el CQ por defecto, lo actualiza:
            If txtMensaje.Text.Trim().ToUpper() = mensajeActual Then txtMensaje.Text = "CQ " & miCallValor & " " & miGridValor
            GuardarConfiguracion()
        End Using
    End Sub

    ' El USB si hay; si no, el primero disponible (o -1 si no hay ninguno).
    Private Shared Function ElegirPorDefecto(ByVal cantidad As Integer, ByVal nombre As Func(Of Integer, String)) As Integer
        For i As Integer = 0 To cantidad - 1
            If nombre(i).ToUpper().Contains("USB") Then Return i
        Next
        Return If(cantidad > 0, 0, -1)
    End Function

    Private Shared Function PuertosOrdenados() As String()
        ' Sorting by length first keeps numeric order for same-prefix names; plain alphabetical
        ' order would put COM10 before COM2.
        Return SerialPort.GetPortNames().OrderBy(Function(p) p.Length).ThenBy(Function(p) p).ToArray()
    End Function

    Private Sub LlenarMenuEntrada()
        mnuEntrada.DropDownItems.Clear()
        ' Stays "(ninguna)" when entradaSel matches no device index, for example -1 when no input
        ' exists.
        Dim actual As String = "(" & Idioma.Tr("ninguna") & ")"
        For i As Integer = 0 To WaveInEvent.DeviceCount - 1
            Dim nombre As String = WaveInEvent.GetCapabilities(i).ProductName
            ' Tag holds the device index that ElegirEntrada_Click reads back.
            Dim item As New ToolStripMenuItem(nombre) With {.Tag = i, .Checked = (i = entradaSel)}
            AddHandler item.Click, AddressOf ElegirEntrada_Click
            mnuEntrada.DropDownItems.Add(item)
            If i = entradaSel Then actual = nombre
        Next
        mnuEntrada.Text = Idioma.Tr("Entrada de audio (RX)") & ":  " & actual
    End Sub

    Private Sub LlenarMenuSalida()
        mnuSalida.DropDownItems.Clear()
        ' Same pattern as the input menu: "(ninguna)" remains when salidaSel matches no output
        ' device.
        Dim actual As String = "(" & Idioma.Tr("ninguna") & ")"
        For i As Integer = 0 To WaveOut.DeviceCount - 1
            Dim nombre As String = WaveOut.GetCapabilities(i).ProductName
            Dim item As New ToolStripMenuItem(nombre) With {.Tag = i, .Checked = (i = salidaSel)}
            AddHandler item.Click, AddressOf ElegirSalida_Click
            mnuSalida.DropDownItems.Add(item)
            If i = salidaSel Then actual = nombre
        Next
        mnuSalida.Text = Idioma.Tr("Salida de audio (TX)") & ":  " & actual
    End Sub

    Private Sub LlenarMenuPuertos()
        mnuPuerto.DropDownItems.Clear()
        For Each p As String In PuertosOrdenados()
            Dim item As New ToolStripMenuItem(p) With {.Tag = p, .Checked = (p = puertoSel)}
            AddHandler item.Click, AddressOf ElegirPuerto_Click
            mnuPuerto.DropDownItems.Add(item)
        Next
        ' A disabled placeholder keeps the dropdown non-empty when no COM ports exist.
        If mnuPuerto.DropDownItems.Count = 0 Then
            mnuPuerto.DropDownItems.Add(New ToolStripMenuItem("(" & Idioma.Tr("no hay puertos COM") & ")") With {.Enabled = False})
        End If
        ' Línea que conmuta el PTT.
        mnuPuerto.DropDownItems.Add(New ToolStripSeparator)
        For li As Integer = 0 To NombresLineaPtt.Length - 1
            ' Tag is the index into NombresLineaPtt and becomes lineaPtt when clicked.
            Dim iPtt As New ToolStripMenuItem("PTT: " & NombresLineaPtt(li)) With {.Tag = li, .Checked = (li = lineaPtt)}
            AddHandler iPtt.Click, AddressOf ElegirLineaPtt_Click
            mnuPuerto.DropDownItems.Add(iPtt)
        Next
        ' The title's "RTS" is swapped for the chosen line name. When lineaPtt is 3 the shown port
        ' is My.Settings.CatPuerto instead of puertoSel. The Replace only changes anything if the
        ' translated text still contains "RTS".
        mnuPuerto.Text = Idioma.Tr("Puerto PTT (RTS)").Replace("RTS", NombresLineaPtt(lineaPtt)) & ":  " & If(lineaPtt = 3, My.Settings.CatPuerto, If(puertoSel = "", "(" & Idioma.Tr("ninguno") & ")", puertoSel))
    End Sub

    Private Sub ElegirLineaPtt_Click(ByVal sender As Object, ByVal e As EventArgs)
        lineaPtt = CType(CType(sender, ToolStripMenuItem).Tag, Integer)
        Try
            ' SaveSetting writes through the VB Interaction settings store. Any error is
            ' swallowed, so the in-memory choice still applies for this session.
            SaveSetting("Seldetec", "Opciones", "LineaPtt", lineaPtt.ToString())
        Catch
        End Try
        LlenarMenuPuertos()
    End Sub

    Private Sub mnuPuerto_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPuerto.DropDownOpening
        ' Rebuilt on each opening so ports plugged in after startup appear.
        LlenarMenuPuertos()
    End Sub

    Private Sub ElegirEntrada_Click(ByVal sender As Object, ByVal e As EventArgs)
        entradaSel = CType(CType(sender, ToolStripMenuItem).Tag, Integer)
        LlenarMenuEntrada()
        GuardarConfiguracion()
        ' Si estamos escuchando, recrea la captura con la nueva entrada.
        If waveIn IsNot Nothing Then
            DetenerCaptura()
            IniciarCaptura()
        End If
    End Sub

    Private Sub ElegirSalida_Click(ByVal sender As Object, ByVal e As EventArgs)
        salidaSel = CType(CType(sender, ToolStripMenuItem).Tag, Integer)
        LlenarMenuSalida()
        GuardarConfiguracion()
    End Sub

    Private Sub ElegirPuerto_Click(ByVal sender As Object, ByVal e As EventArgs)
        puertoSel = CType(CType(sender, ToolStripMenuItem).Tag, String)
        LlenarMenuPuertos()
        GuardarConfiguracion()
    End Sub

    ' ----- Prueba de PTT (sin transmitir) ---------------------------------
    ' Mantiene la línea de PTT activada hasta pulsarlo otra vez.

    Private Sub mnuProbarPtt_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuProbarPtt.Click
        ' The PTT test is refused while a transmission is armed, and an active tune is stopped
        ' first so the two don't both key the line.
        If txArmado Then
            MessageBox.Show(Idioma.Tr("Cancela la transmision antes de probar el PTT."))
            Exit Sub
        End If
        If tuneActivo Then DetenerTune("")

        If Not pruebaPttActiva Then
            ' Nothing changes unless AbrirPuertoPtt reports the port opened.
            If AbrirPuertoPtt() Then
                Ptt(True)
                pruebaPttActiva = True
                inicioPruebaPtt = Date.UtcNow
                mnuProbarPtt.Checked = True
                mnuProbarPtt.Text = Idioma.Tr("Probar PTT") & "  (" & Idioma.Tr("ACTIVO: clic para soltar") & ")"
                lblTx.ForeColor = Drawing.Color.Red
                lblTx.Text = Idioma.Tr("PTT ACTIVADO (prueba). Configurar > Probar PTT para soltarlo.")
            End If
        Else
            TerminarPruebaPtt(Idioma.Tr("PTT soltado"))
        End If
    End Sub

    Private Sub TerminarPruebaPtt(ByVal motivo As String)
        ' The port is closed before the flags and menu are reset. motivo is the text left in
        ' lblTx.
        CerrarPuertoPtt()
        pruebaPttActiva = False
        mnuProbarPtt.Checked = False
        mnuProbarPtt.Text = Idioma.Tr("Probar PTT")
        lblTx.ForeColor = SystemColors.ControlText
        lblTx.Text = motivo
    End Sub

    Private ReadOnly Property MiCall() As String
        Get
            Return miCallValor
        End Get
    End Property

    Private ReadOnly Property MiGrid() As String
        Get
            Return miGridValor
        End Get
    End Property

    ' ----- Captura de audio y decodificación del ciclo --------------------

    Private Sub btnEscuchar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEscuchar.Click
        ' waveIn being Nothing is the only running/stopped flag, so this button toggles capture.
        If waveIn Is Nothing Then IniciarCaptura() Else DetenerCaptura()
    End Sub

    Private Sub IniciarCaptura()
        ' A negative entradaSel means no input device was found or chosen.
        If entradaSel < 0 Then
            MessageBox.Show(Idioma.Tr("Elige la entrada de audio en Configurar > Entrada de audio."))
            Exit Sub
        End If
        Try
            waveIn = New WaveInEvent()
            waveIn.DeviceNumber = entradaSel
            ' The format is 16-bit mono at SampleRate, matching the two-bytes-per-sample parsing
            ' in DataAvailable.
            waveIn.WaveFormat = New WaveFormat(SampleRate, 16, 1)
            ' 50 ms buffers deliver about 20 callbacks per second. This sets how quickly cycle
            ' boundaries, the waterfall and the level meter react.
            waveIn.BufferMilliseconds = 50
            bufferCiclo.Clear()
            ' A cicloActual of -1 makes the first callback see a new cycle and mark it incomplete,
            ' because capture starts partway through a slot.
            cicloActual = -1
            cicloIncompleto = True
            yaDecodificado = False
            bufferCascada.Clear()
            waveIn.StartRecording()
            btnEscuchar.Text = Idioma.Tr("Detener")
            lblEstado.Text = Idioma.Tr("Esperando inicio de ciclo...")
            If modoJtty Then IniciarJtty()
        Catch ex As Exception
            MessageBox.Show(Idioma.Tr("No se pudo abrir la entrada de audio: {0}", ex.Message))
            ' A partly created device is disposed and cleared so the toggle and DetenerCaptura
            ' treat capture as stopped.
            waveIn?.Dispose()
            waveIn = Nothing
        End Try
    End Sub

    Private Sub DetenerCaptura()
        ' DataAvailable feeds the text-mode queue only while jttyHilo IsNot Nothing, so clearing
        ' it first stops that feed.
        jttyHilo = Nothing
        If waveIn IsNot Nothing Then
            waveIn.StopRecording()
            waveIn.Dispose()
            waveIn = Nothing
        End If
        btnEscuchar.Text = Idioma.Tr("Escuchar")
        lblEstado.Text = Idioma.Tr("Detenido")
        barraNivel.Nivel = 0
    End Sub

    Private Sub waveIn_DataAvailable(ByVal sender As Object, ByVal e As WaveInEventArgs) Handles waveIn.DataAvailable
        ' Slots are counted from Epoca. Example: ahora = 100 s with Periodo 15 gives ciclo 6, and
        ' seg later becomes 10.
        Dim ahora As Double = (Date.UtcNow - Epoca).TotalSeconds
        Dim duracion As Double = Me.Periodo
        Dim ciclo As Long = CLng(Math.Floor(ahora / duracion))

        ' Nuevo ciclo
        If ciclo <> cicloActual Then
            ' A new slot is marked incomplete if it is the first after starting, or if it equals
            ' cicloTx, the slot being transmitted in. Such slots are never decoded.
            cicloIncompleto = (cicloActual < 0 OrElse ciclo = cicloTx)
            cicloActual = ciclo
            yaDecodificado = False
            bufferCiclo.Clear()
        End If

        ' Pasa las muestras a float [-1,1] y acumula
        For i As Integer = 0 To e.BytesRecorded - 2 Step 2
            Dim muestra As Single = BitConverter.ToInt16(e.Buffer, i) / 32768.0F
            bufferCiclo.Add(muestra)
            bufferCascada.Add(muestra)        ' buffer aparte para la cascada
            ' picoNivel holds the largest magnitude since the last level refresh and is reset when
            ' sent to the UI.
            If Math.Abs(muestra) > picoNivel Then picoNivel = Math.Abs(muestra)
        Next
        ' Cada bloque da líneas nuevas a la cascada.
        ActualizarCascada(ciclo)

        Dim enJtty As Boolean = modoJtty

        ' Modo texto: en vez de esperar al final del ciclo, alimenta la cola
        ' del decodificador en tiempo real.
        If enJtty AndAlso jttyHilo IsNot Nothing AndAlso Not txEnCurso AndAlso Not tuneActivo Then
            SyncLock jttyCola
                ' Once the queue holds 720000 samples, whole incoming blocks are dropped rather
                ' than partly added.
                If jttyCola.Count < 720000 Then
                    For i As Integer = 0 To e.BytesRecorded - 2 Step 2
                        jttyCola.Add(BitConverter.ToInt16(e.Buffer, i))
                    Next
                End If
            End SyncLock
        End If

        ' seg is the number of seconds into the current slot.
        Dim seg As Double = (ahora - ciclo * duracion)
        ' Decoding needs 6 s of audio for FT4 and 13 s for FT8.
        Dim totalSamples As Integer = CInt(If(modoFT4, 6, 13) * SampleRate)
        ' Decoding happens at most once per slot: not in text mode, not in an incomplete slot,
        ' only after SegundoDecodificar and only with enough samples. yaDecodificado stops later
        ' callbacks in the same slot from starting another decode.
        If Not enJtty AndAlso Not yaDecodificado AndAlso Not cicloIncompleto AndAlso seg >= SegundoDecodificar AndAlso bufferCiclo.Count >= totalSamples Then
            yaDecodificado = True
            ' The buffer is copied to an array and the slot and mode are copied into locals, so
            ' the task is unaffected when the next slot clears bufferCiclo or the mode changes.
            Dim audio() As Single = bufferCiclo.ToArray()
            Dim ft4 As Boolean = modoFT4
            Dim c As Long = ciclo
            Task.Run(Sub() DecodificarCiclo(audio, c, ft4))
        End If

        ' Refresca el nivel en el hilo de UI
        If Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
            ' pico is 0–100. Reading and resetting picoNivel here starts the next peak
            ' measurement.
            Dim pico As Integer = CInt(picoNivel * 100)
            picoNivel = 0
            Me.BeginInvoke(Sub()
                               barraNivel.Nivel = pico
                           End Sub)
        End If
    End Sub

    ' ----- Cascada ---------------------------------------------------------

    Private Sub ActualizarCascada(ByVal ciclo As Long)
        Dim hubo As Boolean = False
        ' Each pass transforms the oldest FftN samples and then drops FftSalto of them.
        ' Consecutive lines therefore overlap by FftN - FftSalto samples, and one callback can add
        ' several lines.
        Do While bufferCascada.Count >= FftN
            Dim buf(FftN - 1) As Complex
            For i As Integer = 0 To FftN - 1
                buf(i).X = bufferCascada(i) * ventanaFft(i)
                buf(i).Y = 0
            Next
            ' The order FftM gives a 2^FftM-point transform, so FftN must be 2^FftM for buf and
            ' ventanaFft to match.
            FastFourierTransform.FFT(True, FftM, buf)
            ' Hz por bin = fs / FftN = 2,9296875
            Dim nBins As Integer = FftSalto
            ' Only the first FftSalto bins become dB values. The 1e-20 added to the power keeps
            ' Log10 finite for silent bins, with a floor of -200 dB.
            Dim db(nBins - 1) As Single
            For i As Integer = 0 To nBins - 1
                Dim m As Double = buf(i).X * buf(i).X + buf(i).Y * buf(i).Y
                db(i) = CSng(10 * Math.Log10(m + 1.0E-20))
            Next
            Dim etiq As String = Nothing
            ' Only the first line of a new slot gets a label: the slot's start time. Example:
            ' ciclo 6 with Periodo 15 is labelled Epoca + 90 s.
            If ciclo <> ultimoCicloCascada Then
                ultimoCicloCascada = ciclo
                etiq = Epoca.AddSeconds(ciclo * Periodo).ToString("HH:mm:ss")
            End If
            ' 2.9296875 is passed as the bin width in Hz, so the waterfall can map bins to
            ' frequencies.
            cascada.AgregarLinea(db, 2.9296875F, etiq)
            bufferCascada.RemoveRange(0, FftSalto)
            hubo = True
        Loop
        ' One Invalidate is posted per callback, however many lines were added.
        If hubo AndAlso Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
            Me.BeginInvoke(Sub() cascada.Invalidate())
        End If
    End Sub

    ' Clic en la cascada: según "cual" pone la frecuencia de RX (0), la de TX (1)
    ' o las dos a la vez (2).
    Private Sub cascada_ClicFrecuencia(ByVal frecuencia As Single, ByVal cual As Integer) Handles cascada.ClicFrecuencia
        If cual = Cascada.ClicRx OrElse cual = Cascada.ClicAmbos Then PonerFrecRx(frecuencia)
        If cual = Cascada.ClicTx OrElse cual = Cascada.ClicAmbos Then
            ' The TX frequency is snapped to a multiple of 10 Hz and then clamped to numFrecTx's
            ' range. Example: 1234.6 Hz gives 1230.
            Dim ftx As Decimal = CDec(Math.Round(frecuencia / 10.0) * 10.0)
            ftx = Math.Max(numFrecTx.Minimum, Math.Min(numFrecTx.Maximum, ftx))
            numFrecTx.Value = ftx
            cascada.FrecTx = CSng(ftx)
            ' Si hay un plan de TX activo, lo prepara de nuevo con la nueva frecuencia.
            If planActual IsNot Nothing Then PrepararTx(planActual.Texto, planActual.DetenerDespues)
        End If
        lblTx.ForeColor = SystemColors.ControlText
        lblTx.Text = String.Format("RX {0:F0} Hz   TX {1} Hz", frecRx, numFrecTx.Value)
    End Sub

    Private Sub PonerFrecRx(ByVal frecuencia As Single)
        ' frecRx is rounded to whole Hz and mirrored into the waterfall marker and its label.
        frecRx = CSng(Math.Round(frecuencia))
        cascada.FrecRx = frecRx
        lblFrecRx.Text = frecRx.ToString("0") & " Hz"
        lstMensajes.Invalidate()
        ' The change goes through the same CambioConfig handler used by the PSKReporter toggle.
        CambioConfig(Nothing, EventArgs.Empty)
    End Sub

    ' ¿Cae el decodificado cerca de la frecuencia de recepción?
    Private Function CercaDeRx(ByVal d As Decodificado) As Boolean
        ' The window is 0.6 of the waterfall's TX width on each side. Example: AnchoTxHz 50
        ' accepts decodes within ±30 Hz of frecRx.
        Return Math.Abs(d.Freq - frecRx) <= cascada.AnchoTxHz * 0.6F
    End Function

    ' ----- Decodificación del ciclo ----------------------------------------

    Private Sub DecodificarCiclo(ByVal audio() As Single, ByVal ciclo As Long, ByVal ft4 As Boolean)
        ' Room for up to 100 decodes per slot; the native call receives this length as its limit.
        Dim resultados(99) As FT8Native.FT8Result
        Try
            ' The DX call is passed only while a transmission is armed; otherwise an empty string
            ' is passed. EntryPointNotFoundException is swallowed so a native library without
            ' FT8_SetAP still decodes.
            FT8Native.FT8_SetAP(miCallValor, If(dxCall <> "" AndAlso txArmado, dxCall, ""), frecRx)
        Catch ex As EntryPointNotFoundException
        End Try
        Dim n As Integer = FT8Native.FT8_DecodeEx(audio, audio.Length, SampleRate, If(ft4, 1, 0), resultados, resultados.Length)
        ' The slot start is computed from the mode's own period, 7.5 s or 15 s. Example: FT8 slot
        ' 6 gives Epoca + 90 s.
        Dim hora As Date = Epoca.AddSeconds(ciclo * If(ft4, 7.5, 15.0))
        Dim lista As New List(Of Decodificado)
        For i As Integer = 0 To n - 1
            Dim r As FT8Native.FT8Result = resultados(i)
            Dim d As New Decodificado()
            d.Hora = hora
            d.Ciclo = ciclo
            d.Snr = CInt(r.Snr)
            d.Dt = r.TimeSec - 0.5F - LatenciaAudio     ' descuenta el margen de 0,5 s y la latencia del audio
            d.Freq = r.FreqHz
            d.Texto = r.Text
            ' Metodo is the thousands part of Score by integer division. Example: 2345 gives 2.
            d.Metodo = r.Score \ 1000
            lista.Add(d)
        Next
        ' Results are ordered by audio frequency before display.
        lista.Sort(Function(a, b) a.Freq.CompareTo(b.Freq))
        If Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
            ' Presentation must run on the UI thread, so it is posted there, and only while the
            ' form still has a live handle.
            Me.BeginInvoke(Sub() PresentarResultados(lista, ciclo, ft4))
        End If
    End Sub

    Private Sub ReportarPsk(ByVal lista As List(Of Decodificado), ByVal ft4 As Boolean)
        ' DialMHz is converted to Hz. With no valid dial frequency (zero or less), nothing is
        ' reported.
        Dim dialHz As Double = DialMHz() * 1000000
        If dialHz <= 0 Then Exit Sub
        For Each d As Decodificado In lista
            ' Each spot's RF frequency is the dial plus the audio offset. Example: 14.074 MHz and
            ' 1500 Hz give 14075500 Hz.
            PskReporter.Agregar(d.Emisor, d.Grid, CLng(dialHz + d.Freq), d.Snr, If(ft4, "FT4", "FT8"), d.Hora)
        Next
    End Sub

End Class
End Namespace
