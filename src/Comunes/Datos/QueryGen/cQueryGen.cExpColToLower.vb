Namespace _Comunes

    Partial Public Class cQueryGen

        ''' <summary>La columna en minúsculas: LOWER(T.NOMBRE).</summary>
        Public Class cExpColToLower
            Inherits cExpCol

            ''' <summary>
            ''' There is no TipoOrden argument, so the ordering stays Ascending unless the property
            ''' is set afterwards.
            ''' </summary>
            Public Sub New(ByVal Nombre As String, Optional ByVal AliasAs As String = Nothing, Optional ByVal Tabla As String = Nothing)
                MyBase.New(Nombre, AliasAs, Tabla)
            End Sub

            Friend Overrides Function Build(ByVal Ctx As cContexto) As String
                ' The alias stays outside the LOWER, so Nombre "NOMBRE", Tabla "T" and AliasAs "N"
                ' give "LOWER(T.NOMBRE) AS N" in the column list.
                Return "LOWER(" & MyBase.Build(Ctx) & ")"
            End Function
        End Class

    End Class

End Namespace
