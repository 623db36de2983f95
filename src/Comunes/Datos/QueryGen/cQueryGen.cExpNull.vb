Namespace _Comunes

    Partial Public Class cQueryGen

        ''' <summary>NULL. Como operando de Igual o Distinto la condición es IS NULL o IS NOT NULL.</summary>
        Public Class cExpNull
            Inherits cExp

            Public Sub New()
            End Sub

            Friend Overrides Function Build(ByVal Ctx As cContexto) As String
                Return "NULL"
            End Function
        End Class

    End Class

End Namespace
