''' <summary>
''' Provides a role whose contracts are all contracts with FBAJA=0 whose PUESTO equals Id_Tipo. Each
''' one is added with the role's Peso, and on any error pContratosRol is set to Nothing and the
''' error is reported.
''' </summary>
<Serializable()> _
Public Class cCatalogRolPuesto
    Inherits cCatalogRol
    Public Sub New(ByVal c As cComunArea)
        MyBase.New(c)
    End Sub

    Public Sub New(ByRef OtroRol As cCatalogRol)
        MyBase.New(OtroRol)
    End Sub

    Protected Overrides Sub Leer_Roles()
        'Los roles por puesto se sacan de los contratos asociados a ese puesto
        Try

            Dim mSeleccion As _Comunes.cQueryGen = NewQueryGen
            mSeleccion.Table = "CONTRATO"
            mSeleccion.Columnas.Add(New _Comunes.cQueryGen.cExpCol("ID"))
            mSeleccion.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.cAnd
            mSeleccion.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("FBAJA" & "=0"))
            ' Id_Tipo is converted with CInt and bound as the parameter PPUESTO. A non-numeric
            ' value raises an exception and is handled by the catch.
            mSeleccion.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("PUESTO", _
                                                                                   _Comunes.cQueryGen.eTipoCond.cIgual, _
                                                                                   mSeleccion.AddParam(New _Comunes.cQueryGen.cParam("PPUESTO", CInt(Id_Tipo), _Comunes.cQueryGen.eTipoDato.cInteger))))

            mSeleccion.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.cEnDesarrollo
            mSeleccion.DbgInfo = DbgInfo("Leer_Roles", "IdPuesto=" & Id_Tipo)


            Dim aMiSelect As _Comunes.cSelect_ = mSeleccion.Build_And_Execute_Select()

            While Not aMiSelect.EOF
                Me.AddContrato(aMiSelect.Campo("ID").ToString, Peso)
                aMiSelect.MoveNext()
            End While

        Catch ex As Exception
            pContratosRol = Nothing
            TrataError(ex, "Leer_RolPuesto")

        End Try

    End Sub
End Class
