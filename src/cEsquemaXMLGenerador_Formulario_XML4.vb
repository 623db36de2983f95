' Builds responsive (XML4) form-schema generators from the form-designer catalog tables and
' returns them keyed by form. The shared GenerarEsquemaXML_Formularios_Responsive drives the whole
' process. It creates one generator per form row, then runs a fixed series of table scans:
' conditionals, validators, form properties, data types, tabs and blocks with their properties,
' fields, field properties, design elements with their properties, and calculations. Each row is
' routed to its owning generator through keyed collections. Per-instance overrides turn each row
' into XmlElement nodes and register container and element-info objects, and a final pass nests
' fields and elements under their tabs and blocks and appends the XML in order.
Imports System.Xml
Imports _Comunes
Imports _PWResources.CResourcesCompiler

''' <summary>
''' Generator for one form in responsive mode. It extends the XML3 generator by treating tabs and
''' blocks alike as nestable cBloqueInfo4 containers, and it turns the XML3 width and column
''' calculations into no-ops.
''' </summary>
Public Class cEsquemaXMLGenerador_Formulario_XML4
    Inherits cEsquemaXMLGenerador_Formulario_XML3

    ''' <summary>
    ''' Per-form map from tab or block id to its cBloqueInfo4, filled by LoadTabXRow, with the first
    ''' row for an id kept. OrganizarBloquesYTabs, RelaccionarCampoYTab and
    ''' AsignarElementosABloques2 all resolve containers through it.
    ''' </summary>
    Public TodosLosElementosTipoBloqueOTab As New Collection

    ''' <summary>
    ''' Filled by OrganizarBloquesYTabs with the containers whose container id is empty, the top
    ''' level of the form's tab/block tree. Every tab qualifies, because LoadTabXRow gives tabs an
    ''' empty parent.
    ''' </summary>
    Public TodosLosElementosPrincipales As New Collection


    ''' <summary>
    ''' Flags the instance as responsive; LoadEdXRow forwards this flag to each design element it
    ''' loads.
    ''' </summary>
    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
        pResponsive = True
    End Sub
    ''' <summary>
    ''' Same as the short constructor but passes the layout parameters through to the XML3 base; the
    ''' shared loader always builds generators with this one.
    ''' </summary>
    Public Sub New(ByVal aCom As cComunArea, _
                   ByVal aUDsPlan2Pixels As Integer, _
                   ByVal aCienXCien As Integer, _
                   ByVal aMaxNCol As Integer, _
                   ByVal aUmbral As Integer, _
                   ByVal aUmbral_MismaFila As Integer, _
                   ByVal aChar2VBUnits As Integer)
        MyBase.New(aCom, aUDsPlan2Pixels, aCienXCien, aMaxNCol, aUmbral, aUmbral_MismaFila, aChar2VBUnits)
        pResponsive = True
    End Sub

    ''' <summary>
    ''' Returns a Collection of generators keyed by normalized form name, an empty Collection when
    ''' no form matches, or Nothing after an error that has already been reported. A null or empty
    ''' NBFormulario means all forms; otherwise each dependent query is filtered to that form. Every
    ''' scan after the first only attaches rows whose key is already registered, so rows for unknown
    ''' forms, tabs, fields or elements are skipped without notice.
    ''' </summary>
    Public Shared Function GenerarEsquemaXML_Formularios_Responsive(ByVal acom As cComunArea, ByVal NBFormulario As String) As Collection
        ' Declared outside the Try so the Catch can close whichever cursor is open when an error
        ' occurs.
        Dim Sel As _Comunes.cSelect_ = Nothing
        Try
            ' Built-in defaults, handed to CargarConfiguracion before being passed to every
            ' generator created below.
            Dim aUDsPlan2Pixels As Integer = 15
            Dim aCienXCien As Integer = 18000
            Dim aMaxNCol As Integer = 12
            Dim aUmbral As Integer = 150
            Dim aUmbral_MismaFila As Integer = 75
            Dim aChar2VBUnits As Integer = 75
            Call CargarConfiguracion(acom, aUDsPlan2Pixels, aCienXCien, aMaxNCol, aUmbral, aUmbral_MismaFila, aChar2VBUnits)

            ' Lista maps form key to generator. The other collections map tab ids, block ids,
            ' composite field keys and element ids back to the owning generator, so later property
            ' and calculation rows reach it without a search.
            Dim Lista As New Collection
            Dim ListaTiposDeDatos As New Collection
            Dim TodosLosElementosTipoTab As New Collection
            Dim TodosLosElementosTipoBloque As New Collection
            Dim Campos As New Collection
            Dim Campos_ED As New Collection

            ' Runs before any form is read, so the queries below see the block data after this
            ' correction.
            Call CorregirBloquesConError(acom, NBFormulario)

            ' Chooses between the unfiltered Select_AllRows and the per-form Select_AllColumnsXId
            ' variants in each section below.
            Dim GenerarTodo As Boolean = cUtilCadena.IsNull(NBFormulario)

            Sel = cEsquemaXMLGenerador_Formulario.TodosLosFormularios_Responsive(acom, NBFormulario)
            '---------------------------------------------------------------------------------------------------------------------------
            '---------- FORMULARIOS --------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------------------
            While Not Sel.EOF
                Dim obj As New cEsquemaXMLGenerador_Formulario_XML4(acom, aUDsPlan2Pixels, aCienXCien, aMaxNCol, aUmbral, aUmbral_MismaFila, aChar2VBUnits)
                ' Form keys are lower-cased, trimmed and stripped of inner spaces, so ' Alta
                ' Cliente ' becomes 'altacliente'. Every later section normalizes its form column
                ' the same way so the lookups match.
                Dim Clave As String = Sel.Campo("CATALOGFORMULARIODESIGNER").ToString.ToLower.Trim().Replace(" ", String.Empty)
                ' Skips repeated rows for the same form. The check uses Clave while the item is
                ' stored under obj.Id, so this check and the later lookups depend on obj.Id having
                ' this same normalized form.
                If Not Lista.Contains(Clave) Then
                    ' A form whose row fails to load is not added, so all its dependent rows below
                    ' are ignored.
                    If obj.LoadFormXRow(Sel) Then
                        Lista.Add(obj, obj.Id)
                    End If
                End If
                Sel.MoveNext()
            End While
            Sel.Close()
            ' Nothing matched, so the function returns before running any of the dependent
            ' queries.
            If Lista.Count = 0 Then
                Return Lista
            End If
            '---------------------------------------------------------------------------------------------------------------------------
            '---------- CONDICIONALES ------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------------------
            If GenerarTodo Then
                ' Conditional rows are attached to the form named in CATALOGFORMULARIODESIGNER.
                ' The validator and form-property sections that follow use the same steps: select,
                ' normalize, look up, then load.
                Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIODESIGNERCONDICIONAL, -1, "CATALOGFORMULARIODESIGNER", -1, _
                                                    _Comunes.CDebugItem.eTipoCodigo.Temporal, "GenerarEsquemaXML_Formularios_XML4")
            Else
                Sel = acom.BaseDatos.Select_AllColumnsXId(acom.DataModel.CATALOGFORMULARIODESIGNERCONDICIONAL, -1, _
                                                          "CATALOGFORMULARIODESIGNER", NBFormulario, _Comunes.cQueryGen.eTipoDato.String, -1, _
                                                          _Comunes.CDebugItem.eTipoCodigo.Temporal, "GenerarEsquemaXML_Formularios_XML4")
            End If
            While Not Sel.EOF
                Dim Clave As String = Sel.Campo("CATALOGFORMULARIODESIGNER").ToString.ToLower.Trim().Replace(" ", String.Empty)
                If Lista.Contains(Clave) Then
                    DirectCast(Lista(Clave), cEsquemaXMLGenerador_Formulario_XML3).pLoadFormularioDinamicoXRow(Sel)
                End If
                Sel.MoveNext()
            End While
            Sel.Close()
            '---------------------------------------------------------------------------------------------------------------------------
            '---------- VALIDADORES --------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------------------
            If GenerarTodo Then
                Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIODESIGNERVALIDADOR, -1, "CATALOGFORMULARIODESIGNER", -1, _
                                                    _Comunes.CDebugItem.eTipoCodigo.Temporal, "GenerarEsquemaXML_Formularios_XML4")
            Else
                Sel = acom.BaseDatos.Select_AllColumnsXId(acom.DataModel.CATALOGFORMULARIODESIGNERVALIDADOR, -1, _
                                                          "CATALOGFORMULARIODESIGNER", NBFormulario, _Comunes.cQueryGen.eTipoDato.String, -1, _
                                                          _Comunes.CDebugItem.eTipoCodigo.Temporal, "GenerarEsquemaXML_Formularios_XML4")
            End If
            While Not Sel.EOF
                Dim Clave As String = Sel.Campo("CATALOGFORMULARIODESIGNER").ToString.ToLower.Trim().Replace(" ", String.Empty)
                If Lista.Contains(Clave) Then
                    DirectCast(Lista(Clave), cEsquemaXMLGenerador_Formulario_XML3).pLoadValidadorDelFormularioXRow(Sel)
                End If
                Sel.MoveNext()
            End While
            Sel.Close()
            '---------------------------------------------------------------------------------------------------------------------------
            '---------- PROPIEDADES AVANZADAS DEL FORMULARIO --------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------------------
            If GenerarTodo Then
                Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA_PA, -1, "CATALOGFORMULARIODESIGNER", -1, _
                                                    _Comunes.CDebugItem.eTipoCodigo.Temporal, "GenerarEsquemaXML_Formularios_XML4")
            Else
                Sel = acom.BaseDatos.Select_AllColumnsXId(acom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA_PA, -1, _
                                                          "CATALOGFORMULARIODESIGNER", NBFormulario, _Comunes.cQueryGen.eTipoDato.String, -1, _
                                                          _Comunes.CDebugItem.eTipoCodigo.Temporal, "GenerarEsquemaXML_Formularios_XML4")
            End If
            While Not Sel.EOF
                Dim Clave As String = Sel.Campo("catalogformulariodesigner").ToString.ToLower.Trim().Replace(" ", String.Empty)
                If Lista.Contains(Clave) Then
                    DirectCast(Lista(Clave), cEsquemaXMLGenerador_Formulario_XML3).LoadPAFormXRow(Sel)
                End If
                Sel.MoveNext()
            End While
            Sel.Close()
            '---------------------------------------------------------------------------------------------------------------------------
            '---------- TIPOS DE DATOS -----------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------------------
            Sel = TodosLosTiposDeDato(acom, NBFormulario)
            While Not Sel.EOF
                Dim Clave As String = Sel.Campo("id").ToString
                If Not ListaTiposDeDatos.Contains(Clave) Then
                    Dim obj As New cDPLAN_AuxTipo_XML3
                    If obj.LoadXRow(Sel) Then
                        ListaTiposDeDatos.Add(obj, obj.id)
                    End If
                End If
                Sel.MoveNext()
            End While
            Sel.Close()

            ' Advanced properties of data types. Each row is attached by TIPOID, and only to a
            ' type loaded above.
            Sel = TodasLasPADeLTipoDeDatos(acom)
            While Not Sel.EOF
                Dim Clave As String = Sel.Campo("TIPOID").ToString
                If ListaTiposDeDatos.Contains(Clave) Then
                    DirectCast(ListaTiposDeDatos(Clave), cDPLAN_AuxTipo_XML3).Load_PAXRow(Clave, Sel)
                End If
                Sel.MoveNext()
            End While
            Sel.Close()

            '---------------------------------------------------------------------------------------------------------------------------
            '---------- TABS Y BLOQUES DEL FORMULARIO --------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------------------
            If acom.DataModel.Existe(acom.DataModel.CATALOGFORMULARIOTAB, "RFORMULARIO") Then
                Sel = TodosLosBloquesYTabs_XML4(acom, NBFormulario)
            Else
                Sel = TodosLosBloquesYTabs_XML4_OLD(acom, NBFormulario)
            End If
            While Not Sel.EOF
                ' Reads RFORMULARIO when present and falls back to CATALOGFORMULARIODESIGNER, the
                ' column the join query returns, so both query shapes yield a form key.
                Dim ClaveForm As String = Sel.CampoSiExiste("RFORMULARIO", Sel.CampoSiExiste("CATALOGFORMULARIODESIGNER", String.Empty)).ToString.ToLower.Trim().Replace(" ", String.Empty)
                Dim ClaveTab As String = Sel.Campo("id").ToString
                ' Only '1' is treated as a block here; a missing column defaults to '0', and any
                ' value other than '1' counts as a tab.
                Dim Tipo As String = Sel.CampoSiExiste("tipo", "0").ToString   '0=Tab, 1=Bloque
                If Lista.Contains(ClaveForm) Then
                    Dim GForm As cEsquemaXMLGenerador_Formulario_XML3 = Lista(ClaveForm)
                    ' LoadTabXRow runs for every matching row, while the id maps below keep only
                    ' the first generator seen for each tab or block id.
                    GForm.LoadTabXRow(Sel)
                    If Tipo <> "1" Then
                        If Not TodosLosElementosTipoTab.Contains(ClaveTab) Then
                            TodosLosElementosTipoTab.Add(GForm, ClaveTab)
                        End If
                    Else
                        If Not TodosLosElementosTipoBloque.Contains(ClaveTab) Then
                            TodosLosElementosTipoBloque.Add(GForm, ClaveTab)
                        End If
                    End If
                End If
                Sel.MoveNext()
            End While
            Sel.Close()

            ' Tab and block properties are read for all forms regardless of NBFormulario, and rows
            ' whose tabid was not registered above are skipped. A tab id is routed to
            ' LoadSolapas_PAXRow and a block id to LoadBloques_PAXRow.
            Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIOTAB_PA, -1, Nothing, -1, _
                                                _Comunes.CDebugItem.eTipoCodigo.Temporal, "GenerarEsquemaXML_Formularios_XML4")
            While Not Sel.EOF
                Dim propiedad As String = Sel.Campo("propiedad").ToString.ToLower.Trim
                Dim ClaveTab As String = Sel.Campo("tabid").ToString
                If TodosLosElementosTipoTab.Contains(ClaveTab) Then
                    Dim GForm As cEsquemaXMLGenerador_Formulario_XML3 = TodosLosElementosTipoTab(ClaveTab)
                    GForm.LoadSolapas_PAXRow(ClaveTab, Sel)
                ElseIf TodosLosElementosTipoBloque.Contains(ClaveTab) Then
                    ' The implicit conversion to the XML4 type expects the block's generator to be
                    ' an XML4 instance, as every generator created in the first loop is.
                    Dim GForm_XML4 As cEsquemaXMLGenerador_Formulario_XML4 = TodosLosElementosTipoBloque(ClaveTab)
                    GForm_XML4.LoadBloques_PAXRow(ClaveTab, Sel)
                End If
                Sel.MoveNext()
            End While
            Sel.Close()

            ' Links each form's containers into a parent/child tree. The final pass needs this
            ' tree, because AddCampo and AddED descend through BloquesHijos.
            For Each gForm As cEsquemaXMLGenerador_Formulario_XML3 In Lista
                If TypeOf gForm Is cEsquemaXMLGenerador_Formulario_XML4 Then
                    DirectCast(gForm, cEsquemaXMLGenerador_Formulario_XML4).OrganizarBloquesYTabs()
                End If
            Next

            '---------------------------------------------------------------------------------------------------------------------------
            '---------- CAMPOS  (Los datos los asigna a las collections: TiposDeDatoP_Campos_Num, P_Campos_Geo, P_Campos_Cadena )
            '---------------------------------------------------------------------------------------------------------------------------

            'Agregamos los vacios:
            Sel = New cSelect_(acom.BaseDatos, "SELECT CATALOGFORMULARIODESIGNER FROM " & acom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA _
                               & " WHERE CATALOGFORMULARIODESIGNER NOT IN " _
                               & "(SELECT CATALOGFORMULARIODESIGNER FROM " & acom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXATAB & " )")
            While Not Sel.EOF
                Dim Clave As String = Sel.Campo("catalogformulariodesigner").ToString.ToLower.Trim().Replace(" ", String.Empty)
                If Lista.Contains(Clave) Then
                    Dim Formu As cEsquemaXMLGenerador_Formulario_XML3 = DirectCast(Lista.Item(Clave), cEsquemaXMLGenerador_Formulario_XML3)
                    If Not TypeOf Formu Is cEsquemaXMLGenerador_Formulario_XML4 Then
                        Formu.CreateGenericTab(Sel)
                    End If
                End If
                Sel.MoveNext()
            End While
            Sel.Close()
            If GenerarTodo Then
                Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIODESIGNER, -1, "NOMBRE", -1, _
                                                    _Comunes.CDebugItem.eTipoCodigo.Temporal, "GenerarEsquemaXML_Formularios_XML4")
            Else
                Sel = acom.BaseDatos.Select_AllColumnsXId(acom.DataModel.CATALOGFORMULARIODESIGNER, -1, _
                                                          "NOMBRE", NBFormulario, _Comunes.cQueryGen.eTipoDato.String, -1, _
                                                          _Comunes.CDebugItem.eTipoCodigo.Temporal, "GenerarEsquemaXML_Formularios_XML4")
            End If
            While Not Sel.EOF
                Dim Clave As String = Sel.Campo("nombre").ToString.ToLower.Trim().Replace(" ", String.Empty)
                ' Composite field key 'form|field', for example 'altacliente|nif'. The field part
                ' is lowered and trimmed but keeps inner spaces, and the same shape is rebuilt for
                ' field properties and field calculations below.
                Dim ClaveCampoFinal As String = Clave & "|" & Sel.Campo("campo").ToString.ToLower.Trim
                If Lista.Contains(Clave) Then
                    Dim Formu As cEsquemaXMLGenerador_Formulario_XML3 = DirectCast(Lista.Item(Clave), cEsquemaXMLGenerador_Formulario_XML3)
                    ' Every matching row is loaded, but Campos keeps only the first generator
                    ' registered for a key.
                    Formu.LoadCampoXRow(Sel, ListaTiposDeDatos)
                    If Not Campos.Contains(ClaveCampoFinal) Then
                        Campos.Add(Formu, ClaveCampoFinal)
                    End If
                End If
                Sel.MoveNext()
            End While
            Sel.Close()
            ' Runs once all fields are loaded, because a field's child may appear in a later row.
            For Each gForm As cEsquemaXMLGenerador_Formulario In Lista
                If TypeOf gForm Is cEsquemaXMLGenerador_Formulario_XML4 Then
                    DirectCast(gForm, cEsquemaXMLGenerador_Formulario_XML4).RelaccionarCamposPadreHijo()
                End If
            Next

            '-- Carga las propiedades avanzadas de los campos: (Los asigna a Formu.pCampos)
            If GenerarTodo Then
                ' Field advanced properties come after LoadCampoXRow. A numeric widthcol_px value
                ' here replaces the ancho of 0 written while loading the field.
                Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIODESIGNER_PA, -1, String.Empty, -1, _
                                                    _Comunes.CDebugItem.eTipoCodigo.Temporal, "GenerarEsquemaXML_Formularios_XML4")
            Else
                Sel = acom.BaseDatos.Select_AllColumnsXId(acom.DataModel.CATALOGFORMULARIODESIGNER_PA, -1, _
                                                          "NOMBRE", NBFormulario, _Comunes.cQueryGen.eTipoDato.String, -1, _
                                                          _Comunes.CDebugItem.eTipoCodigo.Temporal, "GenerarEsquemaXML_Formularios_XML4")
            End If
            While Not Sel.EOF
                Dim propiedad As String = Sel.Campo("propiedad").ToString.ToLower.Trim
                Dim Clave As String = Sel.Campo("nombre").ToString.ToLower.Trim.Replace(" ", String.Empty) & "|" & Sel.Campo("campo").ToString.ToLower.Trim
                If Campos.Contains(Clave) Then
                    Dim Formu As cEsquemaXMLGenerador_Formulario_XML3 = DirectCast(Campos.Item(Clave), cEsquemaXMLGenerador_Formulario_XML3)
                    Formu.LoadCampo_PAXRow(Clave, Sel)
                End If
                Sel.MoveNext()
            End While
            Sel.Close()

            '----------- Las ED ---------
            If GenerarTodo Then
                ' Design elements are loaded after the data types, so LoadEdXRow can be given
                ' ListaTiposDeDatos.
                Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO, -1, "FORMULARIO", -1, _
                                                    _Comunes.CDebugItem.eTipoCodigo.Temporal, "GenerarEsquemaXML_Formularios_XML4")
            Else
                Sel = acom.BaseDatos.Select_AllColumnsXId(acom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO, -1, _
                                                          "FORMULARIO", NBFormulario, _Comunes.cQueryGen.eTipoDato.String, -1, _
                                                          _Comunes.CDebugItem.eTipoCodigo.Temporal, "GenerarEsquemaXML_Formularios_XML4")
            End If

            While Not Sel.EOF
                Dim Clave As String = Sel.Campo("formulario").ToString.ToLower.Trim.Replace(" ", String.Empty)
                ' Element ids are used as keys without a form prefix, so an id seen under two
                ' forms stays attached to the first. The calculation section compares form names
                ' against this mapping.
                Dim ClaveED As String = Sel.Campo("id").ToString
                If Lista.Contains(Clave) Then
                    Dim Formu As cEsquemaXMLGenerador_Formulario_XML3 = Lista.Item(Clave)
                    Formu.LoadEdXRow(Sel, ListaTiposDeDatos)
                    If Not Campos_ED.Contains(ClaveED) Then
                        Campos_ED.Add(Formu, ClaveED)
                    End If
                End If
                Sel.MoveNext()
            End While
            Sel.Close()

            'Sehan cargado las claves de los campos.
            ' Y las Cargamos en el objeto : 
            Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO_PA, -1, String.Empty, -1, _
                                                _Comunes.CDebugItem.eTipoCodigo.Temporal, "GenerarEsquemaXML_Formularios_XML4")
            While Not Sel.EOF
                Dim propiedad As String = Sel.Campo("propiedad").ToString.ToLower.Trim
                Dim ClaveED As String = Sel.Campo("edid").ToString
                If Campos_ED.Contains(ClaveED) Then
                    Dim Formu As cEsquemaXMLGenerador_Formulario_XML3 = DirectCast(Campos_ED.Item(ClaveED), cEsquemaXMLGenerador_Formulario_XML3)
                    Formu.LoadEd_PAXRow(ClaveED, Sel)
                End If
                Sel.MoveNext()
            End While
            Sel.Close()

            '---------------------------------------------------------------------------------------------------------------------------
            '---------- CALCULOS  (Los datos los asigna a las collections: TiposDeDatoP_Campos_Num, P_Campos_Geo, P_Campos_Cadena )
            '---------------------------------------------------------------------------------------------------------------------------
            If GenerarTodo Then
                Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIODESIGNERCALCULO, -1, "CATALOGFORMULARIODESIGNER", -1, _
                                                    _Comunes.CDebugItem.eTipoCodigo.Temporal, "GenerarEsquemaXML_Formularios_XML4")
            Else
                Sel = acom.BaseDatos.Select_AllColumnsXId(acom.DataModel.CATALOGFORMULARIODESIGNERCALCULO, -1, _
                                                          "CATALOGFORMULARIODESIGNER", NBFormulario, _Comunes.cQueryGen.eTipoDato.String, -1, _
                                                          _Comunes.CDebugItem.eTipoCodigo.Temporal, "GenerarEsquemaXML_Formularios_XML4")
            End If
            ' The CAMPO value picks the target by prefix. '_12' targets design element 12 and '^7'
            ' targets tab or block 7. A value equal to the form key targets the form itself, and
            ' anything else is a field, looked up as 'form|campo'.
            While Not Sel.EOF
                Dim ClaveFormulario As String = Sel.Campo("CATALOGFORMULARIODESIGNER").ToString.ToLower.Trim().Replace(" ", String.Empty)
                Dim ClaveCampoFinal As String = Sel.Campo("CAMPO").ToString.ToString.ToLower.Trim
                If ClaveCampoFinal.StartsWith("_") Then
                    ' Drops the leading marker, so '_12' gives '12'.
                    Dim ClaveED As String = ClaveCampoFinal.Substring(1, ClaveCampoFinal.Length - 1)
                    If Campos_ED.Contains(ClaveED) Then
                        Dim Ed As cEsquemaXMLGenerador_Formulario_XML3 = DirectCast(Campos_ED.Item(ClaveED), cEsquemaXMLGenerador_Formulario_XML3)
                        ' When the element id was first registered under a different form, the row
                        ' is not applied and a warning is appended instead.
                        If Ed.Nombre.ToLower.Trim.Replace(" ", String.Empty) <> ClaveFormulario Then
                            Ed.Warnings.Append(acom.GetWord("Se ha omitido un posible calculo repetido. ID=" & ClaveED, Nothing))
                        Else
                            Ed.LoadEd_calculosXRow(ClaveED, Sel)
                        End If
                    End If
                ElseIf ClaveCampoFinal.StartsWith("^") Then
                    'Cuando se define un atributo del elemento "tab" o "bloque", en este caso los calculos usan el ID del bloque o tab
                    Dim ClaveSol As String = ClaveCampoFinal.Substring(1, ClaveCampoFinal.Length - 1)
                    ' Tabs are checked before blocks, and both go through LoadSolapas_calculosXRow
                    ' on the owning generator.
                    If TodosLosElementosTipoTab.Contains(ClaveSol) Then
                        Dim GForm As cEsquemaXMLGenerador_Formulario_XML3 = TodosLosElementosTipoTab(ClaveSol)
                        GForm.LoadSolapas_calculosXRow(ClaveSol, Sel)
                    ElseIf TodosLosElementosTipoBloque.Contains(ClaveSol) Then
                        Dim GForm As cEsquemaXMLGenerador_Formulario_XML3 = TodosLosElementosTipoBloque(ClaveSol)
                        GForm.LoadSolapas_calculosXRow(ClaveSol, Sel)
                    End If
                ElseIf ClaveFormulario = ClaveCampoFinal Then  'Calculos para un tipo de dato?
                    If Lista.Contains(ClaveFormulario) Then
                        Dim Formu As cEsquemaXMLGenerador_Formulario_XML3 = DirectCast(Lista.Item(ClaveFormulario), cEsquemaXMLGenerador_Formulario_XML3)
                        Formu.LoadcalculosXRow(Sel)
                    End If
                Else  'calculos para el campo.
                    Dim ClaveCampo As String = ClaveFormulario & "|" & ClaveCampoFinal
                    If Campos.Contains(ClaveCampo) Then
                        Dim Formu As cEsquemaXMLGenerador_Formulario_XML3 = DirectCast(Campos.Item(ClaveCampo), cEsquemaXMLGenerador_Formulario_XML3)
                        Formu.LoadCampos_calculosXRow(ClaveCampo, Sel)
                    End If
                End If
                Sel.MoveNext()
            End While
            Sel.Close()

            ' Final per-form pass, run only after all rows are loaded. For XML4 instances the last
            ' two calls are empty overrides.
            For Each gForm As cEsquemaXMLGenerador_Formulario_XML3 In Lista
                gForm.AsignarElementosABloques2()  '(Asigna los Elementos a los bloques y pone _NColElementos. Crea los XML)
                gForm.TratamientoDeCamposOcultos()
                gForm.CalcularCienXCien(Lista)
                gForm.CalcularNColElementos()
            Next

            Return Lista
        Catch ex As Exception
            ' Closes the cursor that was open when the error occurred. A failure while closing is
            ' ignored, so the original error is the one reported.
            If Sel IsNot Nothing Then
                Try
                    Sel.Close()
                Catch
                End Try
            End If
            Call cClaseBase.TrataErrorSTATIC(ex, acom, "GenerarEsquemaXML_Formularios_XML3", False)
            ' Callers can tell an error (Nothing) from no matching forms (an empty Collection).
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads tabs and blocks directly from CATALOGFORMULARIOTAB, optionally filtered by form.
    ''' Ordering by form, RORDEN and PADRE feeds LoadTabXRow each form's rows in designer order.
    ''' </summary>
    Public Shared Function TodosLosBloquesYTabs_XML4(ByVal aCom As cComunArea, ByVal NBFormulario As String) As _Comunes.cSelect_
        Dim aQ As _Comunes.cQueryGen = aCom.BaseDatos.NewQueryGenerator
        aQ.Table = aCom.DataModel.CATALOGFORMULARIOTAB
        If cUtilCadena.IsNotNull(NBFormulario) Then
            ' The lower-cased column is compared with the lower-cased, trimmed name.
            aQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("RFORMULARIO"), _
                                                                  cQueryGen.eTipoCond.Equal, _
                                                                  aQ.AddParam(New cQueryGen.cParam("PN", NBFormulario.ToLower.Trim(), _
                                                                                                   _Comunes.cQueryGen.eTipoDato.String))))
        End If
        aQ.OrderBy = cQueryGen._Str2ListOfColumns("RFORMULARIO,RORDEN,PADRE")
        aQ.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.Temporal
        aQ.DbgInfo = "cEsquemaXMLGenerador_Formulario_XML4|TodosLosBloquesYTabs_XML4"
        Return aQ.Build_And_Execute_Select
    End Function

    ''' <summary>
    ''' Variant for schemas without RFORMULARIO, where ordering, column and parent data come from
    ''' the join with CATALOGFORMULARIODESIGNERTABLAANEXATAB. The form filter compares the designer
    ''' column with NBFormulario as given, without lower-casing or trimming, and rows are ordered by
    ''' type, then join order.
    ''' </summary>
    Public Shared Function TodosLosBloquesYTabs_XML4_OLD(ByVal aCom As cComunArea, ByVal NBFormulario As String) As _Comunes.cSelect_
        Dim aQ As _Comunes.cQueryGen = aCom.BaseDatos.NewQueryGenerator
        aQ.Table = aCom.DataModel.CATALOGFORMULARIOTAB
        aQ.AliasAs = "CFT"
        aQ.Columnas = cQueryGen._Str2ListOfColumns("CFT.ID,CFT.TITULO,CFT.CSSCLASS,CFT.TIPO,CFDTAT.ORDEN,CFDTAT.NCOL,CFDTAT.PRIMEROENLINEA,CFDTAT.PADRE,CFDTAT.CATALOGFORMULARIODESIGNER ")
        Dim aJoin1 As New cQueryGen.cJoin("CFDTAT", aCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXATAB, cQueryGen.eTipoJoin.Inner)
        aJoin1.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CFDTAT.CATALOGFORMULARIOTAB=CFT.ID"))
        aQ.Joins.Add(aJoin1)
        If cUtilCadena.IsNotNull(NBFormulario) Then
            aQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CFDTAT.CATALOGFORMULARIODESIGNER", cQueryGen.eTipoCond.Equal, aQ.AddParam(New cQueryGen.cParam("PN", NBFormulario, _Comunes.cQueryGen.eTipoDato.String))))
        End If
        aQ.OrderBy = cQueryGen._Str2ListOfColumns("CFT.TIPO,CFDTAT.ORDEN")
        aQ.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.Temporal
        aQ.DbgInfo = "cEsquemaXMLGenerador_Formulario_XML4|TodosLosBloquesYTabs_XML4"
        Return aQ.Build_And_Execute_Select
    End Function

    Public Shared Function TodosLosCampos_XML4(ByVal aCom As cComunArea, ByVal NBFormulario As String) As _Comunes.cSelect_
        Dim aQ As _Comunes.cQueryGen = aCom.BaseDatos.NewQueryGenerator
        aQ.Table = aCom.DataModel.CATALOGFORMULARIOTAB
        aQ.AliasAs = "CFT"
        aQ.Columnas = cQueryGen._Str2ListOfColumns("CFT.ID,CFT.TITULO,CFT.CSSCLASS,CFT.TIPO,CFDTAT.ORDEN,CFDTAT.NCOL,CFDTAT.PRIMEROENLINEA,CFDTAT.PADRE,CFDTAT.CATALOGFORMULARIODESIGNER ")
        Dim aJoin1 As New cQueryGen.cJoin("CFDTAT", aCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXATAB, cQueryGen.eTipoJoin.Inner)
        aJoin1.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CFDTAT.CATALOGFORMULARIOTAB=CFT.ID"))
        aQ.Joins.Add(aJoin1)
        If cUtilCadena.IsNotNull(NBFormulario) Then
            aQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CFDTAT.CATALOGFORMULARIODESIGNER", cQueryGen.eTipoCond.Equal, aQ.AddParam(New cQueryGen.cParam("PN", NBFormulario, _Comunes.cQueryGen.eTipoDato.String))))
        End If
        aQ.OrderBy = cQueryGen._Str2ListOfColumns("CFT.TIPO,CFDTAT.ORDEN")
        aQ.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.Temporal
        aQ.DbgInfo = "cEsquemaXMLGenerador_Formulario_XML4|TodosLosBloquesYTabs_XML4"
        Return aQ.Build_And_Execute_Select
    End Function

    Public Overrides Sub LoadTabXRow(ByRef Sel As _Comunes.cSelect_)
        Try
            Dim nodo As XmlElement = Nothing
            ' A missing TIPO column is read as a tab.
            Dim tipo As Integer = CInt(Sel.CampoNumSiExiste("TIPO", eTipoBloque.Tab))
            If tipo = eTipoBloque.Tab Then
                nodo = pDoc.CreateElement("tab")
            Else
                nodo = pDoc.CreateElement("bloque")
            End If
            ' The node joins the form node right away; GenerarNodosXML later moves the container's
            ' elements inside it.
            pNodoFormulario.AppendChild(nodo)
            Dim ID As String = Sel.CampoSiExiste("id", String.Empty).ToString.Trim
            nodo.SetAttribute("catalogformulariodesigner", pNombre)
            nodo.SetAttribute("id", ID)
            Dim orden As Integer = Sel.CampoNumSiExiste("RORDEN", 0)
            nodo.SetAttribute("orden", orden)
            nodo.SetAttribute("titulo", Sel.CampoSiExiste("TITULO", Nothing).ToString)
            nodo.SetAttribute("cssclass", Sel.CampoSiExiste("CSSCLASS", Nothing).ToString)
            ' -1 stands for a missing NCOL or PRIMEROENLINEA.
            Dim NCol As Integer = CInt(Sel.CampoNumSiExiste("NCOL", -1))
            Dim PrimeroEnLinea As Integer = CInt(Sel.CampoNumSiExiste("PRIMEROENLINEA", -1))
            ' Only blocks carry ncol and primeroenlinea. The value is reduced to 0 or 1, so -1
            ' (missing) and 0 give 0, while 2 gives 1.
            If tipo <> eTipoBloque.Tab Then
                nodo.SetAttribute("ncol", NCol.ToString)
                'Notas: PRIMEROENLINEA>0, MI: NO ESTOY SEGURO DE ESTO, antes estaba: PRIMEROENLINEA=2  (Siemore que se ponga Na En Linea
                nodo.SetAttribute("primeroenlinea", IIf(PrimeroEnLinea <= 0, 0, 1).ToString)
            End If
            '--- El padre y el visible
            Dim Padre As String = String.Empty
            ' Only blocks get a parent. Tabs get an empty one, which later makes every tab a
            ' top-level container.
            If tipo = eTipoBloque.Bloque Then 'Marco
                Padre = Sel.CampoSiExiste("PADRE", String.Empty).ToString
                nodo.SetAttribute("padre", Padre)
                nodo.SetAttribute("visible", 1)
                '--- Lo incorporo si es un Bloque.
                If Not pBloquesXTab.Contains(ID) Then
                    pBloquesXTab.Add(nodo, ID)
                End If
                If Not pBloques.Contains(ID) Then
                    pBloques.Add(nodo, ID)
                End If
            Else
                Padre = String.Empty
                If Not pSolapas.Contains(ID) Then
                    pSolapas.Add(nodo, ID)
                End If
            End If
            '------------------------------------
            If Not TodosLosElementosTipoBloqueOTab.Contains(ID) Then
                ' Registers the container with its order and raw parent id; OrganizarBloquesYTabs
                ' later resolves that id to a parent object.
                Dim aBlq As New cBloqueInfo4(ID, String.Empty, Me, nodo, Nothing, NCol, PrimeroEnLinea, orden, Padre)
                TodosLosElementosTipoBloqueOTab.Add(aBlq, ID)
            End If
        Catch ex As Exception
            TrataError(ex, "LoadXRow. (formulario:" & pId & ")", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a 'pa' property node to a block's XML element. Ids not found in pBloquesXTab, which
    ''' holds only blocks, are ignored. The node id joins the block id and the lowered property
    ''' name, for example '7|cssclass'.
    ''' </summary>
    Public Overridable Sub LoadBloques_PAXRow(ByVal aIdSolapa As String, ByRef Sel As _Comunes.cSelect_)
        Try
            If Not pBloquesXTab.Contains(aIdSolapa) Then Exit Sub
            Dim nodo As XmlElement = pDoc.CreateElement("pa")
            DirectCast(pBloquesXTab(aIdSolapa), XmlElement).AppendChild(nodo)
            Dim propiedad As String = Sel.CampoSiExiste("propiedad", Nothing).ToString.ToLower.Trim
            nodo.SetAttribute("id", aIdSolapa & "|" & propiedad)
            nodo.SetAttribute("padreid", aIdSolapa)
            nodo.SetAttribute("nombre", propiedad)
            nodo.SetAttribute("valor", Sel.CampoSiExiste("valor", Nothing).ToString)
            nodo.SetAttribute("sql", Sel.CampoSiExiste("sql", Nothing).ToString)
        Catch ex As Exception
            TrataError(ex, "LoadSolapas_PAXRow (formulario:" & pId & ")", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Empty, so calling this on an XML4 form adds no generic tab; the shared loader also skips
    ''' XML4 instances before calling it.
    ''' </summary>
    Public Overrides Sub CreateGenericTab(ByRef Sel As _Comunes.cSelect_)
        ' NO VA
    End Sub

    ''' <summary>
    ''' Builds the container tree from the raw parent ids. A container with no parent id becomes a
    ''' top-level entry. Otherwise it is linked to its parent both ways and inserted into the
    ''' parent's ordered elements, so its node is later nested inside the parent's. A container
    ''' naming itself as parent, or naming an id that is not loaded, stays unlinked.
    ''' </summary>
    Public Overridable Sub OrganizarBloquesYTabs()
        For Each bloque As cBloqueInfo4 In TodosLosElementosTipoBloqueOTab
            If cUtilCadena.IsNull(bloque.IdBloqueOTabContenedor) Then
                If Not TodosLosElementosPrincipales.Contains(bloque.Id) Then
                    TodosLosElementosPrincipales.Add(bloque, bloque.Id)
                End If
            Else
                If bloque.Id <> bloque.IdBloqueOTabContenedor Then
                    If TodosLosElementosTipoBloqueOTab.Contains(bloque.IdBloqueOTabContenedor) Then
                        Dim BlqPadre As cBloqueInfo4 = TodosLosElementosTipoBloqueOTab(bloque.IdBloqueOTabContenedor)
                        bloque.BloquePadre = BlqPadre
                        ' Prevents the same child from being linked twice if this runs more than
                        ' once.
                        If Not BlqPadre.BloquesHijos.Contains(bloque) Then
                            BlqPadre.BloquesHijos.Add(bloque)
                            BlqPadre.AddElementoYOrdenar(bloque)
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' After the XML3 field load, re-reads the row to put responsive layout data on the field's
    ''' node: order, ncol and primeroenlinea upper-cased as given, a fixed ancho of 0, and the
    ''' RHEIGHT height. The field is attached to the container named in BLOQUE, which must already
    ''' be registered by LoadTabXRow.
    ''' </summary>
    Public Overrides Sub LoadCampoXRow(ByRef Sel As _Comunes.cSelect_, ByVal Tipos As Collection)
        MyBase.LoadCampoXRow(Sel, Tipos)
        ' Same 'form|field' key shape the shared loader uses for Campos.
        Dim ClaveFinal As String = Sel.Campo("NOMBRE").ToString.ToLower.Trim.Replace(" ", String.Empty) & "|" & Sel.Campo("CAMPO").ToString.ToLower.Trim
        If pCamposInfo.Contains(ClaveFinal) Then
            Dim CampoInfo As cCampoInfo = pCamposInfo(ClaveFinal)
            ' Fields whose base load produced no node get neither the layout attributes nor a
            ' container.
            If Not CampoInfo.NodoBloque Is Nothing Then
                CampoInfo.Orden = CInt(Sel.CampoNumSiExiste("RORDEN", 0))
                CampoInfo.NodoBloque.SetAttribute("ncol", Sel.CampoSiExiste("NCOL", String.Empty).ToString.ToUpper)
                CampoInfo.NodoBloque.SetAttribute("primeroenlinea", Sel.CampoSiExiste("PRIMEROENLINEA", String.Empty).ToString.ToUpper)
                'NOTA: En XML4, .ancho no se usa y puede llegar a ser utilizado con valores en char sin pasar a px.
                'Por tanto se dejará fijo 0 y el diseño que pondra display block en m responsive
                Dim alto As Integer = CInt(Sel.CampoNum("RHEIGHT", 0))
                CampoInfo.NodoBloque.SetAttribute("ancho", "0")
                CampoInfo.NodoBloque.SetAttribute("alto", alto)
                ' IdTab comes from BLOQUE, so a field can sit in either a tab or a block.
                CampoInfo.IdTab = Sel.CampoSiExiste("BLOQUE", String.Empty).ToString
                If cUtilCadena.IsNotNull(CampoInfo.IdTab) Then
                    RelaccionarCampoYTab(ClaveFinal, CampoInfo.IdTab)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the XML3 handling first, then lets a numeric widthcol_px property set the field
    ''' node's ancho. For example, '120' sets ancho to 120, while 'auto' leaves the 0 written by
    ''' LoadCampoXRow.
    ''' </summary>
    Public Overrides Sub LoadCampo_PAXRow(ByVal aIdCampo As String, ByRef Sel As _Comunes.cSelect_)
        Try
            MyBase.LoadCampo_PAXRow(aIdCampo, Sel)
            Dim propiedad As String = Sel.CampoSiExiste("propiedad", Nothing).ToString.ToLower.Trim
            If Sel.CampoSiExiste("propiedad", Nothing).ToString.ToLower.Trim = "widthcol_px" Then
                Dim valor As String = Sel.CampoSiExiste("valor", Nothing).ToString
                If IsNumeric(valor) Then
                    DirectCast(pCampos(aIdCampo), XmlElement).SetAttribute("ancho", valor)
                End If
            End If
        Catch ex As Exception
            TrataError(ex, "LoadSolapas_PAXRow (formulario:" & pId & ")", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an 'elementodiseno' node for one design element row. Non-empty cssclass, msjayuda and
    ''' msjconfirm values become 'pa' child nodes. The element is registered in pEds and pEDInfo
    ''' under its id, keeping the first row for an id, and it widens the form's absolute extents.
    ''' </summary>
    Public Overrides Sub LoadEdXRow(ByRef Sel As _Comunes.cSelect_, ByVal Tipos As Collection)
        Try
            Dim formulario As String = Sel.Campo("FORMULARIO").ToString
            Dim ED As String = Sel.Campo("ID").ToString
            ' Created detached; it enters the tree only when its container appends it.
            Dim nodo As XmlElement = pDoc.CreateElement("elementodiseno")
            Dim idtipoED As String = Sel.CampoSiExiste("catalogelementodiseno", String.Empty).ToString
            Dim catalogformulariotab As String = Sel.Campo("CatalogFormularioTab").ToString
            Dim bloque As String = Sel.Campo("BLOQUE").ToString
            Dim NCol As Integer = CInt(Sel.CampoNumSiExiste("NCOL", -1))
            Dim PrimeroEnLinea As Integer = CInt(Sel.CampoNumSiExiste("PRIMEROENLINEA", -1))
            Dim obj_ed As New cCatalogFormularioElementoDiseno(MiCom)
            obj_ed.LoadXRow(Sel, pResponsive)

            nodo.SetAttribute("id", ED)
            Dim Titulo As String = Sel.CampoSiExiste("TITULO", String.Empty).ToString
            nodo.SetAttribute("titulo", Titulo)
            nodo.SetAttribute("catalogelementodiseno", idtipoED)

            ' With UDsPlan2Pixels at 15, a width of 300 gives ancho 20. CInt rounds, so 307
            ' (20.47) also gives 20.
            Dim ancho As Integer = CInt(Sel.CampoNum("width", 0) / UDsPlan2Pixels)
            Dim alto As Integer = CInt(Sel.CampoNum("RHEIGHT", 0))
            nodo.SetAttribute("ancho", ancho)
            nodo.SetAttribute("alto", alto)

            Dim ocssclass As String = Sel.CampoSiExiste("cssclass", Nothing).ToString
            Dim omsjayuda As String = Sel.CampoSiExiste("msjayuda", Nothing).ToString
            Dim omsjconfirm As String = Sel.CampoSiExiste("msjconfirm", Nothing).ToString

            If Not cUtilCadena.IsNull(ocssclass) Then
                Dim nodoPA As XmlElement = pDoc.CreateElement("pa")
                nodo.AppendChild(nodoPA)
                nodoPA.SetAttribute("padreid", ED)
                nodoPA.SetAttribute("nombre", "cssclass")
                nodoPA.SetAttribute("valor", ocssclass)
            End If
            If Not cUtilCadena.IsNull(omsjayuda) Then
                Dim nodoPA As XmlElement = pDoc.CreateElement("pa")
                nodo.AppendChild(nodoPA)
                nodoPA.SetAttribute("padreid", ED)
                nodoPA.SetAttribute("nombre", "msjayuda")
                nodoPA.SetAttribute("valor", omsjayuda)
            End If
            If Not cUtilCadena.IsNull(omsjconfirm) Then
                Dim nodoPA As XmlElement = pDoc.CreateElement("pa")
                nodo.AppendChild(nodoPA)
                nodoPA.SetAttribute("padreid", ED)
                nodoPA.SetAttribute("nombre", "msjconfirm")
                nodoPA.SetAttribute("valor", omsjconfirm)
            End If
            ' Type '3' elements get an image source named after the element id, for example
            ' 'ed12.png' for id 12.
            If idtipoED = "3" Then
                nodo.SetAttribute("src", "ed" & ED & ".png")
            End If
            If Not pEds.Contains(ED) Then
                pEds.Add(nodo, ED)
            End If

            '--- Agregamos al final el campo a su BLOQUE.
            Dim aEDInfo As New cEDInfo(ED, bloque, Me, nodo, obj_ed, NCol, PrimeroEnLinea)
            If Not pEDInfo.Contains(ED) Then
                'Al igual que en la pantalla de edicion, ponemos todos los campos
                'a los mismos niveles de order, to dos los 1, todos los 2, etc.
                ' 16/01/2014, En la pantalla si se puede poner el orden (order y norder),
                ' en al edicion si se puede cambiar las relaciones padre hijo.
                ' 17/01/2014, Las ED responsive, necesitan un orden, se gestiona con el order=no_order.
                pEDInfo.Add(aEDInfo, ED)
            End If

            'Vamos a calcular las posiciones menor y mayor.
            'Top, Height, Left, Width
            Dim TopHeightMaximo = obj_ed.Top + obj_ed.HeightPA
            Dim LeftWithMaximo = obj_ed.Left + obj_ed.Width
            'Estos valores son la posicón máxima que abarcan los elementos.
            If AltoEnPosicionesAbsolutas < TopHeightMaximo Then AltoEnPosicionesAbsolutas = TopHeightMaximo
            If AnchoEnPosicionesAbsolutas < LeftWithMaximo Then AnchoEnPosicionesAbsolutas = LeftWithMaximo

            ' Orden decides where AddElementoYOrdenar places the element inside its container.
            aEDInfo.Orden = CInt(Sel.CampoNumSiExiste("RORDEN", 0))
            aEDInfo.NodoBloque.SetAttribute("ncol", Sel.CampoSiExiste("NCOL", String.Empty).ToString.ToUpper)
            aEDInfo.NodoBloque.SetAttribute("primeroenlinea", Sel.CampoSiExiste("PRIMEROENLINEA", String.Empty).ToString.ToUpper)
        Catch ex As Exception
            TrataError(ex, "LoadEdXRow. (formulario:" & pId & ")", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Relaciona los campos segun la relacion padre hijo definida para estos.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RelaccionarCamposPadreHijo()
        ' Holds the current field so the error message can name it.
        Dim idCampo As String = String.Empty
        Try
            For Each de_campo As cCampoInfo In pCamposInfo
                idCampo = de_campo.Id
                ' A field that names a child field is linked to it both ways, and its node is
                ' moved inside the child's node. The child key is this form's Id plus the lowered,
                ' trimmed name, for example 'altacliente|direccion'. Unknown names are ignored.
                If cUtilCadena.IsNotNull(de_campo.IdCampoHijo) Then
                    Dim claveCampoHijo As String = Id & "|" & de_campo.IdCampoHijo.ToLower.Trim
                    If pCamposInfo.Contains(claveCampoHijo) Then
                        Dim obj_campo_hijo As cCampoInfo = pCamposInfo(claveCampoHijo)
                        de_campo.CampoHijo = obj_campo_hijo
                        obj_campo_hijo.CampoPadre = de_campo
                        obj_campo_hijo.NodoBloque.AppendChild(de_campo.NodoBloque)
                    End If
                End If
            Next
        Catch ex As Exception
            TrataError(ex, "RelaccionarCamposPadreHijo." & "(Error tratando el campo:" & idCampo & ")", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Links a field to its tab or block only once: the first container assigned wins, and later
    ''' calls leave it unchanged. Unknown field or container ids return without effect.
    ''' </summary>
    Public Overrides Sub RelaccionarCampoYTab(ByVal aIdCampo As String, ByVal aIdTabOBloque As String)
        Try
            If Not pCamposInfo.Contains(aIdCampo) Then Exit Sub
            If Not TodosLosElementosTipoBloqueOTab.Contains(aIdTabOBloque) Then Exit Sub
            Dim campo As cCampoInfo = pCamposInfo(aIdCampo)
            Dim bloque As cBloqueInfo4 = TodosLosElementosTipoBloqueOTab(aIdTabOBloque)
            If campo.BloquePadre Is Nothing Then
                campo.BloquePadre = bloque
                campo.IdTab = bloque.Id
            End If
        Catch ex As Exception
            TrataError(ex, "RelaccionarCampoYTab. (formulario:" & pId & ")", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Places every field and design element in its container, then appends each container's
    ''' ordered nodes to its XML element. Fields with no child link and no IdTab are collected in
    ''' pCamposSinTabAsignado instead.
    ''' </summary>
    Public Overrides Sub AsignarElementosABloques2()
        Try
            ' Reset on each call, so repeated runs add no duplicate keys.
            pCamposSinTabAsignado = New Collection
            '--------------------------------------------------------------------------------------------------
            For Each t As cBloqueInfo4 In TodosLosElementosTipoBloqueOTab

                'Se ponen los campos tanto si están en un Bloque como en una Tab.
                For Each c As cCampoInfo In pCamposInfo
                    If c.IdBloqueOTabContenedor = t.Id Then
                        ' Entered through t, which first tries its child blocks. The call happens
                        ' only when t is the field's own container.
                        t.AddCampo(c.Id, c, pCampos(c.Id), Nothing)
                    End If
                Next
                For Each p As cEDInfo In pEDInfo

                    If p.IdBloqueOTabContenedor = t.Id Or cUtilCadena.IsNull(p.IdBloqueOTabContenedor) Then
                        t.AddED(p.Id, p, DirectCast(pEds.Item(p.Id), XmlElement), Nothing)
                    End If
                Next p

                ' Runs for every container, nested ones included. Because AppendChild moves a node
                ' already in the document, repeating it still leaves each node under its
                ' container.
                t.GenerarNodosXML()
            Next t
            '--------------------------------------------------------------------------------------------------
            'Los campos sin tab asignada no están en ninguna tab del formulario y por ello no se muestran.
            '--------------------------------------------------------------------------------------------------
            For Each Campo As cCampoInfo In pCamposInfo
                ' A field with a CampoHijo already sits inside that child's node, so only unlinked
                ' fields without a tab are collected.
                If Campo.CampoHijo Is Nothing AndAlso cUtilCadena.IsNull(Campo.IdTab) Then
                    pCamposSinTabAsignado.Add(Campo.NodoBloque, Campo.Id)
                End If
            Next
        Catch ex As Exception
            TrataError(ex, "AsignarElementosABloques2 (formulario:" & pId & ")", "", False)
        End Try
    End Sub

    Public Overrides Sub CalcularCienXCien(ByVal ListaFormularios As Collection)
        'XML4 Responsive no usa CienXCien.
    End Sub

    Public Overrides Sub CalcularNColElementos()
        'XML4 Responsive no usa CalcularNColElementos.
    End Sub

    ''' <summary>
    ''' Container for a tab or block that also keeps its raw parent id and order. It inserts fields,
    ''' elements and child containers in Orden order.
    ''' </summary>
    Public Class cBloqueInfo4
        Inherits cEsquemaXMLGenerador_Formulario_XML3.cBloqueInfo

        ''' <summary>
        ''' Raw parent id from the PADRE column; empty for tabs and top-level blocks.
        ''' </summary>
        Public pAuxIdTabOBloqueContenedor As String = String.Empty

        Public Sub New(ByVal aId As String, ByVal aIdTab As String, ByVal aGDoc As cEsquemaXMLGenerador_Formulario_XML3, _
                       ByVal aNodo As XmlElement, ByVal aEDLogo As cCatalogFormularioElementoDiseno, _
                       ByVal aNcol As Integer, ByVal aPrimeroEnLinea As Integer, _
                       ByVal aOrden As Integer, ByVal aIdTabOBloqueContenedor As String)
            MyBase.New(aId, aIdTab, aGDoc, aNodo, aEDLogo, aNcol, aPrimeroEnLinea)
            Orden = aOrden
            pAuxIdTabOBloqueContenedor = aIdTabOBloqueContenedor
        End Sub

        ''' <summary>
        ''' Returns the raw PADRE id until OrganizarBloquesYTabs links a parent, and the base value
        ''' after that.
        ''' </summary>
        Public Overrides ReadOnly Property IdBloqueOTabContenedor() As String
            Get
                If BloquePadre Is Nothing Then
                    Return pAuxIdTabOBloqueContenedor
                Else
                    Return MyBase.IdBloqueOTabContenedor
                End If
            End Get
        End Property

        ''' <summary>
        ''' Searches depth-first: child blocks are tried before this one, and the call returns True
        ''' as soon as any block in the subtree takes the field. controlRecursividad records each
        ''' visited id, so a cycle in the parent links, or a block reachable twice, is visited once
        ''' and then returns False.
        ''' </summary>
        Public Overrides Function AddCampo(ByVal aIdCampo As String, ByVal aCampo As cEsquemaXMLGenerador_Formulario_XML3.cCampoInfo, ByVal aNodo As System.Xml.XmlElement, ByVal controlRecursividad As System.Collections.Generic.List(Of String)) As Boolean
            If controlRecursividad Is Nothing Then
                controlRecursividad = New List(Of String)
            End If
            If controlRecursividad.Contains(Me.Id) Then
                Return False
            Else
                controlRecursividad.Add(Me.Id)
            End If
            'Bucle Recursivo para los bloques que son hijos de este.
            For Each b As cBloqueInfo In BloquesHijos
                If b.AddCampo(aIdCampo, aCampo, aNodo, controlRecursividad) Then
                    Return True
                End If
            Next
            If Me.Id = aCampo.IdBloqueOTabContenedor Then
                Me.AddElementoYOrdenar(aCampo)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Same depth-first search and visited-id guard as AddCampo, for design elements.
        ''' </summary>
        Public Overrides Function AddED(ByVal aIdEd As String, ByVal aEd As cEsquemaXMLGenerador_Formulario_XML3.cEDInfo, ByVal aNodo As System.Xml.XmlElement, ByVal controlRecursividad As System.Collections.Generic.List(Of String)) As Boolean
            If controlRecursividad Is Nothing Then
                controlRecursividad = New List(Of String)
            End If
            If controlRecursividad.Contains(Me.Id) Then
                Return False
            Else
                controlRecursividad.Add(Me.Id)
            End If
            'Bucle Recursivo para los bloques que son hijos de este.
            For Each b As cBloqueInfo In BloquesHijos
                If b.AddED(aIdEd, aEd, aNodo, controlRecursividad) Then
                    Return True
                End If
            Next
            If Me.Id = aEd.IdBloqueOTabContenedor Then
                Me.AddElementoYOrdenar(aEd)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Inserts before the first element whose Orden is greater than or equal to the new one,
        ''' and appends otherwise. With orders 10, 20, 30, a new 20 lands at position 2, ahead of
        ''' the existing 20, while a new 40 goes last.
        ''' </summary>
        Public Overrides Sub AddElementoYOrdenar(ByVal Nuevo As cEsquemaXMLGenerador_Formulario_XML3.cElementInfo)
            Dim Contador As Integer = 0
            For Each c As cEsquemaXMLGenerador_Formulario_XML3.cElementInfo In pElementosOrdenados
                Contador += 1
                If Nuevo.Orden <= c.Orden Then 'Pongo <= en vez de < porque  cuando hay dos campos ocultos con mismo Orden, cogia el siguiente nuevo en vez de seguir el orden de creación
                    ' Collection positions are 1-based, so Before:=Contador puts the new element
                    ' just ahead of c.
                    pElementosOrdenados.Add(Nuevo, , Contador)
                    Exit Sub
                End If
            Next
            pElementosOrdenados.Add(Nuevo)
        End Sub

        ''' <summary>
        ''' Appends the nodes of the ordered elements, child containers included, to this
        ''' container's node, then recurses so each child does the same.
        ''' </summary>
        Public Overrides Sub GenerarNodosXML()
            '----------- Elementos del bloque ----------------------------------------------------------------------
            For Each aElm As cEsquemaXMLGenerador_Formulario_XML3.cElementInfo In pElementosOrdenados
                NodoBloque.AppendChild(aElm.NodoBloque)
            Next

            '----------- Bloques hijos ----------------------------------------------------------------------
            For Each e As cBloqueInfo In BloquesHijos
                e.GenerarNodosXML()
            Next
        End Sub

        ''' <summary>
        ''' Keeps the base rule unchanged.
        ''' </summary>
        Public Overrides Sub Poner_PrimeroEnLinea()
            MyBase.Poner_PrimeroEnLinea()
        End Sub
    End Class


End Class
