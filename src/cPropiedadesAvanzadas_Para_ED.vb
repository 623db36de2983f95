' Declares every configurable property of a form design element, with its group, default value,
' value type and help text, and routes the storage of those properties.
' Todas_Las_Propiedades_Posibles_XDefecto builds that list from three factories: table-backed
' properties (cPropiedad_CFD_TABLA), advanced properties (cPropiedadAvanzada) and event
' calculations (cPropiedad_CalculoED). Exists, Delete, Update and Insert accept any
' cClaseBaseConBd but act only on a cCatalogFormularioElementoDiseno, returning False for anything
' else. Exists queries the element-property table directly, while the other three hand the typed
' element to the property's own method.
Imports _Comunes

''' <summary>
''' Marked serializable, so any field added to this class must itself be serializable or serializing
''' an instance fails.
''' </summary>
<Serializable()> _
Public Class cPropiedadesAvanzadas_Para_ED
    Inherits cPropiedadesAvanzadas
    ''' <summary>
    ''' Help text of the calculations that a static child doesn't define.
    ''' </summary>
    Public Const sHijoEstatico_NDEF As String = "¬No definido en un hijo estático"

#Region "Declaraciones para el grupo GENERAL"
    'PROPIEDADES
    '-ShowWait
    Public Const WAITSCREEN As String = "waitscreen" ' Mostrar la pantalla de espera al pulsar el botón
    '-IFrame
    Public Const AJUSTARIFRAME As String = "ajustariframe" ' Ajustar el Iframe o Report automáticamente al pulsar el botón
    '-Touch
    Public Const TOUCH As String = "touch" ' Al pulsar el botón marca el formulario como 'tocado' para advertir a usuario de que ha salido sin grabar
    '-Solo Lectura
    Public Const DISABLEDSL As String = "disabled_sl" ' Desactivar el botón si el formulario está en solo lectura
    '-Visible en columna
    Public Const CFCOLUMN_VISIBLE As String = "cfcolumn_visible"
    '-Subtitulo
    Public Const SUBTITLE As String = "SUBTITLE"

#End Region

    'CONSTANTES

    Public Const CSSCLASS As String = "cssclass"
    ''' <summary>
    ''' These lower-case values differ from the CFDED_CSSCLASS, CFDED_MSJCONFIRM and CFDED_MSJAYUDA
    ''' keys that the property list registers.
    ''' </summary>
    Public Const MSJCONFIRM As String = "msjconfirm"
    Public Const MSJAYUDA As String = "msjayuda"

    'grupo Definicion

    Public Const CFDED_ID As String = "CFDED_ID"
    ''' <summary>
    ''' Together with CFDED_ID, these keys form the Definition group: identifier, containing form
    ''' and element type.
    ''' </summary>
    Public Const CFDED_FORMULARIO As String = "CFDED_FORMULARIO"
    Public Const CFDED_CATALOGELEMENTODISENO As String = "CFDED_CATALOGELEMENTODISENO"

    'grupo general
    Public Const CFDED_CATALOGFORMULARIOTAB As String = "CFDED_CATALOGFORMULARIOTAB"
    Public Const CFDED_TITULO As String = "CFDED_TITULO"
    Public Const CFDED_HEIGHT As String = "CFDED_HEIGHT"
    Public Const CFDED_RHEIGHT As String = "CFDED_RHEIGHT"
    Public Const CFDED_WIDTH As String = "CFDED_WIDTH"
    Public Const CFDED_DATOS As String = "CFDED_DATOS"

    ''' <summary>
    ''' These are the keys the list registers for the CSS class, confirmation text, help text and
    ''' responsive column count.
    ''' </summary>
    Public Const CFDED_CSSCLASS As String = "CFDED_CSSCLASS"
    Public Const CFDED_MSJCONFIRM As String = "CFDED_MSJCONFIRM"
    Public Const CFDED_MSJAYUDA As String = "CFDED_MSJAYUDA"
    Public Const CFDED_NCOL As String = "CFDED_NCOL"

    'grupo evento
    Public Const CFDED_CALC_LOAD As String = "CFDED_CALC_LOAD"
    ''' <summary>
    ''' Each of these keys names an event calculation, and each is tied to an eTipoEventoCampo value
    ''' in the property list.
    ''' </summary>
    Public Const CFDED_CALC_CLICK As String = "CFDED_CALC_CLICK"
    Public Const CFDED_CALC_HOVER As String = "CFDED_CALC_HOVER"
    Public Const CFDED_CALC_VALIDATE As String = "CFDED_CALC_VALIDATE"

    Public Const HELP_ONCLICK As String = "SELECT 'Accion'"

    ''' <summary>
    ''' Creates an empty instance; only the base class's default construction runs.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Hands the XML node to the base constructor, which reads the properties from it. The node is
    ''' passed ByRef but is not reassigned here.
    ''' </summary>
    Public Sub New(ByRef aXMLItemnode As System.Xml.XmlNode)
        MyBase.New(aXMLItemnode)
    End Sub

    ''' <summary>
    ''' Builds a new list on every call, in Add order. aCom is used only for the WAITSCREEN default,
    ''' so a Nothing aCom fails when that entry is reached.
    ''' </summary>
    Public Overrides Function Todas_Las_Propiedades_Posibles_XDefecto(ByVal aCom As cComunArea) As cListaDePropiedades
        Dim L As New cListaDePropiedades
        L.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDED_ID, Nothing, cPropiedad.eTipoValor.NumeroEntero, False, "¬Id", "¬Identificador del elemento", Nothing, False))
        L.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDED_FORMULARIO, Nothing, cPropiedad.eTipoValor.Texto, False, "¬Formulario", "¬Nombre del formulario que contiene el elemento", Nothing, False))
        ' The selector's options come from the eTipoElementoDiseno enum values through eEnum2List,
        ' so a new enum member becomes a new choice without changing this code.
        L.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDED_CATALOGELEMENTODISENO, Nothing, cPropiedad.eTipoValor.Selector, True, "¬Tipo", "¬Tipo de elemento", cClaseBase.eEnum2List(GetType(cCatalogFormularioElementoDiseno.eTipoElementoDiseno).GetEnumValues), True))

        L.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDED_CATALOGFORMULARIOTAB, Nothing, cPropiedad.eTipoValor.Selector, False, "¬Tab o bloque:", "¬Tab o bloque contenedor", Nothing, False))
        ' Unlike the neighbouring entries, the title defaults to an empty string rather than
        ' Nothing.
        L.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDED_TITULO, String.Empty, cPropiedad.eTipoValor.Texto, True, "¬Título", "¬Título de la etiqueta o nombre descriptivo del elemento", Nothing, True))
        L.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDED_HEIGHT, Nothing, cPropiedad.eTipoValor.NumeroEntero, False, "¬Alto", "¬Alto en Pixels del elemento", Nothing, False))
        L.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDED_RHEIGHT, Nothing, cPropiedad.eTipoValor.NumeroEntero, False, "¬Alto (responsive)", "¬Alto en Pixels del elemento (Modelo responsive)", Nothing, False))
        L.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDED_WIDTH, Nothing, cPropiedad.eTipoValor.NumeroEntero, False, "¬Ancho", "¬Ancho mínimo en Pixels del elemento", Nothing, False))
        L.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDED_DATOS, Nothing, cPropiedad.eTipoValor.Imagen, False, "¬Imagen ...", "¬Fichero de imagen", Nothing, False))

        ' Both key and value are the trimmed class name. SortedList orders the options with the
        ' default string comparer, not in Add order. A duplicate key makes Add throw, so if two
        ' sCtlHtmlType values trimmed to the same text, or one equalled "PWLink", building the
        ' whole list would fail.
        Dim oCls As New SortedList(Of String, String)
        oCls.Add(cCatalogFormularioElementoDiseno.sCtlHtmlType.BTN.Trim, cCatalogFormularioElementoDiseno.sCtlHtmlType.BTN.Trim)
        oCls.Add("PWLink".Trim, "PWLink".Trim)
        oCls.Add(cCatalogFormularioElementoDiseno.sCtlHtmlType.LBL.Trim, cCatalogFormularioElementoDiseno.sCtlHtmlType.LBL.Trim)
        oCls.Add(cCatalogFormularioElementoDiseno.sCtlHtmlType.TITULO1.Trim, cCatalogFormularioElementoDiseno.sCtlHtmlType.TITULO1.Trim)
        oCls.Add(cCatalogFormularioElementoDiseno.sCtlHtmlType.TITULO2.Trim, cCatalogFormularioElementoDiseno.sCtlHtmlType.TITULO2.Trim)
        oCls.Add(cCatalogFormularioElementoDiseno.sCtlHtmlType.TITULO3.Trim, cCatalogFormularioElementoDiseno.sCtlHtmlType.TITULO3.Trim)
        oCls.Add(cCatalogFormularioElementoDiseno.sCtlHtmlType.TARJETAMAXI.Trim, cCatalogFormularioElementoDiseno.sCtlHtmlType.TARJETAMAXI.Trim)
        oCls.Add(cCatalogFormularioElementoDiseno.sCtlHtmlType.TARJETAMINI.Trim, cCatalogFormularioElementoDiseno.sCtlHtmlType.TARJETAMINI.Trim)

        ' A SelectorEditable offers oCls as suggestions and also allows other text.
        L.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDED_CSSCLASS, String.Empty, cPropiedad.eTipoValor.SelectorEditable, True, "¬CssClass", "¬Clase de Css para elemento", oCls, False))
        L.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDED_MSJCONFIRM, String.Empty, cPropiedad.eTipoValor.Texto, True, "¬Confirm", "¬Mensaje de confirmación antes de ejecutar la acción", Nothing, False))
        L.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDED_MSJAYUDA, String.Empty, cPropiedad.eTipoValor.Texto, True, "¬Ayuda", "¬Tooltip o mensaje de ayuda", Nothing, False))

        ' The column count is typed NumeroEntero but defaults to an empty string.
        L.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDED_NCOL, String.Empty, cPropiedad.eTipoValor.NumeroEntero, False, "¬Columnas", "¬Ancho en columnas para modelo responsive", Nothing, False))

        ' The default is "1" when the CONFIG_LABEL_WAIT option is enabled in aCom, otherwise "0".
        ' IIf evaluates both branches, which are harmless constants here.
        L.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, WAITSCREEN, IIf(aCom.Habilitado("CONFIG_LABEL_WAIT"), "1", "0"), cPropiedad.eTipoValor.Booleano, True, WAITSCREEN, "¬Mostrar la pantalla de espera al pulsar el botón", Nothing, False))
        ' The Boolean defaults in this group use different text forms: "False" here, "0" for TOUCH
        ' and DISABLEDSL, and empty for CFCOLUMN_VISIBLE.
        L.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, AJUSTARIFRAME, False.ToString, cPropiedad.eTipoValor.Booleano, True, AJUSTARIFRAME, "¬Ajustar Iframe o Report", Nothing, False))
        L.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, TOUCH, "0", cPropiedad.eTipoValor.Booleano, True, TOUCH, "¬Al pulsar el botón marca el formulario como 'tocado' para advertir a usuario de que ha salido sin grabar", Nothing, False))
        L.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, DISABLEDSL, "0", cPropiedad.eTipoValor.Booleano, True, DISABLEDSL, "¬Si el formulario está en solo lectura, desactivar el botón", Nothing, False))
        ' An empty default leaves column visibility undecided. The help text says action buttons
        ' show by default and plain labels can be switched.
        L.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, CFCOLUMN_VISIBLE, String.Empty, cPropiedad.eTipoValor.Booleano, True, "¬Visible en columna", "¬Visible en la tabla del campo formulario. Por defecto todos los botones con acción son visibles. Con esta propiedad se pueden ocultar o mostrar si son etiquetas simples", Nothing, False))
        L.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, SUBTITLE, String.Empty, cPropiedad.eTipoValor.Texto, True, "¬Subtítulo", "¬Subtítulo de la etiqueta", Nothing, False))

        ' Load and Click use the four-argument form, while Validate and Hover also pass
        ' sHijoEstatico_NDEF as the help text for static children.
        L.Add(cPropiedad_CalculoED.CrearPAXDefecto(CFDED_CALC_LOAD, cFormularioEventoCampo.eTipoEventoCampo.OnLoad, "¬On Load", "¬Calculo constructor del elemento"))
        L.Add(cPropiedad_CalculoED.CrearPAXDefecto(CFDED_CALC_CLICK, cFormularioEventoCampo.eTipoEventoCampo.OnCLick, "¬On Click", "¬Acción al clickar el botón"))
        L.Add(cPropiedad_CalculoED.CrearPAXDefecto(CFDED_CALC_VALIDATE, cFormularioEventoCampo.eTipoEventoCampo.Validate, "¬Validador", "¬Validador antes de ejeuctar la accion asociada", sHijoEstatico_NDEF))
        L.Add(cPropiedad_CalculoED.CrearPAXDefecto(CFDED_CALC_HOVER, cFormularioEventoCampo.eTipoEventoCampo.onHover, "¬On Hover", "¬Accion al pasar por encima el cursor", sHijoEstatico_NDEF))

        Return L
    End Function

    ''' <summary>
    ''' CType turns O into the element type before delegating. Nothing passes through as Nothing,
    ''' and any other type throws InvalidCastException, unlike the storage methods below, which
    ''' return False.
    ''' </summary>
    Public Overrides Function Modifica_PropiedadAvanzada_Desde_Disenio(ByVal P As cPropiedad, ByVal O As Object) As Boolean
        Return MyBase.Modifica_PropiedadAvanzada_Desde_Disenio(P, CType(O, cCatalogFormularioElementoDiseno))
    End Function

#Region "Campos formulario Específica del elemento. Funciones privadas para la gestión con la base de datos"

    ''' <summary>
    ''' Returns True when the element-property table holds at least one row whose EdId equals the
    ''' element Id and whose PROPIEDAD equals the property name.
    ''' </summary>
    Public Overrides Function Exists(ByVal P As cPropiedad, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf (ObjetoCalificado) Is cCatalogFormularioElementoDiseno Then Return False
        Dim Objeto As cCatalogFormularioElementoDiseno = CType(ObjetoCalificado, cCatalogFormularioElementoDiseno)
        Try
            Dim oQ As cQueryGen = Objeto.BaseDatos.NewQueryGenerator
            oQ.Table = Objeto.MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO_PA
            oQ.TipoOperacion = cQueryGen.eTipoOperacion.Select
            ' Both values are bound as text parameters rather than joined into the SQL. PF carries
            ' the element Id and PP carries the property name.
            Dim PFId As New cQueryGen.cParam("PF", Objeto.Id, cQueryGen.eTipoDato.texto)
            Dim PParam As New cQueryGen.cParam("PP", P.Nombre, cQueryGen.eTipoDato.texto)
            oQ.Parameters.Add(PFId)
            oQ.Parameters.Add(PParam)
            oQ.Columnas.Add(New cQueryGen.cExpCol("EdId"))
            ' The AND condition means a row must match both the element and the property name.
            oQ.WhereCondition.Booleancond = cQueryGen.eBooleanCond.ANDCond
            oQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("EdId"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(PFId)))
            oQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("PROPIEDAD"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(PParam)))
            oQ.DbgTipo = CDebugItem.eTipoCodigo.Propiedad
            ' Labels the query in the debug trace, for example "<type>|Exists(12.CFDED_TITULO)"
            ' for element 12.
            oQ.DbgInfo = Me.GetType.ToString & "|Exists(" & Objeto.Id & "." & P.Nombre & ")"
            ' Only the presence of a row matters; the EdId column is selected just so the SELECT
            ' has a column.
            Return Not oQ.Build_And_Execute_Select.Eof
        Catch ex As Exception
            ' Any exception is reported through TrataError. Returning Nothing from a Boolean
            ' function yields False, so a failed query reads the same as "not stored".
            Objeto.TrataError(ex.Message, "Exists_ED", "", False) : Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' After the type check, deletion is left to the property itself, which receives the typed
    ''' element.
    ''' </summary>
    Public Overrides Function Delete(ByVal P As cPropiedad, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf (ObjetoCalificado) Is cCatalogFormularioElementoDiseno Then Return False
        Dim Objeto As cCatalogFormularioElementoDiseno = CType(ObjetoCalificado, cCatalogFormularioElementoDiseno)
        Return P.Delete(Objeto)
    End Function

    ''' <summary>
    ''' Update follows the same pattern: type check, then the property's own Update with the typed
    ''' element.
    ''' </summary>
    Public Overrides Function Update(ByVal P As cPropiedad, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf (ObjetoCalificado) Is cCatalogFormularioElementoDiseno Then Return False
        Dim Objeto As cCatalogFormularioElementoDiseno = CType(ObjetoCalificado, cCatalogFormularioElementoDiseno)
        Return P.Update(Objeto)
    End Function

    ''' <summary>
    ''' Insert does the same with P.Insert. Callers can use Exists first to choose between Insert
    ''' and Update.
    ''' </summary>
    Public Overrides Function Insert(ByVal P As cPropiedad, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf (ObjetoCalificado) Is cCatalogFormularioElementoDiseno Then Return False
        Dim Objeto As cCatalogFormularioElementoDiseno = CType(ObjetoCalificado, cCatalogFormularioElementoDiseno)
        Return P.Insert(Objeto)
    End Function

#End Region

End Class
