Namespace _Comunes

    ''' <summary>
    ''' Conversiones de valores sin tipo (los que llegan de la base de datos o de los scripts).
    ''' </summary>
    Public NotInheritable Class cUtilObject

        Private Sub New()
        End Sub

        ''' <summary>
        ''' El valor como booleano: Nothing y DBNull son False, un número es True si no es cero y un
        ''' texto se lee con cUtilCadena.Str2Bool ("true", "1", "si"... son True; lo demás False).
        ''' </summary>
        Public Shared Function Obj2Boolean(ByVal aValor As Object) As Boolean
            If aValor Is Nothing OrElse TypeOf aValor Is DBNull Then Return False
            If TypeOf aValor Is Boolean Then Return CBool(aValor)
            If TypeOf aValor Is String OrElse TypeOf aValor Is Char Then Return cUtilCadena.Str2Bool(aValor, False)
            If TypeOf aValor Is IConvertible Then
                Try
                    Return Convert.ToDouble(aValor) <> 0
                Catch ex As Exception
                    Return False
                End Try
            End If
            Return cUtilCadena.Str2Bool(aValor.ToString, False)
        End Function

    End Class

End Namespace
