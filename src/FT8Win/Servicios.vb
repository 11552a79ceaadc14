Namespace FT8Win

''' <summary>
''' Resultado de subir un lote de QSOs a un servicio. Lleva tanto el estado global como el
''' desglose (subidos, duplicados, errores).
''' </summary>
Public Class ResultadoSubida
    ''' <summary>
    ''' Defaults to Error, so a result that is never filled in counts as failed and Reintentar
    ''' returns true.
    ''' </summary>
    Public Estado As EstadoSubida = EstadoSubida.Error
    Public Mensaje As String = ""
    Public Total As Integer = 0
    Public Subidos As Integer = 0
    Public Duplicados As Integer = 0
    Public Errores As Integer = 0

    ''' <summary>
    ''' True for network, generic and authorization failures. Subido and Duplicado are final states
    ''' and are never retried.
    ''' </summary>
    Public ReadOnly Property Reintentar As Boolean
        Get
            Return Estado = EstadoSubida.ErrorRed OrElse Estado = EstadoSubida.Error _
                OrElse Estado = EstadoSubida.ErrorAutorizacion
        End Get
    End Property

    ''' <summary>Texto breve para una línea de tráfico.</summary>
    Public Function Resumen() As String
        ' Only Estado picks the text; the Total, Subidos, Duplicados and Errores counts do not
        ' appear in it.
        Select Case Estado
            Case EstadoSubida.Subido : Return Idioma.Tr("subido")
            Case EstadoSubida.Duplicado : Return Idioma.Tr("ya estaba subido")
            Case EstadoSubida.ErrorAutorizacion : Return Idioma.Tr("credenciales incorrectas: {0}", Mensaje)
            Case EstadoSubida.ErrorRed : Return Idioma.Tr("sin conexion (queda pendiente)")
            Case Else : Return Idioma.Tr("error: {0}", Mensaje)
        End Select
    End Function
End Class

''' <summary>
''' Protección de secretos con DPAPI (alcance del usuario).
''' Producen un texto con prefijo "dpapi:" apto para un settings.ini legible.
''' </summary>
Public Module Credenciales
    Private Const Prefijo As String = "dpapi:"
    ''' <summary>
    ''' Unprotect must receive these same bytes, so changing this string makes every stored secret
    ''' unreadable.
    ''' </summary>
    Private ReadOnly Entropia As Byte() = System.Text.Encoding.UTF8.GetBytes("Seldetec-N0CALL-servicios")

    ''' <summary>Cifra un texto. Devuelve una cadena vacía si el texto está vacío.</summary>
    Public Function Cifrar(texto As String) As String
        ' Null and empty both give an empty string with no prefix, which Descifrar hands back
        ' unchanged.
        If String.IsNullOrEmpty(texto) Then Return ""
        Dim protegido As Byte() = Security.Cryptography.ProtectedData.Protect(
            System.Text.Encoding.UTF8.GetBytes(texto), Entropia, Security.Cryptography.DataProtectionScope.CurrentUser)
        Return Prefijo & Convert.ToBase64String(protegido)
    End Function

    ''' <summary>
    ''' Descifra un texto. Si no lleva el prefijo (valor en claro), lo devuelve tal cual.
    ''' </summary>
    Public Function Descifrar(guardado As String) As String
        If String.IsNullOrEmpty(guardado) Then Return ""
        ' Values without the prefix are treated as plain text, so secrets saved in clear still
        ' load.
        If Not guardado.StartsWith(Prefijo) Then Return guardado
        Try
            Dim protegido As Byte() = Convert.FromBase64String(guardado.Substring(Prefijo.Length))
            Dim claro As Byte() = Security.Cryptography.ProtectedData.Unprotect(
                protegido, Entropia, Security.Cryptography.DataProtectionScope.CurrentUser)
            Return System.Text.Encoding.UTF8.GetString(claro)
        Catch
            Return ""
        End Try
    End Function
End Module

''' <summary>
''' ADIF mínimo para la cola de pendientes: mecánica de &lt;EOR&gt; y longitudes.
''' </summary>
Public Module Adif

    Public Function Encabezado() As String
        Return "Seldetec log" & vbCrLf & "<ADIF_VER:5>3.1.4 <PROGRAMID:4>Seldetec <EOH>" & vbCrLf
    End Function

    ''' <summary>Divide un ADIF completo en sus registros, uno por cada &lt;EOR&gt;.</summary>
    Public Function Registros(adif As String) As List(Of String)
        Dim lista As New List(Of String)
        If String.IsNullOrWhiteSpace(adif) Then Return lista
        ' Header text up to EOH is dropped so it is not joined onto the first record.
        Dim eoh = System.Text.RegularExpressions.Regex.Match(adif, "(?i)<\s*EOH\s*>")
        If eoh.Success Then adif = adif.Substring(eoh.Index + eoh.Length)
        ' The lazy match stops at each EOR; text after the last EOR is an incomplete record and is
        ' ignored.
        For Each c As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(adif, "(?is).*?<\s*EOR\s*>")
            ' Normalises tag case and spacing so that rewritten files always close records with
            ' <EOR>.
            Dim cuerpo As String = System.Text.RegularExpressions.Regex.Replace(c.Value.Trim, "(?i)<\s*EOR\s*>", "<EOR>")
            If cuerpo.Length > 0 Then lista.Add(cuerpo)
        Next
        Return lista
    End Function

    ''' <summary>Valor de un campo ADIF &lt;NOMBRE:N&gt;valor de un registro.</summary>
    Public Function Campo(registro As String, nombre As String) As String
        ' The name goes into the pattern as given; an optional one-letter type such as :S may
        ' follow the length.
        Dim m = System.Text.RegularExpressions.Regex.Match(registro, "(?i)<\s*" & nombre & "\s*:\s*(\d+)(?::[A-Z])?\s*>")
        If Not m.Success Then Return ""
        ' The length counts characters, so "<CALL:4>EA1AB" yields "EA1A".
        Dim longitud As Integer = CInt(m.Groups(1).Value)
        Dim inicio As Integer = m.Index + m.Length
        ' A declared length that runs past the end of the record returns an empty string rather
        ' than throwing.
        If inicio + longitud > registro.Length Then Return ""
        Return registro.Substring(inicio, longitud)
    End Function
End Module

''' <summary>
''' Cola de QSOs pendientes de subir, un fichero por servicio en Mis Documentos
''' (p.ej. Seldetec_pendientes_lotw.adi). Solo guarda el registro ADIF.
''' </summary>
Public Module ColaPendientes
    ''' <summary>
    ''' Serialises file access between threads of this process only.
    ''' </summary>
    Private ReadOnly Candado As New Object

    ''' <summary>Ruta del fichero de pendientes de un servicio (p.ej. "lotw").</summary>
    Public Function Ruta(servicio As String) As String
        Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal),
            "Seldetec_pendientes_" & servicio & ".adi")
    End Function

    Public Sub Agregar(servicio As String, registro As String)
        SyncLock Candado
            Dim ruta As String = ColaPendientes.Ruta(servicio)
            ' The header is written once, only when the file is first created.
            If Not IO.File.Exists(ruta) Then
                IO.File.WriteAllText(ruta, Adif.Encabezado(), New System.Text.UTF8Encoding(False))
            End If
            IO.File.AppendAllText(ruta, registro & vbCrLf, New System.Text.UTF8Encoding(False))
        End SyncLock
    End Sub

    Public Function Leer(servicio As String) As List(Of String)
        SyncLock Candado
            Dim ruta As String = ColaPendientes.Ruta(servicio)
            If Not IO.File.Exists(ruta) Then Return New List(Of String)
            Return Adif.Registros(IO.File.ReadAllText(ruta, System.Text.Encoding.UTF8))
        End SyncLock
    End Function

    Public Sub Reescribir(servicio As String, registros As List(Of String))
        SyncLock Candado
            Dim ruta As String = ColaPendientes.Ruta(servicio)
            ' An empty list deletes the file, so Cantidad then reports zero.
            If registros.Count = 0 Then
                If IO.File.Exists(ruta) Then IO.File.Delete(ruta)
                Return
            End If
            Dim sb As New System.Text.StringBuilder(Adif.Encabezado())
            For Each r As String In registros
                sb.AppendLine(r)
            Next
            IO.File.WriteAllText(ruta, sb.ToString(), New System.Text.UTF8Encoding(False))
        End SyncLock
    End Sub

    Public Function Cantidad(servicio As String) As Integer
        ' Reads and parses the whole file on every call.
        Return Leer(servicio).Count
    End Function
End Module

End Namespace
