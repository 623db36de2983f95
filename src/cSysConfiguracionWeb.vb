Imports _Comunes.cUtilCadena
Imports System.Web.Compilation
Imports System.Web
Imports _Comunes
Imports System.Web.HttpContext
Imports System.Web.HttpServerUtility

''' <summary>
''' Marked Serializable, so every field added here or in the base type must itself be serializable,
''' or serializing an instance fails.
''' </summary>
<Serializable()> _
Public Class cSysConfiguracionWeb
    Inherits cSysBaseConfWeb

   ''' <summary>
   ''' Public Const values are copied into calling assemblies at compile time, so changing a key's
   ''' text here requires rebuilding the assemblies that depend on it. Web.config entries written
   ''' under the old key text are no longer read.
   ''' </summary>
   Public Const GUPO_VISIBILIDADES As String = "VISIBILIDADES"
   ''' <summary>
   ''' The group constants from here to GUPO_DETALLES use the GUPO_ prefix, and those from
   ''' GRUPO_LOGIN on use GRUPO_, so a reference must match the name exactly as declared. In every
   ''' one of them the text is the name without its prefix. For example, GUPO_AGENDA holds "AGENDA".
   ''' </summary>
   Public Const GUPO_ASPECTO_GENERAL As String = "ASPECTO_GENERAL"
   Public Const GUPO_AGENDA As String = "AGENDA"
   Public Const GUPO_PRIMER_VISTAZO As String = "PRIMER_VISTAZO"
   Public Const GUPO_LISTA_ACTIVIDADES As String = "LISTA_ACTIVIDADES"
   Public Const GUPO_CONFIGURACION_WEB As String = "CONFIGURACION_WEB"

   Public Const GUPO_DETALLES As String = "DETALLES"
   
   ''' <summary>
   ''' Group texts carry no prefix. A GUPO_ constant and a GRUPO_ constant with the same suffix
   ''' would therefore hold identical text and could not be told apart by value.
   ''' </summary>
   Public Const GRUPO_LOGIN As String = "LOGIN"
   Public Const GRUPO_CAMPOS As String = "CAMPOS"
   Public Const GRUPO_UTILIDADES As String = "UTILIDADES"

   ''' <summary>
   ''' "DESARROLLO" is only a group text. The option that enables the development tools is the
   ''' separate key CONFIG_DESARROLLO, and _CONFIG_DEV is a third, unrelated key.
   ''' </summary>
   Public Const GRUPO_DESARROLLO As String = "DESARROLLO"

   'Tipo de acceso
   Public Const CONFIG_TIPO_ACCESO As String = "CONFIG_TIPO_ACCESO"
   ''' <summary>
   ''' The web-service variant keeps its own value, in the TipoAutenticacion|DuracionToken layout
   ''' given in its registered description. It is registered off with empty text, and its
   ''' description says the web services cannot authenticate while it is disabled.
   ''' </summary>
   Public Const CONFIG_TIPO_ACCESOWS As String = "CONFIG_TIPO_ACCESOWS"
   ''' <summary>
   ''' Minutes, the unit of the DuracionToken field described for CONFIG_TIPO_ACCESOWS.
   ''' </summary>
   Public Const CONFIG_TIPO_ACCESOWS_MinutesDefValue As Integer = 1

   ''' <summary>
   ''' Registered as a plain Booleano and off. According to its description, turning it on refuses
   ''' any type of access to the application.
   ''' </summary>
   Public Const ASPX_DISABLED As String = "ASPX_DISABLED"
   ''' <summary>
   ''' Its value text may name the authentication procedure. ASPX_DEFAULT_PLAN_ALIAS has no value of
   ''' its own and, according to its description, uses the procedure given here.
   ''' </summary>
   Public Const ASPX_DEFAULT As String = "ASPX_DEFAULT"
   Public Const ASPX_DEFAULT_PLAN_ALIAS As String = "ASPX_DEFAULT_PLAN_ALIAS"
   Public Const ASPX_DEFALIAS As String = "ASPX_DEFALIAS"
   ''' <summary>
   ''' Registered as the value text of ASPX_DEFALIAS. That item starts off, so this text matters
   ''' only once the item is enabled, for example through a "sysvl:ASPX_DEFALIAS" appSettings key.
   ''' </summary>
   Public Const defvalue_ASPX_DEFALIAS As String = "iv-user"
   Public Const ASPX_DEFALIASNVMODE As String = "ASPX_DEFALIASNVMODE"
   Public Const ASPX_DEFUFLDAP As String = "ASPX_DEFUFLDAP"
   Public Const ASPX_DEFDORMELIXLDAP As String = "ASPX_DEFDORMELIXLDAP"
   Public Const ASPX_DEFAULTNEW As String = "ASPX_DEFAULTNEW"
   Public Const ASPX_DEFWINDOWS As String = "ASPX_DEFWINDOWS"
   Public Const ASPX_DEFCERT As String = "ASPX_DEFCERT"
   Public Const ASPX_DEFCERTSENAIN As String = "ASPX_DEFCERTSENAIN"
   ''' <summary>
   ''' ASPX_DEFLDAP, ASPX_DEFLDAP2 and ASPX_DEFLDAP3 take pipe-separated parameters in their value
   ''' text. According to their descriptions, the first uses Dominio|Path|UsersPath. The second adds
   ''' ModoAutenticacion|Reintentos. The third puts a user template containing a [SUSTITUIRUSUARIO]
   ''' marker in the third field. Reintentos is 0 when not given.
   ''' </summary>
   Public Const ASPX_DEFLDAP As String = "ASPX_DEFLDAP"
   Public Const ASPX_DEFLDAP2 As String = "ASPX_DEFLDAP2"
   Public Const ASPX_DEFLDAP3 As String = "ASPX_DEFLDAP3"
   ''' <summary>
   ''' According to its description the value has three pipe fields, Dominio|Path|TipoAutenticacion,
   ''' which is a different layout from the other directory keys.
   ''' </summary>
   Public Const ASPX_DEFLDAP4IRIS As String = "ASPX_DEFLDAP4IRIS"
   ''' <summary>
   ''' According to its description the value names one of the directory methods, a count of
   ''' directories and a base option key. A sequence number is appended to that base key for each
   ''' directory, and each resulting key is expected to hold that directory's configuration.
   ''' </summary>
   Public Const ASPX_DEFLDAP_MULTIPLE As String = "ASPX_DEFLDAP_MULTIPLE"
   ''' <summary>
   ''' Registered off with empty text. According to its description, the value names the validation
   ''' method to use in a contingency.
   ''' </summary>
   Public Const ASPX_CONTINGENCIA As String = "ASPX_CONTINGENCIA"
   Public Const ASPX_DEFNVMODE As String = "ASPX_DEFNVMODE"
   Public Const ASPX_DEFSELVANOLDAP As String = "ASPX_DEFSELVANOLDAP"
   ''' <summary>
   ''' The key text differs from the constant name by an extra L. Overrides are looked up under the
   ''' text.
   ''' </summary>
   Public Const ASPX_DEFCALRETIA As String = "ASPX_DEFLCALRETIA"
   Public Const ASPX_DEFBC As String = "ASPX_DEFBC"
   ''' <summary>
   ''' Unlike the ASPX_DEF* sign-in modes, this Booleano is registered enabled. According to its
   ''' description, it lets the user choose between several databases.
   ''' </summary>
   Public Const ASPX_LUGARACCESOVARIABLE As String = "ASPX_LUGARACCESOVARIABLE"
   Public Const ASPX_DEFSYSPROCESSREE As String = "ASPX_DEFSYSPROCESSREE"
   ''' <summary>
   ''' According to its registered description, this mode needs ASPX_DEFTOKEN enabled as well. Both
   ''' start off, so enabling this one alone does not meet that requirement. The value may name the
   ''' page that issues the token.
   ''' </summary>
   Public Const ASPX_DEFPLANTOKEN As String = "ASPX_DEFPLANTOKEN"
   Public Const ASPX_DEFLINKGOOGLE As String = "ASPX_DEFLINKGOOGLE"
   Public Const ASPX_DEFTOKEN As String = "ASPX_DEFTOKEN"
   ''' <summary>
   ''' Hours, so 48 is two days. The number appears only in the registered description of
   ''' ASPX_DEFTOKEN, whose value text starts empty. That description also says each token can carry
   ''' its own duration.
   ''' </summary>
   Public Const ASPX_DEFTOKEN_Default_Value = 48  'Dos Dias
   Public Const ASPX_DEFCUSTOM As String = "ASPX_DEFCUSTOM"
   Public Const ASPX_KEEPCURRENTSESSION As String = "ASPX_KEEPCURRENTSESSION"
   Public Const ASPX_DEFWSCONTROL As String = "ASPX_DEFWSCONTROL"
   ''' <summary>
   ''' Hours. The number is shown in the registered description of ASPX_DEFWSCONTROL, whose value
   ''' text starts empty.
   ''' </summary>
   Public Const ASPX_DEFWSCONTROL_Default_Value As Integer = 16
   Public Const ASPX_DEFANAVWIN As String = "ASPX_DEFANAVWIN"
   Public Const ASPX_DEFANAVWIN_S As String = "ASPX_DEFANAVWIN_S"
   Public Const ASPX_REGISTRO_ACCESO As String = "ASPX_REGISTRO_ACCESO"
   ''' <summary>
   ''' A value text declared for ASPX_REGISTRO_ACCESO, which is registered as a Valor item with
   ''' empty default text.
   ''' </summary>
   Public Const ASPX_REGISTRO_ACCESO_ParaTLE As String = "BBVATLE"
   Public Const ASPX_DEFAUTOALTA As String = "ASPX_DEFAUTOALTA"
   Public Const ASPX_DEFAUTOALTA_Default_Value = "PLAN_PC_NuevoUsuario"
   Public Const ASPX_DEFAUTOACT As String = "ASPX_DEFAUTOACT"
   Public Const ASPX_DEFAUTOACT_Default_Value = "PLAN_PC_ActualizaUsuario"
   Public Const ASPX_DEFISBAN_BANKSPHERE As String = "ASPX_DEFISBAN_BANKSPHERE"

   Public Const ASPX_RESTABLECERPASSWORD As String = "ASPX_RESTABLECERPASSWORD"
   ''' <summary>
   ''' Registered as the default value text of ASPX_RESTABLECERPASSWORD, so this procedure name
   ''' stays in Value2 unless a "sysvm:" key replaces it. The constant has no As clause, so its type
   ''' is String, taken from the literal.
   ''' </summary>
   Public Const ASPX_RESTABLECERPASSWORD_DefValue = "PLAN_PC_REESTABLECERPASSWORD"
   ''' <summary>
   ''' Registered off. According to its description, the check runs after the password is validated,
   ''' and a user marked for a change is sent to the change-password page.
   ''' </summary>
   Public Const ASPX_FORZARCAMBIOPASSWORD As String = "ASPX_FORZARCAMBIOPASSWORD"

   Public Const ASPX_BLOQUEARPASSWORD As String = "ASPX_BLOQUEARPASSWORD"

   Public Const ASPX_CAPTCHA As String = "ASPX_CAPTCHA"

   Public Const CONFIG_AUTO_URL As String = "CONFIG_AUTO_URL"
   ''' <summary>
   ''' CONFIG_CSS is the only item registered with the Css type; every other item is Booleano, Valor
   ''' or BooleanoYValor. Its default text is "default.css" and it starts enabled.
   ''' </summary>
   Public Const CONFIG_CSS As String = "CONFIG_CSS"
   ''' <summary>
   ''' Registered as editable per user and enabled, with empty text. Its description says users may
   ''' change this part.
   ''' </summary>
   Public Const CONFIG_CSS_THEME As String = "CONFIG_CSS_THEME"
   ''' <summary>
   ''' CONFIG_LOGO and CONFIG_LOGO_PAGLOGIN are registered with the same default image path.
   ''' Replacing the default of one leaves the other pointing at the old image.
   ''' </summary>
   Public Const CONFIG_LOGO As String = "CONFIG_LOGO"
   ''' <summary>
   ''' Registered as an off Valor item with empty text. According to its description, it is the
   ''' image used as the menu button on small screens.
   ''' </summary>
   Public Const CONFIG_LOGO_MINI As String = "CONFIG_LOGO_MINI"
   Public Const CONFIG_LOGO_PAGLOGIN As String = "CONFIG_LOGO_PAGLOGIN"
   ''' <summary>
   ''' The default text is "./ElPlanWeb.ico", a path relative to the site, and the item is
   ''' registered enabled.
   ''' </summary>
   Public Const CONFIG_FAVICON As String = "CONFIG_FAVICON"
   ''' <summary>
   ''' Registered off with empty text, so the right-hand header logo has no image until an override
   ''' supplies one.
   ''' </summary>
   Public Const CONFIG_LOGO2 As String = "CONFIG_LOGO2"

   Public Const CONFIG_TOOLTIP_STYLE As String = "CONFIG_TOOLTIP_STYLE"
   ''' <summary>
   ''' The registered value text of CONFIG_TOOLTIP_STYLE is empty. Its description lists default and
   ''' classic and says default applies when nothing is set.
   ''' </summary>
   Public Const CONFIG_TOOLTIP_STYLE_DefValue = "default"

   Public Const CONFIG_ALERT_STYLE As String = "CONFIG_ALERT_STYLE"
   ''' <summary>
   ''' Same pattern as the tooltip style: the registered text is empty, and its description lists
   ''' default and classic as the values.
   ''' </summary>
   Public Const CONFIG_ALERT_STYLE_DefValue = "default"

   Public Const CONFIG_NOMBRE_DE_APLICACION As String = "CONFIG_NOMBRE_DE_APLICACION"
   ''' <summary>
   ''' No As clause, so the type is String, taken from the literal. It is the registered value of
   ''' CONFIG_NOMBRE_DE_APLICACION, which starts enabled.
   ''' </summary>
   Public Const CONFIG_NOMBRE_DE_APLICACION_defvalue = "Plan"
   ''' <summary>
   ''' Registered as editable per user and enabled. Its description starts with ¬, the prefix that
   ''' CONFIG_IDIOMA_ANIADIR_NUEVAS describes.
   ''' </summary>
   Public Const CONFIG_MOSTRAR_TEXTO_ICONOS As String = "CONFIG_MOSTRAR_TEXTO_ICONOS"
   
   Public Const CONFIG_PAGINA_DE_INICIO As String = "CONFIG_PAGINA_DE_INICIO"
   ''' <summary>
   ''' A relative URL beginning with "./". It is the registered value of CONFIG_PAGINA_DE_INICIO.
   ''' The description of CONFIG_AGENDA_VOLVER_AL_CERRAR says its Inicio mode goes to this page.
   ''' </summary>
   Public Const CONFIG_PAGINA_DE_INICIO_DefValue = "./WFInicioform.aspx"
   ''' <summary>
   ''' Registered off with empty text. According to its description, it is the page the application
   ''' redirects to on finishing.
   ''' </summary>
   Public Const CONFIG_PAGINA_DE_FIN As String = "CONFIG_PAGINA_DE_FIN"

   Public Const CONFIG_CABECERATAB_DIVIDIR As String = "CONFIG_CABECERATAB_DIVIDIR"
   ''' <summary>
   ''' Stored as "10" through ToString. According to the item's description, the header splits into
   ''' several lines once the number of tabs exceeds this value, so 11 tabs split and 10 do not. The
   ''' item starts off.
   ''' </summary>
   Public Const CONFIG_CABECERATAB_DIVIDIR_DEFVALUE As Integer = 10
   Public Const CONFIG_CABECERATAB_AYUDA As String = "CONFIG_CABECERATAB_AYUDA"
   ''' <summary>
   ''' Registered enabled with empty text. According to its description, the connected user's name
   ''' is shown by default, a second value replaces it, and disabling the item hides it.
   ''' </summary>
   Public Const CONFIG_CABECERATAB_NOMBREUSUARIO As String = "CONFIG_CABECERATAB_NOMBREUSUARIO"
   Public Const CONFIG_CABECERATAB_TITULOAPLIC As String = "CONFIG_CABECERATAB_TITULOAPLIC"
   Public Const CONFIG_CABECERATAB_TITULOCONT As String = "CONFIG_CABECERATAB_TITULOCONT"
   Public Const CONFIG_CABECERATAB_LOGOUT As String = "CONFIG_CABECERATAB_LOGOUT"
   ''' <summary>
   ''' The default text is "default". Its description names a classic style and a reduced style as
   ''' alternatives.
   ''' </summary>
   Public Const CONFIG_CABECERATAB_ESTILO As String = "CONFIG_CABECERATAB_ESTILO"
   ''' <summary>
   ''' Off by default. According to its description, it shows a pop-up window with the account
   ''' information.
   ''' </summary>
   Public Const CONFIG_CABECERATAB_ACCOUNTINFO As String = "CONFIG_CABECERATAB_ACCOUNTINFO"
   
   ''' <summary>
   ''' Parsed by cConfiguracionConversionPlan2Web, whose fields are read in the order
   ''' height|width|font.
   ''' </summary>
   Public Const CONFIG_SIZECONVERSION_PLAN2WEB As String = "CONFIG_SIZECONVERSION_PLAN2WEB"
   ''' <summary>
   ''' Its default, CONFIG_SIZECONVERSION_ESTIMARTEXTO_DefValue, is declared in the defaults region
   ''' further down, not next to this key.
   ''' </summary>
   Public Const CONFIG_SIZECONVERSION_ESTIMARTEXTO As String = "CONFIG_SIZECONVERSION_ESTIMARTEXTO"
   Public Const CONFIG_SIZECONVERSION_ANCHOBOTON As String = "CONFIG_SIZECONVERSION_ANCHOBOTON"
   ''' <summary>
   ''' Stored as "20" through ToString. The same number is also written into the item's description.
   ''' </summary>
   Public Const CONFIG_SIZECONVERSION_ANCHOBOTON_DefValue As Integer = 20

   ''' <summary>
   ''' Both icon-folder defaults are relative paths with no trailing slash: "./images/default" and
   ''' "./iconos".
   ''' </summary>
   Public Const CONFIG_RUTA_ICONOS_WEB As String = "CONFIG_RUTA_ICONOS_WEB"
   Public Const CONFIG_RUTA_ICONOS_PREDEFINIDOS_PLAN As String = "CONFIG_RUTA_ICONOS_PREDEFINIDOS_PLAN"

   ''' <summary>
   ''' Both extension defaults are ".png", with the leading dot included in the text.
   ''' </summary>
   Public Const CONFIG_EXTENSION_ICONOS_WEB As String = "CONFIG_EXTENSION_ICONOS_WEB"
   Public Const CONFIG_EXTENSION_ICONOS_PREDEFINIDOS_PLAN As String = "CONFIG_EXTENSION_ICONOS_PREDEFINIDOS_PLAN"

   Public Const CONFIG_DEBUG As String = "CONFIG_DEBUG"
   ''' <summary>
   ''' Registered off. According to its description, enabling it removes locking from every database
   ''' query.
   ''' </summary>
   Public Const CONFIG_ISOLATION_LEVEL_NOLOCK As String = "CONFIG_ISOLATION_LEVEL_NOLOCK"
   

   ''' <summary>
   ''' Stored as "500". According to the CONFIG_DEBUG description, this is how many queries the
   ''' debug buffer holds, and older entries are removed beyond it.
   ''' </summary>
   Public Const CONFIG_DEBUG_DefValue As Integer = 500
   Public Const CONFIG_TIMESTAMP_CATALOGOS As String = "CONFIG_TIMESTAMP_CATALOGOS"
   ''' <summary>
   ''' Minutes. Stored as "30" and repeated in the description text. It lies inside the declared
   ''' minimum and maximum.
   ''' </summary>
   Public Const CONFIG_TIMESTAMP_CATALOGOS_DefValue As Integer = 30
   ''' <summary>
   ''' A lower bound of 0 minutes. Like the maximum, it is declared here but not applied by this
   ''' class.
   ''' </summary>
   Public Const CONFIG_TIMESTAMP_CATALOGOS_MinValue As Integer = 0
   ''' <summary>
   ''' The bounds are in minutes, and 1440 = 24 × 60, one day. The default of 30 lies inside the
   ''' range. This class only declares the bounds and does not apply them.
   ''' </summary>
   Public Const CONFIG_TIMESTAMP_CATALOGOS_MaxValue As Integer = 1440

   ''' <summary>
   ''' Enabled by default. Its description warns that a button whose result is a file download or a
   ''' spreadsheet export must opt out in its label properties, or the waiting screen stays on.
   ''' </summary>
   Public Const CONFIG_LABEL_WAIT As String = "CONFIG_LABEL_WAIT"

   Public Const CONFIG_DESARROLLO As String = "CONFIG_DESARROLLO"
   ''' <summary>
   ''' Two value texts declared for CONFIG_DESARROLLO, "config" and "default". The item is
   ''' registered off with empty text, so neither takes effect without an override.
   ''' </summary>
   Public Const CONFIG_DESARROLLO_HabilitarXOpcionDeConfiguracion As String = "config"
   Public Const CONFIG_DESARROLLO_HAbilitarConLugarAccesoVariable As String = "default"
   
   ''' <summary>
   ''' Registered off with empty text. According to its description, it enables responsive forms.
   ''' </summary>
   Public Const CONFIG_RESPONSIVE As String = "CONFIG_RESPONSIVE"

   Public Const CONFIG_AUDITORIA As String = "CONFIG_AUDITORIA"
   ''' <summary>
   ''' Days. 366 covers a whole year, including a leap year. The number is also written into the
   ''' CONFIG_AUDITORIA description.
   ''' </summary>
   Public Const CONFIG_AUDITORIA_DefValue As Integer = 366
   ''' <summary>
   ''' Registered off. According to its description, the user's last-activity date is refreshed
   ''' while the user is active, with the latency in minutes taken from the value.
   ''' </summary>
   Public Const CONFIG_AUDITORIA_FECHA_ULTIMA_ACTIVIDAD As String = "CONFIG_AUDITORIA_FECHA_ULTIMA_ACTIVIDAD"
   ''' <summary>
   ''' Declared as a Double but registered as the text value, so implicit conversion stores "2". A
   ''' fractional value would be written with the current culture's decimal separator: 2.5 under a
   ''' Spanish culture becomes "2,5".
   ''' </summary>
   Public Const CONFIG_AUDITORIA_FECHA_ULTIMA_ACTIVIDAD_defvalue As Double = 2

   ''' <summary>
   ''' The values come from MododDeIncorporarAgenda ("never", "ask", "always"). The description
   ''' writes Ask with a capital letter, but the registered default is the lower-case "ask".
   ''' </summary>
   Public Const CONFIG_AGENDA_INCORPORAR_A_AGENDA As String = "CONFIG_AGENDA_INCORPORAR_A_AGENDA"
   Public Const CONFIG_AGENDA_GUARDAR_ARCHIVOS_AL_INCORPORAR As String = "CONFIG_AGENDA_GUARDAR_ARCHIVOS_AL_INCORPORAR"
   Public Const CONFIG_AGENDA_GUARDAR_PARTICIPANTES_AL_INCORPORAR As String = "CONFIG_AGENDA_GUARDAR_PARTICIPANTES_AL_INCORPORAR"
   Public Const CONFIG_AGENDA_GUARDAR_RESPUESTAS_AL_INCORPORAR As String = "CONFIG_AGENDA_GUARDAR_RESPUESTAS_AL_INCORPORAR"
   ''' <summary>
   ''' Registered off with the text "plan". Str2eMododoDePresentacionAgenda maps "plan", unknown
   ''' text and empty text all to Plan, so the default and an unreadable override are treated alike.
   ''' </summary>
   Public Const CONFIG_AGENDA_MODO_PRESENTACION As String = "CONFIG_AGENDA_MODO_PRESENTACION"

   ''' <summary>
   ''' The registered default is "anterior". Its description says it applies only while
   ''' CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA is False.
   ''' </summary>
   Public Const CONFIG_AGENDA_VOLVER_AL_CERRAR As String = "CONFIG_AGENDA_VOLVER_AL_CERRAR"
   ''' <summary>
   ''' Off by default. According to its description, the answers window opens automatically when
   ''' there are unread answers.
   ''' </summary>
   Public Const CONFIG_AGENDA_VER_RESPUESTAS_POR_DEFECTO As String = "CONFIG_AGENDA_VER_RESPUESTAS_POR_DEFECTO"

   ''' <summary>
   ''' Read by PosicionSecciones.PosicionConfig, which passes top as the fallback and maps the
   ''' stored text with Str2ePosicionSecciones.
   ''' </summary>
   Public Const CONFIG_PROCESO_SECCIONES_POSICION As String = "CONFIG_PROCESO_SECCIONES_POSICION"
   ''' <summary>
   ''' Alias of PosicionSecciones.top. A Const can only be initialised from other constants, so the
   ''' nested values it points to must remain Const.
   ''' </summary>
   Public Const CONFIG_PROCESO_SECCIONES_POSICION_Defvalue As String = cSysConfiguracionWeb.PosicionSecciones.top
   ''' <summary>
   ''' The key text has the same spelling as the constant name, BIFIRCACIONES, so overrides must use
   ''' that spelling. Its registered default is CONFIG_PROCESO_SECCIONES_POSICION_Defvalue, "top",
   ''' which is also the text of PosicionBifurcaciones.top.
   ''' </summary>
   Public Const CONFIG_PROCESO_BIFIRCACIONES_POSICION As String = "CONFIG_PROCESO_BIFIRCACIONES_POSICION"
   ''' <summary>
   ''' Also registered with "top", through the sections default. Str2ePosicionAcciones maps that
   ''' text to e.top.
   ''' </summary>
   Public Const CONFIG_PROCESO_ACCIONES_POSICION As String = "CONFIG_PROCESO_ACCIONES_POSICION"
   ''' <summary>
   ''' According to its description, this switch must be on for rules to run at all. The versioning,
   ''' editing and per-branch view switches that follow are also registered off.
   ''' </summary>
   Public Const CONFIG_PROCESO_MOTOR_DE_REGLAS As String = "CONFIG_PROCESO_MOTOR_DE_REGLAS"
   Public Const CONFIG_PROCESO_MOTOR_DE_REGLAS_VERSIONADO As String = "CONFIG_PROCESO_MOTOR_DE_REGLAS_VERSIONADO"
   Public Const CONFIG_PROCESO_MOTOR_DE_REGLAS_EDICION As String = "CONFIG_PROCESO_MOTOR_DE_REGLAS_EDICION"
   Public Const CONFIG_PROCESO_MOTOR_DE_REGLAS_VISTABIFURCACION As String = "CONFIG_PROCESO_MOTOR_DE_REGLAS_VISTABIFURCACION"
   Public Const CONFIG_PROCESO_RECORDAR_TAB_AVANCE_FASE As String = "CONFIG_PROCESO_RECORDAR_TAB_AVANCE_FASE"
   ''' <summary>
   ''' Registered enabled with empty text. According to its description, the value must be positive,
   ''' and 0 leaves the answer field unlimited.
   ''' </summary>
   Public Const CONFIG_PROCESO_TAMANIO_RESPUESTA As String = "CONFIG_PROCESO_TAMANIO_RESPUESTA"
   ''' <summary>
   ''' The value may hold a message in which [%nombreusuarioasume%] is replaced by a user name. The
   ''' delegate and add-delegate messages that follow also accept [%nombreusuariodelega%]. All three
   ''' start enabled with empty text.
   ''' </summary>
   Public Const CONFIG_PROCESO_AVISO_ASUMIR As String = "CONFIG_PROCESO_AVISO_ASUMIR"
   Public Const CONFIG_PROCESO_AVISO_DELEGAR As String = "CONFIG_PROCESO_AVISO_DELEGAR"
   Public Const CONFIG_PROCESO_AVISO_ANIADIRDELEGADO As String = "CONFIG_PROCESO_AVISO_ANIADIRDELEGADO"
   ''' <summary>
   ''' Off by default. According to its description, choosing a branch that has a different form
   ''' changes the form shown.
   ''' </summary>
   Public Const CONFIG_PROCESO_BIFURCACION_CAMBIOFORM As String = "CONFIG_PROCESO_BIFURCACION_CAMBIOFORM"


   ''' <summary>
   ''' Registered as editable per user and enabled. Its description says the interval for checking
   ''' messages is the one set in the KeepSessionAlive option.
   ''' </summary>
   Public Const PRIMERVISTAZO_AVISO_NUEVO_SINLEER As String = "PRIMERVISTAZO_AVISO_NUEVO_SINLEER"
   Public Const PRIMERVISTAZO_MOSTRAR_CARPETAS_VACIAS As String = "PRIMERVISTAZO_MOSTRAR_CARPETAS_VACIAS"
   Public Const PRIMERVISTAZO_FILTRO_POR_USUARIO_DEPENDIENTE As String = "PRIMERVISTAZO_FILTRO_POR_USUARIO_DEPENDIENTE"
   Public Const PRIMERVISTAZO_FILTRO_POR_USUARIO_DEPENDIENTE_OCULTARBAJAS As String = "PRIMERVISTAZO_FILTRO_POR_USUARIO_DEPENDIENTE_OCULTARBAJAS"
   ''' <summary>
   ''' Off by default. Its description warns that it does not work on some installations.
   ''' </summary>
   Public Const PRIMERVISTAZO_POPULATEONDEMAND_TREEVIEW As String = "PRIMERVISTAZO_POPULATEONDEMAND_TREEVIEW"
   ''' <summary>
   ''' Seconds. Registered off, and its default comes from PRIMERVISTAZO_CONSULTA_TIMEOUT_defvalue
   ''' through ToString, giving "120".
   ''' </summary>
   Public Const PRIMERVISTAZO_CONSULTA_TIMEOUT As String = "PRIMERVISTAZO_CONSULTA_TIMEOUT"
   ''' <summary>
   ''' The value is in seconds. It is reused as the default for CONFIG_CALCULO_TIMEOUT,
   ''' CONFIG_ACCION_TIMEOUT and CONFIG_CAMPOFORM_TIMEOUT as well as the first-glance query, so
   ''' changing 120 changes all four timeouts.
   ''' </summary>
   Public Const PRIMERVISTAZO_CONSULTA_TIMEOUT_defvalue As Integer = 120

   Public Const CALENDARIO_FORMATO_SEMANA As String = "CALENDARIO_FORMATO_SEMANA"
   ''' <summary>
   ''' According to the item descriptions, the weekly view takes basicWeek or agendaWeek, and the
   ''' day view takes basicDay or agendaDay.
   ''' </summary>
   Public Const CALENDARIO_FORMATO_SEMANA_defvalue = "agendaWeek"
   Public Const CALENDARIO_FORMATO_DIA As String = "CALENDARIO_FORMATO_DIA"
   Public Const CALENDARIO_FORMATO_DIA_defvalue = "agendaDay"

   Public Const ORGANIGRAMA_NIVELES_DESPLEGADOS As String = "ORGANIGRAMA_NIVELES_DESPLEGADOS"
   ''' <summary>
   ''' Stored as "2" and written into the description. According to that description, subfolders
   ''' open down to this level when the org chart first loads.
   ''' </summary>
   Public Const ORGANIGRAMA_NIVELES_DESPLEGADOS_defvalue As Integer = 2
   ''' <summary>
   ''' Enabled by default. According to its description, the chart opens down to the user's own area
   ''' the first time it loads.
   ''' </summary>
   Public Const ORGANIGRAMA_DESPLEGAR_MI_AREA As String = "ORGANIGRAMA_DESPLEGAR_MI_AREA"

   Public Const CONFIG_KEEPSESSIONALIVE As String = "CONFIG_KEEPSESSIONALIVE"
   ''' <summary>
   ''' Seconds, so 300 is five minutes. The Integer is passed into the String value parameter and
   ''' stored as "300", and the same number is appended to the description.
   ''' </summary>
   Public Const CONFIG_KEEPSESSIONALIVE_defvalue As Integer = 300
   'Controla si todos los avisos de actividades sin leer se muestran en ventanas tipo alert
   Public Const CONFIG_AVISOS_SIN_LEER As String = "CONFIG_AVISOS_SIN_LEER"
   Public Const CONFIG_LIMPIAR_SESSION_CONTIMEOUT As String = "CONFIG_LIMPIAR_SESSION_CONTIMEOUT"
   ''' <summary>
   ''' "_tab" is the registered value text for opening processes, both here and in the
   ''' search-results variant that follows.
   ''' </summary>
   Public Const CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA As String = "CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA"
   ''' <summary>
   ''' Off by default. According to its description, forms that are not modal open in a new page
   ''' instead of a tab.
   ''' </summary>
   Public Const CONFIG_ABRIR_FORMULARIO_EN_NUEVA_VENTANA As String = "CONFIG_ABRIR_FORMULARIO_EN_NUEVA_VENTANA"
   Public Const CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA_EN_BUSQUEDAS As String = "CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA_EN_BUSQUEDAS"
   Public Const CONFIG_ABRIR_APLICACION_EN_NUEVA_VENTANA As String = "CONFIG_ABRIR_APLICACION_EN_NUEVA_VENTANA"
   ''' <summary>
   ''' Off by default. It shows a button in the activity list that opens the process in a new
   ''' window.
   ''' </summary>
   Public Const CONFIG_BOTON_LISTAACTIVIDADES_ABRIRPROCESO As String = "CONFIG_BOTON_LISTAACTIVIDADES_ABRIRPROCESO"
   Public Const CONFIG_TITULO_ACTIVIDAD_ES_ASUNTO As String = "CONFIG_TITULO_ACTIVIDAD_ES_ASUNTO"
   Public Const CONFIG_TREEVIEW_SCROLL As String = "CONFIG_TREEVIEW_SCROLL"
   

   ''' <summary>
   ''' Enabled by default. According to its description, transactions should be turned off only when
   ''' interfaces that run during phase advance could be blocked by them.
   ''' </summary>
   Public Const CONFIG_PROCESO_USAR_TRANSACCIONES As String = "CONFIG_PROCESO_USAR_TRANSACCIONES"
   ''' <summary>
   ''' Enabled by default. According to its description, it hides the save and save-and-exit buttons
   ''' when the user does not hold control of the process.
   ''' </summary>
   Public Const CONFIG_PROCESO_GUARDAR_SOLO_CON_CONTROL_PROCESO As String = "CONFIG_PROCESO_GUARDAR_SOLO_CON_CONTROL_PROCESO"

   Public Const CONFIG_VISTA_ARBOLES As String = "CONFIG_VISTA_ARBOLES"
   ''' <summary>
   ''' An alias of cConfigVistaArboles.DesplegarDesdeCabecera, "cabecera". Like the other Const
   ''' aliases, it compiles only while that member stays Const.
   ''' </summary>
   Public Const CONFIG_VISTA_ARBOLES_defvalue As String = cConfigVistaArboles.DesplegarDesdeCabecera
   ''' <summary>
   ''' Enabled by default. It hides the tree once an item is selected.
   ''' </summary>
   Public Const CONFIG_OCULTAR_ARBOL_AL_SELECCIONAR As String = "CONFIG_OCULTAR_ARBOL_AL_SELECCIONAR"
   Public Const CONFIG_INTERFACE_EXCEL2PLAN As String = "CONFIG_INTERFACE_EXCEL2PLAN"
   Public Const CONFIG_LOGBD As String = "CONFIG_LOGBD"
   
   ''' <summary>
   ''' Off by default. The value is pipe-separated, and its file-name part may contain the
   ''' CONFIG_LOG2FILE_PlantillaFecha marker.
   ''' </summary>
   Public Const CONFIG_LOG2FILE As String = "CONFIG_LOG2FILE"

   ''' <summary>
   ''' The marker placed in a log file name. It appears verbatim in CONFIG_LOG2FILE_defvalue and in
   ''' the sample text registered for CONFIG_LOG2FILE.
   ''' </summary>
   Public Const CONFIG_LOG2FILE_PlantillaFecha As String = "[%fecha%]"
   ''' <summary>
   ''' The default file name contains the CONFIG_LOG2FILE_PlantillaFecha marker verbatim. If the
   ''' marker text changes, this default and the sample text registered for CONFIG_LOG2FILE must
   ''' change with it, or they no longer contain the marker.
   ''' </summary>
   Public Const CONFIG_LOG2FILE_defvalue As String = "log[%fecha%].log"

   ''' <summary>
   ''' All three SQL timeouts here are registered off, in seconds, with the same default as the
   ''' first-glance query.
   ''' </summary>
   Public Const CONFIG_CALCULO_TIMEOUT As String = "CONFIG_CALCULO_TIMEOUT"
   Public Const CONFIG_ACCION_TIMEOUT As String = "CONFIG_ACCION_TIMEOUT"
   
   Public Const CONFIG_CAMPOFORM_TIMEOUT As String = "CONFIG_CAMPOFORM_TIMEOUT"
   
   ''' <summary>
   ''' Registered as editable per user and enabled, with "50", the same text as the form-field
   ''' paging default.
   ''' </summary>
   Public Const LISTAACTIVIDADES_PAGINAR_RESULTADOS As String = "LISTAACTIVIDADES_PAGINAR_RESULTADOS"
   ''' <summary>
   ''' Registered as editable per user and off. Its default "500" is the maximum text length, in the
   ''' terms of its description.
   ''' </summary>
   Public Const LISTAACTIVIDADES_TRUNCAR_TEXTOS_LARGOS As String = "LISTAACTIVIDADES_TRUNCAR_TEXTOS_LARGOS"

   ''' <summary>
   ''' The six login text items are registered off with empty text, so none of them appears until an
   ''' override supplies it.
   ''' </summary>
   Public Const LOGIN_TXTTITULO As String = "LOGIN_TXTTITULO"
   Public Const LOGIN_TXTSUBTITULO As String = "LOGIN_TXTSUBTITULO"
   Public Const LOGIN_TXTTEXTOBIENVENIDA As String = "LOGIN_TXTTEXTOBIENVENIDA"
   Public Const LOGIN_TXTPIEDEPAGINA As String = "LOGIN_TXTPIEDEPAGINA"
   Public Const LOGIN_TXTINFO As String = "LOGIN_TXTINFO"
   Public Const LOGIN_TXTCAMBIOPASSWORD As String = "LOGIN_TXTCAMBIOPASSWORD"
   Public Const LOGIN_MAXCHARPASSWORD As String = "LOGIN_MAXCHARPASSWORD"
   ''' <summary>
   ''' Characters. Both login length limits default to 16, and both items are registered off.
   ''' </summary>
   Public Const LOGIN_MAXCHARPASSWORD_defValue As Integer = 16
   Public Const LOGIN_MAXCHARLOGIN As String = "LOGIN_MAXCHARLOGIN"
   Public Const LOGIN_MAXCHARLOGIN_defValue As Integer = 16
   Public Const LOGIN_CARACTERESVALIDOS As String = "LOGIN_CARACTERESVALIDOS"
   ''' <summary>
   ''' The registered value text of LOGIN_CARACTERESVALIDOS is empty and enabled. This set is
   ''' repeated literally in that item's description, so editing it here does not change the
   ''' description. It lists only lower-case letters, including ç and ñ, plus digits and .-_@#.
   ''' </summary>
   Public Const LOGIN_CARACTERESVALIDOS_defValue As String = "1234567890abcçdefghijklmnñopqrstuvwxyz.-_@#"
   ''' <summary>
   ''' Registered as editable per user and off.
   ''' </summary>
   Public Const LOGIN_RECORDARPASSWORD_MOSTRAR As String = "LOGIN_RECORDARPASSWORD_MOSTRAR"
   ''' <summary>
   ''' Minutes. The registered default "43200" is 30 days.
   ''' </summary>
   Public Const LOGIN_RECORDARPASSWORD_MINUTOS As String = "LOGIN_RECORDARPASSWORD_MINUTOS"
   ''' <summary>
   ''' Off by default. According to its description, the password is encrypted when data is sent to
   ''' the server.
   ''' </summary>
   Public Const LOGIN_ENCRIPTARPASSWORD As String = "LOGIN_ENCRIPTARPASSWORD"

   ''' <summary>
   ''' Registered enabled with "BDPLAN". The accepted storage codes are the FileStorage constants.
   ''' </summary>
   Public Const CONFIG_FILE_STORAGE As String = "CONFIG_FILE_STORAGE"
   ''' <summary>
   ''' Hours. "24" by default, registered enabled.
   ''' </summary>
   Public Const CONFIG_FILE_TIME_TMP_FILES As String = "CONFIG_FILE_TIME_TMP_FILES"
   Public Const CONFIG_FILE_QUITARCARACTERES As String = "CONFIG_FILE_QUITARCARACTERES"
   ''' <summary>
   ''' Enabled by default. Its description warns against changing it on existing projects, because
   ''' files already stored could then fail.
   ''' </summary>
   Public Const CONFIG_FILE_MODO_PLAN3 As String = "CONFIG_FILE_MODO_PLAN3"
   ''' <summary>
   ''' Off, with empty text. According to its description it needs an absolute server path ending in
   ''' '\', and without one the site's ./TmpFiles folder is used.
   ''' </summary>
   Public Const CONFIG_FILE_RUTA_TMP_FILES As String = "CONFIG_FILE_RUTA_TMP_FILES"
   Public Const CONFIG_FILE_TAMANIO_MAXIMO As String = "CONFIG_FILE_TAMANIO_MAXIMO"
   ''' <summary>
   ''' Off by default. According to its description, the signing configuration itself is kept in the
   ''' Opciones table, not here.
   ''' </summary>
   Public Const CONFIG_FILE_FIRMAELECTRONICA As String = "CONFIG_FILE_FIRMAELECTRONICA"
   Public Const CONFIG_FILE_FIRMAELEC_SIM As String = "CONFIG_FILE_FIRMAELEC_SIM"
   ''' <summary>
   ''' These two keys are not registered in pCargaInicialConValoresXDefecto, so
   ''' Cargar_configuracion_WebCongif never reads them. According to the
   ''' CONFIG_FILE_FIRMAELECTRONICA description, signing options come from the Opciones table.
   ''' </summary>
   Public Const Opcion_FIRMAELEC_URLApp As String = "FIRMAELEC_URLApp"
   Public Const Opcion_FIRMAELEC_Duracion_Seg As String = "FIRMAELEC_Duracion_seg"
   ''' <summary>
   ''' Seconds, so 60 is one minute.
   ''' </summary>
   Public Const Opcion_FIRMAELEC_Duracion_Seg_defValue As Integer = 60

   Public Const FORMATO_FECHA As String = "FORMATO_FECHA"
   ''' <summary>
   ''' In .NET format strings MM is the month and mm the minutes. dd/MM/yyyy prints a zero-padded
   ''' day and month and a four-digit year.
   ''' </summary>
   Public Const FORMATO_FECHA_DefValue As String = "dd/MM/yyyy"
   Public Const FORMATO_FECHA_YEAR As String = "FORMATO_FECHA_YEAR"
   ''' <summary>
   ''' yyyy prints four digits, and yy would print two. According to the FORMATO_FECHA_YEAR
   ''' description, it applies only while the user's culture is in use.
   ''' </summary>
   Public Const FORMATO_FECHA_YEAR_DefValue As String = "yyyy"
   Public Const FORMATO_HORA As String = "FORMATO_HORA"
   ''' <summary>
   ''' HH is the 24-hour clock, while hh would give the 12-hour clock. For example, 9:05 in the
   ''' evening prints as 21:05.
   ''' </summary>
   Public Const FORMATO_HORA_DefValue As String = "HH:mm"
   Public Const FORMATO_HORASEG As String = "FORMATO_HORASEG"
   ''' <summary>
   ''' Adds seconds to the FORMATO_HORA pattern, so 9:05:07 in the evening prints as 21:05:07.
   ''' </summary>
   Public Const FORMATO_HORASEG_DefValue As String = "HH:mm:ss"
   Public Const FORMATO_NOMBREUSUARIO As String = "FORMATO_NOMBREUSUARIO"

   ''' <summary>
   ''' Both upper-case switches are editable per user and off. According to their descriptions, they
   ''' save every text field, or every long text field, in capitals.
   ''' </summary>
   Public Const FORMATO_TEXTO_MAYUSCULAS As String = "FORMATO_TEXTO_MAYUSCULAS"
   Public Const FORMATO_TEXTOLARGO_MAYUSCULAS As String = "FORMATO_TEXTOLARGO_MAYUSCULAS"
   ''' <summary>
   ''' Editable per user and off. According to its description, the listed characters are removed
   ''' from every text field.
   ''' </summary>
   Public Const FORMATO_TEXTO_CARACTERES_PROHIBIDOS As String = "FORMATO_TEXTO_CARACTERES_PROHIBIDOS"

   Public Const CONFIG_IDIOMA As String = "CONFIG_IDIOMA"
   ''' <summary>
   ''' Editable per user and off. Many descriptions in the loader begin with ¬. According to this
   ''' item's description, texts with that prefix are added to the database automatically while it
   ''' is on.
   ''' </summary>
   Public Const CONFIG_IDIOMA_ANIADIR_NUEVAS As String = "CONFIG_IDIOMA_ANIADIR_NUEVAS"
   Public Const CONFIG_CULTURA As String = "CONFIG_CULTURA"

   ''' <summary>
   ''' The registration of CONFIG_CULTURA uses the country code that follows, not this language
   ''' code.
   ''' </summary>
   Public Const CONFIG_CULTURA_Idioma_DefValue As String = "es"
   ''' <summary>
   ''' Registered as the value text of CONFIG_CULTURA, which starts enabled.
   ''' </summary>
   Public Const CONFIG_CULTURA_Pais_DefValue As String = "ES"

   ''' <summary>
   ''' Off by default. According to its description, a user without a time zone gets the one
   ''' configured here, and otherwise the system's.
   ''' </summary>
   Public Const CONFIG_TIMEZONE As String = "CONFIG_TIMEZONE"

   Public Const CONFIG_SESSIONSTATE_TIMEOUT As String = "CONFIG_SESSIONSTATE_TIMEOUT"
   ''' <summary>
   ''' Minutes. Normal sessions default to 30, while the web-service session that follows defaults
   ''' to 3.
   ''' </summary>
   Public Const CONFIG_SESSIONSTATE_TIMEOUT_defvalue As Integer = 30
   Public Const CONFIG_SESSIONSTATE_TIMEOUTWS As String = "CONFIG_SESSIONSTATE_TIMEOUTWS"
   Public Const CONFIG_SESSIONSTATE_TIMEOUTWS_defvalue As Integer = 3
   ''' <summary>
   ''' Seconds. Registered off with the text "110".
   ''' </summary>
   Public Const CONFIG_HTTPRUNTIME_EXECUTIONTIMEOUT As String = "CONFIG_HTTPRUNTIME_EXECUTIONTIMEOUT"
   ''' <summary>
   ''' The value is in seconds. 110 equals the ASP.NET httpRuntime executionTimeout default.
   ''' </summary>
   Public Const CONFIG_HTTPRUNTIME_EXECUTIONTIMEOUT_defvalue As Integer = 110
   ''' <summary>
   ''' Kilobytes. Its description lists sample sizes and says the upper limit depends on the IIS
   ''' version.
   ''' </summary>
   Public Const CONFIG_HTTPRUNTIME_MAXREQUESTLENGTH As String = "CONFIG_HTTPRUNTIME_MAXREQUESTLENGTH"
   ''' <summary>
   ''' The value is in kilobytes, which is the unit httpRuntime maxRequestLength uses: 10240 KB = 10
   ''' MB.
   ''' </summary>
   Public Const CONFIG_HTTPRUNTIME_MAXREQUESTLENGTH_defvalue As Integer = 10240
   Public Const CONFIG_JQUERY_VERSION As String = "CONFIG_JQUERY_VERSION"
   ''' <summary>
   ''' The front-end library version items are registered with the text "default" rather than these
   ''' numbers. According to their descriptions, an empty or "default" value selects the newest
   ''' version available.
   ''' </summary>
   Public Const CONFIG_JQUERY_VERSION_defValue As Integer = 3
   Public Const CONFIG_BOOTSTRAP_VERSION As String = "CONFIG_BOOTSTRAP_VERSION"
   ''' <summary>
   ''' Registered with "default". Its description gives 3 or 4 as the allowed values and names 3 as
   ''' the default option.
   ''' </summary>
   Public Const CONFIG_BOOTSTRAP_VERSION_defValue As Integer = 3
   Public Const CONFIG_JQUERY_UI_VERSION As String = "CONFIG_JQUERY_UI_VERSION"
   ''' <summary>
   ''' Its description gives 10 or 12 as the allowed values.
   ''' </summary>
   Public Const CONFIG_JQUERY_UI_VERSION_defValue As Integer = 12
   Public Const CONFIG_TIMESTAMP_GC As String = "CONFIG_TIMESTAMP_GC"
   ''' <summary>
   ''' Minutes. The collector item is registered off with "0".
   ''' </summary>
   Public Const CONFIG_TIMESTAMP_GC_defValue As Integer = 0
   ''' <summary>
   ''' Off by default, with the text "POR DEFECTO" as its value.
   ''' </summary>
   Public Const CONFIG_CACHE_TIMEOUT As String = "CONFIG_CACHE_TIMEOUT"
   ''' <summary>
   ''' Off by default. According to its description, it removes any form of caching on the client
   ''' machine.
   ''' </summary>
   Public Const CONFIG_CACHE_NOSTORE As String = "CONFIG_CACHE_NOSTORE"
   Public Const CONFIG_HTTPHEADERS_XUA_COMPATIBLE As String = "CONFIG_HTTPHEADERS_XUA_COMPATIBLE"
   ''' <summary>
   ''' Used as the X-UA-Compatible header value. IE=EDGE asks Internet Explorer for its newest
   ''' document mode.
   ''' </summary>
   Public Const CONFIG_HTTPHEADERS_XUA_COMPATIBLE_defValue As String = "IE=EDGE"

   'Codigo nuevo para transactional_plan
   Public Const CONFIG_BBDD_CLEARPOOL As String = "CONFIG_BBDD_CLEARPOOL"

   Public Const SEGURIDAD_CREDENCIALES As String = "SEGURIDAD_CREDENCIALES"
   ''' <summary>
   ''' Text rather than a number: "15", which according to the item's description is the credential
   ''' lifetime in hours. The item is enabled by default.
   ''' </summary>
   Public Const SEGURIDAD_CREDENCIALES_Default_Value As String = "15"
   ''' <summary>
   ''' A comma-separated list of extensions, enabled with empty text. Its description gives the list
   ''' a meaning that depends on the enabled flag, so the flag and the list have to be read
   ''' together.
   ''' </summary>
   Public Const SEGURIDAD_TIPOS_DE_FICHERO_PROHIBIDOS As String = "SEGURIDAD_TIPOS_DE_FICHERO_PROHIBIDOS"
   ''' <summary>
   ''' Off by default. According to its description, an extra session id becomes valid only after a
   ''' successful sign-in.
   ''' </summary>
   Public Const SEGURIDAD_CUSTOMICSESSIONID As String = "SEGURIDAD_CUSTOMICSESSIONID"
   ''' <summary>
   ''' Off by default. According to its description, WFinfo.aspx then accepts only encoded messages,
   ''' or messages that have a credential.
   ''' </summary>
   Public Const SEGURIDAD_SOLO_MENSAJES_CODIFICADOS As String = "SEGURIDAD_SOLO_MENSAJES_CODIFICADOS"
   ''' <summary>
   ''' Comma-separated characters or strings. According to its description, when enabled the list is
   ''' a blacklist, and when disabled but filled it is a whitelist.
   ''' </summary>
   Public Const SEGURIDAD_CARACTERES_PROHIBIDOS As String = "SEGURIDAD_CARACTERES_PROHIBIDOS"
   ''' <summary>
   ''' Registered enabled with empty text. SEGURIDAD_NOFRAME_defvalue holds the header value.
   ''' </summary>
   Public Const SEGURIDAD_NOFRAME As String = "SEGURIDAD_NOFRAME"
   ''' <summary>
   ''' DENY is the X-Frame-Options value that refuses framing from any origin, including the same
   ''' site.
   ''' </summary>
   Public Const SEGURIDAD_NOFRAME_defvalue As String = "DENY"

   ''' <summary>
   ''' Not registered in pCargaInicialConValoresXDefecto, so no "sysvm:" or "sysvl:" web.config key
   ''' is read for it.
   ''' </summary>
   Public Const SEGURIDAD_TOKEN_URL_ESPECIFICA As String = "SEGURIDAD_TOKEN_URL_ESPECIFICA"
   
   ''' <summary>
   ''' Enabled by default. It remembers the state of the tree views.
   ''' </summary>
   Public Const CONFIG_REPOSITORIO_RECORDAR_ARBOL As String = "CONFIG_REPOSITORIO_RECORDAR_ARBOL"
   Public Const CONFIG_REPOSITORIO_ARBOL_MAXCHAR_LINEA As String = "CONFIG_REPOSITORIO_ARBOL_MAXCHAR_LINEA"
   ''' <summary>
   ''' Characters, an approximate figure according to its description. Stored as "100" and repeated
   ''' in the description.
   ''' </summary>
   Public Const CONFIG_REPOSITORIO_ARBOL_MAXCHAR_LINEA_DefValue As Integer = 100

   ''' <summary>
   ''' Enabled by default. Its description says to check that the orden column exists in the
   ''' database before relying on it.
   ''' </summary>
   Public Const CONFIG_FORM_ORDENAR_CALCULOS As String = "CONFIG_FORM_ORDENAR_CALCULOS"
   Public Const CONFIG_FORM_USAR_ESQUEMA_XML As String = "CONFIG_FORM_USAR_ESQUEMA_XML"
   ''' <summary>
   ''' The text "1", not a number. According to the description, 0 loads from the database and is
   ''' for design mode only, 1 uses the absolute-proportion schema, and 3 converts to the responsive
   ''' model.
   ''' </summary>
   Public Const CONFIG_FORM_USAR_ESQUEMA_XML_DefValue As String = "1"
   ''' <summary>
   ''' Registered off with "BDPLAN", through CONFIG_TEXTHTML_INLINE_MAIL_FILES_defvalue_bdplan.
   ''' According to its description, that kind of value means the schema is held in the database.
   ''' </summary>
   Public Const CONFIG_FORM_USAR_ESQUEMA_XML_RUTA As String = "CONFIG_FORM_USAR_ESQUEMA_XML_RUTA"
   ''' <summary>
   ''' Off by default. According to its description, it is for testing and development only.
   ''' </summary>
   Public Const CONFIG_FORM_USAR_ESQUEMA_XML_DEV As String = "CONFIG_FORM_USAR_ESQUEMA_XML_DEV"
   ''' <summary>
   ''' Six pipe-separated fields, in the order its description gives. The registered value is empty.
   ''' The description embeds cEsquemaXMLGenerador_Formulario_XML3.DEFAULT_CONFIG, read at the
   ''' moment the loader runs.
   ''' </summary>
   Public Const CONFIG_PARAMETROS_CONVERSION_BLOQUES As String = "CONFIG_PARAMETROS_CONVERSION_BLOQUES"
   ''' <summary>
   ''' Enabled by default. It marks the form fields that produced an error.
   ''' </summary>
   Public Const CONFIG_FORM_MARCARERRORES As String = "CONFIG_FORM_MARCARERRORES"
   Public Const CONFIG_FORM_OCULTAR_TAB_UNICO As String = "CONFIG_FORM_OCULTAR_TAB_UNICO"
   Public Const CONFIG_FORM_USAR_SQLCAMPOSVISTA As String = "CONFIG_FORM_USAR_SQLCAMPOSVISTA"
   ''' <summary>
   ''' Off by default. According to its description, a calculation with Asincrono = 0 overrides it.
   ''' </summary>
   Public Const CONFIG_FORM_BOTONES_ASINCRONOS As String = "CONFIG_FORM_BOTONES_ASINCRONOS"
   ''' <summary>
   ''' Off by default. It allows moving between fields with the Enter key.
   ''' </summary>
   Public Const CONFIG_FORM_TAB_CON_ENTER As String = "CONFIG_FORM_TAB_CON_ENTER"

   ''' <summary>
   ''' The modes are the SelectorEmpleadoModo texts. The registration passes empty text and names
   ''' classic and autocomplete in its description.
   ''' </summary>
   Public Const CONFIG_SELECTOR_DE_EMPLEADOS_MODO As String = "CONFIG_SELECTOR_DE_EMPLEADOS_MODO"
   Public Const CONFIG_SELECTOR_DE_EMPLEADOS_MODO_defvalue As String = cSysConfiguracionWeb.SelectorEmpleadoModo.Clasico
   Public Const CONFIG_SELECTOR_DE_EMPLEADOS_ORGANIGRAMA As String = "CONFIG_SELECTOR_DE_EMPLEADOS_ORGANIGRAMA"
   Public Const CONFIG_SELECTOR_DE_EMPLEADOS_FAVORITOS As String = "CONFIG_SELECTOR_DE_EMPLEADOS_FAVORITOS"
   ''' <summary>
   ''' Enabled by default. It shows or hides employees on leave in the selector.
   ''' </summary>
   Public Const CONFIG_SELECTOR_DE_EMPLEADOS_MOSTRARBAJAS As String = "CONFIG_SELECTOR_DE_EMPLEADOS_MOSTRARBAJAS"
   ''' <summary>
   ''' The three file-selector flags are registered as editable per user, and only the file check is
   ''' enabled by default.
   ''' </summary>
   Public Const CONFIG_SELECTOR_ARCHIVOS_MARCA_ERROR As String = "CONFIG_SELECTOR_ARCHIVOS_MARCA_ERROR"
   Public Const CONFIG_SELECTOR_ARCHIVOS_COMPROBAR_ARCHIVO As String = "CONFIG_SELECTOR_ARCHIVOS_COMPROBAR_ARCHIVO"
   ''' <summary>
   ''' Both name flags are off by default. According to their descriptions, one allows renaming the
   ''' file and the other strips odd characters, accents and punctuation from its name.
   ''' </summary>
   Public Const CONFIG_CAMPO_SELECTORARCHIVOS_MODIFICARNOMBRE As String = "CONFIG_CAMPO_SELECTORARCHIVOS_MODIFICARNOMBRE"
   Public Const CONFIG_CAMPO_SELECTORARCHIVOS_NORMALIZARNOMBRE As String = "CONFIG_CAMPO_SELECTORARCHIVOS_NORMALIZARNOMBRE"
   Public Const CONFIG_SELECTOR_ARCHIVOS_GUARDAR_AL_INCORPORAR As String = "CONFIG_SELECTOR_ARCHIVOS_GUARDAR_AL_INCORPORAR"
   ''' <summary>
   ''' Editable per user, with empty text. According to its description, the value is button or
   ''' dropdown, followed after | by the hour step for the dropdown.
   ''' </summary>
   Public Const CONFIG_SELECTOR_HORA As String = "CONFIG_SELECTOR_HORA"
   ''' <summary>
   ''' Editable per user and enabled, with "BDPLAN". According to its description, that value means
   ''' embedded images are looked up in the database's email attachment tables.
   ''' </summary>
   Public Const CONFIG_TEXTHTML_INLINE_MAIL_FILES As String = "CONFIG_TEXTHTML_INLINE_MAIL_FILES"
   ''' <summary>
   ''' This single value is the registered default for CONFIG_FILE_STORAGE,
   ''' CONFIG_FORM_USAR_ESQUEMA_XML_RUTA and CONFIG_TEXTHTML_INLINE_MAIL_FILES, so editing it
   ''' changes all three.
   ''' </summary>
   Public Const CONFIG_TEXTHTML_INLINE_MAIL_FILES_defvalue_bdplan As String = cSysConfiguracionWeb.FileStorage.ALMACENAMIENTO_EN_BASE_DE_DATOS_PLAN
   ''' <summary>
   ''' Off by default. It shows a record counter next to the title.
   ''' </summary>
   Public Const CONFIG_CAMPOFORMULARIO_CONTADOR_DE_REGISTROS As String = "CONFIG_CAMPOFORMULARIO_CONTADOR_DE_REGISTROS"
   Public Const CONFIG_CAMPOFORMULARIO_EXPORT_XLS_NUEVAPAGINA As String = "CONFIG_CAMPOFORMULARIO_EXPORT_XLS_NUEVAPAGINA"
   ''' <summary>
   ''' Enabled by default. It allows sorting columns in form fields.
   ''' </summary>
   Public Const CONFIG_CAMPOFORMULARIO_ORDENAR_COLUMNAS As String = "CONFIG_CAMPOFORMULARIO_ORDENAR_COLUMNAS"

   Public Const CONFIG_CAMPOFORMULARIO_PAGINACION As String = "CONFIG_CAMPOFORMULARIO_PAGINACION"
   ''' <summary>
   ''' Enabled by default. Its description marks it as still in testing.
   ''' </summary>
   Public Const CONFIG_CAMPOFORMULARIO_PAGINACION_TEST As String = "CONFIG_CAMPOFORMULARIO_PAGINACION_TEST"
   ''' <summary>
   ''' The value is the text "50". It is the default page size for both
   ''' LISTAACTIVIDADES_PAGINAR_RESULTADOS and CONFIG_CAMPOFORMULARIO_PAGINACION, so one edit moves
   ''' both.
   ''' </summary>
   Public Const CONFIG_CAMPOFORMULARIO_PAGINACION_DefValue = "50"
   Public Const CONFIG_CAMPOFORMULARIO_MOSTRARETIQUETAS As String = "CONFIG_CAMPOFORMULARIO_MOSTRARETIQUETAS"
   Public Const CONFIG_CAMPOFORMULARIO_MOSTRARCAMPOSFORM As String = "CONFIG_CAMPOFORMULARIO_MOSTRARCAMPOSFORM"
   Public Const CONFIG_CAMPOFORMULARIO_MOSTRARELEMENTOSHTML As String = "CONFIG_CAMPOFORMULARIO_MOSTRARELEMENTOSHTML"
   Public Const CONFIG_CAMPOFORMULARIO_TAMANIOCOLUMNA As String = "CONFIG_CAMPOFORMULARIO_TAMANIOCOLUMNA"
   ''' <summary>
   ''' One of min_width, max_width, same_width or auto, according to the item's description. The
   ''' item starts off, and the description says auto applies while it is off.
   ''' </summary>
   Public Const CONFIG_CAMPOFORMULARIO_TAMANIOCOLUMNA_defValue As String = "max_width"
   Public Const CONFIG_CAMPOFORMULARIO_AGRUPACIONENACORDEON As String = "CONFIG_CAMPOFORMULARIO_AGRUPACIONENACORDEON"
   ''' <summary>
   ''' Enabled by default. According to its description, the first record of an accordion is shown
   ''' unfolded.
   ''' </summary>
   Public Const CONFIG_CAMPOFORMULARIO_ACORDEONDEPLEGARXDEFECTO As String = "CONFIG_CAMPOFORMULARIO_ACORDEONDEPLEGARXDEFECTO"
   ''' <summary>
   ''' Enabled by default. It keeps the scroll position of form fields across page reloads.
   ''' </summary>
   Public Const CONFIG_CAMPOFORMULARIO_MANTENER_SCROLL As String = "CONFIG_CAMPOFORMULARIO_MANTENER_SCROLL"
   Public Const CONFIG_CAMPOFORMULARIO_COLUMNASELECCION As String = "CONFIG_CAMPOFORMULARIO_COLUMNASELECCION"
   ''' <summary>
   ''' Registered as the value text of CONFIG_CAMPOFORMULARIO_COLUMNASELECCION, which starts
   ''' enabled. The text begins with an underscore.
   ''' </summary>
   Public Const CONFIG_CAMPOFORMULARIO_COLUMNASELECCION_DefValue As String = "_SELECCIONADO"
   Public Const CONFIG_CAMPOFORMULARIO_TITULO_MODAL As String = "CONFIG_CAMPOFORMULARIO_TITULO_MODAL"
   ''' <summary>
   ''' According to the item's description, "campo" titles the modal with the field label, and
   ''' "externo" uses the external name of the associated data form.
   ''' </summary>
   Public Const CONFIG_CAMPOFORMULARIO_TITULO_MODAL_DefValue As String = "campo"
   Public Const CONFIG_CAMPOFORMULARIO_EXPANDGROUPS As String = "CONFIG_CAMPOFORMULARIO_EXPANDGROUPS"
   Public Const CONFIG_CAMPOFORMULARIO_EXPANDGROUPS_DefValue As Integer = 3
   Public Const CONFIG_CAMPO_TEXTO_CONTADOR As String = "CONFIG_CAMPO_TEXTO_CONTADOR"
   ''' <summary>
   ''' One of top-right, inside, bottom-right or none, according to the description. "inside" is the
   ''' default, and the item starts enabled.
   ''' </summary>
   Public Const CONFIG_CAMPO_TEXTO_CONTADOR_defvalue As String = "inside"
   ''' <summary>
   ''' For form fields the decimal separator is "," and the thousands separator ".", the same pair
   ''' registered for spreadsheet export. The two pairs are separate items and can be set
   ''' independently.
   ''' </summary>
   Public Const CONFIG_EXPORT_CAMPOFORM_SEPARADORDECIMAL As String = "CONFIG_EXPORT_CAMPOFORM_SEPARADORDECIMAL"
   Public Const CONFIG_EXPORT_CAMPOFORM_SEPARADORMILES As String = "CONFIG_EXPORT_CAMPOFORM_SEPARADORMILES"

   Public Const CONFIG_EXPORT_XLS_MODO As String = "CONFIG_EXPORT_XLS_MODO"
   ''' <summary>
   ''' "xlsx", through Export2ExcelMode.npoi_xlsx. The registration passes empty text, and its
   ''' description names xlsx as the default.
   ''' </summary>
   Public Const CONFIG_EXPORT_XLS_MODO_Defvalue As String = Export2ExcelMode.npoi_xlsx
   Public Const CONFIG_EXPORT_XLS_SEPARADORDECIMAL As String = "CONFIG_EXPORT_XLS_SEPARADORDECIMAL"
   Public Const CONFIG_EXPORT_XLS_SEPARADORMILES As String = "CONFIG_EXPORT_XLS_SEPARADORMILES"
   ''' <summary>
   ''' Off by default. According to its description, the given style clauses are added to every
   ''' exported cell.
   ''' </summary>
   Public Const CONFIG_EXPORT_CAMPOFORM_FORZARESTILO As String = "CONFIG_EXPORT_CAMPOFORM_FORZARESTILO"
   ''' <summary>
   ''' The values are the cCONFIG_EXPORT_CAMPOFORM_NEWLINE_MODO texts, and Clave2Value normalises
   ''' them.
   ''' </summary>
   Public Const CONFIG_EXPORT_CAMPOFORM_NEWLINE_MODO As String = "CONFIG_EXPORT_CAMPOFORM_NEWLINE_MODO"

   ''' <summary>
   ''' Registered enabled with empty text. Its description quotes the same text as
   ''' CONFIG_HTTPHEADERS_VIEWPORT_DefValue.
   ''' </summary>
   Public Const CONFIG_HTTPHEADERS_VIEWPORT As String = "CONFIG_HTTPHEADERS_VIEWPORT"
   ''' <summary>
   ''' Content for a viewport meta tag: the page width follows the device width at zoom level 1.
   ''' </summary>
   Public Const CONFIG_HTTPHEADERS_VIEWPORT_DefValue As String = "initial-scale=1,width=device-width"


   'Codigo para opcion de varable
   Public Const CONFIG_UTIL_PAGINA_CONFIGURACION As String = "CONFIG_UTIL_PAGINA_CONFIGURACION"
   ''' <summary>
   ''' Off by default. It enables the general selector.
   ''' </summary>
   Public Const CONFIG_UTIL_SELECTOR_GENERAL As String = "CONFIG_UTIL_SELECTOR_GENERAL"

   Public Const CONFIG_SUBIRFICHEROABBDD As String = "CONFIG_SUBIRFICHEROABBDD"

   ''' <summary>
   ''' Registered enabled with empty text. It holds the report server URL.
   ''' </summary>
   Public Const CONFIG_REPORTING_URL As String = "CONFIG_REPORTING_URL"
   ''' <summary>
   ''' Off by default. According to its description, the value is Dominio|Usuario|Password.
   ''' </summary>
   Public Const CONFIG_REPORTING_CREDENCIAL As String = "CONFIG_REPORTING_CREDENCIAL"
   ''' <summary>
   ''' Off by default. According to its description, embedded reports are built inside an iframe.
   ''' </summary>
   Public Const CONFIG_REPORTING_EMBEBIDOSENIFRAME As String = "CONFIG_REPORTING_EMBEBIDOSENIFRAME"
   Public Const CONFIG_REPORTING_TIPO As String = "CONFIG_REPORTING_TIPO"
   ''' <summary>
   ''' An alias of ReportingTypes.Reporting_Services, "reporting services", including the space.
   ''' </summary>
   Public Const CONFIG_REPORTING_TIPO_DefValue As String = cSysConfiguracionWeb.ReportingTypes.Reporting_Services
   ''' <summary>
   ''' The constant name ends in JRAUTHMODE, but the key text is CONFIG_REPORTING_AUTHMODE. The
   ''' web.config "sysvm:" and "sysvl:" keys are built from the text, not from the name.
   ''' </summary>
   Public Const CONFIG_REPORTING_JRAUTHMODE As String = "CONFIG_REPORTING_AUTHMODE"
   ''' <summary>
   ''' An alias of ReportingAuthTypes.Token, "token".
   ''' </summary>
   Public Const CONFIG_REPORTING_JRAUTHMODE_DefValue As String = cSysConfiguracionWeb.ReportingAuthTypes.Token
   Public Const CONFIG_REPORTING_JRTOKEN_FORMAT As String = "CONFIG_REPORTING_JRTOKEN_FORMAT"
   ''' <summary>
   ''' A pipe-separated template. [USER], [ROLE], [ORGANIZATION] and [DATE] are the markers listed
   ''' in the item's description, and [DATE] is written using CONFIG_REPORTING_JRTOKEN_DATEFORMAT.
   ''' </summary>
   Public Const CONFIG_REPORTING_JRTOKEN_FORMAT_DefValue As String = "u=[USER]|r=[ROLE]|o=[ORGANIZATION]|exp=[DATE]"
   Public Const CONFIG_REPORTING_JRTOKEN_DATEFORMAT As String = "CONFIG_REPORTING_JRTOKEN_DATEFORMAT"
   ''' <summary>
   ''' This .NET custom format gives a 14-digit stamp (4+2+2+2+2+2) on a 24-hour clock. MM is the
   ''' month and mm the minutes, so swapping them corrupts the expiry without any error.
   ''' </summary>
   Public Const CONFIG_REPORTING_JRTOKEN_DATEFORMAT_DefValue As String = "yyyyMMddHHmmss"
   Public Const CONFIG_REPORTING_JRTOKEN_HOURS As String = "CONFIG_REPORTING_JRTOKEN_HOURS"
   ''' <summary>
   ''' Hours of token validity. Stored as "4" and repeated in the description.
   ''' </summary>
   Public Const CONFIG_REPORTING_JRTOKEN_HOURS_DefValue As Integer = 4
   Public Const CONFIG_REPORTING_JRTOKEN_USER As String = "CONFIG_REPORTING_JRTOKEN_USER"
   ''' <summary>
   ''' According to its description, a prefix added to the user in the token.
   ''' </summary>
   Public Const CONFIG_REPORTING_JRTOKEN_USER_DefValue As String = "PLANUSER"
   ''' <summary>
   ''' Registered enabled with empty text. According to its description, it can stay empty when the
   ''' server does not support several organisations.
   ''' </summary>
   Public Const CONFIG_REPORTING_JRTOKEN_ORG As String = "CONFIG_REPORTING_JRTOKEN_ORG"
   Public Const CONFIG_REPORTING_JRTOKEN_ROLE As String = "CONFIG_REPORTING_JRTOKEN_ROLE"
   ''' <summary>
   ''' According to its description, a role or a list of roles.
   ''' </summary>
   Public Const CONFIG_REPORTING_JRTOKEN_ROLE_DefValue As String = "ROLE_USER"
   Public Const CONFIG_REPORTING_JRTOKEN_PREAUTH As String = "CONFIG_REPORTING_JRTOKEN_PREAUTH"
   Public Const CONFIG_REPORTING_JRTOKEN_PREAUTH_DefValue As Boolean = True
   Public Const CONFIG_REPORTING_JRTOKEN_TOKENNAME As String = "CONFIG_REPORTING_JRTOKEN_TOKENNAME"
   ''' <summary>
   ''' The name of the token parameter, "pp" by default.
   ''' </summary>
   Public Const CONFIG_REPORTING_JRTOKEN_TOKENNAME_DefValue As String = "pp"


   ''' <summary>
   ''' Both the name and the text start with an underscore. It is registered off and described as a
   ''' development option.
   ''' </summary>
   Public Const _CONFIG_DEV As String = "_CONFIG_DEV"
   ''' <summary>
   ''' Registered enabled. Its default message text starts with a space followed by ¬.
   ''' </summary>
   Public Const CONFIG_MENSAJE_ERROR_USUARIO As String = "CONFIG_MENSAJE_ERROR_USUARIO"
   Public Const CONFIG_MENSAJE_ERROR_USUARIO_SQL As String = "CONFIG_MENSAJE_ERROR_USUARIO_SQL"

   ''' <summary>
   ''' Off by default. According to its description, it shows the easy menu to users who have it.
   ''' </summary>
   Public Const CONFIG_MENUFACIL As String = "CONFIG_MENUFACIL"

   '''' Codigo nuevo de panelcontrol.
   Public Const CONFIG_CABECERA_MISC As String = "CONFIG_CABECERA_MISC"
   ''' <summary>
   ''' Off by default. It enables the general search in the header.
   ''' </summary>
   Public Const CONFIG_CABECERA_BUSCADOR As String = "CONFIG_CABECERA_BUSCADOR"

   Public Const CONFIG_PANELCONTROL_LANZADORES As String = "CONFIG_PANELCONTROL_LANZADORES"
   Public Const CONFIG_PANELCONTROL_CABECERA As String = "CONFIG_PANELCONTROL_CABECERA"

   ''' <summary>
   ''' The default form references for the two panel items, used as their value texts. Both items
   ''' start off.
   ''' </summary>
   Public Const CONFIG_PANELCONTROL_LANZADORES_DefValue As String = "panelcontrol.lanzadores"
   Public Const CONFIG_PANELCONTROL_CABECERA_DefValue As String = "panelcontrol.cabecera"

   Public Const PREF_DESPLEGAR_BIFURCACIONES As String = "PREF_DESPLEGAR_BIFURCACIONES"
   ''' <summary>
   ''' A Boolean declared for PREF_DESPLEGAR_BIFURCACIONES. Its registration passes the literal True
   ''' as the enabled flag and empty value text.
   ''' </summary>
   Public Const PREF_DESPLEGAR_BIFURCACIONES_DefValue As Boolean = True

   ''' <summary>
   ''' Off by default. According to its description, it enables the integration web services and
   ''' functions.
   ''' </summary>
   Public Const CONFIG_INVOX As String = "CONFIG_INVOX"
   ''' <summary>
   ''' The key text is TEMP_URL_GEN_ESQUEMAXML, not the constant name. Overrides must use the text.
   ''' </summary>
   Public Const TEMP_ESQUEMAXML_URL As String = "TEMP_URL_GEN_ESQUEMAXML"


   ''' <summary>
   ''' Member names and values differ: the setting text for npoi_xlsx is "xlsx", and html is "html".
   ''' Configure the value, not the member name.
   ''' </summary>
   Public Class Export2ExcelMode
      Public Const html As String = "html"
      Public Const npoi_xlsx As String = "xlsx"
   End Class

   ''' <summary>
   ''' The values contain a space. The CONFIG_REPORTING_TIPO default is "reporting services", so
   ''' configured text must include that space.
   ''' </summary>
   Public Class ReportingTypes
      Public Const Reporting_Services As String = "reporting services"
      Public Const Jasper_Reports As String = "jasper reports"
   End Class

   ''' <summary>
   ''' token is the CONFIG_REPORTING_JRAUTHMODE default.
   ''' </summary>
   Public Class ReportingAuthTypes
      ''' <summary>
      ''' credentials is the other accepted text. Both values are lower-case.
      ''' </summary>
      Public Const credentials As String = "credentials"
      Public Const Token As String = "token"
   End Class

   ''' <summary>
   ''' The codes are the strings "0" and "1". The FORMATO_NOMBREUSUARIO item registers the literal
   ''' "0", which is ApellidoNombre.
   ''' </summary>
   Public Class FormatosNobreUsuario
      Public Const ApellidoNombre As String = "0"
      Public Const NombreApellido As String = "1"
   End Class
   
   ''' <summary>
   ''' Storage codes are held as plain text in CONFIG_FILE_STORAGE. BDPLAN also serves as the
   ''' default for the inline-mail-files route and the XML schema route, through
   ''' CONFIG_TEXTHTML_INLINE_MAIL_FILES_defvalue_bdplan.
   ''' </summary>
   Public Class FileStorage
      ''' <summary>
      ''' BDPLAN is also the registered default of CONFIG_FILE_STORAGE itself.
      ''' </summary>
      Public Const ALMACENAMIENTO_EN_BASE_DE_DATOS_PLAN As String = "BDPLAN"
      Public Const ALMACENAMIENTO_EN_UF_DOCUMENTUM As String = "UFDOC"

      Public Const ALMACENAMIENTO_EN_BASE_DE_DATOS_ALT As String = "BDALT"

      ''' <summary>
      ''' RUTADIR and RUTADIRV2 both store files in a directory path. According to the
      ''' CONFIG_FILE_STORAGE description, the V2 code is the improved variant.
      ''' </summary>
      Public Const ALMACENAMIENTO_EN_RUTA_DIRECTORIO As String = "RUTADIR"
      Public Const ALMACENAMIENTO_EN_RUTA_DIRECTORIO_V2 As String = "RUTADIRV2"
      Public Const ALMACENAMIENTO_BBVALIVELINK As String = "BBVALIVELINK"
   End Class

   Public Class SelectorEmpleadoModo
      ''' <summary>
      ''' The text "classic" is also used by MododoBifurcaciones.classic. They are separate
      ''' constants, so changing one does not change the other.
      ''' </summary>
      Public Const Clasico As String = "classic"
      Public Const Simplificado As String = "simple"
      ''' <summary>
      ''' The text is spelled "auntocompletefull". Configured text must match that spelling exactly,
      ''' since this class has no Str2 function that normalises it.
      ''' </summary>
      Public Const AutocompleteAmpliado As String = "auntocompletefull"
      Public Const Autocomplete As String = "autocomplete"
   End Class

   ''' <summary>
   ''' The text values are lower-case. CONFIG_AVISOS_SIN_LEER registers alert as its default.
   ''' </summary>
   Public Class ModoAviso
      Public Const Alert As String = "alert"
      ''' <summary>
      ''' NuevaPagina is "page" and Cabecera is "header". The CONFIG_AVISOS_SIN_LEER description
      ''' lists the same three texts.
      ''' </summary>
      Public Const NuevaPagina As String = "page"
      Public Const Cabecera As String = "header"
   End Class

   ''' <summary>
   ''' The text values are lower-case. CONFIG_AGENDA_INCORPORAR_A_AGENDA registers ask as its
   ''' default.
   ''' </summary>
   Public Class MododDeIncorporarAgenda
      Public Const Nunca As String = "never"
      ''' <summary>
      ''' "ask" is the only one of the three used as a registered default.
      ''' </summary>
      Public Const Preguntar As String = "ask"
      Public Const Siempre As String = "always"

   End Class

   ''' <summary>
   ''' The text values must stay lower-case. Str2eMododoDePresentacionAgenda lowers its input before
   ''' comparing, so a constant containing a capital letter could never match.
   ''' </summary>
   Public Class MododoDePresentacionAgenda
      ''' <summary>
      ''' Plan's text is also the registered default of CONFIG_AGENDA_MODO_PRESENTACION.
      ''' </summary>
      Public Const Plan As String = "plan"
      Public Const Plantilla As String = "plantilla"
      Public Const Plan2014 As String = "plan2014"

      ''' <summary>
      ''' Numbering starts at 1, so an unassigned variable of this enum holds 0, which matches no
      ''' member. The Str2 function always returns a valid member.
      ''' </summary>
      Public Enum eMododoDePresentacionAgenda
         Plan = 1
         Plantilla = 2
         Plan2014 = 3
      End Enum

      ''' <summary>
      ''' Case and surrounding spaces are ignored, so " PlanTilla " maps to Plantilla. Unknown or
      ''' empty text falls back to Plan and never raises an error. Nothing raises
      ''' NullReferenceException at ToLower.
      ''' </summary>
      Public Shared Function Str2eMododoDePresentacionAgenda(ByVal StrValue As String) As eMododoDePresentacionAgenda
         ' ToLower runs before Trim. For example, " PLAN2014 " becomes "plan2014" and matches
         ' Plan2014.
         Select Case StrValue.ToLower.Trim
            Case cSysConfiguracionWeb.MododoDePresentacionAgenda.Plantilla
               Return cSysConfiguracionWeb.MododoDePresentacionAgenda.eMododoDePresentacionAgenda.Plantilla
            Case cSysConfiguracionWeb.MododoDePresentacionAgenda.Plan2014
               Return cSysConfiguracionWeb.MododoDePresentacionAgenda.eMododoDePresentacionAgenda.Plan2014
            ' "plan" itself reaches Case Else. That gives the same Plan result a match would, so
            ' Plan needs no Case of its own.
            Case Else
               Return cSysConfiguracionWeb.MododoDePresentacionAgenda.eMododoDePresentacionAgenda.Plan
         End Select
      End Function
   End Class

   Public Class MododoDeVolverAlCerrarAgenda
      ''' <summary>
      ''' Lower-case texts, matched after Str2eMododoDeVolverAlCerrarAgenda lowers and trims its
      ''' input.
      ''' </summary>
      Public Const Inicio As String = "inicio"
      Public Const Anterior As String = "anterior"
      Public Const Origen As String = "origen"
      Public Enum eMododoDeVolverAlCerrarAgenda
         Inicio = 1
         Anterior = 2
         Origen = 3
      End Enum
      ''' <summary>
      ''' Same matching rules. Unrecognised text yields Inicio, while the registered default for
      ''' CONFIG_AGENDA_VOLVER_AL_CERRAR is anterior.
      ''' </summary>
      Public Shared Function Str2eMododoDeVolverAlCerrarAgenda(ByVal StrValue As String) As eMododoDeVolverAlCerrarAgenda
         ' For example, " ORIGEN" becomes "origen" and returns Origen.
         Select Case StrValue.ToLower.Trim
            Case cSysConfiguracionWeb.MododoDeVolverAlCerrarAgenda.Anterior
               Return MododoDeVolverAlCerrarAgenda.eMododoDeVolverAlCerrarAgenda.Anterior
            Case cSysConfiguracionWeb.MododoDeVolverAlCerrarAgenda.Origen
               Return MododoDeVolverAlCerrarAgenda.eMododoDeVolverAlCerrarAgenda.Origen
            ' "inicio" itself reaches Case Else and gets Inicio, the same result a match would
            ' give.
            Case Else
               Return MododoDeVolverAlCerrarAgenda.eMododoDeVolverAlCerrarAgenda.Inicio
         End Select
      End Function
   End Class

   Public Class MododoBifurcaciones
      ''' <summary>
      ''' classic is the fallback value, so the text "classic" reaches Case Else.
      ''' </summary>
      Public Const classic As String = "classic"
      Public Const button As String = "button"
      Public Const combo As String = "combo"
      Public Enum eMododoBifurcaciones
         classic = 1
         button = 2
         combo = 3
      End Enum

      ''' <summary>
      ''' Same matching rules. Unrecognised or empty text yields classic, and Nothing raises
      ''' NullReferenceException.
      ''' </summary>
      Public Shared Function Str2eMododoBifurcaciones(ByVal StrValue As String) As eMododoBifurcaciones
         ' For example, "Combo " becomes "combo" and returns combo.
         Select Case StrValue.ToLower.Trim
            Case cSysConfiguracionWeb.MododoBifurcaciones.button
               Return cSysConfiguracionWeb.MododoBifurcaciones.eMododoBifurcaciones.button
            Case cSysConfiguracionWeb.MododoBifurcaciones.combo
               Return cSysConfiguracionWeb.MododoBifurcaciones.eMododoBifurcaciones.combo
            Case Else
               Return cSysConfiguracionWeb.MododoBifurcaciones.eMododoBifurcaciones.classic
         End Select
      End Function
   End Class

   Public Class PosicionSecciones
      Public Const top As String = "top"
      Public Const left As String = "left"
      Public Enum ePosicionSecciones
         top = 1
         left = 2
      End Enum

      ''' <summary>
      ''' Only "left" is recognised. Everything else gives top, including "bottom" and the empty
      ''' string.
      ''' </summary>
      Public Shared Function Str2ePosicionSecciones(ByVal StrValue As String) As ePosicionSecciones
         ' For example, " LEFT" becomes "left" and returns left.
         Select Case StrValue.ToLower.Trim
            Case cSysConfiguracionWeb.PosicionSecciones.left
               Return cSysConfiguracionWeb.PosicionSecciones.ePosicionSecciones.left
            Case Else
               Return cSysConfiguracionWeb.PosicionSecciones.ePosicionSecciones.top
         End Select
      End Function
      ''' <summary>
      ''' Passes top as the fallback argument and parses the result, so any unrecognised stored text
      ''' also ends as top.
      ''' </summary>
      Public Shared Function PosicionConfig(aCom As cComunArea) As ePosicionSecciones
         ' The key read is CONFIG_PROCESO_SECCIONES_POSICION, which is registered with "top", so
         ' an unset value and the fallback agree. aCom must not be Nothing, because its method is
         ' called directly.
         Return Str2ePosicionSecciones(aCom.Get_ConfigValue2String(CONFIG_PROCESO_SECCIONES_POSICION, cSysConfiguracionWeb.PosicionSecciones.top))
      End Function
   End Class

   Public Class PosicionBifurcaciones
      Public Const top As String = "top"
      ''' <summary>
      ''' This class recognises bottom and both, which the sections and actions classes do not.
      ''' Those two accept only top and left.
      ''' </summary>
      Public Const bottom As String = "bottom"
      Public Const both As String = "both"

      Public Enum ePosicionBifurcaciones
         top = 1
         bottom = 2
         both = 3
      End Enum

      ''' <summary>
      ''' bottom and both are recognised. Anything else, including empty text, gives top.
      ''' </summary>
      Public Shared Function Str2ePosicionBifurcaciones(ByVal StrValue As String) As ePosicionBifurcaciones
         ' For example, "BOTH" becomes "both" and returns both, while "left" returns top.
         Select Case StrValue.ToLower.Trim
            Case cSysConfiguracionWeb.PosicionBifurcaciones.bottom
               Return cSysConfiguracionWeb.PosicionBifurcaciones.ePosicionBifurcaciones.bottom
            Case cSysConfiguracionWeb.PosicionBifurcaciones.both
               Return cSysConfiguracionWeb.PosicionBifurcaciones.ePosicionBifurcaciones.both
            Case Else
               Return cSysConfiguracionWeb.PosicionBifurcaciones.ePosicionBifurcaciones.top
         End Select
      End Function
   End Class

   Public Class PosicionAcciones
      Public Const top As String = "top"
      Public Const left As String = "left"
      ''' <summary>
      ''' The enum is named e, so callers write PosicionAcciones.e.left.
      ''' </summary>
      Public Enum e
         top = 1
         left = 2
      End Enum

      ''' <summary>
      ''' Only "left" changes the result. The enum e uses the same numbers as ePosicionSecciones
      ''' (top=1, left=2).
      ''' </summary>
      Public Shared Function Str2ePosicionAcciones(ByVal StrValue As String) As e
         ' For example, "Left " becomes "left" and returns e.left.
         Select Case StrValue.ToLower.Trim
            Case cSysConfiguracionWeb.PosicionAcciones.left
               Return cSysConfiguracionWeb.PosicionAcciones.e.left
            Case Else
               Return cSysConfiguracionWeb.PosicionAcciones.e.top
         End Select
      End Function
   End Class

   ''' <summary>
   ''' cabecera is the CONFIG_VISTA_ARBOLES default, through CONFIG_VISTA_ARBOLES_defvalue.
   ''' </summary>
   Public Class cConfigVistaArboles
      ''' <summary>
      ''' No As clause, so each constant is a String, taken from its literal.
      ''' </summary>
      Public Const DesplegarDesdeUnLateral = "lateral"
      Public Const DesplegarDesdeCabecera = "cabecera"
   End Class

   ''' <summary>
   ''' Turns the pipe-separated CONFIG_SIZECONVERSION_PLAN2WEB value into height, width and font
   ''' factors. It is marked Serializable, so it can be held inside serialized settings.
   ''' </summary>
   <Serializable()> _
   Public Class cConfiguracionConversionPlan2Web
      ''' <summary>
      ''' The public fields start at 0. Every path through the constructor leaves all three
      ''' non-zero, either parsed or from DefaultValue.
      ''' </summary>
      Public Opcion_Web_W As Decimal = 0
      Public Opcion_Web_H As Decimal = 0
      Public Opcion_Web_F As Decimal = 0
      ''' <summary>
      ''' The class has no other method that parses the text, so a changed setting needs a new
      ''' instance.
      ''' </summary>
      Public Sub New(ByVal aClave As String)
         ' Nothing yields the defaults rather than an exception.
         If aClave Is Nothing Then
            DefaultValue()
            Exit Sub
         End If
         ' Field order is height|width|font, which differs from the order the fields are declared
         ' in. "1000|800|1.25" gives H=1000, W=800, F=1.25. Fields after the third are ignored.
         Dim ListaValores As String() = aClave.Split("|"c)
         ' Fewer than three fields resets all three values to the defaults. This includes an empty
         ' string, which splits into a single field.
         If ListaValores.Length < 3 Then
            DefaultValue()
            Exit Sub
         End If
         ' Index 0 is height, 1 is width and 2 is font. 0 is passed as Str2Num's second argument,
         ' so any field that yields 0 leads to the reset below.
         Opcion_Web_H = cUtilCadena.Str2Num(ListaValores(0), 0)
         Opcion_Web_W = cUtilCadena.Str2Num(ListaValores(1), 0)
         Opcion_Web_F = cUtilCadena.Str2Num(ListaValores(2), 0)
         ' A single zero discards all three parsed values, not just the zero one. For example,
         ' "1000|0|1.5" ends as 1000|1000|1.25. Negative numbers are not checked and are kept. Or
         ' evaluates all three comparisons, which has no side effects here.
         If Opcion_Web_H = 0 _
         Or Opcion_Web_W = 0 _
         Or Opcion_Web_F = 0 Then
            ' Resets after parsing, so the parsed values are overwritten together.
            DefaultValue()
         End If
      End Sub

      ''' <summary>
      ''' Must match the registered default text of CONFIG_SIZECONVERSION_PLAN2WEB (1000|1000|1.25).
      ''' Then an unset, short or zeroed value gives the same factors as the registered default.
      ''' </summary>
      Protected Sub DefaultValue()
         ' Height and width 1000 and font 1.25. The D suffix makes 1.25 a Decimal literal,
         ' matching the field type.
         Opcion_Web_H = 1000
         Opcion_Web_W = 1000
         Opcion_Web_F = 1.25D
      End Sub
   End Class

   ''' <summary>
   ''' Marked Serializable, although its members are only Const values and a Shared function, none
   ''' of which holds instance state.
   ''' </summary>
   <Serializable()> _
   Public Class cCONFIG_EXPORT_CAMPOFORM_NEWLINE_MODO

      ''' <summary>
      ''' The texts are lower-case, and Clave2Value returns them lower-cased, so its result can be
      ''' compared with these constants by plain equality.
      ''' </summary>
      Public Const DefaultMode As String = "default"
      Public Const Concatenar As String = "concatenar"
      Public Const ignorar As String = "ignorar"
      Public Const eliminar As String = "eliminar"
      Public Const char10 As String = "char10"
      ''' <summary>
      ''' "pre" is the CSS white-space value that keeps line breaks as written.
      ''' </summary>
      Public Const CssWhitespacePre As String = "pre"

      ''' <summary>
      ''' Normalises a NEWLINE_MODO setting. Recognised modes come back trimmed and lower-case, so "
      ''' Eliminar " becomes "eliminar". Anything else, including empty text, becomes concatenar.
      ''' Nothing raises NullReferenceException at ToLower.
      ''' </summary>
      Public Shared Function Clave2Value(ByVal StrValue As String) As String
         ' Holds one of the five accepted mode texts or concatenar.
         Dim RetVal As String
         ' For example, " PRE" becomes "pre" and is returned as "pre".
         Select Case StrValue.ToLower.Trim
            ' "default" is written as a literal that equals DefaultMode. Changing one without the
            ' other makes them differ.
            Case "default", Concatenar, eliminar, ignorar, CssWhitespacePre
               ' Recomputes the lowered, trimmed text instead of reusing the value already tested
               ' by Select Case.
               RetVal = StrValue.ToLower.Trim
            Case Else
               ' Unknown text, including empty text, gets the same mode that
               ' CONFIG_EXPORT_CAMPOFORM_NEWLINE_MODO registers as its default.
               RetVal = Concatenar
         End Select
         Return RetVal
      End Function

   End Class
   
   ' Antes era flag pero para poder pasar la magnitud sin problemas se ha convertido en
   ' Secuencial (Magnitud 1)
   Public Enum eCONFIG_BLOQUEO_ACCESO_A_PROCESOS
      ''' <summary>
      ''' The values are consecutive, not powers of two. Combining BloqueoXFechaActualizacion Or
      ''' BloqueoXFase gives 3, which is not a member. SinBloqueo = 0 is also what an unset variable
      ''' of this type holds.
      ''' </summary>
      SinBloqueo = 0
      BloqueoXFechaActualizacion = 1
      BloqueoXFase = 2
   End Enum

   ''' <summary>
   ''' Shared, so this gate covers every instance in the application domain. ActualizarDescripciones
   ''' runs the base refresh at most once per 24 hours, and MinValue makes the very first call
   ''' always run.
   ''' </summary>
   Protected Shared DtActualizarDescripciones As DateTime = DateTime.MinValue
   ''' <summary>
   ''' Overrides the base refresh and puts the daily gate in front of it.
   ''' </summary>
   Public Overrides Sub ActualizarDescripciones()   
      ' Compared with local DateTime.Now. A run at 10:00 pushes the gate to 10:00 the next day,
      ' and every call before then returns without refreshing.
      If DtActualizarDescripciones < DateTime.Now Then
         ' The gate moves forward before the base call, so if the base refresh throws, further
         ' attempts stay suppressed until the next day.
         DtActualizarDescripciones = DateTime.Now.AddDays(1)
         ' Reached only when the gate has expired.
         MyBase.ActualizarDescripciones()
      End If
   End Sub

   ''' <summary>
   ''' Default property, so an instance can be read as conf(clave, aCom) without naming EsVisible.
   ''' Both arguments go straight to Value1XClave.
   ''' </summary>
   Default Public ReadOnly Property EsVisible(ByVal Clave As String, ByVal aCom As cComunArea) As Boolean
      Get
         Return Value1XClave(Clave, aCom)
      End Get
   End Property

#Region "Valores por defecto"
   
   ''' <summary>
   ''' Decimal.ToString uses the current culture, so the registered default and its description read
   ''' "8.5" or "8,5" depending on the thread culture.
   ''' </summary>
   Public Const CONFIG_SIZECONVERSION_ESTIMARTEXTO_DefValue As Decimal = 8.5D

#End Region

#Region "Funciones Públicas Compartidas   "

#End Region

   ''' <summary>
   ''' Base construction runs first, then the defaults are loaded. The web.config overrides are not
   ''' applied here and need a separate call to Cargar_configuracion_WebCongif.
   ''' </summary>
   Public Sub New(ByVal aCom As cComunArea)
      ' Base construction runs first, so anything it puts into pItems is cleared by the loader
      ' call that follows.
      MyBase.New(aCom)
      ' Fills pItems with every registered option at its default. Cargar_configuracion_WebCongif
      ' must run after this, never before.
      pCargaInicialConValoresXDefecto()
   End Sub

   ''' <summary>
   ''' Rebuilds the whole catalogue from scratch. pItems.Clear() drops every item first, including
   ''' anything added earlier and any overrides from Cargar_configuracion_WebCongif. For that reason
   ''' it has to run before the overrides are loaded, never after.
   ''' </summary>
   Protected Overrides Sub pCargaInicialConValoresXDefecto()
      'Se usa una colección y no una tabla hash
      pItems.Clear()


      ' Registered first, as editable per user and off. The key text differs from the constant
      ' name.
      pAddVal(TEMP_ESQUEMAXML_URL, True, cItemConfWeb.eTipo.BooleanoYValor, False, String.Empty, "", "¬URL URL ESQUEMA XML")

      pAddVal(PRIMERVISTAZO_AVISO_NUEVO_SINLEER, True, cItemConfWeb.eTipo.Booleano, True, "", "", "¬Mostrar aviso de mensajes sin leer. Este valor en la opcion KeepSessionAlive. se establece el intervalo de timpo en el que se comprueban los avisos")
      pAddVal(PRIMERVISTAZO_MOSTRAR_CARPETAS_VACIAS, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Mostrar carpetas vacias")
      pAddVal(PRIMERVISTAZO_FILTRO_POR_USUARIO_DEPENDIENTE, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Mostrar el filtro por usuario dependiente en elprimer vistazo. ")
      pAddVal(PRIMERVISTAZO_FILTRO_POR_USUARIO_DEPENDIENTE_OCULTARBAJAS, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Si Mostrar el filtro por usuario Oculta los usuarios de baja. ")

      pAddVal(PRIMERVISTAZO_POPULATEONDEMAND_TREEVIEW, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Utilizar Populateondemand en los árboles. Ojo!!! no funciona en Aldezo ni en DORNETEC Por defecto deshabilitado")
      ' The ToString call gives "120" for the value text. The item starts off.
      pAddVal(PRIMERVISTAZO_CONSULTA_TIMEOUT, False, cItemConfWeb.eTipo.BooleanoYValor, False, PRIMERVISTAZO_CONSULTA_TIMEOUT_defvalue.ToString, "", "Timeout de espera en las consultas del primer vistazo en Segundos")

      pAddVal(CALENDARIO_FORMATO_SEMANA, False, cItemConfWeb.eTipo.Valor, False, CALENDARIO_FORMATO_SEMANA_defvalue, "", "Formato para la representacion semanal del calendario. Posibles valores basicWeek y aendaWeek. Por defecto:agendaWeek")
      pAddVal(CALENDARIO_FORMATO_DIA, False, cItemConfWeb.eTipo.Valor, False, CALENDARIO_FORMATO_DIA_defvalue, "", "Formato para la representación del dia en el calandario. Posibles valores basicDay y agendaDay. Por defecto:agendaDay")

      ' ToString gives "2" both for the value and inside the description.
      pAddVal(ORGANIGRAMA_NIVELES_DESPLEGADOS, False, cItemConfWeb.eTipo.Valor, True, ORGANIGRAMA_NIVELES_DESPLEGADOS_defvalue.ToString, "", "Nivel al que se desplegan las subcarpetas en el organigrama al inicio. Por defecto " & ORGANIGRAMA_NIVELES_DESPLEGADOS_defvalue.ToString)
      pAddVal(ORGANIGRAMA_DESPLEGAR_MI_AREA, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Desplegar el organigrama hasta mi área al cargarlo por primera vez")

      ' Passes "ask" as the value text, and the item starts enabled.
      pAddVal(CONFIG_AGENDA_INCORPORAR_A_AGENDA, False, cItemConfWeb.eTipo.Valor, True, cSysConfiguracionWeb.MododDeIncorporarAgenda.Preguntar, "", "Modo de tratar las nuevas incorporaciones automáticas a la agenda: never=Nunca, always=Siempre, Ask=Pregunta antes de incorporarse")
      pAddVal(CONFIG_AGENDA_GUARDAR_ARCHIVOS_AL_INCORPORAR, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Los archivos se guardan en base de datos en le momento de su incorporación (Solo los archivos de la agenda)")
      pAddVal(CONFIG_AGENDA_GUARDAR_PARTICIPANTES_AL_INCORPORAR, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Los participantes se guardan en base de datos en le momento de su incorporación")
      pAddVal(CONFIG_AGENDA_GUARDAR_RESPUESTAS_AL_INCORPORAR, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Las respuestas se guardan en base de datos en le momento de aceptar")
      ' Passes "plan" as the value text, and the item starts off.
      pAddVal(CONFIG_AGENDA_MODO_PRESENTACION, False, cItemConfWeb.eTipo.BooleanoYValor, False, cSysConfiguracionWeb.MododoDePresentacionAgenda.Plan, "", "Permite elegir el modo en que se presentan los procesos y agendas. El valor por defecto es PLAN: PLAN=Modo clásico, PLANTILLA=Modo para el proceso de plantillas con las bifurcaciones en la parte inferior")
      pAddVal(CONFIG_AGENDA_VOLVER_AL_CERRAR, False, cItemConfWeb.eTipo.Valor, False, cSysConfiguracionWeb.MododoDeVolverAlCerrarAgenda.Anterior, "", "Permite elegir el modo en que se comporta al cerrar un proceso. Puede volver a la pantalla de inicio o a la ventana desde la que se abrió. solo Aplica si CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA=False. Los valores posibles son: Inicio=Va a la página establecida como página de inicio. Anterior=Va a la página anterior que se ha visitado. Origen=Va a la página desde la que se abrió ")
      pAddVal(CONFIG_AGENDA_VER_RESPUESTAS_POR_DEFECTO, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Se abre la ventana de respuestas por defectosi hay respuestas sin leer")

      ' The value text is "top". The description is split with vbCrLf.
      pAddVal(CONFIG_PROCESO_SECCIONES_POSICION, False, cItemConfWeb.eTipo.Valor, False, CONFIG_PROCESO_SECCIONES_POSICION_Defvalue, "", "Permite elegir el modo en que visulizarán lol enlaces para ver las secciones del proceso. pro defecto se pueden visualizar en la parte superior=top, o en un lateral=left." & vbCrLf & " Por defecto es top")
      ' Reuses the sections default, "top", for the branch bar.
      pAddVal(CONFIG_PROCESO_BIFIRCACIONES_POSICION, False, cItemConfWeb.eTipo.Valor, False, CONFIG_PROCESO_SECCIONES_POSICION_Defvalue, "", "Permite elegir la posicion de la barra de bifurcaciones. Por defecto es Top. Puede ser top:por encima del formulario, bottom: Por debajo del formulario o Both:Por encima y por debajo")
      ' Reuses the same "top" text for the actions bar.
      pAddVal(CONFIG_PROCESO_ACCIONES_POSICION, False, cItemConfWeb.eTipo.Valor, False, CONFIG_PROCESO_SECCIONES_POSICION_Defvalue, "", "Permite elegir la posicion de la barra de acciones. Por defecto es Top. Puede ser top:por encima del formulario, left lo dejaria en la barra lateral si es que está habilitada")
      pAddVal(CONFIG_PROCESO_MOTOR_DE_REGLAS, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Habilita el uso del motor de reglas en la aplicación. Se requiere que esta opción esté habilitada para la Ejecucion de la reglas")
      pAddVal(CONFIG_PROCESO_MOTOR_DE_REGLAS_VERSIONADO, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Habilita el versionado en el motor de reglas")
      pAddVal(CONFIG_PROCESO_MOTOR_DE_REGLAS_EDICION, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Habilita el acceso al diseñador del motor de reglas")
      pAddVal(CONFIG_PROCESO_MOTOR_DE_REGLAS_VISTABIFURCACION, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Vista de las reglas agrupadas por bifurcación")
      pAddVal(CONFIG_PROCESO_RECORDAR_TAB_AVANCE_FASE, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Deshabilita el recordar el ultimo tab mostrado en los formularios de los procesos cuando se avance de fase. sirve para que cuando se avance fase, el formulario, aunque sea el mismo, se presente como si se viera pòr primera vez.  y que en este caso apliquen realmente las opciones de visibilidad de los calculos antes que el recuedo del último tab mostrado.")
      pAddVal(CONFIG_PROCESO_TAMANIO_RESPUESTA, False, cItemConfWeb.eTipo.Valor, True, "", "", "Establece un tamaño máximo del campo de respuesta de un proceso. Debe ser un valor positivo mayor que cero. si se indica valor cero el tamanio de este campo es ilimitado (Por defecto 0) ")
      pAddVal(CONFIG_PROCESO_AVISO_ASUMIR, False, cItemConfWeb.eTipo.BooleanoYValor, True, "", "", "Habilita/deshabilita el mensaje al usuario al asumir un proceso. en el valor se puede indicar el mensaje a mostrar al suaurio las cadenas [%nombreusuarioasume%] será sustituidas por el nombre del usuario ")
      pAddVal(CONFIG_PROCESO_AVISO_DELEGAR, False, cItemConfWeb.eTipo.BooleanoYValor, True, "", "", "Habilita/deshabilita el mensaje al usuario al delegar un proceso. en el valor se puede indicar el mensaje a mostrar al suaurio las cadenas [%nombreusuariodelega%][%nombreusuarioasume%] serán sustituidas por el nombre del usuario ")
      pAddVal(CONFIG_PROCESO_AVISO_ANIADIRDELEGADO, False, cItemConfWeb.eTipo.BooleanoYValor, True, "", "", "Habilita/deshabilita el mensaje al usuario al añadir delegado a un proceso. en el valor se puede indicar el mensaje a mostrar al suaurio las cadenas [%nombreusuariodelega%][%nombreusuarioasume%] serán sustituidas por el nombre del usuario ")
      pAddVal(CONFIG_PROCESO_BIFURCACION_CAMBIOFORM, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Cambia el formulario al seleccionar un abifuracion con un formulario distinto. Deshabilitado por defecto ")

      pAddVal(CONFIG_AUTO_URL, False, cItemConfWeb.eTipo.BooleanoYValor, False, String.Empty, "", "URL Para las llamadas a servicios desde el Servidor")
      ' The only Css-type registration. Its default "default.css" is enabled.
      pAddVal(CONFIG_CSS, False, cItemConfWeb.eTipo.Css, True, "default.css", "", "Hoja se estilos de la web")
      pAddVal(CONFIG_CSS_THEME, True, cItemConfWeb.eTipo.BooleanoYValor, True, String.Empty, "", "Grupo de Temas para personalizar la aplicación. Esta parte puede ser modificable por el usuario ")
      pAddVal(CONFIG_LOGO, False, cItemConfWeb.eTipo.BooleanoYValor, True, "./images/LogoSolsaro.gif", "", "Url (relativa) del logo que se va a mostrar en la cabecera en el lado superior izquierdo")
      pAddVal(CONFIG_LOGO_MINI, False, cItemConfWeb.eTipo.Valor, False, String.Empty, "", "Url (relativa) del logo que se va a mostrar como botón de menú en pantallas pequeñas")
      pAddVal(CONFIG_LOGO2, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Url (relativa) del logo que se va a mostrar en la cabecera en el lado superior derecho")

      pAddVal(CONFIG_LOGO_PAGLOGIN, False, cItemConfWeb.eTipo.BooleanoYValor, True, "./images/LogoSolsaro.gif", "", "Url (relativa) del logo que se va a mostrar en la cabecera en el lado superior derecho")
      pAddVal(CONFIG_FAVICON, False, cItemConfWeb.eTipo.BooleanoYValor, True, "./ElPlanWeb.ico", "", "Url (relativa) del favicon de la aplicación")

      pAddVal(CONFIG_TOOLTIP_STYLE, False, cItemConfWeb.eTipo.Valor, True, String.Empty, "", "Permite cambiar el estilo de los tooltips. posibles valores default o classic Por defecto será default")
      pAddVal(CONFIG_ALERT_STYLE, False, cItemConfWeb.eTipo.Valor, True, String.Empty, "", "Permite cambiar el estilo de los mensajes de aviso de la aplicación. posibles valores default o classic Por defecto será default")

      pAddVal(CONFIG_RUTA_ICONOS_WEB, False, cItemConfWeb.eTipo.Valor, True, "./images/default", "", "Ruta de la carpeta de iconos de uso interno Plan )Por defecto ./images/default)")
      pAddVal(CONFIG_RUTA_ICONOS_PREDEFINIDOS_PLAN, False, cItemConfWeb.eTipo.Valor, True, "./iconos", "", "Ruta de la carpeta con los iconos predefinodos del plan para uso en diseño de herramientas plan (Por defecto ./iconos)")

      pAddVal(CONFIG_EXTENSION_ICONOS_WEB, False, cItemConfWeb.eTipo.Valor, True, ".png", "", "Extensión de los iconos de uso interno del plan (Por defecto .png)")
      pAddVal(CONFIG_EXTENSION_ICONOS_PREDEFINIDOS_PLAN, False, cItemConfWeb.eTipo.Valor, True, ".png", "", "Extension del juego de Iconos Predefinidos del plan para uso en diseño de herramientas plan (Por defecto .png)")

      ' CONFIG_DEBUG_DefValue.ToString gives "500", and the item starts off.
      pAddVal(CONFIG_DEBUG, False, cItemConfWeb.eTipo.BooleanoYValor, False, CONFIG_DEBUG_DefValue.ToString, "", "Permite el modo debug para ver las sqls y los mensajes del sistema. Aúnque esté habilitado el usuaro tendrá que entrar en la aplicación en modo de debug para que el mecanismo se active. En el segundo valor se define el límite de consultas que se van a guardar en el buffer. si se supera este límite se irán eliminando para no afectar el rendimiento de la aplicación")

      pAddVal(CONFIG_ISOLATION_LEVEL_NOLOCK, False, cItemConfWeb.eTipo.Booleano, False, String.Empty, "", "Deshabilita bloqueos en todas las consultas a Base de datos")

      ' Both ToString calls give "30", one for the value and one in the description.
      pAddVal(CONFIG_TIMESTAMP_CATALOGOS, False, cItemConfWeb.eTipo.Valor, False, CONFIG_TIMESTAMP_CATALOGOS_DefValue.ToString, "", "Define el timestamp para refrescar automáticamete los catalogos comunes que se guardan en memoria. El tiempo se define en minutos. Por defecto " & CONFIG_TIMESTAMP_CATALOGOS_DefValue.ToString & " min.")
      pAddVal(CONFIG_LABEL_WAIT, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Muestra la pantalla de espera en la ejecución de los botones. Si el resultado de la ejecución del botón es la descarga de un fiechor o una exportación a excel, en las propiedades de la etiqueta debe omitirse pues de lo contrario se quedaría premanente")
      pAddVal(CONFIG_DESARROLLO, False, cItemConfWeb.eTipo.BooleanoYValor, False, String.Empty, "", "Habilita las herramietas de desarrollo. Por defecto desahbilitado")

      pAddVal(CONFIG_RESPONSIVE, False, cItemConfWeb.eTipo.Booleano, False, String.Empty, "", "Habilita el uso de formularios responsive")

      ' The value is in days, 366 by default. According to its description, 0 keeps audit rows
      ' forever.
      pAddVal(CONFIG_AUDITORIA, False, cItemConfWeb.eTipo.BooleanoYValor, False, CONFIG_AUDITORIA_DefValue.ToString, "", "Habilita La Auditoría de Procesos. El valor determina Valor=Dias que se mantienenlos logs de auditoria en base de datos. por defecto son 366 Dias. El valor 0 sirve para indicar que no se deben borrar nunca")
      ' The Double 2 converts to "2" as the value and again when concatenated into the
      ' description.
      pAddVal(CONFIG_AUDITORIA_FECHA_ULTIMA_ACTIVIDAD, False, cItemConfWeb.eTipo.BooleanoYValor, False, CONFIG_AUDITORIA_FECHA_ULTIMA_ACTIVIDAD_defvalue, "", "Actualiza la fecha de la última actividad del usuario. Esta fecha se actualiza constantemente mientras el usuario está activo. con la latencia en minutos indicada (por defecto " & CONFIG_AUDITORIA_FECHA_ULTIMA_ACTIVIDAD_defvalue & " minutos ")

      pAddVal(CONFIG_NOMBRE_DE_APLICACION, False, cItemConfWeb.eTipo.Valor, True, CONFIG_NOMBRE_DE_APLICACION_defvalue, "", "Nombre de la aplicacion")
      pAddVal(CONFIG_PAGINA_DE_INICIO, False, cItemConfWeb.eTipo.Valor, True, CONFIG_PAGINA_DE_INICIO_DefValue, "", "Página de inicio de la aplicación")
      pAddVal(CONFIG_PAGINA_DE_FIN, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Página a la se redirecciona al finalizar")
      ' ToString gives "10", and the item starts off.
      pAddVal(CONFIG_CABECERATAB_DIVIDIR, False, cItemConfWeb.eTipo.BooleanoYValor, False, CONFIG_CABECERATAB_DIVIDIR_DEFVALUE.ToString, "", "Partir en varias lineas la cabecera cuando el número de tabs exceda del valor indicado")
      pAddVal(CONFIG_CABECERATAB_AYUDA, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Url del fichero de ayuda que se enlaza desde la cabecera")
      pAddVal(CONFIG_CABECERATAB_NOMBREUSUARIO, False, cItemConfWeb.eTipo.BooleanoYValor, True, "", "", "por defecto muestra el nombre del usuario conectado. Este texto se sustituye por el valor2  si existe. Si se deshabilita este elemento queda no visible")
      pAddVal(CONFIG_CABECERATAB_TITULOAPLIC, False, cItemConfWeb.eTipo.BooleanoYValor, True, String.Empty, "", "Muestra/oculta el título de la aplicación. en el valor se puede especificar el título")
      pAddVal(CONFIG_CABECERATAB_TITULOCONT, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Muestra u Oculta el titulo del contenido")

      pAddVal(CONFIG_CABECERATAB_LOGOUT, False, cItemConfWeb.eTipo.Booleano, True, String.Empty, "", "Muestra u Oculta el botón de desconectar")
      pAddVal(CONFIG_CABECERATAB_ESTILO, False, cItemConfWeb.eTipo.Valor, True, "default", "", "Define el estilo de la cabecera. Por defecto se usa el default. Otros estilos serán el clásico y el reducido")
      pAddVal(CONFIG_CABECERATAB_ACCOUNTINFO, False, cItemConfWeb.eTipo.Booleano, False, String.Empty, "", "Muestra la pantalla emergente con la información de la cuenta")

      ' The default is fixed text with a dot in 1.25, whatever the culture, unlike the defaults
      ' built with ToString. It must stay in step with
      ' cConfiguracionConversionPlan2Web.DefaultValue.
      pAddVal(CONFIG_SIZECONVERSION_PLAN2WEB, False, cItemConfWeb.eTipo.BooleanoYValor, False, "1000|1000|1.25", "", "Valores Utilizados para convertir las dimensiones del diseñador del web a Pixeles en Web. Los valores separados por Pipes son ValorParaAlto|ValorParaAncho|ValorParaFuente. Los valores por defecto(1000|1000|1.25). Utilizar con un Css Adaptado a estas medidas")
      ' The Decimal 8.5 goes through ToString twice, for the value and for the description, so
      ' both follow the current culture.
      pAddVal(CONFIG_SIZECONVERSION_ESTIMARTEXTO, False, cItemConfWeb.eTipo.Valor, False, CONFIG_SIZECONVERSION_ESTIMARTEXTO_DefValue.ToString, "", "Constante que se utiliza para estimar el tamaño del texto en la web. Necesario para la construcción de algunos elementos, la necesidad de saltos de línea y otros. Por defecto es " & CONFIG_SIZECONVERSION_ESTIMARTEXTO_DefValue.ToString)
      ' "20" appears both as the value and in the description.
      pAddVal(CONFIG_SIZECONVERSION_ANCHOBOTON, False, cItemConfWeb.eTipo.Valor, False, CONFIG_SIZECONVERSION_ANCHOBOTON_DefValue.ToString, "", "Constante que se utiliza para estimar el tamaño de los iconos de los controles en el Plan texto en la web. Necesario Necesario para cuando por CSS se cambian el tamaño de estos controles. Por defecto es " & CONFIG_SIZECONVERSION_ANCHOBOTON_DefValue.ToString)

      ' The Integer 300 is passed directly and stored as "300". It is also concatenated into the
      ' description.
      pAddVal(CONFIG_KEEPSESSIONALIVE, False, cItemConfWeb.eTipo.BooleanoYValor, False, CONFIG_KEEPSESSIONALIVE_defvalue, "", "Opción para mantener vivas las sesiones mientras esté el navegador abierto. El tiempo de refresco de sesión se estableece en segundos. Por defecto =" & CONFIG_KEEPSESSIONALIVE_defvalue)

      ' ModoAviso.Alert gives "alert", and the item starts enabled. The description lists alert,
      ' page and header after vbNewLine.
      pAddVal(CONFIG_AVISOS_SIN_LEER, False, cItemConfWeb.eTipo.BooleanoYValor, True, ModoAviso.Alert, "", "Mostrar avisos cuando hay actividades nuevas sin leer" & vbNewLine & " alert=mensaje alert del navegador, page=Página emergente, header=Aviso en la cabecera")
      pAddVal(CONFIG_LIMPIAR_SESSION_CONTIMEOUT, False, cItemConfWeb.eTipo.BooleanoYValor, True, CONFIG_SIZECONVERSION_ANCHOBOTON_DefValue, "", "Procedimiento para limpiar las variables de sesion en las ventanas popup emergentes")

      ' "_tab" is stored as the value text, and the item starts enabled.
      pAddVal(CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA, False, cItemConfWeb.eTipo.BooleanoYValor, True, "_tab", "", "Abre los procesos en una nueva página")
      pAddVal(CONFIG_ABRIR_FORMULARIO_EN_NUEVA_VENTANA, False, cItemConfWeb.eTipo.Booleano, False, String.Empty, "", "Abre los formularios que no son modales en una nueva página en vez de en un tab")

      pAddVal(CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA_EN_BUSQUEDAS, False, cItemConfWeb.eTipo.BooleanoYValor, True, "_tab", "", "En los resultados de búsqueda, abre un nuevo proceso en una página nueva")
      pAddVal(CONFIG_ABRIR_APLICACION_EN_NUEVA_VENTANA, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Abre la página inicial de la aplicación en una ventana nueva")

      pAddVal(CONFIG_BOTON_LISTAACTIVIDADES_ABRIRPROCESO, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Mostrar Botón Abrir Proceso en Nueva ventana")
      pAddVal(CONFIG_TITULO_ACTIVIDAD_ES_ASUNTO, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Pone el Asunto como título de la Actividad")

      pAddVal(CONFIG_MOSTRAR_TEXTO_ICONOS, True, cItemConfWeb.eTipo.Booleano, True, "", "", "¬Mostrar texto en los iconos")
      pAddVal(CONFIG_TREEVIEW_SCROLL, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Fuerza la barra de scroll en los treeview")
      pAddVal(CONFIG_PROCESO_USAR_TRANSACCIONES, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Permite deshabilitar las transacciones al avanzar un proceso. Usar solo en caso de que se utilicen interfases durante el proceso de avance de fase que puedan quedar bloqueadas por la transacción. ")
      pAddVal(CONFIG_PROCESO_GUARDAR_SOLO_CON_CONTROL_PROCESO, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Oculta los botones de guardar y guardary salir cuando no se tiene elcontrol del proceso")

      ' Stores "cabecera", enabled.
      pAddVal(CONFIG_VISTA_ARBOLES, False, cItemConfWeb.eTipo.Valor, True, CONFIG_VISTA_ARBOLES_defvalue, "", "Indica el modo de desplegar/colapsar los árboles:cabecera (Por defecto) o lateral")
      pAddVal(CONFIG_OCULTAR_ARBOL_AL_SELECCIONAR, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Oculta el arbol al seleccionar un Item")

      ' Enabled by default. "10" is the number of days logs are kept in the database, according to
      ' its description.
      pAddVal(CONFIG_LOGBD, False, cItemConfWeb.eTipo.BooleanoYValor, True, "10", "", "Habilita los Logs. Valor=Dias que se mantienenlos logs en base de datos")
      ' Off by default. The default text names the four pipe fields (days, folder, file name,
      ' types) instead of holding real values, and it embeds the [%fecha%] marker.
      pAddVal(CONFIG_LOG2FILE, False, cItemConfWeb.eTipo.BooleanoYValor, False, "dias Mantener Logs|Ruta con permiso de escritura|Nombre del fichero log[%fecha%].log|tipo1,tipo2...", "", "Habilita los Logs a fichero.")

      ' Uses the same "50" text as CONFIG_CAMPOFORMULARIO_PAGINACION.
      pAddVal(LISTAACTIVIDADES_PAGINAR_RESULTADOS, True, cItemConfWeb.eTipo.BooleanoYValor, True, CONFIG_CAMPOFORMULARIO_PAGINACION_DefValue, "", "¬Paginar los resultados de la busqueda y primer vistazo. Indique tamaño de página")
      pAddVal(LISTAACTIVIDADES_TRUNCAR_TEXTOS_LARGOS, True, cItemConfWeb.eTipo.BooleanoYValor, False, "500", "", "¬Truncar los textos largos en listas de resultados. Indique el tamaño máximo")

      ' Empty text, off. According to its description, without it the access properties are tried
      ' in priority order.
      pAddVal(CONFIG_TIPO_ACCESO, False, cItemConfWeb.eTipo.BooleanoYValor, False, String.Empty, "", "Indica el tipo de acceso sin ambiguedades. Si no se indica se usan las propiedades por orden de prioridad")
      pAddVal(CONFIG_TIPO_ACCESOWS, False, cItemConfWeb.eTipo.BooleanoYValor, False, String.Empty, "", "Indica el tipo de acceso para autenticarse en los web services. Si Se deshabilita la autenticación para los webservices no funcionará. (No afecta a mobilidad que tiene sus propios servicios). Formato : TipoAutenticacion|DuracionToken(en Minutos)")
      pAddVal(ASPX_DISABLED, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Deshabilita cualquier tipo de acceso a la aplicación")
      ' The only sign-in mode registered as enabled. Every other ASPX_DEF* entry starts disabled
      ' and takes effect only through an override.
      pAddVal(ASPX_DEFAULT, False, cItemConfWeb.eTipo.BooleanoYValor, True, "", "", "Modo de identificación por defecto del plan usando DNI/Password. En el valor se puede indicar el procedimiento de autenticación")
      pAddVal(ASPX_DEFAULT_PLAN_ALIAS, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Modo de identificación por defecto del plan usando Alias/Password. Utiliza el procedimiento de validación indicado en ASPX_DEFAULT ")
      pAddVal(ASPX_DEFALIAS, False, cItemConfWeb.eTipo.BooleanoYValor, False, defvalue_ASPX_DEFALIAS, "", "Modo de identificacion por alias. para DORNETEC")
      pAddVal(ASPX_DEFALIASNVMODE, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Modo de identificacion mixto por alias y usuarios por defecto validados en web-seal. para Rennevel-DORNETEC")
      pAddVal(ASPX_DEFUFLDAP, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Modo de identificacion para el LDAP de Unión Aldezo")
      pAddVal(ASPX_DEFDORMELIXLDAP, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Modo de identificación para el LDAP de Dormelix con las excepciones para City")

      pAddVal(ASPX_DEFAULTNEW, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Opción para que los nuevos usuarios cambiar la password. El valor permite especifiar el procedimiento almacenado para cambiar la password")
      ' The registered value text is the procedure name from ASPX_RESTABLECERPASSWORD_DefValue,
      ' and the item starts off.
      pAddVal(ASPX_RESTABLECERPASSWORD, False, cItemConfWeb.eTipo.BooleanoYValor, False, ASPX_RESTABLECERPASSWORD_DefValue, "", "Opción para reestablecer la password por un correo. En el valor se configura el nombre delprocedimiento almacenado que da de alta el correo por defecto PLAN_PC_REESTABLECERPASSWORD")
      pAddVal(ASPX_FORZARCAMBIOPASSWORD, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Despues de validar la valida la password comprueba si el usuario tiene marcad la opción de Cambiar la password. Si es así le redirecionará a la pantalla de cambio de password")
      pAddVal(ASPX_DEFWINDOWS, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Modo de identificación Windows")
      pAddVal(ASPX_DEFCERT, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Modo de identificaciónusando certificados. Indicar el procedimiento para completar validacion")
      pAddVal(ASPX_DEFCERTSENAIN, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Modo de identificaciónusando certificados para Valroria.")
      ' The doubled quotes in the description produce literal quote marks around the sample
      ' parameters.
      pAddVal(ASPX_DEFLDAP, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Modo de identificación conectandose a un LDAP. Parametros: Dominio|Path|UsersPath Por ejemplo: ""SOLSARO|LDAP://192.168.100.63|OU=ISolsaro,DC=solsaro,DC=local""")
      pAddVal(ASPX_DEFLDAP2, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Otro Modo de identificación conectandose a un LDAP. Parametros: Dominio|Path|UsersPath|ModoAutenticacion|Reintentos  Por ejemplo: ""SOLSARO|LDAP://192.168.100.63|OU=ISolsaro,DC=solsaro,DC=local"". Los modos de autenticacion son: none, secure, encryption, securesocketslayer, readonlyserver, anonymous, fastbind, signing, sealing, delegation, serverbind. Por defecto, reintentos = 0")
      pAddVal(ASPX_DEFLDAP3, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Otro Modo de identificación conectandose a un LDAP. Parametros: Dominio|Path|Plantilla IdUser|ModoAutenticacion|Reintentos  Por ejemplo: ""SOLSARO|LDAP://192.168.100.63|iusr=[SUSTITUIRUSUARIO],ou=usuarios,o=local"". Los modos de autenticacion son: none, secure, encryption, securesocketslayer, readonlyserver, anonymous, fastbind, signing, sealing, delegation, serverbind. En la plantilla de usuario se sustituirá la cadana [SUSTITUIRUSUARIO] por el código de usuario introducido. Por defecto, reintentos = 0")
      pAddVal(ASPX_DEFLDAP4IRIS, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Otro Modo de identificación conectandose a un LDAP. Parametros: Dominio|Path|TipoAutenticacion  Por ejemplo: 'SOLSARO|SERVER|negotiate'")
      pAddVal(ASPX_DEFLDAP_MULTIPLE, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Para intentar conectaarse con multiples LDAPS. Parámetros: Metodo para autentificarse con el LDAP: ASPX_DEFLDAP, ASPX_DEFLDAP2, ASPX_DEFLDAP3... |Nº de LDaps|Clave de opciones donde obtener su configuración. A esta clave se le concatenará un número secuencial hasta  llegar al nº de Ldaps definidos. en cada una de estas claves se espera encontrar la configuración correspondiente a cada uno de los ldaps")
      pAddVal(ASPX_CONTINGENCIA, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Método de validación en caso de contingencia")
      pAddVal(ASPX_DEFNVMODE, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "No identificación. se utiliza un usuario genérico para todo el mundo")
      pAddVal(ASPX_DEFSELVANOLDAP, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Autenticacion Para el LDap de SelvaNo")
      pAddVal(ASPX_DEFCALRETIA, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Autenticacion Para el LDap de CALRETIA")
      pAddVal(ASPX_DEFBC, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Autenticación Para motor de cumplimiento BC")
      pAddVal(ASPX_LUGARACCESOVARIABLE, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Habilita la opcion de lugar de aceso variable para selección entre varias bases de datos")
      pAddVal(ASPX_DEFSYSPROCESSREE, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Modo de identificacion para el LDAP de Sysprocess de Red electrica. Usuarios Externos ")
      pAddVal(ASPX_DEFPLANTOKEN, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Solo se puede acceder a la aplicación con token. ASPX_DEFTOKEN debe de estar habilitado. En el valor se indica opcionalmente la página donde obtener el token ")
      pAddVal(ASPX_DEFLINKGOOGLE, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "¬Autenticacion opcional Google. En la pantalla de login aparece la opción de autenticarse en google")
      ' ASPX_DEFTOKEN_Default_Value.ToString puts "48" into the description. The value text stays
      ' empty.
      pAddVal(ASPX_DEFTOKEN, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Permite autenticarse por token1: token con fecha de caducidad limitada. el token identifica al usuario. el valor2 indica las horas de validez del token (Por defecto " & ASPX_DEFTOKEN_Default_Value.ToString & ") puede cambiarse en los datos de cada token")
      ' ASPX_DEFWSCONTROL_Default_Value.ToString puts "16" into the description.
      pAddVal(ASPX_DEFWSCONTROL, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Habilita la página que permite la generacion de tokens para dornetec. el valor2 indica las horas de validez del token (Por defecto " & ASPX_DEFWSCONTROL_Default_Value.ToString & ") ")
      pAddVal(ASPX_DEFCUSTOM, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Autenticación personalizada Libreria")
      pAddVal(ASPX_KEEPCURRENTSESSION, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Si existe una sesión abierta omite la autenticación del usuario y abre la aplicación con esta sesión")
      pAddVal(ASPX_DEFAUTOALTA, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Provoca que el usuario que se ha validado por una entidad externa (Webseal, LDAP, etc.) pero que aún no existe en el plan, se de de alta automáticamente. En el valor se indica el procedimiento al que invocar para el alta del usuario. y a este procedimiento se le enviarán los siguientes parámetros: @Codigo varchar(50). A continuación separados por el carácter | se indica una lista de parámetros estos parámetros vienen determinados por el método de autenticación. Por defecto deshabilitado")
      pAddVal(ASPX_DEFAUTOACT, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Provoca que el usuario que se ha vaidado por una entidfad externa (Webseal, LDAP, etc.) pero que aúnno existe en el plan, se de de alta automáticamente. En el valor se indica el procedimiento al que invocar para el alta del usuario. y a este procedimiento se le enviarán los siguientes parámetros: @DNI int. Acontinuacion separados por el caracter | se indica una lista de parámetros estos parametros vienen determinados por el método de autenticacion. Por defecto deshabilitado")
      pAddVal(ASPX_REGISTRO_ACCESO, False, cItemConfWeb.eTipo.Valor, False, "", "", "Indica el modo de registrar el acceso del usuario")
      pAddVal(ASPX_DEFANAVWIN, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Habilita el modo de autenticación Para TALNEREX: Autenticación Windows y alta automática de usuarios")
      pAddVal(ASPX_DEFANAVWIN_S, False, cItemConfWeb.eTipo.Booleano, False, "", "", "")
      pAddVal(ASPX_DEFISBAN_BANKSPHERE, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Habilita el modo de autenticación por BANKSHERE para DALRETRA")

      ' Off by default with no value. Its description gives three pipe fields: retries, lock
      ' minutes, and mode 0, 1 or 2.
      pAddVal(ASPX_BLOQUEARPASSWORD, False, cItemConfWeb.eTipo.BooleanoYValor, False, String.Empty, "", "HAbilita las opciones de bloqueo de password. Valore: Nº Reintentos| Tiempo (en minutos) de bloqueo | Modo de bloqueo (0=Definitivo, 1=Fijo, 2=Incremental) ")

      ' Off by default. The value holds three pipe fields: key, captcha length (5 in the default)
      ' and character set.
      pAddVal(ASPX_CAPTCHA, False, cItemConfWeb.eTipo.BooleanoYValor, False, "123456|5|alphabetic", "", "Habilita y configura la validación de envío medianta CAPTCHA (realperson). La cadena debe tener el formato 'clave|longitud captcha|tipo caracteres' . Clave: Valor numérico para encriptar el captcha. Longitud: Número de caracteres a introducir. Tipo de caracteres: alphabetic o alphanumeric")

      pAddVal(LOGIN_TXTTITULO, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Título de la pantalla de Login")
      pAddVal(LOGIN_TXTSUBTITULO, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "sub-Título de la pantalla de Login")
      pAddVal(LOGIN_TXTTEXTOBIENVENIDA, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Mensaje de bienvenida de la pantalla de login")
      pAddVal(LOGIN_TXTPIEDEPAGINA, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Texto del pie de página de la pantalla de login")
      pAddVal(LOGIN_TXTINFO, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Texto Adicional informativo para pantalla de login")
      pAddVal(LOGIN_TXTCAMBIOPASSWORD, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Texto con las instrucciones para el cambio de password")
      ' The Integer default goes into the String value parameter and is stored as the text "16".
      ' The same implicit conversion applies to every numeric default passed in this position.
      pAddVal(LOGIN_MAXCHARPASSWORD, False, cItemConfWeb.eTipo.BooleanoYValor, False, LOGIN_MAXCHARPASSWORD_defValue, "", "Número máximo de caracteres en las passwords. por defecto:" & LOGIN_MAXCHARPASSWORD_defValue.ToString)
      pAddVal(LOGIN_MAXCHARLOGIN, False, cItemConfWeb.eTipo.BooleanoYValor, False, LOGIN_MAXCHARLOGIN_defValue, "", "Configuracion del login: MaNúmero máximo de caracteres. Por defecto:" & LOGIN_MAXCHARLOGIN_defValue.ToString)
      ' Enabled with empty value text. The default character set appears only in the description.
      pAddVal(LOGIN_CARACTERESVALIDOS, False, cItemConfWeb.eTipo.BooleanoYValor, True, String.Empty, "", "Caracteres válidos para el login de usuario. por defecto:1234567890abcçdefghijklmnñopqrstuvwxyz.-_@#")

      pAddVal(LOGIN_RECORDARPASSWORD_MOSTRAR, True, cItemConfWeb.eTipo.Booleano, False, String.Empty, "", "¬Recordar contraseña: mostrar")
      ' "43200" minutes is 30 days (43200 / 1440).
      pAddVal(LOGIN_RECORDARPASSWORD_MINUTOS, False, cItemConfWeb.eTipo.Valor, False, "43200", "", "¬Recordar contraseña: minutos")
      pAddVal(LOGIN_ENCRIPTARPASSWORD, False, cItemConfWeb.eTipo.Booleano, False, String.Empty, "", "¬Encripta la password en el envio de datos al servidor")

      ' Stores "BDPLAN", enabled. The description lists the storage codes after vbNewLine.
      pAddVal(CONFIG_FILE_STORAGE, False, cItemConfWeb.eTipo.Valor, True, CONFIG_TEXTHTML_INLINE_MAIL_FILES_defvalue_bdplan, "", "Establece el modo de almacenamiento de los ficheros: " & vbNewLine & " BDPLAN=Base de datos del plan, UFDOC=Documentum de Unión Aldezo, RUTADIR=Un directorio en una ruta determinada (Dorranix), RUTADIRV2=Un directorio en una ruta determinada (Mejorado), BBVALIVELINK = Integración con Livelink de DORNETEC ")
      ' "24" is in hours.
      pAddVal(CONFIG_FILE_TIME_TMP_FILES, False, cItemConfWeb.eTipo.Valor, True, "24", "", "Tiempo a mantener en el servidor los ficheros temporales (En Horas)")
      pAddVal(CONFIG_FILE_QUITARCARACTERES, False, cItemConfWeb.eTipo.Booleano, False, "24", "", "Quita acentos y caracteres especiales del nombre de los ficheros al descargarlos de la web." & vbNewLine & " Se han detectado problemas con el webseal de DORNETEC con algunos de estos archivos")
      pAddVal(CONFIG_FILE_MODO_PLAN3, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Modo de tratamiento de ficheros del Plan Clasico. Se cambio en las últimas versiones de Plan3. OJO!!!! No cambiar si es un proyecto antiguo pues podría dar error con los ficheros ya guardados.")
      pAddVal(CONFIG_FILE_RUTA_TMP_FILES, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Ruta en el servidor donde guardar los ficheros temporales. si no se especifica ninguna se utiliza la carpteta ./TmpFiles de la web. Debe ser la ruta Absoluta en el servidor y terminada en el caracter '\'")
      pAddVal(CONFIG_FILE_FIRMAELECTRONICA, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Activa la posibilidade de firma digital. No incluye configuracion pues esta se hace en la tabla de Opciones")
      pAddVal(CONFIG_FILE_FIRMAELEC_SIM, False, cItemConfWeb.eTipo.Booleano, False, "", "", "")

      ' The FORMATO_* entries pass True as the second argument, so each one is flagged editable
      ' per user (ModificableXDni).
      pAddVal(FORMATO_FECHA, True, cItemConfWeb.eTipo.Valor, True, FORMATO_FECHA_DefValue, "", "¬Formato de Fecha")
      pAddVal(FORMATO_FECHA_YEAR, True, cItemConfWeb.eTipo.Valor, True, FORMATO_FECHA_YEAR_DefValue, "", "¬Formato para el año de la Fecha (corto yy o largo yyyy) solo aplica si está habilitada el uso de la cultura del usuario")
      pAddVal(FORMATO_HORA, True, cItemConfWeb.eTipo.Valor, True, FORMATO_HORA_DefValue, "", "¬Formato de hora")
      pAddVal(FORMATO_HORASEG, True, cItemConfWeb.eTipo.Valor, True, FORMATO_HORASEG_DefValue, "", "¬Formato de hora con segundos")
      pAddVal(FORMATO_NOMBREUSUARIO, True, cItemConfWeb.eTipo.Valor, True, "0", "", "Formato para nombre y apellidos. 0=Apellido, Nombre. 1=Nombre Apellidos. Además puede modificarse en base de datos la funcion FormatoNombreUsuario")
      pAddVal(FORMATO_TEXTO_MAYUSCULAS, True, cItemConfWeb.eTipo.Booleano, False, "", "", "Que todos los campos Texto de la aplicación se guarden en mayusculas")
      pAddVal(FORMATO_TEXTO_CARACTERES_PROHIBIDOS, True, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Los caracteres indicados se eliminan de todos los campos texto")
      pAddVal(FORMATO_TEXTOLARGO_MAYUSCULAS, True, cItemConfWeb.eTipo.Booleano, False, "", "", "Que todos los campos Texto largo de la aplicación se guarden en mayusculas")

      ' Stores "TextoEs", editable per user and enabled.
      pAddVal(CONFIG_IDIOMA, True, cItemConfWeb.eTipo.BooleanoYValor, True, "TextoEs", "", "Idioma")
      pAddVal(CONFIG_IDIOMA_ANIADIR_NUEVAS, True, cItemConfWeb.eTipo.Booleano, False, "", "", "Añadir Automáticamente losnuevos textos precedidos por '¬' a la base de datos")

      ' Stores the country code "ES" as the value text.
      pAddVal(CONFIG_CULTURA, False, cItemConfWeb.eTipo.BooleanoYValor, True, CONFIG_CULTURA_Pais_DefValue, "", "Para usar la cultura en los campos numéricos")
      pAddVal(CONFIG_TIMEZONE, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Usa la zona horaria del usuario para mostrar ciertas fechas. por defecto, si el usuario no tiene especificada una zona horaria, se usa la inidicada en este parámetro o en su defecto la del sistema")

      ' ToString gives "30", and the item starts off.
      pAddVal(CONFIG_SESSIONSTATE_TIMEOUT, False, cItemConfWeb.eTipo.BooleanoYValor, False, CONFIG_SESSIONSTATE_TIMEOUT_defvalue.ToString, "", "Duración en minutos de las sesiones")
      ' ToString gives "3", and the item starts off.
      pAddVal(CONFIG_SESSIONSTATE_TIMEOUTWS, False, cItemConfWeb.eTipo.BooleanoYValor, False, CONFIG_SESSIONSTATE_TIMEOUTWS_defvalue.ToString, "", "Duración en minutos de las sesiones para la capa de web services que lo requieran")
      ' ToString gives "110", also repeated in the description.
      pAddVal(CONFIG_HTTPRUNTIME_EXECUTIONTIMEOUT, False, cItemConfWeb.eTipo.BooleanoYValor, False, CONFIG_HTTPRUNTIME_EXECUTIONTIMEOUT_defvalue.ToString, "", "Duración en segundos del tiempo máximo de respuesta en los Postback de la aplicación. Se indica en segundos. Por defecto:" & CONFIG_HTTPRUNTIME_EXECUTIONTIMEOUT_defvalue.ToString)
      ' ToString gives "10240", also repeated in the description.
      pAddVal(CONFIG_HTTPRUNTIME_MAXREQUESTLENGTH, False, cItemConfWeb.eTipo.BooleanoYValor, False, CONFIG_HTTPRUNTIME_MAXREQUESTLENGTH_defvalue.ToString, "", "Tamaño máximo en KB de los ficheros que se pueden subir por la web Por defecto :" & CONFIG_HTTPRUNTIME_MAXREQUESTLENGTH_defvalue.ToString & ". El valor máximo de este valor es variable dependiendo de la versión de IIS. Algunos valores: 4Mb=4096,8Mb=8192,10MB=10240,20Mb=204800,40Mb=41056")
      ' Stores "IE=EDGE", enabled.
      pAddVal(CONFIG_HTTPHEADERS_XUA_COMPATIBLE, False, cItemConfWeb.eTipo.BooleanoYValor, True, CONFIG_HTTPHEADERS_XUA_COMPATIBLE_defValue, "", "Añade la directiva X-UA-Compatible para ajusta la versión de visualización del navegador")
      ' "default" is stored as text, and the item starts enabled.
      pAddVal(CONFIG_JQUERY_VERSION, False, cItemConfWeb.eTipo.Valor, True, "default", "", "Establece la version del componente jquery. Posibles valores: 1 ó 3. Se recomienda dejar este valor vacío o 'deafault'. para que utilice la última versión disponible")
      pAddVal(CONFIG_JQUERY_UI_VERSION, False, cItemConfWeb.eTipo.Valor, True, "default", "", "Establece la version del componente jquery-ui. Posibles valores: 10 ó 12. Se recomienda dejar este valor vacío o 'deafault'. para que utilice la última versión disponible")
      pAddVal(CONFIG_BOOTSTRAP_VERSION, False, cItemConfWeb.eTipo.Valor, True, "default", "", "Establece la version debootstrap. Posibles valores: 3 o 4 Se recomienda dejar este valor vacío o 'deafault'. Opción por defecto: 3. ATENCIÓN: La versión 4 puede provocar diversos errores en la actualidad.")
      ' ToString gives "0", and the item starts off.
      pAddVal(CONFIG_TIMESTAMP_GC, False, cItemConfWeb.eTipo.BooleanoYValor, False, CONFIG_TIMESTAMP_GC_defValue.ToString, "", "Establece tiempo en minutos en los que invocar el garbage colector")

      ' Enabled by default. According to its description, it is a parameter so that it can be
      ' turned off if problems arise.
      pAddVal(CONFIG_BBDD_CLEARPOOL, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Borrar el pool de conexiones al cerrar la conexión con SLQ server. Por defecto habilitado. Se ha paremetrizado para poder deshabilitarlo si hay algún problema")

      'SEGURIDAD_CREDENCIALES
      'SEGURIDAD_TIPOS_DE_FICHERO_PROHIBIDOS
      pAddVal(SEGURIDAD_CREDENCIALES, False, cItemConfWeb.eTipo.BooleanoYValor, True, SEGURIDAD_CREDENCIALES_Default_Value, "", "Habilitar el uso de Credenciales y el tiempo de duración de la misma en horas")
      pAddVal(SEGURIDAD_TIPOS_DE_FICHERO_PROHIBIDOS, False, cItemConfWeb.eTipo.BooleanoYValor, True, "", "", "Lista de extensiones separadas por comas. si está habilitado solo se permite subir a la aplicación los tipos de fichero permitidos, si y aún asi hay ficheros enla lista se entenderá a la inversa se considera estos tipos como los únicos permitidos")

      pAddVal(SEGURIDAD_CUSTOMICSESSIONID, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Utilizar Un SessionIDAdicional que solo válido despues de autenticarse correctamente en la aplicación")
      pAddVal(SEGURIDAD_SOLO_MENSAJES_CODIFICADOS, False, cItemConfWeb.eTipo.Booleano, False, "", "", "WFinfo.aspx Solo permite mensajes codificados. Tambien permitiria los mensajes para los que exista credencial")
      pAddVal(SEGURIDAD_CARACTERES_PROHIBIDOS, False, cItemConfWeb.eTipo.BooleanoYValor, False, String.Empty, "", "Permite definir listas de caracteres o cadenas prohibidos separados por comas. Si está habilitado funciona como una lista negra. si no está habilitado y aún así tiene datos se cosidera una lista blanca.")
      pAddVal(SEGURIDAD_NOFRAME, False, cItemConfWeb.eTipo.BooleanoYValor, True, String.Empty, "", "Previene que la página pueda ser incluida en un frame.")

      pAddVal(CONFIG_CACHE_TIMEOUT, False, cItemConfWeb.eTipo.BooleanoYValor, False, "POR DEFECTO", "", "Habilita el uso de la cache en el navegador")
      pAddVal(CONFIG_CACHE_NOSTORE, False, cItemConfWeb.eTipo.Booleano, False, "", "", "si está habilitado elimina cualquier forma de cache en el equipo que use la aplicación. Desarrollado para Dormelix")

      pAddVal(CONFIG_REPOSITORIO_RECORDAR_ARBOL, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Recuerda el estado de los treeviews")
      ' ToString gives "100", which is also used in the description.
      pAddVal(CONFIG_REPOSITORIO_ARBOL_MAXCHAR_LINEA, False, cItemConfWeb.eTipo.Valor, False, CONFIG_REPOSITORIO_ARBOL_MAXCHAR_LINEA_DefValue.ToString, "", "Tamaño máximo en caracteres en la línea de un item del arbol del repositorio. Es un valor aproximado que se utiliza para poner saltos de linea y que el arbol pueda ajustarse. Por defecto habilitado a " & CONFIG_REPOSITORIO_ARBOL_MAXCHAR_LINEA_DefValue.ToString & " caracteres")


      'Parte de esquemas
      pAddVal(CONFIG_FORM_ORDENAR_CALCULOS, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Utilizar o no La columna orden para determinar el orden de ejecución de los calculos del formulario. Si no se ejecutarán en el orden de presentación. Antes de habilitar esta propiedad comprobar que existe en base de datos la columna orden")
      ' The value is the schema version as text, "1" by default. The description lists 0, 1 and 3.
      pAddVal(CONFIG_FORM_USAR_ESQUEMA_XML, False, cItemConfWeb.eTipo.Valor, True, CONFIG_FORM_USAR_ESQUEMA_XML_DefValue, "", "Utilizar el esquema XML en la carga de formularios. Para que sea operativo es necesario que los esquemas SQL de la base de datos existan y estén actualizados. Si el esquema XML no existe el formulario se cargará campo a campo de la base de datos. en el valor se indica la versión del esquema XML a utilizar. por defecto se usa la versión más básica: 1" & vbNewLine _
                                                                               & " 0 = Base dedatos (Solo para modo diseño) " & vbNewLine _
                                                                               & " 1 = Esquema XML del Plan 2 y Plan 3 enproporciones absolutas " & vbNewLine _
                                                                               & " 3 = Conversión de proporciones absolutas a modelo responsive")

      ' Stores "BDPLAN" as the schema location, off.
      pAddVal(CONFIG_FORM_USAR_ESQUEMA_XML_RUTA, False, cItemConfWeb.eTipo.Valor, False, CONFIG_TEXTHTML_INLINE_MAIL_FILES_defvalue_bdplan, "", "Indica la ruta donde se guarda el esquema XML. Indicar DPLAN cuando el esquema XML esté en Base de datos ")
      pAddVal(CONFIG_FORM_USAR_ESQUEMA_XML_DEV, False, cItemConfWeb.eTipo.Booleano, False, String.Empty, "", "Esquema XML para pruebas y desarrollo (No habilitar)")
      pAddVal(CONFIG_PARAMETROS_CONVERSION_BLOQUES, False, cItemConfWeb.eTipo.Valor, False, String.Empty, "", _
              "Parametros para conversion de formularios de proporciones absolutas a bloques. Los parámetros van separados por '|'." & vbNewLine & _
              " El orden es: ""Factor Uds.Plan a Pixels|100% Ancho en Pixels|Nº Columnas|Umbral|Umbral Misma fila|Factor convertir Caracteres a Pixels""." & vbNewLine & _
              "  Por defecto """ & cEsquemaXMLGenerador_Formulario_XML3.DEFAULT_CONFIG & """")
      pAddVal(CONFIG_FORM_MARCARERRORES, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Marca los campos del formulario que han producido un error. Por defecto habilitado")
      pAddVal(CONFIG_FORM_OCULTAR_TAB_UNICO, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Cuando debido a los calculos solo queda un tab visible, se oculta la barra de tabs.")
      pAddVal(CONFIG_FORM_TAB_CON_ENTER, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Habilita que se pueda tabular con la tecla enter. Por defecto deshabilitado")
      pAddVal(CONFIG_FORM_USAR_SQLCAMPOSVISTA, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Utiliza La propiedad SQLCamposVista en la generación de los campos-formulario")
      pAddVal(CONFIG_FORM_BOTONES_ASINCRONOS, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Habilita la ejecucion de los botones de forma asíncrona. Si el valor Asincrono del cálculo = 0, invalida esta opción ")

      'PArte de configuracion para los controles
      pAddVal(CONFIG_CAMPO_SELECTORARCHIVOS_MODIFICARNOMBRE, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Permitir modificar el nombre del fichero en el campo selector de archivos")
      pAddVal(CONFIG_CAMPO_SELECTORARCHIVOS_NORMALIZARNOMBRE, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Elimina del nombre de fichero los caracteres raros, acentos y signos de puntuación")

      pAddVal(CONFIG_CAMPOFORMULARIO_CONTADOR_DE_REGISTROS, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Muestra junto al título un contador con el número de registros")
      pAddVal(CONFIG_CAMPOFORMULARIO_EXPORT_XLS_NUEVAPAGINA, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Al Exportar un campo formulario a Excel hacerlo en otra página")
      pAddVal(CONFIG_CAMPOFORMULARIO_ORDENAR_COLUMNAS, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Ordenar columnas en los campos formulario")
      ' Stores "50", enabled. According to its description, a form field's own page size takes
      ' precedence.
      pAddVal(CONFIG_CAMPOFORMULARIO_PAGINACION, False, cItemConfWeb.eTipo.BooleanoYValor, True, CONFIG_CAMPOFORMULARIO_PAGINACION_DefValue, "", "Control de paginación para todos los campos formulario. el valor es el tamaño de página por defecto si no se indica en el campo frmulario en concreto (por defecto=50)")
      pAddVal(CONFIG_CAMPOFORMULARIO_PAGINACION_TEST, False, cItemConfWeb.eTipo.Booleano, True, New Boolean, "", "Pagina la consulta del campo formulario (EnPruebas)")
      pAddVal(CONFIG_CAMPOFORMULARIO_MOSTRARETIQUETAS, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Si Habilitado, Muestra en las tabla de datos las etiquetas del campo formulario para columnas y estas son operativas. Por defecto deshabilitado")
      pAddVal(CONFIG_CAMPOFORMULARIO_MOSTRARCAMPOSFORM, False, cItemConfWeb.eTipo.Booleano, False, "", "", "¬Muestra u oculta los campos formulario que pueda contener el formulario de columnas. Si se muestran, intenta sacar un contador de registros.")
      pAddVal(CONFIG_CAMPOFORMULARIO_MOSTRARELEMENTOSHTML, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Si Habilitado, Muestra en las tabla de datos losElementos HTML. Por defecto deshabilitado")
      pAddVal(CONFIG_CAMPOFORMULARIO_COLUMNASELECCION, False, cItemConfWeb.eTipo.Valor, True, CONFIG_CAMPOFORMULARIO_COLUMNASELECCION_DefValue, "", "Si Habilitado, Muestra en las tabla de datos losElementos HTML. Por defecto deshabilitado")
      pAddVal(CONFIG_CAMPOFORMULARIO_TITULO_MODAL, False, cItemConfWeb.eTipo.Valor, True, CONFIG_CAMPOFORMULARIO_TITULO_MODAL_DefValue, "", "Establece el nombre que aparecerá en la barra de titulo del formulario modal. -campo: Usa el nombre de la etiqueta del campo formulario; -externo: Usa el nombre externo del formulario de datos asociado. Por defecto: campo ")
      ' The Integer 3 is stored as the text "3". The item is off by default.
      pAddVal(CONFIG_CAMPOFORMULARIO_EXPANDGROUPS, False, cItemConfWeb.eTipo.BooleanoYValor, False, CONFIG_CAMPOFORMULARIO_EXPANDGROUPS_DefValue, "", "¬Establece el modo expandible por defecto de los campos formularios agrupados")
      ' Empty text, enabled. Export2ExcelMode holds the accepted texts.
      pAddVal(CONFIG_EXPORT_XLS_MODO, False, cItemConfWeb.eTipo.Valor, True, String.Empty, "", "Modo de Expotrar Excel de campos formulario. html o xlsx. Por defecto xlsx")
      pAddVal(CONFIG_EXPORT_XLS_SEPARADORDECIMAL, False, cItemConfWeb.eTipo.Valor, True, ",", "", "Caracter para el separador decimal en la exportación a excel")
      pAddVal(CONFIG_EXPORT_XLS_SEPARADORMILES, False, cItemConfWeb.eTipo.Valor, True, ".", "", "Caracter para el separador de Millares en la exportación a excel")


      pAddVal(CONFIG_EXPORT_CAMPOFORM_SEPARADORDECIMAL, False, cItemConfWeb.eTipo.Valor, True, ",", "", "Caracter que usan los campos formulario para separador de decimales")
      pAddVal(CONFIG_EXPORT_CAMPOFORM_SEPARADORMILES, False, cItemConfWeb.eTipo.Valor, True, ".", "", "Caracter que usan los campos formulario para separador de millares")
      pAddVal(CONFIG_EXPORT_CAMPOFORM_FORZARESTILO, False, cItemConfWeb.eTipo.BooleanoYValor, False, "", "", "Al importar a excel añade a todas las celdas las clausulas de estilo que se indiquen como parámetro.")
      ' The default, concatenar, is also what Clave2Value returns for unknown text, so an
      ' unrecognised override read through it behaves like the default.
      pAddVal(CONFIG_EXPORT_CAMPOFORM_NEWLINE_MODO, False, cItemConfWeb.eTipo.Valor, False, cCONFIG_EXPORT_CAMPOFORM_NEWLINE_MODO.Concatenar, "", "Define el modo de tratar los saltos de linea en un registro al exportar a excel. (default) Por defecto excel creará un registro por cada salto de línea. (concatenar) Intenta concatenar todas las líneas en una celda")

      ' Stores "max_width", off.
      pAddVal(CONFIG_CAMPOFORMULARIO_TAMANIOCOLUMNA, False, cItemConfWeb.eTipo.BooleanoYValor, False, CONFIG_CAMPOFORMULARIO_TAMANIOCOLUMNA_defValue, "", "Si Habilitado, Utililza el tamaño de los campos del formulario de campos del formulario de columnas para definir el tamaño de la columna. posibles valores min_width,max_width,same_width,auto. Si está habiliado por defecto es max_width. Si no, es auto")
      pAddVal(CONFIG_CAMPOFORMULARIO_ACORDEONDEPLEGARXDEFECTO, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Si Habilitado. Los campos formulario en modo acordeón muestran el primer registro desplegado")
      pAddVal(CONFIG_CAMPOFORMULARIO_MANTENER_SCROLL, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Mantiene la posición del scroll en campos formulario después de las recargas de página")
      ' Stores "inside", enabled.
      pAddVal(CONFIG_CAMPO_TEXTO_CONTADOR, False, cItemConfWeb.eTipo.BooleanoYValor, True, CONFIG_CAMPO_TEXTO_CONTADOR_defvalue, "", "Muestra en los campos Texto un contador con los caracteres que faltan por rellenar. En el valor se puede indicar la posición. top-right, inside, bottom-right, none. por defecto,inside")

      ' The Integer 120 is stored as "120" for each of the three timeouts, and all three start
      ' off.
      pAddVal(CONFIG_CALCULO_TIMEOUT, False, cItemConfWeb.eTipo.BooleanoYValor, False, PRIMERVISTAZO_CONSULTA_TIMEOUT_defvalue, "", "Timeout General de espera en las consultas SQL de los calculos En Segundos")
      pAddVal(CONFIG_ACCION_TIMEOUT, False, cItemConfWeb.eTipo.BooleanoYValor, False, PRIMERVISTAZO_CONSULTA_TIMEOUT_defvalue, "", "Timeout General de espera en las consultas SQL de las acciones En Segundos")
      pAddVal(CONFIG_CAMPOFORM_TIMEOUT, False, cItemConfWeb.eTipo.BooleanoYValor, False, PRIMERVISTAZO_CONSULTA_TIMEOUT_defvalue, "", "Timeout General de espera en las consultas SQL de los campos formulario")

      ' The description is built from the SelectorEmpleadoModo texts, so "classic" and
      ' "autocomplete" appear in it.
      pAddVal(CONFIG_SELECTOR_DE_EMPLEADOS_MODO, False, cItemConfWeb.eTipo.Valor, False, String.Empty, "", "Cambia la versión por defecto del selector de empleados. " & vbNewLine & SelectorEmpleadoModo.Clasico & ": Con todas sun fucionalidades, Favoritos, buscador,etc." & SelectorEmpleadoModo.Autocomplete & ": solo Campo Predicitivo")
      pAddVal(CONFIG_SELECTOR_DE_EMPLEADOS_ORGANIGRAMA, False, cItemConfWeb.eTipo.Booleano, False, String.Empty, "", "Muestra el organigrama en el selector de empleados. por defecto deshabilitado")
      pAddVal(CONFIG_SELECTOR_DE_EMPLEADOS_FAVORITOS, False, cItemConfWeb.eTipo.Booleano, False, String.Empty, "", "Muestra el favoritos en el selector de empleados. por defecto deshabilitado")
      pAddVal(CONFIG_SELECTOR_DE_EMPLEADOS_MOSTRARBAJAS, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Muestra u oculta los empleados de Baja en el selector de empleados")

      pAddVal(CONFIG_SELECTOR_ARCHIVOS_MARCA_ERROR, True, cItemConfWeb.eTipo.Booleano, False, "", "", "Marca los archivos con error. Pos Ejemplo si el campo archivo tiene nombre pero no hay archivo adjunto")
      pAddVal(CONFIG_SELECTOR_ARCHIVOS_COMPROBAR_ARCHIVO, True, cItemConfWeb.eTipo.Booleano, True, "", "", "Al guardar un archivo comprueba que este realmente guardaro en base de datos. Solo afecta cuando está activado algún sistema de almacenamiento de archivos que guarde el archivo o alguna información en base de datos")
      pAddVal(CONFIG_SELECTOR_ARCHIVOS_GUARDAR_AL_INCORPORAR, True, cItemConfWeb.eTipo.Booleano, False, "", "", "Al guardar un archivo Lo vuelca a base de datos indormelixmente. no espera a que se pulse el botón de guardar")
      pAddVal(CONFIG_SELECTOR_HORA, True, cItemConfWeb.eTipo.Valor, False, String.Empty, "", "Modo de selección de horas en los controles de hora y fecha/hora  disponibles: button y dropdown . separado por | Lapso de horas para el dropdown")

      ' Stores "BDPLAN", editable per user and enabled.
      pAddVal(CONFIG_TEXTHTML_INLINE_MAIL_FILES, True, cItemConfWeb.eTipo.Valor, True, CONFIG_TEXTHTML_INLINE_MAIL_FILES_defvalue_bdplan, "", "Ruta Relativa donde visualizar las imágenes embebidas asociadas a correos entrantes.  Si el valor e BDPLAN. busca las imágenes en base de datos en las tablas de email adjunto.")

      pAddVal(CONFIG_HTTPHEADERS_VIEWPORT, False, cItemConfWeb.eTipo.BooleanoYValor, True, String.Empty, "", "Añade las cabeceras al html para que la web sea visible en dispositivos mobiles Por defecto deshabilitado valor:initial-scale=1,width=device-width")

      'Codigo para opcion de configuracion
      pAddVal(CONFIG_UTIL_PAGINA_CONFIGURACION, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Habilitar esta página de configuracion")
      pAddVal(CONFIG_UTIL_SELECTOR_GENERAL, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Hablitar el selector general")

      ' Enabled by default. "1024" is the buffer size for the upload-by-URL feature.
      pAddVal(CONFIG_SUBIRFICHEROABBDD, False, cItemConfWeb.eTipo.BooleanoYValor, True, "1024", "", "Habilita la funcionalidad de subir ficheros a la web desde una llamada a una url. el parámetro indica el tamaño del buffer")

      'Configuracion de reporting services
      pAddVal(CONFIG_REPORTING_URL, False, cItemConfWeb.eTipo.Valor, True, String.Empty, "", "Configura la Url del El servidor de reporting services que usará la aplicación.")
      pAddVal(CONFIG_REPORTING_CREDENCIAL, False, cItemConfWeb.eTipo.BooleanoYValor, False, String.Empty, "", "Configura la credencial del usuario que se va a pasar al reporting service para generar el informe. El formato es : Dominio|Usuario|Password")
      pAddVal(CONFIG_REPORTING_EMBEBIDOSENIFRAME, False, cItemConfWeb.eTipo.Booleano, False, String.Empty, "", "Los Reportes Embebidos en un formulario los construye con un Iframe. Esto se hace así por la configuración de cache del citi que impide que funcione la importación en estos casos")
      'Configuracion para Jasper Report
      pAddVal(CONFIG_REPORTING_TIPO, False, cItemConfWeb.eTipo.Valor, True, CONFIG_REPORTING_TIPO_DefValue, "", "Indica el tipo de servidor. Posibles valores: reporting services,jasper reports. Por defecto:reporting services")
      pAddVal(CONFIG_REPORTING_JRAUTHMODE, False, cItemConfWeb.eTipo.Valor, True, CONFIG_REPORTING_JRAUTHMODE_DefValue, "", "JasperReports. Indica el tipo de autenticacion. Posibles valores: credentials,token. Por defecto:reporting services")
      ' Stores the pipe template, enabled. The description continues after vbNewLine.
      pAddVal(CONFIG_REPORTING_JRTOKEN_FORMAT, False, cItemConfWeb.eTipo.Valor, True, CONFIG_REPORTING_JRTOKEN_FORMAT_DefValue, "", "JasperReports. Indica formato del token para la autenticacion con Token. por defecto: u=[USER]|r=[ROLE]|o=[ORGANIZATION]|exp=[DATE]" & vbNewLine _
                                                                                                                                    & " Las cadenas [USER],[ROLE],[ORGANIZATION] y [DATE] se sustituirán por los valores parametrizados. Si se dejan fijos no se podrán modificar en las propiedades del elemento de diseño")
      pAddVal(CONFIG_REPORTING_JRTOKEN_DATEFORMAT, False, cItemConfWeb.eTipo.Valor, True, CONFIG_REPORTING_JRTOKEN_DATEFORMAT_DefValue, "", "JasperReports. Indica formato en el que indicar la fecha de caducidad del token. Por defecto: yyyyMMddHHmmss")
      ' ToString gives "4" for both the value and the description.
      pAddVal(CONFIG_REPORTING_JRTOKEN_HOURS, False, cItemConfWeb.eTipo.Valor, True, CONFIG_REPORTING_JRTOKEN_HOURS_DefValue.ToString, "", "JasperReports. Indica Las horas de validez del token. Por defecto: " & CONFIG_REPORTING_JRTOKEN_HOURS_DefValue.ToString)
      pAddVal(CONFIG_REPORTING_JRTOKEN_USER, False, cItemConfWeb.eTipo.Valor, True, CONFIG_REPORTING_JRTOKEN_USER_DefValue, "", "JasperReports. Prefijo del Usuario para indicar en el token. Por defecto: PLANUSER")
      pAddVal(CONFIG_REPORTING_JRTOKEN_ORG, False, cItemConfWeb.eTipo.Valor, True, String.Empty, "", "JasperReports. Organización para indicar en el token. Puede ir vacio si el servidor no soporta multiples organizaciones")
      pAddVal(CONFIG_REPORTING_JRTOKEN_ROLE, False, cItemConfWeb.eTipo.Valor, True, CONFIG_REPORTING_JRTOKEN_ROLE_DefValue, "", "JasperReports. Rol o lista de roles para la creación del token. Por defecto: ROLE_USER")

      ' The Boolean constant goes into the String value parameter, so it is stored as the text
      ' "True" rather than "1".
      pAddVal(CONFIG_REPORTING_JRTOKEN_PREAUTH, False, cItemConfWeb.eTipo.Booleano, True, CONFIG_REPORTING_JRTOKEN_PREAUTH_DefValue, "", "JasperReports. Si el token es preautenticado (1/0). Por defecto Habilitado")
      pAddVal(CONFIG_REPORTING_JRTOKEN_TOKENNAME, False, cItemConfWeb.eTipo.Valor, True, CONFIG_REPORTING_JRTOKEN_TOKENNAME_DefValue, "", "JasperReports. Parámetro para autenticación por token: Nombre del token. Por defecto: pp")

      pAddVal(CONFIG_MENUFACIL, False, cItemConfWeb.eTipo.Booleano, False, "", "", "¬Permitir que se muestre el ""menú fácil"" a los usuarios que lo dispongan.")
      pAddVal(CONFIG_INVOX, False, cItemConfWeb.eTipo.Booleano, False, "", "", "¬Habilita los servicios web y las funciones de integración con INBOX")

      pAddVal(CONFIG_CABECERA_MISC, False, cItemConfWeb.eTipo.Valor, False, "", "", "¬Varias opciones de configuración para visulizar la cabecera de la aplicación: Menú SiempreVisible(1/0) Pode defecto 1.")

      pAddVal(CONFIG_CABECERA_BUSCADOR, False, cItemConfWeb.eTipo.Booleano, False, "", "", "¬Habilita las funciones del buscador general de la cabecera.")

      pAddVal(CONFIG_PANELCONTROL_LANZADORES, False, cItemConfWeb.eTipo.BooleanoYValor, False, CONFIG_PANELCONTROL_LANZADORES_DefValue, "", "¬Habilita el botón de lanzadores en la cabecera con las acciones rápidas. En el valor 2 se configura el formulariod ereferencia. Por defecto panelcontrol.lanzadores")

      pAddVal(CONFIG_PANELCONTROL_CABECERA, False, cItemConfWeb.eTipo.BooleanoYValor, False, CONFIG_PANELCONTROL_CABECERA_DefValue, "", "¬Habilita los mensajes en la cabecera con las acciones más relevantes. En el valor 2 se configura el formulariod ereferencia. Por defecto panelcontrol.cabecera")

      pAddVal(PREF_DESPLEGAR_BIFURCACIONES, False, cItemConfWeb.eTipo.Booleano, True, "", "", "Muestra la barra de bifurcaciones desplegada por defecto. Se puede cambiar en la configuración de usuario")

      pAddVal(_CONFIG_DEV, False, cItemConfWeb.eTipo.Booleano, False, "", "", "Opcion de desarrollo")
      ' Enabled. The default message text starts with a space and ¬.
      pAddVal(CONFIG_MENSAJE_ERROR_USUARIO, False, cItemConfWeb.eTipo.BooleanoYValor, True, " ¬Se ha producido un error interno. Por favor contacte con soporte y facilite el código aquí indicado", "", "¬Mensaje de error simplificado que se muestra al usuario.")
   End Sub

   ''' <summary>
   ''' Convenience overload that always registers a fresh cItemConfWeb. Arguments are positional:
   ''' key, editable per user, item type, enabled flag, text value, DNI, description. Both overloads
   ''' are Overridable, so a subclass can intercept every registration the loader makes.
   ''' </summary>
   Protected Overridable Sub pAddVal(ByVal aClave As String, ByVal ModificableXDni As Boolean, ByVal Tipo As cItemConfWeb.eTipo, Optional ByVal aValue As Boolean = True,
                                     Optional ByVal aValue2 As String = "", Optional ByVal aDNI As String = "", Optional ByVal Descripcion As String = "")
      ' Each call creates a fresh item. When the optional arguments are omitted, the item is
      ' enabled, with empty text, empty DNI and an empty description.
      pAddVal(New cItemConfWeb(), aClave, ModificableXDni, Tipo, aValue, aValue2, aDNI, Descripcion)
   End Sub

   ''' <summary>
   ''' Fills and registers one item. The key is trimmed and upper-cased before it is stored, so "
   ''' config_css" and "CONFIG_CSS" land on the same entry. A Nothing key raises
   ''' NullReferenceException at Trim.
   ''' </summary>
   Protected Overridable Sub pAddVal(Item As cItemConfWeb, ByVal aClave As String, ByVal ModificableXDni As Boolean, ByVal Tipo As cItemConfWeb.eTipo, Optional ByVal aValue As Boolean = True,
                                     Optional ByVal aValue2 As String = "", Optional ByVal aDNI As String = "", Optional ByVal Descripcion As String = "")
      ' A subclass can pass its own cItemConfWeb instance to be filled, including a derived type.
      ' Nothing falls back to a plain new item.
      If Item Is Nothing Then Item = New cItemConfWeb
      ' Every field is set before the key lookup below, so the item is complete when it is added.
      Item.ModificableXDni = ModificableXDni
      Item.Tipo = Tipo
      ' Trim and ToUpper run with the current culture. Every key registered here is already plain
      ' ASCII capitals, so the normalisation leaves them unchanged.
      Item.Clave = aClave.Trim.ToUpper
      ' The Boolean argument becomes the enabled flag, Value, and the text argument becomes
      ' Value2.
      Item.Value = aValue
      Item.Value2 = aValue2
      ' XDNI is kept until a web.config override clears it.
      Item.XDNI = aDNI
      Item.Descripcion = Descripcion
      ' Registering a key that already exists replaces the earlier item instead of failing, so the
      ' last call for a key wins. Remove runs first so that Add never meets a key that is already
      ' present.
      If pItems.Contains(Item.Clave) Then
         ' Removes the earlier entry stored under the same key.
         pItems.Remove(Item.Clave)
      End If
      ' Stored under the normalised key, so Contains and Remove above must use the same upper-case
      ' form to find an earlier entry.
      pItems.Add(Item, Item.Clave)
   End Sub

   ''' <summary>
   ''' Applies web.config appSettings over the defaults. Each registered item is looked up under two
   ''' keys built from its upper-case key: "sysvm:" carries the text value (Value2) and "sysvl:" the
   ''' on/off flag (Value). appSettings keys that match no registered item are never read, so an
   ''' option must be registered in pCargaInicialConValoresXDefecto before web.config can override
   ''' it.
   ''' </summary>
   Public Overrides Sub Cargar_configuracion_WebCongif(aAppSettings As Specialized.NameValueCollection)
      ' Nothing leaves every item as registered, without raising an error.
      If aAppSettings Is Nothing Then
         Exit Sub
      End If

      ' Both strings are overwritten for every item before they are tested, so no value carries
      ' over between items.
      Dim s1 As String = String.Empty
      Dim s2 As String = String.Empty
      ' Walks pItems as filled by pCargaInicialConValoresXDefecto. Calling that loader again
      ' afterwards clears the collection, and every override applied here is lost.
      For Each Item As cItemConfWeb In pItems
         ' NameValueCollection.Get returns Nothing for an absent key and joins the values of a
         ' repeated key with commas. Item.Clave is already trimmed and upper-cased, so the
         ' appSettings key must use that form after the prefix unless the collection compares keys
         ' case-insensitively.
         s1 = aAppSettings.Get("sysvm:" & Item.Clave)
         ' For example, CONFIG_CSS is looked up as "sysvm:CONFIG_CSS" and "sysvl:CONFIG_CSS".
         s2 = aAppSettings.Get("sysvl:" & Item.Clave)
         ' Either key on its own is enough to touch the item. With only "sysvm:CONFIG_LOGBD" =
         ' "30" the item ends up enabled with Value2 "30", even though its registered flag may
         ' have been False. To set a value and keep the item off, "sysvl:" must be given as well.
         If Not cUtilCadena.IsNull(s1) _
         Or Not cUtilCadena.IsNull(s2) Then
            ' The flag is set to True first as a baseline, so giving only the value key always
            ' enables the item. An explicit "sysvl:" key then replaces this with the result of
            ' Str2Bool, called with False as its fallback argument.
            Item.Value = True
            If Not cUtilCadena.IsNull(s2) Then
               Item.Value = cUtilCadena.Str2Bool(s2, False)
            End If
            ' Value2 is replaced only when "sysvm:" is present. Giving only "sysvl:" toggles the
            ' item and keeps the registered default text.
            If Not cUtilCadena.IsNull(s1) Then
               ' The raw appSettings text is stored without trimming or validation, so " 30 "
               ' keeps its spaces.
               Item.Value2 = s1
            End If
            ' Any override from web.config clears XDNI, whichever of the two keys was given. Items
            ' with neither key keep the XDNI set at registration.
            Item.XDNI = String.Empty
         End If
      Next
   End Sub
End Class
