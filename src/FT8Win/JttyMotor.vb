Imports System.Runtime.InteropServices
Imports System.Text

Namespace FT8Win

''' <summary>Motor del modo JTTY: jtty_seldetec.dll (audio a 12000 Hz).</summary>
Public Class JttyMotor
    ''' <summary>
    ''' Every entry point except jtty_transmitir works on the handle returned by jtty_crear.
    ''' </summary>
    Private Const Dll As String = "jtty_seldetec.dll"

    <DllImport(Dll)> Private Shared Function jtty_crear() As IntPtr
    End Function
    <DllImport(Dll)> Private Shared Sub jtty_liberar(h As IntPtr)
    End Sub
    <DllImport(Dll)> Private Shared Sub jtty_reiniciar(h As IntPtr)
    End Sub
    <DllImport(Dll)> Private Shared Sub jtty_frec_rx(h As IntPtr, hz As Single)
    End Sub
    ''' <summary>
    ''' The return value is the number of messages that can then be read with jtty_mensaje, using
    ''' indices 0 to count-1.
    ''' </summary>
    <DllImport(Dll)> Private Shared Function jtty_recibir(h As IntPtr, muestras As Short(), n As Integer) As Integer
    End Function
    ''' <summary>
    ''' The text is written into the caller's buffer of cap bytes. Recibir reads it up to the first
    ''' zero byte.
    ''' </summary>
    <DllImport(Dll)> Private Shared Function jtty_mensaje(h As IntPtr, i As Integer, ByRef id As Long, ByRef frec As Single,
                                                        ByRef inicio As Single, ByRef completo As Integer,
                                                        texto As Byte(), cap As Integer) As Integer
    End Function
    ''' <summary>
    ''' Recibir and Transmitir use these imports only through the wrappers below. Transmitir calls
    ''' this one twice: first with no wave buffer to learn the sample count, then to fill the
    ''' buffer.
    ''' </summary>
    <DllImport(Dll)> Private Shared Function jtty_transmitir(texto As Byte(), frec As Single, onda As Single(), cap As Integer,
                                                           mostrado As Byte(), capMostrado As Integer) As Integer
    End Function

    Private h As IntPtr
    ''' <summary>
    ''' The getter returns this field. The constructor does not send it to the DLL, so the native
    ''' side is told a frequency only when FrecRxHz is set.
    ''' </summary>
    Private frec As Single = 1500

    ' Sin la DLL, jtty_crear lanza DllNotFoundException.
    Public Sub New()
        h = jtty_crear()
        ' A null handle from jtty_crear is reported as an allocation failure.
        If h = IntPtr.Zero Then Throw New OutOfMemoryException()
    End Sub

    ''' <summary>
    ''' There is no Dispose, so the native handle is released only when the garbage collector
    ''' finalizes the object.
    ''' </summary>
    Protected Overrides Sub Finalize()
        If h <> IntPtr.Zero Then jtty_liberar(h)
        h = IntPtr.Zero
        MyBase.Finalize()
    End Sub

    ' Olvida lo recibido hasta ahora.
    Public Sub Reiniciar()
        jtty_reiniciar(h)
    End Sub

    ' Frecuencia de audio alrededor de la que se decodifica.
    Public Property FrecRxHz As Single
        Get
            Return frec
        End Get
        Set(value As Single)
            frec = value
            jtty_frec_rx(h, value)
        End Set
    End Property

    ' Decodifica n muestras (-1: todas) y devuelve los mensajes nuevos o que crecieron.
    Public Function Recibir(muestras As Short(), n As Integer) As List(Of JttyMensaje)
        ' Any negative n means the whole array.
        If n < 0 Then n = muestras.Length
        Dim cuantos = jtty_recibir(h, muestras, n)
        Dim lista As New List(Of JttyMensaje)(cuantos)
        ' One 128-byte buffer is reused for every message and passed to jtty_mensaje with its full
        ' length as capacity.
        Dim texto(127) As Byte
        For i = 0 To cuantos - 1
            Dim id As Long, f, inicio As Single, completo As Integer
            jtty_mensaje(h, i, id, f, inicio, completo, texto, texto.Length)
            lista.Add(New JttyMensaje() With {.Id = id, .FrecuenciaHz = f, .InicioSeg = inicio, .Completo = completo <> 0,
                                             .Texto = Encoding.ASCII.GetString(texto, 0, Array.IndexOf(texto, CByte(0)))})
        Next
        Return lista
    End Function

    ' Codifica el texto en frecHz; mostrado recibe el texto tal como se envia.
    ' Devuelve un arreglo vacio si el texto no se puede enviar.
    Public Function Transmitir(texto As String, frecHz As Single, ByRef mostrado As String) As Single()
        ' The text is encoded as UTF-8 with a trailing zero byte, as the DLL expects.
        Dim entrada = Encoding.UTF8.GetBytes(If(texto, "") & ChrW(0))
        Dim enviado(255) As Byte
        Dim total = jtty_transmitir(entrada, frecHz, Nothing, 0, enviado, enviado.Length)
        ' If total is 0, onda(-1) is an empty array. That empty array is the "cannot send" result.
        Dim onda(total - 1) As Single
        If total > 0 Then jtty_transmitir(entrada, frecHz, onda, total, enviado, enviado.Length)
        mostrado = Encoding.ASCII.GetString(enviado, 0, Array.IndexOf(enviado, CByte(0)))
        Return onda
    End Function
End Class

End Namespace
