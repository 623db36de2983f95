' Loads a version-1 XML form definition into the cCatalogFormulario this reader was built for. The
' XML text comes either from a database table keyed by form name or from a "<name>.xml" file in a
' schema folder. It is kept as text in MiXML, which later steps parse again. Loading moves the
' form through its load states: root attributes give the basic properties (phase 2); fields,
' parent chains, tabs, design elements, calculations and field actions build the structure (phase
' 3); record data may follow. The structure steps share the form's collections and must run in the
' order CargarEstructuraFormulario_XMLV1 uses, because each step looks up objects an earlier one
' registered. Most methods catch their own errors, report them through TrataError and return False
' or Nothing.
Imports _Comunes.cTipoProcedimiento
Imports _Comunes.cUtilDebug

Imports _Comunes.cUtilFicheros



Imports _Comunes
Imports _Comunes.cUtilCadena

Imports System.Web
Imports System.Web.UI
Imports System.Xml


<System.Serializable()> _
Public Class cCatalogFormulario_Lector_XML_V1
    Inherits cCatalogFormulario_Lector

#Region " Funciones de Carga del Formulario "


    Public Sub New(ByVal aFormulario As cCatalogFormulario)
        MyBase.New(aFormulario)
    End Sub
    ''' <summary>
    ''' Public entry for the structure load; it forwards to the version-1 loader. A node passed
    ''' ByRef is reused, and when none is passed the caller's variable receives the node parsed from
    ''' MiXML.
    ''' </summary>
    Public Overrides Function CargarEstructuraFormulario(Optional ByVal SoyFormularioCondicional As Boolean = False, Optional ByRef aXmlForm As System.Xml.XmlNode = Nothing) As Boolean
        Return CargarEstructuraFormulario_XMLV1(SoyFormularioCondicional, aXmlForm)
    End Function

    ''' <summary>
    ''' Chooses where the XML comes from, then hands the parsed document to
    ''' CargarFormularioXXmlDocument. With no schema, or a schema with an empty path, the definition
    ''' is read from the database table. Otherwise it is read from
    ''' "&lt;path&gt;\&lt;aNombre&gt;.xml". Returns False when no document is found or when any step
    ''' fails.
    ''' </summary>
    Public Overrides Function CargarFormulario(ByVal aNombre As String, ByVal aEsquemaXML As cSys_EsquemaXMLBase, ByVal CargarEstructura As Boolean, ByVal CargarDatos As Boolean, ByVal aIdRegistroDatos As String, ByVal aIdRegistroDatosPadre As String, ByVal ActualizarFormularioCondicional As Boolean) As Boolean
        Try

            Dim aXml As XmlDocument = Nothing

            If aEsquemaXML Is Nothing OrElse IsNull(aEsquemaXML.RutaUbicacion_FullPath) Then
                aXml = Me.ObtenerElXMLDeTablaAnexa(aNombre)
            Else
                ' The schema is stored on the form only on the file path. The database path leaves
                ' MiEsquemaXML as it was.
                If Me.MiFormulario IsNot Nothing Then
                    MiFormulario.MiEsquemaXML = aEsquemaXML
                End If
                aXml = Me.ObtenerElXMLDeRuta(aNombre, aEsquemaXML.RutaUbicacion_FullPath)
                ' The file's text becomes the form's MiXML only if MiXML is still empty.
                ' CargarFormularioXXmlDocument reparses from MiXML, so text that is already stored
                ' takes precedence over the file.
                If aXml IsNot Nothing And IsNull(MiFormulario.MiXML) Then MiFormulario.MiXML = aXml.InnerXml
            End If

            If aXml Is Nothing Then Return False

            Return Me.CargarFormularioXXmlDocument(aXml, CargarEstructura, CargarDatos, aIdRegistroDatos, aIdRegistroDatosPadre, ActualizarFormularioCondicional)

        Catch ex As Exception
            Me.TrataError(ex, "CargarFormulario  (" & aNombre & ")", "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the EsquemaXML column of the row whose CATALOGFORMULARIODESIGNER value equals the
    ''' trimmed name. It stores that text in MiXML before parsing. Returns Nothing when no row
    ''' matches, or through the error handler when the text is not well-formed XML.
    ''' </summary>
    Private Function ObtenerElXMLDeTablaAnexa(ByVal aNombre As String) As System.Xml.XmlDocument
        Try

            Dim AuSelect As cSelect_ = BaseDatos.Select_AllColumnsXId(Me.MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA, -1, "CATALOGFORMULARIODESIGNER", aNombre.Trim, cQueryGen.eTipoDato.TextNoUnicode, -1, CDebugItem.eTipoCodigo.SistemaReservado, DbgInfo("ObtenerElXMLDeTablaAnexa", aNombre))
            ' The reader is closed on both exits so the connection it holds is released whether or
            ' not a row was found.
            If AuSelect.EOF Then
                AuSelect.Close()
                Return Nothing
            End If
            MiFormulario.MiXML = AuSelect.CampoSiExiste("EsquemaXML", String.Empty).ToString
            AuSelect.Close()

            Dim Xml As New System.Xml.XmlDocument
            ' With no resolver, external resources such as DTDs or external entities referenced by
            ' the stored XML are not fetched.
            Xml.XmlResolver = Nothing
            Xml.LoadXml(MiFormulario.MiXML)
            Return Xml

        Catch ex As Exception
            Me.TrataError(ex, "ObtenerElXMLDeTablaAnexa (" & aNombre & ")", "")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the file path by joining folder, backslash, name and ".xml". A missing file returns
    ''' Nothing quietly, without going through TrataError.
    ''' </summary>
    Protected Function ObtenerElXMLDeRuta(ByVal aNombre As String, ByVal aRutaFicherosXML As String) As System.Xml.XmlDocument
        Try

            If Not System.IO.File.Exists(aRutaFicherosXML & "\" & aNombre & ".xml") Then Return Nothing

            Dim Xml As New System.Xml.XmlDocument
            Xml.XmlResolver = Nothing
            Xml.Load(aRutaFicherosXML & "\" & aNombre & ".xml")
            Return Xml

        Catch ex As Exception
            Me.TrataError(ex, "ObtenerElXMLDeRuta (" & aNombre & ")", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the basic properties, then optionally the structure, the record data and the
    ''' conditional-form refresh. Each later step runs only if the ones before it succeeded. The
    ''' boolean result is carried in the function name so that a failure at any stage stops the
    ''' stages after it.
    ''' </summary>
    Public Overridable Function CargarFormularioXXmlDocument(ByVal aXml As XmlDocument, ByVal CargarEstructura As Boolean, ByVal CargarDatos As Boolean, ByVal aIdRegistroDatos As String, ByVal aIdRegistroDatosPadre As String, ByVal ActualizarFormularioCondicional As Boolean) As Boolean
        Try

            If aXml Is Nothing Then Return False
            aXml.XmlResolver = Nothing
            ' The document is reparsed from MiFormulario.MiXML. The form's stored text, not
            ' whatever the passed document held, is what gets loaded.
            aXml.LoadXml(MiFormulario.MiXML)
            ' Only the first child node is checked. The form element must come first, with nothing
            ' such as an XML declaration or comment before it; otherwise aXMLForm becomes Nothing.
            Dim aXMLForm As System.Xml.XmlNode = aXml.ChildNodes(0)
            If aXMLForm.Name.ToLower.Trim <> "form" Then aXMLForm = Nothing

            'Añadimos las tablas anexas necesarias.    
            Me.CargarFormulario_DatosBasicos_XMLV1(aXMLForm)

            ' Resetting the comparison data and dropping back to phase 2 makes the next structure
            ' load rebuild everything. CargarEstructuraFormulario_XMLV1 skips its work once the
            ' state is phase 3 or later.
            MiFormulario.DatosComparacion = Nothing
            MiFormulario.EstadoDecarga = cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase2_CargaElemental

            CargarFormularioXXmlDocument = True
            If CargarEstructura Then
                CargarFormularioXXmlDocument = Me.CargarEstructuraFormulario_XMLV1(, aXMLForm)
                ' Data is loaded only when a record id was given. An empty id leaves the form with
                ' structure only, and the result stays True.
                If CargarFormularioXXmlDocument And CargarDatos And Not cUtilCadena.IsNull(aIdRegistroDatos) Then
                    Me.MiFormulario.IdRegistroDatos = aIdRegistroDatos
                    Me.MiFormulario.IdRegistroDatosPadre = aIdRegistroDatosPadre
                    CargarFormularioXXmlDocument = MiFormulario.CargarDatosDelformularioXId(aIdRegistroDatos, False, False, False)
                End If
            End If
            If CargarFormularioXXmlDocument And ActualizarFormularioCondicional Then MiFormulario.ActualizarFormularioCondicional(False)

            Return CargarFormularioXXmlDocument

        Catch ex As Exception
            TrataError(ex, "CargarFormularioXXmlDocument", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the root element's attributes onto the form's simple properties and trims the text
    ''' values. Returns False without changing anything when the node is not a "form" element.
    ''' </summary>
    Public Overridable Function CargarFormulario_DatosBasicos_XMLV1(ByRef aXMLForm As System.Xml.XmlNode) As Boolean
        Try

            If aXMLForm.Name.ToLower.Trim <> "form" Then Return False

            MiFormulario.Nombre = cUtilXML.strAttribute(aXMLForm, "id", String.Empty).Trim
            MiFormulario.TablaDatos = cUtilXML.strAttribute(aXMLForm, "tablaanexa", String.Empty).Trim
            MiFormulario.NbTablaOriginal = cUtilXML.strAttribute(aXMLForm, "nbbtablaoriginal", String.Empty).Trim
            MiFormulario.Titulo = cUtilXML.strAttribute(aXMLForm, "nombreexterno", String.Empty).Trim
            MiFormulario.NbCampoID = cUtilXML.strAttribute(aXMLForm, "nbcampoid", String.Empty).Trim
            MiFormulario.Ayuda = cUtilXML.strAttribute(aXMLForm, "ayuda", String.Empty).Trim
            MiFormulario.SqlCamposVista_OLD = cUtilXML.strAttribute(aXMLForm, "sqlcamposvista", String.Empty).Trim

            MiFormulario.DynaPlantilla = cUtilXML.strAttribute(aXMLForm, "dynaplantilla", String.Empty).Trim 'DynaPlantilla
            MiFormulario.TriggerAlter = cUtilXML.strAttribute(aXMLForm, "triggeralter", String.Empty).Trim

            MiFormulario.Estilo = cUtilXML.IntAttribute(aXMLForm, "estilo", 0)
            MiFormulario.ModoCalculo = cUtilXML.IntAttribute(aXMLForm, "modocalculo", 0)

            MiFormulario.NombreColumnaPadreId = cUtilXML.strAttribute(aXMLForm, "nombrepadreid", String.Empty).Trim
            MiFormulario.OmitirPadreId = cUtilXML.BoolAttribute(aXMLForm, "omitirpadreid", False)
            MiFormulario.ConDiferencias = cUtilXML.strAttribute(aXMLForm, "condiferencias", False)
            MiFormulario.SQLCamposComparacion = cUtilXML.strAttribute(aXMLForm, "sqlcomparacion", String.Empty).Trim

            ' Ancho and Alto use the form's current values as defaults, so a missing attribute
            ' keeps the existing size instead of resetting it to zero.
            MiFormulario.Ancho = cUtilXML.IntAttribute(aXMLForm, "ancho", MiFormulario.Ancho)
            MiFormulario.Alto = cUtilXML.IntAttribute(aXMLForm, "alto", MiFormulario.Alto)

            MiFormulario.ncol = cUtilXML.IntAttribute(aXMLForm, "ncol", cCatalogFormulario.NCOL_Defvalue)
            MiFormulario.FormularioCondicional_DynaForm = cUtilXML.strAttribute(aXMLForm, "dynaform", "")

            ' The validator built here from "dynavalidador" can later be replaced by a calculation
            ' node of the validator type in CargarCalculo_Formulario__.
            MiFormulario.Validador = New cCalculo_ValidacionDelFormulario(MiCom, cUtilXML.strAttribute(aXMLForm, "dynavalidador", ""))
            MiFormulario.PostModificar = cUtilXML.strAttribute(aXMLForm, "postmodificar", String.Empty)

            MiFormulario.PropiedadesAvanzadas = New cPropiedadesAvanzadas_Para_Formulario(aXMLForm)

            Return True
        Catch ex As Exception
            Me.TrataError(ex, "CargarDatosBasicos__(xml)", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the form's structure once per load. If this form is the conditional form of another
    ''' one and is not being loaded as such, the owner's structure is loaded first. Then the
    ''' structure is initialised, and any conditional form of this one is loaded with True. A
    ''' conditional load, or a form already at phase 3, returns right after that.
    ''' </summary>
    Protected Function CargarEstructuraFormulario_XMLV1(Optional ByVal SoyFormularioCondicional As Boolean = False, Optional ByRef aXmlForm As System.Xml.XmlNode = Nothing) As Boolean
        Try

            If MiFormulario.SoyFormularioCondicionalDe IsNot Nothing And Not SoyFormularioCondicional Then MiFormulario.SoyFormularioCondicionalDe.CargarEstructuraFormulario()
            Me.MiFormulario.InicializarEstructuraformularioFormulario()

            Dim Resultado As Boolean

            If Me.MiFormulario.FormularioCondicional IsNot Nothing Then
                Resultado = Me.MiFormulario.FormularioCondicional.CargarEstructuraFormulario(True)
                If SoyFormularioCondicional Then Return Resultado
                ' Reaching phase 3 means the structure is already present, so the steps below are
                ' not repeated.
                If MiFormulario.EstadoDecarga >= cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura Then Return Resultado
            End If

            If aXmlForm Is Nothing AndAlso Not cUtilCadena.IsNull(MiFormulario.MiXML) Then
                Dim aXml As New XmlDocument
                aXml.XmlResolver = Nothing
                aXml.LoadXml(MiFormulario.MiXML)
                aXmlForm = aXml.ChildNodes(0)
                If aXmlForm.Name.ToLower.Trim <> "form" Then aXmlForm = Nothing
            End If

            ' The order matters. Tabs are filled with fields already registered, design elements
            ' are spread over tabs that already exist, calculations look up loaded fields, and
            ' actions attach to those fields. Computed fields are marked only after everything is
            ' in place.
            If MiFormulario.EstadoDecarga < cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura Then
                Me.CargarCampos__(aXmlForm)
                Me.OrganizarCamposEnTabs__(aXmlForm)
                Me.CargarElementosDiseno_(aXmlForm, False)
                Me.CargarCalculos__(aXmlForm)
                Me.MiFormulario.CargarCamposOcultosXCalculos_()
                Me.CargarAccionesCampos_XFormulario__(aXmlForm)

                MiFormulario.MarcarCamposTipocomputed()   'Una vez finalizada la carga del formulario, se marcan los campos de tipo computed, de manera que su valor, al salvar, no se salvará a DB.

                MiFormulario.EstadoDecarga = cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura

            End If
            Return True

        Catch ex As Exception
            Me.TrataError(ex, "CargarEstructuraFormulario_XML:" & MiFormulario.Nombre, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Two passes over the root's children. The first indexes "tipocampo" nodes by id, keeping the
    ''' first node for any repeated id. The second loads each "campo" node as a field, applies its
    ''' shared type definition, creates its data object and registers both on the form. The loaded
    ''' fields then become the first level for CargarCamposPadre__.
    ''' </summary>
    Protected Overridable Function CargarCampos__(ByRef aXMLForm As System.Xml.XmlNode) As Boolean
        ' Holds the id or name of the field being loaded, so an error message can name it.
        Dim NbCampoCargado As String = String.Empty
        Try

            Dim ColTipos As New Collection
            For Each n As System.Xml.XmlNode In aXMLForm.ChildNodes
                If n.Name.ToLower.Trim = "tipocampo" Then
                    Dim id As String = cUtilXML.strAttribute(n, "id", "")
                    If Not ColTipos.Contains(id) Then
                        ColTipos.Add(n, id)
                    End If
                End If
            Next

            For Each n As System.Xml.XmlNode In aXMLForm.ChildNodes
                Dim Tipo As eTipoCampoformulario
                If n.Name.ToLower.Trim = "campo" Then
                    Dim Id As String = cUtilXML.strAttribute(n, "id", "").ToUpper
                    Tipo = cCatalogFormularioTipoDatos.str2eTipoCampoformulario(cUtilXML.strAttribute(n, "tipo", ""), cUtilXML.strAttribute(n, "catalogtipocontrol", ""))
                    NbCampoCargado = Id
                    ' Ids that contain a double underscore are skipped unless they start with an
                    ' underscore. "A__B" is skipped, while "__X" and "NOMBRE" are loaded.
                    If Not (Id.Contains("__") And Id.Substring(0, 1) <> "_") Then
                        Dim auCampo As cCatalogProcesoCampo = Me.CargarCampoDelFormulario_XMLV1(n, Tipo)
                        ' When the field's TipoCampoId matches a "tipocampo" node, that node's
                        ' type data is loaded onto the field.
                        If auCampo IsNot Nothing AndAlso ColTipos.Contains(auCampo.TipoCampoId) Then
                            Dim autipos As New cCatalogFormularioTipoDatos(MiFormulario)
                            auCampo.LoadTipoDatosXXMLV1(CType(ColTipos.Item(auCampo.TipoCampoId), System.Xml.XmlNode))
                        End If
                        Dim DatoProceso As cDatoProceso
                        If auCampo IsNot Nothing Then
                            NbCampoCargado = auCampo.Nombre
                            ' Fields are keyed by name, so a second node with the same name does
                            ' not add a second entry. CargarCampoDelFormulario_XMLV1 returns the
                            ' field already stored.
                            If Not MiFormulario._CamposFormulario.Contains(auCampo.Nombre) Then MiFormulario._CamposFormulario.Add(auCampo, auCampo.Nombre)
                            auCampo.MiFormulario = Me.MiFormulario
                            ' The field and its data object are linked both ways. Data objects are
                            ' kept under their own name in _DatosFormulario.
                            DatoProceso = MiFormulario.CargaDatoDelFormulario(auCampo, Tipo, MiFormulario)
                            If auCampo IsNot Nothing Then
                                auCampo.MiDatoProceso = DatoProceso
                                If Not MiFormulario._DatosFormulario.Contains(DatoProceso.Nombre) Then MiFormulario._DatosFormulario.Add(DatoProceso, DatoProceso.Nombre)
                                ' Form-type and advanced data objects are also listed in
                                ' _CamposTipoFormulario, keyed by column name with the data name
                                ' as value.
                                If TypeOf DatoProceso Is cDatoProcesoFormulario Or TypeOf DatoProceso Is cDatoProcesoCampoAvanzado Then If Not MiFormulario._CamposTipoFormulario.Contains(DatoProceso.fColumnName) Then MiFormulario._CamposTipoFormulario.Add(DatoProceso.Nombre, DatoProceso.fColumnName)
                                ' A file data object takes its electronic-signature setting from
                                ' its field. The cast assumes a file data object always comes from
                                ' a file field.
                                If TypeOf DatoProceso Is cDatoProcesoArchivo Then CType(DatoProceso, cDatoProcesoArchivo).FirmaElectronica = CType(auCampo, cCatalogProcesoCampo_Archivo).FirmaElectronica 'Importamos la firma desde el campo archivo, al dato del formulario.
                            End If
                        End If
                    End If
                End If
            Next

            If MiFormulario._CamposFormulario.Count > 0 Then Me.CargarCamposPadre__(aXMLForm, MiFormulario._CamposFormulario, ColTipos)

        Catch ex As Exception
            Me.TrataError(ex, "CargarCampos__[" & MiFormulario.Nombre & CStr(IIf(cUtilCadena.IsNull(NbCampoCargado), String.Empty, " " & NbCampoCargado)) + "]")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Follows chains of linked fields level by level. Any child node whose "campohijo" attribute
    ''' names a field of the previous level is loaded and linked: the new field's CampoHijo is that
    ''' field, and that field's CampoPadre is the new one. The new fields form the next level, and
    ''' the recursion ends when a level finds no new links.
    ''' </summary>
    Protected Overridable Function CargarCamposPadre__(ByRef aXMLForm As System.Xml.XmlNode, ByRef ListaNivelAnterior As Collection, ByRef Tipos As Collection) As Boolean
        Try


            If ListaNivelAnterior.Count = 0 Then Return True
            Dim Aux_ListaNivelAnterior As New Collection
            Dim auCampo As cCatalogProcesoCampo

            If aXMLForm Is Nothing Then Return True

            For Each n As System.Xml.XmlNode In aXMLForm.ChildNodes
                Dim Id As String = cUtilXML.strAttribute(n, "id", "")
                ' Compared upper-cased against the keys of the previous level, which are field
                ' names.
                Dim Padre As String = cUtilXML.strAttribute(n, "campohijo", "").ToUpper

                If ListaNivelAnterior.Contains(Padre) Then

                    Dim AuTipo As eTipoCampoformulario = cCatalogFormularioTipoDatos.str2eTipoCampoformulario(cUtilXML.strAttribute(n, "tipo", ""), cUtilXML.strAttribute(n, "catalogtipocontrol", ""))
                    auCampo = Me.CargarCampoDelFormulario_XMLV1(n, AuTipo)

                    If auCampo IsNot Nothing Then
                        auCampo.MiFormulario = Me.MiFormulario

                        If Tipos.Contains(auCampo.TipoCampoId) Then
                            Dim autipos As New cCatalogFormularioTipoDatos(MiFormulario)
                            auCampo.LoadTipoDatosXXMLV1(CType(Tipos.Item(auCampo.TipoCampoId), System.Xml.XmlNode))
                        End If

                        ' The link is made only when the loaded field's own NombreCampoHijo is in
                        ' the previous level. A node found by its attribute but whose field
                        ' reports another name is loaded but left unlinked.
                        If ListaNivelAnterior.Contains(auCampo.NombreCampoHijo) Then
                            Dim cPadre As cCatalogProcesoCampo = CType(ListaNivelAnterior.Item(auCampo.NombreCampoHijo), cCatalogProcesoCampo)
                            auCampo.CampoHijo = cPadre
                            cPadre.CampoPadre = auCampo
                            If Not Aux_ListaNivelAnterior.Contains(auCampo.Nombre) Then Aux_ListaNivelAnterior.Add(auCampo, auCampo.Nombre)
                        End If

                    End If
                End If
            Next
            ' The next call receives only the newly linked fields. It returns at once when that
            ' collection is empty.
            If ListaNivelAnterior.Count > 0 Then CargarCamposPadre__(aXMLForm, Aux_ListaNivelAnterior, Tipos)
        Catch ex As Exception
            Me.TrataError(ex, "CargarCamposPadre__[" & MiFormulario.Nombre & "]")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the field for a node, reusing the instance already registered under the same name.
    ''' Otherwise it creates the field class that matches the type and loads it from the node.
    ''' Returns Nothing when that load fails.
    ''' </summary>
    Protected Function CargarCampoDelFormulario_XMLV1(ByRef aXmlNode As System.Xml.XmlNode, ByVal AuxTipo As eTipoCampoformulario) As cCatalogProcesoCampo
        Try


            Dim Auxiliar As cCatalogProcesoCampo = Nothing
            Dim Nombre As String

            Nombre = cUtilXML.strAttribute(aXmlNode, "id", "").ToUpper
            ' Form-type fields take their name from the id combined with the lower-cased
            ' "subtipo", so one id can give different field names for different subtypes.
            If AuxTipo = eTipoCampoformulario.Formulario Then Nombre = cCatalogProcesoCampo_Formulario.GetNombreXSubtipo(Nombre, cUtilXML.strAttribute(aXmlNode, "subtipo", "").ToLower)

            If Not MiFormulario._CamposFormulario.Contains(Nombre) Then
                Auxiliar = cCatalogProcesoCampo.GetApropateCampoProceso(MiCom, AuxTipo)
                Auxiliar.MiFormulario = Me.MiFormulario
                If Not Auxiliar.LoadXMLV1(aXmlNode) Then Return Nothing
            Else
                Auxiliar = CType(MiFormulario._CamposFormulario.Item(Nombre), cCatalogProcesoCampo)
            End If

            Return Auxiliar

        Catch ex As Exception
            Me.TrataError(ex, "CargarCampoDelFormulario__[" & MiFormulario.Nombre & "]")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the tabs, then places each field into every tab its "tabsasociados" children name.
    ''' A field is added to a tab at most once. It records as its container only the first tab it
    ''' lands in. Unknown tab ids and unknown fields are ignored.
    ''' </summary>
    Protected Sub OrganizarCamposEnTabs__(ByRef aXMLForm As System.Xml.XmlNode)
        Try

            CargarTabs(aXMLForm)

            For Each n As System.Xml.XmlNode In aXMLForm.ChildNodes
                If n.Name.ToLower.Trim = "campo" Then
                    ' Field nodes carry column ids, so the id is turned into the field name used
                    ' as key in _CamposFormulario.
                    Dim Nombre As String = CStr(MiFormulario.NombreCampoXNombrecolumna(cUtilXML.strAttribute(n, "id", "").ToUpper))
                    For Each Tab As System.Xml.XmlNode In n.ChildNodes
                        If Tab.Name.ToLower.Trim = "tabsasociados" Then
                            Dim AuNombreTab As String = cUtilXML.strAttribute(Tab, "catalogformulariotab", "").ToString
                            If Me.MiFormulario._Tabs.Contains(AuNombreTab) Then
                                Dim auTabCA As cCatalogFormularioTab = CType(MiFormulario._Tabs.Item(AuNombreTab), cCatalogFormularioTab)
                                If Me.MiFormulario._CamposFormulario.Contains(Nombre) And Not auTabCA.Campos.Contains(Nombre) Then
                                    Dim aucamp As cCatalogProcesoCampo = CType(MiFormulario._CamposFormulario.Item(Nombre), cCatalogProcesoCampo)
                                    auTabCA.Campos.Add(aucamp, aucamp.Nombre)
                                    If aucamp.MiTabBloqueContenedor Is Nothing Then aucamp.MiTabBloqueContenedor = auTabCA
                                End If
                            End If
                        End If
                    Next
                End If
            Next

        Catch ex As Exception
            Me.TrataError(ex, "OrganizarCamposEnTabs [" & MiFormulario.Nombre & "]")
        End Try
    End Sub
    ''' <summary>
    ''' Clears and reloads the tab list from the "tab" nodes. The first tab for a given id wins, and
    ''' a tab whose load fails is dropped. With no tab at all, one default tab is created.
    ''' </summary>
    Protected Sub CargarTabs(ByRef aXMLForm As System.Xml.XmlNode)
        Try

            MiFormulario._Tabs.Clear()

            For Each n As System.Xml.XmlNode In aXMLForm.ChildNodes

                Dim auTab As cCatalogFormularioTab
                If n.Name.ToLower.Trim = "tab" Then
                    auTab = Nothing
                    Dim Id As String = cUtilXML.strAttribute(n, "id", "")
                    If MiFormulario._Tabs.Contains(Id) Then
                        auTab = CType(MiFormulario._Tabs.Item(Id), cCatalogFormularioTab)
                    Else
                        auTab = New cCatalogFormularioTab(MiCom)
                        ' The double negation reduces to adding the tab only when LoadXXMLV1
                        ' succeeded.
                        If Not CBool(Not auTab.LoadXXMLV1(n)) Then Me.pAux_AddTab(auTab)
                    End If
                End If
            Next

            If MiFormulario._Tabs.Count = 0 Then
                'Se crea un Tab por defecto y se mete todos los campos.
                Dim aucat As New cCatalogFormularioTab(MiCom)
                aucat.setID = String.Empty
                aucat.Orden = 0
                ' The default tab shares the form's own field collection object, so it holds every
                ' field and any field registered later.
                aucat.Campos = MiFormulario._CamposFormulario
                Me.pAux_AddTab(aucat)
            End If

        Catch ex As Exception
            Me.TrataError(ex, "OrganizarCamposEnTabs [" & MiFormulario.Nombre & "]")
        End Try
    End Sub
    ''' <summary>
    ''' Inserts a tab so that _Tabs stays sorted by Orden. A tab whose id is already present is
    ''' ignored. Equal Orden values go after the existing ones. Example: with orders 1 and 3
    ''' present, a tab of order 2 is inserted before position 2, giving 1, 2, 3.
    ''' </summary>
    Protected Overridable Sub pAux_AddTab(ByRef aTab As cCatalogFormularioTab)
        If MiFormulario._Tabs.Contains(aTab.Id) = True Then Exit Sub

        aTab.MiFormulario = Me.MiFormulario

        ' VB Collection positions start at 1. Add with a position inserts before the item at that
        ' index.
        For i As Integer = 1 To MiFormulario._Tabs.Count

            If MiFormulario._Tabs.Item(i).Orden > aTab.Orden Then
                MiFormulario._Tabs.Add(aTab, aTab.Id, i)
                Exit Sub
            End If

        Next i

        MiFormulario._Tabs.Add(aTab, aTab.Id)

    End Sub
    ''' <summary>
    ''' Reloads the design elements and copies each one into the tabs. An element with an empty
    ''' IdFormularioTab goes into every tab; otherwise it goes only into the tab with the same id.
    ''' Tabs must already be built, which is why this runs after OrganizarCamposEnTabs__.
    ''' </summary>
    Protected Overridable Sub CargarElementosDiseno_(ByRef aXMLForm As System.Xml.XmlNode, ByVal SoloBotones As Boolean)
        Try

            MiFormulario._ElementosDiseno.Clear()

            ' The helper receives the form. The loop below spreads whatever _ElementosDiseno holds
            ' after this call.
            cCatalogFormularioElementoDiseno.ElementosDisenoXFormulario_XMLV1(MiCom, MiFormulario, aXMLForm, SoloBotones)

            For Each auElto As cCatalogFormularioElementoDiseno In MiFormulario._ElementosDiseno
                If MiFormulario._Tabs IsNot Nothing Then
                    For Each cTab As cCatalogFormularioTab In MiFormulario._Tabs
                        If auElto.IdFormularioTab = "" Or auElto.IdFormularioTab = cTab.Id Then
                            If Not cTab.ElementosDiseno.Contains(auElto.Id) Then cTab.ElementosDiseno.Add(auElto, auElto.Id)
                        End If
                    Next
                End If
            Next

        Catch ex As Exception
            Me.TrataError(ex, "CargarElementosDiseno [" & MiFormulario.Nombre & "]")
        End Try
    End Sub

    Protected Overridable Function CargarCalculos__(Optional ByRef aXmlForm As System.Xml.XmlNode = Nothing) As Boolean
        ' "And" rather than "AndAlso" runs both loads even when the form-level one returns False.
        Return Me.CargarCalculo_Formulario__(aXmlForm) And Me.CargarCalculos_Campos__(aXmlForm)
    End Function
    ''' <summary>
    ''' Reads the root's "calculoformulario" and "calculo" nodes. The node name is matched
    ''' case-sensitively, unlike the other loops. The integer "tipo" attribute picks the event the
    ''' "calculo" text belongs to. A later node of the same type replaces the earlier value.
    ''' </summary>
    Protected Overridable Function CargarCalculo_Formulario__(ByRef aXmlForm As System.Xml.XmlNode) As Boolean
        Try

            For Each n As System.Xml.XmlNode In aXmlForm.ChildNodes

                Select Case n.Name
                    Case "calculoformulario", "calculo" '(calculoformulario.antes de insertar, .despues de insertar, .antes de borrar, .antes de guardar)
                        Dim Tipo As cFormularioEventoCampo.eTipoEventoCampo = cUtilXML.IntAttribute(n, "tipo", 0)
                        Select Case Tipo

                            ' Each general calculation node replaces the previous one. When its
                            ' load fails, the marking of participating fields is skipped.
                            Case cFormularioEventoCampo.eTipoEventoCampo.Calculo, cFormularioEventoCampo.eTipoEventoCampo.Formulario_Calculo_General_Del_formulario
                                MiFormulario._CalculoGeneralDelFormulario = New cCalculo_GeneralDelFormulario(MiCom)
                                If Not MiFormulario._CalculoGeneralDelFormulario.LoadXXML(n, MiFormulario.Nombre, MiFormulario.Nombre) Then Continue For

                                ' Marcamos los campos que participan del calculo.
                                Dim CalLocase As String = MiFormulario._CalculoGeneralDelFormulario.StrCalculo.ToLower
                                If MiFormulario._CamposFormulario Is Nothing Then Continue For
                                For Each Campo As cCatalogProcesoCampo In MiFormulario._CamposFormulario
                                    ' Fields are referenced in a formula as [@valmelor!column] and
                                    ' compared in lower case. Example: column IMPORTE matches
                                    ' "[@valmelor!importe]".
                                    If CalLocase.Contains("[@valmelor!" & Campo.ColumnName.ToLower & "]") Then
                                        Campo.Calculo_ParticipoEnElCampoGeneralDelFormulario = True
                                    End If
                                Next

                            Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_Antes_de_cargar_datos
                                MiFormulario._SQLCalculoAntesDeCargarDatos = cUtilXML.strAttribute(n, "calculo", "")
                            Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_Despues_de_cargar_datos
                                MiFormulario._SQLCalculoDespuesDeCargarDatos = cUtilXML.strAttribute(n, "calculo", "")
                            Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_ValidadorDel_formulario
                                MiFormulario.Validador = New cCalculo_ValidacionDelFormulario(MiCom, cUtilXML.strAttribute(n, "calculo", ""))
                            Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_Antes_de_guardar
                                MiFormulario._SQLCalculoAntesDeGuardar = cUtilXML.strAttribute(n, "calculo", "")
                            Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_Antes_de_insertar
                                MiFormulario._SQLCalculoAntesDeInsertar = cUtilXML.strAttribute(n, "calculo", "")
                            Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_En_Vez_de_Insertar
                                MiFormulario._SQLCalculoEnVezDeInsertar = cUtilXML.strAttribute(n, "calculo", "")
                            Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_En_vez_de_guardar
                                MiFormulario._SQLCalculoEnVezDeGuardar = cUtilXML.strAttribute(n, "calculo", "")
                            Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_Despues_de_guardar
                                MiFormulario._SQLCalculoDespuesDeGuardar = cUtilXML.strAttribute(n, "calculo", "")
                            Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_Despues_de_Insertar
                                MiFormulario._SQLCalculoDespuesDeInsertar = cUtilXML.strAttribute(n, "calculo", "")
                            Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_Antes_de_Borrar
                                MiFormulario._SQLValidadorAntesDeBorrar = cUtilXML.strAttribute(n, "calculo", "")
                            Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_En_Vez_de_Borrar
                                MiFormulario._SQLCalculoEnVezDeBorrar = cUtilXML.strAttribute(n, "calculo", "")
                            Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_Despues_de_Borrar
                                MiFormulario._SQLCalculoDespuesDeBorrar = cUtilXML.strAttribute(n, "calculo", "")
                        End Select

                End Select
            Next

        Catch ex As Exception
            Me.TrataError(ex, "CargarCalculo_Formulario__ [" & MiFormulario.Nombre & "]")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the "calculo" children of each field node with tipo 0 to 3 as field calculations. It
    ''' keeps one calculation per field in _Calculos and records, in both directions, which fields
    ''' each formula reads. Calculations are sorted only when some have a nonzero Orden. Design
    ''' element calculations are loaded last, after the design elements themselves.
    ''' </summary>
    Protected Overridable Function CargarCalculos_Campos__(ByRef aXmlForm As System.Xml.XmlNode) As Boolean
        Try

            Dim CalculosHayQueOrdenarlos As Boolean = False
            MiFormulario._Calculos.Clear()
            For Each n As System.Xml.XmlNode In aXmlForm.ChildNodes
                If n.Name.ToLower.Trim = "campo" Then
                    Dim auIdCampo As String = cUtilXML.strAttribute(n, "id", "")
                    For Each Cal As System.Xml.XmlNode In n.ChildNodes

                        If Cal.Name.ToLower.Trim = "calculo" Then
                            Dim auTipoCalculo As String = cUtilXML.strAttribute(Cal, "tipo", "0").Trim
                            ' A substring test: single values "0" to "3" pass, while values such
                            ' as "4" or "10" do not. The same nodes with tipo other than "0" are
                            ' also read as actions by CargarAccionesCampos_XCampo__.
                            If "0_1_2_3".Contains(auTipoCalculo) Then
                                Dim AuxCalculo As New cCalculo_Campo(MiCom)
                                AuxCalculo.LoadXXML(Cal, MiFormulario.Nombre, auIdCampo)
                                CalculosHayQueOrdenarlos = CalculosHayQueOrdenarlos Or AuxCalculo.Orden <> 0
                                ' The target field comes from the calculation's own NombreColumna,
                                ' not from the parent node's id. A column with no matching field
                                ' is skipped.
                                Dim auNbCampo As String = MiFormulario.NombreCampoXNombrecolumna(AuxCalculo.NombreColumna)

                                If auNbCampo <> String.Empty Then
                                    If MiFormulario.CamposFormulario.Contains(auNbCampo) Then
                                        Dim auCp As cCatalogProcesoCampo = CType(MiFormulario.CamposFormulario(auNbCampo), cCatalogProcesoCampo)
                                        If auCp.Calculo IsNot Nothing Then
                                            ' The resolver decides which of the two calculations
                                            ' remains as auCp.Calculo. If the old one is kept,
                                            ' _Calculos keeps its entry and the Add below does
                                            ' nothing.
                                            cCatalogProcesoCampo.ResolverConflictoConCalculosDeCampo(auCp, AuxCalculo)
                                            ' When the calculation just read won, drops the entry
                                            ' already stored under this field's name, so the Add
                                            ' below can register it.
                                            If MiFormulario._Calculos.Contains(auNbCampo) And auCp.Calculo Is AuxCalculo Then
                                                MiFormulario._Calculos.Remove(auNbCampo)
                                            End If
                                        Else
                                            auCp.Calculo = AuxCalculo
                                        End If
                                        If Not MiFormulario.Calculos.Contains(auNbCampo) Then MiFormulario.Calculos.Add(AuxCalculo, auNbCampo)

                                        AuxCalculo.MiCampo = auCp
                                        'Marcamos los campos que se modifican por este calculo del campo
                                        For Each auCPLoop As cCatalogProcesoCampo In MiFormulario.CamposFormulario
                                            Dim auCampoNbCampo As String = auCPLoop.Nombre
                                            If AuxCalculo.StrCalculo.ToLower.Contains("[@valmelor!" & auCPLoop.ColumnName.ToLower & "]") Then
                                                If Not auCp.Calculo_SoyModificadoPor.Contains(auCPLoop.Nombre) Then auCp.Calculo_SoyModificadoPor.Add(auCPLoop, auCPLoop.Nombre)
                                                If Not auCPLoop.Calculo_ModificoA.Contains(auCp.Nombre) Then auCPLoop.Calculo_ModificoA.Add(auCp, auCp.Nombre)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            If CalculosHayQueOrdenarlos Then MiFormulario.OrdenarCalculos()
            MiFormulario.CargarCalculosDeElementosDeDiseno()

            Return True
        Catch ex As Exception
            Me.TrataError(ex, "CargarCalculos_Campos [" & MiFormulario.Nombre & "]")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Passes each "campo" node to CargarAccionesCampos_XCampo__. Returns False only when an
    ''' exception escapes the loop.
    ''' </summary>
    Public Overridable Function CargarAccionesCampos_XFormulario__(ByRef aXMlForm As XmlNode) As Boolean
        Try

            For Each n As System.Xml.XmlNode In aXMlForm.ChildNodes
                If n.Name.ToLower.Trim = "campo" Then Me.CargarAccionesCampos_XCampo__(n)
            Next

        Catch ex As Exception
            Me.TrataError(ex, "CargarAcciones_XFormulario [" & MiFormulario.Nombre & "]")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the event actions of one field node. Each "calculo" child whose tipo is not empty and
    ''' not "0" is read as an event and attached to the field named by its column. The "campo"
    ''' attribute is used only to label error messages.
    ''' </summary>
    Public Overridable Function CargarAccionesCampos_XCampo__(ByRef aXMlCampo As XmlNode) As Boolean
        Dim Campo As String = String.Empty
        Try

            Campo = cUtilXML.strAttribute(aXMlCampo, "campo", "")
            For Each Cal As System.Xml.XmlNode In aXMlCampo.ChildNodes
                If Cal.Name.ToLower.Trim = "calculo" Then
                    Dim auTipoCalculo As String = cUtilXML.strAttribute(Cal, "tipo", "0").Trim
                    If IsNull(auTipoCalculo) Or auTipoCalculo = "0" Then Continue For

                    Dim auCalc As New cFormularioEventoCampo(MiCom)
                    If auCalc.LoadXXML__(Cal) Then
                        Dim auNbCampo As String = MiFormulario.NombreCampoXNombrecolumna(auCalc.NombreColumna)
                        If MiFormulario._CamposFormulario.Contains(auNbCampo) Then
                            Dim auCampo As cCatalogProcesoCampo = CType(MiFormulario._CamposFormulario.Item(auNbCampo), cCatalogProcesoCampo)
                            auCalc.MiCampo = auCampo
                            ' Actions are keyed by event type, so a field holds one action per
                            ' type and the first one read is kept.
                            If Not auCampo.Acciones.Contains(auCalc.Tipo.ToString) Then
                                auCampo.Acciones.Add(auCalc, auCalc.Tipo.ToString)
                            ElseIf auCalc.Tipo = cFormularioEventoCampo.eTipoEventoCampo.Al_Editar_Registro_CampoFormulario Then
                                'El evento "al editar registro" lo configura el último que hay en el XML, independientemente de si lo contiene.
                                auCampo.Acciones.Remove(auCalc.Tipo.ToString)
                                auCampo.Acciones.Add(auCalc, auCalc.Tipo.ToString)
                            End If
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            Me.TrataError(ex, "CargarAcciones_XCampo [" & MiFormulario.Nombre & "." & Campo & "]")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads a form from a whole document that may also carry record ids and data. The document's
    ''' text is stored as MiXML, basic properties give phase 2, the structure and conditional
    ''' refresh give phase 3, and data read from the same node gives phase 4. Each flag can stop the
    ''' load early with True.
    ''' </summary>
    Public Overridable Function LoadXXML__(ByVal aXml As System.Xml.XmlDocument, Optional ByVal CargarEstructura As Boolean = True, Optional ByVal CargarDatos As Boolean = True, Optional ByVal aIdRegistroDatos As String = "", Optional ByVal aIdRegistroDatosPadre As String = "") As Boolean
        Try

            If aXml Is Nothing Then Return False

            MiFormulario.MiXML = aXml.InnerXml

            Dim aXMLForm As System.Xml.XmlNode = aXml.ChildNodes(0)
            If aXMLForm.Name.ToLower.Trim <> "form" Then
                ' A document whose first child is not "form" clears the stored text, so no later
                ' step reparses it.
                MiFormulario.MiXML = Nothing
                Return False
            End If

            ' Ids passed as arguments override the "idregistrodatos" and "idregistrodatospadre"
            ' attributes. Those attributes are used only when the argument is empty.
            If Not cUtilCadena.IsNull(aIdRegistroDatos) Then
                MiFormulario.IdRegistroDatos = aIdRegistroDatos
            Else
                MiFormulario.IdRegistroDatos = cUtilXML.strAttribute(aXMLForm, "idregistrodatos", "")
            End If
            If Not cUtilCadena.IsNull(aIdRegistroDatosPadre) Then
                MiFormulario.IdRegistroDatosPadre = aIdRegistroDatosPadre
            Else
                MiFormulario.IdRegistroDatosPadre = cUtilXML.strAttribute(aXMLForm, "idregistrodatospadre", "")
            End If

            Me.CargarFormulario_DatosBasicos_XMLV1(aXMLForm)
            MiFormulario.DatosComparacion = Nothing

            MiFormulario.EstadoDecarga = cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase2_CargaElemental

            If Not CargarEstructura Then Return True

            ' Calls the overridable public entry, so a subclass override applies here too. The
            ' node is passed ByRef and stays the same one used for the data load below.
            If Not Me.CargarEstructuraFormulario(, aXMLForm) Then Return False

            Me.MiFormulario.ActualizarFormularioCondicional(False)

            MiFormulario.EstadoDecarga = cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura

            If Not CargarDatos Then Return True

            If Not MiFormulario.CargarDatosDelformularioXXML__(aXMLForm, Nothing) Then Return False

            MiFormulario.EstadoDecarga = cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos

            Return True

        Catch ex As Exception
            Me.TrataError(ex, "LoadXXML__")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the display order of fields and design elements. Within each tab, items are sorted by
    ''' vertical position, then horizontal. The tabs are then joined in tab order into one list.
    ''' Returns Nothing when the form has no field or design element collection.
    ''' </summary>
    Public Overrides Function CargarOrdenCamposBotones() As System.Collections.ArrayList
        Try

            Dim SoloBotones As Boolean = (MiFormulario.Estilo = cCatalogFormulario.eEstiloTabs.sxNeutro)

            If MiFormulario.CamposFormulario Is Nothing Or MiFormulario.ElementosDiseno Is Nothing Then Return Nothing

            Dim Mostrartextos As Boolean = MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_MOSTRARETIQUETAS")
            Dim MostrarElementosDiseno As Boolean = MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_MOSTRARELEMENTOSHTML")

            Dim AuColCaja As New Collection
            ' Each tab gets its own ordered collection, keyed in AuColCaja by tab id.
            For Each AuTab As cCatalogFormularioTab In MiFormulario.Tabs
                Dim Auparte As New Collection
                AuColCaja.Add(Auparte, AuTab.Id)
                'Generamos la colección de Cajas del formulario que contendrá la de campos y Elementos de Diseño en Columnas.

                'Empezamos con los campos del formulario

                For Each CAmpo As cCatalogProcesoCampo In AuTab.Campos
                    ' Insertion sort into a 1-based Collection. aux is the position of the field
                    ' being compared, and the new field is inserted before it. Example: with
                    ' fields at Y=10 and Y=20, a field at Y=15 goes before position 2. Equal
                    ' positions keep the earlier field first.
                    Dim aux As Integer = 0
                    Dim Anadida As Boolean = False
                    For Each Caja As cCatalogProcesoCampo In Auparte
                        aux += 1
                        If CAmpo.Y < Caja.Y Then
                            If Not Auparte.Contains(CAmpo.Nombre) Then Auparte.Add(CAmpo, CAmpo.Nombre, , aux)
                            Anadida = True : Exit For
                        ElseIf CAmpo.Y = Caja.Y And CAmpo.X < Caja.X Then
                            If Not Auparte.Contains(CAmpo.Nombre) Then Auparte.Add(CAmpo, CAmpo.Nombre, , aux)
                            Anadida = True : Exit For
                        End If
                    Next
                    If Anadida = False Then If Not Auparte.Contains(CAmpo.Nombre) Then Auparte.Add(CAmpo, CAmpo.Nombre)
                Next

                'Añadimos ahora los elementos de diseño. Si estos estuviesen dentro de la misma categoría que los campos.
                Dim auAnchoCalc As Integer = 0
                For Each Elto As cCatalogFormularioElementoDiseno In AuTab.ElementosDiseno
                    auAnchoCalc += 1
                    ' Only elements shown in columns take part. Their Top and Left are compared
                    ' with other elements' Top and Left, and with fields' Y and X, so both kinds
                    ' share one order.
                    If Elto.Visible_En_columna = True Then
                        Dim Anadida As Boolean = False
                        ' Starts at 1 and grows after each comparison, so it is again the 1-based
                        ' position of the item being compared.
                        Dim aux As Integer = 1

                        For Each CajaCampoA As Object In Auparte
                            Dim CajaCampo As cCatalogProcesoCampo
                            If TypeOf CajaCampoA Is cCatalogFormularioElementoDiseno Then
                                Dim CajaElt As cCatalogFormularioElementoDiseno = CType(CajaCampoA, cCatalogFormularioElementoDiseno)
                                If Elto.Top < (CajaElt.Top) Then
                                    If Not Auparte.Contains(Elto.Id) Then Auparte.Add(Elto, Elto.Id, , aux)
                                    Anadida = True : Exit For
                                ElseIf Elto.Top = (CajaElt.Top) And Elto.Left < (CajaElt.Left) Then
                                    If Not Auparte.Contains(Elto.Id) Then Auparte.Add(Elto, Elto.Id, , aux)
                                    Anadida = True : Exit For
                                End If
                            Else
                                CajaCampo = CType(CajaCampoA, cCatalogProcesoCampo)
                                If Elto.Top < CajaCampo.Y Then
                                    If Not Auparte.Contains(Elto.Id) Then Auparte.Add(Elto, Elto.Id, , aux)
                                    Anadida = True : Exit For
                                ElseIf Elto.Top = (CajaCampo.Y) And Elto.Left < (CajaCampo.X) Then
                                    If Not Auparte.Contains(Elto.Id) Then Auparte.Add(Elto, Elto.Id, , aux)
                                    Anadida = True : Exit For
                                End If
                            End If

                            aux += 1
                        Next

                        If Anadida = False Then If Not Auparte.Contains(Elto.Id) Then Auparte.Add(Elto, Elto.Id)
                    End If
                Next
            Next

            'y añadimos las tabs desplegados
            Dim Colaux As New System.Collections.ArrayList
            ' An item already added from an earlier tab is not added again. A field placed in
            ' several tabs therefore appears once, at its first tab's position.
            For Each ColParte As Collection In AuColCaja

                For Each Elto As Object In ColParte
                    If Not Colaux.Contains(Elto) Then Colaux.Add(Elto)
                Next
            Next
            Return Colaux

        Catch ex As Exception
            Me.TrataError(ex, "CargarOrdenCamposBotones")
            Return Nothing
        End Try
    End Function
#End Region

End Class
