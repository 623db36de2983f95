' Represents one row of the OPCIONES table as key, text and value, with shared helpers that load a
' row by key or from a cursor's current row and that update a value by key.
Imports _Comunes

<Serializable()> Public Class cSysOpcion
    Public Clave As String = String.Empty
    Public Texto As String = String.Empty
    Public Valor As String = String.Empty

    Public Shared Function LoadXClave(ByRef BD As cBaseDatos, ByVal Opcion As String) As cSysOpcion
        ' The key is trimmed and uppercased before the query, so lookups ignore surrounding spaces
        ' and case.
        Dim Sel As cSelect_ = BD.Select_AllColumnsXId("OPCIONES", -1, "CLAVE", Opcion.Trim.ToUpper, cQueryGen.eTipoDato.Text_cadenas, -1, CDebugItem.eTipoCodigo.BaseDatos_SELECT, "cSysOpcion|LoadXClave(" & Opcion & ")")
        Return LoadXRow(Sel)
    End Function
    Public Shared Function LoadXRow(ByVal Sel As cSelect_) As cSysOpcion
        Try
            ' Returns Nothing when there is no row, and also when reading any of the columns
            ' fails.
            If Sel Is Nothing OrElse Sel.EOF Then Return Nothing
            Dim res As cSysOpcion
            res = New cSysOpcion
            ' Normalised the same way as the lookup key, so cSysOpciones can cache it under Clave
            ' and find it again.
            res.Clave = Sel.Campo("CLAVE").ToString.ToUpper.Trim
            res.Texto = Sel.Campo("Texto").ToString
            res.Valor = Sel.Campo("Valor").ToString
            Return res
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Shared Function UpdateXClave(ByRef BD As cBaseDatos, ByVal Opcion As String, ByVal valor As String) As Boolean
        ' A Nothing value is stored as an empty string; the key is not normalised here, so callers
        ' pass it as stored.
        If valor Is Nothing Then valor = ""
        Dim cQ As cQueryGen = BD.NewQueryGenerator
        cQ.TipoOperacion = cQueryGen.eTipoOperacion.UPDATE
        cQ.Table = "OPCIONES"
        cQ.Values.Add(New cQueryGen.cParam2Insert("PV", valor, cQueryGen.eTipoDato.Text_cadenas, "VALOR"))
        cQ.Parameters.Add(New cQueryGen.cParam("PCLAV", Opcion, cQueryGen.eTipoDato.Text_cadenas))
        cQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CLAVE", cQueryGen.eTipoCond.Igual, cQ.BuscaParam("PCLAV")))
        cQ.DbgTipo = CDebugItem.eTipoCodigo.BaseDatos_UPDATE
        cQ.DbgInfo = "cSysOpcion|UpdateXClave(" & Opcion & ")"
        cQ.Build_And_Execute_Update()

        ' Returns True whenever the update does not throw, even if no row matched.
        Return True
    End Function

End Class
