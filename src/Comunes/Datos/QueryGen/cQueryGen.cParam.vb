Namespace _Comunes

    Partial Public Class cQueryGen

        ''' <summary>
        ''' Parámetro de una sentencia. El valor se lee al ejecutar. Nothing se envía como NULL y un
        ''' texto numérico en un parámetro Entero o Numerico, como número.
        ''' </summary>
        Public Class cParam
            Public Property Nombre As String
            Public Property Value As Object
            Public Property Tipo As eTipoDato

            Public Sub New()
            End Sub
            Public Sub New(ByVal Nombre As String, ByVal Valor As Object, Optional ByVal Tipo As eTipoDato = eTipoDato.Null)
                Me.Nombre = Nombre
                Me.Value = Valor
                Me.Tipo = Tipo
            End Sub

            Friend Function ValorParaBD() As Object
                If Value Is Nothing Then Return DBNull.Value
                If TypeOf Value Is String AndAlso (Tipo = eTipoDato.Entero OrElse Tipo = eTipoDato.Numerico) Then
                    Dim Texto As String = CStr(Value).Trim
                    If Texto = String.Empty Then Return DBNull.Value
                    If IsNumeric(Texto) Then Return If(Tipo = eTipoDato.Entero, CObj(CLng(Texto)), CObj(CDec(Texto)))
                End If
                Return Value
            End Function
        End Class

    End Class

End Namespace
