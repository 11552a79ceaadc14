Imports System.Net.Sockets

Namespace FT8Win

''' <summary>
''' Reportes a PSKReporter: junta las estaciones escuchadas y cada 5 minutos las manda en un
''' mensaje IPFIX por UDP (cada estacion una vez por intervalo), con el indicativo, el grid y el
''' programa de este receptor. El servidor (host y puerto) sale de la configuracion.
''' </summary>
Public Module PskReporter
    Public Property MiIndicativo As String = ""
    Public Property MiGrid As String = ""
    Public Property Software As String = ""

    ''' <summary>Resultado de cada envio, para la lista de mensajes.</summary>
    Public Event Informe(texto As String, correcto As Boolean)

    Private Const Intervalo As Integer = 5   ' minutos
    Private Const Empresa As UInteger = 30351UI   ' numero de empresa de PSKReporter en IPFIX
    Private Const PlantillaReceptor As UShort = &H9992US
    Private Const PlantillaEmisor As UShort = &H9993US

    Private Class Escucha
        Public Indicativo As String
        Public Grid As String
        Public FrecuenciaHz As Long
        Public Snr As Integer
        Public Modo As String
        Public Hora As Date
    End Class

    Private ReadOnly Candado As New Object
    Private ReadOnly pendientes As New Dictionary(Of String, Escucha)
    Private proximoEnvio As Date = Date.MinValue
    Private secuencia As UInteger = 0
    Private ReadOnly sesion As UInteger = CUInt(New Random().Next())

    ''' <summary>Anota una estacion escuchada; en un intervalo cuenta una sola vez (la ultima).</summary>
    Public Sub Agregar(indicativo As String, grid As String, frecuenciaHz As Long, snr As Integer, modo As String, hora As Date)
        If String.IsNullOrEmpty(indicativo) Then Return
        SyncLock Candado
            pendientes(indicativo) = New Escucha With {.Indicativo = indicativo, .Grid = If(grid, ""),
                .FrecuenciaHz = frecuenciaHz, .Snr = snr, .Modo = modo, .Hora = hora}
        End SyncLock
    End Sub

    ''' <summary>Llamada periodica: manda lo juntado cuando se cumple el intervalo.</summary>
    Public Sub Revisar()
        If proximoEnvio = Date.MinValue Then proximoEnvio = Date.UtcNow.AddMinutes(Intervalo)
        If Date.UtcNow < proximoEnvio Then Return
        proximoEnvio = Date.UtcNow.AddMinutes(Intervalo)
        Enviar()
    End Sub

    ''' <summary>Manda las estaciones juntadas y vacia la lista.</summary>
    Friend Sub Enviar()
        Dim lote As List(Of Escucha)
        SyncLock Candado
            lote = pendientes.Values.ToList()
            pendientes.Clear()
        End SyncLock
        If lote.Count = 0 Then Return
        Try
            Dim datos = ArmarInforme(lote)
            Using udp As New UdpClient()
                udp.Send(datos, datos.Length, My.Settings.PskServidor, My.Settings.PskPuerto)
            End Using
            RaiseEvent Informe(Idioma.Tr("Reportadas {0} estaciones como {1} ({2}):", lote.Count, MiIndicativo, MiGrid) & " " &
                               String.Join(" ", lote.Select(Function(e) e.Indicativo)), True)
        Catch ex As Exception
            RaiseEvent Informe(Idioma.Tr("No se pudo enviar a PSKReporter: {0}", ex.Message), False)
        End Try
    End Sub

    ''' <summary>Mensaje IPFIX: cabecera, plantillas, el registro del receptor y uno por estacion.</summary>
    Private Function ArmarInforme(lote As List(Of Escucha)) As Byte()
        Dim cuerpo As New List(Of Byte)
        ' Plantilla del receptor (conjunto de opciones 3): indicativo, grid y programa.
        cuerpo.AddRange(Conjunto(3, Plantilla(PlantillaReceptor, True, {2, 4, 8})))
        ' Plantilla de las estaciones: indicativo, frecuencia, SNR, modo, grid, fuente y hora.
        cuerpo.AddRange(Conjunto(2, Plantilla(PlantillaEmisor, False, {1, 5, 6, 10, 3, 11, 150})))
        Dim receptor As New List(Of Byte)
        receptor.AddRange(Texto(MiIndicativo)) : receptor.AddRange(Texto(MiGrid)) : receptor.AddRange(Texto(Software))
        cuerpo.AddRange(Conjunto(PlantillaReceptor, receptor))
        Dim emisores As New List(Of Byte)
        For Each e In lote
            emisores.AddRange(Texto(e.Indicativo))
            emisores.AddRange(Entero(CUInt(e.FrecuenciaHz), 4))
            emisores.Add(CByte(e.Snr And &HFF))
            emisores.AddRange(Texto(e.Modo))
            emisores.AddRange(Texto(e.Grid))
            emisores.Add(1)   ' fuente: decodificado automaticamente
            emisores.AddRange(Entero(CUInt((e.Hora.ToUniversalTime() - New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds), 4))
        Next
        cuerpo.AddRange(Conjunto(PlantillaEmisor, emisores))
        Dim mensaje As New List(Of Byte)
        mensaje.AddRange(Entero(10, 2))   ' version de IPFIX
        mensaje.AddRange(Entero(CUInt(16 + cuerpo.Count), 2))
        mensaje.AddRange(Entero(CUInt((Date.UtcNow - New Date(1970, 1, 1)).TotalSeconds), 4))
        secuencia += 1UI
        mensaje.AddRange(Entero(secuencia, 4))
        mensaje.AddRange(Entero(sesion, 4))
        mensaje.AddRange(cuerpo)
        Return mensaje.ToArray()
    End Function

    ' Campos de PSKReporter (con numero de empresa); el 150 (hora) es de IANA.
    Private Function Plantilla(id As UShort, opciones As Boolean, campos As Integer()) As List(Of Byte)
        Dim b As New List(Of Byte)
        b.AddRange(Entero(id, 2)) : b.AddRange(Entero(CUInt(campos.Length), 2))
        If opciones Then b.AddRange(Entero(0, 2))
        For Each c In campos
            Dim largo As UInteger = If(c = 5 OrElse c = 150, 4UI, If(c = 6 OrElse c = 11, 1UI, &HFFFFUI))
            If c = 150 Then
                b.AddRange(Entero(150, 2)) : b.AddRange(Entero(largo, 2))
            Else
                b.AddRange(Entero(CUInt(c) Or &H8000UI, 2)) : b.AddRange(Entero(largo, 2)) : b.AddRange(Entero(Empresa, 4))
            End If
        Next
        Return b
    End Function

    ' Un conjunto: id, largo y contenido, rellenado a multiplo de 4.
    Private Function Conjunto(id As UShort, contenido As List(Of Byte)) As List(Of Byte)
        Dim relleno = (4 - contenido.Count Mod 4) Mod 4
        Dim b As New List(Of Byte)
        b.AddRange(Entero(id, 2)) : b.AddRange(Entero(CUInt(4 + contenido.Count + relleno), 2))
        b.AddRange(contenido) : b.AddRange(New Byte(relleno - 1) {})
        Return b
    End Function

    ' Texto de largo variable: un byte de largo y el texto en UTF-8.
    Private Function Texto(s As String) As Byte()
        Dim bytes = Text.Encoding.UTF8.GetBytes(If(s, ""))
        If bytes.Length > 254 Then ReDim Preserve bytes(253)
        Return New Byte() {CByte(bytes.Length)}.Concat(bytes).ToArray()
    End Function

    ' Entero sin signo en orden de red.
    Private Function Entero(valor As UInteger, bytes As Integer) As Byte()
        Dim r(bytes - 1) As Byte
        For i = 0 To bytes - 1
            r(bytes - 1 - i) = CByte((valor >> (8 * i)) And &HFFUI)
        Next
        Return r
    End Function
End Module

End Namespace
