Namespace _Comunes

    ''' <summary>
    ''' A date and time to the second, kept in the database as a 14-digit yyyyMMddHHmmss stamp
    ''' (CIBFECHAHORASEGUNDOS).
    ''' </summary>
    <Serializable()>
    Public Class cALVAVEXFechaHoraSegundos
        Inherits cALVAVEXFechaBase

        Public Sub New(ByVal Valor As Object)
            MyBase.New(Valor, Nothing, Nothing)
        End Sub

    End Class

End Namespace
