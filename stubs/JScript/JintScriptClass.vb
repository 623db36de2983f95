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
        ''' code throws, as under JScript, and reach the .NET types of mscorlib by their full names,
        ''' and reads a property with parameters by calling it, as under JScript: o.getValue('x').
        ''' </summary>
        Protected Sub New(cuerpoClase As String)
            pMotor = New Engine(Sub(o)
                                    o.CatchClrExceptions()
                                    o.AllowClr()
                                    o.SetTypeConverter(Function(m) New JintTypeConverter(m))
                                    o.Interop.CreateClrObject = Function(obj) New JSObject()
                                    o.SetTypeResolver(New Jint.Runtime.Interop.TypeResolver With {.MemberNameCreator = AddressOf NombresDeMiembro, .MemberFilter = AddressOf MiembroVisible})
                                    o.Interop.MemberAccessor = AddressOf PropiedadAntesQueIndice
                                End Sub)
            pMotor.Execute(pPreparados.GetOrAdd(cuerpoClase, Function(s) Engine.PrepareScript(s)))
        End Sub

        ''' <summary>
        ''' A property with parameters other than the type's default one (the indexer) is hidden...
        ''' </summary>
        Private Shared Function MiembroVisible(m As System.Reflection.MemberInfo) As Boolean
            Return Not (TypeOf m Is System.Reflection.PropertyInfo AndAlso EsPropiedadConParametros(m)) AndAlso Jint.Runtime.Interop.TypeResolver.Default.MemberFilter(m)
        End Function

        ''' <summary>
        ''' ...and its getter goes by the property's name, so the script calls it. Every other member
        ''' goes by its own name.
        ''' </summary>
        Private Shared Iterator Function NombresDeMiembro(m As System.Reflection.MemberInfo) As IEnumerable(Of String)
            Dim mi As System.Reflection.MethodInfo = TryCast(m, System.Reflection.MethodInfo)
            Dim p As System.Reflection.PropertyInfo = If(mi IsNot Nothing AndAlso mi.IsSpecialName AndAlso mi.Name.StartsWith("get_"), mi.DeclaringType.GetProperty(mi.Name.Substring(4), mi.GetParameters().Select(Function(x) x.ParameterType).ToArray()), Nothing)
            Yield If(p IsNot Nothing AndAlso EsPropiedadConParametros(p), p.Name, m.Name)
        End Function

        ''' <summary>
        ''' On a type with a default indexed property, a property of the name asked for is read
        ''' first, as JScript does: o.id reads the property id, not the indexer with "id". Nothing
        ''' leaves the name to Jint's own lookup.
        ''' </summary>
        Private Shared Function PropiedadAntesQueIndice(motor As Engine, objeto As Object, nombre As String) As Native.JsValue
            Dim t As Type = objeto.GetType()
            If Attribute.GetCustomAttribute(t, GetType(System.Reflection.DefaultMemberAttribute)) Is Nothing Then Return Nothing
            Dim p As System.Reflection.PropertyInfo = t.GetProperty(nombre, System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance, Nothing, Nothing, Type.EmptyTypes, Nothing)
            If p Is Nothing OrElse Not p.CanRead Then Return Nothing
            Return Native.JsValue.FromObject(motor, p.GetValue(objeto))
        End Function

        Private Shared Function EsPropiedadConParametros(p As System.Reflection.PropertyInfo) As Boolean
            Dim d = TryCast(Attribute.GetCustomAttribute(p.DeclaringType, GetType(System.Reflection.DefaultMemberAttribute)), System.Reflection.DefaultMemberAttribute)
            Return p.GetIndexParameters().Length > 0 AndAlso (d Is Nothing OrElse d.MemberName <> p.Name)
        End Function

        ''' <summary>
        ''' Calls the script function of that name with the arguments and returns its result as a
        ''' .NET value (Nothing for undefined and null).
        ''' </summary>
        Protected Function InvokeScriptFunction(nombre As String, argumentos As Object()) As Object
            Return JintTypeConverter.ToClr(pMotor.Invoke(nombre, argumentos).ToObject())
        End Function

    End Class

End Namespace
