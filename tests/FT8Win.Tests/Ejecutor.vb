Imports System.Reflection
Imports NUnit.Framework

Namespace FT8Win.Tests
''' <summary>
''' Corre las pruebas NUnit de este ensamblado (OneTimeSetUp, SetUp, Test, TearDown,
''' OneTimeTearDown) y termina con la linea "N passed, N failed". Un argumento filtra por nombre.
''' </summary>
Public Module Ejecutor
    ''' <summary>
    ''' Each fixture gets one instance shared by all its tests. The exit code is 0 only when nothing
    ''' failed and at least one test passed, so a filter that matches nothing returns 1.
    ''' </summary>
    Public Function Main(args As String()) As Integer
        Dim bien = 0, mal = 0
        For Each tipo In GetType(Ejecutor).Assembly.GetTypes().Where(Function(t) t.GetCustomAttributes(GetType(TestFixtureAttribute), True).Any()).OrderBy(Function(t) t.Name)
            Dim metodos = tipo.GetMethods()
            Dim pruebas = metodos.Where(Function(m) m.GetCustomAttributes(GetType(TestAttribute), True).Any() AndAlso
                                            (args.Length = 0 OrElse (tipo.Name & "." & m.Name).Contains(args(0)))).ToList()
            ' A fixture with no matching tests is skipped without running its set-up or tear-down.
            If pruebas.Count = 0 Then Continue For
            Dim objeto = Activator.CreateInstance(tipo)
            ' A OneTimeSetUp error is reported as the failure of every test in the fixture, while
            ' TearDown still runs after each.
            Dim fallo As Exception = Correr(objeto, metodos, GetType(OneTimeSetUpAttribute))
            For Each prueba In pruebas
                ' The fixture error wins first, then a SetUp error. Only if both are absent is the
                ' test invoked, so a failed SetUp skips the test.
                Dim err = If(fallo, If(Correr(objeto, metodos, GetType(SetUpAttribute)), Invocar(objeto, prueba)))
                Dim cierre = Correr(objeto, metodos, GetType(TearDownAttribute))
                ' A TearDown error is reported only when the test itself passed.
                If err Is Nothing Then err = cierre
                If err Is Nothing Then
                    bien += 1 : Console.WriteLine("ok    " & tipo.Name & "." & prueba.Name)
                Else
                    mal += 1 : Console.WriteLine("FAIL  " & tipo.Name & "." & prueba.Name & ": " & err.ToString())
                End If
            Next
            ' Errors from OneTimeTearDown are ignored.
            Correr(objeto, metodos, GetType(OneTimeTearDownAttribute))
        Next
        Console.WriteLine($"{bien} passed, {mal} failed")
        Return If(mal = 0 AndAlso bien > 0, 0, 1)
    End Function

    Private Function Correr(objeto As Object, metodos As MethodInfo(), atributo As Type) As Exception
        ' Stops at the first method that throws, so later methods with the same attribute don't
        ' run.
        For Each m In metodos.Where(Function(x) x.GetCustomAttributes(atributo, True).Any())
            Dim err = Invocar(objeto, m)
            If err IsNot Nothing Then Return err
        Next
        Return Nothing
    End Function

    Private Function Invocar(objeto As Object, m As MethodInfo) As Exception
        Try
            Dim r = m.Invoke(objeto, Nothing)
            ' Una prueba asincrona se espera atendiendo los mensajes de la ventana, por si su
            ' continuacion vuelve al hilo de la ventana.
            Dim tarea = TryCast(r, Task)
            If tarea IsNot Nothing Then
                Do Until tarea.IsCompleted
                    Application.DoEvents() : Threading.Thread.Sleep(5)
                Loop
                ' GetResult rethrows the task's own exception so the catches below report it.
                tarea.GetAwaiter().GetResult()
            End If
            Return Nothing
        Catch ex As TargetInvocationException
            ' Invoke wraps whatever the method threw, so the inner exception is returned instead.
            Return ex.InnerException
        Catch ex As Exception
            Return ex
        End Try
    End Function
End Module
End Namespace
