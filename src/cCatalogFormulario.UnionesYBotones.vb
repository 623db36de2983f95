' This part of the form class runs form-level and field-level calculation scripts and applies
' their results to field state. It lazily loads the form's joins into a keyed collection and
' builds the associated form, refusing duplicates that are already open up the association chain.
' It can also run a designer button statically from its element id. Its searches walk the form
' tree: BuscarFormulario descends through conditional forms, subforms, associated forms and
' form-type fields. BuscarFormularioOrigen and FormularioPadre climb upward instead. The recursive
' searches share a Collection of lowercase "name[id]" keys so that a form reached twice is visited
' only once.
Imports _Comunes
Imports _PWResources

Partial Public Class cCatalogFormulario
    Inherits cCatalogComponentePlan

#Region "Campos"

#End Region
#Region "Metodos"
    ''' <summary>
    ''' Runs the PostModificar script, when one is set, through a calculator bound to this form. It
    ''' returns the list of functions that script produced, not a computed value. It returns Nothing
    ''' when no script is configured or when an exception occurs; in the exception case Mensaje
    ''' receives the exception text.
    ''' </summary>
    Public Overridable Function EjecutarAccionDespuesDeModificar(ByRef Mensaje As String) As cCalculoAccionResultados
        Try
            If cUtilCadena.IsNull(Me.PostModificar) Then
                Return Nothing
            End If
            Dim Calculo = New cCalculo_ConFuncionesComoResultados(Me)
            Calculo.StrCalculo = PostModificar
            ' The call's own return value is discarded, because callers need only the
            ' FuncionesResultadoCalculo gathered during execution.
            Call Calculo.ResultadoCalculo(Nothing, Nothing, Me, Mensaje, CDebugItem.eTipoCodigo.Calculo_Post_Modificar, Me.TrazaParaDebug & "[ Post Update ]")
            Return Calculo.FuncionesResultadoCalculo
        Catch ex As Exception
            TrataError(ex, "EjecutarAccionDespuesDeModificar")
            Mensaje = ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces pUniones with a new collection, then fills it from the join designer table. It
    ''' keeps only rows whose main-table column equals this form's Nombre, keyed by each join's
    ''' NBTablaUnion. On an exception it returns False and leaves pUniones holding whatever was
    ''' added before the failure.
    ''' </summary>
    Protected Overridable Function pCargarUniones() As Boolean
        Try
            pUniones = New Collection
            Dim TablaConsulta As String = MiCom.DataModel.CATALOGFORMULARIODESIGNERUNIONES_COL_CATALOGFORMULARIODESIGNERTABLAANEXAPRINCIPAL
            ' If the data model reports the filter column missing from the join table, the literal
            ' column name is used instead.
            If Not MiCom.DataModel.Existe(MiCom.DataModel.CATALOGFORMULARIODESIGNERUNIONES, MiCom.DataModel.CATALOGFORMULARIODESIGNERUNIONES_COL_CATALOGFORMULARIODESIGNERTABLAANEXAPRINCIPAL) Then
                TablaConsulta = "CATALOGFORMULARIODESIGNERTABLAANEXAPRINCIPAL"
            End If
            Dim Q = NewQueryGen()
            Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERUNIONES
            ' The form name is sent as the string parameter "T" rather than concatenated into the
            ' condition.
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(TablaConsulta, cQueryGen.eTipoCond.Igual, Q.AddParam(New cQueryGen.cParam("T", Me.Nombre, cQueryGen.eTipoDato.Cadena))))
            Q.DbgTipo = CDebugItem.eTipoCodigo.Form
            Q.DbgInfo = Me.DbgInfo("pCargarUniones")
            Dim rs As cSelect_ = Q.Build_And_Execute_Select()
            Do Until rs.EOF
                Dim Item As New cCatalogFormularioUnion(Me)
                If Item.LoadXRow(rs) Then
                    ' The first row for a given NBTablaUnion wins, because Collection.Add with an
                    ' existing key would throw and abort the whole load through the Catch. Rows
                    ' that LoadXRow rejects are skipped.
                    If Not pUniones.Contains(Item.NBTablaUnion) Then
                        pUniones.Add(Item, Item.NBTablaUnion)
                    End If
                End If
                rs.MoveNext()
            Loop
            rs.Close()
            Return True
        Catch ex As Exception
            TrataError(ex, "pCargarUniones")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads on first access or when ForzarRefresco is True. The load's Boolean result is ignored,
    ''' so after a failure this still returns the new, possibly partial collection.
    ''' </summary>
    Public ReadOnly Property Uniones(Optional ByVal ForzarRefresco As Boolean = False) As Collection
        Get
            If pUniones Is Nothing Or ForzarRefresco Then
                pCargarUniones()
            End If
            Return pUniones
        End Get
    End Property
    ''' <summary>
    ''' A null or empty name returns Nothing without touching Uniones. Otherwise the first access
    ''' may trigger the lazy load.
    ''' </summary>
    Public Function GetUnionXNombreTabla(ByVal NBtabla As String) As cCatalogFormularioUnion
        If cUtilCadena.IsNull(NBtabla) Then Return Nothing
        If Me.Uniones.Contains(NBtabla) Then
            Return Me.Uniones()(NBtabla)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Decides two things: whether to build a new associated form (Construir) and whether to load
    ''' its record (MapearHijos). An existing associated form still below Estructura_Cargada is
    ''' rebuilt. One with the requested name is reused and its data reloaded, unless it already
    ''' holds aIdForm and has reached Datos_Cargados. With no associated form, the call is refused
    ''' when the target is this very form and record, or is already open higher in the chain.
    ''' </summary>
    Public Function ConstruirFormularioAsociado(ByVal aNbForm As String, ByVal aIdForm As String, ByVal SL As Boolean, ByVal MostrarBotonDeGrabar As Boolean, ByVal RefrescarformularioPadreAlSalir As Boolean, ByVal aIdFormPadre As String, ByVal aTab As String) As Boolean
        Try
            '1- Buscamos que no exista ya un formulariofigurativo (un formulario asociado a uno, que al ser SL, esta aun cargándose)
            'que sea justamente el que queremos ensañar
            Dim Construir As Boolean = True
            Dim MapearHijos As Boolean = True
            If FormularioAsociado IsNot Nothing Then
                ' The load states are compared with <, so the enum values follow load progress.
                If FormularioAsociado.EstadoDecarga < cCatalogFormulario.eEstadoDeCargaDelFormulario.Estructura_Cargada Then
                    'Hay un formulario figurativo cargando lo necesario para cuando acabe ya se muestre,
                    'asi que lo unico que hariamos seria que no lo mapeamos
                    Construir = True
                ElseIf FormularioAsociado.Nombre.ToLower.Trim = aNbForm.ToLower.Trim Then
                    Construir = False
                    'Ha de ser el mismo registro para que podamos cargar los datos por el formulario lazadera
                    If FormularioAsociado.IdRegistroDatos <> aIdForm Then
                        'En tal caso tras el lazo no está mapeado el formulario que le falta por cargar,
                        'asi que habra que mapearlo y cargar sus datos
                        MapearHijos = True
                    Else
                        If FormularioAsociado.EstadoDecarga < cCatalogFormulario.eEstadoDeCargaDelFormulario.Datos_Cargados Then
                            MapearHijos = True
                        Else
                            MapearHijos = False
                        End If
                    End If
                End If
            Else
                'No es una cuestion de carga, sino una cuestion de vida, nose puede ver el mismo formulario
                If Me.Nombre.ToLower.Trim = aNbForm.ToLower.Trim And Me.IdRegistroDatos = aIdForm Then
                    Construir = False
                    MapearHijos = False
                    Return False
                Else
                    ' Walks up the SoyFormularioAsociadoDe chain. A match is reported with the
                    ' ancestor's Titulo, and nothing is built.
                    Dim FAX As cCatalogFormulario = BuscarFormularioAsociadoEnUnNivelInferior(aNbForm.ToLower.Trim, aIdForm)
                    If FAX IsNot Nothing Then
                        TrataError(MiCom.GetWord("¬El formulario que se intenta abrir ya está abierto", Nothing) & ":" & aNbForm & "(" & aIdForm & ")", "ConstruirFormularioAsociado:" & aNbForm & "(" & aIdForm & ")", MiCom.GetWord("¬El formulario que se intenta abrir ya está abierto", Nothing) & ":" & FAX.Titulo)
                        Construir = False
                        MapearHijos = False
                        Return False
                    End If
                End If
            End If
            If Construir Then
                FormularioAsociado = New cCatalogFormulario(MiCom)
                ' The structure is loaded with this form's MiEsquemaXML. On failure
                ' FormularioAsociado is cleared, so a half-built form is not kept.
                If Not FormularioAsociado.LoadXNombre(aNbForm, MiEsquemaXML, True, False, String.Empty, String.Empty, True) Then
                    FormularioAsociado = Nothing
                    TrataError("¬El formulario no existe:" & aNbForm)
                    Return False
                End If
            End If
            If MapearHijos Then
                ' A failed data load also discards the associated form, even one that was being
                ' reused.
                If Not FormularioAsociado.CargarDatosDelformularioXId(aIdForm, False, False, False) Then
                    FormularioAsociado = Nothing
                    TrataError("¬Error al cargar los datos del formulario:" & aNbForm & "(" & aIdForm & ")")
                    Return False
                End If
            End If
            ' These links and options are set on reused forms as well, so each call overwrites the
            ' options of the previous one.
            FormularioAsociado.SoyFormularioAsociadoDe = Me
            FormularioAsociadoSL = SL
            FormularioAsociadoMostrarBotonDeGrabar = MostrarBotonDeGrabar
            FormularioAsociado_RefrescarPadreAlSalir = RefrescarformularioPadreAlSalir
            FormularioAsociadoIdPadre = aIdFormPadre
            FormularioAsociado.AuxTab_ = aTab
            Return True
        Catch ex As Exception
            TrataError(ex, "ContruirFormularioAsociado")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Checks only the ancestors, never Me. For example, if C is associated with B and B with A,
    ''' then C.BuscarFormularioAsociadoEnUnNivelInferior(nameA, idA) tests B and then A. The
    ''' recursion ends at the first form without SoyFormularioAsociadoDe.
    ''' </summary>
    Public Function BuscarFormularioAsociadoEnUnNivelInferior(ByVal aNbForm As String, ByVal aIdForm As String) As cCatalogFormulario
        If SoyFormularioAsociadoDe Is Nothing Then
            Return Nothing
        Else
            If SoyFormularioAsociadoDe.Nombre.ToLower.Trim = aNbForm.ToLower.Trim AndAlso SoyFormularioAsociadoDe.IdRegistroDatos = aIdForm Then
                Return SoyFormularioAsociadoDe
            Else
                Return SoyFormularioAsociadoDe.BuscarFormularioAsociadoEnUnNivelInferior(aNbForm, aIdForm)
            End If
        End If
    End Function

    ''' <summary>
    ''' When nothing is stored, or ForzarRecarga is set, the getter returns the reader's freshly
    ''' loaded list without keeping it. Every such read therefore reloads until a list is assigned
    ''' through the setter.
    ''' </summary>
    Public Property CamposYBotones(Optional ByVal ForzarRecarga As Boolean = False) As ArrayList
        Get
            If pCamposYBotones Is Nothing Or ForzarRecarga Then
                Return pLectorDeFormulario.CargarOrdenCamposBotones
            Else
                Return pCamposYBotones
            End If
        End Get
        Set(ByVal value As ArrayList)
            pCamposYBotones = value
        End Set
    End Property

    ''' <summary>
    ''' If a conditional form exists, the whole evaluation is delegated to it and this form's fields
    ''' are skipped. Otherwise the CONFIG_FORM_ORDENAR_CALCULOS switch picks the order: the Calculos
    ''' collection, or the order of CamposFormulario. Only fields present in pCamposFormulario are
    ''' evaluated. The general form calculation runs last, so its results can override the per-field
    ''' ones.
    ''' </summary>
    Public Overridable Sub EjecucionInternaDeCalculos()
        Try
            If FormularioCondicional IsNot Nothing Then
                FormularioCondicional.EjecucionInternaDeCalculos()
                Exit Sub
            End If
            Dim Mensaje As String = String.Empty
            If Me.MiCom.Habilitado("CONFIG_FORM_ORDENAR_CALCULOS") Then
                For Each Calc As cCalculo_Campo In Calculos
                    If Calc.MiCampo IsNot Nothing Then
                        If pCamposFormulario.Contains(Calc.MiCampo.Nombre) Then
                            If Calc.MiCampo.ColumnName.ToLower.Trim = "RS_COPIALOCALIDAD".ToLower Then
                            End If
                            Dim res As Object = Nothing
                            ' Process forms pass their MiCatalogProceso so the calculation can
                            ' reach process context; other forms pass Nothing.
                            If TypeOf Me Is cCatalogFormulario_Proceso Then
                                res = Calc.MiCampo.Calculo.ResultadoCalculo(Nothing, DirectCast(Me, cCatalogFormulario_Proceso).MiCatalogProceso, Me, Mensaje, CDebugItem.eTipoCodigo.Calculo_Local, Calc.MiCampo.TrazaParaDebug & "[ Calculo ]")
                            Else
                                res = Calc.MiCampo.Calculo.ResultadoCalculo(Nothing, Nothing, Me, Mensaje, CDebugItem.eTipoCodigo.Calculo_Local, Calc.MiCampo.TrazaParaDebug & "[ Calculo ]")
                            End If
                            ' Only cCalculoResultado returns change field state; any other result
                            ' is ignored. The same Mensaje accumulates across every calculation.
                            If TypeOf res Is cCalculoResultado Then
                                EvaluacionInternaResultadoDelCalculo(Calc.MiCampo, res)
                            End If
                        End If
                    End If
                Next
            Else
                For Each Campo As cCatalogProcesoCampo In Me.CamposFormulario
                    If Campo.Calculo IsNot Nothing Then
                        If pCamposFormulario.Contains(Campo.Nombre) Then
                            Dim res As Object = Nothing
                            If TypeOf Me Is cCatalogFormulario_Proceso Then
                                res = Campo.Calculo.ResultadoCalculo(Nothing, DirectCast(Me, cCatalogFormulario_Proceso).MiCatalogProceso, Me, Mensaje, CDebugItem.eTipoCodigo.Calculo_Local, Campo.TrazaParaDebug & "[ Calculo ]")
                            Else
                                res = Campo.Calculo.ResultadoCalculo(Nothing, Nothing, Me, Mensaje, CDebugItem.eTipoCodigo.Calculo_Local, Campo.TrazaParaDebug & "[ Calculo ]")
                            End If
                            If TypeOf res Is cCalculoResultado Then
                                EvaluacionInternaResultadoDelCalculo(Campo, res)
                            End If
                        End If
                    End If
                Next
            End If

            If pCalculoGeneralDelFormulario IsNot Nothing Then
                Dim CalcFormulario As Object = Nothing
                If TypeOf Me Is cCatalogFormulario_Proceso Then
                    CalcFormulario = pCalculoGeneralDelFormulario.ResultadoCalculo(Nothing, DirectCast(Me, cCatalogFormulario_Proceso).MiCatalogProceso, Me, Mensaje, CDebugItem.eTipoCodigo.Formulario_InformacionCalculada_PreEvaluate, Me.TrazaParaDebug & "[ Calculo General ]")
                Else
                    CalcFormulario = pCalculoGeneralDelFormulario.ResultadoCalculo(Nothing, Nothing, Me, Mensaje, CDebugItem.eTipoCodigo.Formulario_InformacionCalculada_PreEvaluate, Me.TrazaParaDebug & "[ Calculo General ]")
                End If
                ' CalcFormulario is declared As Object, so ListaDeResultados is resolved
                ' late-bound at run time.
                If CalcFormulario IsNot Nothing AndAlso CalcFormulario.ListaDeResultados IsNot Nothing Then
                    For Each elAux As cCalculoFormularioResultado_Item In CalcFormulario.ListaDeResultados
                        For Each Campo As cCatalogProcesoCampo In Me.CamposFormulario
                            ' Each result item is matched to fields by ColumnName, ignoring case
                            ' and spaces. It is applied to every loaded field that shares that
                            ' column.
                            If Campo.ColumnName.ToUpper.Trim = elAux.NombreCampo.ToUpper.Trim AndAlso pCamposFormulario.Contains(Campo.Nombre) Then
                                EvaluacionInternaResultadoDelCalculo(Campo, elAux)
                            End If
                        Next
                    Next
                End If
            End If
        Catch ex As Exception
            ' Only the message is logged, tagged with the form name. Calculations applied before
            ' the failure stay applied.
            TrataError(ex.Message, "EjecucionInternaDeCalculos (" & Nombre & ")")
        End Try
    End Sub
    ''' <summary>
    ''' The flags are tri-state integers: negative leaves the property unchanged, 0 turns it off,
    ''' any other value turns it on. Escritura is inverted into read-only. For example,
    ''' Escritura=-1, Visible=0, Obligatorio=2 leaves read-only as is, hides the field and makes it
    ''' required.
    ''' </summary>
    Protected Sub EvaluacionInternaResultadoDelCalculo(ByVal aCampo As cCatalogProcesoCampo, ByVal aResultado As cCalculoResultado)
        If aResultado Is Nothing Or aCampo Is Nothing Then Exit Sub
        If aResultado.ModificarCampo Then
            aCampo.MiDatoProceso.ObjValor = aResultado.Resultado
        End If
        If aResultado.Escritura >= 0 Then aCampo.Sololectura_ = IIf(aResultado.Escritura = 0, True, False)
        If aResultado.Visible >= 0 Then aCampo.Visible_ = IIf(aResultado.Visible = 0, False, True)
        If aResultado.Obligatorio >= 0 Then aCampo.SetObligatorio_ = IIf(aResultado.Obligatorio = 0, False, True)
        ' The CSS class is always overwritten, even when the result carries none. The label
        ' changes only when Label is not Nothing, and the value changes only when ModificarCampo
        ' is set.
        aCampo.CssClassXCalculo = aResultado.CssClass
        If aResultado.Label IsNot Nothing Then aCampo.Titulo = aResultado.Label
    End Sub

    'es accesible a todos los formularios, pues hay botones en el design
    Public Shared Function EjecutarBotonDeUnFormulario_(ByVal aCom As cComunArea _
                                           , ByVal IdEtiqueta As String _
                                           , ByVal idRegistroDatos As String _
                                           , ByVal idRegistroDatosPadre As String _
                                           , ByVal EsToken As Boolean _
                                           , ByRef Mensaje As String _
                                           , Optional ByRef aFormulario As cCatalogFormulario = Nothing _
                                           , Optional ByRef aEtiq As cCatalogFormularioElementoDiseno = Nothing) As cCalculo_ConFuncionesComoResultados
        ' Finds the owning form of the design element by its id and loads that form by name
        ' without an XML schema. It loads the record when an id is given, sets the parent record
        ' id, then runs the element's click handler. Through the ByRef parameters the caller
        ' receives the loaded form and element. Failures are reported through Mensaje and a
        ' Nothing return.
        Try

            ' The id is quoted through cUtilCadena.SQL. Only the first column of the first
            ' returned row is used.
            Dim sql As String = "SELECT FORMULARIO FROM CATALOGFORMULARIODESIGNERELEMENTODISENO WHERE ID=" & cUtilCadena.SQL(IdEtiqueta, True, -1)
            Dim rs As New cSelect_(aCom.BaseDatos, sql)
            If rs.EOF Then
                rs.Close()
                Mensaje = ErrLaEtiquetaNoExiste
                Return Nothing
            End If
            Dim NbFormulario As String = rs.Campo(0).ToString()
            rs.Close()
            aFormulario = New cCatalogFormulario(aCom)
            If Not aFormulario.LoadXNombre(NbFormulario, Nothing, True, False, String.Empty, String.Empty, True) Then
                Mensaje = ErrCargarFormulario
                Return Nothing
            End If

            If Not cUtilCadena.IsNull(idRegistroDatos) Then
                ' The Boolean result of the data load is not checked, so the click still runs if
                ' loading fails.
                aFormulario.CargarDatosDelformularioXId(idRegistroDatos, False, False, False)
            End If
            ' A null parent id is normalised to String.Empty before being stored.
            If cUtilCadena.IsNull(idRegistroDatosPadre) Then
                idRegistroDatosPadre = String.Empty
            End If
            aFormulario.IdRegistroDatosPadre = idRegistroDatosPadre
            ' The element must also exist in the loaded form's ElementosDiseno under the same id,
            ' or the same "label does not exist" message is returned.
            If Not aFormulario.ElementosDiseno.Contains(IdEtiqueta) Then
                Mensaje = ErrLaEtiquetaNoExiste
                Return Nothing
            End If
            ' A caller-supplied aEtiq is used as given. Only when it is Nothing is the element
            ' taken from the loaded form.
            If aEtiq Is Nothing Then
                aEtiq = aFormulario.ElementosDiseno.Item(IdEtiqueta)
            End If

            Return aEtiq.EjecutarInterna_EtiquetaClick(EsToken, Mensaje)
        Catch ex As Exception
            TrataErrorSTATIC(ex, aCom, "EjeuctarBotonDeUnFormulario", False)
            Return Nothing
        End Try
    End Function

    'esta funcion devulve el primer formulario (buscando en dentro de si mismo y sus elementos de diseño)
    'cuyo nombre y id de registro de datos coinciden con los pasados, útil para asociar datos a un formulario
    'dado, aunque no tenga cargados los datos.
    Public Overridable Function BuscarFormulario(ByVal aNBFormulario As String, ByVal aIDRegistroActual As String, ByVal ControlRecursividad As Collection, ByVal SoloConEstructura As Boolean) As cCatalogFormulario
        ' Depth-first search, returning the first match. The order is: this form, its conditional
        ' form, embedded subforms, the associated form, form-type fields (their data form and each
        ' table-row form), then advanced fields' data form. Forms without loaded structure or
        ' without AjaxJSInfoNombreControl return Nothing, and their children are not searched. A
        ' form matches when its name equals aNBFormulario ignoring case and spaces, and either the
        ' ids are equal or both are null.
        Dim res As cCatalogFormulario = Nothing
        If ControlRecursividad Is Nothing Then
            ControlRecursividad = New Collection
        End If
        If Me.EstadoDecarga < eEstadoDeCargaDelFormulario.Estructura_Cargada Then Return Nothing
        ' The visited key is name plus record id. Two distinct forms with the same name and record
        ' therefore count as one, and the second is skipped.
        Dim FrmIdentificado As String = (Me.Nombre.ToLower.Trim & "[" & IdRegistroDatos & "]").ToLower.Trim
        If String.IsNullOrEmpty(AjaxJSInfoNombreControl) Then Return Nothing
        If SoloConEstructura And Me.EstadoDecarga < eEstadoDeCargaDelFormulario.Estructura_Cargada Then Return Nothing
        If ControlRecursividad.Contains(FrmIdentificado) Then Return Nothing
        ' The key is added before the children are searched, so a cycle back to this form ends
        ' with Nothing instead of recursing forever.
        ControlRecursividad.Add(FrmIdentificado, FrmIdentificado)
        Try

            'si el nombre es el buscado, y el regId, o el regId es nulo (en este caso el formulario es el buscado por el llamador nuevo y no esta aboerto (se aprovecha por si lo esta y esta "cargado"))
            If Me.Nombre.ToLower.Trim = aNBFormulario.ToLower.Trim And _
            (Me.IdRegistroDatos = aIDRegistroActual Or (cUtilCadena.IsNull(Me.IdRegistroDatos) And cUtilCadena.IsNull(aIDRegistroActual))) Then
                Return Me
            End If
            If FormularioCondicional IsNot Nothing Then
                res = FormularioCondicional.BuscarFormulario(aNBFormulario, aIDRegistroActual, ControlRecursividad, SoloConEstructura)
                If res IsNot Nothing Then
                    Return res
                End If
            End If
            If Me.ElementosDiseno IsNot Nothing Then
                For Each element_l As cCatalogFormularioElementoDiseno In Me.ElementosDiseno
                    If TypeOf element_l Is cCatalogFormularioElementoDiseno_SubFormulario Then
                        Dim SF_l As cCatalogFormularioElementoDiseno_SubFormulario = element_l
                        If SF_l.FormularioIncrustado IsNot Nothing Then
                            res = SF_l.FormularioIncrustado.BuscarFormulario(aNBFormulario, aIDRegistroActual, ControlRecursividad, SoloConEstructura)
                            If res IsNot Nothing Then
                                Return res
                            End If
                        End If
                    End If
                Next element_l
            End If
            If Me.FormularioAsociado IsNot Nothing Then
                res = Me.FormularioAsociado.BuscarFormulario(aNBFormulario, aIDRegistroActual, ControlRecursividad, SoloConEstructura)
                If res IsNot Nothing Then
                    Return res
                End If
            End If
            If pCamposTipoFormulario IsNot Nothing AndAlso Me.CamposFormulario IsNot Nothing Then
                For Each Campo As cCatalogProcesoCampo In Me.CamposFormulario
                    If TypeOf Campo Is cCatalogProcesoCampo_Formulario Then
                        Dim SF_l As cCatalogProcesoCampo_Formulario = Campo
                        'Hay que recorrer la lista de datos, dado que un dato puede contener varios registros
                        If SF_l.FormularioParaDatos IsNot Nothing Then
                            res = SF_l.FormularioParaDatos.BuscarFormulario(aNBFormulario, aIDRegistroActual, ControlRecursividad, SoloConEstructura)
                            If res IsNot Nothing Then
                                Return res
                            End If
                        End If
                        If SF_l.FormulariosTabla IsNot Nothing Then
                            For Each F As cCatalogFormulario_ParaTabla In SF_l.FormulariosTabla
                                ' This direct check on table-row forms needs equal ids. The
                                ' recursive call below applies the full match rule, including the
                                ' both-null case.
                                If F.Nombre.ToLower.Trim = aNBFormulario.ToLower.Trim And F.IdRegistroDatos = aIDRegistroActual Then
                                    Return F
                                End If
                                Dim FF As cCatalogFormulario = F.BuscarFormulario(aNBFormulario, aIDRegistroActual, ControlRecursividad, SoloConEstructura)
                                If FF IsNot Nothing Then
                                    Return FF
                                End If
                            Next F
                        End If

                    ElseIf TypeOf Campo Is cCatalogProcesoCampo_Avanzado Then
                        Dim SFA As cCatalogProcesoCampo_Avanzado = Campo
                        If SFA.MiDatoProceso IsNot Nothing AndAlso CType(SFA.MiDatoProceso, cDatoProcesoCampoAvanzado).DatoFormulario IsNot Nothing Then
                            res = CType(SFA.MiDatoProceso, cDatoProcesoCampoAvanzado).DatoFormulario.BuscarFormulario(aNBFormulario, aIDRegistroActual, ControlRecursividad, SoloConEstructura)
                            If res IsNot Nothing Then
                                Return res
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' Exceptions are logged and the search returns res, which is Nothing at that point
            ' because every match returns at once.
            TrataError(ex, "BuscarFormulario")
        End Try

        Return res
    End Function
    ''' <summary>
    ''' Climbs to the outermost form by following the first link found, in this order: conditional
    ''' parent, container of the enclosing design element, the form this one is associated with, and
    ''' the form of the containing data field. For example, subform S inside F, where F is
    ''' associated with A, resolves S → F → A; A has no links, so A is returned.
    ''' </summary>
    Public Overridable Function BuscarFormularioOrigen(ByVal ControlRecursividad As Collection) As cCatalogFormulario
        Dim res As cCatalogFormulario = Me
        If ControlRecursividad Is Nothing Then
            ControlRecursividad = New Collection
        End If
        Dim FrmIdentificado As String = (Me.Nombre.ToLower.Trim & "[" & IdRegistroDatos & "]").ToLower.Trim

        ' A form already visited returns itself rather than Nothing, so a cycle yields the form
        ' where it was detected.
        If ControlRecursividad.Contains(FrmIdentificado) Then Return res

        ControlRecursividad.Add(FrmIdentificado, FrmIdentificado)
        Try
            If Me.SoyFormularioCondicionalDe IsNot Nothing Then Return Me.SoyFormularioCondicionalDe.BuscarFormularioOrigen(ControlRecursividad)
            If Me.ElementoDisenioContenedor IsNot Nothing Then
                If Me.ElementoDisenioContenedor.MiFormularioContenedor IsNot Nothing Then Return Me.ElementoDisenioContenedor.MiFormularioContenedor.BuscarFormularioOrigen(ControlRecursividad)
            End If
            If Me.SoyFormularioAsociadoDe IsNot Nothing Then Return Me.SoyFormularioAsociadoDe.BuscarFormularioOrigen(ControlRecursividad)
            If Me.DatoContenedor_ IsNot Nothing Then
                Dim campo As cCatalogProcesoCampo = DatoContenedor_.IntentaEncontrarElCampo
                If campo IsNot Nothing AndAlso campo.MiFormulario IsNot Nothing Then Return campo.MiFormulario.BuscarFormularioOrigen(ControlRecursividad)
            End If
        Catch ex As Exception
            TrataError(ex, "BuscarFormularioOrigen")
        End Try

        Return res
    End Function
    Public Function BuscarCampoPadre(ByVal NbCampo As String) As cCatalogProcesoCampo_Combo
        'Ya hemos verificado que el campo no es soloProperty, asi que tiene que haber si o si un padre
        For Each Campo As cCatalogProcesoCampo In Me.CamposFormulario
            If TypeOf Campo Is cCatalogProcesoCampo_Combo Then
                Dim res As cCatalogProcesoCampo = CType(Campo, cCatalogProcesoCampo_Combo).BuscarCampoPadre(NbCampo)
                If res IsNot Nothing Then Return res
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Moves up exactly one level, using the same priority as BuscarFormularioOrigen except that
    ''' the conditional parent is not considered. Returns Nothing at the top or on an exception.
    ''' </summary>
    Public Overridable Function FormularioPadre() As cCatalogFormulario
        Try
            If Me.ElementoDisenioContenedor IsNot Nothing Then
                If Me.ElementoDisenioContenedor.MiFormularioContenedor IsNot Nothing Then Return Me.ElementoDisenioContenedor.MiFormularioContenedor
            End If
            If Me.SoyFormularioAsociadoDe IsNot Nothing Then Return Me.SoyFormularioAsociadoDe
            If Me.DatoContenedor_ IsNot Nothing Then
                Dim campo As cCatalogProcesoCampo = DatoContenedor_.IntentaEncontrarElCampo
                If campo IsNot Nothing AndAlso campo.MiFormulario IsNot Nothing Then Return campo.MiFormulario
            End If
        Catch ex As Exception
            TrataError(ex, "BuscarFormularioOrigen")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Yields a process only when the outermost form is a cCatalogFormulario_Proceso; for every
    ''' other form type it returns Nothing.
    ''' </summary>
    Public Overridable Function BuscarProcesoOrigen() As cProceso
        'Buscamos el formulario de origen
        Dim frm As cCatalogFormulario = Me.BuscarFormularioOrigen(Nothing)
        If frm IsNot Nothing AndAlso TypeOf frm Is cCatalogFormulario_Proceso Then
            Return CType(frm, cCatalogFormulario_Proceso).MiProceso
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Runs _SQLCalculoAntesDeCargarDatos through the generic executor that returns no results.
    ''' Mensaje is an untyped ByRef, so it is passed as Object. Errors are logged with the form name
    ''' and are not rethrown.
    ''' </summary>
    Public Sub AntesDeCargarDatos(ByRef Mensaje)
        Try
            Call cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(Me.MiCom, Me, _SQLCalculoAntesDeCargarDatos, Mensaje, CDebugItem.eTipoCodigo.Formulario_Pre_Incarga_Datos, Me.TrazaParaDebug & "[ Pre Data Load ]")
        Catch ex As Exception
            TrataError(ex, "AntesDeCargarDatos (" & Nombre & ")")
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same debug code type as AntesDeCargarDatos; only the trace text "[ Post Data Load
    ''' ]" tells the two apart in debug output.
    ''' </summary>
    Public Sub DespuesDeCargarDatos(ByRef Mensaje)
        Try
            Call cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(Me.MiCom, Me, _SQLCalculoDespuesDeCargarDatos, Mensaje, CDebugItem.eTipoCodigo.Formulario_Pre_Incarga_Datos, Me.TrazaParaDebug & "[ Post Data Load ]")
        Catch ex As Exception
            TrataError(ex, "DespuesDeCargarDatos (" & Nombre & ")")
        End Try
    End Sub
#End Region

End Class
