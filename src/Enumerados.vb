''' <summary>
''' Declares the enumerations the program uses for modification state, agenda modes, icon kinds,
''' form field types and categories, opening modes, roles, selection and insertion modes, popup
''' modes, activity states and agenda catalog entries. A member with no explicit value takes the
''' previous value plus one, or 0 if it comes first, so SinCambios through Eliminado below are 0 to
''' 3.
''' </summary>
Public Enum eEstadoModificacion
    SinCambios
    Modificado
    Nuevo
    Eliminado
End Enum

''' <summary>
''' Participante is 0, so a field of this type that is never set reads as Participante, even though
''' Mensaje, which is 1, is listed first.
''' </summary>
Public Enum eModoAgenda
    Mensaje = 1
    Participante = 0
    TomaDecisiones = 2
End Enum

''' <summary>
''' Values are listed out of numeric order and skip numbers, so code must compare by member and
''' never by position.
''' </summary>
Public Enum EnumTipoIcono
    ICONO_UNKNOW = 0
    ICONO_CARPETA_PUBLIC = 4
    ICONO_CARPETA_PRIV = 23
    ICONO_ATRIBUTO_ON_PUBLIC = 6
    ICONO_ATRIBUTO_OFF_PUBLIC = 7
    ICONO_ATRIBUTO_REFRESH_PUBLIC = 5
    ICONO_FECHA_PENDIENTE = 10
    ICONO_PROYECTO = 11
    ICONO_RRHH = 12
    ICONO_OPORTUNIDADES = 13
    ICONO_OPORTUNIDADES_OK = 14
    ICONO_OPORTUNIDADES_MAL = 15
    ICONO_OPORTUNIDADES_APLAZADAS = 16
    ICONO_PROYECTO_RECIENTES = 17
    ICONO_PROYECTO_FAV = 20
    ICONO_PROYECTO_NORMAL = 18
    ICONO_PROYECTO_CLIENTE = 19
    ICONO_ATRIBUTO_ON_PRIV = 24
    ICONO_ATRIBUTO_OFF_PRIV = 25
    ICONO_ATRIBUTO_REFRESH_PRIV = 26
    ICONO_ATRIBUTO_EXPAND_PRIV = 27
    ICONO_ATRIBUTO_EXPAND_PUBLIC = 28
    ICONO_ATRIBUTO_PANEL_CONTROL = 29
End Enum

''' <summary>
''' Combo kinds use negative values and the selector and form kinds sit in 101 to 106, so an unset
''' field is 0, SinAsingnar. DiagramaProceso is 28 even though it is listed last.
''' </summary>
Public Enum eTipoCampoformulario
    SinAsingnar = 0
    ComboImagen = -2
    CampoAvanzado = -3
    Combo = -1
    Texto = 1
    NumericoEntero = 2
    NumericoDecimal = 3
    Fecha = 4
    FechaHora = 5
    FechaHoraSegundos = 6
    Hora = 7
    SiNo = 11
    TextoLargo = 14
    Nif = 15
    Imagen = 16
    eMail = 17
    Web = 18
    Comision = 19
    CifNif = 20
    CodigoCuentaCliente = 21
    CodigoCuentaClienteCorto = 22
    TextoHTML = 23
    Lista = 25
    EditorCodigo = 26
    Diagrama = 27
    SelectorEmpleados = 101
    SelectorClientes = 102
    SelectorObjetivos = 103
    SelectorContactos = 104
    SelectorArchivos = 105
    Formulario = 106
    DiagramaProceso = 28
End Enum

Public Enum eTipoCategoriaCampoFormulario
    SinAsingnar = 0
    NormalPlan = 1
    SelectoresYCampoform = 2
    ComboPadre = 3
    ComboHijo = 4
    CampoAvanzado = 5
End Enum

''' <summary>
''' Diseno has the same value 0 as Lectura, so the two compare equal and cannot be told apart at run
''' time.
''' </summary>
Public Enum eModoApertura
    Lectura = 0
    Escritura = 1
    Diseno = 0
End Enum

Public Enum eTipoRolDinamico
    ROL_SINASIGNAR = 0
    ROL_CREADOR = 1
    ROL_RESP_PROYECTO = 2
    ROL_RESP_TEC_PRODUCTO = 3
    ROL_RESP_COM_PRODUCTO = 4
    ROL_JEFE_AREA = 5
    ROL_RESPONSABLE_COMERCIAL = 6
    ROL_RESP_PREVENTA_PRODUCTO = 7
    ROL_RESP_DOCUMENTAL = 8
    ROL_RESP_FAMILIA_PRODUCTO = 9
End Enum

''' <summary>
''' SeleccionMultiple is 9, not 2, so tests must use the member rather than assume a sequence.
''' </summary>
Public Enum eCampoFormularioModoSeleccion
    NoSeleccionable = 0
    SeleccionUnica = 1
    SeleccionMultiple = 9
End Enum

Public Enum eCampoFormularioModoInsercionNuevosRegistros
    InsertarAlGrabar = 0
    InsertarAlAniadir = 1
End Enum

Public Enum eTipoOrigenArchivo
    Agenda = 0
End Enum

Public Enum eCampoFormularioModoFormularioemergente
    SinFormularioEmergente
    Modal
    Acordeon
    HtmlAsincrono
    ModalEnIframe
End Enum

''' <summary>
''' Unvalued members count on from SinEstado: Mensaje is 1, Pendiente 2 and Finalizado 3. Proceso
''' jumps to 5, so 4 is unused.
''' </summary>
Public Enum eEstadoActividad
    SinEstado = 0
    Mensaje
    Pendiente
    Finalizado
    Proceso = 5
End Enum

Public Enum eTipoBloque
    Tab
    Bloque
End Enum

''' <summary>
''' Implicit numbering gives TIPO_ROL_ESTATICO 1 through TIPO_ROL_PUESTO 9, while
''' TIPO_ROL_SUBPROCESO is fixed at 99.
''' </summary>
Public Enum eTipoRol
    TIPO_ROL_SINASIGNAR = 0
    TIPO_ROL_ESTATICO
    TIPO_ROL_DINAMICO
    TIPO_ROL_GRUPO
    TIPO_ROL_SELECCIONABLE
    TIPO_ROL_GRUPO_SELECCIONABLE
    TIPO_ROL_AREA
    TIPO_ROL_AREA_SELECCIONABLE
    TIPO_ROL_PARAMETRIZABLE
    TIPO_ROL_PUESTO
    TIPO_ROL_SUBPROCESO = 99
End Enum

''' <summary>
''' SinAsignar is -1, so a default-initialised value of this type is 0, which is Actividad and not
''' SinAsignar.
''' </summary>
Public Enum eCatalogAgenda
    SinAsignar = -1
    Actividad = 0
    Envio = 1
    Reunion = 2
    Llamada = 3
    Visita = 4
    Proceso = 5
    Vacaciones = 100
End Enum
