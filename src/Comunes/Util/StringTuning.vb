Namespace _Comunes

    ''' <summary>
    ''' Una cadena con operaciones para cortarla.
    ''' </summary>
    Public Class StringTuning

        Private ReadOnly pCadena As String

        Public Sub New(ByVal aCadena As String)
            pCadena = If(aCadena, String.Empty)
        End Sub

        ''' <summary>
        ''' Lo que sigue a la última aparición de aSeparador: "ACME [3]" con "[" da "3]". Sin
        ''' separador, la cadena entera.
        ''' </summary>
        Public Function CortarPorElFinal(ByVal aSeparador As String) As String
            If String.IsNullOrEmpty(aSeparador) Then Return pCadena
            Dim Pos As Integer = pCadena.LastIndexOf(aSeparador, StringComparison.Ordinal)
            If Pos < 0 Then Return pCadena
            Return pCadena.Substring(Pos + aSeparador.Length)
        End Function

        Public Overrides Function ToString() As String
            Return pCadena
        End Function

    End Class

End Namespace
