Namespace _Comunes

    Partial Public Class cQueryGen

        ''' <summary>
        ''' Expresión SQL. Esta clase escribe su valor tal cual: un texto es SQL ("ID", "''",
        ''' "COUNT(*)", "1,2,3") y un número se escribe en formato invariante. AliasAs se usa en la
        ''' lista de columnas y TipoOrden en el ORDER BY.
        ''' </summary>
        Public Class cExp
            Protected pValor As Object
            Public Property AliasAs As String
            Public Property TipoOrden As eTipoOrderBy = eTipoOrderBy.Ascending

            Protected Sub New()
            End Sub
            Public Sub New(ByVal Valor As Object, Optional ByVal AliasAs As String = Nothing)
                pValor = Valor
                Me.AliasAs = AliasAs
            End Sub

            Friend Overridable Function Build(ByVal Ctx As cContexto) As String
                Return _Literal(pValor)
            End Function
            Friend Function BuildColumna(ByVal Ctx As cContexto) As String
                Return Build(Ctx) & If(String.IsNullOrEmpty(AliasAs), String.Empty, " AS " & AliasAs)
            End Function
            Friend Function BuildOrden(ByVal Ctx As cContexto) As String
                Return Build(Ctx) & If(TipoOrden = eTipoOrderBy.Descendente, " DESC", String.Empty)
            End Function
        End Class

    End Class

End Namespace
