Namespace FT8Win

''' <summary>Un mensaje JTTY decodificado.</summary>
Public Class JttyMensaje
    ''' <summary>
    ''' Plain data holder with no validation; every property keeps whatever value is assigned.
    ''' </summary>
    Public Property Id As Long
    Public Property FrecuenciaHz As Single  ' frecuencia de audio
    Public Property Texto As String         ' texto decodificado
    Public Property InicioSeg As Single
    Public Property Completo As Boolean
End Class

End Namespace
