' Handles decoded messages on the form: it pulls the sender and grid out of each text, classifies
' them against the worked log, paints the message list and builds a plain explanation for each
' row's tooltip. It also drives automatic sequencing. Clasificar fills Emisor, Grid, Pais and
' Nuevo on each Decodificado, and the drawing and tooltip code later read those fields.
' SecuenciaAutomatica first refreshes the caller queue in llamadores through ActualizarCola. It
' then either drops a QSO the DX station abandoned, moves to the next caller, or answers the
' strongest station calling us. dxCall, planActual, txArmado and llamadores are shared with the
' rest of the form.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace FT8Win
Partial Public Class Form1
    Inherits Form

    ''' <summary>Obtiene el emisor de un mensaje y su grid, si lo envia.</summary>
    Private Shared Sub EmisorYGrid(texto As String, ByRef quien As String, ByRef grid As String)
        ' Both outputs start empty, so every path leaves defined values, including texts with
        ' fewer than two tokens.
        quien = ""
        grid = ""
        ' Angle brackets are removed so a bracketed callsign compares equal to its plain form.
        ' Empty entries are dropped so repeated spaces do not create empty tokens.
        Dim t = texto.Replace("<", "").Replace(">", "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' CQ form: the last token is taken as the grid only if it is a grid, so "CQ DX K1ABC FN42"
        ' yields grid FN42 and the sender comes from LlamadorDeCQ.
        If t.Length >= 2 AndAlso t(0) = "CQ" Then
            quien = LlamadorDeCQ(t)
            If EsGrid(t(t.Length - 1)) Then grid = t(t.Length - 1)
        ElseIf t.Length = 5 AndAlso t(1) = "RR73;" Then
            quien = t(3)
        ElseIf t.Length >= 2 Then
            quien = t(1)
            If t.Length >= 3 AndAlso EsGrid(t(2)) Then grid = t(2)
        End If
        ' A "..." callsign is treated as unknown, so no grid is remembered and no country or
        ' novelty is looked up for a real call.
        If quien = "..." Then quien = ""
    End Sub


    ' Buscamos el pais del emisor y marcamos que novedad es, guardando tambien los grids ya vistos.
    Private Sub Clasificar(d As Decodificado, banda As String)
        Dim quien As String = ""
        Dim grid As String = ""
        EmisorYGrid(d.Texto, quien, grid)
        ' A grid is remembered only when both the sender and the grid are known; a later message
        ' from the same call overwrites it.
        If quien <> "" AndAlso grid <> "" Then gridsVistos(quien) = grid
        d.Emisor = quien
        d.Grid = grid
        ' The country is looked up before Evaluar because the novelty check needs it together with
        ' the band and grid.
        d.Pais = Paises.Buscar(quien)
        d.Nuevo = Trabajados.Evaluar(quien, banda, grid, d.Pais)
    End Sub


    ''' <summary>
    ''' Loads the worked log plus an optional second log from settings on a thread-pool task so the
    ''' form stays responsive. Every QSO line adds to the counter, to Trabajados and to the saved
    ''' country file. Countries are counted per file once that file's lines are done.
    ''' </summary>
    Private Sub CargarColores()
        ' The file path is resolved once, before the task starts, and every line of both logs is
        ' saved to it.
        Dim ruta = Paises.BuscarArchivo(True)
        Dim logs As New List(Of String) From {RutaLog()}
        If My.Settings.LogColores <> "" Then logs.Add(My.Settings.LogColores)
        Task.Run(Sub()
                     For Each archivo In logs
                         For Each linea In Paises.LeerLog(archivo)
                             qsosLeidos += 1
                             Trabajados.Agregar(linea.Emisor, linea.Banda, linea.Grid)
                             Paises.Guardar(linea.Emisor, linea.Pais, ruta)
                         Next
                         Paises.ContarPaises(archivo)
                     Next
                 End Sub)
    End Sub

    ' Mostramos la ayuda de la linea que esta bajo el mouse.
    Private Sub lstMensajes_MouseMove(sender As Object, e As MouseEventArgs) Handles lstMensajes.MouseMove
        ' IndexFromPoint gives -1 when no row lies under the pointer.
        Dim n = lstMensajes.IndexFromPoint(e.Location)
        ' The tooltip is rebuilt only when the hovered row changes, not on every mouse move over
        ' the same row.
        If n = indiceAyuda Then Exit Sub
        indiceAyuda = n
        ' Status rows are plain strings, so they and empty space get an empty tooltip.
        Dim linea = If(n >= 0, TryCast(lstMensajes.Items(n), Decodificado), Nothing)
        ayudaLista.SetToolTip(lstMensajes, If(linea Is Nothing, "", DescribirLinea(linea)))
    End Sub


    ' Quitamos la ayuda cuando el mouse sale de la lista.
    Private Sub lstMensajes_MouseLeave(sender As Object, e As EventArgs) Handles lstMensajes.MouseLeave
        ' Resetting to -1 makes re-entering the same row rebuild its tooltip.
        indiceAyuda = -1
        ayudaLista.SetToolTip(lstMensajes, "")
    End Sub


    ' Armamos el texto de ayuda de una linea.
    Private Function DescribirLinea(d As Decodificado) As String
        Dim texto As String
        Dim sb As New StringBuilder
        ' On-air frequency is the dial plus the audio offset. For example, a 14.074 MHz dial with
        ' 1500 Hz audio gives 14.075500 MHz, always written with a dot through the invariant
        ' culture.
        Dim frec = DialMHz() + d.Freq / 1000000.0
        Dim mhz = frec.ToString("0.000000", Globalization.CultureInfo.InvariantCulture) + " MHz"

        ' Creamos un orden en la ayuda que podamos separar, para mejor interpretacion
        If d.EsJtty Then
            sb.AppendLine(If(d.EsTx, Idioma.Tr("TU TRANSMISION en JTTY a las {0:HH:mm:ss} UTC", d.Hora),
                Idioma.Tr("Mensaje JTTY recibido a las {0:HH:mm:ss} UTC", d.Hora)))
            sb.AppendLine(Idioma.Tr("Freq: {0:F0} Hz de audio  ->  en el aire: {1}", d.Freq, mhz))
            If Not d.EsTx Then
                ' Only received JTTY rows report whether the end mark arrived.
                sb.AppendLine(If(d.Completo, Idioma.Tr("Mensaje completo (llego la marca de fin)."),
                    Idioma.Tr("Mensaje en curso o cortado: el texto puede seguir creciendo.")))
                If d.Emisor <> "" AndAlso d.Pais <> "" Then sb.AppendLine(d.Emisor & " (" & d.Pais & ")")
                sb.AppendLine(Idioma.Tr("Doble clic para contestar."))
            End If
            ' TrimEnd drops the newline that the last AppendLine leaves.
            texto = sb.ToString().TrimEnd()
        ElseIf d.EsTx Then
            sb.AppendLine(Idioma.Tr("TU TRANSMISION - ciclo de las {0:HH:mm:ss} UTC", d.Hora))
            sb.AppendLine(Idioma.Tr("Freq: {0:F0} Hz de audio  ->  en el aire: {1}", d.Freq, mhz))
            sb.AppendLine(Idioma.Tr("Mensaje") & ": " & ExplicarMensaje(d.Texto))
            texto = sb.ToString().TrimEnd()
        Else
            ' Argument {0} is used twice, once as a compact HHmmss stamp and once as the readable
            ' cycle start.
            sb.AppendLine(Idioma.Tr("UTC {0:HHmmss}: ciclo de {1} s que empezo a las {0:HH:mm:ss} UTC", d.Hora, Periodo))
            sb.AppendLine(Idioma.Tr("dB {0}: relacion senal/ruido (SNR). {1}", d.Snr, CalificarSnr(d.Snr)))
            ' An offset of up to half a second either way counts as synchronized; anything beyond
            ' is flagged.
            sb.AppendLine(Idioma.Tr("DT {0:F1}: desfase de tiempo en segundos. {1}", d.Dt,
                If(Math.Abs(d.Dt) <= 0.5, Idioma.Tr("Normal: los relojes estan sincronizados."),
                Idioma.Tr("Alto: el reloj de esa estacion (o el tuyo) esta desfasado."))))
            sb.AppendLine(Idioma.Tr("Freq {0:F0}: frecuencia de audio en Hz  ->  en el aire: {1}", d.Freq, mhz))
            sb.AppendLine(Idioma.Tr("Mensaje") & ": " & ExplicarMensaje(d.Texto))
            ' Metodo 1 means the OSD pass and 11 or more means an AP decode; other values add no
            ' line.
            If d.Metodo = 1 Then
                sb.AppendLine(Idioma.Tr("Decodificado con OSD (segundo intento, para senales muy debiles)."))
            ElseIf d.Metodo >= 11 Then
                sb.AppendLine(Idioma.Tr("Decodificado con AP (usando indicativos ya conocidos) para una senal muy debil."))
            End If
            If d.Emisor <> "" Then
                Dim que As String
                ' The novelty set by Clasificar picks a single sentence, and anything unlisted
                ' falls to "already worked on this band".
                Select Case d.Nuevo
                    Case Novedad.NuevoPais : que = Idioma.Tr("PAIS NUEVO: nunca lo has trabajado.")
                    Case Novedad.NuevoPaisBanda : que = Idioma.Tr("pais ya trabajado, pero es nuevo en esta banda.")
                    Case Novedad.NuevoGrid : que = Idioma.Tr("grid {0} nuevo: nunca lo has trabajado.", d.Grid)
                    Case Novedad.NuevoIndicativo : que = Idioma.Tr("nunca has hecho QSO con {0}.", d.Emisor)
                    Case Novedad.OtraBanda : que = Idioma.Tr("ya trabajaste a {0}, pero en otra banda.", d.Emisor)
                    Case Else : que = Idioma.Tr("ya trabajaste a {0} en esta banda.", d.Emisor)
                End Select
                sb.AppendLine(d.Emisor & If(d.Pais <> "", " (" & d.Pais & ")", "") & ": " & que)
            End If
            ' Ultimo: grid del emisor, si envia uno y si nuestra estacion esta configurada
            Dim tok = Tokens(d.Texto)
            ' The grid is read again from the text's last token rather than from d.Grid, and needs
            ' at least two tokens.
            Dim grid As String = If(tok.Length >= 2 AndAlso EsGrid(tok(tok.Length - 1)), tok(tok.Length - 1), "")
            ' Distance and bearing appear only when our own configured grid is also valid.
            If grid <> "" AndAlso EsGrid(MiGrid) Then
                Dim km, gr As Double
                DistanciaYRumbo(MiGrid, grid, km, gr)
                sb.AppendLine(Idioma.Tr("Distancia: {0:N0} km, rumbo {1:F0} grados desde tu estacion ({2})", km, gr, MiGrid))
            End If
            sb.AppendLine(Idioma.Tr("Doble clic para contestar."))
            texto = sb.ToString().TrimEnd()
        End If
        Return texto
    End Function


    ' Traducimos en texto sencillo el SNR.
    Private Shared Function CalificarSnr(snr As Integer) As String
        ' Thresholds: 0 or more is very strong, -1 to -10 good, -11 to -18 weak, below -18 near
        ' the limit. For example, -15 reads as weak.
        If snr >= 0 Then Return Idioma.Tr("Senal muy fuerte.")
        If snr >= -10 Then Return Idioma.Tr("Senal buena.")
        If snr >= -18 Then Return Idioma.Tr("Senal debil, pero se decodifica bien.")
        Return Idioma.Tr("Muy debil, cerca del limite del modo (FT8 unos -24 dB, FT4 unos -17 dB).")
    End Function


    ' Explica un mensaje en su sentido operativo: quien le llama a quien y para que. No traducimos los indicativos.
    Private Function ExplicarMensaje(texto As String) As String
        Dim Mi = MiCall
        Dim p = texto.Replace("<", "").Replace(">", "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' Combined five-token message: p(0) gets RR73 from the sender p(3), and at the same time
        ' p(2) gets report p(4). A "..." sender is shown generically.
        If p.Length = 5 AndAlso p(1) = "RR73;" Then
            Dim llama = If(p(3) = "...", Idioma.Tr("la estacion DX"), p(3))
            Dim s = Idioma.Tr("modo DXpedicion: {0} cierra el QSO con {1} (RR73) y al mismo tiempo le da a {2} un reporte de {3} dB",
                llama, p(0), p(2), p(4))
            If p(0) = Mi Then s &= "   <<< " & Idioma.Tr("TU QSO QUEDO CONFIRMADO")
            If p(2) = Mi Then s &= "   <<< " & Idioma.Tr("TE DA REPORTE A TI")
            Return s
        End If
        Dim t = Tokens(texto)
        ' With no tokens at all, the text is returned as it came.
        If t.Length = 0 Then Return texto
        If t(0) = "CQ" Then
            Dim llamador = LlamadorDeCQ(t)
            Dim grid = If(EsGrid(t(t.Length - 1)), t(t.Length - 1), "")
            Dim s = Idioma.Tr("llamada general (CQ) de {0}", llamador) & If(grid <> "", ", grid " & grid, "")
            ' A CQ with four or more tokens, or three whose third is not a grid, carries a target
            ' in t(1). "CQ DX K1ABC FN42" shows target DX; "CQ K1ABC FN42" shows none.
            If t.Length >= 4 OrElse (t.Length = 3 AndAlso Not EsGrid(t(2))) Then
                s &= ". " & Idioma.Tr("Solo busca estaciones de: {0}", t(1))
            End If
            Return s
        End If
        ' A lone non-CQ token cannot be addressed, so it is labelled free text.
        If t.Length < 2 Then Return Idioma.Tr("texto libre")
        ' Standard layout: first token addressee, second sender, optional third the payload that
        ' picks the sentence below.
        Dim para = t(0), de = t(1)
        Dim y = If(t.Length >= 3, t(2), "")
        Dim pasos As String
        If y = "" Then
            pasos = Idioma.Tr("{0} llama a {1}", de, para)
        ElseIf EsGrid(y) Then
            pasos = Idioma.Tr("{0} le contesta a {1} y le da su grid {2}", de, para, y)
        ElseIf EsReporte(y) Then
            pasos = Idioma.Tr("{0} le da a {1} un reporte de {2} dB", de, para, y)
        ElseIf EsRReporte(y) Then
            ' For an R report such as "R-12", Substring(1) keeps "-12".
            pasos = Idioma.Tr("{0} confirma (R) el reporte de {1} y le da {2} dB", de, para, y.Substring(1))
        ElseIf y = "RR73" Then
            pasos = Idioma.Tr("{0} confirma todo y cierra el QSO con {1} (RR73)", de, para)
        ElseIf y = "RRR" Then
            pasos = Idioma.Tr("{0} confirma que recibio todo (RRR)", de)
        ElseIf y = "73" Then
            pasos = Idioma.Tr("{0} se despide de {1} (73): QSO terminado", de, para)
        Else
            pasos = Idioma.Tr("mensaje de otro tipo (concurso, texto libre, etc.)")
        End If
        ' Any message whose first token is our call is flagged as addressed to us.
        If para = Mi Then pasos &= "   <<< " & Idioma.Tr("DIRIGIDO A TI")
        Return pasos
    End Function


    ' Calculamos la distancia y el rumbo entre ambos grid locators.
    Private Shared Sub DistanciaYRumbo(desde As String, hasta As String, ByRef km As Double, ByRef rumbo As Double)
        ' Great-circle distance by the haversine formula, with 12742 km as the Earth's diameter.
        Dim lat1, lon1, lat2, lon2 As Double
        GridALatLon(desde, lat1, lon1)
        GridALatLon(hasta, lat2, lon2)
        Dim g = Math.PI / 180.0
        Dim dLat = (lat2 - lat1) * g
        Dim dLon = (lon2 - lon1) * g
        Dim a = Math.Sin(dLat / 2) ^ 2 + Math.Cos(lat1 * g) * Math.Cos(lat2 * g) * Math.Sin(dLon / 2) ^ 2
        ' Math.Min keeps rounding from pushing the Asin argument above 1, which would give NaN.
        km = 12742 * Math.Asin(Math.Min(1.0, Math.Sqrt(a)))
        Dim y = Math.Sin(dLon) * Math.Cos(lat2 * g)
        Dim x = Math.Cos(lat1 * g) * Math.Sin(lat2 * g) - Math.Sin(lat1 * g) * Math.Cos(lat2 * g) * Math.Cos(dLon)
        ' Atan2 yields -180..180 degrees; adding 360 and taking Mod 360 maps it to 0..360, so -90
        ' becomes 270.
        rumbo = (Math.Atan2(y, x) / g + 360) Mod 360
    End Sub


    ' Convertimos el grid en latitud y longitud, tomando el centro del cuadro.
    Private Shared Sub GridALatLon(grid As String, ByRef lat As Double, ByRef lon As Double)
        ' Uses the first four characters as a Maidenhead square with uppercase letters (65 is "A",
        ' 48 is "0"). Letters step 20° of longitude and 10° of latitude, digits 2° and 1°, and
        ' +1/+0.5 centre the square. Example FN42: lon -80+8+1 = -71, lat 40+2+0.5 = 42.5.
        lon = (AscW(grid(0)) - 65) * 20 - 180 + (AscW(grid(2)) - 48) * 2 + 1
        lat = (AscW(grid(1)) - 65) * 10 - 90 + (AscW(grid(3)) - 48) + 0.5
    End Sub


    ' Con el boton derecho del mouse seleccionamos la linea que esta debajo.
    Private Sub lstMensajes_MouseDown(sender As Object, e As MouseEventArgs) Handles lstMensajes.MouseDown
        ' A right click selects the row under the pointer, so code reading SelectedItem acts on
        ' that row.
        If e.Button <> MouseButtons.Right Then Exit Sub
        Dim n = lstMensajes.IndexFromPoint(e.Location)
        If n >= 0 Then lstMensajes.SelectedIndex = n
    End Sub


    Private Sub lstMensajes_DrawItem(sender As Object, e As DrawItemEventArgs) Handles lstMensajes.DrawItem
        ' The control can ask to draw with index -1, such as when the list is empty.
        If e.Index < 0 Then Exit Sub
        Dim obj = lstMensajes.Items(e.Index)
        ' Colores por defecto de fondo y primer plano
        Dim fondo = Color.White, texto = Color.Black
        ' String rows are status lines: grey by default, red-tinted for the error mark and
        ' green-tinted for the success mark.
        If TypeOf obj Is String Then
            fondo = Color.Gainsboro
            Dim t = CStr(obj)
            If t.StartsWith("*** " & MarcaError, StringComparison.Ordinal) Then
                fondo = Color.MistyRose
            ElseIf t.StartsWith("*** " & MarcaBien, StringComparison.Ordinal) Then
                fondo = Color.Honeydew
            End If
        Else
            Dim d = CType(obj, Decodificado)
            Dim enCq = d.Texto.StartsWith("CQ ")
            ' The first match wins, in this order: own transmission, mentions our call, new
            ' country, new on band, new grid on a CQ, already-worked CQ dimmed, any other CQ
            ' green.
            If d.EsTx Then
                fondo = Color.Khaki
            ElseIf Tokens(d.Texto).Contains(MiCall) Then
                fondo = Color.LightCoral
            ElseIf d.Nuevo = Novedad.NuevoPais Then
                fondo = Color.Violet
            ElseIf d.Nuevo = Novedad.NuevoPaisBanda Then
                fondo = Color.FromArgb(225, 195, 255)
            ElseIf enCq AndAlso d.Nuevo = Novedad.NuevoGrid Then
                fondo = Color.LightSkyBlue
            ElseIf enCq AndAlso d.Nuevo = Novedad.Ninguna AndAlso d.Emisor <> "" AndAlso Trabajados.CantidadQsos > 0 Then
                fondo = Color.FromArgb(222, 238, 222)
                texto = Color.DimGray
            ElseIf enCq Then
                fondo = Color.LightGreen
            End If
        End If
        ' A selected row uses system highlight colours, overriding all of the above.
        If (e.State And DrawItemState.Selected) = DrawItemState.Selected Then fondo = SystemColors.Highlight : texto = SystemColors.HighlightText
        Using br As New SolidBrush(fondo)
            e.Graphics.FillRectangle(br, e.Bounds)
        End Using
        ' Barra verde si esta cerca de nuestra frecuencia de recepcion
        Dim dd As Decodificado = TryCast(obj, Decodificado)
        ' A 5-pixel green bar marks received rows close to our RX frequency, as decided by
        ' CercaDeRx.
        If dd IsNot Nothing AndAlso Not dd.EsTx AndAlso CercaDeRx(dd) Then
            Using br As New SolidBrush(Color.ForestGreen)
                e.Graphics.FillRectangle(br, e.Bounds.X, e.Bounds.Y, 5, e.Bounds.Height)
            End Using
        End If
        TextRenderer.DrawText(e.Graphics, obj.ToString(), lstMensajes.Font, e.Bounds, texto, TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
        ' Nombre del pais en la derecha en gris
        If dd IsNot Nothing AndAlso Not dd.EsTx AndAlso dd.Pais <> "" Then
            Dim marca As String = ""
            Select Case dd.Nuevo
                Case Novedad.NuevoPais : marca = Idioma.Tr("NUEVO") & "  "
                Case Novedad.NuevoPaisBanda : marca = Idioma.Tr("nuevo en banda") & "  "
                ' "New grid" is shown only when the row actually carries a grid.
                Case Novedad.NuevoGrid : If dd.Grid <> "" Then marca = Idioma.Tr("grid nuevo") & "  "
            End Select
            ' The country sits right-aligned with a 6-pixel margin, drawn over the message text.
            Dim areaPais = New Rectangle(e.Bounds.X, e.Bounds.Y, e.Bounds.Width - 6, e.Bounds.Height)
            ' Selected rows keep the highlight text colour; other rows use dark grey.
            Dim colorPais = If(texto = SystemColors.HighlightText, texto, Color.FromArgb(70, 70, 70))
            TextRenderer.DrawText(e.Graphics, marca & dd.Pais, lstMensajes.Font, areaPais, colorPais,
                                  TextFormatFlags.NoPrefix Or TextFormatFlags.Right Or TextFormatFlags.VerticalCenter)
        End If
    End Sub


    ' Con doble clic contestamos a la linea elegida.
    Private Sub lstMensajes_DoubleClick(sender As Object, e As EventArgs) Handles lstMensajes.DoubleClick
        Dim d = TryCast(lstMensajes.SelectedItem, Decodificado)
        ' Status rows and our own transmissions cannot be answered.
        If d Is Nothing OrElse d.EsTx Then Exit Sub
        If MiCall = "" OrElse MiGrid = "" Then MessageBox.Show(Idioma.Tr("Escribe tu indicativo y tu grid en Configurar > Mi estacion.")) : Exit Sub
        If d.EsJtty Then ResponderJtty(d) : Exit Sub
        ' While in JTTY mode, normal rows are ignored; JTTY rows were already handled above.
        If modoJtty Then Exit Sub
        ' The RX frequency moves to the station's audio frequency before the answer is prepared.
        PonerFrecRx(d.Freq)
        ResponderA(d, True)
    End Sub


    ' Mantenemos un control del QSO con una DX, sobre todo cuando llamamos a un CQ (Modo Auto Seq activado)
    Private Sub SecuenciaAutomatica(lista As List(Of Decodificado))
        Dim Mi = MiCall
        ' The queue is refreshed every cycle, even when auto sequencing is off or TX is not armed.
        ActualizarCola(lista)
        If Not chkAutoSeq.Checked OrElse Not txArmado Then Exit Sub
        Dim terminar = planActual IsNot Nothing AndAlso planActual.DetenerDespues
        ' True when the message we are sending ends in a report, with or without R, e.g. "K1ABC
        ' W9XYZ R-05".
        Dim mandoRR73 = planActual IsNot Nothing AndAlso Regex.IsMatch(planActual.Texto, " R?[+-][0-9]{2}$")
        If dxCall <> "" AndAlso Not EstamosLlamandoCQ() AndAlso Not terminar Then
            If mandoRR73 Then
                ' Messages the DX station sent this cycle: its own CQ, or any message where it is
                ' the sender.
                Dim deEllaPropia = lista.Where(Function(d)
                                                   Dim t = Tokens(d.Texto)
                                                   If t.Length < 2 Then Return False
                                                   If t(0) = "CQ" Then Return LlamadorDeCQ(t) = dxCall
                                                   Return t(1) = dxCall
                                               End Function).ToList()
                ' The DX station transmitted but none of it was addressed to us, so it has moved
                ' on. Indexing (0) is safe because only texts with two or more tokens get here.
                If deEllaPropia.Count > 0 AndAlso Not deEllaPropia.Any(Function(d) Tokens(d.Texto)(0) = Mi) Then
                    ' If our last message was an R report, the DX station probably answered with
                    ' an RR73 that was missed.
                    Dim motivo = If(planActual IsNot Nothing AndAlso Regex.IsMatch(planActual.Texto, " R[+-][0-9]{2}$"),
                        Idioma.Tr("{0}: probablemente mando RR73 y no lo copiaste. 'Log QSO' si quieres registrarlo.", dxCall),
                        Idioma.Tr("QSO con {0} incompleto", dxCall))
                    lstMensajes.Items.Add("*** " & motivo)
                    ' Scrolls so the new status line is visible.
                    lstMensajes.TopIndex = Math.Max(0, lstMensajes.Items.Count - 1)
                    If chkCola.Checked Then
                        AvanzarCola()
                    Else
                        DesarmarTx(Idioma.Tr("{0} siguio con otra estacion o volvio a llamar CQ.", dxCall))
                        lblQso.Text = motivo
                    End If
                    Exit Sub
                End If
            End If
        End If
        ' Initial calls addressed to us, strongest SNR first; only mios(0) is answered.
        Dim mios = lista.Where(Function(d) Tokens(d.Texto).FirstOrDefault() = Mi AndAlso EsLlamadaInicial(Tokens(d.Texto))).
                   OrderByDescending(Function(d) d.Snr).ToList()
        ' The fallback only applies while calling CQ: three-token messages ending in a grid, from
        ' unknown or not yet worked stations. Another station's CQ is no answer to ours.
        If mios.Count = 0 AndAlso EstamosLlamandoCQ() Then
            mios = lista.Where(Function(d) Tokens(d.Texto).Length = 3 AndAlso EsGrid(Tokens(d.Texto)(2)) AndAlso Tokens(d.Texto)(0) <> "CQ" AndAlso
                               (d.Emisor = "" OrElse Not Trabajados.EstaTrabajado(d.Emisor))).
                   OrderByDescending(Function(d) d.Snr).ToList()
        End If
        If mios.Count > 0 Then ResponderA(mios(0), False)
    End Sub


    ' Una llamada inicial trae solo los indicativos, o ademas un grid o un reporte.
    Private Shared Function EsLlamadaInicial(t() As String) As Boolean
        ' An initial call has no third token, or a grid or report as the third; for example "W9XYZ
        ' K1ABC FN42" qualifies.
        Dim tercero = If(t.Length >= 3, t(2), "")
        Return tercero = "" OrElse EsGrid(tercero) OrElse EsReporte(tercero)
    End Function


    Private Sub ActualizarCola(lista As List(Of Decodificado))
        Dim Mi = MiCall
        For Each d In lista
            Dim t = Tokens(d.Texto)
            ' Callers to us, other than the current DX, are stored by callsign; a later decode
            ' from the same caller replaces the earlier one.
            If t.Length < 2 OrElse t(0) <> Mi OrElse t(1) = dxCall OrElse Not EsLlamadaInicial(t) Then Continue For
            llamadores(t(1)) = d
        Next
        ' Cycle number since Epoca. With Periodo 15 and 3000 s elapsed that is cycle 200, and with
        ' CiclosEnCola 4, entries older than cycle 196 are removed.
        Dim ahora As Long = CLng(Math.Floor((Date.UtcNow - Epoca).TotalSeconds / Periodo))
        ' The keys are copied with ToList so entries can be removed while looping.
        For Each c In llamadores.Keys.ToList()
            If llamadores(c).Ciclo < ahora - CiclosEnCola Then llamadores.Remove(c)
        Next
    End Sub


    Private Sub AvanzarCola()
        Dim anterior = dxCall
        Dim ahora As Long = CLng(Math.Floor((Date.UtcNow - Epoca).TotalSeconds / Periodo))
        Dim espera As New List(Of Decodificado)
        For Each d In llamadores.Values
            ' Safe indexing: ActualizarCola stores only texts with at least two tokens.
            Dim indicativo = Tokens(d.Texto)(1)
            If indicativo = anterior OrElse d.Ciclo < ahora - CiclosEnCola Then Continue For
            ' The station logged last is not taken again until 10 minutes have passed.
            If indicativo = ultimoRegistrado AndAlso (Date.UtcNow - horaUltimoRegistro).TotalMinutes < 10 Then Continue For
            espera.Add(d)
        Next
        ' The most recent cycle wins first, then the stronger SNR.
        espera = espera.OrderByDescending(Function(d) d.Ciclo).ThenByDescending(Function(d) d.Snr).ToList()
        If espera.Count > 0 Then
            Dim siguiente = espera(0)
            ' The caller is removed from the queue before answering so it is not picked again.
            llamadores.Remove(Tokens(siguiente.Texto)(1))
            ResponderA(siguiente, False)
            lblTx.ForeColor = SystemColors.ControlText
            ' dxCall is read after ResponderA, so the label names whoever ResponderA left as the
            ' current station.
            lblTx.Text = Idioma.Tr("Cola: siguiente QSO con {0}", dxCall)
        Else
            ' With nobody waiting, the QSO is ended and a CQ with our call and grid is prepared.
            TerminarQso()
            If PrepararTx("CQ " & MiCall & " " & MiGrid, False) Then
                lblTx.ForeColor = SystemColors.ControlText
                lblTx.Text = Idioma.Tr("Nadie en espera: volviendo a llamar CQ")
            End If
        End If
    End Sub

    Private Sub FinDeQso()
        ' With the queue enabled and TX armed, the next caller is taken; otherwise the QSO is
        ' simply closed.
        If chkCola.Checked AndAlso txArmado Then AvanzarCola() Else QsoCerrado(Idioma.Tr("QSO terminado"))
    End Sub


    ' Cerramos el QSO, volvemos a preparar el CQ y lo indicamos en la etiqueta del QSO.
    Private Sub QsoCerrado(motivo As String)
        ' The call is captured before the steps below so the label can still name the finished
        ' station.
        Dim terminado = dxCall
        DesarmarTx(motivo)
        TerminarQso()
        ' A CQ is prepared only when both our call and grid are configured.
        If MiCall <> "" AndAlso MiGrid <> "" Then PrepararTx("CQ " & MiCall & " " & MiGrid, False)
        If terminado <> "" Then
            Dim actual = lblQso.Text
            ' Only the label's first line is replaced; anything from the first CRLF onward is
            ' kept.
            Dim cola = actual.IndexOf(vbCrLf)
            lblQso.Text = Idioma.Tr("QSO con {0} terminado", terminado) & If(cola >= 0, actual.Substring(cola), "")
        End If
    End Sub


    Private Function EstamosLlamandoCQ() As Boolean
        ' Calling-CQ state is derived only from the text of the current plan.
        Return planActual IsNot Nothing AndAlso planActual.Texto.StartsWith("CQ ")
    End Function


End Class
End Namespace
