Namespace _Comunes

    ''' <summary>
    ''' A date and time to the minute, kept in the database as a 12-digit yyyyMMddHHmm stamp
    ''' (CIBFECHAHORA). New() is the empty value.
    ''' </summary>
    <Serializable()>
    Public Class cALVAVEXFechaHora
        Inherits cALVAVEXFechaBase

        Public Sub New()
            MyBase.New(Nothing, Nothing, Nothing)
        End Sub

        Public Sub New(ByVal Valor As Object)
            MyBase.New(Valor, Nothing, Nothing)
        End Sub

    End Class

End Namespace
