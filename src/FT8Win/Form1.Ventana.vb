' Builds and restores the main window of a receiver/transmitter program that uses NAudio for audio
' devices. The Load handler lays out every control in code: a top bar, a spectrum control, a
' right-hand transmit/QSO column, and a message list that fills the rest of the space. It then
' loads saved settings and attaches handlers. The order is set: settings load with
' `cargandoConfig` raised, the CAT link connects, and only then are the change handlers that
' trigger a delayed save attached. Closing saves again and releases the timer, capture and PTT
' resources in sequence.
Imports NAudio.Wave

Namespace FT8Win
Partial Public Class Form1
    Inherits Form

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Translations start first because nearly every caption below goes through `Idioma.Tr`.
        Idioma.Iniciar()
        Text = TituloPrograma
        Icon = IconoSeldetec
        Font = New Font("Segoe UI", 9.0!)
        ' se abre centrado en la pantalla donde está el cursor, sin pasar del área de trabajo
        Dim area = Screen.FromPoint(Cursor.Position).WorkingArea
        Size = New Size(Math.Min(1180, area.Width), Math.Min(840, area.Height))
        StartPosition = FormStartPosition.Manual
        Location = New Point(area.Left + (area.Width - Width) \ 2,
                             area.Top + (area.Height - Height) \ 2)
        ' The minimum size is set after sizing, so on a small screen the form can still come out
        ' at least 1000x680.
        MinimumSize = New Size(1000, 680)

        ' menú
        ArmarMenu()

        ' barra superior: controles del receptor
        Dim barraTop As New Panel With {.Dock = DockStyle.Top, .Height = 44}
        Controls.Add(barraTop)
        ' `x` is a running left edge: each control is placed at `x`, then `x` moves past its right
        ' edge plus a gap, so translated captions of any width push later controls along.
        Dim x As Integer = 8
        btnEscuchar.Text = Idioma.Tr("Escuchar")
        btnEscuchar.Size = New Size(95, 27)
        btnEscuchar.Location = New Point(x, 8)
        barraTop.Controls.Add(btnEscuchar)
        x = btnEscuchar.Right + 10
        barraNivel.Location = New Point(x, 10)
        barraNivel.Size = New Size(150, 22)
        barraTop.Controls.Add(barraNivel)
        x = barraNivel.Right + 22
        x = Etiqueta(barraTop, Idioma.Tr("Modo"), x, 13).Right + 4
        cmbModo.DropDownStyle = ComboBoxStyle.DropDownList
        cmbModo.Location = New Point(x, 10)
        cmbModo.Width = 64
        ' The list index order matters: `CargarConfiguracion` maps the saved mode text to indexes
        ' 0, 1 and 2 in this same order.
        cmbModo.Items.AddRange({"FT8", "FT4", "JTTY"})
        cmbModo.SelectedIndex = 0
        barraTop.Controls.Add(cmbModo)
        x = cmbModo.Right + 18
        x = Etiqueta(barraTop, Idioma.Tr("Banda"), x, 13).Right + 4
        cmbBanda.DropDownStyle = ComboBoxStyle.DropDownList
        cmbBanda.Location = New Point(x, 10)
        cmbBanda.Width = 128
        LlenarBandas()
        barraTop.Controls.Add(cmbBanda)
        x = cmbBanda.Right + 8
        x = Etiqueta(barraTop, Idioma.Tr("u otra:"), x, 13).Right + 2
        txtDialOtra.Location = New Point(x, 10)
        txtDialOtra.Width = 70
        barraTop.Controls.Add(txtDialOtra)
        ayudaCat.SetToolTip(txtDialOtra, Idioma.Tr("Otra frecuencia de dial en MHz (ej. 14.080). Si esta vacia se usa la de la lista."))
        x = Etiqueta(barraTop, "MHz", txtDialOtra.Right + 3, 13).Right + 22
        lblEstado.AutoSize = True
        lblEstado.ForeColor = Color.DimGray
        lblEstado.Location = New Point(x, 13)
        lblEstado.Text = Idioma.Tr("Detenido")
        barraTop.Controls.Add(lblEstado)
        ' reloj UTC (anclado a la derecha)
        lblReloj.AutoSize = False
        lblReloj.Size = New Size(150, 30)
        lblReloj.TextAlign = ContentAlignment.MiddleRight
        lblReloj.Font = New Font("Consolas", 14, FontStyle.Bold)
        lblReloj.ForeColor = Color.SteelBlue
        lblReloj.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' Both this label and `lnkPendientes` are anchored top-right, so they keep their distance
        ' from the right edge when the form is resized.
        lblReloj.Location = New Point(barraTop.Width - 10 - lblReloj.Width, 6)
        ' aviso de pendientes (oculto al empezar)
        lnkPendientes.AutoSize = False
        lnkPendientes.Size = New Size(200, 20)
        lnkPendientes.TextAlign = ContentAlignment.MiddleRight
        lnkPendientes.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' The link is placed 205 px left of the clock's left edge, leaving a 5 px gap before its
        ' 200 px width.
        lnkPendientes.Location = New Point(lblReloj.Left - 205, 11)
        lnkPendientes.Font = New Font(Font, FontStyle.Bold)
        lnkPendientes.LinkColor = Color.DarkOrange
        lnkPendientes.ActiveLinkColor = Color.OrangeRed
        lnkPendientes.LinkBehavior = LinkBehavior.HoverUnderline
        ' The link starts hidden; code elsewhere has to make it visible.
        lnkPendientes.Visible = False
        barraTop.Controls.Add(lnkPendientes)
        Dim ayPend As New ToolTip()
        ayPend.SetToolTip(lnkPendientes, Idioma.Tr("Clic para subirlos ahora. Seldetec los reintenta solo cada 10 minutos."))
        barraTop.Controls.Add(lblReloj)

        ' cascada (se acomoda debajo de la barra superior)
        cascada.Dock = DockStyle.Top
        cascada.Height = 190
        ' The spectrum takes whatever value `numFrecTx` holds at this point. `numFrecTx` is
        ' configured further down, and the `ValueChanged` handler attached on the next line also
        ' fires for the assignments below that change its value.
        cascada.FrecTx = CSng(numFrecTx.Value)
        Controls.Add(cascada)
        AddHandler numFrecTx.ValueChanged, AddressOf AlCambiarFrecTx

        ' ventana de la FFT (coseno alzado)
        ReDim ventanaFft(FftN - 1)
        For i As Integer = 0 To FftN - 1
            ventanaFft(i) = CSng(0.5 - 0.5 * Math.Cos(2 * Math.PI * i / (FftN - 1)))
        Next

        ' columna derecha de transmisión
        Const anchoRep As Integer = 322
        ' This 8 px strip docks top and separates the spectrum from the panels below it.
        Dim franjaTop As New Panel With {.Dock = DockStyle.Top, .Height = 8}
        Controls.Add(franjaTop)
        Dim repTx As New Panel With {.Dock = DockStyle.Right, .Width = anchoRep}
        Controls.Add(repTx)

        Dim grpTx As New GroupBox
        grpTx.Text = Idioma.Tr("Transmision")
        grpTx.Location = New Point(10, 0)
        grpTx.Size = New Size(300, 232)
        repTx.Controls.Add(grpTx)
        lblMensaje = Etiqueta(grpTx, Idioma.Tr("Mensaje (Enter = cambiarlo)"), 10, 20)
        txtMensaje.Location = New Point(10, 38)
        txtMensaje.Width = 280
        ' siempre en mayúsculas
        txtMensaje.CharacterCasing = CharacterCasing.Upper
        txtMensaje.Font = New Font("Consolas", 10)
        txtMensaje.Text = "CQ X1ABC EK70"
        grpTx.Controls.Add(txtMensaje)
        Etiqueta(grpTx, "TX", 10, 72)
        numFrecTx.Location = New Point(34, 69)
        numFrecTx.Width = 62
        ' The TX frequency is limited to 200..2900 Hz in 10 Hz steps; the saved value is clamped
        ' to this same range when loaded.
        numFrecTx.Minimum = 200
        numFrecTx.Maximum = 2900
        numFrecTx.Increment = 10
        numFrecTx.Value = 1500
        grpTx.Controls.Add(numFrecTx)
        Etiqueta(grpTx, "Hz", numFrecTx.Right + 3, 72)
        Dim etiRx = Etiqueta(grpTx, "RX", numFrecTx.Right + 30, 72)
        lblFrecRx.AutoSize = True
        lblFrecRx.ForeColor = Color.ForestGreen
        lblFrecRx.Font = New Font(Font, FontStyle.Bold)
        lblFrecRx.Location = New Point(etiRx.Right + 4, 72)
        lblFrecRx.Text = "1500 Hz"
        grpTx.Controls.Add(lblFrecRx)
        chkPar.Text = Idioma.Tr("Par (00/30)")
        chkPar.AutoSize = False
        chkPar.Width = 140
        chkPar.Checked = True
        chkPar.Location = New Point(10, 100)
        grpTx.Controls.Add(chkPar)
        btnTune.Text = "Tune"
        btnTune.Location = New Point(160, 97)
        btnTune.Size = New Size(130, 26)
        grpTx.Controls.Add(btnTune)
        Dim ayTune As New ToolTip()
        ' `MaxTuneSeg` fills the `{0}` placeholder, so the tooltip shows the same time limit the
        ' code uses.
        ayTune.SetToolTip(btnTune, Idioma.Tr("Transmite un tono continuo en la frecuencia TX para ajustar la potencia, el ALC o el acoplador de antena. Clic otra vez para detenerlo (se apaga solo a los {0} s).", MaxTuneSeg))
        btnTx.Text = Idioma.Tr("Transmitir")
        btnTx.Font = New Font(Font.FontFamily, 11, FontStyle.Bold)
        btnTx.Location = New Point(10, 128)
        btnTx.Size = New Size(280, 36)
        grpTx.Controls.Add(btnTx)
        btnCQ.Text = Idioma.Tr("Llamar CQ")
        btnCQ.Location = New Point(10, 170)
        btnCQ.Size = New Size(89, 26)
        grpTx.Controls.Add(btnCQ)
        btnLog.Text = Idioma.Tr("Log QSO")
        btnLog.Location = New Point(btnCQ.Right + 6, 170)
        btnLog.Size = btnCQ.Size
        grpTx.Controls.Add(btnLog)
        btnReset.Text = Idioma.Tr("Reset QSO")
        btnReset.Location = New Point(btnLog.Right + 6, 170)
        btnReset.Size = btnCQ.Size
        grpTx.Controls.Add(btnReset)
        Dim ayReset As New ToolTip()
        ayReset.SetToolTip(btnReset, Idioma.Tr("Abandona el QSO actual, deja de transmitir y pone tu CQ en el mensaje (sin transmitir: presiona Transmitir o Llamar CQ cuando quieras)."))
        Etiqueta(grpTx, Idioma.Tr("Nivel"), 10, 206)
        trkTx.AutoSize = False
        trkTx.Location = New Point(46, 202)
        trkTx.Size = New Size(150, 24)
        trkTx.Minimum = 0
        trkTx.Maximum = 100
        trkTx.TickStyle = TickStyle.None
        trkTx.Value = 50
        grpTx.Controls.Add(trkTx)
        lblNivelTx.AutoSize = True
        lblNivelTx.Location = New Point(trkTx.Right + 2, 206)
        grpTx.Controls.Add(lblNivelTx)
        ' Called once here so the level label shows the starting slider value (50) before the user
        ' moves it.
        ActualizarNivelTx()

        ' ===== panel QSO =====
        grpQso = New GroupBox With {.Text = "QSO",
                                    .Location = New Point(10, grpTx.Bottom + 8),
                                    .Size = New Size(300, 160)}
        repTx.Controls.Add(grpQso)
        lblQso.AutoSize = False
        lblQso.Location = New Point(10, 20)
        lblQso.Size = New Size(280, 40)
        lblQso.Font = New Font(Font.FontFamily, 10, FontStyle.Bold)
        lblQso.ForeColor = Color.DarkRed
        lblQso.Text = ""
        grpQso.Controls.Add(lblQso)
        chkAutoSeq.Text = "Auto Seq"
        chkAutoSeq.AutoSize = True
        chkAutoSeq.Checked = True
        chkAutoSeq.Location = New Point(10, 62)
        grpQso.Controls.Add(chkAutoSeq)

        ' ===== cola y macros (las macros empiezan ocultas) =====
        chkCola.Text = Idioma.Tr("Seguir con cola")
        chkCola.AutoSize = True
        chkCola.Checked = False
        chkCola.Location = New Point(120, 62)
        grpQso.Controls.Add(chkCola)
        Dim ayCola As New ToolTip()
        ayCola.SetToolTip(chkCola, Idioma.Tr("Al terminar un QSO: contestar a la siguiente estacion que te llamo, o volver a llamar CQ si nadie espera."))
        ' The macros are loaded before the eight buttons exist; `ActualizarBotonesMacro` fills in
        ' their captions afterwards.
        CargarMacros()
        pnlMacros.Location = New Point(10, 58)
        pnlMacros.Size = New Size(280, 116)
        pnlMacros.Visible = False
        grpQso.Controls.Add(pnlMacros)
        ' The 280 px panel holds four buttons per row with three 3 px gaps: (280-9)\4 = 67 px
        ' each. Button i goes to column i Mod 4 and row i \ 4. For example, i = 5 lands at (70,
        ' 29).
        Dim anchoMac As Integer = (pnlMacros.Width - 9) \ 4
        For i As Integer = 0 To 7
            Dim bm As New Button With {.Location = New Point((i Mod 4) * (anchoMac + 3), (i \ 4) * 29),
                                        .Size = New Size(anchoMac, 26),
                                        .Font = New Font("Segoe UI", 8)}
            AddHandler bm.Click, AddressOf Macro_Click
            pnlMacros.Controls.Add(bm)
            botonesMacro.Add(bm)
        Next
        chkAutoCq.Text = Idioma.Tr("CQ auto cada")
        chkAutoCq.AutoSize = False
        ' The checkbox is sized to its translated text plus 22 px for the box glyph, so long
        ' translations are not clipped and the number box follows right after.
        chkAutoCq.Size = New Size(TextRenderer.MeasureText(chkAutoCq.Text, Font).Width + 22, 22)
        chkAutoCq.Location = New Point(0, 61)
        pnlMacros.Controls.Add(chkAutoCq)
        numAutoCq.Minimum = 3
        numAutoCq.Maximum = 120
        numAutoCq.Width = 44
        numAutoCq.Location = New Point(chkAutoCq.Right + 2, 60)
        pnlMacros.Controls.Add(numAutoCq)
        Dim etiAutoCqSeg = Etiqueta(pnlMacros, "s", numAutoCq.Right + 2, 63)
        ayudaMacros.SetToolTip(chkAutoCq, Idioma.Tr("Repite F1 dejando ese tiempo de escucha entre llamadas, hasta que alguien te conteste o presiones Esc."))
        lblCola.AutoSize = False
        lblCola.Location = New Point(etiAutoCqSeg.Right + 6, 63)
        ' The queue label takes the rest of the panel width to the right of the "s" label, but
        ' never less than 40 px.
        lblCola.Size = New Size(Math.Max(40, pnlMacros.Width - etiAutoCqSeg.Right - 6), 18)
        lblCola.ForeColor = Color.DarkRed
        lblCola.Font = New Font(Font, FontStyle.Bold)
        pnlMacros.Controls.Add(lblCola)

        Dim etiSerie = Etiqueta(pnlMacros, Idioma.Tr("Serie"), 0, 93)
        numSerie.Minimum = 1
        numSerie.Maximum = 99999
        numSerie.Width = 54
        numSerie.Location = New Point(etiSerie.Right + 2, 90)
        pnlMacros.Controls.Add(numSerie)
        btnMacros.Text = Idioma.Tr("Macros...")
        btnMacros.Size = New Size(78, 25)
        btnMacros.Location = New Point(pnlMacros.Width - btnMacros.Width, 89)
        pnlMacros.Controls.Add(btnMacros)
        AddHandler btnMacros.Click, AddressOf EditarMacros
        chkBanco.Appearance = Appearance.Button
        chkBanco.TextAlign = ContentAlignment.MiddleCenter
        chkBanco.Text = "Shift"
        ' The bank toggle fills the space between the serial box and the Macros button, keeping 6
        ' px on each side, with a 40 px floor.
        chkBanco.Size = New Size(Math.Max(40, btnMacros.Left - numSerie.Right - 12), 25)
        chkBanco.Location = New Point(numSerie.Right + 6, 89)
        pnlMacros.Controls.Add(chkBanco)
        ayudaMacros.SetToolTip(chkBanco, Idioma.Tr("Muestra el banco 2 de macros (con el teclado: Shift+F1 a F8)."))

        ' opciones de las macros
        AddHandler chkBanco.CheckedChanged, AddressOf AlternarBanco
        ' The saved macro options are read before the serial, auto-CQ interval and auto-CQ
        ' checkbox handlers are attached, so loading them does not run those handlers.
        LeerOpcionesMacro()
        AddHandler numSerie.ValueChanged, AddressOf CambiarNSerie
        AddHandler numAutoCq.ValueChanged, AddressOf CambiarAutoCq
        AddHandler chkAutoCq.CheckedChanged, AddressOf AlternarAutoCq
        ActualizarBotonesMacro()
        ' `KeyPreview` lets the form's key events see keystrokes before the focused control
        ' receives them.
        KeyPreview = True

        lblTx.AutoSize = False
        lblTx.Location = New Point(10, 90)
        lblTx.Size = New Size(280, 62)
        lblTx.Text = Idioma.Tr("Doble clic en un mensaje para contestar.")
        grpQso.Controls.Add(lblTx)

        ' ayuda de colores (debajo del grupo QSO)
        lblAyudaColores = New Label With {.AutoSize = False,
                                          .Location = New Point(10, grpQso.Bottom + 8),
                                          .Size = New Size(300, 130),
                                          .ForeColor = Color.DimGray,
                                          .Text = Idioma.Tr("AYUDA_COLORES")}
        repTx.Controls.Add(lblAyudaColores)

        ' lista de mensajes: lista con filas pintadas a mano (se colorean los QSOs)
        Dim zonaMensajes As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(8, 0, 0, 8)}
        lstMensajes.Font = New Font("Consolas", 10)
        ' With owner-drawn fixed-height rows, the list's own draw handler paints every row at 18
        ' px.
        lstMensajes.DrawMode = DrawMode.OwnerDrawFixed
        lstMensajes.ItemHeight = 18
        lstMensajes.IntegralHeight = False
        lstMensajes.Dock = DockStyle.Fill
        zonaMensajes.Controls.Add(lstMensajes)
        ' encabezado de las columnas de la lista (UTC / dB / DT / Freq / Mensaje)
        lblColumnas.Font = New Font("Consolas", 10)
        lblColumnas.BackColor = Color.SteelBlue
        lblColumnas.ForeColor = Color.White
        lblColumnas.AutoSize = False
        lblColumnas.Dock = DockStyle.Top
        lblColumnas.Height = 22
        lblColumnas.Padding = New Padding(3, 3, 0, 0)
        ' Interpolation widths match the row layout: `UTC` is left-aligned in 6 characters, while
        ' `dB`, `DT` and `Freq` are right-aligned in 4, 5 and 5. The monospaced font keeps the
        ' header over its columns.
        lblColumnas.Text = $"{"UTC",-6} {"dB",4} {"DT",5} {"Freq",5}  {Idioma.Tr("Mensaje")}" & "     " & Idioma.Tr("(mouse encima = explicacion)")
        zonaMensajes.Controls.Add(lblColumnas)
        ' The list is brought to the front so it docks last and fills only the space below the
        ' top-docked header label.
        lstMensajes.BringToFront()
        Controls.Add(zonaMensajes)
        ' explicación de las abreviaturas de FT8 al pasar el mouse por la columna de mensajes
        ayudaLista.InitialDelay = 400
        ayudaLista.AutoPopDelay = 30000
        ayudaLista.ReshowDelay = 200
        ' clic derecho sobre los mensajes: borrar todos, o sólo los seleccionados
        Dim menuLista As New ContextMenuStrip()
        menuLista.Items.Add(Idioma.Tr("Borrar todo"), Nothing, AddressOf BorrarTodoMensaje)
        menuLista.Items.Add(Idioma.Tr("Borrar lo seleccionado"), Nothing, AddressOf BorrarSeleccionadoMensaje)
        lstMensajes.ContextMenuStrip = menuLista

        ' orden del acoplado de los paneles
        franjaTop.SendToBack()
        cascada.SendToBack()
        barraTop.SendToBack()
        menuPrincipal.SendToBack()
        ' columna derecha y lista de mensajes
        repTx.BringToFront()
        zonaMensajes.BringToFront()

        ' el temporizador de la TX corre todo el tiempo
        tmrTx.Interval = 100
        tmrTx.Start()

        ' configuración guardada + colores (antes de conectar el CAT)
        CargarConfiguracion()
        CargarColores()

        ' CAT
        AddHandler Cat.FrecuenciaCambio, AddressOf Cat_FrecuenciaCambio
        AddHandler Cat.Desconectado, AddressOf Cat_Desconectado
        ' The report's success flag becomes 1 and its failure flag becomes 2 for `AnotarServicio`.
        AddHandler PskReporter.Informe, Sub(texto, correcto) AnotarServicio(texto, If(correcto, 1, 2))
        ' `BandaElegida` is attached after settings are loaded, so restoring the saved band does
        ' not run it.
        AddHandler cmbBanda.SelectedIndexChanged, AddressOf BandaElegida
        ConectarCat()

        ' guardado automático (con retardo) cuando se mueve un parámetro
        AddHandler txtDialOtra.TextChanged, AddressOf CambioConfig
        AddHandler cmbModo.SelectedIndexChanged, AddressOf CambioConfig
        AddHandler cmbBanda.SelectedIndexChanged, AddressOf CambioConfig
        AddHandler numFrecTx.ValueChanged, AddressOf CambioConfig
        AddHandler trkTx.ValueChanged, AddressOf CambioConfig
        AddHandler chkPar.CheckedChanged, AddressOf CambioConfig
        AddHandler chkAutoSeq.CheckedChanged, AddressOf CambioConfig
        AddHandler chkCola.CheckedChanged, AddressOf CambioConfig
    End Sub

    ''' <summary>
    ''' Restarting the timer on each change means a burst of changes produces one write, one timer
    ''' interval after the last change.
    ''' </summary>
    Private Sub CambioConfig(sender As Object, e As EventArgs)
        ' guardado con retardo: varios cambios seguidos -> una sola escritura
        If cargandoConfig Then Exit Sub
        tmrGuardar.Stop()
        tmrGuardar.Start()
    End Sub

    Private Sub tmrGuardar_Tick(sender As Object, e As EventArgs) Handles tmrGuardar.Tick
        ' The timer is stopped first so that each burst of changes saves once, not on every
        ' interval.
        tmrGuardar.Stop()
        GuardarConfiguracion()
    End Sub

    ''' <summary>
    ''' Creates an auto-sized label at (x, y) inside the container and returns it, so callers can
    ''' chain `.Right` to place the next control.
    ''' </summary>
    Private Function Etiqueta(contenedor As Control, texto As String, x As Integer, y As Integer) As Label
        Dim l As New Label With {.Text = texto, .AutoSize = True, .Location = New Point(x, y)}
        contenedor.Controls.Add(l)
        Return l
    End Function

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Settings are saved before anything is torn down, while device indexes and control values
        ' are still readable.
        GuardarConfiguracion()
        DetenerTune("")
        Cat.Desconectar()
        ' Transmission is disarmed and the TX timer stopped before capture and the PTT port are
        ' closed.
        txArmado = False
        tmrTx.Stop()
        jttyHilo = Nothing
        DetenerCaptura()
        CerrarPuertoPtt()
    End Sub

    ' ===== configuración que se recuerda ==================================
    ' Los dispositivos de audio se guardan por su nombre y al arrancar se buscan
    ' por ese nombre; si no aparece, se deja la selección que había.

    Private Sub CargarConfiguracion()
        ' The flag stays raised until the `Finally` block, so even a failed load leaves change
        ' tracking on again.
        cargandoConfig = True
        Try
            Dim s = My.Settings
            ' datos de la estación
            If s.MiIndicativo <> "" Then miCallValor = s.MiIndicativo.Trim.ToUpper
            If s.MiGrid <> "" Then miGridValor = s.MiGrid.Trim.ToUpper
            ActualizarEstacion()
            ' The message box is overwritten with a CQ built from the station data, replacing the
            ' default text set during layout.
            txtMensaje.Text = "CQ " & miCallValor & " " & miGridValor
            ' dispositivos de audio por nombre
            Dim idx As Integer = BuscarPorNombre(WaveInEvent.DeviceCount, Function(k) WaveInEvent.GetCapabilities(k).ProductName, s.EntradaAudio)
            If idx >= 0 Then entradaSel = idx
            idx = BuscarPorNombre(WaveOut.DeviceCount, Function(k) WaveOut.GetCapabilities(k).ProductName, s.SalidaAudio)
            If idx >= 0 Then salidaSel = idx
            ' puerto PTT por nombre (con su línea)
            If s.PuertoPtt <> "" AndAlso PuertosOrdenados().Contains(s.PuertoPtt) Then puertoSel = s.PuertoPtt
            Try
                ' The PTT line comes from a separate registry entry and is clamped to 0..3.
                ' Non-numeric text gives `Val` = 0. The inner `Try` absorbs a conversion overflow
                ' and leaves `lineaPtt` unchanged.
                lineaPtt = Math.Max(0, Math.Min(3, CInt(Val(GetSetting("Seldetec", "Opciones", "LineaPtt", "0")))))
            Catch
            End Try
            ' The device and port menus are rebuilt after the selections above, so they can show
            ' the restored choices.
            LlenarMenuEntrada() : LlenarMenuSalida() : LlenarMenuPuertos()
            ' modo
            cmbModo.SelectedIndex = If(s.Modo = "FT4", 1, If(s.Modo = "JTTY", 2, 0))
            ' banda (la primera palabra del texto de la lista)
            For i As Integer = 0 To cmbBanda.Items.Count - 1
                ' Bands are matched on the first space-separated word of each item's text, the
                ' same key `GuardarConfiguracion` stores. If no item matches, the current
                ' selection stays.
                If cmbBanda.Items(i).ToString.Split(" "c)(0) = s.Banda Then
                    cmbBanda.SelectedIndex = i
                    Exit For
                End If
            Next
            txtDialOtra.Text = s.DialManual
            ' frecuencias TX/RX
            numFrecTx.Value = Math.Max(numFrecTx.Minimum, Math.Min(numFrecTx.Maximum, s.FrecTx))
            cascada.FrecTx = CSng(numFrecTx.Value)
            PonerFrecRx(s.FrecRx)
            ' nivel de TX, ciclo par, Auto Seq
            trkTx.Value = Math.Max(trkTx.Minimum, Math.Min(trkTx.Maximum, s.NivelTx))
            ActualizarNivelTx()
            chkPar.Checked = s.CicloPar
            chkAutoSeq.Checked = s.AutoSeq
            chkCola.Checked = s.SeguirCola
            mnuPsk.Checked = s.PskReporter
        Catch ex As Exception
            ' Any failure stops the load at that step; settings already applied stay applied.
            MessageBox.Show(Idioma.Tr("No se pudo leer la configuracion guardada: {0}", ex.Message))
        Finally
            cargandoConfig = False
        End Try
    End Sub

    Private Sub GuardarConfiguracion()
        Try
            Dim s = My.Settings
            ' datos de la estación
            s.MiIndicativo = MiCall
            s.MiGrid = MiGrid
            ' dispositivos de audio (nombre del dispositivo, o vacío)
            s.EntradaAudio = If(entradaSel >= 0, WaveInEvent.GetCapabilities(entradaSel).ProductName, "")
            s.SalidaAudio = If(salidaSel >= 0, WaveOut.GetCapabilities(salidaSel).ProductName, "")
            s.PuertoPtt = puertoSel
            ' JTTY is tested before FT4, so if both flags are set the JTTY mode is the one saved.
            s.Modo = If(modoJtty, "JTTY", If(modoFT4, "FT4", "FT8"))
            ' Only the first word of the band text is stored, matching the comparison made when
            ' loading.
            s.Banda = If(cmbBanda.SelectedItem Is Nothing, "", cmbBanda.SelectedItem.ToString.Split(" "c)(0))
            s.DialManual = txtDialOtra.Text.Trim
            s.FrecTx = CInt(numFrecTx.Value)
            ' `frecRx` is truncated to an integer for storage.
            s.FrecRx = CInt(frecRx)
            s.NivelTx = trkTx.Value
            s.CicloPar = chkPar.Checked
            s.AutoSeq = chkAutoSeq.Checked
            s.SeguirCola = chkCola.Checked
            s.PskReporter = mnuPsk.Checked
            ' `Save` runs only if every assignment above succeeded; an exception skips it and
            ' reports the message.
            s.Save()
        Catch ex As Exception
            MessageBox.Show(Idioma.Tr("No se pudo guardar la configuracion: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Returns the index of the first device whose name equals `buscado` exactly, or -1 when the
    ''' name is null, empty or not found. With duplicate names the lowest index wins.
    ''' </summary>
    Private Shared Function BuscarPorNombre(cantidad As Integer, nombre As Func(Of Integer, String), buscado As String) As Integer
        If String.IsNullOrEmpty(buscado) Then Return -1
        For i = 0 To cantidad - 1
            If nombre(i) = buscado Then Return i
        Next
        Return -1
    End Function

End Class
End Namespace
