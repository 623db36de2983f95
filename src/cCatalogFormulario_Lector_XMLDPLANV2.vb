' Loads a form definition from XML into a cCatalogFormulario in stages, and rewrites a loaded
' form's layout rows in the database for a responsive layout. Loading runs from CargarFormulario
' to CargarFormularioXXmlDocument, then basic data (state Fase2), then structure (Fase3), then
' record data. EstadoDecarga and the stored MiXML text are shared between these stages, so
' structure can be loaded later from the saved text. Structure loading walks the form node
' recursively through tabs, blocks, design elements and fields, and registers each one in the
' form's keyed collections. It then links fields whose calculations refer to each other.
' ConvertirAResponsive runs in one transaction and writes tab and block rows before the fields and
' design elements that point to them.
Imports _Comunes

<Serializable()> _
Public Class cCatalogFormulario_Lector_XMLDPLANV2
    Inherits cCatalogFormulario_Lector_XML_V1
    Public Sub New(ByVal aFormulario As cCatalogFormulario)
        MyBase.New(aFormulario)
    End Sub
    Public Overrides Function CargarEstructuraFormulario(Optional ByVal SoyFormularioCondicional As Boolean = False, Optional ByRef aXmlForm As System.Xml.XmlNode = Nothing) As Boolean
        Return CargarEstructuraFormulario_XMLDPLANV2(SoyFormularioCondicional, aXmlForm)
    End Function
    ''' <summary>
    ''' Finds the XML document for the form and hands it to CargarFormularioXXmlDocument. Every
    ''' early Exit Function returns False, the Boolean default.
    ''' </summary>
    Public Overrides Function CargarFormulario(ByVal aNombre As String, ByVal aEsquemaXML As cSys_EsquemaXMLBase, ByVal CargarEstructura As Boolean, ByVal CargarDatos As Boolean, ByVal aIdRegistroDatos As String, ByVal aIdRegistroDatosPadre As String, ByVal ActualizarFormulariocondicional As Boolean) As Boolean
        Try
            Dim AuxXmlDoc As System.Xml.XmlDocument = Nothing
            ' The name is lower-cased and trimmed before lookup, so "Pedido " and "pedido" load
            ' the same definition.
            aNombre = aNombre.ToLower.Trim
            If aEsquemaXML Is Nothing Then
                ' With no schema argument, the component's own schema is used; if that is also
                ' missing, nothing is loaded.
                If Not Me.MiCom.MiEsquemaXML Is Nothing Then
                    AuxXmlDoc = Me.MiCom.MiEsquemaXML.Cargar_EsquemaXML_Formulario(aNombre)
                Else
                    Exit Function
                End If
            Else
                ' A passed schema is recorded on the form before loading, so later stages read
                ' from the same schema.
                If Not Me.MiFormulario Is Nothing Then
                    Me.MiFormulario.MiEsquemaXML = aEsquemaXML
                End If
                ' In Desarrollo mode the XML is read from the schema's folder path instead of
                ' through the schema loader.
                If aEsquemaXML.Desarrollo Then
                    AuxXmlDoc = ObtenerElXMLDeRuta(aNombre, aEsquemaXML.RutaUbicacion_FullPath)
                Else
                    AuxXmlDoc = aEsquemaXML.Cargar_EsquemaXML_Formulario(aNombre)
                End If
            End If
            If AuxXmlDoc Is Nothing Then Exit Function
            Return Me.CargarFormularioXXmlDocument(AuxXmlDoc, CargarEstructura, CargarDatos, aIdRegistroDatos, aIdRegistroDatosPadre, ActualizarFormulariocondicional)
        Catch ex As Exception
            Call TrataError(ex, "CargarFormulario")
            Return False
        End Try
    End Function
    Public Overrides Function CargarFormularioXXmlDocument(ByVal aXml As System.Xml.XmlDocument, ByVal CargarEstructura As Boolean, ByVal CargarDatos As Boolean, ByVal aIdRegistroDatos As String, ByVal aIdRegistroDatosPadre As String, ByVal ActualizarFormularioCondicional As Boolean) As Boolean
        Try
            If aXml Is Nothing Then Exit Function
            ' Only a first child named "form" is used. Otherwise the node becomes Nothing, and
            ' structure loading later re-parses MiXML, which holds the same document, so it ends
            ' with False.
            Dim XMLFromNode As System.Xml.XmlNode = aXml.ChildNodes(0)

            'Si el xml tiene desc de version quitarlo.
            If Not (XMLFromNode.Name.ToLower.Trim = "form") Then XMLFromNode = Nothing
            'Cargar Datos Generales del formulario.
            Call Me.CargarFormulario_DatosBasicos_XMLDPLANV2(XMLFromNode)
            'Cargar El Xml
            Me.MiFormulario.MiXML = aXml.InnerXml
            'Limpiar Diccionario para Formulario Cargable.
            Me.MiFormulario.DatosComparacion = Nothing

            ' From here a basics-only load (CargarEstructura False) returns True.
            Me.MiFormulario.EstadoDecarga = cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase2_CargaElemental
            CargarFormularioXXmlDocument = True
            If Not CargarEstructura Then Exit Function
            ' The function's result becomes the structure result, and later the data result, so
            ' the caller sees the last stage that ran.
            CargarFormularioXXmlDocument = CargarEstructuraFormulario_XMLDPLANV2(False, XMLFromNode)

            If Not CargarFormularioXXmlDocument Then Exit Function
            If Not CargarDatos Then Exit Function
            ' Record data is loaded only when an id is given; with a null id the structure result
            ' is returned.
            If cUtilCadena.IsNull(aIdRegistroDatos) Then Exit Function
            ' Both ids are set on the form before the data load, which reads them from the form.
            Me.MiFormulario.IdRegistroDatos = aIdRegistroDatos
            Me.MiFormulario.IdRegistroDatosPadre = aIdRegistroDatosPadre
            CargarFormularioXXmlDocument = MiFormulario.CargarDatosDelformularioXId(aIdRegistroDatos, False, False, False)
        Catch ex As Exception
            Call TrataError(ex, "CargarFormularioXXmlDocument")
            Return False
        End Try
    End Function
    'Cargar Datos Basicos
    Public Overridable Function CargarFormulario_DatosBasicos_XMLDPLANV2(ByRef aXMLForm As System.Xml.XmlNode) As Boolean
        Try
            ' The V1 basics run first; if they fail, ncol and calculations are not read and False
            ' is returned.
            If Not MyBase.CargarFormulario_DatosBasicos_XMLV1(aXMLForm) Then Exit Function

            'Cargar las Propiedades del formulario.
            Me.MiFormulario.ncol = cUtilXML.IntAttribute(aXMLForm, "ncol", cCatalogFormulario.NCOL_Defvalue)
            'Cargar el Codigo de Calculos.
            Call MyBase.CargarCalculo_Formulario__(aXMLForm)

            ' Any exception goes to TrataError and leaves the result False.
            CargarFormulario_DatosBasicos_XMLDPLANV2 = True
        Catch ex As Exception
            Call TrataError(ex, "CargarDatosBasicos__(xml)")
        End Try
    End Function

    ''' <summary>
    ''' Builds the field, tab, block and design-element structure from the form node and moves the
    ''' form to Fase3. It coordinates with linked conditional forms, and when aXmlForm is Nothing it
    ''' falls back to the stored MiXML.
    ''' </summary>
    Protected Function CargarEstructuraFormulario_XMLDPLANV2(Optional ByVal SoyFormularioCondicional As Boolean = False, Optional ByRef aXmlForm As System.Xml.XmlNode = Nothing) As Boolean
        Try
            'CargarFormularioCondicional.
            If Not Me.MiFormulario.SoyFormularioCondicionalDe Is Nothing And Not SoyFormularioCondicional Then
                ' A form that is the conditional of another loads its parent's structure first,
                ' unless the parent itself started this call.
                Call Me.MiFormulario.SoyFormularioCondicionalDe.CargarEstructuraFormulario(False, Nothing)
            End If
            'Cargar Formularios Condicionales.
            If Not Me.MiFormulario.FormularioCondicional Is Nothing Then
                ' Passing True means the conditional form, if loaded by this same code, skips the
                ' parent step above, which would otherwise call back into this form.
                Dim AuxOK As Boolean = Me.MiFormulario.FormularioCondicional.CargarEstructuraFormulario(True, Nothing)
                ' A conditional-form call, or a form whose structure is already loaded
                ' (Fase3_CargaDeEstructura), ends with the conditional form's result.
                If SoyFormularioCondicional Then CargarEstructuraFormulario_XMLDPLANV2 = AuxOK : Exit Function
                If Me.MiFormulario.EstadoDecarga >= cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura Then CargarEstructuraFormulario_XMLDPLANV2 = AuxOK : Exit Function
            End If
            ' Lets a form whose basics were loaded earlier get its structure later, from the
            ' InnerXml saved in MiXML.
            If aXmlForm Is Nothing AndAlso Not cUtilCadena.IsNull(Me.MiFormulario.MiXML) Then
                Dim axml As New System.Xml.XmlDocument
                axml.LoadXml(Me.MiFormulario.MiXML)
                aXmlForm = axml.ChildNodes(0)
                If Not (aXmlForm.Name.ToLower.Trim = "form") Then aXmlForm = Nothing
            End If
            If aXmlForm Is Nothing Then Exit Function

            ' Structure is reset and calculation code reloaded even when the form is already at
            ' Fase3; in that case the method returns True right after.
            Me.MiFormulario.InicializarEstructuraformularioFormulario()
            Call MyBase.CargarCalculo_Formulario__(aXmlForm)
            If Me.MiFormulario.EstadoDecarga >= cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura Then CargarEstructuraFormulario_XMLDPLANV2 = True : Exit Function
            ' Nodes are loaded before dependencies are built, because a calculation can name a
            ' field that appears later in the XML.
            Call Me.CargarContenidoDelNodo(aXmlForm, Nothing)
            Call Me.CrearDependenciasPorCalculos()
            Call Me.MiFormulario.CargarCamposOcultosXCalculos_DPLANV2()
            Call Me.MiFormulario.MarcarCamposTipocomputed()
            ' The Fase3 mark is set last, so a failure part-way leaves the form below Fase3 and a
            ' later call reloads it.
            Me.MiFormulario.EstadoDecarga = cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura
            CargarEstructuraFormulario_XMLDPLANV2 = True

        Catch ex As Exception
            Call TrataError(ex, "CargarEstructuraFormulario_XML:" & Me.MiFormulario.Nombre)
        End Try
    End Function
    ''' <summary>
    ''' Links every pair of fields where one field's calculation refers to the other's column. The
    ''' pass is n times n over CamposFormulario, so the order of fields does not matter.
    ''' </summary>
    Protected Sub CrearDependenciasPorCalculos()
        Try
            For Each Campo As cCatalogProcesoCampo In Me.MiFormulario.CamposFormulario
                Dim Nombre As String = Campo.Nombre 'Quitar
                'Creamos las dependencias del calculo si existe mas de un campo da igual el orden.
                If Not Campo.Calculo Is Nothing Then
                    For Each aCampoDes As cCatalogProcesoCampo In Me.MiFormulario.CamposFormulario
                        ' A field depends on another when its calculation text contains
                        ' "[@valmelor!column]", case-insensitively. For example,
                        ' "[@VALMELOR!PRECIO]*[@VALMELOR!CANT]" adds PRECIO and CANT to this field's
                        ' Calculo_SoyModificadoPor, and adds this field to their
                        ' Calculo_ModificoA.
                        If Campo.Calculo.StrCalculo.ToLower.Contains("[@valmelor!" & aCampoDes.ColumnName.ToLower & "]") Then
                            'Crear la Dependencia en la coleccion
                            If Not Campo.Calculo_SoyModificadoPor.Contains(aCampoDes.Nombre) Then
                                ' Both collections are keyed by Nombre; the Contains checks avoid
                                ' the duplicate-key error a Collection raises when the same pair
                                ' is found again.
                                Campo.Calculo_SoyModificadoPor.Add(aCampoDes, aCampoDes.Nombre)
                            End If
                            'Crear la dependencia de mis modificados en su propio calculo.
                            If Not aCampoDes.Calculo_ModificoA.Contains(Campo.Nombre) Then
                                aCampoDes.Calculo_ModificoA.Add(Campo, Campo.Nombre)
                            End If
                        End If
                    Next
                End If
            Next
            ' Design-element calculations are loaded after all field dependencies exist.
            Me.MiFormulario.CargarCalculosDeElementosDeDiseno()
        Catch ex As Exception
            Call TrataError(ex, "CrearDependenciasPorCalculos:" & Me.MiFormulario.Nombre)
        End Try
    End Sub
    ''' <summary>
    ''' Dispatches each child element by its lower-cased name; any other node, such as text or
    ''' comments, is ignored. Tabs and blocks call back into this method, so nesting of any depth is
    ''' walked.
    ''' </summary>
    Public Overridable Function CargarContenidoDelNodo(ByVal aXMLParenTNode As System.Xml.XmlNode, ByVal aBloqueOTab As cCatalogFormularioBloque) As Boolean
        Try
            ' An exception in a child stops the remaining siblings and makes this call return
            ' False.
            For Each aXmlChild As System.Xml.XmlNode In aXMLParenTNode.ChildNodes
                Select Case aXmlChild.Name.ToLower.Trim
                    Case "tab"
                        Call Me.CargarTab_XMLDPLAN2(aXmlChild)
                    Case "campo"
                        Call Me.CargarCampo_XMLDPLAN2(aXmlChild, aBloqueOTab)
                    Case "elementodiseno"
                        Call Me.CargarED_XMLDPLAN2(aXmlChild, aBloqueOTab)
                    Case "bloque"
                        Call Me.CargarBloque_XMLDPLAN2(aXmlChild, aBloqueOTab)
                End Select
            Next
            ' True means the loop finished; it does not reflect each child loader's own result.
            CargarContenidoDelNodo = True
        Catch ex As Exception
            Call TrataError(ex, "CargarContenido:" & Me.MiFormulario.Nombre)
        End Try
    End Function
    Public Overridable Function CargarTab_XMLDPLAN2(ByVal aXMLTabNode As System.Xml.XmlNode) As Boolean
        Try
            If Not (aXMLTabNode.Name.ToLower.Trim = "tab") Then Exit Function
            Dim aTab As cCatalogFormularioTab = Nothing
            Dim AuxID As String = cUtilXML.strAttribute(aXMLTabNode, "id", "")
            ' Tabs are reused by id, so reloading a form or repeating a tab id adds its contents
            ' to the existing tab instead of creating another.
            If Me.MiFormulario._Tabs.Contains(AuxID) Then
                aTab = Me.MiFormulario._Tabs.Item(AuxID)
            Else
                aTab = New cCatalogFormularioTab(Me.MiCom)
                ' A tab that fails to load from XML is not added, and its contents are skipped.
                If Not aTab.LoadXXMLDPLANV2(aXMLTabNode) Then Exit Function
                Me.pAux_AddTab(aTab)
            End If
            'Cargar los controles de un tab.
            Call CargarContenidoDelNodo(aXMLTabNode, aTab)
        Catch ex As Exception
            Call TrataError(ex, "CargarTab_XMLDPLAN2:" & Me.MiFormulario.Nombre)
        End Try
    End Function
    Public Overridable Function CargarBloque_XMLDPLAN2(ByVal aXMLBloqueNode As System.Xml.XmlNode, ByVal aBloqueOTab As cCatalogFormularioBloque) As Boolean
        Try
            If Not (aXMLBloqueNode.Name.ToLower.Trim = "bloque") Then Exit Function
            Dim aBloque As cCatalogFormularioBloque = Nothing
            Dim AuxID As String = cUtilXML.strAttribute(aXMLBloqueNode, "id", "")
            If Me.MiFormulario._Bloques.Contains(AuxID) Then
                aBloque = Me.MiFormulario._Bloques.Item(AuxID)
            Else
                aBloque = New cCatalogFormularioBloque(Me.MiCom)
                ' The block gets its form before LoadXXMLDPLANV2, so the load can use it.
                aBloque.MiFormulario = MiFormulario
                If Not aBloque.LoadXXMLDPLANV2(aXMLBloqueNode) Then Exit Function
                ' Only newly created blocks are registered and attached to their container.
                Me.pAux_AddBloque(aBloque, aBloqueOTab)
            End If
            'Cargar los controles de un Bloque.
            Call CargarContenidoDelNodo(aXMLBloqueNode, aBloque)
        Catch ex As Exception
            Call TrataError(ex, "CargarBloque_XMLDPLAN2:" & Me.MiFormulario.Nombre)
        End Try
    End Function
    ''' <summary>
    ''' Registers the block once by Id. A nested block is also attached to its container; a
    ''' top-level block (container Nothing) is only registered.
    ''' </summary>
    Protected Sub pAux_AddBloque(ByRef aBloque As cCatalogFormularioBloque, ByVal aBloquecontenedor As cCatalogFormularioBloque)
        If Not Me.MiFormulario._Bloques.Contains(aBloque.Id) Then
            Me.MiFormulario._Bloques.Add(aBloque, aBloque.Id)
        End If
        If Not aBloquecontenedor Is Nothing Then
            aBloquecontenedor.AddBloqueHijo(aBloque, False)
        End If
    End Sub
    Protected Overrides Sub pAux_AddTab(ByRef aTab As cCatalogFormularioTab)
        MyBase.pAux_AddTab(aTab)
    End Sub
    Public Overridable Function CargarED_XMLDPLAN2(ByVal aXMLED As System.Xml.XmlNode, ByVal aBloqueoTab As cCatalogFormularioBloque) As Boolean
        Try
            CargarED_XMLDPLAN2 = cCatalogFormularioElementoDiseno.ElementoDisenoXFormulario_XMLDPLANV2(Me.MiCom, Me.MiFormulario, aXMLED, aBloqueoTab, False)
        Catch ex As Exception
            Call TrataError(ex, "CargarED_XMLDPLAN2:" & Me.MiFormulario.Nombre)
        End Try
    End Function
    ''' <summary>
    ''' Loads a field element into the form and into its tab or block, creates its data object, and
    ''' then follows nested "campo" elements as the chain of parent fields.
    ''' </summary>
    Public Overridable Function CargarCampo_XMLDPLAN2(ByVal aXMLCampo As System.Xml.XmlNode, ByVal aBloqueOTab As cCatalogFormularioBloque) As Boolean
        Try
            ' Ids are upper-cased. An empty or missing id makes Substring throw, so the element
            ' goes through TrataError and returns False.
            Dim AuxId As String = cUtilXML.strAttribute(aXMLCampo, "id", "").ToUpper
            Dim AuxTipo As eTipoCampoformulario = cUtilXML.IntAttribute(aXMLCampo, "tipomacro", 0)
            ' Ids such as "A__B", which contain "__" but do not start with "_", are left to
            ' CargarCampoPadre_XMLDPLAN2. "AB" and "_A__B" are loaded here.
            If AuxId.Contains("__") And AuxId.Substring(0, 1) <> "_" Then
                Return True
            End If
            Dim ACampo As cCatalogProcesoCampo = Me.CargarCampoDelFormulario_XMLDPLANV2(aXMLCampo, AuxTipo)
            Dim nombre As String = ACampo.Nombre
            ' Fields are keyed by Nombre, so a field met twice is stored once and keeps its first
            ' form link.
            If Not Me.MiFormulario._CamposFormulario.Contains(ACampo.Nombre) Then
                Me.MiFormulario._CamposFormulario.Add(ACampo, ACampo.Nombre)
                ACampo.MiFormulario = MiFormulario
            End If
            'Pone el Campo En el Tab Correspondiente
            If Not aBloqueOTab Is Nothing Then
                If Not aBloqueOTab.Campos.Contains(ACampo.Nombre) Then
                    Call aBloqueOTab.AddCampo(ACampo, False)
                End If
            End If
            'Cargar el Dato del Formulario.
            Dim ADatoCampoFormulario As cDatoProceso = Me.MiFormulario.CargaDatoDelFormulario(ACampo, AuxTipo, Me.MiFormulario)
            If ACampo Is Nothing Then Exit Function
            ACampo.MiDatoProceso = ADatoCampoFormulario
            ' Data objects are keyed by their own Nombre in _DatosFormulario, once each.
            If Not Me.MiFormulario._DatosFormulario.Contains(ADatoCampoFormulario.Nombre) Then
                Me.MiFormulario._DatosFormulario.Add(ADatoCampoFormulario, ADatoCampoFormulario.Nombre)
            End If
            If TypeOf (ADatoCampoFormulario) Is cDatoProcesoFormulario Or TypeOf (ADatoCampoFormulario) Is cDatoProcesoCampoAvanzado Then
                ' Here the key is the column name and the stored value is the data name, the
                ' reverse of the other collections.
                If Not Me.MiFormulario._CamposTipoFormulario.Contains(ADatoCampoFormulario.fColumnName) Then
                    Me.MiFormulario._CamposTipoFormulario.Add(ADatoCampoFormulario.Nombre, ADatoCampoFormulario.fColumnName)
                End If
            End If
            'Actualiza la firma electronica
            If TypeOf (ADatoCampoFormulario) Is cDatoProcesoArchivo Then
                CType(ADatoCampoFormulario, cDatoProcesoArchivo).FirmaElectronica = CType(ACampo, cCatalogProcesoCampo_Archivo).FirmaElectronica
            End If
            'Cargar el Codigo de Calculos.
            Call ACampo.LoadCalculoXDPLANXMLV2(aXMLCampo)
            'Cargar las acciones del campo
            Call Me.CargarAccionesCampos_XCampo__(aXMLCampo)
            'Cargar los hijos del campo.
            For Each aXmlChild As System.Xml.XmlNode In aXMLCampo.ChildNodes
                ' The tag must be exactly "campo"; this match is case-sensitive, unlike the
                ' dispatch in CargarContenidoDelNodo.
                If aXmlChild.Name = "campo" Then
                    Call Me.CargarCampoPadre_XMLDPLAN2(aXmlChild, aBloqueOTab, ACampo)
                End If
            Next
            ' Calculation and action loading run before the nested parents, so the returned True
            ' covers all three steps.
            CargarCampo_XMLDPLAN2 = True
        Catch ex As Exception
            Call TrataError(ex, "CargarCampo_XMLDPLAN2[" & Me.MiFormulario.Nombre & "]")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Handles only the "__" ids skipped by CargarCampo_XMLDPLAN2. Each nested element becomes the
    ''' parent of the field that encloses it, so nesting A&gt;B&gt;C gives A.CampoPadre=B and
    ''' B.CampoPadre=C. These parent fields are not added to the form's field, block or data
    ''' collections.
    ''' </summary>
    Public Overridable Function CargarCampoPadre_XMLDPLAN2(ByVal aXMLCampo As System.Xml.XmlNode, ByVal aBloqueOTab As cCatalogFormularioBloque, ByVal CampoHijo As cCatalogProcesoCampo) As Boolean
        Try
            Dim AuxId As String = cUtilXML.strAttribute(aXMLCampo, "id", "").ToUpper
            If Not (AuxId.Contains("__") And AuxId.Substring(0, 1) <> "_") Then
                Return True
            End If
            Dim AuxTipo As eTipoCampoformulario = cUtilXML.IntAttribute(aXMLCampo, "tipomacro", 0)

            Dim ACampo As cCatalogProcesoCampo = Me.CargarCampoDelFormulario_XMLDPLANV2(aXMLCampo, AuxTipo)
            If ACampo Is Nothing Then Exit Function
            Dim nombre As String = ACampo.Nombre 'Quitar
            'Add Campo Hijo.
            ACampo.CampoHijo = CampoHijo
            ' Links both ways so either end of the chain can reach the other.
            CampoHijo.CampoPadre = ACampo
            ACampo.MiFormulario = MiFormulario
            'Cargar los hijos del campo.
            For Each aXmlChild As System.Xml.XmlNode In aXMLCampo.ChildNodes
                ' Recursion follows the next nested level with this parent as the new child.
                If aXmlChild.Name = "campo" Then
                    Call Me.CargarCampoPadre_XMLDPLAN2(aXmlChild, aBloqueOTab, ACampo)
                End If
            Next
            CargarCampoPadre_XMLDPLAN2 = True
        Catch ex As Exception
            Call TrataError(ex, "CargarCampo_XMLDPLAN2[" & Me.MiFormulario.Nombre & "]")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the existing field when its key is already registered; otherwise it builds a new one
    ''' of the class chosen for AuxTipo. Returns Nothing when the load fails.
    ''' </summary>
    Protected Function CargarCampoDelFormulario_XMLDPLANV2(ByRef aXmlCampo As System.Xml.XmlNode, ByVal AuxTipo As eTipoCampoformulario) As cCatalogProcesoCampo
        Try
            ' The lookup key comes from the "campo" attribute, upper-cased, not from "id".
            Dim AuxId As String = cUtilXML.strAttribute(aXmlCampo, "campo", "").ToUpper
            ' For embedded-form fields the key is derived from the XML by GetNombre_X_XMLDPLANV2
            ' rather than taken as it stands.
            If AuxTipo = eTipoCampoformulario.Formulario Then AuxId = cCatalogProcesoCampo_Formulario.GetNombre_X_XMLDPLANV2(AuxId, aXmlCampo)
            Dim Acampo As cCatalogProcesoCampo = Nothing
            If Not Me.MiFormulario._CamposFormulario.Contains(AuxId) Then
                Acampo = cCatalogProcesoCampo.GetApropateCampoProceso(Me.MiCom, AuxTipo)
                ' The form is set before LoadXMLDPLANV2 so the load can use it.
                Acampo.MiFormulario = MiFormulario
                If Not Acampo.LoadXMLDPLANV2(aXmlCampo) Then Exit Function
            Else
                'Existe el objeto.
                Acampo = Me.MiFormulario._CamposFormulario.Item(AuxId)
            End If
            Return Acampo
        Catch ex As Exception
            Call TrataError(ex, "CargarCampoDelFormulario_XMLDPLANV2[" & Me.MiFormulario.Nombre & "]")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a flat list of fields and design elements in tab order, then in each tab's ordered
    ''' descendants. Returns Nothing when either collection is missing or an error occurs.
    ''' </summary>
    Public Overrides Function CargarOrdenCamposBotones() As ArrayList
        Try
            Dim Tipo As cCatalogFormulario.eEstiloTabs = Me.MiFormulario.Estilo
            If Me.MiFormulario.CamposFormulario Is Nothing Or Me.MiFormulario.ElementosDiseno Is Nothing Then Return Nothing
            Dim bEtiquetas As Boolean = Me.MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_MOSTRARETIQUETAS")
            Dim bMostrarElementosHtml As Boolean = Me.MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_MOSTRARELEMENTOSHTML")
            Dim ListOrden As New ArrayList()
            Dim AuxCol As New Collection()
            For Each OTab As cCatalogFormularioTab In Me.MiFormulario.Tabs
                Dim ListAux As New Collection
                'Recorrer todos los controles y agregarlos en forma recursiva.
                For Each ACtlOrden As Object In OTab.TodosLosControlesHijosOrdenados
                    If TypeOf ACtlOrden Is cCatalogProcesoCampo Then
                        'Campo
                        Dim ACampo As cCatalogProcesoCampo = CType(ACtlOrden, cCatalogProcesoCampo)
                        ' Each control is kept only at its first position, so a field reached
                        ' through two tabs appears once. Contains makes the list build grow with
                        ' the square of the control count.
                        If Not ListOrden.Contains(ACampo) Then ListOrden.Add(ACampo)
                    ElseIf TypeOf ACtlOrden Is cCatalogFormularioElementoDiseno Then
                        'Elemento de Diseno
                        Dim AED As cCatalogFormularioElementoDiseno = CType(ACtlOrden, cCatalogFormularioElementoDiseno)
                        ' Design elements are listed only when Visible_En_columna is set; fields
                        ' are always listed.
                        If AED.Visible_En_columna Then
                            If Not ListOrden.Contains(AED) Then ListOrden.Add(AED)
                        End If
                    End If
                Next
            Next
            Return ListOrden
        Catch ex As Exception
            Call TrataError(ex, "CargarOrdenCamposBotones")
            Return Nothing
        End Try
    End Function


    'ajustar formulario 
    Public Function ConvertirAResponsive() As Boolean
        ' Rewrites the layout rows of every tab and its contents inside one database transaction.
        Try
            If Me.MiFormulario Is Nothing Then Exit Function
            Call Me.BaseDatos.BeginTransaction()
            Call Me.pconvertirDatosGeneralesDelformulario()
            Dim AuxOrden As Integer = 1
            For Each aTab As cCatalogFormularioTab In Me.MiFormulario.Tabs
                ' Tab order is made strictly increasing from 1. Tabs with Orden 0, 0, 5 become 1,
                ' 2, 5: each Orden below the running value is raised, and the running value
                ' becomes that Orden plus 1.
                If aTab.Orden < AuxOrden Then aTab.Orden = AuxOrden
                ' The tab row is written first, because fields and design elements store the tab's
                ' Id as their parent, and a new tab gets that Id only on insert.
                Call Me.pInsertarBloqueResponsive(Nothing, aTab)
                Call Me.pConvertirContenidoAResponsive(aTab)
                AuxOrden = aTab.Orden + 1
            Next

            Call Me.BaseDatos.CommitTransaction()
            Return True
        Catch ex As Exception
            ' Nothing of a failed conversion is kept.
            Call Me.BaseDatos.RollbackTransaction()
            Call TrataError(ex, "ConvertirAResponsive:" & Me.MiFormulario.Nombre)
        End Try
    End Function
    ''' <summary>
    ''' Walks a block's ordered controls and writes each one's responsive layout under this block's
    ''' Id.
    ''' </summary>
    Protected Function pConvertirContenidoAResponsive(ByVal aBloque As cCatalogFormularioBloque) As Boolean
        For Each aControl As Object In aBloque.ControlesOrdenados
            If TypeOf (aControl) Is cCatalogProcesoCampo Then   ' Campo Proceso
                pModificarCampoResposive(aBloque, CType(aControl, cCatalogProcesoCampo))
            ElseIf TypeOf (aControl) Is cCatalogFormularioElementoDiseno Then   ' Elemento de Disena.
                Call pModificarEDResposive(aBloque, CType(aControl, cCatalogFormularioElementoDiseno))
            ElseIf TypeOf (aControl) Is cCatalogFormularioBloque Then   ' Bloque 
                Dim ABloqueHj As cCatalogFormularioBloque = CType(aControl, cCatalogFormularioBloque)
                ' Only child blocks with a non-numeric Id are inserted and descended into. Child
                ' blocks that already have a numeric Id are left unchanged, together with their
                ' contents.
                If Not IsNumeric(ABloqueHj.Id) Then
                    ' Clearing the Id makes pInsertarBloqueResponsive take the INSERT branch. The
                    ' new identity becomes the Id that this block's children use as their parent.
                    ABloqueHj.setID = String.Empty
                    Call Me.pInsertarBloqueResponsive(aBloque, ABloqueHj)
                    Call Me.pConvertirContenidoAResponsive(ABloqueHj)
                End If
            End If
        Next
        Return True
    End Function
    Protected Function pconvertirDatosGeneralesDelformulario() As Boolean
        Dim AuxSql As String = "UPDATE CFD_TABLAANEXA " & _
                                " SET WIDTH=" & MiFormulario.Ancho & ",HEIGHT=" & MiFormulario.Alto & _
                                " WHERE CATALOGFORMULARIODESIGNER=" & cUtilCadena.SQL(MiFormulario.Nombre, True, -1)
        Return True
    End Function
    Protected Function pModificarEDResposive(ByVal BloquePadre As cCatalogFormularioBloque, ByVal Ed As cCatalogFormularioElementoDiseno) As Boolean
        Dim AuxIdPadre As String = BloquePadre.Id
        ' The parent Id is inserted unquoted, so it must already be the numeric row id set when
        ' the parent was written.
        Dim AuxSql As String = "UPDATE CFD_ED SET CatalogFormularioTab=" & AuxIdPadre & _
                                ",NCol=" & Ed.NCol.NcolLg & _
                                ",PrimeroEnLinea=" & IIf(Ed.PrimeroenLinea, "1", "0") & _
                                ",ROrden=" & Ed.Orden & _
                                ",RHeight=" & Ed.HeightResp & _
                                " WHERE id=" & cUtilCadena.SQL(Ed.Id, False, -1)
        ' True only when a row matched the design element's id.
        Dim res As Integer = Me.BaseDatos.EjecutarComando(AuxSql)
        Return res > 0
    End Function
    Protected Function pModificarCampoResposive(ByVal BloquePadre As cCatalogFormularioBloque, ByVal Campo As cCatalogProcesoCampo) As Boolean
        Dim AuxIdPadre As String = BloquePadre.Id
        ' The field row is found by form name and column name; the large-screen column count, line
        ' start flag, order and height go into the responsive columns.
        Dim AuxSql As String = "UPDATE CFD_CAMPO SET Tab=" & AuxIdPadre & _
                                ",NCol=" & Campo.ncol.NcolLg & _
                                ",PrimeroEnLinea=" & IIf(Campo.primeroenlinea, "1", "0") & _
                                ",ROrden=" & Campo.Orden & _
                                ",RHeight=" & Campo.Height & _
                                " WHERE Nombre=" & cUtilCadena.SQL(Me.MiFormulario.Nombre, True, -1) & _
                                " AND Campo=" & cUtilCadena.SQL(Campo.ColumnName, True, -1)
        Dim res As Integer = Me.BaseDatos.EjecutarComando(AuxSql)
        Return res > 0
    End Function
    ''' <summary>
    ''' Inserts a new CFD_TAB row for a block without a numeric Id and stores the returned identity
    ''' on it; otherwise it updates the existing row.
    ''' </summary>
    Protected Function pInsertarBloqueResponsive(ByVal BloquePadre As cCatalogFormularioBloque, ByVal Bloque As cCatalogFormularioBloque) As Boolean
        Dim AuxIdPadre As String = String.Empty
        Dim AuxFormulario As String = String.Empty
        ' A top-level tab is written with no parent and its title in Titulo. A nested block gets
        ' its parent's Id and a null title.
        If BloquePadre Is Nothing And (TypeOf (Bloque) Is cCatalogFormularioTab) Then
            Dim AuxTab As cCatalogFormularioTab = CType(Bloque, cCatalogFormularioTab)
            AuxIdPadre = String.Empty
            AuxFormulario = AuxTab.Titulo_
        ElseIf Not BloquePadre Is Nothing Then
            AuxIdPadre = BloquePadre.Id
            AuxFormulario = String.Empty
        End If
        ' IsNumeric separates ids already stored in CFD_TAB from blocks created from XML or
        ' cleared by pConvertirContenidoAResponsive.
        If Not IsNumeric(Bloque.Id) Then
            Dim AuxSql As String = "INSERT INTO CFD_TAB(Titulo ,Formulario,CssClass,Padre,NCol,PrimeroEnLinea,ROrden,Tipo) VALUES ( " & _
                                        IIf(cUtilCadena.IsNull(AuxFormulario), "null", cUtilCadena.SQL(AuxFormulario, True, 50)) & _
                                        "," & cUtilCadena.SQL(Me.MiFormulario.Nombre, True, -1) & _
                                        ",null," & IIf(cUtilCadena.IsNull(AuxIdPadre), "null", AuxIdPadre) & _
                                        "," & Bloque.ncol.NcolLg & _
                                        "," & IIf(Bloque.primeroenlinea, "1", "0") & _
                                        "," & Bloque.Orden & _
                                        ", null);" & _
                                    " select @@identity;"
            Dim sel As cSelect_ = New cSelect_(Me.BaseDatos, AuxSql)
            ' The first column of the batch result is the identity from "select @@identity", which
            ' becomes the block's Id.
            Bloque.setID = sel.Campo(0).ToString
        Else
            ' An existing row is re-linked to this form with Padre set to null, and its layout
            ' columns are refreshed.
            Dim AuxSql As String = "UPDATE CFD_TAB SET Padre=null" & _
                                        ",Formulario= " & cUtilCadena.SQL(Me.MiFormulario.Nombre, True, -1) & _
                                        ",NCol=" & Bloque.ncol.NcolLg & _
                                        ",PrimeroEnLinea=" & IIf(Bloque.primeroenlinea, "1", "0") & _
                                        ",ROrden=" & Bloque.Orden & _
                                        " WHERE id=" & Bloque.Id
            Call Me.BaseDatos.EjecutarComando(AuxSql)
        End If

    End Function

End Class
