Imports System.IO
Imports System.Net.Http
Imports System.Text.RegularExpressions

Namespace FT8Win

''' <summary>
''' Subida de QSOs a los servicios de log: el logbook de QRZ.com (API con KEY y ACTION), la
''' importación ADIF de eQSL y LoTW a través de la línea de comandos de TQSL. Cada petición y
''' cada respuesta queda anotada en <see cref="Trafico"/> para la ventana de tráfico.
''' Las direcciones de QRZ y eQSL salen de My.Settings (QrzUrl, EqslUrl).
''' </summary>
Public Module ServiciosLog

    Private ReadOnly Cliente As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(60)}

    ''' <summary>Todo el tráfico con los servidores, en orden. Se bloquea con SyncLock al leerlo.</summary>
    Public ReadOnly Trafico As New List(Of EntradaTrafico)

    ''' <summary>Se lanza (desde cualquier hilo) cada vez que se agrega una entrada al tráfico.</summary>
    Public Event TraficoNuevo(entrada As EntradaTrafico)

    Private Sub Anotar(servicio As String, tipo As TipoTrafico, texto As String)
        Dim e As New EntradaTrafico With {.Hora = DateTime.Now, .Servicio = servicio, .Tipo = tipo, .Texto = texto}
        SyncLock Trafico
            Trafico.Add(e)
        End SyncLock
        RaiseEvent TraficoNuevo(e)
    End Sub

    ''' <summary>Vacía el registro de tráfico (botón Limpiar de la ventana).</summary>
    Public Sub LimpiarTrafico()
        SyncLock Trafico
            Trafico.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Dirección de un servicio según la configuración; vacía vale la de fábrica (Mono guarda vacíos
    ''' los ajustes que no se leyeron antes de guardar).
    ''' </summary>
    Private Function Direccion(ajuste As String) As String
        Dim v = CStr(My.Settings(ajuste)).Trim()
        Return If(v <> "", v, CStr(My.Settings.Properties(ajuste).DefaultValue))
    End Function

    ' ----------------------------- QRZ.com -----------------------------

    ''' <summary>
    ''' Sube los registros uno a uno (ACTION=INSERT). Los que fallan con un error reintentable
    ''' van a <paramref name="pendientes"/> (si no es Nothing); tras un fallo de red o de
    ''' credenciales el resto ya no se envía y también queda pendiente.
    ''' </summary>
    Public Async Function QrzSubirVariosAsync(key As String, registros As List(Of String), avance As IProgress(Of String),
                                              pendientes As List(Of String)) As Task(Of ResultadoSubida)
        Dim total As New ResultadoSubida With {.Total = registros.Count}
        Dim primerError As ResultadoSubida = Nothing
        For i = 0 To registros.Count - 1
            Dim r = Await QrzPedirAsync(key, "INSERT", registros(i))
            Dim detener As Boolean = False
            Select Case r.Estado
                Case EstadoSubida.Subido : total.Subidos += 1
                Case EstadoSubida.Duplicado : total.Duplicados += 1
                Case Else
                    If primerError Is Nothing Then primerError = r
                    ' Con la red caída o la key rechazada el resto fallaría igual: queda pendiente.
                    detener = r.Estado = EstadoSubida.ErrorRed OrElse r.Estado = EstadoSubida.ErrorAutorizacion
                    Dim hasta = If(detener, registros.Count - 1, i)
                    For j = i To hasta
                        total.Errores += 1
                        If pendientes IsNot Nothing Then pendientes.Add(registros(j))
                    Next
            End Select
            If avance IsNot Nothing Then
                avance.Report(Idioma.Tr("QRZ: {0} de {1}  (subidos {2}, duplicados {3}, errores {4})",
                                        If(detener, registros.Count, i + 1), registros.Count, total.Subidos, total.Duplicados, total.Errores))
            End If
            If detener Then Exit For
        Next
        If primerError IsNot Nothing Then
            total.Estado = primerError.Estado
            total.Mensaje = primerError.Mensaje
        ElseIf total.Subidos = 0 AndAlso total.Duplicados > 0 Then
            total.Estado = EstadoSubida.Duplicado
        Else
            total.Estado = EstadoSubida.Subido
        End If
        Return total
    End Function

    ''' <summary>ACTION=STATUS: comprueba la key; si va bien, Total es el número de QSOs del logbook.</summary>
    Public Async Function QrzEstadoAsync(key As String) As Task(Of ResultadoSubida)
        Return Await QrzPedirAsync(key, "STATUS", Nothing)
    End Function

    Private Async Function QrzPedirAsync(key As String, accion As String, adif As String) As Task(Of ResultadoSubida)
        Dim r As New ResultadoSubida With {.Total = 1}
        Dim campos As New Dictionary(Of String, String) From {{"KEY", key}, {"ACTION", accion}}
        If adif IsNot Nothing Then campos("ADIF") = adif
        ' La key no se muestra en el tráfico.
        Anotar("QRZ", TipoTrafico.Enviado, "POST " & Direccion("QrzUrl") & "  KEY=****  ACTION=" & accion & If(adif Is Nothing, "", "  ADIF=" & adif))
        Dim texto As String
        Try
            Using resp = Await Cliente.PostAsync(Direccion("QrzUrl"), New FormUrlEncodedContent(campos))
                texto = Await resp.Content.ReadAsStringAsync()
                Anotar("QRZ", TipoTrafico.Respuesta, CInt(resp.StatusCode) & " " & texto)
                If Not resp.IsSuccessStatusCode Then
                    r.Mensaje = "HTTP " & CInt(resp.StatusCode)
                    Return r
                End If
            End Using
        Catch ex As Exception
            ' Sin conexión (o sin respuesta a tiempo) es un error de red; lo demás, un error.
            If TypeOf ex Is HttpRequestException OrElse TypeOf ex Is TaskCanceledException Then r.Estado = EstadoSubida.ErrorRed
            r.Mensaje = ex.GetBaseException().Message
            Anotar("QRZ", TipoTrafico.Error, r.Mensaje)
            Return r
        End Try

        Dim v = LeerRespuestaQrz(texto)
        Dim motivo As String = If(v.ContainsKey("REASON"), v("REASON"), "")
        r.Mensaje = motivo
        Select Case If(v.ContainsKey("RESULT"), v("RESULT").ToUpperInvariant(), "")
            Case "OK", "REPLACE"
                r.Estado = EstadoSubida.Subido
                If accion = "STATUS" Then
                    ' COUNT viene suelto o dentro de DATA (otra lista clave=valor).
                    Dim cuenta As String = Nothing
                    If Not v.TryGetValue("COUNT", cuenta) AndAlso v.ContainsKey("DATA") Then
                        LeerRespuestaQrz(v("DATA")).TryGetValue("COUNT", cuenta)
                    End If
                    Dim n As Integer
                    If Integer.TryParse(cuenta, n) Then r.Total = n Else r.Total = 0
                Else
                    r.Subidos = 1
                End If
            Case "AUTH"
                r.Estado = EstadoSubida.ErrorAutorizacion
            Case "FAIL"
                If motivo.IndexOf("duplicate", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    r.Estado = EstadoSubida.Duplicado
                    r.Duplicados = 1
                ElseIf motivo.IndexOf("api key", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                       motivo.IndexOf("access", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    r.Estado = EstadoSubida.ErrorAutorizacion
                Else
                    r.Errores = 1
                End If
            Case Else
                r.Errores = 1
                r.Mensaje = Idioma.Tr("Respuesta desconocida de QRZ.")
        End Select
        Return r
    End Function

    ''' <summary>Respuesta de QRZ: pares CLAVE=valor separados por &amp; (valores codificados como URL).</summary>
    Private Function LeerRespuestaQrz(texto As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each par In texto.Trim().Split("&"c)
            Dim k = par.IndexOf("="c)
            If k > 0 Then d(par.Substring(0, k).Trim()) = Uri.UnescapeDataString(par.Substring(k + 1).Replace("+", " "))
        Next
        Return d
    End Function

    ' ----------------------------- eQSL -----------------------------

    ''' <summary>Envía todos los registros en un archivo ADIF a la importación de eQSL.</summary>
    Public Async Function EqslSubirAsync(usuario As String, clave As String, registros As List(Of String)) As Task(Of ResultadoSubida)
        Dim r As New ResultadoSubida With {.Total = registros.Count}
        Dim contenidoAdif = Adif.Encabezado() & String.Join(vbCrLf, registros) & vbCrLf
        Anotar("eQSL", TipoTrafico.Enviado, "POST " & Direccion("EqslUrl") & "  EQSL_USER=" & usuario & "  EQSL_PSWD=****" & vbCrLf & contenidoAdif)
        Dim texto As String
        Try
            Using contenido As New MultipartFormDataContent()
                contenido.Add(New StringContent(usuario), "EQSL_USER")
                contenido.Add(New StringContent(clave), "EQSL_PSWD")
                contenido.Add(New ByteArrayContent(New Text.UTF8Encoding(False).GetBytes(contenidoAdif)), "Filename", "upload.adi")
                Using resp = Await Cliente.PostAsync(Direccion("EqslUrl"), contenido)
                    texto = Await resp.Content.ReadAsStringAsync()
                    Anotar("eQSL", TipoTrafico.Respuesta, CInt(resp.StatusCode) & " " & texto)
                    If Not resp.IsSuccessStatusCode Then
                        r.Mensaje = "HTTP " & CInt(resp.StatusCode)
                        r.Errores = registros.Count
                        Return r
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' Sin conexión (o sin respuesta a tiempo) es un error de red; lo demás, un error.
            If TypeOf ex Is HttpRequestException OrElse TypeOf ex Is TaskCanceledException Then r.Estado = EstadoSubida.ErrorRed
            r.Mensaje = ex.GetBaseException().Message
            Anotar("eQSL", TipoTrafico.Error, r.Mensaje)
            r.Errores = registros.Count
            Return r
        End Try

        ' La respuesta es HTML: "Result: N out of M records added", "Warning: ... Bad record: Duplicate",
        ' "Error: No match on eQSL_User/eQSL_Pswd".
        Dim plano = Regex.Replace(Regex.Replace(texto, "(?i)<br\s*/?>", vbLf), "<[^>]*>", "")
        Dim resultado = Regex.Match(plano, "(?i)Result:\s*(\d+)\s+out\s+of\s+(\d+)\s+records?\s+added")
        Dim err = Regex.Match(plano, "(?im)^\s*Error:\s*(.*)$")
        If Not resultado.Success Then
            r.Errores = registros.Count
            If err.Success Then
                r.Mensaje = err.Groups(1).Value.Trim()
                If Regex.IsMatch(r.Mensaje, "(?i)pswd|password|eQSL_User") Then r.Estado = EstadoSubida.ErrorAutorizacion
            Else
                r.Mensaje = plano.Trim()
            End If
            Return r
        End If
        r.Subidos = CInt(resultado.Groups(1).Value)
        r.Duplicados = Regex.Matches(plano, "(?i)Bad record:\s*Duplicate").Count
        r.Errores = Math.Max(0, registros.Count - r.Subidos - r.Duplicados)
        If r.Subidos > 0 Then
            r.Estado = EstadoSubida.Subido
        ElseIf r.Errores = 0 AndAlso r.Duplicados > 0 Then
            r.Estado = EstadoSubida.Duplicado
        Else
            Dim aviso = Regex.Match(plano, "(?im)^\s*(?:Warning|Error):\s*(.*)$")
            r.Mensaje = If(aviso.Success, aviso.Groups(1).Value.Trim(), resultado.Value)
        End If
        Return r
    End Function

    ' ----------------------------- LoTW (TQSL) -----------------------------

    ''' <summary>
    ''' Firma y sube los registros con TQSL en modo por lotes:
    ''' tqsl -x -d -u -a compliant -l "ubicación" [-b desde] [-e hasta] archivo.adi
    ''' </summary>
    Public Async Function LotwSubirAsync(tqsl As String, ubicacion As String, desde As String, hasta As String,
                                         registros As List(Of String)) As Task(Of ResultadoSubida)
        Dim r As New ResultadoSubida With {.Total = registros.Count}
        If String.IsNullOrEmpty(tqsl) OrElse Not File.Exists(tqsl) Then
            r.Mensaje = Idioma.Tr("no se encontro tqsl.exe (revisa Configurar > Servicios de log)")
            Anotar("LoTW", TipoTrafico.Error, r.Mensaje)
            Return r
        End If
        If String.IsNullOrWhiteSpace(ubicacion) Then
            r.Mensaje = Idioma.Tr("falta la Station Location de TQSL")
            Anotar("LoTW", TipoTrafico.Error, r.Mensaje)
            Return r
        End If
        Dim archivo = Path.Combine(Path.GetTempPath(), "Seldetec_lotw_" & Guid.NewGuid().ToString("N") & ".adi")
        File.WriteAllText(archivo, Adif.Encabezado() & String.Join(vbCrLf, registros) & vbCrLf, New Text.UTF8Encoding(False))
        Dim args = "-x -d -u -a compliant -l """ & ubicacion & """"
        If Not String.IsNullOrEmpty(desde) Then args &= " -b " & desde
        If Not String.IsNullOrEmpty(hasta) Then args &= " -e " & hasta
        args &= " """ & archivo & """"
        Anotar("LoTW", TipoTrafico.Enviado, tqsl & " " & args & vbCrLf & String.Join(vbCrLf, registros))
        Try
            Dim inicio As New ProcessStartInfo(tqsl, args) With {
                .UseShellExecute = False, .CreateNoWindow = True,
                .RedirectStandardError = True, .RedirectStandardOutput = True}
            Dim codigo As Integer, salida As String = ""
            Await Task.Run(Sub()
                               Using p = Process.Start(inicio)
                                   Dim lecturaOut = p.StandardOutput.ReadToEndAsync()
                                   salida = p.StandardError.ReadToEnd()
                                   salida = (lecturaOut.Result & salida).Trim()
                                   p.WaitForExit()
                                   codigo = p.ExitCode
                               End Using
                           End Sub)
            Anotar("LoTW", TipoTrafico.Respuesta, Idioma.Tr("TQSL devolvio el codigo {0}", codigo) & vbCrLf & salida)
            Return ResultadoTqsl(codigo, registros.Count, salida)
        Catch ex As Exception
            Anotar("LoTW", TipoTrafico.Error, ex.Message)
            r.Mensaje = ex.Message
            Return r
        Finally
            Try
                File.Delete(archivo)
            Catch
            End Try
        End Try
    End Function

    ''' <summary>Traduce el código de salida de TQSL (modo por lotes) a un resultado.</summary>
    Public Function ResultadoTqsl(codigo As Integer, total As Integer, salida As String) As ResultadoSubida
        Dim r As New ResultadoSubida With {.Total = total}
        ' "... wrote N records to ..." dice cuántos se firmaron cuando solo fueron algunos.
        Dim escritos = Regex.Match(If(salida, ""), "(?i)wrote\s+(\d+)\s+records?")
        Select Case codigo
            Case 0
                r.Estado = EstadoSubida.Subido
                r.Subidos = total
            Case 9
                r.Estado = EstadoSubida.Subido
                r.Subidos = If(escritos.Success, Math.Min(total, CInt(escritos.Groups(1).Value)), 0)
                r.Duplicados = total - r.Subidos
                r.Mensaje = Idioma.Tr("algunos QSOs se omitieron (duplicados o fuera de rango)")
            Case 8
                r.Estado = EstadoSubida.Duplicado
                r.Duplicados = total
                r.Mensaje = Idioma.Tr("ya firmados antes o fuera del rango de fechas")
            Case 1
                r.Mensaje = Idioma.Tr("operacion cancelada por TQSL")
            Case 2
                ' LoTW rechaza lo firmado con un certificado que no acepta.
                r.Estado = EstadoSubida.ErrorAutorizacion
                r.Mensaje = Idioma.Tr("LoTW rechazo el envio")
            Case 11
                r.Estado = EstadoSubida.ErrorRed
                r.Mensaje = Idioma.Tr("no se pudo conectar con LoTW")
            Case 13
                ' La base de duplicados está bloqueada por otro TQSL abierto.
                r.Mensaje = Idioma.Tr("TQSL esta abierto; cierralo para poder subir")
            Case Else
                r.Mensaje = Idioma.Tr("TQSL devolvio el codigo {0}", codigo)
        End Select
        If r.Estado = EstadoSubida.Error OrElse r.Estado = EstadoSubida.ErrorRed OrElse r.Estado = EstadoSubida.ErrorAutorizacion Then
            r.Errores = total
        End If
        Return r
    End Function

End Module

End Namespace
