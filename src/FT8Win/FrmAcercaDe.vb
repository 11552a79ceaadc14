Namespace FT8Win

''' <summary>Ventana "Acerca de": el texto del programa con su autor.</summary>
Public Class FrmAcercaDe
    Inherits Form

    Public Sub New()
        Text = Idioma.Tr("Acerca de") & " " & Form1.NombrePrograma
        Icon = Form1.IconoSeldetec
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False : MaximizeBox = False : ShowInTaskbar = False
        ClientSize = New Size(520, 420)
        ' Stray CRs are dropped and each LF becomes CRLF, because a multiline TextBox breaks lines
        ' only on CRLF. For example, "a\r\nb" becomes "a\nb" and then "a\r\nb", and a bare "a\nb"
        ' also ends as "a\r\nb".
        Dim texto As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
            .Location = New Point(12, 12), .Size = New Size(496, 356), .BackColor = SystemColors.Window,
            .Text = Form1.TituloPrograma & vbCrLf & vbCrLf &
                    Idioma.Tr("ACERCA_TEXTO", Form1.Autor).Replace(vbCr, "").Replace(vbLf, vbCrLf)}
        Dim cerrar As New Button With {.Text = Idioma.Tr("Cerrar"), .Size = New Size(95, 30),
            .Location = New Point(413, 380), .DialogResult = DialogResult.OK}
        Controls.Add(texto) : Controls.Add(cerrar)
        ' Enter and Escape both act as the Close button. Its DialogResult of OK closes the form
        ' when it is shown with ShowDialog.
        AcceptButton = cerrar : CancelButton = cerrar
    End Sub
End Class

End Namespace
