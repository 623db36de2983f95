' Represents one node of a diagram as a row of the DIAGRAMAELEMENTO table, loaded by id and saved
' with Insert or Update. The owning diagram and the parent element are each held twice: as a
' string id and as an object loaded on demand. Setting an id drops the cached object, and setting
' an object rewrites the id. Setting Superior also moves this element between the parents'
' ElementosHijos dictionaries. Insert and Update share the column list built by
' pInsertUpdate_Comun, and Insert puts the new database id in place of the parent's "0" key.
Imports _Comunes

<Serializable()>
Public Class cDiagramaElemento
	Inherits cClaseBaseConCCom

#Region "Constantes"
	''' <summary>
	''' A root node is 1 and an ordinary node is 0. MindMapNode is the default for a new object and
	''' for a row with no TIPOELEMENTO column.
	''' </summary>
	Public Enum eTipoDiagramaElemento
		MindMapNodeRoot = 1
		MindMapNode = 0
	End Enum

	Public Const Default_TipoDiagramaElemento As eTipoDiagramaElemento = eTipoDiagramaElemento.MindMapNode

#End Region

#Region "Attributes"
	''' <summary>
	''' This stays 0 until LoadXRow or Insert sets it. Id returns it as a string, so every unsaved
	''' element has the key "0".
	''' </summary>
	Protected pId As Integer = 0
	Protected pIdDiagrama As String = String.Empty
	Protected pDiagrama As cDiagrama = Nothing
	Protected pTitulo As String = String.Empty
	Protected pTipoelemento As eTipoDiagramaElemento = eTipoDiagramaElemento.MindMapNode

	Protected pIdSuperior As String = String.Empty
	Protected pSuperior As cDiagramaElemento = Nothing
	Protected pContratoCreador As String = String.Empty
	Protected pFNew As New cALVAVEXFechaHora
	Protected pFAct As New cALVAVEXFechaHora

	''' <summary>
	''' Children keyed by their Id. Only the Superior setter and Insert change this dictionary;
	''' LoadXRow leaves it untouched.
	''' </summary>
	Protected pElementosHijos As New Generic.Dictionary(Of String, cDiagramaElemento)

#End Region

#Region "Constructores"
	Sub New(ByVal aCom As cComunArea)
		MyBase.New(aCom)
	End Sub
#End Region

#Region "Properties"
	Public ReadOnly Property Id As String
		Get
			Return CStr(pId)
		End Get
	End Property
	Public Property TipoElemento As eTipoDiagramaElemento
		Get
			Return pTipoelemento
		End Get
		Set(value As eTipoDiagramaElemento)
			pTipoelemento = value
		End Set
	End Property
	Public Property Titulo As String
		Get
			Return pTitulo
		End Get
		Set(value As String)
			pTitulo = value
		End Set
	End Property
	Public Property FNew As cALVAVEXFechaHora
		Get
			Return pFNew
		End Get
		Set(value As cALVAVEXFechaHora)
			pFNew = value
		End Set
	End Property
	Public Property FAct As cALVAVEXFechaHora
		Get
			Return pFAct
		End Get
		Set(value As cALVAVEXFechaHora)
			pFAct = value
		End Set
	End Property
	Public Property ContratoCreador As String
		Get
			Return pContratoCreador
		End Get
		Set(value As String)
			pContratoCreador = value
		End Set
	End Property

	Public Property IdDiagrama As String
		Get
			Return pIdDiagrama
		End Get
		Set(value As String)
			' A new id drops the cached diagram so the next Diagrama get loads the matching one.
			' Assigning the same id keeps the cache.
			If pIdDiagrama <> value Then
				pIdDiagrama = value
				pDiagrama = Nothing
			End If
		End Set
	End Property

	Public ReadOnly Property ElementosHijos As Dictionary(Of String, cDiagramaElemento)
		Get
			Return pElementosHijos
		End Get
	End Property

	Public Property Diagrama As cDiagrama
		Get
			' Loads on demand only when nothing is cached and an id is set. If LoadXId fails, the
			' property returns Nothing and the next get tries again.
			If pDiagrama Is Nothing And cUtilCadena.IsNotNull(pIdDiagrama) Then
				Dim aDiagrama As New cDiagrama(MiCom)
				If aDiagrama.LoadXId(pIdDiagrama) Then
					pDiagrama = aDiagrama
				End If
			End If
			Return pDiagrama
		End Get
		Set(value As cDiagrama)
			' Keeps pIdDiagrama in step with the object; assigning Nothing clears the id.
			If Not pDiagrama Is value Then
				pDiagrama = value
				If pDiagrama Is Nothing Then
					pIdDiagrama = String.Empty
				Else
					pIdDiagrama = pDiagrama.Id
				End If
			End If
		End Set
	End Property

	Public Property IdSuperior As String
		Get
			Return pIdSuperior
		End Get
		Set(value As String)
			If pIdSuperior <> value Then
				pIdSuperior = value
				pSuperior = Nothing
			End If
		End Set
	End Property

	Public Property Superior As cDiagramaElemento
		Get
			' Prefers the parent already loaded in the diagram's Elementos. The database is read
			' only when no diagram resolves, so an id missing from a loaded diagram yields
			' Nothing.
			If pSuperior Is Nothing And cUtilCadena.IsNotNull(pIdSuperior) Then
				Dim aSuperior As New cDiagramaElemento(MiCom)
				If Not Me.Diagrama Is Nothing Then
					If Me.Diagrama.Elementos.ContainsKey(pIdSuperior) Then
						aSuperior = Me.Diagrama.Elementos.Item(pIdSuperior)
						pSuperior = aSuperior
					End If
				Else
					If aSuperior.LoadXId(pIdSuperior) Then
						pSuperior = aSuperior
					End If
				End If
			End If
			Return pSuperior
		End Get
		Set(value As cDiagramaElemento)
			' Removes this element from the old parent's children, then adds it to the new parent.
			' Any entry under the same key is removed first so that Add cannot throw; two unsaved
			' children of one parent therefore share key "0" and the later one replaces the
			' earlier.
			If Not pSuperior Is value Then
				Dim SuperiorOld As cDiagramaElemento = pSuperior
				pSuperior = value
				If pSuperior Is Nothing Then
					pIdSuperior = String.Empty
				Else
					pIdSuperior = pSuperior.Id
				End If
				If Not SuperiorOld Is Nothing Then
					If Not SuperiorOld.ElementosHijos Is Nothing Then
						If SuperiorOld.ElementosHijos.ContainsKey(Me.Id) Then
							SuperiorOld.ElementosHijos.Remove(Me.Id)
						End If
					End If
				End If
				If Not pSuperior Is Nothing Then
					If Not pSuperior.ElementosHijos Is Nothing Then
						If pSuperior.ElementosHijos.ContainsKey(Me.Id) Then
							pSuperior.ElementosHijos.Remove(Me.Id)
						End If
						pSuperior.ElementosHijos.Add(Me.Id, Me)
					End If
				End If
			End If
		End Set
	End Property

#End Region

#Region "Methods"
	Public Function LoadXId(aId As String) As Boolean
		Try
			' Selects the row whose integer ID equals aId. A failure, such as a non-numeric aId,
			' goes to TrataError and returns False.
			Dim Sel As cSelect_ = BaseDatos.Select_AllColumnsXId("DIAGRAMAELEMENTO", 1, "ID", aId, cQueryGen.eTipoDato.Entero, -1, CDebugItem.eTipoCodigo.SQLAdmin, DbgInfo("LoadXId", aId))
			If Sel.EOF Then
				Return False
			End If
			LoadXId = LoadXRow(Sel)
			Sel.Close()
			Return LoadXId
		Catch ex As Exception
			TrataError(ex, "LoadXId(" & aId & ")")
			Return False
		End Try
	End Function

	''' <summary>
	''' Fills the fields from the current row and clears the cached diagram and parent so they load
	''' again from the new ids.
	''' </summary>
	Public Function LoadXRow(aSel As cSelect_) As Boolean
		If aSel Is Nothing Then Return False
		If aSel.EOF Then Return False

		' CInt throws on a non-numeric ID. LoadXRow has no handler of its own, so the Try in
		' LoadXId catches it.
		pId = CInt(aSel.Campo("ID").ToString)
		pIdDiagrama = aSel.Campo("DIAGRAMA").ToString
		pDiagrama = Nothing

		pTitulo = aSel.Campo("TITULO").ToString

		pTipoelemento = CType(CInt(aSel.CampoNumSiExiste("TIPOELEMENTO", Default_TipoDiagramaElemento)), eTipoDiagramaElemento)

		pIdSuperior = aSel.Campo("SUPERIOR").ToString
		pSuperior = Nothing
		pContratoCreador = aSel.Campo("CREADOR").ToString
		' FNEW and FACT are optional columns; a missing one gives an empty cALVAVEXFechaHora.
		pFNew = New cALVAVEXFechaHora(aSel.CampoSiExiste("FNEW", New cALVAVEXFechaHora))
		pFAct = New cALVAVEXFechaHora(aSel.CampoSiExiste("FACT", New cALVAVEXFechaHora))

		Return True
	End Function


	''' <summary>
	''' FACT comes from the database function FORMATOFECHAHORA_ACTUAL on both insert and update, so
	''' pFAct is never written.
	''' </summary>
	Protected Function pInsertUpdate_Comun() As cQueryGen
		Dim Q As cQueryGen = NewQueryGen

		Q.Table = "DIAGRAMAELEMENTO"

		' CInt throws on an empty or non-numeric string, so DIAGRAMA needs a numeric id. Otherwise
		' Insert and Update return False. An element without a superior (the root) stores NULL.
		Q.Values.Add(New cQueryGen.cParam2Insert("PDGR", CInt(pIdDiagrama), cQueryGen.eTipoDato.Entero, "DIAGRAMA"))
		Q.Values.Add(New cQueryGen.cParam2Insert("PTIT", pTitulo, cQueryGen.eTipoDato.Texto, "TITULO"))
		Q.Values.Add(New cQueryGen.cParam2Insert("PTIP", CInt(pTipoelemento), cQueryGen.eTipoDato.Entero, "TIPOELEMENTO"))
		' An unsaved parent has Id "0", so its child stores 0 here. Insert does not change the
		' child's pIdSuperior later, so parents must be inserted before their children.
		Q.Values.Add(New cQueryGen.cParam2Insert("PSUP", If(cUtilCadena.IsNull(pIdSuperior), CObj(DBNull.Value), CInt(pIdSuperior)), cQueryGen.eTipoDato.Entero, "SUPERIOR"))
		Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FACT"))
		' La creamos, queda añadir si es qinsert o update

		Return Q
	End Function

	''' <summary>
	''' CREADOR and FNEW are written only here, so Update never changes them. An empty or
	''' non-numeric pContratoCreador makes CInt throw, and Insert returns False.
	''' </summary>
	Public Function Insert() As Boolean
		Try
			Dim Q As cQueryGen = pInsertUpdate_Comun()
			Q.TipoOperacion = cQueryGen.eTipoOperacion.qCValues
			Q.Values.Add(New cQueryGen.cParam2Insert("PCR", CInt(pContratoCreador), cQueryGen.eTipoDato.Entero, "CREADOR"))
			Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FNEW"))
			Q.DbgInfo = DbgInfo("Insert")
			Q.DbgTipo = CDebugItem.eTipoCodigo.SQLAdmin
			' The generated ID replaces the "0" key used before saving, in the parent's
			' ElementosHijos too.
			Dim IdAnterior As String = Me.Id
			Me.pId = CInt(Q.Build_And_Execute_Insert_And_GetId("ID"))
			' The identity check keeps a different element stored under the old key from being
			' moved.
			If pSuperior IsNot Nothing AndAlso pSuperior.ElementosHijos.ContainsKey(IdAnterior) AndAlso pSuperior.ElementosHijos(IdAnterior) Is Me Then
				pSuperior.ElementosHijos.Remove(IdAnterior)
				pSuperior.ElementosHijos(Me.Id) = Me
			End If

			Return True
		Catch ex As Exception
			Me.TrataError(ex, "Insert")
			Return False
		End Try
	End Function

	Public Function Update() As Boolean
		Try
			Dim Q As cQueryGen = pInsertUpdate_Comun()
			Q.TipoOperacion = cQueryGen.eTipoOperacion.qCUpdate
			' Matches on pId, so the element needs its id from LoadXRow or Insert before this
			' call.
			Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Igual, Q.AddParam("PID", pId, cQueryGen.eTipoDato.Entero)))
			Q.DbgInfo = DbgInfo("Update")
			Q.DbgTipo = CDebugItem.eTipoCodigo.SQLAdmin

			Q.Build_And_Execute_Update()

			' True means no exception was thrown; the number of rows changed is not checked.
			Return True
		Catch ex As Exception
			TrataError(ex, "Update")
			Return False
		End Try
	End Function

#End Region

End Class
