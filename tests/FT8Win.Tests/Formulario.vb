Imports System.Reflection

Namespace FT8Win.Tests
''' <summary>Form1 tal como lo crea el programa, y acceso a sus miembros privados.</summary>
Public Class Formulario
    Implements IDisposable

    ''' <summary>
    ''' The form under test: every reflective call, read and write below acts on this one instance.
    ''' </summary>
    Public ReadOnly Form As Form1

    ''' <summary>
    ''' Show raises Load and builds the controls, and DoEvents runs the pending messages, so each
    ''' test starts from the form as the program displays it.
    ''' </summary>
    Public Sub New()
        Form = New Form1()
        Form.Show()
        Application.DoEvents()
    End Sub

    Public Function Llamar(nombre As String, ParamArray args() As Object) As Object
        ' Takes the first method, public or private, instance or static, whose name and parameter
        ' count match. Overloads with the same count are not told apart by type. If nothing
        ' matches, First throws.
        Dim m = GetType(Form1).GetMethods(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).
            First(Function(x) x.Name = nombre AndAlso x.GetParameters().Length = args.Length)
        Try
            ' Static methods are invoked with no target.
            Return m.Invoke(If(m.IsStatic, Nothing, Form), args)
        Catch ex As TargetInvocationException
            ' Rethrows the method's own exception, so assertions see it and not the reflection
            ' wrapper.
            Throw ex.InnerException
        End Try
    End Function

    Public Property Campo(nombre As String) As Object
        Get
            Return Buscar(nombre).GetValue(Form)
        End Get
        Set(value As Object)
            Buscar(nombre).SetValue(Form, value)
        End Set
    End Property

    ' Los campos WithEvents se guardan como "_nombre".
    Private Shared Function Buscar(nombre As String) As FieldInfo
        ' Tries the exact name first and then the underscore form. If neither field exists, the
        ' result is Nothing and GetValue or SetValue fails.
        Return If(GetType(Form1).GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic),
                  GetType(Form1).GetField("_" & nombre, BindingFlags.Instance Or BindingFlags.NonPublic))
    End Function

    ''' <summary>
    ''' Disposing the form closes it, so each test leaves no window behind.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
    End Sub
End Class
End Namespace
