''' <summary>
''' Provides a role whose contracts are the contracts with FBAJA = 0 whose AREA equals the role's
''' Id_Tipo. Each one is added with weight 1.
''' </summary>
<Serializable()> _
Public Class cCatalogRolArea
    Inherits cCatalogRol
    Public Sub New(ByVal acom As cComunArea)
        MyBase.New(acom)
    End Sub

    Public Sub New(ByRef OtroRol As cCatalogRol)
        MyBase.New(OtroRol)
    End Sub

    Protected Overrides Sub Leer_Roles()
        'Los roles por área se sacan de los contratos asociados a esa área
        Try

            Dim mSeleccion As _Comunes.cQueryGen = NewQueryGen

            mSeleccion.Table = "CONTRATO"
            mSeleccion.Columnas.Add(New _Comunes.cQueryGen.cExpCol("ID"))

            mSeleccion.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.cAnd

            mSeleccion.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("FBAJA = 0"))
            ' Id_Tipo is converted with CInt and bound as the parameter PAREA. A non-numeric value
            ' raises an exception, which leaves pContratosRol as Nothing.
            mSeleccion.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("AREA", _
                                                                                   _Comunes.cQueryGen.eTipoCond.cIgual, _
                                                                                   mSeleccion.AddParam(New _Comunes.cQueryGen.cParam("PAREA", CInt(Id_Tipo), _Comunes.cQueryGen.eTipoDato.cInteger))))

            'Ponemos la info para el Debug
            mSeleccion.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.cEnDesarrollo
            mSeleccion.DbgInfo = DbgInfo("Leer_Roles", "Area=" & Id_Tipo)

            Dim aMiSelect As _Comunes.cSelect_ = mSeleccion.Build_And_Execute_Select()

            ' The inner Finally closes the cursor even if AddContrato throws, before the outer
            ' handler resets the contracts and reports the error.
            Try
            While Not aMiSelect.EOF
                Me.AddContrato(aMiSelect.Campo("ID").ToString, 1)
                aMiSelect.MoveNext()
            End While
            Finally
                aMiSelect.Close()
            End Try

        Catch ex As Exception
            pContratosRol = Nothing
            TrataError(ex, "Leer_Roles")
        End Try
    End Sub

End Class
