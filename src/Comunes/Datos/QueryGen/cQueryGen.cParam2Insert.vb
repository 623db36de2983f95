Namespace _Comunes

    Partial Public Class cQueryGen

        ''' <summary>Valor de una columna en un insert o update, enviado como parámetro.</summary>
        Public Class cParam2Insert
            Inherits cParam
            ''' <summary>
            ''' Target column of the insert or update; Nombre may be Nothing, as _Param2Insert_Str
            ''' passes.
            ''' </summary>
            Public Property Columna As String

            Public Sub New(ByVal Nombre As String, ByVal Valor As Object, ByVal Tipo As eTipoDato, ByVal Columna As String)
                MyBase.New(Nombre, Valor, Tipo)
                Me.Columna = Columna
            End Sub

            ''' <summary>
            ''' Overridable so that cParam2Insert_Expr writes its expression instead; here the value
            ''' becomes the parameter reference Ctx.Param returns.
            ''' </summary>
            Friend Overridable Function BuildValor(ByVal Ctx As cContexto) As String
                Return Ctx.Param(Me)
            End Function
        End Class

    End Class

End Namespace
