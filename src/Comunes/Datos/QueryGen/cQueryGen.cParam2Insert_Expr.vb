Namespace _Comunes

    Partial Public Class cQueryGen

        ''' <summary>Valor de una columna en un insert o update dado por una expresión SQL (NULL, una función...).</summary>
        Public Class cParam2Insert_Expr
            Inherits cParam2Insert
            Public Property Expresion As cExp

            Public Sub New(ByVal Expresion As cExp, ByVal Columna As String)
                Me.New(Nothing, Expresion, eTipoDato.Expr, Columna)
            End Sub
            Public Sub New(ByVal Nombre As String, ByVal Expresion As cExp, ByVal Tipo As eTipoDato, ByVal Columna As String)
                MyBase.New(Nombre, Nothing, Tipo, Columna)
                Me.Expresion = Expresion
            End Sub

            Friend Overrides Function BuildValor(ByVal Ctx As cContexto) As String
                Return Expresion.Build(Ctx)
            End Function
        End Class

    End Class

End Namespace
