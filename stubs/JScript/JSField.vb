' Stand-in for Microsoft.JScript.JSField of the .NET Framework's JScript runtime (Mono has none):
' one named property of a script object, as JSObject.GetFields hands it out.
Namespace Microsoft.JScript

    ''' <summary>
    ''' A property of a script object, with the value it had when the object came out of the script.
    ''' </summary>
    Public Class JSField

        Private ReadOnly pNombre As String
        Private ReadOnly pValor As Object

        Friend Sub New(nombre As String, valor As Object)
            pNombre = nombre
            pValor = valor
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return pNombre
            End Get
        End Property

        ''' <summary>
        ''' The field holds its own value, so the object passed in (callers pass the field itself)
        ''' is not read.
        ''' </summary>
        Public Function GetValue(obj As Object) As Object
            Return pValor
        End Function

    End Class

End Namespace
