Namespace FT8Win

''' <summary>Lo que un indicativo decodificado trae de nuevo respecto al log.</summary>
Public Enum Novedad
    Ninguna
    NuevoPais
    NuevoPaisBanda
    NuevoGrid
    NuevoIndicativo
    OtraBanda
End Enum

''' <summary>Estado de una subida a un servicio de log. Subido y Correcto son el mismo estado.</summary>
Public Enum EstadoSubida
    [Error]
    ErrorRed
    ErrorAutorizacion
    Subido
    Correcto = Subido
    Duplicado
End Enum

''' <summary>Clase de una línea del tráfico con los servidores.</summary>
Public Enum TipoTrafico
    Enviado
    Respuesta
    [Error]
End Enum

End Namespace
