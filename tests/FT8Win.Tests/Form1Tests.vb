Imports System.IO
Imports NUnit.Framework

Namespace FT8Win.Tests
''' <summary>Las reglas de los mensajes y el QSO de FT8, por Form1 tal como lo crea el programa.</summary>
<TestFixture>
Public Class Form1Tests
    ''' <summary>
    ''' Gives the tests access to the form's fields and methods by name through Campo and Llamar.
    ''' </summary>
    Private f As Formulario

    <SetUp>
    Public Sub Crear()
        ' The ADIF log in the Personal folder is deleted before each test so the logging test
        ' counts only its own record.
        If File.Exists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Seldetec_log.adi")) Then
            File.Delete(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Seldetec_log.adi"))
        End If
        f = New Formulario()
        f.Campo("miCallValor") = "EA1XYZ"
        f.Campo("miGridValor") = "IN71"
    End Sub

    <TearDown>
    Public Sub Cerrar()
        f.Dispose()
    End Sub

    Private Function Ciclo(ParamArray textos() As String) As List(Of Decodificado)
        ' Every line gets SNR −12 at 1200 Hz. Ciclo is the number of 15 s periods since the Unix
        ' epoch, so 1500 s gives 100.
        Return textos.Select(Function(t) New Decodificado With {.Texto = t, .Snr = -12, .Freq = 1200, .Hora = Date.UtcNow,
                                                                .Ciclo = CLng(Math.Floor((Date.UtcNow - New Date(1970, 1, 1)).TotalSeconds / 15))}).ToList()
    End Function

    Private Function Plan() As String
        ' Nothing when no transmission is planned.
        Dim p = f.Campo("planActual")
        Return If(p Is Nothing, Nothing, CStr(p.Texto))
    End Function

    <Test>
    Public Sub ReglasDeLosMensajes()
        ' The result keeps our call, the other station's call without brackets, and the part of
        ' the semicolon message addressed to us: RR73 here, −07 in the next line.
        Assert.That(f.Llamar("Tokens", "EA1XYZ RR73; K1ABC <DL2AB> -07"), [Is].EqualTo({"EA1XYZ", "DL2AB", "RR73"}))
        Assert.That(f.Llamar("Tokens", "K1ABC RR73; EA1XYZ DL2AB -07"), [Is].EqualTo({"EA1XYZ", "DL2AB", "-07"}))
        Assert.That(f.Llamar("EsGrid", "IN71"), [Is].True)
        Assert.That(f.Llamar("EsGrid", "RR73"), [Is].False)
        Assert.That(f.Llamar("EsReporte", "-07"), [Is].True)
        Assert.That(f.Llamar("EsReporte", "R-07"), [Is].False)
        ' A "DX" after CQ is skipped when finding the caller.
        Assert.That(f.Llamar("LlamadorDeCQ", New Object() {New String() {"CQ", "DX", "K1ABC", "FN42"}}), [Is].EqualTo("K1ABC"))
        Assert.That(f.Llamar("LlamadorDeCQ", New Object() {New String() {"CQ", "K1ABC", "FN42"}}), [Is].EqualTo("K1ABC"))
        ' Reports are clamped at −30 and written with a sign and two digits.
        Assert.That(f.Llamar("FormatoReporte", -35), [Is].EqualTo("-30"))
        Assert.That(f.Llamar("FormatoReporte", 5), [Is].EqualTo("+05"))
        Assert.That(f.Llamar("Banda", 14.074), [Is].EqualTo("20m"))
        ' A frequency outside the known bands gives no band.
        Assert.That(f.Llamar("Banda", 14.5), [Is].EqualTo(""))
        Assert.That(f.Llamar("Campo", "CALL", "K1ABC"), [Is].EqualTo("<CALL:5>K1ABC "))
        ' An empty value gives no ADIF field at all.
        Assert.That(f.Llamar("Campo", "GRIDSQUARE", ""), [Is].EqualTo(""))
    End Sub

    <Test>
    Public Sub UnCicloConUnaLlamadaSeContestaConSuReporte()
        Assert.That(f.Llamar("PrepararTx", "CQ EA1XYZ IN71", False), [Is].True)
        f.Campo("txArmado") = True
        ' El CQ de otra estacion, o una llamada entre otras dos, no contesta al nuestro: el CQ sigue.
        f.Llamar("PresentarResultados", Ciclo("CQ DL2AB JO62", "K1ABC F5ABC JN18"), 0L, False)
        ' Neither another station's CQ nor a call between two others replaces our CQ.
        Assert.That(Plan(), [Is].EqualTo("CQ EA1XYZ IN71"))
        f.Llamar("PresentarResultados", Ciclo("CQ DL2AB JO62", "EA1XYZ K1ABC FN42"), 0L, False)
        ' The −12 in the reply is the SNR of K1ABC's line from Ciclo.
        Assert.That(Plan(), [Is].EqualTo("K1ABC EA1XYZ -12"))
        Dim lista = CType(f.Campo("lstMensajes"), ListBox)
        Dim decodificados = lista.Items.OfType(Of Decodificado)().ToList()
        ' The list keeps the lines from both cycles, so DL2AB appears twice. F5ABC is the sender
        ' of "K1ABC F5ABC".
        Assert.That(decodificados.Select(Function(d) d.Emisor), [Is].EqualTo({"DL2AB", "F5ABC", "DL2AB", "K1ABC"}))
        Assert.That(decodificados(0).Pais, [Is].EqualTo("Germany"))
        ' Otra estacion llama con su reporte: el nuestro es el de su senal, no el que se dio a K1ABC.
        Dim otro = Ciclo("EA1XYZ F5ABC -05")
        ' With SNR −3 the reply is R−03, marked R because F5ABC already sent us a report.
        otro(0).Snr = -3
        f.Llamar("PresentarResultados", otro, 0L, False)
        Assert.That(Plan(), [Is].EqualTo("F5ABC EA1XYZ R-03"))
    End Sub

    <Test>
    Public Sub ElQsoQueLlegaARR73SeAnotaUnaVez()
        f.Campo("txArmado") = True
        f.Llamar("PresentarResultados", Ciclo("EA1XYZ K1ABC FN42"), 0L, False)
        f.Llamar("PresentarResultados", Ciclo("EA1XYZ K1ABC R-05"), 0L, False)
        ' Receiving their R-report moves the plan to RR73.
        Assert.That(Plan(), [Is].EqualTo("K1ABC EA1XYZ RR73"))
        f.Campo("txArmado") = True
        f.Llamar("PresentarResultados", Ciclo("EA1XYZ K1ABC 73"), 0L, False)
        Dim log = File.ReadAllText(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Seldetec_log.adi"))
        Dim registros = Adif.Registros(log)
        ' Only one record is written for the QSO, with the report from R−05 and the grid from the
        ' first call.
        Assert.That(registros.Count, [Is].EqualTo(1))
        Assert.That(Adif.Campo(registros(0), "CALL"), [Is].EqualTo("K1ABC"))
        Assert.That(Adif.Campo(registros(0), "RST_RCVD"), [Is].EqualTo("-05"))
        Assert.That(Adif.Campo(registros(0), "GRIDSQUARE"), [Is].EqualTo("FN42"))
    End Sub

    <Test>
    Public Sub ConColaAlSalirElRR73SeContestaAlQueEspera()
        ' With the queue on, F5ABC's call waits while DL2AB's QSO goes on.
        CType(f.Campo("chkCola"), CheckBox).Checked = True
        f.Campo("txArmado") = True
        f.Llamar("PresentarResultados", Ciclo("EA1XYZ DL2AB JO62", "EA1XYZ F5ABC JN18"), 0L, False)
        f.Llamar("PresentarResultados", Ciclo("EA1XYZ DL2AB R-10"), 0L, False)
        Assert.That(Plan(), [Is].EqualTo("DL2AB EA1XYZ RR73"))
        ' El RR73 sale en un ciclo de 1 s que empieza en el proximo segundo.
        f.Llamar("TransmitirCiclo", CLng(Math.Ceiling((Date.UtcNow - New Date(1970, 1, 1)).TotalSeconds)), 1.0, 0)
        Application.DoEvents()
        Assert.That(Plan(), [Is].EqualTo("F5ABC EA1XYZ -12"))
        Assert.That(f.Campo("txArmado"), [Is].True)
    End Sub
End Class
End Namespace
