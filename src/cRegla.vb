' Manages a workflow rule stored in table REGLA: loading it by ID with joined process name,
' data-source title and type and a usage flag, saving it by insert or update, and deleting it
' together with its applications, version conditions and versions. Related objects are loaded
' lazily and cached in protected fields: all versions, the current version, the data source with
' its result and verdict fields, and the branch applications. The name setters drop those caches
' when the key they depend on changes. Versions are kept sorted by start date, with consecutive
' activated versions chained by end dates, and the current version is the latest one already
' started. Evaluation is handed to that current version, and only while Estado is True.
Imports _Comunes
Imports _Comunes.Publicos
Imports System.Collections.Generic


''' <summary>
''' MiCom, NewQueryGen, BaseDatos, DbgInfo and TrataError are used unqualified and are not declared
''' here; every database call and error report below goes through them.
''' </summary>
<Serializable()> _
Public Class cRegla
  Inherits cClaseBaseConCCom


#Region "DA"
  Public ID As String = String.Empty
  Public Nombre As String = String.Empty
  ''' <summary>
  ''' Validar accepts only Asignacion and Incremental, so both _SinDefinir and any other value block
  ''' a validated Save.
  ''' </summary>
  Public TipoRegla As eTipoRegla = eTipoRegla._SinDefinir
  ''' <summary>
  ''' The default of 5 matches the fallback LoadXRow uses when the row has no TipoEjecucion column.
  ''' </summary>
  Public MomentoEjecucion As eMomentoDeEjecucion = eMomentoDeEjecucion._5_Despues_De_Ejecutar_Accion

  Public Enum eTipoRegla
    _SinDefinir = 0
    Asignacion = 1
    Fase = 2
    Bifurcacion = 3
    Incremental = 4
  End Enum


  ''' <summary>
  ''' The on-demand value is 10, not 6. Validar only accepts the range 1 to 5, so a rule set to
  ''' _6_Ejecucion_A_Peticion fails validation.
  ''' </summary>
  Public Enum eMomentoDeEjecucion
    _1_Antes_De_Avanzar_de_fase = 1
    _2_Despues_De_Validar_Avance_de_fase = 2
    _3_Despues_De_Destino_Dinamico = 3
    _4_Despues_De_Definir_Roles = 4
    _5_Despues_De_Ejecutar_Accion = 5
    _6_Ejecucion_A_Peticion = 10
  End Enum
  ''' <summary>
  ''' Delegates to the shared mapper with this rule's own moment. There is no declared return type,
  ''' so the label comes back as Object.
  ''' </summary>
  Public Function strMomentoEjecucionRegla()
    Return shstrMomentoEjecucionRegla(MomentoEjecucion)
  End Function

  ''' <summary>
  ''' Maps a moment to its display label. Any value outside 1 to 5 falls to Case Else, so 10 and any
  ''' undefined number such as 7 both get the "6" label.
  ''' </summary>
  Public Shared Function shstrMomentoEjecucionRegla(ByVal aMomentoEjecucion As eMomentoDeEjecucion)

    Select Case aMomentoEjecucion
      Case eMomentoDeEjecucion._1_Antes_De_Avanzar_de_fase
        Return ("¬1. Inicio del avance de fase")

      Case eMomentoDeEjecucion._2_Despues_De_Validar_Avance_de_fase
        Return ("¬2. Después de la validación")

      Case eMomentoDeEjecucion._3_Despues_De_Destino_Dinamico
        Return ("¬3. Después de calcular destino")

      Case eMomentoDeEjecucion._4_Despues_De_Definir_Roles
        Return ("¬4. Después de establecer los roles")

      Case eMomentoDeEjecucion._5_Despues_De_Ejecutar_Accion
        Return ("¬5. Después del avance de fase")

      Case Else
        Return ("¬6. Ejecucion a petición")

    End Select
  End Function
  ''' <summary>
  ''' While False, both EvaluarYAplicarRegla overloads return at once without touching the version.
  ''' It is stored as 1 or 0.
  ''' </summary>
  Public Estado As Boolean = False

  Protected pCatalogProcesoID As String = String.Empty
  ''' <summary>
  ''' Changing the process empties the data-source and result names and discards the cached data
  ''' source, result field and applications, since those were chosen within the old process.
  ''' Assigning the same value keeps every cache. LoadXRow writes the backing field directly and so
  ''' skips this reset.
  ''' </summary>
  Public Property CatalogProcesoID As String
    Get
      Return pCatalogProcesoID
    End Get
    Set(ByVal value As String)
      If value <> pCatalogProcesoID Then
        pOrigenDeDatos = Nothing
        pOrigenDeDatosNB = String.Empty
        pObjetoResultado = Nothing
        pObjetoResultadoNB = String.Empty
        pAplicaciones = Nothing
      End If
      pCatalogProcesoID = value
    End Set
  End Property
  ''' <summary>
  ''' Filled only from the WFCP join in LoadXId; pInsert and pUpdate never write it.
  ''' </summary>
  Public CatalogProcesoNB As String = String.Empty

  Public FechaCreacion As cALVAVEXFecha
  Public FechaModificacion As cALVAVEXFecha
  Public Descripcion As String = String.Empty

  Protected pOrigenDeDatosNB As String
  ''' <summary>
  ''' A new data-source name discards the cached data source and result field, and resets the result
  ''' name through its own setter. For that reason LoadXRow assigns this property before
  ''' ObjetoResultadoNB; in the reverse order the loaded result name would be wiped.
  ''' </summary>
  Public Property OrigenDeDatosNB() As String
    Get
      Return pOrigenDeDatosNB
    End Get
    Set(ByVal value As String)
      If value <> pOrigenDeDatosNB Then
        pOrigenDeDatos = Nothing
        pObjetoResultado = Nothing
        ObjetoResultadoNB = String.Empty
      End If
      pOrigenDeDatosNB = value
    End Set
  End Property

  Protected pAUXOrigenDeDatosTitulo As String
  ''' <summary>
  ''' Returns the title joined from REGLA_ORIGENDEDATOS, or the raw data-source name when no title
  ''' was loaded.
  ''' </summary>
  Public ReadOnly Property OrigenDeDatosTitulo() As String
    Get
      If String.IsNullOrEmpty(pAUXOrigenDeDatosTitulo) Then
        Return OrigenDeDatosNB
      Else
        Return pAUXOrigenDeDatosTitulo
      End If
    End Get
  End Property


  Protected pAUXOrigenDeDatosTipo As Integer
  ''' <summary>
  ''' Returns a label only when the stored type is 1 and an empty string otherwise. The same stored
  ''' value is passed to the cReglaOrigenDatos constructor.
  ''' </summary>
  Public ReadOnly Property OrigenDeDatosTipo() As String
    Get
      If pAUXOrigenDeDatosTipo = "1" Then : Return ("Por Cada Registro") : Else : Return (String.Empty) : End If
    End Get
  End Property

  ''' <summary>
  ''' Keyed by each application's IdElemento; Nothing means the list has not been loaded yet, which
  ''' GetAplicaciones and Save both rely on.
  ''' </summary>
  Protected pAplicaciones As Collection = Nothing

  Protected pOrigenDeDatos As cReglaOrigenDatos = Nothing

  Protected pObjetoResultado As cReglaDato = Nothing
  Protected pObjetoResultadoNB As String
  ''' <summary>
  ''' Clears only the cached result field when the name changes; the data source is kept.
  ''' </summary>
  Public Property ObjetoResultadoNB() As String
    Get
      Return pObjetoResultadoNB
    End Get
    Set(ByVal value As String)
      If value <> ObjetoResultadoNB Then
        pObjetoResultado = Nothing
      End If
      pObjetoResultadoNB = value
    End Set
  End Property

  ''' <summary>
  ''' Reading this loads OrigenDeDatos if needed. When the data source's form has a field keyed by
  ''' the result name, that field's title is returned; otherwise the raw name is returned, for
  ''' example when there is no form or the name is empty.
  ''' </summary>
  Public ReadOnly Property DatoResultadoNB() As String
    Get
      If OrigenDeDatos IsNot Nothing AndAlso OrigenDeDatos.Formulario IsNot Nothing AndAlso OrigenDeDatos.Formulario.CamposFormulario.Contains(pObjetoResultadoNB) Then
        Return (CType(OrigenDeDatos.Formulario.CamposFormulario(pObjetoResultadoNB), cCatalogProcesoCampo)).Titulo
      Else
        Return pObjetoResultadoNB
      End If

    End Get
  End Property

  Protected pObjetoDictamen As cReglaDato = Nothing
  Protected pObjetoDictamenNB As String
  ''' <summary>
  ''' Clears the cached verdict field when the name changes, so ObjetoDictamen looks it up again.
  ''' </summary>
  Public Property ObjetoDictamenNB() As String
    Get
      Return pObjetoDictamenNB
    End Get
    Set(ByVal value As String)
      If value <> pObjetoDictamenNB Then
        pObjetoDictamen = Nothing
      End If
      pObjetoDictamenNB = value
    End Set
  End Property

  Public ColumnaResultado As String
  Public Orden As Integer


  ''' <summary>
  ''' The current-version cache is meant to refer to the same instance held in the versions
  ''' collection, so edits made through either reference are seen by both; VersionActual and
  ''' CargarTodasLasVersiones keep them aligned.
  ''' </summary>
  Protected pVersionActual As cReglaVersion = Nothing
  Protected pTodasLasVersiones As Collection = Nothing

  ''' <summary>
  ''' Set by LoadXRow from the history subselect, and used by Delete to refuse removal. It reflects
  ''' the state at load time only.
  ''' </summary>
  Public EnUso As Boolean = False
#End Region

  Public Sub New(ByVal aCom As cComunArea)
    MyBase.New(aCom)
  End Sub


  ''' <summary>
  ''' Returns False without querying when the ID is not numeric, because the value is concatenated
  ''' straight into the WHERE text. For example "12" becomes REGLA.ID=12, while "abc" returns False
  ''' at once. The extra column aliases are exactly the names LoadXRow reads.
  ''' </summary>
  Public Function LoadXId(ByVal aIDRegla As String) As Boolean
    Try
      If Not IsNumeric(aIDRegla) Then Return (False)
      Dim mQry As _Comunes.cQueryGen = NewQueryGen
      mQry.Columnas.Add(New cQueryGen.cExpCol("*", Nothing, "REGLA"))
      mQry.Columnas.Add(New cQueryGen.cExpCol("NOMBRE", "CATALOGPROCESONB", "WFCP"))
      ' ISNULL turns the missing RU row of a never-used rule into 0 rather than null.
      mQry.Columnas.Add(New cQueryGen.cExpFuncion("ISNULL", New Object() {New cQueryGen.cExpCol("ENUSO", Nothing, "RU"), New cQueryGen.cExp(0)}, "REGLAENUSO"))
      mQry.Columnas.Add(New cQueryGen.cExpCol("TIPO", "ORIGENDEDATOSTIPO", "ROD"))
      mQry.Columnas.Add(New cQueryGen.cExpCol("TITULO", "ORIGENDEDATOSNB", "ROD"))

      mQry.Table = "REGLA"

      ' Left joins keep the rule row even when its process or data-source row is missing; the
      ' joined columns then come back empty.
      Dim mJoinProc As New cQueryGen.cJoin("WFCP", MiCom.DataModel.WF_CATALOGPROCESO, cQueryGen.eTipoJoin.LeftJoin)
      mJoinProc.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("WFCP.ID=REGLA.CATALOGPROCESO"))
      mQry.Joins.Add(mJoinProc)

      Dim mjoinROD As New cQueryGen.cJoin("ROD", "REGLA_ORIGENDEDATOS", cQueryGen.eTipoJoin.LeftJoin)
      mjoinROD.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("ROD.NOMBRE=REGLA.ORIGENDEDATOS"))
      mQry.Joins.Add(mjoinROD)

      'Indica si tiene versiones en uso
      Dim mUsoRegla As cQueryGen = NewQueryGen
      ' One row per rule that has any history row for any of its versions. DISTINCT stops the left
      ' join from multiplying the rule row when several history rows exist.
      mUsoRegla.Distinct = True
      mUsoRegla.Columnas.Add(New cQueryGen.cExpCol("IDREGLA", Nothing, "V"))
      mUsoRegla.Columnas.Add(New cQueryGen.cExp(1, "ENUSO"))
      mUsoRegla.Table = MiCom.DataModel.WF_HISTORIALPROCESO_REGLA
      mUsoRegla.AliasAs = "H"
      Dim mJoinV As New cQueryGen.cJoin("V", "REGLA_VERSION", cQueryGen.eTipoJoin.InnerJoin)
      mJoinV.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("V.ID=H.IDREGLAVERSION"))
      mUsoRegla.Joins.Add(mJoinV)

      Dim mJoinEnUso As New cQueryGen.cJoin
      mJoinEnUso.AliasAs = "RU"
      mJoinEnUso.SubSelectAsTable = New cQueryGen.cExpSubselect(mUsoRegla)
      mJoinEnUso.TipoJoin = cQueryGen.eTipoJoin.LeftJoin
      mJoinEnUso.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("RU.IDREGLA=REGLA.ID"))
      mQry.Joins.Add(mJoinEnUso)


      mQry.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("REGLA.ID=" & aIDRegla))

      mQry.DbgTipo = CDebugItem.eTipoCodigo.Procedimiento
      mQry.DbgInfo = DbgInfo("LoadXId", aIDRegla)
      ' Only the first returned row is consumed; the ID condition selects at most one rule.
      Dim mrow As cSelect_ = mQry.Build_And_Execute_Select()
      Return (LoadXRow(mrow))
    Catch ex As Exception
      TrataError(ex.Message, "LoadXId:" & aIDRegla, )
      Return (False)
    End Try
  End Function

  ''' <summary>
  ''' Copies the current row into the fields and returns False on EOF; it does not move the cursor.
  ''' Failures while converting a column are reported and return False, possibly leaving the object
  ''' partly filled. The applications cache is reset at the end so that GetAplicaciones reloads them
  ''' for the new process.
  ''' </summary>
  Public Function LoadXRow(ByRef aRow As cSelect_) As Boolean
    Try
      If aRow.EOF Then
        Return (False)
      End If

      ID = aRow.Campo("Id").ToString
      Nombre = aRow.Campo("Nombre").ToString
      TipoRegla = aRow.Campo("TipoRegla")
      ' Rows without a TipoEjecucion column load as moment 5.
      MomentoEjecucion = aRow.CampoNumSiExiste("TipoEjecucion", 5)
      FechaCreacion = New cALVAVEXFecha(aRow.Campo("FechaCreacion"))
      FechaModificacion = New cALVAVEXFecha(aRow.Campo("FechaModificacion"))
      Estado = aRow.CampoBool("Estado")
      pCatalogProcesoID = aRow.Campo("CatalogProceso").ToString
      CatalogProcesoNB = aRow.Campo("CatalogProcesoNB").ToString
      OrigenDeDatosNB = aRow.Campo("OrigenDeDatos").ToString
      ' This column is the joined ROD.TITULO alias, distinct from REGLA.ORIGENDEDATOS read just
      ' above.
      pAUXOrigenDeDatosTitulo = aRow.Campo("OrigenDeDatosNB").ToString
      pAUXOrigenDeDatosTipo = aRow.Campo("OrigenDeDatosTipo").ToString
      ObjetoResultadoNB = aRow.Campo("ObjetoResultado").ToString
      ObjetoDictamenNB = aRow.Campo("ObjetoDictamen").ToString
      Orden = aRow.CampoNum("Orden", 0)
      Descripcion = aRow.Campo("Descripcion").ToString
      EnUso = aRow.CampoBool("ReglaEnUso")

      pAplicaciones = Nothing
      Return (True)
    Catch ex As Exception
      TrataError(ex.Message, "LoadXRow", )
      Return (False)
    End Try
  End Function


  ''' <summary>
  ''' Always succeeds without loading anything.
  ''' </summary>
  Public Function CargarDatosParaEvaluarRegla() As Boolean
    ' lo gordo está en la versión
    Return True
  End Function

  ''' <summary>
  ''' Loads lazily, and only once the rule has an ID. After selection, it swaps in the collection's
  ''' instance with the same Id, so the current version and the entry in TodasLasVersiones stay a
  ''' single object.
  ''' </summary>
  Public ReadOnly Property VersionActual As cReglaVersion
    Get
      If pVersionActual Is Nothing And cUtilCadena.IsNotNull(ID) Then
        Cargar_VersionActual()
        If pTodasLasVersiones IsNot Nothing AndAlso pVersionActual IsNot Nothing AndAlso pTodasLasVersiones.Contains(pVersionActual.Id) Then
          pVersionActual = CType(pTodasLasVersiones(pVersionActual.Id), cReglaVersion)
        End If
      End If
      Return (pVersionActual)
    End Get
  End Property


  ''' <summary>
  ''' Loads the versions on first access. Afterwards the cached collection is returned, even if it
  ''' was filled partially because of an error.
  ''' </summary>
  Public ReadOnly Property TodasLasVersiones As Collection
    Get
      If pTodasLasVersiones Is Nothing Then
        CargarTodasLasVersiones()
      End If
      Return (pTodasLasVersiones)
    End Get
  End Property

  ''' <summary>
  ''' The collection is created before the ID check, so an unsaved rule yields an empty collection
  ''' rather than Nothing. Because the field is already set, the TodasLasVersiones call inside
  ''' ReordenarVersiones does not re-enter this load. A duplicate Id in the collection throws, and
  ''' the error is reported with the collection left partly filled.
  ''' </summary>
  Public Sub CargarTodasLasVersiones()
    Try
      pTodasLasVersiones = New Collection
      If cUtilCadena.IsNull(ID) Then
        Exit Sub
      End If

      Dim mQry As _Comunes.cQueryGen = NewQueryGen
      mQry.Table = "REGLA_VERSION"
      mQry.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("IDREGLA=" & ID))
      mQry.OrderBy = cQueryGen._Str2ListOfColumns("FECHAINI,ID")

      Dim mrow As cSelect_ = mQry.Build_And_Execute_Select()
      Dim mAhor As Date = BaseDatos.Now
      Do
        If mrow.EOF Then
          Exit Do
        Else
          Dim mVersion As New cReglaVersion(MiCom)
          ' Each loaded version gets MiRegla pointing back here. An already cached current version
          ' is inserted in place of the fresh copy, so unsaved changes held in it survive the
          ' reload.
          If mVersion.LoadXRowVersion(mrow, False) Then
            mVersion.MiRegla = Me
            If pVersionActual IsNot Nothing AndAlso pVersionActual.Id = mVersion.Id Then
              pTodasLasVersiones.Add(pVersionActual, pVersionActual.Id)
            Else
              pTodasLasVersiones.Add(mVersion, mVersion.Id)
            End If
          End If
        End If
        mrow.MoveNext()
      Loop
      ' Sorts by start date in memory and rechains end dates, without saving them.
      ReordenarVersiones()
    Catch ex As Exception
      TrataError(ex, "CargarTodasLasVersiones [Regla:" & ID)
    End Try
  End Sub

#Region "Manejo de las bifurcaciones de la regla"

  ''' <summary>
  ''' Reloads when nothing is cached or when forced; forcing discards any unsaved changes in the
  ''' applications already loaded.
  ''' </summary>
  Public Function GetAplicaciones(ByVal ForzarRefresco As Boolean) As Collection
    If pAplicaciones Is Nothing Or ForzarRefresco Then
      CargarLista_BifurcacionesXReglaProceso()
    End If
    Return (pAplicaciones)
  End Function

  ''' <summary>
  ''' Lists every response of the rule's process together with its origin phase, left-joined to this
  ''' rule's REGLA_APLICACION rows, so responses without a link are listed too. The list is ordered
  ''' by phase level, position and text, then by response position. An empty process ID leaves an
  ''' empty collection and returns False.
  ''' </summary>
  Public Function CargarLista_BifurcacionesXReglaProceso() As Boolean
    Try
      pAplicaciones = New Collection
      If cUtilCadena.IsNull(pCatalogProcesoID) Then : Return (False) : End If
      Dim mQry As _Comunes.cQueryGen = NewQueryGen
      mQry.Columnas.Add(New cQueryGen.cExpCol("ID", Nothing, "R"))
      mQry.Columnas.Add(New cQueryGen.cExpCol("TEXTO", "FASENB", "F"))
      mQry.Columnas.Add(New cQueryGen.cExpCol("ID", "FASEID", "F"))
      mQry.Columnas.Add(New cQueryGen.cExpCol("TEXTO", "BIFNB", "R"))

      mQry.Columnas.Add(New cQueryGen.cExpCol("DESCRIPCION", Nothing, "RA"))
      mQry.Columnas.Add(New cQueryGen.cExpCol("SELECCIONADO", Nothing, "RA"))

      Dim mExpExisteRelac As New cQueryGen.cExpFuncion("CASEWHEN")
      mExpExisteRelac.AliasAs = "EXISTEENBD"
      mExpExisteRelac.ParametrosDeFuncion.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("IDREGLA", Nothing, "RA"), cQueryGen.eTipoCond.Distinto))
      mExpExisteRelac.ParametrosDeFuncion.Add(New cQueryGen.cExp(1)) 'Indica si existe en bd
      mExpExisteRelac.ParametrosDeFuncion.Add(New cQueryGen.cExp(0)) 'Si no es distinto de null es que no existe
      mQry.Columnas.Add(mExpExisteRelac)

      mQry.Table = MiCom.DataModel.WF_CATALOGRESPUESTA
      mQry.AliasAs = "R"
      mQry.AddJoin(New cQueryGen.cJoin("F", MiCom.DataModel.WF_CATALOGFASE, cQueryGen.eTipoJoin.LeftJoin, cQueryGen._Str2SimpleCond("F.ID=R.CATALOG_FASE_ORIGEN")))
      Dim mJoinRelac As cQueryGen.cJoin = mQry.AddJoin(New cQueryGen.cJoin("RA", "REGLA_APLICACION", cQueryGen.eTipoJoin.LeftJoin))
      'Se comprueba que está relacionada con la regla indicada.
      mJoinRelac.OnCondition.Booleancond = cQueryGen.eBooleanCond.ONE
      mJoinRelac.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("RA.IDELEMENTO=R.ID"))
      ' An unsaved rule has no ID, so only link rows whose IDREGLA is null are matched instead of
      ' another rule's links.
      If cUtilCadena.IsNull(ID) Then
        mJoinRelac.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("RA.IDREGLA IS NULL"))
      Else
        mJoinRelac.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("RA.IDREGLA=" & cUtilCadena.SQL(ID)))
      End If

      mQry.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CATALOG_PROCESO=" & cUtilCadena.SQL(pCatalogProcesoID)))

      mQry.OrderBy = cQueryGen._Str2ListOfColumns("F.NIVEL,F.X,F.Y,F.TEXTO,R.X,R.Y")
      mQry.DbgTipo = CDebugItem.eTipoCodigo.Procedimiento
      mQry.DbgInfo = DbgInfo("CargarLista_BifurcacionesXReglaProceso")
      Dim mrow As cSelect_ = mQry.Build_And_Execute_Select()
      Do
        If mrow.EOF Then : Exit Do
        Else
          Dim mIDRegla As String = mrow.Campo("Id").ToString
          ' A response Id already present as a key is skipped, so a response matched by several
          ' link rows is listed once. Note that the test uses the row's response Id, while the key
          ' added is the application's IdElemento.
          If Not pAplicaciones.Contains(mIDRegla) Then
            Dim mRA As New cReglaAplicacion(Me)
            If mRA.LoadXRow(mrow) Then pAplicaciones.Add(mRA, mRA.IdElemento)
          End If

        End If
        mrow.MoveNext()
      Loop
      Return (True)
    Catch ex As Exception
      TrataError(ex, "CargarLista_BifurcacionesXReglaProceso")
      Return (False)
    End Try
  End Function

#End Region

  ''' <summary>
  ''' Resets the cache, then reorders the versions and saves the rechained end dates. It walks the
  ''' versions by start date: each one already started becomes current, and the walk stops at the
  ''' first one starting in the future. Versions without a start date are passed over. For example,
  ''' with starts on day 1, day 10 and day 30 and now at day 12, the day 10 version is chosen. When
  ''' none qualifies, the last version visited is used, such as a single version with no start date.
  ''' If the first version starts in the future, the result is Nothing.
  ''' </summary>
  Public Function Cargar_VersionActual() As Boolean
    Try
      Dim ahora As Date = BaseDatos.Now

      pVersionActual = Nothing
      ReordenarVersiones(True)

      Dim mAUX As cReglaVersion = Nothing
      For Each mVer As cReglaVersion In TodasLasVersiones
        If Not mVer.FechaIniVersion.IsNothing Then
          If mVer.FechaIniVersion.Fecha <= ahora Then
            pVersionActual = mVer
          ElseIf mVer.FechaIniVersion.Fecha > ahora Then
            Exit For
          End If
        End If
        mAUX = mVer
      Next
      If pVersionActual Is Nothing Then
        pVersionActual = mAUX
      End If
    Catch ex As Exception
      TrataError(ex, "Cargar_VersionXFecha")
      Return (False)
    End Try
  End Function

#Region "OrigenDeDatos"

  ''' <summary>
  ''' Built on first read from the current data-source name and type, loading its view fields right
  ''' away. The setters of CatalogProcesoID and OrigenDeDatosNB clear it so that it is rebuilt.
  ''' </summary>
  Public ReadOnly Property OrigenDeDatos() As cReglaOrigenDatos
    Get
      If pOrigenDeDatos Is Nothing Then
        cargar_OrigenDeDatos()
      End If
      Return (pOrigenDeDatos)
    End Get
  End Property
  Protected Sub cargar_OrigenDeDatos()
    pOrigenDeDatos = New cReglaOrigenDatos(MiCom, OrigenDeDatosNB, pAUXOrigenDeDatosTipo)
    pOrigenDeDatos.CargarCamposVistaDeDatos()
  End Sub
  Public ReadOnly Property ObjetoResultado() As cReglaDato
    Get
      If pObjetoResultado Is Nothing Then
        cargar_ObjetoResultado()
      End If
      Return (pObjetoResultado)
    End Get
  End Property
  ''' <summary>
  ''' Looks the result field up by name inside the data source. If the lookup finds nothing, the
  ''' cache stays empty and the next read tries again.
  ''' </summary>
  Protected Sub cargar_ObjetoResultado()
    If OrigenDeDatos IsNot Nothing Then
      pObjetoResultado = OrigenDeDatos.DatoXNombre(ObjetoResultadoNB)
    End If
  End Sub

  ''' <summary>
  ''' Lazily resolved the same way as ObjetoResultado, using the verdict field name.
  ''' </summary>
  Public ReadOnly Property ObjetoDictamen() As cReglaDato
    Get
      If pObjetoDictamen Is Nothing Then
        cargar_ObjetoDictamen()
      End If
      Return (pObjetoDictamen)
    End Get
  End Property
  Protected Sub cargar_ObjetoDictamen()
    If OrigenDeDatos IsNot Nothing Then
      pObjetoDictamen = OrigenDeDatos.DatoXNombre(ObjetoDictamenNB)
    End If
  End Sub

  ''' <summary>
  ''' Validation is optional and also checks the given version. A rule without an ID is inserted and
  ''' one with an ID is updated; cached applications are written only after the rule write succeeds.
  ''' The value returned is the result of saving the version: either the one passed in or
  ''' VersionActual, which for a new rule is the version pInsert just created.
  ''' </summary>
  Public Function Save(ByVal ValidarRegla As Boolean, ByRef MensajeError As String, ByVal aVersion As cReglaVersion) As Boolean
    Try
      Save = False
      If ValidarRegla AndAlso Not Validar(MensajeError, aVersion) Then
        Return (False)
      End If

      If cUtilCadena.IsNull(ID) Then
        Save = pInsert(MensajeError)
      Else
        Save = pUpdate()
      End If
      ' Applications not loaded through GetAplicaciones were not changed, so none is written.
      If Save AndAlso pAplicaciones IsNot Nothing Then
        For Each mApl As cReglaAplicacion In pAplicaciones
          mApl.Save()
        Next
      End If
      If aVersion Is Nothing Then
        aVersion = VersionActual
      End If
      Save = aVersion.Save(MensajeError)

      Return (Save)
    Catch ex As Exception
      TrataError(ex.Message, "Save", )
      Return (False)
    End Try
  End Function


  ''' <summary>
  ''' Writes all persisted columns, with both timestamps taken from the database's current-time
  ''' function. CInt on an empty or non-numeric process ID throws and is reported. The new ID is
  ''' stored before the initial version is built from this rule, so that version is created after
  ''' the rule row exists.
  ''' </summary>
  Protected Function pInsert(ByRef MensajeError As String) As Boolean
    Try
      Dim mcSql As _Comunes.cQueryGen = NewQueryGen
      mcSql.TipoOperacion = cQueryGen.eTipoOperacion.Insert
      mcSql.Table = "REGLA"

      mcSql.Values.Add(New cQueryGen.cParam2Insert("PNOMBRE", Nombre, cQueryGen.eTipoDato.Text, "NOMBRE"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert("PTIPOREGLA", CInt(TipoRegla), cQueryGen.eTipoDato.Entero, "TIPOREGLA"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert("PTIPOEJECUCION", CInt(MomentoEjecucion), cQueryGen.eTipoDato.Entero, "TIPOEJECUCION"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FECHACREACION"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FECHAMODIFICACION"))

      mcSql.Values.Add(New cQueryGen.cParam2Insert("PESTADO", IIf(Estado, 1, 0), cQueryGen.eTipoDato.Entero, "ESTADO"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert("PCATALOGPROCESO", CInt(CatalogProcesoID), cQueryGen.eTipoDato.Entero, "CATALOGPROCESO"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert("PORIGENDEDATOS", OrigenDeDatosNB, cQueryGen.eTipoDato.Text, "ORIGENDEDATOS"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert("POBJETORESULTADO", ObjetoResultadoNB, cQueryGen.eTipoDato.Text, "OBJETORESULTADO"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert("POBJETODICTAMEN", ObjetoDictamenNB, cQueryGen.eTipoDato.Text, "OBJETODICTAMEN"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert("PORDEN", Orden, cQueryGen.eTipoDato.Entero, "ORDEN"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert("PDESCRIPCION", Descripcion, cQueryGen.eTipoDato.Text, "DESCRIPCION"))

      mcSql.DbgTipo = CDebugItem.eTipoCodigo.Procedimiento
      mcSql.DbgInfo = DbgInfo("pInsert")
      ID = mcSql.Build_And_Execute_Insert_And_GetId("ID")

      pVersionActual = New cReglaVersion(MiCom, Me)
      Return (pVersionActual.Save(MensajeError))

    Catch ex As Exception
      TrataError(ex, "pInsert")
    End Try
  End Function

  ''' <summary>
  ''' Uses the same columns as pInsert, except that FECHACREACION is left untouched and only
  ''' FECHAMODIFICACION is refreshed.
  ''' </summary>
  Protected Function pUpdate() As Boolean
    Try
      Dim mcSql As _Comunes.cQueryGen = NewQueryGen
      mcSql.TipoOperacion = cQueryGen.eTipoOperacion.Update
      mcSql.Table = "REGLA"

      mcSql.Values.Add(New cQueryGen.cParam2Insert("PNOMBRE", Nombre, cQueryGen.eTipoDato.Text, "NOMBRE"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert("PTIPOREGLA", CInt(TipoRegla), cQueryGen.eTipoDato.Entero, "TIPOREGLA"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert("PTIPOEJECUCION", CInt(MomentoEjecucion), cQueryGen.eTipoDato.Entero, "TIPOEJECUCION"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FECHAMODIFICACION"))

      mcSql.Values.Add(New cQueryGen.cParam2Insert("PESTADO", IIf(Estado, 1, 0), cQueryGen.eTipoDato.Entero, "ESTADO"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert("PCATALOGPROCESO", CInt(CatalogProcesoID), cQueryGen.eTipoDato.Entero, "CATALOGPROCESO"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert("PORIGENDEDATOS", OrigenDeDatosNB, cQueryGen.eTipoDato.Text, "ORIGENDEDATOS"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert("POBJETORESULTADO", ObjetoResultadoNB, cQueryGen.eTipoDato.Text, "OBJETORESULTADO"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert("POBJETODICTAMEN", ObjetoDictamenNB, cQueryGen.eTipoDato.Text, "OBJETODICTAMEN"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert("PORDEN", Orden, cQueryGen.eTipoDato.Entero, "ORDEN"))
      mcSql.Values.Add(New cQueryGen.cParam2Insert("PDESCRIPCION", Descripcion, cQueryGen.eTipoDato.Text, "DESCRIPCION"))

      mcSql.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("ID=" & cUtilCadena.SQL(ID)))
      mcSql.DbgTipo = CDebugItem.eTipoCodigo.Procedimiento
      mcSql.DbgInfo = DbgInfo("pUpdate")
      mcSql.Build_And_Execute_Update()
      Return (True)

    Catch ex As Exception
      TrataError(ex, "pUpdate")
      Return (False)
    End Try
  End Function
#End Region

#Region "Métodos DELETE y DESLIGAR"
  ''' <summary>
  ''' Refused while EnUso is True. The four deletes run as one set, dependents first: links, then
  ''' the conditions of this rule's versions, which are found through REGLA_VERSION and must go
  ''' before the versions themselves, then the versions, and finally the rule row.
  ''' </summary>
  Public Function Delete(ByRef Mensaje As String) As Boolean
    Try
      If EnUso Then
        Mensaje = MiCom.GetWord("¬La regla no puede borrarse. Ya ha sido utilizada.")
        Return (False)
      End If
      Dim mLSet As New cQuerySet

      Dim mcSql As _Comunes.cQueryGen = NewQueryGen
      mcSql.TipoOperacion = cQueryGen.eTipoOperacion.Delete
      mcSql.Table = "REGLA_APLICACION"
      mcSql.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("IDREGLA=" & cUtilCadena.SQL(ID)))

      Dim mQrySelIdReglas As cQueryGen = NewQueryGen
      mQrySelIdReglas.Table = "REGLA_VERSION"
      mQrySelIdReglas.Columnas.Add(New cQueryGen.cExpCol("ID"))
      mQrySelIdReglas.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("IDREGLA=" & cUtilCadena.SQL(ID)))

      Dim mCondBorrarCondiciones As cQueryGen = NewQueryGen
      mCondBorrarCondiciones.TipoOperacion = cQueryGen.eTipoOperacion.Delete
      mCondBorrarCondiciones.Table = "REGLA_CONDICION"
      mCondBorrarCondiciones.WhereCondition.Condiciones.Add(New cQueryGen.cCond("IDREGLAVERSION", cQueryGen.eTipoCond.EnSubSelect, New cQueryGen.cExpSubselect(mQrySelIdReglas)))

      Dim mQrySelReglasABorrar As cQueryGen = NewQueryGen
      mQrySelReglasABorrar.TipoOperacion = cQueryGen.eTipoOperacion.Delete
      mQrySelReglasABorrar.Table = "REGLA_VERSION"
      mQrySelReglasABorrar.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("IDREGLA=" & cUtilCadena.SQL(ID)))

      Dim mCondBorrarReglas As cQueryGen = NewQueryGen
      mCondBorrarReglas.TipoOperacion = cQueryGen.eTipoOperacion.Delete
      mCondBorrarReglas.Table = "REGLA"
      mCondBorrarReglas.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("ID=" & cUtilCadena.SQL(ID)))

      mLSet.Add(mcSql)
      mLSet.Add(mCondBorrarCondiciones)
      mLSet.Add(mQrySelReglasABorrar)
      mLSet.Add(mCondBorrarReglas)

      mLSet.DbgInfo = DbgInfo("Delete", ID)
      mLSet.DbgTipo = CDebugItem.eTipoCodigo.Procedimiento
      mLSet.Build_And_Execute(BaseDatos)
      Return (True)
    Catch ex As Exception
      TrataError(ex, "Delete")
    End Try
  End Function


  ''' <summary>
  ''' Does not delete the link: it sets SELECCIONADO to 0 on the row matching this rule and the
  ''' given element, with IDFase compared to IDELEMENTO. Both IDs go through CInt, so non-numeric
  ''' input throws and is reported.
  ''' </summary>
  Public Function Desligar(ByVal IDFase As String, ByRef Mensaje As String) As Boolean
    Try
      Dim mcSql As _Comunes.cQueryGen = NewQueryGen
      mcSql.TipoOperacion = cQueryGen.eTipoOperacion.Update
      mcSql.Table = "REGLA_APLICACION"
      mcSql.Values.Add(New cQueryGen.cParam2Insert("PSELECCIONADO", 0, cQueryGen.eTipoDato.Text, "SELECCIONADO"))
      mcSql.WhereCondition.Booleancond = cQueryGen.eBooleanCond.ONE
      mcSql.WhereCondition.Condiciones.Add(New cQueryGen.cCond("IDREGLA", cQueryGen.eTipoCond.Equal, mcSql.AddParam(New cQueryGen.cParam("PRID", CInt(ID), cQueryGen.eTipoDato.Entero))))
      mcSql.WhereCondition.Condiciones.Add(New cQueryGen.cCond("IDELEMENTO", cQueryGen.eTipoCond.Equal, mcSql.AddParam(New cQueryGen.cParam("PRIDE", CInt(IDFase), cQueryGen.eTipoDato.Entero))))
      mcSql.DbgTipo = CDebugItem.eTipoCodigo.Procedimiento
      mcSql.DbgInfo = DbgInfo("Desligar")
      mcSql.Build_And_Execute_Update()
      Return (True)
    Catch ex As Exception
      TrataError(ex, "Delete")
    End Try
  End Function
#End Region

#Region "Validar, Save y Renumerar"

  ''' <summary>
  ''' Writes only ORDEN. The in-memory Orden changes only after the update has run without an
  ''' exception.
  ''' </summary>
  Public Function Renumerar(ByVal NuevoOrden As Integer, ByRef Mensaje As String) As Boolean
    Try
      Dim mcSql As _Comunes.cQueryGen = NewQueryGen
      mcSql.TipoOperacion = cQueryGen.eTipoOperacion.Update
      mcSql.Table = "REGLA"
      mcSql.Values.Add(New cQueryGen.cParam2Insert("PORDEN", NuevoOrden, cQueryGen.eTipoDato.Entero, "ORDEN"))
      mcSql.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Equal, mcSql.AddParam(New cQueryGen.cParam("PID", CInt(ID), cQueryGen.eTipoDato.Entero))))
      mcSql.DbgTipo = CDebugItem.eTipoCodigo.Procedimiento
      mcSql.DbgInfo = DbgInfo("Renumerar")
      mcSql.Build_And_Execute_Update()
      Orden = NuevoOrden
      Return (True)
    Catch ex As Exception
      TrataError(ex, "Delete")
      Return (False)
    End Try
  End Function

  ''' <summary>
  ''' Appends one line per failed check to Mensaje. Any text the caller already put in Mensaje also
  ''' makes the result False. A rule of type _SinDefinir gets two lines, one for the missing type
  ''' and one for the unsupported type. Versions are checked only for saved rules, because a new
  ''' rule's version is created by pInsert.
  ''' </summary>
  Public Function Validar(ByRef Mensaje As String, ByVal aVersion As cReglaVersion) As Boolean
    Try

      If cUtilCadena.IsNull(Nombre) Then : Mensaje &= MiCom.GetWord("¬La regla requiere un nombre") & vbNewLine : End If
      If TipoRegla = eTipoRegla._SinDefinir Then : Mensaje &= MiCom.GetWord("¬Falta indicar el tipo de regla") & vbNewLine : End If
      If MomentoEjecucion < 1 Or MomentoEjecucion > eMomentoDeEjecucion._5_Despues_De_Ejecutar_Accion Then : Mensaje &= MiCom.GetWord("¬Falta indicar el tipo de ejecución") & vbNewLine : End If
      If TipoRegla <> eTipoRegla.Asignacion And TipoRegla <> eTipoRegla.Incremental Then : Mensaje &= MiCom.GetWord("¬Tipo de regla no soportado") & vbNewLine : End If

      If cUtilCadena.IsNull(CatalogProcesoID) Then : Mensaje &= MiCom.GetWord("¬Falta indicar el proceso asociado a la regla") & vbNewLine : End If
      If cUtilCadena.IsNull(OrigenDeDatosNB) Then : Mensaje &= MiCom.GetWord("¬Falta indicar el origen de datos") & vbNewLine : End If
      If cUtilCadena.IsNull(ObjetoResultadoNB) Then
        If TipoRegla = eTipoRegla.Incremental Then
          Mensaje &= MiCom.GetWord("¬Falta el campo al que Incrementar el resutado") & vbNewLine
        Else
          Mensaje &= MiCom.GetWord("¬Falta el campo al que asignar el resutado") & vbNewLine
        End If
      End If
      ' Two empty names also count as equal here, in which case this line and the missing-result
      ' line are both added.
      If ObjetoResultadoNB = ObjetoDictamenNB Then : Mensaje &= MiCom.GetWord("¬El campo dictamen no puede ser el mismo que el campo resultado") & vbNewLine : End If

      If Not cUtilCadena.IsNull(ID) Then
        If aVersion Is Nothing Then
          Mensaje &= MiCom.GetWord("¬No se ha creado correctamente la verison") & vbNewLine
        Else
          aVersion.Validar(Mensaje)
        End If
      End If


      If cUtilCadena.IsNull(Mensaje) Then
        Return (True)
      Else
        ' On failure the collected lines are prefixed with a translated error heading.
        Mensaje = MiCom.GetWord("¬Error") & ":" & vbNewLine & Mensaje
        Return (False)
      End If


    Catch ex As Exception
      Mensaje = ex.Message
      TrataError(ex.Message, "Validar")
      Return (False)
    End Try
  End Function

#End Region

#Region "Evaluar y aplicar para instanciación"

  ''' <summary>
  ''' Evaluates by process and response IDs. Exceptions are reported with the rule name and not
  ''' raised to the caller, so one failing rule does not stop the caller's loop.
  ''' </summary>
  Public Sub EvaluarYAplicarRegla(aIdProceso As String, aIdRespuesta As String, RGEjec As cGrupoReglaEjecucionBasica)
    Try

      If Not Estado Then Exit Sub

      If VersionActual IsNot Nothing Then

        VersionActual.EvaluarYAplicarRegla(aIdProceso, aIdRespuesta, RGEjec)

      End If

    Catch ex As Exception
      TrataError(ex, "EvaluarYAplicarRegla:" & Nombre)
    End Try
  End Sub

  ''' <summary>
  ''' Same flow as the ID overload, but passes the loaded process and response objects to the
  ''' version.
  ''' </summary>
  Public Sub EvaluarYAplicarRegla(Proceso As cProceso, Respuesta As cCatalogProcesoRespuesta, RGEjec As cGrupoReglaEjecucionBasica)
    Try

      If Not Estado Then Exit Sub

      If VersionActual IsNot Nothing Then

        VersionActual.EvaluarYAplicarRegla(Proceso, Respuesta, RGEjec)

      End If

    Catch ex As Exception
      TrataError(ex, "EvaluarYAplicarRegla:" & Nombre)
    End Try
  End Sub
#End Region

#Region "CodigoDeGestionDeVersiones"

  ''' <summary>
  ''' Copies the versions into a list, sorts it by start date and rebuilds the collection keyed by
  ''' Id. Each version takes its turn as the "previous" one: when it and the next are both
  ''' activated, its end date is set to the next version's start. The last version's end date is
  ''' always cleared. For example, with activated A on day 1, inactive B on day 5 and activated C on
  ''' day 9, A keeps its end date and C's end is cleared. Changes are written only when Guardar is
  ''' True.
  ''' </summary>
  Public Sub ReordenarVersiones(Optional Guardar As Boolean = False)
    Dim mMsjError As String = String.Empty
    Dim mTemporal As New List(Of cReglaVersion)
    For Each mV As cReglaVersion In TodasLasVersiones
      mTemporal.Add(mV)
    Next
    mTemporal.Sort(Function(ByVal x As cReglaVersion, ByVal y As cReglaVersion) x.FechaIniVersion.Fecha.CompareTo(y.FechaIniVersion.Fecha))

    pTodasLasVersiones = New Collection
    Dim mUltimaActiva As cReglaVersion = Nothing
    For Each mV As cReglaVersion In mTemporal

      pTodasLasVersiones.Add(mV, mV.Id)
      If mUltimaActiva IsNot Nothing AndAlso mUltimaActiva.Activada And mV.Activada AndAlso mUltimaActiva.FechaFinVersion.Fecha <> mV.FechaIniVersion.Fecha Then
        mUltimaActiva.FechaFinVersion = mV.FechaIniVersion
        If Guardar Then mUltimaActiva.Save(mMsjError)
      End If
      mUltimaActiva = mV
    Next
    If mUltimaActiva IsNot Nothing Then
      mUltimaActiva.FechaFinVersion = New cALVAVEXFecha
      If Guardar Then mUltimaActiva.Save(mMsjError)
    End If
  End Sub

  ''' <summary>
  ''' Returns True when there is nothing to remove, namely a Nothing version or one not in this
  ''' rule. It refuses to remove the only version or one that is not editable. Only a version that
  ''' is not activated, or that starts in the future, is deleted.
  ''' </summary>
  Public Function BorrarVersion(ByVal aVersion As cReglaVersion, ByRef Msj As String) As Boolean
    Try
      If aVersion Is Nothing Then Return True
      If Not TodasLasVersiones.Contains(aVersion.Id) Then Return True
      If TodasLasVersiones.Count <= 1 Then
        Msj = "¬Las reglas deben tener al menos una versión"
        Return False
      End If
      If Not aVersion.Editable Then
        Msj = "¬La versión está en vigor"
        Return False
      End If
      ReordenarVersiones()

      Dim mAhor As Date = BaseDatos.Now
      For Each mv As cReglaVersion In TodasLasVersiones
        If mv.Id = aVersion.Id Then
          ' sólo puede borrarse si no está activada o aún no ha entrado en vigor
          If Not mv.Activada OrElse mv.FechaIniVersion.Fecha > mAhor Then

            mv.Delete(Msj)
            ' Returning straight after removal avoids continuing a For Each over a collection that
            ' was just modified; the reorder then saves the rechained end dates.
            TodasLasVersiones.Remove(mv.Id)
            ReordenarVersiones(True)
            Return True
          End If
        End If
      Next
      Return True

    Catch ex As Exception
      TrataError(ex, "BorrarVersion")
      Return (False)
    End Try
  End Function


  ''' <summary>
  ''' Requires a version of this rule, a non-empty start date not earlier than now, and an editable
  ''' version. It saves the new start date, then reorders with saving, so the previous activated
  ''' version gets this date as its end.
  ''' </summary>
  Public Function ActivarVersion(ByVal aVersion As cReglaVersion, ByVal aFecha As cALVAVEXFecha, ByRef Msj As String) As Boolean
    Try
      ' primero comprobamos la versión

      If aVersion Is Nothing OrElse Not TodasLasVersiones.Contains(aVersion.Id) Then
        Msj = "¬La versión seleccioncada no es válida"
        Return False
      End If
      If aFecha.IsNothing Then
        Msj = "¬Para activar la versión se requiere una fecha de  inicio válida"
        Return False
      End If
      If aFecha.Fecha < BaseDatos.Now Then
        Msj = "¬La version no se puede activar conuna fecha de inicio anterior a la fecha actual"
        Return False
      End If

      If Not aVersion.Editable Then
        Msj = "¬La versión está en vigor"
        Return False
      End If

      aVersion.FechaIniVersion = aFecha
      If Not aVersion.Save(Msj) Then
        Msj = "¬Se ha producido un error al guardar los datos"
        Return False
      End If
      ReordenarVersiones(True)
      Return True
    Catch ex As Exception
      TrataError(ex, "ActivarVersion")
      Return (False)
    End Try
  End Function

#End Region

End Class
