Namespace _Comunes

    ''' <summary>
    ''' Spanish bank account number (CCC): bank (4 digits), branch (4), two check digits and
    ''' account (10). Spaces, dashes, dots and slashes between the groups are dropped.
    ''' </summary>
    <Serializable()>
    Public Class cCCC

        Protected pNumero As String = String.Empty
        Private Shared ReadOnly Pesos As Integer() = {1, 2, 4, 8, 5, 10, 9, 7, 3, 6}

        Public Sub New(ByVal aValor As Object)
            If aValor Is Nothing OrElse aValor Is DBNull.Value Then Return
            pNumero = aValor.ToString.Trim.Replace(" ", "").Replace("-", "").Replace(".", "").Replace("/", "")
        End Sub

        ''' <summary>
        ''' True when the number has 20 digits and both check digits match: the first covers
        ''' bank and branch, the second the account.
        ''' </summary>
        Public ReadOnly Property EsValido() As Boolean
            Get
                If pNumero.Length <> 20 OrElse Not pNumero.All(Function(c) c >= "0"c AndAlso c <= "9"c) Then Return False
                Return pDigito("00" & pNumero.Substring(0, 8)) = pNumero(8) AndAlso pDigito(pNumero.Substring(10, 10)) = pNumero(9)
            End Get
        End Property

        ''' <summary>
        ''' The number as stored: its 20 digits without separators.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return pNumero
        End Function

        ''' <summary>
        ''' Check digit of ten digits: 11 minus the weighted sum modulo 11, with 11 giving 0 and
        ''' 10 giving 1.
        ''' </summary>
        Private Shared Function pDigito(ByVal aDiezDigitos As String) As Char
            Dim Suma As Integer = 0
            For i As Integer = 0 To 9
                Suma += (AscW(aDiezDigitos(i)) - AscW("0"c)) * Pesos(i)
            Next
            Dim D As Integer = 11 - (Suma Mod 11)
            If D = 11 Then D = 0
            If D = 10 Then D = 1
            Return ChrW(AscW("0"c) + D)
        End Function

    End Class

End Namespace
