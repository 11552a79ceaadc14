Imports NUnit.Framework

Namespace FT8Win.Tests
''' <summary>Los registros ADIF y la cola de pendientes de un servicio.</summary>
<TestFixture>
Public Class AdifTests
    <Test>
    Public Sub LosRegistrosYSusCampos()
        Dim texto = "cabecera <CALL:9>NO.ES.QSO <EOH>" & vbCrLf &
                   "<CALL:5>K1ABC <RST_SENT:3:S>-10 < eor >" & vbCrLf & "<CALL:5>EA1AB <GRIDSQUARE:12>IN71<EOR>" & vbCrLf & "<CALL:3>SIN"
        Dim registros = Adif.Registros(texto)
        Assert.That(registros.Count, [Is].EqualTo(2))
        Assert.That(registros(0), Does.EndWith("-10 <EOR>"))
        Assert.That(Adif.Campo(registros(0), "CALL"), [Is].EqualTo("K1ABC"))
        Assert.That(Adif.Campo(registros(0), "RST_SENT"), [Is].EqualTo("-10"))
        ' GRIDSQUARE declares 12 characters but only "IN71<EOR>" follows, so a field whose length
        ' runs past the record gives "" rather than a cut-down value.
        Assert.That(Adif.Campo(registros(1), "GRIDSQUARE"), [Is].EqualTo(""))
        Assert.That(Adif.Campo(registros(1), "BAND"), [Is].EqualTo(""))
        Assert.That(Adif.Registros("  ").Count, [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub LaColaSeAgregaLeeYReescribe()
        ' Empties the "prueba" queue first so that leftovers from an earlier run can't change the
        ' counts.
        ColaPendientes.Reescribir("prueba", New List(Of String))
        ColaPendientes.Agregar("prueba", "<CALL:5>K1ABC <EOR>")
        ColaPendientes.Agregar("prueba", "<CALL:5>EA1AB <EOR>")
        Assert.That(ColaPendientes.Leer("prueba"), [Is].EqualTo({"<CALL:5>K1ABC <EOR>", "<CALL:5>EA1AB <EOR>"}))
        ColaPendientes.Reescribir("prueba", New List(Of String) From {"<CALL:5>EA1AB <EOR>"})
        Assert.That(ColaPendientes.Cantidad("prueba"), [Is].EqualTo(1))
        ColaPendientes.Reescribir("prueba", New List(Of String))
        ' Rewriting with an empty list removes the queue file instead of leaving an empty one.
        Assert.That(IO.File.Exists(ColaPendientes.Ruta("prueba")), [Is].False)
    End Sub
End Class
End Namespace
