Namespace _Comunes

    ''' <summary>
    ''' Conversiones entre números y su forma binaria en texto (los indicadores que se guardan como
    ''' un número y se leen bit a bit).
    ''' </summary>
    Public NotInheritable Class cConversor

        Private Sub New()
        End Sub

        ''' <summary>
        ''' El número en binario. Con aSinCerosALaIzquierda da las cifras justas (2 da "10", 0 da "0");
        ''' si no, las 32 cifras de un entero.
        ''' </summary>
        Public Shared Function DecToBin(ByVal aNumero As Integer, Optional ByVal aSinCerosALaIzquierda As Boolean = False) As String
            Dim Bin As String = Convert.ToString(aNumero, 2)
            If aSinCerosALaIzquierda Then Return Bin
            Return Bin.PadLeft(32, "0"c)
        End Function

        ''' <summary>El número que representa un texto binario: "0100" da 4. Vacío da 0.</summary>
        Public Shared Function FromBin(ByVal aBinario As String) As Integer
            If cUtilCadena.IsNull(aBinario) Then Return 0
            Return Convert.ToInt32(aBinario.Trim, 2)
        End Function

    End Class

End Namespace
