#Region " Imports "

Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Imports _Comunes

#End Region

<Serializable()> Partial Public Class cCatalogFormularioTipoDatos

  Inherits cCatalogComponentePlan

#Region "Variables miembro"

  ''' <summary>
  ''' Nothing means not read yet; "" means read, with no value.
  ''' </summary>
  Private pTipoSql As String = Nothing 'Cache para la propiedad TipoSQl

#End Region

#Region " Atributos "

  Public Const TIPOPGS_COMBO As String = "combo"
  Public Const TIPOPGS_COMBOIMAGE As String = "ComboImage"


  'Tipos de datos datos definidos en la tabla CatalogFormularioTipoDatos
  Public Const LIMITETIPOSFIJOS As Integer = 106
  Public Const TIPOCONTROL_PREDEFINIDOS As String = "1"
  Public Const TIPOCONTROL_COMBO As String = "3"
  Public Const TIPOCONTROL_CAMPOAVANZADO As String = "5"

#Region "Datos Tabla"
  'Campos grabados físicamente en BBDD
  Protected pId As String = String.Empty
  Public Nombre As String = String.Empty
  Public CatalogTipoControl As String
  Public TipoVALMELOR As String = String.Empty

  Protected pNBTabla As String = String.Empty
  Protected pNBCampoIdLimpio As String = String.Empty
  Protected pNBCampoTituloLimpio As String = String.Empty

  Public NBCampoIdCompleto As String = String.Empty
  Public NBCampoTituloCompleto As String = String.Empty
  Protected pSQLInit As String = String.Empty
  Public PadreID As String = String.Empty
  Protected pPadre As cCatalogFormularioTipoDatos = Nothing ' Tipo de Dato padre
  Public SqlInitHijo As String = String.Empty    'Select para relleno los elementos de un combo en cascada. 
  Public SqlLeerRegistro As String = String.Empty

#End Region

#End Region

#Region " Propiedades "

  '-----------------------------------------------------------------
  'Comentarios:
  '           Permite acceder a la referencia al formulario, disponible 
  '           cuando el objeto se instancia desde un campo del formulario.
  Public MiFormulario As cCatalogFormulario = Nothing

  'Formula que se utilizará para construir la vista
  Public FormulaSQLCamposVista As String = String.Empty


#End Region

#Region "Cosas Específicas para TipoDato"

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' (Dev 20/07) Guarda los valores posibles para CampoCombo
  ''' </summary>
  ''' <remarks>
  ''' </remarks>
  ''' <history>
  ''' 	[Dev]	20/07/2005	Created
  ''' </history>
  ''' -----------------------------------------------------------------------------
  Public pComboItems As Collection = Nothing

  Protected pComboConValoresFijos As Boolean = False 'Leida de BBDD. Define modo de funcionamiento mixto del combo
  Protected pValoresFijosCargados As Boolean = False 'Indica que ya se han cargado

#End Region

#Region "Datos del Proceso leidos"
#End Region

#Region " Constructedor "

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' 	(Dev 20/07) *** Constructor ***
  ''' </summary>
  ''' <param name="aCom"></param>
  ''' <remarks>
  ''' </remarks>
  ''' <history>
  ''' 	[Dev]	20/07/2005	Created
  ''' </history>
  ''' -----------------------------------------------------------------------------
  Sub New(ByVal aCom As cComunArea)
    MyBase.New(aCom)
    MiFormulario = Nothing
  End Sub
  ''' <summary>
  ''' A type that belongs to a form; it takes the form's area.
  ''' </summary>
  Sub New(ByVal aFormulario As cCatalogFormulario)
    MyBase.New(aFormulario.MiCom)
    MiFormulario = aFormulario
  End Sub

#End Region

  Private Property sel As Object


#Region " Propiedades Calculadas "


  ''' <summary>
  ''' Loads the advanced properties from the database on first access; if that load fails this
  ''' returns Nothing.
  ''' </summary>
  Public ReadOnly Property PropiedadesAvanzadas__ As cPropiedadesAvanzadas_Para_TiPoDato
    Get

      If PropiedadesAvanzadas Is Nothing Then
        'Cargar Propiedades Avanzadas y formato
        Call CargarPropiedadesAvanzadas__(Nothing)

      End If
      Return PropiedadesAvanzadas
    End Get
  End Property

#Region "Cosas Específicas para BBDD"

  '-----------------------------------------------------------------
  'Function/Sub:  SQLInit
  'Descripcion:   Comando que debe ser ejecutado para inicializar
  '               las opciones posibles.
  '               Cada registro debe tenor 3 columnas:
  '               Id, Código, Descripción.
  '               La Columna 1 no se muestra.
  '-----------------------------------------------------------------
  Public ReadOnly Property SQLInit() As String
    Get
      ' A client selector with no stored SQLInit gets a generated query over CLIENTE.
      Select Case TipoCampo
        Case eTipoCampoformulario.SelectorClientes
          Return Me.SQLInit_ParaSelectorDeClientes
        Case Else
          Return pSQLInit
      End Select
    End Get
  End Property

  '-----------------------------------------------------------------
  'Function/Sub:  SQLInit_ParaSelectorDeClientes
  'Descripcion:   Comando por defecto para el selector de clientes
  '               si no se ha definido un SQLInit propio.
  '-----------------------------------------------------------------
  Protected Function SQLInit_ParaSelectorDeClientes() As String
    If cUtilCadena.IsNotNull(pSQLInit) Then
      Return pSQLInit
    Else
      Dim oQ As cQueryGen = Me.NewQueryGen
      oQ.Table = "CLIENTE"
      oQ.Columnas.Add(New cQueryGen.cExpCol("ID"))
      ' Title example: RAZONSOCIAL "ACME" with CIF "B123" gives "ACME(B123)"; an empty or null CIF
      ' gives just "ACME".
      Dim ExpCif As New cQueryGen.cExpFuncion("ISNULL", New Object() {"CIF", "''"})
      Dim ExpCifEntreParentesis As New cQueryGen.cExpFuncion("CASEWHEN", New Object() {New cQueryGen.cCond(ExpCif, cQueryGen.eTipoCond.Equal, "''"), "''", New cQueryGen.cExpFuncion("&", New Object() {"'('", ExpCif, "')'"})})
      oQ.Columnas.Add(New cQueryGen.cExpFuncion("&", New Object() {"RAZONSOCIAL", ExpCifEntreParentesis}, "TITULO"))
      oQ.WhereCondition.Booleancond = cQueryGen.eBooleanCond.[Or]
      ' [%pattern%] and [%value%] stay as literal markers in the built SQL. A row matches on its
      ' uppercased name or on an exact CIF.
      oQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpFuncion("UPPER", "RAZONSOCIAL"), cQueryGen.eTipoCond.[Like], "[%pattern%]"))
      oQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CIF", cQueryGen.eTipoCond.Equal, "[%value%]"))
      Return oQ.Build_SQL().Query
    End If
  End Function

  '-----------------------------------------------------------------
  'Function/Sub:  NBTabla
  'Descripcion:   Nombre de la Tabla qeu contiene el valor.
  '-----------------------------------------------------------------
  Public ReadOnly Property NBTabla() As String
    Get
      Select Case TipoCampo
        Case eTipoCampoformulario.SelectorClientes
          ' The defaults name the table and columns of the generated client query and apply only
          ' while nothing is stored.
          Return IIf(cUtilCadena.IsNull(pNBTabla), "CLIENTE", pNBTabla)
        Case Else
          Return pNBTabla
      End Select

    End Get
  End Property


  '-----------------------------------------------------------------
  'Function/Sub:  NBCampoId()
  'Descripcion:   Devuelve el nombre del campo Código.
  '               Hay que tener en cuenta que si el campo combo depende 
  '               de otros,este codigo o Id puede ser un conjunto de valores
  '               separados por el delimitador.
  '-----------------------------------------------------------------
  Public ReadOnly Property NBCampoId() As String
    Get
      Select Case TipoCampo
        Case eTipoCampoformulario.SelectorClientes
          Return IIf(cUtilCadena.IsNull(pNBCampoIdLimpio), "ID", pNBCampoIdLimpio)
        Case Else
          Return pNBCampoIdLimpio
      End Select
    End Get
  End Property

  '-----------------------------------------------------------------
  'Function/Sub:  NBCampoTitulo()
  'Descripcion:   Devuelve el nombre del campo Descripción.
  '-----------------------------------------------------------------
  Public ReadOnly Property NBCampoTitulo() As String
    Get
      Select Case TipoCampo
        Case eTipoCampoformulario.SelectorClientes
          Return IIf(cUtilCadena.IsNull(pNBCampoTituloLimpio), "RAZONSOCIAL", pNBCampoTituloLimpio)
        Case Else
          Return pNBCampoTituloLimpio

      End Select
    End Get
  End Property

#End Region


#End Region

#Region " Métodos Públicos "

#Region "Aux de Addprops"

  'Retorna la lista de propiedades que tiene sentido que se puedan definir para un 
  Public Overridable ReadOnly Property Todas_Las_Propiedades_posibles() As cListaDePropiedades
    Get

      ' A new list is built on every read, so the values reflect the current in-memory state.
      Todas_Las_Propiedades_posibles = New cListaDePropiedades
      'Primero poner todas las propiedades
      Todas_Las_Propiedades_posibles = PropiedadesAvanzadas__.Todas_Las_Propiedades_Posibles_XDefecto(MiCom)
      'Añadir Propiedades reales correspondientes a las CASACAS
      Todas_Las_Propiedades_posibles.Item("CFDED_ID").ValorReal = Me.Id()
      Todas_Las_Propiedades_posibles.Item("CFDTD_NBCAMPOID").ValorReal = Me.NBCampoIdCompleto
      Todas_Las_Propiedades_posibles.Item("CFDTD_NBCAMPOTITULO").ValorReal = Me.NBCampoTituloCompleto
      ' The raw stored table name is shown here, not the CLIENTE default that NBTabla returns.
      Todas_Las_Propiedades_posibles.Item("CFDTD_NBTABLA").ValorReal = Me.pNBTabla
      Todas_Las_Propiedades_posibles.Item("CFDTD_NOMBRE").ValorReal = Me.Nombre
      ' This shows the effective SQLInit, so a client selector with nothing stored displays the
      ' generated query.
      Todas_Las_Propiedades_posibles.Item("CFDTD_SQLINIT").ValorReal = Me.SQLInit
      Todas_Las_Propiedades_posibles.Item("CFDTD_SQLINITHIJO").ValorReal = Me.SqlInitHijo
      Todas_Las_Propiedades_posibles.Item("CFDTD_SQLLEERREGISTRO").ValorReal = Me.SqlLeerRegistro
      ' Only offered when the data model has the VALORESFIJOS column.
      If MiCom.DataModel.Existe(MiCom.DataModel.CATALOGFORMULARIOTIPODATOS, "VALORESFIJOS") Then
        Todas_Las_Propiedades_posibles.Item("CFDTD_VALORESFIJOS").ValorReal = Me.ComboConValoresFijos
      End If
      If MiCom.Habilitado("CONFIG_FORM_USAR_SQLCAMPOSVISTA") Then Todas_Las_Propiedades_posibles.Item("CFDTD_FORMULASQLCAMPOSVISTA").ValorReal = Me.FormulaSQLCamposVista

      'Añadir Propiedades reales correspondientes a las propiedades existentes (solo las que no se han añadido anteriormente pero que tienen alguna propiedad grabada)

      For Each Nombre As String In PropiedadesAvanzadas__.Keys
        Dim Prop As cPropiedad = PropiedadesAvanzadas__.Item(Nombre)
        ' Stored values overwrite the defaults. Stored names with no default are kept as editable
        ' text in the "¬No soportada" group so they are not lost.
        If Todas_Las_Propiedades_posibles.Contains(Nombre) Then
          Todas_Las_Propiedades_posibles.Item(Nombre).ValorReal = Prop.Valor
        Else
          'Añadir una propiedad no soportada, para que pueda ser editada igualmente
          Dim PNo As New cPropiedadAvanzada(Prop.Nombre)
          PNo.ValorReal = Prop.Valor
          PNo.TipoValor = cPropiedad.eTipoValor.Texto
          PNo.ModificableXDisenio = True
          PNo.Titulo = Prop.Nombre
          PNo.Descripcion = "¬Propiedad no soportada en esta versión de Plan"
          PNo.Grupo = "¬No soportada"
          Todas_Las_Propiedades_posibles.Add(PNo)
        End If
      Next
      'en el caso de campos básicos eliminar propiedades avanzadas que no deberian estar

      If Me.Id < 1000 And Me.Id <> 101 And Me.Id <> 26 Then 'Si no es de BBDD ni de Edición HTML
        Todas_Las_Propiedades_posibles.RemoveGroup("¬Selectores")
        Todas_Las_Propiedades_posibles.RemoveGroup("¬Campos autocomplete")
      ElseIf Me.Id = 101 Then


        'Edicion de Html (12/03/2010)
        Todas_Las_Propiedades_posibles.Remove("CFDTD_NOMBRE")
        Todas_Las_Propiedades_posibles.Remove("CFDTD_NBTABLA")
        Todas_Las_Propiedades_posibles.Remove("CFDTD_NBCAMPOID")
        Todas_Las_Propiedades_posibles.Remove("CFDTD_NBCAMPOTITULO")
        If MiCom.Habilitado("CONFIG_FORM_USAR_SQLCAMPOSVISTA") Then Todas_Las_Propiedades_posibles.Remove("CFDTD_FORMULASQLCAMPOSVISTA")
        Dim SelDDLCSS_XDefecto As _Comunes.cSelect_ = cSQLDesigner.GetListaCss(MiCom, "TD")
        If SelDDLCSS_XDefecto IsNot Nothing AndAlso SelDDLCSS_XDefecto.Count > 0 Then
          Todas_Las_Propiedades_posibles.Item("dropdown_cssclass").ValoresParaCombo = cUtilSortedList.GetListFromSelect(SelDDLCSS_XDefecto)
        End If
      ElseIf Me.Id >= 1000 Then
        'Anadir los CSS de Plan
        Dim SelDDLCSS_XBBDD As _Comunes.cSelect_ = cSQLDesigner.GetListaCss(MiCom, "TD")
        If SelDDLCSS_XBBDD IsNot Nothing AndAlso SelDDLCSS_XBBDD.Count > 0 Then
          'Recorrer el Select y añadir cada valor
          Todas_Las_Propiedades_posibles.Item("dropdown_cssclass").ValoresParaCombo = cUtilSortedList.GetListFromSelect(SelDDLCSS_XBBDD)
        End If

      End If


    End Get

  End Property

#End Region


#Region "SQLINIT  -  CATALOGTIPODATOS - Leido indirectamente por PROCESO"

  ''' <summary>
  ''' Example: ("1200","3") gives Combo, ("1200","5") gives CampoAvanzado, ("7","") gives type 7 and
  ''' ("abc","3") gives SinAsingnar.
  ''' </summary>
  Public Shared Function str2eTipoCampoformulario(ByVal valor As String, ByVal TipoControl As String) As eTipoCampoformulario
    If IsNumeric(valor) Then
      Return int2eTipoCampoformulario(Val(valor), TipoControl)
    End If
    Return eTipoCampoformulario.SinAsingnar
  End Function

  Public Shared Function str2eTipoCampoformulario(ByVal valorTipo As String, ByVal aCom As cComunArea) As eTipoCampoformulario
    ' In VB an empty string equals Nothing, so "" also gives SinAsingnar.
    If valorTipo = Nothing Then
      Return eTipoCampoformulario.SinAsingnar
    Else
      ' Core Ids return at once. Higher ones cost a database read on every call, and a missing row
      ' gives SinAsingnar.
      If valorTipo <= LIMITETIPOSFIJOS Then
        Return CType(CInt(valorTipo), eTipoCampoformulario)
      End If
      '- El Id del Tipo de Dato es un Id 
      Dim ltd As New cCatalogFormularioTipoDatos(aCom)
      'Rellenar desden la BBDD
      If ltd.load2_BD(valorTipo) Then
        'Devolver el TipoDato con su Id
        Return ltd.TipoCampo
      Else
        'No Corresponde a los tipos que maneja PLAN?
        Return eTipoCampoformulario.SinAsingnar
      End If
    End If
  End Function

  ''' <summary>
  ''' Zero means unassigned, and values up to LIMITETIPOSFIJOS are core enum members. Anything
  ''' higher is a Combo unless its control type is TIPOCONTROL_CAMPOAVANZADO.
  ''' </summary>
  Public Shared Function int2eTipoCampoformulario(ByVal valor As Integer, ByVal TipoControl As String) As eTipoCampoformulario
    If valor = 0 Then
      Return eTipoCampoformulario.SinAsingnar
    ElseIf valor <= LIMITETIPOSFIJOS Then 'Qudan solo los tipos Core de plan
      Return CType(valor, eTipoCampoformulario)
    End If

    'Tipo avanzado
    If TipoControl = TIPOCONTROL_CAMPOAVANZADO Then
      Return eTipoCampoformulario.CampoAvanzado
    End If

    Return eTipoCampoformulario.Combo

  End Function
  '-----------------------------------------------------------------
  'Function/Sub: TipoCampo()
  'Descripcion:  Devuelve el Id del Tipo de Datos
  '-----------------------------------------------------------------
  Public ReadOnly Property TipoCampo() As eTipoCampoformulario
    Get
      ' Uses the overload that needs no database, because SQLInit, NBTabla and the column names
      ' call this on every read.
      Return str2eTipoCampoformulario(pId, CatalogTipoControl)
    End Get
  End Property
#End Region


  '-----------------------------------------------------------------
  'Function/Sub:  EsCombo()
  'Descripcion:   Devuelve TRUE si es un combo (dependiente o no)
  '-----------------------------------------------------------------
  Public ReadOnly Property EsCombo() As Boolean
    Get
      ' Case and surrounding spaces in TipoVALMELOR are ignored. "ComboImage" does not count, while a
      ' client selector always does.
      Return (TipoVALMELOR.ToLower.Trim = TIPOPGS_COMBO Or TipoCampo = eTipoCampoformulario.SelectorClientes)
    End Get
  End Property


  Public ReadOnly Property MiCampo() As cCatalogProcesoCampo
    Get

      If MiFormulario Is Nothing Then Return Nothing

      For Each Campo As cCatalogProcesoCampo In MiFormulario.CamposFormulario

#Disable Warning BC42016 ' Conversión de "Object" a "Boolean".
        ' Compared by reference, so a cloned type never matches the field that holds the original.
        ' The first matching field is returned.
        If Campo.Tipo(False) Is Me Then Return Campo
#Enable Warning BC42016 ' Conversión de "Object" a "Boolean".
      Next

      Return Nothing

    End Get
  End Property

  Public ReadOnly Property ItemsCargados() As Boolean
    Get
      Return pComboItems IsNot Nothing
    End Get
  End Property

  Public ReadOnly Property ComboConValoresFijos() As Boolean
    Get
      ' Non-combos and combos with a parent type never count as fixed, whatever was stored.
      If Me.EsCombo = False Then Return False
      If Me.Padre(False) IsNot Nothing Then Return False
      ' In "select" mode the stored flag decides. Other modes default to fixed values unless
      ' SQLInit refers to a form field through "[@VALMELOR!", and dropdown_fixedvalues can override
      ' that default. Example: stored flag False and SQLInit "... WHERE PAIS=[@VALMELOR!Pais]" gives a
      ' default of False.
      If PropiedadesAvanzadas__.ItemValueSTR("dropdown_mode", "select").Trim.ToLower = "select" Then Return Me.pComboConValoresFijos
      '----------------------------------------------------------------------------------
      '(Dev 10/07/2014) Si el SQLINIT no es dependiente de Campo, se pueden definir los valores fijos.
      '----------------------------------------------------------------------------------

      Dim ValorXDefecto As Boolean = (Me.pComboConValoresFijos Or Not (Me.SQLInit.IndexOf("[@VALMELOR!") >= 0))
      Return PropiedadesAvanzadas__.ItemValueBool("dropdown_fixedvalues", ValorXDefecto)
    End Get
  End Property
  Public ReadOnly Property EsCampoAvanzado() As Boolean
    Get
      ' Needs both an Id above LIMITETIPOSFIJOS and control type TIPOCONTROL_CAMPOAVANZADO.
      Return Me.Id > LIMITETIPOSFIJOS And Me.CatalogTipoControl = TIPOCONTROL_CAMPOAVANZADO
    End Get
  End Property

  Public ReadOnly Property SQLInitHijos_DependienteDeCampos() As Boolean
    Get
      Return cUtilSustituirVariables.DependienteDeCampos(Me.SqlInitHijo)

    End Get
  End Property

  Public Overridable Function Clonar() As cCatalogFormularioTipoDatos
    Clonar = New cCatalogFormularioTipoDatos(Me.MiFormulario)
    ' - Campos Datos Db
    Clonar.pTipoSql = Me.pTipoSql
    Clonar.pId = Me.pId
    Clonar.Nombre = Me.Nombre
    Clonar.CatalogTipoControl = Me.CatalogTipoControl
    Clonar.TipoVALMELOR = Me.TipoVALMELOR
    Clonar.pNBTabla = Me.pNBTabla
    Clonar.pNBCampoIdLimpio = Me.pNBCampoIdLimpio
    Clonar.NBCampoIdCompleto = Me.NBCampoIdCompleto
    Clonar.pNBCampoTituloLimpio = Me.pNBCampoTituloLimpio
    Clonar.NBCampoTituloCompleto = Me.NBCampoTituloCompleto
    Clonar.pSQLInit = Me.pSQLInit
    Clonar.PadreID = Me.PadreID
    If Me.pPadre IsNot Nothing Then
      ' The parent chain is cloned recursively, so the clone never shares a parent object with the
      ' source.
      Clonar.pPadre = Me.pPadre.Clonar
    End If
    Clonar.SqlInitHijo = Me.SqlInitHijo
    Clonar.SqlLeerRegistro = Me.SqlLeerRegistro

    ' - Campos Propios
    Clonar.pComboItems = Nothing
    Clonar.pComboConValoresFijos = Me.pComboConValoresFijos
    Clonar.pValoresFijosCargados = Me.pValoresFijosCargados
    ' - Propiedades avanzadas (RefEnMemo)
    Clonar.PropiedadesAvanzadas = Me.PropiedadesAvanzadas
    ' Items are shared only for fixed-value lists already marked loaded. In any other case the
    ' clone starts with Nothing and loads its own on first use.
    If Clonar.ComboConValoresFijos And Clonar.pValoresFijosCargados Then
      Clonar.pComboItems = Me.pComboItems   'Ok, son valores fijos, pueden ser compartidos. 
      'Ojo. Habrá que clonar la Cacha en "CUALQUIER" otro caso.
    End If


  End Function

  Protected Function pComboItems_SQL(ByVal SQLScript As String, ByVal IdComboPadre As String) As Collection

    pComboItems_SQL = New Collection 'Para poder manejar como Arry
    Try

      Dim Rs As New cSelect_

      Dim txtSQL As String = pSustituirVariables(SQLScript, IdComboPadre)
      ' A query that fails to open yields an empty collection. An exception later returns the rows
      ' gathered so far.
      If Rs.Open_(BaseDatos, txtSQL) = False Then Return pComboItems_SQL

      Dim ParentColumn As String = PropiedadesAvanzadas__.ItemValueSTR("dropdown_tree_parent", String.Empty)
      Dim EnabledColumn As String = PropiedadesAvanzadas__.ItemValueSTR("dropdown_enabled", String.Empty)
      Dim GroupColumn As String = PropiedadesAvanzadas__.ItemValueSTR("dropdown_group", String.Empty)
      Dim ClassColumn As String = PropiedadesAvanzadas__.ItemValueSTR("dropdown_cssclass", String.Empty)

      Dim HadParentColumn As Boolean = Not cUtilCadena.IsNull(ParentColumn)
      Dim HadEnabledColumn As Boolean = Not cUtilCadena.IsNull(EnabledColumn)
      Dim HadGroupColumn As Boolean = Not cUtilCadena.IsNull(GroupColumn)
      Dim HadClassColumn As Boolean = Not cUtilCadena.IsNull(ClassColumn)

      'Navegar por el resultado. 
      Do While Not Rs.EOF
        Dim I As New cCatalogItem
        ' The key comes from the NBCampoId column, then from a column named Id, then an empty
        ' string. The title below follows the same pattern with Titulo.
        I.Clave = Rs.CampoSiExiste(Me.NBCampoId, Rs.CampoSiExiste("Id", String.Empty).ToString).ToString
        I.Nombre = Rs.CampoSiExiste(Me.NBCampoTitulo, Rs.CampoSiExiste("Titulo", String.Empty).ToString).ToString
        I.Nombre = NormalizaCadenaParaCombo(I.Nombre)
        Call cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, I.Nombre, I.IdIcon, I.NombreFinal)
        If HadParentColumn Then I.ClavePadre = Rs.CampoSiExiste(ParentColumn, String.Empty).ToString
        If HadEnabledColumn Then I.Enabled = CType(Rs.CampoBoolSiExiste(EnabledColumn, True), Boolean)
        If HadGroupColumn Then I.Grupo = Rs.CampoSiExiste(GroupColumn, String.Empty).ToString
        If HadClassColumn Then I.cssClass = Rs.CampoSiExiste(ClassColumn, String.Empty).ToString
        ' VB Collection keys ignore case, so rows whose keys repeat or differ only in case count
        ' once; the first row read wins.
        If pComboItems_SQL.Contains(I.Clave) = False Then pComboItems_SQL.Add(I, I.Clave)
        Rs.MoveNext()
      Loop
      Return pComboItems_SQL

    Catch ex As Exception
      Call Me.TrataError(ex, "ComboItems_SQL (TipoDato=" & Me.Nombre & " Id=" & Me.Id & ")")
      Return pComboItems_SQL
    End Try
  End Function

  Protected Function pComboItems_JSCRIPT(ByVal JSScript As String, ByVal IdComboPadre As String) As Collection
    ' This also replaces the instance cache pComboItems, so a call for child values changes what
    ' ComboItems returns until it reloads.
    pComboItems = New Collection

    Try  'El combo Cascada

      ' Needs MiFormulario; if it is Nothing the exception is caught and an empty collection is
      ' returned.
      Dim CalcScript As New cCalculoScriptEvaluator_ComboSQLInit(MiCom, MiFormulario, MiFormulario.MiProceso, Me.MiCampo, IdComboPadre)
      Dim ErrorParse As String = String.Empty
      Dim Result As cCalcResultadoScript_ComboSQLInit = DirectCast(CalcScript.EvaluaScript(JSScript, ErrorParse), cCalcResultadoScript_ComboSQLInit)
      Dim ErrorComp As String = String.Empty
      ' A script that yields no result leaves an empty collection, not Nothing.
      If Result Is Nothing Then Return pComboItems

      pComboItems = Result.___Items

      For Each I As cCatalogItem In pComboItems
        I.Nombre = NormalizaCadenaParaCombo(I.Nombre)

        If Not MiCom Is Nothing Then
          Call cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, I.Nombre, I.IdIcon, I.NombreFinal)
        Else
          I.IdIcon = String.Empty
          I.NombreFinal = cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(I.Nombre)
        End If


      Next

      Return pComboItems

    Catch ex As Exception
      Call Me.TrataError(ex, "pComboItems_JSCRIPT")
      Return pComboItems


    End Try


  End Function

#Region "Uso de combos"


  Public ReadOnly Property ComboItems(Optional ByVal ForzarRefresco As Boolean = False) As Collection
    Get
      Try
        Dim ActualizarCombo As Boolean = ForzarRefresco
        ' A fixed-value combo is not reloaded even when a refresh is forced. The next line still
        ' loads it the first time, so this order matters.
        If Me.ComboConValoresFijos Then ActualizarCombo = False
        If Me.pComboItems Is Nothing Then ActualizarCombo = True
        'Si Necesita Actualizar pComboItems
        If ActualizarCombo AndAlso Me.EsCombo Then
          ' An empty SQLInit returns Nothing and leaves the cached items as they were.
          If cUtilCadena.IsNull(SQLInit) Then Return Nothing 'perderemos el combo de campos actualmente cargados
          'Si es de tipo dependiente, el combo se obtiene consultar utilizando el ID del objeto Padre (caso de combos en cascada)
          If cCalculo.StrScript2TipoCalculo(SQLInit) = cCalculo.eTipoMotorCalculo.Script_JScript Then
            pComboItems = Me.pComboItems_JSCRIPT(SQLInit, String.Empty)
          Else
            pComboItems = Me.pComboItems_SQL(SQLInit, String.Empty)
          End If
        End If
        Return pComboItems

      Catch ex As Exception
        ' Errors give Nothing; the page is flagged only in advanced error-message mode.
        If (MiCom.ModoMensajeErrorAvanzado) Then MiCom.ErroresEnPagina = True
        Return Nothing
      End Try

    End Get
  End Property

  Public ReadOnly Property EsDopDownToggle() As Boolean
    Get
      If Not Me.EsCombo Then Return False
      Return PropiedadesAvanzadas__.ItemValueSTR("dropdown_mode", "select").Trim.ToLower = "dropdowntoggle"
    End Get
  End Property

  Public ReadOnly Property VistaEnArbol() As Boolean
    Get
      If Not Me.EsDopDownToggle Then Return False
      Return Not cUtilCadena.IsNull(PropiedadesAvanzadas__.ItemValueSTR("dropdown_tree_parent", String.Empty))
    End Get
  End Property

  Public ReadOnly Property VistaConAgrupaciones() As Boolean
    Get
      ' Tree view wins over grouping.
      If Me.VistaEnArbol Then Return False
      Return Not cUtilCadena.IsNull(PropiedadesAvanzadas__.ItemValueSTR("dropdown_group", String.Empty))
    End Get
  End Property

  Public ReadOnly Property Multiple() As Boolean
    Get
      If TipoCampo <> eTipoCampoformulario.Combo Then Return False
      If PropiedadesAvanzadas__.ItemValueSTR("dropdown_mode", "select") <> "dropdowntoggle" Then Return False
      Return PropiedadesAvanzadas__.ItemValueBool("dropdown_multiple", False)
    End Get
  End Property

  Public ReadOnly Property Autocomplete() As Boolean
    Get
      If TipoCampo = eTipoCampoformulario.SelectorClientes Then Return True
      Return PropiedadesAvanzadas__.ItemValueBool("autocomplete", False)
    End Get
  End Property

  Public Sub CargarComboHTML(ByVal Items As Collection, ByVal UlList As HtmlGenericControl, ByVal NombreControlUnico As String, ByVal CurrentSelectedValue As String)

#Disable Warning BC42016 ' Conversión de "Object" a "String".
#Disable Warning BC42016 ' Conversión de "Object" a "String".
    ' Nothing in Items returns before the clear and leaves any earlier list in UlList untouched.
    Try

      'Vaciar la recogida de estos elementos
      If Items Is Nothing Then Exit Sub

      'Limpiar Estructura
      UlList.Controls.Clear()

      'Opción Vacío
      Dim LiHead As New HtmlGenericControl("li")
      ' The first entry is the empty choice. In multiple mode it clears the selection and gets a
      ' close link beside it.
      UlList.Controls.Add(LiHead)
      LiHead.ID = "ListItem_" & NombreControlUnico & "_"
      LiHead.Attributes("class") = " PWArbolNivel0"
      LiHead.Attributes("value") = Nothing
      Dim An As New HtmlAnchor
      LiHead.Controls.Add(An)
      An.Attributes("class") = " PWArbolTitulo  void "
      An.Attributes("value") = String.Empty

      ' Reads PropiedadesAvanzadas directly, so the advanced properties must already be loaded.
      If Not Me.PropiedadesAvanzadas.ItemValueBool("dropdown_multiple", False) Then
        'PRopiedadas avanzadas segun MULTIPLE
        An.Attributes("onclick") = "javascript:combo_dropdown_Select(" & cUtilCadena.Str2JavascriptParametro(NombreControlUnico, "'") & ",''," & cUtilCadena.Str2JavascriptParametro(LiHead.ID, "'") & ",this);"
        An.InnerText = String.Empty
      Else
        'Multiple
        An.Attributes("onclick") = "javascript:combo_dropdown_Select_Multiple(" & cUtilCadena.Str2JavascriptParametro(NombreControlUnico, "'") & ",''," & cUtilCadena.Str2JavascriptParametro(LiHead.ID, "'") & ",this);"
        An.InnerText = "<" & Me.MiCom.GetWord("¬Borrar selección") & ">"
        An.Attributes("class") = " PWMultipleBorrarTodo "
        'Opción CANCELAR Y CERRAR
        Dim Cerra As New HtmlAnchor
        LiHead.Controls.Add(Cerra)
        'Cerrar el Dropdown
        If MiCom.Get_ConfigValue2("CONFIG_BOOTSTRAP_VERSION") = 4 Then
          ' Bootstrap 4 shows a menu with the show class on the menu; earlier versions use open on
          ' the dropdown.
          Cerra.Attributes("onclick") = "javascript:$(this).parents('.dropdown-menu').first().removeClass('show'); $(this).parents('.dropdown').removeClass('open');"
        Else
          Cerra.Attributes("onclick") = "javascript:$(this).parents('.dropdown').first().removeClass('open');"
        End If

        Cerra.Attributes("Class") = " PWMultipleBorrarTodoCerrar "
        Cerra.InnerHtml = "&nbsp"

      End If

      Dim NivelDefaultOpen As Integer = Me.PropiedadesAvanzadas__.ItemValueInt("dropdown_tree_level", 0)
      If VistaEnArbol Then
        Dim LItm As Collection = Me.ListItem_2_Recursive(Items)
        CargarCombo_Arbol(LItm, UlList, NivelDefaultOpen, 0, NombreControlUnico, CurrentSelectedValue)
      Else
        If VistaConAgrupaciones Then
          'Si se ve agrupado no se debe ordenar el combo si el SQLInit ya viene ordenado (caso específico QueryDisignerView) En general se debe ordenar
          If Not SQLInit.ToLower.Contains("order by ") Then
            ' SQLInit is lowercased first, so "ORDER BY " in any case counts as already sorted and
            ' the query order is kept.
            Items = ListItem_SortByGroupAndName(Items)
          End If
        End If

        CargarCombo_Arbol(Items, UlList, 0, 0, NombreControlUnico, CurrentSelectedValue)
      End If
    Catch ex As Exception
      Call Me.TrataError(ex, "CargarComboHTML")
      Throw ex
    End Try
#Enable Warning BC42016 ' Conversión de "Object" a "String".
#Enable Warning BC42016 ' Conversión de "Object" a "String".
  End Sub
  Protected Sub CargarCombo_Arbol(ByVal RItems As Collection, ByVal ControlUlParent As HtmlGenericControl, NivelDefaultOpen As Integer, ByVal NivelRecursividad As Integer, ByVal NombreControlUnico As String, ByVal CurrentSelectedValue As String)

    'Para controlar los títulos de grupo
    Dim UltimoGrupo As String = Nothing


    For Each I As cCatalogItem In RItems

      Dim TextoItems As String = String.Empty
      Dim IdIconTexto As String = String.Empty   'Id del imagen del icono definido en I.Nombre
      'Determinar el ID del icono
      Call cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, I.Nombre, IdIconTexto, TextoItems)

      'Si hay grupo insertar el LI
      If VistaConAgrupaciones Then
        ' A header is written whenever the group changes between neighbouring items, so unsorted
        ' input can repeat a group header.
        If UltimoGrupo <> I.Grupo Then
          UltimoGrupo = I.Grupo
          Dim LIGrupo As New HtmlGenericControl("li")
          ControlUlParent.Controls.Add(LIGrupo)
          LIGrupo.Attributes("class") = " grouptitle "
          Dim AGrupo As New HtmlAnchor
          'Determinar el ID del icono
          Dim IdIconGrupo As String = String.Empty   'Id del imagen del icono definido en el grupo
          Dim TextoGrupo As String = String.Empty
          LIGrupo.Controls.Add(AGrupo)
          Call cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, UltimoGrupo, IdIconGrupo, TextoGrupo)
          AGrupo.InnerText = TextoGrupo
          If Not cUtilCadena.IsNull(IdIconGrupo) Then
            AGrupo.Attributes("class") &= " icon "
            AGrupo.Style("background-image") = "url(" & cAppIco.UrlIcoXId(IdIconGrupo, MiCom) & ")"
          End If
        End If
      End If
      'Anadir opción de combo
      Dim Li As New HtmlGenericControl("li")
      ControlUlParent.Controls.Add(Li)
      Li.ID = "ListItem_" & NombreControlUnico & "_" & cUtilCadena.NormalizarCadenaParaComparaciones(I.Clave)
      ' Depth goes into the class name: a root item gets PWArbolNivel0 and its child
      ' PWArbolNivel1.
      Li.Attributes("class") = " PWArbolNivel" & NivelRecursividad & " " & IIf(Me.VistaConAgrupaciones, " groupitem ", String.Empty) & " " & I.cssClass
      Li.Attributes("value") = I.Clave.ToString

      If I.Hijos.Count > 0 Then
        'A. Insertar icono de Expandir 
        Dim ComandoExpandir As New HtmlGenericControl("span")
        Li.Controls.Add(ComandoExpandir)
        ComandoExpandir.Attributes("class") = " PWArbolIconoExpandir "
        ' Needs MiFormulario and MiCampo whenever an item has children. Otherwise CargarComboHTML
        ' logs the error and throws it again.
        ComandoExpandir.Attributes("onclick") = "javascript:DesplegarDropdownListItem(" & cUtilCadena.Str2JavascriptParametro(Me.MiFormulario.Nombre, "'") & "," & cUtilCadena.Str2JavascriptParametro(Me.MiCampo.Nombre, "'") & "," & cUtilCadena.Str2JavascriptParametro(Me.MiFormulario.IdRegistroDatos, "'") & "," & cUtilCadena.Str2JavascriptParametro(Li.ID, "'") & "); StopEvent(event);"
        ComandoExpandir.InnerHtml = "&nbsp;"
      End If

      'Titulo
      Dim Titulo As New HtmlAnchor
      Li.Controls.Add(Titulo)
      Titulo.Attributes("class") = " PWArbolTitulo "
      Titulo.Attributes("value") = I.Clave.ToString
      Titulo.InnerText = TextoItems
      If I.Enabled Then
        If Not Me.PropiedadesAvanzadas.ItemValueBool("dropdown_multiple", False) Then
          Titulo.Attributes("onclick") = "javascript:combo_dropdown_Select(" & cUtilCadena.Str2JavascriptParametro(NombreControlUnico, "'") & "," & cUtilCadena.Str2JavascriptParametro(I.Clave, "'") & "," & cUtilCadena.Str2JavascriptParametro(Li.ID, "'") & ",this);"
        Else
          Titulo.Attributes("onclick") = "javascript:combo_dropdown_Select_Multiple(" & cUtilCadena.Str2JavascriptParametro(NombreControlUnico, "'") & "," & cUtilCadena.Str2JavascriptParametro(I.Clave, "'") & "," & cUtilCadena.Str2JavascriptParametro(Li.ID, "'") & ",this);"
        End If
      Else
        'Esta desactivado
        Titulo.Attributes("class") &= " disabled "
        Titulo.Attributes("onclick") = "javascript:StopEvent(event);"
      End If

      If Not cUtilCadena.IsNull(IdIconTexto) Then
        Titulo.Attributes("class") &= " icon "
        Titulo.Style("background-image") = "url(" & cAppIco.UrlIcoXId(IdIconTexto, MiCom) & ")"

      End If

      ' The computed flag is stored on the item, so later renders of the same items keep it.
      ' Example: with dropdown_tree_level 2, depths 0 and 1 are open and depth 2 gets
      ' PWArbolOculto. Flat lists pass 0, so every item without a flag of its own is marked
      ' hidden.
      If Not I.Open.HasValue Then I.Open = NivelRecursividad < NivelDefaultOpen
      If Not I.Open Then Li.Attributes("class") &= " PWArbolOculto "

      If CurrentSelectedValue = I.Clave Then Titulo.Attributes("class") &= " PWArbolSeleccionado "

      If I.Hijos.Count > 0 Then
        Dim div As New HtmlGenericControl("div")
        Li.Controls.Add(div)

        Dim ulL As New HtmlGenericControl("ul")
        div.Controls.Add(ulL)


        CargarCombo_Arbol(I.Hijos, ulL, NivelDefaultOpen, NivelRecursividad + 1, NombreControlUnico, CurrentSelectedValue)
      End If

    Next

  End Sub

  Public Function ListItem_2_Recursive(ByVal Items As Collection) As Collection
    Dim oRi As New Collection
    For Each I As cCatalogItem In Items
      ' Roots are items with no parent key, and an item whose parent key is not in the list is
      ' left out of the tree. Parents are looked up in the full input, so a parent may come after
      ' its children.
      If cUtilCadena.IsNull(I.ClavePadre) Then
        oRi.Add(I, I.Clave)
      Else
        If Items.Contains(I.ClavePadre) Then
          'Adjuntar registro al nodo correspondiente
          Dim MyPadre As cCatalogItem = CType(Items.Item(I.ClavePadre), cCatalogItem)
          I.Padre = MyPadre
          ' The Contains check stops repeat calls on the same items from adding a child twice.
          If Not MyPadre.Hijos.Contains(I.Clave) Then MyPadre.Hijos.Add(I, I.Clave)
        Else
          'El padre no existe en la tabla, no se puede añadir
        End If
      End If
    Next
    Return oRi

  End Function

  Function ListItem_SortByGroupAndName(ByVal Items As Collection) As Collection
    'Hay que cargar una SortedList interna para poder rescatarlos ordenados
    'La clave compeust será: Grupo + Texto del intem + Clave

    Dim oSort As New SortedList
    Dim LiNombre As String = String.Empty
    Dim LiGrupo As String = String.Empty
    Dim ClaveSort As String = String.Empty
    Dim LiIcoNombre As String = String.Empty
    For Each Item As cCatalogItem In Items
      ' Icon markers are stripped first, so sorting uses the displayed text.
      Call cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, Item.Nombre, LiIcoNombre, LiNombre)
      Call cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, Item.Grupo, LiIcoNombre, LiGrupo)
      ' Example key: group "A", name "Rojo", key "7" gives "A ZΩ Rojo ZΩ 7". The item key keeps
      ' two equal names in one group apart, since SortedList.Add throws on duplicates.
      ClaveSort = LiGrupo & " ZΩ " & LiNombre & " ZΩ " & Item.Clave
      oSort.Add(ClaveSort, Item)
    Next
    'Recorrerlo pasándolo a colección
    Dim oColeccion As New Collection
    For Each Clav As String In oSort.Keys
      Dim Item As cCatalogItem = oSort(Clav)
      oColeccion.Add(Item, Item.Clave)
    Next
    ListItem_SortByGroupAndName = oColeccion
    Return ListItem_SortByGroupAndName

  End Function

  ''' <summary>
  ''' Example: "a" + CrLf + Tab + "b" becomes "a b". A Nothing argument throws.
  ''' </summary>
  Protected Function NormalizaCadenaParaCombo(ByVal Cadena As String) As String
    Cadena = Cadena.Replace(vbCrLf, " ")
    Cadena = Cadena.Replace(vbTab, " ")
    Cadena = Cadena.Replace(vbCr, " ")
    Cadena = Cadena.Replace(vbLf, " ")
    Cadena = Cadena.Trim
    Cadena = Cadena.Replace("  ", " ")
    Return Cadena

  End Function

#End Region
#Region "Util"
  Public Function ObtenerComboItemsXValor(ByVal Valor As String) As Collection

    Try

      ObtenerComboItemsXValor = New Collection
      If EsCombo Then


        Dim Rs As New cSelect_

        ' Non-combo types get an empty collection, while an empty SqlInitHijo gets Nothing.
        If cUtilCadena.IsNull(SqlInitHijo) Then Return Nothing 'perderemos el combo de campos actualmente cargados
        'Si es de tipo dependiente, el combo se obtiene consultar utilizando el ID del objeto Padre (caso de combos en cascada)
        Dim IdComboPadre As String = Me.ObtenerIdPadre(Valor)
        ' The child query runs with the parent Id read through SqlLeerRegistro.
        ' ObtenerComboItemsXValorPadre takes that Id from the caller instead.
        If cCalculo.StrScript2TipoCalculo(SqlInitHijo) = cCalculo.eTipoMotorCalculo.Script_JScript Then
          Return Me.pComboItems_JSCRIPT(SqlInitHijo, IdComboPadre)
        Else
          Return Me.pComboItems_SQL(SqlInitHijo, IdComboPadre)
        End If

      End If
      Return ObtenerComboItemsXValor

    Catch ex As Exception
      Return Nothing
    End Try
  End Function
  Public Function ObtenerComboItemsXValorPadre(ByVal ValorPadre As String) As Collection

    Try

      ObtenerComboItemsXValorPadre = New Collection
      If EsCombo Then


        Dim Rs As New cSelect_

        If cUtilCadena.IsNull(SqlInitHijo) Then Return Nothing 'perderemos el combo de campos actualmente cargados
        'Si es de tipo dependiente, el combo se obtiene consultar utilizando el ID del objeto Padre (caso de combos en cascada)
        If cCalculo.StrScript2TipoCalculo(SqlInitHijo) = cCalculo.eTipoMotorCalculo.Script_JScript Then
          Return Me.pComboItems_JSCRIPT(SqlInitHijo, ValorPadre)
        Else
          Return Me.pComboItems_SQL(SqlInitHijo, ValorPadre)
        End If

      End If
      Return ObtenerComboItemsXValorPadre

    Catch ex As Exception
      Return Nothing
    End Try
  End Function


  Public Function ObtenerTextoItemXValor(ByVal Valor As String) As String

    Try
      Dim oQ As cQueryGen = Me.NewQueryGen
      oQ.Table = Me.NBTabla
      oQ.Columnas.Add(New cQueryGen.cExp(Me.NBCampoTitulo))
      Dim P As cQueryGen.cParam = Nothing
      ' Numeric text is bound as an integer. CInt rounds half to even, so "12.5" becomes 12. Empty
      ' or Nothing is bound as a null parameter.
      If IsNumeric(Valor) Then
        P = oQ.AddParam(New cQueryGen.cParam("P", CInt(Valor), cQueryGen.eTipoDato.Integer))
      Else
        If String.IsNullOrEmpty(Valor) Then
          P = oQ.AddParam(New cQueryGen.cParam("P", Nothing, cQueryGen.eTipoDato.Null))
        Else
          P = oQ.AddParam(New cQueryGen.cParam("P", Valor, cQueryGen.eTipoDato.Str255))
        End If

      End If


      oQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(Me.NBCampoId, cQueryGen.eTipoCond.Equal, P))
      oQ.DbgTipo = CDebugItem.eTipoCodigo.ObtenerTextoItemXValor
      oQ.DbgInfo = DbgInfo("ObtenerTextoItemXValor", Valor)

      Dim Rs As cSelect_ = oQ.Build_And_Execute_Select
      If Rs.EOF Then
        Return String.Empty
      Else
        ' Returns the first column of the first row.
        Return Rs.Campo(0).ToString
      End If

    Catch ex As Exception
      Call Me.TrataError(ex, "ObtenerTextoItemXValor [" & MiFormulario.Nombre & "." & Me.MiCampo.Nombre & "]")
      Return String.Empty

    End Try


  End Function


  Public Function ObtenerIdPadre(ByVal ValorHijo As String) As String

    Try

      ' No SqlLeerRegistro means no parent; any error also yields "".
      If SqlLeerRegistro.Trim = "" Then Return ""

      ' Form variables are replaced before the [%Codigo%] marker, so text inside the value is
      ' never scanned for variables itself.
      Dim txtSQL As String = Me.pSustituirVariables(SqlLeerRegistro)
      txtSQL = pSustituirCodigo(txtSQL, ValorHijo)
      Dim Rs As New cSelect_
      If Rs.Open_(BaseDatos, txtSQL) = False Then Return ""
      '  Tenemos un solo registro, cargamos el codigo padre
      If Rs.EOF() = False Then
        Return Rs.Campo(0).ToString
      Else
        Return String.Empty
      End If

    Catch
      Return String.Empty
    End Try


  End Function

  Private Function pSustituirCodigo(ByVal TxtSql As String, ByVal Valor As String) As String
    Const Marca As String = "[%Codigo%]"
    Dim Sb As New System.Text.StringBuilder
    Dim EnCadena As Boolean = False
    Dim Pos As Integer = 0
    Do While Pos < TxtSql.Length
      ' Walks the SQL one character at a time and flips EnCadena on every single quote. A marker
      ' inside a quoted literal gets the bare value with its quotes doubled. A marker outside gets
      ' a number or a quoted string. A doubled quote flips the state twice and leaves it
      ' unchanged.
      If String.CompareOrdinal(TxtSql, Pos, Marca, 0, Marca.Length) = 0 Then
        ' A null or empty value is written as the SQL keyword null, whether or not the marker is
        ' inside quotes.
        If Not cUtilCadena.IsNotNull(Valor) Then
          Sb.Append("null")
        ElseIf EnCadena Then
          Sb.Append(Valor.Replace("'", "''"))
        Else
          Dim Numero As Decimal
          ' Only a sign and a decimal point are accepted, read in the invariant culture after
          ' trimming. Example: " -12.5 " is written as -12.5, while "1,000" or "O'Hara" outside
          ' quotes become '1,000' and 'O''Hara'.
          If Decimal.TryParse(Valor.Trim, Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, Numero) Then
            Sb.Append(Numero.ToString(Globalization.CultureInfo.InvariantCulture))
          Else
            Sb.Append("'").Append(Valor.Replace("'", "''")).Append("'")
          End If
        End If
        Pos += Marca.Length
      Else
        Dim C As Char = TxtSql(Pos)
        If C = "'"c Then EnCadena = Not EnCadena
        Sb.Append(C)
        Pos += 1
      End If
    Loop
    Return Sb.ToString
  End Function

  Public Function AniadirValorCombo(ByVal aTexto As String, Optional ByVal aIdcomboPadre As String = "") As String

    Try
      If Me.EsCombo Then

        If cUtilCadena.IsNull(aTexto) Then
          Return String.Empty
        End If
        ' All three names are needed to insert. Otherwise nothing is written and "" is returned.
        If cUtilCadena.IsNull(NBTabla) Or cUtilCadena.IsNull(NBCampoId) Or cUtilCadena.IsNull(NBCampoTitulo) Then
          Return String.Empty
        End If

        Dim q As cQueryGen = Me.NewQueryGen
        q.TipoOperacion = cQueryGen.eTipoOperacion.AnadirRegistro
        q.Table = Me.NBTabla
        q.Values.Add(New cQueryGen.cParam2Insert("PT", aTexto.Trim, cQueryGen.eTipoDato.Str255, Me.NBCampoTitulo))
        q.DbgTipo = CDebugItem.eTipoCodigo.ObtenerTextoItemXValor
        q.DbgInfo = DbgInfo("AniadirValorCombo", Nombre)
        ' Only the title column is inserted, so the table must fill its Id itself.
        Dim IdNewCombo As String = q.Build_And_Execute_Insert_And_GetId(Me.NBCampoId)
        ' Added to the cache only when items are already loaded, and without a key.
        If pComboItems IsNot Nothing Then pComboItems.Add(New cCatalogItem(IdNewCombo, aTexto, Me.MiCom))
        Return IdNewCombo

      End If
      Return String.Empty

    Catch ex As Exception
      Call Me.TrataError(ex, "AniadirValorCombo")
      Return String.Empty

    End Try

  End Function

#End Region

#End Region

#Region " Propiedades "

  '-----------------------------------------------------------------------------
  'Function/Sub: Id
  'Descripcion: Id del Registro
  '-----------------------------------------------------------------------------
  Public ReadOnly Property Id() As String
    Get
      Return pId
    End Get
  End Property
  '----------------------------------------------------------------
  'Function/Sub:  ctype Property Padre
  'Descripcion:   retorno el registro padre
  '----------------------------------------------------------------
  Public ReadOnly Property Padre(Optional ByVal ForzarRefresco As Boolean = False) As cCatalogFormularioTipoDatos
    Get
      ' The object is assigned before the load is tried and set back to Nothing on failure, so the
      ' next read tries again. An empty PadreID returns whatever is held, which is Nothing after
      ' any load.
      If (pPadre Is Nothing Or ForzarRefresco) And Me.PadreID <> "" Then
        '_______________________________________________________________________________
        'Crear el objeto si no se había cargado o si se fuerza el refresco 
        '(PAra evitar la recursvidad infinita crear el oobjeto aunque no esté cargado)
        pPadre = New cCatalogFormularioTipoDatos(MiCom) With {.MiFormulario = Me.MiFormulario}

        ' No XML node is passed, so the parent always comes from the built-in types or the
        ' database, even when this type was read from XML.
        If Not pPadre.Load__BD_Or_XMLV1(Me.PadreID) Then
          pPadre = Nothing
        End If
      End If
      Return (pPadre)
    End Get
  End Property

#End Region


#Region " MetodosCompartidos "

  Public Function LoadXDPLANXMLV2(ByVal IdTipoDatos As Object, ByRef aXMLTipoD As System.Xml.XmlNode) As Boolean
    If Load_TipoPredefinido(IdTipoDatos) Then Return True
    Return load2_XMLV1(IdTipoDatos, aXMLTipoD)

  End Function

  Public Function Load_TipoPredefinido(ByVal IdTipoDatos As Object) As Boolean

    ' Ids of 1000 and above return False without touching this object. A non-numeric Id throws
    ' here; Load__BD_Or_XMLV1 catches that, LoadXDPLANXMLV2 does not.
    If CType(IdTipoDatos, Integer) < 1000 Then
      ' A basic type already held by MiCom takes priority over the built-in list below and is
      ' copied into this object.
      If MiCom.GetBasicType(IdTipoDatos) IsNot Nothing Then
        Me.CopiarTipoPreDefinidoDesde(MiCom.GetBasicType(IdTipoDatos))
        Return True
      End If

      Dim TipoPredefinido As eTipoCampoformulario = CType(IdTipoDatos, eTipoCampoformulario)
      Me.pId = IdTipoDatos
      Select Case CInt(IdTipoDatos)

        ' These Ids set pId but return False, so the caller goes on to load them from the database
        ' or XML like any other type.
        Case 8, 9, 10, 12, 13, 24

        Case 1, 2, 3, 4, 5, 6, 7, 11, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 25
          ' Enum ToString gives the member name, or only the digits when the number has no member.
          Me.Nombre = TipoPredefinido.ToString
          Me.CatalogTipoControl = TIPOCONTROL_PREDEFINIDOS
          Return True
          'Antes eran combos pero ahora van por su lado
        Case 101, 102, 103, 104, 105, 106
          Me.Nombre = TipoPredefinido.ToString
          Me.CatalogTipoControl = "2" '?  el 2 ummm siempre ha sido extraño
          Return True

      End Select
    End If

    Return False
  End Function

  ''' <summary>
  ''' Only these four fields are copied; table, column and SQL fields keep whatever this object
  ''' already held.
  ''' </summary>
  Public Sub CopiarTipoPreDefinidoDesde(ByVal aTD As cCatalogFormularioTipoDatos)
    Nombre = aTD.Nombre
    CatalogTipoControl = aTD.CatalogTipoControl
    pId = aTD.pId
    FormulaSQLCamposVista = aTD.FormulaSQLCamposVista
  End Sub

  Public Function Load__BD_Or_XMLV1(ByVal IdTipoDatos As Object, Optional ByRef aXMLTipoD As System.Xml.XmlNode = Nothing) As Boolean
    ' Built-in types first; otherwise the XML node when one is given, else the database.
    Try
      'Si es un tipo padrefiqjo parapipeo
      If Load_TipoPredefinido(IdTipoDatos) Then Return True

      If aXMLTipoD Is Nothing Then
        Return Me.load2_BD(IdTipoDatos)
      Else
        Return Me.load2_XMLV1(IdTipoDatos, aXMLTipoD)
      End If

    Catch ex As Exception
      Call Me.TrataError(ex, "Load") : Return False
    End Try

  End Function

#End Region


#Region " MetodosObsoletos "
  Public Function load2_BD(ByVal IdTipoDatos As Object) As Boolean
    Try
      Dim [aS] As cSelect_
      ' A non-numeric Id fails in CInt and, like a missing row, gives False.
      [aS] = BaseDatos.Select_AllColumnsXId(MiCom.DataModel.CATALOGFORMULARIOTIPODATOS, -1, "ID", CInt(IdTipoDatos), cQueryGen.eTipoDato.Integer, -1, CDebugItem.eTipoCodigo.load2_BD_CatalogFormularioTipoDatos, Me.DbgInfo("load2_BD", IdTipoDatos))
      Return Me.load2_Row([aS])
    Catch ex As Exception
      Call Me.TrataError(ex, "load2_BD(" & CStr(IdTipoDatos) & ")")
      Return False
    End Try

  End Function


  Public Function load2_Row(ByVal SEl As _Comunes.cSelect_) As Boolean
    Try
      ' Only the current row is read; no row gives False.
      If SEl.EOF Then Return False

      pId = SEl.Campo("ID").ToString
      Nombre = SEl.Campo("Nombre").ToString
      CatalogTipoControl = SEl.Campo("CatalogTipoControl").ToString
      TipoVALMELOR = SEl.Campo("TipoVALMELOR").ToString
      pNBTabla = SEl.Campo("NBTabla").ToString
      NBCampoIdCompleto = SEl.Campo("NBCampoId").ToString
      pNBCampoIdLimpio = pLimiarNombreColumna(NBCampoIdCompleto)
      NBCampoTituloCompleto = SEl.Campo("NBCampoTitulo").ToString
      pNBCampoTituloLimpio = pLimiarNombreColumna(NBCampoTituloCompleto)
      pSQLInit = SEl.Campo("SQLInit").ToString
      PadreID = SEl.Campo("Padre").ToString
      ' Cleared so Padre loads the type named by the new PadreID, not one cached earlier.
      pPadre = Nothing
      SqlInitHijo = SEl.Campo("SqlInitHijo").ToString
      SqlLeerRegistro = SEl.Campo("SqlLeerRegistro").ToString
      FormulaSQLCamposVista = SEl.Campo("FormulaSQLCamposVista").ToString
      ' VALORESFIJOS is optional; when the column is missing the combo is treated as not fixed.
      Me.pComboConValoresFijos = SEl.CampoBoolSiExiste("valoresfijos", False)
      Me.pValoresFijosCargados = False 'como se miran, siempre que se interrogan se recargan

      Return True

    Catch ex As Exception
      Call Me.TrataError(ex, "load2_Row") : Return False
    End Try

  End Function


  Public Function load2_XMLV1(ByVal IdTipoDatos As Object, ByRef aXMLTipoD As System.Xml.XmlNode) As Boolean
    If aXMLTipoD Is Nothing Then
      Return Me.load2_BD(IdTipoDatos)
    Else
      Try

        '< tipocampo nombre="Relacionado con" catalogtipocontrol="" tipopgs="combo" nbtabla="TIPOCLIENTE C" nbcampoid="C.ID" nbcampotitulo="C.NOMBRE" sqlinit="" padre="" sqlinithijo="" sqlleerregistro="" />
        If aXMLTipoD.Name <> "tipocampo" Then
          'No es un tipo de dato
          Return False
        End If
        ' The Id comes from the argument, not from the node.
        pId = CType(IdTipoDatos, String)
        Nombre = cUtilXML.strAttribute(aXMLTipoD, "nombre", "")
        CatalogTipoControl = cUtilXML.strAttribute(aXMLTipoD, "catalogtipocontrol", "")
        TipoVALMELOR = cUtilXML.strAttribute(aXMLTipoD, "tipopgs", String.Empty)

        pNBTabla = cUtilXML.strAttribute(aXMLTipoD, "nbtabla", "")
        NBCampoIdCompleto = cUtilXML.strAttribute(aXMLTipoD, "nbcampoid", "")
        pNBCampoIdLimpio = pLimiarNombreColumna(NBCampoIdCompleto)
        NBCampoTituloCompleto = cUtilXML.strAttribute(aXMLTipoD, "nbcampotitulo", "")
        pNBCampoTituloLimpio = pLimiarNombreColumna(NBCampoTituloCompleto)
        pSQLInit = cUtilXML.strAttribute(aXMLTipoD, "sqlinit", "")
        PadreID = cUtilXML.strAttribute(aXMLTipoD, "padre", "")
        pPadre = Nothing
        SqlInitHijo = cUtilXML.strAttribute(aXMLTipoD, "sqlinithijo", "")
        SqlLeerRegistro = cUtilXML.strAttribute(aXMLTipoD, "sqlleerregistro", "")
        FormulaSQLCamposVista = cUtilXML.strAttribute(aXMLTipoD, "formulasqlcamposvista", "")
        Me.pComboConValoresFijos = cUtilXML.BoolAttribute(aXMLTipoD, "valoresfijos", False)
        Me.pValoresFijosCargados = False 'como se miran, siempre que se interrogan se recargan

        ' XML loading reads the advanced properties from the same node at once. load2_Row leaves
        ' them to the lazy getter.
        Call CargarPropiedadesAvanzadas__(aXMLTipoD)


        Return True

      Catch ex As Exception
        Call Me.TrataError(ex, "Load2(XML):" & CStr(IdTipoDatos)) : Return False
      End Try
    End If
  End Function

  ''' <summary>
  ''' With no node the advanced properties are reread from the database, replacing any held in
  ''' memory. True is returned even when that read fails; PropiedadesAvanzadas is then Nothing and
  ''' the lazy getter tries again.
  ''' </summary>
  Public Overridable Function CargarPropiedadesAvanzadas__(ByRef aXMLTD As System.Xml.XmlNode) As Boolean
    If aXMLTD Is Nothing Then
      'Llamada incondicional desde las propiedades AvanzadasForzando a la carga desde BBDD si no hay cargadas en memoria
      PropiedadesAvanzadas = CargarPropiedadesAvanzadas__BBDD()

    Else
      'Carga desde XML propiedades Avanzadas
      PropiedadesAvanzadas = New cPropiedadesAvanzadas_Para_TiPoDato(aXMLTD)
    End If

    Return True


  End Function

#End Region

#Region "Métodos Públicos estáticos"

  ''' <summary>
  ''' Example: "[dbo].[T].[Nombre]" becomes "Nombre" and "C.ID" becomes "ID". Case is kept, Nothing
  ''' gives "", and a trailing dot gives "".
  ''' </summary>
  Protected Function pLimiarNombreColumna(ByVal N As String) As String
    '--------------------------------------------------------------------------
    ' Función/Sub : pLimiarNombreColumna
    '    Comentario :  Quita los [ y los ] y pasa a Mayúsculas.
    '                Desglosa el string en tablas y+ columnas. Devuelve sólo el nombre de la columna
    '
    '    Log    : (11/6/03) Creado 
    '--------------------------------------------------------------------------
    If N Is Nothing Then Return ""
    N = N.Replace("[", "")
    N = N.Replace("]", "")
    N = N.Trim

    ' Ahora debemos tomar sólo la última parte del string (Puede venir tabla.campo)
    Dim IndexPunto As Integer = N.IndexOf(".")
    If IndexPunto >= 0 Then
      'Tenemos punto, nos quedamos sólo con la parte derecha
      Return pLimiarNombreColumna(N.Substring(IndexPunto + 1))
    Else
      'No hay punto
      Return N
    End If
  End Function

  Protected Function pSustituirVariables(ByVal TxtSql As String, Optional ByVal IdcomboPadre As String = "") As String

    '(Dev 20/07) Se sustituyen las varibales del formulario en el comando SQL devuelto en el SQLinit
    '(Dev 02/11/2005) Se sustituye la variable [%ComboSuperior%] por un valor
    '(Dev 03/11/2005) Se sustituye los valores de las varibles del formulario por sus valores actuales

#Disable Warning BC42016 ' Conversión de "cCatalogFormulario" a "ByRef".
#Disable Warning BC42016 ' Una conversión de tipo narrowing de "String" a "Object" puede producir una excepción en tiempo de ejecución.
#Disable Warning BC42016 ' Conversión de "Boolean" a "Object".
    Return cUtilSustituirVariables.SustituirVariablesParaCamposCombo(MiCom, TxtSql, IdcomboPadre, MiFormulario, cDatoProceso.eModoSqlValue.AniadirComillas)

#Enable Warning BC42016 ' Una conversión de tipo narrowing de "String" a "Object" puede producir una excepción en tiempo de ejecución.
#Enable Warning BC42016 ' Conversión de "Boolean" a "Object".
#Enable Warning BC42016 ' Conversión de "cCatalogFormulario" a "ByRef".
  End Function

  Public Shared Function GetApropiateTipoDatos(ByVal IdTipo As String, Optional ByVal TipoVALMELOR As String = Nothing) As cCatalogFormularioTipoDatos
    Try
      If IdTipo = Nothing Then
        Return Nothing
      End If

      Return Nothing
    Catch ex As Exception
      Return Nothing
    End Try

  End Function


#End Region

#Region "Propiedades definibles por usuario"
  ''' <summary>
  ''' Writes one column per call and always returns True; database errors propagate. The in-memory
  ''' fields are not changed here.
  ''' </summary>
  Public Overrides Function ModificarPropiedad_CFD(ByVal p As cPropiedad) As Boolean

    Dim Q As cQueryGen = Me.NewQueryGen
    Q.Table = MiCom.DataModel.CATALOGFORMULARIOTIPODATOS
    Q.TipoOperacion = cQueryGen.eTipoOperacion.Modificar
    Select Case p.Nombre.ToUpper
      Case "CFDTD_NOMBRE" : Call Q.AddValue("P", p.Valor, cQueryGen.eTipoDato.Str255, "NOMBRE")
      Case "CFDTD_NBTABLA" : Call Q.AddValue("P", p.Valor, cQueryGen.eTipoDato.Str255, "NBTABLA")
      Case "CFDTD_NBCAMPOID" : Call Q.AddValue("P", p.Valor, cQueryGen.eTipoDato.Str255, "NBCAMPOID")
      Case "CFDTD_NBCAMPOTITULO" : Call Q.AddValue("P", p.Valor, cQueryGen.eTipoDato.Str255, "NBCAMPOTITULO")
      ' Stored as the integer 1 or 0.
      Case "CFDTD_VALORESFIJOS" : Call Q.AddValue("P", IIf(cUtilCadena.Str2Bool(p.Valor, False), 1, 0), cQueryGen.eTipoDato.Integer, "VALORESFIJOS")
      Case "CFDTD_SQLINIT" : Call Q.AddValue("P", p.Valor, cQueryGen.eTipoDato.TextoSQL, "SQLINIT")
      Case "CFDTD_SQLINITHIJO" : Call Q.AddValue("P", p.Valor, cQueryGen.eTipoDato.TextoSQL, "SQLINITHIJO")
      Case "CFDTD_SQLLEERREGISTRO" : Call Q.AddValue("P", p.Valor, cQueryGen.eTipoDato.Str255, "SQLLEERREGISTRO")
      Case Else 'La propiedad se considera como no modificable por usuario
    End Select
    ' Id must be numeric, as CInt runs on it.
    Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("ID"), cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("C", CInt(Me.Id), cQueryGen.eTipoDato.Integer))))
    Q.Build_And_Execute_Update()
    Return True

  End Function

  Private Function CargarPropiedadesAvanzadas__BBDD() As cPropiedadesAvanzadas_Para_TiPoDato

    Try
      'Cargar Propiedades avanzadas
      PropiedadesAvanzadas = New cPropiedadesAvanzadas_Para_TiPoDato

      Dim PA As cSelect_ = cSQLDesigner.GetAdvPropsDataType(MiCom, Me.Id)
      Do While Not PA.EOF
        Dim Nombre As String = PA.Campo("PROPIEDAD")
        Dim Valor As String = PA.CampoSiExiste("VALOR", String.Empty)
        ' SQL and TPSQL are optional columns. A missing or null SQL gives "", and a missing or
        ' null TPSQL gives 1.
        Dim ExpSQL As String = If(PA.ExisteCampo("SQL"), If(PA.CampoIsNull("SQL"), String.Empty, PA.Campo("SQL").ToString), String.Empty)
        Dim TipoSql As Integer = If(PA.ExisteCampo("TPSQL"), If(PA.CampoIsNull("TPSQL"), 1, PA.CampoNum("TPSQL")), 1)
        PropiedadesAvanzadas.Add(Nombre) = New cPropiedadAvanzada(Nombre, Valor, ExpSQL, TipoSql)
        PA.MoveNext()
      Loop

      Return PropiedadesAvanzadas
    Catch ex As Exception
      Call Me.TrataError(ex, "CargarPropiedadesAvanzadas__BBDD")
      Return Nothing
    End Try
  End Function


  Public ReadOnly Property TipoSQL() As String
    Get
      '---------------------------------------------------------------------------------
      '(Dev) Añadir propiedades calculadas para DatoProceso
      'Puede que esta propiedad no forme parte de CatalogoFormulatioTipodatos, por lo si lo hayamos aquí
      'igual no vaya aquí.
      '------------------------------------------------------------------------------    
      If pTipoSql Is Nothing Then
        ' Set before the query, so a type with no row caches "" and is not read again.
        pTipoSql = String.Empty

        Dim oQ As cQueryGen = MiCom.BaseDatos.NewQueryGenerator
        oQ.Table = MiCom.DataModel.CATALOGFORMULARIOTIPODATOS
        oQ.TipoOperacion = cQueryGen.eTipoOperacion.ObtenerDatos
        Dim pId As New cQueryGen.cParam("pID", Me.Id, cQueryGen.eTipoDato.Integer)
        oQ.Parameters.Add(pId)
        oQ.Columnas.Add(New cQueryGen.cExpCol("TIPOSQL"))
        oQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("ID"), cQueryGen.eTipoCond.Equal, New cQueryGen.cExpParameter(pId)))
        Dim oRs As cSelect_ = oQ.Build_And_Execute_Select
        If oRs.Count > 0 Then
          pTipoSql = oRs.CampoSiExiste("TIPOSQL", String.Empty).ToString.ToUpper.Trim
        End If
      End If
      Return pTipoSql
    End Get
  End Property

#End Region

#Region "ActualizarMemoria"

  Protected Overrides Sub ActualizarEnMemoria(ByVal P As cPropiedad)

    Select Case P.Nombre.ToUpper
      Case "CFDTD_NOMBRE" : Nombre = P.Valor
      Case "CFDTD_NBTABLA" : pNBTabla = P.Valor
      ' Id and title changes also recompute the clean column names, as the loaders do.
      Case "CFDTD_NBCAMPOID" : NBCampoIdCompleto = P.Valor : pNBCampoIdLimpio = pLimiarNombreColumna(NBCampoIdCompleto)
      Case "CFDTD_NBCAMPOTITULO" : NBCampoTituloCompleto = P.Valor : pNBCampoTituloLimpio = pLimiarNombreColumna(NBCampoTituloCompleto)
      Case "CFDTD_SQLINIT" : pSQLInit = P.Valor
      Case "CFDTD_SQLINITHIJO" : SqlInitHijo = P.Valor
      Case "CFDTD_SQLLEERREGISTRO" : SqlLeerRegistro = P.Valor
      Case Else
    End Select
  End Sub

#End Region
End Class
