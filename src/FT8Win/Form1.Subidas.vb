' Lets the user choose an ADIF log for the colour marks, shows the about dialog, and uploads
' logged QSO records to the log services. SubirQso starts SubirQsoA for every active, configured
' service at once. Each of these calls SubirAServicio and puts any record to retry, or whose
' upload threw, into ColaPendientes. SubirPendientes later empties that queue service by service
' and rewrites each queue with what is still left. The subiendoPendientes flag stops two runs from
' overlapping, and the pending indicator is refreshed at the end of both paths.
Option Strict On

Imports System.Security.Cryptography

Namespace FT8Win
Partial Public Class Form1
    Inherits Form

    ''' <summary>Una grabación de TX guardada en el ciclo.</summary>
    Private Class PlanTx
        Public Texto As String
        Public Audio As Byte()
        Public DetenerDespues As Boolean
        Public Desplazamiento As Integer
        ' Duracion del audio del mensaje y desde donde se muestra (s), y los tramos con su nombre.
        Public AudioMsj As Double
        Public OffsetAudio As Double
        ''' <summary>
        ''' Both lists are created with each instance, so callers can add to them without checking
        ''' for Nothing.
        ''' </summary>
        Public InicioTxSeg As New List(Of Double)
        Public NombreTx As New List(Of String)
    End Class


    ' ----------------------- Log ADIF para colores -----------------------

    Private Sub ElegirLogColores()
        Using dlg As New OpenFileDialog()
            dlg.Title = Idioma.Tr("Elige tu log completo (ADIF) para marcar lo ya trabajado")
            dlg.Filter = "Log ADIF (*.adi;*.adif)|*.adi;*.adif|" & Idioma.Tr("Todos") & " (*.*)|*.*"
            ' Cancelling the dialog leaves the stored path and the loaded colours as they were.
            If dlg.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                My.Settings.LogColores = dlg.FileName
                My.Settings.Save()
                CargarColores()
            End If
        End Using
    End Sub

    Private Sub RecargarColores()
        CargarColores()
    End Sub

    Private Sub MostrarAcercaDe()
        Using dlg As New FrmAcercaDe()
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ' Pone el texto del estado de TX
    Private Sub PonerEstadoTx(t As String)
        lblTx.Text = t
    End Sub

    ' ----------------------- QSL por todos los servicios -----------------------

    ''' <summary>Sube los registros ADIF a un servicio concreto, devuelve su ResultadoSubida.</summary>
    Private Async Function SubirAServicio(servicio As String, registros As List(Of String), pendientes As List(Of String), Optional avance As IProgress(Of String) = Nothing) As Task(Of ResultadoSubida)
        Dim r As ResultadoSubida
        Select Case servicio
            Case "QRZ"
                ' QRZ returns at once and fills pendientes itself, so the Reintentar check below
                ' only applies to eQSL and LoTW.
                Return Await ServiciosLog.QrzSubirVariosAsync(Credenciales.Descifrar(My.Settings.QrzApiKey), registros, avance, pendientes)
            Case "eQSL"
                r = Await ServiciosLog.EqslSubirAsync(My.Settings.EqslUsuario, Credenciales.Descifrar(My.Settings.EqslClave), registros)
            Case Else
                ' Any service name other than QRZ or eQSL goes to LoTW, using the stored TQSL
                ' path, location and date range.
                r = Await ServiciosLog.LotwSubirAsync(My.Settings.LotwTqsl, My.Settings.LotwUbicacion, My.Settings.LotwDesde, My.Settings.LotwHasta, registros)
        End Select
        ' A retryable result puts the whole batch back. For example, three records with Reintentar
        ' set add all three to pendientes. A Nothing list skips this.
        If r.Reintentar AndAlso pendientes IsNot Nothing Then
            pendientes.AddRange(registros)
        End If
        Return r
    End Function

    ''' <summary>Sube un QSO a todos los servicios activos y configurados.</summary>
    Private Async Sub SubirQso(registro As String, indicativo As String)
        Dim tareas As New List(Of Task)
        For Each servicio As String In Servicios
            If ServicioActivo(servicio) AndAlso ServicioConfigurado(servicio) Then
                tareas.Add(SubirQsoA(servicio, registro, indicativo))
            End If
        Next
        ' The uploads started above run at the same time, and WhenAll only waits for all of them
        ' to end.
        Await Task.WhenAll(tareas)
    End Sub

    Private Async Function SubirQsoA(servicio As String, registro As String, indicativo As String) As Task
        Try
            Dim pendientes As New List(Of String)
            ' The single record is wrapped in a one-item list because SubirAServicio works on
            ' batches.
            Dim r As ResultadoSubida = Await SubirAServicio(servicio, New List(Of String) From {registro}, pendientes, Nothing)
            For Each pendiente As String In pendientes
                ColaPendientes.Agregar(servicio, pendiente)
            Next
            ' Correct and duplicate both count as success and are logged with level 1. Every other
            ' state is logged with level 2.
            AnotarServicio(servicio & ": " & indicativo & " " & r.Resumen(), If(r.Estado = EstadoSubida.Correcto OrElse r.Estado = EstadoSubida.Duplicado, 1, 2))
        Catch ex As Exception
            ' When the upload throws, the record itself is queued so it is kept for a later retry.
            ColaPendientes.Agregar(servicio, registro)
            AnotarServicio(servicio & ": " & indicativo & " " & Idioma.Tr("error: {0} (queda pendiente)", ex.Message), 2)
        End Try
        ActualizarIndicadorPendientes()
    End Function

    ''' <summary>Sube los pendientes de cada servicio; los que no se suben siguen en la cola.</summary>
    Private Async Sub SubirPendientes(Optional automatico As Boolean = False)
        ' A run already in progress makes later calls return at once.
        If subiendoPendientes Then Return
        subiendoPendientes = True
        Dim habiaPendientes As Boolean = False
        Try
            For Each servicio As String In Servicios
                Dim registros As List(Of String) = ColaPendientes.Leer(servicio)
                If registros.Count = 0 Then Continue For
                habiaPendientes = True
                ' Without credentials the queue stays untouched, and the warning only appears on
                ' manual runs.
                If Not ServicioConfigurado(servicio) Then
                    If Not automatico Then
                        AnotarServicio(servicio & ": " & Idioma.Tr("{0} pendientes, pero faltan las credenciales (Configurar > Servicios de log)", registros.Count), 2)
                    End If
                    Continue For
                End If
                If Not automatico Then
                    AnotarServicio(servicio & ": " & Idioma.Tr("subiendo {0} pendientes...", registros.Count), 0)
                End If
                Dim siguen As New List(Of String)
                ' Progress text reaches lblTx only on manual runs, so automatic runs stay silent.
                Dim avance As New Progress(Of String)(Sub(t)
                                                          If Not automatico Then
                                                              lblTx.Text = t
                                                          End If
                                                      End Sub)
                ' An upload that throws leaves this service's queue as it was, and the next services
                ' are still tried.
                Try
                    Dim r As ResultadoSubida = Await SubirAServicio(servicio, registros, siguen, avance)
                    ' The queue becomes exactly what is in siguen. For eQSL or LoTW, a retryable
                    ' failure on four records writes all four back, and any other result empties
                    ' the queue.
                    ColaPendientes.Reescribir(servicio, siguen)
                    ' Automatic runs only log when something was uploaded or found as a duplicate,
                    ' or when authorisation failed.
                    If Not automatico OrElse r.Subidos + r.Duplicados > 0 OrElse r.Estado = EstadoSubida.ErrorAutorizacion Then
                        AnotarServicio(Idioma.Tr("{0}: pendientes -> subidos {1}, ya estaban {2}, siguen pendientes {3}", servicio, r.Subidos, r.Duplicados, siguen.Count) &
                                       If(r.Estado = EstadoSubida.ErrorAutorizacion OrElse r.Estado = EstadoSubida.Error, "  (" & r.Resumen() & ")", ""),
                                       If(siguen.Count > 0 OrElse r.Estado = EstadoSubida.ErrorAutorizacion OrElse r.Estado = EstadoSubida.Error, 2, 1))
                    End If
                Catch ex As Exception
                    AnotarServicio(servicio & ": " & Idioma.Tr("error: {0} (queda pendiente)", ex.Message), 2)
                End Try
            Next
        Finally
            ' Finally clears the flag even if a step throws, so later runs are not blocked.
            subiendoPendientes = False
            ActualizarIndicadorPendientes()
        End Try
        ' The "nothing pending" message only appears when every queue was empty and the user
        ' started the run.
        If Not habiaPendientes AndAlso Not automatico Then
            MessageBox.Show(Idioma.Tr("No hay QSOs pendientes de subir."), NombrePrograma)
        End If
    End Sub

End Class
End Namespace
