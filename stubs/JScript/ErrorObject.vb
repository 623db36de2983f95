' Stand-in for Microsoft.JScript.ErrorObject of the .NET Framework's JScript runtime (Mono has
' none): a script error (what a script's catch receives) as .NET code receives it.
Namespace Microsoft.JScript

    ''' <summary>
    ''' A script error with its name (TypeError, ReferenceError, Error, ...) and message. An error
    ''' raised by .NET code that the script called has the name Error and that exception's message.
    ''' </summary>
    Public Class ErrorObject
        Inherits JSObject

        Friend Sub New(nombre As String, mensaje As String)
            Me("name") = nombre
            Me("message") = mensaje
        End Sub

        ''' <summary>
        ''' The .NET exception that stands for the script error: its message is "name: message".
        ''' </summary>
        Public Shared Function ToException(err As ErrorObject) As Exception
            Return New Exception(err("name") & ": " & err("message"))
        End Function

    End Class

End Namespace
