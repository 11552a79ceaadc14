Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Namespace FT8Win
Partial Public Class Form1
    Inherits Form

    ' ---------- Llamada CQ y registro del QSO ----------

    Private Sub btnCQ_Click(sender As Object, e As EventArgs) Handles btnCQ.Click
        ' Both fields are required because the CQ text is built from MiCall and MiGrid.
        If MiCall = "" OrElse MiGrid = "" Then
            MessageBox.Show(Idioma.Tr("Escribe tu indicativo y tu grid en Configurar > Mi estacion."))
        ElseIf modoJtty Then
            ' A QSO is only ended when nothing is on the air, so a CQ pressed mid-transmission
            ' keeps the current contact.
            If Not txEnCurso Then TerminarQso()
            EnviarMacro(0, False)
        Else
            TerminarQso()
            ' If TX is already armed, only the plan is replaced, and the running cycle picks it up
            ' by reference.
            If PrepararTx("CQ " & MiCall & " " & MiGrid, False) AndAlso Not txArmado Then ArmarTx()
        End If
    End Sub

    ''' <summary>
    ''' A second press within 10 minutes on the same call never logs it twice; it only re-uploads
    ''' the stored ADIF record.
    ''' </summary>
    Private Sub btnLog_Click(sender As Object, e As EventArgs) Handles btnLog.Click
        If dxCall = "" Then
            MessageBox.Show(Idioma.Tr("No hay un QSO en curso para registrar."))
        ElseIf modoJtty AndAlso dxCall = ultimoRegistrado AndAlso
               (DateTime.UtcNow - horaUltimoRegistro).TotalMinutes < 10 Then
            ' En JTTY el QSO ya se anoto hace menos de 10 minutos: solo se indica.
            lblQso.Text = Idioma.Tr("QSO con {0} registrado en el log", dxCall)
        ElseIf dxCall = ultimoRegistrado AndAlso (DateTime.UtcNow - horaUltimoRegistro).TotalMinutes < 10 Then
            ' El QSO ya se anoto hace menos de 10 minutos: el boton solo lo sube a los
            ' servicios activos y configurados.
            Dim faltan = ServiciosListos()
            If faltan.Count = 0 Then
                MessageBox.Show(Idioma.Tr("QSO_YA_EN_LOG_SIN_SERVICIOS", dxCall), NombrePrograma)
            Else
                AnotarServicio(Idioma.Tr("{0} ya estaba en el log: subiendolo a {1}...",
                                         dxCall, String.Join(", ", faltan)), 0)
                ' The upload reuses the ADIF of the first logging, so the QSO data and time stay
                ' as first recorded.
                SubirQso(ultimoRegistroAdif, dxCall)
            End If
        Else
            RegistrarQso()
        End If
    End Sub

    ' Servicios activos y configurados (a los que el boton Log sube un QSO ya anotado).
    Private Shared Function ServiciosListos() As List(Of String)
        Return Servicios.Where(Function(s) ServicioActivo(s) AndAlso ServicioConfigurado(s)).ToList()
    End Function

    ' ---------- Transmision ----------

    Private Function PrepararTx(texto As String, detenerDespues As Boolean) As Boolean
        ' The buffer length is passed as the encoder's capacity. The encoder returns the samples
        ' written in n, or a negative error code.
        Dim bufer(719999) As Single
        ' En split la salida va desplazada.
        Dim desplaz = DesplazamientoSplit()
        Dim n = FT8Native.FT8_EncodeEx(texto, CSng(numFrecTx.Value) - desplaz, SampleRateTx, ModoDll, bufer, bufer.Length)
        If n < 0 Then
            MessageBox.Show(Idioma.Tr("El mensaje '{0}' no es valido para FT8 (codigo {1}).", texto, n))
            Return False
        End If

        ' PCM 16 bits, mono, a SampleRateTx.
        Dim audio(n * 2 - 1) As Byte
        For i = 0 To n - 1
            ' The output is scaled to 90% of full scale; a sample of 1.0 becomes 29490.
            Dim s = CShort(bufer(i) * 0.9F * 32767.0F)
            ' Little-endian order, low byte first. For example, s = -2 (&HFFFE) is stored as FE,
            ' FF.
            audio(2 * i) = CByte(s And &HFF)
            audio(2 * i + 1) = CByte((s >> 8) And &HFF)
        Next

        ' Si ya estamos transmitiendo y cambia el mensaje, reinicia la cuenta de repeticiones.
        If txArmado AndAlso (planActual Is Nothing OrElse planActual.Texto <> texto) Then
            transmisionesHechas = 0
        End If

        ' A new object is always created, even for the same text. TransmitirCiclo detects a plan
        ' change with ReferenceEquals.
        planActual = New PlanTx() With {.Texto = texto, .Audio = audio,
                                        .DetenerDespues = detenerDespues,
                                        .Desplazamiento = desplaz,
                                        .AudioMsj = n / CDbl(SampleRateTx), .OffsetAudio = 0}
        planActual.InicioTxSeg.Add(0) : planActual.NombreTx.Add(texto)
        txtMensaje.Text = texto
        Return True
    End Function

    Private Sub ArmarTx()
        If salidaSel < 0 Then
            MessageBox.Show(Idioma.Tr("Elige la salida de audio en Configurar > Salida de audio."))
            Return
        End If
        ' A running PTT test or tune is stopped before arming. If the PTT port cannot open,
        ' nothing is armed.
        If pruebaPttActiva Then TerminarPruebaPtt("")
        If tuneActivo Then DetenerTune("")
        If Not AbrirPuertoPtt() Then Return  ' Sin puerto de PTT no hay TX.

        ' The device is fixed at arming, and the menu is disabled so it cannot change while armed.
        dispositivoSalida = salidaSel
        transmisionesHechas = 0
        txArmado = True
        btnTx.Text = Idioma.Tr("Cancelar TX")
        btnTx.BackColor = Color.Orange
        mnuSalida.Enabled = False
        ' The prepared audio was encoded at this frequency, so it is locked while armed.
        numFrecTx.Enabled = False
        lblTx.ForeColor = SystemColors.ControlText
        lblTx.Text = If(chkPar.Checked, Idioma.Tr("Esperando el proximo ciclo par..."), Idioma.Tr("Esperando el proximo ciclo impar..."))
    End Sub

    Private Sub DesarmarTx(motivo As String)
        txArmado = False
        If Not txEnCurso Then CerrarPuertoPtt()   ' Si esta transmitiendo, se cierra al terminar.
        btnTx.Text = Idioma.Tr("Transmitir")
        btnTx.BackColor = SystemColors.Control
        mnuSalida.Enabled = True
        numFrecTx.Enabled = True
        lblTx.ForeColor = SystemColors.ControlText
        lblTx.Text = motivo
    End Sub

    ' ---------- Reloj, vigilancia y transmision ----------

    Private Sub tmrTx_Tick(sender As Object, e As EventArgs) Handles tmrTx.Tick
        lblReloj.Text = DateTime.UtcNow.ToString("HH:mm:ss") & " UTC"

        ' PSK Reporter, si esta activado.
        If mnuPsk.Checked Then PskReporter.Revisar()

        ' Cada 10 s actualiza el indicador de pendientes; cada 10 minutos
        ' reintenta las subidas pendientes.
        If DateTime.UtcNow >= proximaRevision Then
            ' The check runs at most every 10 s, whatever the timer interval is.
            proximaRevision = DateTime.UtcNow.AddSeconds(10)
            ActualizarIndicadorPendientes()
            ' proximoReintento is moved before the upload starts, so a failed retry waits another
            ' 10 minutes. Retries never overlap a transmission or a running upload.
            If DateTime.UtcNow >= proximoReintento AndAlso Not txEnCurso AndAlso Not subiendoPendientes Then
                proximoReintento = DateTime.UtcNow.AddMinutes(MinutosReintento)
                If ContarPendientes() > 0 Then SubirPendientes(True)
            End If
        End If

        ' Una prueba de PTT que se queda abierta demasiado: avisa y cierra el puerto.
        If pruebaPttActiva AndAlso (DateTime.UtcNow - inicioPruebaPtt).TotalSeconds > MaxPruebaPttSeg Then
            TerminarPruebaPtt(Idioma.Tr("Prueba de PTT terminada (maximo {0} s)", MaxPruebaPttSeg))
        End If

        ' Tune que se queda solo: avisa y se apaga.
        If tuneActivo Then
            ' CInt rounds the elapsed time, and the button shows the whole seconds left.
            Dim trans = CInt((DateTime.UtcNow - inicioTune).TotalSeconds)
            If trans >= MaxTuneSeg Then
                DetenerTune(Idioma.Tr("Tune apagado solo (maximo {0} s)", MaxTuneSeg))
            Else
                tuneGenerador.Frequency = CDbl(numFrecTx.Value)
                btnTune.Text = "Tune  (" & (MaxTuneSeg - trans) & " s)"
            End If
        End If

        ' JTTY: con el CQ automatico activo y sin transmitir, se revisa.
        If modoJtty AndAlso autoCqActivo AndAlso Not txEnCurso Then RevisarCqAuto()

        ' Nada mas si no hay nada armado, si todavia estamos transmitiendo el ciclo
        ' anterior, o en JTTY (sin ciclos).
        If txArmado AndAlso Not txEnCurso AndAlso Not modoJtty Then
            Dim ahora = (DateTime.UtcNow - Epoca).TotalSeconds
            Dim pTx = Periodo
            ' Example with Periodo = 15 and ahora = 3000.6: proximo = 201, faltaProximo = 14.4,
            ' actual = 200, pasado = 0.6.
            Dim proximo = CLng(Math.Floor(ahora / pTx)) + 1
            Dim faltaProximo = proximo * pTx - ahora
            Dim actual = proximo - 1
            Dim pasado = ahora - actual * pTx
            ' Periods over 10 s use the FT8 late-start limit; shorter ones use the FT4 limit.
            Dim tope = If(pTx > 10, MaxInicioTardeFT8, MaxInicioTardeFT4)
            ' Ciclo elegido: el proximo si empieza en menos de 1 s; si no, el actual
            ' si aun no paso el tope de inicio tarde y no se ha transmitido ya.
            Dim ciclo As Long = -1
            If faltaProximo < 1.0 AndAlso EsCicloPar(proximo) = chkPar.Checked Then
                ciclo = proximo
            ElseIf pasado < tope AndAlso EsCicloPar(actual) = chkPar.Checked AndAlso actual <> cicloTx Then
                ciclo = actual
            End If

            If ciclo >= 0 Then
                ' The check comes before the increment, so at most MaxTransmisiones cycles go out per
                ' armed message.
                If transmisionesHechas >= MaxTransmisiones Then
                    DesarmarTx(Idioma.Tr("Detenido por vigilancia ({0} transmisiones del mismo mensaje)", MaxTransmisiones))
                    Return
                End If

                ' txEnCurso is set on the UI thread before the task starts, so the next tick
                ' cannot launch a second cycle.
                txEnCurso = True
                cicloTx = ciclo
                transmisionesHechas += 1
                ' The device is copied to a local so the worker keeps it even if dispositivoSalida
                ' changes.
                Dim disp = dispositivoSalida
                Task.Run(Sub() TransmitirCiclo(ciclo, pTx, disp))
            End If
        End If
    End Sub

    ' Transmite el plan actual en el ciclo dado (en un hilo aparte).
    Private Sub TransmitirCiclo(ciclo As Long, periodoTx As Double, dispositivo As Integer)
        Dim inicio = Epoca.AddSeconds(ciclo * periodoTx)
        Dim detenerAlTerminar As Boolean = False
        ' The unshifted dial is captured at the start; the Finally block restores exactly this
        ' value.
        Dim freqBase As Long = dialCatHz   ' frecuencia del VFO sin desplazamiento de split
        Try
            ' En split se mueve el VFO a la frecuencia desplazada del plan; se restaura
            ' al terminar la transmision.
            Dim planIni = planActual
            ' The VFO is shifted before waiting for the cycle start, so the radio is already
            ' retuned when PTT goes on.
            If Cat.Conectado AndAlso planIni IsNot Nothing AndAlso planIni.Desplazamiento <> 0 _
               AndAlso freqBase > 0 Then
                vfoDesplazado = True
                Cat.PonerFrecuencia(freqBase + planIni.Desplazamiento)
            End If

            EsperarHasta(inicio)
            ' On cancel, the Finally block still drops PTT, restores the VFO and clears txEnCurso.
            If Not txArmado Then Return  ' Se cancelo antes de empezar a sonar.
            Ptt(True)
            EsperarHasta(inicio.AddSeconds(0.4))  ' da tiempo a la radio a pasar a TX antes del audio.

            ' The plan is read again because it may have been replaced during the wait.
            Dim plan = planActual
            If plan Is Nothing OrElse Not txArmado Then Return

            ' Si el plan cambio de desplazamiento mientras se esperaba, se ajusta el VFO.
            If Cat.Conectado AndAlso freqBase > 0 AndAlso (vfoDesplazado OrElse plan.Desplazamiento <> 0) _
               AndAlso plan.Desplazamiento <> If(planIni Is Nothing, 0, planIni.Desplazamiento) Then
                vfoDesplazado = True
                Cat.PonerFrecuencia(freqBase + plan.Desplazamiento)
            End If

            ' Margen para cambiar de plan ya empezado el ciclo (menor en FT4).
            Dim margen = If(periodoTx > 10, 1.8, 0.8)

            ' Reproducir el plan; si cambia dentro del margen, se reinicia con el nuevo;
            ' si no, el nuevo sale en el siguiente ciclo.
            Dim offsetPrev = If(vfoDesplazado, plan.Desplazamiento, 0)
            Dim reiniciar As Boolean
            Do
                reiniciar = False
                ' Ajustar la frecuencia del TX si el plan cambio de offset.
                If Cat.Conectado AndAlso freqBase > 0 AndAlso plan.Desplazamiento <> offsetPrev Then
                    vfoDesplazado = True
                    Cat.PonerFrecuencia(freqBase + plan.Desplazamiento)
                    offsetPrev = plan.Desplazamiento
                End If
                MostrarTx(plan, inicio)
                ' Every restart replays the new plan from its first sample.
                Using fuente As New RawSourceWaveStream(New MemoryStream(plan.Audio),
                                                        New WaveFormat(SampleRateTx, 16, 1))
                    Using salida As New WaveOutEvent()
                        salida.DeviceNumber = dispositivo
                        salida.DesiredLatency = 100
                        salida.NumberOfBuffers = 2
                        ' Nivel de TX: volumen antes del medidor, asi el pico de la barra ya sale ajustado.
                        Dim volumen As New VolumeSampleProvider(fuente.ToSampleProvider()) With {.Volume = volumenTx}
                        volumenEnCurso = volumen
                        Dim medidor As New MeteringSampleProvider(volumen, 2400)
                        AddHandler medidor.StreamVolume, AddressOf MedidorTx_StreamVolume
                        mostrandoTx = True
                        BeginInvoke(Sub() barraNivel.EsTx = True)
                        salida.Init(medidor)
                        salida.Play()
                        ' Playback is cut 0.5 s before the cycle ends, even if the audio is
                        ' longer.
                        Dim fin As DateTime = inicio.AddSeconds(periodoTx - 0.5)
                        Do While salida.PlaybackState = PlaybackState.Playing AndAlso
                                 DateTime.UtcNow < fin AndAlso txArmado
                            Dim nuevoPlan = planActual
                            ' A new plan restarts playback only within the margin from cycle
                            ' start: 1.8 s for periods over 10 s, 0.8 s otherwise. Later changes
                            ' wait for the next cycle.
                            If nuevoPlan IsNot Nothing AndAlso Not ReferenceEquals(nuevoPlan, plan) AndAlso
                               (DateTime.UtcNow - inicio).TotalSeconds < margen Then
                                ' Cambio de plan con margen suficiente: reproducirlo ya.
                                plan = nuevoPlan
                                reiniciar = True
                                Exit Do
                            End If
                            Thread.Sleep(20)
                        Loop
                        ' Playback is stopped and the handler removed before disposal, so the
                        ' meter does not keep firing.
                        salida.Stop()
                        volumenEnCurso = Nothing
                        RemoveHandler medidor.StreamVolume, AddressOf MedidorTx_StreamVolume
                    End Using
                End Using
            Loop While reiniciar AndAlso txArmado

            ' Mensaje puntual: se detiene solo al transmitirlo, siempre que siga siendo
            ' el plan vigente (si el usuario lo cambio antes de terminar, manda lo nuevo).
            If plan.DetenerDespues AndAlso ReferenceEquals(planActual, plan) Then
                detenerAlTerminar = True
            End If
        Catch ex As Exception
            ' Una falla del dispositivo de audio (desconectado, en uso...) no debe
            ' tirar la aplicacion: se frena la transmision y se avisa al usuario.
            txArmado = False
            ' BeginInvoke is skipped when the form is closing or has no handle.
            If Not IsDisposed AndAlso IsHandleCreated Then
                BeginInvoke(Sub() DesarmarTx(Idioma.Tr("Error: {0}", ex.Message)))
            End If
        Finally
            Ptt(False)
            ' Si cambio la frecuencia fisicamente, ponerla de vuelta.
            If vfoDesplazado Then
                Cat.PonerFrecuencia(freqBase)
                vfoDesplazado = False
            End If
            ' This is cleared only after PTT is off and the VFO is restored, so the next cycle
            ' cannot start before then.
            txEnCurso = False
            mostrandoTx = False
            If Not IsDisposed AndAlso IsHandleCreated Then
                BeginInvoke(Sub() barraNivel.EsTx = False)
            End If
            If Not IsDisposed AndAlso IsHandleCreated Then
                BeginInvoke(Sub()
                                TerminarTx()
                                ' Mensaje puntual transmitido: se detiene, o con "Seguir con cola" pasa al siguiente.
                                If detenerAlTerminar AndAlso chkCola.Checked AndAlso txArmado Then
                                    FinDeQso()
                                ElseIf detenerAlTerminar Then
                                    DesarmarTx(Idioma.Tr("Listo"))
                                End If
                            End Sub)
            End If
        End Try
    End Sub

    ' ---------- Cuadro de charla de JTTY ----------

    ' Crea el motor de JTTY (jtty_seldetec.dll) la primera vez que hace falta.
    Private Function AsegurarJtty() As Boolean
        ' The engine is created once and reused. On failure it stays Nothing, and the next call
        ' tries again.
        If jtty IsNot Nothing Then Return True
        Try
            jtty = New JttyMotor()
            Return True
        Catch ex As Exception
            jtty = Nothing
            Dim detalle = ex.Message
            If TypeOf ex Is DllNotFoundException Then
                detalle = Idioma.Tr("No se encuentra jtty_seldetec.dll junto a Seldetec.exe.")
            ElseIf TypeOf ex Is BadImageFormatException Then
                detalle = Idioma.Tr("jtty_seldetec.dll es de 64 bits: compila Seldetec para x64.")
            End If
            MessageBox.Show(Idioma.Tr("No se puede usar JTTY: {0}", detalle), NombrePrograma,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

    Private Sub IniciarJtty()
        If Not AsegurarJtty() Then Return
        ' The queue is emptied so audio received before the start is not decoded.
        SyncLock jttyCola
            jttyCola.Clear()
        End SyncLock
        ' The engine is reset on the first batch the loop processes.
        jttyReiniciar = True
        Dim t As New Thread(AddressOf JttyBucle) With {.IsBackground = True, .Name = "JTTY"}
        ' jttyHilo is set before Start because the loop exits as soon as jttyHilo is not its own
        ' thread.
        jttyHilo = t
        t.Start()
    End Sub

    ' Bucle de recepcion de JTTY: pasa al motor el audio de la cola en tandas de al
    ' menos 1200 muestras y muestra lo recibido. Termina cuando cambia jttyHilo.
    Private Sub JttyBucle()
        Dim estoy = Thread.CurrentThread
        Do While ReferenceEquals(jttyHilo, estoy)
            Dim trozo As Short() = Nothing
            SyncLock jttyCola
                ' The whole queue is taken, so one batch can be much larger than 1200 samples.
                If jttyCola.Count >= 1200 Then
                    trozo = jttyCola.ToArray()
                    jttyCola.Clear()
                End If
            End SyncLock
            If trozo Is Nothing Then
                Thread.Sleep(20)
                Continue Do
            End If
            Dim nuevos As List(Of JttyMensaje) = Nothing
            Try
                ' El candado lo comparten el bucle y la prueba de JTTY.
                SyncLock jttyCandado
                    If jttyReiniciar Then
                        ' Arranca limpio en la frecuencia actual.
                        jttyReiniciar = False
                        jtty.Reiniciar()
                    End If
                    ' Frecuencia de recepcion actual.
                    jtty.FrecRxHz = frecRx
                    nuevos = jtty.Recibir(trozo, -1)
                End SyncLock
            Catch ex As Exception
                ' El decodificador se ha caido (DLL ausente, etc.): se deja JTTY parado.
                If ReferenceEquals(jttyHilo, estoy) Then jttyHilo = Nothing
                Dim mensaje = ex.Message
                If Not IsDisposed AndAlso IsHandleCreated Then
                    BeginInvoke(Sub() PararJttyPorError(mensaje))
                End If
                Exit Do
            End Try
            ' nuevos is set here because the Catch block always leaves the loop.
            If nuevos.Count > 0 AndAlso ReferenceEquals(jttyHilo, estoy) AndAlso
               Not IsDisposed AndAlso IsHandleCreated Then
                BeginInvoke(Sub() MostrarJtty(nuevos))
            End If
        Loop
    End Sub

    ' Prueba de JTTY: codifica un CQ de prueba en la frecuencia de recepcion y lo mete
    ' en la cola de recepcion con ruido antes y despues, para comprobar que el motor
    ' lo decodifica. No toca el QSO en curso.
    Private Sub ProbarJtty()
        If Not modoJtty OrElse jttyHilo Is Nothing Then
            MessageBox.Show(Idioma.Tr("Elige el modo JTTY y presiona Escuchar antes de hacer la prueba."), NombrePrograma)
            Return
        End If
        Dim diag As String = ""
        Dim senal As Single() = Nothing
        Try
            ' El candado evita usar el motor a la vez que el bucle de recepcion.
            SyncLock jttyCandado
                ' The lock keeps the receive loop from using the engine at the same time.
                senal = jtty.Transmitir("CQ TEST SELDETEC CQ", frecRx, diag)
            End SyncLock
            diag = LimpiarJtty(diag)
        Catch ex As Exception
            MessageBox.Show(Idioma.Tr("No se puede usar JTTY: {0}", ex.Message), NombrePrograma)
            Return
        End Try
        If senal Is Nothing Then Return
        ' Ruido variable en toda la mezcla y la senal tras un hueco de SampleRate muestras.
        Dim azar As New Random()
        Dim hueco = SampleRate
        ' The signal is followed by a gap of hueco samples of noise only.
        Dim mezcla(senal.Length + 2 * hueco - 1) As Short
        For i = 0 To mezcla.Length - 1
            Dim ruido = (azar.NextDouble() + azar.NextDouble() + azar.NextDouble() - 1.5) * 3000.0
            Dim senalIns As Double = 0
            If i >= hueco AndAlso i < hueco + senal.Length Then senalIns = senal(i - hueco) * 3000.0F
            ' Values are clamped to ±32000 before CShort, which would throw beyond the Short
            ' range.
            mezcla(i) = CShort(Math.Max(-32000.0, Math.Min(32000.0, senalIns + ruido)))
        Next
        SyncLock jttyCola
            jttyCola.AddRange(mezcla)
        End SyncLock
        AnotarServicio(Idioma.Tr("Prueba JTTY: en unos segundos debe aparecer '{0}' en {1:F0} Hz", diag, frecRx), 0)
    End Sub

    ' Muestra los mensajes recibidos: cada id de mensaje tiene su propia linea, que se
    ' actualiza hasta que el mensaje esta completo.
    Private Sub MostrarJtty(nuevos As List(Of JttyMensaje))
        Dim bandaActual = Banda(DialMHz())
        ' Si la lista esta al final (ultima linea en pantalla) seguira al final
        ' despues de anotar lo recibido.
        Dim primero = lstMensajes.TopIndex
        Dim cuenta = lstMensajes.Items.Count
        ' Visible rows = height \ item height. For example, 200 / 20 gives 10 rows; with 50 items,
        ' the list counts as at the end when TopIndex >= 39.
        Dim alFinal = (primero >= cuenta - lstMensajes.ClientSize.Height \ lstMensajes.ItemHeight - 1)
        For Each nuevo In nuevos
            nuevo.Texto = LimpiarJtty(nuevo.Texto)
            If nuevo.Texto = "" Then Continue For
            Dim d As Decodificado = Nothing
            ' Un id sin linea (o cuya linea ya no esta en la lista) abre una nueva.
            If Not jttyLineas.TryGetValue(nuevo.Id, d) OrElse Not lstMensajes.Items.Contains(d) Then
                d = New Decodificado() With {.EsJtty = True, .Hora = DateTime.UtcNow}
                jttyLineas(nuevo.Id) = d
                lstMensajes.Items.Add(d)
            End If
            d.Freq = nuevo.FrecuenciaHz
            d.Texto = nuevo.Texto
            d.Completo = nuevo.Completo
            d.Emisor = EmisorJtty(nuevo.Texto, False)
            d.Grid = ""
            d.Pais = Paises.Buscar(d.Emisor)
            d.Nuevo = If(d.Emisor = "", Novedad.Ninguna, Trabajados.Evaluar(d.Emisor, bandaActual, "", d.Pais))
            ' Mensaje completo: la linea se suelta y se revisa si es una llamada.
            If nuevo.Completo Then
                jttyLineas.Remove(nuevo.Id)
                RevisarLlamadaJtty(d, bandaActual)
            End If
        Next
        ' Por si algun mensaje nunca se completa, no se acumulan mas de 200 lineas abiertas.
        If jttyLineas.Count > 200 Then jttyLineas.Clear()
        lstMensajes.Invalidate()
        If alFinal Then lstMensajes.TopIndex = Math.Max(0, lstMensajes.Items.Count - 1)
    End Sub

    Private Shared Function LimpiarJtty(texto As String) As String
        ' Nothing becomes "", and NUL characters become spaces before trimming.
        Return (If(texto, "")).Replace(ChrW(0), " "c).Trim()
    End Function

    Private Shared Function PareceIndicativo(s As String) As Boolean
        Return s.Length >= 3 AndAlso PatronIndicativo.IsMatch(s)
    End Function

    ' Indicativo de quien emite el mensaje. Sin adivinar, solo se busca si el mensaje
    ' trae DE, CQ o mi indicativo; con adivinar, se toma el ultimo indicativo ajeno.
    Private Function EmisorJtty(texto As String, adivinar As Boolean) As String
        ' Matching of "DE", "CQ" and MiCall is exact and case-sensitive.
        Dim palabras = texto.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim propio = MiCall
        Dim da As String
        If palabras.Length = 1 Then
            ' Una sola palabra: vale si parece un indicativo y no es el mio.
            da = If(palabras(0) <> propio AndAlso PareceIndicativo(palabras(0)), palabras(0), "")
        Else
            ' Primero el indicativo tras un DE; si no, el ultimo indicativo que no es el mio.
            Dim i = Array.IndexOf(palabras, "DE")
            ' Only the word right after the first "DE" is checked.
            If i >= 0 AndAlso i + 1 < palabras.Length AndAlso PareceIndicativo(palabras(i + 1)) Then
                da = palabras(i + 1)
            ElseIf Not adivinar AndAlso Array.IndexOf(palabras, "CQ") < 0 AndAlso Array.IndexOf(palabras, propio) < 0 Then
                da = ""
            Else
                da = ""
                ' The scan runs from the end, so the last word that passes PareceIndicativo and is
                ' not MiCall wins.
                For j = palabras.Length - 1 To 0 Step -1
                    If palabras(j) <> propio AndAlso PareceIndicativo(palabras(j)) Then
                        da = palabras(j)
                        Exit For
                    End If
                Next
            End If
        End If
        Return da
    End Function

    ' Al elegir una linea del chat JTTY: sintoniza, toma al emisor como DX y prepara la respuesta.
    Private Sub ResponderJtty(d As Decodificado)
        If d.EsTx Then Return
        ' Se sintoniza la recepcion y, si no se esta transmitiendo, tambien la TX.
        PonerFrecRx(d.Freq)
        ' The rounded frequency is clamped to the control's range, which would otherwise throw.
        If Not txEnCurso Then numFrecTx.Value = Math.Max(numFrecTx.Minimum, Math.Min(numFrecTx.Maximum, CDec(Math.Round(d.Freq))))
        Dim emisor = EmisorJtty(d.Texto, True)
        If emisor = "" Then
            ' Sin indicativo en ese mensaje: el operador escribe la respuesta.
            lblTx.ForeColor = SystemColors.ControlText
            lblTx.Text = Idioma.Tr("No veo un indicativo en ese mensaje: escribe tu respuesta y presiona Enter.")
            txtMensaje.Focus()
            Return
        End If
        ' Answering the same station again keeps the current QSO.
        If emisor <> dxCall Then
            TerminarQso()
            dxCall = emisor
        End If
        MostrarQso()
        ' Contestando a mano se apaga el CQ automatico.
        autoCqActivo = False
        ' Se quita de la cola a quien se contesta.
        colaJtty.Remove(emisor)
        ActualizarColaJtty()
        ' Si el mensaje me nombra (o es una palabra suelta que no es CQ) se usa la
        ' macro 1; si no, la 3.
        Dim palabras = d.Texto.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' AndAlso binds tighter than OrElse: the test is MiCall present, or (one word and not CQ).
        Dim meLlaman = Array.IndexOf(palabras, MiCall) >= 0 OrElse
                       palabras.Length = 1 AndAlso Array.IndexOf(palabras, "CQ") < 0
        Me.txtMensaje.Text = ExpandirMacro(macroTexto(If(meLlaman, 1, 3)))
        txtMensaje.Focus()
        txtMensaje.SelectionStart = txtMensaje.TextLength
        lblTx.ForeColor = SystemColors.ControlText
        lblTx.Text = Idioma.Tr("Listo para {0}: presiona Enter para transmitir.", Me.dxCall)
    End Sub

    ' ---------- Los mensajes guardados del modo JTTY ----------

    Private Sub CargarMacros()
        ' Sixteen macros form two banks of 8.
        For i = 0 To NumMacros - 1
            ' Defaults are set first, so a failed registry read leaves the default.
            macroNombre(i) = MacroNombreDef(i)
            macroTexto(i) = MacroTextoDef(i)
            Try
                macroNombre(i) = GetSetting("Seldetec", "Macros", "N" & i, MacroNombreDef(i))
                macroTexto(i) = GetSetting("Seldetec", "Macros", "T" & i, MacroTextoDef(i))
            Catch
            End Try
        Next
        Try
            intercambioJtty = GetSetting("Seldetec", "Macros", "Intercambio", IntercambioDef)
        Catch
        End Try
    End Sub

    Private Sub GuardarMacros()
        Try
            For i = 0 To NumMacros - 1
                SaveSetting("Seldetec", "Macros", "N" & i, macroNombre(i))
                SaveSetting("Seldetec", "Macros", "T" & i, macroTexto(i))
            Next
            SaveSetting("Seldetec", "Macros", "Intercambio", intercambioJtty)
        Catch
        End Try
    End Sub

    Private Sub LeerOpcionesMacro()
        ' The flag makes GuardarOpcionesMacro return at once, so loading values does not save them
        ' again.
        leyendoOpcionesMacro = True
        Try
            ' Val gives 0 for non-numeric text, and the clamp brings it into range.
            Dim serie = CInt(Val(GetSetting("Seldetec", "Macros", "Serie", "1")))
            Dim pausa = CInt(Val(GetSetting("Seldetec", "Macros", "AutoCqSeg", "8")))
            numSerie.Value = Math.Max(numSerie.Minimum, Math.Min(numSerie.Maximum, CDec(serie)))
            numAutoCq.Value = Math.Max(numAutoCq.Minimum, Math.Min(numAutoCq.Maximum, CDec(pausa)))
            chkAutoCq.Checked = GetSetting("Seldetec", "Macros", "AutoCq", "0") = "1"
        Catch
        End Try
        leyendoOpcionesMacro = False
    End Sub

    Private Sub GuardarOpcionesMacro()
        If leyendoOpcionesMacro Then Return
        If Not chkAutoCq.Checked Then autoCqActivo = False
        Try
            SaveSetting("Seldetec", "Macros", "Serie", CInt(numSerie.Value).ToString())
            SaveSetting("Seldetec", "Macros", "AutoCqSeg", CInt(numAutoCq.Value).ToString())
            SaveSetting("Seldetec", "Macros", "AutoCq", If(chkAutoCq.Checked, "1", "0"))
        Catch
        End Try
    End Sub

    ' Los botones muestran el primer o el segundo banco de 8 macros.
    Private Sub ActualizarBotonesMacro()
        Dim base = If(chkBanco.Checked, 8, 0)
        For i = 0 To botonesMacro.Count - 1
            ' Tag holds the macro index that Macro_Click passes to EnviarMacro.
            botonesMacro(i).Tag = base + i
            botonesMacro(i).Text = "F" & (i + 1) & " " & macroNombre(base + i)
            ayudaMacros.SetToolTip(botonesMacro(i), If(base > 0, "Shift+", "") & "F" & (i + 1) & ":  " & macroTexto(base + i))
        Next
    End Sub

    Private Sub ActualizarColaJtty()
        ' With 3 queued, this shows the first call followed by " +2".
        lblCola.Text = If(colaJtty.Count = 0, "",
                          Idioma.Tr("Sigue: {0}", colaJtty(0)) & If(colaJtty.Count > 1, " +" & (colaJtty.Count - 1), ""))
    End Sub

    ' Sustituye %L, %E, %M, %H, %Q, %G y %N en la plantilla de una macro.
    Private Function ExpandirMacro(plantilla As String) As String
        ' The serial is zero-padded to three digits: 7 becomes "007".
        Dim serie = CInt(numSerie.Value).ToString("000")
        Dim intercambio = intercambioJtty.Replace("%G", MiGrid).Replace("%N", serie)
        ' %E is replaced before %M, %H and %Q, so those codes inside the exchange text are
        ' expanded too. Whitespace is then collapsed and the result is upper-cased.
        Return Regex.Replace(plantilla.Replace("%L", "").Replace("%E", intercambio).Replace("%M", MiCall) _
                             .Replace("%H", dxCall).Replace("%Q", If(colaJtty.Count > 0, colaJtty(0), "")) _
                             .Replace("%G", MiGrid).Replace("%N", serie), "\s+", " ").Trim().ToUpperInvariant()
    End Function

    Private Sub Macro_Click(sender As Object, e As EventArgs)
        EnviarMacro(CInt(CType(sender, Button).Tag), False)
    End Sub
End Class
End Namespace
