Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
Imports System.Threading
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Namespace FT8Win
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits Form

    Private WithEvents btnEscuchar As New Button
    Private barraNivel As New BarraNivel
    Private lblReloj As New Label
    Private lblFrecRx As New Label
    Private WithEvents cascada As New Cascada
    Private frecRx As Single = 1500
    ''' <summary>
    ''' FftM must stay log2(FftN), so 12 goes with 4096. At 12000 Hz a 4096-sample window spans
    ''' about 0.34 s, with bins about 2.93 Hz wide.
    ''' </summary>
    Private Const FftN As Integer = 4096
    Private Const FftM As Integer = 12
    ''' <summary>
    ''' A hop of half the window gives 50% overlap, so about 5.9 new waterfall lines per second at
    ''' 12000 Hz.
    ''' </summary>
    Private Const FftSalto As Integer = 2048
    Private bufferCascada As New List(Of Single)(FftN * 2)
    Private ventanaFft() As Single
    ''' <summary>
    ''' -1 means no cycle has been processed yet, so the first real cycle number always differs from
    ''' it.
    ''' </summary>
    Private ultimoCicloCascada As Long = -1
    Private lblEstado As New Label
    Private menuPrincipal As New MenuStrip
    Private mnuEntrada As New ToolStripMenuItem
    Private mnuSalida As New ToolStripMenuItem
    Private WithEvents mnuPuerto As New ToolStripMenuItem
    Private WithEvents mnuProbarPtt As New ToolStripMenuItem
    Private mnuPsk As New ToolStripMenuItem With {.CheckOnClick = True}
    Private entradaSel As Integer = -1
    Private salidaSel As Integer = -1
    Private puertoSel As String = ""
    Private lineaPtt As Integer = 0   ' 0=RTS, 1=DTR, 2=RTS+DTR, 3=CAT
    Private pruebaPttActiva As Boolean = False
    Private inicioPruebaPtt As DateTime
    ''' <summary>
    ''' The PTT test is limited to this many seconds.
    ''' </summary>
    Private Const MaxPruebaPttSeg As Integer = 30
    Private chkAutoSeq As New CheckBox
    Private chkCola As New CheckBox
    Private lblQso As New Label
    Private miCallValor As String = Autor
    Private miGridValor As String = "EK70"
    Private WithEvents mnuEstacion As New ToolStripMenuItem
    Private cmbBanda As New ComboBox
    Private txtDialOtra As New TextBox
    Private WithEvents txtMensaje As New TextBox
    Private numFrecTx As New NumericUpDown
    Private chkPar As New CheckBox
    Private WithEvents btnTx As New Button
    Private WithEvents btnCQ As New Button
    Private WithEvents btnLog As New Button
    Private WithEvents btnReset As New Button
    Private WithEvents lnkPendientes As New LinkLabel
    Private subiendoPendientes As Boolean = False
    ''' <summary>
    ''' The first retry of pending uploads comes one minute after start. Later retries use
    ''' MinutosReintento.
    ''' </summary>
    Private proximoReintento As DateTime = DateTime.UtcNow.AddMinutes(1)
    Private proximaRevision As DateTime = DateTime.MinValue
    Private Const MinutosReintento As Integer = 10
    Private WithEvents btnTune As New Button
    Private WithEvents trkTx As New TrackBar
    Private lblNivelTx As New Label
    Private lblTx As New Label
    Private WithEvents lstMensajes As New ListBox
    Private lblColumnas As New Label
    Private ayudaLista As New ToolTip
    Private indiceAyuda As Integer = -1
    Private WithEvents tmrTx As New System.Windows.Forms.Timer
    Private WithEvents tmrGuardar As New System.Windows.Forms.Timer With {.Interval = 1000}
    Private cargandoConfig As Boolean = False
    Private Const SampleRate As Integer = 12000
    Private Const LatenciaAudio As Single = 0.2F

    ' --- Buffer de audio y decodificación ---
    Private WithEvents cmbModo As New ComboBox
    Private modoFT4 As Boolean = False
    Private modoJtty As Boolean = False

    Private ReadOnly Property Periodo As Double
        Get
            ' Only modoFT4 is checked, so the JTTY mode gets the 15 s FT8 values here and in the
            ' two properties below.
            Return If(modoFT4, 7.5, 15.0)
        End Get
    End Property

    Private ReadOnly Property ModoDll As Integer
        Get
            ' The JTTY mode also returns 0 here, the same as FT8.
            Return If(modoFT4, 1, 0)
        End Get
    End Property

    Private ReadOnly Property SegundoDecodificar As Double
        Get
            ' Decoding starts this many seconds into the period. That is 6.3 of 7.5 s in FT4 and
            ' 14 of 15 s in FT8, leaving a small margin before the next cycle.
            Return If(modoFT4, 6.3, 14.0)
        End Get
    End Property

    Private jtty As JttyMotor
    Private ReadOnly jttyCandado As New Object()
    ''' <summary>
    ''' The initial capacity holds one second of samples at 12000 Hz.
    ''' </summary>
    Private ReadOnly jttyCola As New List(Of Short)(SampleRate)
    Private jttyHilo As Thread
    Private jttyReiniciar As Boolean = False
    Private ReadOnly jttyLineas As New Dictionary(Of Long, Decodificado)
    Private Const MaxLetrasJtty As Integer = 80
    Private Const AnchoJttyHz As Single = 94.0!
    Private lblMensaje As Label
    Private pnlMacros As New Panel
    Private ReadOnly botonesMacro As New List(Of Button)
    Private Const NumMacros As Integer = 16
    Private Const IntercambioDef As String = "599 %G"
    ''' <summary>
    ''' A VB upper bound of NumMacros - 1 gives exactly NumMacros elements.
    ''' </summary>
    Private macroNombre(NumMacros - 1) As String
    Private macroTexto(NumMacros - 1) As String
    Private intercambioJtty As String = IntercambioDef
    Private ReadOnly colaJtty As New List(Of String)
    Private autoCqActivo As Boolean = False
    Private cqAutoHechos As Integer = 0
    Private proximoCqAuto As DateTime = DateTime.MaxValue
    Private ultimoCqJtty As DateTime = DateTime.MinValue
    Private Const MaxCqAuto As Integer = 30
    Private chkAutoCq As New CheckBox
    Private numAutoCq As New NumericUpDown
    Private numSerie As New NumericUpDown
    Private chkBanco As New CheckBox
    Private btnMacros As New Button
    Private lblCola As New Label
    Private ReadOnly ayudaMacros As New ToolTip
    Private grpQso As GroupBox
    Private lblAyudaColores As Label
    Private WithEvents waveIn As WaveInEvent
    ''' <summary>
    ''' Capacity of 16 s at 12000 Hz (192000 samples) holds a full 15 s FT8 cycle with a second to
    ''' spare.
    ''' </summary>
    Private bufferCiclo As New List(Of Single)(SampleRate * 16)
    Private cicloActual As Long = -1
    Private cicloIncompleto As Boolean = True
    Private yaDecodificado As Boolean = False
    Private picoNivel As Single = 0

    ' --- Transmisión por audio (señal FT8 generada en la PC) ---
    Private Const SampleRateTx As Integer = 48000
    Private Const LatenciaSalida As Double = 0.1
    Private Const MaxInicioTardeFT8 As Double = 1.5 ' s de la 2ª fase: más tarde, se presenta como nuevo CQ
    Private Const MaxInicioTardeFT4 As Double = 0.6 ' en FT4, seguir hasta muy al inicio de la siguiente fase
    Private Const MaxTransmisiones As Integer = 12
    Private puertoPtt As System.IO.Ports.SerialPort
    Private planActual As PlanTx
    Private txArmado As Boolean = False
    Private txEnCurso As Boolean = False
    Private cicloTx As Long = -1
    Private dispositivoSalida As Integer = 0
    Private volumenTx As Single = 0.5F
    Private volumenEnCurso As NAudio.Wave.SampleProviders.VolumeSampleProvider
    Private mostrandoTx As Boolean = False
    Private transmisionesHechas As Integer = 0   ' transmisiones ya iniciadas en el QSO activo
    Private dialCatHz As Long = 0
    Private vfoDesplazado As Boolean = False
    Private cambiandoDesdeCat As Boolean = False

    ' --- Tono guía / Tune (emisión continua de 1500 Hz) ---
    Private tuneActivo As Boolean = False
    Private tuneSalida As WaveOutEvent
    Private tuneGenerador As SignalGenerator
    Private inicioTune As DateTime
    ''' <summary>
    ''' Tune output is limited to this many seconds.
    ''' </summary>
    Private Const MaxTuneSeg As Integer = 60

    ' --- Estado del QSO y registro de contactos ---
    Private dxCall As String = ""
    Private dxGrid As String = ""
    Private reporteEnviado As String = ""   ' report que enviamos (nuestro, en el QSO)
    Private reporteRecibido As String = ""  ' report que recibimos
    Private ultimoRegistrado As String = ""  ' última respuesta al registro
    Private ultimoRegistroAdif As String = ""    ' registro adif completo
    Private llamadores As New Dictionary(Of String, Decodificado)
    Private Const CiclosEnCola As Integer = 4
    Private horaUltimoRegistro As DateTime = DateTime.MinValue
    Public Const VersionPrograma As String = "2.0.2"
    Public Const Autor As String = "IXREZO"
    Private Shared _icono As Icon
    Public Shared ReadOnly Property IconoSeldetec As Icon
        Get
            ' The icon is loaded on first access and then shared by every form instance.
            If _icono Is Nothing Then _icono = My.Resources.Seldetec
            Return _icono
        End Get
    End Property
    Public Shared ReadOnly NombrePrograma As String = "Pakö"
    Public Shared ReadOnly Property TituloPrograma As String
        Get
            ' The title is rebuilt on every read, so the text from Idioma.Tr follows the current
            ' language.
            Return NombrePrograma & " V." & VersionPrograma & "   " & Idioma.Tr("El comunicador Bribri") & "   by " & Autor
        End Get
    End Property
    Private Shared ReadOnly Servicios As String() = {"QRZ", "eQSL", "LoTW"}
    ''' <summary>
    ''' Zero-width characters can be added to text as markers without changing how it looks.
    ''' </summary>
    Private Shared ReadOnly MarcaBien As String = ChrW(&H200B)
    Private Shared ReadOnly MarcaError As String = ChrW(&H200C)
    Private ReadOnly gridsVistos As New Dictionary(Of String, String)

    Private ventanaTrafico As FrmTrafico
    Private ReadOnly ayudaCat As New ToolTip
    Private leyendoOpcionesMacro As Boolean = False
    Private components As System.ComponentModel.IContainer
    Private Shared ReadOnly NombresLineaPtt As String() = {"RTS", "DTR", "RTS + DTR", "CAT"}
    ''' <summary>
    ''' This array and MacroTextoDef are read by the same index, so each must keep NumMacros (16)
    ''' entries in the same order.
    ''' </summary>
    Private Shared ReadOnly MacroNombreDef As String() = {"CQ", "EXCH", "TU CQ", "MY", "HIS", "NOW",
        "AGN?", "MY EX", "TU 73", "R EX", "QRZ?", "PSE K", "73 GL", "QSL", "QTH", "NR?"}
    Private Shared ReadOnly MacroTextoDef As String() = {"CQ %M CQ", "%H %E", "%H TU CQ %M CQ%L", "%M",
        "%H", "TU NOW %Q %E%L", "%H AGN?", "%E", "%H TU 73%L", "%H R %E",
        "QRZ?", "PSE K", "73 GL", "QSL LOTW", "QTH %G", "NR?"}
    ''' <summary>
    ''' Unix epoch in UTC, the reference for counting seconds.
    ''' </summary>
    Private Shared ReadOnly Epoca As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    ''' <summary>
    ''' Each entry is the band and the dial frequency in MHz, separated by two spaces. 6m appears
    ''' twice with different dials.
    ''' </summary>
    Private Shared ReadOnly FrecuenciasFT8() As String = {
        "160m  1.840", "80m  3.573", "60m  5.357", "40m  7.074", "30m  10.136",
        "20m  14.074", "17m  18.100", "15m  21.074", "12m  24.915", "10m  28.074",
        "6m  50.313", "6m  50.323",
        "4m  70.154", "2m  144.174", "1.25m  222.174",
        "70cm  432.174", "23cm  1296.174"
    }
    Private Shared ReadOnly FrecuenciasFT4() As String = {
        "80m  3.575", "40m  7.0475", "30m  10.140", "20m  14.080", "17m  18.104",
        "15m  21.140", "12m  24.919", "10m  28.180",
        "6m  50.318", "2m  144.170"
    }
    ' Frecuencias de llamada habituales de RTTY (audio dentro de la SSB)
    Private Shared ReadOnly FrecuenciasJTTY() As String = {
        "160m  1.838", "80m  3.575", "40m  7.090", "30m  10.140", "20m  14.090",
        "17m  18.100", "15m  21.090", "12m  24.920", "10m  28.090"
    }
    ''' <summary>
    ''' Letters must be upper case. The pattern takes an optional prefix of up to 4 characters with
    ''' a slash, then 1-3 characters, one digit, 1-4 letters, and an optional slash suffix.
    ''' </summary>
    Private Shared ReadOnly PatronIndicativo As New Regex("^([A-Z0-9]{1,4}/)?[A-Z0-9]{1,3}[0-9][A-Z]{1,4}(/[A-Z0-9]{1,4})?$")

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
End Namespace
