Namespace FT8Win
Partial Public Class Form1
    Inherits Form

    ''' <summary>QSOs leidos de los logs para los colores (lo cuenta CargarColores).</summary>
    Private qsosLeidos As Integer = 0

    ' ----- Ciclo decodificado -------------------------------------------------

    ''' <summary>
    ''' Muestra en la lista lo decodificado en un ciclo, clasificado por novedad, sigue el QSO
    ''' (Auto Seq y cola) y lo reporta a PSKReporter si esta activado.
    ''' </summary>
    Private Sub PresentarResultados(lista As List(Of Decodificado), ciclo As Long, ft4 As Boolean)
        If lista.Count = 0 Then Return
        Dim bandaActual = Banda(DialMHz())
        ' Si la lista esta al final, sigue al final despues de anotar el ciclo.
        Dim alFinal = (lstMensajes.TopIndex >= lstMensajes.Items.Count - lstMensajes.ClientSize.Height \ lstMensajes.ItemHeight - 1)
        lstMensajes.Items.Add($"------ {lista(0).Hora:HHmmss}  {Idioma.Tr("{0} mensajes", lista.Count)} ------")
        For Each d In lista
            Clasificar(d, bandaActual)
            lstMensajes.Items.Add(d)
        Next
        If alFinal Then lstMensajes.TopIndex = Math.Max(0, lstMensajes.Items.Count - 1)

        ' Auto Seq: lo que nos manda la estacion del QSO en curso se contesta primero.
        Dim deDx As Decodificado = Nothing
        If chkAutoSeq.Checked AndAlso txArmado AndAlso dxCall <> "" Then
            deDx = lista.FirstOrDefault(Function(d)
                                            Dim t = Tokens(d.Texto)
                                            Return t.Length >= 3 AndAlso t(0) = MiCall AndAlso t(1) = dxCall
                                        End Function)
        End If
        If deDx Is Nothing Then
            SecuenciaAutomatica(lista)
        Else
            ActualizarCola(lista)
            ResponderA(deDx, False)
            ' Con "Seguir con cola", su 73 cierra el QSO y pasa al siguiente que espera.
            If Tokens(deDx.Texto)(2) = "73" AndAlso chkCola.Checked Then FinDeQso()
        End If
        If mnuPsk.Checked Then ReportarPsk(lista, ft4)
    End Sub

    ' ----- Fin de una transmision ----------------------------------------------

    ''' <summary>Un ciclo de TX de FT8/FT4 termino (hilo de la ventana).</summary>
    Private Sub TerminarTx()
        barraNivel.EsTx = False
        ' Lo transmitido queda en la lista (amarillo), con la hora del ciclo.
        If planActual IsNot Nothing Then
            lstMensajes.Items.Add(New Decodificado With {.EsTx = True, .Ciclo = cicloTx, .Hora = Epoca.AddSeconds(cicloTx * Periodo),
                                                        .Freq = CSng(numFrecTx.Value), .Texto = planActual.Texto})
            lstMensajes.TopIndex = Math.Max(0, lstMensajes.Items.Count - 1)
        End If
        If txArmado Then
            lblTx.ForeColor = SystemColors.ControlText
            lblTx.Text = Idioma.Tr("TX {0}/{1} hecha. Esperando el proximo ciclo...", transmisionesHechas, MaxTransmisiones)
        Else
            ' Desarmada durante la TX: el puerto se cierra ahora que termino.
            CerrarPuertoPtt()
        End If
    End Sub

    ''' <summary>Una transmision JTTY termino o se corto (hilo de la ventana).</summary>
    Private Sub FinTx(cancelado As Boolean)
        barraNivel.EsTx = False
        DesarmarTx(If(cancelado, Idioma.Tr("TX detenida"), Idioma.Tr("TX terminada. Escuchando...")))
        ' El CQ automatico espera la pausa elegida antes de la siguiente llamada.
        If autoCqActivo AndAlso Not cancelado Then proximoCqAuto = DateTime.UtcNow.AddSeconds(CDbl(numAutoCq.Value))
    End Sub

    ''' <summary>El decodificador JTTY fallo: la recepcion JTTY queda parada.</summary>
    Private Sub PararJttyPorError(mensaje As String)
        AnotarServicio(Idioma.Tr("JTTY: el decodificador se detuvo ({0})", mensaje), 2)
    End Sub

    ' ----- Mi estacion ----------------------------------------------------------

    ''' <summary>Acepta el dialogo de Mi estacion solo con un indicativo y un grid validos.</summary>
    Private Sub Validar(dlg As Form, eIndic As TextBox, eGrid As TextBox)
        If Not PareceIndicativo(eIndic.Text.Trim().ToUpper()) Then
            MessageBox.Show(Idioma.Tr("Escribe un indicativo valido."), NombrePrograma)
            eIndic.Focus()
        ElseIf Not EsGrid(eGrid.Text.Trim().ToUpper()) Then
            MessageBox.Show(Idioma.Tr("El grid debe tener 4 caracteres, por ejemplo EK70."), NombrePrograma)
            eGrid.Focus()
        Else
            dlg.DialogResult = DialogResult.OK
        End If
    End Sub

    ''' <summary>Guarda el idioma elegido y ofrece reiniciar para aplicarlo.</summary>
    Private Sub CambiarIdioma(codigo As String)
        Idioma.Guardar(codigo)
        If MessageBox.Show(Idioma.Tr("REINICIAR_IDIOMA"), NombrePrograma, MessageBoxButtons.YesNo,
                           MessageBoxIcon.Question) = DialogResult.Yes Then Application.Restart()
    End Sub

    ''' <summary>
    ''' Al abrir el menu Log: "Subir pendientes" solo con pendientes, cada "Subir log completo"
    ''' solo con el servicio configurado, y el resumen de los colores en "Recargar".
    ''' </summary>
    Private Sub MenuLogAbriendo(sender As Object, e As EventArgs)
        Dim items = CType(sender, ToolStripMenuItem).DropDownItems
        items(2).Enabled = ContarPendientes() > 0
        For i = 0 To Servicios.Length - 1
            items(4 + i).Enabled = ServicioConfigurado(Servicios(i))
        Next
        items(9).ToolTipText = If(Paises.BuscarArchivo() = "", Idioma.Tr("falta cty.dat: sin paises; ver el manual"),
            Idioma.Tr("Colores: {0} QSOs en el log, {1} paises trabajados", qsosLeidos, Paises.ContarPaises(RutaLog())))
    End Sub

    ' ----- Lista de mensajes ----------------------------------------------------

    Private Sub BorrarTodoMensaje(sender As Object, e As EventArgs)
        lstMensajes.Items.Clear()
        jttyLineas.Clear()
    End Sub

    Private Sub BorrarSeleccionadoMensaje(sender As Object, e As EventArgs)
        For i = lstMensajes.SelectedIndices.Count - 1 To 0 Step -1
            lstMensajes.Items.RemoveAt(lstMensajes.SelectedIndices(i))
        Next
    End Sub

    ''' <summary>La frecuencia de TX cambio: la cascada la marca y el mensaje preparado se rehace.</summary>
    Private Sub AlCambiarFrecTx(sender As Object, e As EventArgs)
        cascada.FrecTx = CSng(numFrecTx.Value)
        If planActual IsNot Nothing AndAlso Not txEnCurso Then PrepararTx(planActual.Texto, planActual.DetenerDespues)
    End Sub

    ' ----- Macros de JTTY -------------------------------------------------------

    Private Sub AlternarBanco(sender As Object, e As EventArgs)
        ActualizarBotonesMacro()
    End Sub

    Private Sub CambiarNSerie(sender As Object, e As EventArgs)
        GuardarOpcionesMacro()
    End Sub

    Private Sub CambiarAutoCq(sender As Object, e As EventArgs)
        GuardarOpcionesMacro()
    End Sub

    Private Sub AlternarAutoCq(sender As Object, e As EventArgs)
        GuardarOpcionesMacro()
    End Sub

    ''' <summary>Las 16 macros originales: nombre y texto.</summary>
    Private Shared Function MacrosPorDefecto() As String()()
        Return Enumerable.Range(0, NumMacros).Select(Function(i) New String() {MacroNombreDef(i), MacroTextoDef(i)}).ToArray()
    End Function

    Private Shared Function IntercambioPorDefecto() As String
        Return IntercambioDef
    End Function

End Class
End Namespace
