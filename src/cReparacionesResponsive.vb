' Repairs orphaned rows in the form tab catalog. The public routine selects tab rows whose parent
' no longer exists and passes each id to a recursive helper. The helper follows PADRE downwards
' and fills one shared list, which also serves as the visited set. That list becomes a
' comma-separated id string. The string is reused by three updates that null BLOQUE and by one
' delete on the tab table, all run as a single query set.
Imports System.Collections.Generic
Imports _Comunes
Imports _Comunes.cQueryGen

Public Class cReparacionesResponsive
    ''' <summary>
    ''' Finds tab rows (TIPO=1) whose PADRE points to a row that no longer exists, and collects
    ''' each one with all its descendant tabs. It then clears BLOQUE references to the collected
    ''' ids and deletes those tabs. A null or empty nbForm scans every form.
    ''' </summary>
    Public Shared Sub BorrarTabsSinPadre(aCom As cComunArea, nbForm As String)
        Dim Qg As cQueryGen = ACom.BaseDatos.NewQueryGenerator
        Qg.TipoOperacion = eTipoOperacion.select

        Qg.Table = ACom.DataModel.CATALOGFORMULARIOTAB
        Qg.AliasAs = "TAB"
        Qg.Columnas.Add(New cQueryGen.cExpCol("ID", Nothing, "TAB"))

        ' The left self-join plus the PTAB.ID IS NULL test keeps only tabs whose PADRE matches no
        ' row. The PADRE IS NOT NULL test excludes root tabs, which would also get a null PTAB.ID.
        Dim J As New cQueryGen.cJoin("PTAB", ACom.DataModel.CATALOGFORMULARIOTAB, eTipoJoin.Left)
        J.OnCondition.AddCond(cQueryGen._Str2SimpleCond("PTAB.ID=TAB.PADRE"))
        Qg.Joins.Add(J)

        Qg.WhereCondition.Booleancond = eBooleanCond.AllCondOp
        Qg.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("TAB.TIPO=1"))
        Qg.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("TAB.PADRE IS NOT NULL"))
        Qg.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("PTAB.ID is NULL"))
        If cUtilCadena.IsNotNull(nbForm) Then
            ' The form filter compares a trimmed, lowercased parameter against lowercased
            ' RFORMULARIO, so case and surrounding spaces in nbForm do not matter.
            Qg.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("RFORMULARIO", Nothing, "TAB"), eTipoCond.IGUAL, Qg.AddParam(New cParam("F", nbForm.ToLower.Trim, eTipoDato.Cadena))))
        End If


        Dim Rs As cSelect_ = Qg.Build_And_Execute_Select

        Dim BloquesParaBorrar As New List(Of String)

        Dim s As String
        While Not Rs.EOF
            s = Rs.Campo("ID").ToString
            ' Skips an id that a previous walk already collected, so no subtree is queried twice.
            If Not BloquesParaBorrar.Contains(s) Then
                pBorrarTabsSinPadre_Rec(ACom, s, BloquesParaBorrar)
            End If
            Rs.MoveNext()
        End While

        'Borramos los bloques
        If BloquesParaBorrar.Count = 0 Then Exit Sub
        Dim lstValues As New System.Text.StringBuilder
        ' Separador starts empty so the first id has no leading comma. For example, ids 5, 7 and 9
        ' become "5,7,9".
        Dim Separador As Object = String.Empty
        For Each ss As String In BloquesParaBorrar
            lstValues.Append(Separador & ss)
            Separador = ","
        Next

        Dim Qs As New cQuerySet
        Dim QBLOQUEDISEÑO As cQueryGen
        Dim QDESIGNER As cQueryGen
        Dim QDESIGNERELEMENTODISENO As cQueryGen
        Dim QTABBORRAR As cQueryGen

        QBLOQUEDISEÑO = ACom.BaseDatos.NewQueryGenerator
        QBLOQUEDISEÑO.TipoOperacion = eTipoOperacion.Update
        QBLOQUEDISEÑO.Table = ACom.DataModel.CATALOGFORMULARIOTAB
        QBLOQUEDISEÑO.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "BLOQUE"))
        ' The same id string is the IN list for the three BLOQUE updates and the tab delete. Any
        ' row in these tables whose BLOQUE held a removed tab id is left with a null BLOQUE.
        QBLOQUEDISEÑO.WhereCondition.Condiciones.Add(New cQueryGen.cCond("BLOQUE", eTipoCond.IN_LIST, lstValues.ToString))
        Qs.Add(QBLOQUEDISEÑO)

        QDESIGNER = ACom.BaseDatos.NewQueryGenerator
        QDESIGNER.TipoOperacion = eTipoOperacion.Update
        QDESIGNER.Table = ACom.DataModel.CATALOGFORMULARIODESIGNER
        QDESIGNER.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "BLOQUE"))
        QDESIGNER.WhereCondition.Condiciones.Add(New cQueryGen.cCond("BLOQUE", eTipoCond.IN_LIST, lstValues.ToString))
        Qs.Add(QDESIGNER)

        QDESIGNERELEMENTODISENO = ACom.BaseDatos.NewQueryGenerator
        QDESIGNERELEMENTODISENO.TipoOperacion = eTipoOperacion.Update
        QDESIGNERELEMENTODISENO.Table = ACom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO
        QDESIGNERELEMENTODISENO.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "BLOQUE"))
        QDESIGNERELEMENTODISENO.WhereCondition.Condiciones.Add(New cQueryGen.cCond("BLOQUE", eTipoCond.IN_LIST, lstValues.ToString))
        Qs.Add(QDESIGNERELEMENTODISENO)


        QTABBORRAR = ACom.BaseDatos.NewQueryGenerator
        QTABBORRAR.TipoOperacion = eTipoOperacion.Eliminacion
        QTABBORRAR.Table = ACom.DataModel.CATALOGFORMULARIOTAB
        ' Deletes every collected tab, meaning the orphans and all their TIPO=1 descendants.
        QTABBORRAR.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", eTipoCond.IN_LIST, lstValues.ToString))
        Qs.Add(QTABBORRAR)

        ' All four queries go through one query set, with the BLOQUE updates added ahead of
        ' the tab delete.
        Qs.Build_And_Execute(ACom.BaseDatos)

    End Sub

    ''' <summary>
    ''' Depth-first walk over child tabs. The id is added to the shared list before its children are
    ''' queried, so a PADRE cycle stops at an id already present instead of recursing without end.
    ''' </summary>
    Private Shared Sub pBorrarTabsSinPadre_Rec(aCom As cComunArea, aId As String, ByRef BloquesParaBorrar As List(Of String))
        If Not BloquesParaBorrar.Contains(aId) Then
            BloquesParaBorrar.Add(aId)

            Dim Qg As cQueryGen = aCom.BaseDatos.NewQueryGenerator
            Qg.TipoOperacion = eTipoOperacion.select

            Qg.Table = aCom.DataModel.CATALOGFORMULARIOTAB
            Qg.AliasAs = "TAB"
            Qg.Columnas.Add(New cQueryGen.cExpCol("ID", Nothing, "TAB"))

            Qg.WhereCondition.Booleancond = eBooleanCond.AllCondOp
            Qg.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("TAB.TIPO=1"))
            ' Only TIPO=1 rows are followed, so children of other types under a collected tab are
            ' neither collected nor deleted.
            Qg.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("TAB.PADRE=" & aId))

            Dim Rs As cSelect_ = Qg.Build_And_Execute_Select

            Dim s As String
            While Not Rs.EOF
                s = Rs.Campo("ID").ToString
                If Not BloquesParaBorrar.Contains(s) Then
                    pBorrarTabsSinPadre_Rec(aCom, s, BloquesParaBorrar)
                End If
                Rs.MoveNext()
            End While

        End If
    End Sub
End Class
