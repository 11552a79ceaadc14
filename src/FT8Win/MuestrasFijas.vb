' Feeds a fixed mono float sample array to NAudio playback, scaling each sample by a constant
' gain. Read copies consecutive chunks and advances a position kept between calls. Once the data
' runs out, Read returns a short count and then zero, which NAudio treats as the end of the
' stream; nothing rewinds it.
Imports NAudio.Wave

Namespace FT8Win
''' <summary>
''' Fuente de audio mono pre-generada para FT8 (NAudio). Entrega las muestras
''' dadas multiplicadas por una ganancia fija.
''' </summary>
Public Class MuestrasFijas
    Implements ISampleProvider

    Private ReadOnly datos() As Single
    Private ReadOnly ganancia As Single
    Private posicion As Integer = 0
    Private ReadOnly formato As WaveFormat

    Public Sub New(muestras() As Single, tasa As Integer, ganancia As Single)
        datos = muestras
        Me.ganancia = ganancia
        formato = WaveFormat.CreateIeeeFloatWaveFormat(tasa, 1)
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return formato
        End Get
    End Property

    Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        ' Clamps the copy to the samples left. For example, with 100 remaining and count 1024,
        ' only 100 are copied.
        Dim cantidad = Math.Min(count, datos.Length - posicion)
        For k = 0 To cantidad - 1
            buffer(offset + k) = datos(posicion + k) * ganancia
        Next
        posicion += cantidad
        Return cantidad
    End Function
End Class
End Namespace
