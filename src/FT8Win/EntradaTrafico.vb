Namespace FT8Win

''' <summary>Una entrada del registro de tráfico.</summary>
Public Class EntradaTrafico
    ''' <summary>
    ''' Plain data holder with no validation; fields keep whatever values are assigned.
    ''' </summary>
    Public Hora As DateTime
    Public Servicio As String
    Public Tipo As TipoTrafico
    Public Texto As String
End Class

End Namespace
