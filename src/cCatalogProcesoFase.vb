' Models one phase of a workflow process definition, held as a row of the WF_CATALOGFASE table: it
' loads from a row or by id, saves by insert or update, and deletes only after checking that no
' paths or history depend on it. Most members work through MiCatalogProceso, the owning catalog
' process, which supplies the bifurcations, the form catalogue and the running process with its
' agenda. A phase's forms are built lazily into one cached container: the fixed designer form
' first, then the dynamic forms produced by SQL or JScript. The weight properties sum PESOOTORGADO
' from the process history for the current agenda and this phase. Callers are expected to load the
' phase and set MiCatalogProceso before touching the form, bifurcation or weight members.
Imports _Comunes
Imports _Comunes.cUtilCadena

<Serializable()> Partial Public Class cCatalogProcesoFase
    Inherits cClaseBaseConCCom
    ''' <summary>
    ''' Role id given to a new phase until LoadXRow or the Tipo_RolID setter replaces it.
    ''' </summary>
    Public Const TIPOROLXDEFECTO As String = "1"
    Protected pId As String = String.Empty
    Public Texto As String = String.Empty
    Protected pTipo_RolID As String = TIPOROLXDEFECTO
    ''' <summary>
    ''' Cached role object, resolved lazily by Tipo_Rol from pTipo_RolID; Nothing means not resolved
    ''' yet.
    ''' </summary>
    Protected pTipo_Rol As cCatalogRol = Nothing
    Public Nivel As Integer = 0
    Public CatalogFaseCaducidad As String = String.Empty

    Protected pCatalogFormularioDesigner As String = String.Empty
    Protected pCatalogFormularioDesignerReadOnly As Boolean = True

    Public EsFinal As Boolean = False
    Public CatalogTipoFinal As String = String.Empty
    ''' <summary>
    ''' The three spans are rebuilt from text columns in LoadXRow; a missing column becomes an empty
    ''' string passed to the cALVAVEXTimeSpan constructor.
    ''' </summary>
    Public TiempoAviso As cALVAVEXTimeSpan = Nothing
    Public TiempoCaducidad As cALVAVEXTimeSpan = Nothing
    Public TiempoPrevisto As cALVAVEXTimeSpan = Nothing
    Protected pCatalogProcesoId As String = String.Empty
    Public CatalogStatus As String = String.Empty
    Public CatalogTipoFase As String = String.Empty
    Public CatalogTipoFinalSubProceso As String = String.Empty
    Public DynaFormularioDesigner As String = String.Empty
    Public TipoRol_Delegar As String = String.Empty
    ''' <summary>
    ''' Owning catalog process. FasesXProceso sets it after loading each row; forms, bifurcations,
    ''' Save and the weight queries all read through it.
    ''' </summary>
    Public MiCatalogProceso As cCatalogProceso = Nothing

    ''' <summary>
    ''' Stored as an integer in the ModoValidacion column; LoadXRow casts the number without range
    ''' checks.
    ''' </summary>
    Public Enum eModoValidacionAvanceFase
        ValidarAlAvanzarDeFase = 0
        AvanceFaseObligatorio = 1
        ValidarAlGuardar = 2
    End Enum
    ''' <summary>
    ''' Defaults to 0 when the column is missing, so a phase validates on advancing unless the row
    ''' says otherwise.
    ''' </summary>
    Public ModoValidacionAvanceFase_ As eModoValidacionAvanceFase = eModoValidacionAvanceFase.ValidarAlAvanzarDeFase
    ''' <summary>
    ''' Read from the MomentoValidacion column, defaulting to 0, i.e. validation before the form is
    ''' saved.
    ''' </summary>
    Public Enum eCuandoValidarAvanceFase
        ValidarAntesDeGuardarElFormulario = 0
        ValidarDespuesDeGuardarElFormulario = 1
    End Enum
    Public CuandoValidarAvanceFase As eCuandoValidarAvanceFase = eCuandoValidarAvanceFase.ValidarAntesDeGuardarElFormulario

    ''' <summary>
    ''' Reaches the running process only through the catalog process, so it is Nothing while the
    ''' phase is detached, as when it is read straight from the catalogue.
    ''' </summary>
    Public ReadOnly Property MiProceso() As cProceso
        Get
            If IsNothing(MiCatalogProceso) Then
                Return Nothing
            Else
                Return MiCatalogProceso.MiProceso
            End If
        End Get
    End Property
    Sub New(ByRef C As cComunArea)
        MyBase.New(C)
    End Sub
    ''' <summary>
    ''' Writing a different id drops the cached role so the next Tipo_Rol read resolves the new one;
    ''' writing the same id keeps the cache.
    ''' </summary>
    Public Property Tipo_RolID() As String
        Get
            Return pTipo_RolID
        End Get
        Set(ByVal Value As String)
            If pTipo_RolID <> Value Then
                pTipo_RolID = Value
                pTipo_Rol = Nothing
            End If
        End Set
    End Property
    Public ReadOnly Property Tipo_Rol(Optional ByVal ForzarRefresco As Boolean = False) As cCatalogRol
        Get
            ' Reloads when forced or when nothing is cached, but only if an id exists; with an
            ' empty id the method returns the cached value, which the setter has already cleared
            ' to Nothing.
            If (ForzarRefresco Or pTipo_Rol Is Nothing) And pTipo_RolID <> "" Then
                pTipo_Rol = cCatalogRol.GetApropiateRolObject(Me.MiCom, pTipo_RolID, Me.MiProceso)
            End If
            Return pTipo_Rol
        End Get
    End Property
    Protected pProcesoBotones As cCatalogProcesoBotones = Nothing
    ''' <summary>
    ''' Lazily created and then reused; ForzarRefresco builds a fresh button set bound to this
    ''' phase.
    ''' </summary>
    Public ReadOnly Property ProcesoBotones(Optional ByVal ForzarRefresco As Boolean = False) As cCatalogProcesoBotones
        Get
            If pProcesoBotones Is Nothing Or ForzarRefresco Then
                pProcesoBotones = New cCatalogProcesoBotones(Me)
            End If
            Return pProcesoBotones
        End Get
    End Property
    ''' <summary>
    ''' Rebuilt on every read by filtering the process-wide bifurcations to those whose origin is
    ''' this phase, keyed by bifurcation Id. A duplicate Id makes Add raise, which ends in the Catch
    ''' and returns Nothing, as does a missing catalog process.
    ''' </summary>
    Public ReadOnly Property Bifurcaciones() As Collection
        Get
            Try
                Bifurcaciones = New Collection
                Dim B As cCatalogProcesoRespuesta
                For Each B In MiCatalogProceso.Bifurcaciones
                    If B.CatalogFaseOrigenId = Me.ID Then
                        Bifurcaciones.Add(B, B.Id)
                    End If
                Next
            Catch ex As Exception
                TrataError(ex, "Bifurcaciones")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Each reference to Bifurcaciones below rebuilds that collection, so the Nothing check and the
    ''' loop run over separate builds.
    ''' </summary>
    Public ReadOnly Property Bifurcaciones_Visibles() As Collection
        Get
            Try
                If Bifurcaciones Is Nothing Then
                    Return Nothing
                Else
                    Bifurcaciones_Visibles = New Collection
                    Dim BifurcacionName As String
                    Dim Bifurcacion As cCatalogProcesoRespuesta
                    For Each Bifurcacion In Bifurcaciones
                        ' Visibility is decided per bifurcation by its own SQL evaluation; the
                        ' Contains test keeps the first entry when two share an Id.
                        If Bifurcacion.EvaluarSQLVisible Then
                            BifurcacionName = Bifurcacion.Id
                            If Not Bifurcaciones_Visibles.Contains(BifurcacionName) Then
                                Bifurcaciones_Visibles.Add(Bifurcacion, BifurcacionName)
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                TrataError(ex, "Bifurcaciones")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Turns the unfocused form infos into a collection of resolved forms keyed by form name,
    ''' skipping entries whose form could not be found and later duplicates of a name.
    ''' </summary>
    Public ReadOnly Property FormulariosEnModoConsulta_() As Collection
        Get
            Dim R As New Collection
            Dim FC As ArrayList = InfoFormulariosEnModoConsulta_
            If FC Is Nothing Then
                Return New Collection
            Else
                Dim FItem As cInfoFormularioDinamico
                For Each FItem In FC
                    If Not FItem.Formulario Is Nothing Then
                        If Not R.Contains(FItem.DynaFormNombreForm) Then
                            R.Add(FItem.Formulario, FItem.DynaFormNombreForm)
                        End If
                    End If
                Next
                Return R
            End If
        End Get
    End Property
    ''' <summary>
    ''' Loads the form container on first use, then returns its unfocused entries; an empty list
    ''' stands in for Nothing in both failure cases so callers can loop without checks.
    ''' </summary>
    Public ReadOnly Property InfoFormulariosEnModoConsulta_() As ArrayList
        Get
            If pInfoFormulariosDeLaFase Is Nothing Then
                Me.CargarformulariosDeLaFase()
            End If
            If pInfoFormulariosDeLaFase Is Nothing Then
                Return New ArrayList
            Else
                Dim WS As ArrayList = pInfoFormulariosDeLaFase.InfoFormulariosSinFoco
                If WS Is Nothing Then
                    Return New ArrayList
                Else
                    Return WS
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Cache filled by CargarformulariosDeLaFase. Nothing means never loaded; once set, only
    ''' FormularioDinamico(True) or a direct call rebuilds it.
    ''' </summary>
    Protected pInfoFormulariosDeLaFase As cInfoFormularios = Nothing
    Public ReadOnly Property Formulario() As cCatalogFormulario_Proceso
        Get
            ' Delegates to InfoFormulario, so the first read also loads the container.
            Dim WS As cInfoFormularioDinamico = Me.InfoFormulario
            If WS Is Nothing Then
                Formulario = Nothing
            Else
                Formulario = WS.Formulario
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns the focused entry chosen by the container; with no load possible it returns Nothing.
    ''' </summary>
    Public ReadOnly Property InfoFormulario() As cInfoFormularioDinamico
        Get
            If pInfoFormulariosDeLaFase Is Nothing Then
                Me.CargarformulariosDeLaFase()
            End If
            If pInfoFormulariosDeLaFase Is Nothing Then
                Return Nothing
            Else
                Return pInfoFormulariosDeLaFase.InfoFormularioConFoco
            End If
        End Get
    End Property
    Public ReadOnly Property InfoFormulariosDeLaFase() As cInfoFormularios
        Get
            If pInfoFormulariosDeLaFase Is Nothing Then
                Me.CargarformulariosDeLaFase()
            End If
            Return pInfoFormulariosDeLaFase
        End Get
    End Property
    Public ReadOnly Property EsFormularioDinamico() As Boolean
        Get
            Dim IFD As cInfoFormularioDinamico = Me.InfoFormulario
            If IFD Is Nothing Then
                Return False
            Else
                Return IFD.EsFormularioDinamico
            End If
        End Get
    End Property
    ''' <summary>
    ''' False both when the form is editable and when there is no focused form at all.
    ''' </summary>
    Public ReadOnly Property FormularioXParaLaFaseEnSoloLectura() As Boolean
        Get
            Dim IFD As cInfoFormularioDinamico = Me.InfoFormulario
            If IFD Is Nothing Then
                Return False
            Else
                Return IFD.DynaFormSoloLectura
            End If
        End Get
    End Property
    Public Property CatalogFormularioDesignerReadOnly() As Boolean
        Get
            Return pCatalogFormularioDesignerReadOnly
        End Get
        Set(ByVal Value As Boolean)
            pCatalogFormularioDesignerReadOnly = Value
        End Set
    End Property
    ''' <summary>
    ''' Looks up the fixed designer form by name in the catalog process's forms; an unknown or empty
    ''' name yields Nothing. Requires MiCatalogProceso to be set.
    ''' </summary>
    Public ReadOnly Property FormularioPredefinido() As cCatalogFormulario_Proceso
        Get
            If MiCatalogProceso.Formularios().Contains(Me.pCatalogFormularioDesigner) Then
                Return MiCatalogProceso.Formularios()(Me.pCatalogFormularioDesigner)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property FormularioDinamico(Optional ByVal ForzarRefresco As Boolean = False) As cCatalogFormulario_Proceso
        Get
            Try
                Dim InfoFormularioPrioritarioDeFase As cInfoFormularioDinamico = Nothing
                ' Or evaluates both sides, so ForzarRefresco always reloads even when a cache
                ' exists.
                If pInfoFormulariosDeLaFase Is Nothing Or ForzarRefresco Then
                    Me.CargarformulariosDeLaFase()
                End If
                ' The container decides which dynamic entry takes priority for focus; this
                ' property only unwraps its form.
                InfoFormularioPrioritarioDeFase = pInfoFormulariosDeLaFase.InfoFormularioDinamcoConPrioridadDeFoco
                If InfoFormularioPrioritarioDeFase Is Nothing Then
                    Return Nothing
                Else
                    Return InfoFormularioPrioritarioDeFase.Formulario
                End If
            Catch ex As Exception
                TrataError(ex, "FormularioDinamico")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Replaces the cache with a new container and fills it in order: the fixed designer form, then
    ''' any dynamic forms. Because the container is assigned first, a failure later on leaves a
    ''' partly filled container rather than Nothing, so the lazy getters will not retry.
    ''' </summary>
    Public Sub CargarformulariosDeLaFase()
        Try
            pInfoFormulariosDeLaFase = New cInfoFormularios
            If True Then
                ' The fixed form is never dynamic and never takes focus; it is added only when a
                ' designer name is set, even if that name resolves to no form.
                Dim InfoFormularioPorDefectoDeLaFase As New cInfoFormularioDinamico
                InfoFormularioPorDefectoDeLaFase.DynaFormNombreForm = Me.CatalogFormularioDesigner
                InfoFormularioPorDefectoDeLaFase.DynaFormSoloLectura = Me.pCatalogFormularioDesignerReadOnly
                InfoFormularioPorDefectoDeLaFase.DynaFormFoco = False
                InfoFormularioPorDefectoDeLaFase.Formulario = Me.FormularioPredefinido
                InfoFormularioPorDefectoDeLaFase.EsFormularioDinamico = False
                If Not IsNull(InfoFormularioPorDefectoDeLaFase.DynaFormNombreForm) Then
                    pInfoFormulariosDeLaFase.Add(InfoFormularioPorDefectoDeLaFase)
                End If
            End If
            ' Without a dynamic designer expression there is nothing more to load.
            If IsNull(Me.DynaFormularioDesigner) Then
                Exit Sub
            End If
            Try
                ' The expression's own text decides the engine: JScript scripts go to the script
                ' evaluator, everything else is treated as SQL.
                If cCalculo.StrScript2TipoCalculo(Me.DynaFormularioDesigner) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                    pCargarformularioDynamicoDeLaFase_XJScript()
                Else
                    pCargarformularioDynamicoDeLaFase_XSQL()
                End If
            Catch ex As Exception
                Me.TrataError(ex, "CargarformulariosDeLaFase")
            End Try
        Catch ex As Exception
            Me.TrataError(ex, "CargarformulariosDinamicos")
        End Try
    End Sub
    ''' <summary>
    ''' Runs the dynamic designer text as a query, one form per row: column 0 is the form name,
    ''' column 1 read-only and column 2 focus. Missing optional columns leave those flags as a new
    ''' cInfoFormularioDinamico holds them.
    ''' </summary>
    Protected Sub pCargarformularioDynamicoDeLaFase_XSQL()
        Dim DSel As cSelect_ = Nothing
        Try
            Dim Sql As String
            ' Process variables are substituted into the text without adding quotes, against the
            ' process's agenda and catalog; the result must be a runnable SELECT.
            Sql = cUtilSustituirVariables.SustituirVariables(Me.MiCom, Me.DynaFormularioDesigner, Me.MiProceso.Agenda, String.Empty, Me.MiProceso.CatalogProceso, Nothing, [cDatoProceso].eModoSqlValue.SinAniadirComillas, True, True, True, 0)
            ' A text that becomes blank after substitution produces no forms and no query.
            If IsNull(Sql.Trim) Then
                Exit Sub
            Else
                DSel = New cSelect_(Me.BaseDatos, Sql)
            End If
            ' Leaving early is fine here; the Finally still closes the reader.
            If DSel.EOF Then
                Exit Sub
            End If
            Do While Not DSel.EOF
                Dim InfoFormularioSQLDeLaFase As New cInfoFormularioDinamico
                InfoFormularioSQLDeLaFase.DynaFormNombreForm = DSel.CampoSiExiste(0, String.Empty).ToString
                If DSel.ExisteCampo(1) Then
                    InfoFormularioSQLDeLaFase.DynaFormSoloLectura = CBool(DSel.CampoBool(1))
                End If
                If DSel.ExisteCampo(2) Then
                    InfoFormularioSQLDeLaFase.DynaFormFoco = CBool(DSel.CampoBool(2))
                End If
                InfoFormularioSQLDeLaFase.EsFormularioDinamico = True
                If Me.MiCatalogProceso.Formularios.Contains(InfoFormularioSQLDeLaFase.DynaFormNombreForm) Then
                    InfoFormularioSQLDeLaFase.Formulario = Me.MiCatalogProceso.Formularios()(InfoFormularioSQLDeLaFase.DynaFormNombreForm)
                End If
                ' Rows naming a form that the catalog process does not know are dropped, while a
                ' row with an empty name is kept as an entry with no form.
                If Not InfoFormularioSQLDeLaFase.Formulario Is Nothing Or InfoFormularioSQLDeLaFase.DynaFormNombreForm = "" Then
                    pInfoFormulariosDeLaFase.Add(InfoFormularioSQLDeLaFase)
                End If
                ' Must advance every row, including dropped ones, or the loop never ends.
                DSel.MoveNext()
            Loop
        Catch ex As Exception
            Me.TrataError(ex, "pCargarformulariosDeLaFase_XSQL")
        Finally
            If Not DSel Is Nothing Then
                DSel.Close()
            End If
        End Try
    End Sub
    Protected Sub pCargarformularioDynamicoDeLaFase_XJScript()
        Try
            Dim Mensajes As String = String.Empty
            Dim InfoFormularioScriptDeLaFase As New cInfoFormularioDinamico
            ' The info object is handed to the evaluator and its DynaFormNombreForm is read
            ' afterwards, so running the script is what fills it in.
            Dim FDScript As New cCalculoScriptEvaluator_Proceso_FormularioDynamico(Me.MiCom, String.Empty, Me.MiProceso, InfoFormularioScriptDeLaFase)
            Dim ResultadoScript As cCalcResultadoScript_Proceso_FormularioDynamico = FDScript.EvaluaScript(Me.DynaFormularioDesigner, Mensajes)
            ' A Nothing result from the script means no dynamic form for this phase.
            If ResultadoScript Is Nothing Then
                Exit Sub
            End If
            InfoFormularioScriptDeLaFase.EsFormularioDinamico = True

            If Me.MiCatalogProceso.Formularios.Contains(InfoFormularioScriptDeLaFase.DynaFormNombreForm) Then
                InfoFormularioScriptDeLaFase.Formulario = Me.MiCatalogProceso.Formularios()(InfoFormularioScriptDeLaFase.DynaFormNombreForm)
            End If
            ' Same keep rule as the SQL path: a resolved form or an empty name.
            If Not InfoFormularioScriptDeLaFase.Formulario Is Nothing Or InfoFormularioScriptDeLaFase.DynaFormNombreForm = "" Then
                pInfoFormulariosDeLaFase.Add(InfoFormularioScriptDeLaFase)
            End If
        Catch ex As Exception
            Me.TrataError(ex, "pCargarformularioDynamicoDeLaFase_XJScript")
        End Try
    End Sub
    ''' <summary>
    ''' Only stores the name; the form cache is not cleared, so a loaded container keeps the old
    ''' form until it is reloaded.
    ''' </summary>
    Public Property CatalogFormularioDesigner() As String
        Get
            Return pCatalogFormularioDesigner
        End Get
        Set(ByVal Value As String)
            If pCatalogFormularioDesigner <> Value Then
                pCatalogFormularioDesigner = Value

            End If
        End Set
    End Property
    Public Property CatalogProcesoId() As String
        Get
            CatalogProcesoId = pCatalogProcesoId
        End Get
        Set(ByVal Value As String)
            pCatalogProcesoId = Value
        End Set
    End Property
    Public ReadOnly Property ID() As String
        Get
            Return pId
        End Get
    End Property
    ''' <summary>
    ''' Copies one WF_CATALOGFASE row into the object and always returns True; a missing required
    ''' column raises to the caller, which LoadXId catches. Columns read with SiExiste are optional
    ''' and fall back to the defaults shown.
    ''' </summary>
    Public Function LoadXRow(ByVal Sel As cSelect_) As Boolean
        pId = Sel.Campo("Id").ToString
        Texto = Sel.Campo("Texto").ToString
        ' The role is read as a number and kept as its text, so Save can convert it back with
        ' CInt.
        pTipo_RolID = Sel.CampoNum("Tipo_Rol").ToString
        Nivel = CInt(Sel.CampoNum("Nivel"))
        CatalogFormularioDesigner = Sel.Campo("CatalogFormularioDesigner").ToString
        ' Prefers the shortened column CatalogFormularioDesignerReadO, falls back to the full
        ' CatalogFormularioDesignerReadOnly, and to False when neither exists, matching the column
        ' choice made in Save.
        pCatalogFormularioDesignerReadOnly = (Sel.CampoBoolSiExiste("CatalogFormularioDesignerReadO", CBool(Sel.CampoBoolSiExiste("CatalogFormularioDesignerReadOnly", False))))
        EsFinal = Sel.CampoBool("EsFinal")
        CatalogTipoFinal = Sel.Campo("CatalogTipoFinal").ToString
        TiempoAviso = New cALVAVEXTimeSpan(Sel.CampoSiExiste("TiempoAviso", String.Empty).ToString)
        TiempoCaducidad = New cALVAVEXTimeSpan(Sel.CampoSiExiste("TiempoCaducidad", String.Empty).ToString)
        TiempoPrevisto = New cALVAVEXTimeSpan(Sel.CampoSiExiste("TiempoPrevisto", String.Empty).ToString)
        pCatalogProcesoId = Sel.Campo("Catalog_Proceso").ToString
        CatalogStatus = Sel.Campo("CatalogStatus").ToString
        CatalogTipoFase = Sel.Campo("CatalogTipoFase").ToString
        CatalogTipoFinalSubProceso = Sel.Campo("CatalogTipoFinalSubProceso").ToString
        DynaFormularioDesigner = Sel.Campo("DynaFormularioDesigner").ToString
        ConDiferencias = CBool(Sel.CampoBoolSiExiste("condiferencias", False))
        ' WS first carries ModoValidacion and is then reused for MomentoValidacion, which is only
        ' applied at the end. A stored 5 casts to an enum value matching neither named mode, so
        ' ValidarAlGuardar_ and AvanceDeFaseObligatorio_ both read False.
        Dim WS As Integer = CInt(Sel.CampoNumSiExiste("ModoValidacion", 0))
        ModoValidacionAvanceFase_ = CType(WS, eModoValidacionAvanceFase)
        WS = CInt(Sel.CampoNumSiExiste("MomentoValidacion", 0))
        TipoRol_Delegar = Sel.CampoSiExiste("Tipo_Rol_delegar", String.Empty).ToString
        Me.x = CInt(Sel.CampoNumSiExiste("x", 0))
        Me.y = CInt(Sel.CampoNumSiExiste("y", 0))
        Me.alto = CInt(Sel.CampoNumSiExiste("alto", 0))
        Me.ancho = CInt(Sel.CampoNumSiExiste("ancho", 0))
        CuandoValidarAvanceFase = CType(WS, eCuandoValidarAvanceFase)
        ' Drops any comparison data left from a previous row.
        pDatosComparacion = Nothing
        Return True

    End Function
    Public Function Load(ByVal aIdFase As String) As Boolean
        Return LoadXId(aIdFase)
    End Function
    ''' <summary>
    ''' Returns False for an empty id without querying, and False when no row matches or the query
    ''' fails.
    ''' </summary>
    Public Function LoadXId(ByVal aIdFase As String) As Boolean
        Dim Sel As cSelect_ = Nothing
        Try
            If cUtilCadena.IsNull(aIdFase) Then
                Return False
            Else
                Dim Q As cQueryGen
                Q = NewQueryGen()
                Q.Table = MiCom.DataModel.WF_CATALOGFASE
                ' The id is bound as an integer parameter; a non-numeric id makes CInt raise,
                ' which ends in the Catch.
                Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("PIDF", CInt(aIdFase), cQueryGen.eTipoDato.Entero))))
                Q.DbgTipo = CDebugItem.eTipoCodigo.Select
                Q.DbgInfo = DbgInfo("Load", "IdFase=" & aIdFase)
                Sel = Q.Build_And_Execute_Select
                If Sel.EOF Then
                    TrataError("No existe la fase", "Load:" & aIdFase)
                    LoadXId = False
                Else
                    ' Only the first matching row is used.
                    LoadXId = LoadXRow(Sel)
                End If
            End If
        Catch ex As Exception
            TrataError(ex, "Load:" & aIdFase)
            Return False
        Finally
            If Not Sel Is Nothing Then
                Sel.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Writes the phase geometry, level, role, read-only flag and final flag to WF_CATALOGFASE; an
    ''' empty ID means a new row, otherwise the existing row is updated. MiCatalogProceso must be
    ''' set and Tipo_RolID must be numeric.
    ''' </summary>
    Public Function Save() As Boolean
        Dim Q As cQueryGen
        Q = NewQueryGen()
        Q.Table = MiCom.DataModel.WF_CATALOGFASE
        Q.Values.Add(New cQueryGen.cParam2Insert("PProceso", CInt(MiCatalogProceso.Id), cQueryGen.eTipoDato.Entero, "CATALOG_PROCESO"))
        Q.Values.Add(New cQueryGen.cParam2Insert("PTIT", Me.Texto, cQueryGen.eTipoDato.Texto, "TEXTO"))
        Q.Values.Add(New cQueryGen.cParam2Insert("Px", Me.x, cQueryGen.eTipoDato.Entero, "X"))
        Q.Values.Add(New cQueryGen.cParam2Insert("Py", Me.y, cQueryGen.eTipoDato.Entero, "Y"))
        Q.Values.Add(New cQueryGen.cParam2Insert("Pw", Me.ancho, cQueryGen.eTipoDato.Entero, "ANCHO"))
        Q.Values.Add(New cQueryGen.cParam2Insert("Ph", Me.alto, cQueryGen.eTipoDato.Entero, "ALTO"))

        Q.Values.Add(New cQueryGen.cParam2Insert("PNv", Me.Nivel, cQueryGen.eTipoDato.Entero, "NIVEL"))
        Dim CampoCatalogFormularioDesignerReadOnly As String = MiCom.DataModel.WF_CATALOGFASE_COL_Catalogformulariodesignerreadonly
        ' The data model's name for the read-only column is used when the table has it; otherwise
        ' the full column name is written.
        If Not MiCom.DataModel.Existe(MiCom.DataModel.WF_CATALOGFASE, CampoCatalogFormularioDesignerReadOnly) Then
            CampoCatalogFormularioDesignerReadOnly = "CATALOGFORMULARIODESIGNERREADONLY"
        End If
        ' Booleans are stored as 1 or 0 integers.
        Q.Values.Add(New cQueryGen.cParam2Insert("PCFDRO", IIf(Me.CatalogFormularioDesignerReadOnly, 1, 0), cQueryGen.eTipoDato.Entero, CampoCatalogFormularioDesignerReadOnly))
        Q.Values.Add(New cQueryGen.cParam2Insert("Ptr", CInt(Me.Tipo_RolID), cQueryGen.eTipoDato.Entero, "TIPO_ROL"))
        Q.Values.Add(New cQueryGen.cParam2Insert("PEsFinal", IIf(Me.EsFinal, 1, 0), cQueryGen.eTipoDato.Entero, "ESFINAL"))
        If cUtilCadena.IsNull(Me.ID) Then
            Save = pInsert(Q)
        Else
            Save = pUpdate(Q)
        End If
    End Function
    Protected Function pInsert(ByVal Q As cQueryGen) As Boolean
        Try
            Q.TipoOperacion = cQueryGen.eTipoOperacion.Insert
            ' Storing the generated id makes the next Save on this object an update rather than a
            ' second insert.
            pId = Q.Build_And_Execute_Insert_And_GetId("ID")
            Return True
        Catch ex As Exception
            TrataError(ex, "pInsert")
            Return False
        End Try
    End Function
    Protected Function pUpdate(ByVal Q As cQueryGen) As Boolean
        Try
            Q.TipoOperacion = cQueryGen.eTipoOperacion.Update
            ' The update touches only the row whose ID equals this phase's id.
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Equal, Q.AddParam("PId", CInt(Me.ID), cQueryGen.eTipoDato.Entero)))
            Q.Build_And_Execute_Update()
            Return True
        Catch ex As Exception
            TrataError(ex, "pUpdate[" & Me.ID & "]")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Refuses to delete a phase that still has paths in its catalog process or that appears in the
    ''' process history, returning a localized message. Otherwise it queues three statements and
    ''' runs them as one set.
    ''' </summary>
    Public Function Delete(ByRef MensajeError As String) As Boolean
        Try
            ' Without a catalog process the path check is skipped and only the history check
            ' applies.
            If Not MiCatalogProceso Is Nothing Then
                If Not MiCatalogProceso.SePuedeBorrarFase(Me) Then
                    MensajeError = MiCom.GetWord("¬La fase no puede borrarse") & ". " & vbCrLf & MiCom.GetWord("¬La fase tiene caminos asociados")
                    Return False
                End If
            End If
            If EnUso() Then
                MensajeError = MiCom.GetWord("¬La fase no puede borrarse") & ". " & MiCom.GetWord("¬La fase ya ha sido utilizada")
                Return False
            Else
                ' Order matters: responses pointing to or from this phase have those references
                ' set to NULL before the phase row itself is deleted.
                Dim QS As New cQuerySet
                Dim Q As cQueryGen
                Q = NewQueryGen()
                Q.TipoOperacion = cQueryGen.eTipoOperacion.Update
                Q.Table = MiCom.DataModel.WF_CATALOGRESPUESTA

                Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "CATALOG_FASE_DESTINO"))
                Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_FASE_DESTINO", cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("PIdD", CInt(Me.ID), cQueryGen.eTipoDato.Entero))))
                QS.Add(Q)
                Q = NewQueryGen()
                Q.TipoOperacion = cQueryGen.eTipoOperacion.Update
                Q.Table = MiCom.DataModel.WF_CATALOGRESPUESTA
                Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "CATALOG_FASE_ORIGEN"))
                Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_FASE_ORIGEN", cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("PIdO", CInt(Me.ID), cQueryGen.eTipoDato.Entero))))
                QS.Add(Q)
                Q = NewQueryGen()
                Q.TipoOperacion = cQueryGen.eTipoOperacion.Delete
                Q.Table = MiCom.DataModel.WF_CATALOGFASE

                Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("PId", CInt(Me.ID), cQueryGen.eTipoDato.Entero))))
                QS.Add(Q)
                QS.Build_And_Execute(BaseDatos)
                Return True
            End If
        Catch ex As Exception
            TrataError(ex, "Delete [" & Me.Texto & ":" & Me.ID & "]")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Existence test: fetches at most one history row for this phase. A failed query answers True,
    ''' so Delete refuses rather than deletes.
    ''' </summary>
    Public Function EnUso() As Boolean
        Dim DSel As cSelect_ = Nothing
        Try
            Dim Q As cQueryGen
            Q = NewQueryGen()
            Q.Top = 1
            Q.Table = MiCom.DataModel.WF_HISTORIALPROCESO
            Q.Columnas.Add(New cQueryGen.cExpCol("ID"))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_FASE", cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("PF", CInt(Me.ID), cQueryGen.eTipoDato.Entero))))
            DSel = Q.Build_And_Execute_Select
            EnUso = Not DSel.EOF
        Catch ex As Exception
            TrataError(ex, "EnUso [" & Me.Texto & ":" & Me.ID & "]")
            EnUso = True
        Finally
            If Not DSel Is Nothing Then
                DSel.Close()
            End If
        End Try
    End Function
    Public ReadOnly Property ValidarAlGuardar_() As Boolean
        Get
            Return Me.ModoValidacionAvanceFase_ = eModoValidacionAvanceFase.ValidarAlGuardar
        End Get
    End Property
    Public ReadOnly Property AvanceDeFaseObligatorio_() As Boolean
        Get
            Return Me.ModoValidacionAvanceFase_ = eModoValidacionAvanceFase.AvanceFaseObligatorio
        End Get
    End Property
    ''' <summary>
    ''' Sums PESOOTORGADO over the history of the current agenda for this phase and response. With
    ''' contract "4", rows weighing 3 for response 7 and 2 with no response under contract 4 give 5;
    ''' with contract "-1" only the 3 counts. No process gives 0.
    ''' </summary>
    Public ReadOnly Property PesoAcumulado(ByVal idrespuesta As String) As Long
        Get
            Try
                If MiProceso Is Nothing Then
                    Return 0
                End If
                Dim MQ As cQueryGen = NewQueryGen
                MQ.Table = MiCom.DataModel.WF_HISTORIALPROCESO
                ' ISNULL wraps the SUM so an empty match yields 0 instead of NULL.
                MQ.Columnas.Add(New cQueryGen.cExpFuncion("ISNULL", New cQueryGen.cExpFuncion("SUM", "PESOOTORGADO"), New cQueryGen.cExp(0)))
                MQ.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AndC
                Dim PAgenda As New cQueryGen.cParam("PAG", CInt(MiProceso.AgendaId), cQueryGen.eTipoDato.Entero)
                Dim PFaseS As New cQueryGen.cParam("PFS", CInt(Me.pId), cQueryGen.eTipoDato.Entero)
                MQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Equal, MQ.AddParam(PAgenda)))
                MQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_FASE", cQueryGen.eTipoCond.Equal, MQ.AddParam(PFaseS)))

                Dim MQ2 As cQueryGen = NewQueryGen
                MQ2.Columnas.Add(New cQueryGen.cExpFuncion("MAX", "ID"))
                MQ2.Table = MiCom.DataModel.WF_HISTORIALPROCESO
                MQ2.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AndC
                ' Parameters for the subquery are registered on MQ, the outer query that is
                ' actually executed, since the subquery is embedded in it.
                MQ2.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Equal, MQ.AddParam(PAgenda)))
                MQ2.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_FASE", cQueryGen.eTipoCond.MenorQue, MQ.AddParam(PFaseS)))

                ' Excludes the history row whose ID equals the newest ID recorded for this agenda
                ' in a phase with a lower id; when there is none, ISNULL turns the subquery into
                ' 0.
                MQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.NotEqual, New cQueryGen.cExpFuncion("ISNULL", New cQueryGen.cExpSubselect(MQ2), New cQueryGen.cExp(0))))

                Dim WC As New cQueryGen.cBooleanExp
                WC.Condiciones.Add(New cQueryGen.cCond("CATALOG_RESPUESTA", cQueryGen.eTipoCond.Equal, MQ.AddParam(New cQueryGen.cParam("PRS", CInt(idrespuesta), cQueryGen.eTipoDato.Entero))))
                ' With a real contract, rows that carry no response but belong to that contract
                ' are counted as well as rows for the given response.
                If MiCom.MiContratoId <> "-1" Then ' Se debe filtrar por el contrato
                    WC.Booleancond = cQueryGen.eBooleanCond.OrC
                    Dim WC2 As New cQueryGen.cBooleanExp
                    WC2.Condiciones.Add(New cQueryGen.cCond("CATALOG_RESPUESTA", cQueryGen.eTipoCond.IsNull, New cQueryGen.cExpNull))
                    WC2.Booleancond = cQueryGen.eBooleanCond.AndC
                    WC2.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Equal, MQ.AddParam(New cQueryGen.cParam("PC", MiCom.MiContratoId, cQueryGen.eTipoDato.Entero))))
                    WC.Condiciones.Add(WC2)
                End If
                MQ.WhereCondition.Condiciones.Add(WC)
                MQ.DbgTipo = CDebugItem.eTipoCodigo.Select
                MQ.DbgInfo = DbgInfo("PesoAcumulado", "Agenda=" & MiProceso.AgendaId, "idFase=" & pId, "idRespuesta=" & idrespuesta)
                Dim Sel As cSelect_ = MQ.Build_And_Execute_Select

                If Sel.EOF Then
                    PesoAcumulado = 0
                Else
                    PesoAcumulado = CLng(Sel.CampoNum(0))
                End If
                Sel.Close()
                Return PesoAcumulado
            Catch ex As Exception
                TrataError(ex, "PesoAcumulado.Get")
                Return 0
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Like PesoAcumulado, but counts each contract area once: the inner query takes the largest
    ''' weight per area and the outer query sums those. Weights 3 and 5 in area A plus 2 in area B
    ''' give 5 + 2 = 7, where PesoAcumulado would give 10.
    ''' </summary>
    Public ReadOnly Property PesoAcumuladoXArea(ByVal idrespuesta As String) As Long
        Get
            Try
                If MiProceso Is Nothing Then
                    Return 0
                End If
                Dim PAgenda As New cQueryGen.cParam("PAG", CInt(MiProceso.AgendaId), cQueryGen.eTipoDato.Entero)
                Dim PFaseS As New cQueryGen.cParam("PFS", CInt(Me.pId), cQueryGen.eTipoDato.Entero)
                Dim PRS As New cQueryGen.cParam("PRS", CInt(idrespuesta), cQueryGen.eTipoDato.Entero)
                ' Built even when the contract is "-1", because all four parameters are added to
                ' the outer query below regardless of whether the contract filter uses it.
                Dim PCR As New cQueryGen.cParam("PCR", MiCom.MiContratoId, cQueryGen.eTipoDato.Entero)

                Dim MQ As cQueryGen = NewQueryGen
                MQ.Table = MiCom.DataModel.WF_HISTORIALPROCESO
                MQ.AliasAs = "H"
                MQ.Columnas.Add(New cQueryGen.cExpFuncion("ISNULL", New Object() {New cQueryGen.cExpFuncion("MAX", New cQueryGen.cExpCol("PESOOTORGADO", Nothing, "H")), New cQueryGen.cExp(0)}, "PESOXAREA"))
                MQ.Columnas.Add(New cQueryGen.cExpCol("AREA", Nothing, "C"))

                ' Inner join on the contract table, so history rows whose contract has no match
                ' are not counted.
                Dim j1 As New cQueryGen.cJoin("C", "CONTRATO", cQueryGen.eTipoJoin.inner_join_con_antes)
                j1.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("C.ID=H.CONTRATO"))
                MQ.Joins.Add(j1)

                MQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("AGENDA", Nothing, "H"), cQueryGen.eTipoCond.Equal, PAgenda))
                MQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("CATALOG_FASE", Nothing, "H"), cQueryGen.eTipoCond.Equal, PFaseS))

                Dim MQ2 As cQueryGen = NewQueryGen
                MQ2.Table = MiCom.DataModel.WF_HISTORIALPROCESO
                MQ2.AliasAs = "H2"
                MQ2.Columnas.Add(New cQueryGen.cExpFuncion("MAX", New cQueryGen.cExpCol("ID", Nothing, "H2")))

                MQ2.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("AGENDA", Nothing, "H2"), cQueryGen.eTipoCond.Equal, PAgenda))
                MQ2.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("CATALOG_FASE", Nothing, "H2"), cQueryGen.eTipoCond.MenorQue, PFaseS))

                MQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("ID", Nothing, "H"), cQueryGen.eTipoCond.NotEqual, New cQueryGen.cExpFuncion("ISNULL", New cQueryGen.cExpSubselect(MQ2), New cQueryGen.cExp(0))))

                Dim WC As New cQueryGen.cBooleanExp
                WC.Condiciones.Add(New cQueryGen.cCond("CATALOG_RESPUESTA", cQueryGen.eTipoCond.Equal, PRS))

                If MiCom.MiContratoId <> "-1" Then ' Se debe filtrar por el contrato
                    WC.Booleancond = cQueryGen.eBooleanCond.OrC
                    Dim WC2 As New cQueryGen.cBooleanExp
                    WC2.Condiciones.Add(New cQueryGen.cCond("CATALOG_RESPUESTA", cQueryGen.eTipoCond.IsNull, New cQueryGen.cExpNull))
                    WC2.Booleancond = cQueryGen.eBooleanCond.AndC
                    WC2.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Equal, PCR))
                    WC.Condiciones.Add(WC2)
                End If
                MQ.WhereCondition.Condiciones.Add(WC)

                MQ.GroupBy.Add(New cQueryGen.cExpCol("AREA", Nothing, "C"))

                ' The grouped query becomes a derived table S; the parameters go on MQ3 because
                ' that is the query executed, and the inner conditions use the same parameter
                ' objects.
                Dim MQ3 As cQueryGen = NewQueryGen
                MQ3.SubSelectAsTable = New cQueryGen.cExpSubselect(MQ)
                MQ3.Parameters.Add(PAgenda)
                MQ3.Parameters.Add(PFaseS)
                MQ3.Parameters.Add(PRS)
                MQ3.Parameters.Add(PCR)
                MQ3.AliasAs = "S"
                MQ3.Columnas.Add(New cQueryGen.cExpFuncion("SUM", "PESOXAREA"))
                MQ3.DbgTipo = CDebugItem.eTipoCodigo.Select
                MQ3.DbgInfo = DbgInfo("PesoAcumuladoXArea", "Agenda=" & MiProceso.AgendaId, "idFase=" & pId, "idRespuesta=" & idrespuesta)
                Dim Sel As cSelect_ = MQ3.Build_And_Execute_Select
                If Sel.EOF Then
                    PesoAcumuladoXArea = 0
                Else
                    PesoAcumuladoXArea = CLng(Sel.CampoNum(0))
                End If
                Sel.Close()
                Return PesoAcumuladoXArea
            Catch ex As Exception
                ' No value is assigned here, so the property falls back to the Long default of 0.
                TrataError(ex, "PesoAcumulado.Get")
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Sums history weights for this agenda and phase recorded under contract -1 whose role type
    ''' belongs to reusable child processes of the parent matched by the PRS parameter. There is no
    ''' Nothing check on MiProceso; a missing process raises and the Catch returns 0.
    ''' </summary>
    Public ReadOnly Property PesoSubprocesosNoArrancados(ByVal idrespuesta As String) As Long
        Get
            Try
                Dim MQ As cQueryGen = NewQueryGen
                Dim PAgenda As New cQueryGen.cParam("PAG", CInt(MiProceso.AgendaId), cQueryGen.eTipoDato.Entero)
                Dim PFase As New cQueryGen.cParam("PFS", CInt(Me.pId), cQueryGen.eTipoDato.Entero)
                Dim PRespuesta As New cQueryGen.cParam("PRS", CInt(MiProceso.AgendaId), cQueryGen.eTipoDato.Entero)
                Dim PContrato As New cQueryGen.cParam("PCR", "-1", cQueryGen.eTipoDato.Entero)
                MQ.Parameters.Add(PAgenda)
                MQ.Parameters.Add(PFase)
                MQ.Parameters.Add(PRespuesta)
                MQ.Parameters.Add(PContrato)

                MQ.Table = MiCom.DataModel.WF_HISTORIALPROCESO
                MQ.Columnas.Add(New cQueryGen.cExpFuncion("ISNULL", New cQueryGen.cExpFuncion("SUM", "PESOOTORGADO"), New cQueryGen.cExp(0)))
                MQ.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AndC
                MQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Equal, PAgenda))
                MQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_FASE", cQueryGen.eTipoCond.Equal, PFase))
                ' PContrato is fixed at -1, so only rows stored with that contract value count.
                MQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Equal, PContrato))

                Dim MQ2 As cQueryGen = NewQueryGen
                MQ2.Columnas.Add(New cQueryGen.cExpFuncion("MAX", "ID"))
                MQ2.Table = MiCom.DataModel.WF_HISTORIALPROCESO
                MQ2.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AndC
                MQ2.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Equal, MQ.AddParam(PAgenda)))
                MQ2.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_FASE", cQueryGen.eTipoCond.MenorQue, MQ.AddParam(PFase)))

                MQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.NotEqual, New cQueryGen.cExpFuncion("ISNULL", New cQueryGen.cExpSubselect(MQ2), New cQueryGen.cExp(0))))

                ' Lists role type IDs reached from parent-child links marked REUTILIZAR = 1,
                ' through the child process's catalog process.
                Dim MQ3 As cQueryGen = NewQueryGen
                MQ3.Table = MiCom.DataModel.WF_PROCESOPADREHIJO
                MQ3.Columnas.Add(New cQueryGen.cExpCol("ID", Nothing, "WF_CATALOG_TIPOROL"))
                Dim J1 As New cQueryGen.cJoin(Nothing, "WF_PROCESO", cQueryGen.eTipoJoin.left_join)
                J1.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("WF_PROCESOPADREHIJO.PROCESOHIJO = WF_PROCESO.AGENDA"))
                MQ3.Joins.Add(J1)
                Dim J2 As New cQueryGen.cJoin(Nothing, "WF_CATALOG_TIPOROL", cQueryGen.eTipoJoin.left_join)
                J2.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("WF_PROCESO.CATALOG_PROCESO = WF_CATALOG_TIPOROL.ID_TIPO"))
                MQ3.Joins.Add(J2)
                MQ3.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AndC
                MQ3.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("WF_PROCESOPADREHIJO.REUTILIZAR = 1"))

                MQ3.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("PROCESOPADRE", Nothing, "WF_PROCESOPADREHIJO"), cQueryGen.eTipoCond.Equal, PRespuesta))

                MQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_TIPOROL", cQueryGen.eTipoCond.In, New cQueryGen.cExpSubselect(MQ3)))

                MQ.DbgTipo = CDebugItem.eTipoCodigo.Select
                MQ.DbgInfo = DbgInfo("PesoSubprocesosNoArrancados", "Agenda=" & MiProceso.AgendaId, "idFase=" & pId, "idRespuesta=" & idrespuesta)
                Dim Sel As cSelect_ = MQ.Build_And_Execute_Select
                ' No EOF check is needed: an aggregate without GROUP BY always returns one row,
                ' and ISNULL makes it 0.
                PesoSubprocesosNoArrancados = CLng(Sel.CampoNum(0))
                Sel.Close()
                Return PesoSubprocesosNoArrancados
            Catch ex As Exception
                TrataError(ex, "PesoAcumulado.Get")
                Return 0
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns the contracts of the phase's role using the cached role; Nothing when the role can't
    ''' be resolved or an error occurs.
    ''' </summary>
    Public Function GetRolesDeLaFase() As Collection
        Try
            If Me.Tipo_Rol(False) Is Nothing Then
                Return Nothing
            Else
                Return Me.Tipo_Rol.ContratosRol
            End If
        Catch ex As Exception
            TrataError(ex, "CargarRoles")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads every phase of a catalog process into a collection keyed by phase ID, ordered by NIVEL
    ''' then ID so iteration follows the levels. Each phase is linked to the given process; rows
    ''' with a repeated ID keep the first. Any error returns Nothing, not an empty collection.
    ''' </summary>
    Public Shared Function FasesXProceso(ByRef aCom As cComunArea, ByRef aCatalogProceso As cCatalogProceso) As Collection
        FasesXProceso = Nothing
        Dim DSel As cSelect_ = Nothing
        Try
            Dim catalogFase As cCatalogProcesoFase
            FasesXProceso = New Collection
            Dim Q As cQueryGen = aCom.BaseDatos.NewQueryGenerator
            Q.Table = aCom.DataModel.WF_CATALOGFASE
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_PROCESO", cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("CPID", CInt(aCatalogProceso.Id), cQueryGen.eTipoDato.Entero))))
            Q.OrderBy = cQueryGen._Str2ListOfColumns("NIVEL,ID")
            Q.DbgTipo = CDebugItem.eTipoCodigo.Select
            Q.DbgInfo = "cCatalogProceso|FasesXProceso(CatalogProceso=" & aCatalogProceso.Id & ")"
            DSel = Q.Build_And_Execute_Select
            Do While Not DSel.EOF
                catalogFase = New cCatalogProcesoFase(aCom)
                ' Only phases that loaded are linked to the process and added.
                If catalogFase.LoadXRow(DSel) Then
                    catalogFase.MiCatalogProceso = aCatalogProceso
                    If Not FasesXProceso.Contains(catalogFase.ID) Then
                        FasesXProceso.Add(catalogFase, catalogFase.ID)
                    End If
                End If
                DSel.MoveNext()
            Loop
            Return FasesXProceso
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aCom, "FasesXProceso", False)
            Return Nothing
        Finally
            If Not DSel Is Nothing Then
                DSel.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Rebuilt on every read of DatosComparacion and cleared by LoadXRow.
    ''' </summary>
    Protected pDatosComparacion As Collection = Nothing
    Protected ConDiferencias As Boolean = False
    ''' <summary>
    ''' Geometry is stored at full scale; GeneraEstrucutraParaGrafico divides each value by 10.
    ''' </summary>
    Public x As Integer = 0
    Public y As Integer = 0
    Public alto As Integer = 0
    Public ancho As Integer = 0
    ''' <summary>
    ''' Reads, from the table WF_PROCESO_ plus the catalog process id, the row stored under the
    ''' negated agenda id and maps each process data item found in it to its value, keyed by item
    ''' name. Only for phases flagged ConDiferencias; otherwise Nothing.
    ''' </summary>
    ReadOnly Property DatosComparacion() As Collection
        Get
            Dim Sel As cSelect_ = Nothing
            Try
                pDatosComparacion = Nothing
                If Not Me.ConDiferencias Then
                    Return Nothing
                End If
                ' The comparison row is looked up by the agenda id with a minus sign in front:
                ' agenda 57 gives "-57", bound as the integer -57.
                Dim IDAGCP As String = String.Concat("-", Me.MiCatalogProceso.MiProceso.AgendaId)
                pDatosComparacion = New Collection
                Dim QColumns As String = Me.MiProceso.ListaColumnasParaSQL
                ' Without a column list from the process, all columns are selected.
                QColumns = CStr(IIf(IsNull(QColumns), "*", QColumns))
                Dim Q As cQueryGen = Me.NewQueryGen
                Q.Table = String.Concat("WF_PROCESO_", Me.MiCatalogProceso.Id)
                Q.Columnas = cQueryGen._Str2ListOfColumns(QColumns)
                Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("PIDAG", CInt(IDAGCP), cQueryGen.eTipoDato.Entero))))
                Q.DbgTipo = CDebugItem.eTipoCodigo.Select
                Q.DbgInfo = DbgInfo("DatosComparacion", "Agenda=" & IDAGCP)
                Sel = Q.Build_And_Execute_Select
                If Sel.EOF Then
                    Return Nothing
                Else
                    Dim DatoCP As cDatoProceso
                    For Each DatoCP In Me.MiCatalogProceso.DatosProceso(False)
                        ' Data items whose column is absent from the result are skipped, and a
                        ' repeated name keeps its first value.
                        If Sel.DataTable.Columns.Contains(DatoCP.fColumnName) Then
                            If Not pDatosComparacion.Contains(DatoCP.Nombre) Then
                                pDatosComparacion.Add(Sel.Campo(DatoCP.fColumnName), DatoCP.Nombre)
                            End If
                        End If
                    Next
                    Return pDatosComparacion
                End If
            Catch ex As Exception
                ' Errors are reported; TrataError throws them on to the caller.
                TrataError(ex, "DatosComparacion")
                Return Nothing
            Finally
                If Not Sel Is Nothing Then
                    Sel.Close()
                End If
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Builds the drawing record for the process diagram. The role must resolve, because its
    ''' description is read directly.
    ''' </summary>
    Public Function GeneraEstrucutraParaGrafico() As cDiagramaWFFase
        Dim res As New cDiagramaWFFase

        res.id = Me.ID
        res.title = Me.Texto
        res.rol = Me.Tipo_Rol(False).Descripcion
        res.formname = String.Empty
        res.nivel = Me.Nivel
        ' Coordinates are scaled down by 10 and rounded by CInt to the nearest even value on
        ' halves: 125 gives 12 and 135 gives 14.
        res.x = CInt(Me.x / 10)
        res.y = CInt(Me.y / 10)
        res.alto = CInt(Me.alto / 10)
        res.ancho = CInt(Me.ancho / 10)
        If cUtilCadena.IsNotNull(Me.CatalogFormularioDesigner) Then
            res.formname = Me.CatalogFormularioDesigner
            ' Keeps only the text after the first dot of the designer name: "A.B.C" becomes "B.C";
            ' a name with no dot is kept whole.
            Dim posp As Integer = Me.CatalogFormularioDesigner.IndexOf(".")
            If posp >= 0 Then
                res.formname = res.formname.Substring(posp + 1, Me.CatalogFormularioDesigner.Length - posp - 1)
            End If
        End If
        'Si venimos de catalogo...aun no tenemos proceso
        If Not Me.MiCatalogProceso Is Nothing Then
            res.inicio = (Me.MiCatalogProceso.FaseInicialId = Me.ID)
            ' Non-final phases report "0"; final ones report their CatalogTipoFinal.
            res.tipofin = CStr(IIf(Me.EsFinal, Me.CatalogTipoFinal, "0"))
            res.sePuedeBorrar = Me.MiCatalogProceso.SePuedeBorrarFase(Me)
        End If
        Return res
    End Function
End Class
