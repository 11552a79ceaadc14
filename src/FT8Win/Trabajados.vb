Namespace FT8Win

''' <summary>
''' Lo ya trabajado segun los logs: indicativos, indicativo por banda, grids, paises y pais
''' por banda. Da la Novedad con la que se colorea cada linea decodificada.
''' </summary>
Public Module Trabajados
    Private ReadOnly Candado As New Object
    Private ReadOnly indicativos As New HashSet(Of String)
    Private ReadOnly indicativosBanda As New HashSet(Of String)
    Private ReadOnly grids As New HashSet(Of String)
    Private ReadOnly paisesTrabajados As New HashSet(Of String)
    Private ReadOnly paisesBanda As New HashSet(Of String)
    Private cantidad As Integer = 0

    ''' <summary>QSOs anotados (de los logs y de esta sesion).</summary>
    Public ReadOnly Property CantidadQsos As Integer
        Get
            Return cantidad
        End Get
    End Property

    ''' <summary>Anota un QSO; el pais sale del indicativo (cty.dat).</summary>
    Public Sub Agregar(indicativo As String, banda As String, grid As String)
        If String.IsNullOrEmpty(indicativo) Then Return
        Dim llamada = indicativo.ToUpperInvariant()
        Dim pais = Paises.Buscar(llamada)
        SyncLock Candado
            cantidad += 1
            indicativos.Add(llamada)
            indicativosBanda.Add(llamada & "|" & banda)
            If Not String.IsNullOrEmpty(grid) Then grids.Add(grid.ToUpperInvariant())
            If pais <> "" Then
                paisesTrabajados.Add(pais)
                paisesBanda.Add(pais & "|" & banda)
            End If
        End SyncLock
    End Sub

    ''' <summary>Que trae de nuevo una estacion: lo mas importante primero.</summary>
    Public Function Evaluar(indicativo As String, banda As String, grid As String, pais As String) As Novedad
        If String.IsNullOrEmpty(indicativo) Then Return Novedad.Ninguna
        Dim llamada = indicativo.ToUpperInvariant()
        SyncLock Candado
            If pais <> "" AndAlso Not paisesTrabajados.Contains(pais) Then Return Novedad.NuevoPais
            If pais <> "" AndAlso Not paisesBanda.Contains(pais & "|" & banda) Then Return Novedad.NuevoPaisBanda
            If Not String.IsNullOrEmpty(grid) AndAlso Not grids.Contains(grid.ToUpperInvariant()) Then Return Novedad.NuevoGrid
            If Not indicativos.Contains(llamada) Then Return Novedad.NuevoIndicativo
            If Not indicativosBanda.Contains(llamada & "|" & banda) Then Return Novedad.OtraBanda
        End SyncLock
        Return Novedad.Ninguna
    End Function

    Public Function EstaTrabajado(indicativo As String) As Boolean
        SyncLock Candado
            Return indicativos.Contains(indicativo.ToUpperInvariant())
        End SyncLock
    End Function
End Module

End Namespace
