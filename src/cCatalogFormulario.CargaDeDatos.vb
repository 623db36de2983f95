' Fills a form's field values from a database row, an XML node or a deserialized JSON list, and
' builds the column list its SELECT uses. Loading by id builds a query from the ID column plus
' ListaColumnasParaSQL, runs it and passes the cursor to CargarDatosDelformularioXRow, which
' assigns each cDatoProceso and may hand the load to the linked conditional form. EstadoDecarga
' moves to Fase3 on entry and to Fase4 once values are set, and the
' AntesDeCargarDatos/DespuesDeCargarDatos hooks bracket each load. The XML and JSON loaders share
' one collection keyed by form name and record id to stop cycles through embedded forms. The file
' also flags computed columns and links chains of parent fields one level at a time.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Xml
Imports System
Imports System.Text
Imports _Comunes
Imports _Comunes._Constantes

Partial Public Class cCatalogFormulario
	Inherits cCatalogComponentePlan

    'ComoKey Col definida por el usuario

	Public Function pCargarDatosDelformularioXId(ByVal aIdRegistro As String, ByVal CargarSoloLosCamposDeLaUnion As Boolean, ByVal ReconstruyendoElFormulario As Boolean, ByVal RefrescadoElFormulario As Boolean, ByVal Auditar As Boolean) As Boolean
		Dim Q As cQueryGen
		Dim p As cQueryGen.cParam
		Dim Sel As cSelect_
		Try

			' Refreshing implies rebuilding, so later code that only tests
			' ReconstruyendoElFormulario also covers the refresh case.
			If RefrescadoElFormulario Then ReconstruyendoElFormulario = True

			' The structure phase is set first; the refresh loop in CargarDatosDelformularioXRow
			' compares embedded forms' EstadoDecarga against Fase3.
			EstadoDecarga = eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura

			' When OmitirCargaDeDatos is set, no query runs: the form is marked as having no
			' record and jumps straight to Fase4.
			If OmitirCargaDeDatos Then Return NoCargarDatosDelFormulario()


            ' The hook receives a fresh empty string object, and what it does with it is not
            ' inspected here.
            Dim DatosAntesDeCargar As Object = New String(CType("", Char()))
			AntesDeCargarDatos(DatosAntesDeCargar)


            ' A null id clears the form instead of querying, and the result of
            ' LimpiarDatosDelFormulario becomes this method's result.
            If cUtilCadena.IsNull(aIdRegistro) Then
                Return LimpiarDatosDelFormulario(True)
            End If


            Q = NewQueryGen()

            ' The ID column is selected first. ListaColumnasParaSQL leaves the ID column out, so
            ' it is never selected twice.
            Q.Columnas.Add(New cQueryGen.cExpCol(NbCampoID.ToUpper().Trim()))

			For Each exp As cQueryGen.cExp In ListaColumnasParaSQL(Q)
				Q.Columnas.Add(exp)
			Next

			Q.Table = TablaDatos
			p = Nothing
			' Numeric ids are bound as integers and all others as strings: "42" becomes numeric
			' parameter 42, while "A-7" stays a string. A numeric text outside the Integer range
			' throws here and ends in the catch with False.
			If IsNumeric(aIdRegistro) Then
				p = Q.AddParam(New cQueryGen.cParam("PID", CType(aIdRegistro, Integer), cQueryGen.eTipoDato.Numerico))
			Else
				p = Q.AddParam(New cQueryGen.cParam("PID", aIdRegistro, cQueryGen.eTipoDato.Cadena))
			End If
			' The filter is ID column = PID, so the cursor holds at most the one requested record.
			Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(NbCampoID, cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(p)))
			Q.DbgTipo = CDebugItem.eTipoCodigo.CargaDatosForm
            Q.DbgInfo = DbgInfo("pCargarDatosDelformularioXId")
            Sel = Q.Build_And_Execute_Select()


            ' The id is stored before the row is loaded, so CargarDatosDelformularioXRow compares
            ' the row's ID against the requested value.
            IdRegistroDatos = aIdRegistro


            ' The cursor is closed on either outcome of the row load.
            If CargarDatosDelformularioXRow(Sel, CargarSoloLosCamposDeLaUnion, ReconstruyendoElFormulario, RefrescadoElFormulario) Then
				pCargarDatosDelformularioXId = True
				IdRegistroDatos = aIdRegistro
				Sel.Close()

				Return True
			Else
				Sel.Close()
				Return False
			End If

		Catch ex As Exception
			' Errors are logged under this method's name, and the caller only sees False.
			TrataError(ex, "CargarDatosDelformularioXId", "", False)
			Return False
		End Try
	End Function

	''' <summary>
	''' Renders every column expression with a leading comma, so two columns give ",x,y", ready to
	''' append after an existing first column.
	''' </summary>
	Public Overridable Function ListaColumnasParaSQL_Tostr(Optional ByVal aQ As cQueryGen = Nothing, Optional ByVal FormulariosAnteriores As String = "") As String
		Dim Resultado As System.Text.StringBuilder = New StringBuilder

		' Without a query generator, a new one is created only to render the expressions.
		If aQ Is Nothing Then aQ = NewQueryGen()

		Dim Columnas As Collection = ListaColumnasParaSQL(aQ, FormulariosAnteriores)
		For Each str As cQueryGen.cExp In Columnas
			Resultado.Append(",")
			Resultado.Append(aQ.ColumnExpresion(str))
		Next

		Return Resultado.ToString
	End Function

    'ALERTA: ESTE MÉTODO NO DEBERÍA LLAMARSE DESDE FORMULARIOS CONDICIONALES
    Public Overridable Function ListaColumnasParaSQL(ByVal aQ As cQueryGen, Optional ByVal FormulariosAnteriores As String = "") As Collection
		' Collects the distinct column expressions the form reads, keyed by their rendered text.
		' FormulariosAnteriores accumulates "[NAME]" markers for forms already visited, so
		' conditional forms that point at each other stop recursing.
		Try

            Dim ComprobarDatosArchivo As Boolean = MiCom.ComprobarDatosArchivo


            ' For example, if FormulariosAnteriores is "[FORMA]" and this form is FORMA, an empty
            ' collection is returned and the columns are not added again.
            If FormulariosAnteriores.Contains("[" & Nombre.ToUpper().Trim() & "]") Then
                Return New Collection

            Else
                ListaColumnasParaSQL = New Collection
                If aQ Is Nothing Then aQ = NewQueryGen()
            End If


            ' The marker is appended before recursing, so the linked form sees this form as
            ' visited if it calls back.
            FormulariosAnteriores = FormulariosAnteriores & "[" & Nombre.ToUpper().Trim() & "]"

			' The linked form's collection replaces the new one and becomes the base that this
			' form's columns are added to. If both links exist, the second result replaces the
			' first.
			If Not SoyFormularioCondicionalDe Is Nothing Then ListaColumnasParaSQL = SoyFormularioCondicionalDe.ListaColumnasParaSQL(aQ, FormulariosAnteriores)
			If Not FormularioCondicional Is Nothing Then ListaColumnasParaSQL = FormularioCondicional.ListaColumnasParaSQL(aQ, FormulariosAnteriores)

			For Each DP As cDatoProceso In DatosFormulario
				' Form-type data items are selected only when the
				' CONFIG_CAMPOFORMULARIO_MOSTRARCAMPOSFORM option is enabled.
				If TypeOf DP Is cDatoProcesoFormulario AndAlso Not MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_MOSTRARCAMPOSFORM") Then Continue For

				If DP.OmitirAlLeer Then Continue For

				With DirectCast(DP, cDatoProceso)
					If .fColumnName.ToUpper().Trim() <> NbCampoID.ToUpper().Trim() Then
						Dim Col As New cQueryGen.cExpCol(.fColumnName.ToUpper().Trim())
						Dim NbColumn As String = aQ.ColumnExpresion(Col)
                        ' The rendered expression is the key, so columns already brought in by a
                        ' linked conditional form are skipped.
                        If Not ListaColumnasParaSQL.Contains(NbColumn) Then
                            ListaColumnasParaSQL.Add(Col, NbColumn)
                            If ComprobarDatosArchivo AndAlso TypeOf DP Is cDatoProcesoArchivo Then
                                ' For file items, the byte length of the data column is also
                                ' selected and aliased as column name + "LDATOS" (DOC gives
                                ' DOCLDATOS). The row loader reads this value into
                                ' SavedDataLength.
                                Dim CampoLength As New cQueryGen.cExpFuncion("DATALENGTH", DirectCast(DP, cDatoProcesoArchivo).fColumnDatosName.ToUpper().Trim())
                                CampoLength.AliasAs = DP.fColumnName.ToUpper().Trim() & "LDATOS"
                                ListaColumnasParaSQL.Add(CampoLength, CampoLength.AliasAs)
                            End If
                        End If
                    End If
				End With
			Next
		Catch ex As Exception
			TrataError(ex, "ListaColumnasParaSQL", "", False)
			' On error an empty collection is returned, so the id query selects only the ID
			' column.
			Return New Collection
		End Try
	End Function

	''' <summary>
	''' Flags the form as having no record and puts it in the loaded phase. The result is untyped
	''' and always True.
	''' </summary>
	Public Overridable Function NoCargarDatosDelFormulario()
		pSinRegistroDeDatos = True

		EstadoDecarga = eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos

		Return True
	End Function

    ''' <summary>
    ''' True only when a conditional form exists, both forms have the same number of fields, and
    ''' every field name here is also in the other form. The row loader uses this to decide whether
    ''' the current cursor can be reused.
    ''' </summary>
    Public Function ComprobarMismasColumnasFormularioCondicional() As Boolean
        If (FormularioCondicional Is Nothing) Then
            Return False

        ElseIf pCamposFormulario.Count() <> FormularioCondicional.CamposFormulario.Count() Then
            Return False

        Else
            For Each Campo As cCatalogProcesoCampo In pCamposFormulario
                If Not FormularioCondicional.CamposFormulario.Contains(Campo.Nombre) Then Return False
            Next
        End If

        Return True
    End Function

	''' <summary>
	''' Assigns each data item from the current row of SelDatos, then resolves the conditional form
	''' and, on refresh, reloads embedded forms and form-type fields.
	''' </summary>
	Public Overridable Function CargarDatosDelformularioXRow(ByRef SelDatos As cSelect_, ByVal CargarSoloLosCamposDeLaUnion As Boolean, Optional ByVal ReconstruyendoElFormulario As Boolean = False, Optional ByVal RefrescandoElFormulario As Boolean = False) As Boolean
		Try
			Dim DP As cDatoProceso
			Dim DPF As cDatoProcesoFormulario
			Dim Campo As cCatalogProcesoCampo
			Dim DatosDespuesDeCargar As Object

			If RefrescandoElFormulario Then ReconstruyendoElFormulario = True

            Dim ComprobarDatosArchivo As Boolean = MiCom.ComprobarDatosArchivo

            EstadoDecarga = eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura

			' If a conditional form is already linked, the whole load is delegated to it with the
			' same cursor.
			If Not FormularioCondicional Is Nothing Then Return FormularioCondicional.CargarDatosDelformularioXRow(SelDatos, CargarSoloLosCamposDeLaUnion, ReconstruyendoElFormulario, RefrescandoElFormulario)

			AuditarCargaInicial = True

			' With no row, the form is cleared and marked as having no record. Unless only union
			' fields are loaded, the conditional form is recomputed, and if one results, it takes
			' over the load and follows this same empty path.
			If SelDatos.EOF Then
				LimpiarDatosDelFormulario(False)
				pSinRegistroDeDatos = True
				If Not CargarSoloLosCamposDeLaUnion Then
					ActualizarFormularioCondicional(False)
					If Not FormularioCondicional Is Nothing Then Return FormularioCondicional.CargarDatosDelformularioXRow(SelDatos, CargarSoloLosCamposDeLaUnion, ReconstruyendoElFormulario, RefrescandoElFormulario)
				End If

				EstadoDecarga = eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos

                Return True
            End If


            For Each DP In DatosFormulario
                ' With CargarSoloLosCamposDeLaUnion, only items that come from the union are
                ' assigned; otherwise every item is assigned.
                If (CargarSoloLosCamposDeLaUnion And DP.ProcedeDeUnion) Or Not CargarSoloLosCamposDeLaUnion Then

                    ' On rebuild, a form item's selection is cleared, and for table-type forms the
                    ' editable sub-forms of the matching fields are removed before the new value
                    ' is set.
                    If ReconstruyendoElFormulario AndAlso TypeOf DP Is cDatoProcesoFormulario Then
                        DPF = DirectCast(DP, cDatoProcesoFormulario)
                        DPF.Seleccionados = Nothing

                        If Not DPF.DatoFormulario Is Nothing AndAlso TypeOf DPF.DatoFormulario Is cCatalogFormulario_ParaTabla Then
                            For Each Campo In CamposFormulario
                                If TypeOf Campo Is cCatalogProcesoCampo_Formulario AndAlso Campo.MiDatoProceso Is DPF Then
                                    DirectCast(Campo, cCatalogProcesoCampo_Formulario).QuitarTodosLosformulariosEditablesDeLaLista()
                                End If
                            Next
                        End If

                    End If

                    ' A column missing from the row yields Nothing instead of an error.
                    DP.ObjValor = SelDatos.CampoSiExiste(DP.fColumnName, Nothing)

                    If ComprobarDatosArchivo AndAlso TypeOf DP Is cDatoProcesoArchivo Then
                        ' The length comes from the alias column added by ListaColumnasParaSQL,
                        ' and is 0 when that column is absent.
                        CType(DP, cDatoProcesoArchivo).SavedDataLength = SelDatos.CampoNumSiExiste(DP.fColumnName & "LDatos", 0)
                    End If
                End If

                ' State is reset for every item, including items skipped by the union filter.
                DP.InicializarEstado()
            Next


            Dim NuevoIdRegistroDatos As String
            Dim NuevoIdFormularioCondicional As String

            If Not CargarSoloLosCamposDeLaUnion Then
                ' The ID is read only on full loads. An empty or unchanged value leaves
                ' IdRegistroDatos as it was.
                NuevoIdRegistroDatos = SelDatos.CampoSiExiste(NbCampoID, Nothing).ToString()


                If NuevoIdRegistroDatos <> "" And NuevoIdRegistroDatos <> IdRegistroDatos Then IdRegistroDatos = NuevoIdRegistroDatos

                ' Fase4 is set before ActualizarFormularioCondicional, so that call sees this form
                ' as loaded.
                EstadoDecarga = eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos

				ActualizarFormularioCondicional(True)

				' Only a conditional form still below Fase3 is loaded here. If its fields differ,
				' it queries its own row by this row's ID; otherwise it reuses this cursor. Either
				' way, its result is returned and this form's after-load hook and refresh steps
				' are skipped.
				If Not FormularioCondicional Is Nothing AndAlso FormularioCondicional.EstadoDecarga < eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura Then
                    If Not Me.ComprobarMismasColumnasFormularioCondicional() Then
                        NuevoIdFormularioCondicional = SelDatos.Campo(NbCampoID)
                        Return FormularioCondicional.CargarDatosDelformularioXId(NuevoIdFormularioCondicional, CargarSoloLosCamposDeLaUnion, ReconstruyendoElFormulario, False)
                    Else
                        Return FormularioCondicional.CargarDatosDelformularioXRow(SelDatos, CargarSoloLosCamposDeLaUnion, ReconstruyendoElFormulario, RefrescandoElFormulario)
                    End If
                End If
            End If


            EstadoDecarga = eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos

			DatosDespuesDeCargar = New String(CType("", Char()))
			DespuesDeCargarDatos(DatosDespuesDeCargar)

			pSinRegistroDeDatos = False

			' On refresh, embedded forms that have already reached Fase3 reload by their own ids
			' with rebuild and refresh on, which repeats this step down nested embedded forms.
			If RefrescandoElFormulario Then
				For Each SubFormIncrustado As cCatalogFormularioElementoDiseno_SubFormulario In SubFormulariosIncrustados
                    If Not SubFormIncrustado Is Nothing AndAlso Not (SubFormIncrustado).FormularioIncrustado Is Nothing Then
                        If (SubFormIncrustado.FormularioIncrustado.EstadoDecarga >= eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura) Then
                            SubFormIncrustado.FormularioIncrustado.CargarDatosDelformularioXId(SubFormIncrustado.FormularioIncrustado.IdRegistroDatos, False, True, True)
                        End If
                    End If
                Next

                For Each NbCampo As String In CamposTipoFormulario
					If CamposFormulario.Contains(NbCampo) Then
                        Campo = CType(CamposFormulario(NbCampo), cCatalogProcesoCampo)
                        ' And binds tighter than Or, so this reads Not (Not Visible Or (ReadOnly
                        ' And no Calculo)). A visible read-only field with a calculation is
                        ' refreshed; a visible read-only field without one is not.
                        If Not (Not Campo.Visible_ Or Campo.Sololectura_ And Campo.Calculo Is Nothing) Then
                            If TypeOf Campo Is cCatalogProcesoCampo_Formulario Then
                                With CType(Campo, cCatalogProcesoCampo_Formulario)
                                    If Not (Not .Visible_ Or .Sololectura_ And .Calculo Is Nothing) Then
                                        .RefrescarDatosDeFormulariosEditables()
                                        ' Accordion-mode fields also refresh their expanded
                                        ' accordion forms.
                                        If (.ModoVisualizarFormularioEmergente = eCampoFormularioModoFormularioemergente.Acordeon) Then
                                            .RefrescarDatosDeFormulariosAcordeonDesplegados_()
                                        End If
                                    End If
                                End With
                            End If
                        End If
                    End If
                Next

                For Each Campo In CamposFormulario
                    ' Diagram fields are cleared on every refresh.
                    If TypeOf Campo Is cCatalogProcesoCampo_DiagramaProceso Then Campo.Limpiar()
                Next

            End If

			Return True
		Catch ex As Exception
			TrataError(ex, "CargarDatosDelformularioXRow", "", False)
			Return False
		End Try

	End Function

	''' <summary>
	''' Reads "campo" children, whose id attribute names a column, and "subform" children holding
	''' "formulario" nodes with nbform and idvalue attributes.
	''' </summary>
	Public Overridable Function CargarDatosDelformularioXXML__(ByVal aXmlForm As XmlNode, ByVal ControlRecursividad As Collection) As Boolean
		Dim DatosDespuesDeCargar As Object
		Dim DatosAntesDeCargar As Object

		Try
			EstadoDecarga = eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura

			If Not FormularioCondicional Is Nothing Then Return FormularioCondicional.CargarDatosDelformularioXXML__(aXmlForm, ControlRecursividad)

			' For example, form "Pedido" with id 12 gives the key "pedido[12]". A key already seen
			' returns False, so an embedded form that points back cannot loop.
			Dim Clave As String = (Nombre.ToLower().Trim() + "[" + IdRegistroDatos + "]").ToLower().Trim()

			' The top-level call creates the collection, and it is passed down so every nested
			' load shares it.
			If ControlRecursividad Is Nothing Then ControlRecursividad = New Collection

			If ControlRecursividad.Contains(Clave) Then Return False

			ControlRecursividad.Add(Clave, Clave)

			DatosAntesDeCargar = New String(CType("", Char()))
			AntesDeCargarDatos(DatosAntesDeCargar)

			AuditarCargaInicial = True


            For Each Nodo As XmlNode In aXmlForm.ChildNodes
				If Nodo.Name.ToLower().Trim() = "campo" Then

					Dim NbColumna As String
					Dim NbCampo As String

					NbColumna = cUtilXML.strAttribute(Nodo, "id", "")
                    ' Columns that map to no field give an empty name, which the Contains check
                    ' then skips.
                    NbCampo = NombreCampoXNombrecolumna(NbColumna)

                    If CamposFormulario.Contains(NbCampo) Then
                        CType(CamposFormulario(NbCampo), cCatalogProcesoCampo).CargarDatoXXML__(Nodo)
                    End If
                End If


                If Nodo.Name.ToLower().Trim() = "subform" Then
                    For Each NodoSubform As XmlNode In Nodo.ChildNodes
                        If NodoSubform.Name.ToLower().Trim() = "formulario" Then
                            Dim NbFormularioIncrustado As String = cUtilXML.strAttribute(NodoSubform, "nbform", "")
                            Dim IdFormularioIncrustado As String = cUtilXML.strAttribute(NodoSubform, "idvalue", "")

                            Dim Form As cCatalogFormulario = Me.BuscarFormulario(NbFormularioIncrustado, IdFormularioIncrustado, Nothing, True)


                            ' Embedded forms that BuscarFormulario cannot find are skipped. The
                            ' nested load's result is not checked.
                            If Form Is Nothing Then Continue For

                            Form.CargarDatosDelformularioXXML__(NodoSubform, ControlRecursividad)
                        End If
                    Next
                End If
            Next

            ' After the values are set, parent fields are linked from the same XML, starting with
            ' the form's own fields as the first level.
            If pCamposFormulario.Count() > 0 Then CargarCamposPadre__(aXmlForm, pCamposFormulario)

            EstadoDecarga = eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos

            DatosDespuesDeCargar = New String(CType("", Char()))
            DespuesDeCargarDatos(DatosDespuesDeCargar)

            pSinRegistroDeDatos = False

            Return True
        Catch ex As Exception
            TrataError(ex, "CargarDatosDelformularioXXML__", "", False)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Each entry is read late-bound by "type" and "name" keys. Field entries are loaded, "subform"
    ''' entries are skipped, and other types match no case and are ignored.
    ''' </summary>
    Public Overridable Function CargarDatosDelformularioXSerializedJSONContent__(ByVal Content As IList(Of Object), ByVal ControlRecursividad As Collection, ByRef Mensaje As String) As Boolean

        Try
            EstadoDecarga = eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura

            If Not FormularioCondicional Is Nothing Then Return FormularioCondicional.CargarDatosDelformularioXSerializedJSONContent__(Content, ControlRecursividad, Mensaje)

            Dim Clave As String = (Nombre.ToLower().Trim() + "[" + IdRegistroDatos + "]").ToLower().Trim()

            If ControlRecursividad Is Nothing Then ControlRecursividad = New Collection

            ' Uses the same name[id] cycle key as the XML loader, so both reject a form already
            ' visited in this call chain.
            If ControlRecursividad.Contains(Clave) Then Return False

            ControlRecursividad.Add(Clave, Clave)

            Dim DatosAntesDeCargar As Object = New String(CType("", Char()))
            AntesDeCargarDatos(DatosAntesDeCargar)

            AuditarCargaInicial = True

            For Each obj As Object In Content
                Dim Type As String = obj("type")
                ' A missing type defaults to "campo", and "field" is accepted as an alias.
                If cUtilCadena.IsNull(Type) Then Type = "campo"

                Select Case Type.ToLower().Trim()
                    Case "campo", "field"
                        Dim NbColumna As String = obj("name")
                        Dim NbCampo As String = NombreCampoXNombrecolumna(NbColumna)

                        If CamposFormulario.Contains(NbCampo) Then
                            CType(CamposFormulario(NbCampo), cCatalogProcesoCampo).CargarDatoXSerializedJSONObject(obj)
                        End If
                    Case "subform"
                        Continue For
                End Select
            Next


            EstadoDecarga = eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos

            ' The variable is reused only to pass a fresh empty string to the after-load hook.
            DatosAntesDeCargar = New String(CType("", Char()))
            DespuesDeCargarDatos(DatosAntesDeCargar)

            pSinRegistroDeDatos = False

            Return True
        Catch ex As Exception
            ' The exception text reaches the caller through the ByRef Mensaje, besides being
            ' logged.
            Mensaje = ex.Message
            TrataError(ex, "CargarDatosDelformularioXSerializedJSONContent__", "", False)
            Return False
        End Try

    End Function

	''' <summary>
	''' Builds a quoted list of the form's column names, asks the database which of them are
	''' computed in TablaDatos, and flags the matching items Computed.
	''' </summary>
	Public Overridable Sub MarcarCamposTipocomputed()
		Dim NoCamposPksSelectCols As String
		Dim SelCamposComputed As cSelect_ = Nothing

		' Any error ends the marking and is logged and thrown, so the structure load fails.
		Try
			NoCamposPksSelectCols = String.Empty

			For Each Dato As cDatoProceso In pDatosFormulario
				' Single quotes are doubled, so O'NEIL becomes 'O''NEIL' in the list.
				NoCamposPksSelectCols = NoCamposPksSelectCols & "," & "'" & Dato.fColumnName.Replace("'", "''").ToUpper().Trim() & "'"
			Next

			' With no data items there is nothing to ask, and Finally still runs with a null
			' cursor.
			If cUtilCadena.IsNull(NoCamposPksSelectCols) Then Exit Sub

			' Drops the leading comma: ",'A','B'" becomes "'A','B'".
			NoCamposPksSelectCols = NoCamposPksSelectCols.Substring(1, NoCamposPksSelectCols.Length - 1)

            SelCamposComputed = BaseDatos.GetComputedFields(TablaDatos, NoCamposPksSelectCols)

			If Not SelCamposComputed Is Nothing Then
				Do While Not SelCamposComputed.EOF
					' The first column of each result row holds a column name. It is uppercased
					' before the lookup in pDatosFormulario.
					Dim NbColumnaComputed As String = SelCamposComputed.Campo(0).ToString().ToUpper().Trim()

                    If (pDatosFormulario.Contains(NbColumnaComputed)) Then
                        CType(pDatosFormulario(NbColumnaComputed), cDatoProceso).Computed = True
                    End If

                    SelCamposComputed.MoveNext()
                Loop
            End If
        Catch ex As Exception
            TrataError(ex, "MarcarCamposTipocomputed", "", False)
        Finally
            ' The cursor is closed whether or not an error occurred.
            If Not SelCamposComputed Is Nothing Then SelCamposComputed.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Links parent fields one level at a time. A row whose CampoHijo names a field of the previous
    ''' level creates a field, which is linked both ways to its child and collected into the next
    ''' level. For example, with rows (B, child C) and (A, child B) and level {C}, B is made, then
    ''' A, then a scan matches nothing and the recursion stops.
    ''' </summary>
    Protected Overridable Function CargarCamposPadre__(ByRef sel As cSelect_, ByRef ListaNivelAnterior As Collection) As Boolean
        Try
            If ListaNivelAnterior.Count = 0 Then Return True

            Dim CamposNivelActual As Collection

            CamposNivelActual = New Collection

            If sel Is Nothing Then Return True

            ' The cursor is rewound, so each level scans every row.
            sel.MoveFirst()
            If sel.EOF Then Return True

            Dim bTodos As Boolean = False

            Dim NomCampoPadre As String
            Dim NomCampoHijo As String
            Dim Tipo As eTipoCampoformulario
            Dim Campo As cCatalogProcesoCampo

            While Not sel.EOF

                NomCampoPadre = sel.Campo("Campo").ToString().ToUpper()
                NomCampoHijo = sel.Campo("CampoHijo").ToString().ToUpper()

                If Not ListaNivelAnterior.Contains(NomCampoHijo) Then
                    sel.MoveNext()
                    Continue While
                End If

                Tipo = cCatalogFormularioTipoDatos.str2eTipoCampoformulario(sel.Campo("Tipo").ToString(), sel.Campo("CatalogTipocontrol").ToString())

                ' bTodos is set only when some row matches, so a level with no match does not
                ' recurse.
                bTodos = True
                Campo = Me.CargarCampoDelFormulario__(sel, Tipo)

                If Not Campo Is Nothing Then
                    Campo.MiFormulario = Me
                    ' The two-way link and the next level use the created field's own
                    ' NombreCampoHijo, not the row value tested above.
                    If ListaNivelAnterior.Contains(Campo.NombreCampoHijo) Then
                        Dim CampoHijo As cCatalogProcesoCampo
                        CampoHijo = CType(ListaNivelAnterior(Campo.NombreCampoHijo), cCatalogProcesoCampo)
                        Campo.CampoHijo = CampoHijo
                        CampoHijo.CampoPadre = Campo

                        If Not CamposNivelActual.Contains(Campo.Nombre) Then
                            CamposNivelActual.Add(Campo, Campo.Nombre)
                        End If
                    End If

                End If
                sel.MoveNext()
            End While

            If bTodos = True AndAlso ListaNivelAnterior.Count() > 0 Then

                ' An empty new level returns at the Count check on entry.
                CargarCamposPadre__(sel, CamposNivelActual)
            End If
        Catch ex As Exception
            TrataError(ex, "CargarCamposPadre__:" & Me.Nombre, "", False)
            Return False
        End Try
    End Function

	''' <summary>
	''' Does the same level-by-level linking over the XML children, matching each node's campohijo
	''' attribute against the previous level.
	''' </summary>
	Protected Overridable Function CargarCamposPadre__(ByRef aXMLForm As XmlNode, ByRef ListaNivelAnterior As Collection) As Boolean
		Try
			If ListaNivelAnterior.Count = 0 Then Return True

			Dim CamposNivelActual As New Collection

			If aXMLForm Is Nothing Then Return True


			For Each Nodo As XmlNode In aXMLForm.ChildNodes
				Dim NbColumna As String
				Dim NbColumnaPadre As String

				NbColumna = cUtilXML.strAttribute(Nodo, "id", "")

				' The campohijo value is uppercased before the level lookup.
				NbColumnaPadre = cUtilXML.strAttribute(Nodo, "campohijo", "").ToUpper()


                If Not ListaNivelAnterior.Contains(NbColumnaPadre) Then Continue For

                Dim Tipo As eTipoCampoformulario = cCatalogFormularioTipoDatos.str2eTipoCampoformulario(cUtilXML.strAttribute(Nodo, "tipo", ""), cUtilXML.strAttribute(Nodo, "catalogtipocontrol", ""))

                Dim Campo As cCatalogProcesoCampo = Me.CargarCampoDelFormulario__(Nodo, Tipo)

                If Not Campo Is Nothing Then
                    Campo.MiFormulario = Me
                    If ListaNivelAnterior.Contains(Campo.NombreCampoHijo) Then
                        Dim CampoHijo As cCatalogProcesoCampo
                        CampoHijo = CType(ListaNivelAnterior(Campo.NombreCampoHijo), cCatalogProcesoCampo)
                        Campo.CampoHijo = CampoHijo
                        CampoHijo.CampoPadre = Campo

                        If Not CamposNivelActual.Contains(Campo.Nombre) Then
                            CamposNivelActual.Add(Campo, Campo.Nombre)
                        End If
                    End If
                End If
            Next


            ' This recursion runs whenever the previous level was non-empty. An empty new level
            ' ends it at the first check.
            If ListaNivelAnterior.Count > 0 Then CargarCamposPadre__(aXMLForm, CamposNivelActual)
        Catch ex As Exception
			TrataError(ex, "CargarCamposPadre__:" & Me.Nombre, "", False)
			Return False
		End Try
	End Function

    ''' <summary>
    ''' Returns the column name itself when it is a data item key, its mapped name when it is a
    ''' form-type field, and otherwise an empty string, which callers' Contains checks reject.
    ''' </summary>
    Public ReadOnly Property NombreCampoXNombrecolumna(ByVal aNombreColumna As Object) As Object
        Get
            If Not pDatosFormulario Is Nothing Then
                If pDatosFormulario.Contains(aNombreColumna) Then Return aNombreColumna
                If pCamposTipoFormulario.Contains(aNombreColumna) Then Return pCamposTipoFormulario(aNombreColumna).ToString()
            End If

            Return String.Empty
        End Get
    End Property

End Class
