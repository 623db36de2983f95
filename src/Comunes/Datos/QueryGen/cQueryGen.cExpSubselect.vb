Namespace _Comunes

    Partial Public Class cQueryGen

        ''' <summary>
        ''' Una consulta entre paréntesis, como valor, lista de un IN o tabla. Sus parámetros van
        ''' con la sentencia que la contiene.
        ''' </summary>
        Public Class cExpSubselect
            Inherits cExp
            Friend ReadOnly Query As cQueryGen

            Public Sub New(ByVal Query As cQueryGen)
                Me.Query = Query
            End Sub

            Friend Overrides Function Build(ByVal Ctx As cContexto) As String
                Return "(" & Query.pBuildSelect(Ctx) & ")"
            End Function
        End Class

    End Class

End Namespace
