' Stores one contract group and its membership links. A group is a row in GRUPOCONTRATO, and each
' member contract is a row in GRUPOCONTRATOCONTRATO that pairs the group Id with a contract id.
' LoadXRow fills the fields from a cursor, GruposXContrato uses it to gather the groups of one
' contract, and Save inserts or updates depending on whether Id is set. The membership methods key
' on Id, so Save must run before AgregarAlGrupo. Each instance method hands exceptions to
' TrataError and returns False instead of throwing.
Imports _Comunes

<System.Serializable()> Partial Public Class cGrupoContrato
    Inherits cClaseBaseConBd
    ''' <summary>
    ''' Empty until loaded, or until an insert in Save stores the key the query returns; Save uses
    ''' its emptiness to choose between insert and update.
    ''' </summary>
    Public Id As String
    Public Nombre As String
    ''' <summary>
    ''' Filled from the Contrato column and converted with CInt on save, so a non-numeric value
    ''' makes Save fail and return False.
    ''' </summary>
    Public IdContrato As String
    Public Sub New(ByVal BD As cBaseDatos)
        MyBase.New(BD)
    End Sub

    ''' <summary>
    ''' Returns False on an exhausted cursor without touching the fields; it never advances the
    ''' cursor, so the caller must, as GruposXContrato does.
    ''' </summary>
    Public Function LoadXRow(ByRef sel As cSelect_) As Boolean
        Try
            If sel.EOF Then Return False
            Id = sel.Campo("Id").ToString
            Nombre = sel.Campo("Nombre").ToString
            IdContrato = sel.Campo("Contrato").ToString
            Return True
        Catch ex As Exception
            Me.TrataError(ex, "LoadXRow")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A missing Nombre rejects the save. Example: with Id empty, Nombre A and IdContrato 7, a row
    ''' with NOMBRE A and CONTRATO 7 is inserted and the returned key goes into Id, so a second Save
    ''' updates that same row by ID.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            Dim Sql As String = String.Empty

            If cUtilCadena.IsNull(Nombre) Then Return False

            If cUtilCadena.IsNull(Id) Then
                Dim q As cQueryGen

                q = Me.BaseDatos.NewQueryGenerator
                q.Table = "GRUPOCONTRATO"
                q.TipoOperacion = cQueryGen.eTipoOperacion.Insert
                q.Values.Add(New cQueryGen.cParam2Insert("PN", Nombre, cQueryGen.eTipoDato.Str, "NOMBRE"))
                q.Values.Add(New cQueryGen.cParam2Insert("PC", CInt(IdContrato), cQueryGen.eTipoDato.Id, "CONTRATO"))
                q.DbgTipo = CDebugItem.eTipoCodigo.Sql
                q.DbgInfo = Me.DbgInfo("Save", Nombre)
                Id = q.Build_And_Execute_Insert_And_GetId("ID")

                Return True
            Else
                Dim q As cQueryGen

                q = Me.BaseDatos.NewQueryGenerator
                q.Table = "GRUPOCONTRATO"
                q.TipoOperacion = cQueryGen.eTipoOperacion.Update
                q.Values.Add(New cQueryGen.cParam2Insert("PN", Nombre, cQueryGen.eTipoDato.Str, "NOMBRE"))
                q.Values.Add(New cQueryGen.cParam2Insert("PC", CInt(IdContrato), cQueryGen.eTipoDato.Id, "CONTRATO"))
                q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("ID=" & Id))
                q.Build_And_Execute_Update()
                Return True
            End If

        Catch ex As Exception
            Me.TrataError(ex, "Save")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the membership rows first and the group row second, so no link is left pointing at a
    ''' deleted group; if the first delete throws, the group row remains.
    ''' </summary>
    Public Function Delete() As Boolean
        Try
            Dim Q As cQueryGen
            Q = Me.BaseDatos.NewQueryGenerator
            Q.Table = "GRUPOCONTRATOCONTRATO"
            Q.TipoOperacion = cQueryGen.eTipoOperacion.Delete
            Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("GRUPOCONTRATO=" & Id))
            Q.DbgTipo = CDebugItem.eTipoCodigo.Bd
            Q.DbgInfo = Me.DbgInfo("Delete", "GRUPOCONTRATO=" & Id)
            Q.Build_And_Execute_Delete()

            Q = Me.BaseDatos.NewQueryGenerator
            Q.Table = "GRUPOCONTRATO"
            Q.TipoOperacion = cQueryGen.eTipoOperacion.Delete
            Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("ID=" & Id))
            Q.DbgTipo = CDebugItem.eTipoCodigo.Bd
            Q.DbgInfo = Me.DbgInfo("Delete", "ID=" & Id)
            Q.Build_And_Execute_Delete()

            Return True

        Catch ex As Exception
            Me.TrataError(ex, "Delete")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A membership test despite its name: True when at least one link row pairs this group with
    ''' the given contract, False when none does or Id is empty.
    ''' </summary>
    Public Function AgregaDoAlGrupo(ByVal IdContrato As String) As Boolean
        Try
            If cUtilCadena.IsNull(Id) Then Return False

            Dim q As cQueryGen
            Dim Sel As cSelect_
            q = Me.BaseDatos.NewQueryGenerator
            q.Table = "GRUPOCONTRATOCONTRATO"
            q.Columnas.Add(New cQueryGen.cExpCol("CONTRATO"))
            q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.ANDCOND
            q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("GRUPOCONTRATO=" & Id))
            ' CInt throws on a non-numeric id, which lands in the Catch and yields False.
            q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CONTRATO=" & CInt(IdContrato)))
            q.DbgTipo = CDebugItem.eTipoCodigo.Bd
            q.DbgInfo = Me.DbgInfo("AgregaDoAlGrupo", IdContrato)
            Sel = q.Build_And_Execute_Select
            AgregaDoAlGrupo = Not Sel.EOF
            Sel.Close()

        Catch ex As Exception
            Me.TrataError(ex, "AgregarAlGrupo")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Idempotent: an existing link returns True without inserting, so calling it twice leaves one
    ''' row; an unsaved group returns False.
    ''' </summary>
    Public Function AgregarAlGrupo(ByVal IdContrato As String) As Boolean
        Try
            If cUtilCadena.IsNull(Id) Then Return False

            If AgregaDoAlGrupo(IdContrato) Then Return True

            Dim q As cQueryGen
            q = Me.BaseDatos.NewQueryGenerator
            q.Table = "GRUPOCONTRATOCONTRATO"
            q.TipoOperacion = cQueryGen.eTipoOperacion.Insert
            q.Values.Add(New cQueryGen.cParam2Insert("PC", CInt(IdContrato), cQueryGen.eTipoDato.Id, "CONTRATO"))
            q.Values.Add(New cQueryGen.cParam2Insert("PG", CInt(Id), cQueryGen.eTipoDato.Id, "GRUPOCONTRATO"))
            q.DbgTipo = CDebugItem.eTipoCodigo.Bd
            q.DbgInfo = Me.DbgInfo("AgregarAlGrupo", {"CONTRATO=" & Me.IdContrato, Nombre})

            q.Build_And_Execute_Insert()
            Return True

        Catch ex As Exception
            Me.TrataError(ex, "AgregarAlGrupo")
            Return False
        End Try
    End Function
    Public Function SacarDelGrupo(ByVal IdContrato As String) As Boolean
        Try
            ' Unlike AgregarAlGrupo, an unsaved group returns True, since it can have no links to
            ' remove.
            If cUtilCadena.IsNull(Id) Then Return True

            Dim q As cQueryGen
            q = Me.BaseDatos.NewQueryGenerator
            q.Table = "GRUPOCONTRATOCONTRATO"
            q.TipoOperacion = cQueryGen.eTipoOperacion.Delete
            q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.ANDCOND
            q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("GRUPOCONTRATO=" & Id))
            q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CONTRATO=" & CInt(IdContrato)))
            q.DbgTipo = CDebugItem.eTipoCodigo.Bd
            q.DbgInfo = Me.DbgInfo("SacarDelGrupo", {"GRUPOCONTRATO=" & Id, "CONTRATO=" & IdContrato})
            q.Build_And_Execute_Delete()
            Return True

        Catch ex As Exception
            Me.TrataError(ex, "SacarDelGrupo")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Collects the groups whose CONTRATO equals IdContrato, keyed by group Id. The Contains check
    ''' is needed because Collection.Add throws on a repeated key, so a duplicate Id keeps the first
    ''' row. Any exception returns Nothing rather than an empty collection.
    ''' </summary>
    Public Shared Function GruposXContrato(ByRef BD As cBaseDatos, ByVal IdContrato As String) As Collection
        Try
            Dim Col As New Collection
            Dim Sel As cSelect_ = BD.Select_AllColumnsXId("GRUPOCONTRATO", -1, "CONTRATO", IdContrato, cQueryGen.eTipoDato.Id, -1, CDebugItem.eTipoCodigo.Bd, "cGrupoContrato|GruposXContrato(" & IdContrato & ")")
            While Not Sel.EOF
                Dim m As New cGrupoContrato(BD)
                If m.LoadXRow(Sel) Then
                    If Not Col.Contains(m.Id) Then Col.Add(m, m.Id)
                End If
                Sel.MoveNext()
            End While
            Sel.Close()
            Return Col

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

End Class
