' Stand-in for Microsoft.JScript.ArrayObject of the .NET Framework's JScript runtime (Mono has
' none): a script array as .NET code receives it from a script run by Jint.
Namespace Microsoft.JScript

    ''' <summary>
    ''' A script array: its elements are the properties "0", "1", ... so GetFields returns one field
    ''' per element, in order.
    ''' </summary>
    Public Class ArrayObject
        Inherits JSObject

        Friend Sub New(elementos As IEnumerable(Of Object))
            Dim i As Integer = 0
            For Each e In elementos
                Me.Add(i.ToString(Globalization.CultureInfo.InvariantCulture), e)
                i += 1
            Next
        End Sub

    End Class

End Namespace
