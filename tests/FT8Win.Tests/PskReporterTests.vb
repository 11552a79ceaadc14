Imports System.Net
Imports System.Net.Sockets
Imports NUnit.Framework

Namespace FT8Win.Tests
''' <summary>El informe IPFIX a PSKReporter, contra un receptor UDP en esta maquina.</summary>
<TestFixture>
Public Class PskReporterTests
    ''' <summary>
    ''' Collects each Informe line, prefixed "ok" or "mal". The list is shared by both tests.
    ''' </summary>
    Private informes As New List(Of String)

    <OneTimeSetUp>
    Public Sub Escuchar()
        ' The handler is registered once for the whole fixture.
        AddHandler PskReporter.Informe, Sub(t, ok) informes.Add(If(ok, "ok ", "mal ") & t)
        PskReporter.MiIndicativo = "EA1XYZ" : PskReporter.MiGrid = "IN71" : PskReporter.Software = "Prueba 1"
    End Sub

    ' Lee los registros de datos del mensaje con sus plantillas: cada uno como lista de valores.
    Private Shared Function Leer(d As Byte()) As Dictionary(Of Integer, List(Of List(Of Object)))
        ' Reads a big-endian 16-bit value at byte i.
        Dim u16 = Function(i As Integer) d(i) * 256 + d(i + 1)
        Dim plantillas As New Dictionary(Of Integer, List(Of Integer()))
        Dim datos As New Dictionary(Of Integer, List(Of List(Of Object)))
        ' This is the IPFIX message header: version 10, and a total length equal to the datagram.
        ' Sets start after the 16-byte header.
        Assert.That(u16(0), [Is].EqualTo(10))
        Assert.That(u16(2), [Is].EqualTo(d.Length))
        Dim p = 16
        Do While p < d.Length
            ' Each set starts with its id and length. fin is where the next set begins.
            Dim id = u16(p), fin = p + u16(p + 2), q = p + 4
            ' Sets 2 and 3 carry templates. Set 3 has an extra scope count, so its record header
            ' is 6 bytes. Only the template id at p+4 is stored.
            If id = 2 OrElse id = 3 Then
                Dim campos As New List(Of Integer())
                Dim n = u16(q + 2) : q += If(id = 3, 6, 4)
                For k = 1 To n
                    ' A high bit in a field id means a 4-byte enterprise number follows, so the
                    ' specifier takes 8 bytes. Each stored pair is the field id and its length.
                    campos.Add({u16(q) And &H7FFF, u16(q + 2)}) : q += If((u16(q) And &H8000) <> 0, 8, 4)
                Next
                plantillas(u16(p + 4)) = campos
            Else
                datos(id) = New List(Of List(Of Object))
                ' Records are read while at least 4 bytes remain, so shorter trailing padding is
                ' skipped.
                Do While fin - q >= 4
                    Dim r As New List(Of Object)
                    For Each c In plantillas(id)
                        ' A length of 0xFFFF marks a variable field with a one-byte length prefix,
                        ' which is decoded as UTF-8. Fixed fields are read as big-endian integers;
                        ' for example, bytes 00 FD give 253.
                        Dim largo = If(c(1) = &HFFFF, CInt(d(q)), c(1))
                        If c(1) = &HFFFF Then q += 1
                        r.Add(If(c(1) = &HFFFF, CObj(Text.Encoding.UTF8.GetString(d, q, largo)),
                                 CObj(Enumerable.Range(0, largo).Aggregate(0L, Function(a, k) a * 256 + d(q + k)))))
                        q += largo
                    Next
                    datos(id).Add(r)
                Loop
            End If
            p = fin
        Loop
        Return datos
    End Function

    <Test>
    Public Sub ElInformeLlevaElReceptorYCadaEstacionUnaVez()
        Using receptor As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            My.Settings.PskServidor = "127.0.0.1"
            ' The report goes to a UDP socket bound to a free loopback port.
            My.Settings.PskPuerto = CType(receptor.Client.LocalEndPoint, IPEndPoint).Port
            Dim hora = New Date(2026, 1, 2, 3, 4, 5, DateTimeKind.Utc)
            PskReporter.Agregar("K1ABC", "FN42", 14075500, -5, "FT8", hora)
            PskReporter.Agregar("DL2AB", "JO62", 14074800, -21, "FT8", hora)
            ' K1ABC is added twice. Only one record per station is expected, and it carries the
            ' later spot's values.
            PskReporter.Agregar("K1ABC", "FN42", 14075510, -3, "FT8", hora)
            PskReporter.Enviar()
            ' Receive waits at most 5 seconds, then throws instead of hanging.
            receptor.Client.ReceiveTimeout = 5000
            Dim datos = Leer(receptor.Receive(Nothing))
            Assert.That(datos(&H9992)(0), [Is].EqualTo({"EA1XYZ", "IN71", "Prueba 1"}))
            Assert.That(datos(&H9993).Count, [Is].EqualTo(2))
            ' 253 is an SNR of −3 as an unsigned byte (256 − 3). The last value is hora in Unix
            ' seconds.
            Assert.That(datos(&H9993)(0), [Is].EqualTo(New Object() {"K1ABC", 14075510L, 253L, "FT8", "FN42", 1L, 1767323045L}))
            ' The log line counts the two stations and names them.
            Assert.That(informes.Last(), Does.StartWith("ok ").And.Contain("2").And.Contain("DL2AB"))
            ' Lo ya enviado no se repite en el siguiente intervalo.
            informes.Clear()
            PskReporter.Enviar()
            Assert.That(informes, [Is].Empty)
        End Using
    End Sub

    <Test>
    Public Sub UnServidorInalcanzableDaLaLineaDeError()
        ' A .invalid host name never resolves, so sending fails and a "mal" line is logged.
        My.Settings.PskServidor = "servidor.invalid"
        PskReporter.Agregar("K1ABC", "FN42", 14075500, -5, "FT8", Date.UtcNow)
        PskReporter.Enviar()
        Assert.That(informes.Last(), Does.StartWith("mal ").And.Contain("PSKReporter"))
    End Sub
End Class
End Namespace
