Namespace _Comunes

    ''' <summary>
    ''' A time of day, kept in the database as an HHmm number (09:30 is 930, CIBHORA). Only the
    ''' time of the value is kept, on Date.MinValue's day, so 0 (midnight) is the empty time.
    ''' </summary>
    <Serializable()>
    Public Class cALVAVEXHora
        Inherits cALVAVEXFechaBase

        Public Sub New(ByVal Valor As Object)
            MyBase.New(Valor, Nothing, Nothing)
            pFecha = Date.MinValue.Add(pFecha.TimeOfDay)
        End Sub

    End Class

End Namespace
