' Stand-in for Microsoft.JScript.JScriptCodeProvider of the .NET Framework (Mono has no JScript
' compiler). It builds no JScript compiler: it turns a JScript class into plain JavaScript, checks
' it with Jint's parser and emits a .NET class whose methods hand the script to Jint to run.
Imports System.CodeDom.Compiler
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Text.RegularExpressions

Namespace Microsoft.JScript

    ''' <summary>
    ''' Compiles a source of the form "package P { class C { var f=null; public function M(a,b) {...} } }"
    ''' into an assembly holding the .NET class P.C (C alone without a package). The class body, with
    ''' the package and class headers, member modifiers and type annotations taken out, is the
    ''' JavaScript that each instance runs in its own Jint engine (see JintScriptClass). Every
    ''' "public function" becomes a public method of the same name taking that many Object
    ''' arguments and returning Object. Syntax errors come back in Errors, with the line and column
    ''' of the source given.
    ''' </summary>
    Public Class JScriptCodeProvider

        Private Shared ReadOnly RePaquete As New Regex("\bpackage\s+([\w.$]+)\s*\{")
        Private Shared ReadOnly ReClase As New Regex("\bclass\s+([\w$]+)\s*\{")
        Private Shared ReadOnly ReFuncionPublica As New Regex("\bpublic\s+function\s+([\w$]+)\s*\(([^)]*)\)")
        Private Shared ReadOnly ReModificador As New Regex("\b(public|private|protected|internal|static|final|override|hide)\s+(?=(function|var|const)\b)")
        Private Shared ReadOnly ReVarTipada As New Regex("(\bvar\s+[\w$]+)\s*:\s*[\w.$]+(\[\])*")
        Private Shared ReadOnly ReCabeceraFuncion As New Regex("(\bfunction\s*[\w$]*\s*)\(([^)]*)\)(\s*:\s*[\w.$]+(\[\])*)?")
        Private Shared ReadOnly ReTipoParametro As New Regex("\s*:\s*[\w.$]+(\[\])*")

        ''' <summary>
        ''' Compiles the first source (the callers give one). With GenerateInMemory False and an
        ''' OutputAssembly the assembly is also written to that file, and its name is the file's name
        ''' without extension, so a later run can find it loaded or load it from disk. No temporary
        ''' files are written. The assembly is a library whatever GenerateExecutable says: a class
        ''' has no global code to run as an entry point.
        ''' </summary>
        Public Function CompileAssemblyFromSource(options As CompilerParameters, ParamArray sources As String()) As CompilerResults
            Dim resultado As New CompilerResults(options.TempFiles)
            Dim fuente As String = sources(0)
            Dim paquete As Match = RePaquete.Match(fuente)
            Dim clase As Match = ReClase.Match(fuente, If(paquete.Success, paquete.Index + paquete.Length, 0))
            If Not clase.Success Then
                resultado.Errors.Add(New CompilerError(options.OutputAssembly, 1, 1, "JS1002", "A class is expected: the compiler compiles one class, with or without a package"))
                Return resultado
            End If

            ' The headers become their own line breaks and their closing braces are dropped, so every
            ' line keeps its number.
            Dim cuerpo As String = fuente.Substring(0, clase.Index) & SoloSaltos(clase.Value) & fuente.Substring(clase.Index + clase.Length)
            If paquete.Success Then cuerpo = cuerpo.Substring(0, paquete.Index) & SoloSaltos(paquete.Value) & cuerpo.Substring(paquete.Index + paquete.Length)
            For i As Integer = 1 To If(paquete.Success, 2, 1)
                Dim cierre As Integer = cuerpo.LastIndexOf("}"c)
                If cierre >= 0 Then cuerpo = cuerpo.Remove(cierre, 1)
            Next
            Dim funciones As New Dictionary(Of String, Integer)
            For Each f As Match In ReFuncionPublica.Matches(cuerpo)
                funciones(f.Groups(1).Value) = f.Groups(2).Value.Split(","c).Count(Function(p) p.Trim <> String.Empty)
            Next
            cuerpo = ReModificador.Replace(cuerpo, String.Empty)
            cuerpo = ReVarTipada.Replace(cuerpo, "$1")
            cuerpo = ReCabeceraFuncion.Replace(cuerpo, Function(m) m.Groups(1).Value & "(" & ReTipoParametro.Replace(m.Groups(2).Value, String.Empty) & ")")

            Try
                Jint.Engine.PrepareScript(cuerpo)
            Catch ex As Jint.ScriptPreparationException When TypeOf ex.InnerException Is Acornima.ParseErrorException
                Dim pe As Acornima.ParseErrorException = ex.InnerException
                resultado.Errors.Add(New CompilerError(options.OutputAssembly, pe.LineNumber, pe.Column + 1, "JS1002", pe.Description))
                Return resultado
            End Try

            Dim nombreTipo As String = If(paquete.Success, paquete.Groups(1).Value & ".", String.Empty) & clase.Groups(1).Value
            resultado.CompiledAssembly = Emitir(options, nombreTipo, cuerpo, funciones, resultado)
            Return resultado
        End Function

        Private Shared Function SoloSaltos(texto As String) As String
            Return New String(texto.Where(Function(c) c = vbLf).ToArray())
        End Function

        ''' <summary>
        ''' Emits the class: a constructor that passes the body to JintScriptClass, and per function
        ''' a method that packs its arguments into an array for InvokeScriptFunction.
        ''' </summary>
        Private Shared Function Emitir(options As CompilerParameters, nombreTipo As String, cuerpo As String, funciones As Dictionary(Of String, Integer), resultado As CompilerResults) As Assembly
            Dim guardar As Boolean = Not options.GenerateInMemory AndAlso Not String.IsNullOrEmpty(options.OutputAssembly)
            Dim nombreAsm As String = If(guardar, IO.Path.GetFileNameWithoutExtension(options.OutputAssembly.Replace("\"c, "/"c)), "js" & Guid.NewGuid.ToString("N"))
            Dim fichero As String = If(guardar, IO.Path.GetFileName(options.OutputAssembly), Nothing)
            Dim ab As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName(nombreAsm),
                If(guardar, AssemblyBuilderAccess.RunAndSave, AssemblyBuilderAccess.Run),
                If(guardar, IO.Path.GetDirectoryName(IO.Path.GetFullPath(options.OutputAssembly)), Nothing))
            Dim mb As ModuleBuilder = If(guardar, ab.DefineDynamicModule(nombreAsm, fichero), ab.DefineDynamicModule(nombreAsm))
            Dim tb As TypeBuilder = mb.DefineType(nombreTipo, TypeAttributes.Public Or TypeAttributes.Class, GetType(JintScriptClass))

            Dim il As ILGenerator = tb.DefineConstructor(MethodAttributes.Public, CallingConventions.Standard, Type.EmptyTypes).GetILGenerator()
            il.Emit(OpCodes.Ldarg_0)
            il.Emit(OpCodes.Ldstr, cuerpo)
            il.Emit(OpCodes.Call, GetType(JintScriptClass).GetConstructor(BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {GetType(String)}, Nothing))
            il.Emit(OpCodes.Ret)

            Dim invocar As MethodInfo = GetType(JintScriptClass).GetMethod("InvokeScriptFunction", BindingFlags.Instance Or BindingFlags.NonPublic)
            For Each f In funciones
                il = tb.DefineMethod(f.Key, MethodAttributes.Public, GetType(Object), Enumerable.Repeat(GetType(Object), f.Value).ToArray()).GetILGenerator()
                il.Emit(OpCodes.Ldarg_0)
                il.Emit(OpCodes.Ldstr, f.Key)
                il.Emit(OpCodes.Ldc_I4, f.Value)
                il.Emit(OpCodes.Newarr, GetType(Object))
                For i As Integer = 0 To f.Value - 1
                    il.Emit(OpCodes.Dup)
                    il.Emit(OpCodes.Ldc_I4, i)
                    il.Emit(OpCodes.Ldarg, i + 1)
                    il.Emit(OpCodes.Stelem_Ref)
                Next
                il.Emit(OpCodes.Call, invocar)
                il.Emit(OpCodes.Ret)
            Next
            tb.CreateType()
            If guardar Then
                ab.Save(fichero)
                resultado.PathToAssembly = IO.Path.GetFullPath(options.OutputAssembly)
            End If
            Return ab
        End Function

    End Class

End Namespace
