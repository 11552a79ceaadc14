Imports System.IO
Imports NUnit.Framework

Namespace FT8Win.Tests
''' <summary>El pais de un indicativo (cty.dat junto al programa) y la novedad de lo trabajado.</summary>
<TestFixture>
Public Class PaisesTests
    <OneTimeSetUp>
    Public Sub Cargar()
        ' Fails the whole fixture early if cty.dat is not found next to the program.
        Assert.That(Paises.BuscarArchivo(), Does.EndWith("cty.dat"))
    End Sub

    <Test>
    Public Sub ElPaisSaleDelPrefijoMasLargoOExacto()
        ' EA8 beats EA as the longer prefix. A /W suffix places VE3ZZZ in the United States. A
        ' prefix before the slash decides the country, /P is ignored, and an unknown or empty call
        ' gives an empty result.
        Assert.That(Paises.Buscar("EA1XYZ"), [Is].EqualTo("Spain"))
        Assert.That(Paises.Buscar("EA8ABC"), [Is].EqualTo("Canary Islands"))
        Assert.That(Paises.Buscar("TI9A"), [Is].EqualTo("Cocos Island"))
        Assert.That(Paises.Buscar("VE3ZZZ/W"), [Is].EqualTo("United States"))
        Assert.That(Paises.Buscar("EA8/DL1ABC"), [Is].EqualTo("Canary Islands"))
        Assert.That(Paises.Buscar("DL1ABC/P"), [Is].EqualTo("Germany"))
        Assert.That(Paises.Buscar("Q1Q"), [Is].EqualTo(""))
        Assert.That(Paises.Buscar(""), [Is].EqualTo(""))
    End Sub

    <Test>
    Public Sub ElLogAdifDaLosQsosYSusPaises()
        Dim ruta = Path.GetTempFileName()
        ' Tags are case-insensitive. Calls are upper-cased, bands lower-cased, and a six-character
        ' grid is cut to four. The last record, which has no <EOR>, is not returned.
        File.WriteAllText(ruta, Adif.Encabezado() &
            "<CALL:5>K1ABC <BAND:3>20M <GRIDSQUARE:6>FN42aa <EOR>" & vbCrLf &
            "<call:6>dl2abc <band:3>40m <COUNTRY:7>Germany <eor>" & vbCrLf & "<CALL:4>JA1A")
        Dim qsos = Paises.LeerLog(ruta)
        ' Pais comes only from COUNTRY in the file, so K1ABC's is empty.
        Assert.That(qsos.Select(Function(q) q.Emisor & " " & q.Banda & " " & q.Grid & " " & q.Pais),
                    [Is].EqualTo({"K1ABC 20m FN42 ", "DL2ABC 40m  Germany"}))
        ' The two complete records are expected to give two countries.
        Assert.That(Paises.ContarPaises(ruta), [Is].EqualTo(2))
        ' A missing file gives an empty list rather than an exception.
        Assert.That(Paises.LeerLog(ruta & ".no").Count, [Is].EqualTo(0))
        File.Delete(ruta)
    End Sub

    <Test>
    Public Sub LaNovedadVaDeMayorAMenor()
        ' Trabajados is shared state. Agregar changes what every later Evaluar sees.
        Trabajados.Agregar("K1ABC", "20m", "FN42")
        ' Evaluar returns the highest novelty that applies. An unworked country ranks first, then
        ' a worked country on a new band, then a new grid, then a new call. A worked call on a
        ' worked band gives Ninguna.
        Assert.That(Trabajados.Evaluar("JA1AA", "20m", "PM95", "Japan"), [Is].EqualTo(Novedad.NuevoPais))
        Assert.That(Trabajados.Evaluar("W2XYZ", "40m", "FN31", "United States"), [Is].EqualTo(Novedad.NuevoPaisBanda))
        Assert.That(Trabajados.Evaluar("W2XYZ", "20m", "FN31", "United States"), [Is].EqualTo(Novedad.NuevoGrid))
        Assert.That(Trabajados.Evaluar("W2XYZ", "20m", "FN42", "United States"), [Is].EqualTo(Novedad.NuevoIndicativo))
        Assert.That(Trabajados.Evaluar("K1ABC", "20m", "", "United States"), [Is].EqualTo(Novedad.Ninguna))
        Trabajados.Agregar("K1ABC", "40m", "")
        ' K1ABC is worked, but never on 15m, so the result is OtraBanda.
        Assert.That(Trabajados.Evaluar("K1ABC", "15m", "", ""), [Is].EqualTo(Novedad.OtraBanda))
        ' The lookup ignores case.
        Assert.That(Trabajados.EstaTrabajado("k1abc"), [Is].True)
    End Sub
End Class
End Namespace
