' Loads, edits, checks rights on and saves one agenda activity, keeping header fields in public
' members and related data in caches that are filled lazily. LoadXId or LoadXRow fill the header
' from VIEW_TAREA_TRABAJO_LARGA and drop cached related objects; Participantes, Respuestas,
' Archivos, Proceso, Creador and the like read the database on first use or when asked to refresh.
' Save validates, checks FACT for concurrent edits, inserts or updates AGENDA, then writes
' participants, files and process or form data in that order. Most rights checks compare
' MiCom.MiContratoId with the creator, the incorporating contract and the superadministrator flag.
Option Explicit On
Imports System.Net
Imports _Comunes


''' <summary>
''' Marked Serializable, with pContactos excluded by NonSerialized. DefaultMember names
''' ProcesoBotones as the type's default member for reflection and late-bound callers.
''' </summary>
<Serializable(), Reflection.DefaultMember("ProcesoBotones")> _
Public Class cAgenda
  Inherits cClaseBaseConCCom
#Region " Miembros y Constantes"

  Public Const ID_CONTRATO_SISTEMA As String = "-1"
  ''' <summary>
  ''' Returned through Save's Mensaje when EsModificacionConcurrente finds a newer FACT in the
  ''' database; it carries the same ¬ prefix as the texts of strXEstadoActividad and the word passed
  ''' to MiCom.GetWord.
  ''' </summary>
  Public Const ERR_ACTUALIZACION As String = "¬Los datos no pueden guardarse, han sido modificados simultáneamente por otro proceso con fecha más reciente"
#End Region
#Region " Propiedades "

  ''' <summary>
  ''' Empty until the activity exists in AGENDA, and many members branch on it: Participantes builds
  ''' an in-memory list, Save inserts instead of updating, AddRespuesta and Delete do nothing. Only
  ''' LoadXRow, the insert in Save and LimpiarIds change it.
  ''' </summary>
  Protected pIdAgenda As String = String.Empty
  ''' <summary>
  ''' Fecha and Hora are separate objects: Save stores Fecha as a yyyyMMdd integer and Hora as an
  ''' HHmm integer, so 09:30 becomes 930 and a missing time becomes 0.
  ''' </summary>
  Public Fecha As New _Comunes.cALVAVEXFecha
  Public Hora As New _Comunes.cALVAVEXFecha
  ''' <summary>
  ''' Minutes: ActividadParticipantesXFecha adds this value with AddMinutes to get an end time.
  ''' </summary>
  Public DuracionEstimada As Integer = 0
  Public Asunto As String = String.Empty
  ''' <summary>
  ''' Decides which branch Save takes (process or form), which Formulario is loaded, the checks in
  ''' EsValido and the fallback text of Titulo.
  ''' </summary>
  Public Tipo As eCatalogAgenda
  Public IdCliente As String = String.Empty
  Public NbCliente As String = String.Empty

  ''' <summary>
  ''' Id and cached object pair: the IdProyecto setter and LoadXRow clear pProyecto whenever the id
  ''' changes, so Proyecto reloads it.
  ''' </summary>
  Protected pIdProyecto As String = String.Empty
  Protected pProyecto As cProyecto = Nothing
  Public NBProyecto As String = String.Empty

  ''' <summary>
  ''' Id of the activity this one was created from (ORIGEN column); CrearSiguiente sets it on the
  ''' new activity and ActividadesSiguientes searches by it in the other direction.
  ''' </summary>
  Protected pIdAnterior As String = String.Empty
  Protected pAnterior As cAgenda = Nothing
  ''' <summary>
  ''' Cached result of ActividadesSiguientes; LoadXRow and CrearSiguiente set it to Nothing so the
  ''' next Siguientes call queries again.
  ''' </summary>
  Protected pSiguientes As Collection = Nothing
  ''' <summary>
  ''' Creator's DNI as read from CREADOR. Save inserts CInt(DNICreador), so the value must be
  ''' numeric text for an insert to succeed.
  ''' </summary>
  Protected pDNICreador As String = String.Empty
  Protected pCreador As cEmpleado = Nothing
  Public TipoNotificacion As String = String.Empty
  Public AutorizadoAddParticipantes As Boolean = False
  ''' <summary>
  ''' Last update stamp. Save and Actualizar_FechaDeActualizacion write it as 12-character
  ''' yyyyMMddHHmm text, and EsModificacionConcurrente compares the stored stamp with this copy.
  ''' </summary>
  Public Fact As New _Comunes.cALVAVEXFecha
  ''' <summary>
  ''' Creation stamp; Save sets it to the database time only when inserting.
  ''' </summary>
  Public FNew As New _Comunes.cALVAVEXFecha
  ''' <summary>
  ''' Header copy of the current participant's minutes: Save writes it into
  ''' ParticipanteActual.Minutos, and a participant with Minutos above zero shows as Finalizado in
  ''' EstadoActividad.
  ''' </summary>
  Public Minutos As Integer = 0
  Public IdActividad As String = String.Empty
  Public NbActividad As String = String.Empty
  ''' <summary>
  ''' Decimal text of the integer MODO column, filled by LoadXRow and CrearXMacro.
  ''' </summary>
  Public Modo As String = String.Empty
  Public Marca As Boolean = False
  Public Confirmado As Boolean = False

  ''' <summary>
  ''' Participants keyed by the string form of their contract id, the key that ParticipanteActual,
  ''' AddParticipante and SaveParticipantes look up.
  ''' </summary>
  Protected pParticipantes As Collection = Nothing
  ''' <summary>
  ''' Response cache filled by Respuestas; what it holds depends on visibility flags read at load
  ''' time.
  ''' </summary>
  Protected pRespuestasGuardadas As ArrayList = Nothing
  ''' <summary>
  ''' File cache filled by Archivos: stored files are keyed by their Id, files queued by AddArchivo
  ''' by the hash of their local path.
  ''' </summary>
  Protected pArchivos As Collection = Nothing
  Protected pSolicitudesDeRespuesta As Collection = Nothing
  ''' <summary>
  ''' Not serialized, so after deserialization it is Nothing and Contactos reads the list again.
  ''' </summary>
  <NonSerialized()>
  Protected pContactos As Collection = Nothing
  ''' <summary>
  ''' Only used when Tipo is Proceso; set by Proceso on first read or by NuevoProceso.
  ''' </summary>
  Protected pProceso As cProceso = Nothing
  Protected pFormulario As cCatalogFormulario = Nothing
  Protected pProcesoBotones As cCatalogProcesoBotones = Nothing
#End Region

#Region " Constructores "
  ''' <summary>
  ''' An instance starts with no IdAgenda and empty caches; LoadXId, LoadXRow or Save give it an
  ''' identity.
  ''' </summary>
  Sub New(ByRef Com As cComunArea)
    MyBase.New(Com)
  End Sub
#End Region
#Region " Procedimientos Privados "
  ''' <summary>
  ''' Builds the base select over VIEW_TAREA_TRABAJO_LARGA aliased A with every column LoadXRow
  ''' reads; callers add their own WHERE conditions. LoadXId narrows by CONTRATO and
  ''' ActividadesSiguientes skips repeated ids, since the view can hold more than one row per
  ''' activity.
  ''' </summary>
  Protected Shared Function pSQL_LOAD(ByVal aCom As cComunArea) As _Comunes.cQueryGen
    Dim SQL As _Comunes.cQueryGen = aCom.BaseDatos.NewQueryGenerator
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("ID",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("FECHA",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("HORA",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("DURACIONESTIMADA",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("ASUNTO",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("TIPO",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("CLIENTE",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("NBCLIENTE",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("PROYECTO",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("NBPROYECTO",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("ORIGEN",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("CREADOR",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("NBCREADOR",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("APELLCREADOR",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("TIPONOTIFICACION",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("AUTORIZADOADDPARTICIPANTES",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("FACT",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("FNEW",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("MINUTOS",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("ACTIVIDAD",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("NBACTIVIDAD",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("MODO",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("MARCA",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("FULTACC",, "A"))
    SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("CONFIRMADO",, "A"))
    SQL.Table = "VIEW_TAREA_TRABAJO_LARGA"
    SQL.AliasAs = "A"
    Return SQL
  End Function
#End Region
#Region " Funciones y Procedimientos Públicos "


  ''' <summary>
  ''' Built once from this activity and reused; ForzarRefresco builds a new catalog object.
  ''' </summary>
  ReadOnly Property ProcesoBotones(Optional ByVal ForzarRefresco As Boolean = False) As cCatalogProcesoBotones
    Get
      If pProcesoBotones Is Nothing Or ForzarRefresco Then
        pProcesoBotones = New cCatalogProcesoBotones(Me)
      End If
      Return pProcesoBotones
    End Get
  End Property

  ''' <summary>
  ''' Short label: date as dd/MM/yyyy, time as HH:mm, then Asunto and NbActividad. When those two
  ''' are both blank the id takes their place, so an activity with no subject and id 57 ends in 57;
  ''' the whole text is trimmed.
  ''' </summary>
  Public ReadOnly Property Descripcion_() As String
    Get
      Dim txt As String = String.Empty
      If Not Fecha Is Nothing Then
        txt &= " " & Fecha.ToString("dd/MM/yyyy")
      End If
      If Not Hora Is Nothing Then
        txt &= " " & Hora.ToString("HH:mm")
      End If
      Dim Txt2 As String = Me.Asunto & " " & NbActividad
      ' Trimming first lets a blank Asunto with an empty NbActividad leave an empty string and
      ' trigger the id fallback.
      Txt2 = Txt2.Trim
      If cUtilCadena.IsNull(Txt2) Then
        Txt2 = Me.IdAgenda
      End If
      txt &= " " & Txt2
      txt = txt.Trim
      Return txt

    End Get
  End Property

  ''' <summary>
  ''' Following activities limited to the current participant's contract and cached.
  ''' ActividadesSiguientes returns Nothing on any error, and a Nothing result makes the next read
  ''' query again.
  ''' </summary>
  ReadOnly Property Siguientes(Optional ByVal ForzarRefresco As Boolean = False) As Collection
    Get
      If pSiguientes Is Nothing Or ForzarRefresco Then
        pSiguientes = cAgenda.ActividadesSiguientes(Me.IdAgenda, MiCom, ParticipanteActual.ContratoId)
      End If
      Return pSiguientes
    End Get
  End Property
  ''' <summary>
  ''' Loaded on first read from pIdAnterior. A failed load leaves pAnterior Nothing, so each later
  ''' read tries again; an empty id returns Nothing without a query.
  ''' </summary>
  Public ReadOnly Property Anterior() As cAgenda
    Get
      If pAnterior Is Nothing And pIdAnterior <> "" Then
        pAnterior = New cAgenda(MiCom)
        If Not pAnterior.LoadXId(pIdAnterior) Then
          pAnterior = Nothing
        End If
      End If
      Return Me.pAnterior
    End Get
  End Property

  Public Property IdAnterior() As String
    Get
      Return Me.pIdAnterior
    End Get
    Set(ByVal value As String)
      ' Only a real change drops the cached Anterior, so assigning the same id keeps the loaded
      ' object.
      If value <> Me.IdAnterior Then
        Me.pIdAnterior = value
        Me.pAnterior = Nothing
      End If
    End Set
  End Property
  ''' <summary>
  ''' For a process with a loaded Proceso the form of its current phase is returned and pFormulario
  ''' is left alone. Otherwise the form named Apunte. plus the catalog key for Tipo is loaded once
  ''' for this activity id and kept in pFormulario.
  ''' </summary>
  Public ReadOnly Property Formulario() As cCatalogFormulario
    Get
      If Me.Tipo = eCatalogAgenda.Proceso And Not Me.Proceso Is Nothing Then
        Return Me.Proceso.CatalogFase.Formulario

      Else
        If pFormulario Is Nothing Then
          Dim NombreClave As String = MiCom.CatalogAgenda.NombreClaveParaFormularioAsociado(Me.Tipo)
          pFormulario = New cCatalogFormulario(Me.MiCom)
          If Not pFormulario.LoadXNombre("Apunte." & NombreClave, Nothing, True, True, Me.IdAgenda, String.Empty, True) Then
            ' A failed load is not cached, as in Anterior and Proyecto: Save reads the cache.
            pFormulario = Nothing
            Return Nothing
          End If
        End If
        Return pFormulario
      End If
    End Get
  End Property
  ''' <summary>
  ''' Same lazy pattern as Anterior: loads from pIdProyecto on first read, retries after a failed
  ''' load, and returns Nothing without a query when there is no project id.
  ''' </summary>
  Public ReadOnly Property Proyecto() As cProyecto
    Get
      If pProyecto Is Nothing And cUtilCadena.IsNotNull(pIdProyecto) Then
        pProyecto = New cProyecto(Me.MiCom)
        If Not pProyecto.LoadXId(pIdProyecto) Then
          pProyecto = Nothing
        End If
      End If
      Return pProyecto
    End Get
  End Property
  ''' <summary>
  ''' The last-access stamp belongs to the current participant, not to the header. Without a current
  ''' participant the getter returns a new empty date each time and the setter does nothing.
  ''' HayNuevosParticipantes, HayNuevosArchivos and the HayNuevos...XContrato properties use it as
  ''' the cut-off.
  ''' </summary>
  Public Property FUltAcc() As _Comunes.cALVAVEXFecha
    Get
      If Not Me.ParticipanteActual Is Nothing Then
        Return Me.ParticipanteActual.FUltAcc
      Else
        Return New _Comunes.cALVAVEXFecha()
      End If
    End Get
    Set(ByVal value As _Comunes.cALVAVEXFecha)
      If Not Me.ParticipanteActual Is Nothing Then
        ParticipanteActual.FUltAcc = value
      End If
    End Set
  End Property
  Public Property IdProyecto() As String
    Get
      Return pIdProyecto
    End Get
    Set(ByVal value As String)
      If value <> pIdProyecto Then
        pIdProyecto = value
        pProyecto = Nothing
      End If
    End Set
  End Property
  ''' <summary>
  ''' RefrescarLista is required here, unlike the other list properties. An unsaved activity gets an
  ''' empty collection without a query.
  ''' </summary>
  ReadOnly Property SolicitudesDeRespuesta(ByVal RefrescarLista As Boolean) As Collection
    Get
      If pSolicitudesDeRespuesta Is Nothing Or RefrescarLista Then
        If cUtilCadena.IsNull(Me.IdAgenda) Then
          pSolicitudesDeRespuesta = New Collection
        Else
          pSolicitudesDeRespuesta = cAgendaSolicitudRespuesta.LeerSolicitudesDeRespuestaXIdAgenda(Me.BaseDatos, Me.IdAgenda)
        End If
      End If
      Return pSolicitudesDeRespuesta
    End Get
  End Property

  ''' <summary>
  ''' True when any stored request has the current user as IdPerseguido, that is, a reply from this
  ''' user is still pending; AddRespuesta clears such requests once the user replies. Ids are
  ''' compared as strings.
  ''' </summary>
  Public ReadOnly Property TengoPendienteUnaSolicitudesDeRespuesta() As Boolean
    Get
      If Me.SolicitudesDeRespuesta(False) Is Nothing Then
        Return False
      Else
        For Each r As cAgendaSolicitudRespuesta In Me.SolicitudesDeRespuesta(False)
          If r.IdPerseguido = MiCom.MiContratoId.ToString Then
            Return True
          End If
        Next
        Return False
      End If
    End Get
  End Property
  ''' <summary>
  ''' These four checks scan the same cached request list: IdPerseguido is the contract asked for a
  ''' reply, IdSolicitante the one who asked. This one is true when P still has any request
  ''' addressed to it.
  ''' </summary>
  ReadOnly Property Participante_TieneSolicitudesDeRespuesta_Pendientes(ByVal P As cAgendaTrabajo) As Boolean
    Get
      For Each r As cAgendaSolicitudRespuesta In SolicitudesDeRespuesta(False)
        If r.IdPerseguido = P.ContratoId Then
          Return True
        End If
      Next
      Return False
    End Get
  End Property
  ''' <summary>
  ''' True when P1 has a pending request that P2 made.
  ''' </summary>
  ReadOnly Property Participante_TieneSolicitudesDeRespuestaPendientesDe(ByVal P1 As cAgendaTrabajo, ByVal P2 As cAgendaTrabajo) As Boolean
    Get
      For Each r As cAgendaSolicitudRespuesta In SolicitudesDeRespuesta(False)
        If r.IdPerseguido = P1.ContratoId And r.IdSolicitante = P2.ContratoId Then
          Return True
        End If
      Next
      Return False
    End Get
  End Property
  ''' <summary>
  ''' True when P has asked anyone for a reply.
  ''' </summary>
  ReadOnly Property Participante_HaSolicitadoRespuesta(ByVal P As cAgendaTrabajo) As Boolean
    Get
      For Each r As cAgendaSolicitudRespuesta In SolicitudesDeRespuesta(False)
        If r.IdSolicitante = P.ContratoId Then
          Return True
        End If
      Next
      Return False
    End Get
  End Property
  ''' <summary>
  ''' True when P1 asked P2 for a reply; the roles are the reverse of
  ''' Participante_TieneSolicitudesDeRespuestaPendientesDe.
  ''' </summary>
  ReadOnly Property Participante_HaSolicitadoRespuesta_De(ByVal P1 As cAgendaTrabajo, ByVal P2 As cAgendaTrabajo) As Boolean
    Get
      For Each r As cAgendaSolicitudRespuesta In SolicitudesDeRespuesta(False)
        If r.IdSolicitante = P1.ContratoId And r.IdPerseguido = P2.ContratoId Then
          Return True
        End If
      Next
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Memoized on the participant: checkRespuestas below zero means not yet known, 0 no and 1 yes,
  ''' and the integer converts to Boolean on return. Only entries of kind Respuesta by P's contract
  ''' count. The memo lives on the cAgendaTrabajo, so refreshing Respuestas does not reset it.
  ''' </summary>
  ReadOnly Property Participante_ConRespuestas(ByVal P As cAgendaTrabajo) As Boolean
    Get
      If P.checkRespuestas >= 0 Then
        Return P.checkRespuestas

      End If
      For Each R As cAgendaRespuesta In Me.Respuestas()
        If R.TipoRespuesta = cAgendaRespuesta.eTipoRespuesta.Respuesta Then
          If R.Idcontrato = P.ContratoId Then
            P.checkRespuestas = 1
            Return True
          End If
        End If
      Next
      P.checkRespuestas = 0
      Return False
    End Get
  End Property

  ''' <summary>
  ''' State seen by the current user, from their participant Modo. The process test comes first, so
  ''' a TomaDecisiones participant of a process is Proceso; a Participante is Finalizado once
  ''' Minutos is above zero and Pendiente at zero; any other case is SinEstado.
  ''' </summary>
  Public ReadOnly Property EstadoActividad() As eEstadoActividad
    Get
      If ParticipanteActual Is Nothing Then
        Return eEstadoActividad.SinEstado
      ElseIf Me.EsProceso And ParticipanteActual.Modo = eModoAgenda.TomaDecisiones Then
        Return eEstadoActividad.Proceso
      ElseIf ParticipanteActual.Modo = eModoAgenda.Mensaje Then
        Return eEstadoActividad.Mensaje
      ElseIf ParticipanteActual.Modo = eModoAgenda.Participante Then
        If ParticipanteActual.Minutos > 0 Then
          Return eEstadoActividad.Finalizado
        Else
          Return eEstadoActividad.Pendiente
        End If
      Else
        Return eEstadoActividad.SinEstado
      End If
    End Get
  End Property
  ''' <summary>
  ''' Returns the ¬-prefixed key for each state that has text; SinEstado and any other value give an
  ''' empty string.
  ''' </summary>
  Public Shared Function strXEstadoActividad(ByVal E As eEstadoActividad) As String
    Select Case E
      Case eEstadoActividad.Mensaje : Return "¬Mensaje"
      Case eEstadoActividad.Pendiente : Return "¬Pendiente"
      Case eEstadoActividad.Finalizado : Return "¬Finalizado"
      Case eEstadoActividad.Proceso : Return "¬Proceso"
      Case Else : Return String.Empty
    End Select
  End Function

  ''' <summary>
  ''' Icon identifier, as text, for each state that strXEstadoActividad names; other states get an
  ''' empty string.
  ''' </summary>
  Public Shared Function IcoXEstadoActividad(ByVal E As eEstadoActividad) As String
    Select Case E
      Case eEstadoActividad.Mensaje : Return CStr(14)
      Case eEstadoActividad.Pendiente : Return CStr(123)
      Case eEstadoActividad.Finalizado : Return CStr(120)
      Case eEstadoActividad.Proceso : Return CStr(6)
      Case Else : Return String.Empty
    End Select
  End Function

  ''' <summary>
  ''' States the current user may pick. No current participant gives an empty dictionary; a process
  ''' offers only Proceso; otherwise Pendiente and Finalizado, preceded by Mensaje when
  ''' PuedoModificarAlParticipante allows it. That check is False for the creator's own entry, so
  ''' the creator is not offered Mensaje.
  ''' </summary>
  Public Function ListaDe_EstadosActividad() As Generic.Dictionary(Of eEstadoActividad, String)
    Dim L As New Generic.Dictionary(Of eEstadoActividad, String)
    If ParticipanteActual Is Nothing Then
      Return L
    Else
      If Me.EsProceso Then
        L.Add(eEstadoActividad.Proceso, strXEstadoActividad(eEstadoActividad.Proceso))

      Else
        If PuedoModificarAlParticipante(Me.ParticipanteActual) Then
          L.Add(eEstadoActividad.Mensaje, strXEstadoActividad(eEstadoActividad.Mensaje))
        End If
        L.Add(eEstadoActividad.Pendiente, strXEstadoActividad(eEstadoActividad.Pendiente))
        L.Add(eEstadoActividad.Finalizado, strXEstadoActividad(eEstadoActividad.Finalizado))
      End If
      Return L
    End If
  End Function

  ''' <summary>
  ''' Same lazy pattern as the other lists; String.IsNullOrEmpty here plays the role
  ''' cUtilCadena.IsNull plays elsewhere.
  ''' </summary>
  Public ReadOnly Property Contactos(Optional ByVal RefrescarLista As Boolean = False) As Collection
    Get
      If pContactos Is Nothing Or RefrescarLista Then
        If String.IsNullOrEmpty(IdAgenda) Then
          pContactos = New Collection
        Else
          pContactos = cAgendaContacto.LeerContactosXAgenda(MiCom, IdAgenda)
        End If

      End If

      Return pContactos
    End Get
  End Property


  ''' <summary>
  ''' An unsaved activity gets a list holding only the current user, built by
  ''' pCrearParticipanteActual, which SaveParticipantes inserts after the first Save. A saved
  ''' activity reads its participants by id.
  ''' </summary>
  ReadOnly Property Participantes(Optional ByVal RefrescarLista As Boolean = False) As Collection
    Get
      If pParticipantes Is Nothing Or RefrescarLista Then
        If cUtilCadena.IsNull(Me.IdAgenda) Then
          pParticipantes = New Collection
          pParticipantes.Add(pCrearParticipanteActual(), MiCom.MiContratoId)
        Else
          pParticipantes = cAgendaTrabajo.LeerListaParticipantesXIdAgenda(MiCom, Me.IdAgenda)
        End If
      End If

      Return pParticipantes
    End Get
  End Property
  ''' <summary>
  ''' Everyone except the responder who is tied to a new reply: the creator, marked participants,
  ''' ActividadId 2, Participante-mode people in meetings and visits, anyone in a reply request
  ''' either way, anyone who has replied, and for processes the contracts in the process history. Or
  ''' does not short-circuit, so every test runs for each participant and may load responses and
  ''' requests; AndAlso guards the Proceso read.
  ''' </summary>
  ReadOnly Property ParticipantesInteresados_En_Respuesta(ByVal ParticipanteQueResponde As cAgendaTrabajo) As Collection
    Get
      Dim N As New Collection
      For Each p As cAgendaTrabajo In Me.Participantes()
        If p.ContratoId <> ParticipanteQueResponde.ContratoId Then
          If p.ContratoId = Creador.IDContrato Or p.Marca Or p.ActividadId = "2" Or
             ((Tipo = eCatalogAgenda.Reunion Or Tipo = eCatalogAgenda.Visita) And p.Modo = eModoAgenda.Participante) Or
             Participante_HaSolicitadoRespuesta(p) Or
             Participante_TieneSolicitudesDeRespuesta_Pendientes(p) Or
             Participante_ConRespuestas(p) Or
             (Me.EsProceso AndAlso Proceso.ContratoEnHistorialProceso(p.ContratoId)) Then
            N.Add(p, p.ContratoId)
          End If

        End If

      Next
      Return N
    End Get
  End Property
  ''' <summary>
  ''' Key is full name, an underscore and the contract id, e.g. NAME_123, so people with the same
  ''' name stay distinct while the dictionary still orders by name.
  ''' </summary>
  ReadOnly Property Participantes_OrdenadaXNombre(Optional ByVal RefrescarLista As Boolean = False) As Generic.SortedDictionary(Of String, cAgendaTrabajo)
    Get
      Dim N As New Generic.SortedDictionary(Of String, cAgendaTrabajo)

      For Each p As cAgendaTrabajo In Me.Participantes(RefrescarLista)
        N.Add(p.ParticipanteNombreCompleto & "_" & p.ContratoId, p)
      Next
      Return N
    End Get
  End Property
  ''' <summary>
  ''' Three visibility flags, read at load time, decide what LoadRespuestasXAgenda includes besides
  ''' replies; a flag change only shows after RefrescarLista.
  ''' </summary>
  ReadOnly Property Respuestas(Optional ByVal RefrescarLista As Boolean = False) As ArrayList
    Get
      If pRespuestasGuardadas Is Nothing Or RefrescarLista Then
        If Me.IdAgenda = "" Then
          pRespuestasGuardadas = New ArrayList
        Else
          Dim VerArchivos As Boolean = MiCom.EsVisible("AGENDA_RESPUESTAS_ARCHIVOS")
          Dim VerHistorialProceso As Boolean = MiCom.EsVisible("AGENDA_RESPUESTAS_HISTORIALPROCESO")
          Dim VerSolicitudesDeDescargarArchivos As Boolean = MiCom.EsVisible("AGENDA_RESPUESTAS_AGENDATRABAJO")
          pRespuestasGuardadas = cAgendaRespuesta.LoadRespuestasXAgenda(MiCom, Me.IdAgenda, True, VerSolicitudesDeDescargarArchivos, VerArchivos, VerHistorialProceso)
        End If
      End If
      Return pRespuestasGuardadas
    End Get
  End Property

  ''' <summary>
  ''' True when any participant's Fecha is later than the current user's FUltAcc; without a current
  ''' participant FUltAcc is an empty date.
  ''' </summary>
  Public ReadOnly Property HayNuevosParticipantes() As Boolean
    Get

      If Me.Participantes() Is Nothing Then
        Return False
      Else
        For Each P As cAgendaTrabajo In Me.Participantes
          If P.Fecha.Fecha > Me.FUltAcc.Fecha Then
            Return True
          End If
        Next
        Return False
      End If
    End Get
  End Property
  ''' <summary>
  ''' When AGENDA_DOCUMENTOS is hidden a new empty collection is returned on every call and
  ''' pArchivos is not filled, so nothing added to it is kept. Otherwise the list is cached; an
  ''' unsaved activity starts with an empty one that AddArchivo fills.
  ''' </summary>
  ReadOnly Property Archivos(Optional ByVal RefrescarLista As Boolean = False) As Collection
    Get
      If Not MiCom.EsVisible("AGENDA_DOCUMENTOS") Then
        Return New Collection
      End If

      If pArchivos Is Nothing Or RefrescarLista Then
        If Me.IdAgenda = "" Then
          pArchivos = New Collection
        Else
          pArchivos = cAgendaArchivo.LeerArchivosXOrigen(MiCom, Me.IdAgenda)
        End If
      End If
      Return pArchivos
    End Get
  End Property
  ''' <summary>
  ''' Same test as HayNuevosParticipantes, applied to file dates.
  ''' </summary>
  Public ReadOnly Property HayNuevosArchivos() As Boolean
    Get
      If Me.Archivos() Is Nothing Then
        Return False
      Else
        For Each P As cAgendaArchivo In Me.Archivos
          If P.Fecha.Fecha > Me.FUltAcc.Fecha Then
            Return True
          End If
        Next
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Calls Participantes() so the cache is loaded, then reads pParticipantes by the current
  ''' contract id; Nothing when the user is not a participant.
  ''' </summary>
  Public ReadOnly Property ParticipanteActual() As cAgendaTrabajo
    Get

      If Me.Participantes() Is Nothing Then
        Return Nothing
      ElseIf Not Me.Participantes.Contains(MiCom.MiContratoId.ToString) Then
        Return Nothing
      Else
        Return DirectCast(Me.pParticipantes(MiCom.MiContratoId.ToString), cAgendaTrabajo)
      End If

    End Get
  End Property
  ''' <summary>
  ''' With CONFIG_TITULO_ACTIVIDAD_ES_ASUNTO enabled the title is the text Grupo_Icono_Idioma leaves
  ''' in Txt for Asunto. If that is empty, the catalog name of Tipo is used, followed by -id for
  ''' saved activities: id 57 gives name-57, while an empty id or 0 gives the name alone.
  ''' </summary>
  Public Overridable ReadOnly Property Titulo() As String
    Get

      Dim Txt As String = String.Empty
      Dim Icono As String = String.Empty
      If MiCom.Habilitado("CONFIG_TITULO_ACTIVIDAD_ES_ASUNTO") Then
        cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, Me.Asunto.Trim, Icono, Txt)
      End If
      If cUtilCadena.IsNull(Txt) Then
        If cUtilCadena.IsNull(Me.IdAgenda) Or Me.IdAgenda = "0" Then
          cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, MiCom.CatalogAgenda(Me.Tipo), Icono, Txt)
          Return Txt
        Else
          cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, MiCom.CatalogAgenda(Me.Tipo), Icono, Txt)
          Return Txt & "-" & Me.IdAgenda
        End If
      End If
      Return Txt
    End Get
  End Property


  ''' <summary>
  ''' Default mode for a new entry: when the current user is the creator it is Participante, or
  ''' TomaDecisiones if a process object already sits in pProceso; anyone else gets Mensaje. It
  ''' reads pProceso rather than Proceso, so no process is loaded here.
  ''' </summary>
  Protected Function pEstablecerModoPorDefectoNuevoParticipante() As eModoAgenda
    Dim M As eModoAgenda
    If Me.Creador.IDContrato = MiCom.MiContratoId Then
      M = IIf(pProceso Is Nothing, eModoAgenda.Participante, eModoAgenda.TomaDecisiones)
    Else
      M = eModoAgenda.Mensaje
    End If
    Return M
  End Function
  Protected Function pCrearParticipanteActual() As cAgendaTrabajo
    Return pCrearParticipanteActual(pEstablecerModoPorDefectoNuevoParticipante)
  End Function
  ''' <summary>
  ''' Entry for the current user with names from MiEmpleadoObject and Modificado set so it gets
  ''' written; it is not added to any list here.
  ''' </summary>
  Protected Function pCrearParticipanteActual(ByVal Modo As eModoAgenda) As cAgendaTrabajo

    Dim P As New cAgendaTrabajo(MiCom)
    P.IdAgenda = Me.IdAgenda
    P.ContratoId = MiCom.MiContratoId
    P.ParticipanteNb = MiCom.MiEmpleadoObject.Nombre
    P.ParticipanteApell = MiCom.MiEmpleadoObject.Apellidos
    P.ContratoId = MiCom.MiEmpleadoObject.IDContrato
    P.Modo = Modo
    P.Modificado = True
    Return P
  End Function
  ''' <summary>
  ''' Uses the mode from pEstablecerModoPorDefectoNuevoParticipante.
  ''' </summary>
  Public Function AniadirComoParticipante(ByVal E As cEmpleado) As cAgendaTrabajo
    Return AniadirComoParticipante(E, pEstablecerModoPorDefectoNuevoParticipante)
  End Function

  ''' <summary>
  ''' Returns the existing entry unchanged if the contract is already there; otherwise adds a new
  ''' one flagged Modificado for SaveParticipantes to insert. Unlike AddParticipante it records no
  ''' incorporating contract, which matters because SaveParticipantes only deletes rows the current
  ''' user incorporated.
  ''' </summary>
  Public Function AniadirComoParticipante(ByVal E As cEmpleado, ByVal Modo As eModoAgenda) As cAgendaTrabajo
    ' Participantes (loading it if needed) runs first, so pParticipantes exists before the Add
    ' below.
    If Me.Participantes.Contains(E.IDContrato) Then
      Return DirectCast(Participantes(False)(E.IDContrato), cAgendaTrabajo)
    Else
      Dim P As New cAgendaTrabajo(MiCom)
      With P
        .IdAgenda = Me.IdAgenda
        .ContratoId = E.IDContrato
        .ParticipanteNb = E.Nombre
        .ParticipanteApell = E.Apellidos
        .Modo = Modo
        .Modificado = True
      End With
      pParticipantes.Add(P, P.ContratoId)
      Return P
    End If
  End Function
  ''' <summary>
  ''' For an unsaved activity the entry stays in memory until Save; for a saved one it is inserted
  ''' at once. Returns whether the user is now in the list, True also when already present.
  ''' </summary>
  Public Function AniadirComoParticipanteAlUsuarioActual() As Boolean
    Dim P As cAgendaTrabajo
    If Me.Participantes.Contains(MiCom.MiContratoId.ToString) Then
      Return True
    Else
      If cUtilCadena.IsNull(IdAgenda) Then
        pParticipantes.Add(pCrearParticipanteActual, MiCom.MiContratoId.ToString)
      Else
        P = pCrearParticipanteActual()
        P.Insert()
        pParticipantes.Add(P, MiCom.MiContratoId.ToString)
      End If
      Return Me.Participantes.Contains(MiCom.MiContratoId.ToString)

    End If

  End Function
  Public ReadOnly Property IdAgenda() As String
    Get
      Return pIdAgenda
    End Get
  End Property
  ''' <summary>
  ''' Detaches the object from its stored row so the next Save inserts a new activity. The id must
  ''' be cleared first, since both helpers only act when IdAgenda is empty; a process also loses its
  ''' AgendaId.
  ''' </summary>
  Public Sub LimpiarIds()
    pIdAgenda = ""
    RefrescarArchivos_ParaLimpiarIds()
    RefrescarParticipantes_ParaLimpiarIds()
    If Me.Tipo = eCatalogAgenda.Proceso And Not Me.pProceso Is Nothing Then
      Me.pProceso.AgendaId = ""
    End If


  End Sub
  ''' <summary>
  ''' Getter prefers the loaded creator's DNI. Setter loads the employee for a changed DNI; on
  ''' failure pCreador is Nothing but pDNICreador keeps the new value, so the getter still returns
  ''' it.
  ''' </summary>
  Public Property DNICreador() As String
    Get
      If pCreador Is Nothing Then
        Return pDNICreador
      Else
        Return pCreador.DNI
      End If
    End Get
    Set(ByVal value As String)
      If DNICreador <> value Then
        pDNICreador = value
        pCreador = New cEmpleado(MiCom)
        If Not pCreador.LoadXDNI(value) Then
          pCreador = Nothing
        End If
      End If
    End Set
  End Property


  ''' <summary>
  ''' These three return an empty string when the creator cannot be loaded.
  ''' </summary>
  Public ReadOnly Property ApellCreador() As String
    Get
      If Me.Creador Is Nothing Then
        Return String.Empty
      Else
        Return Me.Creador.Apellidos
      End If
    End Get
  End Property
  Public ReadOnly Property NBCreador() As String
    Get
      If Me.Creador Is Nothing Then
        Return String.Empty
      Else
        Return Me.Creador.Nombre
      End If
    End Get
  End Property
  Public ReadOnly Property NombreCompletoCreador() As String
    Get
      If Me.Creador Is Nothing Then
        Return String.Empty
      Else
        Return Me.Creador.NombreCompleto()
      End If
    End Get
  End Property
  ''' <summary>
  ''' Loaded from pDNICreador on first read and retried after a failed load. The setter replaces the
  ''' object without touching pDNICreador; DNICreador then reads the DNI from the new object.
  ''' </summary>
  Public Property Creador() As cEmpleado
    Get
      If pCreador Is Nothing Then
        pCreador = New cEmpleado(MiCom)
        If Not pCreador.LoadXDNI(pDNICreador) Then
          pCreador = Nothing
        End If
      End If
      Return pCreador
    End Get
    Set(ByVal value As cEmpleado)
      pCreador = value
    End Set
  End Property
  ''' <summary>
  ''' Integer overload; converts and delegates.
  ''' </summary>
  Public Function LoadXId(ByVal Id As Integer) As Boolean
    Return LoadXId(Id.ToString)
  End Function
  ''' <summary>
  ''' Looks first for the row seen by the current contract, then for any row with that id, so
  ''' someone outside the participant list can still open the activity. If both fail, TrataError
  ''' reports it and the result is False. A non-numeric id makes CInt throw; the Catch reports it
  ''' and the function returns its default, False.
  ''' </summary>
  Public Function LoadXId(ByVal aId As String) As Boolean
    Try
      Dim SQL As _Comunes.cQueryGen = pSQL_LOAD(MiCom)
      SQL.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.AND_
      SQL.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("ID",, "A"), _Comunes.cQueryGen.eTipoCond.Igual, SQL.CrearYAniadirParametro("PID", CInt(aId), _Comunes.cQueryGen.eTipoDato.Numerico)))
      SQL.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("CONTRATO",, "A"), _Comunes.cQueryGen.eTipoCond.Igual, SQL.CrearYAniadirParametro("PC", MiCom.MiContratoId, _Comunes.cQueryGen.eTipoDato.Numerico)))
      SQL.DbgTipo = CType(9, _Comunes.CDebugItem.eTipoCodigo)
      SQL.DbgInfo = Me.DbgInfo("LoadXId", aId)
      Dim Sel As _Comunes.cSelect_ = SQL.Build_And_Execute_Select()
      ' The first reader is closed before the fallback query runs.
      If Sel.EOF Then
        Sel.Close()
        SQL = pSQL_LOAD(MiCom)
        SQL.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.AND_
        SQL.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("ID",, "A"), _Comunes.cQueryGen.eTipoCond.Igual, SQL.CrearYAniadirParametro("PID", CInt(aId), _Comunes.cQueryGen.eTipoDato.Numerico)))
        SQL.DbgTipo = CType(9, _Comunes.CDebugItem.eTipoCodigo)
        SQL.DbgInfo = Me.DbgInfo("LoadXId", aId)
        Sel = SQL.Build_And_Execute_Select()
        If Sel.EOF Then
          Me.TrataError("La tarea indicada no se encuentra o ha sido eliminada", "Load:" & aId,, False)
          LoadXId = False
          Sel.Close()
          Return False
        End If
      End If


      ' LoadXRow reads only the current row of the reader.
      LoadXId = LoadXRow(Sel)
      Sel.Close()
      Return LoadXId
    Catch ex As Exception
      Me.TrataError(ex, "LoadXId:" & aId, "", False)
    End Try
  End Function

  ''' <summary>
  ''' Copies the current row into the fields without advancing the reader, so callers loop with
  ''' MoveNext. Nothing or EOF returns False. Cached project, previous activity, following
  ''' activities and creator are cleared so they reload for the new ids.
  ''' </summary>
  Public Function LoadXRow(ByRef Sel As _Comunes.cSelect_) As Boolean
    Try
      If Sel Is Nothing Then
        Return False
      End If
      If Sel.EOF Then
        Return False
      End If
      Me.pIdAgenda = CStr(Sel.Campo("Id")).ToString
      Me.Fecha = New _Comunes.cALVAVEXFecha(Sel.Campo("FECHA"))
      Me.Hora = New _Comunes.cALVAVEXFecha(Sel.Campo("HORA"))
      Me.DuracionEstimada = CInt(Sel.CampoNum("DURACIONESTIMADA", 0))
      ' Tipo comes from the catalog mapping of both TIPO and MODO, not from TIPO alone.
      Me.Tipo = MiCom.CatalogAgenda.BD2eCatalogAgenda(Sel.Campo("TIPO"), Sel.Campo("Modo"))
      Me.Asunto = CStr(Sel.Campo("ASUNTO")).ToString
      Me.IdCliente = CStr(Sel.Campo("CLIENTE")).ToString
      Me.NbCliente = CStr(Sel.Campo("NBCLIENTE")).ToString

      Me.pIdProyecto = CStr(Sel.Campo("PROYECTO")).ToString
      Me.pProyecto = Nothing

      Me.NBProyecto = CStr(Sel.Campo("NBPROYECTO")).ToString

      Me.pIdAnterior = CStr(Sel.Campo("ORIGEN")).ToString
      Me.pAnterior = Nothing
      Me.pSiguientes = Nothing
      Me.pDNICreador = CStr(Sel.Campo("CREADOR")).ToString
      Me.pCreador = Nothing
      Me.TipoNotificacion = CStr(Sel.Campo("TIPONOTIFICACION")).ToString
      Me.AutorizadoAddParticipantes = Sel.CampoBool("AUTORIZADOADDPARTICIPANTES")
      Me.Fact = New _Comunes.cALVAVEXFecha(Sel.Campo("FACT"))
      Me.FNew = New _Comunes.cALVAVEXFecha(Sel.Campo("FNEW"))
      Me.Minutos = CInt(Sel.CampoNum("MINUTOS", 0))
      Me.IdActividad = CStr(Sel.Campo("ACTIVIDAD")).ToString
      Me.NbActividad = CStr(Sel.Campo("NBACTIVIDAD")).ToString
      Me.Modo = CInt(Sel.Campo("MODO")).ToString
      Me.Marca = Sel.CampoBool("MARCA")
      Me.Confirmado = Sel.CampoBool("CONFIRMADO")

      Return True
    Catch ex As Exception
      Me.TrataError(ex, "LoadXRow", "", False)
    End Try
  End Function

  ''' <summary>Guarda la cabecera de la tarea/trabajo</summary>
  ''' <param name="Mensaje">Devuelve el mensaje de error</param>
  Public Overridable Function Save(Optional ByRef Mensaje As String = "", Optional GuardarDatosDelProceso As Boolean = True, Optional ComprobarModificacionConcurrente As Boolean = True) As Boolean
    Try
      ' Validation runs before anything is written; its messages come back in Mensaje.
      If Not Me.EsValido(Mensaje) Then
        Return False
      End If

      Dim Informacion As String = String.Empty

      ' Callers may skip the stamp check; otherwise a newer FACT in the database stops Save before
      ' any write.
      If ComprobarModificacionConcurrente Then
        If Me.EsModificacionConcurrente Then
          Mensaje = ERR_ACTUALIZACION

          Return False
        End If
      End If

      ' An empty or Nothing id means insert.
      Dim EsInsert As Boolean = Me.IdAgenda = "" Or Me.IdAgenda Is Nothing
      ' Database time rather than local time, so FACT lines up with the stored stamps
      ' EsModificacionConcurrente compares; the same value goes into FNEW on insert and into Fact
      ' at the end.
      Dim FActual As New _Comunes.cALVAVEXFecha(Me.BaseDatos.Now)
      If EsInsert Then
        Me.FNew = FActual
        Dim SQL As _Comunes.cQueryGen = NewQueryGen()
        SQL.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Insert
        SQL.Table = "AGENDA"
        ' ORIGEN and PROYECTO are only sent on insert when set, and CInt needs them to be numeric
        ' text.
        If cUtilCadena.IsNotNull(Me.IdAnterior) Then
          SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PORIG", CInt(Me.IdAnterior), _Comunes.cQueryGen.eTipoDato.Numerico, "ORIGEN"))
        End If

        ' Without a date the FECHA column is left out on insert, while the update path writes
        ' NULL; a missing time is stored as 0 in both.
        If Not Me.Fecha.IsNothing Then
          SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PFECHA", CInt(Me.Fecha.ToString("yyyyMMdd")), _Comunes.cQueryGen.eTipoDato.Numerico, "FECHA"))
        End If
        If Me.Hora.IsNothing Then
          SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PHORA", 0, _Comunes.cQueryGen.eTipoDato.Numerico, "HORA"))
        Else
          ' HHmm as an integer: 14:05 becomes 1405.
          SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PHORA", CInt(Me.Hora.ToString("HHmm")), _Comunes.cQueryGen.eTipoDato.Numerico, "HORA"))
        End If
        SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PDR", Me.DuracionEstimada, _Comunes.cQueryGen.eTipoDato.Numerico, "DURACIONESTIMADA"))
        SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PAS", Me.Asunto.Trim, _Comunes.cQueryGen.eTipoDato.Caracter, "ASUNTO"))
        SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PTP", CInt(Me.Tipo), _Comunes.cQueryGen.eTipoDato.Numerico, "TIPO"))
        If cUtilCadena.IsNotNull(pIdProyecto) Then
          SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PPR", CInt(pIdProyecto), _Comunes.cQueryGen.eTipoDato.Numerico, "PROYECTO"))
        End If
        ' CREADOR and TIPO are written only here; the update branch leaves them, ORIGEN and FNEW
        ' unchanged.
        SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PCR", CInt(Me.DNICreador), _Comunes.cQueryGen.eTipoDato.Numerico, "CREADOR"))
        SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PFA", FActual.ToString("yyyyMMddHHmm"), _Comunes.cQueryGen.eTipoDato.Caracter, "FACT"))
        SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PFN", FNew.ToString("yyyyMMddHHmm"), _Comunes.cQueryGen.eTipoDato.Caracter, "FNEW"))
        SQL.DbgTipo = CType(9, _Comunes.CDebugItem.eTipoCodigo)
        SQL.DbgInfo = Me.DbgInfo("Save")
        ' The new id is pushed to the in-memory participants and files before they are saved
        ' below, so they are stored under this activity. The lists are read before the id is set,
        ' while they are still the in-memory ones (the current user, the queued files).
        Dim EnMemoria As Object() = {Me.Participantes(), Me.Archivos()}
        ' The new id comes back from the insert, and the loops below rely on it.
        pIdAgenda = SQL.Build_And_Execute_Insert_And_GetId("ID")
        For Each P As cAgendaTrabajo In Me.Participantes()
          P.IdAgenda = Me.IdAgenda
        Next
        For Each A As cAgendaArchivo In Me.Archivos()
          A.IdOrigen = Me.IdAgenda
        Next

      Else

        ' The update rewrites date, time, duration, subject, project (NULL when empty) and FACT
        ' for this id.
        Dim SQL As _Comunes.cQueryGen = NewQueryGen()
        SQL.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Update
        SQL.Table = "AGENDA"
        If Me.Fecha.IsNothing Then
          SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PFECHA", DBNull.Value, _Comunes.cQueryGen.eTipoDato.Numerico, "FECHA"))
        Else
          SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PFECHA", CInt(Me.Fecha.ToString("yyyyMMdd")), _Comunes.cQueryGen.eTipoDato.Numerico, "FECHA"))
        End If
        If Me.Hora.IsNothing Then
          SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PHORA", 0, _Comunes.cQueryGen.eTipoDato.Numerico, "HORA"))
        Else
          SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PHORA", CInt(Me.Hora.ToString("HHmm")), _Comunes.cQueryGen.eTipoDato.Numerico, "HORA"))
        End If
        SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PDR", Me.DuracionEstimada, _Comunes.cQueryGen.eTipoDato.Numerico, "DURACIONESTIMADA"))
        SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PAS", Me.Asunto.Trim, _Comunes.cQueryGen.eTipoDato.Caracter, "ASUNTO"))
        If cUtilCadena.IsNull(pIdProyecto) Then
          SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PPR", DBNull.Value, _Comunes.cQueryGen.eTipoDato.Numerico, "PROYECTO"))
        Else
          SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PPR", CInt(pIdProyecto), _Comunes.cQueryGen.eTipoDato.Numerico, "PROYECTO"))
        End If
        SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PFA", FActual.ToString("yyyyMMddHHmm"), _Comunes.cQueryGen.eTipoDato.Caracter, "FACT"))
        Dim PId As _Comunes.cQueryGen.cParam = SQL.CrearYAniadirParametro("PID", CInt(pIdAgenda), _Comunes.cQueryGen.eTipoDato.Numerico)
        SQL.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("ID", _Comunes.cQueryGen.eTipoCond.Igual, PId))
        SQL.DbgTipo = CType(9, _Comunes.CDebugItem.eTipoCodigo)
        SQL.DbgInfo = Me.DbgInfo("Save", "AGENDA=" & Me.IdAgenda)
        SQL.Build_And_Execute_Update()
      End If
      ' The header's Minutos is stored on the current user's participant row; flagging it makes
      ' SaveParticipantes update that row.
      ParticipanteActual.Minutos = Me.Minutos
      ParticipanteActual.Modificado = True
      ' Keeping the stamp just written stops this object's next concurrency check from flagging
      ' its own save.
      Me.Fact = FActual
      Me.SaveParticipantes()
      If MiCom.EsVisible("AGENDA_DOCUMENTOS") Then
        If Me.Archivos() Is Nothing Then
        Else
          ' Stored files are read before any new one is inserted, so freshly inserted files are
          ' never in this list and the comparison below cannot delete them.
          Dim ArchivosProtegidos As Collection = cAgendaArchivo.LeerArchivosXOrigen(MiCom, Me.IdAgenda)
          For Each A As cAgendaArchivo In Me.Archivos()

            If A.EnBaseDeDatos Then
              If A.Modificado Then
                ' Stored files only have their description rewritten, and only when Modificado.
                A.UpdateDesc()
              End If
            Else
              ' After Insert the file has an Id: it is re-keyed from its path-hash key to that Id
              ' so the later Contains(A.Id) check finds it.
              A.Insert()
              Me.Archivos().Remove(A.RutaArchivoTemporal.GetHashCode.ToString.Replace("-", String.Empty))

              Me.Archivos.Add(A, A.Id)
            End If
          Next

          ' Any stored file no longer in the in-memory list is deleted.
          For Each A As cAgendaArchivo In ArchivosProtegidos
            If Not Me.Archivos().Contains(A.Id) Then
              'Solo se pueden eliminar los archivos protegidores
              A.Delete()
            End If
          Next
          ' Files marked for deletion go only when their IdContrato equals the current contract,
          ' compared as numbers.
          For Each A As cAgendaArchivo In Me.Archivos()
            If A.MarcadoParaBorrar Then
              If CDbl(A.IdContrato) = MiCom.MiContratoId Then
                'Solo se pueden eliminar los archivos propios
                A.Delete()
              End If
            End If
          Next
        End If
      End If
      ' A process activity saves the process with the insert flag, then its data unless
      ' GuardarDatosDelProceso is False; that chain's result is Save's result.
      If Me.Tipo = eCatalogAgenda.Proceso Then
        Me.Proceso.AgendaId = Me.pIdAgenda
        If Me.Proceso.Save(EsInsert, Mensaje) Then
          If GuardarDatosDelProceso Then
            Return Me.Proceso.SaveDatos(Mensaje)
          Else
            Return True
          End If
        Else
          Return False
        End If

      ElseIf Not Me.Formulario() Is Nothing Then
        If Not Me.pFormulario.IsNull Then
          Dim Q As _Comunes.cQueryGen = NewQueryGen
          Q.Top = 1
          Q.Columnas.Add(New _Comunes.cQueryGen.cExpCol(Me.Formulario.NbCampoID))
          Q.Table = Me.Formulario.TablaDatos
          Dim P As _Comunes.cQueryGen.cParam = Q.CrearYAniadirParametro("P", CInt(Me.IdAgenda), _Comunes.cQueryGen.eTipoDato.Numerico)
          Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(Me.Formulario.NbCampoID, _Comunes.cQueryGen.eTipoCond.Igual, P))
          Q.DbgTipo = CType(9, _Comunes.CDebugItem.eTipoCodigo)
          Q.DbgInfo = Me.DbgInfo("Save")
          Dim S As _Comunes.cSelect_ = Q.Build_And_Execute_Select
          If S.EOF Then
            Dim I As _Comunes.cQueryGen = NewQueryGen()
            I.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Insert
            I.Table = Me.Formulario.TablaDatos
            I.Values.Add(New _Comunes.cQueryGen.cParam2Insert("P", CInt(Me.IdAgenda), _Comunes.cQueryGen.eTipoDato.Numerico, Me.Formulario.NbCampoID))
            I.DbgTipo = CType(9, _Comunes.CDebugItem.eTipoCodigo)
            I.DbgInfo = Me.DbgInfo("Save", "Agenda=" & Me.IdAgenda)
            I.Build_And_Execute_Insert()
          End If
          S.Close()
        End If
        Return Me.Formulario.GuardarValoresDelFormulario_(Me.IdAgenda, Mensaje, True, False, False, True, False, "", "", True, False, True)
      Else
        ' No process and no form: header, participants and files were all there was to save.
        Return True
      End If

    Catch ex As Exception
      ' Errors are reported through TrataError and also handed back as text in Mensaje.
      Me.TrataError(ex, "Save", "", False)
      Mensaje = ex.Message
      Return False
    End Try

  End Function
  ''' <summary>
  ''' Makes the stored participant rows match the in-memory list by contract id: rows in both are
  ''' updated when Modificado, rows only in memory are inserted, rows only in the database are
  ''' deleted when the current user incorporated them. An error goes to TrataError and ends the
  ''' pass.
  ''' </summary>
  Public Sub SaveParticipantes()
    Try

      If Me.Participantes() Is Nothing Then
        Return
      End If



      ' Stored rows are read fresh, not from the cache, so they can be compared with memory.
      Dim ParticipantesProtegidores As Collection = cAgendaTrabajo.LeerListaParticipantesXIdAgenda(MiCom, Me.IdAgenda)
      Dim Informacion As String = String.Empty
      For Each P As cAgendaTrabajo In Me.Participantes()
        If ParticipantesProtegidores.Contains(P.ContratoId) Then
          If P.Modificado Then
            P.Update()
          End If
        Else
          P.Insert()
        End If
      Next
      'Solo se pueden eliminar los participates propio
      For Each P As cAgendaTrabajo In ParticipantesProtegidores

        If Not Me.Participantes().Contains(P.ContratoId) Then
          ' IdContratoQuienIncorpora is compared numerically with the current contract.
          If CDbl(P.IdContratoQuienIncorpora) = MiCom.MiContratoId Then
            P.Delete()
          End If
        End If
      Next
    Catch ex As Exception
      Me.TrataError(ex, "SaveParticipantes", "", False)
    End Try
  End Sub
  ''' <summary>
  ''' Moves FACT to the database time in memory and in AGENDA without saving anything else, so other
  ''' open copies see a newer stamp and fail their concurrency check while this one does not. Does
  ''' nothing for an unsaved activity.
  ''' </summary>
  Public Sub Actualizar_FechaDeActualizacion()
    Try
      If cUtilCadena.IsNull(Me.IdAgenda) Then
        Return
      End If
      Me.Fact = New _Comunes.cALVAVEXFecha(Me.BaseDatos.Now)
      Dim Q As _Comunes.cQueryGen = NewQueryGen()
      Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Update
      Q.Table = "AGENDA"
      Q.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PFA", Me.Fact.ToString("yyyyMMddHHmm"), _Comunes.cQueryGen.eTipoDato.Caracter, "FACT"))
      Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("ID", _Comunes.cQueryGen.eTipoCond.Igual, Q.AddParam("AG", CInt(Me.IdAgenda), _Comunes.cQueryGen.eTipoDato.Numerico)))
      Q.DbgTipo = CType(9, _Comunes.CDebugItem.eTipoCodigo)
      Q.DbgInfo = Me.DbgInfo("Actualiza_FechaDeActualizacion")
      Q.Build_And_Execute_Update()

    Catch ex As Exception
      Me.TrataError(ex, "Actualizar_FechaDeActualizacion [Agenda=" & IdAgenda & "]", "", False)
    End Try
  End Sub


  ''' <summary>
  ''' Clears the activity id on every in-memory participant, but only once IdAgenda itself is empty,
  ''' as LimpiarIds arranges.
  ''' </summary>
  Public Sub RefrescarParticipantes_ParaLimpiarIds()
    If Not Me.Participantes() Is Nothing Then
      If cUtilCadena.IsNull(Me.IdAgenda) Then
        For Each P As cAgendaTrabajo In Me.Participantes()
          P.IdAgenda = String.Empty
        Next
      End If
    End If
  End Sub

  ''' <summary>
  ''' True only when the stored FACT is numerically greater than this object's Fact. An unsaved
  ''' activity, a missing row, a stored 0, empty or non-numeric stamp, or an error all give False.
  ''' Stamps have minute resolution: a stored value ending 1410 against a local one ending 1405
  ''' gives True, while two saves in the same minute compare equal and give False.
  ''' </summary>
  Public Function EsModificacionConcurrente() As Boolean

    Try
      If cUtilCadena.IsNull(Me.IdAgenda) Then
        Return False
      End If
      Dim Sel As _Comunes.cSelect_ = Me.BaseDatos.Select_ListOfColumnXId("AGENDA",, "FACT", "ID", CInt(Me.IdAgenda), _Comunes.cQueryGen.eTipoDato.Numerico,, _Comunes.CDebugItem.eTipoCodigo.SELECT_TABLA, Me.DbgInfo("EsModificacionConcurrente"))
      If Sel.EOF Then
        Return False
      End If
      Dim Ts As String = Sel.Campo(0).ToString.Trim
      If Ts = "0" OrElse cUtilCadena.IsNull(Ts) OrElse Not IsNumeric(Ts) Then
        Return False
      End If

      Dim Ts2 As String = Me.Fact.ToString("yyyyMMddHHmm")
      Return Val(Ts) > Val(Ts2)


    Catch ex As Exception
      Me.TrataError(ex, "Comprobar_Modificacion", "", False)
    End Try
  End Function

  ''' <summary>
  ''' Prepares files for re-insertion after IdAgenda was cleared: a stored file keyed by Id is
  ''' re-keyed by the hash of its local path, or dropped from the list when it has none, and every
  ''' file loses IdOrigen and Id so Save inserts it again. Only acts when documents are visible.
  ''' </summary>
  Public Sub RefrescarArchivos_ParaLimpiarIds()
    If MiCom.EsVisible("AGENDA_DOCUMENTOS") Then

      If Not Me.Archivos() Is Nothing Then
        If cUtilCadena.IsNull(Me.IdAgenda) Then

          For Each A As cAgendaArchivo In Me.Archivos()
            If Me.Archivos.Contains(A.Id) Then
              Me.Archivos().Remove(A.Id)
              If Not cUtilCadena.IsNull(A.RutaArchivoTemporal) Then
                Me.Archivos.Add(A, A.RutaArchivoTemporal.GetHashCode.ToString.Replace("-", String.Empty))
              End If

            End If
            A.IdOrigen = String.Empty
            A.Id = String.Empty

          Next
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Full header only when AGENDA_CABECERADATOS is visible and the catalog enables this Tipo.
  ''' </summary>
  Public ReadOnly Property VerCabeceraCompleta() As Boolean
    Get
      If Not MiCom.EsVisible("AGENDA_CABECERADATOS") Then
        Return False
      Else
        Return MiCom.CatalogAgenda.HabilitadoXtipo(Me.Tipo)
      End If
    End Get
  End Property
  ''' <summary>
  ''' Collects each problem as a line in Mensaje and is valid only when none was found. An empty
  ''' creator DNI always adds a message; the SinAsignar type, and a process without project while
  ''' the process type is enabled, add theirs. Errors return False with the exception text.
  ''' </summary>
  Public Function EsValido(Optional ByRef Mensaje As String = "") As Boolean
    Try
      Mensaje = String.Empty

      If cUtilCadena.IsNull(pIdAgenda) AndAlso Me.DNICreador Is Nothing Or Me.DNICreador = String.Empty Then
        Mensaje &= "Es necesario indicar el creador " & vbCrLf
      End If
      Select Case Me.Tipo

        Case eCatalogAgenda.SinAsignar
          Mensaje &= "Es necesario indicar el tipo de actividad " & vbCrLf

        Case eCatalogAgenda.Proceso
          If cUtilCadena.IsNull(pIdProyecto) AndAlso MiCom.CatalogAgenda.HabilitadoXtipo(eCatalogAgenda.Proceso) Then
            Mensaje &= "Es necesario indicar en tipo de proyecto" & vbCrLf
          End If
      End Select

      Return cUtilCadena.IsNull(Mensaje)
    Catch ex As Exception
      Me.TrataError(ex, "Save", "", False)
      Mensaje = ex.Message
      Return False
    End Try
  End Function
#Region " Modos de Gestion de los Participantes de la Actividad"
  ''' <summary>
  ''' Keeps the entry already stored for the contract, so adding a participant twice returns the
  ''' first object and ignores the new one. Nothing is written until SaveParticipantes, and Mensaje
  ''' is left untouched.
  ''' </summary>
  Public Function AddParticipante(ByVal Participante As cAgendaTrabajo, ByRef Mensaje As String) As cAgendaTrabajo
    If Not Me.Participantes().Contains(Participante.ContratoId) Then
      Me.Participantes().Add(Participante, Participante.ContratoId)
    End If
    Return DirectCast(Me.Participantes(False).Item(Participante.ContratoId), cAgendaTrabajo)
  End Function
  ''' <summary>
  ''' Loads the employee by contract; an unknown contract returns Nothing with the translated ¬No
  ''' existe text in Mensaje.
  ''' </summary>
  Public Function AddParticipante(ByVal IdParticipante As String, ByVal aModo As eModoAgenda, ByRef Mensaje As String) As cAgendaTrabajo
    Dim Emp As New cEmpleado(MiCom)
    If Not Emp.LoadXContrato(IdParticipante) Then
      Mensaje = MiCom.GetWord("¬No existe")
      Return Nothing
    End If
    Return AddParticipante(Emp, aModo, Mensaje)

  End Function
  Public Function AddParticipante(ByVal IdParticipante As Integer, ByVal aModo As eModoAgenda, ByRef Mensaje As String) As cAgendaTrabajo
    Return AddParticipante(IdParticipante.ToString, aModo, Mensaje)
  End Function
  ''' <summary>
  ''' The new entry records the current user as incorporator, with names and the database time,
  ''' which later lets SaveParticipantes delete it once removed. It is not flagged Modificado, but
  ''' SaveParticipantes inserts any contract missing from the database regardless.
  ''' </summary>
  Public Function AddParticipante(ByVal Emp As cEmpleado, ByVal aModo As eModoAgenda, ByRef Mensaje As String) As cAgendaTrabajo

    Dim Participante As New cAgendaTrabajo(MiCom)
    With Participante
      .IdAgenda = Me.IdAgenda
      .ContratoId = Emp.IDContrato
      .ParticipanteApell = Emp.Apellidos
      .ParticipanteNb = Emp.Nombre
      .IdContratoQuienIncorpora = MiCom.MiContratoId
      .QuienIncorporaNb = MiCom.MiEmpleadoObject.Nombre
      .QuienIncorporaApell = MiCom.MiEmpleadoObject.Apellidos
      .CuandoIncorpora = New _Comunes.cALVAVEXFecha(Me.BaseDatos.Now)
      .Visto = False
      .Modo = aModo

    End With
    Return AddParticipante(Participante, Mensaje)
  End Function
  ''' <summary>Añade y asocia a la lista de participantes de esta instancia a los nuevos participantes pasados por parámetro,
  ''' si ya lo estaban, pone su estado a no visto y marcado para actualizar</summary>
  ''' <param name="NuevosParticipantes">Variable tipo Collection de objetos cAgendaTrabajo</param>
  ''' <param name="Mensaje">Devuelve los mensajes de error en caso de haberlos</param>
  ''' <returns>Devuelve True si no ha habido errores</returns>
  Public Function AddParticipantes(ByVal NuevosParticipantes As Collection, ByRef Mensaje As String) As Boolean
    Try
      If NuevosParticipantes Is Nothing Then
        Return False
      End If
      ' Each entry that comes back Nothing adds a line contract:message, joined by line breaks;
      ' the result is True only when Mensaje ends empty.
      For Each P As cAgendaTrabajo In NuevosParticipantes
        Dim Msg As String = String.Empty
        If AddParticipante(P, Msg) Is Nothing Then
          Mensaje &= IIf(cUtilCadena.IsNull(Mensaje), String.Empty, vbCrLf) & P.ContratoId & ":" & Msg
        End If
      Next
      Return cUtilCadena.IsNull(Mensaje)

    Catch ex As Exception
      Me.TrataError(ex, "AddParticipantes", "", False)
      Return False
    End Try

  End Function
#End Region

  ''' <summary>
  ''' Queues a local file for upload on the next Save, keyed by the hash of its path as Save reads
  ''' it (the sign removed, like RefrescarArchivos_ParaLimpiarIds). A path already queued is
  ''' ignored but still returns True. Returns False for an empty path or a file that does not exist.
  ''' </summary>
  Public Function AddArchivo(ByVal RutaArchivo As String) As Boolean
    Try
      If RutaArchivo Is Nothing Or RutaArchivo = "" Then
        Return False
      End If
      ' FileInfo is used to check existence and to take the name without its folders.
      Dim FI As New IO.FileInfo(RutaArchivo)
      If Not FI.Exists Then
        Return False
      End If

      Dim A As New cAgendaArchivo(MiCom)
      With A
        ' IdOrigen is empty for an unsaved activity; Save fills it after the insert.
        .IdOrigen = Me.IdAgenda
        .IdContrato = MiCom.MiContratoId
        .Nombre = FI.Name
        .TipoOrigen = eTipoOrigenArchivo.Agenda
        .RutaArchivoTemporal = RutaArchivo
      End With
      Dim Clave As String = RutaArchivo.GetHashCode.ToString.Replace("-", String.Empty)
      If Not Me.Archivos().Contains(Clave) Then
        Me.Archivos().Add(A, Clave)
      End If
      Return True
    Catch ex As Exception
      Me.TrataError(ex, "AddArchivo", "", False)
      Return False
    End Try

  End Function

  Public Function AddRespuesta(ByVal Respuesta As String) As Boolean

    ' Default: notify only the interested participants, not everyone.
    Return AddRespuesta(Respuesta, False, True)

  End Function
  Public Function AddRespuesta(ByVal Respuesta As String, ByVal AvisarATodos As Boolean, ByVal AvisarAInteresados As Boolean) As Boolean
    Try
      ' Replies need a stored activity; for an unsaved one nothing is recorded and True is
      ' returned.
      If cUtilCadena.IsNull(IdAgenda) Then
        Return True
      End If
      Dim R As New cAgendaRespuesta(Me.BaseDatos)
      R.IdAgenda = Me.IdAgenda
      R.Idcontrato = MiCom.MiContratoId
      If MiCom.EsVisible("AGENDA_RESPUESTAS_HTML") Then
        ' Old editor that uses html in respuesta
        Respuesta = cUtilCadena.SanitizeHTML(Respuesta)
      Else
        'New editor that uses plain text
        'Send encoded because that's what used to happen before but this is probably not a good idea for other types of text.
        Respuesta = System.Net.WebUtility.HtmlEncode(Respuesta)
      End If
      R.Txt = Respuesta
      ' Participants are notified only after the reply row was inserted.
      If Not R.Insert Then
        Return False
      Else
        Dim P As New Collection
        ' AvisarATodos wins over AvisarAInteresados; with both False, P stays empty and no update
        ' runs.
        If AvisarATodos Then
          P = Me.Participantes
        ElseIf AvisarAInteresados Then
          P = Me.ParticipantesInteresados_En_Respuesta(Me.ParticipanteActual)
        End If
        If Not Me.Participantes() Is Nothing Then
          Dim SQL As _Comunes.cQueryGen = NewQueryGen()
          SQL.Table = "AGENDATRABAJO"
          SQL.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Update
          SQL.Values.Add(New _Comunes.cQueryGen.cParam2Insert("V", 0, _Comunes.cQueryGen.eTipoDato.Numerico, "VISTO"))
          SQL.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.AND_
          SQL.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("AGENDA", _Comunes.cQueryGen.eTipoCond.Igual, SQL.AddParam(New _Comunes.cQueryGen.cParam("PA", CInt(IdAgenda), _Comunes.cQueryGen.eTipoDato.Numerico))))
          ' Builds a comma list of recipients other than the current user, e.g. 12,15, for a
          ' single IN update; their in-memory entries are also set to not seen and flagged
          ' Modificado.
          Dim C As New System.Text.StringBuilder
          Dim Coma As String = String.Empty
          For Each Pa As cAgendaTrabajo In P
            If CDbl(Pa.ContratoId) <> MiCom.MiContratoId Then
              Pa.Modificado = True
              Pa.Visto = False
              C.Append(Coma & Pa.ContratoId)
              Coma = ","
            End If
          Next
          SQL.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("CONTRATO", _Comunes.cQueryGen.eTipoCond.Esta, C.ToString))
          ' The IN condition is attached even for an empty list, but the update only runs when
          ' there is at least one recipient.
          If C.Length > 0 Then
            SQL.Build_And_Execute_Update()
          End If

        End If
        ' Replying settles every request in which the current user was asked for a reply.
        cAgendaSolicitudRespuesta.EliminarSolicitudResuestaXPerseguido(Me.BaseDatos, Me.pIdAgenda, MiCom.MiContratoId)


        Return True
      End If
    Catch ex As Exception
      Me.TrataError(ex, "AddRespuesta", "", False)
      Return False
    End Try

  End Function
  ''' <summary>
  ''' Marks participants as not seen in memory and in AGENDATRABAJO with one update. ATodos adds
  ''' every participant, skipping the current user when ExcluirContratoActual; the creator is added
  ''' when AlCreador and someone else created it, or when the current user is the creator, not
  ''' excluded and a participant. An empty list returns True without a query; errors return False.
  ''' </summary>
  Public Function CambiarANoVistoRestoDeParticipantes(ByVal ExcluirContratoActual As Boolean, ByVal ATodos As Boolean, ByVal AlCreador As Boolean) As Boolean
    Try

      Dim Cntratos As String = String.Empty
      Dim Coma As String = String.Empty
      If ATodos Then
        For Each p As cAgendaTrabajo In Me.Participantes
          If Not ExcluirContratoActual OrElse CDbl(p.ContratoId) <> MiCom.MiContratoId Then
            p.Visto = False
            Cntratos &= Coma & p.ContratoId
            Coma = ","
          End If
        Next
      End If
      If (AlCreador AndAlso Not SoyElCreador) OrElse (SoyElCreador And Not ExcluirContratoActual AndAlso Me.Participantes.Contains(Me.Creador.IDContrato)) Then
        With DirectCast(Me.Participantes(False)(Me.Creador.IDContrato), cAgendaTrabajo)
          .Visto = False
          Cntratos &= Coma & .ContratoId
          Coma = ","
        End With
      End If
      If cUtilCadena.IsNull(Cntratos) Then
        Return True
      End If
      Dim q As _Comunes.cQueryGen = Me.BaseDatos.NewQueryGenerator
      q.Table = "AGENDATRABAJO"
      q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Update
      q.Values.Add(New _Comunes.cQueryGen.cParam2Insert("VIS", 0, _Comunes.cQueryGen.eTipoDato.Numerico, "VISTO"))
      Dim PIA As _Comunes.cQueryGen.cParam = q.AddParam(New _Comunes.cQueryGen.cParam("PA", CInt(Me.IdAgenda), _Comunes.cQueryGen.eTipoDato.Numerico))
      q.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.AND_
      q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("AGENDA", _Comunes.cQueryGen.eTipoCond.Igual, PIA))
      q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("CONTRATO", _Comunes.cQueryGen.eTipoCond.Esta, Cntratos))
      q.DbgTipo = CType(9, _Comunes.CDebugItem.eTipoCodigo)
      q.DbgInfo = Me.DbgInfo("MarcarcomoVisto", "AGENDA=" & Me.IdAgenda)
      q.Build_And_Execute_Update()
      Return True
    Catch ex As Exception
      Me.TrataError(ex, "CambiarANoVistoRestoDeParticipantes", "", False)
      Return False
    End Try
  End Function
  ''' <summary>
  ''' This and HayNuevosArchivosXContrato delegate with the current user's FUltAcc as the cut-off
  ''' for what counts as new.
  ''' </summary>
  Public ReadOnly Property HayNuevasRespuestasXContrato(ByVal Idcontrato As String) As Boolean
    Get
      Return cAgendaRespuesta.HayNuevasRespuestas(Me.BaseDatos, Me.IdAgenda, Me.FUltAcc, Idcontrato)
    End Get
  End Property
  Public ReadOnly Property HayNuevosArchivosXContrato(ByVal Idcontrato As String) As Boolean
    Get
      Return cAgendaArchivo.HayNuevosArchivosXContrato(Me.BaseDatos, Me.IdAgenda, Me.FUltAcc, Idcontrato)
    End Get
  End Property

  ''' <summary>
  ''' Creates, saves and returns a follow-up linked to this activity through ORIGEN, with the
  ''' current user as creator and client and project copied. The caller's aFecha gets its hour and
  ''' minute from aHora, and both Fecha and Hora of the new activity point to that object. An empty
  ''' subject becomes ' &gt;&gt; ' plus this subject. Copied participants have TomaDecisiones turned
  ''' into Participante. pSiguientes is cleared so Siguientes reloads; errors return Nothing.
  ''' </summary>
  Public Function CrearSiguiente(ByVal aTipo As eCatalogAgenda, ByVal aFecha As _Comunes.cALVAVEXFecha, ByVal aHora As _Comunes.cALVAVEXHora, ByVal aDuracion As Integer, ByVal aAsunto As String, ByVal CopiarParticipantes As Boolean, ByVal IdCatalogProceso As String) As cAgenda
    Try
      Dim A As New cAgenda(MiCom)
      With A
        .Tipo = aTipo
        aFecha.Hora = aHora.Hora
        aFecha.Minuto = aHora.Minuto
        .Fecha = aFecha
        .Hora = aFecha
        .DuracionEstimada = aDuracion
        .Asunto = IIf(aAsunto = "" Or aAsunto Is Nothing, " >> " & Me.Asunto, aAsunto)
        .DNICreador = Me.MiCom.MiDNI
        .IdCliente = Me.IdCliente
        .NbCliente = Me.NbCliente
        .pIdProyecto = Me.pIdProyecto
        .NBProyecto = Me.NBProyecto
        .pIdAnterior = Me.IdAgenda
        For Each p As cAgendaTrabajo In Participantes
          Dim Participante As New cAgendaTrabajo(MiCom)

          ' The current user's entry qualifies even when CopiarParticipantes is False.
          If CopiarParticipantes OrElse p.ContratoId = Me.ParticipanteActual.ContratoId Then
            Participante.TipoActividad = aTipo
            Participante.ParticipanteNb = p.ParticipanteNb
            Participante.ParticipanteApell = p.ParticipanteApell
            Participante.ContratoId = p.ContratoId
            Participante.ActividadId = p.ActividadId
            Participante.ActividadNb = p.ActividadNb
            Participante.Marca = p.Marca
            Participante.Modo =
                      IIf(p.Modo = eModoAgenda.TomaDecisiones, eModoAgenda.Participante, p.Modo)
            If Me.ParticipanteActual.ContratoId = p.ContratoId Then
              If A.Tipo = eCatalogAgenda.Proceso Then
                Participante.Modo = eModoAgenda.TomaDecisiones
              End If
            End If

            Participante.IdContratoQuienIncorpora = Me.ParticipanteActual.ContratoId
            Participante.CuandoIncorpora = p.CuandoIncorpora
            Participante.QuienIncorporaNb = p.QuienIncorporaNb
            Participante.Modificado = True
            ' An entry already present under that contract is kept; the first Participantes() call
            ' on the unsaved new activity already creates the current user's default entry.
            If Not A.Participantes().Contains(p.ContratoId) Then
              A.Participantes().Add(Participante, Participante.ContratoId)
            End If
          End If
        Next


        ' The process is attached before Save so Save's process branch stores it.
        If aTipo = eCatalogAgenda.Proceso And Not cUtilCadena.IsNull(IdCatalogProceso) Then
          A.NuevoProceso(IdCatalogProceso)
        End If
        A.Save()
        Me.pSiguientes = Nothing
        Return A
      End With
    Catch ex As Exception
      Me.TrataError(ex, "CrearSiguiente", "", False)
    End Try
  End Function
  ''' <summary>
  ''' A participant may always consult. Others depend on CONFIG_AGENDA_INCORPORAR_A_AGENDA, compared
  ''' trimmed and in lower case: never or any unknown value denies, ask and always allow.
  ''' </summary>
  Public Overridable Function PuedeConsultar(ByVal Emp As cEmpleado)
    If Me.Participantes.Contains(Emp.IDContrato) Then
      Return True
    End If
    Select Case MiCom.Get_ConfigValue2("CONFIG_AGENDA_INCORPORAR_A_AGENDA").ToLower.Trim
      Case "never"
        Return False
      Case "ask", "always"
        Return True
      Case Else
        Return False
    End Select
  End Function
  ''' <summary>
  ''' Requires PuedeConsultar for Emp; then a superadministrator may edit, a process defers to its
  ''' ControlDelProceso, and any other activity compares the creator's DNI with the current user's
  ''' MiDNI.
  ''' </summary>
  Public Overridable Function PuedeEditarElFormulario(ByVal Emp As cEmpleado)
    If Not PuedeConsultar(Emp) Then
      Return False
    End If
    If MiCom.SUPERADMINISTRADOR Then
      Return True
    End If
    If Me.EsProceso Then
      Return Me.Proceso.ControlDelProceso
    Else
      Return (Me.Creador.DNI = MiCom.MiDNI)
    End If
  End Function

  ''' <summary>
  ''' Only a superadministrator, the creator, or someone whose dependents include the creator may
  ''' delete, and only while the activity holds nothing from others: any response entry, file or
  ''' worked minutes by another contract, any reply request, or a process past its initial phase
  ''' blocks it. A Nothing employee or an error gives False.
  ''' </summary>
  Public Overridable Function PuedeSerEliminadaPor(ByVal Emp As cEmpleado)
    Try
      If Emp Is Nothing Then
        Return False
      End If

      If MiCom.SUPERADMINISTRADOR Or Me.DNICreador = Emp.DNI Or Emp.EmpleadosDependientes(False, False).Contains(Me.Creador.IDContrato) Then
        If Not Me.Respuestas() Is Nothing Then
          For Each R As cAgendaRespuesta In Me.Respuestas()
            If R.Idcontrato <> Emp.IDContrato Then
              Return False
            End If
          Next
        End If
        If Not Me.Participantes() Is Nothing Then
          For Each P As cAgendaTrabajo In Me.Participantes

            If P.ContratoId <> Emp.IDContrato And P.Minutos > 0 Then
              Return False
            End If

          Next
        End If
        If Not Me.Archivos() Is Nothing Then
          For Each A As cAgendaArchivo In Me.Archivos
            If A.IdContrato <> Emp.IDContrato Then
              Return False
            End If
          Next

        End If
        If Not SolicitudesDeRespuesta(False) Is Nothing Then
          If SolicitudesDeRespuesta(False).Count > 0 Then
            Return False
          End If
        End If
        If Me.Proceso IsNot Nothing Then
          If Me.Proceso.CatalogFaseId <> Me.Proceso.CatalogProceso.FaseInicialId Then
            Return False
          End If
        End If
        Return True
      End If
      Return False
    Catch ex As Exception
      Me.TrataError(ex, "PuedeSerEliminadaPor", "", False)
      Return False
    End Try

  End Function
  ''' <summary>
  ''' Compares the current contract with the creator's contract, loading the creator if needed.
  ''' </summary>
  Public Overridable ReadOnly Property SoyElCreador() As Boolean
    Get
      Return MiCom.MiContratoId = Me.Creador.IDContrato
    End Get
  End Property
  ''' <summary>
  ''' Proceso is never Nothing for the Proceso type once read, and AndAlso skips that read for other
  ''' types.
  ''' </summary>
  Public Overridable ReadOnly Property EsProceso() As Boolean
    Get
      Return Me.Tipo = eCatalogAgenda.Proceso AndAlso Not Me.Proceso Is Nothing
    End Get
  End Property
  Public Overridable ReadOnly Property ControlDelProceso() As Boolean
    Get

      If Me.EsProceso Then
        Return Me.Proceso.ControlDelProceso
      Else
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Checked in order: a hidden AGENDA_PARTICIPANTES_NUEVO denies; the creator's entry can never be
  ''' removed; while the current user controls the process nobody can be removed. Otherwise the user
  ''' must be the creator, whoever incorporated P, P itself or a superadministrator, and even then P
  ''' stays while it appears in the process history or still has a reply request pending.
  ''' </summary>
  Public Overridable ReadOnly Property PuedoEliminarDeLaAgendaAlParticipante(ByVal P As cAgendaTrabajo) As Boolean
    Get
      If Not MiCom.EsVisible("AGENDA_PARTICIPANTES_NUEVO") Then
        Return False
      End If
      Dim LoSaqueElle As Boolean = MiCom.MiContratoId.ToString = P.IdContratoQuienIncorpora
      Dim Arriba As Boolean = P.ContratoId = Me.Creador.IDContrato
      Dim Soy As Boolean = MiCom.MiContratoId.ToString = P.ContratoId
      Dim PuedoLoDeAbajo As Boolean = (Me.SoyElCreador Or LoSaqueElle Or Soy Or MiCom.SUPERADMINISTRADOR)

      If Arriba Then
        Return False
      End If

      If Me.ControlDelProceso Then
        Return False
      End If


      If PuedoLoDeAbajo And Me.EsProceso AndAlso Me.Proceso.ContratoEnHistorialProceso(P.ContratoId) Then
        Return False
      End If

      If PuedoLoDeAbajo AndAlso Me.Participante_TieneSolicitudesDeRespuesta_Pendientes(P) Then
        'He solicitado respuesta a este participante y aún no la ha contestado. 
        Return False
      End If

      Return PuedoLoDeAbajo
    End Get
  End Property
  ''' <summary>
  ''' A contract not in the list counts as removable, since there is nothing to keep.
  ''' </summary>
  Public Overridable ReadOnly Property PuedoEliminarDeLaAgendaAlParticipante(ByVal idContrato As String) As Boolean
    Get
      If Not Me.Participantes.Contains(idContrato) Then
        Return True
      End If

      Return PuedoEliminarDeLaAgendaAlParticipante(Me.Participantes(False)(idContrato))
    End Get
  End Property

  ''' <summary>
  ''' The creator, whoever incorporated P, or P itself may change P, but never the creator's own
  ''' entry.
  ''' </summary>
  Public Overridable ReadOnly Property PuedoModificarAlParticipante(ByVal P As cAgendaTrabajo) As Boolean
    Get
      Dim LoSaqueElle As Boolean = MiCom.MiContratoId.ToString = P.IdContratoQuienIncorpora
      Dim Arriba As Boolean = P.ContratoId = Me.Creador.IDContrato

      Dim Soy As Boolean = MiCom.MiContratoId.ToString = P.ContratoId
      Return (Me.SoyElCreador Or LoSaqueElle Or Soy Or Soy) And Not Arriba


    End Get
  End Property
  ''' <summary>
  ''' A contract not in the list cannot be modified.
  ''' </summary>
  Public Overridable ReadOnly Property PuedoModificarAlParticipante(ByVal idContrato As String) As Boolean
    Get
      If Not Me.Participantes.Contains(idContrato) Then
        Return False
      End If


      Return PuedoModificarAlParticipante(Me.Participantes(False)(idContrato))

    End Get
  End Property

  ''' <summary> Borra el objeto Agenda</summary>
  ''' <returns>Devuelve True si no ha habido error</returns>
  Public Overridable Function Delete(Optional ByRef Mensaje As String = "", Optional BorrarDatosDelProceso As Boolean = True) As Boolean
    Try
      ' Nothing stored to delete.
      If cUtilCadena.IsNull(IdAgenda) Then
        Return True
      End If
      Dim Q As _Comunes.cQueryGen
      ' The process status history is deleted on its own and any error there is ignored, so the
      ' deletion goes on.
      Try

        Q = NewQueryGen()
        Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Delete
        Q.Table = "WF_HISTORIALPROCESOSTATUS"
        Q.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("AGENDA=" & Me.IdAgenda))
        Q.DbgTipo = CType(9, _Comunes.CDebugItem.eTipoCodigo)
        Q.DbgInfo = Me.DbgInfo("Delete", "AGENDA=" & Me.IdAgenda)
        Q.Build_And_Execute_Delete()
      Catch ex As Exception

      End Try
      ' The remaining deletes are queued in one set: the process's own statements first when
      ' BorrarDatosDelProceso, then every table that refers to the activity by AGENDA or ORIGEN,
      ' and the AGENDA row last.
      Dim QS As New _Comunes.cQuerySet
      If Me.Tipo = eCatalogAgenda.Proceso And BorrarDatosDelProceso Then
        Me.Proceso.Delete(QS, Mensaje)
      End If

      Q = NewQueryGen()
      Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Delete
      Q.Table = "WF_HISTORIALPROCESO"
      Q.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("AGENDA=" & Me.IdAgenda))
      QS.Add(Q)


      Q = NewQueryGen()
      Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Delete
      Q.Table = "RESPUESTA"
      Q.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("AGENDA=" & Me.IdAgenda))
      QS.Add(Q)

      Q = NewQueryGen()
      Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Delete
      Q.Table = "AGENDATRABAJO"
      Q.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("AGENDA=" & Me.IdAgenda))
      QS.Add(Q)

      Q = NewQueryGen()
      Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Delete
      Q.Table = "AGENDASOLICITUDRESPUESTA"
      Q.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("AGENDA=" & Me.IdAgenda))
      QS.Add(Q)

      Q = NewQueryGen()
      Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Delete
      Q.Table = "ARCHIVO"
      Q.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("ORIGEN=" & Me.IdAgenda))
      QS.Add(Q)

      Q = NewQueryGen()
      Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Delete
      Q.Table = "AGENDA"
      Q.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("ID=" & Me.IdAgenda))
      QS.Add(Q)

      ' Runs the queued statements together on this activity's database.
      QS.Build_And_Execute(BaseDatos)
      Return True
    Catch ex As Exception
      Me.TrataError(ex, "Save", "", False)
      Mensaje = ex.Message
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Nothing for other types. For a process it is created on first read and loaded by the current
  ''' id, which is empty for an unsaved activity; NuevoProceso replaces it.
  ''' </summary>
  Public ReadOnly Property Proceso() As cProceso
    Get
      If Me.Tipo <> eCatalogAgenda.Proceso Then
        Return Nothing
      End If
      If pProceso Is Nothing Then
        pProceso = New cProceso(Me)
        pProceso.Load(pIdAgenda)
      End If
      Return pProceso
    End Get
  End Property
  ''' <summary>
  ''' Starts an unsaved process of the given catalog type, replacing any cached one; Save stores it
  ''' when Tipo is Proceso. Errors return Nothing.
  ''' </summary>
  Public Function NuevoProceso(ByVal Tipo As String) As cProceso
    Try
      pProceso = New cProceso(Me)
      pProceso.CatalogProcesoId = Tipo
      Tipo = eCatalogAgenda.Proceso

      Return pProceso
    Catch ex As Exception
      Me.TrataError(ex, "NuevoProceso", "", False)
    End Try
  End Function

  ''' <summary>
  ''' For the given day, lists what each participant already has booked: a Collection keyed by
  ''' contract id with one ArrayList of cActividadHorario per participant, ordered by contract and
  ''' start. Other activities come from AGENDA joined to AGENDATRABAJO, this one excluded and
  ''' limited to the listed modes and types; with AGENDA_PARTICIPANTES_HORARIO_VACACIONES visible,
  ''' vacation rows covering the day are added by a UNION. An error returns what was collected so
  ''' far.
  ''' </summary>
  Public Function ActividadParticipantesXFecha(ByVal aFecha As _Comunes.cALVAVEXFechaHora) As Collection
    Dim N As New Collection
    Try
      Dim CntratosParticipantes As String = MiCom.MiContratoId.ToString
      For Each p As cAgendaTrabajo In Me.Participantes
        Dim n2 As New ArrayList
        N.Add(n2, p.ContratoId)
        CntratosParticipantes &= "," & p.ContratoId
      Next
      Dim SQL As _Comunes.cQueryGen = NewQueryGen()
      SQL.Columnas.Add(New _Comunes.cQueryGen.cExpFuncion("INT_TO_CHAR", New _Comunes.cQueryGen.cExpCol("ID",, "A"), "ID"))
      SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("CONTRATO",, "AT"))

      ' Start as one number, FECHA * 10000 + HORA, so a date d with HORA 930 gives d followed by
      ' 0930.
      Dim f As New _Comunes.cQueryGen.cExpFuncion("FCHAR_TO_NUMERIC")
      f.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExpCol("FECHA",, "A"))
      f.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExp(12))
      f.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExp(0))

      Dim f1 As New _Comunes.cQueryGen.cExpFuncion("*")
      f1.ParametrosDeFuncion.Add(f)
      f1.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExp(10000))

      Dim f2 As New _Comunes.cQueryGen.cExpFuncion("+")
      f2.ParametrosDeFuncion.Add(f1)
      f2.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExpCol("HORA",, "A"))
      f2.AliasAs = "FECHA"
      SQL.Columnas.Add(f2)
      SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("DURACIONESTIMADA",, "A"))
      SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("TIPO",, "A"))
      SQL.Columnas.Add(New _Comunes.cQueryGen.cExpCol("MODO",, "AT"))

      SQL.Table = "AGENDA"
      SQL.AliasAs = "A"
      Dim J As New _Comunes.cQueryGen.cJoin("AT", "AGENDATRABAJO", _Comunes.cQueryGen.eTipoJoin.Inner)
      J.OnCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("AGENDA",, "AT"), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpCol("ID",, "A")))
      SQL.Joins.Add(J)

      SQL.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.AND_
      SQL.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("FECHA",, "A"), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpCol(aFecha.ToString("yyyyMMdd"))))


      SQL.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("CONTRATO",, "AT"), _Comunes.cQueryGen.eTipoCond.Esta, New _Comunes.cQueryGen.cExpCol(CntratosParticipantes)))

      If cUtilCadena.IsNotNull(Me.IdAgenda) Then
        ' Excluimos la propia actividad del horario
        SQL.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("ID",, "A"), _Comunes.cQueryGen.eTipoCond.Distinto, New _Comunes.cQueryGen.cExpCol(Me.IdAgenda)))
      End If

      SQL.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("MODO",, "AT"), _Comunes.cQueryGen.eTipoCond.Esta, New _Comunes.cQueryGen.cExpCol("0,2")))
      SQL.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("TIPO",, "A"), _Comunes.cQueryGen.eTipoCond.Esta, New _Comunes.cQueryGen.cExpCol("2,3,4")))

      If MiCom.EsVisible("AGENDA_PARTICIPANTES_HORARIO_VACACIONES") Then
        Dim SQLV As _Comunes.cQueryGen = Me.NewQueryGen
        SQL.Unions.Add(SQLV)

        ' Vacation ids get a V prefix so SonVacaciones can tell them apart. Columns line up by
        ' position with the main select: a start at 0000 of the day, 1440 minutes for the whole
        ' day, a fixed type value, and AUTORIZADO in the MODO position for SonVacacionesAprobadas.
        Dim CId As New _Comunes.cQueryGen.cExpFuncion("INT_TO_CHAR", New _Comunes.cQueryGen.cExpCol("ID",, "V"))
        Dim CidQuery As New _Comunes.cQueryGen.cExpFuncion("&")
        CidQuery.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExp("'V'"))
        CidQuery.ParametrosDeFuncion.Add(CId)

        SQLV.Columnas.Add(CidQuery)
        SQLV.Columnas.Add(New _Comunes.cQueryGen.cExpCol("CONTRATO",, "V"))
        SQLV.Columnas.Add(New _Comunes.cQueryGen.cExp(aFecha.ToString("yyyyMMdd") & "0000"))
        SQLV.Columnas.Add(New _Comunes.cQueryGen.cExp(1440))
        SQLV.Columnas.Add(New _Comunes.cQueryGen.cExp(100))
        SQLV.Columnas.Add(New _Comunes.cQueryGen.cExpCol("AUTORIZADO",, "V"))

        SQLV.Table = "VACACIONES"
        SQLV.AliasAs = "V"
        SQLV.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.AND_

        SQLV.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("CONTRATO",, "V"), _Comunes.cQueryGen.eTipoCond.Esta,
                                                                         New _Comunes.cQueryGen.cExp(CntratosParticipantes)))
        ' The day must fall inside DESDE..HASTA, both ends included.
        SQLV.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExp(aFecha.ToString("yyyyMMdd")), _Comunes.cQueryGen.eTipoCond.MayorIgual,
                                                                         New _Comunes.cQueryGen.cExpCol("DESDE",, "V")))
        SQLV.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExp(aFecha.ToString("yyyyMMdd")), _Comunes.cQueryGen.eTipoCond.MenorIgual,
                                                                         New _Comunes.cQueryGen.cExpCol("HASTA",, "V")))
      End If
      ' Ordered by contract, then start.
      SQL.OrderBy = _Comunes.cQueryGen._Str2ListOfColumns("2,3")
      SQL.DbgTipo = CType(9, _Comunes.CDebugItem.eTipoCodigo)
      SQL.DbgInfo = Me.DbgInfo("ActividadParticipantesXFecha")
      Dim Sel As _Comunes.cSelect_ = SQL.Build_And_Execute_Select()
      While Not Sel.EOF
        Dim AH As New cAgenda.cActividadHorario
        AH.Agenda = CStr(Sel.Campo("id")).ToString
        Dim cid As String = CStr(Sel.Campo("contrato")).ToString
        ' Rows for contracts outside the participant list, such as the current user when not a
        ' participant, get no Participante and are dropped below.
        If Me.Participantes.Contains(cid) Then
          AH.Participante = DirectCast(Participantes(False)(cid), cAgendaTrabajo)
        End If
        AH.FechaHoraInicio = New _Comunes.cALVAVEXFecha(Sel.Campo("fecha"))
        AH.Modo = CStr(Sel.CampoSiExiste("Modo", String.Empty)).ToString
        AH.Tipo = CInt(Sel.CampoNumSiExiste("Tipo", -1))
        ' Only rows with a start and a positive duration are kept; the end is start plus the
        ' minutes, so 09:30 plus 90 ends at 11:00.
        If Not AH.FechaHoraInicio.IsNothing Then
          Dim duracionestimada As Integer = CInt(Sel.CampoNumSiExiste("duracionestimada", 0))
          If duracionestimada > 0 Then
            AH.FechaHoraFin = New _Comunes.cALVAVEXFecha(AH.FechaHoraInicio.Fecha.AddMinutes(duracionestimada))
            If AH.Participante IsNot Nothing Then
              DirectCast(N(AH.Participante.ContratoId), ArrayList).Add(AH)
            End If
          End If
        End If

        Sel.MoveNext()
      End While
    Catch ex As Exception
      Me.TrataError(ex, "ActividadParticipantesXFecha", "", False)
    End Try
    Return N
  End Function
#End Region
#Region " Procedimientos Compartidos "

  ''' <summary>
  ''' One busy block for the day view; Agenda holds the activity id or a V-prefixed vacation id.
  ''' </summary>
  Public Class cActividadHorario
    Public Participante As cAgendaTrabajo
    Public Agenda As String
    Public FechaHoraInicio As _Comunes.cALVAVEXFecha
    Public FechaHoraFin As _Comunes.cALVAVEXFecha
    Public Tipo As eCatalogAgenda = eCatalogAgenda.SinAsignar
    Public Modo As String

    ''' <summary>
    ''' Start as a percentage of the day: minutes from Truncar to the start over 1440; if Truncar
    ''' gives midnight, 06:00 gives 25.
    ''' </summary>
    Public ReadOnly Property PercentIni() As Double
      Get
        Return (((Me.FechaHoraInicio.Fecha - FechaHoraInicio.Truncar).TotalMinutes) / 1440) * 100
      End Get
    End Property
    ''' <summary>
    ''' Length as a percentage of the day: 90 minutes gives 6.25.
    ''' </summary>
    Public ReadOnly Property PercentDay() As Double
      Get
        Return (((Me.FechaHoraFin.Fecha - Me.FechaHoraInicio.Fecha).TotalMinutes) / 1440) * 100
      End Get
    End Property
    Public ReadOnly Property SonVacaciones() As Boolean
      Get
        Return Agenda.StartsWith("V")
      End Get
    End Property
    ''' <summary>
    ''' A vacation row whose Modo, filled from AUTORIZADO, is 1.
    ''' </summary>
    Public ReadOnly Property SonVacacionesAprobadas() As Boolean
      Get
        Return SonVacaciones AndAlso Modo = "1"
      End Get
    End Property

  End Class

  ''' <summary>
  ''' Creates and saves an activity from a macro, with the current employee set as creator through
  ''' pCreador so DNICreador reads its DNI. A process type gets its process before Save, and the
  ''' local-clock stamps set here are replaced by Save with the database time. Returns Nothing for a
  ''' Nothing macro, a failed Save (its message in MensajeError) or an error.
  ''' </summary>
  Public Shared Function CrearXMacro(ByRef Macro As cMacroAgenda, ByVal aCom As cComunArea, Optional ByRef MensajeError As String = "") As cAgenda
    Try
      If Macro Is Nothing Then
        Return Nothing
      End If


      Dim A As New cAgenda(aCom)
      With Macro

        A.Tipo = .Tipo
        If .Tipo = eCatalogAgenda.Proceso Then
          With A
            .NuevoProceso(Macro.WF_Proceso)


          End With
        End If
        A.Asunto = .Asunto
        A.Tipo = .Tipo
        A.Modo = CInt(.Modo).ToString
        A.IdCliente = .IdCliente
        A.NbCliente = String.Empty
        A.pIdProyecto = .IdProyecto
        A.pProyecto = Nothing
        A.NBProyecto = ""
        A.IdAnterior = ""
        A.pAnterior = Nothing
        A.pSiguientes = Nothing
        A.pCreador = aCom.MiEmpleadoObject
        A.TipoNotificacion = ""
        A.AutorizadoAddParticipantes = False
        A.Fact = New _Comunes.cALVAVEXFecha(DateTime.Now)
        A.FNew = New _Comunes.cALVAVEXFecha(DateTime.Now)
        A.IdActividad = ""
        A.NbActividad = ""
        A.Marca = False
        A.Confirmado = False
      End With
      If Not A.Save(MensajeError) Then
        Return Nothing
      End If
      Return A
    Catch ex As Exception
      MensajeError = ex.Message
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Activities whose ORIGEN is aIdAgenda, optionally only rows for aIdContrato, oldest first. A
  ''' repeated id keeps the first row read. Any error, including a non-numeric id, returns Nothing
  ''' instead of an empty collection.
  ''' </summary>
  Public Shared Function ActividadesSiguientes(ByVal aIdAgenda As String, ByVal aCom As cComunArea, Optional ByVal aIdContrato As String = "") As Collection
    Try
      Dim N As New Collection
      Dim SQL As _Comunes.cQueryGen = pSQL_LOAD(aCom)
      Dim Prid As _Comunes.cQueryGen.cParam = SQL.CrearYAniadirParametro("PID", CInt(aIdAgenda), _Comunes.cQueryGen.eTipoDato.Numerico)
      SQL.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("ORIGEN", _Comunes.cQueryGen.eTipoCond.Igual, Prid))
      If cUtilCadena.IsNotNull(aIdContrato) Then
        SQL.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.AND_
        Dim Pcon As _Comunes.cQueryGen.cParam = SQL.CrearYAniadirParametro("PC", CInt(aIdContrato), _Comunes.cQueryGen.eTipoDato.Numerico)
        SQL.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("CONTRATO", _Comunes.cQueryGen.eTipoCond.Igual, Pcon))
      End If
      SQL.OrderBy.Add(New _Comunes.cQueryGen.cExpCol("FECHA",,, _Comunes.cQueryGen.eTipoOrderBy.Ascending))
      SQL.DbgTipo = CType(9, _Comunes.CDebugItem.eTipoCodigo)
      SQL.DbgInfo = "cAgenda|ActividadesSiguientes(" & aIdAgenda & ")"
      Dim Sel As _Comunes.cSelect_ = SQL.Build_And_Execute_Select()
      While Not Sel.EOF
        Dim A As New cAgenda(aCom)
        If A.LoadXRow(Sel) Then
          If Not N.Contains(A.IdAgenda) Then
            N.Add(A, A.IdAgenda)
          End If
        End If
        Sel.MoveNext()
      End While


      Return N
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Counts AGENDATRABAJO rows for the activity and contract; at least one means the contract takes
  ''' part. Errors give False.
  ''' </summary>
  Public Shared Function PuedeConsultarLaAgenda(ByVal aBd As _Comunes.cbasedatos, ByVal aIdContrato As String, ByVal aIdAgenda As String) As Boolean
    Try
      Dim Q As _Comunes.cQueryGen = aBd.NewQueryGenerator
      Q.Table = "AGENDATRABAJO"
      Q.Columnas.Add(New _Comunes.cQueryGen.cExpFuncion("COUNT*"))
      Dim PA As _Comunes.cQueryGen.cParam = Q.CrearYAniadirParametro("PID", CInt(aIdAgenda), _Comunes.cQueryGen.eTipoDato.Numerico)
      Dim PC As _Comunes.cQueryGen.cParam = Q.CrearYAniadirParametro("PC", CInt(aIdContrato), _Comunes.cQueryGen.eTipoDato.Numerico)
      Q.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.AND_
      Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("AGENDA", _Comunes.cQueryGen.eTipoCond.Igual, PA))
      Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("CONTRATO", _Comunes.cQueryGen.eTipoCond.Igual, PC))
      Q.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.SELECT_TABLA
      Q.DbgInfo = "cAgenda|PuedeConsultarLaAgenda"
      Dim Sel As _Comunes.cSelect_ = Q.Build_And_Execute_Select()
      If Sel.EOF Then
        Return False
      Else
        Return Sel.CampoNum(0) > 0
      End If
    Catch ex As Exception
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Sets MARCA on the current user's row of the activity only. True means the update ran, not that
  ''' a row matched.
  ''' </summary>
  Public Shared Function CambiarMarcaSeguimiento(ByVal IdAgenda As String, ByVal Marca As Integer, ByVal cCom As cComunArea) As Boolean
    Try
      Dim Q As _Comunes.cQueryGen = cCom.BaseDatos.NewQueryGenerator
      Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Update
      Q.Table = "AGENDATRABAJO"
      Q.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PMARCA", Marca, _Comunes.cQueryGen.eTipoDato.Numerico, "MARCA"))
      Dim PA As _Comunes.cQueryGen.cParam = Q.CrearYAniadirParametro("PID", CInt(IdAgenda), _Comunes.cQueryGen.eTipoDato.Numerico)
      Dim PC As _Comunes.cQueryGen.cParam = Q.CrearYAniadirParametro("PC", cCom.MiContratoId, _Comunes.cQueryGen.eTipoDato.Numerico)
      Q.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.AND_
      Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("AGENDA", _Comunes.cQueryGen.eTipoCond.Igual, PA))
      Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("CONTRATO", _Comunes.cQueryGen.eTipoCond.Igual, PC))
      Q.DbgTipo = CType(9, _Comunes.CDebugItem.eTipoCodigo)
      Q.DbgInfo = "cAgenda|CambiarMarcaSeguimiento(AGENDA=" & IdAgenda & ")"
      Q.Build_And_Execute_Update()
      Return True
    Catch ex As Exception
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Returns True when the current user already takes part. Otherwise, with incorporar, inserts the
  ''' user's own row marked seen and incorporated by the user at local time, then writes an audit
  ''' entry; without incorporar returns False. Errors give False.
  ''' </summary>
  Public Shared Function GestionarParticipante(ByVal idAgenda As String, ByVal ccom As cComunArea, ByVal incorporar As Boolean) As Boolean
    Try
      If PuedeConsultarLaAgenda(ccom.BaseDatos, ccom.MiContratoId.ToString, idAgenda) Then 'El contrato está dentro de la agenda
        Return True
      Else
        If incorporar Then 'El contrato no está en la agenda e indica que desea incorporarse a ella
          Dim sq As _Comunes.cQueryGen = ccom.BaseDatos.NewQueryGenerator
          sq.Table = "AGENDATRABAJO"
          sq.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Insert
          sq.DbgTipo = CType(9, _Comunes.CDebugItem.eTipoCodigo)
          sq.DbgInfo = "cAgenda|GestionarParticipante|Autoinsertar"
          Dim iagenda As New _Comunes.cQueryGen.cParam2Insert("pA", CInt(idAgenda), _Comunes.cQueryGen.eTipoDato.Numerico, "AGENDA")
          Dim icontrato As New _Comunes.cQueryGen.cParam2Insert("pC", ccom.MiContratoId, _Comunes.cQueryGen.eTipoDato.Numerico, "CONTRATO")
          Dim ivisto As New _Comunes.cQueryGen.cParam2Insert("pV", 1, _Comunes.cQueryGen.eTipoDato.Numerico, "VISTO")
          Dim imodo As New _Comunes.cQueryGen.cParam2Insert("pM", 2, _Comunes.cQueryGen.eTipoDato.Numerico, "MODO")
          Dim imarca As New _Comunes.cQueryGen.cParam2Insert("pX", 0, _Comunes.cQueryGen.eTipoDato.Numerico, "MARCA")
          Dim fecha As New _Comunes.cALVAVEXFecha(DateTime.Now)
          Dim ifult As New _Comunes.cQueryGen.cParam2Insert("pFacc", fecha.ToString("yyyyMMddHHmm"), _Comunes.cQueryGen.eTipoDato.Caracter, "FULTACC")
          Dim quien As New _Comunes.cQueryGen.cParam2Insert("pQ", ccom.MiContratoId, _Comunes.cQueryGen.eTipoDato.Numerico, "QUIENINCORPORA")
          Dim iincorp As New _Comunes.cQueryGen.cParam2Insert("pInc", fecha.ToString("yyyyMMddHHmm"), _Comunes.cQueryGen.eTipoDato.Caracter, "CUANDOINCORPORA")

          sq.Values.Add(iagenda)
          sq.Values.Add(icontrato)
          sq.Values.Add(ivisto)
          sq.Values.Add(imodo)
          sq.Values.Add(imarca)
          sq.Values.Add(ifult)
          sq.Values.Add(quien)
          sq.Values.Add(iincorp)
          sq.Build_And_Execute_Insert()

          cAuditoria.LogAudit_Agenda_(ccom, idAgenda, cAuditoria.eAuditoriaAccion.AniadirNotificado, ccom.MiContratoId, ccom.MiContratoId)
          Return True
        Else
          Return False
        End If
      End If
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Marks the activity as seen for the current user; AddRespuesta and
  ''' CambiarANoVistoRestoDeParticipantes set others back to 0.
  ''' </summary>
  Public Shared Function CambiarVisto(ByVal idagenda As Integer, ByVal ccom As cComunArea) As Boolean
    Try
      Dim q As _Comunes.cQueryGen = ccom.BaseDatos.NewQueryGenerator
      q.Table = "AGENDATRABAJO"
      q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Update
      q.Values.Add(New _Comunes.cQueryGen.cParam2Insert("VIS", 1, _Comunes.cQueryGen.eTipoDato.Numerico, "VISTO"))
      Dim PIA As _Comunes.cQueryGen.cParam = q.AddParam(New _Comunes.cQueryGen.cParam("PA", idagenda, _Comunes.cQueryGen.eTipoDato.Numerico))
      q.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.AND_
      q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("AGENDA", _Comunes.cQueryGen.eTipoCond.Igual, PIA))
      q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("CONTRATO", _Comunes.cQueryGen.eTipoCond.Igual, CStr(ccom.MiContratoId)))
      q.DbgTipo = CType(9, _Comunes.CDebugItem.eTipoCodigo)
      q.DbgInfo = "cAgenda|MarcarcomoVisto|AGENDA=" & idagenda.ToString & ",CONTRATO=" & ccom.MiContratoId.ToString
      q.Build_And_Execute_Update()
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function
#End Region


End Class
