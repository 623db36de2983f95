' Models one workflow process definition. Load reads its header row, while its phases, paths
' between phases, forms and process data fields are loaded lazily on first access through
' CargarEstructuraProceso and then cached in protected collections. Phases and paths are keyed by
' their Id, forms by designer name and data fields by name, and the create, delete and change
' methods update these caches after each successful save or delete. Load must run before the
' structure is touched, because every structure query filters on pId. Setting MiProceso changes
' how forms and the initial phase are resolved.
Imports _Comunes
Imports _Comunes.cTrazas
Imports _Comunes.cUtilCadena
Imports _Comunes.cUtilMatematicas
Imports _Comunes.cUtilDataTime
Imports _Comunes.cQueryGen
Imports _Comunes.CDebugItem

Imports _Comunes.cDatosComunes
Imports _Comunes.cDatosmaestros
Imports _Evaluator

<System.Serializable()> _
Public Class cCatalogProceso
    Inherits cClaseBaseConCCom
    ''' <summary>
    ''' Optional link to a running process: when set, forms are read from the database and
    ''' FaseInicial looks the phase up in MiProceso.CatalogProceso; when Nothing, Formularios is
    ''' always an empty collection.
    ''' </summary>
    Public MiProceso As cProceso = Nothing


#Region "Datos Generales"
    ''' <summary>
    ''' Stays empty until Load succeeds, and only Load assigns it; every table name and query filter
    ''' in this class is built from it.
    ''' </summary>
    Protected pId As String = String.Empty
    Protected pNombre As String = String.Empty
    Protected pActivo As Boolean = True
    Protected pPublico As Boolean = False
    Protected pFaseInicialId As String = String.Empty
    ''' <summary>
    ''' Cached result of FaseInicial, cleared whenever FaseInicialId changes to a different value.
    ''' </summary>
    Protected pFaseInicial As cCatalogProcesoFase
    Public TipoRol_Delegar As String = String.Empty
    Protected pPadreId As String = String.Empty
    ''' <summary>
    ''' Cached parent, filled on first read of Padre and cleared when PadreId changes.
    ''' </summary>
    Protected pPadre As cCatalogProceso
    ''' <summary>
    ''' Defaults to a zero span in all six components until Load reads TiempoCaducidad.
    ''' </summary>
    Protected pTiempoCaducidad As _Comunes.cALVAVEXTimeSpan = New _Comunes.cALVAVEXTimeSpan(0, 0, 0, 0, 0, 0)

    ''' <summary>
    ''' Phases keyed by phase ID; Nothing means "not loaded yet", and that is what makes the Fases
    ''' getter run CargarEstructuraProceso.
    ''' </summary>
    Protected pFases As Collection
    ''' <summary>
    ''' Paths keyed by path Id, restricted at load time to paths whose origin and destination both
    ''' belong to this process's phases.
    ''' </summary>
    Protected pBifurcaciones As Collection

    Protected pFormularios As Collection
    Protected pDatosProceso As Collection


    ''' <summary>
    ''' Built on first use from this instance; ForzarRefresco replaces it with a new object.
    ''' </summary>
    Protected pProcesoBotonoes As cCatalogProcesoBotones = Nothing

#End Region

    Public Sub New(ByRef Com As cComunArea)
        MyBase.New(Com)
    End Sub

#Region "Propiedades"
    ''' <summary>
    ''' Name of the process's data table, e.g. pId "12" gives "WF_Proceso_12"; the loaders compare
    ''' its lowercase form against LOWER(TABLAANEXA).
    ''' </summary>
    Public ReadOnly Property TablaDatos() As String
        Get
            Return "WF_Proceso_" & pId
        End Get
    End Property

    ''' <summary>
    ''' A forced refresh re-runs CargarEstructuraProceso, but that only rebuilds the data collection
    ''' when it is Nothing, so already loaded data fields are returned as they were.
    ''' </summary>
    Public ReadOnly Property DatosProceso(Optional ByVal ForzarRefresco As Boolean = False) As Collection
        Get
            If ForzarRefresco Or pDatosProceso Is Nothing Then
                Call CargarEstructuraProceso()
            End If
            Return pDatosProceso
        End Get
    End Property

    ''' <summary>
    ''' Each call that triggers CargarEstructuraProceso replaces pFormularios, so references to the
    ''' old collection go stale after a forced refresh.
    ''' </summary>
    Public ReadOnly Property Formularios(Optional ByVal ForzarRefresco As Boolean = False) As Collection
        Get
            If ForzarRefresco Or pFormularios Is Nothing Then
                Call CargarEstructuraProceso()
            End If
            Return pFormularios
        End Get
    End Property

    ''' <summary>
    ''' Loads the parent lazily; a failed Load sets the cache back to Nothing, so the next read
    ''' tries again instead of keeping a half-filled object.
    ''' </summary>
    Public ReadOnly Property Padre() As cCatalogProceso
        Get
            If pPadre Is Nothing AndAlso pPadreId <> "" Then
                pPadre = New cCatalogProceso(MiCom)
                If Not pPadre.Load(pPadreId) Then
                    pPadre = Nothing
                End If
            End If
            Return pPadre
        End Get
    End Property

    Public Property PadreId() As String
        Get
            Return pPadreId
        End Get
        Set(ByVal Value As String)
            ' Only a real change drops the cached parent; assigning the same id keeps it.
            If pPadreId <> Value Then
                pPadre = Nothing
            End If
            pPadreId = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the cached phase unless it is missing or a refresh is forced, and only re-resolves
    ''' when an initial phase id is set; an id not found in the phase collection yields Nothing.
    ''' </summary>
    Public ReadOnly Property FaseInicial(Optional ByVal ForzarRefresco As Boolean = False) As cCatalogProcesoFase
        Get
            ' With Or and And mixed, the parentheses matter: an empty FaseInicialId skips the
            ' lookup even when ForzarRefresco is True.
            If (ForzarRefresco Or pFaseInicial Is Nothing) And pFaseInicialId <> "" Then
                If Not MiProceso Is Nothing Then
                    If MiProceso.CatalogProceso.Fases.Contains(pFaseInicialId) Then
                        pFaseInicial = MiProceso.CatalogProceso.Fases()(pFaseInicialId)
                    Else
                        pFaseInicial = Nothing
                    End If
                Else
                    If Fases.Contains(pFaseInicialId) Then
                        pFaseInicial = Fases()(pFaseInicialId)
                    Else
                        pFaseInicial = Nothing
                    End If
                End If

            End If
            Return pFaseInicial
        End Get
    End Property

    Public Property FaseInicialId() As String
        Get
            Return pFaseInicialId
        End Get
        Set(ByVal Value As String)
            If pFaseInicialId <> Value Then
                pFaseInicial = Nothing
            End If
            pFaseInicialId = Value
        End Set
    End Property

    ''' <summary>
    ''' Typed as Object and converted with CBool, so values such as True, 1 or "True" are accepted,
    ''' and a value CBool cannot convert raises InvalidCastException.
    ''' </summary>
    Public Property Publico As Object
        Get
            Return pPublico
        End Get
        Set(value As Object)
            pPublico = CBool(value)
        End Set
    End Property

    Public Property Activo() As Boolean
        Get
            Return pActivo
        End Get
        Set(ByVal Value As Boolean)
            pActivo = Value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return pNombre
        End Get
        Set(ByVal Value As String)
            pNombre = Value
        End Set
    End Property

    Public Property TiempoCaducidad() As cALVAVEXTimeSpan
        Get
            Return pTiempoCaducidad
        End Get
        Set(value As cALVAVEXTimeSpan)
            ' Stores a new instance built from the given value rather than the caller's object, so
            ' later changes to the argument do not reach this process.
            pTiempoCaducidad = New cALVAVEXTimeSpan(value)
        End Set
    End Property


    Public ReadOnly Property Id() As String
        Get
            Return pId
        End Get
    End Property

    Public ReadOnly Property Fases(Optional ByVal ForzarRefresco As Boolean = False) As Collection
        Get
            If ForzarRefresco Or pFases Is Nothing Then
                Call CargarEstructuraProceso()
            End If
            Return pFases
        End Get
    End Property

    ''' <summary>
    ''' Has no refresh parameter: once loaded, paths only change through the create and delete
    ''' methods of this class.
    ''' </summary>
    Public ReadOnly Property Bifurcaciones() As Collection
        Get
            If pBifurcaciones Is Nothing Then
                Call CargarEstructuraProceso()
            End If
            Return pBifurcaciones
        End Get
    End Property


    Public ReadOnly Property ProcesoBotones(Optional ByVal ForzarRefresco As Boolean = False) As cCatalogProcesoBotones
        Get
            ' The buttons object is created with a reference back to this process, so it is built
            ' only after the process exists.
            If pProcesoBotonoes Is Nothing Or ForzarRefresco Then
                pProcesoBotonoes = New cCatalogProcesoBotones(Me)
            End If
            Return pProcesoBotonoes
        End Get
    End Property


    ''' <summary>
    ''' Highest Nivel among the phases, e.g. levels 1, 3 and 2 give 3; no phases, or only levels at
    ''' or below zero, give 0.
    ''' </summary>
    Public ReadOnly Property Niveles() As Integer
        Get
            If Fases Is Nothing Then Return 0
            Dim Max As Integer = 0
            For Each aFase As cCatalogProcesoFase In Fases
                If aFase.Nivel > Max Then
                    Max = aFase.Nivel
                End If
            Next
            Return Max
        End Get
    End Property

    ''' <summary>
    ''' Produces e.g. "WF12-Alta" plus a line break, followed by "Agenda=" and the agenda id only
    ''' when MiProceso is set.
    ''' </summary>
    Public ReadOnly Property TrazaParaDebug() As String
        Get
            Dim Sb As New System.Text.StringBuilder
            Sb.Append("WF" & Id & "-" & Nombre & vbCrLf)
            If MiProceso IsNot Nothing Then
                Sb.Append("Agenda=" & MiProceso.AgendaId)
            End If
            Return Sb.ToString
        End Get
    End Property


    ''' <summary>
    ''' Comma-separated phase IDs used as an IN list, e.g. phases 3, 7 and 12 give "3 7 12 ", which
    ''' after Trim and Replace becomes "3,7,12"; no phases give an empty string.
    ''' </summary>
    Public ReadOnly Property ListaIdsFases() As String
        Get
            Dim Sb As New System.Text.StringBuilder
            For Each aFase As cCatalogProcesoFase In Fases
                Sb.Append(aFase.ID & " ")
            Next
            Return Sb.ToString.Trim.Replace(" ", ",")
        End Get
    End Property

    ''' <summary>
    ''' A phase cannot be deleted while it is the initial phase or while any loaded path starts or
    ''' ends at it; a phase with no ID yet, i.e. never saved, can always be deleted, and Nothing
    ''' never can.
    ''' </summary>
    Public ReadOnly Property SePuedeBorrarFase(ByVal aFase As cCatalogProcesoFase) As Boolean
        Get
            If aFase Is Nothing Then Return False
            If IsNull(aFase.ID) Then Return True
            If FaseInicialId = aFase.ID Then Return False
            For Each aBif As cCatalogProcesoRespuesta In Bifurcaciones
                If aBif.CatalogFaseDestinoId = aFase.ID Or aBif.CatalogFaseOrigenId = aFase.ID Then Return False
            Next
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Any non-null path is reported as deletable, with or without an Id.
    ''' </summary>
    Public ReadOnly Property SePuedeBorrarBifurcacion(ByVal aBif As cCatalogProcesoRespuesta) As Boolean
        Get
            If aBif Is Nothing Then Return False
            If IsNull(aBif.Id) Then Return True
            Return True
        End Get
    End Property

    Public Const CONVERT As Integer = 10

#End Region

    ''' <summary>
    ''' Builds the diagram model: one diagram phase per phase, each listing the ids of its own
    ''' paths, while the process-level path list holds each path once even when several phases
    ''' return it. Any exception is logged and Nothing is returned.
    ''' </summary>
    Function GeneraEstructuraParaGrafico(ByVal FNameCont As String, ByVal CampoName As String) As cDiagramaWFProceso
        Try
            Dim R As New cDiagramaWFProceso
            R.fCont = FNameCont
            R.cCont = CampoName
            R.cpCont = Me.Id
            For Each aFase As cCatalogProcesoFase In Fases
                Dim Fase As cDiagramaWFFase = aFase.GeneraEstrucutraParaGrafico
                R.fases.Add(Fase)
                For Each aBif As cCatalogProcesoRespuesta In aFase.Bifurcaciones
                    Dim Bif As cDiagramaWFRespuesta = aBif.GeneraEstrucutraParaGrafico()
                    ' A path shared by two phases is added to R.respuestas only the first time it
                    ' is seen.
                    If R.RespuestaXId(aBif.Id) Is Nothing Then
                        R.respuestas.Add(Bif)
                    End If
                    If Not Fase.respuestas.Contains(aBif.Id) Then
                        Fase.respuestas.Add(Bif.id)
                    End If
                Next
            Next
            Return R
        Catch ex As Exception
            TrataError(ex, "GeneraEstrucutraParaGrafico")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates and saves a path leaving the given phase. The origin must be a known phase; an empty
    ''' or unknown destination is not an error, and the path is then saved without one.
    ''' </summary>
    Public Function CrearNuevaBifurcacion(ByVal IdFaseOrigen As String, ByVal IdFaseDEstino As String, ByRef MensajeError As String) As cCatalogProcesoRespuesta
        MensajeError = String.Empty
        Try
            If Not Fases.Contains(IdFaseOrigen) Then
                MensajeError = "¬La fase no existe"
                Return Nothing
            End If


            Dim aResp As cCatalogProcesoRespuesta
            aResp = New cCatalogProcesoRespuesta(Me)
            aResp.Texto = "¬Nombre camino"
            aResp.CatalogFaseOrigenId = IdFaseOrigen
            If cUtilCadena.IsNotNull(IdFaseDEstino) Then
                If Fases.Contains(IdFaseDEstino) Then
                    aResp.CatalogFaseDestinoId = IdFaseDEstino
                End If
            End If
            aResp.MiCatalogProceso = Me
            ' The path joins the cached collection only after Save succeeds; when Save fails the
            ' unsaved object is still returned, but it is not added to the collection.
            If aResp.Save Then
                pBifurcaciones.Add(aResp, aResp.Id)
            End If

            Return aResp
        Catch ex As Exception
            TrataError(ex)
            MensajeError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates and saves a phase; when an origin path id is given, that path must exist and is
    ''' repointed to end at the new phase. An empty origin id creates a phase with no incoming path.
    ''' </summary>
    Public Function CrearNuevaFase(ByVal IdBifurcacionOrigen As String, ByRef MensajeError As String) As cCatalogProcesoFase
        MensajeError = String.Empty
        Try
            Dim BifOrig As cCatalogProcesoRespuesta = Nothing
            If cUtilCadena.IsNotNull(IdBifurcacionOrigen) Then
                If Not Bifurcaciones.Contains(IdBifurcacionOrigen) Then
                    MensajeError = "¬El camino no existe"
                    Return Nothing
                End If
                BifOrig = Bifurcaciones(IdBifurcacionOrigen)
            End If

            Dim aFase As cCatalogProcesoFase
            aFase = New cCatalogProcesoFase(MiCom)
            aFase.Texto = "¬Nombre fase"
            aFase.CatalogProcesoId = Id
            aFase.MiCatalogProceso = Me
            aFase.CatalogFormularioDesignerReadOnly = False
            If BifOrig IsNot Nothing Then
                If BifOrig.CatalogFaseOrigen Is Nothing Then

                Else
                    ' The new phase sits one level below the phase the path leaves from, e.g.
                    ' origin Nivel 2 gives 3; without an origin phase the level keeps its default.
                    aFase.Nivel = BifOrig.CatalogFaseOrigen.Nivel + 1

                End If
            End If
            ' Without an origin path nothing above has loaded the collections yet.
            If pFases Is Nothing Then CargarEstructuraProceso()
            ' The phase needs its saved ID before it can be added to the collection or used as the
            ' path's destination, hence save first and link afterwards.
            If aFase.Save Then
                pFases.Add(aFase, aFase.ID)
                If BifOrig IsNot Nothing Then
                    BifOrig.CatalogFaseDestinoId = aFase.ID
                    ' The result of saving the path is not checked, so the phase stays created
                    ' even if the link fails to save.
                    BifOrig.Save()
                End If
                Return aFase
            Else
                Return Nothing
            End If

        Catch ex As Exception
            TrataError(ex)
            MensajeError = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Resolves the id against the loaded phases and reports a translated message through
    ''' MiCom.GetWord when it is unknown.
    ''' </summary>
    Public Function BorrarFase(ByVal IdFase As String, ByRef MensajeError As String) As Boolean
        If Not Fases.Contains(IdFase) Then
            MensajeError = MiCom.GetWord("¬La fase no existe")
            Return False
        End If
        Return BorrarFase(Fases()(IdFase), MensajeError)
    End Function

    ''' <summary>
    ''' Deletes the phase in storage first; only on success is it removed from the cache. Nothing
    ''' counts as already deleted and returns True.
    ''' </summary>
    Public Function BorrarFase(ByVal aFase As cCatalogProcesoFase, ByRef MensajeError As String) As Boolean
        If aFase Is Nothing Then Return True
        If Not aFase.Delete(MensajeError) Then
            Return False
        End If
        Fases.Remove(aFase.ID)

        ' Paths that touched the deleted phase get empty endpoints in memory only; no Save is
        ' called on them here.
        For Each aBif As cCatalogProcesoRespuesta In Bifurcaciones
            If aBif.CatalogFaseOrigenId = aFase.ID Then
                aBif.CatalogFaseOrigenId = String.Empty
            End If
            If aBif.CatalogFaseDestinoId = aFase.ID Then
                aBif.CatalogFaseDestinoId = String.Empty
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same lookup-then-delegate pattern as BorrarFase, keyed by path id.
    ''' </summary>
    Public Function BorrarBifurcacion(ByVal IdBifurcacion As String, ByRef MensajeError As String) As Boolean
        If Not Bifurcaciones.Contains(IdBifurcacion) Then
            MensajeError = MiCom.GetWord("¬El camino no existe")
            Return False
        End If
        Return BorrarBifurcacion(Bifurcaciones(IdBifurcacion), MensajeError)
    End Function

    ''' <summary>
    ''' The cache entry is removed only after the stored path was deleted, so a failed delete leaves
    ''' the collection unchanged.
    ''' </summary>
    Public Function BorrarBifurcacion(ByVal aBifurcacion As cCatalogProcesoRespuesta, ByRef MensajeError As String) As Boolean
        If aBifurcacion Is Nothing Then Return True
        If Not aBifurcacion.Delete(MensajeError) Then
            Return False
        End If
        Bifurcaciones.Remove(aBifurcacion.Id)
        Return True
    End Function

    ''' <summary>
    ''' Both ids must be loaded, the path in Bifurcaciones and the phase in Fases, before the
    ''' destination is changed.
    ''' </summary>
    Public Function ChangeDest(ByVal idBifurcacion As String, ByVal idFase As String, ByRef MensajeError As String) As Boolean
        If Not Bifurcaciones.Contains(idBifurcacion) Then
            MensajeError = MiCom.GetWord("¬El camino no existe")
            Return False
        End If
        If Not Fases.Contains(idFase) Then
            MensajeError = MiCom.GetWord("¬La fase no existe")
            Return False
        End If
        Return ChangeDest(Bifurcaciones(idBifurcacion), Fases()(idFase), MensajeError)
    End Function

    Public Function ChangeDest(ByVal aBifurcacion As cCatalogProcesoRespuesta, ByVal aFase As cCatalogProcesoFase, ByRef MensajeError As String) As Boolean
        ' A missing path or phase is treated as nothing to do and reports success without saving.
        If aBifurcacion Is Nothing Or aFase Is Nothing Then Return True
        aBifurcacion.CatalogFaseDestinoId = aFase.ID
        ' The in-memory destination is already changed before Save, and it stays changed even when
        ' Save fails.
        If aBifurcacion.Save Then
            Return True
        Else
            MensajeError = "¬Se ha producido un error al guardar los datos"
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads the process header row by numeric ID and fills the header fields; the cached phases,
    ''' paths, forms and data are not reset here. Returns False, after logging, when the row is
    ''' missing or any error occurs.
    ''' </summary>
    Public Function Load(ByVal Id As String) As Boolean
        Try
            ' The id is sent as CStr(CInt(Id)), so "007" queries ID 7 while pId keeps "007"; a
            ' non-numeric id throws and ends in the Catch, returning False.
            Dim SqlSel As cSelect_ = BaseDatos.Select_AllColumnsXId(MiCom.DataModel.WF_CATALOGPROCESO, -1, "ID", _
              CStr(CInt(Id)), eTipoDato.tpInt, -1, eTipoCodigo.tCDChistoria_22, DbgInfo("Load", Id))
            If SqlSel.EOF Then
                TrataError("¬No existe el proceso", "load:" & Id)
                Return False
            End If

            pId = Id
            pNombre = SqlSel.Campo("Nombre").ToString
            pActivo = SqlSel.CampoBool("Activo")
            pPublico = SqlSel.CampoBool("Publico")
            pFaseInicialId = SqlSel.Campo("Fase_Inicial").ToString
            pPadreId = SqlSel.Campo("Padre").ToString
            ' Optional columns: when absent from the row, CampoSiExiste yields an empty string
            ' instead of failing.
            TipoRol_Delegar = SqlSel.CampoSiExiste("Tipo_Rol_delegar", String.Empty).ToString
            pTiempoCaducidad = New cALVAVEXTimeSpan(SqlSel.CampoSiExiste("TiempoCaducidad", String.Empty).ToString)
            Return True
        Catch ex As Exception
            TrataError(ex, "load:" & Id)
            Return False
        End Try
    End Function


#Region "Cargas de datos"

    ''' <summary>
    ''' Loads the process data fields: a subquery finds the distinct form designer names tied to
    ''' this process's table, and the main query reads each field's type, control type, subtype and
    ''' table. Row failures are logged per field so one bad field does not stop the others.
    ''' </summary>
    Protected Function pCargarDatosDelProceso() As Boolean
        pDatosProceso = New Collection
        Dim Dts As DataTable
        Try
            'CREAMOS UN CURSOR AUXILIAR PARA EXTRACCIÓN
            'DE DATOS DE LA VARIABLE CAMPO DE LA TABLA
            'TABLA CATALOGFORMULARIODESIGNER
            Dim Qr As cQueryGen = NewQueryGen
            'LA INFORMACIÓN OBTENIDA DEL CURSOR VIRTUAL SERÁ DISTINTA SEGÚN SU CONTENIDO
            Qr.Distinct = True
            ' Subquery: designer names starting with "workflow" plus pId plus a dot, e.g.
            ' "workflow12.%", whose annex table is the process table.
            Qr.Columnas.Add(New cQueryGen.cExpCol("CATALOGFORMULARIODESIGNER"))
            Qr.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA
            Qr.WhereCondition.Booleancond = cQueryGen.eBooleanCond.bpAnd
            'CREAMOS UN FILTRO PARA OBTENER LOS QUE EMPIECEN POR
            'WORKFLOW + ID DEL PROCESO + .
            Qr.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpFuncion("LOWER", "CATALOGFORMULARIODESIGNER"), _
                                                                  cQueryGen.eTipoCond.EsParecidoA, _
                                                                  New cQueryGen.cExp("'workflow" & pId & ".%'")))
            'SOLO SELLECCIONARÁ DE LA TABLA ANEXA CUYO NOMBRE SEA WF_PROCESO_ + ID DEL PROCESO 
            Qr.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpFuncion("LOWER", "TABLAANEXA"), _
                                                               cQueryGen.eTipoCond.EsIgualA, _
                                                               New cQueryGen.cExp("'wf_proceso_" & pId & "'")))
            ' Also requires the original table name to be the process table, a filter the forms
            ' loader does not apply.
            Qr.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpFuncion("LOWER", "NBTABLAORIGINAL"), _
                                                                  cQueryGen.eTipoCond.EsIgualA, _
                                                                  New cQueryGen.cExp("'wf_proceso_" & pId & "'")))

            'AHORA CREAMOS EL CURSOR QUE EXTRAERA LA INFORMACIÓN DE LOS TIPOS DE DATOS
            Dim qrExtraccion As cQueryGen = NewQueryGen
            qrExtraccion.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNER
            qrExtraccion.AliasAs = "F"
            qrExtraccion.Columnas.Add(New cQueryGen.cExpCol("CAMPO", , "F"))
            qrExtraccion.Columnas.Add(New cQueryGen.cExpCol("TIPO", , "F"))
            ' Type columns come from a left join, so fields whose TIPO has no matching type row
            ' still appear with empty type data.
            qrExtraccion.Columnas.Add(New cQueryGen.cExpCol("CATALOGTIPOCONTROL", , "T"))
            qrExtraccion.Columnas.Add(New cQueryGen.cExpCol("SUBTIPO"))
            qrExtraccion.Columnas.Add(New cQueryGen.cExpCol("NBTABLA", , "T"))

            Dim jnTiposDatos As New cQueryGen.cJoin("T", MiCom.DataModel.CATALOGFORMULARIOTIPODATOS, cQueryGen.eTipoJoin.tJLeft)
            jnTiposDatos.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("T.ID=F.TIPO"))
            qrExtraccion.Joins.Add(jnTiposDatos)

            'AQUI ENTRA NUESTRO CURSOR VIRTUAL
            qrExtraccion.WhereCondition.Booleancond = cQueryGen.eBooleanCond.bpOr
            ' The top-level conditions are joined with OR: a field is read either because its form
            ' is one of the subquery's names, or because it passes the negated group built below.
            qrExtraccion.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("NOMBRE", , "F"), cQueryGen.eTipoCond.EstaEn, New cQueryGen.cExpSubselect(Qr)))
            ' In LIKE, "_" matches any single character, so '%__%' would match any name of two or
            ' more characters; turning "__" into "**" first lets '%**%' test for a literal double
            ' underscore.
            Dim tmp_replace As New cQueryGen.cExpFuncion("REPLACE")
            tmp_replace.ParametrosDeFuncion.Add(New cQueryGen.cExpCol("CAMPO", , "F"))
            tmp_replace.ParametrosDeFuncion.Add(New cQueryGen.cExp("'__'"))
            tmp_replace.ParametrosDeFuncion.Add(New cQueryGen.cExp("'**'"))
            Dim tmp_io As New cQueryGen.cCond(tmp_replace, cQueryGen.eTipoCond.EsParecidoA, New cQueryGen.cExp("'%**%'"))

            ' First character of CAMPO, compared with "_".
            Dim tmp_substring As New cQueryGen.cExpFuncion("SUBSTRING")
            tmp_substring.ParametrosDeFuncion.Add(New cQueryGen.cExpCol("CAMPO", , "F"))
            tmp_substring.ParametrosDeFuncion.Add(New cQueryGen.cExp(1))
            tmp_substring.ParametrosDeFuncion.Add(New cQueryGen.cExp(1))
            Dim tmp_subst_ As New cQueryGen.cCond(tmp_substring, cQueryGen.eTipoCond.EsDiferenteA, New cQueryGen.cExp("'_'"))
            Dim tmpexpin As New cQueryGen.cBooleanExp
            tmpexpin.Booleancond = cQueryGen.eBooleanCond.bpOr
            tmpexpin.Condiciones.Add(tmp_io)
            tmpexpin.Condiciones.Add(tmp_subst_)
            ' The group negates "contains __ OR does not start with _", so it holds only for names
            ' starting with one "_" and with no "__", e.g. "_total" passes while "total" and
            ' "_a__b" do not.
            Dim tmpexpinWho As New cQueryGen.cBooleanExp
            tmpexpinWho.Booleancond = cQueryGen.eBooleanCond.bpNot
            tmpexpinWho.Condiciones.Add(tmpexpin)
            qrExtraccion.WhereCondition.Condiciones.Add(tmpexpinWho)

            'LA INFORMACIÓN SALDRÁ ORDENADA POR CAMPO
            qrExtraccion.OrderBy = cQueryGen._Str2ListOfColumns("F.CAMPO")
            qrExtraccion.DbgTipo = eTipoCodigo.tCDChistoria_22
            qrExtraccion.DbgInfo = DbgInfo("pCargarDatosDelProceso", pId)
            Dim SqlSel As cSelect_ = qrExtraccion.Build_And_Execute_Select()
            Try
            While Not SqlSel.EOF
                ' Field names are lowercased before use, so fields that differ only in case are
                ' loaded once, first in F.CAMPO order.
                Dim a_CampoName As String = SqlSel.Campo("Campo").ToString.ToLower
                If Not pDatosProceso.Contains(a_CampoName) Then
                    Try
                        Dim Tipo As eTipoCampoformulario = _
                          cCatalogFormularioTipoDatos.str2eTipoCampoformulario(SqlSel.Campo("Tipo").ToString, _
                                                                            SqlSel.Campo("CatalogTipoControl").ToString)

                        Dim aSubtipo As String = SqlSel.Campo("Subtipo").ToString
                        Dim aNBTable As String = SqlSel.Campo("NBTabla").ToString
                        ' May return an entry already in the collection; the Contains check below
                        ' avoids adding it twice under the same name.
                        Dim newDato As cDatoProceso = CargaDatoDelProceso(a_CampoName, Tipo, aSubtipo, aNBTable)
                        If newDato IsNot Nothing Then
                            If Not pDatosProceso.Contains(newDato.Nombre) Then
                                pDatosProceso.Add(newDato, newDato.Nombre)
                            End If
                        End If
                    Catch ex As Exception
                        TrataError(ex, "pCargarDatosDelProceso." & a_CampoName)
                    End Try
                End If
                SqlSel.MoveNext()
            End While
            Finally
                ' Closes the cursor even when a row loop fails outside the per-field Try.
                SqlSel.Close()
            End Try
        Catch ex As Exception
            TrataError(ex, "pCargarDatosDelProceso")
        End Try
    End Function

    ''' <summary>
    ''' Returns the existing field with that name or builds the right field type for the given type
    ''' data and adds it to the collection. Returns Nothing when no field type fits or an error
    ''' occurs.
    ''' </summary>
    Protected Function CargaDatoDelProceso(ByVal NombreCampo As String, ByVal Tipo As eTipoCampoformulario, ByVal Subtipo As String, ByVal NBTabla As String) As cDatoProceso
        Try
            Dim newDato As cDatoProceso = Nothing
            'Comprobar que no exista ya en la coleccion
            If pDatosProceso.Contains(NombreCampo) Then
                'El objeto ya existe
                newDato = pDatosProceso(NombreCampo)
            Else
                'El objeto NO existe
                newDato = cDatoProceso.GetApropiateDatoProceso(MiCom, Tipo, Subtipo, NBTabla, Nothing)
                If newDato Is Nothing Then Return Nothing
                newDato.fColumnName = NombreCampo
            End If
            If Not (pDatosProceso.Contains(newDato.Nombre)) Then
                ' Adds through the DatosProceso property; since pDatosProceso is already set, this
                ' does not trigger a reload.
                DatosProceso.Add(newDato, newDato.Nombre)
            End If
            Return newDato
        Catch ex As Exception
            TrataError(ex, "CargaDatoFormulario")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the form designer names linked to this process, creating one empty form object per
    ''' distinct name; no form contents are read here.
    ''' </summary>
    Protected Function pCargarFormulariosDelProceso() As Boolean
        Try
            pFormularios = New Collection
            Dim a_Campo As String = String.Empty
            Dim Qr As cQueryGen = NewQueryGen
            'LA INFORMACIÓN OBTENIDA DEL CURSOR VIRTUAL SERÁ DISTINTA SEGÚN SU CONTENIDO
            Qr.Columnas = cQueryGen._Str2ListOfColumns("CATALOGFORMULARIODESIGNER")
            Qr.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA
            Qr.WhereCondition.Booleancond = cQueryGen.eBooleanCond.bpAnd
            'CREAMOS UN FILTRO PARA OBTENER LOS QUE EMPIECEN POR
            'WORKFLOW + ID DEL PROCESO + .
            Qr.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpFuncion("LOWER", "CATALOGFORMULARIODESIGNER"), _
                                                                  cQueryGen.eTipoCond.EsParecidoA, _
                                                                  "'workflow" & pId & ".%'"))
            'SOLO SELLECCIONARÁ DE LA TABLA ANEXA CUYO NOMBRE SEA WF_PROCESO_ + ID DEL PROCESO 
            Qr.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpFuncion("LOWER", "TABLAANEXA"), _
                                                               cQueryGen.eTipoCond.EsIgualA, _
                                                               "'wf_proceso_" & pId & "'"))

            Qr.DbgTipo = eTipoCodigo.tCDChistoria_22
            Qr.DbgInfo = DbgInfo("pCargarFormulariosDelProceso", pId)
            Dim SqlSel As cSelect_ = Qr.Build_And_Execute_Select()
            ' No matching forms is a valid result: the empty collection is kept and True is
            ' returned.
            If SqlSel.EOF Then
                SqlSel.Close()
                Return True
            End If
            While Not SqlSel.EOF
                a_Campo = SqlSel.Campo("CatalogFormularioDesigner").ToString
                If Not pFormularios.Contains(a_Campo) Then
                    Dim newItem As cCatalogFormulario_Proceso = Nothing
                    newItem = New cCatalogFormulario_Proceso(MiCom)
                    newItem.MiCatalogProceso = Me
                    newItem.Nombre = a_Campo
                    ' Each form starts in its empty load state with only its name and owning
                    ' process set.
                    newItem.EstadoDecarga = cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase1_Vacio
                    pFormularios.Add(newItem, a_Campo)
                End If
                SqlSel.MoveNext()
            End While
            SqlSel.Close()
            Return True
        Catch ex As Exception
            TrataError(ex, "pCargarFormulariosDelProceso")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads whatever parts are missing: data fields only when not yet loaded, forms on every call,
    ''' phases and paths only when not yet loaded.
    ''' </summary>
    Protected Function CargarEstructuraProceso() As Boolean
        Try
            If pDatosProceso Is Nothing Then
                pCargarDatosDelProceso()
            End If
            ' Without a running process the forms collection is reset to empty rather than
            ' queried.
            If MiProceso Is Nothing Then
                pFormularios = New Collection
            Else
                pCargarFormulariosDelProceso()
            End If
            ' Phases must be set before paths: the path query reads ListaIdsFases, which goes
            ' through Fases and would otherwise start this load again.
            If pFases Is Nothing Then pFases = cCatalogProcesoFase.FasesXProceso(MiCom, Me)
            If pBifurcaciones Is Nothing Then Call pCargarTodasLasBifurcaciones()
            Return True
        Catch ex As Exception
            TrataError(ex, "CargarEstructuraFormularios")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the paths whose origin and destination phases are both in this process, ordered by
    ''' ORDEN, keyed by Id with duplicates skipped.
    ''' </summary>
    Protected Function pCargarTodasLasBifurcaciones() As Boolean
        Try
            pBifurcaciones = New Collection
            Dim qry As cQueryGen = NewQueryGen
            Dim ListaIdsFases As String = Me.ListaIdsFases
            ' With no phases there is no IN list to build, so the empty collection is kept and
            ' True is returned.
            If IsNull(ListaIdsFases) Then Return True
            qry.Table = MiCom.DataModel.WF_CATALOGRESPUESTA
            qry.WhereCondition.Booleancond = cQueryGen.eBooleanCond.bpAnd
            qry.WhereCondition.Condiciones.Add(New cCond("CATALOG_FASE_ORIGEN", cQueryGen.eTipoCond.EstaEn, ListaIdsFases))
            qry.WhereCondition.Condiciones.Add(New cCond("CATALOG_FASE_DESTINO", cQueryGen.eTipoCond.EstaEn, ListaIdsFases))
            qry.OrderBy.Add(New cExpCol("ORDEN"))
            qry.DbgTipo = eTipoCodigo.tCDChistoria_22
            qry.DbgInfo = DbgInfo("RespuestasXProceso", "CatalogProceso=" & Id)
            Dim SqlSel As cSelect_ = qry.Build_And_Execute_Select
            While Not SqlSel.EOF
                Dim anItem As cCatalogProcesoRespuesta = New cCatalogProcesoRespuesta(Me)
                ' Rows that fail to load into a path object are skipped silently.
                Dim Cargado = anItem.LoadBySel(SqlSel)
                If Cargado Then
                    If Not pBifurcaciones.Contains(anItem.Id) Then
                        anItem.MiCatalogProceso = Me
                        pBifurcaciones.Add(anItem, anItem.Id)
                    End If
                End If
                SqlSel.MoveNext()
            End While
            SqlSel.Close()

            Return True
        Catch ex As Exception
            TrataError(ex, "pCargarTodasLasBifurcaciones")
            Return False
        End Try
    End Function



#End Region

End Class
