' Represents a form whose field values come from one data row or an XML node rather than from a
' lookup by record ID, and whose record ID is taken from that row. An instance built from another
' form keeps it in pSoyClonDe, and every SQL calculation property and the general calculation then
' read and write through that source. Clonar builds such an instance: it copies settings, clones
' data items, fields, tabs and design elements, then rebuilds the calculation dependency
' collections by matching names against the clone's own fields. Conditional forms are cleared, and
' the hidden-calculation hooks do nothing here. Structure should be loaded before Clonar runs,
' because cloning reads the design-element field directly.
Option Explicit On 

<Serializable()> _
Public Class cCatalogFormulario_ParaTabla
    Inherits cCatalogFormulario
    ''' <summary>
    ''' Clonar=new x
    ''' Formulario=un formulario del que creo yo mismo
    ''' Datos=Una fila de tabla</summary>
    Protected pSoyClonDe As cCatalogFormulario = Nothing

    'CUIDADO: aDatoProcesoFormulario es como un formulario fantasma que deja los datos en el formulario dinamico que una tabla ve clonado? o algo asi
    Public Sub New(ByVal aCom As cComunArea, ByVal aFormulario As cCatalogFormulario)
        MyBase.New(aCom)

        ' The source form is kept so that the calculation-SQL properties and the general
        ' calculation below resolve through it instead of through this instance's base storage.
        pSoyClonDe = aFormulario

        ' Both constructors turn auditing off for this kind of form.
        Auditable = False

    End Sub

    Public Sub New(ByVal aCom As cComunArea, ByVal aDatoProcesoFormulario As cDatoProcesoFormulario)
        MyBase.New(aCom)

        ' With no source form, every delegating property below falls back to MyBase, so this
        ' instance keeps its own calculation SQL.
        pSoyClonDe = Nothing

        Auditable = False
    End Sub

    Public Overrides ReadOnly Property SubFormulariosIncrustados() As Collection
        Get
            ' A fresh empty Collection is returned on each read, so this form never exposes
            ' embedded sub-forms, and anything a caller adds to the returned collection is
            ' discarded.
            Return New Collection
        End Get
    End Property


    Public Overrides ReadOnly Property ElementosDiseno() As Microsoft.VisualBasic.Collection
        Get
            ' Structure is loaded lazily, and only while loading has not reached phase 3. Once
            ' EstadoDecarga is at Fase3 or beyond, a missing element list is not reloaded here and
            ' an empty collection is returned instead.
            If pElementosDiseno Is Nothing AndAlso EstadoDecarga < eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura Then
                CargarEstructuraFormulario(False, Nothing)
            End If
            ' A conditional form, when one is set, supplies the design elements in place of this
            ' form's own. Returning an empty Collection rather than Nothing lets callers iterate
            ' without a null check.
            If Not FormularioCondicional Is Nothing Then
                Return FormularioCondicional.ElementosDiseno
            ElseIf pElementosDiseno Is Nothing Then
                Return New Collection
            Else
                Return pElementosDiseno
            End If

        End Get
    End Property

    ''' <summary>
    ''' En este formulario no se leen datos asociado con el ID, sino la primera fila de datos que se reciba
    ''' </summary>
    ''' <param name="CargarSoloLosCamposDeLaUnion">Si es true NO se actualiza el ID-de-registro del formulario</param>
    Public Overrides Function CargarDatosDelformularioXRow(ByRef SelDatos As _Comunes.cSelect_, ByVal CargarSoloLosCamposDeLaUnion As Boolean, Optional ByVal ReconstruyendoElFormulario As Boolean = False, Optional ByVal RefrescandoElFormulario As Boolean = False) As Boolean
        Try

            ' A refresh is treated as a rebuild, so the selections held by sub-form data items are
            ' reset in both cases.
            If RefrescandoElFormulario Then
                ReconstruyendoElFormulario = True
            End If
            ' Setting phase 3 before reading means that ElementosDiseno, if it is touched during
            ' the load, will not start a structure load partway through.
            EstadoDecarga = eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura
            Dim ComprobarDatosArchivo As Boolean = MiCom.ComprobarDatosArchivo

            ' An empty result is not a failure. The form is cleared, flagged as having no record,
            ' moved to phase 4, and True is returned without running the load hooks.
            If SelDatos.EOF Then
                LimpiarDatosDelFormulario(False)
                pSinRegistroDeDatos = True
                EstadoDecarga = eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos

                Return True
            End If

            ' Each hook gets its own freshly created empty-string object. Because the variable is
            ' reassigned before DespuesDeCargarDatos, whatever the first hook leaves in it never
            ' reaches the second.
            Dim DatosAntes As Object = New String(String.Empty)
            AntesDeCargarDatos(DatosAntes)

            For Each DP As cDatoProceso In DatosFormulario
                ' Union-only mode loads just the items whose ProcedeDeUnion is True. Full mode
                ' loads every item. For example, with the flag True, an item with ProcedeDeUnion
                ' False is skipped and keeps its previous value.
                If (CargarSoloLosCamposDeLaUnion And DP.ProcedeDeUnion) Or Not CargarSoloLosCamposDeLaUnion Then
                    If ReconstruyendoElFormulario AndAlso TypeOf DP Is cDatoProcesoFormulario Then
                        CType(DP, cDatoProcesoFormulario).Seleccionados = Nothing
                    End If

                    DP.ObjValor = SelDatos.CampoSiExiste(DP.fColumnName, Nothing)

                    ' The changed mark is cleared right after assignment, so the value just read
                    ' from the row does not count as a pending edit.
                    DP.DesMarcar_HaCambiado()
                    If ComprobarDatosArchivo AndAlso TypeOf DP Is cDatoProcesoArchivo Then
                        ' Stored file lengths come from a companion column named after the data
                        ' column plus "LDatos". For example, column "Foto" is read from
                        ' "FotoLDatos", and 0 is used as the fallback.
                        CType(DP, cDatoProcesoArchivo).SavedDataLength = SelDatos.CampoNumSiExiste(DP.fColumnName + "LDatos", 0)
                    End If
                End If
            Next

            If Not CargarSoloLosCamposDeLaUnion Then
                'Cargo el ID que en esta sobrecarga, se determina por la carga de datos (y no al reves como el resto de formularios)
                Dim aIdRegistroDatos As String = Convert.ToString(SelDatos.CampoSiExiste(Me.NbCampoID, Nothing))
                ' A blank ID, or one equal to the current ID, leaves IdRegistroDatos untouched, so
                ' the setter runs only on a real change. For example, a row with ID "" keeps the
                ' previous ID.
                If aIdRegistroDatos <> "" And aIdRegistroDatos <> IdRegistroDatos Then
                    IdRegistroDatos = aIdRegistroDatos
                End If
            End If

            ' Phase 4 is set before DespuesDeCargarDatos, so the after-load hook sees the form as
            ' fully loaded.
            EstadoDecarga = eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos

            DatosAntes = New String(String.Empty)
            DespuesDeCargarDatos(DatosAntes)
            ' The no-record flag is cleared only once the whole row has been applied without an
            ' exception.
            pSinRegistroDeDatos = False

            Return True
        Catch ex As Exception
            ' On any exception the error goes to TrataError and False is returned. EstadoDecarga
            ' is then left at phase 3 and pSinRegistroDeDatos is left unchanged.
            TrataError(ex, "CargarDatosDelformularioXRow", "", False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Field values are read from the "campo" child nodes of aXmlForm. Each node's id attribute is
    ''' mapped to a column name, and that column name selects the field that parses the node. The
    ''' second parameter is not read.
    ''' </summary>
    Public Overrides Function CargarDatosDelformularioXXML__(ByVal aXmlForm As System.Xml.XmlNode, ByVal ControlRecursividad_NoSeUSa As Microsoft.VisualBasic.Collection) As Boolean

        Dim CatProcesoCampo As cCatalogProcesoCampo
        Dim Id As String
        Dim aNombreColumn As String

        Try
            EstadoDecarga = eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura

            For Each XmlNod As System.Xml.XmlNode In aXmlForm.ChildNodes
                ' Node names are compared trimmed and lower-cased, so "Campo" and " CAMPO " both
                ' match. Nodes with other names are ignored.
                If XmlNod.Name.ToLower.Trim = "campo" Then

                    Id = _Comunes.cUtilXML.strAttribute(XmlNod, "id", "")

                    aNombreColumn = NombreCampoXNombrecolumna(Id)

                    ' An id that has no matching field is skipped silently rather than raising an
                    ' error.
                    If CamposFormulario.Contains(aNombreColumn) Then
                        CatProcesoCampo = CamposFormulario(aNombreColumn)
                        CatProcesoCampo.CargarDatoXXML__(XmlNod)
                    End If

                End If
            Next


            'La pasada de los hijos me apunta los CampoPadre, desde aqui le digo mis campos hijos
            If pCamposFormulario.Count > 0 Then
                ' Parent links are resolved only after every field has loaded its own node, and
                ' only when the form has at least one field.
                CargarCamposPadre__(aXmlForm, pCamposFormulario)
            End If


            ' As in the row load, phase 3 is held during parsing and phase 4 is set only after
            ' success. An exception leaves the form at phase 3.
            EstadoDecarga = eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos

            pSinRegistroDeDatos = False

            Return True

        Catch ex As Exception
            ' Failures are reported through TrataError and returned as False rather than thrown.
            TrataError(ex, "CargarDatosDelformularioXXML__", "", False)
            Return False
        End Try

    End Function


    Public Overrides Function LoadXNombre(ByVal aNombre As String, ByVal aEsquemaXML As cSys_EsquemaXMLBase, ByVal CargarEstructura As Boolean, ByVal CargarDatos As Boolean, ByVal aIdRegistroDatos As String, ByVal aIdRegistroDatosPadre As String, ByVal ActualizarFormularioCondicional As Boolean) As Boolean
        Dim OK As Boolean = MyBase.LoadXNombre(aNombre, aEsquemaXML, CargarEstructura, CargarDatos, aIdRegistroDatos, aIdRegistroDatosPadre, ActualizarFormularioCondicional)

        ' The conditional dynamic-form name is cleared after the base load, whether or not that
        ' load succeeded, so this form never carries one. The base result is returned unchanged.
        FormularioCondicional_DynaForm = ""

        Return OK
    End Function


    ''' <summary>
    ''' Returning True lets callers treat the skipped hidden-field calculation as a success.
    ''' </summary>
    Public Overrides Function CargarCamposOcultosXCalculos_() As Boolean
        'NO HAGO NADA ES PARA FORMULARIOS TABS nO NECESITO AHORA CALCULO OCULTOS VISIBLES CONDICIONALES
        Return True
    End Function


    'CALCULO = NO CALCULO
    Public Overrides Function CargarCamposOcultosXCalculos_DPLANV2() As Boolean
        'NO SE HACE NADA AQUI, SE EJECUTA UNO SOLO AL CARGAR E FORMULARIO PADRE
        Return True
    End Function

    Public Overrides Function ActualizarFormularioCondicional(ByVal Actualizar_FormularioCondicionado As Boolean) As Boolean
        'La carga de ese tipo de formss de hace con la carga XML, (en XMLtipoformulario=formulariodinamico)

        FormularioCondicional = Nothing
        ' The Actualizar_FormularioCondicionado flag is ignored and FormularioCondicional is
        ' always cleared. After this call, ElementosDiseno serves this form's own elements.
        Return True
    End Function

    Public Function Clonar(ByVal TRAZA As String) As cCatalogFormulario_ParaTabla
        Try

            ' The clone is built with Me as its source. Its calculation-SQL properties and general
            ' calculation therefore read and write through this form rather than holding copies.
            Dim Clonado As New cCatalogFormulario_ParaTabla(MiCom, Me)

            Clonado.TRAZA = TRAZA

            'Copia de las propiedades que se pasan y puedan cambiar:
            With Clonado
                ' Name, table, record and parent IDs, column names, style, title and load phase
                ' are assigned straight across, so the clone addresses the same table and record
                ' as the source.
                .Nombre = Me.Nombre

                .pCamposTipoFormulario = Nothing
                .pTablaDatos = Me.pTablaDatos
                .pNbTablaOriginal = Me.pNbTablaOriginal
                .IdRegistroDatos = Me.IdRegistroDatos
                .pSinRegistroDeDatos = Me.pSinRegistroDeDatos
                .IdRegistroDatosPadre = Me.IdRegistroDatosPadre

                .NombreColumnBaja = Me.NombreColumnBaja
                .pNombrecolumnaPadreId = Me.pNombrecolumnaPadreId
                .OmitirPadreId = Me.OmitirPadreId

                .NbCampoID = Me.NbCampoID
                .Ayuda = Me.Ayuda
                .pSqlCamposVista_OLD = Me.pSqlCamposVista_OLD
                .DynaPlantilla = Me.DynaPlantilla
                .TriggerAlter = Me.TriggerAlter

                .pEstilo = Me.pEstilo

                .ModoCalculo = Me.ModoCalculo

                .Titulo = Me.Titulo
                .EstadoDecarga = Me.EstadoDecarga

                ' Conditional and associated-form links, comparison data, the touched flag and
                ' unions are reset, so the clone starts detached from the source's relationships.
                .FormularioCondicional_DynaForm = ""
                .FormularioCondicional = Nothing
                .SoyFormularioCondicionalDe = Nothing

                .FormularioAsociado = Nothing
                .SoyFormularioAsociadoDe = Nothing
                .FormularioAsociadoSL = True
                .FormularioAsociadoMostrarBotonDeGrabar = True

                .DatosComparacion = Nothing
                .pSQLCamposComparacion = ""
                .ConDiferencias = False

                .pLoHanTocado = False

                .pUniones = Nothing

                ' Empty dependency and calculation collections are created here so that the
                ' relinking below fills them with the clone's own fields, never with the source's.
                .Calculo_ModificoA = New Collection
                .Calculo_ModificoAElemDis = New Collection
                .Calculo_SoyModificadoPor = New Collection

                .pCalculos = New Collection

                .PropiedadesAvanzadas = Me.PropiedadesAvanzadas

                If Not Me.Validador Is Nothing Then
                    ' The validator is rebuilt from the source's DynaValidador rather than
                    ' assigned, so the clone gets its own validator object. When the source has
                    ' none, the clone has none.
                    .Validador = New cCalculo_ValidacionDelFormulario(MiCom, Me.Validador.DynaValidador)
                Else
                    .Validador = Nothing
                End If

                .PostModificar = Me.PostModificar

                '19-feb-2008:Agrego  XML
                .MiXML = Me.MiXML
                .MiEsquemaXML = Me.MiEsquemaXML

                'Copio los tabs y actualizo los campos contenidos con los clonados nuevos:
                .pTabs = New Collection

                'Copio los datos y actualizo los campos contenidos con los clonados nuevos:
                .pDatosFormulario = New Collection
                ' Data items and fields start empty and are filled by the loops below. Tabs are
                ' also rebuilt from scratch.
                .pCamposFormulario = New Collection
            End With


            'Ahora que la pTablaDatos tiene los campos Clonados:
            For Each DP As cDatoProceso In DatosFormulario
                ' Sub-form data items are left out, so the clone only carries plain data items,
                ' keyed by name.
                If Not TypeOf DP Is cDatoProcesoFormulario Then

                    Dim DPClon As cDatoProceso = DP.Clonar 'ACuidado

                    DPClon.AddFormulario((Clonado), False)
                    ' The clone carries the source's Nombre, so it is registered under the same
                    ' key the source form would use. If DP already lists a form under that name,
                    ' the clone is not added, which avoids the duplicate-key error that
                    ' Collection.Add raises.
                    If Not DP.MisFormularios.Contains(Clonado.Nombre) Then
                        DP.MisFormularios.Add((Clonado), Clonado.Nombre)
                    End If
                    ' Two data items with the same Nombre would make Add throw. The catch then
                    ' makes the whole Clonar return Nothing.
                    Clonado.pDatosFormulario.Add(DPClon, DPClon.Nombre)

                End If
            Next
            Dim Campo As cCatalogProcesoCampo
            Dim CampoClone As cCatalogProcesoCampo
            For Each Campo In CamposFormulario
                If Not TypeOf Campo Is cCatalogProcesoCampo_Formulario Then
                    ' Sub-form fields are skipped to match the data-item loop. Each cloned field
                    ' is attached to the clone and bound to the clone's data item of the same
                    ' name. A field without such a data item makes Item throw, and Clonar then
                    ' returns Nothing.
                    CampoClone = Campo.clonar(True)
                    CampoClone.PropagarMiFormulario(Clonado)
                    CampoClone.MiDatoProceso = Clonado.DatosFormulario.Item(CampoClone.Nombre)
                    Clonado.pCamposFormulario.Add(CampoClone, CampoClone.Nombre)

                    ' Calculations are keyed by field name, and a missing one is added from the
                    ' cloned field so each calculated field of the source keeps a calculation in
                    ' the clone.
                    If Calculos.Contains(CampoClone.Nombre) AndAlso Not Clonado.Calculos.Contains(CampoClone.Nombre) Then
                        'Tiene Calculo y no me lo clonaron (por ejemplo por tener rol externo), se lo ponemos a mano:
                        Clonado.Calculos.Add(CampoClone.Calculo, CampoClone.Nombre)
                    End If
                End If
            Next

            'Actualizar los Calculos:
            For Each CampoOrigen As cCatalogProcesoCampo In CamposFormulario

                'Buscar el equivalente en PW:
                For Each CampoDestino As cCatalogProcesoCampo In Clonado.CamposFormulario

                    ' Each source field is paired with the clone field of the same name by nested
                    ' scans. Its dependency lists are then rebuilt from the clone's fields found
                    ' by name. Entries naming fields absent from the clone, such as skipped
                    ' sub-form fields, are dropped.
                    If CampoOrigen.Nombre = CampoDestino.Nombre Then
                        'Tengo el origen y el destino

                        'Calculo_SoyModificadoPor:
                        For Each CampoAux As cCatalogProcesoCampo In CampoOrigen.Calculo_SoyModificadoPor
                            'Si el campo auxoliar esta en el formulario clonado, le referencio ese nuevo campo auxiliar
                            If Clonado.CamposFormulario.Contains(CampoAux.Nombre) Then
                                Dim C1 As cCatalogProcesoCampo = Clonado.CamposFormulario.Item(CampoAux.Nombre)
                                ' The Contains check keeps the name-keyed collection free of
                                ' duplicate keys when the same dependency appears twice.
                                If CampoDestino.Calculo_SoyModificadoPor.Contains(C1.Nombre) = False Then
                                    CampoDestino.Calculo_SoyModificadoPor.Add(C1, C1.Nombre)
                                End If

                                If C1.MiFormulario.TRAZA = "" Then

                                End If

                            End If

                        Next

                        'Calculo_ModificoA:
                        For Each CampoAux As cCatalogProcesoCampo In CampoOrigen.Calculo_ModificoA
                            'Si el campo auxoliar esta en el formulario clonado, le referencio ese nuevo campo auxiliar
                            If Clonado.CamposFormulario.Contains(CampoAux.Nombre) Then
                                Dim C1 As cCatalogProcesoCampo = Clonado.CamposFormulario.Item(CampoAux.Nombre)
                                If CampoDestino.Calculo_ModificoA.Contains(C1.Nombre) = False Then
                                    CampoDestino.Calculo_ModificoA.Add(C1, C1.Nombre)
                                End If
                                If C1.MiFormulario.TRAZA = "" Then
                                End If

                            End If

                        Next

                    End If
                Next
            Next

            ' The clone's general-calculation field is cleared first, and a new object is created
            ' only when the source has a general calculation.
            Clonado.pCalculoGeneralDelFormulario = Nothing
            If Me.CalculoGeneralDelFormulario IsNot Nothing Then
                Clonado.pCalculoGeneralDelFormulario = New cCalculo_GeneralDelFormulario(MiCom)
                Clonado.CalculoGeneralDelFormulario.NombreFormulario = Me.CalculoGeneralDelFormulario.NombreFormulario
                Clonado.CalculoGeneralDelFormulario.NombreColumna = Me.CalculoGeneralDelFormulario.NombreColumna
                Clonado.CalculoGeneralDelFormulario.StrCalculo = Me.CalculoGeneralDelFormulario.StrCalculo
            End If

            Dim Tab As cCatalogFormularioTab
            ' Each tab is rebuilt rather than cloned. ID, title, order and any VisibleByCalculo
            ' value are copied, while design elements and the on-load calculation start empty.
            For Each Tab In Tabs


                Dim TabClon As New cCatalogFormularioTab(MiCom)
                TabClon.setID = Tab.Id
                TabClon.SetTitulo = Tab.Titulo_
                TabClon.Orden = Tab.Orden
                If Tab.VisibleByCalculo.HasValue Then
                    TabClon.VisibleByCalculo = Tab.VisibleByCalculo
                End If
                TabClon.ElementosDiseno = New Collection
                TabClon.MiFormulario = Clonado
                TabClon.Calculo_OnLoad = Nothing

                TabClon.Campos = New Collection
                ' Tab membership is mapped to the clone's fields by name, and each mapped field's
                ' container is pointed at the new tab. Source fields missing from the clone, such
                ' as sub-form fields, are left out of the tab.
                For Each Ocpc As cCatalogProcesoCampo In Tab.Campos
                    If Clonado.pCamposFormulario.Contains(Ocpc.Nombre) Then
                        TabClon.Campos.Add((Clonado.pCamposFormulario.Item(Ocpc.Nombre)), Ocpc.Nombre)
                        CType(Clonado.pCamposFormulario.Item(Ocpc.Nombre), cCatalogProcesoCampo).MiTabBloqueContenedor = TabClon
                    End If
                Next
                ' Tabs are keyed by Id, so two source tabs with the same Id make Add throw, and
                ' Clonar returns Nothing.
                Clonado.pTabs.Add(TabClon, TabClon.Id)

            Next

            'Elementos de Diseño
            Clonado.pElementosDiseno = New Collection
            ' The field is read directly, not the lazy ElementosDiseno property, so structure must
            ' already be loaded. A Nothing list makes this loop throw, and Clonar then returns
            ' Nothing.
            For Each ECDis As cCatalogFormularioElementoDiseno In pElementosDiseno
                Dim Nuevo As cCatalogFormularioElementoDiseno = ECDis.Clonar(Clonado) 'Ojo, el clonado nuevo se crea dentro del elmto.
                If Not Clonado.pElementosDiseno.Contains(Nuevo.Id) Then
                    'Este If pasa, por que se clona en varios Tabs x el (cFormularioTabDiseño.Clonar) 
                    Nuevo.MiFormularioContenedor = Clonado
                    Clonado.pElementosDiseno.Add(Nuevo, Nuevo.Id)

                    'Ahora tengo que resolver las referencia calculos-elem.disen
                    'Calculo_SoyModificadoOnClickPor()
                    For Each CampoOrigen As cCatalogProcesoCampo In ECDis.Calculo_SoyModificadoOnClickPor
                        ' For each field that triggers the element on click, the clone field with
                        ' the same name and the new element are linked both ways. Fields not
                        ' present in the clone are not linked.
                        For Each campoDestino As cCatalogProcesoCampo In Clonado.CamposFormulario
                            If CampoOrigen.Nombre = campoDestino.Nombre Then
                                'Tengo el origen y el destino
                                If campoDestino.Calculo_CondicionoAElemDisOnClick.Contains(Nuevo.Id) = False Then
                                    campoDestino.Calculo_CondicionoAElemDisOnClick.Add(Nuevo, Nuevo.Id)
                                End If
                                If Nuevo.Calculo_SoyModificadoOnClickPor.Contains(campoDestino.Nombre) = False Then
                                    'No se utiliza ni esta inicializada
                                    Nuevo.Calculo_SoyModificadoOnClickPor.Add(campoDestino, campoDestino.Nombre)
                                End If

                            End If
                        Next
                    Next
                    'Calculo_SoyModificadoONLoadPor()
                    For Each CampoOrigen As cCatalogProcesoCampo In ECDis.Calculo_SoyModificadoONLoadPor
                        ' On-load links are rebuilt the same way as the on-click links, pairing
                        ' each listed source field with the clone field of the same name.
                        For Each campoDestino As cCatalogProcesoCampo In Clonado.CamposFormulario
                            If CampoOrigen.Nombre = campoDestino.Nombre Then
                                'Tengo el origen y el destino
                                If campoDestino.Calculo_ModificoAElemDisOnload.Contains(Nuevo.Id) = False Then
                                    campoDestino.Calculo_ModificoAElemDisOnload.Add(Nuevo, Nuevo.Id)

                                End If
                                If Nuevo.Calculo_SoyModificadoONLoadPor.Contains(campoDestino.Nombre) = False Then
                                    'No se utiliza ni esta inicializada
                                    Nuevo.Calculo_SoyModificadoONLoadPor.Add(campoDestino, campoDestino.Nombre)
                                End If

                            End If
                        Next
                    Next

                End If
            Next

            'Calculo_SoyModificadoPor() 
            For Each CampoOrigen As cCatalogProcesoCampo In Calculo_SoyModificadoPor
                ' Form-level dependencies are rebuilt by name. For each matched field, its
                ' on-click and on-load lists are also remapped to the clone's fields, and entries
                ' for fields absent from the clone are dropped.
                For Each campoDestino As cCatalogProcesoCampo In Clonado.CamposFormulario
                    If CampoOrigen.Nombre = campoDestino.Nombre Then
                        'Tengo el origen y el destino
                        If Clonado.Calculo_SoyModificadoPor.Contains(campoDestino.Nombre) = False Then
                            Clonado.Calculo_SoyModificadoPor.Add(campoDestino, campoDestino.Nombre)
                        End If
                        'Calculo_CondicionoAElemDisOnClick()
                        For Each CampoOrigenOnClick As cCatalogProcesoCampo In CampoOrigen.Calculo_CondicionoAElemDisOnClick
                            If Clonado.CamposFormulario.Contains(CampoOrigenOnClick.Nombre) Then
                                Dim campoDestinoOnClick As cCatalogProcesoCampo = Clonado.CamposFormulario.Item(CampoOrigenOnClick.Nombre)
                                If campoDestino.Calculo_CondicionoAElemDisOnClick.Contains(campoDestinoOnClick.Nombre) = False Then
                                    campoDestino.Calculo_CondicionoAElemDisOnClick.Add(campoDestinoOnClick, campoDestinoOnClick.Nombre)
                                End If

                                If campoDestinoOnClick.MiFormulario.TRAZA = "" Then

                                End If
                            End If
                        Next
                        'Calculo_ModificoAElemDisOnload()
                        For Each CampoOrigenOnLoad As cCatalogProcesoCampo In CampoOrigen.Calculo_ModificoAElemDisOnload
                            If Clonado.CamposFormulario.Contains(CampoOrigenOnLoad.Nombre) Then
                                Dim campoDestinoOnLoad As cCatalogProcesoCampo = Clonado.CamposFormulario.Item(CampoOrigenOnLoad.Nombre)
                                If campoDestino.Calculo_ModificoAElemDisOnload.Contains(campoDestinoOnLoad.Nombre) = False Then
                                    campoDestino.Calculo_ModificoAElemDisOnload.Add(campoDestinoOnLoad, campoDestinoOnLoad.Nombre)
                                End If

                                If campoDestinoOnLoad.MiFormulario.TRAZA = "" Then

                                End If
                            End If
                        Next
                    End If
                Next
            Next

            ' The clone is returned only after all relinking has finished.
            Return Clonado


        Catch ex As Exception
            TrataError(ex, "clonar", "", False)
            ' Any exception during cloning yields Nothing, so callers must check the result before
            ' using it.
            Return Nothing
        End Try
    End Function
    Public Overrides Function GuardarValoresDelFormulario_(Optional ByVal aIdRegistro As String = "", Optional ByRef Mensaje As String = "", Optional ByVal SeValidaFormularioAntesDeGuardar As Boolean = True, Optional ByVal SeValidaFormularioDEspuesDeGuardar As Boolean = True, Optional ByVal GuardarCamposSoloLectura As Boolean = False, Optional ByVal GrabarSiempre As Boolean = False, Optional ByVal InsertarNuevoRegistro As Boolean = False, Optional ByVal PadreIdNbColumn As String = "", Optional ByVal PadreIdValue As String = "", Optional ByVal ActualizarFormularioCondicionalDespuesDeGuardar As Boolean = True, Optional ByVal FormaParteDeUnaTransaccion As Boolean = False, Optional ByVal DesMarcarCampos_HACambiado As Boolean = True) As Boolean
        ' Saving is passed to the base class with every argument unchanged.
        Return MyBase.GuardarValoresDelFormulario_(aIdRegistro, Mensaje, SeValidaFormularioAntesDeGuardar, SeValidaFormularioDEspuesDeGuardar, GuardarCamposSoloLectura, GrabarSiempre, InsertarNuevoRegistro, PadreIdNbColumn, PadreIdValue, ActualizarFormularioCondicionalDespuesDeGuardar, FormaParteDeUnaTransaccion, DesMarcarCampos_HACambiado)
    End Function

    Public Overrides ReadOnly Property CalculoGeneralDelFormulario() As cCalculo_GeneralDelFormulario
        Get
            ' A clone resolves through its source, and the lookup follows the chain. For example,
            ' if C is cloned from B and B from A, C returns A's base value.
            If pSoyClonDe Is Nothing Then
                Return MyBase.CalculoGeneralDelFormulario
            Else
                Return pSoyClonDe.CalculoGeneralDelFormulario
            End If
        End Get
    End Property
    Public Overrides Property _CalculoGeneralDelFormulario() As cCalculo_GeneralDelFormulario
        Get
            If pSoyClonDe Is Nothing Then
                Return MyBase._CalculoGeneralDelFormulario
            Else
                Return pSoyClonDe._CalculoGeneralDelFormulario
            End If
        End Get
        Set(ByVal value As cCalculo_GeneralDelFormulario)
            ' Writes follow the same chain, so setting this on a clone changes the source and
            ' every other clone sharing it.
            If pSoyClonDe Is Nothing Then
                MyBase._CalculoGeneralDelFormulario = value
            Else
                pSoyClonDe._CalculoGeneralDelFormulario = value
            End If
        End Set
    End Property
    Public Overrides ReadOnly Property SQLCalculoAntesDeCargarDatos() As String
        Get
            ' Every calculation-SQL pair below follows the same rule: a form with no source uses
            ' its own base storage, and a clone reads and writes its source's value.
            If pSoyClonDe Is Nothing Then
                Return MyBase.SQLCalculoAntesDeCargarDatos
            Else
                Return pSoyClonDe.SQLCalculoAntesDeCargarDatos
            End If
        End Get
    End Property
    Public Overrides Property _SQLCalculoAntesDeCargarDatos() As String
        Get
            ' The underscore variant is the writable one, so assigning SQL on a clone changes the
            ' SQL that the source and its other clones run before loading data.
            If pSoyClonDe Is Nothing Then
                Return MyBase._SQLCalculoAntesDeCargarDatos
            Else
                Return pSoyClonDe._SQLCalculoAntesDeCargarDatos
            End If
        End Get
        Set(ByVal value As String)
            If pSoyClonDe Is Nothing Then
                MyBase._SQLCalculoAntesDeCargarDatos = value
            Else
                pSoyClonDe._SQLCalculoAntesDeCargarDatos = value
            End If
        End Set
    End Property
    Public Overrides ReadOnly Property SQLCalculoDespuesDeCargarDatos() As String
        Get
            ' After-load SQL resolves through the source chain in the same way as before-load SQL.
            If pSoyClonDe Is Nothing Then
                Return MyBase.SQLCalculoDespuesDeCargarDatos
            Else
                Return pSoyClonDe.SQLCalculoDespuesDeCargarDatos
            End If
        End Get
    End Property
    Public Overrides Property _SQLCalculoDespuesDeCargarDatos() As String
        Get
            If pSoyClonDe Is Nothing Then
                Return MyBase._SQLCalculoDespuesDeCargarDatos
            Else
                Return pSoyClonDe._SQLCalculoDespuesDeCargarDatos
            End If
        End Get
        Set(ByVal value As String)
            If pSoyClonDe Is Nothing Then
                MyBase._SQLCalculoDespuesDeCargarDatos = value
            Else
                pSoyClonDe._SQLCalculoDespuesDeCargarDatos = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Before-insert SQL on a clone is always the source's, so clones share one insert preparation
    ''' script.
    ''' </summary>
    Public Overrides ReadOnly Property SQLCalculoAntesDeInsertar() As String
        Get
            If pSoyClonDe Is Nothing Then
                Return MyBase.SQLCalculoAntesDeInsertar
            Else

                Return pSoyClonDe.SQLCalculoAntesDeInsertar
            End If
        End Get
    End Property
    Public Overrides Property _SQLCalculoAntesDeInsertar() As String
        Get
            If pSoyClonDe Is Nothing Then
                Return MyBase._SQLCalculoAntesDeInsertar
            Else
                Return pSoyClonDe._SQLCalculoAntesDeInsertar
            End If
        End Get
        Set(ByVal value As String)
            ' Assigning through a clone stores the script on the source, not on the clone.
            If pSoyClonDe Is Nothing Then
                MyBase._SQLCalculoAntesDeInsertar = value
            Else
                pSoyClonDe._SQLCalculoAntesDeInsertar = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Before-save SQL resolves through the source chain in the same way.
    ''' </summary>
    Public Overrides ReadOnly Property SQLCalculoAntesDeGuardar() As String
        Get
            If pSoyClonDe Is Nothing Then
                Return MyBase.SQLCalculoAntesDeGuardar
            Else
                Return pSoyClonDe.SQLCalculoAntesDeGuardar
            End If
        End Get
    End Property
    Public Overrides Property _SQLCalculoAntesDeGuardar() As String
        Get
            If pSoyClonDe Is Nothing Then
                Return MyBase._SQLCalculoAntesDeGuardar
            Else
                Return pSoyClonDe._SQLCalculoAntesDeGuardar
            End If
        End Get
        Set(ByVal value As String)
            If pSoyClonDe Is Nothing Then
                MyBase._SQLCalculoAntesDeGuardar = value
            Else
                pSoyClonDe._SQLCalculoAntesDeGuardar = value
            End If
        End Set
    End Property
    Public Overrides ReadOnly Property SQLCalculoEnVezDeInserar() As String
        Get
            ' This read-only name differs in spelling from its writable pair,
            ' _SQLCalculoEnVezDeInsertar. Both resolve through the same source chain.
            If pSoyClonDe Is Nothing Then
                Return MyBase.SQLCalculoEnVezDeInserar
            Else
                Return pSoyClonDe.SQLCalculoEnVezDeInserar
            End If
        End Get
    End Property
    Public Overrides Property _SQLCalculoEnVezDeInsertar() As String
        Get
            If pSoyClonDe Is Nothing Then
                Return MyBase._SQLCalculoEnVezDeInsertar
            Else
                Return pSoyClonDe._SQLCalculoEnVezDeInsertar
            End If
        End Get
        Set(ByVal value As String)
            If pSoyClonDe Is Nothing Then
                MyBase._SQLCalculoEnVezDeInsertar = value
            Else
                pSoyClonDe._SQLCalculoEnVezDeInsertar = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Instead-of-save SQL on a clone comes from its source.
    ''' </summary>
    Public Overrides ReadOnly Property SQLCalculoEnVezDeGuardar() As String
        Get
            If pSoyClonDe Is Nothing Then
                Return MyBase.SQLCalculoEnVezDeGuardar
            Else
                Return pSoyClonDe.SQLCalculoEnVezDeGuardar
            End If
        End Get
    End Property
    Public Overrides Property _SQLCalculoEnVezDeGuardar() As String
        Get
            If pSoyClonDe Is Nothing Then
                Return MyBase._SQLCalculoEnVezDeGuardar
            Else
                Return pSoyClonDe._SQLCalculoEnVezDeGuardar
            End If
        End Get
        Set(ByVal value As String)
            If pSoyClonDe Is Nothing Then
                MyBase._SQLCalculoEnVezDeGuardar = value
            Else
                pSoyClonDe._SQLCalculoEnVezDeGuardar = value
            End If
        End Set
    End Property
    Public Overrides ReadOnly Property SQLCalculoDespuesInsertar() As String
        Get
            ' This read-only name differs in form from its writable pair,
            ' _SQLCalculoDespuesDeInsertar. Both still resolve through the source chain.
            If pSoyClonDe Is Nothing Then
                Return MyBase.SQLCalculoDespuesInsertar
            Else
                Return pSoyClonDe.SQLCalculoDespuesInsertar
            End If
        End Get
    End Property
    Public Overrides Property _SQLCalculoDespuesDeInsertar() As String
        Get
            If pSoyClonDe Is Nothing Then
                Return MyBase._SQLCalculoDespuesDeInsertar
            Else
                Return pSoyClonDe._SQLCalculoDespuesDeInsertar
            End If
        End Get
        Set(ByVal value As String)
            If pSoyClonDe Is Nothing Then
                MyBase._SQLCalculoDespuesDeInsertar = value
            Else
                pSoyClonDe._SQLCalculoDespuesDeInsertar = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' After-save SQL resolves through the source chain in the same way.
    ''' </summary>
    Public Overrides ReadOnly Property SQLCalculoDespuesDeGuardar() As String
        Get
            If pSoyClonDe Is Nothing Then
                Return MyBase.SQLCalculoDespuesDeGuardar
            Else
                Return pSoyClonDe.SQLCalculoDespuesDeGuardar
            End If
        End Get
    End Property
    Public Overrides Property _SQLCalculoDespuesDeGuardar() As String
        Get
            If pSoyClonDe Is Nothing Then
                Return MyBase._SQLCalculoDespuesDeGuardar
            Else
                Return pSoyClonDe._SQLCalculoDespuesDeGuardar
            End If
        End Get
        Set(ByVal value As String)
            If pSoyClonDe Is Nothing Then
                MyBase._SQLCalculoDespuesDeGuardar = value
            Else
                pSoyClonDe._SQLCalculoDespuesDeGuardar = value
            End If
        End Set
    End Property
    Public Overrides ReadOnly Property SQLValidadorAntesDeBorrar() As String
        Get
            ' The before-delete validator SQL also comes from the source, so a clone validates
            ' deletions with the source's script.
            If pSoyClonDe Is Nothing Then
                Return MyBase.SQLValidadorAntesDeBorrar
            Else
                Return pSoyClonDe.SQLValidadorAntesDeBorrar
            End If
        End Get
    End Property
    Public Overrides Property _SQLValidadorAntesDeBorrar() As String
        Get
            If pSoyClonDe Is Nothing Then
                Return MyBase._SQLValidadorAntesDeBorrar
            Else
                Return pSoyClonDe._SQLValidadorAntesDeBorrar
            End If
        End Get
        Set(ByVal value As String)
            If pSoyClonDe Is Nothing Then
                MyBase._SQLValidadorAntesDeBorrar = value
            Else
                pSoyClonDe._SQLValidadorAntesDeBorrar = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Instead-of-delete SQL on a clone comes from its source.
    ''' </summary>
    Public Overrides ReadOnly Property SQLCalculoEnVezDeBorrar() As String
        Get
            If pSoyClonDe Is Nothing Then
                Return MyBase.SQLCalculoEnVezDeBorrar
            Else
                Return pSoyClonDe.SQLCalculoEnVezDeBorrar
            End If
        End Get
    End Property
    Public Overrides Property _SQLCalculoEnVezDeBorrar() As String
        Get
            If pSoyClonDe Is Nothing Then
                Return MyBase._SQLCalculoEnVezDeBorrar
            Else
                Return pSoyClonDe._SQLCalculoEnVezDeBorrar
            End If
        End Get
        Set(ByVal value As String)
            If pSoyClonDe Is Nothing Then
                MyBase._SQLCalculoEnVezDeBorrar = value
            Else
                pSoyClonDe._SQLCalculoEnVezDeBorrar = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' After-delete SQL resolves through the source chain in the same way.
    ''' </summary>
    Public Overrides ReadOnly Property SQLCalculoDespuesDeBorrar() As String
        Get
            If pSoyClonDe Is Nothing Then
                Return MyBase.SQLCalculoDespuesDeBorrar
            Else
                Return pSoyClonDe.SQLCalculoDespuesDeBorrar
            End If
        End Get
    End Property
    Public Overrides Property _SQLCalculoDespuesDeBorrar() As String
        Get
            If pSoyClonDe Is Nothing Then
                Return MyBase._SQLCalculoDespuesDeBorrar
            Else
                Return pSoyClonDe._SQLCalculoDespuesDeBorrar
            End If
        End Get
        Set(ByVal value As String)
            ' Setting after-delete SQL on a clone writes it to the source, so every form sharing
            ' that source sees the change.
            If pSoyClonDe Is Nothing Then
                MyBase._SQLCalculoDespuesDeBorrar = value
            Else
                pSoyClonDe._SQLCalculoDespuesDeBorrar = value
            End If
        End Set
    End Property
End Class
