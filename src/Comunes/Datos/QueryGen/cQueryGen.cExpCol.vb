Namespace _Comunes

    Partial Public Class cQueryGen

        ''' <summary>Columna, con la tabla o su alias delante si se da: "T.NOMBRE".</summary>
        Public Class cExpCol
            Inherits cExp
            Protected pNombre As String
            ''' <summary>
            ''' Both names are written exactly as given, with no quoting, so they must already be
            ''' valid SQL for the target database.
            ''' </summary>
            Protected pTabla As String

            ''' <summary>
            ''' AliasAs is used only in the column list, and TipoOrden only when this column appears
            ''' in ORDER BY.
            ''' </summary>
            Public Sub New(ByVal Nombre As String, Optional ByVal AliasAs As String = Nothing, Optional ByVal Tabla As String = Nothing,
                           Optional ByVal TipoOrden As eTipoOrderBy = eTipoOrderBy.Ascending)
                pNombre = Nombre
                pTabla = Tabla
                Me.AliasAs = AliasAs
                Me.TipoOrden = TipoOrden
            End Sub

            Friend Overrides Function Build(ByVal Ctx As cContexto) As String
                ' Example: ("NOMBRE", Tabla:="T") gives "T.NOMBRE", while a Nothing or empty Tabla
                ' gives "NOMBRE". The dialect in Ctx is not used.
                Return If(String.IsNullOrEmpty(pTabla), pNombre, pTabla & "." & pNombre)
            End Function
        End Class

    End Class

End Namespace
