Imports System.IO
Imports NUnit.Framework

Namespace FT8Win.Tests

''' <summary>
''' ServiciosLog contra los stand-ins de stubs/servicios: servidor_log.py (QRZ y eQSL), arrancado por
''' el fixture en un puerto libre de 127.0.0.1, y el script tqsl (LoTW).
''' </summary>
<TestFixture, NonParallelizable>
Public Class ServiciosLogTests
    ''' <summary>
    ''' The local server is started with this key, and the tests expect any other key to be refused.
    ''' </summary>
    Private Const Key As String = "KEY-PRUEBA"
    Private servidor As Process
    Private datos As String
    Private tqsl As String
    Private puerto As Integer

    Private Shared Function PuertoLibre() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    <OneTimeSetUp>
    Public Sub Arrancar()
        Dim raiz = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test binaries until a folder holding stubs/servicios is found.
        ' Reaching the root fails the fixture.
        Do Until Directory.Exists(Path.Combine(raiz, "stubs", "servicios"))
            raiz = Path.GetDirectoryName(raiz)
            If raiz Is Nothing Then Assert.Fail("stubs/servicios no encontrado")
        Loop
        tqsl = Path.Combine(raiz, "stubs", "servicios", "tqsl")
        ' A unique temporary folder holds the server data and the tqsl folder. Parar deletes it.
        datos = Path.Combine(Path.GetTempPath(), "serv_pruebas_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(datos)
        ' Processes started from this one inherit this environment variable.
        Environment.SetEnvironmentVariable("TQSL_DIR", Path.Combine(datos, "tqsl"))
        puerto = PuertoLibre()
        ' Starts python3 with the port and credentials. Paths are quoted so spaces survive.
        servidor = Process.Start(New ProcessStartInfo("python3",
            $"""{Path.Combine(raiz, "stubs", "servicios", "servidor_log.py")}"" {puerto} --qrz-key {Key} --eqsl-usuario N0CALL --eqsl-clave secreta --datos ""{datos}""") With
            {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        ' Without this wait, the first request could reach a port that is not open yet.
        servidor.StandardOutput.ReadLine()   ' la línea de arranque: ya escucha
        ' Reads stderr in the background so a full error pipe cannot stall the server.
        servidor.BeginErrorReadLine()
        ' Every QRZ and eQSL call in this fixture reaches the local server through these settings.
        My.Settings.QrzUrl = $"http://127.0.0.1:{puerto}/api"
        My.Settings.EqslUrl = $"http://127.0.0.1:{puerto}/qslcard/ImportADIF.cfm"
    End Sub

    <OneTimeTearDown>
    Public Sub Parar()
        ' Kills the server only if it was started and is still running. Delete removes all test
        ' data recursively.
        If servidor IsNot Nothing AndAlso Not servidor.HasExited Then servidor.Kill()
        Directory.Delete(datos, True)
    End Sub

    Private Shared Function Qso(indicativo As String, Optional fecha As String = "20240105") As String
        ' Builds one ADIF record, with the CALL length taken from the call; for example, EA1QRZ
        ' gives <CALL:6>.
        Return $"<CALL:{indicativo.Length}>{indicativo} <QSO_DATE:8>{fecha} <TIME_ON:6>101500 <BAND:3>20m <MODE:3>FT8 <EOR>"
    End Function

    <Test>
    Public Async Function Qrz_SubeYLuegoEsDuplicado() As Task
        ' The total is read first because the server keeps its data for all tests in the fixture.
        Dim antes = (Await ServiciosLog.QrzEstadoAsync(Key)).Total
        Dim pendientes As New List(Of String)
        Dim r = Await ServiciosLog.QrzSubirVariosAsync(Key, New List(Of String) From {Qso("EA1QRZ")}, Nothing, pendientes)
        Assert.That(r.Estado, [Is].EqualTo(EstadoSubida.Subido))
        Assert.That((Await ServiciosLog.QrzEstadoAsync(Key)).Total, [Is].EqualTo(antes + 1))
        ' Sending the same record again gives a duplicate that is not retried, and nothing stays
        ' pending.
        r = Await ServiciosLog.QrzSubirVariosAsync(Key, New List(Of String) From {Qso("EA1QRZ")}, Nothing, pendientes)
        Assert.That(r.Estado, [Is].EqualTo(EstadoSubida.Duplicado))
        Assert.That(r.Reintentar, [Is].False)
        Assert.That(pendientes, [Is].Empty)
    End Function

    <Test>
    Public Async Function Qrz_KeyIncorrecta_DejaTodoPendiente() As Task
        Dim pendientes As New List(Of String)
        ' A wrong key rejects the batch, so both records remain pending.
        Dim r = Await ServiciosLog.QrzSubirVariosAsync("OTRA", New List(Of String) From {Qso("EA2QRZ"), Qso("EA3QRZ")}, Nothing, pendientes)
        Assert.That(r.Estado, [Is].EqualTo(EstadoSubida.ErrorAutorizacion))
        Assert.That(pendientes.Count, [Is].EqualTo(2))
    End Function

    <Test>
    Public Async Function Qrz_SinServidor_ErrorDeRedReintentable() As Task
        Dim url = My.Settings.QrzUrl
        ' Nothing listens on this port, so the connection fails. Finally restores the URL so later
        ' tests still reach the server.
        My.Settings.QrzUrl = $"http://127.0.0.1:{PuertoLibre()}/api"
        Try
            Dim pendientes As New List(Of String)
            Dim r = Await ServiciosLog.QrzSubirVariosAsync(Key, New List(Of String) From {Qso("EA4QRZ")}, Nothing, pendientes)
            Assert.That(r.Estado, [Is].EqualTo(EstadoSubida.ErrorRed))
            Assert.That(r.Reintentar, [Is].True)
            ' The failed record comes back unchanged for a later retry.
            Assert.That(pendientes, [Is].EqualTo({Qso("EA4QRZ")}))
        Finally
            My.Settings.QrzUrl = url
        End Try
    End Function

    <Test>
    Public Async Function Cola_TrasSubidaParcial_SoloQuedaLoQueFallo() As Task
        ' A unique queue name keeps the file apart from other runs. Finally removes the file.
        Dim servicio = "prueba_" & Guid.NewGuid().ToString("N")
        Dim invalido = "<CALL:5>EA5QRZ <TIME_ON:6>101500 <BAND:3>20m <MODE:3>FT8 <EOR>"   ' sin QSO_DATE
        Try
            ' Uploads EA6QRZ first so it comes back as a duplicate. No pending list is needed
            ' here.
            Await ServiciosLog.QrzSubirVariosAsync(Key, New List(Of String) From {Qso("EA6QRZ")}, Nothing, Nothing)
            For Each r In {Qso("EA6QRZ"), Qso("EA7QRZ"), invalido}
                ColaPendientes.Agregar(servicio, r)
            Next
            Dim siguen As New List(Of String)
            ' The queue is read, uploaded and rewritten with only what is left. EA6QRZ is a
            ' duplicate and EA7QRZ is uploaded. The record without QSO_DATE is an error and stays
            ' queued.
            Dim res = Await ServiciosLog.QrzSubirVariosAsync(Key, ColaPendientes.Leer(servicio), Nothing, siguen)
            ColaPendientes.Reescribir(servicio, siguen)
            Assert.That({res.Subidos, res.Duplicados, res.Errores}, [Is].EqualTo({1, 1, 1}))
            Assert.That(ColaPendientes.Leer(servicio), [Is].EqualTo({invalido}))
        Finally
            File.Delete(ColaPendientes.Ruta(servicio))
        End Try
    End Function

    <Test>
    Public Async Function Eqsl_SubeDuplicadoYClaveIncorrecta() As Task
        ' Two new records give Subidos = 2.
        Dim r = Await ServiciosLog.EqslSubirAsync("N0CALL", "secreta", New List(Of String) From {Qso("EA1EQ"), Qso("EA2EQ")})
        Assert.That(r.Estado, [Is].EqualTo(EstadoSubida.Subido))
        Assert.That(r.Subidos, [Is].EqualTo(2))
        ' The server still holds EA1EQ from the previous call, so the result is a duplicate.
        r = Await ServiciosLog.EqslSubirAsync("N0CALL", "secreta", New List(Of String) From {Qso("EA1EQ")})
        Assert.That(r.Estado, [Is].EqualTo(EstadoSubida.Duplicado))
        r = Await ServiciosLog.EqslSubirAsync("N0CALL", "mala", New List(Of String) From {Qso("EA3EQ")})
        Assert.That(r.Estado, [Is].EqualTo(EstadoSubida.ErrorAutorizacion))
    End Function

    <Test>
    Public Async Function Lotw_CodigosDeTqsl() As Task
        ' The first signing of EA1LW is accepted.
        Dim r = Await ServiciosLog.LotwSubirAsync(tqsl, "Casa", "", "", New List(Of String) From {Qso("EA1LW")})
        Assert.That(r.Estado, [Is].EqualTo(EstadoSubida.Subido))
        ' 9: uno nuevo y uno ya firmado; 8: solo el que cae fuera del rango de fechas.
        r = Await ServiciosLog.LotwSubirAsync(tqsl, "Casa", "", "", New List(Of String) From {Qso("EA1LW"), Qso("EA2LW")})
        Assert.That(r.Estado, [Is].EqualTo(EstadoSubida.Subido))
        Assert.That(r.Duplicados, [Is].EqualTo(1))
        ' A start date later than the record's date puts it out of range, which is reported as
        ' Duplicado.
        r = Await ServiciosLog.LotwSubirAsync(tqsl, "Casa", "2024-02-01", "", New List(Of String) From {Qso("EA3LW")})
        Assert.That(r.Estado, [Is].EqualTo(EstadoSubida.Duplicado))
        ' ResultadoTqsl is checked directly with exit codes: 11 maps to a network error and 2 to
        ' an authorization error.
        Assert.That(ServiciosLog.ResultadoTqsl(11, 1, "").Estado, [Is].EqualTo(EstadoSubida.ErrorRed))
        Assert.That(ServiciosLog.ResultadoTqsl(2, 1, "").Estado, [Is].EqualTo(EstadoSubida.ErrorAutorizacion))
    End Function
End Class

End Namespace
