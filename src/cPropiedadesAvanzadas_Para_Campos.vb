' Defines the catalogue of advanced properties that a form field can carry. For each property it
' gives the string key, the default value, the editor type and any option list. It also covers the
' event calculations that run around insert, update and delete of campo formulario rows and around
' Kanban card moves. Todas_Las_Propiedades_Posibles_XDefecto builds that catalogue afresh on each
' call and reads three of the defaults from configuration through the cComunArea it receives.
' Exists, Insert, Update and Delete act only on a cCatalogProcesoCampo and return False for any
' other object or Nothing. Exists queries the designer property table itself, while the other
' three hand the work to the property object they receive.
Imports _Comunes
Imports _PWResources.cPwGlobalResources

''' <summary>
''' The attribute lets runtime serializers persist the fields of an instance. The many constants
''' declared below are compile-time values and are not part of that state.
''' </summary>
<Serializable()>
Public Class cPropiedadesAvanzadas_Para_Campos
    Inherits cPropiedadesAvanzadas


    ''' <summary>
    ''' Builds the instance from an XML item node. The node goes unchanged to the base constructor,
    ''' which does all the reading, and this class declares no instance fields of its own to set up.
    ''' </summary>
    Sub New(ByRef aXMLItemnode As Xml.XmlNode)
        MyBase.New(aXMLItemnode)
    End Sub

    ''' <summary>
    ''' Used when no stored XML exists yet, for example to call the catalogue method or to fill the
    ''' properties later through the base class.
    ''' </summary>
    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Default text for the SUBTIPO1_CFTXTSQLCONDICION_P1 entry. The [%IDENEJECUCION%] token is
    ''' kept literally in the default, and nothing in this class replaces it with a value.
    ''' </summary>
    Private Const WHEREXDEFECTO As String = "WHERE PADREID = [%IDENEJECUCION%]"
    ''' <summary>
    ''' Default for SUBTIPO1_CFTXTSQLORDEN_P2. Ordering by the ordinal 2 sorts on the second column
    ''' of the select list, so reordering the query's columns changes the sort without any edit to
    ''' this value.
    ''' </summary>
    Private Const ORDERXDEFECTO As String = "ORDER BY 2"
    ''' <summary>
    ''' Prepended to the labels, descriptions, group titles and option texts built in this class,
    ''' including the nested cProp_charcont list. A few catalogue labels use the raw key instead,
    ''' for example the autocomplete and tinymce entries. Changing this character changes all of the
    ''' prefixed strings at once.
    ''' </summary>
    Public Const GRUPO_SEPARATOR As String = "¬"

    ''' <summary>
    ''' Subtype group titles. Like the catalogue labels, each title text starts with
    ''' GRUPO_SEPARATOR.
    ''' </summary>
    Public Const GRUPO_SUBTIPO_CAMPO As String = GRUPO_SEPARATOR & "Subtipo para Campos generales"
    Public Const GRUPO_SUBTIPO_FORM As String = GRUPO_SEPARATOR & "Subtipo para Campos Formulario"
    Public Const GRUPO_SUBTIPO_FILE As String = GRUPO_SEPARATOR & "Subtipo para Selectores de Archivo"
    Public Const GRUPO_SUBTIPO1_CAMPO As String = GRUPO_SEPARATOR & "Subtipo1 para Campos Generales"
    Public Const GRUPO_SUBTIPO1_FORM As String = GRUPO_SEPARATOR & "Subtipo1 para Campos Formulario"


    ''' <summary>
    ''' Property keys begin here. The string value, not the constant's name, is the name handed to
    ''' CrearPAXDefecto in the catalogue method. Renaming a constant therefore leaves the registered
    ''' key alone, while editing its literal changes the key the entry is registered under.
    ''' </summary>
    Public Const PLACEHOLDER As String = "placeholder"
    Public Const WHITELIST As String = "whitelist"
    Public Const BLACKLIST As String = "blacklist"
    ''' <summary>
    ''' Constants written without As take their type from the literal, so these are Strings like the
    ''' ones that declare it. MAXLENGTH_FORNUMBERS is registered as a whole-number entry, and its
    ''' description ties it to codes stored as numbers.
    ''' </summary>
    Public Const MAXLENGTH_FORNUMBERS = "maxlength"
    Public Const MAXVALUE = "maxvalue"
    Public Const MINVALUE = "minvalue"
    Public Const NUMERICTXT = "numerictxt"
    ''' <summary>
    ''' Boolean key with default "0". According to the catalogue description, the field is still
    ''' shown as mandatory and the error message becomes the validator's job.
    ''' </summary>
    Public Const OMIT_MANDATORY_VALIDATION As String = "omitmandatoryval"
    Public Const CHARCONT = "charcont"
    Public Const JQUERYMASK = "jquerymask"
    ''' <summary>
    ''' Registered with default "1", so change tracking is on for a field unless that field turns it
    ''' off.
    ''' </summary>
    Public Const CHECK_IF_CHANGED = "check_if_changed"
    ''' <summary>
    ''' File-field Boolean with default "0". By its description, the upload waits for the save
    ''' action unless this key is set.
    ''' </summary>
    Public Const SAVE_INSTANTLY = "save_instantly"
    ''' <summary>
    ''' Both CSS class keys are SelectorEditable entries built from one shared option list object.
    ''' The catalogue method shows when the "right" option is added to that list.
    ''' </summary>
    Public Const CSSCLASS_LABEL As String = "cssclass_label"
    Public Const CSSCLASS As String = "cssclass"
    ''' <summary>
    ''' Registered as a Boolean, but with String.Empty as its default rather than "0". Its
    ''' description marks the field as neither read from nor written to the database.
    ''' </summary>
    Public Const COMPUTED As String = "computed"

    ''' <summary>
    ''' Column width keys for when the field appears as a column of a campo formulario table. The
    ''' catalogue registers all three as whole numbers with empty defaults in the panel-field group.
    ''' </summary>
    Public Const MINWIDTHCOL_PX As String = "minwidthcol_px"
    Public Const MAXWIDTHCOL_PX As String = "maxwidthcol_px"
    Public Const WIDTHCOL_PX As String = "widthcol_px"
    ''' <summary>
    ''' These two keys limit the control itself rather than a table column, and their descriptions
    ''' restrict them to responsive forms. The constant names end in an underscore but the literals
    ''' do not.
    ''' </summary>
    Public Const MINWIDTH_PX_ As String = "minwidth_px"
    Public Const MAXWIDTH_PX_ As String = "maxwidth_px"

    ''' <summary>
    ''' The visibility flags for the table and the Excel export, plus the sortable flag for a
    ''' column. The catalogue registers all three as Booleans defaulting to "1", so a column is
    ''' shown, exported and sortable until the field says otherwise.
    ''' </summary>
    Public Const CFCOLUMN_VISIBLE As String = "cfcolumn_visible"
    Public Const CFCOLUMN_VISIBLE_XLS As String = "cfcolumn_visible_xls"
    Public Const CFCOLUMN_ORDER As String = "cfcolumn_order"

    Public Const IMAGE_PDF_VIEWER = "image_pdf_viwer"
    ''' <summary>
    ''' Text key with an empty default. The catalogue description states that an empty value falls
    ''' back to the field name followed by DATOS, e.g. a field FOTO would use FOTODATOS.
    ''' </summary>
    Public Const FILE_DATACOLUMNNAME = "file_datacolumnname"

    ''' <summary>
    ''' Drag-and-drop upload defaults to "0", while download in read-only mode, declared next,
    ''' defaults to "1".
    ''' </summary>
    Public Const UPLOAD_FILEDROP = "upload_filedrop"
    Public Const READONLY_DOWNLOAD = "readonly_download"
    ''' <summary>
    ''' Boolean key with default "0". The description reserves it for decimals longer than 17 digits
    ''' counting the decimals, e.g. 12 integer digits plus 6 decimals gives 18 digits and needs it.
    ''' </summary>
    Public Const BIGECIMAL As String = "bigdecimal"

    ''' <summary>
    ''' Text overrides for the campo formulario grid controls. Each is registered as Texto with
    ''' String.Empty as its default in the custom-text group.
    ''' </summary>
    Public Const CAMPO_FORM_NEWTXT As String = "new_reg_txt"
    Public Const CAMPO_FORM_COUNTTXT As String = "count_reg_txt"
    Public Const CAMPO_FORM_DELOKTXT As String = "del_reg_ok"
    Public Const CAMPO_FORM_DELTOOLTIP As String = "del_reg_tooltip"
    Public Const CAMPO_FORM_DELTXTConfirm As String = "del_reg_txt_confirm"
    Public Const CAMPO_FORM_NEWTOOLTIP As String = "new_reg_tooltip"
    Public Const CAMPO_FORM_NOFILASTXT As String = "no_filas_txt"
    ''' <summary>
    ''' The show_header key and the showform_btn_* keys below are Booleans that the catalogue
    ''' defaults to "1". The header and the six edit-view buttons therefore start out visible.
    ''' fix_header also defaults to "1".
    ''' </summary>
    Public Const CAMPO_FORM_SHOW_HEADER As String = "show_header"
    Public Const CAMPO_FORM_SHOWFORM_BTN_SAVE As String = "showform_btn_save"
    Public Const CAMPO_FORM_SHOWFORM_BTN_OK_AND_EXIT As String = "showform_btn_save_and_exit"
    Public Const CAMPO_FORM_SHOWFORM_BTN_CANCEL As String = "showform_btn_cancel"
    Public Const CAMPO_FORM_SHOWFORM_BTN_SAVE_AND_NEW As String = "showform_btn_save_and_new"
    Public Const CAMPO_FORM_SHOWFORM_BTN_SAVE_AND_GO As String = "showform_btn_save_and_go"
    Public Const CAMPO_FORM_SHOWFORM_BTN_DELETE As String = "showform_btn_delete"
    Public Const CAMPO_FORM_SELECTED_COLUMN As String = "cf_selected_column" 'Por defecto: CONFIG_CAMPOFORMULARIO_COLUMNASELECCION "_SELECCIONADO"
    Public Const CAMPO_FORM_OPTIMICE_PAGINATION As String = "optimice_pagination"
    Public Const CAMPO_FORM_USE_SQLCAMPOSVISTA As String = "use_sqlcamposvista"
    ''' <summary>
    ''' Grouping keys for the result table. expandgroups and expandgroups_count are Booleans and
    ''' expandgroups_level is a whole number, all registered with empty defaults next to
    ''' SUBTIPO_CFNIVELDEAGRUPACION_P11.
    ''' </summary>
    Public Const CAMPO_FORM_EXPANDGROUPS As String = "expandgroups"
    Public Const CAMPO_FORM_EXPANDGROUPS_LEVEL As String = "expandgroups_level"
    Public Const CAMPO_FORM_EXPANDGROUPS_COUNT As String = "expandgroups_count"
    Public Const CAMPO_FORM_FIX_HEADER As String = "fix_header"
    ''' <summary>
    ''' The key selects the column sizing mode. The four constants after it become the option keys
    ''' of the pProp2 list in the catalogue, and the auto option is the default value.
    ''' </summary>
    Public Const CAMPO_FORM_ADJUST_COLUMNSIZELIKEFORM As String = "column_size_likeform"
    Public Const CAMPO_FORM_ADJUST_COLUMNSIZE_MinLikeForm As String = "min_width"
    Public Const CAMPO_FORM_ADJUST_COLUMNSIZE_MaxLikeForm As String = "max_width"
    Public Const CAMPO_FORM_ADJUST_COLUMNSIZE_SameLikeForm As String = "same_width"
    Public Const CAMPO_FORM_ADJUST_COLUMNSIZE_Auto As String = "auto"
    Public Const CAMPO_FORM_OVERFLOW_X As String = "overflow_x"
    ''' <summary>
    ''' A plain Boolean rather than a key. The catalogue turns it into the default string through
    ''' IIf, so False becomes "0".
    ''' </summary>
    Public Const CAMPO_FORM_OVERFLOW_X_defvalue As Boolean = False
    ''' <summary>
    ''' Boolean with default "0". Its description says the last column is expanded onto a row of its
    ''' own.
    ''' </summary>
    Public Const CAMPO_FORM_ROW_LAST_COLUMN As String = "row_last_column"

    ''' <summary>
    ''' Registered as a Selector with Nothing as its option list. Its description names the field
    ''' that receives files dropped in bulk.
    ''' </summary>
    Public Const CAMPO_FORM_UPLOADFILES_FIELD As String = "uploadfiles_field"
    ''' <summary>
    ''' Text key with an empty default that names the Excel file. It sits beside
    ''' SUBTIPO_CFEXPORTAREXCEL_P10, which defaults to "False".
    ''' </summary>
    Public Const CAMPO_FORM_FILENAME_XLSX As String = "filename_xlsx"

    ''Propiedades para la Vista Kanban
    Public Const CAMPO_FORM_KANBAN_CARD_ICON As String = "kanban_icon"
    ''' <summary>
    ''' These Kanban card keys are registered as Selector entries with Nothing as their option list.
    ''' Each one names a column that supplies the card's title, CSS, image or tooltip.
    ''' </summary>
    Public Const CAMPO_FORM_KANBAN_CARD_TITLE As String = "kanban_title"
    Public Const CAMPO_FORM_KANBAN_CARD_CSS As String = "kanban_css"
    Public Const CAMPO_FORM_KANBAN_CARD_IMAGE As String = "kanban_image"
    Public Const CAMPO_FORM_KANBAN_CARD_TOOLTIP As String = "kanban_tooltip"
    ''' <summary>
    ''' Lane text defaults to "¬No Asignado", written with the separator character inline instead of
    ''' through GRUPO_SEPARATOR. The Boolean for building the unassigned lane, declared next,
    ''' defaults to "1".
    ''' </summary>
    Public Const CAMPO_FORM_KANBAN_LANE_TXTNOASIGNADO As String = "kblane_deftitle"
    Public Const CAMPO_FORM_KANBAN_LANE_NOASIGNADO As String = "kblane_noasignado"


    'Propiedades proceso Agenda
    Public Const CAMPO_FORM_SET_AGENDA As String = "set_ag"
    ''' <summary>
    ''' Agenda keys, all registered as Booleans. set_ag, ag_tipo and ag_incorporar default to "0".
    ''' ag_preview, ag_marca, ag_visto and ag_visibilidad default to "1".
    ''' </summary>
    Public Const CAMPO_FORM_AGENDA_PREVIEW As String = "ag_preview"
    Public Const CAMPO_FORM_AGENDA_MARCA As String = "ag_marca"
    Public Const CAMPO_FORM_AGENDA_VISTO As String = "ag_visto"
    Public Const CAMPO_FORM_AGENDA_TIPO As String = "ag_tipo"
    Public Const CAMPO_FORM_AGENDA_VISIBILIDAD As String = "ag_visibilidad"
    Public Const CAMPO_FORM_AGENDA_MODOINCORPORAR As String = "ag_incorporar"

    'Editor html tynymce
    Public Const TINYMCE_CONFIG As String = "tinymce_config"
    ''' <summary>
    ''' Extra tinymce settings for the enabled and disabled states. They are registered as text with
    ''' empty defaults, and each key doubles as its own label.
    ''' </summary>
    Public Const TINYMCE_CONFIG_enabled As String = "tinymce_config_enabled"
    Public Const TINYMCE_CONFIG_disabled As String = "tinymce_config_disabled"
    ''' <summary>
    ''' Names the campo formulario that stores images attached in the HTML editor.
    ''' TINYMCE_IMG_CFSFILE then names the file field inside it.
    ''' </summary>
    Public Const TINYMCE_IMG_CF As String = "tinymce_img_campoform"
    Public Const TINYMCE_IMG_CFSFILE As String = "tinymce_img_campoform_sfile" 'Con cual de sus selectores de archivo trabaja dentro del campoform


    'Campo Fecha
    Public Const DATE_YEAR_RANGE_DefValue As Integer = 10
    ''' <summary>
    ''' Both year-range keys default to CStr(DATE_YEAR_RANGE_DefValue), i.e. "10". A new date field
    ''' thus lists 10 years back and 10 years forward in the year combo, per the catalogue
    ''' descriptions.
    ''' </summary>
    Public Const DATE_YEAR_RANGE_FROM As String = "year_range_from"
    Public Const DATE_YEAR_RANGE_TO As String = "year_range_to"
    ''' <summary>
    ''' These literals use camelCase names, unlike the snake_case keys around them. Their values are
    ''' free text: a date, a number of days, or offsets such as "+1m +7D".
    ''' </summary>
    Public Const DATE_DEFAULT_DATE As String = "defaultDate"
    Public Const DATE_MIN_DATE As String = "minDate"
    Public Const DATE_MAX_DATE As String = "maxDate"
    Public Const DATE_USER_TIMEZONE As String = "user_timezone" 'Vista a usuarios, En servidor - UTF
    ''' <summary>
    ''' hour_mode is registered as text with an empty default. Its description names the two
    ''' accepted modes, button and dropdown.
    ''' </summary>
    Public Const DATE_HOUR_MODE As String = "hour_mode"
    Public Const DATE_HOUR_MODE_Defvalue As String = "dropdown"
    Public Const DATE_HOUR_MINVALUE As String = "hour_minvalue"
    Public Const DATE_HOUR_MAXVALUE As String = "hour_maxvalue"
    ''' <summary>
    ''' Minutes between the hour options of a dropdown time picker. The catalogue default is
    ''' CStr(15), i.e. "15".
    ''' </summary>
    Public Const DATE_HOUR_DROPDOWN_LAPSE As String = "hour_dropdown_lapse"
    Public Const DATE_HOUR_DROPDOWN_LAPSE_DefValue As Integer = 15



    'Campo Usuario
    Public Const USERROL As String = "userrol"
    ''' <summary>
    ''' USERROL is a whole-number entry and USERSQL a Script entry. Both have empty defaults and,
    ''' per their descriptions, narrow the employee selector.
    ''' </summary>
    Public Const USERSQL As String = "usersql"
    ''' <summary>
    ''' The literal differs from the constant name. The default is "1" or "0", depending on
    ''' CONFIG_SELECTOR_DE_EMPLEADOS_MOSTRARBAJAS when the catalogue is built.
    ''' </summary>
    Public Const SELEMP_DROPUSERS As String = "selemp_include_ex"
    Public Const SELEMP_MODE As String = "selemp_mode" 'PRIVADA=/INST

    'Autocomplete
    Public Const AUTOCOMPLETE As String = "autocomplete"
    ''' <summary>
    ''' The autocomplete entries use the key itself as the label, with no GRUPO_SEPARATOR. Their
    ''' descriptions keep the prefix.
    ''' </summary>
    Public Const AUTOCOMPLETE_SCRIPT As String = "autocomplete_script"
    Public Const AUTOCOMPLETE_DELAY As String = "autocomplete_delay"
    ''' <summary>
    ''' The numeric _Defvalue constants here reach the catalogue through CStr. That gives "500" ms
    ''' of delay, "3" characters before a search, "3000" ms for the not-found message and "100"
    ''' results at most.
    ''' </summary>
    Public Const AUTOCOMPLETE_DELAY_Defvalue As Integer = 500
    Public Const AUTOCOMPLETE_AUTOFOCUS As String = "autocomplete_autofocus"
    ''' <summary>
    ''' The IIf in the catalogue turns True into the default string "1".
    ''' </summary>
    Public Const AUTOCOMPLETE_AUTOFOCUS_Defvalue As Boolean = True
    Public Const AUTOCOMPLETE_MINLENGTH As String = "autocomplete_minlength"
    Public Const AUTOCOMPLETE_MINLENGTH_Defvalue As Integer = 3
    Public Const AUTOCOMPLETE_NOTMATCHTXT As String = "autocomplete_notmatchtxt"
    Public Const AUTOCOMPLETE_NOTMATCHTXT_Defvalue As String = GRUPO_SEPARATOR & "Valor no encontrado"
    Public Const AUTOCOMPLETE_NOTMATCHTXT_MSGTIME As String = "autocomplete_notmatchtxt_msjtime"
    Public Const AUTOCOMPLETE_NOTMATCHTXT_MSGTIME_Defvalue As Integer = 3000
    Public Const AUTOCOMPLETE_MAXRESULTS As String = "autocomplete_maxresults"
    Public Const AUTOCOMPLETE_MAXRESULTS_Defvalue As Integer = 100
    ''' <summary>
    ''' Tooltip texts for the clean, cancel and edit buttons of the autocomplete control. Each has
    ''' an empty default.
    ''' </summary>
    Public Const AUTOCOMPLETE_CLEANTXT = "autocomplete_clean_txt"
    Public Const AUTOCOMPLETE_CANCELTXT = "autocomplete_cancel_txt"
    Public Const AUTOCOMPLETE_EDITTXT = "autocomplete_edit_txt"


    'Diagram
    Public Const DIAGRAM_CSS As String = "diagram_css"
    ''' <summary>
    ''' Default node titles for new diagrams, registered as text with empty defaults. DIAGRAM_CSS is
    ''' the one that uses its key as its label.
    ''' </summary>
    Public Const DIAGRAM_CENTRALTOPIC As String = "diagram_centraltopic"
    Public Const DIAGRAM_MAINTOPIC As String = "diagram_maintopic"
    Public Const DIAGRAM_SUBTOPIC As String = "diagram_subtopic"
    ''' <summary>
    ''' Names of the forms for editing phases and paths of a workflow diagram. Both are text with
    ''' empty defaults in the workflow diagram group.
    ''' </summary>
    Public Const DIAGRAMWF_FORMFS As String = "diagramwf_formfs"
    Public Const DIAGRAMWF_FORMRS As String = "diagramwf_formrs"



    'Propiedades Campo-Formulario Generales
    Public Const CFDC_NOMBRE As String = "CFDC_NOMBRE"
    ''' <summary>
    ''' Unlike the lower-case keys, these literals match their constant names. The CFDC_ entries the
    ''' catalogue registers are all built through cPropiedad_CFD_TABLA.
    ''' </summary>
    Public Const CFDC_CAMPO As String = "CFDC_CAMPO"
    Public Const CFDC_TITULO As String = "CFDC_TITULO"
    ''' <summary>
    ''' No As clause here, so the type comes from the literal, a String.
    ''' </summary>
    Public Const CFDC_OBLIGATORIO = "CFDC_OBLIGATORIO"
    Public Const CFDC_SOLOLECTURA As String = "CFDC_SOLOLECTURA"
    ''' <summary>
    ''' CFDC_SOLOLECTURA is a plain Boolean. CFDC_SOLOLECTURA_FORM is a Selector over
    ''' eSoloLecturaFormulario with default "0", which is TodasLasOperaciones.
    ''' </summary>
    Public Const CFDC_SOLOLECTURA_FORM As String = "CFDC_SOLOLECTURA_FORM"
    Public Const CFDC_TIPO As String = "CFDC_TIPO"
    Public Const CFDC_WIDTH As String = "CFDC_WIDTH"
    Public Const CFDC_HEIGHT As String = "CFDC_HEIGHT"
    ''' <summary>
    ''' Height for the responsive layout, kept separate from CFDC_HEIGHT. Both are whole numbers
    ''' with no default (Nothing).
    ''' </summary>
    Public Const CFDC_RHEIGHT As String = "CFDC_RHEIGHT"
    Public Const CFDC_COLORCAMPO As String = "CFDC_COLORCAMPO"
    Public Const CFDC_COLORLABEL As String = "CFDC_COLORLABEL"
    Public Const CFDC_VALORXDEFECTO As String = "CFDC_VALORXDEFECTO"
    Public Const CFDC_AYUDA As String = "CFDC_AYUDA"


    'Propiedades Específicas SubTipo
    Public Const SUBTIPO_SIZE_P1 As String = "SUBTIPO_SIZE" '"Subtipo_Size"
    ''' <summary>
    ''' SUBTIPO_SIZE_P1 is built with cPropiedad_Subtipo, but SUBTIPO_PASSWORD_P2 is built with
    ''' cPropiedad_Subtipo1. The factory used, not the key prefix, decides the property class.
    ''' </summary>
    Public Const SUBTIPO_PASSWORD_P2 As String = "SUBTIPO_PASSWORD" '"Subtipo_Password"

    ''' <summary>
    ''' Decimal places for numeric fields. The default is CStr(2), i.e. "2".
    ''' </summary>
    Public Const SUBTIPO_SIZE_DEC_P1 As String = "SUBTIPO_SIZE_DEC" '" Nº Decimales"

    ''' <summary>
    ''' Maximum upload size in KB, with no default (Nothing). The allowed-extension list declared
    ''' next defaults to String.Empty.
    ''' </summary>
    Public Const SUBTIPO_SIZE_FILE_P1 As String = "SUBTIPO_SIZE_FILE" '"Subtipo_Size_File"
    Public Const SUBTIPO_LISTAFICHEROSPERMITIDOS_P2 As String = "SUBTIPO_LISTAPERMITIDOS" '"Subtipo_Lista_Permitidos"
    Public Const SUBTIPO_FIRMAELECTRONICADEFICHEROS_P3 As String = "SUBTIPO_FIRMAELECTRONICADEFICHEROS" '"Firma Electrónica"

    Public Const SUBTIPO_SELECTORABIERTO_P1 As String = "SUBTIPO_SELECTORABIERTO" '"Campo Formulario Selector Abierto"
    Public Const SUBTIPO_SELECTORPERMITIRALTAS_P2 As String = "SUBTIPO_SELECTORPERMITIRALTAS" '"Campo Formulario Selector Alta"

    ''' <summary>
    ''' Names of the edit form and the columns form behind a campo formulario. Both are text with
    ''' empty defaults.
    ''' </summary>
    Public Const SUBTIPO_CFNOMBREFORMULARIO_P2 As String = "SUBTIPO_CFNOMBREFORMULARIO" '"Campo Formulario Nombre formulario"
    ''' <summary>
    ''' Modal height and width are whole numbers with Nothing as default. Both are registered in the
    ''' edit-form group.
    ''' </summary>
    Public Const SUBTIPO_CFALTOFORMULARIOMODAL_P3 As String = "SUBTIPO_ALTOFORMULARIOMODAL" '"Campo Formulario Alto de formulario modal"
    Public Const SUBTIPO_CFANCHOFORMULARIOMODAL_P4 As String = "SUBTIPO_CFANCHOFORMULARIOMODAL" '"Campo Formulario Ancho de formulario modal"
    Public Const SUBTIPO_CFNOMBREFORMULARIOCOLUMNAS_P6 As String = "SUBTIPO_CFNOMBREFORMULARIOCOLUMNAS"

    ''' <summary>
    ''' Logical-delete switch. Its default is CStr(False), the text "False", not "0".
    ''' </summary>
    Public Const SUBTIPO_CFCONBAJAS_P7 As String = "SUBTIPO_CFCONBAJAS" '"Subtipo Con Bajas"
    Public Const SUBTIPO_CFMODOSELECCION_P8 As String = "SUBTIPO_CFMODOSELECCION" '"Subtipo Modo Selección"

    'Itinerario 420045
    Public Const SUBTIPO_CFCONTADORDEREGISTROS_P9 As String = "SUBTIPO_CFCONTADORDEREGISTROS_P9" '"En este subtipo no estaba el contador de registros!"
    ''' <summary>
    ''' Default CStr(False), i.e. "False". The file-name key CAMPO_FORM_FILENAME_XLSX goes with it.
    ''' </summary>
    Public Const SUBTIPO_CFEXPORTAREXCEL_P10 As String = "SUBTIPO_CFEXPORTAREXCEL" '"En este subtipo no existía el correspondiente para la exportación a Excel"
    ''' <summary>
    ''' Whole number with no default, in the grouping group. Its description counts the columns the
    ''' result is grouped by.
    ''' </summary>
    Public Const SUBTIPO_CFNIVELDEAGRUPACION_P11 As String = "SUBTIPO_CFNIVELDEAGRUPACION" '"Indica por el nº de columnas por las que se desea agrupar el resultado"

    ''' <summary>
    ''' Page size is a whole number with no default, in the table group.
    ''' </summary>
    Public Const SUBTIPO_CFTAMANIODEPAGINA_P12 As String = "SUBTIPO_CFTAMANIODEPAGINA" '"En este subtipo no estaba la paginación configurada con el tamaño de la página"
    ''' <summary>
    ''' Selector built from eCampoFormularioModoFormularioemergente, minus ModalEnIframe. The
    ''' default is the numeric text of Modal.
    ''' </summary>
    Public Const SUBTIPO_CFMODOFORMULARIOEMERGENTE_P13 As String = "SUBTIPO_CFMODOFORMULARIOEMERGENTE" '"No existia en este subtipo la posibilidad de cambiar el modo de ejecución de la vista de edición del formulario (modal o acordeón)"
    ''' <summary>
    ''' Selector over eCampoFormularioModoInsercionNuevosRegistros. The default is the numeric text
    ''' of InsertarAlGrabar.
    ''' </summary>
    Public Const SUBTIPO_CFMODOINSERCIONNUEVOSREGISTROS_P14 As String = "SUBTIPO_CFMODOINSERCIONNUEVOSREGISTROS" '"No existia la posibilidad de establecer el modo en que se realizan las inserciones"
    ''' <summary>
    ''' Both this flag and SUBTIPO_CFVERTODOS_P17 sit in the table group. This one defaults to
    ''' "False" and the other to "True".
    ''' </summary>
    Public Const SUBTIPO_CFEXPANDIRALTO_P15 As String = "SUBTIPO_CFEXPANDIRALTO" '"Faltaba la posibilidad de activar esta propiedad desde el diseñador del campo formulario"
    ''' <summary>
    ''' Free-text name of the procedure for asynchronous loading, with an empty default.
    ''' </summary>
    Public Const SUBTIPO_CFPROCEDIMIENTOFORMULARIOASINCRONO_P16 As String = "SUBTIPO_CFPROCEDIMIENTOFORMULARIOASINCRONO"
    Public Const SUBTIPO_CFVERTODOS_P17 As String = "SUBTIPO_CFVERTODOS_P17" '"Se hacen visibles todos los registros"
    Public Const SUBTIPO_CFVALIDARGRIDENCAMBIODEPAGINA_P18 As String = "SUBTIPO_CFVALIDARGIRDENCAMBIODEPAGINA" '"Esta propiedad está relacionada con el permiso 10 del formulario representado. Indica si se debe someter a validación de integridad el formulario (si no se vuelven los datos de ese registro a su valor original, cuando el estado del formulario no está consistente."

    'La siguente propiedad es genera TextArea usando la propiedad SUBTIPO_SIZE para determinar el nº máximo de caracteres permitidos
    Public Const SUBTIPO1_TEXTAREAEXPANDIBLE_P2 As String = "SUBTIPO1_TEXTBOXEXPANDIBLE"
    ''' <summary>
    ''' Width and height of the expandable textarea. Both are whole numbers with no default, set
    ''' next to the SUBTIPO1_TEXTAREAEXPANDIBLE_P2 switch that defaults to "False".
    ''' </summary>
    Public Const SUBTIPO1_TEXTAREAEXPANDIBLE_ANCHO_P3 As String = "SUBTIPO1_TEXTBOXEXPANDIBLE_ANCHO"
    Public Const SUBTIPO1_TEXTAREAEXPANDIBLE_ALTO_P4 As String = "SUBTIPO1_TEXTBOXEXPANDIBLE_ALTO"

    'ItI 422755
    Public Const SUBTIPO1_CFTXTSQLCONDICION_P1 As String = "SUBTIPO1_CFTXTSQLCONDICION"
    ''' <summary>
    ''' These subtype1 keys hold SQL fragments. The order clause defaults to ORDERXDEFECTO and the
    ''' condition to WHEREXDEFECTO. The edit action is a Script with an empty default.
    ''' </summary>
    Public Const SUBTIPO1_CFTXTSQLORDEN_P2 As String = "SUBTIPO1_CFTXTSQLORDEN"
    Public Const SUBTIPO1_CFSQLACCIONALEDITAR_P3 As String = "SUBTIPO1_CFSQLACCIONALEDITAR"
    'Fin ItI 422755


    ''Propiedades Calculo Campo

    Public Const CFDCC_CALCULO_0_1_3 As String = "CFDCC_CALCULO"
    Public Const CFDCC_HOVER_4 As String = "CFDCC_HOVER"
    ''' <summary>
    ''' Each CFDCC key is paired in the catalogue with one eTipoEventoCampo value. That pairing, not
    ''' the number in the name, selects the event.
    ''' </summary>
    Public Const CFDCC_ACCION_AL_PULSARNUEVO_104 As String = "CFDCC_ACCION_AL_PULSARNUEVO_104"
    Public Const CFDCC_ACCION_ANTES_DE_GUARDAR_107 As String = "CFDCC_ACCION_ANTES_DE_GUARDAR_107"
    ''' <summary>
    ''' The key text reads ACCION, though the constant says VALIDAR. Anything comparing keys has to
    ''' use the text as written.
    ''' </summary>
    Public Const CFDCC_VALIDAR_ANTES_DE_ELIMINAR_102 As String = "CFDCC_ACCION_ANTES_DE_ELIMINAR_102"


    ''' <summary>
    ''' The instead-of keys. Per their descriptions, their calculations replace the default INSERT,
    ''' UPDATE or DELETE of a campo formulario row.
    ''' </summary>
    Public Const CFDCC_EN_VEZ_DE_INSERTAR_110 As String = "CFDCC_EN_VEZ_DE_INSERTAR_110"
    Public Const CFDCC_EN_VEZ_DE_MODIFICAR_109 As String = "CFDCC_EN_VEZ_DE_MODIFICAR_109"
    Public Const CFDCC_EN_VEZ_DE_ELIMINAR_111 As String = "CFDCC_EN_VEZ_DE_ELIMINAR_111"


    ''' <summary>
    ''' Keys for calculations after insert, update or delete, plus the one run when editing is
    ''' cancelled.
    ''' </summary>
    Public Const CFDCC_DESPUES_DE_INSERTAR_105 As String = "CFDCC_DESPUES_DE_INSERTAR_105"
    Public Const CFDCC_DESPUES_DE_MODIFICAR_108 As String = "CFDCC_DESPUES_DE_MODIFICAR_108"
    Public Const CFDCC_DESPUES_DE_ELIMINAR_103 As String = "CFDCC_DESPUES_DE_ELIMINAR_103"
    Public Const CFDCC_CANCELAR_EDICION_106 As String = "CFDCC_CANCELAR_EDICION_106"

    '' Kanban
    Public Const CFDCC_FORMULARIO_VALIDAR_DATOS_KANBAN_153 As String = "CFDCC_FORMULARIO_VALIDAR_DATOS_KANBAN_153"
    ''' <summary>
    ''' This literal has no CFDCC_ prefix, and the literal for CFDCC_MOVER_KANBAN_CARD_151 drops the
    ''' word CARD. Keys are the texts as written.
    ''' </summary>
    Public Const CFDCC_VALIDAR_ANTES_DE_MOVER_KANBAN_CARD_150 As String = "VALIDAR_ANTES_DE_MOVER_KANBAN_CARD_150"
    Public Const CFDCC_MOVER_KANBAN_CARD_151 As String = "CFDCC_MOVER_KANBAN_151"
    Public Const CFDCC_DESPUES_DE_MOVER_KANBAN_CARD_152 As String = "CFDCC_DESPUES_DE_MOVER_KANBAN_CARD_152"


    'PROPIEDADES PROCESO POR LOTES
    Public Const CAMPO_FORM_SQL_COLUMNA As String = "SQL_COLUMNAS"

    ''' <summary>
    ''' Holds the allowed positions of the character counter and the option list the CHARCONT
    ''' selector shows.
    ''' </summary>
    Public Class cProp_charcont
        Public Const NONE As String = "none"
        Public Const INSIDE As String = "inside"
        Public Const TOP_RIGHT As String = "top-right"
        Public Const BOTTOM_RIGHT As String = "bottom-right"
        ''' <summary>
        ''' Builds a new list on each call, so callers may change it freely. SortedList orders by
        ''' key, so the options come out as "", bottom-right, inside, none, top-right, whatever the
        ''' order of the Add calls. A repeated key would make Add throw.
        ''' </summary>
        Public Shared Function GetList() As SortedList(Of String, String)
            Dim i = New SortedList(Of String, String)
            ' The empty key gives the selector a blank choice. CHARCONT is registered with a
            ' Nothing default, so no position is chosen at first.
            i.Add(String.Empty, String.Empty)
            i.Add(NONE, GRUPO_SEPARATOR & "No mostrar")
            i.Add(INSIDE, GRUPO_SEPARATOR & "Dentro")
            i.Add(TOP_RIGHT, GRUPO_SEPARATOR & "Superior derecha")
            i.Add(BOTTOM_RIGHT, GRUPO_SEPARATOR & "Inferior derecha")
            Return i
        End Function
    End Class


    ''' <summary>
    ''' Batch-process keys. data_origin and data_fixed are text with empty defaults and describe
    ''' data sources outside the database.
    ''' </summary>
    Public Const DATA_ORIGIN As String = "data_origin"
    Public Const DATA_FIXED As String = "data_fixed"
    Public Const LOAD_SNIPPET As String = "load_snippet"

    ''' <summary>
    ''' Template shown with the load/formula calculation. It lists the expected columns in order:
    ''' value, write flag, NULL, visible flag, message, mandatory flag, mark 0 to 3, CSS class. The
    ''' angle brackets are written as &amp;lt; and &amp;gt;, so the text is meant for HTML display.
    ''' </summary>
    Public Const HELP_CALC_LOAD = "SELECT &lt;VALOR&gt; , [Escritura = 1/0] , [NULL] , [Visible = 1/0] , '[Mensaje]' , [Obligatorio = 1/0] , [Marca = 0(Error) / 1(Aviso) / 2(Destacado) / 3(Sin Marca)] , '[CssClass]'"

    ''' <summary>
    ''' HTML help for the mask key. vbCrLf separates the markup lines. The list explains that
    ''' optional parts go in square brackets and documents the symbols 9, A and S, followed by
    ''' sample masks.
    ''' </summary>
    Private Const HELP_JQUERY_MASK As String = "" _
        & "<h3> <a href='http://igorescobar.github.io/jQuery-Mask-Plugin/docs.html'>Documentación</a></h3>" & vbCrLf _
        & "Para que una propiedad sea opcional se indica entre corchetes" & vbCrLf _
        & "<ul>" & vbCrLf _
        & "<li> <strong> 9: </strong> numerico (0-9)" & vbCrLf _
        & "<li> <strong> A: </strong> Alfanumérico (0-9a-zA-Z)" & vbCrLf _
        & "<li> <strong> S: </strong> Solo caracteres (a-zA-Z)" & vbCrLf _
        & "</ul>" & vbCrLf _
        & "<hr/>" & vbCrLf _
        & "<strong>Ejemplos</strong>" & vbCrLf _
        & "<ul>" & vbCrLf _
        & "<li> <strong> redmoon [000] </strong>" & vbCrLf _
        & "<li> <strong> 00 dias </strong>" & vbCrLf _
        & "<li> <strong> (00) 000-000 </strong>" & vbCrLf _
        & "<li> <strong> 00/00/0000 </strong>" & vbCrLf _
        & "<li> <strong> 00:00:00 </strong>" & vbCrLf _
        & "<li> <strong> 00.000.000/0000-00 </strong>" & vbCrLf _
        & "<li> <strong> 0000 0000 0000 0000 </strong>" & vbCrLf _
        & "</ul>"

    ''' <summary>
    ''' Returns a new cListaDePropiedades with one entry per supported property. Each entry is made
    ''' by a CrearPAXDefecto factory taking the group, key, default, editor type, a flag, label,
    ''' description, option list and a final flag. The factory class chosen, such as
    ''' cPropiedad_CFD_TABLA, cPropiedadAvanzada, cPropiedad_Subtipo, cPropiedad_Subtipo1,
    ''' cPropiedad or cPropiedad_CalculoCampo, fixes the kind of entry. aCom supplies three defaults
    ''' that depend on configuration.
    ''' </summary>
    Public Overrides Function Todas_Las_Propiedades_Posibles_XDefecto(ByVal aCom As cComunArea) As cListaDePropiedades


        ' A fresh list is created per call. Configuration-driven defaults reflect the values at
        ' call time, and changes by one caller do not reach another caller's list.
        Dim LaListaDiccionarios As New cListaDePropiedades


        'Propiedades Obligatorias Para cualquier Campo
        LaListaDiccionarios.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDC_NOMBRE, Nothing _
                                                       , cPropiedad.eTipoValor.Texto, False, GRUPO_SEPARATOR & "Formulario", GRUPO_SEPARATOR & "Nombre del formulario que contiene el elemento", Nothing, False))
        ' The internal name and type, like the form name before them, are Texto entries with
        ' Nothing as default in the definition group. The title that follows passes True for both
        ' flags.
        LaListaDiccionarios.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDC_CAMPO, Nothing _
                                                       , cPropiedad.eTipoValor.Texto, False, GRUPO_SEPARATOR & "Nombre interno", GRUPO_SEPARATOR & "Nombre interno del campo.", Nothing, False))
        LaListaDiccionarios.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDC_TIPO, Nothing _
                                                      , cPropiedad.eTipoValor.Texto, False, GRUPO_SEPARATOR & "Tipo", GRUPO_SEPARATOR & "Tipo del campo", Nothing, False))

        ''Propiedades Generales para cualquier Campo
        LaListaDiccionarios.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDC_TITULO, Nothing _
                                                       , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Título", GRUPO_SEPARATOR & "Título o texto para la etiqueta del campo", Nothing, True))

        ' Booleans are given as the strings "0" and "1" here, so the mandatory and read-only flags
        ' start off.
        LaListaDiccionarios.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDC_OBLIGATORIO, "0" _
                                                       , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Obligatorio", GRUPO_SEPARATOR & "Establece si el campo es por defecto de obligatorio", Nothing, True))
        LaListaDiccionarios.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDC_SOLOLECTURA, "0" _
                                                       , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Solo Lectura", GRUPO_SEPARATOR & "Establece si el campo es por defecto de solo-lectura", Nothing, True))

        ' The option list for CFDC_SOLOLECTURA_FORM is keyed by the enum's numeric value converted
        ' to text. Because SortedList compares strings, the order is 0, 1, 10, 12, 2, 4, 6, 8.
        Dim lProps As New SortedList(Of String, String)
        ' [Enum].GetValues returns every declared member. If two members ever shared a value, Add
        ' would raise a duplicate-key exception and the whole catalogue call would fail.
        For Each it As eSoloLecturaFormulario In [Enum].GetValues(GetType(eSoloLecturaFormulario))
            ' CInt(it) is an Integer placed in a String key, which needs implicit conversion. The
            ' value is the member's name, e.g. key "6" with text SoloAniadir.
            lProps.Add(CInt(it), it.ToString)
        Next
        ' The default "0" matches the key produced for TodasLasOperaciones.
        LaListaDiccionarios.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDC_SOLOLECTURA_FORM, "0" _
                                                           , cPropiedad.eTipoValor.Selector, True, GRUPO_SEPARATOR & "Solo Lectura", GRUPO_SEPARATOR & "Establece si el campo es por defecto de solo-lectura", lProps, False))

        ' Pixel sizes with Nothing as default, built through cPropiedad_CFD_TABLA. The two
        ' responsive width limits that follow use cPropiedadAvanzada and String.Empty instead.
        LaListaDiccionarios.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDC_HEIGHT, Nothing _
                                                           , cPropiedad.eTipoValor.NumeroEntero, False, GRUPO_SEPARATOR & "Alto", GRUPO_SEPARATOR & "Alto en pixels del control", Nothing, False))
        LaListaDiccionarios.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDC_RHEIGHT, Nothing _
                                                           , cPropiedad.eTipoValor.NumeroEntero, False, GRUPO_SEPARATOR & "Alto (Responsive)", GRUPO_SEPARATOR & "Alto en pixels del control (Modelo responsive)", Nothing, False))
        LaListaDiccionarios.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDC_WIDTH, Nothing _
                                                           , cPropiedad.eTipoValor.NumeroEntero, False, GRUPO_SEPARATOR & "Ancho", GRUPO_SEPARATOR & "Ancho en pixels del control", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, MINWIDTH_PX_, String.Empty _
                                                           , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Ancho mínimo", GRUPO_SEPARATOR & "Ancho mínimo en pixels. Solo aplica en formularios responsive", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, MAXWIDTH_PX_, String.Empty _
                                                          , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Ancho máximo", GRUPO_SEPARATOR & "Ancho máximo en pixels. Solo aplica en formularios responsive", Nothing, False))


        ' Tooltip text for the field, with an empty default.
        LaListaDiccionarios.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDC_AYUDA, String.Empty _
                                                           , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Tooltip", GRUPO_SEPARATOR & "Tooltip de descripción o de ayuda", Nothing, False))


        ' Defaults to "0", so the usual mandatory check stays in force unless a field opts out.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, OMIT_MANDATORY_VALIDATION, "0" _
                                                            , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Omitir Validación Obligatorio", GRUPO_SEPARATOR & "El campo se muestra como obligatorio, pero se deberá controlar en el validador el mensaje de error", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, CHECK_IF_CHANGED, "1" _
                                                           , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Comprueba Cambios", GRUPO_SEPARATOR & "Controla si el campo se ha tocado para mandar un mensaje de advertencia en caso de que se quiera salir del formulario", Nothing, False))


        ' The collection initializer seeds the list with one blank option keyed by String.Empty.
        Dim pProp As New SortedList(Of String, String) From {{String.Empty, String.Empty}}
        ' This call receives pProp while it still holds only the blank option.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, CSSCLASS, String.Empty _
                                                           , cPropiedad.eTipoValor.SelectorEditable, True, GRUPO_SEPARATOR & "CssClass", GRUPO_SEPARATOR & "Clase de Css que aplica al contenedor del control", pProp, False))
        ' The option is added after the CSSCLASS entry has been created, on the same list object.
        ' CSSCLASS_LABEL therefore receives two options: blank and right.
        pProp.Add("right", "right")
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, CSSCLASS_LABEL, String.Empty _
                                                         , cPropiedad.eTipoValor.SelectorEditable, True, GRUPO_SEPARATOR & "CssClass Label", GRUPO_SEPARATOR & "Clase de Css que aplica la etiqueta del control", pProp, False))

        ' Boolean registered with String.Empty as its default instead of "0".
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, COMPUTED, String.Empty _
                                                       , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Campo calculado", GRUPO_SEPARATOR & "Campo que no se lee y no se guarda en base de datos", Nothing, False))

        ''Propiedades Campos Númericos
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_NUMERICOS, MAXVALUE, String.Empty _
                                                       , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Valor máximo", GRUPO_SEPARATOR & "Valor máximo del campo numérico", Nothing, False))
        ' MAXVALUE and MINVALUE bound the value of a numeric field. The catalogue registers both
        ' as whole numbers with empty defaults, so a new field has neither limit.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_NUMERICOS, MINVALUE, String.Empty _
                                                       , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Valor mínimo", GRUPO_SEPARATOR & "Valor mínimo del campo numérico", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_NUMERICOS, MAXLENGTH_FORNUMBERS, String.Empty _
                                                      , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Número dígitos", GRUPO_SEPARATOR & "Longitud máxima en caracteres. Para códigos que se guarden como valores numéricos", Nothing, False))
        ' Defaults to "0". Its description applies it once the total digits, decimals included,
        ' exceed 17.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_NUMERICOS, BIGECIMAL, "0" _
                                                      , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Bigdecimal", GRUPO_SEPARATOR & "Usar cuando se vayan a usar números decimales de más de 17 dígitos (incluidos los decimales)", Nothing, False))

        ' Shows two decimals by default, from CStr(2).
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_NUMERICOS, SUBTIPO_SIZE_DEC_P1, CStr(2) _
                                                           , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Nº decimales", GRUPO_SEPARATOR & "Número de decimales que se pueden mostrar", Nothing, False))


        ''Propiedades Campos Texto

        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_DE_TEXTO, PLACEHOLDER, String.Empty _
                                                       , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Placeholder", GRUPO_SEPARATOR & "Texto de ayuda que se inserta dentro del Textcontrol", Nothing, False))
        ' The whitelist and blacklist of characters are text entries with empty defaults.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_DE_TEXTO, WHITELIST, String.Empty _
                                                          , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Caracteres permitidos", GRUPO_SEPARATOR & "Lista blanca de carcteres permitidos", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_DE_TEXTO, BLACKLIST, String.Empty _
                                                          , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Caracteres prohibidos", GRUPO_SEPARATOR & "Lista negra de carcteres prohibidos", Nothing, False))
        ' Defaults to "0". When set, the description says the text field accepts numeric
        ' characters and nothing else.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_DE_TEXTO, NUMERICTXT, "0" _
                                                       , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Texto numérico", GRUPO_SEPARATOR & "Si está habilitado el campo solo admite caracteres numéricos", Nothing, False))

        ' The option list comes from cProp_charcont.GetList, built anew for this entry. The
        ' Nothing default leaves the counter position unset.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_DE_TEXTO, CHARCONT, Nothing _
                                                       , cPropiedad.eTipoValor.Selector, True, GRUPO_SEPARATOR & "Posición del contador", GRUPO_SEPARATOR & "Posición del contador de caracteres", cPropiedadesAvanzadas_Para_Campos.cProp_charcont.GetList, False))

        ' Free-text jQuery Mask pattern with no default. HELP_JQUERY_MASK documents the accepted
        ' symbols.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_DE_TEXTO, JQUERYMASK, Nothing _
                                                       , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "JqueryMask", GRUPO_SEPARATOR & "Máscara", Nothing, False))

        ' Text length limit, default "255" through CStr.
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_DE_TEXTO, SUBTIPO_SIZE_P1, CStr(255) _
                                                           , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Máx. Caracteres", GRUPO_SEPARATOR & "Tamaño máximo que puede tener la cadena de caracteres", Nothing, False))
        ' CStr(False) gives "False", so the password masking default is the word, not "0".
        LaListaDiccionarios.Add(cPropiedad_Subtipo1.CrearPAXDefecto(GRUPO_CAMPOS_DE_TEXTO, SUBTIPO_PASSWORD_P2, CStr(False) _
                                                         , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Password", GRUPO_SEPARATOR & "Enmascarar el texto como en un password", Nothing, False))

        ' Registered as a Boolean with default "False". The width and height entries that follow
        ' have no defaults.
        LaListaDiccionarios.Add(cPropiedad_Subtipo1.CrearPAXDefecto(GRUPO_CAMPOS_DE_TEXTO, SUBTIPO1_TEXTAREAEXPANDIBLE_P2, CStr(False) _
                                                          , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "TextArea Expandible", GRUPO_SEPARATOR & "Permite hacer el textarea multilinea", Nothing, False))

        LaListaDiccionarios.Add(cPropiedad_Subtipo1.CrearPAXDefecto(GRUPO_CAMPOS_DE_TEXTO, SUBTIPO1_TEXTAREAEXPANDIBLE_ANCHO_P3, Nothing _
                                                         , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Ancho del TextArea Expandible", GRUPO_SEPARATOR & "Establece el ancho del text area", Nothing, False))
        LaListaDiccionarios.Add(cPropiedad_Subtipo1.CrearPAXDefecto(GRUPO_CAMPOS_DE_TEXTO, SUBTIPO1_TEXTAREAEXPANDIBLE_ALTO_P4, Nothing _
                                                          , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Alto del TextArea Expandible", GRUPO_SEPARATOR & "Establece el alto del text area", Nothing, False))

        ''Propiedades Campos Archivo
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_ARCHIVO, SAVE_INSTANTLY, "0" _
                                                          , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Guardar al instante", GRUPO_SEPARATOR & "El archivo se sube al almacen de archivos en el instante en que el usuario sube el fichero. No se espera a la acción de guardar", Nothing, False))
        ' Both file-field Booleans here default to "0": upload on the spot and showing an image
        ' field as a PDF viewer.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_ARCHIVO, IMAGE_PDF_VIEWER, "0" _
                                                          , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Visor de PDF", GRUPO_SEPARATOR & "Para convertir un campo imagen en un visor de pdf", Nothing, False))

        ' When left empty, the description says the data column name is the field name plus DATOS.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_ARCHIVO, FILE_DATACOLUMNNAME, String.Empty _
                                                            , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Columna para datos", GRUPO_SEPARATOR & "Columna que contiene los datos. si no se indica será [NombredelCampo]DATOS", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_ARCHIVO, UPLOAD_FILEDROP, "0" _
                                                      , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Arrastrar ficheros", GRUPO_SEPARATOR & "Permite arrastrar un fichero al campo para subirlo a base de datos", Nothing, False))

        ' Defaults to "1", so a read-only file field still offers its file for download.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_ARCHIVO, READONLY_DOWNLOAD, "1" _
                                                      , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Descargar en sólo lectura", GRUPO_SEPARATOR & "Habilita la descarga del fichero cuando el campo está en sólo lectura", Nothing, False))


        ' No size limit by default (Nothing). The extension list after it defaults to
        ' String.Empty.
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_ARCHIVO, SUBTIPO_SIZE_FILE_P1, Nothing _
                                                          , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Tamaño del fichero en KB", GRUPO_SEPARATOR & "Tamaño máximo que puede tener el fichero a subir", Nothing, False))

        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_ARCHIVO, SUBTIPO_LISTAFICHEROSPERMITIDOS_P2, String.Empty _
                                                          , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Extensiones de archivo permitidas", GRUPO_SEPARATOR & "Extensión que puede tener el fichero a subir", Nothing, False))


        '' Campos Formulario
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO, SUBTIPO_CFNOMBREFORMULARIO_P2, String.Empty _
                                                          , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Formulario de Edición", GRUPO_SEPARATOR & "Formulario de Edición", Nothing, False))

        ' Columns form for the grid, empty by default, beside the edit form name registered just
        ' before.
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO, SUBTIPO_CFNOMBREFORMULARIOCOLUMNAS_P6, String.Empty _
                                                          , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Formulario de Columnas", GRUPO_SEPARATOR & "Formulario de Columnas", Nothing, False))

        ' Built with the base cPropiedad factory, which takes seven arguments with no option list
        ' or final flag. It holds the SQL of the columns form as a Script.
        LaListaDiccionarios.Add(cPropiedad.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO, CAMPO_FORM_SQL_COLUMNA, String.Empty _
                                                          , cPropiedad.eTipoValor.Script, False, GRUPO_SEPARATOR & "SQL del formulario de Columnas", GRUPO_SEPARATOR & "SQL del formulario de Columnas"))
        ' The ORDER BY default is ORDERXDEFECTO, so a new campo formulario sorts by its second
        ' column.
        LaListaDiccionarios.Add(cPropiedad_Subtipo1.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO, SUBTIPO1_CFTXTSQLORDEN_P2, ORDERXDEFECTO _
                                                          , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Orden", GRUPO_SEPARATOR & "Claúsula ORDER BY de consulta en el formulario", Nothing, True))
        ' The WHERE default is WHEREXDEFECTO, which filters on PADREID against the
        ' [%IDENEJECUCION%] token.
        LaListaDiccionarios.Add(cPropiedad_Subtipo1.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO, SUBTIPO1_CFTXTSQLCONDICION_P1, WHEREXDEFECTO _
                                                          , cPropiedad.eTipoValor.Script, True, GRUPO_SEPARATOR & "Condición", GRUPO_SEPARATOR & "Claúsula WHERE de consulta en el formulario", Nothing, True))
        ' The edit action SQL is a Script with an empty default. All three SQL entries here pass
        ' True as the final flag.
        LaListaDiccionarios.Add(cPropiedad_Subtipo1.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO, SUBTIPO1_CFSQLACCIONALEDITAR_P3, String.Empty _
                                                          , cPropiedad.eTipoValor.Script, True, GRUPO_SEPARATOR & "Acción al editar", GRUPO_SEPARATOR & "Acción al editar un registro del campo formulario", Nothing, True))
        ' Registered in the grouping group with no default, so results are not grouped until a
        ' column count is set.
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_AGRUPACION, SUBTIPO_CFNIVELDEAGRUPACION_P11, Nothing _
                                                           , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Agrupación", GRUPO_SEPARATOR & "Indica por el nº de columnas por las que se desea agrupar el resultado", Nothing, False))
        ' Logical-delete switch, default "False".
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO, SUBTIPO_CFCONBAJAS_P7, CStr(False) _
                                                          , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Con Baja", GRUPO_SEPARATOR & "Habilita la baja lógica", Nothing, False))
        ' The default is the CStr form of aCom.Habilitado for
        ' CONFIG_CAMPOFORMULARIO_CONTADOR_DE_REGISTROS, read when this method runs. For a Boolean
        ' result, CStr yields "True" or "False".
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_TABLA, SUBTIPO_CFCONTADORDEREGISTROS_P9, CStr(aCom.Habilitado("CONFIG_CAMPOFORMULARIO_CONTADOR_DE_REGISTROS")) _
                                                           , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Contador de registros", GRUPO_SEPARATOR & "Muestra los registros visibles en el formulario", Nothing, False))
        ' Page size with no default.
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_TABLA, SUBTIPO_CFTAMANIODEPAGINA_P12, Nothing _
                                                           , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Tamaño de página", GRUPO_SEPARATOR & "Número máximo de elementos por página", Nothing, False))
        ' Excel export is off by default ("False"). The file name entry next to it starts empty.
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO, SUBTIPO_CFEXPORTAREXCEL_P10, CStr(False) _
                                                       , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Excel", GRUPO_SEPARATOR & "Habilita la exportación de resultados a EXCEL", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO, CAMPO_FORM_FILENAME_XLSX, String.Empty _
                                                  , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Nombre Fichero Excel", GRUPO_SEPARATOR & "Establece el nombre del fichero si se exporta el formulario a EXCEL", Nothing, False))
        ' Boolean with Nothing as default and True as the final flag, in the same way as the SQL
        ' clause entries. Chr(34) puts double quotes around the quoted query name in the
        ' description.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO, CAMPO_FORM_USE_SQLCAMPOSVISTA, Nothing _
                                                          , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Usar SQL Camposvista", GRUPO_SEPARATOR & "Utiliza la consulta " & Chr(34) & "SQL campos vista" & Chr(34) & " generada por base de datos", Nothing, True))

        ' The four card-field selectors are created with Nothing as their option list. They differ
        ' only in key and texts.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_KANBAN, CAMPO_FORM_KANBAN_CARD_TITLE, Nothing _
                                                         , cPropiedad.eTipoValor.Selector, True, GRUPO_SEPARATOR & "Kanban: Campo Título para Card", GRUPO_SEPARATOR & "Establece el campo del que se obtendrá el título de las CARDs del Kanban ", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_KANBAN, CAMPO_FORM_KANBAN_CARD_CSS, Nothing _
                                                       , cPropiedad.eTipoValor.Selector, True, GRUPO_SEPARATOR & "Kanban: Campo CSS para Card", GRUPO_SEPARATOR & "Establece el campo del que se obtendrá el valor del css para las CARDs del Kanban ", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_KANBAN, CAMPO_FORM_KANBAN_CARD_IMAGE, Nothing _
                                                      , cPropiedad.eTipoValor.Selector, True, GRUPO_SEPARATOR & "Kanban: Campo Imagen para Card", GRUPO_SEPARATOR & "Establece el campo del que se obtendrá el valor de la Imagen que aparece en las CARDs del Kanban ", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_KANBAN, CAMPO_FORM_KANBAN_CARD_TOOLTIP, Nothing _
                                                      , cPropiedad.eTipoValor.Selector, True, GRUPO_SEPARATOR & "Kanban: Campo Tooltip para Card", GRUPO_SEPARATOR & "Establece el campo del que se obtendrá el valor del tooltip para las CARDs del Kanban ", Nothing, False))

        ' A lane for unassigned items is built by default ("1"). The next entry gives its title.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_KANBAN, CAMPO_FORM_KANBAN_LANE_NOASIGNADO, "1" _
                                                      , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Kanban: Lane para desasignados", GRUPO_SEPARATOR & "Establece si se construye o no una agrupación por defecto para los elementos desasignados", Nothing, False))


        ' Default lane title. The separator character is part of the literal here.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_KANBAN, CAMPO_FORM_KANBAN_LANE_TXTNOASIGNADO, "¬No Asignado" _
                                                      , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Kanban: Título del lane para desasignados", GRUPO_SEPARATOR & "Establece el texto que aparece en el lane donde están los elementos no asignados", Nothing, False))

        ' Option list for the selection mode, keyed by the numeric text of each
        ' eCampoFormularioModoSeleccion member.
        Dim xModoSeleccion As New SortedList(Of String, String)
        For Each it As eCampoFormularioModoSeleccion In [Enum].GetValues(GetType(eCampoFormularioModoSeleccion))
            ' A duplicate enum value would make Add throw, the same as in the read-only list
            ' above.
            xModoSeleccion.Add(CInt(it), it.ToString)
        Next


        ' CStr on an enum value gives its numeric text, so this default lines up with the keys
        ' built from CInt(it) just above.
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO, SUBTIPO_CFMODOSELECCION_P8, CStr(eCampoFormularioModoSeleccion.NoSeleccionable) _
                                                           , cPropiedad.eTipoValor.Selector, True, GRUPO_SEPARATOR & "Checks", GRUPO_SEPARATOR & "Habilita la selección de registros", xModoSeleccion, False))

        ' Option list for how the edit form opens.
        Dim xModoFormularioEmergente As New SortedList(Of String, String)
        For Each it As eCampoFormularioModoFormularioemergente In [Enum].GetValues(GetType(eCampoFormularioModoFormularioemergente))
            ' ModalEnIframe is left out of the choices, so the designer cannot pick it. Other
            ' members are added under their numeric text.
            If it <> eCampoFormularioModoFormularioemergente.ModalEnIframe Then
                xModoFormularioEmergente.Add(CInt(it), it.ToString)
            End If
        Next

        ' The default is Modal, given as its numeric text through CStr.
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_FEDICION, SUBTIPO_CFMODOFORMULARIOEMERGENTE_P13, CStr(eCampoFormularioModoFormularioemergente.Modal) _
                                                       , cPropiedad.eTipoValor.Selector, True, GRUPO_SEPARATOR & "Modo Presentación Formulario Emergente", GRUPO_SEPARATOR & "Modo de presentación del formulario al abrir un registro", xModoFormularioEmergente, False))

        ' Option list for the insertion mode, built from every member of
        ' eCampoFormularioModoInsercionNuevosRegistros.
        Dim xModoModoInsercionNuevosRegistros As New SortedList(Of String, String)
        For Each it As eCampoFormularioModoInsercionNuevosRegistros In [Enum].GetValues(GetType(eCampoFormularioModoInsercionNuevosRegistros))
            xModoModoInsercionNuevosRegistros.Add(CInt(it), it.ToString)
        Next
        ' The default is the numeric text of InsertarAlGrabar.
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO, SUBTIPO_CFMODOINSERCIONNUEVOSREGISTROS_P14, CStr(eCampoFormularioModoInsercionNuevosRegistros.InsertarAlGrabar) _
                                                       , cPropiedad.eTipoValor.Selector, True, GRUPO_SEPARATOR & "Modo inserción", GRUPO_SEPARATOR & "Modo de inserción de registros", xModoModoInsercionNuevosRegistros, False))


        ' Automatic height is off by default ("False").
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_TABLA, SUBTIPO_CFEXPANDIRALTO_P15, CStr(False) _
                                                           , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Alto Automático", GRUPO_SEPARATOR & "Alto Automático", Nothing, False))

        ' Defaults to "True", so the option to show all rows appears unless turned off.
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_TABLA, SUBTIPO_CFVERTODOS_P17, CStr(True) _
                                                           , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Ver Opción todos", GRUPO_SEPARATOR & "Habilita la opción de ver todos los resultados en el formulario", Nothing, False))


        ' Page-change validation of the grid is off by default ("False").
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO, SUBTIPO_CFVALIDARGRIDENCAMBIODEPAGINA_P18, CStr(False) _
                                                           , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Valida Grid Cambio Pag.", GRUPO_SEPARATOR & "Validar Grid al cambiar de página", Nothing, False))

        ' Procedure name for the asynchronous load. It is a text entry with an empty default and
        ' False as its first flag.
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO, SUBTIPO_CFPROCEDIMIENTOFORMULARIOASINCRONO_P16, String.Empty _
                                                           , cPropiedad.eTipoValor.Texto, False, GRUPO_SEPARATOR & "Proced. Asíncrono", GRUPO_SEPARATOR & "Establece el procedimiento a ejecutar cuando se carga el formulario de forma asíncrona", Nothing, False))

        ' Modal height and width have no default. Both pass False as the first flag, unlike most
        ' of the entries around them.
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_FEDICION, SUBTIPO_CFALTOFORMULARIOMODAL_P3, Nothing _
                                                           , cPropiedad.eTipoValor.NumeroEntero, False, GRUPO_SEPARATOR & "Alto modal", GRUPO_SEPARATOR & "Alto del formulario cuando es modal", Nothing, False))
        LaListaDiccionarios.Add(cPropiedad_Subtipo.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_FEDICION, SUBTIPO_CFANCHOFORMULARIOMODAL_P4, Nothing _
                                                           , cPropiedad.eTipoValor.NumeroEntero, False, GRUPO_SEPARATOR & "Ancho modal", GRUPO_SEPARATOR & "Ancho del formulario cuando es modal", Nothing, False))


        ' Custom texts for the grid. All seven entries from here to CAMPO_FORM_NOFILASTXT are
        ' Texto entries with empty defaults in the custom-text group.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_CUSTOMTEXT, CAMPO_FORM_NEWTXT, String.Empty _
                                                          , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Texto literal nuevo registro", GRUPO_SEPARATOR & "Texto para el control de borrar registros", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_CUSTOMTEXT, CAMPO_FORM_COUNTTXT, String.Empty _
                                                         , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Texto contador de registros", GRUPO_SEPARATOR & "Texto para el contador de registros", Nothing, False))

        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_CUSTOMTEXT, CAMPO_FORM_DELOKTXT, String.Empty _
                                                         , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Texto despues de borrar", GRUPO_SEPARATOR & "Texto de confirmación después de borrar un registro. indica que el registro se ha borrado", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_CUSTOMTEXT, CAMPO_FORM_DELTOOLTIP, String.Empty _
                                                         , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Tooltip borrar registro", GRUPO_SEPARATOR & "Texto para el tooltip de borrar registro", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_CUSTOMTEXT, CAMPO_FORM_DELTXTConfirm, String.Empty _
                                                         , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Confirm borrar registro", GRUPO_SEPARATOR & "Texto de conformidad previo a borrar un registro", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_CUSTOMTEXT, CAMPO_FORM_NEWTOOLTIP, String.Empty _
                                                         , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Tooltip nuevo registro", GRUPO_SEPARATOR & "Texto para el tooltip de añadir nuevo registro", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_CUSTOMTEXT, CAMPO_FORM_NOFILASTXT, String.Empty _
                                                         , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Texto sin datos", GRUPO_SEPARATOR & "Texto para cuando no hay filas", Nothing, False))

        ' The three grouping-expansion entries default to String.Empty. The level's description
        ' quotes 3 as its default, built with CStr(3).
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_AGRUPACION, CAMPO_FORM_EXPANDGROUPS, String.Empty _
                                                        , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Agrupaciones Expandibles", GRUPO_SEPARATOR & "Añade la funcionalidad de expandir/colapsar las agrupaciones", Nothing, False))

        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_AGRUPACION, CAMPO_FORM_EXPANDGROUPS_LEVEL, String.Empty _
                                                        , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Agrupaciones Expandibles Nivel", GRUPO_SEPARATOR & "Nivel por defecto para las agrupaciones expandibles. (Por defecto " & CStr(3) & ")", Nothing, False))

        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_AGRUPACION, CAMPO_FORM_EXPANDGROUPS_COUNT, String.Empty _
                                                         , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Agrupaciones Contador", GRUPO_SEPARATOR & "Añade un contador en las agrupaciones expandibles", Nothing, False))

        ' Header shown by default ("1").
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_TABLA, CAMPO_FORM_SHOW_HEADER, "1" _
                                                                    , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Mostrar cabecera", GRUPO_SEPARATOR & "Hace visible u oculta la cabecera con los títulos de las columnas. Por defecto es visible", Nothing, False))

        ' Fixed header on by default ("1").
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_TABLA, CAMPO_FORM_FIX_HEADER, "1" _
                                                      , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Fijar Cabecera", GRUPO_SEPARATOR & "Fija la cabecera de la vista de tabla de campo formulario", Nothing, False))


        ' The six showform_btn_* entries that start here all default to "1", so the edit view
        ' shows every button until one is turned off.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_FEDICION, CAMPO_FORM_SHOWFORM_BTN_SAVE, "1" _
                                                                    , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Mostrar botón de guardar", GRUPO_SEPARATOR & "Ocultar o mostrar el botón de grabar en la vista de formulario modal o acordeón sea editable", Nothing, False))

        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_FEDICION, CAMPO_FORM_SHOWFORM_BTN_OK_AND_EXIT, "1" _
                                                                   , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Mostrar botón de guardar y salir", GRUPO_SEPARATOR & "Ocultar o mostrar el botón de grabar y salir cuando en la vista de formulario modal", Nothing, False))

        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_FEDICION, CAMPO_FORM_SHOWFORM_BTN_CANCEL, "1" _
                                                                    , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Mostrar botón cancelar", GRUPO_SEPARATOR & "Ocultar o mostrar el botón de cancelar en la vista de formulario modal", Nothing, False))

        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_FEDICION, CAMPO_FORM_SHOWFORM_BTN_SAVE_AND_NEW, "1" _
                                                                    , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Mostrar botón guardar y nuevo", GRUPO_SEPARATOR & "Ocultar o mostrar el botón de guardar e ir a nuevo registro en la vista de formulario modal", Nothing, False))

        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_FEDICION, CAMPO_FORM_SHOWFORM_BTN_SAVE_AND_GO, "1" _
                                                       , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Mostrar anterior/siguiente", GRUPO_SEPARATOR & "Ocultar o Mostrar los botones de anterior/siguiente en el formulario modal", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_FEDICION, CAMPO_FORM_SHOWFORM_BTN_DELETE, "1" _
                                                     , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Mostrar botón borrar", GRUPO_SEPARATOR & "Ocultar o Mostrar los botones de anterior/siguiente en el formulario modal", Nothing, False))

        ' The default comes from CONFIG_CAMPOFORMULARIO_COLUMNASELECCION through
        ' Get_ConfigValue2String, with "_SELECCIONADO" passed as the fallback argument.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO, CAMPO_FORM_SELECTED_COLUMN, aCom.Get_ConfigValue2String("CONFIG_CAMPOFORMULARIO_COLUMNASELECCION", "_SELECCIONADO") _
                                                         , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Columna Selección", GRUPO_SEPARATOR & "Columna con la propiedad usada por la propiedad seleccionable. Por defecto es _SELECCIONADO", Nothing, False))


        ' The agenda link is off by default ("0"). The tracking mark, preview and unseen
        ' highlighting that follow default to "1".
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_AGENDA, CAMPO_FORM_SET_AGENDA, "0" _
                                                 , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Vista Agenda Proceso", GRUPO_SEPARATOR & "Establece si el campo formulario está relacionado con una agenda", Nothing, False))

        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_AGENDA, CAMPO_FORM_AGENDA_MARCA, "1" _
                                                 , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Habilitar Marca de seguimiento", GRUPO_SEPARATOR & "Habilita la marca de seguimiento para la agenda", Nothing, False))

        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_AGENDA, CAMPO_FORM_AGENDA_PREVIEW, "1" _
                                                , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Habilitar Vista previa", GRUPO_SEPARATOR & "Habilita la vista previa de la agenda", Nothing, False))

        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_AGENDA, CAMPO_FORM_AGENDA_VISTO, "1" _
                                                     , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Destacar no vistos", GRUPO_SEPARATOR & "Habilita si se destacan las agendas no vistas", Nothing, False))
        ' Showing the agenda type defaults to "0".
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_AGENDA, CAMPO_FORM_AGENDA_TIPO, "0" _
                                                      , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Mostrar Tipo de Agenda", GRUPO_SEPARATOR & "Habilita si se muestra el tipo de agenda", Nothing, False))
        ' Defaults to "1", which per the description shows a user only the agendas they take part
        ' in.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_AGENDA, CAMPO_FORM_AGENDA_VISIBILIDAD, "1" _
                          , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Ver SÓLO Agendas en las que el usuario es Participante", GRUPO_SEPARATOR & "Establece si el usuario sólo puede haber las agendas en las que aparece como participante", Nothing, False))

        ' Adding the user as a participant automatically defaults to "0".
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_AGENDA, CAMPO_FORM_AGENDA_MODOINCORPORAR, "0" _
                                                    , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Incoporar al usuario como participante automáticamente:", GRUPO_SEPARATOR & "Establece si el usuario se incorpora automáticamente a la agenda", Nothing, False))

        ' Options for column sizing. Sorted by key, they come out as "", auto, max_width,
        ' min_width, same_width.
        Dim pProp2 = New SortedList(Of String, String)
        pProp2.Add(String.Empty, String.Empty)
        pProp2.Add(CAMPO_FORM_ADJUST_COLUMNSIZE_MinLikeForm, GRUPO_SEPARATOR & "El ancho mínimmo del campo")
        pProp2.Add(CAMPO_FORM_ADJUST_COLUMNSIZE_MaxLikeForm, GRUPO_SEPARATOR & "El ancho máximo del campo")
        pProp2.Add(CAMPO_FORM_ADJUST_COLUMNSIZE_SameLikeForm, GRUPO_SEPARATOR & "El ancho exacto del campo")
        pProp2.Add(CAMPO_FORM_ADJUST_COLUMNSIZE_Auto, GRUPO_SEPARATOR & "auto")

        ' The default is CAMPO_FORM_ADJUST_COLUMNSIZE_Auto, the "auto" key in pProp2.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_TABLA, CAMPO_FORM_ADJUST_COLUMNSIZELIKEFORM, CAMPO_FORM_ADJUST_COLUMNSIZE_Auto _
                                               , cPropiedad.eTipoValor.Selector, True, GRUPO_SEPARATOR & "Expandir a lo ancho", GRUPO_SEPARATOR & "Modo en el que se ajusta el tamaño de las columnas", pProp2, False))

        ' IIf(False, "1", "0") evaluates to "0", so horizontal scrolling starts off. Changing
        ' CAMPO_FORM_OVERFLOW_X_defvalue changes this default.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_TABLA, CAMPO_FORM_OVERFLOW_X, IIf(CAMPO_FORM_OVERFLOW_X_defvalue, "1", "0") _
                                               , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Scroll Horizontal", GRUPO_SEPARATOR & "Permite indicar como se maneja el scroll horizontal", Nothing, False))

        ' Expanding the last column onto its own row defaults to "0".
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO_TABLA, CAMPO_FORM_ROW_LAST_COLUMN, "0" _
                                                       , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Expandir última fila", GRUPO_SEPARATOR & "Expande en una fila la última columna", Nothing, False))

        ' Selector created without an option list (Nothing), with String.Empty as default.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FORMULARIO, CAMPO_FORM_UPLOADFILES_FIELD, String.Empty _
                                             , cPropiedad.eTipoValor.Selector, True, GRUPO_SEPARATOR & "Campo para subir ficheros masivamente", GRUPO_SEPARATOR & "Campo donde se subirán masivamente los ficheros arrastrados", Nothing, False))



        ''Propiedades específicas del Panel Campo

        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_PROPIEDADES_FC, MINWIDTHCOL_PX, String.Empty _
                                            , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Ancho mínimo columna", GRUPO_SEPARATOR & "Ancho mínimo para la columna cuando el campo se representa en un campo-formulario", Nothing, False))

        ' Column widths for the field when it shows inside a campo formulario. All three are whole
        ' numbers with empty defaults.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_PROPIEDADES_FC, MAXWIDTHCOL_PX, String.Empty _
                                , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Ancho máximo columna", GRUPO_SEPARATOR & "Ancho máximo para la columna cuando el campo se representa en un campo-formulario", Nothing, False))

        ' The description warns that a fixed width can be exceeded when the cell content is wider.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_PROPIEDADES_FC, WIDTHCOL_PX, String.Empty _
                                , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Ancho fijo de la columna", GRUPO_SEPARATOR & "Ancho fijo para la columna cuando el campo se representa en un campo-formulario. Ojo! si el contenido de la celda es mayor puede rebasarse", Nothing, False))


        ' Visible in the grid by default ("1").
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_PROPIEDADES_FC, CFCOLUMN_VISIBLE, "1" _
                                                  , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Columna visible", GRUPO_SEPARATOR & "Visible en la tabla del campo formulario. Por defecto todos los campos del formulario de columnas son visibles. Salvo que tengan indicada esta propiedad y que diga lo contrario", Nothing, False))

        ' Exported to Excel by default ("1").
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_PROPIEDADES_FC, CFCOLUMN_VISIBLE_XLS, "1" _
                                                            , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Columna visible XLS", GRUPO_SEPARATOR & "Visible en la exportacion a excel del campo formulario. Por defecto todos los campos del formulario de columnas se exportan a excel, salvo que tengan indicada esta propiedad", Nothing, False))

        ' Sortable by default ("1"). This description is passed without the GRUPO_SEPARATOR
        ' prefix, unlike its neighbours.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_PROPIEDADES_FC, CFCOLUMN_ORDER, "1" _
                                                      , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Columna ordenable", "Indica si la columna es ordenable. Si es Cero/No se omiten los controles de ordenación", Nothing, False))

        ' tinymce settings are text entries with empty defaults that use the key as label. The
        ' enabled and disabled variants add settings for each state.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_EDITOR_HTML, TINYMCE_CONFIG, String.Empty _
                                                  , cPropiedad.eTipoValor.Texto, True, TINYMCE_CONFIG, GRUPO_SEPARATOR & "Código de configuración para tinymce", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_EDITOR_HTML, TINYMCE_CONFIG_enabled, String.Empty _
                                                 , cPropiedad.eTipoValor.Texto, True, TINYMCE_CONFIG_enabled, GRUPO_SEPARATOR & "Configuraciones adicionales para tinymce que aparecerán cuando el control esté habilitado ", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_EDITOR_HTML, TINYMCE_CONFIG_disabled, String.Empty _
                                                , cPropiedad.eTipoValor.Texto, True, TINYMCE_CONFIG_disabled, GRUPO_SEPARATOR & "Configuraciones adicionales para tinymce que aparecerán cuando el control esté deshabilitado ", Nothing, False))

        ' Both image-storage entries are text with empty defaults. The description of the second
        ' says that when it is empty, image is used.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_EDITOR_HTML, TINYMCE_IMG_CF, String.Empty _
                                                       , cPropiedad.eTipoValor.Texto, True, TINYMCE_IMG_CF, GRUPO_SEPARATOR & "Campo-formulario para almacen de imagenes adjuntas", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_EDITOR_HTML, TINYMCE_IMG_CFSFILE, String.Empty _
                                                      , cPropiedad.eTipoValor.Texto, True, TINYMCE_IMG_CFSFILE, GRUPO_SEPARATOR & "Campo dentro del campo formulario para guardar imágenes (si no se indica se usa image)", Nothing, False))

        ' Both year-range defaults are "10", from DATE_YEAR_RANGE_DefValue.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FECHA, DATE_YEAR_RANGE_FROM, CStr(DATE_YEAR_RANGE_DefValue) _
                                                      , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Selección años desde", GRUPO_SEPARATOR & "Configuracion para datepicker. Años atras para que aparezcan en el combo de selección de año", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FECHA, DATE_YEAR_RANGE_TO, CStr(DATE_YEAR_RANGE_DefValue) _
                                                      , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Selección años hasta", GRUPO_SEPARATOR & "Configuracion para datepicker. Años alante para que aparezcan en el combo de selección de año", Nothing, False))

        ' Text defaults for the datepicker: default date, minimum and maximum, all empty. The
        ' minimum and maximum use their key as label.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FECHA, DATE_DEFAULT_DATE, String.Empty _
                                           , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Fecha por defecto", GRUPO_SEPARATOR & "Configuración para datepicker para la fecha que aparecerá por defecto al desplegar el calendario. Se indica Fecha ó Dias ó +1m +7D", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FECHA, DATE_MIN_DATE, String.Empty _
                                           , cPropiedad.eTipoValor.Texto, True, DATE_MIN_DATE, GRUPO_SEPARATOR & "Configuración para datepicker Fecha mímima seleccionable en el control, Nº de dias ó +1m +7D", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FECHA, DATE_MAX_DATE, String.Empty _
                                           , cPropiedad.eTipoValor.Texto, True, DATE_MAX_DATE, GRUPO_SEPARATOR & "Configuración para datepicker Fecha máxima seleccionable en el control, Nº de dias ó +1m +7D", Nothing, False))

        ' Time-zone conversion is off by default ("0"). The description requires a server zone and
        ' per-user zones to be configured.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FECHA, DATE_USER_TIMEZONE, "0" _
                                                         , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Cambiar zona horaria", GRUPO_SEPARATOR & "La fecha/hora se guarda en la zona horaria configurada en el servidor. Pero al usuario se le muestra la hora de su zona horaria. Debe estar confugurada una zona horaria para el servidor y las zonas horarias en las propiedades de los usuarios", Nothing, False))


        ' The hour mode is text with an empty default "". The description names the values button
        ' and dropdown.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FECHA, DATE_HOUR_MODE, "" _
                                          , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Modo seleccion hora", GRUPO_SEPARATOR & "El modo de seleccionar la fecha puede ser mediante un botón (button) o mediante un seleccionable (dropdown) por defecto es button", Nothing, False))


        ' The dropdown interval defaults to "15", from DATE_HOUR_DROPDOWN_LAPSE_DefValue.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_FECHA, DATE_HOUR_DROPDOWN_LAPSE, CStr(DATE_HOUR_DROPDOWN_LAPSE_DefValue) _
                                      , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Intervalo minutos para hora dropdown", GRUPO_SEPARATOR & "Periodo de tiempo en minutos para establecer los valores del dropdown de selección de hora. Solo afecta a campos hora tipo dropdown", Nothing, False))


        ' The role filter is a whole number with an empty default.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_USUARIO, USERROL, String.Empty _
                                  , cPropiedad.eTipoValor.NumeroEntero, True, GRUPO_SEPARATOR & "Rol", GRUPO_SEPARATOR & "Indica un rol para restingir el selector de empleados", Nothing, False))


        ' The filter script is a Script entry with an empty default.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_USUARIO, USERSQL, String.Empty _
                                  , cPropiedad.eTipoValor.Script, True, GRUPO_SEPARATOR & "Script", GRUPO_SEPARATOR & "script para filtrar los usuarios que aparecen en el selector de empleados", Nothing, False))

        ' IIf chooses "1" or "0" from the configuration key when the catalogue is built. The
        ' description names that key as the source of the default.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_USUARIO, SELEMP_DROPUSERS _
                                                                   , IIf(aCom.Habilitado("CONFIG_SELECTOR_DE_EMPLEADOS_MOSTRARBAJAS"), "1", "0") _
                                  , cPropiedad.eTipoValor.Booleano, True, GRUPO_SEPARATOR & "Ver Ex-Empleados", GRUPO_SEPARATOR & "Muestra u oculta los ex-empleados en el selector. Por defecto toma la configuración de la clave CONFIG_SELECTOR_DE_EMPLEADOS_MOSTRARBAJAS", Nothing, False))


        ' Two modes keyed by their own names. Sorted, they appear as autocomplete then classic.
        Dim Selemp_mode As New SortedList(Of String, String)
        Selemp_mode.Add("classic", "classic")
        Selemp_mode.Add(AUTOCOMPLETE, AUTOCOMPLETE)
        ' The default is String.Empty, which is not a key of Selemp_mode. Per the description, the
        ' mode then comes from CONFIG_SELECTOR_DE_EMPLEADOS_MODO.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_CAMPOS_USUARIO, cPropiedadesAvanzadas_Para_Campos.SELEMP_MODE, String.Empty _
                                  , cPropiedad.eTipoValor.Selector, True, GRUPO_SEPARATOR & "Modo del selector", GRUPO_SEPARATOR & "Modo en que se visualiza el selector. por defecto aplica la configuración: CONFIG_SELECTOR_DE_EMPLEADOS_MODO", Selemp_mode, False))


        ' Autocomplete is off by default ("0"). The description says that for a combo it is set in
        ' the data type definition.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_AUTOCOMPLETE, AUTOCOMPLETE, "0" _
                                                           , cPropiedad.eTipoValor.Booleano, True, AUTOCOMPLETE, GRUPO_SEPARATOR & "Activa la propiedad autocomplete. si es un combo la propiedad debe indicarse en la definición del tipo de dato", Nothing, False))
        ' Search SQL for autocomplete, registered as a Script with an empty default.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_AUTOCOMPLETE, AUTOCOMPLETE_SCRIPT, String.Empty _
                                                           , cPropiedad.eTipoValor.Script, True, AUTOCOMPLETE_SCRIPT, GRUPO_SEPARATOR & "Define en la SQL de búsqueda para los textos", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_AUTOCOMPLETE, AUTOCOMPLETE_DELAY, CStr(AUTOCOMPLETE_DELAY_Defvalue) _
                                                          , cPropiedad.eTipoValor.NumeroEntero, True, AUTOCOMPLETE_DELAY, GRUPO_SEPARATOR & "Milisegundos de espera para lanzar el evento de autocomplete", Nothing, False))
        ' IIf(True, "1", "0") gives "1", so the first match is pre-selected by default.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_AUTOCOMPLETE, AUTOCOMPLETE_AUTOFOCUS, IIf(AUTOCOMPLETE_AUTOFOCUS_Defvalue, "1", "0") _
                                                          , cPropiedad.eTipoValor.Booleano, True, AUTOCOMPLETE_AUTOFOCUS, GRUPO_SEPARATOR & "Selecciona por defecto el primer registro de la búsquda", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_AUTOCOMPLETE, AUTOCOMPLETE_MINLENGTH, CStr(AUTOCOMPLETE_MINLENGTH_Defvalue) _
                                                          , cPropiedad.eTipoValor.NumeroEntero, True, AUTOCOMPLETE_MINLENGTH, GRUPO_SEPARATOR & "Número mínimo de caracteres para iniciar la búsuqeda", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_AUTOCOMPLETE, AUTOCOMPLETE_NOTMATCHTXT, String.Empty _
                                                          , cPropiedad.eTipoValor.Texto, True, AUTOCOMPLETE_NOTMATCHTXT, GRUPO_SEPARATOR & "Texto para mostrar cuando el texto no es válido", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_AUTOCOMPLETE, AUTOCOMPLETE_NOTMATCHTXT_MSGTIME, CStr(AUTOCOMPLETE_NOTMATCHTXT_MSGTIME_Defvalue) _
                                                          , cPropiedad.eTipoValor.NumeroEntero, True, AUTOCOMPLETE_NOTMATCHTXT_MSGTIME, GRUPO_SEPARATOR & "Milisegundos para timeout al obtener los resultados de una búsqueda", Nothing, False))
        ' CStr(100) caps the results at "100" by default.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_AUTOCOMPLETE, AUTOCOMPLETE_MAXRESULTS, CStr(AUTOCOMPLETE_MAXRESULTS_Defvalue) _
                                                      , cPropiedad.eTipoValor.NumeroEntero, True, AUTOCOMPLETE_MAXRESULTS, GRUPO_SEPARATOR & "Número máximo de resultados", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_AUTOCOMPLETE, AUTOCOMPLETE_CLEANTXT, String.Empty _
                                                              , cPropiedad.eTipoValor.Texto, True, AUTOCOMPLETE_CLEANTXT, GRUPO_SEPARATOR & "Tooltip del botón de limpiar edición", Nothing, False))

        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_AUTOCOMPLETE, AUTOCOMPLETE_CANCELTXT, String.Empty _
                                                           , cPropiedad.eTipoValor.Texto, True, AUTOCOMPLETE_CANCELTXT, GRUPO_SEPARATOR & "Tooltip del botón de cancelar edición", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_AUTOCOMPLETE, AUTOCOMPLETE_EDITTXT, String.Empty _
                                                          , cPropiedad.eTipoValor.Texto, True, AUTOCOMPLETE_EDITTXT, GRUPO_SEPARATOR & "Tooltip del botón de activar la edición", Nothing, False))

        ' Default titles for the diagram's central node, main topics and subtopics. They are text
        ' with empty defaults.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_DIAGRAMA, DIAGRAM_CENTRALTOPIC, String.Empty _
                                                           , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Tema central", GRUPO_SEPARATOR & "Título del primer nodo al crear un diagrama", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_DIAGRAMA, DIAGRAM_MAINTOPIC, String.Empty _
                                                           , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Tema", GRUPO_SEPARATOR & "Título por defecto al crear un tema principal", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_DIAGRAMA, DIAGRAM_SUBTOPIC, String.Empty _
                                                           , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Subtópico", GRUPO_SEPARATOR & "Titulo por defecto de un nuevo nodo", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_DIAGRAMA, DIAGRAM_CSS, String.Empty _
                                                            , cPropiedad.eTipoValor.Texto, True, DIAGRAM_CSS, GRUPO_SEPARATOR & "Css para el diagrama", Nothing, False))

        ' The workflow diagram form names for phases and paths, each text with an empty default.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_DIAGRAMAWF, DIAGRAMWF_FORMFS, String.Empty _
                                                           , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Editar fase", GRUPO_SEPARATOR & "Formulario de edición de camino", Nothing, False))
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_DIAGRAMAWF, DIAGRAMWF_FORMRS, String.Empty _
                                                           , cPropiedad.eTipoValor.Texto, True, GRUPO_SEPARATOR & "Editar camino", GRUPO_SEPARATOR & "Formulario de edición de camino", Nothing, False))

        'Propiedades tipo CFDC_CALCULO de Panel Campo
        LaListaDiccionarios.Add(cPropiedad_CalculoCampo.CrearPAXDefecto(CFDCC_CALCULO_0_1_3, cFormularioEventoCampo.eTipoEventoCampo.OnChange, GRUPO_SEPARATOR & "On Load/Formula", GRUPO_SEPARATOR & "Cálculo de definición del campo", HELP_CALC_LOAD))

        ' The Pre-Delete calculation ships with the template SELECT '[Mensaje de Error]', a single
        ' message column.
        LaListaDiccionarios.Add(cPropiedad_CalculoCampo.CrearPAXDefecto(CFDCC_VALIDAR_ANTES_DE_ELIMINAR_102, cFormularioEventoCampo.eTipoEventoCampo.Validar_Antes_De_Eliminar_Registro_CampoFormulario, GRUPO_SEPARATOR & "Pre-Delete", GRUPO_SEPARATOR & "Cálculo de validación antes de eliminar un registro del campo formulario", "SELECT '[Mensaje de Error]'"))
        ' Calculation entries take the key, the event type, label and description, plus an
        ' optional template. This one, like the insert and update ones that follow, has none.
        LaListaDiccionarios.Add(cPropiedad_CalculoCampo.CrearPAXDefecto(CFDCC_DESPUES_DE_ELIMINAR_103, cFormularioEventoCampo.eTipoEventoCampo.Despues_De_Eliminar_Registro_CampoFormulario, GRUPO_SEPARATOR & "Post-Delete", GRUPO_SEPARATOR & "Cálculo tras eliminar un registro del campo formulario"))

        ' Pressing New runs Al_Editar_Nuevo_Registro_CampoFormulario.
        LaListaDiccionarios.Add(cPropiedad_CalculoCampo.CrearPAXDefecto(CFDCC_ACCION_AL_PULSARNUEVO_104, cFormularioEventoCampo.eTipoEventoCampo.Al_Editar_Nuevo_Registro_CampoFormulario, GRUPO_SEPARATOR & "Pre-Insert", GRUPO_SEPARATOR & "Cáclulo al pulsar el botón nuevo del campo formulario"))

        LaListaDiccionarios.Add(cPropiedad_CalculoCampo.CrearPAXDefecto(CFDCC_DESPUES_DE_INSERTAR_105, cFormularioEventoCampo.eTipoEventoCampo.Despues_De_Insertar_Nuevo_Registro_CampoFormulario, GRUPO_SEPARATOR & "Post-Insert", GRUPO_SEPARATOR & "Cálculo después de insertar un nuevo registro en el campo formulario"))
        LaListaDiccionarios.Add(cPropiedad_CalculoCampo.CrearPAXDefecto(CFDCC_CANCELAR_EDICION_106, cFormularioEventoCampo.eTipoEventoCampo.Al_Cancelar_La_Edicion_CampoFormulario, GRUPO_SEPARATOR & "Cancel Edit", GRUPO_SEPARATOR & "Cálculo al pulsar el botón Cancelar en la edición de un registro en el campo formulario"))
        ' Pre-Update is tied to Validar_Antes_De_Guardar_Un_Registro_CampoFormulario, the
        ' validation before saving a row.
        LaListaDiccionarios.Add(cPropiedad_CalculoCampo.CrearPAXDefecto(CFDCC_ACCION_ANTES_DE_GUARDAR_107, cFormularioEventoCampo.eTipoEventoCampo.Validar_Antes_De_Guardar_Un_Registro_CampoFormulario, GRUPO_SEPARATOR & "Pre-Update", GRUPO_SEPARATOR & "Cálculo de validación antes de actualizar un registro del campo formulario"))

        LaListaDiccionarios.Add(cPropiedad_CalculoCampo.CrearPAXDefecto(CFDCC_DESPUES_DE_MODIFICAR_108, cFormularioEventoCampo.eTipoEventoCampo.Despues_De_Modificar_Un_Registro_CampoFormulario, GRUPO_SEPARATOR & "Post-Update", GRUPO_SEPARATOR & "Cálculo después de actualizar un registro del campo formulario"))

        ' The three instead-of calculations follow, with the Mi Update, Mi Insert and Mi Delete
        ' labels.
        LaListaDiccionarios.Add(cPropiedad_CalculoCampo.CrearPAXDefecto(CFDCC_EN_VEZ_DE_MODIFICAR_109, cFormularioEventoCampo.eTipoEventoCampo.En_Vez_De_Modificar_Un_Registro_CampoFormulario, GRUPO_SEPARATOR & "Mi Update", GRUPO_SEPARATOR & "Cálculo que sustituye la operación de Actaulización por defecto (UPDATE) en el campo formulario"))
        LaListaDiccionarios.Add(cPropiedad_CalculoCampo.CrearPAXDefecto(CFDCC_EN_VEZ_DE_INSERTAR_110, cFormularioEventoCampo.eTipoEventoCampo.En_Vez_De_Insertar_Un_Registro_CampoFormulario, GRUPO_SEPARATOR & "Mi Insert", GRUPO_SEPARATOR & "Cálculo que sustituye la operación por defecto de Inserción (INSERT) en el campo formulario"))
        LaListaDiccionarios.Add(cPropiedad_CalculoCampo.CrearPAXDefecto(CFDCC_EN_VEZ_DE_ELIMINAR_111, cFormularioEventoCampo.eTipoEventoCampo.En_Vez_De_Eliminar_Un_Registro_CampoFormulario, GRUPO_SEPARATOR & "Mi Delete", GRUPO_SEPARATOR & "Cálculo que sustituye la operación por defecto de Eliminación (DELETE) en el campo formulario"))

        ''Propiedades de Respuesta al evento sobre el Campo Formulario 
        LaListaDiccionarios.Add(cPropiedad_CalculoCampo.CrearPAXDefecto(CFDCC_FORMULARIO_VALIDAR_DATOS_KANBAN_153, cFormularioEventoCampo.eTipoEventoCampo.Formulario_Para_Mover_Card, GRUPO_SEPARATOR & "Formulario para validar datos del Card", GRUPO_SEPARATOR & "Cálculo que indica que formulario se debe abrir si es necesario validar los datos del Card", "SELECT 'Nombre Formulario'"))
        ' Validation before moving a card uses the same single-message template as Pre-Delete.
        LaListaDiccionarios.Add(cPropiedad_CalculoCampo.CrearPAXDefecto(CFDCC_VALIDAR_ANTES_DE_MOVER_KANBAN_CARD_150, cFormularioEventoCampo.eTipoEventoCampo.Validar_Antes_De_Mover_Card, GRUPO_SEPARATOR & "Validar antes de mover Kanban Card", GRUPO_SEPARATOR & "Cálculo de validación que se ejecuta antes de mover un tarjeta de una línea a otra del Kanban", "SELECT '[Mensaje de Error]'"))
        ' The calculation run on the move itself has no template.
        LaListaDiccionarios.Add(cPropiedad_CalculoCampo.CrearPAXDefecto(CFDCC_MOVER_KANBAN_CARD_151, cFormularioEventoCampo.eTipoEventoCampo.Al_mover_Kanban_Card, GRUPO_SEPARATOR & "Mover Kanban Card", GRUPO_SEPARATOR & "Cálculo que se ejecuta al mover un tarjeta de una línea a otra del Kanban"))
        ' The after-move calculation has SELECT 'Accion' as its template.
        LaListaDiccionarios.Add(cPropiedad_CalculoCampo.CrearPAXDefecto(CFDCC_DESPUES_DE_MOVER_KANBAN_CARD_152, cFormularioEventoCampo.eTipoEventoCampo.Despues_De_Mover_Card, GRUPO_SEPARATOR & "Después de mover Kanban Card", GRUPO_SEPARATOR & "Cálculo que se ejecuta después de ejecutar la acción al mover una tarjeta del Kanban", "SELECT 'Accion'"))


        '' para propiedades de la cofiguración de los procesos por lotes.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_P2P, DATA_ORIGIN, String.Empty _
                                                          , cPropiedad.eTipoValor.Texto, True, DATA_ORIGIN, GRUPO_SEPARATOR & "Origen de datos no relacionados con BBDD", Nothing, False))
        ' Fixed data source text with an empty default in the P2P group.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_P2P, DATA_FIXED, String.Empty _
                                                         , cPropiedad.eTipoValor.Texto, True, DATA_FIXED, GRUPO_SEPARATOR & "Origen de datos no relacionado con BBDD", Nothing, False))

        ' The default is the pipe-separated text "usuario|form|constante". The description limits
        ' it to development use.
        LaListaDiccionarios.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_P2P, LOAD_SNIPPET, "usuario|form|constante" _
                                                       , cPropiedad.eTipoValor.Texto, True, LOAD_SNIPPET, GRUPO_SEPARATOR & "Carga de Snippet para el editor de codigo. Sólo válido para desarrollo", Nothing, False))


        ' The caller gets the whole catalogue. Nothing here is cached, so the
        ' configuration-dependent defaults are read again on the next call.
        Return LaListaDiccionarios

    End Function


    'Sobrecarga cPropiedad por cCatalogCampoPRoceso
    Overrides Function Modifica_PropiedadAvanzada_Desde_Disenio(ByVal P As cPropiedad, ByVal O As Object) As Boolean
        ' CType converts O to cCatalogProcesoCampo before the base call. Any other non-Nothing
        ' type raises InvalidCastException instead of returning False as Exists does, while
        ' Nothing passes through unchanged.
        Return MyBase.Modifica_PropiedadAvanzada_Desde_Disenio(P, CType(O, cCatalogProcesoCampo))
    End Function

    ''' <summary>
    ''' Returns True when the designer property table has at least one row for this form, field and
    ''' property. It returns False for objects of another type, when the query finds no row, and
    ''' when an exception is caught.
    ''' </summary>
    Public Overrides Function Exists(ByVal P As cPropiedad, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        ' TypeOf ... Is is False for Nothing as well, so a missing object also ends here without a
        ' query.
        If Not (TypeOf (ObjetoCalificado) Is cCatalogProcesoCampo) Then
            Return False
        End If

        ' The check above makes this implicit narrowing assignment succeed.
        Dim Obj As cCatalogProcesoCampo = ObjetoCalificado

        Try
            ' The query generator comes from the object's own database, so the lookup runs on the
            ' same connection source as the field.
            Dim Qy As cQueryGen = Obj.BaseDatos.NewQueryGenerator
            ' The table name is taken from the data model of the field's cComunArea.
            Qy.Table = Obj.MiCom.DataModel.CATALOGFORMULARIODESIGNER_PA
            Qy.TipoOperacion = cQueryGen.eTipoOperacion.Delete


            ' The three values go in as parameters: form name, column name and property name. They
            ' are not concatenated into the SQL text.
            Dim pNombre As New cQueryGen.cParam("pNombre", Obj.MiFormulario.Nombre, cQueryGen.eTipoDato.Text)
            Dim pCampo As New cQueryGen.cParam("pCampo", Obj.ColumnName, cQueryGen.eTipoDato.Text)
            Dim pProp As New cQueryGen.cParam("pProp", P.Nombre, cQueryGen.eTipoDato.Text)

            Qy.Parameters.Add(pNombre)
            Qy.Parameters.Add(pCampo)
            Qy.Parameters.Add(pProp)

            ' VALOR is selected only so the query has a column. The result is tested solely for
            ' rows.
            Qy.Columnas.Add(New cQueryGen.cExpCol("VALOR"))
            ' The three conditions are joined with And, so all must match: NOMBRE, CAMPO and
            ' PROPIEDAD.
            Qy.WhereCondition.Booleancond = cQueryGen.eBooleanCond.And
            Qy.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("NOMBRE"), cQueryGen.eTipoCond.Equal, New cQueryGen.cExpParameter(pNombre)))
            Qy.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("CAMPO"), cQueryGen.eTipoCond.Equal, New cQueryGen.cExpParameter(pCampo)))
            Qy.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("PROPIEDAD"), cQueryGen.eTipoCond.Equal, New cQueryGen.cExpParameter(pProp)))

            Qy.DbgTipo = CDebugItem.eTipoCodigo.Insert
            ' Debug tag in the form type name|Exists(field.property), e.g. ending in
            ' |Exists(IMPORTE.placeholder) for a field named IMPORTE.
            Qy.DbgInfo = Me.GetType.ToString & "|" & "Exists" & "(" & Obj.Nombre & "." & P.Nombre & ")"

            ' EOF on the returned recordset means no matching row. Negating it yields True for one
            ' row or more.
            Exists = Not Qy.Build_And_Execute_Select.EOF
        Catch ex As Exception
            ' The error is passed to TrataError under the name Exists_campo. The function value
            ' was never assigned, so it returns the Boolean default False.
            Obj.TrataError(ex.Message, "Exists_campo", "", False)
        End Try

    End Function

    ''' <summary>
    ''' Removes the property row through the property object itself, once the target is confirmed as
    ''' a cCatalogProcesoCampo.
    ''' </summary>
    Public Overrides Function Delete(ByVal P As cPropiedad, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not (TypeOf (ObjetoCalificado) Is cCatalogProcesoCampo) Then
            Return False
        End If

        Dim Obj As cCatalogProcesoCampo = ObjetoCalificado
        ' The property class decides how the delete is done, so each property kind keeps its own
        ' storage logic.
        Return P.Delete(Obj)
    End Function

    ''' <summary>
    ''' Same type check as Delete, then the property object updates itself against the field.
    ''' </summary>
    Public Overrides Function Update(ByVal P As cPropiedad, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not (TypeOf (ObjetoCalificado) Is cCatalogProcesoCampo) Then
            Return False
        End If

        Dim Obj As cCatalogProcesoCampo = ObjetoCalificado
        Return P.Update(Obj)

    End Function


    ''' <summary>
    ''' Same type check, then the property object inserts itself for the field.
    ''' </summary>
    Public Overrides Function Insert(ByVal P As cPropiedad, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not (TypeOf (ObjetoCalificado) Is cCatalogProcesoCampo) Then
            Return False
        End If

        Dim Obj As cCatalogProcesoCampo = ObjetoCalificado
        Return P.Insert(Obj)
    End Function

    ''' <summary>
    ''' Read-only modes offered by CFDC_SOLOLECTURA_FORM. The trailing comments show each value in
    ''' binary, e.g. 10 is 1010 and 12 is 1100.
    ''' </summary>
    Public Enum eSoloLecturaFormulario
        ''' <summary>
        ''' TodasLasOperaciones = 0 is the value behind the "0" default of CFDC_SOLOLECTURA_FORM.
        ''' Changing its number would leave that default pointing at no option.
        ''' </summary>
        TodasLasOperaciones = 0 '000
        SoloLectura = 1 '001
        SoloAniadir = 6 '110
        SoloEditar = 10 '1010
        SoloBorrar = 12 '1100
        AniadirYBorrar = 4 '100
        AniadirYEditar = 2 '010
        EditarYBorrar = 8 '1000
    End Enum


End Class
