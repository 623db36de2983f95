Imports _Comunes
Imports _Comunes.cUtilCadena

''' <summary>
''' One entry of the reply history of an agenda. Replies written by the participants live in
''' RESPUESTA; the history can also show, as other entry types, when participants were added
''' (AGENDATRABAJO), when files were attached (ARCHIVO) and when the process was advanced
''' (WF_HISTORIALPROCESO). Idcontrato is always the contract that acted.
''' </summary>
<Serializable()>
Public Class cAgendaRespuesta
	Inherits cClaseBaseConBd
	Implements IComparable

	Public Enum eTipoRespuesta
		Respuesta = 0
		Incorporacion = 1
		Archivo = 2
		HistorialProceso = 3
	End Enum

#Region "Propiedades"
	Protected pId As String = String.Empty
	ReadOnly Property Id As String
		Get
			Return pId
		End Get
	End Property

	Public IdAgenda As String = String.Empty
	Public Idcontrato As String = String.Empty
	''' <summary>
	''' The reply text; for the other types the participant added, the file name or the process
	''' answer given.
	''' </summary>
	Public Txt As String = String.Empty
	Public FechaHora As New cALVAVEXFecha
	Public TipoRespuesta As eTipoRespuesta = eTipoRespuesta.Respuesta
#End Region

	Public Sub New(BD As _Comunes.cbasedatos)
		MyBase.New(BD)
	End Sub

	''' <summary>
	''' Orders the history by date and time; entries of the same minute keep the type order.
	''' </summary>
	Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
		Dim R As cAgendaRespuesta = DirectCast(obj, cAgendaRespuesta)
		Dim C As Integer = Date.Compare(Me.FechaHora.Fecha, R.FechaHora.Fecha)
		If C = 0 Then C = CInt(Me.TipoRespuesta).CompareTo(CInt(R.TipoRespuesta))
		Return C
	End Function

	''' <summary>
	''' Insert only: an entry already stored returns True without writing. Agenda, contract and
	''' text are required. FECHA is taken from the database clock as yyyyMMddHHmm.
	''' </summary>
	Function Insert() As Boolean
		Try
			If IsNotNull(pId) Then Return True
			If IsNull(IdAgenda) Or IsNull(Idcontrato) Or IsNull(Txt) Then Return False

			Dim Q As cQueryGen = NewQueryGen()
			Q.TipoOperacion = cQueryGen.eTipoOperacion.Insert
			Q.Table = "RESPUESTA"
			Q.Values.Add(New cQueryGen.cParam2Insert("A", CInt(IdAgenda), cQueryGen.eTipoDato.Numerico, "AGENDA"))
			Q.Values.Add(New cQueryGen.cParam2Insert("C", CInt(Idcontrato), cQueryGen.eTipoDato.Numerico, "CONTRATO"))
			Q.Values.Add(New cQueryGen.cParam2Insert("T", Txt, cQueryGen.eTipoDato.Cadena, "TXT"))
			Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FECHA"))
			Q.DbgTipo = CDebugItem.eTipoCodigo.Agenda
			Q.DbgInfo = DbgInfo("Insert", "AGENDA=" & IdAgenda)

			pId = Q.Build_And_Execute_Insert_And_GetId("ID")
			TipoRespuesta = eTipoRespuesta.Respuesta
			FechaHora = New cALVAVEXFecha(Now)
			Return True
		Catch ex As Exception
			pId = String.Empty
			TrataError(ex, "Insert", "", False)
			Return False
		End Try
	End Function

	''' <summary>
	''' True when the agenda has a reply dated after aFecha written by a contract other than
	''' IdContrato (an empty or non-numeric contract counts every reply). No date, or any error,
	''' gives False.
	''' </summary>
	Public Shared Function HayNuevasRespuestas(ByVal aBD As cbasedatos, ByVal IdAgenda As String, ByVal aFecha As cALVAVEXFecha, ByVal IdContrato As String) As Boolean
		Try
			If aFecha Is Nothing OrElse aFecha.IsNothing Then Return False
			Dim Q As cQueryGen = aBD.NewQueryGenerator
			Q.Table = "RESPUESTA"
			Q.Columnas.Add(New cQueryGen.cExpCol("ID"))
			Q.Top = 1
			Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND
			Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, Q.AddParam(New cQueryGen.cParam("PA", CInt(IdAgenda), cQueryGen.eTipoDato.Numerico))))
			' Compared as 12-digit yyyyMMddHHmm text, the layout FECHA is stored in.
			Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("FECHA", cQueryGen.eTipoCond.Mayor, Q.AddParam(New cQueryGen.cParam("PF", aFecha.ToString("yyyyMMddHHmm"), cQueryGen.eTipoDato.Cadena))))
			If IsNotNull(IdContrato) AndAlso IsNumeric(IdContrato) Then
				Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Distinto, Q.AddParam(New cQueryGen.cParam("PC", CInt(IdContrato), cQueryGen.eTipoDato.Numerico))))
			End If
			Q.DbgTipo = CDebugItem.eTipoCodigo.Agenda
			Q.DbgInfo = "cAgendaRespuesta|HayNuevasRespuestas(" & IdAgenda & ")"

			Dim Sel As cSelect_ = Q.Build_And_Execute_Select()
			Dim Hay As Boolean = Not Sel.EOF
			Sel.Close()
			Return Hay
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' The reply history of an agenda in date order. Each flag adds one kind of entry: the
	''' replies, the participants added (with who added them), the attached files, and the
	''' answered steps of its process. Nothing is returned on any error.
	''' </summary>
	Public Shared Function LoadRespuestasXAgenda(ByVal aCom As cComunArea, ByVal IdAgenda As String, ByVal VerRespuestas As Boolean, ByVal VerIncorporaciones As Boolean, ByVal VerArchivos As Boolean, ByVal VerHistorialProceso As Boolean) As ArrayList
		Try
			Dim Lista As New ArrayList
			Dim PA As New cQueryGen.cParam("PA", CInt(IdAgenda), cQueryGen.eTipoDato.Numerico)
			Dim Sel As cSelect_

			If VerRespuestas Then
				Dim Q As cQueryGen = aCom.BaseDatos.NewQueryGenerator
				Q.Table = "RESPUESTA"
				Q.Columnas = cQueryGen._Str2ListOfColumns("ID,CONTRATO,FECHA,TXT")
				Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, Q.AddParam(PA)))
				Q.DbgTipo = CDebugItem.eTipoCodigo.Agenda
				Q.DbgInfo = "cAgendaRespuesta|LoadRespuestasXAgenda(" & IdAgenda & ")"
				Sel = Q.Build_And_Execute_Select()
				Do While Not Sel.EOF
					Lista.Add(pNueva(aCom, eTipoRespuesta.Respuesta, IdAgenda, Sel.Campo("ID"), Sel.Campo("CONTRATO"), Sel.Campo("TXT"), Sel.Campo("FECHA")))
					Sel.MoveNext()
				Loop
				Sel.Close()
			End If

			If VerIncorporaciones Then
				Dim Participantes As Collection = cAgendaTrabajo.LeerListaParticipantesXIdAgenda(aCom, IdAgenda)
				If Participantes IsNot Nothing Then
					For Each P As cAgendaTrabajo In Participantes
						If Not cALVAVEXFechaBase.IsNothingOrNull(P.CuandoIncorpora) Then
							Lista.Add(pNueva(aCom, eTipoRespuesta.Incorporacion, IdAgenda, P.ContratoId, P.IdContratoQuienIncorpora, P.ParticipanteNombreCompleto, P.CuandoIncorpora))
						End If
					Next
				End If
			End If

			If VerArchivos Then
				For Each A As cAgendaArchivo In cAgendaArchivo.LeerArchivosXOrigen(aCom, IdAgenda)
					Lista.Add(pNueva(aCom, eTipoRespuesta.Archivo, IdAgenda, A.Id, A.IdContrato, A.Nombre, A.Fecha))
				Next
			End If

			If VerHistorialProceso Then
				' Only answered steps: the answer's text is shown.
				Dim Q As cQueryGen = aCom.BaseDatos.NewQueryGenerator
				Q.Table = aCom.DataModel.WF_HISTORIALPROCESO
				Q.AliasAs = "H"
				Q.Columnas = cQueryGen._Str2ListOfColumns("H.ID,H.CONTRATO,H.FECHA_HORA,B.TEXTO")
				Q.AddJoin(New cQueryGen.cJoin("B", aCom.DataModel.WF_CATALOGRESPUESTA, cQueryGen.eTipoJoin.LeftJoin)).OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("B.ID=H.CATALOG_RESPUESTA"))
				Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND
				Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("AGENDA", , "H"), cQueryGen.eTipoCond.Igual, Q.AddParam(PA)))
				Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("CATALOG_RESPUESTA", , "H"), cQueryGen.eTipoCond.EsNoNulo))
				Q.DbgTipo = CDebugItem.eTipoCodigo.Agenda
				Q.DbgInfo = "cAgendaRespuesta|LoadRespuestasXAgenda_Historial(" & IdAgenda & ")"
				Sel = Q.Build_And_Execute_Select()
				Do While Not Sel.EOF
					Lista.Add(pNueva(aCom, eTipoRespuesta.HistorialProceso, IdAgenda, Sel.Campo("ID"), Sel.Campo("CONTRATO"), Sel.Campo("TEXTO"), Sel.Campo("FECHA_HORA")))
					Sel.MoveNext()
				Loop
				Sel.Close()
			End If

			Lista.Sort()
			Return Lista
		Catch ex As Exception
			TrataErrorSTATIC(ex, aCom, "LoadRespuestasXAgenda", False)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Builds one history entry. Fecha may be a date value or a yyyyMMddHHmm stamp.
	''' </summary>
	Private Shared Function pNueva(ByVal aCom As cComunArea, ByVal Tipo As eTipoRespuesta, ByVal IdAgenda As String, ByVal Id As Object, ByVal IdContrato As Object, ByVal Txt As Object, ByVal Fecha As Object) As cAgendaRespuesta
		Dim R As New cAgendaRespuesta(aCom.BaseDatos)
		R.TipoRespuesta = Tipo
		R.IdAgenda = IdAgenda
		R.pId = "" & Id
		R.Idcontrato = "" & IdContrato
		R.Txt = "" & Txt
		R.FechaHora = New cALVAVEXFecha(Fecha)
		Return R
	End Function

End Class
