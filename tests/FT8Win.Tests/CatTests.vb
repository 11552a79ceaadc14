Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports NUnit.Framework

Namespace FT8Win.Tests
''' <summary>Cat contra un rigctld real (stubs/hamlib/rigctld.exe) con el radio de prueba de Hamlib (modelo 1).</summary>
<TestFixture>
Public Class CatTests
    ''' <summary>
    ''' The folder that holds rigctld, found once by climbing from the test output directory.
    ''' </summary>
    Private carpeta As String
    ''' <summary>
    ''' Values raised by Cat's events. They are cleared after each test, so each test sees only its
    ''' own events.
    ''' </summary>
    Private cambios As New List(Of Long)
    Private caidas As New List(Of String)

    <OneTimeSetUp>
    Public Sub Preparar()
        Dim d = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(d.FullName, "stubs", "hamlib"))
            d = d.Parent
        Loop
        carpeta = Path.Combine(d.FullName, "stubs", "hamlib")
        ' The handlers are attached once for the whole fixture, not for each test.
        AddHandler Cat.FrecuenciaCambio, Sub(hz) cambios.Add(hz)
        AddHandler Cat.Desconectado, Sub(m) caidas.Add(m)
    End Sub

    <TearDown>
    Public Sub Soltar()
        ' Disconnecting after every test lets the next Conectar start its own rigctld.
        Cat.Desconectar()
        cambios.Clear() : caidas.Clear()
    End Sub

    Private Shared Function Campo(nombre As String) As Object
        ' Reads a private shared field of Cat by name through reflection, so "cliente" and
        ' "proceso" must match Cat's field names.
        Return GetType(Cat).GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function

    Private Shared Function Esperar(condicion As Func(Of Boolean)) As Boolean
        ' Polls every 100 ms for up to 5 s. The last check returns the real state, so a condition
        ' met exactly at timeout still passes.
        Dim fin = DateTime.UtcNow.AddSeconds(5)
        Do Until condicion() OrElse DateTime.UtcNow > fin
            Threading.Thread.Sleep(100)
        Loop
        Return condicion()
    End Function

    <Test>
    Public Sub SigueAlRadioYLoManeja()
        Assert.That(Cat.Conectar(carpeta, 1, "", 9600, "PKTUSB"), [Is].True, Cat.UltimoError)
        Assert.That(Cat.Conectado, [Is].True)
        ' Otro cliente del mismo rigctld hace de operador que mueve el dial y mira el PTT.
        Dim destino = CType(CType(Campo("cliente"), TcpClient).Client.RemoteEndPoint, IPEndPoint)
        ' Cat's socket goes to a rigctld on loopback, and the second client below joins that same
        ' port to act as the operator.
        Assert.That(destino.Address, [Is].EqualTo(IPAddress.Loopback))
        Using otro As New TcpClient("127.0.0.1", destino.Port)
            Dim lector As New StreamReader(otro.GetStream())
            Dim escritor As New StreamWriter(otro.GetStream()) With {.AutoFlush = True, .NewLine = vbLf}
            Dim pedir = Function(c As String) As String
                            escritor.WriteLine(c) : Return lector.ReadLine()
                        End Function
            ' rigctld answers "m" with two lines, the mode and then the passband, so the next
            ' ReadLine throws away the passband.
            Assert.That(pedir("m"), [Is].EqualTo("PKTUSB"))
            lector.ReadLine()
            Assert.That(Cat.PonerFrecuencia(7074000), [Is].True)
            Assert.That(pedir("f"), [Is].EqualTo("7074000"))
            Assert.That(Cat.PonerPtt(True), [Is].True)
            Assert.That(pedir("t"), [Is].EqualTo("1"))
            Assert.That(Cat.PonerPtt(False), [Is].True)
            Assert.That(pedir("t"), [Is].EqualTo("0"))
            ' Changes the frequency as if from the radio's dial, and rigctld replies "RPRT 0" on
            ' success.
            Assert.That(pedir("F 14074000"), [Is].EqualTo("RPRT 0"))
        End Using
        ' Solo se avisa el cambio hecho en el radio, no el de PonerFrecuencia.
        Assert.That(Esperar(Function() cambios.Count > 0), [Is].True)
        ' Only the 14074000 set by the other client is reported, not the 7074000 that Cat set
        ' itself.
        Assert.That(cambios, [Is].EqualTo({14074000L}))
        Assert.That(Cat.Frecuencia, [Is].EqualTo(14074000L))
    End Sub

    <Test>
    Public Sub AvisaCuandoRigctldSeCierra()
        Assert.That(Cat.Conectar(carpeta, 1, "", 0, ""), [Is].True, Cat.UltimoError)
        ' Kills Cat's rigctld process directly to trigger the Desconectado event.
        CType(Campo("proceso"), Process).Kill()
        Assert.That(Esperar(Function() caidas.Count > 0), [Is].True)
        ' The prefix comes from the translated template with an empty argument, so the check holds
        ' in any language.
        Assert.That(caidas(0), [Does].StartWith(Idioma.Tr("rigctld se cerro: {0}", "")))
        Assert.That(Cat.Conectado, [Is].False)
        Assert.That(Cat.PonerPtt(True), [Is].False)
    End Sub

    <Test>
    Public Sub ModeloInexistenteNoConecta()
        ' rigctld exits on a model number it doesn't know, so Conectar fails and UltimoError has
        ' the same "closed" prefix.
        Assert.That(Cat.Conectar(carpeta, 999999, "", 0, ""), [Is].False)
        Assert.That(Cat.Conectado, [Is].False)
        Assert.That(Cat.UltimoError, [Does].StartWith(Idioma.Tr("rigctld se cerro: {0}", "")))
    End Sub

    <Test>
    Public Sub FakeItDejaElAudioEntre1500y2000()
        ' The offset is a multiple of 500 chosen so that audio minus offset lands in 1500–1999:
        ' 2300−500=1800, 700+1000=1700, and 1999 needs no shift.
        Assert.That(Cat.DesplazamientoFakeIt(2300), [Is].EqualTo(500))
        Assert.That(Cat.DesplazamientoFakeIt(700), [Is].EqualTo(-1000))
        Assert.That(Cat.DesplazamientoFakeIt(1999), [Is].EqualTo(0))
        For f = 100 To 4000 Step 25
            Dim d = Cat.DesplazamientoFakeIt(f)
            Assert.That(d Mod 500, [Is].EqualTo(0))
            Assert.That(f - d, [Is].InRange(1500, 1999), "audio " & f)
        Next
    End Sub
End Class
End Namespace
