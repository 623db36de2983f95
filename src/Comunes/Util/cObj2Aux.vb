Namespace _Comunes

    ''' <summary>
    ''' Conversión de los valores que asignan los scripts de cálculo.
    ''' </summary>
    Public NotInheritable Class cObj2Aux

        Private Sub New()
        End Sub

        ''' <summary>El valor como booleano, con las mismas reglas que cUtilObject.Obj2Boolean.</summary>
        Public Shared Function Obj2Bool(ByVal aValor As Object) As Boolean
            Return cUtilObject.Obj2Boolean(aValor)
        End Function

    End Class

End Namespace
