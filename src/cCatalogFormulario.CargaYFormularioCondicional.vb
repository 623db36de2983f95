Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports _Comunes.Constantes

Imports _Comunes
Imports _Comunes.cUtilUI
Imports _UDT

Partial Public Class cCatalogFormulario
	Inherits cCatalogComponentePlan



	''' <summary>
	''' Deletes one record by its ID. With events on, the pre-delete validator runs first and can
	''' stop the delete. The row is then deleted from NbTablaOriginal, or from TablaDatos when that
	''' name is empty, unless a replacement script is set and events are on; in that case the
	''' replacement script runs instead. The post-delete script follows. Returns False when the
	''' validator fails, when the replacement script fails or on any exception, and Mensaje can
	''' carry the reason.
	''' </summary>
	Public Overridable Function EliminarRegistroDelFormulario(ByVal aIdRegistro As String, ByRef Mensaje As String, UsarEventosDelFormulario As Boolean) As Boolean
		Try
			Dim miq As cQueryGen
			' With a conditional form the whole delete goes to it, and this form's own
			' IdRegistroDatos is left unchanged.
			If FormularioCondicional Is Nothing = False Then Return FormularioCondicional.EliminarRegistroDelFormulario(aIdRegistro, Mensaje, UsarEventosDelFormulario)


            If UsarEventosDelFormulario Then
                ' The validator gets the record ID and can write Mensaje; a False result returns
                ' before anything is deleted or replaced.
                If Not cCalculo.Ejecutar_Caculo_De_Validacion_Generica(MiCom, Me, aIdRegistro, _SQLValidadorAntesDeBorrar, Mensaje, CDebugItem.eTipoCodigo.ValidadorFormularioAntesDeEliminar, TrazaParaDebug & " [ Valid. On Delete ]") Then
                    Return False
                End If
            End If
			' Or evaluates both sides, so with events off the row is always deleted directly and
			' the replacement script is never used.
			If (cUtilCadena.IsNull(_SQLCalculoEnVezDeBorrar)) Or (UsarEventosDelFormulario = False) Then
				'Eliminar el registro
				If cUtilCadena.IsNull(aIdRegistro) = True Then Return True
				miq = NewQueryGen
				miq.TipoOperacion = cQueryGen.eTipoOperacion.BorrarEnTabla
				miq.Table = IIf(cUtilCadena.IsNull(NbTablaOriginal), TablaDatos, NbTablaOriginal)
                Dim miParam As cQueryGen.cParam
                ' Numeric IDs are bound as Integer. CInt rounds a decimal string, so "3.7" binds
                ' as 4, and it throws for numeric text outside the Integer range, which the catch
                ' turns into False; other IDs are bound as text.
                If IsNumeric(aIdRegistro) Then
                    miParam = New cQueryGen.cParam("PID", CInt(aIdRegistro), cQueryGen.eTipoDato.NumericoEntero)
                Else
                    miParam = New cQueryGen.cParam("PID", aIdRegistro, cQueryGen.eTipoDato.TextoMultilinea)
                End If
                ' The parameter is registered on the query and then used by the single equality
                ' condition on NbCampoID, so the delete only touches rows whose ID column equals
                ' it.
                miq.Parameters.Add(miParam)
                miq.WhereCondition.Condiciones.Add(New cQueryGen.cCond(NbCampoID, cQueryGen.eTipoCond.Igual, miParam))
                miq.Build_And_Execute_Delete()
			Else
                ' The replacement script gets the form itself rather than aIdRegistro; if it
                ' fails, the method returns False before the post-delete script runs and
                ' IdRegistroDatos stays set.
                If Not cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(MiCom, Me, _SQLCalculoEnVezDeBorrar, Mensaje, CDebugItem.eTipoCodigo.ValidadorFormularioAntesDeEliminar, TrazaParaDebug & "[ Replace Delete ]") Then Return False
			End If
			'Ejecuta el script (si existe) sobre el registro borrado
            If UsarEventosDelFormulario Then
                ' The post-delete script's result is ignored, and it runs after both the direct
                ' delete and the replacement script.
                cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(MiCom, Me, _SQLCalculoDespuesDeBorrar, Mensaje, CDebugItem.eTipoCodigo.ValidadorFormularioAntesDeEliminar, TrazaParaDebug & "[ Post Delete ]")
            End If
			' IdRegistroDatos is cleared only on this success path.
			IdRegistroDatos = String.Empty
			Return True
		Catch ex As Exception
			TrataError(ex, "EliminarRegistroDelFormulario", "", False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Follows the same flow as EliminarRegistroDelFormulario, but the default action marks the
    ''' record by setting NombreColumnBaja to 1 instead of removing the row.
    ''' </summary>
    Public Overridable Function DarDeBajaRegistroDelFormulario(ByVal aIdRegistro As String, ByRef Mensaje As String, UsarEventosDelFormulario As Boolean) As Boolean
        Try
            If FormularioCondicional Is Nothing = False Then Return FormularioCondicional.DarDeBajaRegistroDelFormulario(aIdRegistro, Mensaje, UsarEventosDelFormulario)


            ' The empty-ID check runs before the validator here, so an empty ID skips validation
            ' as well as the update.
            If aIdRegistro = "" Then Return True

            If UsarEventosDelFormulario Then
                If Not cCalculo.Ejecutar_Caculo_De_Validacion_Generica(MiCom, Me, aIdRegistro, _SQLValidadorAntesDeBorrar, Mensaje, CDebugItem.eTipoCodigo.ValidadorFormularioAntesDeEliminar, TrazaParaDebug & "[ Valid. on delete ]") Then
                    Return False
                End If
            End If
            If (cUtilCadena.IsNull(_SQLCalculoEnVezDeBorrar)) Or (UsarEventosDelFormulario = False) Then
                ' The statement is built as text. A numeric ID goes in bare; any other ID is
                ' single-quoted with its inner quotes doubled. For example, table PED, column
                ' BAJA, ID column ID and ID O'X give "UPDATE PED SET BAJA=1  WHERE ID ='O''X'".
                Dim SQL As String = "UPDATE " & IIf(NbTablaOriginal = "", TablaDatos, NbTablaOriginal) & " SET " & NombreColumnBaja & "=1 " & " WHERE " & NbCampoID & " =" & IIf(IsNumeric(aIdRegistro), aIdRegistro, "'" & aIdRegistro.Replace("'", "''") & "'")
                'Eliminar el registro
                BaseDatos.EjecutarComando(SQL)
            Else
                ' As in the delete method, a failed replacement script returns False before the
                ' post-delete script runs and before the ID is cleared.
                If Not cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(MiCom, Me, _SQLCalculoEnVezDeBorrar, Mensaje, CDebugItem.eTipoCodigo.ValidadorFormularioAntesDeEliminar, TrazaParaDebug & "[ Replace Delete ]") Then Return False
            End If

            If UsarEventosDelFormulario Then
                'Ejecuta el script (si existe) sobre el registro borrado
                cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(MiCom, Me, _SQLCalculoDespuesDeBorrar, Mensaje, CDebugItem.eTipoCodigo.ValidadorFormularioAntesDeEliminar, TrazaParaDebug & "[ Post Delete ]")
            End If
            IdRegistroDatos = String.Empty
            Return True
        Catch ex As Exception
            TrataError(ex, "EliminarRegistroDelFormulario", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only a schema that is set and has Desarrollo on goes through the schema-based path; Nothing
    ''' or any other schema uses the default path. Both paths return Nothing when the first load by
    ''' name fails.
    ''' </summary>
    Public Shared Function GetApropiateFormulario(ByVal aCom As cComunArea, ByVal aNombre As String, ByVal aEsquemaXML As cSys_EsquemaXMLBase, ByVal aDatoprocesoFormularioGenerador As cDatoProcesoFormulario) As cCatalogFormulario
        If Not aEsquemaXML Is Nothing AndAlso aEsquemaXML.Desarrollo Then
            Return pGetApropiateFormulario_XEsquemaXML_(aCom, aNombre, aEsquemaXML, aDatoprocesoFormularioGenerador)
        Else
            Return pGetApropiateFormulario_XDefault(aCom, aNombre, aDatoprocesoFormularioGenerador)
        End If
    End Function

    ''' <summary>
    ''' The first instance is loaded by name with structure and data off, only so that Estilo can be
    ''' read. A form with the editable-columns style is then replaced by a
    ''' cCatalogFormulario_ParaTabla built with the generating data field and loaded again by name.
    ''' </summary>
    Protected Shared Function pGetApropiateFormulario_XDefault(ByVal aCom As cComunArea, ByVal aNombre As String, ByVal aDatoprocesoFormularioGenerador As cDatoProcesoFormulario) As cCatalogFormulario
        Dim oFormulario As cCatalogFormulario = New cCatalogFormulario(aCom)
        If Not oFormulario.LoadXNombre(aNombre, Nothing, False, False, String.Empty, String.Empty, True) Then Return Nothing
        If oFormulario.Estilo = eEstiloTabs.Estilo_ColumnasEditables Then
            oFormulario = New cCatalogFormulario_ParaTabla(aCom, aDatoprocesoFormularioGenerador)
            oFormulario.LoadXNombre(aNombre, Nothing, False, False, String.Empty, String.Empty, True)
        End If
        Return oFormulario
    End Function

    ''' <summary>
    ''' Differs from the default path in that the schema is set on the first instance and passed to
    ''' both loads, and the second, table-style load asks for structure and data (True, True).
    ''' </summary>
    Protected Shared Function pGetApropiateFormulario_XEsquemaXML_(ByVal aCom As cComunArea, ByVal aNombre As String, ByVal aEsquemaXML As cSys_EsquemaXMLBase, ByVal aCampoFormularioGenerador As cDatoProcesoFormulario) As cCatalogFormulario
        Dim oFormulario As cCatalogFormulario = New cCatalogFormulario(aCom)
        oFormulario.MiEsquemaXML = aEsquemaXML
        If Not oFormulario.LoadXNombre(aNombre, aEsquemaXML, False, False, String.Empty, String.Empty, True) Then Return Nothing
        If oFormulario.Estilo = eEstiloTabs.Estilo_ColumnasEditables Then
            oFormulario = New cCatalogFormulario_ParaTabla(aCom, aCampoFormularioGenerador)
            oFormulario.LoadXNombre(aNombre, aEsquemaXML, True, True, String.Empty, String.Empty, True)
        End If
        Return oFormulario
    End Function

    Public Overridable Function LoadXNombre_ParaDiseno(aNombre As String) As Boolean
        '''20130120 Este tipo de lectura siempre es desde BBDD:
        pLectorDeFormulario = New cCatalogFormulario_Lector_BBDD(Me)

        pLectorDeFormulario = GetApropiate_LectorDeFormulario_X_Configuracion(aNombre)
        ' Loads by name with no schema, with the structure flag True and the data flag False, and
        ' with the last flag False.
        Return pLectorDeFormulario.CargarFormulario(aNombre, Nothing, True, False, String.Empty, String.Empty, False)
    End Function

    ''' <summary>
    ''' Picks a reader for the form and hands it the whole load; any exception, including one raised
    ''' when no reader could be chosen, is reported and gives False.
    ''' </summary>
    Public Overridable Function LoadXNombre(ByVal aNombre As String _
                                            , aEsquemaXML As cSys_EsquemaXMLBase _
                                            , ByVal CargarEstructura As Boolean _
                                            , ByVal CargarDatos As Boolean _
                                            , ByVal aIdRegistroDatos As String _
                                            , ByVal aIdRegistroDatosPadre As String _
                                            , ActualizarFormularioCondicional As Boolean _
                                        ) As Boolean

        Try

            ' A schema that is Nothing, or the same object as MiCom's schema, uses the
            ' configuration-based reader; any other schema uses the reader chosen from that
            ' schema's own form file, which can be Nothing.
            If aEsquemaXML Is Nothing OrElse aEsquemaXML Is MiCom.MiEsquemaXML Then 
                pLectorDeFormulario = GetApropiate_LectorDeFormulario_X_Configuracion(aNombre)
            Else
                pLectorDeFormulario = GetApropiate_LectorDeFormulario_X_EsquemaXML(aNombre, aEsquemaXML)
            End If 

            Return pLectorDeFormulario.CargarFormulario(aNombre, aEsquemaXML, CargarEstructura, CargarDatos, aIdRegistroDatos, aIdRegistroDatosPadre, ActualizarFormularioCondicional)


        Catch ex As Exception
            TrataError(ex, "LoadXNombre", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no schema, when the form file is missing, when the root is not
    ''' named form or when reading fails. Otherwise the reader depends on the root's version
    ''' attribute.
    ''' </summary>
    Protected Overridable Function GetApropiate_LectorDeFormulario_X_EsquemaXML(aNombre As String, aEsquemaXML As cSys_EsquemaXMLBase) As cCatalogFormulario_Lector
        Try

            If (aEsquemaXML Is Nothing) Then Return Nothing
            ' The path is joined without a separator, so RutaUbicacion_FullPath must end with one:
            ' "esq\" and PEDIDO give "esq\PEDIDO.xml".
            If Not IO.File.Exists(aEsquemaXML.RutaUbicacion_FullPath & aNombre & ".xml") Then Return Nothing

            Dim aXMLForm As System.Xml.XmlNode = New XmlDocument
            ' Only the first child of the loaded schema is examined, and its name must be form in
            ' any letter case.
            aXMLForm = aEsquemaXML.Cargar_EsquemaXML_Formulario(aNombre).ChildNodes(0)

            If ((aXMLForm.Name.ToLower.Trim() <> "form")) Then Return Nothing

            ' A missing version attribute counts as "1". Only the exact text "1" selects the V1
            ' reader; any other value, such as "2" or "1.0", selects the DPLANV2 reader.
            If cUtilXML.strAttribute(aXMLForm, "version", "1") = "1" Then
                Return New cCatalogFormulario_Lector_XML_V1(Me)
            Else
                Return New cCatalogFormulario_Lector_XMLDPLANV2(Me)
            End If
        Catch ex As Exception
            TrataError(ex, "GetApropiate_LectorDeFormulario_X_EsquemaXML(" & aNombre & ")", "", False)
            Return Nothing
        End Try
    End Function

    Protected Overridable Function GetApropiate_LectorDeFormulario_X_Configuracion(aNBForm As String) As cCatalogFormulario_Lector

        ' The responsive check runs on every call, before any branch, although only schema version
        ' V4 uses its result.
        Dim Rdo As Boolean
        '20131030 Ahora puede comprobar si es responsive:
        Rdo = PreloadCheckResponsive_(Me.MiCom, aNBForm)

        ' Forms designed from the web always use the database reader, whatever schema is
        ' configured.
        If Me.DisenoDesdeWeb Then Return New cCatalogFormulario_Lector_BBDD(Me)

        ' With no configured schema the V1 reader is used.
        If MiCom.MiEsquemaXML Is Nothing Then Return New cCatalogFormulario_Lector_XML_V1(Me)


        ' Schema versions DPLANV2 and V1 map to the V1 reader and V3 maps to the DPLANV2 reader.
        ' V4 maps to the DPLANV2 reader only when the responsive check returned True, and to V1
        ' otherwise. Any other version maps to the DPLANV2 reader.
        Select Case MiCom.MiEsquemaXML.Version
            Case cSys_EsquemaXMLBase.eVersionEsquemaXML.DPLANV2, cSys_EsquemaXMLBase.eVersionEsquemaXML.V1
                Return New cCatalogFormulario_Lector_XML_V1(Me)
            Case cSys_EsquemaXMLBase.eVersionEsquemaXML.V3
                Return New cCatalogFormulario_Lector_XMLDPLANV2(Me)
            Case cSys_EsquemaXMLBase.eVersionEsquemaXML.V4
                If Rdo Then
                    Return New cCatalogFormulario_Lector_XMLDPLANV2(Me)
                Else
                    Return New cCatalogFormulario_Lector_XML_V1(Me)
                End If

            Case Else
                Return New cCatalogFormulario_Lector_XMLDPLANV2(Me)

        End Select

    End Function

    Public Overridable Function LoadXXML__(aXml As System.Xml.XmlDocument, Optional CargarEstructura As Boolean = True, Optional CargarDatos As Boolean = True, _
                                         Optional ByVal aIdRegistroDatos As String = "", _
                                         Optional ByVal aIdRegistroDatosPadre As String = "" _
                                         ) As Boolean

        ''''Versión primera. en XML completo.
        pLectorDeFormulario = New cCatalogFormulario_Lector_XML_V1(Me)
        ' The V1 reader is always used for a full XML document, whatever schema is configured. It
        ' is kept in pLectorDeFormulario, so later calls to CargarEstructuraFormulario go through
        ' the same reader.
        Return DirectCast(pLectorDeFormulario, cCatalogFormulario_Lector_XML_V1).LoadXXML__(aXml, CargarEstructura, CargarDatos, aIdRegistroDatos, aIdRegistroDatosPadre)

    End Function

    Public Overridable Function LoadXEsquemaXML_(ByVal aNombre As String, aEsquemaXML As cSys_EsquemaXML, Optional CargarEstructura As Boolean = True, Optional CargarDatos As Boolean = True, _
                                         Optional ByVal aIdRegistroDatos As String = "", _
                                         Optional ByVal aIdRegistroDatosPadre As String = "" _
                                         ) As Boolean

    End Function

    ''' <summary>
    ''' Needs pLectorDeFormulario to be set already by one of the Load methods. With a conditional
    ''' form, this form's own structure is loaded only while it is below the Estructura phase, and
    ''' that result is discarded. The conditional form is then loaded with its flag True, and its
    ''' result is returned.
    ''' </summary>
    Public Function CargarEstructuraFormulario(Optional ByVal Soyformulariocondicional As Boolean = False, Optional ByRef aXmlForm As XmlNode = Nothing) As Boolean
        If Not FormularioCondicional Is Nothing Then
            If EstadoDecarga < eEstadoDeCargaDelFormulario.Estructura Then pLectorDeFormulario.CargarEstructuraFormulario(Soyformulariocondicional, Nothing)
            Return FormularioCondicional.CargarEstructuraFormulario(True, Nothing)
        Else
            Return pLectorDeFormulario.CargarEstructuraFormulario(Soyformulariocondicional, Nothing)
        End If
    End Function

    Public Overridable Function CargarPropiedadesAvanzadas__(ByRef aXMLForm As XmlNode) As Boolean
        ' A missing node leaves PropiedadesAvanzadas as it was and still returns True; otherwise a
        ' new object built from the node replaces it.
        If aXMLForm Is Nothing Then Return True
        PropiedadesAvanzadas = New cPropiedadesAvanzadas(aXMLForm)
        Return True
    End Function

    ''' <summary>
    ''' Comprueba si los datos que se han solicitado obligatorios se han cumplimentado.
    ''' </summary>
    ''' <param name="Mensaje">Si no se han cumplimentado indica en este mensaje los diferentes errores.</param>
    Public Overridable Function ComprobarSiFormularioEstaCompleto(ByRef Mensaje As String _
                                                    , Optional ByVal Subformulario As Boolean = False _
                                                    ) As Boolean
        ' Error text is collected from three sources in order: the editable sub-forms of visible,
        ' writable form-type fields; mandatory fields with no value; and embedded sub-forms,
        ' checked recursively. A form that is complete returns True and adds nothing to Mensaje.
        Try

            If Not FormularioCondicional Is Nothing Then Return FormularioCondicional.ComprobarSiFormularioEstaCompleto(Mensaje, Subformulario)

            Dim sError As String = String.Empty '''Es la variable con la comprobación final que se devolverá en Mensaje
            Dim sIcono As String = String.Empty
            Dim sIdioma As String = String.Empty

            For Each MiCampo As cCatalogProcesoCampo In Me.CamposFormulario
                If Not MiCampo.MiDatoProceso Is Nothing Then
                    If TypeOf MiCampo Is cCatalogProcesoCampo_Formulario AndAlso MiCampo.Visible_ And Not MiCampo.Sololectura_ Then
                        Dim oCampoFormulario As cCatalogProcesoCampo_Formulario = DirectCast(MiCampo, cCatalogProcesoCampo_Formulario)

                        ' For a form-type field on a hidden or read-only tab, Continue For also
                        ' skips the mandatory check further down for that field.
                        If Not MiCampo.MiTab Is Nothing Then
                            If Not MiCampo.MiTab.Visible OrElse MiCampo.MiTab.SoloLectura Then
                                Continue For
                            End If
                        End If

                        Dim MensajeCampo As String = String.Empty
                        If Not oCampoFormulario.ComprobarSiFormulariosEditablesEstanCompletos_(MensajeCampo) Then
                            ' The first entry is prefixed by the translated
                            ' ErrFaltanDatosObligatorios header plus "." and a newline; in a
                            ' sub-form call only the newline is added. Later entries are prefixed
                            ' by "-", and every entry ends with a newline. For example, missing A
                            ' and B at top level give header, ".", newline, "A", newline, "-B",
                            ' newline.
                            sError = sError & IIf(sError = String.Empty,
                                                  IIf(Subformulario, String.Empty, MiCom.GetWord(ErrFaltanDatosObligatorios) & ".") & vbNewLine & "" _
                                                  , "-") & MensajeCampo & vbNewLine
                        End If
                    End If
                    ' A field whose advanced property omitmandatoryval is true is never reported
                    ' as missing, and its ConErrorObligatorio flag is left unchanged. The same
                    ' holds for hidden and read-only fields.
                    Dim OmitirObligatorio As Object = MiCampo.PropiedadesAvanzadas.ItemValueBool("omitmandatoryval", False)
                    If MiCampo.Obligatorio_ And MiCampo.Visible_ And Not MiCampo.Sololectura_ And Not OmitirObligatorio Then
                        If MiCampo.MiDatoProceso.IsNull Then
                            Dim sNbTab As String = String.Empty
                            If Not MiCampo.MiTab Is Nothing Then
                                ' The tab title is used only when the form has more than one tab.
                                ' Fields on hidden or read-only tabs are skipped before they are
                                ' reported, so their error flag is not set.
                                If Me.Tabs.Count > 1 Then sNbTab = MiCampo.MiTab.Titulo_
                                If Not MiCampo.MiTab.Visible OrElse MiCampo.MiTab.SoloLectura Then
                                    Continue For
                                End If
                            End If
                            ' The label comes from the field title through Grupo_Icono_Idioma,
                            ' falling back to the translated field name. The translated tab title
                            ' is added in parentheses, as "Cliente (Datos)".
                            cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, MiCampo.Titulo.Trim, sIdioma, sIcono)
                            sIcono = IIf(cUtilCadena.IsNull(sIcono), MiCom.GetWord(MiCampo.Nombre), sIcono)
                            If Not cUtilCadena.IsNull(sNbTab) Then
                                sIcono = sIcono & " (" & MiCom.GetWord(sNbTab) & ")"
                            End If
                            sError = sError & IIf(sError = String.Empty,
                                                  IIf(Subformulario, String.Empty, MiCom.GetWord(ErrFaltanDatosObligatorios) & ".") & vbNewLine & "" _
                                                  , "-") & sIcono & vbNewLine
                            ' The error flag is set for an empty mandatory field and cleared once
                            ' that field has a value.
                            MiCampo.ConError.ConErrorObligatorio = True
                        Else
                            MiCampo.ConError.ConErrorObligatorio = False
                        End If
                    End If
                End If
            Next


            ' Only sub-forms that are not null and whose SLValue is False are checked, each with
            ' Subformulario True so that its text has no header. A passing sub-form returns an
            ' empty message, which Contains always finds, so it adds nothing. An identical message
            ' from another sub-form is also not added twice.
            For Each MiSubFormulario As cCatalogFormularioElementoDiseno_SubFormulario In Me.SubFormulariosIncrustados
                If Not MiSubFormulario.IsNull Then
                    Dim MensajeError As String = String.Empty
                    If Not MiSubFormulario.SLValue Then
                        MiSubFormulario.FormularioIncrustado.ComprobarSiFormularioEstaCompleto(MensajeError, True)
                        If Not sError.Contains(MensajeError) Then 'Esto es para que no haya problemas en repetidos que tengan el mismo funcionamiento. Ejemplo 'subform de cico relacionados.
                            sError = sError & IIf(sError = String.Empty,
                                                  IIf(Subformulario, String.Empty, MiCom.GetWord(ErrFaltanDatosObligatorios) & ".") & vbNewLine & "" _
                                                  , "-") & MensajeError & vbNewLine
                        End If
                    End If
                End If
            Next
            ' Mensaje is appended only when it does not already contain this text. The result is
            ' True only when no error text was produced.
            If Not Mensaje.Contains(sError) Then Mensaje = Mensaje & sError
            Return sError = ""

        Catch ex As Exception
            TrataError(ex)
            ' On an exception the exception text is appended to Mensaje, and the form is reported
            ' as incomplete.
            Mensaje = Mensaje & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    '''   Si el proceso que pertenece lleva asociado un formulario condicional, calcula cuál es el formulario a mostrar.
    ''' </summary>
    ''' <returns>Nombre del formulario condicionado</returns>
    Public Overridable Function ActualizarFormularioCondicional_JSCRIPT(Actualizar_FormularioCondicionado As Boolean) As String

        '531 Motor de cálculo
        Dim oEval As cCalculoScriptEvaluator_FormularioCondicional
        ' The evaluator gets the owning process when MiCatalogProceso is set, and Nothing
        ' otherwise. The script in FormularioCondicional_DynaForm yields the form name in nombre,
        ' and a null result gives an empty name, which the caller treats as meaning no conditional
        ' form.
        If Me.MiCatalogProceso Is Nothing Then
            oEval = New cCalculoScriptEvaluator_FormularioCondicional(Me.MiCom, Me, Nothing)
        Else
            oEval = New cCalculoScriptEvaluator_FormularioCondicional(Me.MiCom, Me, Me.MiCatalogProceso.MiProceso)
        End If
        Dim MensajeError As String = String.Empty
        Dim EvalRdo As cCalcResultadoScript_FormularioCondicional
        EvalRdo = oEval.EvaluaScript(FormularioCondicional_DynaForm, MensajeError)
        If EvalRdo Is Nothing Then

            Return String.Empty
        Else
            Return EvalRdo.nombre

        End If


    End Function


    ''' <summary>
    ''' Busca que formulario hay que mostrar dependiendo de los datos actuales del Proceso si este tiene algún comportamiento condicional.
    ''' </summary>
    Public Overridable Function ActualizarFormularioCondicional(ByVal Actualizar_FormularioCondicionado As Boolean) As Boolean
        Try
            ' A form that is itself conditional passes an update request up to its parent, after
            ' copying its record ID there. Repeated calls with True climb to the top of the chain,
            ' so the choice is always made from the topmost form.
            If Not SoyFormularioCondicionalDe Is Nothing And Actualizar_FormularioCondicionado Then
                'es para mantener sincronizados los dos
                SoyFormularioCondicionalDe.IdRegistroDatos = Me.IdRegistroDatos
                Return SoyFormularioCondicionalDe.ActualizarFormularioCondicional(True)
            End If

            ' A blank script means no conditional form, and any current one is dropped.
            If FormularioCondicional_DynaForm.Trim = String.Empty Then
                Me.FormularioCondicional = Nothing
                Return True
            End If

            Dim NbFormularioActual As String = String.Empty
            Dim NbNuevoFormularioAmostrar As String = String.Empty
            If Not FormularioCondicional Is Nothing Then NbFormularioActual = FormularioCondicional.Nombre

            ' A JScript text goes to the evaluator. Any other text is run as SQL after variable
            ' substitution, with this form supplying values only once its structure phase is
            ' reached. A query error returns False and keeps the current conditional form.
            If cCalculo.StrScript2TipoCalculo(FormularioCondicional_DynaForm) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                NbNuevoFormularioAmostrar = Me.ActualizarFormularioCondicional_JSCRIPT(Actualizar_FormularioCondicionado)
            Else 'la evaluación anterior ActualizarFormularioCondicional_SQL
                Dim elNuevoComparador As String = cUtilSustituirVariables.SustituirVariables(MiCom, FormularioCondicional_DynaForm, Nothing, "", Nothing, IIf(Me.EstadoDecarga >= eEstadoDeCargaDelFormulario.Estructura, Me, Nothing), cDatoProceso.eModoSqlValue.SinAniadirComillas, True, True, True, 0)

                Try
                    Dim Sel As New _Comunes.cSelect_(Me.BaseDatos, elNuevoComparador)
                    ' Only the first column of the first row is read. With no row the name stays
                    ' empty, and the conditional form is cleared below.
                    If Not Sel.EOF Then NbNuevoFormularioAmostrar = Sel.Campo(0).ToString.Trim
                Catch ex As Exception
                    TrataError(ex, "ActualizarFormularioCondicional", "", False)
                    Return False
                End Try
            End If


            ' Names are compared without regard to letter case. An empty result, or this form's
            ' own name, clears the conditional form. The name of the current conditional form
            ' keeps it. Any other name loads a new form, and a redundant name or failed load
            ' clears it; a form that does load gets this form's record and parent IDs.
            If cUtilCadena.IsNull(NbNuevoFormularioAmostrar) = True Or NbNuevoFormularioAmostrar.ToUpper = Me.Nombre.ToUpper Then
                'Si ya estoy mostrando la versión más reciente no hago nada
                NbNuevoFormularioAmostrar = String.Empty
                FormularioCondicional = Nothing
            ElseIf NbNuevoFormularioAmostrar.ToUpper = NbFormularioActual.ToUpper Then
                'Si ya estoy mostrando la versión más reciente no hago nada
                NbNuevoFormularioAmostrar = NbFormularioActual
                FormularioCondicional = FormularioCondicional
            Else
                If pCargarFormularioCondicional(NbNuevoFormularioAmostrar) = False Then NbNuevoFormularioAmostrar = String.Empty : FormularioCondicional = Nothing
                If Not FormularioCondicional Is Nothing Then
                    FormularioCondicional.IdRegistroDatos = Me.IdRegistroDatos
                    FormularioCondicional.IdRegistroDatosPadre = Me.IdRegistroDatosPadre
                End If

            End If
            ' The chosen form then resolves its own conditional with False. A chain A to B to C is
            ' therefore followed downward, and B does not pass the choice back up to A.
            If Not FormularioCondicional Is Nothing Then
                Return FormularioCondicional.ActualizarFormularioCondicional(False)
            Else
                Return True
            End If
        Catch ex As Exception
            TrataError(ex, "ActualizarFormularioCondicional", "", False)
            ' Any error drops the conditional form, so later calls work on this form itself.
            Me.FormularioCondicional = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Quita el formulario condicional a este formulario y a los de niveles superiores.
    ''' </summary>
    Public Function LimpiarFormularioCondicional() As Boolean
        Try
            ' Clearing runs upward through SoyFormularioCondicionalDe: every ancestor drops its
            ' conditional form as well, while this form's own parent link is kept.
            Me.FormularioCondicional = Nothing
            If Not SoyFormularioCondicionalDe Is Nothing Then Me.SoyFormularioCondicionalDe.LimpiarFormularioCondicional()
            Return True
        Catch ex As Exception
            TrataError(ex, "LimpiarFormularioCondicional", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Buscar si el nombre solicitado ya es el formulario de la cadena de curación por si acaso hubiere alguna redundancia y que el formulario actue mal.
    ''' </summary>
    ''' <param name="Nombre">Nombre del formulario que queremos cargar para averiguar si ya está cargado en la cadena de formularios por condicionales.</param>
    Protected Function EsFormularioRedundante(ByVal Nombre As String) As Boolean
        ' Only ancestors are compared, case-insensitively; the caller already handles a name equal
        ' to this form's own. With chain A to B, if B resolves to A, A is found as an ancestor and
        ' is not loaded again under B.
        If Me.SoyFormularioCondicionalDe Is Nothing Then Return False
        If Me.SoyFormularioCondicionalDe.Nombre.ToUpper = Nombre.ToUpper Then Return True
        Return Me.SoyFormularioCondicionalDe.EsFormularioRedundante(Nombre)
    End Function

    ''' <summary>
    ''' Carga el formulario condicional
    ''' </summary>
    ''' <param name="NombreFormularioCondicional">Nombre del formulario condicional a cargar</param>
    Protected Overridable Function pCargarFormularioCondicional(ByVal NombreFormularioCondicional As Object) As Boolean
        Try
            ' A redundant name returns False, and the caller then treats it as meaning no
            ' conditional form.
            If EsFormularioRedundante(NombreFormularioCondicional) Then Return False
            FormularioCondicional = New cCatalogFormulario(MiCom)
            ' The back link is set before the load starts, so the new form already knows its
            ' parent during the load.
            FormularioCondicional.SoyFormularioCondicionalDe = Me
            ' Structure is loaded only if this form has reached the Estructura phase. Data is
            ' loaded only if it has reached Datos and has a record ID; And evaluates both sides. A
            ' failed load clears the form but still returns True.
            If Not FormularioCondicional.LoadXNombre(NombreFormularioCondicional, MiEsquemaXML _
                                                     , Me.EstadoDecarga >= eEstadoDeCargaDelFormulario.Estructura _
                                                     , Me.EstadoDecarga >= eEstadoDeCargaDelFormulario.Datos And Me.IdRegistroDatos <> "" _
                                                     , IdRegistroDatos, IdRegistroDatosPadre, True) Then
                FormularioCondicional = Nothing
            End If
            Return True
        Catch ex As Exception
            TrataError(ex, "pCargarFormularioCondicional", "", False)
            FormularioCondicional = Nothing
            Return False
        End Try
    End Function

    Public Overridable Function Get_DatosComparacion() As Collection
        Try
            ' With no comparison SQL the method returns Nothing and leaves DatosComparacion as it
            ' was.
            If cUtilCadena.IsNull(SQLCamposComparacion) Then Return Nothing

            ' The field is cleared before the query, so a query with no rows leaves it Nothing.
            DatosComparacion = Nothing

            Dim Sel As cSelect_
            Sel = New cSelect_(BaseDatos, cUtilSustituirVariables.SustituirVariables(MiCom, SQLCamposComparacion, Nothing, String.Empty, Nothing, Me, cDatoProceso.eModoSqlValue.SinAniadirComillas, True, True, True, 0))
            If Sel.EOF Then Return Nothing

            DatosComparacion = New Collection

            ' Values come from the first row only, keyed by data-field name; when two fields share
            ' a name, only the first one is kept.
            For Each MiDato As cDatoProceso In DatosFormulario
                'Se comprueba que la columna del dato exista en la tabla de comparación. Si el dato se ha definido obligatorio en el catálogo y en el form se ha definido no-editable
                'el SQLComparacion no lo trae debido a que trae los datos que son editables según el form para asegurarse de que no se pisan valores que el usuario no debe
                'tocar. Las not-null que no son editables son sustituidas por valores por defecto en el DatoProceso y se almacenan en el dataset.
                If Sel.DataTable.Columns.Contains(MiDato.fColumnName) Then
                    If Not DatosComparacion.Contains(MiDato.Nombre) Then
                        DatosComparacion.Add(Sel.Campo(MiDato.fColumnName), MiDato.Nombre)
                    End If
                End If
            Next

            Return DatosComparacion

        Catch ex As Exception
            TrataError(ex, "Get_DatosComparacion", "", False)
            ' Unlike the other methods here, errors are reported and then thrown on to the caller.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Both sizes start at -1 and stay there when no row comes back or the query fails, since
    ''' errors are swallowed. Otherwise they are the largest X+WIDTH and Y+HEIGHT over the form's
    ''' designer rows: rows at X 10 width 100 and X 50 width 30 give a width of 110.
    ''' </summary>
    Public Shared Sub EstimarTamanioFormulario(ByVal BD As _Comunes.cbasedatos, NombreForm As String, ByRef Width As Integer, ByRef Height As Integer)
        Width = -1
        Height = -1
        Try
            ' The form name is put in single quotes, with any quote inside it doubled.
            Dim SQL As String = "SELECT MAX(X+WIDTH) MAXX,MAX(Y+HEIGHT) MAXY  FROM CATALOGFORMULARIODESIGNER WHERE NOMBRE='" & Replace(NombreForm, "'", "''") & "'"
            Dim Sel As New cSelect_(BD, SQL)
            If Sel.EOF Then Exit Sub

            Width = Sel.CampoNum("MAXX", 0)
            Height = Sel.CampoNum("MAXY", 0)

        Catch ex As Exception

        End Try

    End Sub


End Class
