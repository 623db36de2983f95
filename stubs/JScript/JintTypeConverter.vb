' Part of the stand-in for the .NET Framework's Microsoft.JScript runtime (Mono has none): turns
' the values that a script run by Jint hands to .NET into the JScript runtime's types.
Imports Jint
Imports Jint.Native

Namespace Microsoft.JScript

    ''' <summary>
    ''' Where .NET code takes an Object (a parameter, a property, Eval's result) a script object
    ''' arrives as JSObject (Jint builds it through CreateClrObject), an array as ArrayObject and an
    ''' error as ErrorObject, as they did under JScript. Every other conversion is Jint's own.
    ''' </summary>
    Friend Class JintTypeConverter
        Inherits Jint.Runtime.Interop.DefaultTypeConverter

        Public Sub New(motor As Engine)
            MyBase.New(motor)
        End Sub

        Public Overrides Function TryConvert(value As Object, type As Type, formatProvider As IFormatProvider, ByRef converted As Object) As Boolean
            If type Is GetType(Object) Then
                converted = ToClr(value)
                Return True
            End If
            Return MyBase.TryConvert(value, type, formatProvider, converted)
        End Function

        Public Overrides Function Convert(value As Object, type As Type, formatProvider As IFormatProvider) As Object
            If type Is GetType(Object) Then Return ToClr(value)
            Return MyBase.Convert(value, type, formatProvider)
        End Function

        ''' <summary>
        ''' Takes a value as Jint's ToObject gives it (Object() for an array, JsError for an error)
        ''' and returns it in JScript's form, converting array elements and object properties too.
        ''' </summary>
        Friend Shared Function ToClr(value As Object) As Object
            If TypeOf value Is JsError Then
                Dim e As JsError = value
                Return New ErrorObject(e.Get("name").ToString(), e.Get("message").ToString())
            ElseIf TypeOf value Is Object() Then
                Return New ArrayObject(CType(value, Object()).Select(AddressOf ToClr))
            ElseIf TypeOf value Is JSObject AndAlso Not TypeOf value Is ArrayObject Then
                Dim o As JSObject = value
                For Each k In o.Keys.ToList()
                    o(k) = ToClr(o(k))
                Next
            End If
            Return value
        End Function

    End Class

End Namespace
