Imports NUnit.Framework

Namespace FT8Win.Tests
' Ida y vuelta por la DLL de FT8 (en Linux, el sustituto stubs/ft8 sobre jt9 y ft8code).
<TestFixture>
Public Class FT8NativeTests
    <Test>
    Public Sub MensajeCodificadoSeDecodificaIgual()
        Dim onda(719999) As Single
        Dim n = FT8Native.FT8_EncodeEx("CQ EA1XYZ IN71", 1500.0F, 48000, 0, onda, onda.Length)
        Assert.That(n, [Is].EqualTo(79 * 7680))
        ' Ciclo de 15 s a 12000 Hz con la senal 0,5 s despues del comienzo.
        Dim audio(179999) As Single
        For i = 0 To audio.Length - 1
            Dim j = (i - 6000) * 4
            If j >= 0 AndAlso j < n Then audio(i) = onda(j) * 0.5F
        Next
        Dim res(99) As FT8Native.FT8Result
        Dim k = FT8Native.FT8_DecodeEx(audio, audio.Length, 12000, 0, res, res.Length)
        Assert.That(k, [Is].EqualTo(1))
        Assert.That(res(0).Text, [Is].EqualTo("CQ EA1XYZ IN71"))
        Assert.That(res(0).FreqHz, [Is].EqualTo(1500.0F).Within(5.0F))
        Assert.That(res(0).TimeSec, [Is].EqualTo(0.5F).Within(0.2F))
    End Sub

    <Test>
    Public Sub MensajeInvalidoDaCodigoNegativo()
        Dim onda(719999) As Single
        Assert.That(FT8Native.FT8_EncodeEx("HELLO WORLD AND MORE TEXT", 1500.0F, 48000, 0, onda, onda.Length), [Is].LessThan(0))
    End Sub
End Class
End Namespace
