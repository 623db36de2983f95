' Part of the stand-in for the .NET Framework's Microsoft.JScript runtime (Mono has none): the base
' of every class that JScriptCodeProvider compiles. Its methods hand the script to Jint to run.
Imports Jint

Namespace Microsoft.JScript

    ''' <summary>
    ''' One instance of a compiled script class. Each instance has its own Jint engine, in which the
    ''' class body (fields and functions, as JScriptCodeProvider turned them into plain JavaScript)
    ''' has run once, so the fields hold per instance what the setters store. The compiled class
    ''' passes that body to the constructor and forwards each of its public methods to
    ''' InvokeScriptFunction.
    ''' </summary>
    Public MustInherit Class JintScriptClass

        Private Shared ReadOnly pPreparados As New Concurrent.ConcurrentDictionary(Of String, Prepared(Of Acornima.Ast.Script))
        Private ReadOnly pMotor As Engine

        ''' <summary>
        ''' Runs the class body in a new engine. A script that calls .NET code can catch what that
        ''' code throws, as under JScript, and reach the .NET types of mscorlib by their full names.
        ''' </summary>
        Protected Sub New(cuerpoClase As String)
            pMotor = New Engine(Sub(o)
                                    o.CatchClrExceptions()
                                    o.AllowClr()
                                    o.SetTypeConverter(Function(m) New JintTypeConverter(m))
                                    o.Interop.CreateClrObject = Function(obj) New JSObject()
                                End Sub)
            pMotor.Execute(pPreparados.GetOrAdd(cuerpoClase, Function(s) Engine.PrepareScript(s)))
        End Sub

        ''' <summary>
        ''' Calls the script function of that name with the arguments and returns its result as a
        ''' .NET value (Nothing for undefined and null).
        ''' </summary>
        Protected Function InvokeScriptFunction(nombre As String, argumentos As Object()) As Object
            Return JintTypeConverter.ToClr(pMotor.Invoke(nombre, argumentos).ToObject())
        End Function

    End Class

End Namespace
