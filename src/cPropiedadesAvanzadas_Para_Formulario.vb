' Defines the advanced property set of a form designer: the properties a form offers, each with
' its group, type, default and options, and the way designer edits to them are stored. The
' Modifica_* methods first check that the target is a cCatalogFormulario. They then route the
' value to Insert, Update or Delete, which hand the write to the property object itself.
' Table-column properties are kept in this collection keyed by name, and they are copied onto the
' designer object only after the database call succeeds. Exists and ExistsCalculo query the
' database and turn any exception into an error report plus a False result.
Imports _Comunes
Imports _UtilDll


<Serializable()> _
Public Class cPropiedadesAvanzadas_Para_Formulario
    Inherits cPropiedadesAvanzadas

    Public Const MINWIDTH_PX As String = "minwidth_px" 'Ancho mínimo en Px
    Public Const MAXWIDTH_PX As String = "maxwidth_px" 'Ancho máximo en Px
    Public Const CHECK_IF_CHANGED As String = "check_if_changed"
    Public Const TIMER_REBUILD As String = "timer_rebuild"
    Public Const UPDATEDATE As String = "update_date"
    Public Const RESPONSIVE As String = "responsive"
    Public Const RESPONSIVESTATUS As String = "responsivestatus"
    Public Const RESPONSIVESTATUS_ReversiblePA As String = "rev2pa"
    Public Const RESPONSIVESTATUS_ReversibleRESP As String = "rev2resp"


    Public Const WIDTH_STYLE As String = "width_style"
    Public Const WIDTH_STYLE_TAB As String = "width_style_tab"
    Public Const WIDTH_STYLE_FIELD As String = "width_style_field"

    'Propiedades CFD_TABLA
    '=======================================
    Public Const CFDT_NOMBRE As String = "CFDT_NOMBRE"
    Public Const CFDT_TABLAANEXA As String = "CFDT_TABLAANEXA"
    ''' <summary>
    ''' The key text differs from the constant name. Modifica_Propiedad_CFD_Desde_Disenio strips
    ''' CFDT_ from the text, so this property is written to column NBCAMPOID, not ID.
    ''' </summary>
    Public Const CFDT_ID As String = "CFDT_NBCAMPOID"
    Public Const CFDT_NOMBREEXTERNO As String = "CFDT_NOMBREEXTERNO"
    Public Const CFDT_ESTILO As String = "CFDT_ESTILO"
    Public Const CFDT_MODOCALCULO As String = "CFDT_MODOCALCULO"
    ''' <summary>
    ''' The stored text is CFDT_OMITIRPADREID, so the stripped column name becomes OMITIRPADREID,
    ''' not OMITIRPADREIDALINSERTAR.
    ''' </summary>
    Public Const CFDT_OMITIRPADREIDALINSERTAR As String = "CFDT_OMITIRPADREID"
    Public Const CFDT_NOMBRECAMPOFK As String = "CFDT_NOMBRECAMPOFK"
    Public Const CFDT_CONTROLCAMBIOS As String = "CFDT_CONTROLCAMBIOS"
    Public Const CFDT_RHEIGHT As String = "CFDT_RHEIGHT"
    Public Const CFDT_NCOL As String = "CFDT_NCOL"
    ''' <summary>
    ''' Unlike most CFDT_ keys, this one and CFDT_VALIDADOR are stored in tables of their own; see
    ''' Modifica_Propiedad_CFD_Desde_Disenio.
    ''' </summary>
    Public Const CFDT_CONDICIONAL As String = "CFDT_CONDICIONAL" 'Para definir el condicional de un formulario
    ''' <summary>
    ''' Each calculation key is registered below with its own event type.
    ''' Modifica_Calculo_Desde_Disenio accepts only event types of 200 and above, plus OnLoad.
    ''' </summary>
    Public Const CFDTC_PRECARGA_200 As String = "CFDTC_PRECARGA_200" 'Calculo on load
    Public Const CFDTC_POSTCARGA_201 As String = "CFDTC_POSTCARGA_201" 'Calculo on load
    Public Const CFDTC_CALCULO_GENERAL_202 As String = "CFDTC_CALCULOGENERAL_202" 'Calculo general del formulario
    Public Const CFDT_VALIDADOR As String = "CFDT_VALIDADOR" 'Para definir la funcion que validará todo el formulario
    Public Const CFDTC_PREINSERT_204 As String = "CFDTC_PREINSERT_204"
    Public Const CFDTC_PRESAVE_205 As String = "CFDTC_PRESAVE_205"
    Public Const CFDTC_PREDELETE_211 As String = "CFDTC_PREDELETE_211" 'Validador
    Public Const CFDTC_REPLACESAVE_206 As String = "CFDTC_REPLACESAVE_206"
    Public Const CFDTC_REPLACEINSERT_207 As String = "CFDTC_REPLACEINSERT_207"
    Public Const CFDTC_REPLACEDELETE_208 As String = "CFDTC_REPLACEDELETE_208"
    Public Const CFDTC_POSTINSERT_209 As String = "CFDTC_POSTINSERT_209"
    Public Const CFDTC_POSTSAVE_210 As String = "CFDTC_POSTSAVE_210"
    Public Const CFDTC_POSTDELETE_212 As String = "CFDTC_POSTDELETE_212"
    ''' <summary>
    ''' This help template is attached to the pre-delete validator below: the script selects an
    ''' error message.
    ''' </summary>
    Public Const HELP_CALC_VALIDADOR As String = "SELECT '[Mensaje de Error]'"
    Public Const HELP_CALC_CONDICIONAL As String = "SELECT 'Nombre Formulario'"

    ''' <summary>
    ''' The angle brackets are HTML-escaped, so this text is meant to be rendered as HTML. It lists,
    ''' in order, the columns a general-calculation script returns.
    ''' </summary>
    Public Const HELP_Calculo_general As String = "SELECT &lt;NBcampo/s&gt; , &lt;VALOR&gt; , [Escritura = 1/0] , [NULL] , [Visible = 1/0] , '[Mensaje]' , [Obligatorio = 1/0] , [Marca = 0(Error) / 1(Aviso) / 2(Destacado) / 3(Sin Marca)] , '[CssClass]'"



    ''' <summary>
    ''' Both constructors defer entirely to cPropiedadesAvanzadas; this one loads the set from an
    ''' XML item node.
    ''' </summary>
    Public Sub New(ByRef aXMLItemnode As Xml.XmlNode)
        MyBase.New(aXMLItemnode)
    End Sub


    Public Sub New()
        MyBase.New
    End Sub
    ''' <summary>
    ''' Builds a new list on every call, and aCom is not read here. Entries fall into three groups
    ''' (definition, general, calculations) and use three property classes: cPropiedad_CFD_TABLA,
    ''' cPropiedadAvanzada and cPropiedad_CalculoFormulario. Each class has its own Modifica_*
    ''' method in this file.
    ''' </summary>
    Public Overrides Function Todas_Las_Propiedades_Posibles_XDefecto(aCom As cComunArea) As cListaDePropiedades
        Dim mLista As New cListaDePropiedades

        mLista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDT_NOMBRE, Nothing, cPropiedad.eTipoValor.Texto, False, "¬Nombre", "¬Nombre interno del formulario", Nothing, False))
        mLista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDT_NOMBREEXTERNO, Nothing, cPropiedad.eTipoValor.Texto, True, "¬Nombre externo", "¬Nombre visible del formulario", Nothing, False))
        mLista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDT_TABLAANEXA, Nothing, cPropiedad.eTipoValor.Texto, False, "¬Tabla anexa", "¬Tabla desde la que se cargan los datos del formulario", Nothing, False))
        mLista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDT_ID, Nothing, cPropiedad.eTipoValor.Selector, True, "¬Campo ID", "¬Nombre de la columna id", Nothing, False))
        ' The default is the text "0", and the options come from every value of eEstiloTabs
        ' through eEnum2List. CFDT_MODOCALCULO below follows the same pattern with eModoCalculo.
        mLista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDT_ESTILO, (0).ToString, cPropiedad.eTipoValor.Selector, True, "¬Estilo", "¬Estilo del formulario", cClaseBase.eEnum2List([Enum].GetValues(GetType(cCatalogFormulario.eEstiloTabs))), False))
        mLista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDT_OMITIRPADREIDALINSERTAR, "0", cPropiedad.eTipoValor.Booleano, True, "¬Omitir padreId al insertar", String.Empty, Nothing, False))
        mLista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDT_NOMBRECAMPOFK, Nothing, cPropiedad.eTipoValor.Texto, True, "¬Nombre campo FK", "¬Nombre de la columna con el id del formulario padre. Solo aplica en los campos formulario", Nothing, False))

        mLista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDT_MODOCALCULO, (0).ToString, cPropiedad.eTipoValor.Selector, True, "¬Modo calculo", "¬Modo en que efectua los cácluos el formulario", cClaseBase.eEnum2List([Enum].GetValues(GetType(cCatalogFormulario.eModoCalculo))), False))
        mLista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDT_CONTROLCAMBIOS, "0", cPropiedad.eTipoValor.Booleano, True, "¬Control de cambios", "¬Resalta los datos modificados", Nothing, False))

        ' Unlike the other defaults, 10 is passed as an integer rather than as text.
        mLista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_GENERAL, CFDT_NCOL, 10, cPropiedad.eTipoValor.NumeroEntero, True, "¬Columnas en forma modal", "¬Número de columnas cuando el formulario es modal", Nothing, False))

        mLista.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, MINWIDTH_PX, Nothing, cPropiedad.eTipoValor.NumeroEntero, True, MINWIDTH_PX, "¬Ancho mínimo en Pixels", Nothing, False))
        mLista.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, MAXWIDTH_PX, Nothing, cPropiedad.eTipoValor.NumeroEntero, True, MAXWIDTH_PX, "¬Ancho máximo en Pixels", Nothing, False))
        ' SortedList orders the options by key, so the empty entry comes first and serves as the
        ' blank choice, followed by field and tab. The default passed is tab.
        Dim mlst As New SortedList(Of String, String)
        mlst.Add(String.Empty, String.Empty)
        mlst.Add("tab", "tab")
        mlst.Add("field", "field")
        mLista.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, WIDTH_STYLE, "tab", cPropiedad.eTipoValor.Selector, True, WIDTH_STYLE, "¬Calcular el ancho del formulario en función de los tabs/campos", mlst, False))

        mLista.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, CHECK_IF_CHANGED, "1", cPropiedad.eTipoValor.Booleano, True, CHECK_IF_CHANGED, "¬Controla si el campo se ha tocado para mandar un mensaje de advertencia en caso de que se quiera salir del formulario", Nothing, False))

        mLista.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, TIMER_REBUILD, Nothing, cPropiedad.eTipoValor.NumeroEntero, True, TIMER_REBUILD, "¬Minutos para provocar un rebuild del formulario", Nothing, False))
        mLista.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, UPDATEDATE, Nothing, cPropiedad.eTipoValor.FechaHoraPlan, False, UPDATEDATE, "¬Fecha de la última modificación", Nothing, False))

        mLista.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, RESPONSIVE, Nothing, cPropiedad.eTipoValor.Booleano, False, RESPONSIVE, "¬Responsive", Nothing, False))
        mLista.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, RESPONSIVESTATUS, Nothing, cPropiedad.eTipoValor.Texto, False, RESPONSIVESTATUS, "¬Responsive status", Nothing, False))


        mLista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_CALCULOS, CFDT_CONDICIONAL, Nothing, cPropiedad.eTipoValor.Script, True, "¬Formulario condicional", String.Empty, Nothing, False))
        mLista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_CALCULOS, CFDT_VALIDADOR, Nothing, cPropiedad.eTipoValor.Script, True, "¬Validador", "¬Valida el formulario antes de guardar. el script deveulve el mensaje de error si es incorrecto", Nothing, False))
        ' Calculation entries take only a key, an event type, a label, a description and,
        ' optionally, a help text. The event type is what Modifica_Calculo_Desde_Disenio later
        ' checks.
        mLista.Add(cPropiedad_CalculoFormulario.CrearPAXDefecto(CFDTC_PRECARGA_200, cFormularioEventoCampo.eTipoEventoCampo.Formulario_Antes_de_cargar_datos, "¬Pre-Load", "¬Se ejecuta antes de cargar los datos del formulario"))
        mLista.Add(cPropiedad_CalculoFormulario.CrearPAXDefecto(CFDTC_POSTCARGA_201, cFormularioEventoCampo.eTipoEventoCampo.Formulario_Despues_de_cargar_datos, "¬Post-Load", "¬Se ejecuta despues de cargar los datos del formulario. Y al refrescar el formulario. Antes de ejecutar los cálculos"))
        mLista.Add(cPropiedad_CalculoFormulario.CrearPAXDefecto(CFDTC_CALCULO_GENERAL_202, cFormularioEventoCampo.eTipoEventoCampo.Formulario_Calculo_General_Del_formulario, "¬Calculo General", "¬Calculo general del formulario. se ejecuta cada vez que se construye en formulario"))

        mLista.Add(cPropiedad_CalculoFormulario.CrearPAXDefecto(CFDTC_PREINSERT_204, cFormularioEventoCampo.eTipoEventoCampo.Formulario_Antes_de_insertar, "¬Antes de insertar", "¬Se ejecuta antes de insertar un registro"))
        mLista.Add(cPropiedad_CalculoFormulario.CrearPAXDefecto(CFDTC_PRESAVE_205, cFormularioEventoCampo.eTipoEventoCampo.Formulario_Antes_de_guardar, "¬Antes de Guardar", "¬Se ejecuta antes de Guardar los cambios en un formulario"))
        ' In this list, only this hook gets a help template (HELP_CALC_VALIDADOR).
        mLista.Add(cPropiedad_CalculoFormulario.CrearPAXDefecto(CFDTC_PREDELETE_211, cFormularioEventoCampo.eTipoEventoCampo.Formulario_Antes_de_Borrar, "¬Validador antes de borrar", "¬Validador antes de borrar los datos de un formulario", HELP_CALC_VALIDADOR))
        mLista.Add(cPropiedad_CalculoFormulario.CrearPAXDefecto(CFDTC_REPLACESAVE_206, cFormularioEventoCampo.eTipoEventoCampo.Formulario_En_vez_de_guardar, "¬En Vez de guardar", "¬Se ejecuta En vez de guardar. Solo cuando el registro ya existe"))
        mLista.Add(cPropiedad_CalculoFormulario.CrearPAXDefecto(CFDTC_REPLACEINSERT_207, cFormularioEventoCampo.eTipoEventoCampo.Formulario_En_Vez_de_Insertar, "¬En Vez de insertar", "¬Se ejecuta En vez de insertar. debe devolver el id del registro insertado"))
        mLista.Add(cPropiedad_CalculoFormulario.CrearPAXDefecto(CFDTC_REPLACEDELETE_208, cFormularioEventoCampo.eTipoEventoCampo.Formulario_En_Vez_de_Borrar, "¬En Vez de borrar", "¬Se ejecuta En vez de borrar/dar de baja"))
        mLista.Add(cPropiedad_CalculoFormulario.CrearPAXDefecto(CFDTC_POSTINSERT_209, cFormularioEventoCampo.eTipoEventoCampo.Formulario_Despues_de_Insertar, "¬Despues de insertar", "¬Se ejecuta después de insertar un nuevo registro en el formulario"))
        mLista.Add(cPropiedad_CalculoFormulario.CrearPAXDefecto(CFDTC_POSTSAVE_210, cFormularioEventoCampo.eTipoEventoCampo.Formulario_Despues_de_guardar, "¬Despues de guardar", "¬Se ejecuta después de guardar los datos del formulario"))
        mLista.Add(cPropiedad_CalculoFormulario.CrearPAXDefecto(CFDTC_POSTDELETE_212, cFormularioEventoCampo.eTipoEventoCampo.Formulario_Despues_de_Borrar, "¬Despues de borrar", "¬Se ejecuta después de borrar o dar de baja los datos de un formulario"))


        Return mLista
    End Function

    ''' <summary>
    ''' Accepts a calculation edit only for a form designer and only for form-level event types;
    ''' anything else returns False without touching storage. For example, an OnLoad edit passes the
    ''' first check whatever its number, while any other type below 200 is refused.
    ''' </summary>
    Public Overrides Function Modifica_Calculo_Desde_Disenio(P As _Apunte.cPropiedad_Calculo, ObjetoCalificado As Object) As Boolean
        If Not TypeOf ObjetoCalificado Is cCatalogFormulario Then Return False
        Dim mDesigner As cCatalogFormulario = ObjetoCalificado


        If P.TipoEvento < 200 And P.TipoEvento <> cFormularioEventoCampo.eTipoEventoCampo.OnLoad Then Return False
        ' Rejects numbers that pass the range check but match no member of eTipoEventoCampo.
        If [Enum].IsDefined(GetType(cFormularioEventoCampo.eTipoEventoCampo), P.TipoEvento) = False Then Return False


        ' Tags the calculation with the owning form's name before delegating. The CType requires P
        ' to be a cPropiedad_CalculoFormulario at run time; otherwise an InvalidCastException is
        ' thrown.
        P.CatalogFormularioDesigner = mDesigner.Nombre
        Return MyBase.Modifica_Calculo_Desde_Disenio(CType(P, cPropiedad_CalculoFormulario), mDesigner)
    End Function


    ''' <summary>
    ''' CType throws InvalidCastException if O is not a cCatalogFormulario, unlike the sibling
    ''' methods, which return False.
    ''' </summary>
    Public Overrides Function Modifica_PropiedadAvanzada_Desde_Disenio(P As cPropiedad, O As Object) As Boolean
        Return MyBase.Modifica_PropiedadAvanzada_Desde_Disenio(P, CType(O, cCatalogFormulario))
    End Function

    ''' <summary>
    ''' Applies a designer edit to a table-column property: it updates or adds the copy held in this
    ''' collection, points that copy at the designer row by name, then picks the storage table by
    ''' property. It returns False for a non-form target. It also returns False when the chosen
    ''' Insert, Update or Delete fails, because execution then leaves the Select without a Return
    ''' and the function yields its default False.
    ''' </summary>
    Public Overrides Function Modifica_Propiedad_CFD_Desde_Disenio(P As cPropiedad_CFD_TABLA, ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf ObjetoCalificado Is cCatalogFormulario Then Return False

        Dim mDesigner As cCatalogFormulario = ObjetoCalificado

        Dim columnaNombre As String
        ' Column name for the generic case: for example, CFDT_MODOCALCULO becomes MODOCALCULO and
        ' CFDT_TABLAANEXA becomes TABLAANEXA.
        columnaNombre = P.Nombre.ToUpper.Replace("CFDT_", "")


        Dim P1 As cPropiedad_CFD_TABLA = Nothing
        ' The state of the collection copy is set before any database call, so it stays Modificado
        ' or Nuevo even if the write below fails.
        If Me.Contains(P.Nombre) Then
            P1 = Me.Item(P.Nombre)
            ' Only the value is taken from P onto the existing entry; the entry's other settings
            ' are kept.
            P1.ValorReal = P.Valor
            P1.Estado = eEstadoModificacion.Modificado
        Else
            P1 = P.Clonar
            Me.Add(P.Nombre) = P1
            P1.Estado = eEstadoModificacion.Nuevo
        End If


        ' Every storage table below is keyed by column CATALOGFORMULARIODESIGNER holding the form
        ' name.
        P1.ValorColId = mDesigner.Nombre
        P1.NBColumnaId = "CATALOGFORMULARIODESIGNER"


        ' The constants are already upper case, so upper-casing P.Nombre makes the match
        ' case-insensitive.
        Select Case P.Nombre.ToUpper
            ' The conditional has its own table with a DynaForm column. Its row is created,
            ' removed or rewritten depending on whether the designer already has a value and
            ' whether the new value is empty.
            Case CFDT_CONDICIONAL
                P1.NBTabla = mDesigner.MiCom.DataModel.CATALOGFORMULARIODESIGNERCONDICIONAL
                P1.NBColumna = "DynaForm"
                ' No current value means no row yet, so the row is inserted. The designer field is
                ' refreshed only after the insert succeeds.
                If cUtilCadena.IsNull(mDesigner.FormularioCondicional_DynaForm) = True Then
                    If Insert(P1, mDesigner) Then
                        mDesigner.FormularioCondicional_DynaForm = P1.Valor
                        Return True
                    End If
                Else
                    ' Clearing an existing conditional deletes its row instead of storing an empty
                    ' value.
                    If cUtilCadena.IsNull(P1.Valor) Then
                        If Delete(P1, mDesigner) Then
                            mDesigner.FormularioCondicional_DynaForm = String.Empty
                            Return True
                        End If
                    Else
                        If Update(P1, mDesigner) Then
                            mDesigner.FormularioCondicional_DynaForm = P1.Valor
                            Return True
                        End If
                    End If

                End If
            ' Uses the same three-way logic as the conditional, but presence is judged by whether
            ' Validador is Nothing. On success, the Validador object is created, dropped or edited
            ' to match.
            Case CFDT_VALIDADOR
                P1.NBTabla = mDesigner.MiCom.DataModel.CATALOGFORMULARIODESIGNERVALIDADOR
                P1.NBColumna = "DynaValidador"
                If mDesigner.Validador Is Nothing Then
                    If Insert(P1, mDesigner) Then
                        ' A new calculation object is built from the script text, keeping the
                        ' designer in step with the inserted row.
                        mDesigner.Validador = New cCalculo_ValidacionDelFormulario(mDesigner.MiCom, P1.Valor)
                        Return True
                    End If
                Else
                    If cUtilCadena.IsNull(P1.Valor) Then
                        If Delete(P1, mDesigner) Then
                            mDesigner.Validador = Nothing
                            Return True
                        End If
                    Else
                        If Update(P1, mDesigner) Then
                            mDesigner.Validador.DynaValidador = P1.Valor
                            Return True
                        End If
                    End If

                End If
            ' Every other property is a column of the annexed-table row, and that row is only ever
            ' updated here, never inserted or deleted. For example, CFDT_CONTROLCAMBIOS writes
            ' column CONTROLCAMBIOS.
            Case Else
                P1.NBTabla = mDesigner.MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA
                P1.NBColumna = columnaNombre
                Return Update(P1, mDesigner)
        End Select
    End Function

    ''' <summary>
    ''' Checks for an existing form calculation by event type through cSQLDesigner.ExistsCalculo,
    ''' passing the form name for both name arguments. The query generator created here only carries
    ''' debug labels into that call. Any exception is reported through TrataError and treated as not
    ''' existing.
    ''' </summary>
    Public Overrides Function ExistsCalculo(P As _Apunte.cPropiedad_Calculo, ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf ObjetoCalificado Is cCatalogFormulario Then Return False

        Dim mDesigner As cCatalogFormulario = ObjetoCalificado

        Try

            Dim mQ As cQueryGen = mDesigner.BaseDatos.NewQueryGenerator
            mQ.DbgTipo = CDebugItem.eTipoCodigo.NoHayCodigo
            mQ.DbgInfo = Me.GetType.ToString & "|ExistsCalc_form" & "(" & mDesigner.Nombre & "." & P.Nombre & ")"


            Return cSQLDesigner.ExistsCalculo(mDesigner.MiCom, mQ, mDesigner.Nombre, mDesigner.Nombre, P.TipoEvento)

        Catch ex2 As Exception
            mDesigner.TrataError(ex2.Message, "ExistsCalc_fORM")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up an advanced-property row in the form's _PA table with a SELECT on
    ''' CATALOGFORMULARIODESIGNER = PF AND PROPIEDAD = PP. Both values are bound as ANSI text
    ''' parameters. Any returned row gives True. A query error is reported and returns False, so
    ''' callers cannot tell failure from absence.
    ''' </summary>
    Public Overrides Function Exists(P As cPropiedad, ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf ObjetoCalificado Is cCatalogFormulario Then Return False

        Dim mDesigner As cCatalogFormulario = ObjetoCalificado

        Try
            Dim mQ As cQueryGen = mDesigner.BaseDatos.NewQueryGenerator
            mQ.Table = mDesigner.MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA_PA
            mQ.TipoOperacion = cQueryGen.eTipoOperacion.Selects
            Dim mParamId As cQueryGen.cParam = New cQueryGen.cParam("PF", mDesigner.Nombre, cQueryGen.eTipoDato.Texto_ANSI)
            Dim mParamPropiedad As cQueryGen.cParam = New cQueryGen.cParam("PP", P.Nombre, cQueryGen.eTipoDato.Texto_ANSI)
            mQ.Parameters.Add(mParamId)
            mQ.Parameters.Add(mParamPropiedad)

            mQ.Columnas.Add(New cQueryGen.cExpCol("CATALOGFORMULARIODESIGNER"))
            mQ.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND
            mQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("CATALOGFORMULARIODESIGNER"), cQueryGen.eTipoCond.EqualTo, New cQueryGen.cExpParameter(mParamId)))
            mQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("PROPIEDAD"), cQueryGen.eTipoCond.EqualTo, New cQueryGen.cExpParameter(mParamPropiedad)))

            mQ.DbgTipo = CDebugItem.eTipoCodigo.NoHayCodigo
            mQ.DbgInfo = Me.GetType.ToString & "|" & "Exists" & "(" & mDesigner.Nombre & "." & P.Nombre & ")"

            Return Not mQ.Build_And_Execute_Select().EOF
        Catch ex2 As Exception
            mDesigner.TrataError(ex2.Message, "Exists_PA_form")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Insert, Update and Delete share one shape: a non-form target returns False with no database
    ''' work; otherwise the property object performs its own write against the designer.
    ''' </summary>
    Public Overrides Function Delete(P As cPropiedad, ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf ObjetoCalificado Is cCatalogFormulario Then Return False
        Dim mDesigner As cCatalogFormulario = ObjetoCalificado

        Return P.Delete(mDesigner)
    End Function
    Public Overrides Function Update(P As cPropiedad, ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf ObjetoCalificado Is cCatalogFormulario Then Return False
        Dim mDesigner As cCatalogFormulario = ObjetoCalificado

        Return P.Update(mDesigner)
    End Function
    Public Overrides Function Insert(P As cPropiedad, ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf ObjetoCalificado Is cCatalogFormulario Then Return False

        Dim mDesigner As cCatalogFormulario = ObjetoCalificado

        Return P.Insert(mDesigner)

    End Function

End Class
