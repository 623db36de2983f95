' Holds the per-session state of one web user and is the hub the rest of the program asks for
' configuration, visibility flags, the current employee, translations, repositories, formats and
' login mode. Most members are lazy caches: a Nothing field is filled from the database on first
' read, and ResetearOpciones (per user) or ResetearAplicacion (application data) set fields back
' to Nothing so the next read reloads them. Configuration is first loaded with common values, then
' topped up per DNI once an employee is set, so changing the user changes what Habilitado and
' Get_ConfigValue2 return.
Imports _Comunes
Imports _Comunes.Utilidades

Imports System.Collections.ObjectModel
Imports System.Collections.Specialized


<Serializable()> Partial Public Class cComunArea
    Inherits cClaseBase
    Private Const ModuleName As String = "cComunArea"
    ''' <summary>
    ''' Client IP of the connection, set from outside through IPConexion; unlike the two fields
    ''' below it is serialized with the object.
    ''' </summary>
    Protected pIPConexion As String = Nothing
    ''' <summary>
    ''' Not serialized: after deserialization it is Nothing again, so IPServer computes it anew on
    ''' its next read.
    ''' </summary>
    <NonSerialized()> Protected pIPServer As String = Nothing
    ''' <summary>
    ''' Not serialized, so a deserialized instance starts with no page errors flagged.
    ''' </summary>
    <NonSerialized()> Protected pErroresEnPagina As Boolean = False


    Protected pAppKey As String = Nothing
    ''' <summary>
    ''' Write-once: MiToken only assigns it while it is still Nothing.
    ''' </summary>
    Protected pToken As String = Nothing
    ''' <summary>
    ''' Backing field of PEmpleado; Nothing means no user is loaded, which ConUsuario, MiPersonalId
    ''' and the other Mi readers report as False, 0 or Nothing.
    ''' </summary>
    Private pEmpleado_ As cEmpleado = Nothing
    ''' <summary>
    ''' Lazy caches: each stays Nothing until its property first builds it, and ResetearOpciones
    ''' clears all of them so they reload for the next user.
    ''' </summary>
    Protected pVisibilidades As cSysVisibilidadesWeb = Nothing
    Protected pConfiguracion As cSysConfiguracionWeb = Nothing
    Protected pOrganigramaAreas As cOrganigramaAreas = Nothing
    Protected pOrganigramaEmpleados As cOrganigramaEmpleados = Nothing
    Protected pOrganigramaTipoDocumento As cOrganigramaTipoDocumento = Nothing
    ''' <summary>
    ''' Repository cache filled by pCargarRepositorios; Nothing means not loaded yet, while an empty
    ''' Collection means loaded with no repositories.
    ''' </summary>
    Protected pRepositorios As Collection = Nothing
    Protected pDefProcesoAcciones As cCatalogProcesoBotones = Nothing
    Public Browser As String = String.Empty
    Public BrowserVersion As String = String.Empty
    ''' <summary>
    ''' Language picked on the login screen, stored upper-cased and trimmed by
    ''' IdiomaPantallaDeLogin; pAuxCargarIdioma only keeps it when neither an employee nor a
    ''' developer object is present.
    ''' </summary>
    Protected pLoginIdioma As String = String.Empty

    ''' <summary>
    ''' MostarPantallaDeLogin takes its own parameter with this name, which shadows the field inside
    ''' that method.
    ''' </summary>
    Public LugarAccesoVariable As Boolean = False

    ''' <summary>
    ''' Main connection wrapper; every helper built with Me or BaseDatos works on this same object.
    ''' </summary>
    Protected pBaseDatos As cbasedatos
    ''' <summary>
    ''' Extra connections by id, served by AdicionalDataBase; ResetearAplicacion replaces it with a
    ''' fresh instance.
    ''' </summary>
    Protected pConexionesBaseDeDatos As cAdicionalDataBases = Nothing


    ''' <summary>
    ''' Earliest time Reabrir may record activity again; MinValue lets the first successful reopen
    ''' record it at once.
    ''' </summary>
    Protected pLastReabrir As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Raw parameter text searched by TieneParametro; Init_ assigns it.
    ''' </summary>
    Public CadenaParametros As String = String.Empty

    ''' <summary>
    ''' Per-user values that ResetearOpciones clears together with the caches above.
    ''' </summary>
    Public ConEmpleadosDependientes As Boolean
    Public DelegadoDe As String
    Public StaffDe As String
    Public RespTecnicoProductos As String
    Public RespComercialProductos As String
    Public DiasPendientes As String

    Public SessionAppPath As String = String.Empty
    Public AdicionalSessionId As String = String.Empty
    Public ModoTrabajo As eModoTrabajoUsuario = eModoTrabajoUsuario.ModoUsuario
    Public Css As String = String.Empty
    Public ResaltarBloques As Boolean = False
    ''' <summary>
    ''' Schema caches: MiEsquemaXML discards a failed load, MiEsquemaXMLDev is only built while a
    ''' developer is active.
    ''' </summary>
    Protected pEsquemaXML As cSys_EsquemaXML = Nothing
    Protected pEsquemaXMLDev As cSys_EsquemaXMLDev = Nothing
    Protected pDataModel As cDataModel = Nothing
    ''' <summary>
    ''' Cached frame policy for NoIncluirEnIframe; empty means not read yet.
    ''' </summary>
    Protected pIncluirEnIframe As String = Nothing

    Public Sub New(ByRef BD As cbasedatos)
        ' Must be assigned before the Habilitado reads below: reading a flag loads the
        ' configuration, and the BaseDatos property returns this field.
        pBaseDatos = BD
        ' No employee exists yet, so MiDNI is 0 and these three flags come from the common
        ' configuration, not from any user's.
        BaseDatos.ClearPoolOnClose = Me.Habilitado("CONFIG_BBDD_CLEARPOOL")
        pBaseDatos.TratamientoDeFicherosAntiguo = Me.Habilitado("CONFIG_FILE_MODO_PLAN3")

        BaseDatos.IsolationLevelNoLock = Me.Habilitado("CONFIG_ISOLATION_LEVEL_NOLOCK")
        ' A new set per instance; ResetearAplicacion is the only other place that replaces it.
        pConexionesBaseDeDatos = New cAdicionalDataBases(Me)
    End Sub

    ''' <summary>
    ''' Only stores the parameter string; TieneParametro reads it afterwards.
    ''' </summary>
    Public Sub Init_(ByRef pcComArea As cComunArea, pCadenaParametros As String)
        Try
            CadenaParametros = pCadenaParametros

        Catch ex As Exception
            TrataError(ex, "Init")
        End Try
    End Sub

    ''' <summary>
    ''' Clears every per-user cache so the next reads reload for whoever is loaded next; the
    ''' MiPersonalId setter calls it before loading a new employee. The database settings,
    ''' additional connections and the empleados-dependientes caches are left alone, the latter
    ''' being keyed by MiPersonalId anyway.
    ''' </summary>
    Public Sub ResetearOpciones()
        PEmpleado = Nothing

        pVisibilidades = Nothing
        pConfiguracion = Nothing
        pOrganigramaAreas = Nothing
        pOrganigramaEmpleados = Nothing
        pOrganigramaTipoDocumento = Nothing
        pRepositorios = Nothing
        pDefProcesoAcciones = Nothing
        _MiMenuFacil = Nothing
        ConEmpleadosDependientes = False
        DelegadoDe = Nothing
        StaffDe = Nothing
        RespTecnicoProductos = Nothing
        RespComercialProductos = Nothing
        DiasPendientes = Nothing
        ' A new empty cache, so RecuperarValorOpciones goes back to the database for every key
        ' after a reset.
        CacheOpciones = New Collection
        aActividadesDisponibles = String.Empty
        Config = Nothing
        MiLogger = Nothing
        pMisOpciones = Nothing
        _misAvisos = Nothing
        MiIdioma = Nothing
        MisIconos = Nothing
        MiCredencialControl = Nothing
        ' The superuser flag is per user; AsignarPermisos sets it again from the permissions row.
        pSUPERADMINISTRADOR = False
    End Sub

    ''' <summary>
    ''' Searches for "-" plus the name anywhere in CadenaParametros, both lower-cased; Posicion
    ''' receives the 1-based position or 0. Example: CadenaParametros "-Modo -DEBUG" and Paramento
    ''' "debug" give Posicion 7 and True. Any occurrence counts, so "deb" also finds "-debug".
    ''' </summary>
    Public Function TieneParametro(ByVal Paramento As String _
                                   , Optional ByRef Posicion As Integer = 0) As Boolean
        Try
            Posicion = InStr(1, LCase(CadenaParametros), "-" & LCase(Paramento), CompareMethod.Binary)
            Return Posicion <> 0
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' After the first non-Nothing assignment, later sets are ignored for the life of the instance.
    ''' </summary>
    Public Property MiToken() As String
        Get
            Return pToken
        End Get
        Set(ByVal value As String)
            If pToken Is Nothing Then pToken = value
        End Set
    End Property


    Public ReadOnly Property BaseDatos() As _Comunes.cbasedatos
        Get
            Return pBaseDatos
        End Get
    End Property

    Public Function AdicionalDataBase(ByVal id As String) As _Comunes.cbasedatos
        Return pConexionesBaseDeDatos.BDGet(id)
    End Function
    Protected pCatalogAgenda As cCatalogAgenda = Nothing

    ''' <summary>
    ''' Built once per instance on first read; neither reset method clears it.
    ''' </summary>
    Public ReadOnly Property CatalogAgenda As cCatalogAgenda
        Get
            If pCatalogAgenda Is Nothing Then
                pCatalogAgenda = New cCatalogAgenda(Me)
            End If

            Return pCatalogAgenda
        End Get
    End Property


    ''' <summary>
    ''' Computed once; because GetServerIP returns text instead of throwing, an empty result or an
    ''' error text is cached too and not recomputed.
    ''' </summary>
    Public ReadOnly Property IPServer() As String
        Get
            If pIPServer Is Nothing Then pIPServer = GetServerIP()
            Return pIPServer

        End Get
    End Property
    ''' <summary>
    ''' Resolves the host's own name and returns the first IPv4 address in the resolver's list,
    ''' skipping IPv6 entries. No IPv4 address gives empty text, and a resolver failure gives
    ''' "Exception[message]", so callers always receive a string.
    ''' </summary>
    Protected Shared Function GetServerIP() As String
        'http://forums.codeguru.com/showthread.php?366473-read-IP-address-programmatically-in-C#

        Try
            Dim ipEntry As System.Net.IPHostEntry
            Dim addr As System.Net.IPAddress()
            Dim strHostName As String = System.Net.Dns.GetHostName()
            ipEntry = System.Net.Dns.GetHostEntry(strHostName)
            addr = ipEntry.AddressList

            Dim ipTemp As System.Net.IPAddress
            For Each ipTemp In addr

                'lee la dirección interna
                If ipTemp.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                    Return ipTemp.ToString()
                End If
            Next
            Return String.Empty
        Catch ex As Exception
            Return "Exception[" & ex.Message & "]"
        End Try


    End Function

    ''' <summary>
    ''' Log source tag: server IP, session id and LoginID joined by "|"; the IP part may be an error
    ''' text from GetServerIP.
    ''' </summary>
    Public ReadOnly Property LogNbPc
        Get
            Return IPServer & "|" & MiSesionId & "|" & LoginID
        End Get
    End Property

    ''' <summary>
    ''' With CONFIG_FILE_RUTA_TMP_FILES enabled its value is returned as stored, without checking
    ''' the folder or adding a trailing backslash; otherwise the TmpFiles folder under
    ''' SessionAppPath, e.g. "C:\Web" gives "C:\Web\TmpFiles\". GetPhysycalTmpPath is the variant
    ''' that checks the folder exists.
    ''' </summary>
    Public ReadOnly Property RutaFicherosTemporales() As String
        Get
            If Me.Habilitado("CONFIG_FILE_RUTA_TMP_FILES") Then
                Return Get_ConfigValue2("CONFIG_FILE_RUTA_TMP_FILES")
            Else
                Return SessionAppPath & IIf(SessionAppPath.EndsWith("\"), "", "\") & "TmpFiles\"
            End If

        End Get
    End Property


    Public ReadOnly Property AlmacenamientoEnDIR() As Boolean
        Get
            ' Only RUTADIR and RUTADIRV2 mean directory storage; any other value, empty included,
            ' gives False.
            Return Get_ConfigValue2("CONFIG_FILE_STORAGE") = "RUTADIR" Or Get_ConfigValue2("CONFIG_FILE_STORAGE") = "RUTADIRV2"
        End Get
    End Property

    Public ReadOnly Property ComprobarDatosArchivo As Boolean
        Get
            ' File data checks apply only when the marker flag is on and files are not stored in
            ' directories.
            Return Me.Habilitado("CONFIG_SELECTOR_ARCHIVOS_MARCA_ERROR") And (Not AlmacenamientoEnDIR)
        End Get
    End Property

    'Con este código se hace genuino el autoacceso.
    Public ReadOnly Property DesarrolloActivo() As Boolean
        Get
            ' True whenever a developer object is assigned, whether or not an employee is loaded;
            ' MiEmpleadoObject falls back to it only when there is no employee.
            Return pDesarrollador IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property ModoMensajeErrorAvanzado() As Boolean
        Get

            ' Detailed error text goes to developers, or to everyone while
            ' CONFIG_MENSAJE_ERROR_USUARIO is disabled; enabling that flag switches users to the
            ' generic text of MensajeErrorUsuario.
            Return DesarrolloActivo Or (Not Me.Habilitado("CONFIG_MENSAJE_ERROR_USUARIO"))
        End Get
    End Property

    Public ReadOnly Property MensajeErrorUsuario() As String
        Get

            ' Configured text, or the built-in Spanish default when the key is empty, passed
            ' through GetWord so it can be translated.
            Return Me.GetWord(Me.Get_ConfigValue2String("CONFIG_MENSAJE_ERROR_USUARIO", " ¬Se ha producido un error interno. Por favor contacte con soporte y facilite el código aquí indicado"))
        End Get
    End Property
    Public ReadOnly Property MensajeErrorUsuarioSQL() As String
        Get

            ' Same scheme as MensajeErrorUsuario, under its own key, for database access errors.
            Return Me.GetWord(Me.Get_ConfigValue2String("CONFIG_MENSAJE_ERROR_USUARIO_SQL", " ¬Se ha producido un error en el acceso a la información. Por favor contacte con soporte y facilite el código aquí indicado"))
        End Get
    End Property

    Public ReadOnly Property DesarrolloVisible() As Boolean
        Get
            ' Needs both a developer and that developer's visibility switch; AndAlso avoids
            ' reading the switch when there is no developer.
            Return (pDesarrollador IsNot Nothing AndAlso pDesarrollador.HerramientasDeDesarrolloVisibles)
        End Get
    End Property


    Public ReadOnly Property ConUsuario() As Boolean
        Get
            ' Only a real employee counts; a developer alone gives False, which
            ' pCargarRepositorios relies on to skip the project repositories.
            Return PEmpleado IsNot Nothing

        End Get
    End Property
    Protected pLicencia As cLicInfo
    Public ReadOnly Property Licencia As cLicInfo
        Get
            Return pLicencia

        End Get
    End Property

    Public Function ComprobarValidezDeLicencia(ByRef Mensaje As String) As Boolean
        Return True
    End Function


    Public Function MostrarPaginaDeLicencia() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Uses the configured folder only if it exists, normalised to end in one backslash; a missing
    ''' folder or a disabled flag falls back to SessionAppPath plus "TmpFiles\". Example: an
    ''' existing configured "D:\tmp" gives "D:\tmp\".
    ''' </summary>
    Public Function GetPhysycalTmpPath() As String
        If Me.Habilitado("CONFIG_FILE_RUTA_TMP_FILES") Then
            Dim tmpPath As String = Get_ConfigValue2("CONFIG_FILE_RUTA_TMP_FILES")
            Dim tmpdir As New System.IO.DirectoryInfo(tmpPath)
            If tmpdir.Exists Then
                Return tmpdir.FullName & IIf(tmpdir.FullName.EndsWith("\"), "", "\")
            End If
        End If
        Return SessionAppPath & IIf(SessionAppPath.EndsWith("\"), "", "\") & "TmpFiles\"

    End Function
    Public Function CrearRutaTmpFile() As String
        ' Only builds a unique path, folder plus a new GUID with no extension; nothing is created
        ' on disk here.
        Return GetPhysycalTmpPath() & Guid.NewGuid().ToString()
    End Function


    Public ReadOnly Property Dummy() As String
        Get
            Return "x"
        End Get

    End Property
    Public Property AppKey() As String
        Get
            Return pAppKey
        End Get
        Set(ByVal value As String)
            pAppKey = value
        End Set
    End Property


    ''' <summary>
    ''' Set by AsignarPermisos from the SuperUsuario column and cleared by ResetearOpciones.
    ''' </summary>
    Protected pSUPERADMINISTRADOR As Boolean
    Public Property SUPERADMINISTRADOR() As Boolean
        Get
            Return pSUPERADMINISTRADOR
        End Get
        Set(ByVal value As Boolean)
            pSUPERADMINISTRADOR = value
        End Set
    End Property
    ''' <summary>
    ''' Reads the loaded employee's DNI through Val, so leading digits are kept ("123X" gives 123)
    ''' and text without them gives 0; no employee also gives 0.
    ''' </summary>
    Public Property MiPersonalId() As Integer
        Get
            If PEmpleado Is Nothing Then
                Return 0
            Else
                Return Val(PEmpleado.DNI)
            End If
        End Get
        Set(ByVal value As Integer)
            ' Only a different value triggers work: all per-user caches are dropped, then the
            ' employee is loaded by DNI. If that load fails PEmpleado ends as Nothing, so
            ' ConUsuario becomes False and this property reads 0 again.
            If Not (MiPersonalId = value) Then
                ResetearOpciones()
                PEmpleado = New cEmpleado(Me)
                If Not PEmpleado.LoadXDNI(value) Then PEmpleado = Nothing

            End If
        End Set
    End Property
    ''' <summary>
    ''' Alias of MiPersonalId; setting it runs the same reset-and-load.
    ''' </summary>
    Public Property MiDNI() As Integer
        Get
            Return MiPersonalId
        End Get
        Set(ByVal value As Integer)
            MiPersonalId = value
        End Set
    End Property
    ''' <summary>
    ''' Setting reloads the employee by contract only when none is loaded or the contract differs;
    ''' unlike MiPersonalId it does not call ResetearOpciones, so per-user caches survive the
    ''' switch.
    ''' </summary>
    Public Property MiContratoId() As Integer
        Get
            If PEmpleado Is Nothing Then
                Return 0
            Else
                Return PEmpleado.IDContrato
            End If
        End Get

        Set(ByVal value As Integer)
            If PEmpleado Is Nothing Then
                pCaragarEmpleadoXcontrato(value)
            Else
                If PEmpleado.IDContrato <> value Then
                    pCaragarEmpleadoXcontrato(value)
                Else
                    'Ya coinciden estaban bien.
                End If
            End If
        End Set

    End Property

    ''' <summary>
    ''' Integer contract ids arrive here converted to String; a failed load leaves PEmpleado as
    ''' Nothing.
    ''' </summary>
    Protected Sub pCaragarEmpleadoXcontrato(ByVal aIdContrato As String)
        PEmpleado = New cEmpleado(Me)
        If Not PEmpleado.LoadXContrato(aIdContrato) Then PEmpleado = Nothing
    End Sub
    Public ReadOnly Property MiNombre() As String
        Get
            If PEmpleado Is Nothing Then
                Return Nothing
            Else
                Return PEmpleado.NombreCompleto
            End If
        End Get

    End Property


    ''' <summary>
    ''' Nothing without an employee; unlike MiEmpleadoObject, these Mi readers never fall back to
    ''' the developer object.
    ''' </summary>
    Public ReadOnly Property MiAreaId() As String
        Get
            If PEmpleado Is Nothing Then
                Return Nothing
            Else
                Return PEmpleado.IDArea
            End If

        End Get

    End Property

    Public Property IPConexion() As String
        Get
            Return pIPConexion
        End Get
        Set(ByVal value As String)
            pIPConexion = value
        End Set
    End Property


    Protected pSessionID As String = String.Empty
    ''' <summary>
    ''' Login identifier used by LogNbPc and OutFechaHora.
    ''' </summary>
    Public LoginID As String = String.Empty
    Public Property MiSesionId() As String
        Get
            Return pSessionID
        End Get
        Set(ByVal value As String)
            pSessionID = value
        End Set
    End Property


    Public ReadOnly Property MiPuestoId() As Integer
        Get
            If PEmpleado Is Nothing Then
                Return 0
            Else
                Return PEmpleado.IdPuesto
            End If

        End Get
    End Property

    ''' <summary>
    ''' Prefers the real employee; only when none is loaded and a developer is active does it return
    ''' the developer. FormatoFecha, Cultura and the time-zone members read members of this result
    ''' directly, so they need one of the two to be present.
    ''' </summary>
    Public ReadOnly Property MiEmpleadoObject() As cEmpleado
        Get
            If DesarrolloActivo And PEmpleado Is Nothing Then
                Return pDesarrollador
            Else
                Return PEmpleado
            End If
        End Get
    End Property

    ''' <summary>
    ''' Assigning here replaces the employee without the cache reset that the MiPersonalId setter
    ''' performs.
    ''' </summary>
    Public Property PEmpleado() As cEmpleado
        Get
            Return pEmpleado_
        End Get
        Set(ByVal value As cEmpleado)
            pEmpleado_ = value
        End Set
    End Property
    ''' <summary>
    ''' Public field: assigning it directly skips the repository reload that MiDesarrollador
    ''' performs.
    ''' </summary>
    Public pDesarrollador As cDesarrollador = Nothing
    Public Property MiDesarrollador() As cDesarrollador
        Get
            Dim val As Boolean = DesarrolloActivo And PEmpleado Is Nothing
            Return pDesarrollador
        End Get
        Set(ByVal value As cDesarrollador)
            pDesarrollador = value
            ' Dropping the cache and reading RepositoriosTodos straight away merges the
            ' development repositories in at once, rather than on some later read.
            pRepositorios = Nothing
            Dim ignore = RepositoriosTodos
        End Set
    End Property

    Public ReadOnly Property OrganigramaAreas(Optional ByVal ForzarRefresco As Boolean = False) As cOrganigramaAreas
        Get
            ' Built on first read or whenever ForzarRefresco is True; ResetearOpciones and
            ' ResetearAplicacion both clear it.
            If pOrganigramaAreas Is Nothing Or ForzarRefresco Then pOrganigramaAreas = New cOrganigramaAreas(Me)
            Return pOrganigramaAreas
        End Get
    End Property
    Public ReadOnly Property OrganigramaEmpleados(Optional ByVal ForzarRefresco As Boolean = False) As cOrganigramaEmpleados
        Get
            If pOrganigramaEmpleados Is Nothing Or ForzarRefresco Then pOrganigramaEmpleados = New cOrganigramaEmpleados(Me)
            Return pOrganigramaEmpleados
        End Get
    End Property

    Public ReadOnly Property OrganigramaTipoDocumento(Optional ByVal ForzarRefresco As Boolean = False) As cOrganigramaTipoDocumento
        Get
            ' Unlike the other organigrams it is built from the database object and loads every
            ' document type at once. When that load fails this read returns Nothing while the
            ' field keeps the new instance, so a later read without ForzarRefresco returns that
            ' instance.
            If pOrganigramaTipoDocumento Is Nothing Or ForzarRefresco Then
                pOrganigramaTipoDocumento = New cOrganigramaTipoDocumento(Me.BaseDatos)
                If Not pOrganigramaTipoDocumento.CargarTodosLosTiposDeDocumento(False) Then
                    Return Nothing

                End If
            End If
            Return pOrganigramaTipoDocumento
        End Get
    End Property

    Public ReadOnly Property RepositoriosTodos() As Collection
        Get
            ' Without visibility of PAGINA_REPOSITORIO a new empty Collection is returned and the
            ' cache is left untouched; otherwise the cache is loaded once by pCargarRepositorios,
            ' which never leaves it Nothing.
            If Not Me.EsVisible("PAGINA_REPOSITORIO") Then Return New Collection

            If pRepositorios Is Nothing Then
                pCargarRepositorios()
            End If
            Return pRepositorios

        End Get
    End Property

    Public ReadOnly Property RepositoriosDeDesarrollo() As Collection
        Get
            ' Top-level development repositories only, keyed by Id; children inside
            ' RepositoriosHijos are not flattened. A new Collection on every read, so changes to
            ' it do not reach the cache.
            Dim col As Collection = New Collection
            Dim rep As cRepositorio
            For Each rep In Me.RepositoriosTodos
                If rep.Desarrollo Then col.Add(rep, rep.Id)
            Next
            Return col
        End Get
    End Property

    Public ReadOnly Property RepositoriosDelProyecto() As Collection
        Get
            ' Complement of RepositoriosDeDesarrollo over the same top-level list; also the
            ' default scope of RepositorioXTipo and the source of MiMenuFacil.
            Dim col As Collection = New Collection
            Dim rep As cRepositorio
            For Each rep In Me.RepositoriosTodos
                If Not rep.Desarrollo Then col.Add(rep, rep.Id)
            Next
            Return col
        End Get
    End Property
    ''' <summary>
    ''' Drops application-wide caches and replaces the additional connections, then reloads the
    ''' repositories at once. The employee and per-user caches such as translations and options are
    ''' kept; Config cleared here is the cConfiguracion field, not pConfiguracion.
    ''' </summary>
    Public Sub ResetearAplicacion()
        pRepositorios = Nothing
        pOrganigramaAreas = Nothing
        pOrganigramaEmpleados = Nothing
        pOrganigramaTipoDocumento = Nothing
        pDefProcesoAcciones = Nothing
        pConexionesBaseDeDatos = New cAdicionalDataBases(Me)
        Config = Nothing
        MisIconos = Nothing
        _MiMenuFacil = Nothing
        pCargarRepositorios()
    End Sub

    ''' <summary>
    ''' Project repositories come from the database only while an employee is loaded. With an active
    ''' developer the development list becomes the base and project ones are appended unless their
    ''' Id is already a key, so on a duplicate id the development entry wins. Example: project {A,B}
    ''' and development {B,C} give {B (development), C, A}. Ends with at least an empty Collection.
    ''' </summary>
    Private Sub pCargarRepositorios()
        If ConUsuario Then
            Dim pUsarEsquemaXML As String = Me.Get_ConfigValue2String("CONFIG_FORM_USAR_ESQUEMA_XML", "1")

            pRepositorios = cRepositorio.TodosLosRepositoriosXBBDD(Me, True, True)


        End If
        If Me.DesarrolloActivo Then
            Dim repTodos As Collection = cRepositorio.RepositoriosDeDesarrollo(Me)
            Dim r As cRepositorio
            If pRepositorios IsNot Nothing Then
                For Each r In pRepositorios
                    If Not repTodos.Contains(r.Id) Then repTodos.Add(r, r.Id)
                Next
            End If
            pRepositorios = repTodos
        End If
        If pRepositorios Is Nothing Then pRepositorios = New Collection
    End Sub


    ''' <summary>
    ''' Depth-first search: each repository is tested before its children and the first match in
    ''' collection order wins. The default scope is RepositoriosDelProyecto, so development
    ''' repositories are searched only when passed in. No match anywhere gives Nothing.
    ''' </summary>
    Public Function RepositorioXTipo(ByVal TipoR As cRepositorio.eTipo, Optional ByVal repositorios As Collection = Nothing) As cRepositorio
        If repositorios Is Nothing Then repositorios = Me.RepositoriosDelProyecto
        Dim repositorio As cRepositorio

        For Each repositorio In repositorios
            If repositorio.Tipo = TipoR Then
                Return repositorio
            Else
                If repositorio.RepositoriosHijos.Count > 0 Then
                    Dim R As cRepositorio = RepositorioXTipo(TipoR, repositorio.RepositoriosHijos)
                    If R IsNot Nothing Then
                        Return R
                    End If
                End If
            End If
        Next

        Return Nothing
    End Function
    ''' <summary>
    ''' Checks the current level by key first, then descends child by child; the first subtree that
    ''' contains the id wins. A Nothing id returns Nothing at once; the default scope is
    ''' RepositoriosTodos, development repositories included.
    ''' </summary>
    Public Function RepositorioXId(ByVal idRepositorio As String, Optional ByVal repositorios As Collection = Nothing) As cRepositorio
        If idRepositorio Is Nothing Then Return Nothing
        If repositorios Is Nothing Then repositorios = Me.RepositoriosTodos
        Dim repositorio As cRepositorio

        If repositorios.Contains(idRepositorio) Then
            Return repositorios.Item(idRepositorio)
        End If

        For Each repositorio In repositorios
            If repositorio.RepositoriosHijos.Count > 0 Then
                Dim R As cRepositorio = RepositorioXId(idRepositorio, repositorio.RepositoriosHijos)
                If R IsNot Nothing Then
                    Return R
                End If
            End If
        Next

        Return Nothing
    End Function
    Public ReadOnly Property Visibilidades(Optional ByVal ForzarRefresco As Boolean = False) As cSysVisibilidadesWeb
        Get

            ' Loads the visibility set for the current DNI if needed, rebuilding it when forced,
            ' before handing it out.
            CargarVisibilidades(ForzarRefresco)
            Return pVisibilidades
        End Get
    End Property

    Public ReadOnly Property EsVisible(ByVal Clave As String) As Boolean
        Get
            ' Loading on every read lets this be called at any time; the answer depends on the DNI
            ' the set was built or topped up with.
            CargarVisibilidades()
            Return (pVisibilidades.Value1XClave(Clave, Me))
        End Get
    End Property


    Public ReadOnly Property Habilitado(ByVal Clave As String) As Boolean
        Get
            ' The boolean half of a configuration entry; almost every branch in this class is
            ' chosen through it.
            Return (Get_ConfigValue1(Clave))
        End Get
    End Property

    Public ReadOnly Property Get_ConfigValue1(ByVal Clave As String) As Boolean
        Get
            ' Cheap once loaded, but may add the per-DNI values the first time it runs after an
            ' employee has appeared.
            CargarConfiguracion()
            Return (pConfiguracion.Value1XClave(Clave, Me))
        End Get
    End Property

    Public ReadOnly Property Get_ConfigValue2(ByVal Clave As String) As String
        Get
            ' Whole second value of the entry; -1 means no splitting.
            Return Get_ConfigValue2(Clave, -1)
        End Get
    End Property

    Public ReadOnly Property Get_ConfigValue2(ByVal Clave As String, ByVal BaseZeroPosition As Integer) As String
        Get
            ' A non-empty Css field overrides CONFIG_CSS without touching the configuration. With
            ' BaseZeroPosition 0 or more, the value is split on "|" and that element returned, or
            ' empty text when out of range. Example: value "button|30" gives "button" at 0, "30"
            ' at 1 and empty at 2.
            If Clave = "CONFIG_CSS" And Not cUtilCadena.IsNull(Css) Then
                Return Css
            End If


            CargarConfiguracion()
            Dim VarRet As String = pConfiguracion.Value2XClave(Clave, Me)
            If BaseZeroPosition < 0 Then Return VarRet

            ' Re-reads through the one-argument overload, so the CSS override also applies before
            ' splitting.
            Dim VarRetArray As String() = Get_ConfigValue2(Clave).Split("|")

            If BaseZeroPosition >= 0 And BaseZeroPosition < VarRetArray.Length Then
                Return VarRetArray(BaseZeroPosition)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property Get_ConfigValue2String(ByVal Clave As String, ByVal AltValue As String) As String
        Get
            Return (Get_ConfigValue2String(Clave, AltValue, -1))
        End Get
    End Property

    Public ReadOnly Property Get_ConfigValue2String(ByVal Clave As String, ByVal AltValue As String, ByVal BaseZeroPosition As Integer) As String
        Get
            Dim VarRet As String = Get_ConfigValue2(Clave, BaseZeroPosition)
            ' Empty text, as judged by cUtilCadena.IsNull, falls back to AltValue.
            VarRet = IIf(cUtilCadena.IsNull(VarRet), AltValue, VarRet)

            Return VarRet
        End Get
    End Property

    Public ReadOnly Property Get_ConfigValue2DoubleValue(ByVal Clave As String, ByVal AltValue As Double) As Double
        Get
            Return (Get_ConfigValue2DoubleValue(Clave, AltValue, -1))
        End Get
    End Property

    Public ReadOnly Property Get_ConfigValue2DoubleValue(ByVal Clave As String, ByVal AltValue As Double, ByVal BaseZeroPosition As Integer) As Double
        Get
            Dim VarRet As String = Get_ConfigValue2(Clave, BaseZeroPosition)
            ' Empty or non-numeric text gives AltValue; otherwise Val of the text. Example: "30"
            ' gives 30, "abc" gives AltValue.
            If cUtilCadena.IsNull(VarRet) Then Return AltValue
            If Not IsNumeric(VarRet) Then Return AltValue

            Return Val(VarRet)
        End Get
    End Property
    Public ReadOnly Property Get_ConfigValue2LongValue(ByVal Clave As String, ByVal AltValue As Double) As Long
        Get
            ' The Double default is converted to Long on its way to the three-argument overload.
            Return Get_ConfigValue2LongValue(Clave, AltValue, -1)
        End Get
    End Property

    Public ReadOnly Property Get_ConfigValue2LongValue(ByVal Clave As String, ByVal AltValue As Long, ByVal BaseZeroPosition As Integer) As Long
        Get
            Dim VarRet As String = Get_ConfigValue2(Clave, BaseZeroPosition)
            If cUtilCadena.IsNull(VarRet) Then Return AltValue
            If Not IsNumeric(VarRet) Then Return AltValue

            ' Same checks as the Double version; Val's Double result is converted to Long on
            ' return.
            Return Val(VarRet)
        End Get
    End Property

    Public ReadOnly Property Get_ConfigValue2BoolValue(ByVal Clave As String, ByVal AltValue As Double) As Boolean
        Get
            ' Any non-zero AltValue counts as True.
            Return (Get_ConfigValue2BoolValue(Clave, AltValue <> 0, -1))
        End Get
    End Property

    Public ReadOnly Property Get_ConfigValue2BoolValue(ByVal Clave As String, ByVal AltValue As Boolean, ByVal BaseZeroPosition As Integer) As Boolean
        Get
            Dim VarRet As String = Get_ConfigValue2(Clave, BaseZeroPosition).Trim()
            If cUtilCadena.IsNull(VarRet) Then Return AltValue

            ' Trimmed text is interpreted by cUtilCadena.Str2Bool, which receives AltValue for
            ' values it does not recognise; empty text returns AltValue directly.
            Return cUtilCadena.Str2Bool(VarRet, AltValue)
        End Get
    End Property
    Public ReadOnly Property ConversorMedidasPlan2web() As cSysConfiguracionWeb.cConfiguracionConversionPlan2Web
        Get
            ' The converter lives in the configuration object, so it is loaded first.
            CargarConfiguracion()
            Return pConfiguracion.ConversorMedidasPlan2web(Me)
        End Get
    End Property

    Public ReadOnly Property Configuracion(Optional ByVal ForzarRefresco As Boolean = False) As cSysConfiguracionWeb
        Get
            CargarConfiguracion(ForzarRefresco)
            Return pConfiguracion
        End Get
    End Property
    ''' <summary>
    ''' Loads both sets, rebuilding them if asked, and then applies the web application settings
    ''' over each. CargarConfiguracion alone never applies those settings, so a set rebuilt after a
    ''' reset lacks them until this runs again.
    ''' </summary>
    Public Sub CargarConfiguracionYVisibilidades(aAppSettings As NameValueCollection, Optional ByVal ForzarRefresco As Boolean = False)
        CargarConfiguracion(ForzarRefresco)
        If pConfiguracion IsNot Nothing Then
            pConfiguracion.Cargar_configuracion_WebCongif(aAppSettings)
        End If

        CargarVisibilidades(ForzarRefresco)
        If pVisibilidades IsNot Nothing Then
            pVisibilidades.Cargar_configuracion_WebCongif(aAppSettings)
        End If
    End Sub
    Public Sub CargarConfiguracion(Optional ByVal ForzarRefresco As Boolean = False)

        ' First step: build the set when missing or forced, per DNI if an employee exists,
        ' otherwise with common values only.
        If pConfiguracion Is Nothing Or ForzarRefresco = True Then
            pConfiguracion = New cSysConfiguracionWeb(Me)
            If MiDNI <> 0 Then
                pConfiguracion.LoadXDNI(MiDNI)
            Else
                pConfiguracion.LoadComunes()
            End If
        End If

        ' Second step: a set built before any employee existed is topped up with that employee's
        ' values. Example: the constructor builds it with MiDNI 0; after MiPersonalId = 123 the
        ' next flag read finds InicializadaXDNI False and loads DNI 123.
        If MiDNI <> 0 AndAlso pConfiguracion.InicializadaXDNI = False Then
            pConfiguracion.LoadXDNI(MiDNI)


        End If

    End Sub


    Public Sub CargarVisibilidades(Optional ByVal ForzarRefresco As Boolean = False)

        ' Same two-step loading as CargarConfiguracion, for the visibility set.
        If pVisibilidades Is Nothing Or ForzarRefresco = True Then
            pVisibilidades = New cSysVisibilidadesWeb(Me)
            If MiDNI <> 0 Then
                pVisibilidades.LoadXDNI(MiDNI)
            Else
                pVisibilidades.LoadComunes()
            End If

        End If

        If MiDNI <> 0 AndAlso pVisibilidades.InicializadaXDNI = False Then
            pVisibilidades.LoadXDNI(MiDNI)


        End If

    End Sub

    Protected pPlantillaNombre As String = Nothing
    Public ReadOnly Property PlantillaNombre() As String
        Get
            ' Computed once per instance and not cleared by either reset. A numeric setting, or
            ' text without "[%", picks a built-in template: "0" puts the surname first, anything
            ' else, empty included, puts the name first. Text containing "[%" is used as the
            ' template itself, e.g. "[%nombre%] ([%apellidos%])".
            If pPlantillaNombre Is Nothing Then
                Dim PlaNOmObj = Me.Get_ConfigValue2("FORMATO_NOMBREUSUARIO").Trim()
                If IsNumeric(PlaNOmObj) Or Not PlaNOmObj.Contains("[%") Then
                    If PlaNOmObj = "0" Then
                        pPlantillaNombre = "[%apellidos%], [%nombre%]"
                    Else
                        pPlantillaNombre = "[%nombre%] [%apellidos%]"
                    End If
                Else
                    pPlantillaNombre = PlaNOmObj
                End If
            End If
            Return pPlantillaNombre
        End Get
    End Property
    Function CadenaNombre_(ByVal E As cEmpleado) As String
        Return Me.CadenaNombre_(Nothing, E.Nombre, E.Apellidos)
    End Function
    Function CadenaNombre_(ByVal Nombre As String, ByVal Apellidos As String) As String
        Return Me.CadenaNombre_(Nothing, Nombre, Apellidos)

    End Function
    ''' <summary>
    ''' Fills the [%nombre%] and [%apellidos%] placeholders, then tidies spaces and a trailing comma
    ''' left by an empty part. Example with "[%apellidos%], [%nombre%]": Apellidos "Ruiz" and empty
    ''' Nombre give "Ruiz, ", trimmed to "Ruiz,", then "Ruiz". Nothing names become empty text; an
    ''' empty Plantilla uses PlantillaNombre.
    ''' </summary>
    Function CadenaNombre_(ByVal Plantilla As String, ByVal Nombre As String, ByVal Apellidos As String) As String
        Try

            If Nombre Is Nothing Then Nombre = String.Empty
            If Apellidos Is Nothing Then Apellidos = String.Empty
            If cUtilCadena.IsNull(Plantilla) Then Plantilla = Me.PlantillaNombre

            CadenaNombre_ = cUtilCadena.Reemplazar(Plantilla, "[%nombre%]", Nombre)
            CadenaNombre_ = cUtilCadena.Reemplazar(CadenaNombre_, "[%apellidos%]", Apellidos)
            CadenaNombre_ = CadenaNombre_.Trim()
            'iba y venia para solo dejar 1 espacio
            While CadenaNombre_.IndexOf("  ") > 0
                ' Repeated until no double space remains, so runs of any length shrink to one:
                ' three spaces become two on the first pass and one on the second.
                CadenaNombre_ = CadenaNombre_.Trim().Replace("  ", " ")
            End While

            'Por si lo de enmedio está en blanco
            If CadenaNombre_.EndsWith(",") Then CadenaNombre_ = CadenaNombre_.Substring(0, CadenaNombre_.Length - 1)

            Return CadenaNombre_

        Catch ex As Exception
            TrataError(ex, "CadenaNombre_")
            Return String.Empty
        End Try

    End Function

    Public Function RecuperarValorOpciones(ByVal aClave As String) As String
        Try
            ' Upper-cased and trimmed, so " Foo" and "FOO" share one cache entry. The normalised
            ' key is also what the database lookup receives: OPCIONES keys are stored upper-case.
            aClave = aClave.ToUpper.Trim
            ' Each key costs one database read per cache lifetime; the result, even empty, is
            ' stored under the normalised key. Errors are logged and give empty text without
            ' caching anything.
            If CacheOpciones.Contains(aClave) Then
                Return CType(CacheOpciones.Item(aClave), String)
            Else
                Dim opcion As String = cOpciones.RecuperarValorOpciones(BaseDatos, aClave)

                CacheOpciones.Add(opcion, aClave)
                Return opcion
            End If


        Catch ex As Exception
            TrataError(ex, "RecuperarValorOpciones")
            Return String.Empty
        End Try

    End Function
    ''' <summary>
    ''' Keyed by the upper-cased, trimmed option name; values are the strings read from OPCIONES.
    ''' ResetearOpciones starts a new one.
    ''' </summary>
    Protected CacheOpciones As New Collection
    Protected aActividadesDisponibles As String
    ''' <summary>
    ''' Cleared by both reset methods.
    ''' </summary>
    Public Config As cConfiguracion = Nothing
    ''' <summary>
    ''' Created on first log by pCrearLogger; ResetearOpciones clears it.
    ''' </summary>
    Public MiLogger As cLoggerPlan = Nothing
    ''' <summary>
    ''' Reads every CLAVE/VALOR row of OPCIONES and copies recognised keys into the Opcion table;
    ''' unknown keys change nothing. The result starts True and only the ENTRADA row changes it:
    ''' True when its value is 1. A non-numeric ENTRADA or a database error ends in the catch,
    ''' closes the reader and returns False, keeping the options copied so far.
    ''' </summary>
    Public Function LeerOpciones() As Boolean
        Dim rs As cSelect_ = Nothing
        Try
            rs = New cSelect_
            Dim Valor As String
            Dim Texto As String
            LeerOpciones = True
            Dim id_otra As String = String.Empty
            rs = BaseDatos.Select_ListOfColumnXId("OPCIONES", , "CLAVE,VALOR", , , , , CDebugItem.eTipoCodigo.SOLVETRABase, DbgInfo("LeerOpciones"))

            While Not rs.EOF
                Texto = rs.Campo("CLAVE").ToString
                Valor = rs.Campo("VALOR").ToString
                Select Case UCase(rs.Campo("CLAVE"))
                    Case "SRV_INTRA"
                        Opcion(EnumOpciones.SRV_INTRA) = Valor
                    Case "SRV_INTRA_INTERNET"
                        'Si hubiera varios servidores de internet independizados...
                        Opcion(EnumOpciones.SRV_INTRA_INTERNET) = Valor
                    Case "ENTRADA"
                        LeerOpciones = CDbl(Valor) = 1
                    ' Recognised key with no action.
                    Case "TXT_ENTRA"
                    Case "RRHH_MARGEN_PET"
                        Opcion(EnumOpciones.RRHH_MARGEN_PET) = Valor
                    Case "ID_AREA_SIN_DEF"
                        Opcion(EnumOpciones.ID_AREA_SIN_DEF) = Valor
                    Case "ID_PUESTO_SIN_DEF"
                        Opcion(EnumOpciones.ID_PUESTO_SIN_DEF) = Valor
                    Case "NB_CLIENTE_VARIOS"
                        Opcion(EnumOpciones.NB_CLIENTE_VARIOS) = Valor
                    Case "ID_PROYECTO_MENSAJES"
                        Opcion(EnumOpciones.ID_PROYECTO_MENSAJES) = Valor
                    Case "NB_PROYECTO_MENSAJES"
                        Opcion(EnumOpciones.NB_PROYECTO_MENSAJES) = Valor
                    Case "ID_ACTIV_CORRESP"
                        Opcion(EnumOpciones.ID_ACTIV_CORRESP) = Valor
                    Case "NB_ACTIV_CORRESP"
                        Opcion(EnumOpciones.NB_ACTIV_CORRESP) = Valor
                    Case "ASUNTO_CORRESP"
                        Opcion(EnumOpciones.ASUNTO_CORRESP) = Valor
                    Case "ID_PROYECTO_NOTICIAS"
                        Opcion(EnumOpciones.ID_PROYECTO_NOTICIAS) = Valor
                    Case "NB_PROYECTO_NOTICIAS"
                        Opcion(EnumOpciones.NB_PROYECTO_NOTICIAS) = Valor
                    Case "ID_AREA_NUEVAS_INCORPORACIONES"
                        Opcion(EnumOpciones.ID_AREA_NUEVAS_INCORPORACIONES) = Valor
                    Case "ID_TIPO_ARCHIVO_NOTICIA"
                        Opcion(EnumOpciones.ID_TIPO_ARCHIVO_NOTICIA) = Valor
                    Case "ID_TIPO_EMAIL_OUTLOOK"
                        Opcion(EnumOpciones.ID_TIPO_EMAIL_OUTLOOK) = Valor
                    Case "OCULTAR_PETICIONES_RRHH"
                        Opcion(EnumOpciones.OCULTAR_PETICIONES_RRHH) = Valor
                    Case "OCULTAR_OPORTUNIDADES"
                        Opcion(EnumOpciones.OCULTAR_OPORTUNIDADES) = Valor
                    Case "OCULTAR_MIS_OBJETIVOS"
                        Opcion(EnumOpciones.OCULTAR_MIS_OBJETIVOS) = Valor
                    Case "OCULTAR_ULTIMO_MES"
                        Opcion(EnumOpciones.OCULTAR_ULTIMO_MES) = Valor
                    Case "OUTLOOK_ACTIVADO"
                        Opcion(EnumOpciones.OUTLOOK_ACTIVADO) = Valor
                    Case "GATEWAY_CADENA_CONEXION"
                        Opcion(EnumOpciones.GATEWAY_CADENA_CONEXION) = Valor
                    Case "ID_MIS_CONSULTAS"
                        Opcion(EnumOpciones.ID_MIS_CONSULTAS) = Valor
                    Case "OCULTAR_ORGANIGRAMA_USUARIO"
                        Opcion(EnumOpciones.OCULTAR_ORGANIGRAMA_USUARIO) = Valor
                    Case "OCULTAR_ORGANIGRAMA_PSA"
                        Opcion(EnumOpciones.OCULTAR_ORGANIGRAMA_PSA) = Valor
                    Case "OCULTAR_ORGANIGRAMA_NOMINA"
                        Opcion(EnumOpciones.OCULTAR_ORGANIGRAMA_NOMINA) = Valor
                    Case "ENTRADA_SIN_PASSWORD"
                        Opcion(EnumOpciones.ENTRADA_SIN_PASSWORD) = Valor
                    Case "WAPU0_OCULTAR_PROYECTO"
                        Opcion(EnumOpciones.WAPU0_OCULTAR_PROYECTO) = Valor
                    Case "SIN_ICONO_DE_NOTIFICACION"
                        Opcion(EnumOpciones.SIN_ICONO_DE_NOTIFICACION) = Valor
                    Case "PANEL_CONTROL_ALFINAL"
                        Opcion(EnumOpciones.PANEL_CONTROL_ALFINAL) = Valor
                    Case "FORMATO_NOMBRE"
                        Opcion(EnumOpciones.FORMATO_NOMBRE) = Valor

                    Case Else
                        Valor = Valor
                End Select
                rs.MoveNext()
            End While
            rs.Close()
            rs = Nothing

        Catch ex As Exception
            If rs IsNot Nothing Then rs.Close()
            TrataError(ex, "LeerOpciones")
            LeerOpciones = False

        End Try
    End Function
    ''' <summary>
    ''' Replaces PEmpleado without resetting per-user caches; after a failed load the unloaded
    ''' object stays in PEmpleado, whereas the MiPersonalId setter clears it.
    ''' </summary>
    Public Function BuscarDatosGenerales_ConPersonalId_(ByVal PersonalId As String) As Boolean

        Try
            PEmpleado = New cEmpleado(Me)
            Return PEmpleado.LoadXDNI(PersonalId)


        Catch ex As Exception
            TrataError(ex, "BuscarDatosGenerales")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same as the DNI variant but loads by contract; per-user caches are kept.
    ''' </summary>
    Public Function BuscarDatosGenerales_ConIdContrato(ByVal IdContrato As Integer) As Boolean

        Try
            PEmpleado = New cEmpleado(Me)
            Return PEmpleado.LoadXContrato(IdContrato)


        Catch ex As Exception
            TrataError(ex, "BuscarDatosGenerales")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds a separate context on the same database object for another contract and returns it
    ''' only when both the employee and all areas load. Any failure, including a contract id that
    ''' does not convert to Integer, returns Nothing; the current instance is left unchanged.
    ''' </summary>
    Public Function ImpersonaCCom(ByVal aIdcontrato As String) As cComunArea

        Try

            Dim CCDestino As New cComunArea(BaseDatos)

            If CCDestino.BuscarDatosGenerales_ConIdContrato(aIdcontrato) Then
                If CCDestino.OrganigramaAreas.CargarTodasLasAreas(True) Then

                    Return CCDestino
                End If
            End If

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Keys of the Opcion table; values start at 1 and follow declaration order, so inserting a
    ''' member shifts every later number.
    ''' </summary>
    Enum EnumOpciones
        SRV_INTRA = 1
        SRV_INTRA_INTERNET
        FORMATO_NOMBRE
        PROXIMO_APUNTE
        FORMATO_AGENDA
        LUGAR_MENSAJES_MARCADOS
        ORDEN_RESPUESTAS
        RRHH_MARGEN_PET
        ID_AREA_SIN_DEF
        ID_PUESTO_SIN_DEF
        NB_CLIENTE_VARIOS
        ID_PROYECTO_MENSAJES
        NB_PROYECTO_MENSAJES
        ID_ACTIV_CORRESP
        NB_ACTIV_CORRESP
        ASUNTO_CORRESP
        ID_PROYECTO_NOTICIAS
        NB_PROYECTO_NOTICIAS
        ID_AREA_NUEVAS_INCORPORACIONES
        DIRECTORIO_DOWNLOAD
        ID_TIPO_ARCHIVO_NOTICIA
        ID_TIPO_EMAIL_OUTLOOK
        OUTLOOK_ACTIVADO
        NUM_MINUTOS
        FORMATO_CON_NOMBRE_CONTACTO
        SONIDO_INICIO
        SONIDO_NEWMENSAJE
        OCULTAR_PETICIONES_RRHH
        OCULTAR_OPORTUNIDADES
        GATEWAY_CADENA_CONEXION
        ID_MIS_CONSULTAS
        OCULTAR_MIS_OBJETIVOS
        OCULTAR_ULTIMO_MES
        FORMATO_CON_ESTADO_WF
        OCULTAR_ORGANIGRAMA_USUARIO
        OCULTAR_ORGANIGRAMA_PSA
        OCULTAR_ORGANIGRAMA_NOMINA
        ENTRADA_SIN_PASSWORD
        WAPU0_OCULTAR_PROYECTO
        SIN_ICONO_DE_NOTIFICACION
        PANEL_CONTROL_ALFINAL
    End Enum

    Public Enum eModoTrabajoUsuario
        ModoUsuario = 0
        ModoAdministrador = 1
        ModoProgramador = 2
    End Enum

    ''' <summary>
    ''' Storage for Opcion keyed by EnumOpciones; holds only what LeerOpciones or callers have set.
    ''' </summary>
    Protected ArrayOpciones As New Hashtable
    ''' <summary>
    ''' Reading a key never set yields Nothing, as a Hashtable does, not an exception; setting
    ''' inserts or overwrites.
    ''' </summary>
    Public Property Opcion(ByVal idx As EnumOpciones) As String
        Get
            Try
                Return ArrayOpciones(idx)

            Catch ex As Exception
                TrataError(ex, "Opcion (Get)")
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Try
                If ArrayOpciones.Contains(idx) Then

                    ArrayOpciones(idx) = value
                Else
                    ArrayOpciones.Add(idx, value)

                End If

            Catch ex As Exception
                TrataError(ex, "Opcion (Set)")
            End Try
        End Set
    End Property


    Protected Const CHECK_OFF As Integer = 1
    Protected Const CHECK_ON As Integer = 2
    Protected Const CHECK_ONOFF As Integer = 3
    Protected Const CHECK_CARPETA As Integer = 4

    ''' <summary>
    ''' Fills the access and edit matrices from one permissions row. Row f reads the columns "Acc"
    ''' and "Edi" plus Tex(f-1), and column c takes the c-th character of that text after
    ''' cUtilCadena.aPantalla, with "1" meaning True. Example: AccPersonal "101" gives (1,1) True,
    ''' (1,2) False, (1,3) True; positions beyond the text give an empty Mid and so False. Row 0 and
    ''' column 0 are never written.
    ''' </summary>
    Function AsignarPermisos(ByVal Sel As cSelect_) As Boolean
        Try
            Dim f, c As Integer

            If Sel Is Nothing Then Return False

            Dim Tex() As String = New String() {"Personal", "Cliente", "Proyecto", "Agenda", "RRHH"}
            For f = 1 To UBound(m_NivelAcceso, 1)
                For c = 1 To UBound(m_NivelAcceso, 2)
                    m_NivelAcceso(f, c) = Val(Mid(cUtilCadena.aPantalla(Sel.Campo("Acc" & Tex(f - 1))), c, 1)) = 1
                    m_NivelEdiccion(f, c) = Val(Mid(cUtilCadena.aPantalla(Sel.Campo("Edi" & Tex(f - 1))), c, 1)) = 1
                Next
            Next

            pSUPERADMINISTRADOR = Sel.Campo("SuperUsuario") = 1
            Return True

        Catch ex As Exception
            TrataError(ex, "AsignarPermisos")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Bounds 0..4 by 0..29; AsignarPermisos writes from index 1 on both dimensions.
    ''' </summary>
    Protected m_NivelAcceso(4, 29) As Boolean
    Protected m_NivelEdiccion(4, 29) As Boolean

    ''' <summary>
    ''' Cache of the full dependent list, valid while the flag is set and the stored id equals
    ''' MiPersonalId.
    ''' </summary>
    Private mstrEmpleadosDependientesTodos As String
    Private mblnEmpleadosDependientesSeActualizoTodos As Boolean
    Private mlngEmpleadosDependientesSeActualizoTodosIDHit As Long

    ''' <summary>
    ''' Uncached: asks the given employee directly for all dependents.
    ''' </summary>
    Public Function EmpleadosDependientesTodosSegunContrato(ByVal aEmp As cEmpleado) As String
        Return EmpleadosDependientes(aEmp, True)
    End Function

    Public Function EmpleadosDependientesTodos(Optional ByVal RefrescoObligatorio As Boolean = False) As String
        Try
            ' Recomputes when never computed, when forced, or when MiPersonalId differs from the
            ' id the cache was built for, so switching users needs no explicit reset. Uses
            ' MiEmpleadoObject, so a developer without an employee gets the developer's dependents
            ' under id 0.
            If mblnEmpleadosDependientesSeActualizoTodos = False Or RefrescoObligatorio Or Not mlngEmpleadosDependientesSeActualizoTodosIDHit = MiPersonalId Then
                mstrEmpleadosDependientesTodos = EmpleadosDependientes(MiEmpleadoObject, True)
                mlngEmpleadosDependientesSeActualizoTodosIDHit = MiPersonalId
                mblnEmpleadosDependientesSeActualizoTodos = True
            End If

            Return mstrEmpleadosDependientesTodos


        Catch ex As Exception
            TrataError(ex, "EmpleadosDependientesTodos")
            Return String.Empty
        End Try


    End Function
    Private mstrEmpleadosDependientesInmediatos As String
    Private mblnEmpleadosDependientesSeActualizoInmediatos As Boolean
    Private mlngEmpleadosDependientesSeActualizoInmediatosIDHit As Long
    ''' <summary>
    ''' Same caching as EmpleadosDependientesTodos for direct dependents, without a forced refresh.
    ''' </summary>
    Public Function EmpleadosDependientesInmediatos() As String

        Try
            If mblnEmpleadosDependientesSeActualizoInmediatos = False Or Not mlngEmpleadosDependientesSeActualizoInmediatosIDHit = MiPersonalId Then
                mstrEmpleadosDependientesInmediatos = EmpleadosDependientes(MiEmpleadoObject, False)
                mlngEmpleadosDependientesSeActualizoInmediatosIDHit = MiPersonalId
                mblnEmpleadosDependientesSeActualizoInmediatos = True
            End If

            Return mstrEmpleadosDependientesInmediatos


        Catch ex As Exception
            TrataError(ex, "EmpleadosDependientesInmediatos")
            Return String.Empty
        End Try

    End Function
    Protected Function EmpleadosDependientes(ByVal aEmp As cEmpleado, ByVal Todos As Boolean) As String
        Try


            If (aEmp Is Nothing) Then
                Return String.Empty
            Else
                Return aEmp.Str_EmpleadosDependientes(Not Todos)
            End If


        Catch ex As Exception

            TrataError(ex, "EmpleadosDependientes")
            Return ""

        End Try
    End Function

    ''' <summary>
    ''' The setter acts only when an employee or developer exists; otherwise the value is ignored. A
    ''' change, compared upper-cased and trimmed, stores the normalised value and reloads MiIdioma
    ''' with it, so MiIdioma must already exist, as GetWord or HasWord ensure.
    ''' </summary>
    Public Property IdiomaPantallaDeLogin() As String
        Get
            Return pLoginIdioma
        End Get
        Set(ByVal value As String)
            If Not Me.MiEmpleadoObject Is Nothing Then
                If value Is Nothing Then value = String.Empty
                If pLoginIdioma.ToUpper.Trim <> value.ToUpper.Trim Then
                    pLoginIdioma = value.ToUpper.Trim
                    MiIdioma.CargarIdioma(pLoginIdioma, Nothing)
                End If
            End If

        End Set
    End Property


    ''' <summary>
    ''' Last agenda id and read state sent by CambiarVistoEnVALMELOR, used to skip repeated
    ''' identical updates.
    ''' </summary>
    Private mlngAgendaSeActualizado As Long
    Private mintSeHaLeidoSeActualizado As Integer

    ''' <summary>
    ''' Updates the read state of one agenda entry for the current contract. A call identical to the
    ''' previous one returns without touching the database; only the last pair is remembered, so
    ''' entries A, B, A give three updates. Values of 1 or more also stamp FULTACC with the
    ''' database's current-date function.
    ''' </summary>
    Public Sub CambiarVistoEnVALMELOR(ByVal IdAgenda As Long, ByVal SeHaLeido As Integer)
        Try
            If mlngAgendaSeActualizado = IdAgenda And mintSeHaLeidoSeActualizado = SeHaLeido Then
                Exit Sub
            Else
                mlngAgendaSeActualizado = IdAgenda
                mintSeHaLeidoSeActualizado = SeHaLeido

                ' The -1 pair has already been remembered above, so an immediate repeat of it is
                ' skipped too, yet it never writes anything.
                If SeHaLeido = -1 Then Exit Sub

                Dim QGen As cQueryGen
                QGen = BaseDatos.NewQueryGenerator()
                QGen.TipoOperacion = cQueryGen.eTipoOperacion.SOLVETRABase_Update
                QGen.Table = "AGENDATRABAJO"
                QGen.Values.Add(New cQueryGen.cParam2Insert("PVISTO", SeHaLeido, cQueryGen.eTipoDato.SOLVETRABase_Integer, "VISTO"))
                If SeHaLeido >= 1 Then
                    QGen.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHA_ACTUAL"), "FULTACC"))
                End If
                QGen.WhereCondition.Booleancond = cQueryGen.eBooleanCond.SOLVETRABase_And

                ' MiContratoId is 0 without an employee, and the condition then targets CONTRATO =
                ' 0.
                QGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CONTRATO = " & MiContratoId))
                QGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("AGENDA=" & IdAgenda))

                QGen.DbgTipo = CDebugItem.eTipoCodigo.SolvetraCommand
                QGen.DbgInfo = DbgInfo("CambiarVistoEnVALMELOR", "AGENDA=" & IdAgenda, "CONTRATO = " & MiContratoId)
                QGen.Build_And_Execute_Update()
            End If
        Catch ex As Exception
            TrataError(ex, "CambiarVistoEnVALMELOR")
        End Try
    End Sub

    ''' <summary>
    ''' Same update shape as CambiarVistoEnVALMELOR but for MARCA and with no duplicate check, so
    ''' every call writes.
    ''' </summary>
    Public Sub CambiarMarcaEnVALMELOR(ByVal IdAgenda As Long, ByVal nMarca As Integer)
        Try
            Dim QGen As cQueryGen
            QGen = BaseDatos.NewQueryGenerator()
            QGen.TipoOperacion = cQueryGen.eTipoOperacion.SOLVETRABase_Update
            QGen.Table = "AGENDATRABAJO"
            QGen.Values.Add(New cQueryGen.cParam2Insert("PMARCA", nMarca, cQueryGen.eTipoDato.SOLVETRABase_Integer, "MARCA"))
            QGen.WhereCondition.Booleancond = cQueryGen.eBooleanCond.SOLVETRABase_And

            QGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("AGENDA=" & IdAgenda))
            QGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CONTRATO=" & MiContratoId))

            QGen.DbgTipo = CDebugItem.eTipoCodigo.SolvetraCommand
            QGen.DbgInfo = DbgInfo("CambiarMarcaEnVALMELOR", "AGENDA=" & IdAgenda, "CONTRATO = " & MiContratoId)

            QGen.Build_And_Execute_Update()
        Catch ex As Exception
            TrataError(ex, "CambiarMarcaEnVALMELOR")
        End Try
    End Sub

    Public Property ErroresEnPagina() As Boolean
        Get
            Return pErroresEnPagina
        End Get
        Set(ByVal value As Boolean)
            pErroresEnPagina = value
        End Set
    End Property

    ''' <summary>
    ''' Free-text entry with no exception id; every overload ends in pLog.
    ''' </summary>
    Public Function Log(ByVal Texto As String, ByVal Tipo As String, Optional ByVal DNI As String = "", Optional ByVal NbUsuario As String = "") As String

        Return pLog(Texto, Tipo, String.Empty, DNI, NbUsuario)

    End Function
    Public Function Log(ByVal Ex As cALVAVEXException) As String
        ' A Nothing exception logs nothing and returns empty text; otherwise the message is logged
        ' under the exception's IdLog.
        If Ex Is Nothing Then Return String.Empty
        Return pLog(Ex.Message, "ERROR", Ex.IdLog)
    End Function
    Public Function Log(ByVal Ex As System.Exception) As String
        Return Log(Ex, String.Empty)
    End Function
    Public Function Log(ByVal Ex As System.Exception, ByVal AdicionalInfo As String) As String
        If Ex Is Nothing Then Return String.Empty

        ' Plain exceptions are wrapped so they take the cALVAVEXException path. Only its Message and
        ' IdLog reach pLog.
        Dim IEx As cALVAVEXException = New cALVAVEXException(Ex)
        IEx.AdicionalInfo = AdicionalInfo
        Return Me.Log(IEx)

    End Function
    Protected Function pLog(ByVal Texto As String, ByVal Tipo As String, ByVal IdLog As String, Optional ByVal DNI As String = "", Optional ByVal NbUsuario As String = "") As String

        ' Nothing is logged, and empty text returned, unless database or file logging is enabled.
        If Habilitado("CONFIG_LOGBD") = False And Habilitado("CONFIG_LOG2FILE") = False Then Return String.Empty

        ' Created on first use and reused until ResetearOpciones clears it; the logger's result
        ' goes back to the caller.
        If MiLogger Is Nothing Then MiLogger = pCrearLogger()

        Return MiLogger.Log(Texto, Tipo, Me, IdLog, DNI, NbUsuario)

    End Function

    Protected Function pCrearLogger() As cLoggerPlan
        Return New cLoggerPlan(Me)
    End Function

    Public Function BorrarLog(ByVal aId As String) As Boolean

        ' Only the database log can be deleted; with CONFIG_LOGBD off this returns False even when
        ' file logging is on.
        If Habilitado("CONFIG_LOGBD") = False Then Return False

        If MiLogger Is Nothing Then MiLogger = pCrearLogger()

        Return MiLogger.BorrarLog(aId)

    End Function
    Public Function GetOpcion(ByVal aOpcion As String) As cSysOpcion
        Return Me.MisOpciones.GetOpcion(aOpcion)
    End Function

    Public Function GetOpcionValue(ByVal aOpcion As String) As String
        Return Me.MisOpciones.GetOpcionValue(aOpcion)
    End Function
    Public pMisOpciones As cSysOpciones = Nothing

    ''' <summary>
    ''' Options catalogue built from the database object on first use; ResetearOpciones clears it.
    ''' </summary>
    Public ReadOnly Property MisOpciones() As cSysOpciones
        Get
            If pMisOpciones Is Nothing Then
                pMisOpciones = New cSysOpciones(Me.BaseDatos)

            End If
            Return pMisOpciones
        End Get

    End Property
    Protected _misAvisos As cSysTimerAvisos = Nothing
    ''' <summary>
    ''' Built once from the database object; cleared by ResetearOpciones.
    ''' </summary>
    Public ReadOnly Property MisAvisos() As cSysTimerAvisos
        Get
            If _misAvisos Is Nothing Then
                _misAvisos = New cSysTimerAvisos(Me.BaseDatos)
            End If
            Return _misAvisos
        End Get
    End Property

    Protected _MiMenuFacil As MenuFacil = Nothing

    ''' <summary>
    ''' Built once from the project repositories in the order cRepositorio.Secuenciar gives,
    ''' gathering into one list the attributes loaded for this DNI and position in each repository.
    ''' Both reset methods clear it, so a new user or new repositories rebuild it on the next read.
    ''' </summary>
    Public ReadOnly Property MiMenuFacil() As MenuFacil
        Get

            If _MiMenuFacil Is Nothing Then

                Dim xLstAtributos As New List(Of cPrimerVistazoAtributo)
                Dim repos As List(Of cRepositorio) = cRepositorio.Secuenciar(RepositoriosDelProyecto)
                Dim xRepo As cRepositorio
                For Each xRepo In repos
                    Dim xPvz As New cPrimerVistazo(Me)
                    xPvz.IdRepositorio = xRepo.Id
                    Dim xLst As Collection = cPrimerVistazo.LoadAtributosXDNI(Me, xPvz, MiDNI, Me.MiPuestoId.ToString)

                    For Each a As cPrimerVistazoAtributo In xLst
                        xLstAtributos.Add(a)

                    Next
                Next


                _MiMenuFacil = New MenuFacil(xLstAtributos, Me.BaseDatos)


            End If

            Return _MiMenuFacil
        End Get

    End Property

    Public MiIdioma As cSysIdioma = Nothing

    Public MisIconos As cCatalogIcono = Nothing

    ''' <summary>
    ''' Created lazily by pCrearMiCredencialControl; ResetearOpciones clears it.
    ''' </summary>
    Public MiCredencialControl As cCredencialControl = Nothing

    Public Function AniadirURLHabitualParaControlDeCredenciales(ByVal aUrl As String) As Boolean
        ' With SEGURIDAD_CREDENCIALES disabled, this and the two credential methods below succeed
        ' without doing anything; otherwise they share one lazily built control.
        If Not Me.Habilitado("SEGURIDAD_CREDENCIALES") Then Return True
        If Me.MiCredencialControl Is Nothing Then pCrearMiCredencialControl()

        Return MiCredencialControl.AniadirURLHabitual(aUrl)
    End Function

    Public Function CrearCredencial(ByVal aUrl As String, Optional ByRef aMensaje As String = "") As Boolean
        If Not Me.Habilitado("SEGURIDAD_CREDENCIALES") Then Return True

        If Me.MiCredencialControl Is Nothing Then pCrearMiCredencialControl()

        Return MiCredencialControl.CrearCredencial(Me, aUrl, aMensaje)
    End Function
    Public Function ComprobarCredencial(ByVal aUrl As String, Optional ByRef aMensaje As String = "") As Boolean
        If Not Me.Habilitado("SEGURIDAD_CREDENCIALES") Then Return True
        If Me.MiCredencialControl Is Nothing Then pCrearMiCredencialControl()

        Return MiCredencialControl.ComprobarCredencial(Me, aUrl, aMensaje)
    End Function

    ''' <summary>
    ''' The control captures MiSesionId and MiContratoId when created, so a change of user is only
    ''' reflected after ResetearOpciones clears it and the next call rebuilds it.
    ''' </summary>
    Protected Sub pCrearMiCredencialControl()
        Dim aIPCheck As Integer = cUtilCadena.Str2Int(Me.Get_ConfigValue2("SEGURIDAD_CREDENCIALES"), "15")

        MiCredencialControl = New cCredencialControl(Me.MiSesionId, Me.MiContratoId.ToString, Me.Get_ConfigValue2("SEGURIDAD_CREDENCIALES"))

    End Sub

    Public Function HasWord(ByVal Textoclave As String) As String
        ' Creates and loads the language catalogue on first use.
        If MiIdioma Is Nothing Then pAuxCargarIdioma()
        Return MiIdioma.TieneTextoIdioma(Textoclave)
    End Function

    ''' <summary>
    ''' "0" turns translation off: GetWord then returns its key untouched.
    ''' </summary>
    Public Traducir As String = String.Empty
    ''' <summary>
    ''' Order matters: date and number markers are replaced first, then the resulting text is looked
    ''' up, then block markers in the translated text are resolved. With Traducir "0" none of this
    ''' happens, not even the date and number substitution.
    ''' </summary>
    Public Function GetWord(ByVal Textoclave As String, Optional ByVal ValorSiNoExiste As String = Nothing) As String
        If Traducir = "0" Then Return Textoclave

        If MiIdioma Is Nothing Then pAuxCargarIdioma()

        Textoclave = Me.SustituirFechasYNumeros(Textoclave)

        GetWord = MiIdioma.GetTextoIdioma(Textoclave, ValorSiNoExiste, Traducir)
        ' Marked blocks left after the lookup are translated by TraducirDentroDeCadena; text
        ' without them is returned as looked up.
        If GetWord.Contains(cUtilCaracteresEspeciales.INDICADOR_INICIOBLOQUE) Then
            GetWord = cUtilCaracteresEspeciales.TraducirDentroDeCadena(GetWord, Me)
        Else
            Return GetWord
        End If
    End Function

    ''' <summary>
    ''' Does nothing unless CONFIG_CULTURA is enabled. Number blocks are converted only when both
    ''' numeric markers occur; date blocks when either the current or the older start/end pair
    ''' occurs. Numbers are converted before dates, and the result feeds the translation lookup.
    ''' </summary>
    Public Function SustituirFechasYNumeros(ByVal Cadena As String) As String


        If Not Me.Habilitado("CONFIG_CULTURA") Then
            Return Cadena
        Else

            '                ConversiónNumeroCultura
            If Cadena.Contains(cUtilCaracteresEspeciales.INDICADOR_INICIOBLOQUE_NUMERICO) AndAlso
                Cadena.Contains(cUtilCaracteresEspeciales.INDICADOR_FINBLOQUE_NUMERICO) Then
                Cadena = cUtilCaracteresEspeciales.SustituirNumerosDentroDeCadena(Cadena, Me)
            End If

            If (Cadena.Contains(cUtilCaracteresEspeciales.INDICADOR_INICIOBLOQUE_FECHA_) AndAlso
                 Cadena.Contains(cUtilCaracteresEspeciales.INDICADOR_FINBLOQUE_FECHA_)) Or
                (Cadena.Contains(cUtilCaracteresEspeciales.INDICADOR_INICIOBLOQUE_FECHA_OLD) AndAlso
                 Cadena.Contains(cUtilCaracteresEspeciales.INDICADOR_FINBLOQUE_FECHA_OLD)) Then

                Cadena = cUtilCaracteresEspeciales.SustituirFechasDentroDeCadena(Cadena, Me)

            End If
            Return Cadena

        End If

    End Function

    ''' <summary>
    ''' Builds a new catalogue, then picks the language: the login choice, replaced by the
    ''' employee's extra dictionary or else the employee's language. Still empty, CONFIG_IDIOMA is
    ''' used; the id gets a "texto" prefix unless it already starts with it, and is lower-cased.
    ''' Example: employee language "EN" gives "textoen", config "es" gives "textoes". Errors are
    ''' logged, leaving whatever MiIdioma was assigned.
    ''' </summary>
    Protected Sub pAuxCargarIdioma()
        Try
            MiIdioma = New cSysIdioma(BaseDatos, Habilitado("CONFIG_IDIOMA_ANIADIR_NUEVAS"), Get_ConfigValue2LongValue("CONFIG_TIMESTAMP_CATALOGOS", 30))
            Dim aId As String = Me.IdiomaPantallaDeLogin

            If Not Me.MiEmpleadoObject Is Nothing Then
                If cUtilCadena.IsNull(MiEmpleadoObject.DiccionarioAdicional) Then
                    aId = MiEmpleadoObject.Idioma
                Else
                    aId = MiEmpleadoObject.DiccionarioAdicional

                End If

            End If
            If cUtilCadena.IsNull(aId) Then
                aId = Get_ConfigValue2("CONFIG_IDIOMA")

            Else
                aId = "texto" & aId

            End If
            If Not aId.ToLower.Trim.StartsWith("texto") Then
                aId = "texto" & aId
            End If
            MiIdioma.CargarIdioma(aId.ToLower.Trim, Nothing)
        Catch ex As Exception
            TrataError(ex, "pAuxCargarIdioma")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the language catalogue and forces it, plus any organigram already built, to
    ''' refresh; organigrams never built are left to their lazy load.
    ''' </summary>
    Public Sub ActualizarVariablesEstaticas()
        Try
            pAuxCargarIdioma()

            If MiIdioma IsNot Nothing Then
                MiIdioma.ForzarActualizacion(MiIdioma.ColumnaIdioma)
            End If
            If pOrganigramaAreas IsNot Nothing Then
                pOrganigramaAreas.ForzarActualizacion()

            End If
            If pOrganigramaEmpleados IsNot Nothing Then
                pOrganigramaEmpleados.ForzarActualizacion()

            End If
        Catch ex As Exception
            TrataError(ex, "ActualizarVariablesEstaticas")
        End Try
    End Sub


    Public Function GetIcono(ByVal aIdIcono As String) As cIcono

        ' Icon catalogue built on first use; both reset methods clear it.
        If MisIconos Is Nothing Then MisIconos = New cCatalogIcono(Me.BaseDatos)
        Return MisIconos.Get_Icono(aIdIcono)
    End Function

    '@Expansion: Devuelve_Botones
    Public ReadOnly Property GetProcesoBotonesXDefecto() As cCatalogProcesoBotones
        Get

            ' Default process buttons built once; both reset methods clear them.
            If pDefProcesoAcciones Is Nothing Then
                pDefProcesoAcciones = New cCatalogProcesoBotones(Me)

            End If

            Return pDefProcesoAcciones
        End Get
    End Property

    Public ReadOnly Property GetReportingConfig As cConfigReporting
        Get
            ' Not cached here: every read calls cConfigReporting.GetReportingConfig.
            Return cConfigReporting.GetReportingConfig(Me)
        End Get

    End Property

    ''' <summary>
    ''' Picks the schema generator from two settings, defaults "1" and "BDPLAN". Mode "2" with
    ''' BDPLAN does nothing, "3" with BDPLAN generates for the named form, "1" runs the full V1
    ''' procedure whatever the route, and every other combination, such as "3" with another route or
    ''' "0", does nothing. NBFormulario is only used by mode 3.
    ''' </summary>
    Public Sub ActualizarEsquemaXML(ByVal NBFormulario As String)
        Dim pUsarEsquemaXML As String = Me.Get_ConfigValue2String("CONFIG_FORM_USAR_ESQUEMA_XML", "1")
        Dim pUsarEsquemaXMLRuta As String = Me.Get_ConfigValue2String("CONFIG_FORM_USAR_ESQUEMA_XML_RUTA", "BDPLAN")

        If pUsarEsquemaXML = "2" And pUsarEsquemaXMLRuta = "BDPLAN" Then
            '//No hacer nada, ya se genero al cambiar la maqueta
        ElseIf pUsarEsquemaXML = "3" And pUsarEsquemaXMLRuta = "BDPLAN" Then

            GenerarEsquemaXMLV3(NBFormulario)

        ElseIf pUsarEsquemaXML = "1" Then
            GenerarEsquemaXMLV1()

        ElseIf pUsarEsquemaXML = "0" Then

        End If
    End Sub
    ''' <summary>
    ''' Runs only on databases whose type is "sql server"; other types return silently. Failures are
    ''' logged, not thrown.
    ''' </summary>
    Public Sub GenerarEsquemaXMLV1()
        Try
            'No esta contemplado en ORACLE
            If BaseDatos.type <> "sql server" Then Exit Sub
            BaseDatos.EjecutarPA("PLAN_PC_GENERARESQUEMAXML", Nothing)
        Catch ex As Exception
            TrataError(ex, "GenerarEsquemaXMLV1")
        End Try
    End Sub
    ''' <summary>
    ''' Per-form variant: passes the form name and BuscarHijos 0 to its stored procedure, with the
    ''' same database restriction.
    ''' </summary>
    Public Sub GenerarEsquemaXMLV1(ByVal NbForm As String)
        Try
            'No esta contemplado en ORACLE
            If BaseDatos.type <> "sql server" Then Exit Sub
            Dim nParam As New Dictionary(Of String, Object)
            nParam.Add("Formulario", NbForm)
            nParam.Add("BuscarHijos", 0)

            BaseDatos.EjecutarPA("PLAN_PC_GENERARESQUEMAXMLFORMULARIO", nParam)

        Catch ex As Exception
            TrataError(ex, "GenerarEsquemaXMLV1")
        End Try
    End Sub

    Public Sub GenerarEsquemaXMLV3(ByVal NBFormulario As String)
        Try
            ' An empty name first generates the complete schema; the simple per-form generation
            ' below then runs in every case.
            If cUtilCadena.IsNull(NBFormulario) Then
                cEsquemaXMLGenerador.GenerarEsquemaXML_Completo(Me, String.Empty, String.Empty)
            End If

            cEsquemaXMLGenerador.GenerarEsquemaXML_FormularioSimple(Me, NBFormulario, cSys_EsquemaXMLBase.eVersionEsquemaXML._Sindefinir)

        Catch ex As Exception
            TrataError(ex, "GenerarEsquemaXMLDPLANV2")
        End Try
    End Sub

    'Comprueba si el explorador es InternetExplorer o no
    Function EsExplorer() As Boolean
        ' Needs both browser name and version; the names "ie" and "internetexplorer" count in any
        ' case.
        If cUtilCadena.IsNull(Browser) Or cUtilCadena.IsNull(BrowserVersion) Then
            Return False
        Else
            Return Browser.ToLower.Trim = "ie" Or Browser.ToLower.Trim = "internetexplorer"
        End If

    End Function
    Function GetExplorerVersion() As String
        ' Major version is the text before the first dot: "11.0" gives "11", "8" gives "8", empty
        ' gives empty.
        Return BrowserVersion.Split(".")(0)
    End Function

    Function EsExplorer6YalesVale() As Boolean
        If EsExplorer() Then
            Return GetExplorerVersion() = "6"
        Else
            Return False
        End If
    End Function
    Function EsLaMierdaDelExplorer7() As Boolean
        If EsExplorer() Then
            Return GetExplorerVersion() = "7"
        Else
            Return False
        End If
    End Function
    Function EsExplorer8() As Boolean
        If EsExplorer() Then
            Return GetExplorerVersion() = "8"
        Else
            Return False
        End If
    End Function
    Function EsExplorer9() As Boolean
        If EsExplorer() Then
            Return GetExplorerVersion() = "9"
        Else
            Return False
        End If
    End Function

    Function EsExplorer10() As Boolean
        If EsExplorer() Then
            Return GetExplorerVersion() = "10"
        Else
            Return False
        End If
    End Function
    Function EsExplorer11() As Boolean
        If EsExplorer() Then
            Return GetExplorerVersion() = "11"
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True for versions 6 through 10 exactly: each _O_Menor check tests its own version and then
    ''' the next lower one, ending at 7 and 6. Version "5" or "11", or any other browser, gives
    ''' False.
    ''' </summary>
    Public Function EsExplorer10_O__Menor() As Boolean
        If EsExplorer10() Then
            Return True
        ElseIf EsExplorer9_O__Menor() Then
            Return True
        Else
            Return False
        End If


    End Function
    Public Function EsExplorer9_O__Menor() As Boolean
        If EsExplorer9() Then
            Return True
        ElseIf EsExplorer8_O__Menor() Then
            Return True
        Else
            Return False
        End If


    End Function
    Public Function EsExplorer8_O__Menor() As Boolean
        If EsExplorer8() Then
            Return True
        ElseIf EsExplorer7_O_Menor() Then
            Return True
        Else
            Return False
        End If

    End Function
    Public Function EsExplorer7_O_Menor() As Boolean
        If EsLaMierdaDelExplorer7() Then
            Return True
        ElseIf EsExplorer6YalesVale() Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Nos dice el formato de fecha que se ha de utilizar. Teniendo en cuenta
    ''' si hay opción o no.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FormatoFecha() As String
        Get
            ' With CONFIG_CULTURA the culture only decides the order of day, month and year; the
            ' separator is always "/" and the year width comes from FORMATO_FECHA_YEAR, anything
            ' but "yy" becoming "yyyy". Examples: "M/d/yyyy" fails the first pattern and gives
            ' "MM/dd/yyyy"; "dd.MM.yyyy" gives "dd/MM/yyyy"; "yyyy-MM-dd" gives "yyyy/MM/dd". A
            ' pattern matching none falls through. Needs MiEmpleadoObject.
            If Me.Habilitado("CONFIG_CULTURA") Then
                Dim shortdatePattern As String = MiEmpleadoObject.CultureInfo.DateTimeFormat.ShortDatePattern()
                Dim AnnoYear As String = Me.Get_ConfigValue2String("FORMATO_FECHA_YEAR", "yyyy").ToLower.Trim()
                AnnoYear = IIf(AnnoYear <> "yy" And AnnoYear <> "yyyy", "yyyy", AnnoYear)
                If shortdatePattern Like "d*M*y*" Then
                    Return "dd/MM/" & AnnoYear
                ElseIf shortdatePattern Like "M*d*y*" Then
                    Return "MM/dd/" & AnnoYear
                ElseIf shortdatePattern Like "y*M*d" Then
                    Return AnnoYear & "/MM/dd"
                End If
            End If

            ' Without culture, or when no pattern matched: the configured format if FORMATO_FECHA
            ' is enabled, else "dd/MM/yyyy".
            If Habilitado("FORMATO_FECHA") Then
                Return Get_ConfigValue2String("FORMATO_FECHA", "dd/MM/yyyy")
            Else
                Return "dd/MM/yyyy"
            End If
        End Get
    End Property
    Public ReadOnly Property FormatoFechaHora() As String
        Get
            ' Date and time joined by one space, "dd/MM/yyyy HH:mm" with all defaults.
            Return FormatoFecha & " " & FormatoHora
        End Get
    End Property
    Public ReadOnly Property FormatoFechaHoraSegundos() As String
        Get
            If Habilitado("FORMATO_HORASEG") Then
                Return FormatoFecha & " " & Get_ConfigValue2String("FORMATO_HORASEG", "HH:mm:ss")
            Else
                Return FormatoFecha & " HH:mm:ss"
            End If
        End Get

    End Property

    Public ReadOnly Property FormatoHora() As String
        Get
            If Habilitado("FORMATO_HORA") Then
                Return Get_ConfigValue2String("FORMATO_HORA", "HH:mm")
            Else
                Return "HH:mm"
            End If
        End Get
    End Property

    Public ReadOnly Property FormatoHoraSegundos() As String
        Get
            If Habilitado("FORMATO_HORASEG") Then
                Return Get_ConfigValue2String("FORMATO_HORASEG", "HH:mm:ss")
            Else
                Return "HH:mm:ss"
            End If
        End Get
    End Property

    Public ReadOnly Property Cultura() As System.Globalization.CultureInfo
        Get
            ' Needs an employee or developer; there is no fallback culture here.
            Return MiEmpleadoObject.CultureInfo
        End Get
    End Property
    ''' <summary>
    ''' Nos devuelve la cadena que hay que usar en Office para que muestre el formato correcto.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property msoNumberFormat_Entero() As String
        Get
            ' Office number formats use backslash-escaped literals. With culture the group
            ' separator is inserted, so "," gives "\#\,\#\#0"; without it the fixed "\#\.\#\#0" is
            ' used.
            If Me.Habilitado("CONFIG_CULTURA") Then
                With Cultura
                    Return "\#\" & .NumberFormat.NumberGroupSeparator & "\#\#0"
                End With

            Else
                Return "\#\.\#\#0"
            End If
        End Get
    End Property

    Public ReadOnly Property msoNumberFormat_Decimal(ByVal NumDec As Integer) As String
        Get
            ' With culture the decimal part is appended only for NumDec above 0: separator "." and
            ' NumDec 2 give "\#\,\#\#0.00". Without culture NumDec 2 gives "\#\.\#\#0.00".
            If Me.Habilitado("CONFIG_CULTURA") Then
                Return msoNumberFormat_Entero & IIf(NumDec > 0, Cultura.NumberFormat.NumberDecimalSeparator & "".PadLeft(NumDec, "0"c), String.Empty)


            Else
                Return "\#\.\#\#0." & "".PadLeft(NumDec, "0")
            End If
        End Get
    End Property

    Public ReadOnly Property msoNumberFormat_DateFormat() As String
        Get
            ' Escapes slashes and lower-cases the month code: "dd/MM/yyyy" becomes "dd\/mm\/yyyy".
            Return Me.FormatoFecha.Replace("/", "\/").Replace("MM", "mm")

        End Get
    End Property
    Public ReadOnly Property SeparadorDecimales() As String
        Get
            ' With culture off, decimals default to "," here and thousands to "." in
            ' SeparadorMiles.
            If Me.Habilitado("CONFIG_CULTURA") Then
                Return Cultura.NumberFormat.NumberDecimalSeparator

            Else
                Return ","
            End If
        End Get
    End Property

    Public ReadOnly Property SeparadorMiles() As String
        Get
            If Me.Habilitado("CONFIG_CULTURA") Then
                Return Cultura.NumberFormat.NumberGroupSeparator

            Else
                Return "."
            End If
        End Get
    End Property

    <Serializable()> Protected Class RegistroArchivoVALMELOR
        Public Tipo As String
        Public Id As Long
    End Class

    Public Enum EnumAuditAccion
        EnumAuditAccion_Consulta = 1
        EnumAuditAccion_Abrir = 2
        EnumAuditAccion_Modificacion = 3
        EnumAuditAccion_Baja = 4
        EnumAuditAccion_Cerrar = 5
    End Enum

    ''' <summary>
    ''' Values group activities by thousands: 1xxx tareas, 2xxx personal, 3xxx facturación.
    ''' </summary>
    Public Enum EnumAuditActividad
        EnumAuditActividad_Tarea_Tarea = 1001
        EnumAuditActividad_Tarea_Archivo = 1002

        EnumAuditActividad_Personal_Empleado = 2001
        EnumAuditActividad_Personal_Area = 2002

        EnumAuditActividad_Fact_PreciosCosteObjetivoContrato = 3001
        EnumAuditActividad_Fact_HojaHoras = 3002
        EnumAuditActividad_Fact_CierreFacturacion = 3003
    End Enum

    Public Function EstablecerTipoValWS() As String
        ' First "|" segment of CONFIG_TIPO_ACCESOWS, or "ASPX_DISABLED" when the flag is off or
        ' its text is empty.
        If Me.Habilitado("CONFIG_TIPO_ACCESOWS") Then
            '//por defecto deshabilita el WS
            Return Me.Get_ConfigValue2String("CONFIG_TIPO_ACCESOWS", "ASPX_DISABLED").Split("|"c)(0)


        Else
            Return "ASPX_DISABLED"
        End If

    End Function

    Public Function EstablecerTipoValWS_MinutosToken() As Integer
        ' Second "|" segment converted by cUtilCadena.Str2Num with 1 as fallback; no second
        ' segment, or a disabled flag, gives 1. Example: "ASPX_X|4" gives 4.
        If Me.Habilitado("CONFIG_TIPO_ACCESOWS") Then
            '//por defecto deshabilita el WS
            Dim Tmp() As String = Me.Get_ConfigValue2String("CONFIG_TIPO_ACCESOWS", "ASPX_DISABLED").Split("|"c)
            If Tmp.Length <= 1 Then
                '//Por defecto un minuto 
                Return 1
            Else
                '//Siempre en horas 
                Return cUtilCadena.Str2Num(Tmp(1), 1)
            End If

        Else
            Return 1
        End If

    End Function

    Public Function EstablecerTipoVal() As String
        Dim Tmp As String = String.Empty
        ' The configured access type wins when its flag is on and it has text; otherwise the
        ' legacy flag chain decides.
        If Me.Habilitado("CONFIG_TIPO_ACCESO") Then
            Tmp = Me.Get_ConfigValue2("CONFIG_TIPO_ACCESO")
        End If
        If cUtilCadena.IsNull(Tmp) Then
            Return EstablecerTipoVal_OLD()
        Else
            Return Tmp
        End If
    End Function

    Public Function EstablecerTipoVal4Des() As String
        Dim Tmp As String = String.Empty
        ' First segment of CONFIG_DESARROLLO when enabled, else "ASPX_DEFAULT".
        If Me.Habilitado("CONFIG_DESARROLLO") Then
            Tmp = Me.Get_ConfigValue2("CONFIG_DESARROLLO", 0)
        End If
        If cUtilCadena.IsNull(Tmp) Then
            Return "ASPX_DEFAULT"
        Else
            Return Tmp
        End If
    End Function


    ''' <summary>
    ''' Tests one flag per access type in a fixed priority order and returns the first enabled name;
    ''' ASPX_DISABLED beats every other and ASPX_DEFAULT is tested last. No flag enabled gives empty
    ''' text.
    ''' </summary>
    Public Function EstablecerTipoVal_OLD() As String

        If Me.Habilitado("ASPX_DISABLED") Then

            Return "ASPX_DISABLED"

        ElseIf Me.Habilitado("ASPX_DEFUFLDAP") Then
            Return "ASPX_DEFUFLDAP"


        ElseIf Me.Habilitado("ASPX_DEFSYSPROCESSREE") Then
            Return "ASPX_DEFSYSPROCESSREE"

        ElseIf Me.Habilitado("ASPX_DEFBC") Then
            Return "ASPX_DEFBC"

        ElseIf Me.Habilitado("ASPX_DEFISBAN_BANKSPHERE") Then
            Return "ASPX_DEFISBAN_BANKSPHERE"

        ElseIf Me.Habilitado("ASPX_DEFWINDOWS") Then
            Return "ASPX_DEFWINDOWS"

        ElseIf Me.Habilitado("ASPX_DEFPLANTOKEN") Then
            Return "ASPX_DEFPLANTOKEN"

        ElseIf Me.Habilitado("ASPX_DEFCERT") Then
            Return "ASPX_DEFCERT"

        ElseIf Me.Habilitado("ASPX_DEFCERTSENAIN") Then
            Return "ASPX_DEFCERTSENAIN"

        ElseIf Me.Habilitado("ASPX_DEFLDAP") Then
            Return "ASPX_DEFLDAP"

        ElseIf Me.Habilitado("ASPX_DEFLDAP2") Then
            Return "ASPX_DEFLDAP2"

        ElseIf Me.Habilitado("ASPX_DEFLDAP3") Then
            Return "ASPX_DEFLDAP3"

        ElseIf Me.Habilitado("ASPX_DEFLDAP4IRIS") Then
            Return "ASPX_DEFLDAP4IRIS"


        ElseIf Me.Habilitado("ASPX_DEFCUSTOM") Then
            '    //Internet
            Return "ASPX_DEFCUSTOM"

        ElseIf Me.Habilitado("ASPX_DEFLDAP_MULTIPLE") Then
            Return "ASPX_DEFLDAP_MULTIPLE"

        ElseIf Me.Habilitado("ASPX_DEFALIAS") Then
            Return "ASPX_DEFALIAS"

        ElseIf Me.Habilitado("ASPX_DEFSALUDMADRIDLDAP") Then
            Return "ASPX_DEFSALUDMADRIDLDAP"

        ElseIf Me.Habilitado("ASPX_DEFANAVWIN") Then
            Return "ASPX_DEFANAVWIN"

        ElseIf Me.Habilitado("ASPX_DEFANAVWIN_S") Then
            Return "ASPX_DEFANAVWIN_S"


        ElseIf Me.Habilitado("ASPX_DEFLCETELEM") Then
            Return "ASPX_DEFLCETELEM"

        ElseIf Me.Habilitado("ASPX_DEFALIASNVMODE") Then
            '    //genérica, alias no válidos
            Return "ASPX_DEFALIASNVMODE"

        ElseIf Me.Habilitado("ASPX_DEFNVMODE") Then
            '    //genérica, no válidos
            Return "ASPX_DEFNVMODE"

        ElseIf Me.Habilitado("ASPX_DEFAULT_PLAN_ALIAS") Then
            '    //Su especialidad en presentar preguntas o clave de acceso que se pueden contestar con el alias (por ejemplo el apellido) sin que tenga que saberse la clave.
            Return "ASPX_DEFAULT_PLAN_ALIAS"

        ElseIf Me.Habilitado("ASPX_DEFAULT") Then
            '    //Self
            Return "ASPX_DEFAULT"

        Else

            Return String.Empty
        End If


    End Function

    ''' <summary>
    ''' Follows the same priority order as EstablecerTipoVal_OLD, so the first enabled flag decides
    ''' whether the login page shows. Most types answer a fixed True or False; ISBAN, ALIAS and
    ''' ALIASNVMODE depend on other flags. The parameter is forced False unless
    ''' ASPX_LUGARACCESOVARIABLE is enabled; being ByVal, the caller's value stays as it was.
    ''' </summary>
    Public Function MostarPantallaDeLogin(ByVal LugarAccesovariable As Boolean) As Boolean

        If Not Me.Habilitado("ASPX_LUGARACCESOVARIABLE") Then
            LugarAccesovariable = False
        End If

        If Me.Habilitado("ASPX_DISABLED") Then
            Return False

        ElseIf Me.Habilitado("ASPX_DEFUFLDAP") Then
            Return True

        ElseIf Me.Habilitado("ASPX_DEFSYSPROCESSREE") Then
            Return True

        ElseIf Me.Habilitado("ASPX_DEFBC") Then
            Return False

        ElseIf Me.Habilitado("ASPX_DEFISBAN_BANKSPHERE") Then
            ' Example: ISBAN enabled together with ASPX_DEFLDAP2 shows the page, ISBAN alone does
            ' not.
            Return Me.Habilitado("ASPX_DEFAULT") = True Or Me.Habilitado("ASPX_DEFAULT_PLAN_ALIAS") Or Me.Habilitado("ASPX_DEFLDAP2")

        ElseIf Me.Habilitado("ASPX_DEFWINDOWS") Then
            Return False

        ElseIf Me.Habilitado("ASPX_DEFPLANTOKEN") Then
            Return False


        ElseIf Me.Habilitado("ASPX_DEFCERT") Then
            Return False

        ElseIf Me.Habilitado("ASPX_DEFCERTSENAIN") Then
            Return False


        ElseIf Me.Habilitado("ASPX_DEFLDAP") Then
            Return True


        ElseIf Me.Habilitado("ASPX_DEFLDAP2") Then
            Return True

        ElseIf Me.Habilitado("ASPX_DEFLDAP3") Then
            Return True


        ElseIf Me.Habilitado("ASPX_DEFLDAP4IRIS") Then
            Return True


        ElseIf Me.Habilitado("ASPX_DEFCUSTOM") Then
            Return True

        ElseIf Me.Habilitado("ASPX_DEFLDAP_MULTIPLE") Then
            Return True

        ElseIf Me.Habilitado("ASPX_DEFALIAS") Then
            If LugarAccesovariable Then
                Return True
            Else
                Return Me.Habilitado("ASPX_DEFAULT") = True Or Me.Habilitado("ASPX_DEFAULT_PLAN_ALIAS")
            End If


        ElseIf Me.Habilitado("ASPX_DEFSALUDMADRIDLDAP") Then
            Return True

        ElseIf Me.Habilitado("ASPX_DEFANAVWIN") Then
            Return True

        ElseIf Me.Habilitado("ASPX_DEFANAVWIN_S") Then
            Return True

        ElseIf Me.Habilitado("ASPX_DEFLCETELEM") Then
            Return True


        ElseIf Me.Habilitado("ASPX_DEFALIASNVMODE") Then
            Return Me.Habilitado("ASPX_DEFAULT") = True


        ElseIf Me.Habilitado("ASPX_DEFNVMODE") Then
            Return False


        ElseIf Me.Habilitado("ASPX_DEFAULT_PLAN_ALIAS") Then
            Return True

        ElseIf Me.Habilitado("ASPX_DEFAULT") Then
            Return True

        Else
            Return False

        End If


    End Function

    Public ReadOnly Property DataModel() As cDataModel
        Get
            ' Chosen once: the CFD model when the CATALOGFORMULARIODESIGNER view exists or the
            ' connection is Oracle, the other model otherwise. Neither reset method clears it.
            If pDataModel Is Nothing Then
                If BaseDatos.ExisteVista("CATALOGFORMULARIODESIGNER") Then
                    pDataModel = New cDataModel_CFD(BaseDatos)
                ElseIf TypeOf BaseDatos Is cBDOracle Then
                    pDataModel = New cDataModel_CFD(BaseDatos)
                Else
                    pDataModel = New cDataModel_CTALOGFORMULARIODESIGNER(BaseDatos)
                End If
            End If
            Return pDataModel
        End Get
    End Property

    Public ReadOnly Property MiEsquemaXML() As cSys_EsquemaXML
        Get
            If pEsquemaXML Is Nothing Then
                pEsquemaXML = New cSys_EsquemaXML(Me)
                ' A failed LoadDefault leaves the field Nothing, so every read retries the load
                ' until one succeeds.
                If Not pEsquemaXML.LoadDefault() Then

                    pEsquemaXML = Nothing
                End If
            End If
            Return pEsquemaXML
        End Get
    End Property

    Public ReadOnly Property MiEsquemaXMLDev() As cSys_EsquemaXMLDev
        Get
            ' Nothing unless a developer is active; once built, the instance is kept and handed
            ' out again whenever a developer is active.
            If DesarrolloActivo = False Then
                Return Nothing
            Else
                If pEsquemaXMLDev Is Nothing Then
                    pEsquemaXMLDev = New cSys_EsquemaXMLDev(Me)
                End If
                Return pEsquemaXMLDev

            End If

        End Get
    End Property

    Public Sub OutFechaHora()
        ' Records activity for LoginID through cLogin.
        cLogin.Actualizar_OutFechaHora(Me, LoginID)


    End Sub

    ''' <summary>
    ''' Reopens the connection and, at most once per interval, records the user's activity; the
    ''' interval is CONFIG_AUDITORIA_FECHA_ULTIMA_ACTIVIDAD in minutes, default 2. Example: an open
    ''' connection at 10:00 records activity and sets the next allowed time to 10:02, so calls
    ''' before then skip it. The reopen result is returned either way.
    ''' </summary>
    Public Function Reabrir() As Boolean
        Dim VarRet As Boolean = BaseDatos.ReAbrir()
        If BaseDatos.Estado = ConnectionState.Open AndAlso DateTime.Compare(pLastReabrir, DateTime.Now) < 0 Then
            OutFechaHora()
            pLastReabrir = DateTime.Now.AddMinutes(Get_ConfigValue2LongValue("CONFIG_AUDITORIA_FECHA_ULTIMA_ACTIVIDAD", 2))
        End If
        Return VarRet
    End Function

    Public ReadOnly Property Modo_SelectorHora() As String
        Get
            ' First part of CONFIG_SELECTOR_HORA split on cUtilCaracteresEspeciales.SEPARADOR;
            ' only "button", lower-cased and trimmed, selects buttons, anything else the dropdown.
            Dim AuxValor As String = Get_ConfigValue2("CONFIG_SELECTOR_HORA").Split(cUtilCaracteresEspeciales.SEPARADOR)(0).ToLower().Trim()

            If AuxValor = "button" Then
                Return AuxValor
            Else
                Return "dropdown"
            End If
        End Get
    End Property
    ''' <summary>
    ''' The second part is the minute step when numeric and between 1 and 1443; anything else, or no
    ''' second part, gives 15.
    ''' </summary>
    Public ReadOnly Property Modo_SelectorHora_lapso() As Integer
        Get
            Dim AuxValor As String = Get_ConfigValue2("CONFIG_SELECTOR_HORA")
            Dim VarRetArray As String() = AuxValor.Split(cUtilCaracteresEspeciales.SEPARADOR)


            If VarRetArray.Length > 1 Then
                If IsNumeric(VarRetArray(1)) Then
                    Dim val As Integer = CInt(VarRetArray(1))
                    If val > 0 And val < 1444 Then
                        Return val
                    End If
                End If
            End If


            Return 15

        End Get
    End Property
    Public Overridable ReadOnly Property Convertir_Fecha_A_ZonaHoraria() As Boolean
        Get
            ' Needs CONFIG_TIMEZONE and a zone on the current employee or developer object.
            If Not Me.Habilitado("CONFIG_TIMEZONE") Then
                Return False
            Else
                Return Me.MiEmpleadoObject.TimeZone IsNot Nothing
            End If


        End Get

    End Property



    Protected pTimeZoneXdefecto As cTimeZoneInfo = Nothing

    ''' <summary>
    ''' Zone id from CONFIG_TIMEZONE when enabled and non-empty, else the database's zone name, else
    ''' the local system zone, resolved through GetTimeZoneXId. On an exception the error is logged
    ''' and the field's value is returned instead.
    ''' </summary>
    Public ReadOnly Property TimeZoneXDefecto() As cTimeZoneInfo
        Get
            If pTimeZoneXdefecto IsNot Nothing Then
                Return pTimeZoneXdefecto
            Else

                Try
                    Dim zonaId As String = String.Empty

                    If Habilitado("CONFIG_TIMEZONE") Then
                        zonaId = Get_ConfigValue2("CONFIG_TIMEZONE")
                    End If
                    If cUtilCadena.IsNull(zonaId) Then
                        zonaId = pGetStrTimeZoneXSistema()


                    End If
                    Return GetTimeZoneXId(zonaId)

                Catch ex As Exception

                    TrataError(ex, "TimeZoneXDefecto", , True)

                End Try

            End If
            Return pTimeZoneXdefecto
        End Get

    End Property
    Public Function GetTimeZoneXId(ByVal timezoneId As String) As cTimeZoneInfo
        Try

            ' Builds the zone from the lower-cased, trimmed id; when CATALOGTIMEZONE exists its
            ' description is looked up by comparing LOWER(TIMEZONEID) with that id and translated
            ' through GetWord. No matching row keeps the description from Create; an error returns
            ' Nothing.
            Dim i As cTimeZoneInfo = cTimeZoneInfo.Create(timezoneId.ToLower.Trim)
            If Me.DataModel.Existe("CATALOGTIMEZONE") Then

                Dim QGen As cQueryGen
                QGen = BaseDatos.NewQueryGenerator()
                QGen.Table = "CATALOGTIMEZONE"
                Dim Pid As cQueryGen.cParam = QGen.AddParam("PTZ", timezoneId.ToLower.Trim)
                QGen.WhereCondition.Booleancond = cQueryGen.eBooleanCond.SOLVETRABase_And
                QGen.WhereCondition.Condiciones.Add(
                        New cQueryGen.cCond(New cQueryGen.cExpFuncion("LOWER", cQueryGen._Str2ColExp("TIMEZONEID")),
                                            cQueryGen.eTipoCond.SOLVETRABase_Igual,
                                            Pid))
                QGen.DbgTipo = CDebugItem.eTipoCodigo.SOLVETRABase
                QGen.DbgInfo = DbgInfo("GetTimeZoneXId", timezoneId)


                Dim rs As cSelect_ = QGen.Build_And_Execute_Select()
                If Not rs.EOF Then
                    i.Descripcion = Me.GetWord(rs.Campo("DESCRIPCION").ToString, Nothing)
                End If

                rs.Close()
            End If

            Return i
        Catch ex As Exception
            TrataError(ex, DbgInfo("GetTimeZoneXId", timezoneId))
            Return Nothing

        End Try
    End Function

    Protected Function pGetStrTimeZoneXSistema() As String
        '//metemos aquí la lógica para determinar una zona horaria en función del sistema. en función de BBDD y sistema de Windows
        '//si en BBDD hay definido nos vale
        Dim zonaId As String = BaseDatos.TimeZoneName()

        If cUtilCadena.IsNull(zonaId) Then
            '//Si en la BBDD no hay definido cogemos la del sistema.
            zonaId = cTimeZoneInfo.LocalTimeZoneId
        End If
        Return zonaId
    End Function


    Protected pTimeZonesUtilizadas As Dictionary(Of String, cTimeZoneInfo) = Nothing

    ''' <summary>
    ''' Cached after the first successful build; a failed build returns Nothing, which leaves the
    ''' cache empty so the next call tries again.
    ''' </summary>
    Public Overridable Function Get_TimeZonesUtilizadas() As Dictionary(Of String, cTimeZoneInfo)
        If pTimeZonesUtilizadas Is Nothing Then
            pTimeZonesUtilizadas = pGet_TimeZonesUtilizadas()
        End If

        Return pTimeZonesUtilizadas
    End Function


    ''' <summary>
    ''' Lists the zones worth offering: favourite CATALOGTIMEZONE rows ordered by ID when the
    ''' FAVORITO column exists, otherwise the distinct zones of enabled users whose contract row has
    ''' C.FBAJA null or 0, joined to the catalogue for names. Column 0 is the zone id and column 2
    ''' the description either way. Ids are lower-cased, duplicates keep the first row, and the
    ''' default zone is added if missing.
    ''' </summary>
    Protected Overridable Function pGet_TimeZonesUtilizadas() As Dictionary(Of String, cTimeZoneInfo)

        Dim dc As New Dictionary(Of String, cTimeZoneInfo)


        Try
            Dim MiTimeZone As cTimeZoneInfo

            MiTimeZone = Me.MiEmpleadoObject.TimeZone

            '//En local también puede haber zonas horarias diferentes
            Dim QGen As cQueryGen
            QGen = BaseDatos.NewQueryGenerator()
            QGen.TipoOperacion = cQueryGen.eTipoOperacion.SOLVETRABase_select

            If Me.DataModel.Existe("CATALOGTIMEZONE", "FAVORITO") Then
                QGen.Table = "CATALOGTIMEZONE"
                QGen.Columnas.Add(New cQueryGen.cExpCol("TIMEZONEID"))
                QGen.Columnas.Add(New cQueryGen.cExpCol("NOMBRE"))
                QGen.Columnas.Add(New cQueryGen.cExpCol("DESCRIPCION"))
                QGen.Columnas.Add(New cQueryGen.cExpCol("ID"))
                QGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("FAVORITO=1"))
                QGen.OrderBy.Add(New cQueryGen.cExpCol("ID"))
            Else
                QGen.Distinct = True
                QGen.Table = "PERSONAL"
                QGen.AliasAs = "P"

                'DISTINCT
                QGen.Columnas.Add(New cQueryGen.cExpCol("TIMEZONE", String.Empty, "U"))
                QGen.Columnas.Add(New cQueryGen.cExpCol("NOMBRE", String.Empty, "TZ"))
                QGen.Columnas.Add(New cQueryGen.cExpCol("DESCRIPCION", String.Empty, "TZ"))
                QGen.Columnas.Add(New cQueryGen.cExpCol("ID", String.Empty, "TZ"))

                QGen.Joins.Add(New cQueryGen.cJoin("C", "CONTRATO", cQueryGen.eTipoJoin.SOLVETRABase_Joinright,
                            cQueryGen._Str2SimpleCond("C.DNI=P.DNI")))
                QGen.Joins.Add(New cQueryGen.cJoin("U", "USUARIO", cQueryGen.eTipoJoin.SOLVETRABase_Joinright,
                            cQueryGen._Str2SimpleCond("U.DNI=P.DNI")))
                QGen.Joins.Add(
                    New cQueryGen.cJoin("TZ", "CATALOGTIMEZONE", cQueryGen.eTipoJoin.SOLVETRABase_JoinLeft,
                                        New cQueryGen.cCond(New cQueryGen.cExpFuncion("LOWER",
                                                                                      cQueryGen._Str2ColExp(
                                                                                          "TZ.TIMEZONEID")),
                                                            cQueryGen.eTipoCond.SOLVETRABase_Igual,
                                                            New cQueryGen.cExpFuncion("LOWER", cQueryGen._Str2ColExp("U.TIMEZONE")))))


                QGen.WhereCondition.Booleancond = cQueryGen.eBooleanCond.SOLVETRABase_And
                QGen.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpFuncion("ISNULL", "C.FBAJA", 0),
                                                                        cQueryGen.eTipoCond.SOLVETRABase_Igual,
                                                                        CStr(0)))
                QGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("U.HABILITADO=1"))
                QGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("U.TIMEZONE  IS Not NULL"))

                QGen.OrderBy.Add(New cQueryGen.cExpCol("ID", Nothing, "TZ"))
            End If


            QGen.DbgInfo = DbgInfo("pGet_TimeZonesUtilizadas")
            QGen.DbgTipo = CDebugItem.eTipoCodigo.SOLVETRABase

            Dim rs As cSelect_ = QGen.Build_And_Execute_Select()

            Dim xTimeZoneUsuario As cTimeZoneInfo
            While Not rs.EOF
                If cUtilCadena.IsNotNull(rs.Campo(0).ToString) Then
                    ' A row whose id cannot be turned into a zone is skipped instead of ending the
                    ' list.
                    Try
                        Dim idTZ As String = rs.Campo(0).ToString.Trim.ToLower
                        If Not dc.ContainsKey(idTZ) Then
                            xTimeZoneUsuario = cTimeZoneInfo.Create(idTZ)
                            xTimeZoneUsuario.Descripcion = Me.GetWord(rs.Campo(2).ToString, Nothing)
                            dc.Add(xTimeZoneUsuario.Id, xTimeZoneUsuario)
                        End If

                    Catch ex As Exception

                    End Try


                End If


                rs.MoveNext()

            End While
            rs.Close()
            ' Resolved after the query rows, so it is only added when no row already produced the
            ' same id.
            Dim pxDefecto As cTimeZoneInfo = Me.TimeZoneXDefecto
            If pxDefecto IsNot Nothing Then
                If Not dc.ContainsKey(pxDefecto.Id) Then
                    dc.Add(pxDefecto.Id, pxDefecto)
                End If
            End If

            Return dc


        Catch ex As Exception
            TrataError(ex, "pGet_TimeZonesUtilizadas")
            Return Nothing
        End Try

    End Function

    Public ReadOnly Property NoIncluirEnIframe() As String
        Get
            ' Read once from SEGURIDAD_NOFRAME, default "DENY". Only "DENY", "SAMEORIGIN",
            ' "HREFPARENT" or text starting "ALLOW-FROM" are kept; anything else, e.g. "NONE",
            ' becomes "DENY". Neither reset method clears it.
            If cUtilCadena.IsNull(pIncluirEnIframe) Then
                pIncluirEnIframe = Me.Get_ConfigValue2String("SEGURIDAD_NOFRAME", "DENY")
                If Not (pIncluirEnIframe = "DENY" Or pIncluirEnIframe = "SAMEORIGIN" Or pIncluirEnIframe = "HREFPARENT" Or pIncluirEnIframe.StartsWith("ALLOW-FROM")) Then
                    pIncluirEnIframe = "DENY"
                End If
                Return pIncluirEnIframe
            Else
                Return pIncluirEnIframe
            End If
        End Get
    End Property
    Protected pBasicTypes As cCatalogFormularioTiposDeDatosPredefinidos = Nothing
    Public Function GetBasicType(ByVal aIdTipo As String) As cCatalogFormularioTipoDatos

        ' Predefined type catalogue built once on first use.
        If pBasicTypes Is Nothing Then pBasicTypes = New cCatalogFormularioTiposDeDatosPredefinidos(Me)
        Return pBasicTypes.GetBTipo(aIdTipo)
    End Function

    ''' <summary>
    ''' With the flag enabled the configured comma list is a deny list; with it off the same list
    ''' acts as an allow list and every other extension is refused. The extension is compared
    ''' lower-cased and without its dot, so "a.EXE" is checked as "exe". Example: flag off and list
    ''' "pdf,docx" refuses "a.exe" and accepts "a.pdf". A refusal also fills mensaje with the
    ''' translated text plus the extension.
    ''' </summary>
    Public Function ComprobarSiFicheroEsDeUnTipoProhibido(ByVal Nombrefichero As String, ByRef mensaje As String) As Boolean
        mensaje = String.Empty
        Dim aTiposPrmodos As String = Me.Get_ConfigValue2("SEGURIDAD_TIPOS_DE_FICHERO_PROHIBIDOS").Trim
        Dim aticheroinfo As New System.IO.FileInfo(Nombrefichero)
        Dim aExtensionFichero As String = aticheroinfo.Extension.ToLower.Trim.Replace(".", "")

        Dim prohibido As Boolean
        ' Esto que viene por configuración querra decir todos estos y no me dejes meter esos

        If Me.Habilitado("SEGURIDAD_TIPOS_DE_FICHERO_PROHIBIDOS") Then
            prohibido = cUtilCadena.ListaSeparadaConComasContiene(aTiposPrmodos, aExtensionFichero)
        Else
            '            //tipos permitidos y lo demás no
            prohibido = Not (cUtilCadena.ListaSeparadaConComasContiene(aTiposPrmodos, aExtensionFichero))
        End If
        If prohibido Then

            mensaje = Me.GetWord("¬El tipo de fichero no está permitido") & " (." & aExtensionFichero & ")"
        End If
        Return (prohibido)

    End Function


End Class
