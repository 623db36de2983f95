Namespace _Comunes

    Partial Public Class cQueryGen

        ''' <summary>Referencia a un parámetro: '@' y su nombre. El parámetro se envía con la sentencia.</summary>
        Public Class cExpParameter
            Inherits cExp
            Private ReadOnly pParam As cParam

            Public Sub New(ByVal Param As cParam)
                pParam = Param
            End Sub

            Friend Overrides Function Build(ByVal Ctx As cContexto) As String
                Return Ctx.Param(pParam)
            End Function
        End Class

    End Class

End Namespace
