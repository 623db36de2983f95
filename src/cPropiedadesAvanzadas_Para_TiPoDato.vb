' Defines the advanced-property schema for form data types. It declares the string keys and
' defaults for selector, autocomplete and catalog-table properties, plus a factory that builds
' every possible property with its default value. Catalog-table properties are created as
' cPropiedad_CFD_TABLA and the rest as cPropiedadAvanzada; two of them are added only when the
' data model has a VALORESFIJOS column or a configuration flag is enabled. The Delete, Update,
' Insert and Exists overrides accept only a cCatalogFormularioTipoDatos owner. Exists checks the
' per-type property table with a parameterized SELECT, and Modifica_Propiedad_CFD_Desde_Disenio
' maps a catalog-table property onto a column of the main data-type table before updating it.
Imports _Comunes
<Serializable()> Public Class cPropiedadesAvanzadas_Para_TiPoDato
    Inherits cPropiedadesAvanzadas

    ''SELECTOR MODE
    Public Const DROPDOWN_MODE As String = "dropdown_mode"
    ''' <summary>
    ''' Allowed values for DROPDOWN_MODE. The factory offers both, plus an empty option, in the mode
    ''' selector, and uses select as the default.
    ''' </summary>
    Public Const DROPDOWN_MODE_select As String = "select"
    Public Const DROPDOWN_MODE_dropdowntoggle As String = "dropdowntoggle"
    ''' <summary>
    ''' Each selector key here is used by the factory both as the property name and as its label,
    ''' all under GRUPO_SELECTOR.
    ''' </summary>
    Public Const DROPDOWN_TREE_LEVEL As String = "dropdown_tree_level"
    ''Agrupa los valores del selector
    Public Const DROPDOWN_TREE_PARENT As String = "dropdown_tree_parent"
    ''Indica cual es el campo que se va usar como deshabilitar el registro
    Public Const DROPDOWN_ENABLED_COLUMN As String = "dropdown_enabled"
    ''Indica el campo del SQL init en el que esta el valor de agrupación del combo.
    Public Const DROPDOWN_GROUP_COLUMN As String = "dropdown_group"
    ''Selector que devuelvo el nombre de la columna que devuelve la css asociada al Registro
    Public Const DROPDOWN_CSSCLASS As String = "dropdown_cssclass"
    ''Indica si debemos generar el select con valores fijos
    Public Const DROPDOWN_VALORESFIJOS As String = "dropdown_fixedvalues"
    ''Indica si el combo es multiselección
    Public Const DROPDOWN_MULTIPLE As String = "dropdown_multiple"
    ''' <summary>
    ''' The factory registers this key as an integer property whose default is the text "-1".
    ''' </summary>
    Public Const DROPDOWN_MULTIPLE_DEFVALUE As String = "dropdown_multiple_defvalue"


    ''AUTOCOMPLETE
    Public Const AUTOCOMPLETE As String = "autocomplete"
    ''' <summary>
    ''' Autocomplete keys also serve as their own labels in the factory and are all grouped under
    ''' GRUPO_AUTOCOMPLETE.
    ''' </summary>
    Public Const AUTOCOMPLETE_DELAY As String = "autocomplete_delay"
    ''' <summary>
    ''' Each _Defvalue constant is passed as the default of its key in the factory, with two
    ''' exceptions: MINLENGTH receives the literal 3, which has the same value, and NOTMATCHTXT
    ''' receives an empty string.
    ''' </summary>
    Public Const AUTOCOMPLETE_DELAY_Defvalue As Integer = 500
    Public Const AUTOCOMPLETE_AUTOFOCUS As String = "autocomplete_autofocus"
    Public Const AUTOCOMPLETE_AUTOFOCUS_Defvalue As Boolean = True
    Public Const AUTOCOMPLETE_MINLENGTH As String = "autocomplete_minlength"
    Public Const AUTOCOMPLETE_MINLENGTH_Defvalue As Integer = 3
    Public Const AUTOCOMPLETE_NOTMATCHTXT As String = "autocomplete_notmatchtxt"
    Public Const AUTOCOMPLETE_NOTMATCHTXT_Defvalue As String = "¬Valor no encontrado"
    Public Const AUTOCOMPLETE_NOTMATCHTXT_MSGTIME As String = "autocomplete_notmatchtxt_msjtime"
    Public Const AUTOCOMPLETE_NOTMATCHTXT_MSGTIME_Defvalue As Integer = 3000
    Public Const AUTOCOMPLETE_MAXRESULTS As String = "autocomplete_maxresults"
    Public Const AUTOCOMPLETE_MAXRESULTS_Defvalue As Integer = 100
    '' Propiedades CFD tabla
    Public Const CFDTD_ID As String = "CFDED_ID"
    ''' <summary>
    ''' Modifica_Propiedad_CFD_Desde_Disenio strips the CFDTD_ prefix from these key names to get
    ''' the target column, so CFDTD_NBTABLA is written to column NBTABLA.
    ''' </summary>
    Public Const CFDTD_NOMBRE As String = "CFDTD_NOMBRE"
    Public Const CFDTD_NBTABLA As String = "CFDTD_NBTABLA"
    Public Const CFDTD_NBCAMPOID As String = "CFDTD_NBCAMPOID"
    Public Const CFDTD_NBCAMPOTITULO As String = "CFDTD_NBCAMPOTITULO"
    ''' <summary>
    ''' The three script keys are registered in GRUPO_CALCULOS as Script-typed properties; the other
    ''' CFDTD keys go to GRUPO_DEFINICION.
    ''' </summary>
    Public Const CFDTD_SQLINIT As String = "CFDTD_SQLINIT"
    Public Const CFDTD_SQLINITHIJO As String = "CFDTD_SQLINITHIJO"
    Public Const CFDTD_SQLLEERREGISTRO As String = "CFDTD_SQLLEERREGISTRO"
    Public Const CFDTD_VALORESFIJOS As String = "CFDTD_VALORESFIJOS"
    Public Const CFDTD_FORMULASQLCAMPOSVISTA As String = "CFDTD_FORMULASQLCAMPOSVISTA"


    Public Sub New(ByRef aXMLItemnode As System.Xml.XmlNode)
        MyBase.new(aXMLItemnode)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Rellena la coleccion de todas las posibles propiedades con sus valores por defecto
    ''' </summary>
    Public Overrides Function Todas_Las_Propiedades_Posibles_XDefecto(ByVal aCom As cComunArea) As cListaDePropiedades

        ' Properties are added group by group: definition, then calculation scripts, then
        ' autocomplete, then selector. The catalog-table entries start with Nothing as their
        ' default value.
        Dim lista As New cListaDePropiedades
        'Está sería la columna que se ocultaría al usuario en la BBDD porqué no tiene sentido que se guarde en MTBDDPARAMETROS.
        lista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDTD_ID, Nothing, cPropiedad.eTipoValor.NumeroEntero, False, "¬Id", "¬Identificador del tipo de datos", Nothing, False))
        lista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDTD_NOMBRE, Nothing, cPropiedad.eTipoValor.Texto, True, "¬Nombre", "¬Nombre del tipo de dato", Nothing, False))
        lista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDTD_NBTABLA, Nothing, cPropiedad.eTipoValor.Texto, True, "¬Tabla", "¬Nombre de tabla o expresión para usar como tabla para la obtencion del valor a partir del ID del elemento", Nothing, False))
        lista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDTD_NBCAMPOID, Nothing, cPropiedad.eTipoValor.Texto, True, "¬Columna ID", "¬Nombre de la columna o expresión para usar como identificador del catálogo", Nothing, False))
        lista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDTD_NBCAMPOTITULO, Nothing, cPropiedad.eTipoValor.Texto, True, "¬Columna título", "¬Nombre de la columna o expresión para usar como título que corresponde al Id del elemento", Nothing, False))


        ' VALORESFIJOS is offered only when the data model reports that column on the data-type
        ' table, so models without the column never receive this property.
        If aCom.DataModel.Existe(aCom.DataModel.CATALOGFORMULARIOTIPODATOS, "VALORESFIJOS") Then
            lista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDTD_VALORESFIJOS, Nothing, cPropiedad.eTipoValor.Booleano, True, "¬Valores fijos", "¬Si se marca el catálogo como de valores fijos. sus valores solo se cargan una única vez. Ahorrando consultas a base de datos", Nothing, False))
        End If
        ' Added only when CONFIG_FORM_USAR_SQLCAMPOSVISTA is enabled for aCom; every other
        ' catalog-table property is added unconditionally.
        If aCom.Habilitado("CONFIG_FORM_USAR_SQLCAMPOSVISTA") Then
            lista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDTD_FORMULASQLCAMPOSVISTA, Nothing, cPropiedad.eTipoValor.Texto, False, "¬Formula", "¬Fórmula para genrerar SQLCamposVista", Nothing, False))
        End If

        ''scriptInit
        lista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_CALCULOS, CFDTD_SQLINIT, Nothing, cPropiedad.eTipoValor.Script, True, "¬SQLInit", "¬Script Para cargar el catalogo", Nothing, False))
        ''scriptInit hijo
        lista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_CALCULOS, CFDTD_SQLINITHIJO, Nothing, cPropiedad.eTipoValor.Script, True, "¬SQL init hijo", "¬Script Para cargar el catalogo hijo a partir del id del catalogo padre", Nothing, False))
        ''scriptLeerRegistro
        lista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_CALCULOS, CFDTD_SQLLEERREGISTRO, Nothing, cPropiedad.eTipoValor.Script, True, "¬SQL Leer registro", "¬Script Para indicar el valor que coresponde al campo padre en función del valor del campo hijo", Nothing, False))


        'VARIABLES AUTOCOMPLETE
        lista.Add(cPropiedadAvanzada.CrearPAXDefecto(Me.GRUPO_AUTOCOMPLETE, Me.AUTOCOMPLETE, "0", cPropiedad.eTipoValor.Booleano, True, Me.AUTOCOMPLETE, "¬Activa la propiedad autocomplete. si es un combo la propiedad debe indicarse en la definición del tipo de dato", Nothing, False))

        ' Delay, message time and max-results defaults are the integer constants 500, 3000 and
        ' 100, stored on integer-typed properties.
        lista.Add(cPropiedadAvanzada.CrearPAXDefecto(Me.GRUPO_AUTOCOMPLETE, Me.AUTOCOMPLETE_DELAY, Me.AUTOCOMPLETE_DELAY_Defvalue, cPropiedad.eTipoValor.NumeroEntero, True, Me.AUTOCOMPLETE_DELAY, "¬Milisegundos de espera para lanzar el evento de autocomplete", Nothing, False))

        ' IIf turns the Boolean default into the text "1" or "0". With
        ' AUTOCOMPLETE_AUTOFOCUS_Defvalue True the default becomes "1", matching the "0" text used
        ' for AUTOCOMPLETE just above.
        lista.Add(cPropiedadAvanzada.CrearPAXDefecto(Me.GRUPO_AUTOCOMPLETE, Me.AUTOCOMPLETE_AUTOFOCUS, IIf(Me.AUTOCOMPLETE_AUTOFOCUS_Defvalue, "1", "0"), cPropiedad.eTipoValor.Booleano, True, Me.AUTOCOMPLETE_AUTOFOCUS, "¬Selecciona por defecto el primer registro de la búsquda", Nothing, False))

        lista.Add(cPropiedadAvanzada.CrearPAXDefecto(Me.GRUPO_AUTOCOMPLETE, Me.AUTOCOMPLETE_MINLENGTH, 3, cPropiedad.eTipoValor.NumeroEntero, True, Me.AUTOCOMPLETE_MINLENGTH, "¬Número mínimo de caracteres para iniciar la búsuqeda", Nothing, False))

        lista.Add(cPropiedadAvanzada.CrearPAXDefecto(Me.GRUPO_AUTOCOMPLETE, Me.AUTOCOMPLETE_NOTMATCHTXT, String.Empty, cPropiedad.eTipoValor.Texto, True, Me.AUTOCOMPLETE_NOTMATCHTXT, "¬Texto para mostrar cuando el texto no es válido", Nothing, False))

        lista.Add(cPropiedadAvanzada.CrearPAXDefecto(Me.GRUPO_AUTOCOMPLETE, Me.AUTOCOMPLETE_NOTMATCHTXT_MSGTIME, Me.AUTOCOMPLETE_NOTMATCHTXT_MSGTIME_Defvalue, cPropiedad.eTipoValor.NumeroEntero, True, Me.AUTOCOMPLETE_NOTMATCHTXT_MSGTIME, "¬Milisegundos para timeout al obtener los resultados de una búsqueda", Nothing, False))
        lista.Add(cPropiedadAvanzada.CrearPAXDefecto(Me.GRUPO_AUTOCOMPLETE, Me.AUTOCOMPLETE_MAXRESULTS, Me.AUTOCOMPLETE_MAXRESULTS_Defvalue, cPropiedad.eTipoValor.NumeroEntero, True, Me.AUTOCOMPLETE_MAXRESULTS, "¬Número máximo de resultados", Nothing, False))


        'Variables Selector
        Dim listModeSelector As New SortedList(Of String, String)() From {{"", ""}, {Me.DROPDOWN_MODE_select, Me.DROPDOWN_MODE_select}, {Me.DROPDOWN_MODE_dropdowntoggle, Me.DROPDOWN_MODE_dropdowntoggle}}
        ' Defaults to select. The choices come from listModeSelector, which is sorted by key, so
        ' its empty entry comes first.
        lista.Add(cPropiedadAvanzada.CrearPAXDefecto(Me.GRUPO_SELECTOR, Me.DROPDOWN_MODE, Me.DROPDOWN_MODE_select, cPropiedad.eTipoValor.Selector, True, Me.DROPDOWN_MODE, "¬Modo de visualización del selector", listModeSelector, False))
        lista.Add(cPropiedadAvanzada.CrearPAXDefecto(Me.GRUPO_SELECTOR, Me.DROPDOWN_TREE_LEVEL, Nothing, cPropiedad.eTipoValor.NumeroEntero, True, Me.DROPDOWN_TREE_LEVEL, "¬Nivel de despliegue del árbol por defecto", Nothing, False))
        lista.Add(cPropiedadAvanzada.CrearPAXDefecto(Me.GRUPO_SELECTOR, Me.DROPDOWN_TREE_PARENT, Nothing, cPropiedad.eTipoValor.Texto, True, Me.DROPDOWN_TREE_PARENT, "¬Campo para agrupar las ramas del árbol", Nothing, False))
        lista.Add(cPropiedadAvanzada.CrearPAXDefecto(Me.GRUPO_SELECTOR, Me.DROPDOWN_ENABLED_COLUMN, Nothing, cPropiedad.eTipoValor.Texto, True, Me.DROPDOWN_ENABLED_COLUMN, "¬Nombre de la columna del SQLInit en la que se calcula si el elemento es seleccionable", Nothing, False))
        lista.Add(cPropiedadAvanzada.CrearPAXDefecto(Me.GRUPO_SELECTOR, Me.DROPDOWN_GROUP_COLUMN, Nothing, cPropiedad.eTipoValor.Texto, True, Me.DROPDOWN_GROUP_COLUMN, "¬Campo para agrupar los resultados del combo", Nothing, False))
        Dim listaEstilosCSS As New SortedList(Of String, String) From {{String.Empty, String.Empty}}
        ' Editable selector whose only predefined choice is an empty entry, so any other value
        ' must be entered by hand.
        lista.Add(cPropiedadAvanzada.CrearPAXDefecto(Me.GRUPO_SELECTOR, Me.DROPDOWN_CSSCLASS, Nothing, cPropiedad.eTipoValor.SelectorEditable, True, Me.DROPDOWN_CSSCLASS, "¬Nombre de la columna del SQLInit en la que se obtiene la clase CSS que se aplica al elemento", listaEstilosCSS, False))
        ' The default here is the Boolean False rather than text, unlike the "0"/"1" strings used
        ' for the autocomplete flags.
        lista.Add(cPropiedadAvanzada.CrearPAXDefecto(Me.GRUPO_SELECTOR, Me.DROPDOWN_MULTIPLE, False, cPropiedad.eTipoValor.Booleano, True, Me.DROPDOWN_MULTIPLE, "¬Permitir selección multiple", Nothing, False))
        lista.Add(cPropiedadAvanzada.CrearPAXDefecto(Me.GRUPO_SELECTOR, Me.DROPDOWN_MULTIPLE_DEFVALUE, "-1", cPropiedad.eTipoValor.NumeroEntero, True, Me.DROPDOWN_MULTIPLE_DEFVALUE, "¬Indica el valor numérico por defecto cuando no se ha seleccionado ningun elemento", Nothing, False))

        Return lista
    End Function
    ''' <summary>
    ''' Delete, Update and Insert share one pattern. Any owner that is not a
    ''' cCatalogFormularioTipoDatos yields False without calling the property; otherwise the
    ''' property itself performs the operation against that data type.
    ''' </summary>
    Public Overrides Function Delete(ByVal P As _Apunte.cPropiedad, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf ObjetoCalificado Is cCatalogFormularioTipoDatos Then Return False
        Dim TD As cCatalogFormularioTipoDatos = CType(ObjetoCalificado, cCatalogFormularioTipoDatos)
        Return P.Delete(TD)
    End Function

    Public Overrides Function Update(ByVal P As _Apunte.cPropiedad, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf ObjetoCalificado Is cCatalogFormularioTipoDatos Then Return False
        Dim TD As cCatalogFormularioTipoDatos = CType(ObjetoCalificado, cCatalogFormularioTipoDatos)
        Return P.Update(TD)
    End Function

    Public Overrides Function Insert(ByVal P As _Apunte.cPropiedad, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf ObjetoCalificado Is cCatalogFormularioTipoDatos Then Return False
        Dim TD As cCatalogFormularioTipoDatos = CType(ObjetoCalificado, cCatalogFormularioTipoDatos)
        Return P.Insert(TD)
    End Function

    ''' <summary>
    ''' Answers by querying storage rather than in-memory state. It selects TIPOID from the per-type
    ''' property table where TIPOID = TD.Id and PROPIEDAD = P.Nombre, and returns True when at least
    ''' one row comes back.
    ''' </summary>
    Public Overrides Function Exists(ByVal P As _Apunte.cPropiedad, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf ObjetoCalificado Is cCatalogFormularioTipoDatos Then Return False
        Dim TD As cCatalogFormularioTipoDatos = CType(ObjetoCalificado, cCatalogFormularioTipoDatos)

        Try

            '' Para los elemento de la tabla que aglutina los metadatos 
            '' no existe el concepto de borrar el dato... Porque ... esa esta definido a minimo
            '' Por ello comprobaremos aqui si existe o no con una select porque esta claro ... que seguirá
            '' Estan algunos y no es imposible que estén todos.

            Dim Q As cQueryGen = TD.BaseDatos.NewQueryGenerator

            '' La tabla de valores de qid y propiedad
            Q.Table = TD.MiCom.DataModel.CATALOGFORMULARIOTIPODATOS_PA

            '' Comprobaremos si Existe o No ....
            Q.TipoOperacion = cQueryGen.eTipoOperacion.Select

            ''Creamos los parametros
            Dim P1 As New cQueryGen.cParam("PF", CInt(TD.Id), cQueryGen.eTipoDato.Entero)
            ' Both values go in as typed parameters, so the property name is never concatenated
            ' into the SQL text.
            Dim P2 As New cQueryGen.cParam("PP", P.Nombre, cQueryGen.eTipoDato.Cadena)

            '' Añadimos los parametros
            Q.Parameters.Add(P1)
            Q.Parameters.Add(P2)

            '' Añadimos las columnas
            Q.Columnas.Add(New cQueryGen.cExpCol("TIPOID"))
            ' AndCond makes both conditions required, so a row for the same property under a
            ' different data type does not count.
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AndCond
            Q.WhereCondition.Condiciones.Add( _
                                                New cQueryGen.cCond( _
                                                    New cQueryGen.cExpCol("TIPOID"), _
                                                    cQueryGen.eTipoCond.Igual, _
                                                    New cQueryGen.cExpParameter(P1) _
                                                    ))
            Q.WhereCondition.Condiciones.Add( _
                                                New cQueryGen.cCond( _
                                                    New cQueryGen.cExpCol("PROPIEDAD"), _
                                                    cQueryGen.eTipoCond.Igual, _
                                                    New cQueryGen.cExpParameter(P2) _
                                                    ))

            Q.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.VerificarExistePermaValor
            ' For TD.Id 12 and property autocomplete, the trace reads the type name followed by
            ' |Exists(12.autocomplete).
            Q.DbgInfo = Me.GetType.ToString & "|Exists(" & TD.Id & "." & P.Nombre & ")"

            Return Not Q.Build_And_Execute_Select().EOF


        Catch ex As Exception
            ' Any failure, including CInt on a non-numeric Id, is reported through TD and treated
            ' as not existing.
            TD.TrataError(ex.Message, "Exists_ED", "", False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' CType throws InvalidCastException when O is a non-null object of another type, whereas the
    ''' sibling overrides return False in that case.
    ''' </summary>
    Public Overrides Function Modifica_PropiedadAvanzada_Desde_Disenio(ByVal P As _Apunte.cPropiedad, ByVal O As Object) As Boolean
        Return MyBase.Modifica_PropiedadAvanzada_Desde_Disenio(P, CType(O, cCatalogFormularioTipoDatos))
    End Function

    Public Overrides Function Modifica_Propiedad_CFD_Desde_Disenio(ByVal P As _Apunte.cPropiedad_CFD_TABLA, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf ObjetoCalificado Is cCatalogFormularioTipoDatos Then Return False
        Dim TD As cCatalogFormularioTipoDatos = CType(ObjetoCalificado, cCatalogFormularioTipoDatos)
        ' ToUpper runs first so that the case-sensitive Replace also strips a lowercase prefix;
        ' for example, cfdtd_sqlinit becomes SQLINIT.
        Dim ColFor As String = P.Nombre.ToUpper.Replace("CFDTD_", "")

        Dim pRef As cPropiedad_CFD_TABLA = Nothing
        ' Keeps one entry per name. An existing entry receives the new value and is marked
        ' Modificado; otherwise the result of P.Clonar is stored under P.Nombre and marked Nuevo.
        If Me.Contains(P.Nombre) Then
            pRef = Me.Items(P.Nombre)
            pRef.ValorReal = P.Valor
            pRef.Estado = eEstadoModificacion.Modificado
        Else
            pRef = P.Clonar
            Me.Add(P.Nombre) = pRef
            pRef.Estado = eEstadoModificacion.Nuevo
        End If

        '' Para save la propiedad lo tenemos que 
        pRef.NBTabla = TD.MiCom.DataModel.CATALOGFORMULARIOTIPODATOS  '' En caso de Valores que sens de tipo comunes seria Patablas ...
        ' Together these fields point the write at column ColFor of the data-type table row whose
        ' ID equals TD.Id. That is a different table from the per-type property table checked by
        ' Exists.
        pRef.NBColumna = ColFor
        pRef.NBColumnaId = "ID"
        pRef.ValorColId = TD.Id

        ' Goes through this class's Update, which checks the owner type again and then calls
        ' pRef.Update(TD).
        Return Me.Update(pRef, TD)


    End Function


End Class
