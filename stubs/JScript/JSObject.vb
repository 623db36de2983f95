' Stand-in for Microsoft.JScript.JSObject of the .NET Framework's JScript runtime (Mono has none):
' a script object ({a:1, b:'x'}) as .NET code receives it from a script run by Jint.
Namespace Microsoft.JScript

    ''' <summary>
    ''' The properties of a script object, in the order the script defined them. Values are .NET
    ''' values: strings, Double for numbers, Boolean, DateTime for dates, JSObject for nested objects,
    ''' ArrayObject for arrays and the .NET object itself for objects that came from .NET.
    ''' Jint fills it through the dictionary (see JintTypeConverter).
    ''' </summary>
    Public Class JSObject
        Inherits Dictionary(Of String, Object)

        ''' <summary>
        ''' One JSField per property. The flags are not looked at: a script object has public
        ''' instance properties only.
        ''' </summary>
        Public Function GetFields(bindingAttr As System.Reflection.BindingFlags) As JSField()
            Return Me.Select(Function(p) New JSField(p.Key, p.Value)).ToArray()
        End Function

    End Class

End Namespace
