Imports System.IO

Namespace FT8Win

''' <summary>
''' Pais (entidad DXCC) de un indicativo, segun un cty.dat (formato CTY.DAT: una cabecera
''' "Pais: CQ: ITU: Cont: Lat: Lon: GMT: Prefijo:" seguida de los prefijos separados por comas y
''' terminados en ";"; "=INDICATIVO" es un indicativo exacto). Tambien lee los logs ADIF.
''' </summary>
Public Module Paises

    ''' <summary>Un QSO leido de un log ADIF.</summary>
    Public Class RegistroLog
        Public Emisor As String = ""
        Public Banda As String = ""
        Public Grid As String = ""
        Public Pais As String = ""
    End Class

    Private ReadOnly Candado As New Object
    Private rutaCargada As String = Nothing
    Private ReadOnly prefijos As New Dictionary(Of String, String)
    Private ReadOnly exactos As New Dictionary(Of String, String)
    Private largoMaximo As Integer = 0

    ''' <summary>
    ''' Busca cty.dat junto al programa o en Documentos, lo carga la primera vez (o de nuevo con
    ''' recargar) y devuelve su ruta ("" si no hay).
    ''' </summary>
    Public Function BuscarArchivo(Optional recargar As Boolean = False) As String
        For Each carpeta In {AppDomain.CurrentDomain.BaseDirectory,
                             Environment.GetFolderPath(Environment.SpecialFolder.Personal)}
            Dim ruta = Path.Combine(carpeta, "cty.dat")
            If File.Exists(ruta) Then
                Cargar(ruta, recargar)
                Return ruta
            End If
        Next
        Return ""
    End Function

    Private Sub Cargar(ruta As String, Optional recargar As Boolean = False)
        SyncLock Candado
            If rutaCargada = ruta AndAlso Not recargar Then Return
            prefijos.Clear() : exactos.Clear() : largoMaximo = 0
            Dim pais As String = Nothing
            For Each linea In File.ReadAllLines(ruta)
                If linea.Trim() = "" Then Continue For
                If Not Char.IsWhiteSpace(linea(0)) Then
                    ' Cabecera de una entidad: el nombre va hasta los primeros dos puntos.
                    pais = linea.Split(":"c)(0).Trim()
                    Continue For
                End If
                If pais Is Nothing Then Continue For
                For Each crudo In linea.Trim().TrimEnd(";"c).Split(","c)
                    ' Lo que va entre parentesis, corchetes, <>, {} o ~~ cambia zonas, no el pais.
                    Dim p = Text.RegularExpressions.Regex.Replace(crudo.Trim(), "\(.*?\)|\[.*?\]|<.*?>|\{.*?\}|~.*?~", "").ToUpperInvariant()
                    If p = "" Then Continue For
                    If p.StartsWith("=") Then
                        exactos(p.Substring(1)) = pais
                    Else
                        prefijos(p) = pais
                        largoMaximo = Math.Max(largoMaximo, p.Length)
                    End If
                Next
            Next
            rutaCargada = ruta
        End SyncLock
    End Sub

    ''' <summary>Pais de un indicativo ("" si no se sabe o no hay cty.dat).</summary>
    Public Function Buscar(indicativo As String) As String
        If String.IsNullOrEmpty(indicativo) Then Return ""
        Dim llamada = indicativo.Trim().ToUpperInvariant()
        SyncLock Candado
            Dim pais As String = Nothing
            If exactos.TryGetValue(llamada, pais) Then Return pais
            ' Con "/" manda el prefijo de operacion (EA8/DL1ABC, DL1ABC/EA8); /P, /QRP o /7 no.
            Dim partes = llamada.Split("/"c)
            If partes.Length > 1 Then
                Dim a = partes(0), b = partes(1)
                If a <> "" AndAlso a.Length < b.Length Then
                    llamada = a
                ElseIf b.Length >= 2 AndAlso b.Length < a.Length AndAlso b.Any(AddressOf Char.IsDigit) Then
                    llamada = b
                ElseIf a <> "" Then
                    llamada = a
                End If
            End If
            For largo = Math.Min(largoMaximo, llamada.Length) To 1 Step -1
                If prefijos.TryGetValue(llamada.Substring(0, largo), pais) Then Return pais
            Next
        End SyncLock
        Return ""
    End Function

    ''' <summary>Anota el pais de un indicativo tal como viene en un log (campo COUNTRY).</summary>
    Public Sub Guardar(indicativo As String, pais As String, ruta As String)
        If ruta <> "" Then Cargar(ruta)
        If String.IsNullOrEmpty(indicativo) OrElse String.IsNullOrEmpty(pais) Then Return
        SyncLock Candado
            exactos(indicativo.Trim().ToUpperInvariant()) = pais
        End SyncLock
    End Sub

    ''' <summary>Los QSOs de un log ADIF (vacio si el archivo no existe).</summary>
    Public Function LeerLog(archivo As String) As List(Of RegistroLog)
        Dim lista As New List(Of RegistroLog)
        If Not File.Exists(archivo) Then Return lista
        For Each r In Adif.Registros(File.ReadAllText(archivo))
            Dim emisor = Adif.Campo(r, "CALL").Trim().ToUpperInvariant()
            If emisor = "" Then Continue For
            Dim grid = Adif.Campo(r, "GRIDSQUARE").Trim().ToUpperInvariant()
            lista.Add(New RegistroLog With {.Emisor = emisor, .Banda = Adif.Campo(r, "BAND").Trim().ToLowerInvariant(),
                                            .Grid = If(grid.Length >= 4, grid.Substring(0, 4), ""),
                                            .Pais = Adif.Campo(r, "COUNTRY").Trim()})
        Next
        Return lista
    End Function

    ''' <summary>Cuantos paises distintos hay en un log ADIF.</summary>
    Public Function ContarPaises(archivo As String) As Integer
        Return LeerLog(archivo).Select(Function(r) If(r.Pais <> "", r.Pais, Buscar(r.Emisor))).
            Where(Function(p) p <> "").Distinct().Count()
    End Function
End Module

End Namespace
