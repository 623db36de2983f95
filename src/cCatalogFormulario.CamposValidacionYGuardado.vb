' Manages a form's field calculations, field and data objects, tabs, clearing, reloading,
' validation and saving. OrdenarCalculos and CargarCalculosDeElementosDeDiseno order the
' calculations and link each design element to the fields its calculation strings read.
' CargarCamposOcultosXCalculos_ then moves calculated fields that sit in no tab into a tab. The
' field and data loaders reuse entries already held in pCamposFormulario and pDatosFormulario, and
' a conditional form shares its parent's data objects. When FormularioCondicional is set, clearing
' and validation go to that form instead of this one, and refreshing clears the data before it
' resets the definition and reloads it by name.
#Region " Imports "

Imports System
Imports System.Data.SqlClient
Imports System.XML
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.web.security

Imports _Comunes
Imports _Comunes.Constantes

#End Region

Partial Public Class cCatalogFormulario
    Inherits cCatalogComponentePlan

    ''' <summary>
    ''' When the configuration flag is on, rebuilds pCalculos as an insertion sort by Orden, keyed
    ''' by the field name of each calculation's column. Each calculation goes before the first one
    ''' already placed with a strictly greater Orden, so equal orders keep their old relative order.
    ''' Example: orders 3, 1, 2 give [3], then [1, 3], then 2 passes 1 (auxCont becomes 2) and goes
    ''' before 3 at position 2, giving [1, 2, 3]. A later calculation with a field name already
    ''' present is dropped and the first one kept. When the flag is off, nothing changes.
    ''' </summary>
    Public Sub OrdenarCalculos()
        If Me.MiCom.Habilitado("CONFIG_FORM_ORDENAR_CALCULOS") Then
            ' The old collection is kept for iteration while the new one is filled, because the
            ' loop adds to pCalculos.
            Dim pCalculosOld As Collection = Me.pCalculos
            Me.pCalculos = New Collection
            For Each Cal As cCalculo_Campo In pCalculosOld
                Dim NbCampoCalculo As String = NombreCampoXNombrecolumna(Cal.NombreColumna)
                Dim auxCont As Integer = 1
                For Each calnew As cCalculo_Campo In pCalculos
                    If calnew.Orden > Cal.Orden Then
                        If pCalculos.Contains(NbCampoCalculo) Then
                            Exit For
                        Else
                            ' The Before argument of Collection.Add is a 1-based position, which
                            ' auxCont counts alongside the loop.
                            pCalculos.Add(Cal, NbCampoCalculo, auxCont)
                            ' Leaves the inner For Each at once, so the collection is not iterated
                            ' again after it has just been changed.
                            GoTo yacalculado
                        End If
                    End If
                    auxCont += 1
                Next
yacalculado:
                ' Handles a calculation with no greater Orden in the new list by appending it, and
                ' also stops a duplicate name that ended the scan early from being added.
                If Not pCalculos.Contains(NbCampoCalculo) Then
                    pCalculos.Add(Cal, NbCampoCalculo)
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Makes three passes over the design elements, one each for the onload, onclick and onhover
    ''' calculations. Each pass records every field whose column token appears in the calculation on
    ''' both sides of the link. The element side is keyed by the field's Nombre and the field side
    ''' by the element's Id, so calling this again adds nothing twice. Nothing happens when
    ''' pElementosDiseno is Nothing.
    ''' </summary>
    Public Sub CargarCalculosDeElementosDeDiseno()

        If Not pElementosDiseno Is Nothing Then

            For Each Ed As cCatalogFormularioElementoDiseno In pElementosDiseno
                'Recorrem tots els camps calculats onload perquè modifiquen als campshidden del formulari
                If Not Ed.Calculo_Onload Is Nothing Then
                    For Each c As cCatalogProcesoCampo In pCamposFormulario
                        ' A field is linked when its column appears as the exact token
                        ' "[@valmelor!column]", compared in lower case. The closing bracket stops a
                        ' column from matching a longer name that begins with it.
                        If Ed.Calculo_Onload.StrCalculo.ToLower.Contains("[@valmelor!" & c.ColumnName.ToLower & "]") Then
                            ' The Contains check guards Collection.Add, which throws when the key
                            ' is already present.
                            If Not Ed.Calculo_SoyModificadoONLoadPor.Contains(c.Nombre) Then
                                Ed.Calculo_SoyModificadoONLoadPor.Add(c, c.Nombre)
                            End If
                            If Not c.Calculo_ModificoAElemDisOnload.Contains(Ed.Id) Then
                                c.Calculo_ModificoAElemDisOnload.Add(Ed, Ed.Id)
                            End If
                        End If
                    Next
                End If
            Next

            ' Uses the same token matching as the onload pass, applied to the click calculation.
            For Each Ed As cCatalogFormularioElementoDiseno In pElementosDiseno
                If Not Ed.Calculo_OnClick Is Nothing Then
                    For Each c As cCatalogProcesoCampo In pCamposFormulario
                        If Ed.Calculo_OnClick.StrCalculo.ToLower.Contains("[@valmelor!" & c.ColumnName.ToLower & "]") Then
                            If Not Ed.Calculo_SoyModificadoOnClickPor.Contains(c.Nombre) Then
                                Ed.Calculo_SoyModificadoOnClickPor.Add(c, c.Nombre)
                            End If
                            If Not c.Calculo_CondicionoAElemDisOnClick.Contains(Ed.Id) Then
                                c.Calculo_CondicionoAElemDisOnClick.Add(Ed, Ed.Id)
                            End If
                        End If
                    Next
                End If
            Next

            ' The field side of the hover link is stored in the same collection the click pass
            ' fills, so a field's list can hold elements from both passes, each only once by Id.
            For Each Ed As cCatalogFormularioElementoDiseno In pElementosDiseno
                If Not Ed.Calculo_OnHover Is Nothing Then
                    For Each c As cCatalogProcesoCampo In pCamposFormulario
                        If Ed.Calculo_OnHover.StrCalculo.ToLower.Contains("[@valmelor!" & c.ColumnName.ToLower & "]") Then
                            If Not Ed.Calculo_SoyModificadoOnHoverPor.Contains(c.Nombre) Then
                                Ed.Calculo_SoyModificadoOnHoverPor.Add(c, c.Nombre)
                            End If
                            If Not c.Calculo_CondicionoAElemDisOnClick.Contains(Ed.Id) Then
                                c.Calculo_CondicionoAElemDisOnClick.Add(Ed, Ed.Id)
                            End If
                        End If
                    Next
                End If
            Next

        End If

    End Sub
    ''' <summary>
    ''' Finds each calculation's field that sits in no tab and places it, hidden, into a tab. Only
    ''' the first field in Calculo_SoyModificadoPor is examined, because both branches of the inner
    ''' loop exit. If that field is in a tab, the calculated field joins the same tab. Otherwise the
    ''' first tab is used, if any tabs exist. Calculations whose field is not in pCamposFormulario
    ''' are skipped. Any exception is reported through TrataError and gives False.
    ''' </summary>
    Public Overridable Function CargarCamposOcultosXCalculos_() As Boolean
        Try
            Dim Captado As Boolean

            For Each Cal As cCalculo_Campo In pCalculos
                Captado = False
                Dim AuxNombreCampo As String = NombreCampoXNombrecolumna(Cal.NombreColumna)

                'Si no està en un tab el camp 
                If FindTabXCampo(AuxNombreCampo) Is Nothing Then
                    If pCamposFormulario.Contains(AuxNombreCampo) Then
                        Dim Campo As cCatalogProcesoCampo
                        Campo = pCamposFormulario(AuxNombreCampo)

                        'Hem de mirar que el camp es visible establir els seus dependents (els camps que és modifica)
                        Dim AuxCatTab As cCatalogFormularioTab = Nothing
                        ' Example: calculated field TOTAL is modified by PRICE, and PRICE is in
                        ' tab B. TOTAL is hidden and added to tab B, and the loop ends.
                        For Each Dep As cCatalogProcesoCampo In Campo.Calculo_SoyModificadoPor
                            AuxCatTab = FindTabXCampo(Dep.Nombre)
                            If AuxCatTab Is Nothing Then
                                Exit For
                            Else
                                Campo.Visible_ = False
                                If Not AuxCatTab.Campos.Contains(Campo.Nombre) Then AuxCatTab.Campos.Add(Campo, Campo.Nombre)
                                Exit For
                            End If
                        Next

                        If AuxCatTab Is Nothing And Me.Tabs.Count > 0 Then
                            ' Tabs is indexed from 1, so this is the first tab in the order kept
                            ' by pAux_AddTab.
                            AuxCatTab = Me.Tabs(1)
                            Campo.Visible_ = False
                            If Not AuxCatTab.Campos.Contains(Campo.Nombre) Then AuxCatTab.Campos.Add(Campo, Campo.Nombre)
                        End If

                    End If
                End If

            Next

            Return True
        Catch ex As Exception
            Me.TrataError(ex, "CargarCamposOcultosXCalculos")
            Return False
        End Try
    End Function
    Public Overridable Function CargarCamposOcultosXCalculos_DPLANV2() As Boolean

    End Function

    ''' <summary>
    ''' Scans the tabs in order and returns the first one whose Campos collection has the field name
    ''' as a key, or Nothing when no tab holds it.
    ''' </summary>
    Private Function FindTabXCampo(ByVal NombreCampo As String) As cCatalogFormularioTab

        For Each t As cCatalogFormularioTab In Me.Tabs
            If t.Campos.Contains(NombreCampo) Then Return t
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the field object for a select row, reusing the one already in pCamposFormulario when
    ''' its key exists and not reloading it. The key is the upper-cased Campo value, or, for a
    ''' Formulario field, the name GetNombreXSubtipo builds from the raw Campo and Subtipo values. A
    ''' new field is built by the type factory, attached to this form and loaded from the row. It is
    ''' not added to pCamposFormulario here. Returns Nothing when the load fails or an exception
    ''' occurs.
    ''' </summary>
    Protected Overridable Function CargarCampoDelFormulario__(ByRef sel As _Comunes.cSelect_, ByVal AuxTipo As eTipoCampoformulario) As cCatalogProcesoCampo
        Try

            Dim AuxCampo As cCatalogProcesoCampo = Nothing
            Dim AuxCampoXName As String = sel.Campo("Campo").ToString.ToUpper
            If AuxTipo = eTipoCampoformulario.Formulario Then AuxCampoXName = cCatalogProcesoCampo_Formulario.GetNombreXSubtipo(sel.Campo("Campo").ToString, sel.Campo("Subtipo").ToString)
            If Not Me.pCamposFormulario.Contains(AuxCampoXName) Then
                AuxCampo = cCatalogProcesoCampo.GetApropateCampoProceso(Me.MiCom, AuxTipo)
                AuxCampo.MiFormulario = Me
                If Not AuxCampo.Load(sel) Then
                    Return Nothing
                End If
            Else
                AuxCampo = CType(Me.pCamposFormulario(AuxCampoXName), cCatalogProcesoCampo)
            End If
            Return AuxCampo

        Catch ex As Exception
            Me.TrataError(ex, "CargarCampoDelFormulario__")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Does the same as the select-row overload but reads from an XML node. The key comes from the
    ''' upper-cased "id" attribute, with a missing attribute read as its default. For a Formulario
    ''' field, that upper-cased id and the lower-cased "subtipo" attribute are passed to
    ''' GetNombreXSubtipo. A new field is loaded with LoadXMLV1.
    ''' </summary>
    Protected Overridable Function CargarCampoDelFormulario__(ByRef aXmlNode As System.Xml.XmlNode, ByVal AuxTipo As eTipoCampoformulario) As cCatalogProcesoCampo
        Try

            Dim AuxCampo As cCatalogProcesoCampo = Nothing
            Dim AuxCampoXName As String = _Comunes.cUtilXML.strAttribute(aXmlNode, "id", "").ToUpper()
            If AuxTipo = eTipoCampoformulario.Formulario Then AuxCampoXName = cCatalogProcesoCampo_Formulario.GetNombreXSubtipo(AuxCampoXName, _Comunes.cUtilXML.strAttribute(aXmlNode, "subtipo", "").ToLower())
            If Not Me.pCamposFormulario.Contains(AuxCampoXName) Then
                AuxCampo = cCatalogProcesoCampo.GetApropateCampoProceso(Me.MiCom, AuxTipo)
                AuxCampo.MiFormulario = Me
                If Not AuxCampo.LoadXMLV1(aXmlNode) Then
                    Return Nothing
                End If
            Else
                AuxCampo = CType(Me.pCamposFormulario(AuxCampoXName), cCatalogProcesoCampo)
            End If
            Return AuxCampo

        Catch ex As Exception
            Me.TrataError(ex, "CargarCampoDelFormulario__")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same lookup-or-create logic as the select-row overload of
    ''' CargarCampoDelFormulario__, but reports errors under the label "CargarCampoFormulario".
    ''' </summary>
    Protected Overridable Function CargarCampoDelFormulario_OLD(ByRef sel As _Comunes.cSelect_, ByVal AuxTipo As eTipoCampoformulario) As cCatalogProcesoCampo
        Try

            Dim AuxCampo As cCatalogProcesoCampo = Nothing
            Dim AuxCampoXName As String = sel.Campo("Campo").ToString.ToUpper
            If AuxTipo = eTipoCampoformulario.Formulario Then AuxCampoXName = cCatalogProcesoCampo_Formulario.GetNombreXSubtipo(sel.Campo("Campo").ToString, sel.Campo("Subtipo").ToString)
            If Not Me.pCamposFormulario.Contains(AuxCampoXName) Then
                AuxCampo = cCatalogProcesoCampo.GetApropateCampoProceso(Me.MiCom, AuxTipo)
                AuxCampo.MiFormulario = Me
                If Not AuxCampo.Load(sel) Then
                    Return Nothing
                End If
            Else
                AuxCampo = CType(Me.pCamposFormulario(AuxCampoXName), cCatalogProcesoCampo)
            End If
            Return AuxCampo

        Catch ex As Exception
            Me.TrataError(ex, "CargarCampoFormulario")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the data object for a field, keyed by the field's Nombre. A form that is the
    ''' conditional form of another first tries the shared lookup and returns its result when it has
    ''' one. Otherwise the existing entry in pDatosFormulario is reused, or a new one is made by the
    ''' factory with aFormulario. The new object takes the field's column name and registers this
    ''' form with AddFormulario(Me, False). It is not added to pDatosFormulario here. Returns
    ''' Nothing on error.
    ''' </summary>
    Public Overridable Function CargaDatoDelFormulario(ByRef aCampo As cCatalogProcesoCampo, ByVal AuxTipo As eTipoCampoformulario, ByVal aFormulario As cCatalogFormulario) As cDatoProceso

        Try
            If Not SoyFormularioCondicionalDe Is Nothing Then
                Dim AuxDato As cDatoProceso = Me.pAuxCargaDatoDelFormulario_ParaFormulariocondicional(aCampo, AuxTipo)
                If Not AuxDato Is Nothing Then
                    Return AuxDato
                End If
            End If

            Dim AuxDatoProceso As cDatoProceso = Nothing
            If Not Me.pDatosFormulario.Contains(aCampo.Nombre) Then
                AuxDatoProceso = cDatoProceso.GetApropiateDatoProceso(Me.MiCom, AuxTipo, aCampo, aFormulario)
                If Not AuxDatoProceso Is Nothing Then
                    AuxDatoProceso.fColumnName = aCampo.ColumnName
                    AuxDatoProceso.AddFormulario(Me, False)
                End If
            Else
                AuxDatoProceso = CType(Me.pDatosFormulario(aCampo.Nombre), cDatoProceso)
            End If
            Return AuxDatoProceso

        Catch ex As Exception
            Me.TrataError(ex, "CargaDatoFormulario")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Makes the parent form and its conditional form use one data object per field name. The
    ''' parent's object is preferred and gets this form registered on it, then this form's own
    ''' object is used. Failing both, a new object is built for this form and registered first with
    ''' the parent, passing True, and then with this form, passing False. Returns Nothing when there
    ''' is no parent or the parent has no data collection, and the caller then falls back to the
    ''' normal path.
    ''' </summary>
    Private Function pAuxCargaDatoDelFormulario_ParaFormulariocondicional(ByRef aCampo As cCatalogProcesoCampo, ByVal AuxTipo As eTipoCampoformulario) As cDatoProceso
        Dim AuxDatoProceso As cDatoProceso = Nothing
        If SoyFormularioCondicionalDe Is Nothing Then
            Return Nothing
        End If
        If SoyFormularioCondicionalDe.pDatosFormulario Is Nothing Then Return Nothing
        If SoyFormularioCondicionalDe.pDatosFormulario.Contains(aCampo.Nombre) Then
            AuxDatoProceso = CType(SoyFormularioCondicionalDe.pDatosFormulario(aCampo.Nombre), cDatoProceso)
            AuxDatoProceso.AddFormulario(Me, False)
        ElseIf Me.pDatosFormulario.Contains(aCampo.Nombre) Then
            AuxDatoProceso = CType(Me.pDatosFormulario(aCampo.Nombre), cDatoProceso)
        Else
            AuxDatoProceso = cDatoProceso.GetApropiateDatoProceso(Me.MiCom, AuxTipo, aCampo, Me)
            If Not AuxDatoProceso Is Nothing Then
                AuxDatoProceso.fColumnName = aCampo.ColumnName
                AuxDatoProceso.AddFormulario(Me.SoyFormularioCondicionalDe, True)
                AuxDatoProceso.AddFormulario(Me, False)
            End If
        End If
        Return AuxDatoProceso
    End Function


    ''' <summary>
    ''' Adds a tab keyed by Id so that pTabs stays sorted by Orden, and ignores a tab whose Id is
    ''' already present. The tab goes before the first tab with a strictly greater Orden, or at the
    ''' end. Example: orders [1, 3] plus a new 2 stop at s = 2 and give [1, 2, 3]. A tab with an
    ''' equal Orden goes after the existing tabs.
    ''' </summary>
    Protected Sub pAux_AddTab(ByRef aTab As cCatalogFormularioTab)
        Dim s As Integer
        If Not Me.pTabs.Contains(aTab.Id) Then
            For s = 1 To Me.pTabs.Count
                If Me.pTabs(s).Orden > aTab.Orden Then
                    Me.pTabs.Add(aTab, aTab.Id, s)
                    Exit Sub
                End If
            Next
            Me.pTabs.Add(aTab, aTab.Id)
        End If
    End Sub

    ''' <summary>
    ''' Resets the form's data to empty while keeping its structure loaded. With a conditional form
    ''' set, only that form is cleared, always with its record id erased, and its result is
    ''' returned. Returns False when there is no data collection. Each kind of data object is
    ''' cleared in its own way, then every field is cleared. After that the record id is erased when
    ''' asked, the conditional form is updated and auditing of the first load is set again. Embedded
    ''' subforms that are not null are cleared in turn with the same flag.
    ''' </summary>
    Public Overridable Function LimpiarDatosDelFormulario(Optional ByVal BorrarIdRegistroDatos As Boolean = True) As Boolean
        Try

            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.LimpiarDatosDelFormulario(True)
            End If

            If Me.DatosFormulario Is Nothing Then Return False
            For Each d As cDatoProceso In pDatosFormulario
                If TypeOf (d) Is cDatoProcesoFormulario Then
                    'S'elimina els seleccionats
                    Dim AuxDPF As cDatoProcesoFormulario = CType(d, cDatoProcesoFormulario)
                    AuxDPF.Seleccionados = Nothing
                    If Not AuxDPF.DatoFormulario Is Nothing Then
                        'Se elimina el idregistro
                        AuxDPF.DatoFormulario.IdRegistroDatos = String.Empty
                        ' Drops a nested form's load state back to the structure phase, so its
                        ' data must be loaded again for the now empty record id. A state below
                        ' that phase is left as it is.
                        If AuxDPF.DatoFormulario.EstadoDecarga >= eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura Then AuxDPF.DatoFormulario.EstadoDecarga = eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura
                    End If
                    If Not AuxDPF.EdicionRowInfo Is Nothing Then
                        AuxDPF.EdicionRowInfo.Limpiar()
                    End If
                ElseIf TypeOf (d) Is cDatoProcesoCampoAvanzado Then
                    ' An advanced field's row, value and result text are cleared before the common
                    ' LimpiarDato call.
                    CType(d, cDatoProcesoCampoAvanzado).Row(False) = Nothing
                    CType(d, cDatoProcesoCampoAvanzado).ObjValor = Nothing
                    CType(d, cDatoProcesoCampoAvanzado).LimpiarTxtResultado()
                    d.LimpiarDato()
                Else
                    d.LimpiarDato()
                End If
            Next

            'Se limpian todos los campos con valor
            For Each c As cCatalogProcesoCampo In pCamposFormulario
                Dim AuxF As cCatalogProcesoCampo_Formulario = TryCast(c, cCatalogProcesoCampo_Formulario)
                c.Limpiar()
            Next

            If BorrarIdRegistroDatos Then
                IdRegistroDatos = String.Empty
            End If

            'Es pot haver carregat amb dades anteriorment coghem l'estat del formulari condicional
            Me.ActualizarFormularioCondicional(True)

            'Si algun camp de tipusdato requiereauditoria se le pone el parametro True
            Me.AuditarCargaInicial = True

            ' Recursion reaches nested embedded forms at every depth, each cleared by its own
            ' LimpiarDatosDelFormulario.
            For Each s As cCatalogFormularioElementoDiseno_SubFormulario In SubFormulariosIncrustados
                If Not s.IsNull Then
                    s.FormularioIncrustado.LimpiarDatosDelFormulario(BorrarIdRegistroDatos)
                End If
            Next

            Return True

        Catch ex As Exception
            Me.TrataError(ex, "LimpiarDatosDelFormulario")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the form's definition and reloads it by name, keeping the current record ids. A
    ''' form at or below the not-loaded phase returns True with no work done. The data is cleared
    ''' first with False, so IdRegistroDatos survives and is passed to LoadXNombre at the end.
    ''' Clearing comes before FormularioCondicional is set to Nothing, so that with a conditional
    ''' form set the delegated clear reaches it while the link still exists.
    ''' </summary>
    Public Overridable Function RefrescarEstructuraYDatosDelFormulario() As Boolean
        Try

            If Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.Fase0_NoCargado Then Return True

            If Me.EstadoDecarga >= eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura Then
                'Es limpian les dades
                Me.LimpiarDatosDelFormulario(False)
            End If

            Me.InicializarEstructuraformularioFormulario()
            Me.pTablaDatos = String.Empty
            Me.pNbTablaOriginal = String.Empty
            Me.NombreColumnBaja = Me.ColumnaBajaLogica
            pNombrecolumnaPadreId = "PADREID"
            OmitirPadreId = False
            Me.Ayuda = String.Empty
            Me.pSqlCamposVista_OLD = String.Empty
            Me.DynaPlantilla = String.Empty
            Me.TriggerAlter = String.Empty
            Me.pEstilo = cCatalogFormulario.eEstiloTabs.Estilo_TabsNET
            Me.ModoCalculo = eModoCalculo.ModoCalculo_Automatico
            Me.Titulo = String.Empty
            Me.Ancho = -1
            Me.Alto = -1
            Me.ncol = cCatalogFormulario.NCOL_Defvalue
            Me.FormularioCondicional_DynaForm = String.Empty
            Me.FormularioCondicional = Nothing
            Me.SoyFormularioCondicionalDe = Nothing
            Me.FormularioAsociado = Nothing
            Me.FormularioAsociado_Bifurcacion = Nothing
            Me.FormularioAsociado_RefrescarPadreAlSalir = False
            Me.SoyFormularioAsociadoDe = Nothing

            Me.FormularioAsociadoSL = True
            Me.FormularioAsociadoMostrarBotonDeGrabar = True
            Me.FormularioAsociadoIdPadre = String.Empty


            Me.ElementoDisenioContenedor = Nothing
            Me.AuxTab_ = String.Empty
            Me.pSQLCamposComparacion = String.Empty

            Me.pLoHanTocado = False

            Me.pUniones = Nothing

            Me.Calculo_ModificoA = New Collection
            Me.Calculo_ModificoAElemDis = New Collection
            Me.Calculo_SoyModificadoPor = New Collection
            Me.pSQLCalculoAntesDeCargarDatos = Nothing
            Me.pSQLCalculoDespuesDeCargarDatos = Nothing
            Me.pCalculoGeneralDelFormulario = Nothing
            Me.Validador = Nothing
            Me.PostModificar = String.Empty
            Me.pSQLCalculoAntesDeInsertar = Nothing

            Me.pSQLCalculoAntesDeGuardar = Nothing
            Me.pSQLCalculoEnVezDeGuardar = Nothing
            Me.pSQLCalculoEnVezDeInsertar = Nothing
            Me.pSQLCalculoEnVezDeBorrar = Nothing
            Me.pSQLCalculoDespuesDeInsertar = Nothing
            Me.pSQLCalculoDespuesDeGuardar_ = Nothing

            Me.pSQLValidadorAntesDeBorrar = Nothing
            Me.pSQLCalculoDespuesDeBorrar = Nothing

            Me.MiXML = String.Empty

            Me.PropiedadesAvanzadas = New cPropiedadesAvanzadas_Para_Formulario

            Me.AjaxJSInfoNombreControl = String.Empty
            Me.pLectorDeFormulario = Nothing

            Me.Auditable = True
            Me.AuditarCargaInicial = True
            Me.ColumnaRenombradaPorCoincidirConElId = Nothing
            ' The state is set back to the empty phase before the reload, so LoadXNombre starts
            ' from a form with no definition.
            Me.EstadoDecarga = eEstadoDeCargaDelFormulario.Fase1_Vacio

            'El load només lee la definició de camps i controls, però no els carrerga,
            Return Me.LoadXNombre(Nombre, IIf(Me.pMiEsquemaXML Is Nothing, Nothing, Me.pMiEsquemaXML), True, True, IdRegistroDatos, IdRegistroDatosPadre, True)

        Catch ex As Exception
            Me.TrataError(ex, "RefrescarEstructuraYDatosDelFormulario (" & Me.Nombre & ")")
            Return False
        End Try
    End Function

#Region " Validar Formulario "
    ''' <summary>
    ''' Collects every validation error into Mensaje and returns True only when none was found. A
    ''' conditional form validates in place of this one, always with the completeness check. A
    ''' failed completeness check returns False at once, unless ValidarTodoSiempre is set, in which
    ''' case its message is kept and the checks go on. Missing ids, the validator's result, nested
    ''' form fields and, only when no error has been found so far, embedded subforms each add to the
    ''' message. On an exception, Mensaje is replaced by the exception text.
    ''' </summary>
    Public Overridable Function ValidarFormulario_(Optional ByRef Mensaje As String = "", Optional ByVal ValidarTodoSiempre As Boolean = False, Optional ByVal EsNuevoRegistro As Boolean = False, Optional ByVal ComprobarSiformularioCompleto As Boolean = True) As Boolean
        Try

            Dim Msg As String = String.Empty

            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.ValidarFormulario_(Mensaje, ValidarTodoSiempre, EsNuevoRegistro, True)
            End If

            If ComprobarSiformularioCompleto Then
                If Not ComprobarSiFormularioEstaCompleto(Msg, False) Then
                    If Not ValidarTodoSiempre Then
                        Mensaje &= Msg
                        Return False
                    End If
                End If
            End If

            'Si no es un nuevo registro y se tiene el IDREgistroDatos
            If cUtilCadena.IsNull(IdRegistroDatos) And Not EsNuevoRegistro Then
                Msg &= vbCrLf & "-" & MiCom.GetWord(ErrFaltaID)
            End If

            'Comprovem la descripció del formulari
            If cUtilCadena.IsNull(NbCampoID) Or cUtilCadena.IsNull(TablaDatos) Then
                Msg &= vbCrLf & "-" & MiCom.GetWord(ErrDefinicionFormulario)
            End If

            'Inicio Validador
            If Not Me.Validador Is Nothing Then
                Dim AuxResult As cCalculoValidacionFormularioResultado = Nothing
                If TypeOf (Me) Is cCatalogFormulario_Proceso Then
                    AuxResult = DirectCast(Me.Validador.ResultadoCalculo(Nothing, DirectCast(Me, cCatalogFormulario_Proceso).MiCatalogProceso, Me, Msg, CDebugItem.eTipoCodigo.Codigo_Validador, Me.TrazaParaDebug & "[ Valid Pre Update ]"), cCalculoValidacionFormularioResultado)
                Else
                    AuxResult = DirectCast(Me.Validador.ResultadoCalculo(Nothing, Nothing, Me, Msg, CDebugItem.eTipoCodigo.Codigo_Validador, Me.TrazaParaDebug & "[ Valid Pre Update ]"), cCalculoValidacionFormularioResultado)
                End If

                If Not AuxResult Is Nothing Then

                    'Comprovem el missatge general 
                    If Not cUtilCadena.IsNull(AuxResult.MensajeValidador) AndAlso AuxResult.MensajeValidador.ToLower.Trim <> "null" AndAlso Not Msg.Contains(AuxResult.MensajeValidador) Then
                        Msg &= MiCom.GetWord(AuxResult.MensajeValidador) & vbCrLf
                    End If

                    For Each c As cCatalogProcesoCampo In Me.CamposFormulario
                        c.ConError.ConErrorCalculo = False
                        c.ConError.ConErrorCalculoTxt = ""
                        For Each itemRes As cCalculoValidacionFormularioResultado_Item In AuxResult.ListaDeResultados
                            ' Only the field's column name is upper-cased and trimmed, so an item
                            ' marks a field only when its NombreCampo is already upper case with
                            ' no padding. Every field's flag is cleared first, so flags left from
                            ' an earlier validation do not carry over.
                            If c.ColumnName.ToUpper.Trim = itemRes.NombreCampo Then
                                c.ConError.ConErrorCalculo = True
                            End If
                        Next
                    Next
                End If
            End If
            'Fin Validador

            'Comprobar que los campos que sean formularios y tengan un contenido perfecto se graban
            For Each c As cCatalogProcesoCampo In Me.CamposFormulario
                If (Not c.MiDatoProceso Is Nothing) AndAlso (TypeOf (c) Is cCatalogProcesoCampo_Formulario) Then

                    Dim AuxFCP As cCatalogProcesoCampo_Formulario = CType(c, cCatalogProcesoCampo_Formulario)

                    ' Hidden or read-only form fields are not validated.
                    If AuxFCP.Visible_ = False Or AuxFCP.Sololectura_ = True Then
                        GoTo finvalidarcamposformularioaqui
                    End If

                    AuxFCP.ValidarFormulariosEditables(Msg, ValidarTodoSiempre, EsNuevoRegistro)

                    If AuxFCP.ModoVisualizarFormularioEmergente = eCampoFormularioModoFormularioemergente.Acordeon Then
                        AuxFCP.ValidarFormularioAcordeonDesplegado(Msg, ValidarTodoSiempre, False)
                    End If

finvalidarcamposformularioaqui:
                End If
            Next


            If cUtilCadena.IsNull(Msg) Then
                For Each sf As cCatalogFormularioElementoDiseno_SubFormulario In Me.SubFormulariosIncrustados
                    If Not sf.IsNull Then
                        Dim AuxMensaje As String = String.Empty
                        If Not sf.SLValue Then
                            ' A subform without a record id is validated as a new record, so the
                            ' missing-id check is skipped for it. Each subform's message is added
                            ' only when it is not already present.
                            sf.FormularioIncrustado.ValidarFormulario_(AuxMensaje, ValidarTodoSiempre, IIf(cUtilCadena.IsNull(sf.FormularioIncrustado.IdRegistroDatos), True, False), False)
                            If Not Msg.Contains(AuxMensaje) Then
                                Msg &= AuxMensaje
                            End If
                        End If
                    End If
                Next
            End If

            ' String.Contains returns True for an empty string, so an empty Msg adds nothing, and
            ' repeated messages are not added twice.
            If Not Mensaje.Contains(Msg) Then
                Mensaje &= Msg
            End If
            ' The result depends only on the errors found in this call, not on any text the caller
            ' passed in Mensaje.
            Return cUtilCadena.IsNull(Msg)

        Catch ex As Exception
            Me.TrataError(ex, "ValidarFormulario")
            Mensaje = ex.Message
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Passes every argument unchanged and in the same order to
    ''' GuardarValoresDelFormulario_Querygen_ and returns its result.
    ''' </summary>
    Public Overridable Function GuardarValoresDelFormulario_(Optional ByVal aIdRegistro As String = "", Optional ByRef Mensaje As String = "", Optional ByVal SeValidaFormularioAntesDeGuardar As Boolean = True, Optional ByVal SeValidaFormularioDespuesDeGuardar As Boolean = True, Optional ByVal GuardarCamposSoloLectura As Boolean = False, Optional ByVal GrabarSiempre As Boolean = False, Optional ByVal InsertarNuevoRegistro As Boolean = False, Optional ByVal PadreIdNbColumn As String = "", Optional ByVal PadreIdValue As String = "", Optional ByVal ActualizarFormularioCondicionalDespuesDeGuardar As Boolean = True, Optional ByVal FormaParteDeUnaTransaccion As Boolean = False, Optional ByVal DesMarcarCampos_HACambiado As Boolean = True) As Boolean

        If True Or
           Me.Formulario_Renderizado_En_Solo_Lectura = False Then

            Return GuardarValoresDelFormulario_Querygen_(aIdRegistro, Mensaje, SeValidaFormularioAntesDeGuardar, SeValidaFormularioDespuesDeGuardar, GuardarCamposSoloLectura, GrabarSiempre, InsertarNuevoRegistro, PadreIdNbColumn, PadreIdValue, ActualizarFormularioCondicionalDespuesDeGuardar, FormaParteDeUnaTransaccion, DesMarcarCampos_HACambiado)

        End If

    End Function
End Class
