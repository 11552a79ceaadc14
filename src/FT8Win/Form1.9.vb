Imports System.IO

Namespace FT8Win
Partial Public Class Form1
    Inherits Form

    Private Async Sub SubirLogCompleto(servicio As String)
        If Not ServicioConfigurado(servicio) Then
            MessageBox.Show(Idioma.Tr("Primero configura {0} en Configurar > Servicios de log.", servicio),
                            NombrePrograma)
            Return
        End If
        Dim ruta = RutaLog()
        If Not File.Exists(ruta) Then
            MessageBox.Show(Idioma.Tr("Todavia no hay QSOs en el log."), NombrePrograma)
            Return
        End If
        Dim registros = Adif.Registros(File.ReadAllText(ruta))
        ' Declining returns before anything is sent.
        If MessageBox.Show(Idioma.Tr("CONFIRMAR_LOG_COMPLETO", registros.Count, servicio),
                           NombrePrograma, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        AnotarServicio(servicio & ": " & Idioma.Tr("subiendo el log completo ({0} QSOs)...", registros.Count), 0)
        ' Progress is created here on the UI thread so its callbacks run on that thread.
        Dim progreso As New Progress(Of String)(AddressOf MostrarProgresoSubida)
        Dim r = Await SubirAServicio(servicio, registros, Nothing, progreso)
        Dim resumen = Idioma.Tr("{0}: log completo -> subidos {1}, ya estaban {2}, errores {3}",
                                servicio, r.Subidos, r.Duplicados, r.Errores)
        ' The second argument is 2 when anything failed, otherwise 1.
        AnotarServicio(resumen, If(r.Errores > 0 OrElse r.Estado = EstadoSubida.ErrorAutorizacion OrElse
                                   r.Estado = EstadoSubida.ErrorRed, 2, 1))
        ' A dialog appears only for authorization or network failures, or when nothing was
        ' uploaded; partial errors are just logged.
        If r.Estado = EstadoSubida.ErrorAutorizacion OrElse r.Estado = EstadoSubida.ErrorRed OrElse
           (r.Estado = EstadoSubida.Error AndAlso r.Subidos = 0) Then
            MessageBox.Show(resumen & vbCrLf & vbCrLf & r.Resumen(), NombrePrograma)
        End If
    End Sub

End Class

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
    Public Overrides Function ToString() As String
        If EsJtty Then
            ' An incomplete JTTY message is marked with a trailing "...".
            Return $"{Hora:HHmmss} {If(EsTx, "  TX", " JTTY"),-10} {Freq,5:F0}  {Texto}{If(Completo, "", " ...")}"
        ElseIf EsTx Then
            Return $"{Hora:HHmmss}   TX       {Freq,5:F0}  {Texto}"
        End If
        Return $"{Hora:HHmmss} {Snr,4} {Dt,5:F1} {Freq,5:F0}  {Texto}"
    End Function
End Class

Public Class BarraNivel
    Inherits Control

    Private nivelMostrado As Single = 0
    Private modoTx As Boolean = False

    ' En TX el control deja de ser un S-metro y pasa a ser un indicador de potencia:
    ' barra azul llena de izquierda a derecha, que se pone roja al pasarse.
    Public Property EsTx As Boolean
        Get
            Return modoTx
        End Get
        Set(value As Boolean)
            If value <> modoTx Then
                modoTx = value
                ' Resets the shown level so the RX reading does not carry over as TX power, or the
                ' reverse.
                nivelMostrado = 0
                Invalidate()
            End If
        End Set
    End Property

    Public Sub New()
        ' Double buffering avoids flicker, since Nivel invalidates on every update.
        DoubleBuffered = True
        SetStyle(ControlStyles.ResizeRedraw, True)
    End Sub

    Public Property Nivel As Integer
        Get
            Return CInt(nivelMostrado)
        End Get
        Set(value As Integer)
            ' Clamped to 0..100 so the bar width never exceeds the control.
            Dim v As Single = Math.Max(0, Math.Min(100, value))
            ' Rises jump straight to the new value, but falls only move 20% of the way each
            ' update, so the bar decays smoothly. Example: shown 50, new 0 gives 40, then 32.
            nivelMostrado = If(v >= nivelMostrado, v, nivelMostrado * 0.8F + v * 0.2F)
            Invalidate()
        End Set
    End Property

    ''' <summary>Pico de la salida en TX (0-100): se muestra tal cual llega.</summary>
    Public WriteOnly Property Pico As Integer
        Set(value As Integer)
            nivelMostrado = Math.Max(0, Math.Min(100, value))
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        Dim r = ClientRectangle
        g.Clear(Color.FromArgb(40, 40, 40))
        If Not modoTx Then
            ' Marca de la zona tipica de estacion.
            Dim zona1 = CInt(r.Width * 0.3)
            Dim zona2 = CInt(r.Width * 0.5)
            Using b As New SolidBrush(Color.FromArgb(70, 70, 70))
                g.FillRectangle(b, zona1, 0, zona2 - zona1, r.Height)
            End Using
        End If
        Dim w = CInt(r.Width * nivelMostrado / 100)
        Dim c As Color
        If modoTx Then
            c = If(nivelMostrado < 98, Color.DodgerBlue, Color.Red)
        Else
            c = If(nivelMostrado < 60, Color.LimeGreen, If(nivelMostrado < 85, Color.Gold, Color.Red))
        End If
        Using b As New SolidBrush(c)
            ' The 3-pixel inset top and bottom keeps the gray border visible around the bar.
            g.FillRectangle(b, 0, 3, w, r.Height - 6)
        End Using
        Dim porc = CInt(nivelMostrado)
        TextRenderer.DrawText(g, If(modoTx, "TX ", "RX ") & porc & "%", Font, r, Color.White, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        g.DrawRectangle(Pens.Gray, 0, 0, r.Width - 1, r.Height - 1)
    End Sub
End Class

End Namespace
