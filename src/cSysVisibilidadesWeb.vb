' Keeps a keyed set of Boolean switches that decide which web pages, headers, buttons, columns and
' panels are shown. The constructor passes aCom to the base class and then fills pItems with one
' cItemConfWeb per switch, each with a default value and a Spanish description.
' Cargar_configuracion_WebCongif can then overwrite those values from application settings, and
' EsVisible reads a value back through Value1XClave. ActualizarDescripciones reaches the base
' class at most once a day for the whole process, because its timestamp is Shared. Each key
' constant's text equals its own name.
Imports _Comunes

''' <summary>
''' Marked serializable so instances can go through .NET serialization; the Shared fields below are
''' never part of an instance's serialized state.
''' </summary>
<Serializable()> _
Public Class cSysVisibilidadesWeb
    Inherits cSysBaseConfWeb

    ''' <summary>
    ''' Every key is already trimmed and upper case, so pAddVal stores it unchanged, and the setting
    ''' read in Cargar_configuracion_WebCongif is sysvl: followed by this exact text, for example
    ''' sysvl:PAGINA_INICIO.
    ''' </summary>
    Public Const PRIMERVISTAZO_NEW As String = "PRIMERVISTAZO_NEW" 'PARA CREAR UNA PROTOTIPO DE UNA VISITA A UN CLIENTE
    ''' <summary>
    ''' Page switches: only PAGINA_INICIO and PAGINA_REPOSITORIO start as True in
    ''' pCargaInicialConValoresXDefecto; the other four start hidden.
    ''' </summary>
    Public Const PAGINA_CLIENTES As String = "PAGINA_CLIENTES"
    Public Const PAGINA_INICIO As String = "PAGINA_INICIO"
    Public Const PAGINA_PRIMER_VISTAZO As String = "PAGINA_PRIMER_VISTAZO"
    Public Const PAGINA_ORGANIGRAMA As String = "PAGINA_ORGANIGRAMA"
    Public Const PAGINA_REPOSITORIO As String = "PAGINA_REPOSITORIO"

    ''' <summary>
    ''' Both header-name switches default to True.
    ''' </summary>
    Public Const CABECERA_NOMBREAPLICACION As String = "CABECERA_NOMBREAPLICACION"
    Public Const CABECERA_NOMBRE As String = "CABECERA_NOMBRE"

    ''' <summary>
    ''' Activity-list switches: the filter, print, Excel, read or unread, follow-up, selection and
    ''' preview switches default to False, while the six VER_COLUMNA switches default to True, so
    ''' every column shows unless a setting turns it off.
    ''' </summary>
    Public Const LISTAACTIVIDADES_FILTROXTIPOACTIVIDAD As String = "LISTAACTIVIDADES_FILTROXTIPOACTIVIDAD"
    Public Const LISTAACTIVIDADES_IMPRESIONXACTIVIDAD As String = "LISTAACTIVIDADES_IMPRESIONXACTIVIDAD"
    Public Const LISTAACTIVIDADES_IMPRESIONLISTA As String = "LISTAACTIVIDADES_IMPRESIONLISTA"
    Public Const LISTAACTIVIDADES_IMPRESION2EXCEL As String = "LISTAACTIVIDADES_IMPRESION2EXCEL"
    Public Const LISTAACTIVIDADES_MARCARCOMOLEIDO As String = "LISTAACTIVIDADES_MARCARCOMOLEIDO"
    Public Const LISTAACTIVIDADES_MARCARCOMONOLEIDO As String = "LISTAACTIVIDADES_MARCARCOMONOLEIDO"
    Public Const LISTAACTIVIDADES_SELECCION As String = "LISTAACTIVIDADES_SELECCION"
    Public Const LISTAACTIVIDADES_MARCASEGUIMIENTO As String = "LISTAACTIVIDADES_MARCASEGUIMIENTO"
    Public Const LISTAACTIVIDADES_DESMARCASEGUIMIENTO As String = "LISTAACTIVIDADES_DESMARCASEGUIMIENTO"
    Public Const LISTAACTIVIDADES_VER_COLUMNA_ID As String = "LISTAACTIVIDADES_VER_COLUMNA_ID"
    Public Const LISTAACTIVIDADES_VER_COLUMNA_TIPO As String = "LISTAACTIVIDADES_VER_COLUMNA_TIPO"
    Public Const LISTAACTIVIDADES_VER_COLUMNA_MARCA As String = "LISTAACTIVIDADES_VER_COLUMNA_MARCA"
    Public Const LISTAACTIVIDADES_VER_COLUMNA_MODO As String = "LISTAACTIVIDADES_VER_COLUMNA_MODO"
    Public Const LISTAACTIVIDADES_VER_COLUMNA_FECHA As String = "LISTAACTIVIDADES_VER_COLUMNA_FECHA"
    Public Const LISTAACTIVIDADES_VER_COLUMNA_ASUNTO As String = "LISTAACTIVIDADES_VER_COLUMNA_ASUNTO"
    Public Const LISTAACTIVIDADES_VISTA_PREVIA As String = "LISTAACTIVIDADES_VISTA_PREVIA"


    ''' <summary>
    ''' Activity switches: header data, time zones, add-next, previous, next and the follow-up tab
    ''' default to False, and delete defaults to True; answers, HTML answers, documents and new
    ''' document default to True, and reply-and-notify defaults to False.
    ''' </summary>
    Public Const AGENDA_CABECERADATOS As String = "AGENDA_CABECERADATOS"
    Public Const AGENDA_FECHA_TIMEZONES As String = "AGENDA_FECHA_TIMEZONES"
    Public Const AGENDA_ANIADIRPROXIMA As String = "AGENDA_ANIADIRPROXIMA"
    Public Const AGENDA_ANTERIOR As String = "AGENDA_ANTERIOR"
    Public Const AGENDA_SIGUIENTE As String = "AGENDA_SIGUIENTE"
    Public Const AGENDA_SEGUIMIENTO As String = "AGENDA_SEGUIMIENTO"
    Public Const AGENDA_ELIMINAR As String = "AGENDA_ELIMINAR"
    Public Const AGENDA_RESPUESTAS As String = "AGENDA_RESPUESTAS"
    Public Const AGENDA_RESPUESTAS_HTML As String = "AGENDA_RESPUESTAS_HTML"
    Public Const AGENDA_RESPUESTAS_NOTIFICAR As String = "AGENDA_RESPUESTAS_NOTIFICAR"
    Public Const AGENDA_DOCUMENTOS As String = "AGENDA_DOCUMENTOS"
    Public Const AGENDA_DOCUMENTOS_NUEVO As String = "AGENDA_DOCUMENTOS_NUEVO"

    ''' <summary>
    ''' Registered with a default of False, next to the header-data and time-zone switches.
    ''' </summary>
    Public Const AGENDA_CONTACTOS As String = "AGENDA_CONTACTOS"


    ''' <summary>
    ''' Participant switches: the list, the add button, the icon and the interested marks default to
    ''' True; message toggle, request answer, schedule and holidays default to False. The holidays
    ''' description makes it depend on AGENDA_PARTICIPANTES_HORARIO being on as well.
    ''' </summary>
    Public Const AGENDA_PARTICIPANTES As String = "AGENDA_PARTICIPANTES"
    Public Const AGENDA_PARTICIPANTES_NUEVO As String = "AGENDA_PARTICIPANTES_NUEVO"
    Public Const AGENDA_PARTICIPANTES_ICONO As String = "AGENDA_PARTICIPANTES_ICONO"
    Public Const AGENDA_PARTICIPANTES_CAMBIARMENSAJEPARTI As String = "AGENDA_PARTICIPANTES_CAMBIARMENSAJEPARTI"
    Public Const AGENDA_PARTICIPANTES_SOLICITARRESPUESTA As String = "AGENDA_PARTICIPANTES_SOLICITARRESPUESTA"
    Public Const AGENDA_PARTICIPANTES_HORARIO As String = "AGENDA_PARTICIPANTES_HORARIO"
    Public Const AGENDA_PARTICIPANTES_HORARIO_VACACIONES As String = "AGENDA_PARTICIPANTES_HORARIO_VACACIONES"
    Public Const AGENDA_PARTICIPANTES_MARCAR_INTERESADOS As String = "AGENDA_PARTICIPANTES_MARCAR_INTERESADOS"

    ''' <summary>
    ''' Refresh and open-in-new-window default to True, and print defaults to False.
    ''' </summary>
    Public Const AGENDA_REFRESCAR As String = "AGENDA_REFRESCAR"
    Public Const AGENDA_IMPRIMIR As String = "AGENDA_IMPRIMIR"
    Public Const AGENDA_ABRIRENNUEVAVENTANA As String = "AGENDA_ABRIRENNUEVAVENTANA"

    ''' <summary>
    ''' All three alert switches default to False, so these alerts stay off unless a setting enables
    ''' them.
    ''' </summary>
    Public Const AGENDA_ALERT_GUARDAR As String = "AGENDA_ALERT_GUARDAR"
    Public Const AGENDA_ALERT_AVANZARFASE As String = "AGENDA_ALERT_AVANZARFASE"
    Public Const AGENDA_ALERT_COMENTARIO_OBLIGATORIO As String = "AGENDA_ALERT_COMENTARIO_OBLIGATORIO"

    ''' <summary>
    ''' The tab counters for documents, answers, participants and phases all default to True.
    ''' </summary>
    Public Const AGENDA_CONTADOR_DOCUMENTOS As String = "AGENDA_CONTADOR_DOCUMENTOS"
    Public Const AGENDA_CONTADOR_RESPUESTAS As String = "AGENDA_CONTADOR_RESPUESTAS"
    Public Const AGENDA_CONTADOR_PARTICIPANTES As String = "AGENDA_CONTADOR_PARTICIPANTES"
    Public Const AGENDA_CONTADOR_FASES As String = "AGENDA_CONTADOR_FASES"

    ''' <summary>
    ''' All three answer-detail switches default to True.
    ''' </summary>
    Public Const AGENDA_RESPUESTAS_ARCHIVOS As String = "AGENDA_RESPUESTAS_ARCHIVOS"
    Public Const AGENDA_RESPUESTAS_AGENDATRABAJO As String = "AGENDA_RESPUESTAS_AGENDATRABAJO"
    Public Const AGENDA_RESPUESTAS_HISTORIALPROCESO As String = "AGENDA_RESPUESTAS_HISTORIALPROCESO"

    ''' <summary>
    ''' Process switches: phase history, the role and response-time columns, delegate, take over and
    ''' the phase-control list default to True; the creation-date row, add delegate, the progress
    ''' bar and the read-only form links default to False.
    ''' </summary>
    Public Const AGENDA_PROCESO_FASES As String = "AGENDA_PROCESO_FASES"
    Public Const AGENDA_PROCESO_FASES_ROL As String = "AGENDA_PROCESO_FASES_ROL"
    Public Const AGENDA_PROCESO_FASES_TIEMPORESPUESTA As String = "AGENDA_PROCESO_FASES_TIEMPORESPUESTA"
    Public Const AGENDA_PROCESO_FASES_FECHACREACION As String = "AGENDA_PROCESO_FASES_FECHACREACION"
    Public Const AGENDA_PROCESO_DELEGAR As String = "AGENDA_PROCESO_DELEGAR"
    Public Const AGENDA_PROCESO_ASUMIR As String = "AGENDA_PROCESO_ASUMIR"
    Public Const AGENDA_PROCESO_ANIADIR_DELEGADO As String = "AGENDA_PROCESO_ANIADIR_DELEGADO"
    Public Const AGENDA_PROCESO_PROGRESO As String = "AGENDA_PROCESO_PROGRESO"
    Public Const AGENDA_PROCESO_FORMULARIOSCONSULTA As String = "AGENDA_PROCESO_FORMULARIOSCONSULTA"
    Public Const AGENDA_PROCESO_FASES_CONTROLDELAFASE As String = "AGENDA_PROCESO_FASES_CONTROLDELAFASE"

    ''' <summary>
    ''' Printed-activity sections; all five default to True.
    ''' </summary>
    Public Const AGENDA_PRINT_CABECERA As String = "AGENDA_PRINT_CABECERA"
    Public Const AGENDA_PRINT_HISTORIAL As String = "AGENDA_PRINT_HISTORIAL"
    Public Const AGENDA_PRINT_RESPUESTAS As String = "AGENDA_PRINT_RESPUESTAS"
    Public Const AGENDA_PRINT_PARTICIPANTES As String = "AGENDA_PRINT_PARTICIPANTES"
    Public Const AGENDA_PRINT_DOCUMENTOS As String = "AGENDA_PRINT_DOCUMENTOS"

    ''' <summary>
    ''' Preview sections; all seven default to True.
    ''' </summary>
    Public Const VISTA_PREVIA_CABECERA As String = "VISTA_PREVIA_CABECERA"
    Public Const VISTA_PREVIA_CONTACTOS As String = "VISTA_PREVIA_CONTACTOS"
    Public Const VISTA_PREVIA_HISTORIAL As String = "VISTA_PREVIA_HISTORIAL"
    Public Const VISTA_PREVIA_RESPUESTAS As String = "VISTA_PREVIA_RESPUESTAS"
    Public Const VISTA_PREVIA_PARTICIPANTES As String = "VISTA_PREVIA_PARTICIPANTES"
    Public Const VISTA_PREVIA_FORMULARIO As String = "VISTA_PREVIA_FORMULARIO"
    Public Const VISTA_PREVIA_DOCUMENTOS As String = "VISTA_PREVIA_DOCUMENTOS"
    ''' <summary>
    ''' Grouped with the preview keys but registered among the later general switches, with a
    ''' default of True.
    ''' </summary>
    Public Const CALENDARIO_YEAR_VIEW As String = "CALENDARIO_YEAR_VIEW"

    ''' <summary>
    ''' Defaults to False.
    ''' </summary>
    Public Const CAMPOS_ICONO_AYUDA As String = "CAMPOS_ICONO_AYUDA"

    ''' <summary>
    ''' Both employee-selector columns default to True.
    ''' </summary>
    Public Const SELECTOREMPLEADOS_PUESTO As String = "SELECTOREMPLEADOS_PUESTO"
    Public Const SELECTOREMPLEADOS_AREA As String = "SELECTOREMPLEADOS_AREA"

    ''' <summary>
    ''' Header switches, all True by default; according to their descriptions, hiding either bar
    ''' also hides everything inside it.
    ''' </summary>
    Public Const CABECERA_GENERAL_ICONOS As String = "CABECERA_GENERAL_ICONOS"
    Public Const CABECERA_PROCESO_ICONOS As String = "CABECERA_PROCESO_ICONOS"
    Public Const CABECERA_BARRA0 As String = "CABECERA_BARRA0"
    Public Const CABECERA_BARRA_PRINCIPAL As String = "CABECERA_BARRA_PRINCIPAL"
    Public Const BOTON_REFRESCAR_REPOSITORIO As String = "BOTON_REFRESCAR_REPOSITORIO"

    ''' <summary>
    ''' Defaults to False, while the refresh-repository button below defaults to True.
    ''' </summary>
    Public Const FORZAR_SCROLL_SIEMPRE As String = "FORZAR_SCROLL_SIEMPRE"


    ''' <summary>
    ''' Next time at which ActualizarDescripciones may run the base refresh. Starting at
    ''' Date.MinValue makes the first call always run, and because the field is Shared, one
    ''' timestamp throttles every instance in the process.
    ''' </summary>
    Protected Shared DtActualizarDescripciones As Date = Date.MinValue

    <NonSerialized()> _
    Protected Shared DtInvocarGC As Date = Date.Now

    ''' <summary>
    ''' Defaults load only after the base constructor has run with aCom. Because
    ''' pCargaInicialConValoresXDefecto clears pItems first, whatever pItems held at that point is
    ''' replaced by this class's set.
    ''' </summary>
    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
        pCargaInicialConValoresXDefecto()
    End Sub


    ''' <summary>
    ''' Resets pItems to exactly the switches listed below with their defaults. Calling it again
    ''' later discards any values loaded from settings, so Cargar_configuracion_WebCongif has to run
    ''' after it.
    ''' </summary>
    Protected Overrides Sub pCargaInicialConValoresXDefecto()

        ' Clearing first keeps the set identical on every call, instead of relying on pAddVal's
        ' replace-by-key.
        pItems.Clear()
        ' The third argument is left out, so every default gets an empty XDNI.
        pAddVal(PRIMERVISTAZO_NEW, False, , "Visible la página para crear nuevas actividades,procesos,visitas,etc...")
        pAddVal(PAGINA_CLIENTES, False, , "Visible la página de clientes")
        pAddVal(PAGINA_INICIO, True, , "Visible la página de inicio")
        pAddVal(PAGINA_PRIMER_VISTAZO, False, , "Visible la página del primer vistazo")
        pAddVal(PAGINA_ORGANIGRAMA, False, , "Visible la página del organigrama")
        pAddVal(PAGINA_REPOSITORIO, True, , "Visible las página que muestran datos de estructuras")

        pAddVal(CABECERA_NOMBREAPLICACION, True, , "Visible el nombre de la aplicacion en la cabecera")
        pAddVal(CABECERA_NOMBRE, True, , "Visible el nombre en la cabecera")

        pAddVal(LISTAACTIVIDADES_FILTROXTIPOACTIVIDAD, False, , "En La Lista de actividades. Visible el filtro por tipo de actividad")
        pAddVal(LISTAACTIVIDADES_IMPRESIONXACTIVIDAD, False, , "En La Lista de actividades. Visible el botón de impresión detallada")
        pAddVal(LISTAACTIVIDADES_IMPRESIONLISTA, False, , "En La Lista de actividades. Visible el botón de impresión de la lista")
        pAddVal(LISTAACTIVIDADES_IMPRESION2EXCEL, False, , "En La Lista de actividades. Visible el botón de visualizar en excel")
        pAddVal(LISTAACTIVIDADES_MARCARCOMOLEIDO, False, , "En La Lista de actividades. Visible el botón de visualizar de marcar seleccionados como Leido")
        pAddVal(LISTAACTIVIDADES_MARCARCOMONOLEIDO, False, , "En La Lista de actividades. Visible el botón de de marcar seleccionados como No Leido")
        pAddVal(LISTAACTIVIDADES_MARCASEGUIMIENTO, False, , "En La Lista de actividades. Visible el botón de marcar seguimiento de la actividad")
        pAddVal(LISTAACTIVIDADES_DESMARCASEGUIMIENTO, False, , "En La Lista de actividades. Visible el botón de des-marcar seguimiento de la actividad")
        pAddVal(LISTAACTIVIDADES_SELECCION, False, , "En La Lista de actividades. Visibilizar la selección")

        pAddVal(LISTAACTIVIDADES_VER_COLUMNA_ID, True, , "Lista Actividades: Ver columna id de actividad")
        pAddVal(LISTAACTIVIDADES_VER_COLUMNA_TIPO, True, , "Lista Actividades: Ver columna tipo de actividad")
        pAddVal(LISTAACTIVIDADES_VER_COLUMNA_MARCA, True, , "Lista Actividades: Ver columna de marca")
        pAddVal(LISTAACTIVIDADES_VER_COLUMNA_MODO, True, , "Lista Actividades: Ver columna de modo")
        pAddVal(LISTAACTIVIDADES_VER_COLUMNA_FECHA, True, , "Lista Actividades: Ver columna de fecha-hora")
        pAddVal(LISTAACTIVIDADES_VER_COLUMNA_ASUNTO, True, , "Lista Actividades: Ver columna de asunto de la actividad")
        pAddVal(LISTAACTIVIDADES_VISTA_PREVIA, False, , "Lista Actividades: Ver la vista Previa de la actividad")

        pAddVal(AGENDA_CABECERADATOS, False, , "Actividad: Ver cabecera datos de la actividad")
        pAddVal(AGENDA_FECHA_TIMEZONES, False, , "Actividad: Ver las fechas con otros usos horarios")
        pAddVal(AGENDA_CONTACTOS, False, , "Actividad: ver los contactos")


        pAddVal(AGENDA_ANIADIRPROXIMA, False, , "Actividad: Ver botón de añadir próxima actividad")
        pAddVal(AGENDA_ANTERIOR, False, , "Actividad: Anterior")
        pAddVal(AGENDA_SIGUIENTE, False, , "Actividad: Siguiente")
        pAddVal(AGENDA_SEGUIMIENTO, False, , "Actividad: Ver solapa de seguimiento")
        pAddVal(AGENDA_ELIMINAR, True, , "Actividad: Ver botón de eliminar")
        pAddVal(AGENDA_RESPUESTAS, True, , "Actividad: Ver respuestas")
        pAddVal(AGENDA_RESPUESTAS_HTML, True, , "Actividad: respuestas en HTML")
        pAddVal(AGENDA_RESPUESTAS_NOTIFICAR, False, , "Actividad: Ver botones de responder y notificar ")
        pAddVal(AGENDA_DOCUMENTOS, True, , "Actividad: Ver documentos")
        pAddVal(AGENDA_DOCUMENTOS_NUEVO, True, , "Actividad: Documentos: Botón de añadir nuevo documento")
        pAddVal(AGENDA_PARTICIPANTES, True, , "Actividad: Ver participantes")
        pAddVal(AGENDA_PARTICIPANTES_NUEVO, True, , "Actividad: Participantes: Botón de añadir Participantes")
        pAddVal(AGENDA_PARTICIPANTES_ICONO, True, , "Actividad: Participantes: Icono")
        pAddVal(AGENDA_PARTICIPANTES_CAMBIARMENSAJEPARTI, False, , "Actividad: Participantes: Cambiar entre mensaje y participante (Por defecto deshabilitado)")
        pAddVal(AGENDA_PARTICIPANTES_SOLICITARRESPUESTA, False, , "Activa o desactiva la funcionalidad de solicitar respuesta en la lista de participantes")
        pAddVal(AGENDA_PARTICIPANTES_HORARIO, False, , "Muestra u oculta el panel de horario de los participantes. solo aplica en las agendas de tipo reunión, visita, etc. no en procesos")
        pAddVal(AGENDA_PARTICIPANTES_HORARIO_VACACIONES, False, , "Añade al Horario las vacaciones. Debe estar habilitado el horario para que tenga efecto")
        pAddVal(AGENDA_PARTICIPANTES_MARCAR_INTERESADOS, True, , "Añade una marca en la lista de participantes para cada participante interesado")
        pAddVal(AGENDA_REFRESCAR, True, , "Actividad: Ver botón de refrescar ")
        pAddVal(AGENDA_IMPRIMIR, False, , "Actividad: Ver botón de imprimir")
        ' Defaults to True; its description ties actual visibility to a separate setting for
        ' opening processes in the same window.
        pAddVal(AGENDA_ABRIRENNUEVAVENTANA, True, , "Botón de Abrir Actividad en nueva ventana. Este botón solo está visible cuando esta configurado para abrir procesos en la misma ventana")
        pAddVal(AGENDA_ALERT_GUARDAR, False, , "Muestra una alerta despues de guardar la agenda/proceso. Por defecto deshabilitado")
        pAddVal(AGENDA_ALERT_AVANZARFASE, False, , "Muestra una alerta despues de avanzar el proceso. Por defecto deshabilitado")
        pAddVal(AGENDA_ALERT_COMENTARIO_OBLIGATORIO, False, , "Muestra un alert en el avance de fase cuando falta el comentario obligatorio")

        pAddVal(AGENDA_CONTADOR_DOCUMENTOS, True, , "Muestra el contador de documentos en la solapa de la sección")
        pAddVal(AGENDA_CONTADOR_RESPUESTAS, True, , "Muestra el contador de respuestas en la solapa de la sección")
        pAddVal(AGENDA_CONTADOR_PARTICIPANTES, True, , "Muestra el contador de participantes en la solapa de la sección")
        pAddVal(AGENDA_CONTADOR_FASES, True, , "Muestra el contado de fases en la solapa de la sección")

        pAddVal(AGENDA_RESPUESTAS_ARCHIVOS, True, , "Actividad-Respuestas: Ver cuando se ha subido un archivo")
        pAddVal(AGENDA_RESPUESTAS_AGENDATRABAJO, True, , "Actividad-Respuestas: Ver cuando se han incorpotado a la tarea")
        pAddVal(AGENDA_RESPUESTAS_HISTORIALPROCESO, True, , "Actividad-Respuestas: Ver cuando se ha avanzado un proceso")

        pAddVal(AGENDA_PROCESO_FASES, True, , "Actividad: Ver histórico de fases")
        pAddVal(AGENDA_PROCESO_FASES_ROL, True, , "Actividad-Fases: Ver la columna Rol")
        pAddVal(AGENDA_PROCESO_FASES_TIEMPORESPUESTA, True, , "Actividad-Fases: Ver la columna del tiempo de respuesta")
        pAddVal(AGENDA_PROCESO_FASES_FECHACREACION, False, , "Actividad-Fases: Ver Registro con la fecha de inicio del proceso")
        pAddVal(AGENDA_PROCESO_DELEGAR, True, , "Actividad: Ver botón de delegar")
        pAddVal(AGENDA_PROCESO_ASUMIR, True, , "Actividad: Ver botón de asumir")
        pAddVal(AGENDA_PROCESO_ANIADIR_DELEGADO, False, , "Actividad: Ver botón de añadir delegado")
        ' Defaults to False; its description makes it depend on CONFIG_PROCESO_SECCIONES_POSICION
        ' being in lateral mode.
        pAddVal(AGENDA_PROCESO_PROGRESO, False, , "Añade la barra de progreso. Esta opción depende de que este habilitada la configuración de CONFIG_PROCESO_SECCIONES_POSICION en modo lateral")
        pAddVal(AGENDA_PROCESO_FORMULARIOSCONSULTA, False, , "Añade enlaces a los formularios del proceso en modo consulta que no tienen el foco")
        pAddVal(AGENDA_PROCESO_FASES_CONTROLDELAFASE, True, , "Muestra la lista completa de usuarios que tienen el control de la fase")

        pAddVal(AGENDA_PRINT_CABECERA, True, , "Impresión de la Actividad: Ver cabecera")
        pAddVal(AGENDA_PRINT_HISTORIAL, True, , "Impresión de la Actividad: Ver historial")
        pAddVal(AGENDA_PRINT_RESPUESTAS, True, , "Impresión de la Actividad: Ver respuestas")
        pAddVal(AGENDA_PRINT_PARTICIPANTES, True, , "Impresión de la Actividad: Ver participantes")
        pAddVal(AGENDA_PRINT_DOCUMENTOS, True, , "Impresión de la Actividad: Ver documentos")

        pAddVal(VISTA_PREVIA_CABECERA, True, , "Vista previa: Ver los datos de cabecera")
        pAddVal(VISTA_PREVIA_CONTACTOS, True, , "Vista previa: Ver Contactos")
        pAddVal(VISTA_PREVIA_HISTORIAL, True, , "Vista previa: Ver participantes")
        pAddVal(VISTA_PREVIA_RESPUESTAS, True, , "Vista previa: Ver respuestas")
        pAddVal(VISTA_PREVIA_PARTICIPANTES, True, , "Vista previa: Ver participantes")
        pAddVal(VISTA_PREVIA_FORMULARIO, True, , "Vista previa: Ver formulario")
        pAddVal(VISTA_PREVIA_DOCUMENTOS, True, , "Vista previa: Ver docuemntos")

        pAddVal(SELECTOREMPLEADOS_PUESTO, True, , "en el selector de empleados. la columna de puesto")
        pAddVal(SELECTOREMPLEADOS_AREA, True, , "en el selector de empleados. la columna de área")

        pAddVal(CALENDARIO_YEAR_VIEW, True, , "Muestra la vista Anual en los calendarios ")
        pAddVal(CAMPOS_ICONO_AYUDA, False, , "Mostrar el Icono de Ayuda en los campos con tooltip ")

        pAddVal(CABECERA_BARRA0, True, , "Barra superior que contiene los contrles de desconectar, el nombre del usuario, ayuda, etc. Si se oculta tambien se oculta todo su conenido")
        pAddVal(CABECERA_BARRA_PRINCIPAL, True, , "Menú principal de la cabecera. contien el logo, el nombre de la aplición y menús. Si se oculta tambien se oculta todo su conenido")
        pAddVal(CABECERA_GENERAL_ICONOS, True, , "Muestra los iconos en la cabecera general del plan")
        pAddVal(CABECERA_PROCESO_ICONOS, True, , "Muestra los iconos en la cabera general del proceso")

        pAddVal(FORZAR_SCROLL_SIEMPRE, False, , "Para Bitacora. fuerza el scroll en determinadas pantallas")
        ' Registration order becomes the iteration order of pItems, and that is the order in which
        ' Cargar_configuracion_WebCongif visits the keys; it has no effect on lookups by key.
        pAddVal(BOTON_REFRESCAR_REPOSITORIO, True, , "Muestra el botón refrescar en los repositorios")


    End Sub

    ''' <summary>
    ''' Throttles the base refresh to once a day. A call at 10:00 finds the stored time in the past,
    ''' sets it to 10:00 the next day and calls the base; calls before then do nothing. The new time
    ''' is stored before the base call, so an exception in the base still blocks further runs for a
    ''' day.
    ''' </summary>
    Public Overrides Sub ActualizarDescripciones()
        If DtActualizarDescripciones < Date.Now Then
            DtActualizarDescripciones = Date.Now.AddDays(1)
            MyBase.ActualizarDescripciones()
        End If
    End Sub

    ''' <summary>
    ''' Returns the pItems Collection itself, not a copy, so adding, removing or changing items
    ''' through it changes this instance's switches.
    ''' </summary>
    Public ReadOnly Property Visibilidades() As Collection
        Get
            Visibilidades = pItems
        End Get
    End Property

    ''' <summary>
    ''' Default property, so callers can write conf(key, aCom); the answer comes from Value1XClave
    ''' with the same key and area.
    ''' </summary>
    Default Public ReadOnly Property EsVisible(ByVal Clave As String, ByVal aCom As cComunArea) As Boolean
        Get
            EsVisible = Value1XClave(Clave, aCom)
        End Get
    End Property

    ''' <summary>
    ''' Builds a Boolean item that cannot be changed per DNI, with Value2 empty, and stores it under
    ''' its normalized key. Any earlier item with that key is replaced, so the last registration
    ''' wins.
    ''' </summary>
    Protected Overridable Sub pAddVal(ByVal aClave As String, ByVal aValue As Boolean, Optional ByVal aDNI As String = "", Optional ByVal aDescripcion As String = "")
        Dim mItem As New cItemConfWeb
        mItem.ModificableXDni = False
        mItem.Tipo = cItemConfWeb.eTipo.Booleano
        ' Normalizing means a key such as " pagina_inicio " is stored as PAGINA_INICIO; the
        ' Collection's own key matching is also case-insensitive.
        mItem.Clave = aClave.Trim.ToUpper
        mItem.Value = aValue
        mItem.Value2 = String.Empty
        mItem.XDNI = aDNI
        mItem.Descripcion = aDescripcion
        ' Collection.Add throws on a duplicate key, so an existing item is removed first; the
        ' replacement then moves to the end of the iteration order.
        If pItems.Contains(mItem.Clave) Then pItems.Remove(mItem.Clave)
        pItems.Add(mItem, mItem.Clave)
    End Sub

    ''' <summary>
    ''' Overrides defaults from application settings. Each registered key is looked up as sysvl:KEY,
    ''' so settings for unregistered keys are ignored, and when aAppSettings is Nothing nothing
    ''' changes.
    ''' </summary>
    Public Overrides Sub Cargar_configuracion_WebCongif(ByVal aAppSettings As System.Collections.Specialized.NameValueCollection)
        If aAppSettings IsNot Nothing Then
            Dim mResult As String = String.Empty
            ' Inside the loop only item properties change, never the Collection itself, so the For
            ' Each over pItems is not disturbed.
            For Each mItem As cItemConfWeb In pItems
                ' NameValueCollection.Get returns Nothing for an absent key; only values that
                ' cUtilCadena.IsNull does not flag replace the current value.
                mResult = aAppSettings.Get("sysvl:" + mItem.Clave)
                If Not cUtilCadena.IsNull(mResult) Then
                    ' Str2Bool reads the text, with False passed as its default argument, and the
                    ' result replaces the registered default outright.
                    mItem.Value = cUtilCadena.Str2Bool(mResult, False)
                    ' An overridden item ends with an empty XDNI, the same as every default
                    ' created by pAddVal.
                    mItem.XDNI = String.Empty
                End If
            Next
        End If
    End Sub

End Class
