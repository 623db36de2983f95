Imports _Comunes
Imports _UtilDll
Imports _Evaluator
<Serializable()> _
Partial Public Class cProceso
    Inherits cClaseBaseConCCom
    ''' <summary>
    ''' Key of this process in WF_PROCESO, in the data table and in every history query; almost
    ''' every query turns it into an integer with CInt, so it must hold a numeric string by the time
    ''' any query runs.
    ''' </summary>
    Protected pAgendaId As String
    ''' <summary>
    ''' Owning agenda, set once by the constructor; the start and expiry date properties read its
    ''' FNew value, and the control-change helper reads its participant list and Fact timestamp.
    ''' </summary>
    Protected pAgenda As cAgenda
    ''' <summary>
    ''' The process of an activity; its id and data come later from Load or CatalogProcesoId.
    ''' </summary>
    Public Sub New(ByVal aAgenda As cAgenda)
        MyBase.New(aAgenda.MiCom)
        pAgenda = aAgenda
    End Sub

    ''' <summary>
    ''' Catalog id and the catalog object loaded from it; the object is loaded lazily by
    ''' CatalogProceso and thrown away by the CatalogProcesoId setter whenever the id changes.
    ''' </summary>
    Protected pCatalogProcesoId As String
    Protected pCatalogProceso As cCatalogProceso

    ''' <summary>
    ''' Id of the current user's open history row in the current phase; CargarContratosFaseActual
    ''' fills it only while it is still empty, so later refreshes keep the first id that was found.
    ''' </summary>
    Protected pIdHistorial As String


    ''' <summary>
    ''' Process state read by Load from WF_PROCESO and written back column by column by Save(False);
    ''' AvanzarProceso changes the final-date, status and subprocess fields when it reaches a
    ''' destination phase.
    ''' </summary>
    Protected pFechaFinal As cALVAVEXFecha
    Protected pFechaHoraCaducidadlProceso As cALVAVEXFecha
    Protected pFechaHoraFinal As cALVAVEXFecha
    Protected pCatalogTipoFinal As String
    Protected pCatalogStatus As String
    Protected pCatalogTipoFinalSubProceso As String


    ''' <summary>
    ''' Cache of the process history as objects plus the select they were read from; both are filled
    ''' together by CargarFases, so HistorialProceso and SelFases always refresh as a pair.
    ''' </summary>
    Protected pHistorialProceso As ArrayList
    Protected pSelHistorialProceso As cSelect_

    ''' <summary>
    ''' Contract ids, as strings, that hold an open history row in the current phase; it stays
    ''' Nothing until first read, and code that moves control sets it back to Nothing so the next
    ''' read queries again.
    ''' </summary>
    Protected pContratosFaseActual As ArrayList
    ''' <summary>
    ''' A process with no agenda id yet counts as controlled by the current user, so unsaved
    ''' processes can be edited. Otherwise the user has control when their contract id is among
    ''' ContratosFaseActual, and the first read of that list also fills pIdHistorial.
    ''' </summary>
    Public ReadOnly Property ControlDelProceso As Boolean
        Get
            If cUtilCadena.IsNull(AgendaId) Then Return True
            Return ContratosFaseActual(False).Contains(MiCom.MiContratoId.ToString)
        End Get
    End Property
    ''' <summary>
    ''' ControlDelProceso runs first here, and on first use it loads ContratosFaseActual, which is
    ''' the step that sets pIdHistorial. Users without control get an empty string even if an id was
    ''' cached earlier.
    ''' </summary>
    Public ReadOnly Property IdHistorial As String
        Get
            If Not ControlDelProceso Then Return String.Empty
            Return pIdHistorial

        End Get
    End Property

    ''' <summary>
    ''' Form handed to the JScript action evaluator; AvanzarProceso sets it to the current phase's
    ''' form, or to the response's own form once that form's data is loaded, before the phase
    ''' changes.
    ''' </summary>
    <NonSerialized()> Public Formulario_De_Referencia_solo_tiene_valor_Durante_El_Avance_De_Fase As cCatalogFormulario

    Protected pListaColumnasParaSQL As String

    ''' <summary>
    ''' Rule execution record for the response being applied; it is not serialized, and while it is
    ''' Nothing, EjecutarReglasXMomento and GuardarLogDeEjecucionDeReglas return without doing
    ''' anything.
    ''' </summary>
    <NonSerialized()> Protected pReglasEjecutadas As cEjecucionesDeReDeglas

    Public ReadOnly Property Agenda As cAgenda
        Get
            Return pAgenda
        End Get
    End Property
    ''' <summary>
    ''' Loads the list lazily; passing True reloads it from the database. Callers that have just
    ''' changed the phase or control should pass True or rely on code that has reset the cache.
    ''' </summary>
    Public ReadOnly Property ContratosFaseActual(Optional ByVal ForzarRefresco As Boolean = False) As ArrayList
        Get
            If pContratosFaseActual Is Nothing Or ForzarRefresco Then
                CargarContratosFaseActual()
            End If
            Return pContratosFaseActual
        End Get
    End Property
    ''' <summary>
    ''' Reading either HistorialProceso or SelFases with True re-runs CargarFases, which replaces
    ''' both cached values at once.
    ''' </summary>
    Public ReadOnly Property HistorialProceso(Optional ByVal ForzarRefresco As Boolean = False) As ArrayList
        Get
            If pHistorialProceso Is Nothing Or ForzarRefresco Then
                CargarFases()
            End If
            Return pHistorialProceso
        End Get
    End Property

    ''' <summary>
    ''' Linear scan over the loaded history comparing ContratoId by string equality; it loads the
    ''' history first if it was not cached, and returns False when the load produced no list.
    ''' </summary>
    Public ReadOnly Property ContratoEnHistorialProceso(ByVal Contrato As String) As Boolean
        Get
            If HistorialProceso Is Nothing Then Return False
            For Each Fs As cProcesoHistorialApunte In HistorialProceso
                If Fs.ContratoId = Contrato Then Return True
            Next
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The returned select has already been read to EOF by CargarFases to build the object list, so
    ''' a caller must move it back to the start before reading rows.
    ''' </summary>
    Public ReadOnly Property SelFases(Optional ByVal ForzarRefresco As Boolean = False) As cSelect_
        Get
            If pSelHistorialProceso Is Nothing Or ForzarRefresco Then
                CargarFases()
            End If
            Return pSelHistorialProceso
        End Get
    End Property
    ''' <summary>
    ''' Forwards to the catalog, so a catalog process that could be loaded is a precondition; the
    ''' same holds for DatosProceso.
    ''' </summary>
    Public ReadOnly Property Formularios() As Microsoft.VisualBasic.Collection
        Get
            Return CatalogProceso.Formularios
        End Get
    End Property

    Public ReadOnly Property DatosProceso(Optional ByVal ForzarRefresco As Boolean = False) As Microsoft.VisualBasic.Collection
        Get
            Return CatalogProceso.DatosProceso(ForzarRefresco)
        End Get
    End Property

    ''' <summary>
    ''' Loads the catalog only when none is cached and an id is set. A failed load leaves Nothing,
    ''' so every later read tries again. On success the catalog gets a back-reference to this
    ''' process.
    ''' </summary>
    Public ReadOnly Property CatalogProceso As cCatalogProceso
        Get
            If pCatalogProceso Is Nothing And pCatalogProcesoId <> "" Then
                pCatalogProceso = New cCatalogProceso(MiCom)
                If Not pCatalogProceso.Load(pCatalogProcesoId) Then
                    pCatalogProceso = Nothing
                Else
                    pCatalogProceso.MiProceso = Me
                End If
            End If
            Return pCatalogProceso
        End Get

    End Property

    ''' <summary>
    ''' Comparing before assigning keeps the cached catalog when the same id is set again, and drops
    ''' it so it reloads when the id really changes.
    ''' </summary>
    Public Property CatalogProcesoId As String
        Get
            Return pCatalogProcesoId
        End Get
        Set(ByVal value As String)
            If pCatalogProcesoId <> value Then
                pCatalogProceso = Nothing
            End If
            pCatalogProcesoId = value
        End Set
    End Property


    ''' <summary>
    ''' Builds the data table name from the catalog id; for catalog id 12 it yields wf_proceso_12,
    ''' the same table CargarFormularios and Save address as WF_PROCESO_ plus the id.
    ''' </summary>
    Public ReadOnly Property TablaDatos As String
        Get
            Return "wf_proceso_" & CatalogProcesoId
        End Get
    End Property

    ''' <summary>
    ''' Reading this property can change state: an empty current phase id is replaced by the
    ''' catalog's initial phase. The id is checked against the unrefreshed phase list, and only then
    ''' is the item fetched from the list that ForzarRefresco may reload. An id not in the catalog
    ''' yields Nothing.
    ''' </summary>
    Public ReadOnly Property CatalogFase(Optional ByVal ForzarRefresco As Boolean = False) As cCatalogProcesoFase
        Get
            If CatalogProceso.Fases(False) Is Nothing Then Return Nothing
            If cUtilCadena.IsNull(pCatalogFaseActualId) Then pCatalogFaseActualId = CatalogProceso.FaseInicialId
            If CatalogProceso.Fases(False).Contains(pCatalogFaseActualId) Then
                Return CatalogProceso.Fases(ForzarRefresco).Item(pCatalogFaseActualId)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Protected pCatalogFaseActualId As String
    ''' <summary>
    ''' Setting the phase id does not reset pContratosFaseActual or pIdHistorial, so values read
    ''' afterwards still describe the phase they were first loaded for until a forced refresh.
    ''' </summary>
    Public Property CatalogFaseId As String
        Get
            Return pCatalogFaseActualId
        End Get

        Set(ByVal value As String)
            pCatalogFaseActualId = value
        End Set
    End Property

    ''' <summary>
    ''' Phase id exactly as Load read it, kept unchanged while CatalogFaseId moves during an
    ''' advance.
    ''' </summary>
    Protected pCatalogFaseActualId_Inicial As String

    Public Property AgendaId As String
        Get
            Return pAgendaId
        End Get
        Set(ByVal value As String)
            pAgendaId = value
        End Set
    End Property

    Public Property FechaHoraFinal() As cALVAVEXFecha
        Get
            Return pFechaHoraFinal
        End Get
        Set(ByVal value As cALVAVEXFecha)
            pFechaHoraFinal = value
        End Set
    End Property
    ''' <summary>
    ''' Start of the process is the agenda's FNew; without an agenda an empty date object is
    ''' returned instead of Nothing.
    ''' </summary>
    Public ReadOnly Property FechaHoraInicialProceso() As cALVAVEXFecha
        Get
            If pAgenda Is Nothing Then
                Return New cALVAVEXFecha
            End If
            Return pAgenda.FNew
        End Get
    End Property

    ''' <summary>
    ''' Recomputed on every read and stored in the field that Save writes, replacing the value Load
    ''' read. It is agenda FNew plus the catalog expiry time, or now plus that time when FNew is
    ''' Nothing. For example, 10:00 plus 48 hours gives 10:00 two days later. A catalog without
    ''' expiry time yields an empty date.
    ''' </summary>
    Public ReadOnly Property FechaHoraCaducidadlProceso() As cALVAVEXFecha
        Get
            If CatalogProceso Is Nothing Then Return New cALVAVEXFecha
            If CatalogProceso.TiempoCaducidad.IsNothing Then
                Return New cALVAVEXFecha
            Else
                If pAgenda.FNew Is Nothing Then
                    pFechaHoraCaducidadlProceso = New cALVAVEXFecha(Date.Now + pCatalogProceso.TiempoCaducidad.TimeSpan)
                Else
                    pFechaHoraCaducidadlProceso = New cALVAVEXFecha(pAgenda.FNew.Fecha + pCatalogProceso.TiempoCaducidad.TimeSpan)
                End If
                Return pFechaHoraCaducidadlProceso
            End If
        End Get
    End Property

    Protected pFechaHoraIniFaseActual As cALVAVEXFecha
    ''' <summary>
    ''' The setter stores a new cALVAVEXFecha built from the value instead of keeping the caller's
    ''' instance.
    ''' </summary>
    Public Property FechaHoraIniFaseActual As cALVAVEXFecha
        Get
            Return pFechaHoraIniFaseActual
        End Get
        Set(ByVal value As cALVAVEXFecha)
            pFechaHoraIniFaseActual = New cALVAVEXFecha(value)
        End Set
    End Property
    ''' <summary>
    ''' Returns SinSemaforo when the history table has no SEMAFORO column or the phase has no start
    ''' time. Expiry is checked before warning, against the database clock. With a 09:00 start, a
    ''' 2-hour warning and a 4-hour expiry, 12:00 gives Aviso and 14:00 gives Caducado. Expiry is
    ''' recomputed here, but the warning uses the stored field as loaded or as last computed.
    ''' </summary>
    Public ReadOnly Property Semaforo As eSemaforo
        Get
            If Not MiCom.DataModel.Existe(MiCom.DataModel.WF_HISTORIALPROCESO, "SEMAFORO") Then
                Return eSemaforo.SinSemaforo
            End If

            Dim ahora As Date = BaseDatos.Now
            If pFechaHoraIniFaseActual.IsNothing Then Return eSemaforo.SinSemaforo
            If ahora > FechaHoraCaducidadFaseActual.Fecha Then Return eSemaforo.Caducado

            If ahora > pFechaHoraAvisoFaseActual.Fecha Then Return eSemaforo.Aviso
            Return eSemaforo.Entiempo
        End Get
    End Property
    ''' <summary>
    ''' Phase start plus the phase's expiry time; the result is also kept in
    ''' pFechaHoraCaducidadFaseActual, and Save writes it out. An empty date is returned when the
    ''' phase, its expiry time or the start is missing.
    ''' </summary>
    Public ReadOnly Property FechaHoraCaducidadFaseActual As cALVAVEXFecha
        Get
            If CatalogFase Is Nothing Then Return New cALVAVEXFecha
            If CatalogFase.TiempoCaducidad.IsNothing Then
                Return New cALVAVEXFecha
            Else
                If FechaHoraIniFaseActual Is Nothing Then Return New cALVAVEXFecha
                pFechaHoraCaducidadFaseActual = New cALVAVEXFecha(FechaHoraIniFaseActual.Fecha + CatalogFase.TiempoCaducidad.TimeSpan)
                Return pFechaHoraCaducidadFaseActual
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same calculation as the expiry, using the phase's warning time; it refreshes
    ''' pFechaHoraAvisoFaseActual, the field Semaforo compares against.
    ''' </summary>
    Public ReadOnly Property FechaHoraAvisoFaseActual As cALVAVEXFecha
        Get
            If CatalogFase Is Nothing Then Return New cALVAVEXFecha
            If CatalogFase.TiempoAviso.IsNothing Then
                Return New cALVAVEXFecha
            Else
                If FechaHoraIniFaseActual Is Nothing Then Return New cALVAVEXFecha
                pFechaHoraAvisoFaseActual = New cALVAVEXFecha(FechaHoraIniFaseActual.Fecha + CatalogFase.TiempoAviso.TimeSpan)
                Return pFechaHoraAvisoFaseActual
            End If
        End Get
    End Property
    ''' <summary>
    ''' Level of the current phase in the catalog, or 0 when no phase resolves.
    ''' </summary>
    Public ReadOnly Property NivelActual As Integer
        Get
            If CatalogFase Is Nothing Then Return 0
            Return CatalogFase.Nivel
        End Get
    End Property
    ''' <summary>
    ''' Level divided by the catalog's level count, as a percentage with floating division; level 2
    ''' of 5 gives 40. A catalog with zero levels gives 0 instead of dividing by zero.
    ''' </summary>
    Public ReadOnly Property PorcentajeCompletado As Double
        Get
            If CatalogProceso.Niveles = 0 Then Return 0
            Return NivelActual / CatalogProceso.Niveles * 100
        End Get
    End Property
    Protected pFechaHoraCaducidadFaseActual As cALVAVEXFecha
    Protected pFechaHoraAvisoFaseActual As cALVAVEXFecha

    ''' <summary>
    ''' Id of the response that last advanced this object; AvanzarProceso sets it only after Save
    ''' has succeeded.
    ''' </summary>
    Public IdUltimaRespuesta As String

    ''' <summary>
    ''' The phase must exist, the assume option must be visible and the phase must have at least one
    ''' branch. If the button carries SQLAcceso, that check alone decides. Otherwise only users who
    ''' do not already hold the phase can assume: a super administrator, or a user whose dependents
    ''' include a current holder.
    ''' </summary>
    Public ReadOnly Property ElUsuarioActualPuedeAsumir(B As cCatalogProcesoBoton) As Boolean
        Get
            If CatalogFase Is Nothing Then Return False
            If Not MiCom.EsVisible("AGENDA_PROCESO_ASUMIR") Then Return False

            Dim pu As Boolean = False

            Dim cbif As Integer = 0
            If CatalogFase.Bifurcaciones IsNot Nothing Then cbif = CatalogFase.Bifurcaciones.Count
            If cbif <= 0 Then Return False

            If B IsNot Nothing AndAlso Not cUtilCadena.IsNull(B.SQLAcceso) Then
                pu = B.ComprobarAcceso(Me.Agenda)
            Else
                ' Holders of the phase fall through with pu still False, so someone already in
                ' control is never offered assume on the non-SQL path.
                If Not ControlDelProceso Then
                    If MiCom.SUPERADMINISTRADOR Then Return True
                    ' Dependents come back as a collection keyed by contract id, so Contains tests
                    ' the string contract ids from ContratosFaseActual.
                    Dim Dep As Microsoft.VisualBasic.Collection = MiCom.MiEmpleadoObject.EmpleadosDependientes(False, False, True)
                    For Each C As String In ContratosFaseActual
                        If Dep.Contains(C) Then
                            pu = True
                            Exit For
                        End If
                    Next
                End If
            End If
            Return pu

        End Get
    End Property
    ''' <summary>
    ''' Needs a resolvable current phase, since CatalogFase is used without a null check. The phase
    ''' must have a branch or be final. A button's SQLAcceso can only deny. After that, holders and
    ''' super administrators pass, and anyone else needs a dependent among the current holders.
    ''' </summary>
    Public ReadOnly Property ElUsuarioActualPuedeDelegarOAniadirDelegado(B As cCatalogProcesoBoton) As Boolean
        Get
            Dim pu As Boolean = False
            Dim cbif As Integer = 0
            If CatalogFase.Bifurcaciones IsNot Nothing Then cbif = CatalogFase.Bifurcaciones.Count

            ' VB And evaluates both sides here; the rule is that a phase without branches is still
            ' accepted when it is final.
            If cbif <= 0 And Not CatalogFase.EsFinal Then Return False

            If B IsNot Nothing AndAlso Not cUtilCadena.IsNull(B.SQLAcceso) Then
                If Not B.ComprobarAcceso(Me.Agenda) Then Return False
            End If

            If ControlDelProceso Or MiCom.SUPERADMINISTRADOR Then
                pu = True
            Else
                Dim Dep As Microsoft.VisualBasic.Collection = MiCom.MiEmpleadoObject.EmpleadosDependientes(False, False, True)
                For Each C As String In ContratosFaseActual
                    If Dep.Contains(C) Then
                        pu = True
                        Exit For
                    End If
                Next
            End If
            Return pu
        End Get
    End Property
    ''' <summary>
    ''' Adds the delegate visibility option on top of the shared rule check.
    ''' </summary>
    Public ReadOnly Property ElUsuarioActualPuedeDelegar(B As cCatalogProcesoBoton) As Boolean
        Get
            If Not MiCom.EsVisible("AGENDA_PROCESO_DELEGAR") Then Return False
            Return ElUsuarioActualPuedeDelegarOAniadirDelegado(B)
        End Get
    End Property
    ''' <summary>
    ''' Same shared check as delegating, gated by its own visibility option.
    ''' </summary>
    Public ReadOnly Property ElUsuarioActualPuedeAniadirDelegado(B As cCatalogProcesoBoton) As Boolean
        Get
            If Not MiCom.EsVisible("AGENDA_PROCESO_ANIADIR_DELEGADO") Then Return False
            Return ElUsuarioActualPuedeDelegarOAniadirDelegado(B)
        End Get
    End Property



    ''' <summary>
    ''' Reads the WF_PROCESO row for the agenda, fills the state fields and then loads the data
    ''' table and forms. A missing row is reported through TrataError. Any exception makes the
    ''' method return False. CargarFormularios' own result does not change the return value.
    ''' </summary>
    Public Function Load(ByVal IdAgenda As String) As Boolean
        Try
            Dim SelP As cSelect_ = _
            BaseDatos.Select_AllColumnsXId("WF_PROCESO", -1, "AGENDA", CInt(IdAgenda), cQueryGen.eTipoDato.Numerico_Entero, -1, CDebugItem.eTipoCodigo.rectificar_registros, DbgInfo("Load", IdAgenda))
            ' If TrataError returns, the reads below still run on the empty select and fail into
            ' the catch block.
            If SelP.EOF Then TrataError("El proceso:" & IdAgenda & " no existe", "Load:" & IdAgenda)
            pAgendaId = IdAgenda
            ' From here on, CatalogProceso can load lazily from this id, and CatalogFase resolves
            ' from the phase id read next.
            pCatalogProcesoId = SelP.Campo("Catalog_Proceso").ToString
            pCatalogFaseActualId = SelP.Campo("Catalog_Fase_Actual").ToString

            ' Keeps the loaded phase id after an advance changes pCatalogFaseActualId.
            pCatalogFaseActualId_Inicial = pCatalogFaseActualId

            ' The final and expiry dates are parsed with the dd/MM/yyyy pattern; the phase time
            ' columns below use the constructor's default parsing.
            pFechaFinal = New cALVAVEXFecha(SelP.Campo("Fecha_Final"), "dd/MM/yyyy")
            pFechaHoraCaducidadlProceso = New cALVAVEXFecha(SelP.Campo("FechaHoraCaducidadlProceso"), "dd/MM/yyyy")

            ' These phase time columns are optional in the schema, hence CampoSiExiste; Save
            ' checks the data model before writing them.
            pFechaHoraIniFaseActual = New cALVAVEXFecha(SelP.CampoSiExiste("FechaHoraIniFaseActual"))
            pFechaHoraAvisoFaseActual = New cALVAVEXFecha(SelP.CampoSiExiste("FechaHoraAvisoFaseActual"))
            pFechaHoraCaducidadFaseActual = New cALVAVEXFecha(SelP.CampoSiExiste("FechaHoraCaducidadFaseActual"))

            ' Empty strings from these columns make Save write NULL back, because Save tests each
            ' one with IsNull.
            pCatalogTipoFinal = SelP.Campo("CatalogTipoFinal").ToString
            pCatalogStatus = SelP.Campo("CatalogStatus").ToString
            pFechaHoraFinal = New cALVAVEXFecha(SelP.Campo("FechaHoraFinal"), "dd/MM/yyyy")
            pCatalogTipoFinalSubProceso = SelP.Campo("CatalogTipoFinalSubProceso").ToString

            ' Closed before CargarFormularios opens its own select on the data table.
            SelP.Close()
            CargarFormularios()

            Load = True
        Catch ex As Exception
            TrataError(ex, "Load:" & IdAgenda)
            Load = False
        End Try
    End Function

    ''' <summary>
    ''' Selects the data-table row for this agenda, limited to the columns ListaColumnasParaSQL
    ''' reports or all columns when it returns empty. The row fills DatosProceso, then each catalog
    ''' form. Forms whose load state is above Datos_cargados load their data now. The rest only
    ''' receive the agenda id as their record id. Returns False when the data row does not exist.
    ''' </summary>
    Public Function CargarFormularios() As Boolean
        Try
            Dim strcolumnasdatos As String = ListaColumnasParaSQL()
            Dim q As cQueryGen = NewQueryGen()
            q.Table = "WF_PROCESO_" & pCatalogProcesoId
            If cUtilCadena.IsNotNull(strcolumnasdatos) Then
                q.Columnas = cQueryGen._Str2ListOfColumns(strcolumnasdatos)
            End If
            ' The agenda id is sent as an integer parameter, so a non-numeric id fails here and is
            ' caught below.
            q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, q.AddParam(New cQueryGen.cParam("PAG", CInt(pAgendaId), cQueryGen.eTipoDato.Numerico_Entero))))
            q.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
            q.DbgInfo = DbgInfo("CargarFormularios", "Agenda=" & pAgendaId)

            Dim SelProc As cSelect_ = q.Build_And_Execute_Select()
            If SelProc.EOF Then
                Return False
            End If
            pCargarDatosDelProcesoXRow(SelProc)


            CargarFormularios = True
            For Each F As cCatalogFormulario_Proceso In Formularios
                If F.EstadoDecarga > cCatalogFormulario.eEstadoDeCargaDelFormulario.Datos_cargados Then
                    ' A form stored in this same table keyed by AGENDA reuses the already open row
                    ' instead of querying again; other forms query their own table by agenda id.
                    If F.TablaDatos.ToUpper = "WF_PROCESO_" & pCatalogProcesoId And F.NbCampoID.ToUpper = "AGENDA" Then
                        CargarFormularios = CargarFormularios And F.CargarDatosDelformularioXRow(SelProc, False)
                    Else
                        CargarFormularios = CargarFormularios And F.CargarDatosDelformularioXId(pAgendaId)
                    End If
                Else
                    F.IdRegistroDatos = pAgendaId
                End If

            Next

            SelProc.Close()
            Return True
        Catch ex As Exception
            CargarFormularios = False
            TrataError(ex, "CargarFormularios")
        End Try


    End Function

    ''' <summary>
    ''' Builds a comma list that starts with AGENDA and adds each process data column that really
    ''' exists in the table. For file data it also adds a DATALENGTH over the column plus DATOS,
    ''' named with LDATOS. With data NOMBRE and file DOC both present, the list holds AGENDA,
    ''' NOMBRE, DOC and that DATALENGTH on DOCDATOS. When nothing matches, it returns empty so the
    ''' caller selects every column.
    ''' </summary>
    Public Overridable Function ListaColumnasParaSQL() As String
        Try
            If DatosProceso Is Nothing Then Return String.Empty
            Dim S As cSelect_ = BaseDatos.SPECIAL_ListaColumnasParaSQL_cPRoceso("WF_PROCESO_" & pCatalogProcesoId)
            Dim Lista As New System.Text.StringBuilder("AGENDA")
            Dim ComprobarDatosArchivo As Boolean = MiCom.ComprobarDatosArchivo
            Dim Q As cQueryGen = NewQueryGen()
            For Each dat As cDatoProceso In DatosProceso
                ' The column list is rewound for every data item, so the cost is items times
                ' columns; removing MoveFirst would make only the first item find matches.
                S.MoveFirst()
                Do Until S.EOF
                    ' Table column names are upper-cased and trimmed, but fColumnName is compared
                    ' as stored, so a data item matches only if its name is already upper-case.
                    Dim NombreColumna As String = S.Campo(0).ToString.ToUpper.Trim
                    If dat.fColumnName = NombreColumna Then
                        ' Marks the data item as computed from the second column of the column
                        ' listing when present; the flag is refreshed every time the list is
                        ' built.
                        dat.Computed = S.CampoBoolSiExiste(1)
                        Lista.Append(",")
                        Lista.Append(Q.Build_Expresion(New cQueryGen.cExpCol(dat.fColumnName)))
                        If ComprobarDatosArchivo AndAlso TypeOf dat Is cDatoProcesoArchivo Then
                            Lista.Append(",")
                            Lista.Append(Q.Build_Expresion(New cQueryGen.cExpFuncion("DATALENGTH", New cQueryGen.cExpCol(dat.fColumnName & "DATOS"), dat.fColumnName & "LDATOS")))

                        End If
                    End If
                    S.MoveNext()
                Loop


            Next
            ListaColumnasParaSQL = Lista.ToString

            ' AGENDA alone means no data column matched, and it is turned into an empty string so
            ' the query falls back to all columns.
            ListaColumnasParaSQL = IIf(ListaColumnasParaSQL = "AGENDA", String.Empty, ListaColumnasParaSQL)

        Catch ex As Exception
            TrataError(ex, "pListaColumnasParaSQL")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Copies each process data value from the current row, then clears its changed mark so freshly
    ''' loaded values are not treated as user edits. File data also gets its stored length from the
    ''' LDatos alias that ListaColumnasParaSQL added, defaulting to 0. Returns False on an empty
    ''' select or an error.
    ''' </summary>
    Protected Overridable Function pCargarDatosDelProcesoXRow(ByRef SelDatos As cSelect_) As Boolean
        Try
            If SelDatos.EOF Then Return False

            Dim ComprobarDatosArchivo As Boolean = MiCom.ComprobarDatosArchivo
            For Each Dat As cDatoProceso In DatosProceso
                Dat.ObjValor = SelDatos.CampoSiExiste(Dat.fColumnName)
                Dat.DesMarcar_HaCambiado()
                If ComprobarDatosArchivo AndAlso TypeOf Dat Is cDatoProcesoArchivo Then
                    DirectCast(Dat, cDatoProcesoArchivo).SavedDataLength = SelDatos.CampoNumSiExiste(Dat.fColumnName & "LDatos", 0)
                End If
            Next
            pCargarDatosDelProcesoXRow = True
        Catch ex As Exception
            TrataError(ex, "pCargarDatosDelProcesoXRow")
            Return False
        End Try

    End Function

#Region "AvanzaProceso"


    ''' <summary>
    ''' Moves the process to the response's destination phase. The out flags are reset first, then
    ''' set to tell the caller why it stopped: InvalidarFaseActual when control was lost,
    ''' PesoInsuficiente when the weight is short, Mensaje when no destination exists.
    ''' IndicativoCambioFase is True only after Save succeeds. Returns after the response row is
    ''' written do not undo that write here; only a transaction opened by the caller can.
    ''' </summary>
    Public Function AvanzarProceso(ByRef Respuesta As cCatalogProcesoRespuesta,
                                   ByRef IndicativoCambioFase As Boolean,
                                   ByRef ResultadosAccion As cCalculoAccionResultados,
                                   SeEjecutaAccion As Boolean,
                                   InsertarSiNoExiste As Boolean,
                                   ByRef Mensaje As String,
                                   ByRef PesoInsuficiente As Boolean,
                                   ByRef InvalidarFaseActual As Boolean) As Boolean


        Try

            IndicativoCambioFase = False
            PesoInsuficiente = False
            InvalidarFaseActual = False
            Dim MsgLog As String = "Avanzando Fase [Agenda=" & pAgendaId & "][" & Respuesta.Texto & "=" & Respuesta.Id & "]->"
            Log(MsgLog & "Inicio", "TRAZA")
            ' With InsertarSiNoExiste the control check is skipped, because GuardarRespuesta_ will
            ' then find or create a history row for the user.
            If Not InsertarSiNoExiste Then
                ' Compares the open row found now with IdHistorial cached at load; if another
                ' session answered or reassigned it, the advance stops before anything is written.
                If Not ComprobarSiSigoTeniendoElMismoControlDelProceso_(CatalogFase.ID) Then
                    Log(MsgLog & "¬Error: El estado del proceso ha cambiado desde su carga inicial", "ERROR")
                    IndicativoCambioFase = False
                    InvalidarFaseActual = True
                    Return False
                End If
            End If
            Log(MsgLog & "¬Chequeo IdHistorial=" & Me.IdHistorial & " OK", "TRAZA")
            ' Moment 1 rules run before the response row is written, so they see the process
            ' exactly as loaded.
            EjecutarReglasXMomento(cRegla.eMomentoDeEjecucion._1_Antes_De_Avanzar_de_fase)
            ' Returns the id of the history row now holding the response; the rule record takes it
            ' so the executed rules are logged against that row.
            Dim IdRespuestaHistorial As String = GuardarRespuesta_(Respuesta.Id, CatalogFase.ID, InsertarSiNoExiste)
            If pReglasEjecutadas IsNot Nothing Then
                pReglasEjecutadas.IdHistorial = IdRespuestaHistorial
            End If
            ' Captures the current phase id before CatalogFaseId moves; LimpiarHistorial below
            ' uses it to close the phase being left, not the destination.
            Dim IdFaseDestino As String = CatalogFase.ID
            ' The weight check runs after the user's response row has been stored.
            Dim SiPuedeAvanzarFase As Boolean = ComprobarSiSePuedeAvanzarFase(Respuesta)
            If Not SiPuedeAvanzarFase Then
                Log(MsgLog & "Comprobar si se puede avanzar de fase (Pesos)=NO", "TRAZA")
                PesoInsuficiente = True
                Return False
            End If
            Log(MsgLog & "Comprobar si se puede avanzar de fase (Pesos)=OK", "TRAZA")
            EjecutarReglasXMomento(cRegla.eMomentoDeEjecucion._2_Despues_De_Validar_Avance_de_fase)
            ' Deletes every remaining unanswered row of the phase being left for this agenda, so
            ' other holders lose control once the advance is validated.
            LimpiarHistorial(IdFaseDestino)
            Formulario_De_Referencia_solo_tiene_valor_Durante_El_Avance_De_Fase = CatalogFase.Formulario

            ' The response's own form is preferred only when it differs from the phase form and
            ' its data is already loaded; otherwise the phase form stays as the reference.
            If Respuesta.Formulario IsNot Nothing AndAlso Respuesta.Formulario IsNot CatalogFase.Formulario AndAlso Respuesta.Formulario.EstadoDecarga >= cCatalogFormulario.eEstadoDeCargaDelFormulario.Datos_cargados Then
                Formulario_De_Referencia_solo_tiene_valor_Durante_El_Avance_De_Fase = Respuesta.Formulario
            End If
            ' Uses the destination already resolved earlier, without forcing a refresh;
            ' sAvanzarProceso_ resolves it with a refresh before calling here.
            Dim FaseDestino As cCatalogProcesoFase = Respuesta.CatalogFaseDestino(False)
            If FaseDestino Is Nothing Then
                Log(MsgLog & "¬Error Falta fase destino", "ERROR")
                Mensaje = "¬Error Falta fase destino"
                Return False
            End If
            Log(MsgLog & "Fase Destino:" & FaseDestino.Texto & "=" & FaseDestino.ID, "TRAZA")
            EjecutarReglasXMomento(cRegla.eMomentoDeEjecucion._3_Despues_De_Destino_Dinamico)

            ' Only a final destination stamps the end dates and the subprocess final type; the
            ' status below is taken from every destination.
            If FaseDestino.EsFinal Then
                pFechaFinal = New cALVAVEXFecha(Date.Now)
                pFechaHoraFinal = New cALVAVEXFecha(Date.Now)
                pCatalogTipoFinalSubProceso = FaseDestino.CatalogTipoFinalSubProceso
            End If
            pCatalogStatus = FaseDestino.CatalogStatus
            ' Changing the phase id before the start time and Save is needed so the warning and
            ' expiry recomputed during Save use the destination phase's times.
            CatalogFaseId = FaseDestino.ID
            ' The phase start comes from the database clock, the same clock Semaforo compares
            ' against.
            FechaHoraIniFaseActual = New cALVAVEXFecha(BaseDatos.Now)
            ' Save(False) is an UPDATE of WF_PROCESO. When the FECHAHORAINIFASEACTUAL column
            ' exists it also recalculates and stores the warning and expiry times from the new
            ' start and the destination phase's settings, because CatalogFaseId already points to
            ' the destination. A failed update ends the advance here.
            If Not Save(False) Then Return False
            Log(MsgLog & "Se ha cambiado la fase del proceso", "TRAZA")
            IndicativoCambioFase = True
            IdUltimaRespuesta = Respuesta.Id


            ' Opens history rows for the destination roles and then runs moment 4 rules; it must
            ' follow Save so the process row already shows the new phase.
            CargarRolesSegunFasesSiguientes(FaseDestino)

            Log(MsgLog & "Se han cargado los roles", "TRAZA")


            ' Notified roles of the response are added to AGENDATRABAJO, every history contract
            ' becomes a participant, and the seen flag is cleared for the new holders.
            AgregarNotificados(Respuesta)
            AgregarParticipantes()
            CambiarVistos(FaseDestino.Tipo_Rol(False).ContratosRol)
            Log(MsgLog & "Se han actualizado los participantes", "TRAZA")


            ' sAvanzarProceso_ passes False here and runs the action itself after committing.
            If SeEjecutaAccion Then
                EjecutarAccion(Respuesta, ResultadosAccion)
            End If
            cAuditoria.LogAudit_Proceso_(MiCom, Me, cAuditoria.eAuditoriaAccion.AvanzarProceso, Respuesta, Nothing, FaseDestino.ID, Nothing)
            ' Resets the destination cached on the response so a later advance resolves it again.
            Respuesta.ReseteaFaseDestino()

            Return True
        Catch ex As Exception
            ' Any exception reports no phase change, even if Save already ran before the failure.
            IndicativoCambioFase = False
            TrataError(ex, "AvanzarProceso")
            Return False
        End Try
    End Function


#Region "Motor de reglas"
    ''' <summary>
    ''' Must be called before AvanzarProceso for any rule to run, because every rule hook checks
    ''' this record first.
    ''' </summary>
    Public Sub InicializaEjecucionDeReglas_(Respuesta As cCatalogProcesoRespuesta) 'Inicializa el objeto de ejecucion de reglas para la respuesta indicada
        pReglasEjecutadas = New cEjecucionesDeReDeglas(Me, Respuesta)
    End Sub

    ''' <summary>
    ''' Runs the active rules of the response whose moment matches the one given and whose type is
    ''' Asignacion or Incremental. Each matching rule becomes its own execution group, numbered 1,
    ''' 2, 3 within this call, and is added to pReglasEjecutadas. It exits quietly when the option
    ''' is disabled, no record exists or the response has no field rules.
    ''' </summary>
    Public Sub EjecutarReglasXMomento(ByVal Momento As cRegla.eMomentoDeEjecucion)

        'Reglas de asignacion y cambio
        Dim Respuesta As cCatalogProcesoRespuesta
        Try
            If Not MiCom.Habilitado("CONFIG_PROCESO_MOTOR_DE_REGLAS") Then Exit Sub
            If pReglasEjecutadas Is Nothing Then Exit Sub
            If pReglasEjecutadas.Respuesta Is Nothing Then Exit Sub
            Respuesta = pReglasEjecutadas.Respuesta
            If Respuesta.ReglasDeCampos Is Nothing Then Exit Sub
            'Los grupos de reglas se ejecutan en serie, es decir uno a continuacion del otro
            'cada grupo de reglas es una ejecucion
            'nGrupoEjecucion Indica el orden de lectura del grupo
            'Primero se agrupan las reglas de cada ejecucion( Registro cProcesoHistorialRegla) mediante la clase cGrupoReglaEjecucion que calcula que reglas nuevas son las que hay que ejecutar
            Dim ngrupo As Integer = 0

            For Each RegVersionCampo As cReglaVersion In Respuesta.ReglasDeCampos
                'Solo se ejecutan las reglas de asignacion o cambio(incremental)
                If Not (RegVersionCampo.MiRegla.TipoRegla <> cRegla.eTipoRegla.Asignacion And RegVersionCampo.MiRegla.TipoRegla <> cRegla.eTipoRegla.Incremental) Then
                    If RegVersionCampo.MiRegla.MomentoEjecucion = Momento AndAlso RegVersionCampo.MiRegla.Estado Then
                        ngrupo += 1
                        Dim Gr As cGrupoReglaEjecucion
                        Gr = New cGrupoReglaEjecucion(MiCom, RegVersionCampo, Me, Respuesta, ngrupo)
                        RegVersionCampo.EvaluarYAplicarRegla(Me, Respuesta, Gr)
                        'Se registra la ejecucion
                        pReglasEjecutadas.Add(Gr)
                    End If
                End If
            Next

        Catch ex As Exception
            ' The catch stops the remaining rules of this moment; the failure is reported through
            ' TrataError under a different label than the method name.
            TrataError(ex, "EjecutarReglasDeAsignacion")

        End Try
    End Sub

    ''' <summary>
    ''' Writes the execution log kept by the rule record; EjecutarAccion calls it after moment 5, so
    ''' it is the last rule step of an advance.
    ''' </summary>
    Public Sub GuardarLogDeEjecucionDeReglas()
        If pReglasEjecutadas Is Nothing Then Exit Sub
        pReglasEjecutadas.GuardarLogDeEjecucion()
    End Sub
    ''' <summary>
    ''' Finds the newest history row of this agenda that has both a response and a timestamp. The
    ''' subquery takes MAX(ID), and the outer query reads that row. Returns its id as text, or empty
    ''' when no answered row exists or an error occurs.
    ''' </summary>
    Public Function IdHistorialParaReglasDeLibreEjecucion() As String
        Try
            Dim ppag As New cQueryGen.cParam("PAG", CInt(AgendaId), cQueryGen.eTipoDato.Numerico_Entero)
            Dim Q As cQueryGen = NewQueryGen()
            Q.Table = MiCom.DataModel.WF_HISTORIALPROCESO
            Q.Columnas.Add(New cQueryGen.cExpFuncion("MAX", "ID"))
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, ppag))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_RESPUESTA", cQueryGen.eTipoCond.EsNoNulo))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("FECHA_HORA", cQueryGen.eTipoCond.EsNoNulo))


            Dim Q2 As cQueryGen = NewQueryGen()
            Q2.Table = MiCom.DataModel.WF_HISTORIALPROCESO
            Q2.Columnas.Add(New cQueryGen.cExpCol("ID"))
            Q2.Columnas.Add(New cQueryGen.cExpCol("CATALOG_RESPUESTA"))
            Q2.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Igual, New cQueryGen.cExpSubselect(Q)))
            ' The agenda parameter is used inside the embedded subquery, so it is registered on
            ' the outer query that is executed.
            Q2.Parameters.Add(ppag)


            Dim Sel As cSelect_ = Q2.Build_And_Execute_Select
            If Sel.EOF Then Return String.Empty

            Dim IdRespuesta As Integer = Sel.CampoNum("CATALOG_RESPUESTA")
            Return CType(Sel.CampoNum("ID"), Integer)
        Catch ex As Exception
            TrataError(ex, "InsertaHistorialParaReglas")
            Return String.Empty
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Runs one action result through the result executor with the given temporary file folder;
    ''' exceptions become False.
    ''' </summary>
    Public Function EjecutarResultadoDeLaAccion(ByRef ResultadoAccion As cAccionResultadoCalculo, RutaTmpfiles As String) As Boolean
        Dim MsgLog As String = String.Empty
        Try
            Dim EjecutorDeFuncionesResultado As New cEjecutorDeFuncionesResultado(MiCom, RutaTmpfiles)
            Return EjecutorDeFuncionesResultado.EjecutarFuncionResultado(ResultadoAccion, True, MsgLog)

        Catch ex As Exception
            TrataError(ex, "EjecutarResultadoDeLaAccion")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the unanswered history rows of one phase for this agenda, whatever contract holds
    ''' them. Returns True once the delete has run, even if no row matched. IdFase must be numeric.
    ''' </summary>
    Public Function LimpiarHistorial(ByVal IdFase As String) As Boolean
        Try
            Dim Q As cQueryGen = NewQueryGen()
            Q.TipoOperacion = cQueryGen.eTipoOperacion.Borrar
            Q.Table = MiCom.DataModel.WF_HISTORIALPROCESO
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_FASE", cQueryGen.eTipoCond.Igual, Q.AddParam(New cQueryGen.cParam("PFS", CInt(IdFase), cQueryGen.eTipoDato.Numerico_Entero))))
            Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CATALOG_RESPUESTA IS NULL"))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, Q.AddParam(New cQueryGen.cParam("PAG", CInt(pAgendaId), cQueryGen.eTipoDato.Numerico_Entero))))
            Q.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
            Q.DbgInfo = DbgInfo("LimpiarHistorial", "CATALOG_FASE=" & IdFase, "AGENDA=" & pAgendaId)
            Q.Build_And_Execute_Delete()
            Return True
        Catch ex As Exception
            TrataError(ex, "LimpiarHistorial")
            Return False
        End Try
    End Function



    ''' <summary>
    ''' Lists the current user's unanswered rows in a phase by ascending id. It returns IdHistorial
    ''' when that id is among them, otherwise the highest id, and empty when there is none. With
    ''' rows 40, 55 and 61, a cached id of 55 returns 55, and an empty IdHistorial returns 61.
    ''' </summary>
    Public Function ChekIdRespuestaPendiente(ByVal IdFase As String) As String
        Try


            Dim pag As New cQueryGen.cParam("PAG", CInt(pAgendaId), cQueryGen.eTipoDato.Numerico_Entero)
            Dim pco As New cQueryGen.cParam("PCR", MiCom.MiContratoId, cQueryGen.eTipoDato.Numerico_Entero)
            Dim pfa As New cQueryGen.cParam("PFS", CInt(IdFase), cQueryGen.eTipoDato.Numerico_Entero)


            Dim Q As cQueryGen = NewQueryGen()
            Q.Columnas.Add(New cQueryGen.cExpCol("ID"))
            Q.Table = MiCom.DataModel.WF_HISTORIALPROCESO
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, Q.AddParam(pag)))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Igual, Q.AddParam(pco)))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_FASE", cQueryGen.eTipoCond.Igual, Q.AddParam(pfa)))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_RESPUESTA", cQueryGen.eTipoCond.EsNulo, New cQueryGen.cExpNull))

            Q.OrderBy.Add(New cQueryGen.cExpCol("ID"))


            Q.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
            Q.DbgInfo = DbgInfo("GuardarRespuesta_", "Agenda=" & pAgendaId, "contrato=" & CStr(MiCom.MiContratoId), "IdFase=" & IdFase)
            Dim Sel As cSelect_ = Q.Build_And_Execute_Select()
            Dim IdRespuestaMax As String = String.Empty
            Do Until Sel.EOF
                IdRespuestaMax = Sel.Campo(0).ToString

                ' IdHistorial is read on every row; it is empty for users without control, so for
                ' them the loop always runs to the last row.
                If IdHistorial = IdRespuestaMax Then
                    Exit Do
                End If
                Sel.MoveNext()
            Loop
            Return IdRespuestaMax
        Catch ex As Exception
            TrataError(ex, "GuardarRespuesta")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' True only when the user still has an unanswered row in the phase and it is the same row
    ''' cached at load. If row 55 was cached but has since been answered elsewhere, the query
    ''' returns another id or nothing, and the check fails.
    ''' </summary>
    Public Function ComprobarSiSigoTeniendoElMismoControlDelProceso_(ByVal IdFase As String) As Boolean

        Dim idHistA As String = ChekIdRespuestaPendiente(IdFase)
        If cUtilCadena.IsNull(idHistA) Then Return False
        Return IdHistorial = idHistA
    End Function


    ''' <summary>
    ''' Picks the history row to answer. The first choice is the cached IdHistorial. When inserting
    ''' is allowed, the next choice is a pending row from ChekIdRespuestaPendiente. Otherwise it
    ''' inserts a fresh, already answered row. The row gets the response, timestamp and semaphore.
    ''' Returns the row id, or empty on error or when the user has no row and inserting is not
    ''' allowed.
    ''' </summary>
    Public Function GuardarRespuesta_(ByVal IdRespuesta As String, ByVal IdFase As String, ByVal InsertarSiNoExiste As Boolean) As String

        Try


            'Id del ultimo registro de historial de la tabla agenda
            Dim pag As New cQueryGen.cParam("PAG", CInt(pAgendaId), cQueryGen.eTipoDato.Numerico_Entero)
            Dim pco As New cQueryGen.cParam("PCR", MiCom.MiContratoId, cQueryGen.eTipoDato.Numerico_Entero)
            Dim pfa As New cQueryGen.cParam("PFS", CInt(IdFase), cQueryGen.eTipoDato.Numerico_Entero)
            Dim PMaxId As cQueryGen.cParam = Nothing


            ' The delete is prepared now but run last, once the id of the row to keep is known and
            ' added as an exclusion.
            Dim Q As cQueryGen = NewQueryGen()
            Q.Table = MiCom.DataModel.WF_HISTORIALPROCESO
            Q.TipoOperacion = cQueryGen.eTipoOperacion.Borrar
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, Q.AddParam(pag)))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Igual, Q.AddParam(pco)))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_FASE", cQueryGen.eTipoCond.Igual, Q.AddParam(pfa)))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_RESPUESTA", cQueryGen.eTipoCond.EsNulo, New cQueryGen.cExpNull))
            Q.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
            Q.DbgInfo = DbgInfo("GuardarRespuesta", "AGENDA=" & pAgendaId, "CONTRATO=" & CStr(MiCom.MiContratoId), "FASE=" & IdFase)
            Dim IdRespuestaMax As String
            IdRespuestaMax = IdHistorial
            ' The pending-row lookup is tried only when inserting is allowed; otherwise an empty
            ' cached id goes straight to the error branch.
            If cUtilCadena.IsNull(IdRespuestaMax) And InsertarSiNoExiste Then
                'Si no existe,Busco si existe un registro anterior que no tenga respuesta, si es asi lo actualizo
                IdRespuestaMax = ChekIdRespuestaPendiente(IdFase)
            End If

            If cUtilCadena.IsNull(IdRespuestaMax) Then
                If Not InsertarSiNoExiste Then
                    TrataError("¬Error: El usuario no tiene control de la fase", "GuardarRespuesta")
                    Return String.Empty
                End If
                Dim Ql As cQueryGen = NewQueryGen()
                Ql.Table = MiCom.DataModel.WF_HISTORIALPROCESO
                Ql.TipoOperacion = cQueryGen.eTipoOperacion.Insertar
                Ql.Values.Add(New cQueryGen.cParam2Insert("PAG2", CInt(pAgendaId), cQueryGen.eTipoDato.Numerico_Entero, "AGENDA"))
                Ql.Values.Add(New cQueryGen.cParam2Insert("PCR2", MiCom.MiContratoId, cQueryGen.eTipoDato.Numerico_Entero, "CONTRATO"))
                Ql.Values.Add(New cQueryGen.cParam2Insert("PFS2", CInt(IdFase), cQueryGen.eTipoDato.Numerico_Entero, "CATALOG_FASE"))
                Ql.Values.Add(New cQueryGen.cParam2Insert("PRS2", CInt(IdRespuesta), cQueryGen.eTipoDato.Numerico_Entero, "CATALOG_RESPUESTA"))
                Ql.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FECHA_HORA"))
                If MiCom.DataModel.Existe(MiCom.DataModel.WF_HISTORIALPROCESO, "SEMAFORO") Then
                    ' The semaphore is computed before the phase changes, so the row records the
                    ' timing state of the phase being answered.
                    Ql.Values.Add(New cQueryGen.cParam2Insert("PSMF", CInt(Semaforo), cQueryGen.eTipoDato.Numerico_Entero, "SEMAFORO"))
                End If
                Ql.DbgInfo = CDebugItem.eTipoCodigo.rectificar_registros
                Ql.DbgInfo = DbgInfo("GuardarRespuesta", "AGENDA=" & pAgendaId, "CONTRATO=" & CStr(MiCom.MiContratoId), "FASE=" & IdFase)
                ' The new row's generated ID becomes the row to keep in the final delete.
                IdRespuestaMax = Ql.Build_And_Execute_Insert_And_GetId("ID")
                PMaxId = New cQueryGen.cParam("PMAXID", IdRespuestaMax, cQueryGen.eTipoDato.Numerico_Entero)
            Else

                PMaxId = New cQueryGen.cParam("PMAXID", IdRespuestaMax, cQueryGen.eTipoDato.Numerico_Entero)

                Dim Q2 As cQueryGen = NewQueryGen()
                Q2.TipoOperacion = cQueryGen.eTipoOperacion.Actualizar
                Q2.Table = MiCom.DataModel.WF_HISTORIALPROCESO
                Q2.Values.Add(New cQueryGen.cParam2Insert("PCR", CInt(IdRespuesta), cQueryGen.eTipoDato.Numerico_Entero, "CATALOG_RESPUESTA"))
                Q2.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FECHA_HORA"))
                If MiCom.DataModel.Existe(MiCom.DataModel.WF_HISTORIALPROCESO, "SEMAFORO") Then
                    Q2.Values.Add(New cQueryGen.cParam2Insert("PSMF", CInt(Semaforo), cQueryGen.eTipoDato.Numerico_Entero, "SEMAFORO"))
                End If

                Q2.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Igual, Q2.AddParam(PMaxId)))
                Q2.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
                Q2.DbgInfo = DbgInfo("GuardarRespuesta", "AGENDA=" & AgendaId)
                Q2.Build_And_Execute_Update()
            End If
            'Elimino los demas registros sin respuesta
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Distinto, Q.AddParam(PMaxId)))
            Q.Build_And_Execute_Delete()
            Return IdRespuestaMax
        Catch ex As Exception
            TrataError(ex, "GuardarRespuesta")
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Decides by the response's advance mode. PesoXRespuesta passes when the required weight is at
    ''' most 1, or when the accumulated weight, plus the weight of subprocesses not started, reaches
    ''' it. With PesoReq 3, accumulated 2 and 1 pending subprocess, the total 3 passes. PesoXArea
    ''' uses the per-area total only. Modes outside the three cases reach the end without a Return,
    ''' which yields False.
    ''' </summary>
    Public Function ComprobarSiSePuedeAvanzarFase(ByRef Respuesta As cCatalogProcesoRespuesta) As Boolean
        Try

            Select Case Respuesta.ModoAvance
                Case cCatalogProcesoRespuesta.eModoAvanceRespuesta.PesoXRespuesta

                    If Respuesta.PesoReq <= 1 Then Return True
                    Dim PesoAcumulado As Long = CatalogFase.PesoAcumulado(Respuesta.Id)
                    If PesoAcumulado >= Respuesta.PesoReq Then Return True
                    PesoAcumulado += CatalogFase.PesoSubprocesosNoArrancados(Respuesta.Id)
                    If PesoAcumulado >= Respuesta.PesoReq Then Return True
                    Return False
                Case cCatalogProcesoRespuesta.eModoAvanceRespuesta.PesoXArea

                    If Respuesta.PesoReq <= 1 Then Return True
                    If CatalogFase.PesoAcumuladoXArea(Respuesta.Id) >= Respuesta.PesoReq Then Return True
                    Return False
                ' The response's SQL has its variables substituted and is then run. The first
                ' column of the first row decides: no row, "0" or an empty value blocks the
                ' advance, and any other value allows it. Query errors are swallowed and also
                ' block.
                Case cCatalogProcesoRespuesta.eModoAvanceRespuesta.PesoXSQL
                    Try
                        Dim SQL As String = Respuesta.SQLXAvance
                        'Las variables del script deben estar situadas en el lugar de los elementos del html, sino habria que meter mas parametros
                        SQL = cUtilSustituirVariables.SustituirVariables(MiCom, SQL, pAgenda, Respuesta.Id, pCatalogProceso)

                        Dim Sel As cSelect_ = New cSelect_(BaseDatos, SQL)
                        If Sel.EOF Then Return False
                        Dim V As String = Sel.Campo(0).ToString
                        If V = "0" Or cUtilCadena.IsNull(V) Then Return False
                        Return True
                    Catch ex As Exception
                        Return False
                    End Try
            End Select
        Catch ex As Exception
            TrataError(ex, "AvanzarFase")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs the action, then the rules for moment 5, then saves the rules log, so those rules see
    ''' the state the action left. Returns False when the action failed, with Mensaje set.
    ''' </summary>
    Public Function EjecutarAccion(ByRef Respuesta As cCatalogProcesoRespuesta, ByRef ResultadosAccion As cCalculoAccionResultados, Optional ByRef Mensaje As String = "") As Boolean
        Try
            Dim AccionEjecutada As Boolean = pEjecutarAccion(Respuesta, ResultadosAccion, Mensaje)
            EjecutarReglasXMomento(cRegla.eMomentoDeEjecucion._5_Despues_De_Ejecutar_Accion)
            GuardarLogDeEjecucionDeReglas()
            Return AccionEjecutada
        Catch ex As Exception
            TrataError(ex, "EjecutarAccion")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs a SQL action after substituting variables. The timeout comes from the
    ''' CONFIG_ACCION_TIMEOUT option when it is enabled and numeric, and is -1 otherwise. A result
    ''' set with rows becomes ResultadosAccion, and the forms are reloaded so the in-memory data
    ''' matches what the statement left.
    ''' </summary>
    Protected Function pEjecutarAccion_SQL(ByRef Respuesta As cCatalogProcesoRespuesta, ByRef ResultadosAccion As cCalculoAccionResultados, Optional ByRef Mensaje As String = "") As Boolean
        Try
            If cUtilCadena.IsNull(Respuesta.ExeStoreProcedure) Then Return True
            Log("Se ejecuta la Accion (SQL)", "TRAZA")

            Dim SQL As String = cUtilSustituirVariables.SustituirVariables(MiCom, Respuesta.ExeStoreProcedure, Agenda, Respuesta.Id, CatalogProceso)

            Dim tof As Integer = -1
            If MiCom.Habilitado("CONFIG_ACCION_TIMEOUT") Then
                Dim tofs As String = MiCom.Get_ConfigValue2("CONFIG_ACCION_TIMEOUT")
                If IsNumeric(tofs) Then
                    tof = CInt(Val(tofs))
                End If
            End If
            If cUtilCadena.IsNotNull(SQL) Then
                Dim Sel As New cSelectDataset_
                Try
                    Sel.Open_(BaseDatos, SQL, tof)
                Catch ex As Exception
                    ' The user-facing message adds the SQL and error text only for super
                    ' administrators; the second log line always records them.
                    Mensaje = MiCom.GetWord("¬Error al procesar la acción") & vbCrLf & _
                        "Bifurcación (" & Respuesta.Id & ")" & MiCom.GetWord(Respuesta.Texto) & vbCrLf & _
                        IIf(MiCom.SUPERADMINISTRADOR, "Codigo: " & SQL & vbCrLf & ex.Message & vbCrLf, String.Empty)
                    MiCom.Log("pEjecutarAccion:" & Mensaje, "ERROR")
                    MiCom.Log("pEjecutarAccion:" & Mensaje & " Codigo: " & SQL & vbCrLf & ex.Message & vbCrLf, "ERROR")
                    Return False
                End Try
                If Not Sel.EOF Then
                    ResultadosAccion = New cCalculoAccionResultados(BaseDatos, Sel)
                End If
                CargarFormularios()
            End If
            Log("Se ha ejecutado la accion (SQL) OK", "TRAZA")
            Return True
        Catch ex As Exception
            TrataError(ex, "pEjecutarAccion_SQL")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Evaluates the action as a script with the response id, this process and the reference form
    ''' chosen during the advance. A non-null result becomes ResultadosAccion. Mensaje carries
    ''' whatever the evaluator reports, while the return stays True unless an exception occurs.
    ''' </summary>
    Protected Function pEjecutarAccion_JSCRIP(ByRef Respuesta As cCatalogProcesoRespuesta, ByRef ResultadosAccion As cCalculoAccionResultados, Optional ByRef Mensaje As String = "") As Boolean
        Try
            If cUtilCadena.IsNull(Respuesta.ExeStoreProcedure) Then Return True
            Log("Se ejecuta la Accion (JSCRIP)", "TRAZA")
            Dim cr2 As cCalcResultadoScript_ConFuncionesComoResultado = New cCalculoScriptEvaluator_Proceso_AccionDespuesDeAvanzarFase(MiCom, Respuesta.Id, Me, Formulario_De_Referencia_solo_tiene_valor_Durante_El_Avance_De_Fase).EvaluaScript(Respuesta.ExeStoreProcedure, Mensaje)

            If cr2 IsNot Nothing Then
                ResultadosAccion = New cCalculoAccionResultados(BaseDatos, cr2)
            End If

            CargarFormularios()

            Log("Se ha ejecutado la accion (JSCRIP) OK", "TRAZA")
            Return True
        Catch ex As Exception
            TrataError(ex, "pEjecutarAccion_JSCRIP")
            Return False
        End Try
    End Function

    'Se utiliza el codigo de accion antiguo para los codigos de sql( Es el antiguo), pero para el nuevo lenguaje se utiliza el nuevo modulo
    Protected Function pEjecutarAccion(ByRef Respuesta As cCatalogProcesoRespuesta, ByRef ResultadosAccion As cCalculoAccionResultados, Optional ByRef Mensaje As String = "") As Boolean
        Try
            ' An empty action is treated as success; otherwise the script text decides the engine,
            ' and anything not recognized as JScript is run as SQL.
            If cUtilCadena.IsNull(Respuesta.ExeStoreProcedure) Then Return True
            If cCalculo.StrScript2TipoCalculo(Respuesta.ExeStoreProcedure) = cCalculo.eTipoMotorCalculo.Script_JScript Then

                pEjecutarAccion = pEjecutarAccion_JSCRIP(Respuesta, ResultadosAccion, Mensaje)
            Else
                pEjecutarAccion = pEjecutarAccion_SQL(Respuesta, ResultadosAccion, Mensaje)
            End If

        Catch ex As Exception
            TrataError(ex, "pEjecutarAccion")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Compares the agenda's creator field with the current user's contract id.
    ''' </summary>
    Public ReadOnly Property SoyCreador() As Boolean

        Get
            Return pAgenda.DNICreador = MiCom.MiContratoId
        End Get
    End Property
    ''' <summary>
    ''' Public entry used both after an advance and by CreateProcess: it opens history rows for the
    ''' phase roles and then runs moment 4 rules, so those rules can see the new holders.
    ''' </summary>
    Public Sub CargarRolesSegunFasesSiguientes(ByVal FaseDestino As cCatalogProcesoFase)
        Try
            pCargarRolesSegunFasesSiguientes(FaseDestino)
            EjecutarReglasXMomento(cRegla.eMomentoDeEjecucion._4_Despues_De_Definir_Roles)
        Catch ex As Exception
            TrataError(ex, "CargarRolesSegunFasesSiguientes")
        End Try
    End Sub

    ''' <summary>
    ''' Gets the role contracts of the phase and inserts one open history row for each, with its own
    ''' weight. The traced list starts with a comma, as in ",12,15". A null phase or role collection
    ''' makes it return without writing.
    ''' </summary>
    Protected Sub pCargarRolesSegunFasesSiguientes(ByRef FaseDestino As cCatalogProcesoFase)
        Try
            If FaseDestino Is Nothing Then Exit Sub
            Dim ListaContratosNotificados As String = String.Empty
            Dim ContratosRol As Microsoft.VisualBasic.Collection = FaseDestino.GetRolesDeLaFase()
            If ContratosRol Is Nothing Then Exit Sub
            Dim IdHistorial As String = String.Empty
            For Each CR As cContratoRolInfo In ContratosRol
                ListaContratosNotificados &= "," & CR.IdContrato
                InsertHistorialProceso(FaseDestino, CR.IdContrato, CR.Peso, False, IdHistorial)
            Next

            Log("Avanzando Fase [Agenda=" & AgendaId & "][Fase Destino=" & FaseDestino.Texto & "(" & FaseDestino.ID & ")]-->Roles siguiente fase:" & ListaContratosNotificados, "TRAZA")

        Catch ex As Exception
            TrataError(ex, "pCargarRolesSegunFasesSiguientes")
        End Try
    End Sub
#End Region


#Region "Delegación"

    ''' <summary>
    ''' Hands the delegator's open rows in the current phase to the assumer. If the assumer holds
    ''' nothing there, an open row with weight 1 is inserted first. The update then rewrites the
    ''' delegator's rows to the assumer and fills the change-tracking columns when they exist. The
    ''' assumer may end with several open rows, and ContratosFaseActual lists each contract once.
    ''' </summary>
    Public Function DelegarControlDelProceso(ByVal IdContratoDelega As String, ByVal IdcontratoAsume As String, Optional ByVal Mensaje As String = "") As Boolean
        Try

            'Busco si ya hay registro del contrato que esta siendo asumido
            'Si ambos estan en este proceso, actualizo el registro del que asume copiando el peso del que delega, si no lo inserto
            If ContratosFaseActual.Count = 0 Or Not ContratosFaseActual.Contains(IdcontratoAsume) Then
                InsertHistorialProceso(CatalogFase, IdcontratoAsume, 1, False, String.Empty)
            End If

            Dim Qset As New cQuerySet
            Dim Q As cQueryGen = NewQueryGen()
            Q.TipoOperacion = cQueryGen.eTipoOperacion.Actualizar
            Q.Table = MiCom.DataModel.WF_HISTORIALPROCESO
            Q.Values.Add(New cQueryGen.cParam2Insert("PCONT", CInt(IdcontratoAsume), cQueryGen.eTipoDato.Numerico_Entero, "CONTRATO"))
            If BaseDatos.ExisteColumna("CONTRATOANTERIOR", MiCom.DataModel.WF_HISTORIALPROCESO) Then
                ' Inside an UPDATE the CONTRATO expression reads the value before this statement
                ' changes it, so CONTRATOANTERIOR receives the delegator's contract.
                Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpCol("CONTRATO"), "CONTRATOANTERIOR"))
                Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHA_ACTUAL"), "FECHACAMBIO"))
                ' CONTRATODELEGA records the current user, which is not necessarily
                ' IdContratoDelega.
                Q.Values.Add(New cQueryGen.cParam2Insert("PCONTD", MiCom.MiContratoId, cQueryGen.eTipoDato.Numerico_Entero, "CONTRATODELEGA"))
                Q.Values.Add(New cQueryGen.cParam2Insert("PCONTA", CInt(IdcontratoAsume), cQueryGen.eTipoDato.Numerico_Entero, "CONTRATOASUME"))
            End If
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, Q.AddParam(New cQueryGen.cParam("PAG", CInt(AgendaId), cQueryGen.eTipoDato.Numerico_Entero))))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Igual, Q.AddParam(New cQueryGen.cParam("PCN", CInt(IdContratoDelega), cQueryGen.eTipoDato.Numerico_Entero))))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_FASE", cQueryGen.eTipoCond.Igual, Q.AddParam(New cQueryGen.cParam("PFS", CInt(CatalogFaseId), cQueryGen.eTipoDato.Numerico_Entero))))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_RESPUESTA", cQueryGen.eTipoCond.EsNulo))
            Qset.Add(Q)


            ' The update is only queued here; the helper adds the participant change and runs the
            ' whole set together.
            Return PAuxCambiarControlDelProceso_(Qset, IdContratoDelega, IdcontratoAsume, cAuditoria.eAuditoriaAccion.Delegar, Mensaje)

        Catch ex As Exception
            TrataError(ex, "DelegarControlDelProceso")
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Adds the assumer next to the delegator instead of replacing them. If the assumer already
    ''' holds the phase, its weight is raised to the delegator's highest weight, and the method
    ''' returns without the participant update or audit. Otherwise a new open row is inserted with
    ''' the delegator's weight. With a delegator weight of 3 and an assumer weight of 1, the
    ''' assumer's rows are set to 3.
    ''' </summary>
    Public Function AniadirDelegadoControlDelProceso(ByVal IdContratoDelega As String, ByVal IdcontratoAsume As String, Optional ByVal Mensaje As String = "") As Boolean
        Try

            Dim EsPrincipal As Boolean = ContratosFaseActual.Contains(IdcontratoAsume)
            Dim Qset As New cQuerySet()
            Dim PAg As New cQueryGen.cParam("PAG", CInt(AgendaId), cQueryGen.eTipoDato.Numerico_Entero)
            Dim PAS As New cQueryGen.cParam("PCA", CInt(IdcontratoAsume), cQueryGen.eTipoDato.Numerico_Entero)
            Dim PDL As New cQueryGen.cParam("PCD", CInt(IdContratoDelega), cQueryGen.eTipoDato.Numerico_Entero)
            Dim PFS As New cQueryGen.cParam("PFs", CInt(CatalogFaseId), cQueryGen.eTipoDato.Numerico_Entero)
            If EsPrincipal Then
                Dim Q As cQueryGen = NewQueryGen()
                Q.Table = MiCom.DataModel.WF_HISTORIALPROCESO
                Q.Columnas.Add(New cQueryGen.cExpFuncion("MAX", "PESOOTORGADO"))
                Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
                Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, Q.AddParam(PAg)))
                Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Igual, Q.AddParam(PDL)))
                Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_RESPUESTA", cQueryGen.eTipoCond.EsNulo))
                Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_FASE", cQueryGen.eTipoCond.Igual, Q.AddParam(PFS)))

                Q.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
                Q.DbgInfo = DbgInfo("AniadirDelegadoControlDelProceso", "Agenda=" & pAgendaId, "Asume=" & IdcontratoAsume, "Delega=" & IdContratoDelega, "IdFase=" & CatalogFaseId)

                Dim SelPesoDeLaQueAsume As cSelect_ = Q.Build_And_Execute_Select()
                ' The second argument of CampoNum is the fallback used when the MAX comes back
                ' empty, 0 here, so a missing delegator row never raises the assumer's weight.
                Dim PesoAsume As Integer = SelPesoDeLaQueAsume.CampoNum(0, 0)
                SelPesoDeLaQueAsume.Close()

                Dim Q1 As cQueryGen = NewQueryGen()
                Q1.Table = MiCom.DataModel.WF_HISTORIALPROCESO
                Q1.Columnas.Add(New cQueryGen.cExpFuncion("MAX", "PESOOTORGADO"))
                Q1.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
                Q1.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, Q1.AddParam(PAg)))
                Q1.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Igual, Q1.AddParam(PAS)))
                Q1.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_RESPUESTA", cQueryGen.eTipoCond.EsNulo))
                Q1.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_FASE", cQueryGen.eTipoCond.Igual, Q1.AddParam(PFS)))

                Q1.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
                Q1.DbgInfo = DbgInfo("AniadirDelegadoControlDelProceso", "Agenda=" & pAgendaId, "Asume=" & IdcontratoAsume, "Delega=" & IdContratoDelega, "IdFase=" & CatalogFaseId)

                Dim SelPesoQueYaQueTiene As cSelect_ = Q1.Build_And_Execute_Select()
                Dim PesoQueYaQueTiene As Integer = SelPesoQueYaQueTiene.CampoNum(0, 0)
                SelPesoQueYaQueTiene.Close()

                ' Weights are only raised, never lowered, so an assumer who already has more
                ' weight keeps it.
                If PesoAsume > PesoQueYaQueTiene Then
                    Dim Qup As cQueryGen = NewQueryGen()
                    Qup.TipoOperacion = cQueryGen.eTipoOperacion.Actualizar
                    Qup.Table = MiCom.DataModel.WF_HISTORIALPROCESO
                    Qup.Values.Add(New cQueryGen.cParam2Insert("PPS", PesoAsume, cQueryGen.eTipoDato.Numerico_Entero, "PESOOTORGADO"))
                    Qup.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
                    Qup.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, Qup.AddParam(PAg)))
                    Qup.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Igual, Qup.AddParam(PAS)))
                    Qup.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_RESPUESTA", cQueryGen.eTipoCond.EsNulo))
                    Qup.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_FASE", cQueryGen.eTipoCond.Igual, Qup.AddParam(PFS)))

                    Qup.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
                    Qup.DbgInfo = DbgInfo("AniadirDelegadoControlDelProceso", "Agenda=" & pAgendaId, "Asume=" & IdcontratoAsume, "Delega=" & IdContratoDelega, "IdFase=" & CatalogFaseId)
                    Qup.Build_And_Execute_Update()
                End If
                Return True
            Else

                Dim Q As cQueryGen = NewQueryGen()
                Q.Table = MiCom.DataModel.WF_HISTORIALPROCESO
                Q.Columnas.Add(New cQueryGen.cExpFuncion("MAX", "PESOOTORGADO"))
                Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
                Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, Q.AddParam(PAg)))
                Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Igual, Q.AddParam(PDL)))
                Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_RESPUESTA", cQueryGen.eTipoCond.EsNulo))
                Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_FASE", cQueryGen.eTipoCond.Igual, Q.AddParam(PFS)))

                Q.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
                Q.DbgInfo = DbgInfo("AniadirDelegadoControlDelProceso", "Agenda=" & pAgendaId, "Asume=" & IdcontratoAsume, "Delega=" & IdContratoDelega, "IdFase=" & CatalogFaseId)

                Dim SelPesoDeLaQueDelega As cSelect_ = Q.Build_And_Execute_Select()
                Dim PesoDel As Integer = 1
                If SelPesoDeLaQueDelega.EOF Then PesoDel = 1
                ' The delegator weight falls back to 1 through CampoNum's second argument when the
                ' delegator has no open row.
                PesoDel = SelPesoDeLaQueDelega.CampoNum(0, 1)
                SelPesoDeLaQueDelega.Close()
                InsertHistorialProceso(CatalogFase, IdcontratoAsume, PesoDel, False, String.Empty)
            End If

            Return PAuxCambiarControlDelProceso_(Qset, IdContratoDelega, IdcontratoAsume, cAuditoria.eAuditoriaAccion.AniadirDelegado, Mensaje)

        Catch ex As Exception
            TrataError(ex, "DelegarControlDelProceso")
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Gives the current user or given contract control of every open row in the phase. When nobody
    ''' holds the phase, a weight-1 row is inserted first. Every other contract's open row is then
    ''' reassigned to the assumer, with the previous contract recorded and CONTRATODELEGA cleared
    ''' when the tracking columns exist.
    ''' </summary>
    Public Function AsumirControlDelProceso(ByVal IdcontratoAsume As String, Optional ByVal Mensaje As String = "") As Boolean
        Try

            If ContratosFaseActual.Count = 0 Then
                InsertHistorialProceso(CatalogFase, IdcontratoAsume, 1, False, "")
            End If
            Dim Qset As New cQuerySet

            Dim q As cQueryGen = NewQueryGen()
            q.TipoOperacion = cQueryGen.eTipoOperacion.Actualizar
            q.Table = MiCom.DataModel.WF_HISTORIALPROCESO
            q.Values.Add(New cQueryGen.cParam2Insert("PCONT", CInt(IdcontratoAsume), cQueryGen.eTipoDato.Numerico_Entero, "CONTRATO"))
            If BaseDatos.ExisteColumna("CONTRATOANTERIOR", q.Table) Then
                q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpCol("CONTRATO"), "CONTRATOANTERIOR"))
                q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHA_ACTUAL"), "FECHACAMBIO"))
                q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "CONTRATODELEGA"))
                q.Values.Add(New cQueryGen.cParam2Insert("PCONTA", CInt(IdcontratoAsume), cQueryGen.eTipoDato.Numerico_Entero, "CONTRATOASUME"))
            End If

            q.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
            q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, q.AddParam(New cQueryGen.cParam("PAG", CInt(AgendaId), cQueryGen.eTipoDato.Numerico_Entero))))
            ' Rows the assumer already holds are left out, so only the other holders' rows move.
            q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Distinto, q.AddParam(New cQueryGen.cParam("PCN", CInt(IdcontratoAsume), cQueryGen.eTipoDato.Numerico_Entero))))
            q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_FASE", cQueryGen.eTipoCond.Igual, q.AddParam(New cQueryGen.cParam("PFS", CInt(CatalogFaseId), cQueryGen.eTipoDato.Numerico_Entero))))
            q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_RESPUESTA", cQueryGen.eTipoCond.EsNulo))
            Qset.Add(q)

            ' The assumer is passed as both sides, so any RESPUESTA row and QUIENINCORPORA are
            ' attributed to the assumer.
            Return PAuxCambiarControlDelProceso_(Qset, IdcontratoAsume, IdcontratoAsume, cAuditoria.eAuditoriaAccion.Asumir, Mensaje)
        Catch ex As Exception
            TrataError(ex, "AsumirControlDelProceso")
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Makes the assumer an active participant in AGENDATRABAJO with MODO 2 and VISTO 0, updating
    ''' an existing row or inserting a new one. With a non-empty Mensaje it also adds a RESPUESTA
    ''' row. The whole set runs as one batch. Then the control cache is dropped and the change is
    ''' audited. There is no catch here, so failures surface in the caller's Try.
    ''' </summary>
    Protected Function PAuxCambiarControlDelProceso_(ByVal QsetSQL As cQuerySet,
                                                     ByVal IdContratoDelega As String,
                                                     ByVal IdcontratoAsume As String,
                                                     TipoAudit As cAuditoria.eAuditoriaAccion,
                                                     Mensaje As String) As Boolean

        If pAgenda.Participantes(False).Contains(IdcontratoAsume) Then
            Dim Q2 As cQueryGen = NewQueryGen()
            Q2.TipoOperacion = cQueryGen.eTipoOperacion.Actualizar
            Q2.Table = "AGENDATRABAJO"
            Q2.Values.Add(New cQueryGen.cParam2Insert("PMD", 2, cQueryGen.eTipoDato.Numerico_Entero, "MODO"))
            Q2.Values.Add(New cQueryGen.cParam2Insert("PVS", 0, cQueryGen.eTipoDato.Numerico_Entero, "VISTO"))
            Q2.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
            Q2.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Igual, Q2.AddParam(New cQueryGen.cParam("PC", CInt(IdcontratoAsume), cQueryGen.eTipoDato.Numerico_Entero))))
            Q2.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, Q2.AddParam(New cQueryGen.cParam("PAG", CInt(AgendaId), cQueryGen.eTipoDato.Numerico_Entero))))
            QsetSQL.Add(Q2)
        Else
            Dim Q2 As cQueryGen = NewQueryGen()
            Q2.TipoOperacion = cQueryGen.eTipoOperacion.Insertar
            Q2.Table = "AGENDATRABAJO"
            Q2.Values.Add(New cQueryGen.cParam2Insert("PAG", CInt(AgendaId), cQueryGen.eTipoDato.Numerico_Entero, "AGENDA"))
            Q2.Values.Add(New cQueryGen.cParam2Insert("PC", CInt(IdcontratoAsume), cQueryGen.eTipoDato.Numerico_Entero, "CONTRATO"))
            Q2.Values.Add(New cQueryGen.cParam2Insert("PMD", 2, cQueryGen.eTipoDato.Numerico_Entero, "MODO"))
            Q2.Values.Add(New cQueryGen.cParam2Insert("PVS", 0, cQueryGen.eTipoDato.Numerico_Entero, "VISTO"))
            Q2.Values.Add(New cQueryGen.cParam2Insert("PM", 0, cQueryGen.eTipoDato.Numerico_Entero, "MARCA"))
            Q2.Values.Add(New cQueryGen.cParam2Insert("PFUA", "0", cQueryGen.eTipoDato.Cadena_de_longitud_variable_Unicode, "FULTACC"))
            ' Incorporation time is the agenda's Fact timestamp formatted yyyyMMddHHmm, not the
            ' current clock.
            Q2.Values.Add(New cQueryGen.cParam2Insert("PCI", Agenda.Fact.ToString("yyyyMMddHHmm"), cQueryGen.eTipoDato.Cadena_de_longitud_variable_Unicode, "CUANDOINCORPORA"))
            Q2.Values.Add(New cQueryGen.cParam2Insert("PQI", CInt(IdContratoDelega), cQueryGen.eTipoDato.Numerico_Entero, "QUIENINCORPORA"))
            QsetSQL.Add(Q2)
        End If

        'Si Además va acompañado de una respuesta, Añado la respuesta por quien asume el proceso
        '(Esto afecta a la funcionalidad de busqueda de todos los procesos respondidos por mi).
        If cUtilCadena.IsNotNull(Mensaje) Then
            Dim QRESP As cQueryGen = NewQueryGen()
            QRESP.TipoOperacion = cQueryGen.eTipoOperacion.Insertar
            QRESP.Table = "RESPUESTA"
            QRESP.Values.Add(New cQueryGen.cParam2Insert("PA", CInt(AgendaId), cQueryGen.eTipoDato.Numerico_Entero, "AGENDA"))
            QRESP.Values.Add(New cQueryGen.cParam2Insert("PC", CInt(IdContratoDelega), cQueryGen.eTipoDato.Numerico_Entero, "CONTRATO"))
            QRESP.Values.Add(New cQueryGen.cParam2Insert("PF", Agenda.Fact.ToString("yyyyMMddHHmm"), cQueryGen.eTipoDato.Cadena_de_longitud_variable_Unicode, "FECHA"))
            QRESP.Values.Add(New cQueryGen.cParam2Insert("PT", Mensaje, cQueryGen.eTipoDato.Cadena_de_longitud_variable_Unicode, "TXT"))
            QRESP.AutonumericIdentityColumn = "ID"
            QsetSQL.Add(QRESP)
        End If

        QsetSQL.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
        QsetSQL.DbgInfo = DbgInfo("PAuxCambiarControlDelProceso_")
        QsetSQL.Build_And_Execute(BaseDatos)

        ' The cached participant list still shows the state before the batch, so a new participant
        ' triggers a reload by calling Participantes with True.
        If Not pAgenda.Participantes(False).Contains(IdcontratoAsume) Then
            Dim ParticipantesRefrescados As Collection = pAgenda.Participantes(True)
        End If

        ' Clearing the cache makes the next ControlDelProceso or ContratosFaseActual read see the
        ' new holders.
        pContratosFaseActual = Nothing
        cAuditoria.LogAudit_Proceso_(MiCom, Me, TipoAudit, Nothing, Nothing, IdcontratoAsume, Nothing)


        Return True
    End Function

    ''' <summary>
    ''' Inserts an open history row for one contract in the given phase, with its role type, weight
    ''' and start time. When no WF_PROCESOCATALOGTIPOROL row exists yet for the agenda, role type
    ''' and contract, it queues one with the same weight. Both inserts run as one set. An empty
    ''' contract id writes nothing and still returns True.
    ''' </summary>
    Private Function InsertHistorialProceso(ByVal FaseDestino As cCatalogProcesoFase,
                                    ByVal AuxContratoId As String,
                                    ByVal Peso As Integer,
                                    ByVal HabiaSubProcesosConRespuesta As Boolean,
                                    ByVal IdRespuestaSubProceso As String) As Boolean
        Try
            If Not cUtilCadena.IsNull(AuxContratoId) And 1 = 1 Then
                Dim Hist As New cProcesoHistorialApunte
                Dim Qset As New cQuerySet

                Dim Q As cQueryGen = NewQueryGen()
                Q.TipoOperacion = cQueryGen.eTipoOperacion.Insertar
                Q.Table = MiCom.DataModel.WF_HISTORIALPROCESO
                Q.Values.Add(New cQueryGen.cParam2Insert("PAG", CInt(pAgendaId), cQueryGen.eTipoDato.Numerico_Entero, "AGENDA"))
                Q.Values.Add(New cQueryGen.cParam2Insert("PCO", CInt(AuxContratoId), cQueryGen.eTipoDato.Numerico_Entero, "CONTRATO"))
                Q.Values.Add(New cQueryGen.cParam2Insert("PFS", CInt(FaseDestino.ID), cQueryGen.eTipoDato.Numerico_Entero, "CATALOG_FASE"))
                Q.Values.Add(New cQueryGen.cParam2Insert("PTR", CInt(FaseDestino.Tipo_RolID), cQueryGen.eTipoDato.Numerico_Entero, "CATALOG_TIPOROL"))
                Q.Values.Add(New cQueryGen.cParam2Insert("PPS", Peso, cQueryGen.eTipoDato.Numerico_Entero, "PESOOTORGADO"))
                Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FECHAHORAINI"))

                Q.AutonumericIdentityColumn = "ID"
                Qset.Add(Q)


                Dim PAg As New cQueryGen.cParam("PA", CInt(pAgendaId), cQueryGen.eTipoDato.Numerico_Entero)
                Dim PAS As New cQueryGen.cParam("PC", CInt(AuxContratoId), cQueryGen.eTipoDato.Numerico_Entero)
                Dim PTP As New cQueryGen.cParam("PTR", CInt(FaseDestino.Tipo_RolID), cQueryGen.eTipoDato.Numerico_Entero)
                Dim QTrabajo As cQueryGen = NewQueryGen()
                QTrabajo.Table = MiCom.DataModel.WF_PROCESOCATALOGTIPOROL
                QTrabajo.Columnas.Add(New cQueryGen.cExpFuncion("COUNT*"))
                QTrabajo.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
                QTrabajo.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, QTrabajo.AddParam(PAg)))
                QTrabajo.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOGTIPOROL", cQueryGen.eTipoCond.Igual, QTrabajo.AddParam(PTP)))
                QTrabajo.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Igual, QTrabajo.AddParam(PAS)))

                QTrabajo.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
                QTrabajo.DbgInfo = DbgInfo("InsertHistorialProceso", "Agenda=" & pAgendaId, "TipoRol=" & FaseDestino.Tipo_RolID, "contrato=" & AuxContratoId)


                ' The count runs before the set executes, so it sees only rows committed earlier
                ' and not the history insert queued above.
                Dim SelCuantosRecepcionAgendaTrabajo As cSelect_ = QTrabajo.Build_And_Execute_Select()
                Dim Cuantos As Integer = CInt(SelCuantosRecepcionAgendaTrabajo.CampoNum(0, 0))
                If Cuantos <= 0 Then
                    Q = NewQueryGen()
                    Q.TipoOperacion = cQueryGen.eTipoOperacion.Insertar
                    Q.Table = MiCom.DataModel.WF_PROCESOCATALOGTIPOROL
                    Q.Values.Add(New cQueryGen.cParam2Insert("PAG", CInt(pAgendaId), cQueryGen.eTipoDato.Numerico_Entero, "AGENDA"))
                    Q.Values.Add(New cQueryGen.cParam2Insert("PCTR", CInt(FaseDestino.Tipo_RolID), cQueryGen.eTipoDato.Numerico_Entero, "CATALOGTIPOROL"))
                    Q.Values.Add(New cQueryGen.cParam2Insert("PC", CInt(AuxContratoId), cQueryGen.eTipoDato.Numerico_Entero, "CONTRATO"))
                    Q.Values.Add(New cQueryGen.cParam2Insert("PP", Peso, cQueryGen.eTipoDato.Numerico_Entero, "PESO"))
                    Qset.Add(Q)

                End If


                Qset.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
                Qset.DbgInfo = DbgInfo("InsertHistorialProceso")
                Qset.Build_And_Execute(BaseDatos)
                Return True
            End If
            Return True
        Catch ex As Exception
            TrataError(ex, "InsertHistorialProceso")
            Return False
        End Try
    End Function

#End Region


#Region "Save-Delete"
    ''' <summary>
    ''' Saves the process row. With Nuevo it inserts the WF_PROCESO row, an open history row for the
    ''' current user with role type 1 and weight 1, and an empty row in the catalog data table.
    ''' Without Nuevo it updates every state column, writing NULL for empty values. Everything runs
    ''' as one set, and the method returns False when the set fails.
    ''' </summary>
    Public Function Save(ByVal Nuevo As Boolean, Optional ByRef Mensaje As String = "") As Boolean
        Try

            Dim strMsg As String = String.Empty
            ' These locals share names with the date properties, so the properties are reached
            ' through Me; all hold yyyyMMddHHmm strings or stay Nothing.
            Dim FechaHoraCaducidadlProceso As String = Nothing
            ' Phase time columns are written only when the data model has them, while the process
            ' expiry column depends on the catalog having an expiry time.
            Dim ExisteFechaHoraIniFaseActual As Boolean = MiCom.DataModel.Existe("WF_PROCESO", "FECHAHORAINIFASEACTUAL")
            Dim ExisteFechaHoraCaducidadlProceso As Boolean = CatalogProceso.TiempoCaducidad IsNot Nothing AndAlso Not CatalogProceso.TiempoCaducidad.IsNothing
            Dim FechaHoraIniFaseActual As String = Nothing
            Dim FechaHoraAvisoFaseActual As String = Nothing
            Dim FechaHoraCaducidadFaseActual As String = Nothing


            ' Reading the warning and expiry properties recomputes them from the current phase and
            ' its start. After an advance, a 10:00 start with a 3-hour expiry stores 13:00 of the
            ' same day.
            If ExisteFechaHoraIniFaseActual AndAlso Not Me.FechaHoraIniFaseActual.IsNothing Then
                FechaHoraIniFaseActual = Me.FechaHoraIniFaseActual.ToString("yyyyMMddHHmm")
                If Not Me.FechaHoraAvisoFaseActual.IsNothing Then FechaHoraAvisoFaseActual = Me.FechaHoraAvisoFaseActual.ToString("yyyyMMddHHmm")
                If Not Me.FechaHoraCaducidadFaseActual.IsNothing Then FechaHoraCaducidadFaseActual = Me.FechaHoraCaducidadFaseActual.ToString("yyyyMMddHHmm")
            End If
            If ExisteFechaHoraCaducidadlProceso AndAlso Not Me.FechaHoraCaducidadlProceso.IsNothing Then
                FechaHoraCaducidadlProceso = Me.FechaHoraCaducidadlProceso.ToString("yyyyMMddHHmm")
            End If


            Dim Qset As New cQuerySet

            If Nuevo Then
                ' A new process whose phase is empty or not in the catalog starts at the catalog's
                ' initial phase.
                If cUtilCadena.IsNull(pCatalogFaseActualId) Then
                    pCatalogFaseActualId = CatalogProceso.FaseInicialId
                ElseIf Not CatalogProceso.Fases(False).Contains(pCatalogFaseActualId) Then
                    pCatalogFaseActualId = CatalogProceso.FaseInicialId
                End If


                Dim Q2 As cQueryGen = NewQueryGen()
                Q2.Table = "WF_PROCESO"
                Q2.TipoOperacion = cQueryGen.eTipoOperacion.Insertar
                Q2.Values.Add(New cQueryGen.cParam2Insert("PAG", CInt(pAgendaId), cQueryGen.eTipoDato.Numerico_Entero, "AGENDA"))
                Q2.Values.Add(New cQueryGen.cParam2Insert("PCP", CInt(CatalogProcesoId), cQueryGen.eTipoDato.Numerico_Entero, "CATALOG_PROCESO"))
                Q2.Values.Add(New cQueryGen.cParam2Insert("PCF", CInt(pCatalogFaseActualId), cQueryGen.eTipoDato.Numerico_Entero, "CATALOG_FASE_ACTUAL"))
                If ExisteFechaHoraCaducidadlProceso AndAlso cUtilCadena.IsNotNull(FechaHoraCaducidadlProceso) Then
                    Q2.Values.Add(New cQueryGen.cParam2Insert("PFHC", FechaHoraCaducidadlProceso, cQueryGen.eTipoDato.Cadena_de_longitud_variable_Unicode, "FECHAHORACADUCIDADLPROCESO"))
                End If
                If ExisteFechaHoraIniFaseActual Then
                    If cUtilCadena.IsNotNull(FechaHoraIniFaseActual) Then Q2.Values.Add(New cQueryGen.cParam2Insert("PFHI", FechaHoraIniFaseActual, cQueryGen.eTipoDato.Cadena_de_longitud_variable_Unicode, "FECHAHORAINIFASEACTUAL"))
                    If cUtilCadena.IsNotNull(FechaHoraAvisoFaseActual) Then Q2.Values.Add(New cQueryGen.cParam2Insert("PFHA", FechaHoraAvisoFaseActual, cQueryGen.eTipoDato.Cadena_de_longitud_variable_Unicode, "FECHAHORAAVISOFASEACTUAL"))
                    If cUtilCadena.IsNotNull(FechaHoraCaducidadFaseActual) Then Q2.Values.Add(New cQueryGen.cParam2Insert("PFHCF", FechaHoraCaducidadFaseActual, cQueryGen.eTipoDato.Cadena_de_longitud_variable_Unicode, "FECHAHORACADUCIDADFASEACTUAL"))
                End If
                Qset.Add(Q2)

                ' The creator's initial open row gives the creating user control of the first
                ' phase.
                Q2 = NewQueryGen()
                Q2.TipoOperacion = cQueryGen.eTipoOperacion.Insertar
                Q2.Table = MiCom.DataModel.WF_HISTORIALPROCESO
                Q2.AutonumericIdentityColumn = "ID"
                Q2.Values.Add(New cQueryGen.cParam2Insert("PAG", CInt(pAgendaId), cQueryGen.eTipoDato.Numerico_Entero, "AGENDA"))
                Q2.Values.Add(New cQueryGen.cParam2Insert("PCN", MiCom.MiContratoId, cQueryGen.eTipoDato.Numerico_Entero, "CONTRATO"))
                Q2.Values.Add(New cQueryGen.cParam2Insert("PCF", pCatalogFaseActualId, cQueryGen.eTipoDato.Numerico_Entero, "CATALOG_FASE"))
                Q2.Values.Add(New cQueryGen.cParam2Insert("PCTR", 1, cQueryGen.eTipoDato.Numerico_Entero, "CATALOG_TIPOROL"))
                Q2.Values.Add(New cQueryGen.cParam2Insert("PPS", 1, cQueryGen.eTipoDato.Numerico_Entero, "PESOOTORGADO"))
                Qset.Add(Q2)

                Q2 = NewQueryGen()
                Q2.TipoOperacion = cQueryGen.eTipoOperacion.Insertar
                Q2.Table = "WF_PROCESO_" & CatalogProcesoId
                Q2.Values.Add(New cQueryGen.cParam2Insert("PAG", CInt(pAgendaId), cQueryGen.eTipoDato.Numerico_Entero, "AGENDA"))
                Qset.Add(Q2)

            Else

                Dim Q2 As cQueryGen = NewQueryGen()
                Q2.TipoOperacion = cQueryGen.eTipoOperacion.Actualizar
                Q2.Table = "WF_PROCESO"

                If cUtilCadena.IsNull(CatalogProcesoId) Then
                    Q2.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "CATALOG_PROCESO"))
                Else
                    Q2.Values.Add(New cQueryGen.cParam2Insert("PCP", CInt(CatalogProcesoId), cQueryGen.eTipoDato.Numerico_Entero, "CATALOG_PROCESO"))
                End If
                If cUtilCadena.IsNull(pCatalogFaseActualId) Then
                    Q2.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "CATALOG_FASE_ACTUAL"))
                Else
                    Q2.Values.Add(New cQueryGen.cParam2Insert("PCF", CInt(pCatalogFaseActualId), cQueryGen.eTipoDato.Numerico_Entero, "CATALOG_FASE_ACTUAL"))
                End If



                ' The update path dereferences pFechaFinal and pFechaHoraFinal, so they must
                ' already hold objects, as Load or AvanzarProceso leave them.
                If pFechaFinal.IsNothing Then
                    Q2.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "FECHA_FINAL"))
                Else
                    ' FECHA_FINAL is stored as an eight-digit yyyyMMdd integer, while
                    ' FECHAHORAFINAL is stored as a yyyyMMddHHmm string.
                    Q2.Values.Add(New cQueryGen.cParam2Insert("PFF", CInt(pFechaFinal.ToString("yyyyMMdd")), cQueryGen.eTipoDato.Numerico_Entero, "FECHA_FINAL"))
                End If

                If cUtilCadena.IsNull(pCatalogTipoFinal) Then
                    Q2.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "CATALOGTIPOFINAL"))
                Else
                    Q2.Values.Add(New cQueryGen.cParam2Insert("PCTF", CInt(pCatalogTipoFinal), cQueryGen.eTipoDato.Numerico_Entero, "CATALOGTIPOFINAL"))
                End If

                If cUtilCadena.IsNull(pCatalogStatus) Then
                    Q2.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "CATALOGSTATUS"))
                Else
                    Q2.Values.Add(New cQueryGen.cParam2Insert("PCST", CInt(pCatalogStatus), cQueryGen.eTipoDato.Numerico_Entero, "CATALOGSTATUS"))
                End If


                If pFechaHoraFinal.IsNothing Then
                    Q2.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "FECHAHORAFINAL"))
                Else
                    Q2.Values.Add(New cQueryGen.cParam2Insert("PFHF", pFechaHoraFinal.ToString("yyyyMMddHHmm"), cQueryGen.eTipoDato.Cadena_de_longitud_variable_Unicode, "FECHAHORAFINAL"))
                End If


                If ExisteFechaHoraCaducidadlProceso Then
                    If cUtilCadena.IsNull(FechaHoraCaducidadlProceso) Then
                        Q2.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "FECHAHORACADUCIDADLPROCESO"))
                    Else
                        Q2.Values.Add(New cQueryGen.cParam2Insert("PFHCP", FechaHoraCaducidadlProceso, cQueryGen.eTipoDato.Cadena_de_longitud_variable_Unicode, "FECHAHORACADUCIDADLPROCESO"))
                    End If


                End If


                If ExisteFechaHoraIniFaseActual Then
                    If cUtilCadena.IsNull(FechaHoraIniFaseActual) Then
                        Q2.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "FECHAHORAINIFASEACTUAL"))
                    Else
                        Q2.Values.Add(New cQueryGen.cParam2Insert("PFHIFACT", FechaHoraIniFaseActual, cQueryGen.eTipoDato.Cadena_de_longitud_variable_Unicode, "FECHAHORAINIFASEACTUAL"))
                    End If
                    If cUtilCadena.IsNull(FechaHoraAvisoFaseActual) Then
                        Q2.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "FECHAHORAAVISOFASEACTUAL"))
                    Else
                        Q2.Values.Add(New cQueryGen.cParam2Insert("PFHAFACT", FechaHoraAvisoFaseActual, cQueryGen.eTipoDato.Cadena_de_longitud_variable_Unicode, "FECHAHORAAVISOFASEACTUAL"))
                    End If
                    If cUtilCadena.IsNull(FechaHoraCaducidadFaseActual) Then
                        Q2.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "FECHAHORACADUCIDADFASEACTUAL"))
                    Else
                        Q2.Values.Add(New cQueryGen.cParam2Insert("PFHCFACT", FechaHoraCaducidadFaseActual, cQueryGen.eTipoDato.Cadena_de_longitud_variable_Unicode, "FECHAHORACADUCIDADFASEACTUAL"))
                    End If
                End If

                If cUtilCadena.IsNull(pCatalogTipoFinalSubProceso) Then
                    Q2.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "CATALOGTIPOFINALSUBPROCESO"))
                Else
                    Q2.Values.Add(New cQueryGen.cParam2Insert("PCTFSUBP", CInt(pCatalogTipoFinalSubProceso), cQueryGen.eTipoDato.Cadena_de_longitud_variable_Unicode, "CATALOGTIPOFINALSUBPROCESO"))
                End If

                Q2.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
                Q2.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, Q2.AddParam(New cQueryGen.cParam("PAGENDA", CInt(pAgendaId), cQueryGen.eTipoDato.Numerico_Entero))))
                Qset.Add(Q2)

            End If

            Qset.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
            Qset.DbgInfo = DbgInfo("Save")
            If Not Qset.Build_And_Execute(BaseDatos) Then Return False

            Return True

        Catch ex As Exception
            TrataError(ex, "Save")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Saves one form's values keyed by agenda id. A form the catalog does not know adds a note to
    ''' Mensaje but is still saved. A null form counts as success.
    ''' </summary>
    Public Function SaveDatos(ByVal aFormulario As cCatalogFormulario, Optional ByRef Mensaje As String = "") As Boolean
        Try
            Dim strMsg As String = String.Empty
            If aFormulario Is Nothing Then
                Return True
            End If

            If Not Formularios.Contains(aFormulario.Nombre) Then
                Mensaje &= vbCrLf & "-Formulario no Reconocido"
            End If
            Return aFormulario.GuardarValoresDelFormulario_(AgendaId, Mensaje, False, False, False, False, False, , , True, False, True)

        Catch ex As Exception
            TrataError(ex, "SaveDatos")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Saves the form of the current phase, or succeeds without writing when the phase has no form.
    ''' </summary>
    Public Function SaveDatos(Optional ByRef Mensaje As String = "") As Boolean
        Try

            Dim F As cCatalogFormulario = CatalogFase.Formulario
            If F Is Nothing Then
                Return True
            Else
                Return SaveDatos(F, Mensaje)
            End If

        Catch ex As Exception
            TrataError(ex, "SaveDatos")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Queues deletes for the form groups of the process data, then the data-table row, then the
    ''' WF_PROCESO row. When a set is supplied, the caller runs it, and history rows are not touched
    ''' here. With no set, a local one is built and executed, and True is returned regardless of its
    ''' outcome.
    ''' </summary>
    Public Function Delete(ByVal QSet As cQuerySet, Optional ByRef Mensaje As String = "") As Boolean
        Dim Local As Boolean = False
        If QSet Is Nothing Then
            QSet = New cQuerySet
            Local = True
        End If
        Try
            If DatosProceso IsNot Nothing Then
                For Each DatP As cDatoProceso In DatosProceso
                    If TypeOf DatP Is cDatoProcesoFormulario Then
                        DirectCast(DatP, cDatoProcesoFormulario).EliminarGrupo_(QSet, pAgendaId, Mensaje)
                    End If
                Next

            End If


            Dim PP As New cQueryGen.cParam("PAG", CInt(pAgendaId), cQueryGen.eTipoDato.Numerico_Entero)
            Dim Q As cQueryGen = NewQueryGen()
            Q.TipoOperacion = cQueryGen.eTipoOperacion.Borrar
            Q.Table = TablaDatos
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, Q.AddParam(PP)))

            QSet.Add(Q)

            Q = NewQueryGen()
            Q.TipoOperacion = cQueryGen.eTipoOperacion.Borrar
            Q.Table = "WF_PROCESO"
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, Q.AddParam(PP)))
            QSet.Add(Q)

            If Local Then
                QSet.DbgInfo = DbgInfo("Delete", pAgendaId)
                QSet.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
                QSet.Build_And_Execute(BaseDatos)
            End If
            Return True

        Catch ex As Exception
            TrataError(ex, "Save")
            Return False
        End Try
    End Function

#End Region

#Region "Carga-Listados"
    ''' <summary>
    ''' Loads the history of this agenda joined with phase, response, role type and the person view,
    ''' one line per distinct combination with MAX(ID) as its id. Lines are ordered newest id first.
    ''' When the rule engine is enabled, each line also carries the count of rules logged for it.
    ''' Lines that cannot be loaded into an entry are skipped.
    ''' </summary>
    Protected Sub CargarFases()
        Try


            Dim MotorDeReglasHabilitado As Boolean = MiCom.Habilitado("CONFIG_PROCESO_MOTOR_DE_REGLAS")

            Dim Q As cQueryGen = NewQueryGen()
            Q.Table = MiCom.DataModel.WF_HISTORIALPROCESO
            Q.AliasAs = "H"
            Q.Distinct = True
            Q.Columnas = cQueryGen._Str2ListOfColumns("H.AGENDA,H.FECHAHORAINI,H.FECHA_HORA,H.CONTRATO,V.APELLIDOS,V.NOMBRE,H.CATALOG_FASE AS IDFASE,F.TEXTO AS NBFASE,F.ESFINAL,F.NIVEL,H.CATALOG_RESPUESTA AS IDRESPUESTA,B.TEXTO AS NBRESPUESTA,H.CATALOG_TIPOROL AS IDTIPOROL,T.DESCRIPCION AS NBTIPOROL")
            If MotorDeReglasHabilitado Then Q.Columnas.Add(cQueryGen._Str2ColExp("HRG.CONTREGLAS"))
            ' FORDER gives rows with an empty FECHA_HORA a fixed literal value instead of the
            ' empty string; the result is ordered by ID, and this column is only selected.
            Q.Columnas.Add(New cQueryGen.cExp("CASE WHEN FECHA_HORA='' THEN '209912310000' ELSE FECHA_HORA END", "FORDER")) 'OJO Cuando se crea una fase todos los elementos de historial solo tienen fecha de asignación
            Q.Columnas.Add(New cQueryGen.cExpFuncion("MAX", New cQueryGen.cExpCol("ID", , "H"), "ID"))

            Q.AddJoin(New cQueryGen.cJoin("F", MiCom.DataModel.WF_CATALOGFASE, cQueryGen.eTipoJoin.LeftJoin)).OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("F.ID=H.CATALOG_FASE"))
            Q.AddJoin(New cQueryGen.cJoin("B", MiCom.DataModel.WF_CATALOGRESPUESTA, cQueryGen.eTipoJoin.LeftJoin)).OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("B.ID=H.CATALOG_RESPUESTA"))
            Q.AddJoin(New cQueryGen.cJoin("T", MiCom.DataModel.WF_CATALOG_TIPOROL, cQueryGen.eTipoJoin.LeftJoin)).OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("T.ID=H.CATALOG_TIPOROL"))
            Q.AddJoin(New cQueryGen.cJoin("V", "VIEW_MASTER", cQueryGen.eTipoJoin.LeftJoin)).OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("V.CONTRATO=H.CONTRATO"))

            If MotorDeReglasHabilitado Then
                Dim QHrg As cQueryGen = NewQueryGen()
                QHrg.Table = MiCom.DataModel.WF_HISTORIALPROCESO_REGLA
                QHrg.Columnas.Add(New cQueryGen.cExpCol("IDHISTORIAL"))
                QHrg.Columnas.Add(New cQueryGen.cExpFuncion("COUNT*", String.Empty, "CONTREGLAS"))
                QHrg.GroupBy.Add(New cQueryGen.cExpCol("IDHISTORIAL"))
                Dim Jre As New cQueryGen.cJoin
                Jre.AliasAs = "HRG"
                Jre.TipoJoin = cQueryGen.eTipoJoin.LeftJoin
                ' Rule counts are grouped per history id in a derived table and left-joined, so
                ' history rows with no rules still appear.
                Jre.SubSelectAsTable = New cQueryGen.cExpSubselect(QHrg)
                Jre.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("HRG.IDHISTORIAL=H.ID"))
                Q.Joins.Add(Jre)
            End If

            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, Q.AddParam(New cQueryGen.cParam("PAG", CInt(pAgendaId), cQueryGen.eTipoDato.Numerico_Entero))))

            Q.GroupBy = cQueryGen._Str2ListOfColumns("H.AGENDA,H.FECHAHORAINI,H.FECHA_HORA ,H.CONTRATO,V.APELLIDOS,V.NOMBRE,H.CATALOG_FASE,F.TEXTO,F.ESFINAL,F.NIVEL,H.CATALOG_RESPUESTA,B.TEXTO,H.CATALOG_TIPOROL,T.DESCRIPCION" _
                & IIf(MotorDeReglasHabilitado, ",HRG.CONTREGLAS", String.Empty))
            ' The FORDER expression is repeated in GROUP BY because it is a selected expression
            ' that is not aggregated.
            Q.GroupBy.Add(New cQueryGen.cExp("CASE WHEN FECHA_HORA='' THEN '209912310000' ELSE FECHA_HORA END"))
            Dim OrderBy_ = New cQueryGen.cExp("ID")
            OrderBy_.TipoOrden = cQueryGen.eTipoOrderBy.Descendente
            Q.OrderBy.Add(OrderBy_)

            Q.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
            Q.DbgInfo = DbgInfo("CargarFases", "Agenda=" & pAgendaId)

            pSelHistorialProceso = Q.Build_And_Execute_Select()

            pHistorialProceso = New ArrayList
            Do Until pSelHistorialProceso.EOF
                Dim Ph As New cProcesoHistorialApunte
                If Ph.Load(pSelHistorialProceso) Then
                    pHistorialProceso.Add(Ph)
                End If
                pSelHistorialProceso.MoveNext()
            Loop

        Catch ex As Exception
            TrataError(ex, "CargarFases")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the id and contract of the unanswered history rows in the current phase and keeps each
    ''' contract once. Because pContratosFaseActual is created at the start, the ContratosFaseActual
    ''' call inside the loop returns the list being built instead of recursing. pIdHistorial is
    ''' taken from the user's first row only when it was empty at the start. The query has no ORDER
    ''' BY, so which row counts as first depends on the database.
    ''' </summary>
    Protected Sub CargarContratosFaseActual()
        Try

            pContratosFaseActual = New ArrayList

            Dim BuscarIdHistorial As Boolean = cUtilCadena.IsNull(pIdHistorial)
            Dim Q As cQueryGen = NewQueryGen
            Q.Table = MiCom.DataModel.WF_HISTORIALPROCESO
            Q.Distinct = True
            Q.Columnas.Add(New cQueryGen.cExpCol("ID"))
            Q.Columnas.Add(New cQueryGen.cExpCol("CONTRATO"))
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, Q.AddParam(New cQueryGen.cParam("PAG", CInt(pAgendaId), cQueryGen.eTipoDato.Numerico_Entero))))
            ' The current phase id is converted with CInt, so an empty phase id makes the load
            ' fail into the catch and leaves a partial list.
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_FASE", cQueryGen.eTipoCond.Igual, Q.AddParam(New cQueryGen.cParam("PFASE", CInt(pCatalogFaseActualId), cQueryGen.eTipoDato.Numerico_Entero))))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_RESPUESTA", cQueryGen.eTipoCond.EsNulo))

            Q.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
            Q.DbgInfo = DbgInfo("CargarContratosFaseActual", "Agenda=" & pAgendaId, "IdFase=" & pCatalogFaseActualId)
            Dim Sel As cSelect_ = Q.Build_And_Execute_Select()
            Do Until Sel.EOF
                Dim Contrato As String = Sel.Campo("CONTRATO").ToString
                If Not ContratosFaseActual(False).Contains(Contrato) Then
                    pContratosFaseActual.Add(Contrato)
                    If BuscarIdHistorial Then
                        If MiCom.MiContratoId.ToString = Contrato Then
                            pIdHistorial = Sel.Campo("ID").ToString
                        End If
                    End If
                End If
                Sel.MoveNext()
            Loop

        Catch ex As Exception
            TrataError(ex, "CargarContratosFaseActual")
        End Try
    End Sub
#End Region

#Region "Participantes"

    ''' <summary>
    ''' Collects the contracts of every role notified by the response into a comma list. Those not
    ''' yet in AGENDATRABAJO are inserted with VISTO 0, MODO 1, MARCA 0, the current user as
    ''' incorporator and the current time. Then VISTO is reset to 0 for notified contracts already
    ''' present. Returns False when the response has no notified roles, and True when they hold no
    ''' contracts.
    ''' </summary>
    Private Function AgregarNotificados(ByVal Respuesta As cCatalogProcesoRespuesta) As Boolean
        Try


            Dim Rn As Microsoft.VisualBasic.Collection = Respuesta.RolesNotificados
            Dim ContratosAEliminar As String = String.Empty
            If Rn Is Nothing Then Return False
            For Each R As cCatalogRol In Rn
                Dim coln As Microsoft.VisualBasic.Collection = R.ContratosRol
                If coln IsNot Nothing Then
                    For Each CR As cContratoRolInfo In coln
                        ContratosAEliminar &= "," & CR.IdContrato
                    Next
                End If
            Next


            If ContratosAEliminar.Length <= 0 Then Return True
            ' Drops the leading comma, turning ",12,15" into "12,15", which is then placed as a
            ' literal list inside both IN conditions.
            ContratosAEliminar = ContratosAEliminar.Substring(1, ContratosAEliminar.Length - 1)


            Dim QIns As cQueryGen = NewQueryGen()
            QIns.Table = "CONTRATO"
            ' The select list has to line up position by position with the insert columns below:
            ' agenda, contract id, VISTO 0, MODO 1, MARCA 0, incorporator and timestamp.
            QIns.Columnas.Add(New cQueryGen.cExp(AgendaId))
            QIns.Columnas.Add(New cQueryGen.cExpCol("ID"))
            QIns.Columnas.Add(New cQueryGen.cExp(0))
            QIns.Columnas.Add(New cQueryGen.cExp(1))
            QIns.Columnas.Add(New cQueryGen.cExp(0))
            QIns.Columnas.Add(New cQueryGen.cExp(MiCom.MiContratoId))
            QIns.Columnas.Add(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"))
            QIns.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
            QIns.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.In, New cQueryGen.cExp(ContratosAEliminar)))
            Dim QTrabajo As cQueryGen = NewQueryGen()    'Si ya esta en AgendaTrabajo, lo dejo como esta
            QTrabajo.Table = "AGENDATRABAJO"
            QTrabajo.Columnas.Add(New cQueryGen.cExpCol("CONTRATO"))
            QTrabajo.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, AgendaId))
            QIns.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.NotIn, New cQueryGen.cExpSubselect(QTrabajo)))

            Dim QSELECT As cQueryGen = NewQueryGen()    'Quito de la select las filas que ya esten en AGENDATRABAJO
            QSELECT.TipoOperacion = cQueryGen.eTipoOperacion.Insertar
            QSELECT.Columnas.Add(New cQueryGen.cExpCol("AGENDA"))
            QSELECT.Columnas.Add(New cQueryGen.cExpCol("CONTRATO"))
            QSELECT.Columnas.Add(New cQueryGen.cExpCol("VISTO"))
            QSELECT.Columnas.Add(New cQueryGen.cExpCol("MODO"))
            QSELECT.Columnas.Add(New cQueryGen.cExpCol("MARCA"))
            QSELECT.Columnas.Add(New cQueryGen.cExpCol("QUIENINCORPORA"))
            QSELECT.Columnas.Add(New cQueryGen.cExpCol("CUANDOINCORPORA"))
            QSELECT.Table = "AGENDATRABAJO"
            QSELECT.TimeOut = 300
            QSELECT.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
            QSELECT.DbgInfo = DbgInfo("AgregarNotificados", "AGENDA=" & AgendaId)
            QSELECT.Build_And_Execute_InsertFromSubSelect(New cQueryGen.cExpSubselect(QIns))

            Dim Uv As cQueryGen = NewQueryGen()
            Uv.TipoOperacion = cQueryGen.eTipoOperacion.Actualizar
            Uv.Table = "AGENDATRABAJO"


            Uv.Values.Add(New cQueryGen.cParam2Insert("PV", 0, cQueryGen.eTipoDato.Numerico_Entero, "VISTO"))
            Uv.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
            Uv.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, AgendaId))
            Uv.WhereCondition.Condiciones.Add(New cQueryGen.cCond("VISTO", cQueryGen.eTipoCond.Distinto, CStr(0)))
            Uv.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.In, New cQueryGen.cExp(ContratosAEliminar)))
            Uv.TimeOut = 300
            Uv.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
            Uv.DbgInfo = DbgInfo("AgregarNotificados", "AGENDA=" & AgendaId)
            Uv.Build_And_Execute_Update()
            Log("Notificados:" & ContratosAEliminar, "TRAZA")
            Return True
        Catch ex As Exception
            TrataError(ex, "AgregarNotificados")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts every contract that appears in this agenda's history and is not yet in
    ''' AGENDATRABAJO, with VISTO 0 and MODO 2. Then it sets MODO to 2 for existing AGENDATRABAJO
    ''' rows whose contract is in the history, so everyone who ever held a phase ends up as a
    ''' participant.
    ''' </summary>
    Private Function AgregarParticipantes() As Boolean
        Try

            Dim QSEL As cQueryGen = NewQueryGen()    'Añado todos los contratos participantes del proceso que no esten
            QSEL.Table = MiCom.DataModel.WF_HISTORIALPROCESO
            QSEL.Distinct = True
            QSEL.Columnas.Add(New cQueryGen.cExp(AgendaId))
            QSEL.Columnas.Add(New cQueryGen.cExpCol("CONTRATO"))
            QSEL.Columnas.Add(New cQueryGen.cExp(0))
            QSEL.Columnas.Add(New cQueryGen.cExp(2))
            QSEL.Columnas.Add(New cQueryGen.cExp(0))
            QSEL.Columnas.Add(New cQueryGen.cExp(MiCom.MiContratoId))
            QSEL.Columnas.Add(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"))
            QSEL.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
            QSEL.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, AgendaId))

            Dim QContratosYaInsertados2 As cQueryGen = NewQueryGen()
            QContratosYaInsertados2.Table = "AGENDATRABAJO"
            QContratosYaInsertados2.Columnas.Add(New cQueryGen.cExpCol("CONTRATO"))
            QContratosYaInsertados2.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, AgendaId))

            ' The condition always holds, so the exclusion subquery always returns at least the
            ' literal -1 in addition to existing contracts.
            If cUtilCadena.IsNotNull("-1") Then
                Dim Q1 As cQueryGen = NewQueryGen()
                Q1.Columnas.Add(New cQueryGen.cExp("-1"))
                QContratosYaInsertados2.Unions.Add(Q1)
            End If
            QSEL.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.NotIn, New cQueryGen.cExpSubselect(QContratosYaInsertados2)))


            Dim QIns As cQueryGen = NewQueryGen()
            QIns.TipoOperacion = cQueryGen.eTipoOperacion.Insertar
            QIns.Columnas.Add(New cQueryGen.cExpCol("AGENDA"))
            QIns.Columnas.Add(New cQueryGen.cExpCol("CONTRATO"))
            QIns.Columnas.Add(New cQueryGen.cExpCol("VISTO"))
            QIns.Columnas.Add(New cQueryGen.cExpCol("MODO"))
            QIns.Columnas.Add(New cQueryGen.cExpCol("MARCA"))
            QIns.Columnas.Add(New cQueryGen.cExpCol("QUIENINCORPORA"))
            QIns.Columnas.Add(New cQueryGen.cExpCol("CUANDOINCORPORA"))
            QIns.Table = "AGENDATRABAJO"
            QIns.TimeOut = 300
            QIns.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
            QIns.DbgInfo = DbgInfo("AgregarParticipantes", "AGENDA=" & AgendaId)
            QIns.Build_And_Execute_InsertFromSubSelect(New cQueryGen.cExpSubselect(QSEL))

            'Si el contrato esta en el proceso, ponerlo como participante, y seleccionarlo
            Dim PAgenda As New cQueryGen.cParam("PAG", pAgendaId, cQueryGen.eTipoDato.Numerico_Entero)
            Dim QctParti As cQueryGen = NewQueryGen()
            QctParti.TipoOperacion = cQueryGen.eTipoOperacion.Actualizar
            QctParti.Table = "AGENDATRABAJO"
            QctParti.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExp(2), "MODO"))
            QctParti.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
            QctParti.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, QctParti.AddParam(PAgenda)))
            QctParti.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("MODO <> " & 2))
            Dim QContratosHistorial As cQueryGen = NewQueryGen()
            QContratosHistorial.Table = MiCom.DataModel.WF_HISTORIALPROCESO
            QContratosHistorial.Columnas.Add(New cQueryGen.cExpCol("CONTRATO"))
            QContratosHistorial.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, QctParti.AddParam(PAgenda)))
            QctParti.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.In, New cQueryGen.cExpSubselect(QContratosHistorial)))

            QctParti.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
            QctParti.DbgInfo = DbgInfo("AgregarParticipantes", "AGENDA=" & AgendaId)
            QctParti.Build_And_Execute_Update()
            Return True
        Catch ex As Exception
            TrataError(ex, "AgregarParticipantes")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears VISTO for participants other than the current user who had VISTO 1 and who either
    ''' hold an unanswered history row in this agenda or are among the given role contracts. A null
    ''' collection returns False and changes nothing.
    ''' </summary>
    Private Function CambiarVistos(ByVal RolesANotificar As Microsoft.VisualBasic.Collection) As Boolean
        Try
            If RolesANotificar Is Nothing Then Return False
            Dim Or_ As String = String.Empty
            Dim ContratosNotificados As String = String.Empty
            For Each R As cContratoRolInfo In RolesANotificar
                ' Builds "12,15" without a leading comma by emitting the separator only from the
                ' second contract on.
                ContratosNotificados &= Or_ & R.IdContrato
                Or_ = ","
            Next
            Dim PAgenda As New cQueryGen.cParam("PAG", CInt(pAgendaId), cQueryGen.eTipoDato.Numerico_Entero)
            Dim Pcont As New cQueryGen.cParam("PCT", MiCom.MiContratoId, cQueryGen.eTipoDato.Numerico_Entero)

            Dim Uv As cQueryGen = NewQueryGen()
            Uv.Table = "AGENDATRABAJO"
            Uv.TipoOperacion = cQueryGen.eTipoOperacion.Actualizar


            Uv.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExp(0), "VISTO"))
            Uv.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
            Uv.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, Uv.AddParam(PAgenda)))
            Uv.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Distinto, Uv.AddParam(Pcont)))
            Uv.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("VISTO=1"))

            Dim OrBoolean As New cQueryGen.cBooleanExp
            OrBoolean.Booleancond = cQueryGen.eBooleanCond._Or

            Dim Qtr As cQueryGen = NewQueryGen()
            Qtr.Table = MiCom.DataModel.WF_HISTORIALPROCESO
            Qtr.Columnas.Add(New cQueryGen.cExpCol("CONTRATO"))
            Qtr.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
            Qtr.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, PAgenda))
            Qtr.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_RESPUESTA", cQueryGen.eTipoCond.EsNulo))

            OrBoolean.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.In, New cQueryGen.cExpSubselect(Qtr)))
            If cUtilCadena.IsNotNull(ContratosNotificados) Then
                OrBoolean.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.In, New cQueryGen.cExp(ContratosNotificados)))
            End If

            Uv.WhereCondition.Condiciones.Add(OrBoolean)

            Uv.DbgTipo = CDebugItem.eTipoCodigo.rectificar_registros
            Uv.DbgInfo = DbgInfo("CambiarVistos", "AGENDA=" & AgendaId)
            Uv.Build_And_Execute_Update()

            Return True
        Catch ex As Exception
            TrataError(ex, "CambiarVistos")
            Return False
        End Try
    End Function

#End Region

#Region "Carpetas y bandejas"
    Public Shared Function Carpetas(ByRef BaseDatos As cbasedatos) As Microsoft.VisualBasic.Collection
        Try
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

#Region "AvanzarProceso"
    ''' <summary>
    ''' Lists the catalog processes ordered by name and keyed by id. Inactive ones are dropped when
    ''' IncluirNoActivos is False. The search text is upper-cased and wrapped in percent signs for a
    ''' case-insensitive LIKE on NOMBRE. Any error yields Nothing.
    ''' </summary>
    Public Shared Function ListaProcesos(ByRef aCom As cComunArea, Optional ByVal IncluirNoActivos As Boolean = True, Optional ByVal TxtBusqueda As String = "") As Microsoft.VisualBasic.Collection
        Try


            Dim Q As cQueryGen = aCom.BaseDatos.NewQueryGenerator
            Q.Table = aCom.DataModel.WF_CATALOGPROCESO
            Q.Columnas = cQueryGen._Str2ListOfColumns("ID,NOMBRE,ACTIVO")
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And
            Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("1=1"))
            If Not IncluirNoActivos Then Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("ACTIVO=1"))
            If cUtilCadena.IsNotNull(TxtBusqueda) Then
                Dim PBsq As New cQueryGen.cParam("PTXT", "%" & TxtBusqueda.ToUpper() & "%", cQueryGen.eTipoDato.Cadena_de_longitud_variable_Unicode)
                Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpFuncion("UPPER", "NOMBRE"), cQueryGen.eTipoCond.Como, Q.AddParam(PBsq)))

            End If
            Q.OrderBy = cQueryGen._Str2ListOfColumns("NOMBRE")
            Q.DbgTipo = CDebugItem.eTipoCodigo.leer_registros
            Q.DbgInfo = "cProceso|ListaProcesos(Txt=" & TxtBusqueda & ")"
            Dim Sel As cSelect_ = Q.Build_And_Execute_Select()
            ListaProcesos = New Microsoft.VisualBasic.Collection
            While Not Sel.EOF
                Dim Pro As New cProcesoNano
                Pro.Id = Sel.Campo("Id").ToString
                Pro.Nombre = Sel.Campo("Nombre").ToString
                Pro.Activo = Sel.CampoBool("Activo")
                ListaProcesos.Add(Pro, Pro.Id)
                Sel.MoveNext()
            End While

            Return ListaProcesos
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' SinSemaforo is used when the schema has no SEMAFORO column or no phase start is known;
    ''' Caducado is 3, not 2, and the same numbers are stored in the history table.
    ''' </summary>
    Public Enum eSemaforo
        SinSemaforo = -1
        Entiempo = 0
        Aviso = 1
        Caducado = 3
    End Enum

    ''' <summary>
    ''' Lightweight, serializable row of the process catalog list, with only id, name and active
    ''' flag.
    ''' </summary>
    <Serializable()> Public Class cProcesoNano
        Public Id As String = String.Empty
        Public Nombre As String = String.Empty
        Public Activo As Boolean = False

    End Class
    ''' <summary>
    ''' Searches agendas joined with their process row, catalog and current phase, adding only the
    ''' filters whose inputs are given. Non-numeric contract, process or phase ids are ignored
    ''' rather than rejected. Results come ordered by agenda id, and aCtrl keeps the first row seen
    ''' for each agenda. Errors are reported and yield Nothing.
    ''' </summary>
    Public Shared Function BuscadorDeProcesos(ByRef aCom As cComunArea, ByVal Contrato As String, ByVal TipoProceso As String, ByVal TipoFaseActual As String, ByVal TxtBusquedaEnAsunto As String, ByVal CONTRATOCreador As String, ByVal ContratoTieneControlDelProceso As Boolean, ByVal Finalizadas As Nullable(Of Boolean), ByVal TipoFinal As Integer, ByVal FDesde As String, ByVal FHasta As String, ByVal FNewDesde As String, ByVal FNewHasta As String, ByVal FPendDesde As String, ByVal FPendHasta As String, ByVal FFinDesde As String, ByVal FFinHasta As String) As List(Of cAgendaInfo)
        Try
            Dim q As cQueryGen = aCom.BaseDatos.NewQueryGenerator
            q.Table = "AGENDA"
            q.AliasAs = "A"
            q.Distinct = True
            q.Columnas = cQueryGen._Str2ListOfColumns("A.ID,A.ASUNTO,A.TIPO,A.CREADOR,P.CATALOG_PROCESO AS TIPOPROCESOID,CP.NOMBRE AS TIPOPROCESONB,P.CATALOG_FASE_ACTUAL AS FASEID,CF.TEXTO AS FASENB,A.FECHA,A.HORA,A.FNEW,A.FACT,P.FECHA_FINAL,P.CATALOGTIPOFINAL")
            q.Joins.Add(New cQueryGen.cJoin("P", "WF_PROCESO", cQueryGen.eTipoJoin.LeftJoin, cQueryGen._Str2SimpleCond("P.Agenda = A.ID")))
            q.Joins.Add(New cQueryGen.cJoin("CP", aCom.DataModel.WF_CATALOGPROCESO, cQueryGen.eTipoJoin.LeftJoin, cQueryGen._Str2SimpleCond("CP.ID = P.CATALOG_PROCESO")))
            q.Joins.Add(New cQueryGen.cJoin("CF", aCom.DataModel.WF_CATALOGFASE, cQueryGen.eTipoJoin.LeftJoin, cQueryGen._Str2SimpleCond("CF.ID = P.CATALOG_FASE_ACTUAL")))
            q.WhereCondition.Booleancond = cQueryGen.eBooleanCond._And

            'Filtro por contrato
            If cUtilCadena.IsNotNull(Contrato) AndAlso IsNumeric(Contrato) Then
                ' Queues a pending-date condition on H.FECHAHORAINI before the H join exists; the
                ' join is added below whenever this returns True, so the alias always resolves.
                Dim vpendiente As Boolean = pBuscadorDeProcesos_AuxRangoFechas(q, "PFPEND", FPendDesde, FPendHasta, "H.FECHAHORAINI", "yyyyMMddHHmm")
                Dim PCNTRATO As cQueryGen.cParam = q.AddParam("PCNTRATO", CInt(Contrato), cQueryGen.eTipoDato.Numerico_Entero)

                q.Joins.Add(New cQueryGen.cJoin("ATR", "AGENDATRABAJO", cQueryGen.eTipoJoin.InnerJoin, cQueryGen._Str2SimpleCond("ATR.AGENDA=A.ID")))

                ' The inner join to AGENDATRABAJO limits results to agendas where the contract is
                ' a participant.
                q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ATR.CONTRATO", cQueryGen.eTipoCond.Igual, PCNTRATO))

                ' Pending rows are rows with no response and an empty or null FECHA_HORA; only the
                ' control flag adds the requirement that the contract itself holds one.
                If ContratoTieneControlDelProceso Or vpendiente Then 'El Buscador  solo busca por los procesos que tiene en asignado, si se hace un busqueda por participaciones se devuelven todos
                    q.Joins.Add(New cQueryGen.cJoin("H", aCom.DataModel.WF_HISTORIALPROCESO, cQueryGen.eTipoJoin.LeftJoin, cQueryGen._Str2SimpleCond("H.AGENDA=A.ID")))
                    Dim PENDIsNull As New cQueryGen.cBooleanExp
                    PENDIsNull.Booleancond = cQueryGen.eBooleanCond._And
                    PENDIsNull.Condiciones.Add(New cQueryGen.cCond("H.CATALOG_RESPUESTA", cQueryGen.eTipoCond.EsNulo))
                    PENDIsNull.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpFuncion("ISNULL", "H.FECHA_HORA", "''"), cQueryGen.eTipoCond.Igual, "''"))
                    If ContratoTieneControlDelProceso Then
                        PENDIsNull.Condiciones.Add(New cQueryGen.cCond("H.CONTRATO", cQueryGen.eTipoCond.Igual, PCNTRATO))
                    End If
                    q.WhereCondition.Condiciones.Add(PENDIsNull)

                End If
            End If

            'Texto en Asunto
            If cUtilCadena.IsNotNull(TxtBusquedaEnAsunto) Then
                'si esta separado por caracteres los busca tambien
                TxtBusquedaEnAsunto = "%" & TxtBusquedaEnAsunto.ToLower.Replace(" ", "%") & "%"
                q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("A.ASUNTO"), cQueryGen.eTipoCond.Como, q.AddParam("PASUNTO", TxtBusquedaEnAsunto, cQueryGen.eTipoDato.Cadena_de_longitud_variable_Unicode)))
            End If

            'por tipo de formulario
            If cUtilCadena.IsNotNull(TipoProceso) And IsNumeric(TipoProceso) Then
                q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("P.CATALOG_PROCESO"), cQueryGen.eTipoCond.Igual, q.AddParam("PTIPOPRO", CInt(TipoProceso), cQueryGen.eTipoDato.Numerico_Entero)))
            End If

            'por tipo de fase actual
            If cUtilCadena.IsNotNull(TipoFaseActual) And IsNumeric(TipoFaseActual) Then
                q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("P.CATALOG_FASE_ACTUAL"), cQueryGen.eTipoCond.Igual, q.AddParam("PTIPOFASE", CInt(TipoFaseActual), cQueryGen.eTipoDato.Numerico_Entero)))
            End If

            'Por tipo final
            If TipoFinal > 0 Then Finalizadas = True
            If Finalizadas.HasValue Or TipoFinal > 0 Then
                If Finalizadas.Value Then
                    q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("P.FECHA_FINAL"), cQueryGen.eTipoCond.EsNoNulo))
                    If TipoFinal > 0 Then
                        q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("P.CATALOGTIPOFINAL"), cQueryGen.eTipoCond.Igual, q.AddParam("PTIPOFINAL", CInt(TipoFinal), cQueryGen.eTipoDato.Numerico_Entero)))
                    End If
                Else
                    q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("P.FECHA_FINAL"), cQueryGen.eTipoCond.EsNulo))
                End If
            End If

            'Por rango de fechas
            pBuscadorDeProcesos_AuxRangoFechas(q, "PFNEW", FNewDesde, FNewHasta, "A.FNEW", "yyyyMMddHHmm")
            pBuscadorDeProcesos_AuxRangoFechas(q, "PFFIN", FFinDesde, FFinHasta, "P.FECHA_FINAL", "yyyyMMdd")

            q.OrderBy = cQueryGen._Str2ListOfColumns("A.ID")
            Dim Sel As cSelect_ = q.Build_And_Execute_Select()
            Dim aListado As New List(Of cAgendaInfo)
            Dim aCtrl As New ArrayList
            While Not Sel.EOF
                Dim A As New cAgendaInfo
                A.IdAgenda = CStr(Sel.Campo("ID"))
                If Not aCtrl.Contains(A.IdAgenda) Then
                    A.LoadXRow(Sel)
                    aListado.Add(A)
                    aCtrl.Add(A.IdAgenda)
                End If
                Sel.MoveNext()
            End While
            Return aListado
        Catch ex As Exception
            TrataErrorSTATIC(ex, aCom, "BuscadorDeProcesos")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parses both bounds with the dd/MM/yyyy pattern and adds a &gt;= and/or &lt;= condition on
    ''' the column, comparing strings in the given format. Returns False and adds nothing when both
    ''' bounds are empty. A single bound gives an open-ended range.
    ''' </summary>
    Protected Shared Function pBuscadorDeProcesos_AuxRangoFechas(ByVal Q As cQueryGen, ByVal NPar As String, ByVal Fini As Object, ByVal FFin As Object, ByVal ColF As String, ByVal format As String) As Boolean
        Dim ALVAVEXIni As New cALVAVEXFecha(Fini, "dd/MM/yyyy")
        Dim ALVAVEXFin As New cALVAVEXFecha(FFin, "dd/MM/yyyy")
        If ALVAVEXIni.IsNothing And ALVAVEXFin.IsNothing Then
            Return False
        End If
        Dim PI As cQueryGen.cParam = Nothing
        Dim PF As cQueryGen.cParam = Nothing
        Dim BFechas As New cQueryGen.cBooleanExp
        BFechas.Booleancond = cQueryGen.eBooleanCond._And
        If Not ALVAVEXIni.IsNothing Then
            PI = Q.AddParam(New cQueryGen.cParam(NPar & "Ini", ALVAVEXIni.ToString(format), cQueryGen.eTipoDato.Cadena_de_longitud_variable_Unicode))
            BFechas.Condiciones.Add(New cQueryGen.cCond(ColF, cQueryGen.eTipoCond.MayorOIgual, PI))
        End If
        If Not ALVAVEXFin.IsNothing Then
            PF = Q.AddParam(New cQueryGen.cParam(NPar & "Fin", ALVAVEXFin.ToString(format), cQueryGen.eTipoDato.Cadena_de_longitud_variable_Unicode))
            BFechas.Condiciones.Add(New cQueryGen.cCond(ColF, cQueryGen.eTipoCond.MenorOIgual, PF))
        End If
        Q.WhereCondition.Condiciones.Add(BFechas)
        Return True

    End Function



    ''' <summary>
    ''' Loads the agenda by id, rejects non-process agendas, and forces a refresh of the current
    ''' phase before delegating to the overload that takes the process. Each failure returns Nothing
    ''' with aMensaje set.
    ''' </summary>
    Public Shared Function sAvanzarProceso_(ByRef aCom As cComunArea, ByVal aIdAgenda As String, ByVal aIdBifurcacion As String, ByVal aRespuesta As String, ByVal ValidarBifurcacion As Boolean, ByVal ValidarFormulario As Boolean, ValidarRespuesta As Boolean, ByVal EjecutarAccion As Boolean, ByVal ValidarSiElUsuarioTieneControlDeLaFase As Boolean, ByRef aMensaje As String, RutaTmpfiles As String) As cCatalogProcesoFase
        Dim aAgenda As New cAgenda(aCom)

        If Not aAgenda.LoadXId(aIdAgenda) Then
            aMensaje = aAgenda.UltimoError
            Return Nothing
        End If
        If aAgenda.Tipo <> eCatalogAgenda.Proceso Then
            aMensaje = "No es un proceso"
            Return Nothing
        End If

        If aAgenda.Proceso.CatalogFase(True) Is Nothing Then
            aMensaje = "No se ha podido determinar la fase actual del proceso"
            Return Nothing
        End If
        Return sAvanzarProceso_(aCom, aAgenda.Proceso, aIdBifurcacion, aRespuesta, ValidarBifurcacion, ValidarFormulario, ValidarRespuesta, EjecutarAccion, ValidarSiElUsuarioTieneControlDeLaFase, aMensaje, RutaTmpfiles)
    End Function
    ''' <summary>
    ''' Validates and then advances. The checks are: control, the branch exists, the response and
    ''' form validate, and a required comment is present. The response text is stored and
    ''' AvanzarProceso runs inside a transaction when the option is enabled. The action and its
    ''' result functions run after the commit. Returns the new current phase, Nothing on any failure
    ''' up to the advance, and the phase together with a message when only the action fails.
    ''' </summary>
    Public Shared Function sAvanzarProceso_(ByRef aCom As cComunArea, ByRef aProceso As cProceso, ByVal aIdBifurcacion As String, ByVal aRespuesta As String, ByVal ValidarBifurcacion As Boolean, ByVal ValidarFormulario As Boolean, ByVal ValidarRespuesta As Boolean, ByVal EjecutarAccion As Boolean, ByVal ValidarSiElUsuarioTieneControlDeLaFase As Boolean, ByRef aMensaje As String, RutaTmpfiles As String) As cCatalogProcesoFase

        Try

            If aProceso Is Nothing Then
                aMensaje = "No es un proceso"
                Return Nothing
            End If
            ' Building the log line reads CatalogFase without a null check, so a process whose
            ' phase does not resolve fails into the outer catch.
            Dim MsgLog As String = "Avanzando Fase [Agenda=" & aProceso.Agenda.IdAgenda & "][Fase Actual=" & aProceso.CatalogFase(False).Texto & "(" & aProceso.CatalogFase(False).ID & ")][ Bifurcacion:" & aIdBifurcacion & "]-->"
            aCom.Log(MsgLog & " Desde sAvanzarProceso", "TRAZA")


            If ValidarSiElUsuarioTieneControlDeLaFase Then
                If Not aProceso.ContratosFaseActual(False).Contains(aCom.MiContratoId.ToString) Then
                    aMensaje = aCom.GetWord("¬El usuario no tiene control de la fase") & " [" & aCom.MiEmpleadoObject.NombreCompleto & ". Contrato=" & aCom.MiEmpleadoObject.IDContrato.ToString & "]"
                    aCom.Log(MsgLog & aMensaje, "TRAZA")
                    Return Nothing
                End If
            End If

            Dim cBifurcaciones As Microsoft.VisualBasic.Collection = Nothing
            ' Validating the branch restricts the choice to visible branches; otherwise any branch
            ' of the phase may be used.
            If ValidarBifurcacion Then
                cBifurcaciones = aProceso.CatalogFase(False).Bifurcaciones_Visibles
            Else
                cBifurcaciones = aProceso.CatalogFase(False).Bifurcaciones
            End If
            If Not cBifurcaciones.Contains(aIdBifurcacion) Then
                aMensaje = "Bifurcación incorrecta"
                aCom.Log(MsgLog & aMensaje, "TRAZA")
                Return Nothing
            End If
            Dim Respuesta As cCatalogProcesoRespuesta = cBifurcaciones.Item(aIdBifurcacion)
            Dim FormName As String = String.Empty
            If Respuesta.InfoFormulario IsNot Nothing Then
                FormName = Respuesta.InfoFormulario.DynaFormNombreForm
            End If


            Dim Formulario As cCatalogFormulario_Proceso = Nothing
            ' A form is checked only when the response names a dynamic form and validation is on;
            ' the response's own form takes precedence over the phase form.
            If Not cUtilCadena.IsNull(FormName) And ValidarFormulario Then
                Formulario = aProceso.CatalogFase(False).Formulario
                If Respuesta.Formulario IsNot Nothing Then
                    Formulario = Respuesta.Formulario

                End If
            End If


            If ValidarBifurcacion Then
                aMensaje = Respuesta.ValidarRespuesta(Formulario)
                If Not cUtilCadena.IsNull(aMensaje) Then
                    aCom.Log(MsgLog & aMensaje, "TRAZA")
                    Return Nothing
                End If
            End If


            ' Brings the form up to the state needed for validation in three stages: definition,
            ' structure, then data. Each stage runs only when the form is below that state.
            If Formulario IsNot Nothing Then
                If Formulario.EstadoDecarga < cCatalogFormulario.eEstadoDeCargaDelFormulario.Sin_definir_datos Then
                    If Not Formulario.LoadXNombre(Formulario.Nombre, Nothing, False, False, String.Empty, String.Empty, True) Then
                        aMensaje = "Error al cargar el formulario de la fase 1"
                        aCom.Log(MsgLog & aMensaje, "TRAZA")
                        Return Nothing
                    End If
                End If
                If Formulario.EstadoDecarga < cCatalogFormulario.eEstadoDeCargaDelFormulario.Estructura_cargada Then
                    If Not Formulario.CargarEstructuraFormulario Then
                        aMensaje = "Error al cargar el formulario de la fase 2"
                        aCom.Log(MsgLog & aMensaje, "TRAZA")
                        Return Nothing
                    End If
                End If
                If Formulario.EstadoDecarga < cCatalogFormulario.eEstadoDeCargaDelFormulario.Datos_cargados Then
                    If Not Formulario.CargarDatosDelformularioXId(aProceso.Agenda.IdAgenda) Then
                        aMensaje = "Error al cargar el formulario de la fase 3"
                        aCom.Log(MsgLog & aMensaje, "TRAZA")
                        Return Nothing
                    End If
                End If
                If Not Formulario.ValidarFormulario_(aMensaje) Then
                    aMensaje = "Error Validando el formulario:" & aMensaje
                    aCom.Log(MsgLog & aMensaje, "TRAZA")
                    Return Nothing
                End If
            End If
            If Respuesta.ComentarioObligatorio And cUtilCadena.IsNull(aRespuesta) And ValidarRespuesta Then
                aMensaje = "Para Avanzar la Fase debe indicar una respuesta:"
                aCom.Log(MsgLog & aMensaje, "TRAZA")
                Return Nothing
            End If
            aCom.Log(MsgLog & "Validacion de respuesta OK", "TRAZA")
            Dim FaseDestino As cCatalogProcesoFase = Respuesta.CatalogFaseDestino(True)
            If FaseDestino Is Nothing Then
                aMensaje = "No se ha podido determinar la fase destino del proceso"
                aCom.Log(MsgLog & aMensaje, "TRAZA")
                Return Nothing
            End If

            'Una fase destino no puede ser del tipo seleccionable
            If FaseDestino.Tipo_Rol.Tipo = eTipoRol.TIPO_ROL_SELECCIONABLE _
                Or FaseDestino.Tipo_Rol.Tipo = eTipoRol.TIPO_ROL_AREA_SELECCIONABLE _
                Or FaseDestino.Tipo_Rol.Tipo = eTipoRol.TIPO_ROL_GRUPO_SELECCIONABLE Then

                aMensaje = "El Tipo de rol de la fase destino no está soportado por este metodo"
                aCom.Log(MsgLog & aMensaje, "TRAZA")
                Return Nothing
            End If

            ' The transaction covers only the response text and AvanzarProceso; each exit path
            ' inside rolls it back before returning.
            Dim UsarTransacciones As Boolean = aCom.Habilitado("CONFIG_PROCESO_USAR_TRANSACCIONES")

            Dim SubprocesosConRespuestaPAdre = False
            Dim aAccionResultados As cCalculoAccionResultados = Nothing
            If UsarTransacciones Then aCom.BaseDatos.BeginTransaction()
            Try
                If Not cUtilCadena.IsNull(aRespuesta) Then
                    If Not aProceso.Agenda.AddRespuesta(aRespuesta) Then
                        aMensaje = "No se ha podido Guardar la respuesta"
                        If UsarTransacciones Then aCom.BaseDatos.rollbacktransaction()
                        aCom.Log(MsgLog & aMensaje, "TRAZA")
                        Return Nothing
                    End If
                End If
                Dim HayMasBifurcaciones As Boolean = False
                Dim ErrorDeAvance As String = String.Empty
                ' Callers that skip the control check let AvanzarProceso skip its own check as
                ' well and insert a history row for the user when none exists.
                Dim Enviar As Boolean = Not ValidarSiElUsuarioTieneControlDeLaFase
                Dim InvalidarFaseActual As Boolean = False

                ' Arguments are positional: SubprocesosConRespuestaPAdre receives
                ' IndicativoCambioFase, HayMasBifurcaciones receives PesoInsuficiente, and
                ' SeEjecutaAccion is False so the action waits until after the commit.
                If aProceso.AvanzarProceso(Respuesta, SubprocesosConRespuestaPAdre, aAccionResultados, False, Enviar, ErrorDeAvance, HayMasBifurcaciones, InvalidarFaseActual) Then
                    SubprocesosConRespuestaPAdre = True
                    aCom.Log(MsgLog & "Avance de fase OK", "TRAZA")
                Else
                    aMensaje = "Error No se ha podido avanzar de fase: " & ErrorDeAvance
                    aCom.Log(MsgLog & aMensaje, "TRAZA")
                    If UsarTransacciones Then aCom.BaseDatos.rollbacktransaction()

                    Return Nothing
                End If

            Catch ex As Exception
                If UsarTransacciones Then aCom.BaseDatos.rollbacktransaction()
                aMensaje = "Error No se ha podido avanzar de fase: " & ex.Message
                Return Nothing
            End Try

            ' Committing before the action means a failing action leaves the phase change in
            ' place; the caller then gets the new phase together with the error message.
            If UsarTransacciones Then aCom.BaseDatos.CommitTransaction()


            If EjecutarAccion Then
                If Not aProceso.EjecutarAccion(Respuesta, aAccionResultados, aMensaje) Then
                    aMensaje = "Error al ejecutar la acción:" & aMensaje
                    aCom.Log(MsgLog & aMensaje, "TRAZA")
                    Return aProceso.CatalogFase(False)
                End If


                ' Result functions run only after the action succeeded; their failure changes
                ' aMensaje but the new phase is still returned.
                Dim EjecutorDeFuncionesResultado As New cEjecutorDeFuncionesResultado(aCom, RutaTmpfiles)
                If Not EjecutorDeFuncionesResultado.EjecutarFuncionesResultado(aAccionResultados, aMensaje) Then
                    aMensaje = "Error al ejecutar los resultados de la accion:" & aMensaje
                    aCom.Log(MsgLog & aMensaje, "TRAZA")
                End If
            End If

            Return aProceso.CatalogFase(False)
        Catch ex As Exception
            aMensaje = "cProcesos.AvanzarProceso" & ex.Message
            aCom.Log(aMensaje, "TRAZA")
            Return Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Creates an agenda of process type with the given subject, creator and date, attaches a new
    ''' process of the given type and saves it. It can also open role rows for the first phase. A
    ''' missing type, an invalid creator contract or a failed save returns Nothing after reporting
    ''' through TrataErrorSTATIC.
    ''' </summary>
    Public Shared Function CreateProcess(ByVal aCom As cComunArea,
                                     ByVal idProyecto As Integer,
                                     ByVal fecha As Object,
                                     ByVal asunto As String,
                                     ByVal idContratoCreador As Integer,
                                     ByVal idTipoProceso As Integer,
                                     ByVal idFaseInicial As Integer,
                                     ByVal visto As Boolean,
                                     ByVal EjecutarRolesSegunFase As Boolean) As cProceso
        Try
            If aCom Is Nothing Then Return Nothing
            Dim ctlACtual As System.DateTime = aCom.BaseDatos.Now()

            If idTipoProceso <= 0 Then
                TrataErrorSTATIC(New cALVAVEXException(aCom.GetWord("¬Falta el tipo de proceso")), aCom, "CreateProcess")
                Return Nothing
            End If
            Dim aEmpleadoCreador As cEmpleado = aCom.MiEmpleadoObject
            ' A creator contract other than the current user's is loaded separately; zero or a
            ' negative value means the current user creates the process.
            If idContratoCreador > 0 AndAlso idContratoCreador <> aEmpleadoCreador.IDContrato Then
                aEmpleadoCreador = New cEmpleado(aCom)
                If Not aEmpleadoCreador.LoadXContrato(idContratoCreador) Then
                    TrataErrorSTATIC(New cALVAVEXException(aCom.GetWord("¬Contrato no válido") & ":" & idContratoCreador), aCom, "CreateProcess")

                    Return Nothing
                End If
            End If


            Dim aFechaCreacion As New cALVAVEXFecha
            If fecha Is Nothing Then
                aFechaCreacion = New cALVAVEXFecha(ctlACtual)
            Else
                aFechaCreacion = New cALVAVEXFecha(fecha, "dd/MM/yyyy")
            End If
            Dim aAgenda As cAgenda = New cAgenda(aCom)

            aAgenda.Creador = aEmpleadoCreador
            aAgenda.Tipo = eCatalogAgenda.Proceso
            aAgenda.IdProyecto = idProyecto
            aAgenda.Fecha = aFechaCreacion
            aAgenda.Asunto = asunto
            aAgenda.AniadirComoParticipante(aEmpleadoCreador)

            Dim aProceso As cProceso = aAgenda.NuevoProceso(idTipoProceso.ToString)
            ' A positive initial phase overrides the catalog default; otherwise Save falls back to
            ' the initial phase.
            If idFaseInicial > 0 Then aProceso.CatalogFaseId = idFaseInicial

            aProceso.FechaHoraIniFaseActual = aFechaCreacion
            ' When the given date has no time part and falls on the server's current day, the
            ' phase start becomes the server's current time. A date on another day keeps its
            ' midnight start.
            If aFechaCreacion.Fecha = aFechaCreacion.Truncar AndAlso aFechaCreacion.ToString("yyyyMMdd") = ctlACtual.ToString("yyyyMMdd") Then
                aProceso.FechaHoraIniFaseActual = New cALVAVEXFecha(ctlACtual)
            End If

            Dim Msg As String = String.Empty
            If aAgenda.ParticipanteActual IsNot Nothing Then
                aAgenda.ParticipanteActual.Visto = visto
            End If
            If Not aAgenda.Save(Msg) Then
                TrataErrorSTATIC(New cALVAVEXException(aCom.GetWord("¬Error al crear el proceso") & ":" & Msg), aCom, "CreateProcess")

                Return Nothing
            End If
            ' Runs after the agenda save so the process row exists before role rows are opened for
            ' the current phase.
            If EjecutarRolesSegunFase Then
                aAgenda.Proceso.CargarRolesSegunFasesSiguientes(aAgenda.Proceso.CatalogFase(False))
            End If


            Return aProceso
        Catch ex As Exception
            TrataErrorSTATIC(ex, aCom, "CreateProcess")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The phase's delegation role type wins; the catalog value is used only when the phase gives
    ''' none or no phase resolves.
    ''' </summary>
    Public ReadOnly Property Tipo_Rol_Delegar As String

        Get
            Dim Ret As String = String.Empty
            If CatalogFase IsNot Nothing Then Ret = CatalogFase.TipoRol_Delegar
            If cUtilCadena.IsNull(Ret) And CatalogProceso IsNot Nothing Then
                Ret = CatalogProceso.TipoRol_Delegar
            End If
            Tipo_Rol_Delegar = Ret
        End Get
    End Property


End Class
