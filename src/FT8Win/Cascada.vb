Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace FT8Win
''' <summary>
''' Cascada (waterfall) de FT8: grafica una linea de espectro por llamada y
''' scrollea hacia abajo. Sobre la grilla se dibujan marcadores de frecuencia:
''' RX (verde) y TX (rojo), y cada linea puede llevar una etiqueta de hora. El
''' color de cada linea resalta la senal FT8 (mensaje) y no el ruido continuo: se
''' resta el piso de ruido medio antes de mapear a la paleta, asi el ruido residual
''' es violeta/negro y solo los portadores resaltan. Cliquear informa la frecuencia.
''' </summary>
Public Class Cascada
    Inherits Control

    Public Const ClicRx As Integer = 0
    Public Const ClicTx As Integer = 1
    Public Const ClicAmbos As Integer = 2

    Public Event ClicFrecuencia(frecuencia As Single, cual As Integer)

    ' Rango de frecuencias visible (Hz).
    Public FMin As Single = 200
    Public FMax As Single = 3000

    Private Const AltoEscala As Integer = 18 ' pixeles reservados para la escala arriba
    Private bmp As Bitmap
    Private fila As Integer = 0
    Private etiquetas As New Dictionary(Of Integer, String)()
    Private ReadOnly candado As New Object()
    Private pisoRuido As Single = Single.NaN
    Private paleta(255) As Integer
    Private frecTxValor As Single = 1500
    Private frecRxValor As Single = 1500
    Public AnchoTxHz As Single = 50
    Private ayuda As ToolTip

    Public Sub New()
        DoubleBuffered = True
        BackColor = Color.Black
        Cursor = Cursors.Cross
        ' Mapa de colores tipo WSJT-X: negro -> azul oscuro -> cian -> amarillo -> rojo.
        ' Los bins "normales" quedan oscuros/violeta y las senales FT8 saltan a amarillo/rojo.
        Dim pos() As Single = {0.0F, 0.25F, 0.5F, 0.7F, 0.85F, 1.0F}
        Dim col() As Color = {Color.Black, Color.FromArgb(0, 0, 170), Color.FromArgb(0, 170, 255),
                              Color.Yellow, Color.FromArgb(255, 80, 0), Color.White}
        For i As Integer = 0 To 255
            Dim v As Single = i / 255.0F
            Dim k As Integer = 0
            While k < pos.Length - 2 AndAlso v > pos(k + 1)
                k += 1
            End While
            ' Interpolates between the two stops around v. k stops at pos.Length - 2 so k + 1
            ' stays in range. Example: i = 128 gives v ≈ 0.502, k = 2 and t ≈ 0.01, which is just
            ' past the cyan stop.
            Dim t As Single = (v - pos(k)) / (pos(k + 1) - pos(k))
            Dim r = CInt(col(k).R + (CInt(col(k + 1).R) - col(k).R) * t)
            Dim g = CInt(col(k).G + (CInt(col(k + 1).G) - col(k).G) * t)
            Dim b = CInt(col(k).B + (CInt(col(k + 1).B) - col(k).B) * t)
            paleta(i) = Color.FromArgb(255, r, g, b).ToArgb()
        Next
    End Sub

    Public Property FrecTx As Single
        Get
            Return frecTxValor
        End Get
        Set(value As Single)
            frecTxValor = value
            Invalidate()
        End Set
    End Property

    Public Property FrecRx As Single
        Get
            Return frecRxValor
        End Get
        Set(value As Single)
            frecRxValor = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        SyncLock candado
            ' The buffer and all history are dropped on resize. This runs under the same lock that
            ' AgregarLinea and OnPaint use.
            bmp?.Dispose()
            bmp = Nothing
            If Width > 0 AndAlso Height > 0 Then
                bmp = New Bitmap(Width, Height, PixelFormat.Format32bppRgb)
                Using g = Graphics.FromImage(bmp)
                    g.Clear(Color.Black)
                End Using
            End If
            fila = 0
            etiquetas.Clear()
        End SyncLock
        Invalidate()
    End Sub

    ''' <summary>Agrega una linea de espectro (dB por bin) con la franja horaria en etiqueta (Nothing = sin marca).</summary>
    Public Sub AgregarLinea(db() As Single, hzPorBin As Single, etiqueta As String)
        SyncLock candado
            If bmp Is Nothing Then Return
            Dim w = bmp.Width
            Dim h = bmp.Height

            ' 1) Un valor de amplitud por pixel horizontal (maximo de los bins del rango).
            Dim eje(w - 1) As Single
            Dim anchoRango As Single = FMax - FMin
            For x = 0 To w - 1
                ' Bins covered by pixel x. Example: 200 to 3000 Hz over 700 px is 4 Hz per pixel.
                ' At 6.25 Hz per bin, x = 0 spans bin 32 only. b1 is kept at least b0 so each
                ' pixel reads at least one bin.
                Dim b0 = CInt(Math.Floor((FMin + x * anchoRango / w) / hzPorBin))
                Dim b1 = Math.Max(b0, CInt(Math.Floor((FMin + (x + 1) * anchoRango / w) / hzPorBin)))
                Dim mx As Single = Single.MinValue
                ' A pixel past the end of db reads no bins. It keeps Single.MinValue and maps to
                ' palette index 0, which is black.
                For b = b0 To Math.Min(b1, db.Length - 1)
                    If db(b) > mx Then mx = db(b)
                Next
                eje(x) = mx
            Next

            ' 2) Piso de ruido medio de esta linea; suavizado lento para que la paleta sea estable.
            Dim ordenada() As Single = CType(eje.Clone(), Single())
            Array.Sort(ordenada)
            ' This is the upper median when w is even.
            Dim mediana As Single = ordenada(w \ 2)
            ' The first line seeds the floor. After that, each line moves it only 5% toward its
            ' own median.
            pisoRuido = If(Single.IsNaN(pisoRuido), mediana, pisoRuido * 0.95F + mediana * 0.05F)

            ' 3) Pixeles: cada pixel toma el color de acuerdo a su intensidad sobre el piso.
            Dim px(w - 1) As Integer
            If etiqueta IsNot Nothing Then
                For x = 0 To w - 1
                    px(x) = Color.FromArgb(0, 200, 0).ToArgb() ' linea verde para la marca de hora
                Next
            Else
                For x = 0 To w - 1
                    ' Maps floor - 3 dB to index 0 and floor + 30 dB to index 255. Example: 15 dB
                    ' above the floor gives t = 18/33 ≈ 0.545 and index 139.
                    Dim t = (eje(x) - pisoRuido + 3.0F) / 33.0F
                    Dim ind = CInt(Math.Max(0, Math.Min(255, t * 255)))
                    px(x) = paleta(ind)
                Next
            End If

            ' 4) Escribe la fila-pixeles en el buffer y actualiza las etiquetas.
            fila = ((fila - 1) + h) Mod h
            ' The overwritten row may still carry an older label.
            etiquetas.Remove(fila)
            If etiqueta IsNot Nothing Then etiquetas(fila) = etiqueta
            ' Only one row is locked. Its 32-bit pixels match the Integer ARGB values in px.
            Dim d = bmp.LockBits(New Rectangle(0, fila, w, 1), ImageLockMode.WriteOnly, PixelFormat.Format32bppRgb)
            Marshal.Copy(px, 0, d.Scan0, w)
            bmp.UnlockBits(d)
        End SyncLock
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics

        ' Cascada (debajo de la escala).
        Dim anchoRango As Single
        SyncLock candado
            If bmp Is Nothing Then Return
            Dim w = bmp.Width
            Dim h = bmp.Height

            ' Fila lógica `fila` está arriba; paneamos con dos DrawImage.
            g.DrawImage(bmp, New Rectangle(0, 0, w, h - fila),
                            New Rectangle(0, fila, w, h - fila), GraphicsUnit.Pixel)
            If fila > 0 Then
                g.DrawImage(bmp, New Rectangle(0, h - fila, w, fila),
                                New Rectangle(0, 0, w, fila), GraphicsUnit.Pixel)
            End If

            ' Etiquetas de tiempo.
            Using fuente = New Font("Consolas", 8.0F)
                For Each kv In etiquetas
                    ' Converts the buffer row to a screen row, using the same wrap as the drawing.
                    Dim y = (kv.Key - fila + h) Mod h
                    ' Labels under the scale band are skipped.
                    If y > AltoEscala Then
                        TextRenderer.DrawText(g, kv.Value, fuente, New Point(2, y + 1), Color.White)
                    End If
                Next
            End Using
        End SyncLock

        anchoRango = FMax - FMin

        ' Escala de frecuencias en el margen superior (fuera del buffer).
        Using fondo As New SolidBrush(Color.FromArgb(200, 25, 25, 25))
            g.FillRectangle(fondo, 0, 0, Width, AltoEscala)
        End Using
        Using fuente = New Font("Segoe UI", 7.5F)
            ' Ticks every 100 Hz, with longer labelled ticks every 500 Hz.
            For hz = CInt(Math.Ceiling(FMin / 100)) * 100 To CInt(FMax) Step 100
                Dim xE = CInt((hz - FMin) / anchoRango * Width)
                Dim largo = If(hz Mod 500 = 0, 6, 3)
                g.DrawLine(Pens.Silver, xE, AltoEscala - largo, xE, AltoEscala)
                If hz Mod 500 = 0 Then
                    TextRenderer.DrawText(g, hz.ToString(), fuente, New Point(xE + 2, 1), Color.White)
                End If
            Next
        End Using

        ' Marcadores arriba del buffer: TX (rojo) y RX (verde).
        Dim ancho = Width
        ' The width is at least 2 px. Example: 50 Hz over 2800 Hz at 700 px is 12 px.
        Dim anchoMarca = Math.Max(2, CInt(AnchoTxHz / anchoRango * ancho))
        Dim pRx = CInt((frecRxValor - FMin) / anchoRango * ancho)
        Using b = New SolidBrush(Color.LimeGreen)
            g.FillRectangle(b, pRx, 0, anchoMarca, 5)
        End Using
        Using linea = New Pen(Color.FromArgb(140, 0, 255, 0))
            g.DrawLine(linea, pRx, AltoEscala, pRx, Height)
        End Using

        Dim pTx = CInt((frecTxValor - FMin) / anchoRango * ancho)
        Using b = New SolidBrush(Color.Red)
            ' TX is drawn at y 13 to 17 and RX at y 0 to 4, so both stay visible at the same
            ' frequency.
            g.FillRectangle(b, pTx, 13, anchoMarca, 5)
        End Using
        Using linea = New Pen(Color.FromArgb(140, 255, 0, 0))
            g.DrawLine(linea, pTx, AltoEscala, pTx, Height)
        End Using
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If Width = 0 Then Return
        Dim f = FMin + e.X * (FMax - FMin) / Width
        ' Clic: RX. Clic derecho: TX. Ctrl+clic: ambos.
        If e.Button = MouseButtons.Left AndAlso (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            RaiseEvent ClicFrecuencia(f, ClicAmbos)
        ElseIf e.Button = MouseButtons.Left Then
            RaiseEvent ClicFrecuencia(f, ClicRx)
        ElseIf e.Button = MouseButtons.Right Then
            RaiseEvent ClicFrecuencia(f, ClicTx)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Width = 0 Then Return
        Dim f = CInt(FMin + e.X * (FMax - FMin) / Width)
        ' Hover (margen ~10 Hz): muestra la frecuencia bajo el puntero.
        If Tag Is Nothing OrElse CInt(Tag) <> f \ 10 Then
            Tag = f \ 10
            If ayuda Is Nothing Then ayuda = New ToolTip()
            ayuda.SetToolTip(Me, f & " Hz   " &
                Idioma.Tr("clic izq = RX (verde)   clic der = TX (rojo)   Ctrl+clic = ambos"))
        End If
    End Sub
End Class
End Namespace
