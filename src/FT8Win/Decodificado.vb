Namespace FT8Win

''' <summary>
''' Holds one line of the message list, either a received decode or something this station sent;
''' EsTx, EsJtty and Completo choose how ToString shows it.
''' </summary>
Public Class Decodificado
    Public Hora As DateTime
    Public Ciclo As Long
    Public Snr As Integer
    Public Dt As Single ' Diferencia de tiempo
    Public Freq As Single
    Public Texto As String = ""
    Public EsTx As Boolean
    Public Emisor As String = ""
    Public Grid As String = ""
    Public Pais As String = ""
    Public Nuevo As Novedad = Novedad.Ninguna
    Public Metodo As Integer
    Public EsJtty As Boolean
    Public Completo As Boolean = True
    ''' <summary>
    ''' Hora is always printed as HHmmss and Freq is rounded to whole hertz in five columns; only
    ''' received lines show Snr and Dt.
    ''' </summary>
    Public Overrides Function ToString() As String
        If EsJtty Then
            ' An incomplete JTTY message is marked with a trailing "...".
            Return $"{Hora:HHmmss} {If(EsTx, "  TX", " JTTY"),-10} {Freq,5:F0}  {Texto}{If(Completo, "", " ...")}"
        ElseIf EsTx Then
            Return $"{Hora:HHmmss}   TX       {Freq,5:F0}  {Texto}"
        End If
        ' Received example: Snr -12, Dt 0.34, Freq 1512.6 print as " -12", "  0.3" and " 1513"
        ' before the text.
        Return $"{Hora:HHmmss} {Snr,4} {Dt,5:F1} {Freq,5:F0}  {Texto}"
    End Function
End Class

End Namespace
