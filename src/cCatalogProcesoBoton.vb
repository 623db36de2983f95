Imports _Comunes

''' <summary>
''' Holds one process-form button: its text, position, section and the SQL or script snippets that
''' decide its title, tooltip, access, validation and click action. A button is built either by
''' CrearBotonPredefinidoXTipo, which fills fixed defaults for a predefined type, or by LoadxRow,
''' which reads a database row and then lets the predefined template for that type override what the
''' template forbids changing. At display time Obtener_Titulo, Obtener_Tooltip and ComprobarAcceso
''' evaluate their snippets against a cAgenda, either as a JScript calculation or as a substituted
''' SQL query whose first column is the answer. When a button's own snippet or value is empty or
''' negative, most members fall back to pBotonSuperior, so a chain of parent buttons supplies
''' inherited behaviour. On click, ValidarAccion runs the validation calculation, and
''' EvaluarYEjecutaraccion builds and runs the action calculation.
''' </summary>
<Serializable>
Public Class cCatalogProcesoBoton
    Inherits cClaseBaseConCCom

    ''' <summary>
    ''' Values 1 to 27 each have a case in CrearBotonPredefinidoXTipo. FormularioDeConsulta (98) and
    ''' Ultimo (99) count as predefined under EsbotonPredefinido's 1..99 test, but they get no case,
    ''' so their template keeps the class defaults (group 0, order 0, section _Por_Defecto).
    ''' </summary>
    Public Enum eBotonPredefinido
        SinDefinir = 0
        GuardarYSalir = 1
        Guardar = 2
        Eliminar = 3
        Salir = 4
        Responder = 5
        Anterior = 6
        AniadirProxima = 7
        Siguiente = 8
        Proceso = 9
        AgendaDatos = 10
        Fases = 11
        Participantes = 12
        Documentos = 13
        Seguimiento = 14
        Respuestas = 15
        Imprimir = 16
        Refrescar = 17
        Asumir = 18
        Delegar = 19
        AbrirEnNuevaVentana = 20
        AniadirDelegado = 21
        AniadirParticipante = 22
        AniadirNotificado = 23
        MarcaDeSeguimiento = 24
        ResponderYNotificarAInteresados = 25
        ResponderYNotificarATodos = 26
        AniadirDocumento = 27
        FormularioDeConsulta = 98
        Ultimo = 99
    End Enum

    ''' <summary>
    ''' Section 0 means "not set". LoadxRow replaces 0 with the template's section for predefined
    ''' buttons, or with Seccion_Proceso_Controles for other buttons. SeccionParaAgrupar folds the
    ''' Top and the first two Left buttons into Seccion_Proceso_Controles for grouping.
    ''' </summary>
    Public Enum eBotonSeccion
        _Por_Defecto = 0
        'para los botones normales
        Seccion_Proceso_Secciones = 1
        Seccion_Proceso_Controles = 2
        Seccion_Proceso_Bifurcaciones = 4
        'para los botones asociados a un buscador (niveles de árbol buscador)
        Seccion_Proceso_Controles_Top = 5
        Seccion_Proceso_Controles_Left_Proceso = 6
        Seccion_Proceso_Controles_Left_Respuestas = 7
        Seccion_Proceso_Controles_Left_Participantes = 9
        Seccion_Proceso_Controles_Left_Documentos = 10
    End Enum

    ''' <summary>
    ''' Stored as read from the "Tipo" column, so it can hold numbers outside the enum.
    ''' EsbotonPredefinido and the template lookup in LoadxRow depend on it.
    ''' </summary>
    Public IdTipo As eBotonPredefinido = 0
    ''' <summary>
    ''' Snippets that compute the title and tooltip at display time. When empty, the fixed text in
    ''' pTxtTitulo and pTxtTooltip, or the parent button's text, is used instead.
    ''' </summary>
    Protected SQLTitulo As String = String.Empty
    Protected SQLTooltip As String = String.Empty
    ''' <summary>
    ''' Fixed or last computed text. Obtener_Titulo and Obtener_Tooltip overwrite these with each
    ''' non-empty SQL result, so they also act as a cache of the last evaluation.
    ''' </summary>
    Protected pTxtTitulo As String = String.Empty
    Protected pTxtTooltip As String = String.Empty
    ''' <summary>
    ''' Numeric key of the type as text, e.g. Guardar gives "2" and AniadirDocumento gives "27".
    ''' </summary>
    Public ReadOnly Property KeyTipo As String
        Get
            KeyTipo = CInt(IdTipo).ToString
        End Get
    End Property
    ''' <summary>
    ''' Access flag behind Visible. Starts True, and ComprobarAcceso resets it to True before each
    ''' evaluation.
    ''' </summary>
    Protected pAcceso As Boolean = True
    ''' <summary>
    ''' Nothing for an Integer is 0, so a fresh button has order 0 and does not inherit. LoadxRow
    ''' stores -1 when the row gives no order, and that negative value makes Orden defer to the
    ''' parent.
    ''' </summary>
    Protected pOrden As Integer = Nothing
    ''' <summary>
    ''' A negative own order with a parent returns the parent's Orden, recursively up the chain.
    ''' With no parent, the negative value itself is returned, e.g. -1.
    ''' </summary>
    Public ReadOnly Property Orden As Integer
        Get
            If pOrden < 0 AndAlso pBotonSuperior IsNot Nothing Then
                Orden = pBotonSuperior.Orden
            Else
                Orden = pOrden
            End If
        End Get
    End Property
    Protected pGrupo As Integer = Nothing
    ''' <summary>
    ''' Same inheritance rule as Orden: a negative pGrupo takes the parent's Grupo, otherwise the
    ''' own value is returned, even when it is 0.
    ''' </summary>
    Public ReadOnly Property Grupo As Integer
        Get
            If pGrupo < 0 AndAlso pBotonSuperior IsNot Nothing Then
                Grupo = pBotonSuperior.Grupo
            Else
                Grupo = pGrupo
            End If
        End Get
    End Property

    Protected pSeccion As eBotonSeccion = eBotonSeccion._Por_Defecto
    ''' <summary>
    ''' Only a negative stored section, which can come solely from a negative "Seccion" value in the
    ''' row, defers to the parent. A section of 0 is returned as is.
    ''' </summary>
    Public ReadOnly Property Seccion As eBotonSeccion
        Get
            If pSeccion < 0 AndAlso pBotonSuperior IsNot Nothing Then
                Seccion = pBotonSuperior.Seccion
            Else
                Seccion = pSeccion
            End If
        End Get
    End Property
    ''' <summary>
    ''' Collapses the toolbar-style sections for grouping. Top (5), Left_Proceso (6) and
    ''' Left_Respuestas (7) all give Seccion_Proceso_Controles (2). Left_Participantes (9),
    ''' Left_Documentos (10) and every other section pass through unchanged.
    ''' </summary>
    Public ReadOnly Property SeccionParaAgrupar As eBotonSeccion
        Get
            Select Case Me.Seccion
                Case eBotonSeccion.Seccion_Proceso_Controles_Top, eBotonSeccion.Seccion_Proceso_Controles_Left_Proceso, eBotonSeccion.Seccion_Proceso_Controles_Left_Respuestas
                    SeccionParaAgrupar = eBotonSeccion.Seccion_Proceso_Controles
                Case Else
                    SeccionParaAgrupar = Me.Seccion
            End Select
        End Get
    End Property
    ''' <summary>
    ''' True for any IdTipo from 1 to 99, including numbers with no enum member. For such a number,
    ''' e.g. 50, the template lookup finds no case and returns only defaults.
    ''' </summary>
    Public ReadOnly Property EsbotonPredefinido As Boolean
        Get
            Return IdTipo > 0 And IdTipo <= 99
        End Get
    End Property
    ''' <summary>
    ''' Template flags read by LoadxRow on the predefined button it builds. A False flag makes the
    ''' template's section, group and order, access SQL, or action, validation and async setting
    ''' replace what the row supplied.
    ''' </summary>
    Public SePuedeReordenar As Boolean = True
    Public SePuedeCambiarDeSeccion As Boolean = False
    Public SePuedeOmitir As Boolean = True
    Public SePuedeReemplazar As Boolean = True
    Public SePuedeAmpliar As Boolean = True
    ''' <summary>
    ''' Reads and writes the same flag that ComprobarAcceso resets at the start of each check.
    ''' </summary>
    Public Property Visible As Boolean
        Get
            Visible = pAcceso
        End Get
        Set(value As Boolean)
            pAcceso = value
        End Set
    End Property
    Public Property Titulo As String
        Get
            Titulo = pTxtTitulo
        End Get
        Set(value As String)
            pTxtTitulo = value
        End Set
    End Property
    Public Property Tooltip As String
        Get
            Tooltip = pTxtTooltip
        End Get
        Set(value As String)
            pTxtTooltip = value
        End Set
    End Property
    ''' <summary>
    ''' Parent button. Orden, Grupo, Seccion, the title and tooltip, access, validation and action
    ''' all fall back to it when this button's own value is negative or empty. The fallbacks
    ''' recurse, so the chain must not loop back on itself.
    ''' </summary>
    Public pBotonSuperior As cCatalogProcesoBoton = Nothing
    ''' <summary>
    ''' SQL or JScript snippets for the click action, the access check and the pre-action
    ''' validation. An empty snippet hands the job to the parent button.
    ''' </summary>
    Public SQLAccion As String = String.Empty
    Public SQLAcceso As String = String.Empty
    Public SQLValid As String = String.Empty
    ''' <summary>
    ''' Confirmation text and alert kind for the click; the kind defaults to Confirm. LoadxRow fills
    ''' only the text, from an optional column.
    ''' </summary>
    Public Msjconfirm As String = String.Empty
    Public MsjconfirmType As cApunteGen.eTiposDeAlert = cApunteGen.eTiposDeAlert.Confirm
    Public cssClass As String = String.Empty
    ''' <summary>
    ''' Process and phase identifiers read from the "CatalogProceso" and "CatalogFase" columns. The
    ''' factory always leaves them empty.
    ''' </summary>
    Protected pIdProceso As String = String.Empty
    Protected pIdFase As String = String.Empty
    ''' <summary>
    ''' Read-only from outside through Asincrono. Set by LoadxRow, and forced back to the template's
    ''' False when the template forbids replacing the action.
    ''' </summary>
    Protected pAsincrono As Boolean = False
    Public ReadOnly Property Asincrono As Boolean
        Get
            Asincrono = pAsincrono
        End Get
    End Property

    'constructores
    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
    End Sub
    ''' <summary>
    ''' Builds a template button for a type. Every case sets the same fields: texts, group, order,
    ''' section and the Se Puede flags. Group 10 orders from 10 up, and group 20 holds Abrir en
    ''' nueva ventana then Salir. A type with no case, such as 0, 98 or 99, keeps all class
    ''' defaults.
    ''' </summary>
    Public Shared Function CrearBotonPredefinidoXTipo(ByVal aCom As cComunArea, ByVal Tipo As eBotonPredefinido) As cCatalogProcesoBoton
        CrearBotonPredefinidoXTipo = New cCatalogProcesoBoton(aCom)
        CrearBotonPredefinidoXTipo.IdTipo = Tipo
        ' Within Seccion_Proceso_Controles, group 10 runs Guardar 10, GuardarYSalir 20, Anterior
        ' 30, Siguiente 40 and so on up to MarcaDeSeguimiento 100. The same order numbers restart
        ' in the other sections, so order is meaningful only within a section and group.
        Select Case Tipo
            Case eBotonPredefinido.Guardar
                'Botón de edición---------------------------------------------------
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Guardar"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Guardar"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 10
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Controles
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = True
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
                CrearBotonPredefinidoXTipo.SePuedeCambiarDeSeccion = True
            Case eBotonPredefinido.GuardarYSalir
                'Botón de edición---------------------------------------------------
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Guardar y salir"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Guardar y salir"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 20
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Controles
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = True
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
                CrearBotonPredefinidoXTipo.SePuedeCambiarDeSeccion = True
            Case eBotonPredefinido.Anterior
                'Botón de edición---------------------------------------------------
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Anterior"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Anterior"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 30
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Controles
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = True
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
                CrearBotonPredefinidoXTipo.SePuedeCambiarDeSeccion = True
            Case eBotonPredefinido.Siguiente
                'Botón de edición---------------------------------------------------
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Siguiente"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Siguiente"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 40
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Controles
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = True
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
                CrearBotonPredefinidoXTipo.SePuedeCambiarDeSeccion = True
            Case eBotonPredefinido.AniadirProxima
                'Botón de edición---------------------------------------------------
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Añadir Próxima"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Añadir Próxima"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 50
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Controles
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = True
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
                CrearBotonPredefinidoXTipo.SePuedeCambiarDeSeccion = True
            Case eBotonPredefinido.Eliminar
                'Botón de edición---------------------------------------------------
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Eliminar"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Eliminar"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 60
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Controles
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = True
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
                CrearBotonPredefinidoXTipo.SePuedeCambiarDeSeccion = True
            ' Unlike the editing buttons above, Refrescar, the Responder variants and Imprimir do
            ' not set SePuedeCambiarDeSeccion, so LoadxRow always pins them to
            ' Seccion_Proceso_Controles.
            Case eBotonPredefinido.Refrescar
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Refrescar"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Refrescar"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 70
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Controles
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = True
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
            Case eBotonPredefinido.Responder
                'Botón Responder ----------------------------------------------------
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Responder"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Responder"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 80
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Controles
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = True
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
            Case eBotonPredefinido.ResponderYNotificarAInteresados
                'Botón Responder ----------------------------------------------------
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Responder"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Responder con aviso solo al creador e interesados "
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 85
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Controles
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = True
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
            Case eBotonPredefinido.ResponderYNotificarATodos
                'Botón Responder ----------------------------------------------------
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Responder a todos"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Responder con aviso a todos los participantes"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 86
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Controles
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = True
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
            Case eBotonPredefinido.Imprimir
                'Botón Imprimir
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Imprimir"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Imprimir"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 90
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Controles
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = True
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
            Case eBotonPredefinido.MarcaDeSeguimiento
                'Botón Marcas de seguimiento-------------------------------------------
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Añadir marca de seguimiento"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Añadir marca de seguimiento"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 100
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Controles
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = True
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
                CrearBotonPredefinidoXTipo.SePuedeCambiarDeSeccion = True
            ' Group 20 puts this and Salir after the group 10 buttons. Salir is also marked not
            ' replaceable, so a loaded row cannot give it its own action.
            Case eBotonPredefinido.AbrirEnNuevaVentana
                'Botón Abrir en Nueva Ventana
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Abrir en nueva ventana"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Abrir en nueva ventana"
                CrearBotonPredefinidoXTipo.pGrupo = 20
                CrearBotonPredefinidoXTipo.pOrden = 10
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Controles
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = True
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = False
            Case eBotonPredefinido.Salir
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Salir"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Salir"
                CrearBotonPredefinidoXTipo.pGrupo = 20
                CrearBotonPredefinidoXTipo.pOrden = 20
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Controles
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = False
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
                'secciones del proceso -----------------------------------------------------
            Case eBotonPredefinido.Proceso
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Proceso"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Proceso"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 10
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Secciones
                CrearBotonPredefinidoXTipo.SePuedeOmitir = False
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = False
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
            Case eBotonPredefinido.AgendaDatos
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Datos"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Datos"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 20
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Secciones
                CrearBotonPredefinidoXTipo.SePuedeOmitir = False
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = False
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
            Case eBotonPredefinido.Fases
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Fases"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Fases"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 30
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Secciones
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = True
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
            Case eBotonPredefinido.Participantes
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Participantes"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Participantes"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 40
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Secciones
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = True
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
            Case eBotonPredefinido.Documentos
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Documentos"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Documentos"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 50
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Secciones
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = True
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
            Case eBotonPredefinido.Seguimiento
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Seguimiento"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Seguimiento"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 60
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Secciones
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = True
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
            Case eBotonPredefinido.Respuestas
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Respuestas"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Ver respuestas"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 70
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Secciones
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = True
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
                'secciones de bifurcaciones-----------------------------------------------------
            Case eBotonPredefinido.Asumir
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Asumir"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Asumir el control"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 10
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Bifurcaciones
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = False
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
                CrearBotonPredefinidoXTipo.SePuedeCambiarDeSeccion = True
            Case eBotonPredefinido.Delegar
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Delegar"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Delegar en otro usuario"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 20
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Bifurcaciones
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = False
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
                CrearBotonPredefinidoXTipo.SePuedeCambiarDeSeccion = True
            Case eBotonPredefinido.AniadirDelegado
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Añadir delegado"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Permitir a otro usuario tener el control"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 30
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Bifurcaciones
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = False
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
                CrearBotonPredefinidoXTipo.SePuedeCambiarDeSeccion = True
            ' Although listed after the bifurcation buttons, these last three default to
            ' Seccion_Proceso_Controles.
            Case eBotonPredefinido.AniadirParticipante
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Nuevo participante"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Añadir como participante"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 40
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Controles
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = False
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
                CrearBotonPredefinidoXTipo.SePuedeCambiarDeSeccion = True
            Case eBotonPredefinido.AniadirNotificado
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Nuevo notificado"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Añadir como notificado"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 50
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Controles
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = False
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
                CrearBotonPredefinidoXTipo.SePuedeCambiarDeSeccion = True
            Case eBotonPredefinido.AniadirDocumento
                CrearBotonPredefinidoXTipo.pTxtTitulo = "¬Añadir documento"
                CrearBotonPredefinidoXTipo.pTxtTooltip = "¬Añadir documento"
                CrearBotonPredefinidoXTipo.pGrupo = 10
                CrearBotonPredefinidoXTipo.pOrden = 60
                CrearBotonPredefinidoXTipo.pSeccion = eBotonSeccion.Seccion_Proceso_Controles
                CrearBotonPredefinidoXTipo.SePuedeOmitir = True
                CrearBotonPredefinidoXTipo.SePuedeReemplazar = False
                CrearBotonPredefinidoXTipo.SePuedeAmpliar = True
                CrearBotonPredefinidoXTipo.SePuedeCambiarDeSeccion = True
        End Select
        ' Runs after the Select for every type, so a template never carries SQL snippets or
        ' process and phase identifiers. LoadxRow relies on this when it copies these values from
        ' the template.
        CrearBotonPredefinidoXTipo.SQLAccion = String.Empty
        CrearBotonPredefinidoXTipo.SQLAcceso = String.Empty
        CrearBotonPredefinidoXTipo.SQLValid = String.Empty
        CrearBotonPredefinidoXTipo.pIdProceso = String.Empty
        CrearBotonPredefinidoXTipo.pIdFase = String.Empty
    End Function

#Region " agregando controles a un contenedor "

    ''' <summary>
    ''' Fills the button from the current row of a cSelect_ and returns True. If any read fails, the
    ''' error goes to TrataError and the function ends without a Return, which yields False.
    ''' Optional columns use the SiExiste readers with fallbacks: section 0, async taken from the
    ''' CONFIG_FORM_BOTONES_ASINCRONOS setting, and empty text.
    ''' </summary>
    Public Function LoadxRow(sel As _Comunes.cSelect_) As Boolean
        Try

            IdTipo = sel.CampoNum("Tipo")
            SQLTitulo = sel.Campo("SQLTitulo").ToString
            SQLTooltip = sel.Campo("SQLTooltip").ToString
            pSeccion = sel.CampoNumSiExiste("Seccion", 0) 'eBotonSeccion Controles, bifurcaciones, secciones 
            ' A missing order or group becomes -1, which makes Orden and Grupo inherit from
            ' pBotonSuperior when one is set.
            pOrden = sel.CampoNum("Orden", -1)
            pGrupo = sel.CampoNum("grupo", -1)
            pIdProceso = sel.Campo("CatalogProceso").ToString
            pIdFase = sel.Campo("CatalogFase").ToString
            SQLAccion = sel.Campo("SQLAccion").ToString
            SQLAcceso = sel.Campo("SQLAcceso").ToString
            SQLValid = sel.CampoSiExiste("SQLValid").ToString
            pAsincrono = sel.CampoBoolSiExiste("Asincrono", MiCom.Habilitado("CONFIG_FORM_BOTONES_ASINCRONOS"))
            Msjconfirm = sel.CampoSiExiste("Msjconfirm").ToString
            ' For predefined types, a template from the factory decides which row values survive.
            ' Example: a row of type Proceso with Seccion 4 ends in section 1, because the
            ' template forbids moving it. A Guardar row with Seccion 4 keeps 4, and with Seccion 0
            ' gets 2.
            If EsbotonPredefinido Then
                Dim p = CrearBotonPredefinidoXTipo(MiCom, IdTipo)
                If Not p.SePuedeCambiarDeSeccion Then
                    pSeccion = p.pSeccion
                ElseIf pSeccion = 0 Then
                    pSeccion = p.pSeccion
                End If

                ' pGrupo and pOrden are replaced by the template's group and order only when the
                ' template forbids reordering.
                If Not p.SePuedeReordenar Then
                    pGrupo = p.Grupo
                    pOrden = p.Orden
                End If

                ' When the template cannot be omitted, SQLAcceso becomes the template's empty
                ' string. ComprobarAcceso then defers to the parent button or grants access.
                If Not p.SePuedeOmitir Then
                    SQLAcceso = p.SQLAcceso
                End If

                ' A non-replaceable template wipes the row's action and validation snippets, since
                ' templates always have them empty, and turns async off.
                If Not p.SePuedeReemplazar Then
                    SQLAccion = p.SQLAccion
                    SQLValid = p.SQLValid
                    pAsincrono = p.pAsincrono
                End If
            Else
                ' Non-predefined buttons (type 0 or above 99) with no section land in
                ' Seccion_Proceso_Controles.
                If pSeccion = 0 Then pSeccion = eBotonSeccion.Seccion_Proceso_Controles
            End If
            Return True
        Catch ex As Exception
            TrataError(ex, "LoadXRoW")
        End Try
    End Function

#End Region

#Region " Mostrar Titulo y tooltip "
    ''' <summary>
    ''' With no title snippet, the fixed text wins, then the parent's title, then the empty fixed
    ''' text. With a snippet, the JScript path runs the evaluator and returns whatever pTxtTitulo
    ''' holds afterwards. The SQL path stores a non-empty query result in pTxtTitulo. An empty
    ''' result returns the previous text, e.g. "¬Guardar" or a value computed earlier. Errors return
    ''' "".
    ''' </summary>
    Public Function Obtener_Titulo(aAgenda As cAgenda) As String
        Try
            If cUtilCadena.IsNull(SQLTitulo) Then
                If cUtilCadena.IsNotNull(pTxtTitulo) Then
                    Return pTxtTitulo
                ElseIf pBotonSuperior IsNot Nothing Then
                    Return pBotonSuperior.Obtener_Titulo(aAgenda)
                Else
                    Return pTxtTitulo
                End If
            Else
                ' The snippet's text decides the engine through cCalculo.StrScript2TipoCalculo.
                ' Only the JScript kind goes to EvaluaJScript, and every other kind is run as SQL.
                If cCalculo.StrScript2TipoCalculo(SQLTitulo) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                    EvaluaJScript(SQLTitulo, aAgenda)
                    Return pTxtTitulo
                Else
                    Obtener_Titulo = pEvaluarSQL(SQLTitulo, aAgenda)
                    If cUtilCadena.IsNull(Obtener_Titulo) Then
                        Obtener_Titulo = pTxtTitulo
                    Else
                        pTxtTitulo = Obtener_Titulo
                    End If
                    Return pTxtTitulo
                End If
            End If
        Catch ex As Exception
            TrataError(ex, "Obtener_Titulo")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same resolution order as Obtener_Titulo, applied to SQLTooltip and pTxtTooltip. The parent's
    ''' tooltip is used only when both the own snippet and the own text are empty, and errors return
    ''' an empty string.
    ''' </summary>
    Public Function Obtener_Tooltip(aAgenda As cAgenda) As String
        Try
            If cUtilCadena.IsNull(SQLTooltip) Then
                If cUtilCadena.IsNotNull(pTxtTooltip) Then
                    Return pTxtTooltip
                ElseIf pBotonSuperior IsNot Nothing Then
                    Return pBotonSuperior.Obtener_Tooltip(aAgenda)
                Else
                    Return pTxtTooltip
                End If
            Else
                If cCalculo.StrScript2TipoCalculo(SQLTooltip) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                    EvaluaJScript(SQLTooltip, aAgenda)
                    Return pTxtTooltip
                Else
                    Obtener_Tooltip = pEvaluarSQL(SQLTooltip, aAgenda)
                    If cUtilCadena.IsNull(Obtener_Tooltip) Then
                        Obtener_Tooltip = pTxtTooltip
                    Else
                        pTxtTooltip = Obtener_Tooltip
                    End If
                    Return pTxtTooltip
                End If
            End If
        Catch ex As Exception
            TrataError(ex, "Obtener_Tooltip")
            Return String.Empty
        End Try
    End Function

#End Region

#Region " comprobar el acceso "
    ''' <summary>
    ''' An empty access snippet defers to the parent, or grants access when there is none. For SQL,
    ''' only a first-column value of "0" after trimming denies access. An empty result, no rows or
    ''' any other value, e.g. "1" or "N", grants it. For JScript, the evaluator receives this
    ''' button, and the result is pAcceso as it stands afterwards. Errors deny access.
    ''' </summary>
    Public Function ComprobarAcceso(aAgenda As cAgenda) As Boolean
        Try
            pAcceso = True
            If cUtilCadena.IsNull(SQLAcceso) Then
                If pBotonSuperior IsNot Nothing Then
                    Return pBotonSuperior.ComprobarAcceso(aAgenda)
                Else
                    Return pAcceso
                End If
            Else
                If cCalculo.StrScript2TipoCalculo(SQLAcceso) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                    EvaluaJScript(SQLAcceso, aAgenda)
                Else
                    Dim sValor As String = pEvaluarSQL(SQLAcceso, aAgenda)
                    ' pEvaluarSQL turns missing rows and errors into an empty string rather than
                    ' Nothing, so the Trim on the next line has a value to work on.
                    If cUtilCadena.IsNull(sValor) Then pAcceso = True 'No encuentra el valor en la base de datos, es que no ha sido creado, no se le aplica el Resultado
                    If sValor.Trim = "0" Then Return Not pAcceso 'Se deniega el Acceso
                End If
                Return pAcceso
            End If
        Catch ex As Exception
            TrataError(ex, "ComprobarAcceso")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Substitutes agenda and process variables into the snippet without adding quotes, runs it
    ''' against the agenda's database and returns the first column of the first row as text. An
    ''' empty snippet, a missing agenda, no rows or an exception all give an empty string, which
    ''' callers treat as "no value".
    ''' </summary>
    Private Function pEvaluarSQL(aSQL As String, aAgenda As cAgenda) As String
        Dim sRes As String
        Dim S As _Comunes.cSelect_
        Try
            If cUtilCadena.IsNull(aSQL) Then Return String.Empty
            If aAgenda Is Nothing Then Return String.Empty
            ' sustituirVariables
            Dim aProceso As cCatalogProceso = Nothing
            ' An agenda without a process still works: the substitution gets a null catalog
            ' process, and the form argument is always null here.
            If aAgenda.Proceso IsNot Nothing Then aProceso = aAgenda.Proceso.CatalogProceso
            Dim aCatalogFormulario As cCatalogFormulario = Nothing
            sRes = cUtilSustituirVariables.SustituirVariables(aAgenda.MiCom, aSQL, aAgenda, "", aProceso, aCatalogFormulario, cDatoProceso.eModoSqlValue.SinAniadirComillas, True, True, True, 0)
            S = New _Comunes.cSelect_(aAgenda.BaseDatos, sRes)
            If S.EOF Then Return String.Empty
            Return S.Campo(0).ToString
        Catch ex As Exception
            TrataError(ex, "pEvaluarSQL")
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Runs a JScript snippet through the button-specific evaluator, passing this button so the
    ''' script can act on it. The returned result object is not used, so any effect must come
    ''' through the button itself. Empty script or missing agenda does nothing.
    ''' </summary>
    Protected Sub EvaluaJScript(StrScript As String, aAgenda As cAgenda)
        Try
            If cUtilCadena.IsNull(StrScript) Then Exit Sub
            If aAgenda Is Nothing Then Exit Sub
            Dim StrResultado As String = String.Empty
            Dim Calculo = New _Apunte.cCalculoScriptEvaluator_CatalogProcesoBoton_Definicion(aAgenda.MiCom, aAgenda.Proceso, Me)
            Dim ResultadoScript As _Apunte.cCalcResultadoScript_CatalogProcesoBoton_Definicion = Calculo.EvaluaScript(StrScript, StrResultado)
        Catch ex As Exception
            TrataError("EvaluaJScript")
        End Try
    End Sub
#End Region

#Region "Acceso a anteriores proximas fases"
    ''' <summary>
    ''' Returns True when no error message remains after validation. A message set by the validator
    ''' replaces anything already in MensajeError, and the caller gets it back through ByRef. With
    ''' no validation snippet anywhere in the parent chain, calc is Nothing and the incoming message
    ''' decides the result. An exception returns Nothing, which as a Boolean is False.
    ''' </summary>
    Public Function ValidarAccion(aAgenda As cAgenda, aCatalogFormulario As cCatalogFormulario, ByRef MensajeError As String) As Boolean
        Try
            Dim calc As cCalculo_ValidacionDeEtiqueta = EjecutarCalculo_ValidarAccion(aAgenda, aCatalogFormulario, MensajeError)
            If calc IsNot Nothing AndAlso calc.ResultadoValidacion IsNot Nothing Then
                MensajeError = calc.ResultadoValidacion.MensajeValidador
            End If
            Return _Comunes.cUtilCadena.IsNull(MensajeError)
        Catch ex As Exception
            TrataError(ex, String.Empty)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Walks up the parent chain until a button with SQLValid is found, and returns Nothing if none
    ''' has one. The calculation is labelled for the debug trace with this button's trace line for
    ''' the process plus "[ Valid ]".
    ''' </summary>
    Public Function EjecutarCalculo_ValidarAccion(aAgenda As cAgenda, aCatalogFormulario As cCatalogFormulario, ByRef MensajeError As String) As cCalculo_ValidacionDeEtiqueta
        Try
            If cUtilCadena.IsNull(SQLValid) Then
                If pBotonSuperior IsNot Nothing Then
                    Return pBotonSuperior.EjecutarCalculo_ValidarAccion(aAgenda, aCatalogFormulario, MensajeError)
                Else
                    Return Nothing
                End If
            Else
                Dim Calculo As cCalculo_ValidacionDeEtiqueta = New cCalculo_ValidacionDeEtiqueta(MiCom, SQLValid)
                Dim aProceso As cCatalogProceso = Nothing
                If aAgenda.Proceso IsNot Nothing Then aProceso = aAgenda.Proceso.CatalogProceso

                Calculo.ActualizarResultadoCalculo(aAgenda, aProceso, aCatalogFormulario, MensajeError, _Comunes.CDebugItem.eTipoCodigo.Boton_Win, Me(aProceso) & "[ Valid ]")
                Return Calculo
            End If
        Catch ex As Exception
            TrataError(ex, String.Empty)
            Return Nothing
        End Try
    End Function
#End Region

#Region " Ejecutar la accion de click "

    ''' <summary>
    ''' Same parent-chain lookup as validation, applied to SQLAction. It returns the executed
    ''' cCalculo_Botones so the caller can inspect the outcome, or Nothing when no button in the
    ''' chain defines an action or an error occurs.
    ''' </summary>
    Public Function EvaluarYEjecutaraccion(aAgenda As cAgenda, aCatalogFormulario As cCatalogFormulario, ByRef MensajeError As String) As cCalculo_Botones
        Try
            If cUtilCadena.IsNull(SQLAccion) Then
                If pBotonSuperior IsNot Nothing Then
                    Return pBotonSuperior.EvaluarYEjecutaraccion(aAgenda, aCatalogFormulario, MensajeError)
                Else
                    Return Nothing
                End If
            Else
                Dim Calculo As cCalculo_Botones = New cCalculo_Botones(MiCom, SQLAccion)
                Dim aProceso As cCatalogProceso = Nothing
                If aAgenda.Proceso IsNot Nothing Then aProceso = aAgenda.Proceso.CatalogProceso

                ' The debug label is the title passed through MiCom.GetWord followed by " click ".
                ' It uses the Titulo property, i.e. the fixed or last computed text, not a fresh
                ' Obtener_Titulo evaluation.
                Calculo.ActualizarResultadoCalculo(aAgenda, aProceso, aCatalogFormulario, MensajeError, _Comunes.CDebugItem.eTipoCodigo.Boton_Win, MiCom.GetWord(Me.Titulo) + " click ")
                Return Calculo
            End If
        Catch ex As Exception
            TrataError(ex, String.Empty)
            Return Nothing
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Default indexed property that appends one line to the process's trace. For a Guardar button
    ''' it adds "¬Guardar(Tipo=2)" and a line break after aP.TrazaParaDebug. A null process gives an
    ''' empty string.
    ''' </summary>
    Default Public ReadOnly Property [TrazaParaDebug](aP As cCatalogProceso) As String
        Get
            If aP Is Nothing Then Return String.Empty
            TrazaParaDebug = aP.TrazaParaDebug + Me.Titulo + "(Tipo=" & IdTipo & ")" & vbCrLf
        End Get
    End Property

End Class
