Imports NUnit.Framework

Namespace FT8Win.Tests

<TestFixture>
Public Class JttyMotorTests
    ' Texto -> audio -> texto con el ruido de ProbarJtty, en tandas de 1200 muestras y 10 Hz
    ' por encima de la frecuencia de recepcion: el mensaje crece y llega completo.
    <Test>
    Public Sub IdaYVueltaConRuidoEnTandas()
        Dim motor As New JttyMotor()
        Dim mostrado As String = ""
        ' Transmitir returns the waveform, and through mostrado it gives back the text as sent,
        ' which is upper-cased here.
        Dim onda = motor.Transmitir("cq test ea1xyz k", 1510, mostrado)
        Assert.That(mostrado, [Is].EqualTo("CQ TEST EA1XYZ K"))
        ' The same motor is reset and then used to receive. Its receive frequency is 10 Hz below
        ' the 1510 Hz used for transmitting.
        motor.Reiniciar()
        motor.FrecRxHz = 1500
        Dim azar As New Random(7)
        ' Allows 12000 noise-only samples on each side of the signal.
        Dim mezcla(onda.Length + 24000 - 1) As Short
        For i = 0 To mezcla.Length - 1
            Dim s = If(i >= 12000 AndAlso i < 12000 + onda.Length, onda(i - 12000), 0.0F)
            ' The sum of three uniform values minus 1.5 is zero-mean noise in −1.5..1.5, scaled by
            ' 3000 like the signal. For example, three draws of 0.5 with s = 0 give 0.
            mezcla(i) = CShort((azar.NextDouble() + azar.NextDouble() + azar.NextDouble() - 1.5) * 3000.0 + s * 3000.0)
        Next
        Dim recibidos As New List(Of JttyMensaje)
        ' Only whole 1200-sample chunks are fed, so any tail shorter than 1200 samples is never
        ' passed to Recibir.
        For p = 0 To mezcla.Length - 1200 Step 1200
            Dim trozo(1199) As Short
            Array.Copy(mezcla, p, trozo, 0, 1200)
            recibidos.AddRange(motor.Recibir(trozo, -1))
        Next
        Assert.That(recibidos.Count, [Is].GreaterThan(1))
        ' Partial and final results share one Id, so the receiver reports one message that grows.
        Assert.That(recibidos.TrueForAll(Function(m) m.Id = recibidos(0).Id), [Is].True)
        Dim ultimo = recibidos(recibidos.Count - 1)
        Assert.That(recibidos(0).Completo, [Is].False)
        Assert.That(ultimo.Texto, [Is].EqualTo(mostrado))
        Assert.That(ultimo.Completo, [Is].True)
        ' The frequency is measured within 4 Hz of the transmitted 1510 Hz, not the 1500 Hz
        ' receive setting.
        Assert.That(ultimo.FrecuenciaHz, [Is].EqualTo(1510.0F).Within(4.0F))
    End Sub
End Class

End Namespace
