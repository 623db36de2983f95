Imports System.IO
Imports System.Reflection

Namespace _UtilDll

    ''' <summary>
    ''' Runs code of an outside assembly (.dll) that a result action names.
    ''' </summary>
    Public NotInheritable Class cUtilDll

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Loads the assembly at aRutaDll and calls the public shared method aMetodo of the class
        ''' aClase with aArgumentos; the value it returns is left in aResultado. aClase is the full
        ''' type name ("Espacio.Clase"); a bare class name or a namespace is also accepted, and then
        ''' the first class of the assembly there that has the method is used. Any failure (missing
        ''' file, class or method, or an error inside the method) is thrown to the caller.
        ''' </summary>
        Public Shared Sub ExeDllStaticMethod(ByVal aRutaDll As String, ByVal aMetodo As String, ByVal aClase As String,
                                             ByRef aResultado As Object, ByVal aArgumentos As Object())
            If Not File.Exists(aRutaDll) Then Throw New FileNotFoundException("Dll not found: " & aRutaDll, aRutaDll)
            Dim Ensamblado As Assembly = Assembly.LoadFrom(aRutaDll)
            Const Flags As BindingFlags = BindingFlags.Public Or BindingFlags.Static Or BindingFlags.IgnoreCase
            Dim Tipo As Type = Ensamblado.GetType(aClase, False, True)
            If Tipo Is Nothing Then
                Tipo = Ensamblado.GetTypes().FirstOrDefault(Function(t) _
                    (String.Equals(t.Name, aClase, StringComparison.OrdinalIgnoreCase) OrElse
                     String.Equals(t.Namespace, aClase, StringComparison.OrdinalIgnoreCase)) AndAlso
                    t.GetMethods(Flags).Any(Function(m) String.Equals(m.Name, aMetodo, StringComparison.OrdinalIgnoreCase)))
            End If
            If Tipo Is Nothing Then Throw New TypeLoadException("Class '" & aClase & "' with method '" & aMetodo & "' not found in " & aRutaDll)
            aResultado = Tipo.InvokeMember(aMetodo, Flags Or BindingFlags.InvokeMethod, Type.DefaultBinder, Nothing,
                                           If(aArgumentos, New Object() {}))
        End Sub

    End Class

End Namespace
