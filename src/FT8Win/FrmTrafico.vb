Namespace FT8Win

''' <summary>
''' Ventana del tráfico con los servidores de log: muestra las filas que ServiciosLog anota
''' (ENVIADO / RESPUESTA / ERROR) y se actualiza en vivo mientras está abierta.
''' </summary>
Public Class FrmTrafico
    Inherits Form

    ''' <summary>
    ''' The list has no headers and four columns: time, service, type, and the text flattened to one
    ''' line.
    ''' </summary>
    Private ReadOnly lista As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True,
        .HeaderStyle = ColumnHeaderStyle.None, .Font = New Font("Consolas", 9.0F)}
    Private ReadOnly cmbFiltro As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 90}

    Public Sub New()
        Text = Idioma.Tr("Trafico con los servidores")
        Icon = Form1.IconoSeldetec
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(820, 420)
        ShowInTaskbar = False

        ' Widths are in pixels. The last column is very wide so that long single-line texts scroll
        ' sideways instead of being cut off at the column edge.
        lista.Columns.Add("", 70)
        lista.Columns.Add("", 50)
        lista.Columns.Add("", 90)
        lista.Columns.Add("", 1200)

        Dim barra As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 34, .Padding = New Padding(4, 4, 4, 0)}
        barra.Controls.Add(New Label With {.Text = Idioma.Tr("Mostrar:"), .AutoSize = True, .Margin = New Padding(3, 7, 3, 0)})
        ' Index 0 means all services. The other items are compared exactly with
        ' EntradaTrafico.Servicio, so they must match the names that ServiciosLog passes to
        ' Anotar.
        cmbFiltro.Items.AddRange(New Object() {Idioma.Tr("Todos"), "QRZ", "eQSL", "LoTW"})
        cmbFiltro.SelectedIndex = 0
        barra.Controls.Add(cmbFiltro)
        Dim btnCopiar As New Button With {.Text = Idioma.Tr("Copiar todo"), .AutoSize = True}
        Dim btnLimpiar As New Button With {.Text = Idioma.Tr("Limpiar"), .AutoSize = True}
        Dim btnCerrar As New Button With {.Text = Idioma.Tr("Cerrar"), .AutoSize = True}
        barra.Controls.AddRange(New Control() {btnCopiar, btnLimpiar, btnCerrar})
        Controls.Add(lista)
        Controls.Add(barra)
        CancelButton = btnCerrar

        AddHandler cmbFiltro.SelectedIndexChanged, Sub() Recargar()
        AddHandler btnCopiar.Click, Sub() CopiarTodo()
        AddHandler btnLimpiar.Click, Sub()
                                         ServiciosLog.LimpiarTrafico()
                                         Recargar()
                                     End Sub
        AddHandler btnCerrar.Click, Sub() Close()
        ' The event belongs to a module that outlives this window. The handler is removed on
        ' FormClosed so that a closed form stops receiving entries.
        AddHandler ServiciosLog.TraficoNuevo, AddressOf AlAnotar
        AddHandler FormClosed, Sub() RemoveHandler ServiciosLog.TraficoNuevo, AddressOf AlAnotar
        Recargar()
    End Sub

    Private Function Filtro() As String
        ' An empty string means no filter. This covers both index 0 and the -1 of an empty
        ' selection.
        Return If(cmbFiltro.SelectedIndex <= 0, "", cmbFiltro.SelectedItem.ToString())
    End Function

    Private Function Copia() As List(Of EntradaTrafico)
        ' ServiciosLog adds entries from the threads that make requests. Taking the snapshot under
        ' the same lock keeps the enumeration from meeting a concurrent Add.
        SyncLock ServiciosLog.Trafico
            Return ServiciosLog.Trafico.Where(Function(e) Filtro() = "" OrElse e.Servicio = Filtro()).ToList()
        End SyncLock
    End Function

    Private Shared Function NombreTipo(t As TipoTrafico) As String
        Select Case t
            Case TipoTrafico.Enviado : Return Idioma.Tr("ENVIADO")
            Case TipoTrafico.Respuesta : Return Idioma.Tr("RESPUESTA")
            Case Else : Return Idioma.Tr("ERROR")
        End Select
    End Function

    Private Shared Function Fila(e As EntradaTrafico) As ListViewItem
        ' Una fila por entrada: los saltos de línea de peticiones y respuestas se muestran como " | ".
        Dim texto = If(e.Texto, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Trim().Replace(vbLf, " | ")
        Dim item As New ListViewItem(New String() {e.Hora.ToString("HH:mm:ss"), e.Servicio, NombreTipo(e.Tipo), texto})
        ' Sent entries are dark blue and errors are red. Responses, and any other type, are dark
        ' green.
        item.ForeColor = If(e.Tipo = TipoTrafico.Enviado, Color.DarkBlue, If(e.Tipo = TipoTrafico.Error, Color.Red, Color.DarkGreen))
        Return item
    End Function

    Private Sub Recargar()
        ' BeginUpdate and EndUpdate hold repainting until the whole list is rebuilt, instead of
        ' repainting once per item.
        lista.BeginUpdate()
        lista.Items.Clear()
        Dim filas = Copia()
        If filas.Count = 0 Then
            ' The placeholder is the only row with an empty time cell. AlAnotar relies on that to
            ' recognise it and remove it.
            lista.Items.Add(New ListViewItem(New String() {"", "", "", Idioma.Tr("Todavia no hay trafico registrado.")}) With {.ForeColor = Color.Gray})
        Else
            lista.Items.AddRange(filas.Select(AddressOf Fila).ToArray())
            ' Scrolls to the newest entry, which is at the end because the traffic list is kept in
            ' order.
            lista.EnsureVisible(lista.Items.Count - 1)
        End If
        lista.EndUpdate()
    End Sub

    ''' <summary>Llega desde el hilo que hizo la petición: se pasa al de la ventana.</summary>
    Private Sub AlAnotar(e As EntradaTrafico)
        ' The event can fire after the window is disposed or before its handle exists. BeginInvoke
        ' needs a live handle.
        If IsDisposed OrElse Not IsHandleCreated Then Return
        If InvokeRequired Then
            ' The call is queued on the window's thread and this method re-enters there. The
            ' thread that made the request does not wait.
            BeginInvoke(New Action(Of EntradaTrafico)(AddressOf AlAnotar), e)
            Return
        End If
        ' Applies the same filter as Copia, so live rows match what Recargar would show.
        If Filtro() <> "" AndAlso e.Servicio <> Filtro() Then Return
        ' La primera fila real sustituye al aviso de "no hay tráfico".
        If lista.Items.Count = 1 AndAlso lista.Items(0).SubItems(0).Text = "" Then lista.Items.Clear()
        lista.Items.Add(Fila(e))
        lista.EnsureVisible(lista.Items.Count - 1)
    End Sub

    Private Sub CopiarTodo()
        Dim filas = Copia()
        ' With nothing to copy, the clipboard is left unchanged.
        If filas.Count = 0 Then Return
        Dim sb As New System.Text.StringBuilder
        For Each e In filas
            ' Unlike the list, the copy keeps the full date and the original multiline text, with
            ' a blank line between entries.
            sb.AppendLine(e.Hora.ToString("yyyy-MM-dd HH:mm:ss") & "  " & e.Servicio & "  " & NombreTipo(e.Tipo))
            sb.AppendLine(e.Texto)
            sb.AppendLine()
        Next
        Clipboard.SetText(sb.ToString())
    End Sub

End Class

End Namespace
