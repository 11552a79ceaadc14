Imports System.Runtime.InteropServices

Namespace FT8Win
''' <summary>
''' Llamadas a la DLL de FT8/FT4 (ft8_seldetec.dll, hecha sobre ft8_lib).
''' </summary>
Public Class FT8Native
    Private Const Dll As String = "ft8_seldetec.dll"

    ' Un mensaje decodificado. Score \ 1000 es el metodo (0 normal, 1 OSD, 11 o mas AP).
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Public Structure FT8Result
        Public Snr As Single
        Public TimeSec As Single  ' inicio de la senal en segundos desde el principio del audio
        Public FreqHz As Single
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=48)>
        Public Text As String
        Public Score As Integer
    End Structure

    ' Decodifica un ciclo (ft4 = 0 FT8, 1 FT4); devuelve cuantos resultados escribio (como mucho max).
    <DllImport(Dll, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function FT8_DecodeEx(audio() As Single, n As Integer, sampleRate As Integer, ft4 As Integer,
                                        <Out> resultados() As FT8Result, max As Integer) As Integer
    End Function

    ' Genera la onda del mensaje (modo 0 FT8, 1 FT4); devuelve las muestras escritas o un codigo negativo.
    <DllImport(Dll, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi)>
    Public Shared Function FT8_EncodeEx(texto As String, frecHz As Single, sampleRate As Integer, modo As Integer,
                                        <Out> bufer() As Single, max As Integer) As Integer
    End Function

    ' Indicativos conocidos para la decodificacion AP.
    <DllImport(Dll, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi)>
    Public Shared Sub FT8_SetAP(miCall As String, dxCall As String, frecRx As Single)
    End Sub
End Class
End Namespace
