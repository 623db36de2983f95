' Loads the metadata that rules are built from: processes with authorized data sources, the data
' sources of one process, the fields of a data-source form, and rules with their versions and
' groupings. Each loader builds a cQueryGen query, runs it, and copies cursor rows into list items
' or into VB Collections keyed by id. cReglaOrigenDatos assigns Formulario and fills its field
' list on first access to Listadatos, and its later lookups return False or an empty list while
' Formulario is still Nothing. The cReglasMotor shared loaders report exceptions through
' TrataErrorSTATIC and hand back whatever they had collected.
Imports System.Collections.Generic
Imports _Comunes

''' <summary>
''' Shared loaders for picking a process and then the data sources that process is authorized to use
''' in rules.
''' </summary>
<Serializable()> Public Class cReglaOrigenesDeDatosAutorizados
	''' <summary>
	''' Returns only processes with at least one REGLA_ORIGENDEDATOS row, because of the inner join.
	''' On any exception it returns Nothing rather than an empty list, so callers must test for
	''' both.
	''' </summary>
	Public Shared Function CargarLista_TiposProcesoParaReglas(ByRef aCom As cComunArea, ByVal SoloActivos As Boolean) As List(Of cUtilListItem)
		Try

			Dim lista As New List(Of cUtilListItem)
			Dim Consulta As cQueryGen = aCom.BaseDatos.NewQueryGenerator
			' The inner join yields one row per data source of a process, so Distinct collapses a
			' process with three sources back to one item.
			Consulta.Distinct = True
			Consulta.Columnas = cQueryGen._Str2ListOfColumns("P.ID,P.NOMBRE")
			Consulta.Table = aCom.DataModel.WF_CATALOGPROCESO : Consulta.AliasAs = "P"
			Consulta.addjoin(New cQueryGen.cJoin("OD", "REGLA_ORIGENDEDATOS", cQueryGen.eTipoJoin.Inner, cQueryGen._Str2SimpleCond("OD.PROCESO=P.ID")))


			' Without SoloActivos, inactive processes are listed as well.
			If (SoloActivos) Then
				Consulta.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("P.ACTIVO=1"))
			End If
			' Ordering by ID after NOMBRE keeps processes with the same name in a stable order.
			Consulta.OrderBy = cQueryGen._Str2ListOfColumns("P.NOMBRE,P.ID")
			Consulta.DbgTipo = CDebugItem.eTipoCodigo.Interno : Consulta.DbgInfo = "cReglaOrigenesDeDatosAutorizados|CargarLista_TiposProcesoParaReglas"
			Dim rsT As cSelect_ = Consulta.Build_And_Execute_Select
			While Not rsT.EOF
				Dim aux As New cUtilListItem
				aux.Nombre = rsT.Campo("Nombre").ToString
				aux.Id = rsT.Campo("id").ToString
				lista.Add(aux)
				rsT.MoveNext()
			End While
			Return lista
		Catch ex As Exception
			cClaseBase.TrataErrorSTATIC(ex, aCom, "CargarLista_TiposProceso", False)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Lists the forms linked to one process through REGLA_ORIGENDEDATOS, each with a display title
	''' and its kind (single record or multiple records by parent id). Returns Nothing on exception.
	''' </summary>
	Public Shared Function CargarLista_OrigenesDeDatos(ByRef aCom As cComunArea, ByRef aIdProceso As String) As List(Of cUtilListItemOrigeneDeDatos)
		Try
			Dim lista As New List(Of cUtilListItemOrigeneDeDatos)
			Dim Consulta As cQueryGen = aCom.BaseDatos.NewQueryGenerator
			Consulta.Table = aCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA : Consulta.AliasAs = "F"
			Consulta.Columnas.Add(New cQueryGen.cExpCol("CATALOGFORMULARIODESIGNER", Nothing, "F"))
			Consulta.Columnas.Add(New cQueryGen.cExpCol("TIPO", Nothing, "OD"))
			' The title is TRIM(ISNULL(OD.TITULO,'')), so a null title and a title of only spaces
			' both become '' before the comparison.
			Dim expTrim As New cQueryGen.cExpFuncion("ISNULL", New cQueryGen.cExpCol("TITULO", Nothing, "OD"), New cQueryGen.cExp("''"))
			Dim exptrimtxet As New cQueryGen.cExpFuncion("TRIM", expTrim)
			' CASEWHEN receives the condition, F.NOMBREEXTERNO and OD.TITULO in that order. A
			' blank title therefore shows the form's external name, and a title such as 'Clientes'
			' is shown as is.
			Dim exp As New cQueryGen.cExpFuncion("CASEWHEN")
			exp.ParametrosDeFuncion.Add(New cQueryGen.cCond(exptrimtxet, cQueryGen.eTipoCond.Iguala, New cQueryGen.cExp("''")))
			exp.ParametrosDeFuncion.Add(New cQueryGen.cExpCol("NOMBREEXTERNO", Nothing, "F"))
			exp.ParametrosDeFuncion.Add(New cQueryGen.cExpCol("TITULO", Nothing, "OD"))
			exp.AliasAs = "TITULO"
			Consulta.Columnas.Add(exp)
			Dim jop As New cQueryGen.cJoin("OD", "REGLA_ORIGENDEDATOS", cQueryGen.eTipoJoin.Inner)
			jop.OnCondition.Booleancond = cQueryGen.eBooleanCond.And
			jop.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("OD.NOMBRE=F.CATALOGFORMULARIODESIGNER"))
			' ISNULL(OD.TIPO,0) counts a null type as RegistroUnico (0). The IN list is built from
			' both enum values as "0,1", so rows with any other type are excluded from the join.
			jop.OnCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpFuncion("ISNULL", New cQueryGen.cExpCol("TIPO", Nothing, "OD"), New cQueryGen.cExp(0)), cQueryGen.eTipoCond.In, New cQueryGen.cExp(Val(cReglaOrigenDatos.eTipo.RegistroUnico) & "," & Val(cReglaOrigenDatos.eTipo.RegistroMultipleXPadreId))))
			Consulta.Joins.Add(jop)
			Dim paramProceso As cQueryGen.cParam = Nothing
			' A numeric id is bound as a number and anything else as a string. A numeric string
			' too large for Long throws in CLng, and the method then returns Nothing.
			If (IsNumeric(aIdProceso)) Then
				paramProceso = Consulta.AddParam(New cQueryGen.cParam("PIDPROCESO", CLng(aIdProceso), cQueryGen.eTipoDato.Numero))
			Else
				paramProceso = Consulta.AddParam(New cQueryGen.cParam("PIDPROCESO", aIdProceso, cQueryGen.eTipoDato.Cadena))
			End If
			Consulta.WhereCondition.Condiciones.Add(New cQueryGen.cCond("OD.PROCESO", cQueryGen.eTipoCond.Iguala, New cQueryGen.cExpParameter(paramProceso)))
			' Ordinals refer to the select list: rows are sorted by TIPO (column 2) and then by
			' form name (column 1).
			Consulta.OrderBy = cQueryGen._Str2ListOfColumns("2,1")
			Consulta.DbgTipo = CDebugItem.eTipoCodigo.Interno : Consulta.DbgInfo = "cReglaOrigenesDeDatosAutorizados|CargarLista_OrigenesDeDatos(IdProceso=" & aIdProceso & ")"
           Dim rsT As cSelect_ = Consulta.Build_And_Execute_Select
           While Not rsT.EOF
               Dim aux As New cUtilListItemOrigeneDeDatos
               aux.Nombre = rsT.Campo("Titulo").ToString
               ' Ids are lower-cased and trimmed, so anything compared against them must be
               ' normalized the same way.
               aux.Id = rsT.Campo("CatalogFormularioDesigner").ToString.ToLower.Trim
               ' If the cursor has no Tipo column, the item defaults to RegistroUnico, the same
               ' default the field declares.
               aux.Tipo = CType(rsT.CampoNumSiExiste("Tipo", cReglaOrigenDatos.eTipo.RegistroUnico), cReglaOrigenDatos.eTipo)
               lista.Add(aux)
               rsT.MoveNext()
           End While
           Return lista
		Catch ex As Exception
			cClaseBase.TrataErrorSTATIC(ex, aCom, "CargarLista_OrigenesDeDatos", False)
			Return Nothing
		End Try
	End Function

End Class

''' <summary>
''' List item that also records the kind of data source. It defaults to RegistroUnico when not set.
''' </summary>
<Serializable()> Public Class cUtilListItemOrigeneDeDatos
	Inherits cUtilListItem
	Public Tipo As cReglaOrigenDatos.eTipo = cReglaOrigenDatos.eTipo.RegistroUnico

End Class

''' <summary>
''' A rule's data source: the form named by OrigenDeDatosNB, its kind, and the form's fields wrapped
''' as cReglaDato, loaded the first time they are needed.
''' </summary>
<Serializable()> Public Class cReglaOrigenDatos
	Inherits cClaseBaseConCCom

#Region "Construyendo la lista de datos posibles para definir el origen de datos."
	''' <summary>
	''' Stays Nothing until Listadatos first calls CargarCamposVistaDeDatos. After that it is
	''' non-Nothing even when the form failed to load, so the load is not retried.
	''' </summary>
	Protected pListaDatos As Microsoft.VisualBasic.Collection = Nothing
	ReadOnly Property Listadatos() As Microsoft.VisualBasic.Collection
		Get
			If (pListaDatos Is Nothing) Then
				CargarCamposVistaDeDatos()
			End If
			Return pListaDatos
		End Get
	End Property

	''' <summary>
	''' Returns the cReglaDato whose key matches aNombre, or Nothing. VB Collection keys compare
	''' case-insensitively, so lower-casing only affects the trimming.
	''' </summary>
	Function DatoXNombre(ByVal aNombre As String) As cReglaDato
		' Reading Listadatos here triggers the lazy field load on first use.
		If Not (Me.Listadatos Is Nothing) Then
			aNombre = aNombre.ToLower.Trim
			If Me.Listadatos.Contains(aNombre) Then
				Return DirectCast(Me.Listadatos.Item(aNombre), cReglaDato)
			End If
		End If
		Return Nothing
	End Function
#End Region

#Region "Identificar el origen de datos"
       ''' <summary>
       ''' RegistroUnico is 0 and RegistroMultipleXPadreId is 1. Queries treat a null stored type as
       ''' 0.
       ''' </summary>
       Enum eTipo
           RegistroUnico
           RegistroMultipleXPadreId
       End Enum
	Public OrigenDeDatosNB As String = String.Empty
	''' <summary>
	''' Assigned by CargarCamposVistaDeDatos. ActualizarOrigenDeDatosXId and ObtenerIdsPorPadreId do
	''' nothing useful while it is Nothing.
	''' </summary>
	Public Formulario As cCatalogFormulario = Nothing
	Public Tipo As eTipo = eTipo.RegistroUnico

#End Region

	Public Sub New(ByVal aCom As cComunArea)
		MyBase.New(aCom)
	End Sub
	''' <summary>
	''' Sets only the form name and kind. Fields and Formulario load later, on first access to
	''' Listadatos.
	''' </summary>
	Sub New(ByVal aCom As cComunArea, ByVal aNombreFormulario As String, ByVal aTipo As eTipo)
		MyBase.New(aCom)
		OrigenDeDatosNB = aNombreFormulario
		Tipo = aTipo
	End Sub

#Region "Construyendo la lista de datos posibles para definir el origen de datos."

	''' <summary>
	''' Builds a new collection and form object on every call. If LoadXNombre returns False,
	''' Formulario is still assigned but the field list is left empty.
	''' </summary>
	Overridable Sub CargarCamposVistaDeDatos()
		pListaDatos = New Microsoft.VisualBasic.Collection
		Formulario = New cCatalogFormulario(Me.MiCom)
		If (Formulario.LoadXNombre(OrigenDeDatosNB, Nothing, True, False, String.Empty, String.Empty, True)) Then
			For Each campo As cCatalogProcesoCampo In Formulario.CamposFormulario
				' Collection.Add throws on a repeated key, so only the first field with a given
				' name (ignoring case) is kept.
				If (Not pListaDatos.Contains(campo.Nombre)) Then
					Dim aux As New cReglaDato(campo)
					pListaDatos.Add(aux, campo.Nombre)
				End If
			Next
		End If
	End Sub

#End Region

	''' <summary>
	''' Loads the record with id aId into the current form. It returns False when no form has been
	''' created yet or when loading throws.
	''' </summary>
	Overridable Function ActualizarOrigenDeDatosXId(ByVal aId As String) As Boolean
		Try
			If (Formulario Is Nothing) Then Return False
               Return Formulario.CargarDatosDelformularioXId(aId, False, False, False)
		Catch ex As Exception
			TrataError(ex, "ActualizarOrigenDeDatosXId", "", False)
			Return False
		End Try
	End Function

	''' <summary>
	''' Returns the distinct ids of records in the form's data table whose parent-id column equals
	''' aPadreId. It returns an empty list when no form is loaded and Nothing on exception.
	''' </summary>
	Overridable Function ObtenerIdsPorPadreId(ByVal aPadreId As String) As List(Of String)
		Try
			Dim lista As New List(Of String)
			If (Formulario Is Nothing) Then Return lista
			Dim sql As cQueryGen = NewQueryGen
			sql.Distinct = True
			sql.Table = Me.Formulario.TablaDatos
			sql.Columnas.Add(New cQueryGen.cExpCol(Me.Formulario.NbCampoID))
			Dim param As cQueryGen.cParam = Nothing
			If (IsNumeric(aPadreId)) Then
				' CInt is used here, so a numeric parent id beyond the Int32 range throws and the
				' method returns Nothing.
				param = sql.AddParam(New cQueryGen.cParam("PPID", CInt(aPadreId), cQueryGen.eTipoDato.Numero))
			Else
				param = sql.AddParam(New cQueryGen.cParam("PPID", aPadreId, cQueryGen.eTipoDato.Cadena))
			End If
			sql.WhereCondition.Condiciones.Add(New cQueryGen.cCond(Me.Formulario.NombreColumnaPadreId, cQueryGen.eTipoCond.Iguala, New cQueryGen.cExpParameter(param)))
			sql.DbgTipo = CDebugItem.eTipoCodigo.Interno
			sql.DbgInfo = DbgInfo("ObtenerIdsPorPadreId", "PadreId=" & aPadreId)
			Dim cur As cSelect_ = sql.Build_And_Execute_Select
			While (Not cur.EOF)
				Dim Id As String = cur.Campo(0).ToString
				' The Contains check keeps the first-seen order and drops ids that compare equal
				' once converted to text.
				If (Not lista.Contains(Id)) Then
					lista.Add(Id)
				End If
				cur.MoveNext()
			End While
			Return lista
		Catch ex As Exception
			TrataError(ex, "ObtenerIdsPorPadreId", "", False)
			Return Nothing
		End Try
	End Function

End Class

''' <summary>
''' Read-only view of one form field. Titulo and StrValor come from the field itself, while Nombre
''' is the column name of its process datum, which can differ from the key used in Listadatos.
''' </summary>
<Serializable()> Public Class cReglaDato

	Protected pCampo As cCatalogProcesoCampo = Nothing
	Public Sub New(ByVal aCampo As cCatalogProcesoCampo)
		pCampo = aCampo
	End Sub
	ReadOnly Property MiCampo() As cCatalogProcesoCampo
		Get
			Return pCampo
		End Get
	End Property
	ReadOnly Property MiDato() As cDatoProceso
		Get
			Return pCampo.MiDatoProceso
		End Get
	End Property
	ReadOnly Property Titulo() As String
		Get
			Return pCampo.Titulo
		End Get
	End Property
	ReadOnly Property Nombre() As String
		Get
			Return pCampo.MiDatoProceso.fColumnName
		End Get
	End Property
	''' <summary>
	''' Writes the value into the field's process datum, which StrValor then reads back through the
	''' field.
	''' </summary>
	Sub SetValue(ByVal Valor As Object)
		pCampo.MiDatoProceso.ObjValor = Valor
	End Sub

	Public ReadOnly Property StrValor() As String
		Get
			Return pCampo.RepresentacionDelValorEnTexto
		End Get
	End Property

End Class

<Serializable()> Public Class cReglasMotor
	Inherits cClaseBaseConCCom
#Region "Errores tipificados"
	''' <summary>
	''' Every message constant carries the same ¬ prefix ahead of its text, so comparisons must use
	''' the whole constant.
	''' </summary>
	Public Const Err_ As String = "¬" & "Error"
	Public Const Excepcion_ As String = "¬" & "Excepción"
	Public Const Err_FaltaNombre As String = "¬" & "La regla requiere un nombre"
	Public Const Err_FaltaTipoDeREgla As String = "¬" & "Falta indicar el tipo de regla"
	Public Const Err_FaltaTipoDeEjecucion As String = "¬" & "Falta indicar el tipo de ejecución"
	Public Const Err_TipoDeREglaNoSoportado As String = "¬" & "Tipo de regla no soportado"
	Public Const Err_FaltaProceso As String = "¬" & "Falta indicar el proceso asociado a la regla"
	Public Const Err_FaltaOrigenDeDatos As String = "¬" & "Falta indicar el origen de datos"
	Public Const Err_FaltaCampoResultado As String = "¬" & "Falta el campo al que asignar el resutado"
	Public Const Err_DictamenIgualQueResultado As String = "¬" & "El campo dictamen no puede ser el mismo que el campo resultado"
	Public Const Err_FaltaCampoIncrementalResultado As String = "¬" & "Falta el campo al que Incrementar el resutado"
	Public Const Err_FaltaVersion As String = "¬" & "No se ha creado correctamente la verison"
	Public Const Err_ReglaEnUso As String = "¬" & "La regla no puede borrarse. Ya ha sido utilizada."
	Public Const Err_VersionEnUso As String = "¬" & "Esta versión no puede borrarse. Ya ha sido utilizada."
	Public Const Err_Falta_Indicar_Una_Expresion As String = "¬" & "Falta indicar una expresión"
	Public Const Err_Falta_Indicar_Un_Campo_Para_La_condicion As String = "¬" & "Falta indicar un campo para evaluar la condición"
	Public Const Err_Falta_Indicar_El_Tipo_De_Operador As String = "¬" & "Falta indicar el tipo del operador"
	Public Const Err_Valor_Del_Operador_Sin_Definir As String = "¬" & "El valor del operador no tiene un tipo de datos asociado"
	Public Const Err_Valor_Del_Operador_No_Valido As String = "¬" & "El valor indicado en la condición no es válido"
	Public Const Err_Resultado_Sin_Definir As String = "¬" & "Falta por definir el tipo de resultado"
	Public Const Err_Valor_Del_Resultado_Sin_Definir As String = "¬" & "El valor del resultado no tiene un tipo de datos asociado"
	Public Const Err_Valor_Del_Resultado_No_Valido As String = "¬" & "El valor indicado en el resutado no es válido"
	Public Const Err_Valor_Del_Dictamen_No_Valido As String = "¬" & "El valor indicado en el dictamen no es válido"
	Public Const Msj_Se_Borrara_La_Resuesta_Quiere_Continuar As String = "¬" & "Para Añadir nuevas condiciones se borrará el resultado actual ¿Quiere continuar?"
	Public Const Err_FalloAlCargarElOrigenDeDatos As String = "¬" & "Se haproducido un error al cargar los datos para evaluar la regla"
	Public Const Err_BorrarAntesLasCondicionesSiguientes As String = "¬" & "Para borrar la condición es necesario borrar antes las condiciones dependientes"
#End Region

	Public Sub New(ByVal aCom As cComunArea)
		MyBase.New(aCom)
       End Sub

#Region "Carga de reglas"

       ''' <summary>
       ''' Operator labels for rule conditions, carrying the same ¬ prefix as the message constants.
       ''' </summary>
       Public Class cReglaCondicionOperadores
           Public Const SinCondicion As String = "¬" & "Sin condición"
           Public Const Igual As String = "¬" & "="
           Public Const Mayor As String = "¬" & ">"
           Public Const MayorIgual As String = "¬" & ">="
           Public Const Menor As String = "¬" & "<"
           Public Const MenorIgual As String = "¬" & "<="
           Public Const Distinto As String = "¬" & "!="
           Public Const Between As String = "¬" & "Entre"
           Public Const Expresion As String = "¬" & "Expresión"
       End Class

       ''' <summary>
       ''' One row tying a rule id to the process, phase level, phase name and branch it is grouped
       ''' under.
       ''' </summary>
       <Serializable()> Public Class cReglaParaAgrupacion
           Public Nivel As String
           Public FaseNB As String
           Public BifurcacnioNB As String
           Public IDFase As String
           Public IDRespuesta As String
           Public IDProceso As String
           Public IdRegla As String
       End Class

	''' <summary>
	''' Loads rule versions attached to one branch element, keyed by rule id. The left join to
	''' REGLA_VERSION returns one row per version, and only the first version that loads is kept for
	''' each rule.
	''' </summary>
	Public Shared Function CargarReglasDeCamposXBifurcacion(ByRef aCom As cComunArea, ByVal aIDBifurcacion As String) As Microsoft.VisualBasic.Collection
		Dim Reglas As New Microsoft.VisualBasic.Collection
           Try
               Dim sql As cQueryGen = aCom.BaseDatos.NewQueryGenerator
               sql.Table = "REGLA_APLICACION" : sql.AliasAs = "RA"
               sql.Columnas.Add(New cQueryGen.cExpCol("ID", "IDREGLA", "R"))
               sql.Columnas.Add(New cQueryGen.cExpCol("ID", "IDREGLAVERSION", "RV"))
			sql.AddJoin(New cQueryGen.cJoin("R", "REGLA", cQueryGen.eTipoJoin.LeftOuter, cQueryGen._Str2SimpleCond("R.ID=RA.IDREGLA")))
			sql.AddJoin(New cQueryGen.cJoin("RV", "REGLA_VERSION", cQueryGen.eTipoJoin.LeftOuter, cQueryGen._Str2SimpleCond("RV.IDREGLA=R.ID")))

               ' All conditions are combined with And: element id, rule type and selection flag.
               sql.WhereCondition.Booleancond = cQueryGen.eBooleanCond.And
               Dim paramElemento As cQueryGen.cParam = Nothing
               If (IsNumeric(aIDBifurcacion)) Then
                   paramElemento = sql.AddParam(New cQueryGen.cParam("PIDELEMENTO", CLng(aIDBifurcacion), cQueryGen.eTipoDato.Numero))
               Else
                   paramElemento = sql.AddParam(New cQueryGen.cParam("PIDELEMENTO", aIDBifurcacion, cQueryGen.eTipoDato.Cadena))
               End If
               sql.WhereCondition.Condiciones.Add(New cQueryGen.cCond("IDELEMENTO", cQueryGen.eTipoCond.Iguala, New cQueryGen.cExpParameter(paramElemento)))
			' Only Asignacion and Incremental rules are returned, the two kinds cProceso runs on fields.
			sql.WhereCondition.Condiciones.Add(New cQueryGen.cCond("R.TIPOREGLA", cQueryGen.eTipoCond.In, New cQueryGen.cExp(Val(cRegla.eTipoRegla.Asignacion).ToString & "," & Val(cRegla.eTipoRegla.Incremental).ToString)))
               ' Only applications marked as selected take part.
               sql.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("RA.SELECCIONADO=1"))
               ' Rules come back in R.ORDEN order. Versions of the same rule have no defined order
               ' among themselves.
               sql.OrderBy.Add(cQueryGen._Str2ColExp("R.ORDEN"))
               sql.DbgTipo = CDebugItem.eTipoCodigo.Interno : sql.DbgInfo = "cReglasMotor|CargarReglasDeCamposXBifurcacion(IDCamino=" & aIDBifurcacion & ")"
               Dim rsT As cSelect_ = sql.Build_And_Execute_Select()
               While Not rsT.EOF
                   Dim aux As New cReglaVersion(aCom)
                   Dim Id As String = rsT.Campo("IDRegla").ToString
                   Dim reglaVersionID As String = rsT.Campo("IdReglaVersion").ToString
                   ' If a version fails to load, the rule id stays free, so a later row for the
                   ' same rule can still supply a version.
                   If (aux.LoadXId(reglaVersionID, True)) Then
                       If Not (Reglas.Contains(Id)) Then
                           Reglas.Add(aux, Id)
                       End If
                   End If
                   rsT.MoveNext()
               End While
           Catch ex As Exception
               cClaseBase.TrataErrorSTATIC(ex, aCom, "CargarReglasDeAsignacionXBifurcacion", False)
           End Try
           ' After an exception the collection holds the rules loaded up to that row rather than
           ' Nothing.
           Return Reglas
       End Function

       ''' <summary>
       ''' Fills a throwaway version collection and returns only the rules, keyed by rule id.
       ''' </summary>
       Public Shared Function CargarReglas(ByRef aCom As cComunArea) As Microsoft.VisualBasic.Collection
           Dim Reglas As New Microsoft.VisualBasic.Collection
           pCargarReglasVersion(aCom, Reglas, New Microsoft.VisualBasic.Collection)
           Return Reglas
       End Function

       ''' <summary>
       ''' Same pass as CargarReglas, but only the versions collection is kept, keyed by version id.
       ''' </summary>
       Public Shared Function CargarReglasVersion(ByRef aCom As cComunArea) As Microsoft.VisualBasic.Collection
           Dim ReglasVersion As New Microsoft.VisualBasic.Collection
           pCargarReglasVersion(aCom, New Microsoft.VisualBasic.Collection, ReglasVersion)
           Return ReglasVersion
       End Function

       ''' <summary>
       ''' A single cursor fills both collections. Each distinct rule Id creates one cRegla, and
       ''' each distinct version id creates one cReglaVersion bound to that rule object.
       ''' </summary>
       Protected Shared Function pCargarReglasVersion(ByRef aCom As cComunArea, ByRef Reglas As Microsoft.VisualBasic.Collection, ByRef ReglasVersion As Microsoft.VisualBasic.Collection) As Microsoft.VisualBasic.Collection
           Try
               Dim sql As cQueryGen = cReglaVersion.pConsultaReglaYVersion(aCom)
               ' Sorting by process, rule order, name and start date keeps the versions of each
               ' rule together and in date order.
               sql.OrderBy = cQueryGen._Str2ListOfColumns("CATALOGPROCESONB,REGLA.ORDEN,REGLA.NOMBRE,REGLA_VERSION.FECHAINI")
               sql.DbgTipo = CDebugItem.eTipoCodigo.Interno : sql.DbgInfo = "cReglasMotor|pCargarReglasVersion"
               Dim rsT As cSelect_ = sql.Build_And_Execute_Select
               Dim aux As cRegla = Nothing
               Dim aRegla As cReglaVersion = Nothing
               While Not rsT.EOF
                   Dim Id As String = rsT.Campo("Id").ToString
                   Dim versionId As String = rsT.Campo("IdVersion").ToString
                   If Not (Reglas.Contains(Id)) Then
                       aux = New cRegla(aCom)
                       ' When LoadXRow fails, the rule is not stored, so the next row with the
                       ' same Id creates and loads it again.
                       If (aux.LoadXRow(rsT)) Then
                           Reglas.Add(aux, aux.ID)
                       End If
                   Else
                       ' Reusing the stored rule means every version of it shares one cRegla
                       ' instance.
                       aux = DirectCast(Reglas.Item(Id), cRegla)
                   End If
                   If Not (ReglasVersion.Contains(versionId)) Then
                       aRegla = New cReglaVersion(aCom, aux)
                       If (aRegla.LoadXRowReglaVersion(rsT, False)) Then
                           ReglasVersion.Add(aRegla, aRegla.Id)
                       End If
                   End If
                   rsT.MoveNext()
               End While
               Return ReglasVersion
           Catch ex As Exception
               cClaseBase.TrataErrorSTATIC(ex, aCom, "CargarReglas", False)
               Return Reglas
           End Try
       End Function

       ''' <summary>
       ''' Returns one grouping row for each rule, phase and branch combination, skipping rules not
       ''' present in Reglas. A rule used in two branches yields two rows.
       ''' </summary>
       Public Shared Function CargarAgrupacionReglas(ByRef aCom As cComunArea, ByVal Reglas As Microsoft.VisualBasic.Collection) As ArrayList
           Try
               Dim lista As New ArrayList
               Dim sql As cQueryGen = cReglaVersion.pConsultaReglaYVersionParaAgrupar(aCom)
               sql.OrderBy = cQueryGen._Str2ListOfColumns("CATALOGPROCESOID,NIVELFASE,BIFURCACIONB,REGLA.ORDEN,REGLA.NOMBRE,REGLA_VERSION.FECHAINI")
               sql.DbgTipo = CDebugItem.eTipoCodigo.Interno : sql.DbgInfo = "cReglasMotor|CargarAgrupacionReglas"
               Dim rsT As cSelect_ = sql.Build_And_Execute_Select
               While Not rsT.EOF
                   Dim Id As String = rsT.Campo("Id").ToString
                   If Not (Reglas.Contains(Id)) Then
                       ' The cursor must advance before Continue While, or the loop would read the
                       ' same skipped row forever.
                       rsT.MoveNext()
                       Continue While
                   End If
                   Dim aux As New cReglasMotor.cReglaParaAgrupacion
                   aux.IdRegla = Id
                   aux.Nivel = rsT.Campo("NIVELFASE").ToString
                   aux.FaseNB = rsT.Campo("FASENB").ToString
                   aux.BifurcacnioNB = rsT.Campo("BIFURCACIONB").ToString
                   aux.IDProceso = rsT.Campo("CATALOGPROCESOID").ToString
                   aux.IDFase = rsT.Campo("CATALOGFASEID").ToString
                   aux.IDRespuesta = rsT.Campo("CATALOGRESPUESTAID").ToString
                   lista.Add(aux)
                   rsT.MoveNext()
               End While
               Return lista
           Catch ex As Exception
               cClaseBase.TrataErrorSTATIC(ex, aCom, "CargarReglas", False)
               ' On exception this returns an empty list, not Nothing.
               Return New ArrayList
           End Try
       End Function

#End Region

   End Class
