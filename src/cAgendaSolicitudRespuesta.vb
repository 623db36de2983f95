' Stores, reads and deletes rows of the AGENDASOLICITUDRESPUESTA table, each linking an agenda
' with a requesting contract and a pursued contract. The shared readers build a parameterised
' query with cQueryGen and left-join VIEW_MASTER to get the requester's name. They turn each row
' into an instance through LoadXRow and key the returned Collection by the row Id. Save inserts a
' new row and keeps the generated Id, and Delete removes it again by that Id. The shared Eliminar
' methods delete by column values and need no loaded instance.
Imports System.Collections.ObjectModel
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic
Imports System.Web
Imports _Comunes
Imports _Comunes.cUtilCadena

<Serializable()>
Public Class cAgendaSolicitudRespuesta
	Inherits cClaseBaseConBd

#Region "Propiedades"
	''' <summary>
	''' Empty until LoadXRow reads a row or Save inserts one; Save and Delete both branch on whether
	''' it is empty.
	''' </summary>
	Protected pId As String = String.Empty
	ReadOnly Property Id As String
		Get
			Return pId
		End Get
	End Property

	''' <summary>
	''' Starts as an empty date object rather than Nothing, so Save can test IsNothing on it and let
	''' the database supply the current time.
	''' </summary>
	Public FechaHora As New cALVAVEXFecha

	Public IdAgenda As String = String.Empty

	Public IdSolicitante As String = String.Empty
	''' <summary>
	''' Filled only when the row comes from a query joined to VIEW_MASTER, as in the two shared
	''' readers; otherwise it stays empty.
	''' </summary>
	Public SolicitanteNB As String = String.Empty
	Public SolicitanteApell As String = String.Empty

	Public IdPerseguido As String = String.Empty
#End Region

	Public Sub New(BD As _Comunes.cbasedatos)
		MyBase.New(BD)
	End Sub

	''' <summary>
	''' Copies the current row of Sel into this instance without advancing the cursor, so the caller
	''' must call MoveNext. It returns False at end of data or when any column read fails.
	''' </summary>
	Function LoadXRow(Sel As _Comunes.cSelect_) As Boolean
		Try

			If Sel.EOF Then Return False

			pId = Sel.Campo("Id").ToString
			Me.FechaHora = New cALVAVEXFecha(Sel.Campo("FechaHora"), "dd/MM/yyyy", Nothing)
			Me.IdAgenda = Sel.Campo("Agenda").ToString
			Me.IdSolicitante = Sel.Campo("Solicitante").ToString
			Me.IdPerseguido = Sel.Campo("Perseguido").ToString
			' CampoSiExiste returns the default when the column is absent, so a SELECT without the
			' name join still loads.
			Me.SolicitanteNB = Sel.CampoSiExiste("SolicitanteNB", "").ToString
			Me.SolicitanteApell = Sel.CampoSiExiste("SolicitanteApell", String.Empty).ToString

			Return True
		Catch ex As Exception
			TrataError(ex, "LoadXRow", "", False)
			Return False
		End Try
	End Function


	''' <summary>
	''' Returns every request for one agenda. A non-numeric idAgenda makes CInt throw, and the
	''' method then returns Nothing instead of an empty collection.
	''' </summary>
	Shared Function LeerSolicitudesDeRespuestaXIdAgenda(aBD As cbasedatos, idAgenda As String) As Collection
		Try
			' Declaraciones
			Dim Col As New Collection

			Dim Q As cQueryGen = aBD.NewQueryGenerator
			Q.Table = "AGENDASOLICITUDRESPUESTA"

			' Takes all table columns plus the two name columns from V1, aliased to the names
			' LoadXRow looks for.
			Q.Columnas.Add(New cQueryGen.cExpCol("*", Nothing, "AGENDASOLICITUDRESPUESTA"))
			Q.Columnas.Add(New cQueryGen.cExpCol("APELLIDOS", "SOLICITANTEAPELL", "V1"))
			Q.Columnas.Add(New cQueryGen.cExpCol("NOMBRE", "SOLICITANTENB", "V1"))

			' A left join keeps requests whose requester has no VIEW_MASTER match; their name
			' columns come back empty.
			Dim J As New cQueryGen.cJoin("V1", "VIEW_MASTER", cQueryGen.eTipoJoin.Left)
			J.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("V1.CONTRATO=AGENDASOLICITUDRESPUESTA.SOLICITANTE"))
			Q.Joins.Add(J)

			Dim PrmId As New cQueryGen.cParam("PID", CInt(idAgenda), cQueryGen.eTipoDato.Numerico)
			Q.Parameters.Add(PrmId)
			Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.igual, PrmId))

			Q.DbgTipo = CDebugItem.eTipoCodigo.Agenda
			Q.DbgInfo = "cAgendaSolicitudRespuesta|LeerSolicitudesDeRespuestaXIdAgenda(" & idAgenda & ")"

			Dim sel As cSelect_ = Q.Build_And_Execute_Select

			Do While Not sel.EOF
				Dim col2 As New cAgendaSolicitudRespuesta(aBD)
				' The Collection key is the row Id. A repeated Id would make Add throw and the
				' whole call return Nothing.
				If col2.LoadXRow(sel) Then Col.Add(col2, col2.Id)
				sel.MoveNext()
			Loop

			Return Col
		Catch ex As Exception
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Same as the reader above, but limited to rows where IdContrato is either the requester or
	''' the pursued party of the agenda.
	''' </summary>
	Shared Function LeerSolicitudesDeRespuestaXIdAgendaIdContrato(aBd As _Comunes.cbasedatos, idAgenda As String, IdContrato As String) As Collection
		Try
			Dim coll As New Collection

			Dim Q As cQueryGen = aBd.NewQueryGenerator

			Q.Table = "AGENDASOLICITUDRESPUESTA"

			Q.Columnas.Add(New cQueryGen.cExpCol("*", Nothing, "AGENDASOLICITUDRESPUESTA"))
			Q.Columnas.Add(New cQueryGen.cExpCol("APELLIDOS", "SOLICITANTEAPELL", "V1"))
			Q.Columnas.Add(New cQueryGen.cExpCol("NOMBRE", "SOLICITANTENB", "V1"))

			Dim J As New cQueryGen.cJoin("V1", "VIEW_MASTER", cQueryGen.eTipoJoin.Left)
			J.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("V1.CONTRATO=AGENDASOLICITUDRESPUESTA.SOLICITANTE"))
			Q.Joins.Add(J)

			Dim pa As New cQueryGen.cParam("PA", CInt(idAgenda), cQueryGen.eTipoDato.Numerico)
			Dim pc As New cQueryGen.cParam("PC", CInt(IdContrato), cQueryGen.eTipoDato.Numerico)
			Q.Parameters.Add(pa)
			Q.Parameters.Add(pc)
			Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.igual, pa))


			' The two contract tests sit in a nested expression with OR, so the OR applies only
			' between them and not to the AGENDA test.
			Dim BE As New cQueryGen.cBooleanExp
			BE.Condiciones.Add(New cQueryGen.cCond("SOLICITANTE", cQueryGen.eTipoCond.igual, pc))
			BE.Booleancond = cQueryGen.eBooleanCond.OR
			BE.Condiciones.Add(New cQueryGen.cCond("PERSEGUIDO", cQueryGen.eTipoCond.igual, pc))

			Q.WhereCondition.Condiciones.Add(BE)

			Q.DbgTipo = CDebugItem.eTipoCodigo.Agenda
			Q.DbgInfo = "cAgendaSolicitudRespuesta|LeerSolicitudesDeRespuestaXIdAgendaIdContrato(" & idAgenda & "," & IdContrato & ")"

			Dim sel As cSelect_ = Q.Build_And_Execute_Select

			Do While Not sel.EOF
				Dim col2 As New cAgendaSolicitudRespuesta(aBd)
				If col2.LoadXRow(sel) Then coll.Add(col2, col2.Id)
				sel.MoveNext()
			Loop

			Return coll
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Inserts this request once and sets Id to the key the database generates. Mensaje gets
	''' "Faltan Datos" when an id is missing, or the exception text on failure.
	''' </summary>
	Function Save(Optional ByRef Mensaje As String = "") As Boolean
		Try

			If IsNull(Me.IdAgenda) Or IsNull(Me.IdPerseguido) Or IsNull(Me.IdSolicitante) Then
				Mensaje = "Faltan Datos"
				Return False
			End If

			' A request that already has an Id counts as saved. No UPDATE is ever issued, so edits
			' to a loaded row are not written.
			If IsNotNull(Id) Then Return True

			Dim Q As cQueryGen = NewQueryGen
			Q.TipoOperacion = cQueryGen.eTipoOperacion.Insert
			Q.Table = "AGENDASOLICITUDRESPUESTA"

			Q.Values.Add(New cQueryGen.cParam2Insert("A", CInt(Me.IdAgenda), cQueryGen.eTipoDato.Numerico, "AGENDA"))
			Q.Values.Add(New cQueryGen.cParam2Insert("S", CInt(Me.IdSolicitante), cQueryGen.eTipoDato.Numerico, "SOLICITANTE"))
			Q.Values.Add(New cQueryGen.cParam2Insert("P", CInt(Me.IdPerseguido), cQueryGen.eTipoDato.Numerico, "PERSEGUIDO"))

			' With no date set, the database function FORMATOFECHAHORA_ACTUAL fills FECHAHORA on
			' the server.
			If FechaHora Is Nothing OrElse FechaHora.IsNothing Then
				Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FECHAHORA"))
			Else
				' The yyyyMMddHHmm pattern gives a 12-digit string, so seconds are dropped from
				' the stored time.
				Q.Values.Add(New cQueryGen.cParam2Insert("F", FechaHora.ToString("yyyyMMddHHmm"), cQueryGen.eTipoDato.Fecha, "FECHAHORA"))
			End If

			Q.DbgTipo = CDebugItem.eTipoCodigo.Agenda
			Q.DbgInfo = DbgInfo("Save")

			' The Id exists only after this returns; an exception here leaves pId empty, so a
			' later Save tries the insert again.
			pId = Q.Build_And_Execute_Insert_And_GetId("ID")

			Return True
		Catch ex As Exception
			TrataError(ex, "Save", "", False)

			Mensaje = ex.Message
			Return False
		End Try
	End Function

	Function Delete() As Boolean
		Try
			' An unsaved instance has no row to delete, so it reports False without touching the
			' database.
			If IsNull(pId) Then Return False

			Dim Q As cQueryGen = NewQueryGen

			Q.TipoOperacion = cQueryGen.eTipoOperacion.Delete

			Q.Table = "AGENDASOLICITUDRESPUESTA"

			Dim PrmId As New cQueryGen.cParam("PID", CInt(pId), cQueryGen.eTipoDato.Numerico)

			Q.Parameters.Add(PrmId)
			Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.igual, PrmId))

			Q.DbgTipo = CDebugItem.eTipoCodigo.Agenda
			Q.DbgInfo = DbgInfo("Delete", pId)

			Q.Build_And_Execute_Delete()

			Return True
		Catch ex As Exception
			TrataError(ex, "Delete", "", False)
			Return False
		End Try
	End Function

	''' <summary>
	''' Deletes every row matching all three ids. It returns True even when no row matched, and
	''' False only on an exception, which it does not log.
	''' </summary>
	Shared Function EliminarSolicitudResuestaXInfo(aBd As cbasedatos, idAgenda As String, IdSolicitante As String, IdPerseguido As String) As Boolean
		Try
			Dim Q As cQueryGen = aBd.NewQueryGenerator
			Q.TipoOperacion = cQueryGen.eTipoOperacion.Delete

			Q.Table = "AGENDASOLICITUDRESPUESTA"

			Dim Pa As New cQueryGen.cParam("PA", CInt(idAgenda), cQueryGen.eTipoDato.Numerico)
			Dim Ps As New cQueryGen.cParam("PS", CInt(IdSolicitante), cQueryGen.eTipoDato.Numerico)
			Dim Pp As New cQueryGen.cParam("PP", CInt(IdPerseguido), cQueryGen.eTipoDato.Numerico)

			Q.Parameters.Add(Pa)
			Q.Parameters.Add(Ps)
			Q.Parameters.Add(Pp)

			' Set explicitly so all three conditions must hold; otherwise the delete could match
			' more rows.
			Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND

			Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.igual, Pa))
			Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("SOLICITANTE", cQueryGen.eTipoCond.igual, Ps))
			Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("PERSEGUIDO", cQueryGen.eTipoCond.igual, Pp))

			Q.DbgTipo = CDebugItem.eTipoCodigo.Agenda
			Q.DbgInfo = "cAgendaSolicitudRespuesta|EliminarSolicitudResuestaXInfo"

			Q.Build_And_Execute_Delete()

			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Deletes every request for the agenda whose pursued party is IdPerseguido, whoever the
	''' requester is.
	''' </summary>
	Shared Function EliminarSolicitudResuestaXPerseguido(aBd As cbasedatos, idAgenda As String, IdPerseguido As String) As Boolean
		Try
			Dim Q As cQueryGen = aBd.NewQueryGenerator
			Q.TipoOperacion = cQueryGen.eTipoOperacion.Delete

			Q.Table = "AGENDASOLICITUDRESPUESTA"

			Dim Pa As New cQueryGen.cParam("PA", CInt(idAgenda), cQueryGen.eTipoDato.Numerico)
			Dim Pp As New cQueryGen.cParam("PP", CInt(IdPerseguido), cQueryGen.eTipoDato.Numerico)

			Q.Parameters.Add(Pa)
			Q.Parameters.Add(Pp)

			Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND

			Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.igual, Pa))
			Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("PERSEGUIDO", cQueryGen.eTipoCond.igual, Pp))

			Q.DbgTipo = CDebugItem.eTipoCodigo.Agenda
			Q.DbgInfo = "cAgendaSolicitudRespuesta|EliminarSolicitudResuestaXPerseguido"

			Q.Build_And_Execute_Delete()

			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function


End Class
