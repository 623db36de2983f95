' Switches a form definition between absolute-position layout and responsive layout, and saves the
' form with its tabs and fields. ConvertirFormularioAResponsive picks one of three paths from a
' mode string: a full conversion, a return to a responsive model kept from an earlier reversal, or
' a return to absolute properties. Two advanced properties carry the shared state: "responsive"
' ("1" or "0") holds the current layout, and "responsivestatus" ("rev2pa" or "rev2resp") records
' which way it last changed. Each path changes these properties first and then regenerates the
' form's XML schema. Eliminar_Modelo_Responsive and Revertir_Responsive_A_PA work on the stored
' rows by form name, without needing a loaded form.
#Region "Imports"

Imports _Evaluator
Imports LvLnk
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports _UtilDll


Imports _Comunes.Constantes
Imports _Comunes.Diccionario
Imports _Comunes
Imports _Comunes.modReporting

Imports _Comunes.ExpConstants
#End Region

Partial Public Class cCatalogFormulario
	Inherits cCatalogComponentePlan

#Region "Campos de autentificación"

	''' <summary>
	''' Reads the "responsive" flag straight from the annex table, without loading the form. It
	''' returns False when the table is not in the data model, when no row exists, when the value is
	''' not numeric, or when an error occurs (the error is reported and not rethrown).
	''' </summary>
	Public Shared Function PreloadCheckResponsive_(ByVal aCom As cComunArea, ByVal Nbform As String) As Boolean
		Try
			If aCom.DataModel.Existe(aCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA_PA) = False Then Return False

			Dim ic0 As cQueryGen = aCom.BaseDatos.NewQueryGenerator
			ic0.Table = aCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA_PA

			Dim P1 As New cQueryGen.cParam("PNBFORM", Nbform.ToLower.Trim, cQueryGen.eTipoDato.Texto)
			ic0.Parameters.Add(P1)

			ic0.Columnas.Add(New cQueryGen.cExpCol("VALOR"))
			ic0.WhereCondition.Booleancond = cQueryGen.eBooleanCond.IgualQueAND
			' Both sides are lowercased and the name is also trimmed, so " MiForm " matches a
			' stored "MiForm".
			ic0.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("CATALOGFORMULARIODESIGNER"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(P1)))
			ic0.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("PROPIEDAD"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExp("'responsive'")))
			ic0.DbgTipo = CDebugItem.eTipoCodigo.SQLCustom
			ic0.DbgInfo = "cCatalogFormulario|PreloadCheckResponsive(" & Nbform & ")"

			Dim DR As cSelect_ = ic0.Build_And_Execute_Select
			If DR.EOF Then Return False
			' Only the first column (VALOR) of the first row is read.
			Dim S As String = DR.CampoNum(0, Nothing).ToString
			' A value of "1" gives True and "0" gives False; a non-numeric value falls through to
			' False.
			If IsNumeric(S) Then Return CBool(S)
		Catch ex As Exception
			TrataErrorSTATIC(ex, aCom, "PreloadCheckResponsive [" & Nbform & "]", False)
		End Try
		Return False

	End Function
#End Region


	Public Property DisenoDesdeWeb() As Boolean
		Get
			Return pDisenoDesdeWeb
		End Get
		Set(ByVal value As Boolean)
			pDisenoDesdeWeb = value
		End Set
	End Property

#Region "Responsive"
	''Ayuda a convertir un formulario de proporciones absolutas a responsive
	Public Shared Function ConvertirFormularioAResponsive(ByVal F As cCatalogFormulario, ByVal Mode As String) As Boolean

		If F Is Nothing Then Return False

		Try

			If F Is Nothing Then Return False

			' "CPA2R" runs the full conversion and "PA2R" restores a kept responsive model; any
			' other value, including an empty string, reverts to absolute properties.
			Select Case Mode
				Case "CPA2R" : Return pConvertirFormularioAResponsive(F)
				Case "PA2R" : Return pVolverAResponsive(F)
				Case Else
					Return pVolverAPropiedadesAbsolutas(F)

			End Select

		Catch ex As Exception
			' The error is reported here and not rethrown, so callers only see False.
			F.MiCom.TrataError(ex.Message, "ConvertirFormularioAResponsive(" & F.Nombre & ")", "", False)
			Return False
		End Try
	End Function

#Region "Conversiones"
	Protected Shared Function pConvertirFormularioAResponsive(ByVal F As cCatalogFormulario) As Boolean
		If F Is Nothing Then Return False

		Dim NBform As String = F.Nombre
		Dim aCom As cComunArea = F.MiCom

		Try
			' A form that is already responsive is left unchanged and counts as success.
			If F.PA_Responsive Then Return True

			' "rev2resp" means the form was responsive before and was reverted, so its old
			' responsive rows are cleared first and the conversion starts from the absolute
			' design.
			Dim Mode As String = F.PropiedadesAvanzadas.ItemValueSTR("responsivestatus", String.Empty)
			' Every step up to the commit runs in one transaction, and each failure path rolls
			' back.
			aCom.BaseDatos.BeginTransaction()
			If Mode = "rev2resp" Then
				If Eliminar_Modelo_Responsive(aCom, NBform) = False Then
					aCom.BaseDatos.rollbacktransaction()
					Return False
				End If
			End If

			' Regenerates the V3 schema so that the loader below reads the current absolute
			' design.
			cEsquemaXMLGenerador.GenerarEsquemaXML_FormularioSimple(aCom, NBform, cSys_EsquemaXMLBase.eVersionEsquemaXML.V3)

			' A fresh instance is loaded from the schema and all changes are saved through it; F
			' itself is not modified.
			Dim NF As cCatalogFormulario = New cCatalogFormulario(aCom)
			If (New cCatalogFormulario_Lector_XMLDPLANV2(NF).CargarFormulario(NBform, Nothing, True, False, String.Empty, String.Empty, False)) = False Then
				aCom.BaseDatos.rollbacktransaction()
				Return False
			End If

			' Sets responsive to "1" and status to "rev2pa", and saves the properties at once.
			NF.CambiarPropiedadesParaResponsive(True, "rev2pa")
			' An empty message takes the update path instead of the insert path. With
			' inTransaction True, errors are rethrown, so the Catch below rolls back the whole
			' conversion.
			NF.Save_PA2RESP(String.Empty, True)


			' The responsive schema is built only after the tabs and fields are saved, so it
			' reflects them.
			cEsquemaXMLGenerador_Formulario_XML4.GenerarEsquemaXML_Formularios_Responsive(aCom, NBform)

			aCom.BaseDatos.CommitTransaction()
			Return True
		Catch ex As Exception
			aCom.BaseDatos.rollbacktransaction()
			aCom.TrataError(ex.Message, "ConvertirFormularioAResponsive(" & NBform & ")", "", False)
			Return False
		End Try

	End Function

	''' <summary>
	''' Restores responsive mode only when the status is "rev2resp". The responsive rows kept in the
	''' database are reused, so only the two properties change and the schema is rebuilt.
	''' </summary>
	Protected Shared Function pVolverAResponsive(ByVal F As cCatalogFormulario) As Boolean
		If F Is Nothing Then Return False
		Try
			If F.PA_Responsive Then Return True

			If F.PropiedadesAvanzadas.ItemValueSTR("responsivestatus", String.Empty) <> "rev2resp" Then Return False
			F.CambiarPropiedadesParaResponsive(True, "rev2pa")

			cEsquemaXMLGenerador_Formulario_XML4.GenerarEsquemaXML_Formularios_Responsive(F.MiCom, F.Nombre)
			Return True
		Catch ex As Exception
			CType(F, cClaseBaseConCCom).TrataError(ex.Message, "VolverAResponsive(" & F.Nombre & ")", "", False)
			Return False
		End Try
	End Function


	''' <summary>
	''' Turns responsive off and marks the status "rev2resp", then rebuilds the absolute-proportion
	''' schema. The responsive rows are not deleted, which lets pVolverAResponsive restore them
	''' later.
	''' </summary>
	Protected Shared Function pVolverAPropiedadesAbsolutas(ByVal F As cCatalogFormulario) As Boolean
		If F Is Nothing Then Return False
		Try
			If F.PA_Responsive = False Then Return True

			F.CambiarPropiedadesParaResponsive(False, "rev2resp")

			cEsquemaXMLGenerador_Formulario.GenerarEsquemaXML_Formularios_ProporcionesAbsolutas(F.MiCom, F.Nombre, True)
			Return True
		Catch ex As Exception
			F.MiCom.TrataError(ex.Message, "VolverAPropiedadesAbsolutas(" & F.Nombre & ")", "", False)
			Return False
		End Try
	End Function

	''' <summary>
	''' Inserts or updates the two layout properties. Existing entries are marked Modificado and new
	''' ones Nuevo, so the collection's Save knows whether to update or insert each one.
	''' </summary>
	Protected Sub CambiarPropiedadesParaResponsive(ByVal Responsive As Boolean, ByVal ResponsiveStatus As String)
		Dim P As cPropiedadAvanzada = Nothing

		If PropiedadesAvanzadas.Contains("responsive") Then
			P = CType(PropiedadesAvanzadas("responsive"), cPropiedadAvanzada)
			P.ValorReal = CStr(IIf(Responsive, "1", "0"))
			P.Estado = eEstadoModificacion.Modificado
		Else
			' A newly created "responsive" property gets the SqlEjecucionXSesion execution type;
			' "responsivestatus" below is created with only its name.
			P = New cPropiedadAvanzada("responsive", IIf(Responsive, "1", "0").ToString, String.Empty, cPropiedad.eTipoEjecucionPropiedad.SqlEjecucionXSesion)
			P.Estado = eEstadoModificacion.Nuevo
			PropiedadesAvanzadas.Add("responsive") = P
		End If


		If PropiedadesAvanzadas.Contains("responsivestatus") Then
			P = CType(PropiedadesAvanzadas("responsivestatus"), cPropiedadAvanzada)
			P.ValorReal = ResponsiveStatus
			P.Estado = eEstadoModificacion.Modificado
		Else
			P = New cPropiedadAvanzada("responsivestatus")
			P.Estado = eEstadoModificacion.Nuevo
			P.ValorReal = ResponsiveStatus
			PropiedadesAvanzadas.Add("responsivestatus") = P
		End If

		' Writes the collection immediately, so callers do not need to save the properties again.
		PropiedadesAvanzadas.Save(Me)
	End Sub


#End Region

	''' <summary>
	''' Deletes a form's responsive model as one query set. It removes the responsive top-level
	''' tabs, clears the layout columns on the designer and its elements, and deletes both annex
	''' properties, then regenerates the schema with _Sindefinir. Exceptions are not caught here, so
	''' a calling transaction can roll back. It returns True whenever no exception occurs.
	''' </summary>
	Public Shared Function Eliminar_Modelo_Responsive(ByVal aCom As cComunArea, ByVal NBForm As String) As Boolean

		Dim QS As New _Comunes.cQuerySet

		' The lowercased, trimmed name is one parameter shared by every query in the set.
		Dim PNBF As New _Comunes.cQueryGen.cParam("PNBF", NBForm.ToLower.Trim, cQueryGen.eTipoDato.Texto)

		Dim qPRE As cQueryGen = aCom.BaseDatos.NewQueryGenerator

		Dim QT As cQueryGen = aCom.BaseDatos.NewQueryGenerator
		QS.Add(QT)
		QT.TipoOperacion = cQueryGen.eTipoOperacion.Borrado

		QT.Table = aCom.DataModel.CATALOGFORMULARIOTAB
		QT.Parameters.Add(PNBF)
		QT.WhereCondition.Booleancond = cQueryGen.eBooleanCond.IgualQueAND
		QT.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("RFORMULARIO"), cQueryGen.eTipoCond.Igual, PNBF))
		' Only top-level tabs (PADRE is null) are deleted.
		QT.WhereCondition.Condiciones.Add(New cQueryGen.cCond("PADRE", cQueryGen.eTipoCond.Nulo))

		Dim FLX As cQueryGen = aCom.BaseDatos.NewQueryGenerator
		FLX.AddColumna(New cQueryGen.cExp("CATALOGFORMULARIOTAB"))
		FLX.Table = aCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXATAB
		FLX.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("CATALOGFORMULARIODESIGNER"), cQueryGen.eTipoCond.Igual, PNBF))

		' Restricts the deletion to tabs listed in the annex tab table for this form, so tabs not
		' listed there are kept.
		QT.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.enIn, New cQueryGen.cExpSubselect(FLX)))

		Dim QD As cQueryGen = aCom.BaseDatos.NewQueryGenerator
		QS.Add(QD)
		QD.TipoOperacion = cQueryGen.eTipoOperacion.UpdateUpdate

		QD.Table = aCom.DataModel.CATALOGFORMULARIODESIGNER
		' Nulls BLOQUE, RHEIGHT, RORDEN and NCOL so that no responsive placement remains on the
		' designer row.
		QD.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "BLOQUE"))
		QD.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "RHEIGHT"))
		QD.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "RORDEN"))
		QD.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "NCOL"))

		QD.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("NOMBRE"), cQueryGen.eTipoCond.Igual, QD.AddParam(PNBF)))

		Dim QC As cQueryGen = aCom.BaseDatos.NewQueryGenerator
		QS.Add(QC)
		QC.TipoOperacion = cQueryGen.eTipoOperacion.UpdateUpdate
		QC.Table = aCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO

		QC.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "BLOQUE"))
		QC.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "RHEIGHT"))
		QC.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "RORDEN"))
		QC.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "NCOL"))
		QC.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("FORMULARIO"), cQueryGen.eTipoCond.Igual, QC.AddParam(PNBF)))


		Dim QB As cQueryGen = aCom.BaseDatos.NewQueryGenerator
		QS.Add(QB)
		QB.TipoOperacion = cQueryGen.eTipoOperacion.Borrado
		QB.Table = aCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA_PA
		QB.WhereCondition.Booleancond = cQueryGen.eBooleanCond.IgualQueAND
		QB.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("CATALOGFORMULARIODESIGNER"), cQueryGen.eTipoCond.Igual, QB.AddParam(PNBF)))
		QB.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("PROPIEDAD='responsive'"))

		Dim QBS As cQueryGen = aCom.BaseDatos.NewQueryGenerator
		QS.Add(QBS)
		QBS.TipoOperacion = cQueryGen.eTipoOperacion.Borrado
		QBS.Table = aCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA_PA
		QBS.WhereCondition.Booleancond = cQueryGen.eBooleanCond.IgualQueAND
		QBS.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("CATALOGFORMULARIODESIGNER"), cQueryGen.eTipoCond.Igual, QBS.AddParam(PNBF)))
		QBS.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("PROPIEDAD='responsivestatus'"))

		' The queries run in the order they were added: tabs, designer, elements, then the two
		' property rows.
		QS.Build_And_Execute(aCom.BaseDatos)

		cEsquemaXMLGenerador.GenerarEsquemaXML_FormularioSimple(aCom, NBForm, cSys_EsquemaXMLBase.eVersionEsquemaXML._Sindefinir)

		Return True

	End Function

	''' <summary>
	''' Reverts a responsive form by name. A form with no responsive flag in the annex table is
	''' treated as already reverted and returns True. Each property is written at once with Update,
	''' not through a collection save.
	''' </summary>
	Public Shared Function Revertir_Responsive_A_PA(ByVal aCom As cComunArea, ByVal NBForm As String) As Boolean
		If PreloadCheckResponsive_(aCom, NBForm) = False Then Return True
		Dim CF As New cCatalogFormulario(aCom)
		If CF.LoadXNombre(NBForm, Nothing, True, False, String.Empty, String.Empty, False) = False Then Return False

		Dim P As cPropiedadAvanzada = CType(CF.PropiedadesAvanzadas("responsive"), cPropiedadAvanzada)
		P.ValorReal = "0"
		P.Update(CF)

		If CF.PropiedadesAvanzadas.Contains("responsivestatus") Then
			P = CType(CF.PropiedadesAvanzadas("responsivestatus"), cPropiedadAvanzada)
			P.Estado = eEstadoModificacion.Modificado
		Else
			P = New cPropiedadAvanzada("responsivestatus")
			P.Estado = eEstadoModificacion.Nuevo
			CF.PropiedadesAvanzadas.Add("responsivestatus") = P
		End If
		' Set after the If, so both the existing and the new status property get "rev2resp".
		P.ValorReal = "rev2resp"
		P.Update(CF)


		cEsquemaXMLGenerador.GenerarEsquemaXML_FormularioSimple(aCom, NBForm, cSys_EsquemaXMLBase.eVersionEsquemaXML._Sindefinir)
		Return True
	End Function

#End Region


	''' <summary>
	''' Copies a changed property's value into the matching in-memory field, selected by upper-cased
	''' name; names not listed are ignored. CFDT_NCOL and CFDT_ESTILO go through CInt, so a
	''' non-numeric value throws.
	''' </summary>
	Protected Overrides Sub ActualizarEnMemoria(ByVal P As cPropiedad)

		Select Case P.Nombre.ToUpper
			Case "CFDT_NOMBREEXTERNO"
				Titulo = P.Valor

				' Besides updating Titulo, the external name is also registered as a system string
				' tied to the form name.
				cSQLDesigner.InsertSysCadena(MiCom.BaseDatos, Titulo, Me.Nombre)
			Case "CFDT_NCOL" : ncol = CInt(P.Valor)
			Case "CFDT_ESTILO" : Estilo = CType(CInt(P.Valor), eEstiloTabs)
			Case "CFDTC_PRECARGA_200" : _SQLCalculoAntesDeCargarDatos = P.Valor
			Case "CFDTC_POSTCARGA_201" : _SQLCalculoDespuesDeCargarDatos = P.Valor
			Case "CFDTC_CALCULOGENERAL_202" : pCalculoGeneralDelFormulario.StrCalculo = P.Valor
			Case "CFDTC_PREINSERT_204" : _SQLCalculoAntesDeInsertar = P.Valor
			Case "CFDTC_PRESAVE_205" : _SQLCalculoAntesDeGuardar = P.Valor
			Case "CFDTC_REPLACESAVE_206" : _SQLCalculoEnVezDeGuardar = P.Valor
			Case "CFDTC_REPLACEINSERT_207" : _SQLCalculoEnVezDeInsertar = P.Valor
			Case "CFDTC_REPLACEDELETE_208" : _SQLCalculoEnVezDeBorrar = P.Valor
			Case "CFDTC_POSTINSERT_209" : _SQLCalculoDespuesDeInsertar = P.Valor
			Case "CFDTC_POSTSAVE_210" : pSQLCalculoDespuesDeGuardar = P.Valor
			Case "CFDTC_PREDELETE_211" : _SQLValidadorAntesDeBorrar = P.Valor
			Case "CFDTC_POSTDELETE_212" : _SQLCalculoDespuesDeBorrar = P.Valor

		End Select
	End Sub

	''' <summary>
	''' A message equal to MensajeNewForm inserts the form and moves its load state to Fase3.
	''' Otherwise the properties, every tab and the free fields are saved in one transaction. Only
	''' after success is the schema regenerated for the current version and each form schema stored
	''' under the current schema id.
	''' </summary>
	Public Shadows Function Save(ByRef Mensaje As String, ByVal SaveChilds As Boolean, ByVal SaveAll As Boolean) As Boolean
		Try
			If Mensaje = MensajeNewForm Then
				Insert(False)
				EstadoDecarga = cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura
			Else
				BaseDatos.BeginTransaction()
				PropiedadesAvanzadas.Save(Me)

				For Each Tab As cCatalogFormularioTab In Tabs
					Tab.Save(SaveChilds, True)
				Next
				For Each CAMPO As cCatalogProcesoCampo In CamposFormulario
					' Fields that have a containing tab block are skipped; only those without one
					' are saved directly.
					If CAMPO.MiTabBloqueContenedor Is Nothing Then
						CAMPO.Save(False, True)
					End If
				Next

				BaseDatos.CommitTransaction()
			End If
		Catch ex As Exception
			BaseDatos.rollbacktransaction()
			TrataError(ex, "Save", "", False)
			Return False
		End Try

		Dim X As Microsoft.VisualBasic.Collection = cEsquemaXMLGenerador.GenerarEsquemaXML_Formularios(MiCom, Me.Nombre, MiCom.MiEsquemaXML.Version)
		For Each XX As cEsquemaXMLGenerador_Formulario_XML3 In X
			XX.SaveForm2EsquemaXML(MiCom.MiEsquemaXML.Id)
		Next

		Return True

	End Function


	''' <summary>
	''' Same flow as Save, but it uses the PA2RESP save of tabs and fields, and tabs always save
	''' their children. When inTransaction is True, the caller owns the transaction: no begin or
	''' commit happens here, and errors are rethrown instead of reported.
	''' </summary>
	Public Shadows Function Save_PA2RESP(ByRef Mensaje As String, ByVal inTransaction As Boolean) As Boolean
		Try
			If Mensaje = MensajeNewForm Then
				Insert(inTransaction)
				EstadoDecarga = cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura
			Else
				If inTransaction = False Then BaseDatos.BeginTransaction()
				PropiedadesAvanzadas.Save(Me)

				For Each Tab As cCatalogFormularioTab In Tabs
					Tab.Save_PA2RESP(True, True)
				Next
				For Each CAMPO As cCatalogProcesoCampo In CamposFormulario
					If CAMPO.MiTabBloqueContenedor Is Nothing Then
						CAMPO.Save_PA2RESP(False, True)
					End If
				Next
				If inTransaction = False Then BaseDatos.CommitTransaction()
			End If
		Catch ex As Exception
			If inTransaction = False Then
				BaseDatos.rollbacktransaction()
				TrataError(ex, "Save", "", False)
				Return False
			Else
				' Rethrowing lets the caller's Catch roll back its own outer transaction.
				Throw
			End If
		End Try

		Dim X As Microsoft.VisualBasic.Collection = cEsquemaXMLGenerador.GenerarEsquemaXML_Formularios(MiCom, Me.Nombre, MiCom.MiEsquemaXML.Version)
		For Each XX As cEsquemaXMLGenerador_Formulario_XML3 In X
			XX.SaveForm2EsquemaXML(MiCom.MiEsquemaXML.Id)
		Next

		Return True

	End Function

	''' <summary>
	''' Updates the row if one exists for this form in Tabla; otherwise inserts it.
	''' </summary>
	Protected Function Save_Validador_O_Condicional(ByVal Tabla As String, ByVal ColumnaId As String, ByVal ColumnaCodigo As String, ByVal Codigo As String) As Boolean
		If Existe_Validador_O_Condicional(Tabla, ColumnaId) Then
			Return Update_Validador_O_Condicional(Tabla, ColumnaId, ColumnaCodigo, Codigo)
		Else
			Return Insert_Validador_O_Condicional(Tabla, ColumnaId, ColumnaCodigo, Codigo)
		End If
	End Function


	''' <summary>
	''' Inserts the form name, lowercased and trimmed, into ColumnaId and the code as a Memo value
	''' into ColumnaCodigo, with ID as the identity column. Errors are reported and give False.
	''' </summary>
	Protected Function Insert_Validador_O_Condicional(ByVal Tabla As String, ByVal ColumnaId As String, ByVal ColumnaCodigo As String, ByVal Codigo As String) As Boolean
		Try
			Dim Q As cQueryGen = NewQueryGen
			Q.Table = Tabla
			Q.TipoOperacion = cQueryGen.eTipoOperacion.Insert
			Q.Values.Add(New cQueryGen.cParam2Insert("pId", Me.Nombre.ToLower.Trim, cQueryGen.eTipoDato.Texto, ColumnaId))
			Q.Values.Add(New cQueryGen.cParam2Insert("pValor", Codigo, cQueryGen.eTipoDato.Memo, ColumnaCodigo))
			Q.DbgTipo = CDebugItem.eTipoCodigo.SQLdml
			Q.DbgInfo = DbgInfo("Insert_Validador_O_Condicional", Me.Nombre)
			Q.AutonumericIdentityColumn = "ID"
			Q.Build_And_Execute_Insert()

			Return True
		Catch ex As Exception
			TrataError(ex.Message, "Insert_Validador_O_Condicional", "", False)
			Return False
		End Try
	End Function

End Class
