Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace FT8Win
''' <summary>
''' Control del radio por CAT con Hamlib: arranca rigctld.exe (de la carpeta de Hamlib)
''' escuchando solo en 127.0.0.1 y le habla con su protocolo de texto (f/F, t/T, M).
''' Lee el dial cada segundo y avisa cuando el radio cambia de frecuencia o se pierde.
''' </summary>
Public NotInheritable Class Cat

    ''' <summary>El dial del radio cambio (desde el radio, no por PonerFrecuencia). En Hz.</summary>
    Public Shared Event FrecuenciaCambio(hz As Long)
    ''' <summary>rigctld se cerro o el radio dejo de responder. El motivo queda tambien en UltimoError.</summary>
    Public Shared Event Desconectado(motivo As String)

    Public Shared Property UltimoError As String = ""

    Private Shared ReadOnly candado As New Object
    Private Shared proceso As Process
    Private Shared cliente As TcpClient
    Private Shared lector As StreamReader
    Private Shared escritor As StreamWriter
    Private Shared activo As Boolean
    Private Shared frecuenciaHz As Long
    Private Shared ultimaLineaError As String = ""

    Public Shared ReadOnly Property Conectado As Boolean
        Get
            Return Volatile.Read(activo)
        End Get
    End Property

    ''' <summary>Ultima frecuencia conocida del VFO, en Hz.</summary>
    Public Shared ReadOnly Property Frecuencia As Long
        Get
            Return Interlocked.Read(frecuenciaHz)
        End Get
    End Property

    ''' <summary>
    ''' La carpeta con rigctld.exe: la elegida; si no, la de Hamlib incluida junto al programa
    ''' (subcarpeta hamlib); si no, la de WSJT-X. "" si no hay ninguna.
    ''' </summary>
    Public Shared Function CarpetaHamlib(elegida As String) As String
        For Each c In {elegida, CarpetaIncluida(), "C:\WSJT\wsjtx\bin",
                       Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "wsjtx", "bin")}
            If Not String.IsNullOrEmpty(c) AndAlso File.Exists(Path.Combine(c, "rigctld.exe")) Then Return c
        Next
        Return ""
    End Function

    Public Shared Function CarpetaIncluida() As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "hamlib")
    End Function

    ''' <summary>Los radios que conoce Hamlib (rigctld -l): numero de modelo y "fabricante modelo".</summary>
    Public Shared Function Modelos(carpeta As String) As List(Of KeyValuePair(Of Integer, String))
        Dim lista As New List(Of KeyValuePair(Of Integer, String))
        Try
            Dim psi As New ProcessStartInfo(Path.Combine(carpeta, "rigctld.exe"), "-l") With {
                .UseShellExecute = False, .CreateNoWindow = True, .WorkingDirectory = carpeta,
                .RedirectStandardOutput = True, .RedirectStandardError = True}
            Using p = Process.Start(psi)
                p.BeginErrorReadLine()
                ' Columnas separadas por dos o mas espacios: numero, fabricante, modelo, version...
                Dim fila As New Text.RegularExpressions.Regex("^\s*(\d+)\s+(.+?)\s{2,}(.+?)\s{2,}")
                Dim linea = p.StandardOutput.ReadLine()
                Do While linea IsNot Nothing
                    Dim m = fila.Match(linea)
                    If m.Success Then lista.Add(New KeyValuePair(Of Integer, String)(CInt(m.Groups(1).Value),
                                                m.Groups(2).Value.Trim() & " " & m.Groups(3).Value.Trim()))
                    linea = p.StandardOutput.ReadLine()
                Loop
                p.WaitForExit(5000)
            End Using
        Catch
        End Try
        Return lista
    End Function

    ''' <summary>
    ''' Arranca rigctld con el modelo, puerto y velocidad dados, se conecta y lee el dial.
    ''' modoRadio: "" no toca el modo; si no, el modo de Hamlib (USB, PKTUSB).
    ''' Devuelve False con el motivo en UltimoError.
    ''' </summary>
    Public Shared Function Conectar(carpeta As String, modelo As Integer, puerto As String,
                                    velocidad As Integer, modoRadio As String) As Boolean
        Desconectar()
        UltimoError = ""
        If String.IsNullOrEmpty(carpeta) Then UltimoError = Idioma.Tr("NO_HAMLIB") : Return False
        Dim exe = Path.Combine(carpeta, "rigctld.exe")
        If Not File.Exists(exe) Then
            UltimoError = Idioma.Tr("No se encontro rigctld.exe (Hamlib) en {0}", carpeta) : Return False
        End If
        ' Un puerto TCP libre de 127.0.0.1 para este rigctld.
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Dim tcp = CType(libre.LocalEndpoint, IPEndPoint).Port
        libre.Stop()
        ' -P RIG: el PTT va por el comando T de CAT.
        Dim args = $"-m {modelo} -T 127.0.0.1 -t {tcp} -P RIG"
        If Not String.IsNullOrEmpty(puerto) Then args &= $" -r ""{puerto}"""
        If velocidad > 0 Then args &= $" -s {velocidad}"
        Dim p As Process
        Try
            ultimaLineaError = ""
            p = Process.Start(New ProcessStartInfo(exe, args) With {
                .UseShellExecute = False, .CreateNoWindow = True, .WorkingDirectory = carpeta,
                .RedirectStandardError = True})
            AddHandler p.ErrorDataReceived, Sub(s, e) If Not String.IsNullOrWhiteSpace(e.Data) Then ultimaLineaError = e.Data.Trim()
            p.BeginErrorReadLine()
        Catch ex As Exception
            UltimoError = Idioma.Tr("error al conectar: {0}", ex.Message) : Return False
        End Try

        ' rigctld abre el radio antes de escuchar: se reintenta hasta 10 s.
        Dim c As TcpClient = Nothing
        Dim limite = DateTime.UtcNow.AddSeconds(10)
        Do While c Is Nothing
            If p.HasExited Then UltimoError = MotivoCierre(p) : p.Dispose() : Return False
            Try
                c = New TcpClient("127.0.0.1", tcp)
            Catch ex As SocketException
                If DateTime.UtcNow > limite Then
                    UltimoError = Idioma.Tr("No se pudo conectar con rigctld.")
                    Terminar(p) : Return False
                End If
                Thread.Sleep(200)
            End Try
        Loop
        c.ReceiveTimeout = 5000 : c.SendTimeout = 5000
        SyncLock candado
            proceso = p : cliente = c
            lector = New StreamReader(c.GetStream())
            escritor = New StreamWriter(c.GetStream()) With {.AutoFlush = True, .NewLine = vbLf}
            Dim hz As Long
            If Not Long.TryParse(Pedir("f"), hz) Then
                UltimoError = Idioma.Tr("El radio no responde por CAT (revisa puerto, velocidad y la direccion CI-V).")
                Cerrar() : Return False
            End If
            frecuenciaHz = hz
            If Not String.IsNullOrEmpty(modoRadio) Then Pedir("M " & modoRadio & " -1")
            activo = True
        End SyncLock
        Dim hilo As New Thread(AddressOf Vigilar) With {.IsBackground = True, .Name = "CAT"}
        hilo.Start(p)
        Return True
    End Function

    ''' <summary>Suelta el radio y cierra rigctld, sin avisar Desconectado.</summary>
    Public Shared Sub Desconectar()
        SyncLock candado
            activo = False
            Cerrar()
        End SyncLock
    End Sub

    ''' <summary>Pone el VFO en hz. Esa frecuencia no se avisa como cambio del radio.</summary>
    Public Shared Function PonerFrecuencia(hz As Long) As Boolean
        SyncLock candado
            If Not activo Then Return False
            If Not Ordenar("F " & hz) Then Return False
            frecuenciaHz = hz
            Return True
        End SyncLock
    End Function

    Public Shared Function PonerPtt(encendido As Boolean) As Boolean
        SyncLock candado
            Return activo AndAlso Ordenar("T " & If(encendido, "1", "0"))
        End SyncLock
    End Function

    ''' <summary>
    ''' Split "Fake It" como WSJT-X: el VFO se corre en pasos de 500 Hz para que el audio de TX
    ''' (frecuencia de audio menos el desplazamiento) quede entre 1500 y 2000 Hz.
    ''' Ej.: 2300 Hz -> +500 (audio 1800); 700 Hz -> -1000 (audio 1700).
    ''' </summary>
    Public Shared Function DesplazamientoFakeIt(audioHz As Double) As Integer
        Return CInt(Math.Floor(audioHz / 500)) * 500 - 1500
    End Function

    ' Un comando de ajuste: True si rigctld responde RPRT 0.
    Private Shared Function Ordenar(comando As String) As Boolean
        Dim r = Pedir(comando)
        If r = "RPRT 0" Then Return True
        UltimoError = If(r Is Nothing, Idioma.Tr("El radio dejo de responder por CAT."), Idioma.Tr("El radio respondio {0}", r))
        Return False
    End Function

    ' Envia un comando y devuelve la primera linea de la respuesta (Nothing si se corto).
    ' Se llama con el candado tomado.
    Private Shared Function Pedir(comando As String) As String
        If escritor Is Nothing Then Return Nothing
        Try
            escritor.WriteLine(comando)
            Return lector.ReadLine()
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
            Return Nothing
        End Try
    End Function

    ' Lee el dial cada segundo mientras dure esta conexion.
    Private Shared Sub Vigilar(estado As Object)
        Dim p = CType(estado, Process)
        Dim fallas = 0
        Do
            Thread.Sleep(1000)
            Dim cambio As Long = -1
            Dim motivo As String = Nothing
            SyncLock candado
                If Not activo OrElse proceso IsNot p Then Return
                Dim hz As Long
                Dim r = Pedir("f")
                If Long.TryParse(r, hz) Then
                    fallas = 0
                    If hz <> frecuenciaHz Then frecuenciaHz = hz : cambio = hz
                ElseIf p.WaitForExit(500) Then
                    motivo = MotivoCierre(p)
                Else
                    ' Un error suelto se perdona; tres seguidos, o la conexion cortada, no.
                    fallas += 1
                    If r Is Nothing OrElse fallas >= 3 Then motivo = Idioma.Tr("El radio dejo de responder por CAT.")
                End If
                If motivo IsNot Nothing Then
                    activo = False : UltimoError = motivo
                    Cerrar()
                End If
            End SyncLock
            If cambio >= 0 Then RaiseEvent FrecuenciaCambio(cambio)
            If motivo IsNot Nothing Then RaiseEvent Desconectado(motivo) : Return
        Loop
    End Sub

    Private Shared Function MotivoCierre(p As Process) As String
        p.WaitForExit()   ' vacia lo que quede de la salida de errores
        Return Idioma.Tr("rigctld se cerro: {0}", If(ultimaLineaError <> "", ultimaLineaError, p.ExitCode.ToString()))
    End Function

    ' Cierra la conexion y rigctld. Se llama con el candado tomado.
    Private Shared Sub Cerrar()
        If cliente IsNot Nothing Then
            Try : escritor.WriteLine("q") : Catch : End Try
            cliente.Close()
        End If
        cliente = Nothing : lector = Nothing : escritor = Nothing
        If proceso IsNot Nothing Then Terminar(proceso)
        proceso = Nothing
    End Sub

    Private Shared Sub Terminar(p As Process)
        Try
            If Not p.HasExited Then p.Kill() : p.WaitForExit(2000)
        Catch
        End Try
        p.Dispose()
    End Sub
End Class
End Namespace
