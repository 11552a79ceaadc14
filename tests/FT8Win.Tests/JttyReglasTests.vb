Imports NUnit.Framework

Namespace FT8Win.Tests
''' <summary>Las reglas del modo JTTY en Form1: macros, quien emite y la cola de los que llaman.</summary>
<TestFixture>
Public Class JttyReglasTests
    ''' <summary>
    ''' A new form is created for each test, so the queue and QSO fields never carry over between
    ''' tests.
    ''' </summary>
    Private f As Formulario

    <SetUp>
    Public Sub Crear()
        f = New Formulario()
        f.Campo("miCallValor") = "EA1XYZ"
        f.Campo("miGridValor") = "IN71"
        ' Every test runs with mode index 2 selected in the combo.
        CType(f.Campo("cmbModo"), ComboBox).SelectedIndex = 2
    End Sub

    <TearDown>
    Public Sub Cerrar()
        f.Dispose()
    End Sub

    <Test>
    Public Sub LasMacrosSeExpanden()
        f.Campo("dxCall") = "DL2AB"
        CType(f.Campo("numSerie"), NumericUpDown).Value = 7
        f.Campo("intercambioJtty") = "599 %N %G"
        ' Traced: %H gives the DX call and %E the exchange. Inside the exchange, %N is the serial
        ' padded to three digits (7 → 007) and %G is my grid. %L adds nothing here, and the double
        ' space collapses to one.
        Assert.That(f.Llamar("ExpandirMacro", "%H  %E%L"), [Is].EqualTo("DL2AB 599 007 IN71"))
        Assert.That(f.Llamar("ExpandirMacro", "%H TU 73 %M%L"), [Is].EqualTo("DL2AB TU 73 EA1XYZ"))
        CType(f.Campo("colaJtty"), List(Of String)).Add("K1ABC")
        ' %Q takes the caller waiting in the queue, K1ABC.
        Assert.That(f.Llamar("ExpandirMacro", "TU NOW %Q %E"), [Is].EqualTo("TU NOW K1ABC 599 007 IN71"))
    End Sub

    <Test>
    Public Sub ElEmisorSaleDelDeDelCqODeMiIndicativo()
        ' Without the flag, the sender comes only from a "DE call" or from a CQ. With True, a bare
        ' call other than my own also counts, while my own call alone gives an empty result.
        Assert.That(f.Llamar("EmisorJtty", "EA1XYZ DE DL2AB K", False), [Is].EqualTo("DL2AB"))
        Assert.That(f.Llamar("EmisorJtty", "CQ CQ K1ABC K1ABC K", False), [Is].EqualTo("K1ABC"))
        Assert.That(f.Llamar("EmisorJtty", "599 K1ABC TU", False), [Is].EqualTo(""))
        Assert.That(f.Llamar("EmisorJtty", "599 K1ABC TU", True), [Is].EqualTo("K1ABC"))
        Assert.That(f.Llamar("EmisorJtty", "EA1XYZ", True), [Is].EqualTo(""))
    End Sub

    <Test>
    Public Sub ElPrimeroQueLlamaEsElQsoYLosDemasVanALaCola()
        ' Builds decoded JTTY lines whose sender is found by the same rule under test.
        Dim llamada = Function(t As String) New Decodificado With {.EsJtty = True, .Texto = t, .Freq = 1500, .Hora = Date.UtcNow,
                                                                  .Emisor = CStr(f.Llamar("EmisorJtty", t, False))}
        ' The first station to call becomes the DX. A second station is queued once even though it
        ' calls twice. The DX's next line supplies the report and grid.
        f.Llamar("RevisarLlamadaJtty", llamada("EA1XYZ DE DL2AB DL2AB K"), "20m")
        f.Llamar("RevisarLlamadaJtty", llamada("EA1XYZ DE K1ABC K1ABC K"), "20m")
        f.Llamar("RevisarLlamadaJtty", llamada("EA1XYZ DE K1ABC K1ABC K"), "20m")
        f.Llamar("RevisarLlamadaJtty", llamada("EA1XYZ DE DL2AB 599 JO62 K"), "20m")
        ' El grid de una tercera estacion no entra en el QSO.
        f.Llamar("RevisarLlamadaJtty", llamada("CQ K1ABC K1ABC FN42 K"), "20m")
        Assert.That(f.Campo("dxCall"), [Is].EqualTo("DL2AB"))
        Assert.That(f.Campo("colaJtty"), [Is].EqualTo({"K1ABC"}))
        Assert.That(f.Campo("reporteRecibido"), [Is].EqualTo("599"))
        Assert.That(f.Campo("dxGrid"), [Is].EqualTo("JO62"))
    End Sub
End Class
End Namespace
