Namespace _Comunes

    ''' <summary>
    ''' A date with its time, as the records keep it (FECHA yyyyMMdd, FACT yyyyMMddHHmm, ...).
    ''' New() is the empty date. A text is read with Formato (for example "dd/MM/yyyy", day
    ''' first) and the Cultura; digit stamps are read by their length whatever the Formato.
    ''' </summary>
    <Serializable()>
    Public Class cALVAVEXFecha
        Inherits cALVAVEXFechaBase

        Public Sub New()
            MyBase.New(Nothing, Nothing, Nothing)
        End Sub

        Public Sub New(ByVal Valor As Object, Optional ByVal Formato As String = Nothing, Optional ByVal Cultura As IFormatProvider = Nothing)
            MyBase.New(Valor, Formato, Cultura)
        End Sub

    End Class

End Namespace
