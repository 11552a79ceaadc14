Namespace FT8Win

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
