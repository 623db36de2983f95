' Models one version of a rule: its name, start, end and creation dates, and a tree of conditions
' read from REGLA_CONDICION, cached in pCondiciones_ with children held in each condition's
' CondicionesSiguientes. Versions are loaded through the shared query builders and the LoadX
' methods, which also clear the condition cache so GetCondiciones rebuilds it for the new Id.
' Edits to the tree (add, delete, reorder, copy) change both the cached tree and, through the
' conditions, the database. Save and Delete write REGLA_VERSION. EvaluarYAplicarRegla loads the
' data source, takes the first root condition that evaluates true, and writes its result and
' dictamen back to the form's data table. MiRegla must be set before saving or evaluating.
Imports _Comunes
<Serializable()> _
Public Class cReglaVersion
    Inherits cClaseBaseConCCom

    ''' <summary>
    ''' Owning rule. pInsert and pUpdate read CInt(MiRegla.ID), so it must be set and numeric before
    ''' saving. Evaluation reads its data source and result names from it. NombreVersionCompleto
    ''' tolerates Nothing.
    ''' </summary>
    Public MiRegla As cRegla = Nothing
    ''' <summary>
    ''' REGLA_VERSION.ID as text. When empty, Save inserts and Delete does nothing. When not
    ''' numeric, Cargar_Condiciones_Regla loads nothing.
    ''' </summary>
    Public Id As String = String.Empty
    Public NombreVersion As String = String.Empty
    ''' <summary>
    ''' An empty start date (IsNothing) means the version has not been activated. It drives
    ''' Editable, Activada and the NULL written by pUpdate.
    ''' </summary>
    Public FechaIniVersion As New cALVAVEXFecha
    ''' <summary>
    ''' An empty end date means the version has no end. pUpdate writes it as NULL.
    ''' </summary>
    Public FechaFinVersion As New cALVAVEXFecha
    ''' <summary>
    ''' Not initialised here, so it stays Nothing until one of the load methods runs.
    ''' </summary>
    Public FechaCreacionVersion As cALVAVEXFecha

    ' auxilares
    Public EnUso As Boolean = False
    ''' <summary>
    ''' Root conditions keyed by their ID, in Orden sequence after loading. Nothing means not loaded
    ''' yet, which is why both loaders reset it.
    ''' </summary>
    Protected pCondiciones_ As Collection = Nothing

    ''' <summary>
    ''' Builds the select that LoadXId runs. It returns every REGLA column plus the version columns
    ''' under aliases, so one row can feed both cRegla.LoadXRow and LoadXRowReglaVersion. It adds
    ''' the process catalog name, the data source type and title, and two in-use flags taken from
    ''' the process history subselects.
    ''' </summary>
    Friend Shared Function pConsultaReglaYVersion(aCom As cComunArea) As cQueryGen
        Dim Q As cQueryGen = aCom.BaseDatos.NewQueryGenerator

        Q.Table = "REGLA_VERSION"
        ' REGLA's own columns keep their names. The version columns below are aliased so that
        ' REGLA's ID, NOMBRE and FECHAINI are not shadowed.
        Q.Columnas.Add(New cQueryGen.cExpCol("*", , "REGLA"))
        Q.Columnas.Add(New cQueryGen.cExpCol("NOMBRE", "CATALOGPROCESONB", aCom.DataModel.WF_CATALOGPROCESO))

        Q.Columnas.Add(New cQueryGen.cExpCol("ID", "IDVERSION", "REGLA_VERSION"))
        Q.Columnas.Add(New cQueryGen.cExpCol("NOMBRE", "NOMBREVERSION", "REGLA_VERSION"))
        Q.Columnas.Add(New cQueryGen.cExpCol("FECHAINI", "FECHAINIVERSION", "REGLA_VERSION"))
        Q.Columnas.Add(New cQueryGen.cExpCol("FECHAFIN", "FECHAFINVERSION", "REGLA_VERSION"))
        Q.Columnas.Add(New cQueryGen.cExpCol("FECHACREACION", "FECHACREACIONVERSION", "REGLA_VERSION"))


        ' ISNULL maps a missing ENUSO to 0, so the flags read as 0 or 1. LoadXRowReglaVersion
        ' reads VERSIONENUSO into EnUso.
        Q.Columnas.Add(New cQueryGen.cExpFuncion("ISNULL", New Object() {New cQueryGen.cExpCol("ENUSO", , "RU"), 0}, "REGLAENUSO"))
        Q.Columnas.Add(New cQueryGen.cExpFuncion("ISNULL", New Object() {New cQueryGen.cExpCol("ENUSO", , "VU"), 0}, "VERSIONENUSO"))

        Q.Columnas.Add(New cQueryGen.cExpCol("TIPO", "ORIGENDEDATOSTIPO", "REGLA_ORIGENDEDATOS"))
        Q.Columnas.Add(New cQueryGen.cExpCol("TITULO", "ORIGENDEDATOSNB", "REGLA_ORIGENDEDATOS"))

        Q.AddJoin(New cQueryGen.cJoin(, "REGLA", cQueryGen.eTipoJoin.Internal, cQueryGen._Str2SimpleCond("REGLA.Id=REGLA_VERSION.IDREGLA")))
        Q.AddJoin(New cQueryGen.cJoin(, "REGLA_ORIGENDEDATOS", cQueryGen.eTipoJoin.Internal, cQueryGen._Str2SimpleCond("REGLA_ORIGENDEDATOS.NOMBRE=REGLA.ORIGENDEDATOS")))

        Q.AddJoin(New cQueryGen.cJoin(, aCom.DataModel.WF_CATALOGPROCESO, cQueryGen.eTipoJoin.Internal, cQueryGen._Str2SimpleCond(aCom.DataModel.WF_CATALOGPROCESO & ".ID=REGLA.CATALOGPROCESO")))

        ' Distinct rule ids that appear in the history through any of their versions, each with a
        ' constant ENUSO of 1. Distinct keeps at most one row per rule, so joining it as RU does
        ' not multiply version rows.
        Dim sqH As cQueryGen = aCom.BaseDatos.NewQueryGenerator
        sqH.Distinct = True
        sqH.Table = aCom.DataModel.WF_HISTORIALPROCESO_REGLA
        sqH.AliasAs = "H"
        sqH.Columnas.Add(New cQueryGen.cExpCol("IDREGLA", , "V"))
        sqH.Columnas.Add(New cQueryGen.cExp("1", "ENUSO"))
        sqH.Joins.Add(New cQueryGen.cJoin("V", "REGLA_VERSION", cQueryGen.eTipoJoin.Internal, cQueryGen._Str2SimpleCond("V.ID=H.IDREGLAVERSION")))

        Dim joinRU As New cQueryGen.cJoin
        ' Le aniadimos la primera Condición
        joinRU.SubSelectAsTable = New cQueryGen.cExpSubselect(sqH)
        joinRU.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("RU.IDREGLA=REGLA.ID"))
        joinRU.AliasAs = "RU"
        joinRU.TipoJoin = cQueryGen.eTipoJoin.Internal
        Q.Joins.Add(joinRU)

        ' Same idea per version: distinct version ids found in the history, joined as VU on
        ' REGLA_VERSION.ID.
        Dim sqHV As cQueryGen = aCom.BaseDatos.NewQueryGenerator
        sqHV.Distinct = True
        sqHV.Table = aCom.DataModel.WF_HISTORIALPROCESO_REGLA
        sqHV.Columnas.Add(New cQueryGen.cExpCol("IDREGLAVERSION"))
        sqHV.Columnas.Add(New cQueryGen.cExp("1", "ENUSO"))
        Dim joinVU As New cQueryGen.cJoin


        joinVU.SubSelectAsTable = New cQueryGen.cExpSubselect(sqHV)
        joinVU.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("VU.IDREGLAVERSION=REGLA_VERSION.ID"))
        joinVU.AliasAs = "VU"
        joinVU.TipoJoin = cQueryGen.eTipoJoin.Internal
        Q.Joins.Add(joinVU)


        Return Q
    End Function
    ''' <summary>
    ''' Builds a distinct list of rules together with the application elements selected for them
    ''' (REGLA_APLICACION.SELECCIONADO=1). Each element is resolved to a response and then to that
    ''' response's origin phase. The version's FECHAINI is also returned, so a rule whose versions
    ''' have different start dates yields one row per distinct date.
    ''' </summary>
    Friend Shared Function pConsultaReglaYVersionParaAgrupar(aCom As cComunArea) As cQueryGen
        Dim Q As cQueryGen = aCom.BaseDatos.NewQueryGenerator
        Q.Table = "REGLA_VERSION"
        Q.Distinct = True

        Q.Columnas.Add(New cQueryGen.cExpCol("ID", , "REGLA"))
        ' FASENB is NULL when there is no phase ID. Otherwise it is the phase TEXTO, falling back
        ' to the ID when TEXTO is NULL: a phase with ID 7 and no text gives 7.
        Q.Columnas.Add(New cQueryGen.cExpFuncion("CASEWHEN", New Object() {New cQueryGen.cCond(New cQueryGen.cExpCol("ID", , aCom.DataModel.WF_CATALOGFASE), cQueryGen.eTipoCond.IsNothing), New cQueryGen.cExpNull, New cQueryGen.cExpFuncion("ISNULL", New Object() {New cQueryGen.cExpCol("TEXTO", , aCom.DataModel.WF_CATALOGFASE), New cQueryGen.cExpCol("ID", , aCom.DataModel.WF_CATALOGFASE)})}, "FASENB"))
        Q.Columnas.Add(New cQueryGen.cExpFuncion("CASEWHEN", New Object() {New cQueryGen.cCond(New cQueryGen.cExpCol("ID", , aCom.DataModel.WF_CATALOGRESPUESTA), cQueryGen.eTipoCond.IsNothing), New cQueryGen.cExpNull, New cQueryGen.cExpFuncion("ISNULL", New Object() {New cQueryGen.cExpCol("TEXTO", , aCom.DataModel.WF_CATALOGRESPUESTA), New cQueryGen.cExpCol("ID", , aCom.DataModel.WF_CATALOGRESPUESTA)})}, "BIFURCACIONB"))
        ' Phase level, with a NULL level read as 0.
        Q.Columnas.Add(New cQueryGen.cExpFuncion("ISNULL", New Object() {New cQueryGen.cExpCol("NIVEL", , "WF_CATALOGFASE"), 0}, "NIVELFASE"))
        Q.Columnas.Add(New cQueryGen.cExpCol("ORDEN", , "REGLA"))
        Q.Columnas.Add(New cQueryGen.cExpCol("NOMBRE", , "REGLA"))
        Q.Columnas.Add(New cQueryGen.cExpCol("FECHAINI", , "REGLA_VERSION"))
        Q.Columnas.Add(New cQueryGen.cExpCol("CATALOGPROCESO", "CATALOGPROCESOID", "REGLA"))
        Q.Columnas.Add(New cQueryGen.cExpCol("ID", "CATALOGFASEID", aCom.DataModel.WF_CATALOGFASE))
        Q.Columnas.Add(New cQueryGen.cExpCol("ID", "CATALOGRESPUESTAID", aCom.DataModel.WF_CATALOGRESPUESTA))

        Q.AddJoin(New cQueryGen.cJoin(, "REGLA", cQueryGen.eTipoJoin.Internal, cQueryGen._Str2SimpleCond("REGLA.ID=REGLA_VERSION.IDREGLA")))

        ' Both conditions are ANDed, so only applications marked as selected take part.
        Q.AddJoin(New cQueryGen.cJoin(, "REGLA_APLICACION", cQueryGen.eTipoJoin.Internal, New cQueryGen.cCond() {cQueryGen._Str2SimpleCond("REGLA.ID=REGLA_APLICACION.IDREGLA"), cQueryGen._Str2SimpleCond("REGLA_APLICACION.SELECCIONADO=1")}, cQueryGen.eBooleanCond.AND))

        'y ahora al reves ............
        Q.AddJoin(New cQueryGen.cJoin(, aCom.DataModel.WF_CATALOGRESPUESTA, cQueryGen.eTipoJoin.Internal, cQueryGen._Str2SimpleCond(aCom.DataModel.WF_CATALOGRESPUESTA & ".ID=REGLA_APLICACION.IDELEMENTO")))
        ' The phase joined is the response's origin phase (CATALOG_FASE_ORIGEN), not a phase
        ' linked directly to the rule.
        Q.AddJoin(New cQueryGen.cJoin(, aCom.DataModel.WF_CATALOGFASE, cQueryGen.eTipoJoin.Internal, cQueryGen._Str2SimpleCond(aCom.DataModel.WF_CATALOGFASE & ".ID=" & aCom.DataModel.WF_CATALOGRESPUESTA & ".CATALOG_FASE_ORIGEN")))

        Return Q
    End Function

    Public Sub New(aCom As cComunArea)
        MyBase.New(aCom)
    End Sub
    ''' <summary>
    ''' Use this overload when the rule is already loaded, then call LoadXRowReglaVersion with
    ''' CargarTambienLaRegla False so MiRegla is kept.
    ''' </summary>
    Public Sub New(aCom As cComunArea, ByVal aRegla As cRegla)
        MyBase.New(aCom)
        Me.MiRegla = aRegla
    End Sub
    ''' <summary>
    ''' True when versioning is disabled, when no start date is set, or when the database clock is
    ''' still before the start date. For example, a start of tomorrow gives True and a start of
    ''' yesterday gives False. The database time is used, not the client's.
    ''' </summary>
    Public ReadOnly Property Editable As Boolean
        Get
            If Not MiCom.Habilitado("CONFIG_PROCESO_MOTOR_DE_REGLAS_VERSIONADO") Then
                Return True
            End If
            If FechaIniVersion.IsNothing Then Return True
            If MiCom.BaseDatos.Now < FechaIniVersion.Fecha Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Checks only that a start date exists. A version starting in the future is both Activada and
    ''' Editable.
    ''' </summary>
    Public ReadOnly Property Activada As Boolean
        Get
            Return Not FechaIniVersion.IsNothing
        End Get
    End Property

#Region " Nombre completo"
    ''' <summary>
    ''' Builds "name (start - end)" with " ..." for a missing date and " Sin nombre " for an empty
    ''' name. For example, a version named V2 with a start and no end gives "V2 (&lt;start&gt; -
    ''' ...)". When the version is the rule's current version, the text " (*) Versión Actual" is
    ''' appended.
    ''' </summary>
    Public ReadOnly Property NombreVersionCompleto As String
        Get
            Dim R As String = Me.NombreVersion
            If cUtilCadena.IsNull(Me.NombreVersion) Then R = " Sin nombre "
            R &= " ("
            If Me.FechaIniVersion.IsNothing Then
                R &= " ..."
            Else
                R &= Me.FechaIniVersion.ToString(MiCom.FormatoFechaHora)
            End If
            If Me.FechaFinVersion.IsNothing Then
                R &= " -  ..."
            Else
                R &= " - " & Me.FechaFinVersion.ToString(MiCom.FormatoFechaHora)
            End If
            R &= ")"
            ' Si es la versión actual
            If (Not Me.MiRegla Is Nothing AndAlso Not Me.MiRegla.VersionActual Is Nothing) Then
                ' The current version is matched by Id text, not by object identity.
                If Me.Id = Me.MiRegla.VersionActual.Id Then
                    R &= " (*) Versión Actual"
                End If
            End If
            Return R
        End Get
    End Property
#End Region

#Region " Load Create Save Delete"

#Region " Load"
    ''' <summary>
    ''' Loads one version by id, and the rule too when asked. A non-numeric id, no matching row, a
    ''' failed load or an exception all give False; exceptions are logged through TrataError.
    ''' </summary>
    Public Function LoadXId(aIDReglaVersion As String, CargarTambienLaRegla As Boolean) As Boolean
        Try
            ' The numeric check comes first because the id is concatenated into the condition text
            ' below.
            If Not IsNumeric(aIDReglaVersion) Then Return False
            Dim Q As cQueryGen = cReglaVersion.pConsultaReglaYVersion(MiCom)
            Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("REGLA_VERSION.ID=" & cUtilCadena.SQL(aIDReglaVersion, False, -1)))


            Q.DbgTipo = CDebugItem.eTipoCodigo.Normal
            Q.DbgInfo = DbgInfo("LoadXId", aIDReglaVersion)
            Dim R As cSelect_ = Q.Build_And_Execute_Select()
            ' Only the current (first) row of the result is read.
            Return LoadXRowReglaVersion(R, CargarTambienLaRegla)

        Catch ex As Exception
            TrataError(ex.Message, "LoadXId:" & aIDReglaVersion)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads a plain REGLA_VERSION row using the table's own column names (id, Nombre, FechaIni,
    ''' …), not the aliases produced by pConsultaReglaYVersion. MiRegla and EnUso are left as they
    ''' were.
    ''' </summary>
    Public Function LoadXRowVersion(ByRef aRow As cSelect_, CargarTambienLaRegla As Boolean) As Boolean
        Try
            If aRow.EOF Then Return False
            Me.Id = aRow.Campo("id").ToString()
            Me.NombreVersion = aRow.Campo("Nombre").ToString()

            ' Dates are parsed with the same format and arguments as in LoadXRowReglaVersion.
            Me.FechaIniVersion = New cALVAVEXFecha(aRow.Campo("FechaIni"), "dd/MM/yyyy", Nothing)
            Me.FechaFinVersion = New cALVAVEXFecha(aRow.Campo("FechaFin"), "dd/MM/yyyy", Nothing)
            Me.FechaCreacionVersion = New cALVAVEXFecha(aRow.Campo("FechaCreacion"), "dd/MM/yyyy", Nothing)

            ' Drops cached conditions so the next GetCondiciones reloads them for this Id.
            pCondiciones_ = Nothing
            Return True
        Catch ex As Exception
            TrataError(ex.Message, "LoadXRow")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads a row from pConsultaReglaYVersion. When CargarTambienLaRegla is True, a new cRegla is
    ''' built from the same row and replaces MiRegla. If that load fails, False is returned before
    ''' any version field changes. Otherwise MiRegla stays as supplied by the caller.
    ''' </summary>
    Public Function LoadXRowReglaVersion(ByRef aRow As cSelect_, CargarTambienLaRegla As Boolean) As Boolean
        Try
            If aRow.EOF Then Return False
            'Si nos han pasado la regla desde fuera no ponemos el propieatio
            If CargarTambienLaRegla Then
                MiRegla = New cRegla(MiCom)
                If Not MiRegla.LoadXRow(aRow) Then Return False
            End If

            Me.Id = aRow.Campo("IdVersion").ToString()
            Me.NombreVersion = aRow.Campo("NombreVersion").ToString()

            Me.FechaIniVersion = New cALVAVEXFecha(aRow.Campo("FechaIniVersion"), "dd/MM/yyyy", Nothing)
            Me.FechaFinVersion = New cALVAVEXFecha(aRow.Campo("FechaFinVersion"), "dd/MM/yyyy", Nothing)
            Me.FechaCreacionVersion = New cALVAVEXFecha(aRow.Campo("FechaCreacionVersion"), "dd/MM/yyyy", Nothing)

            ' Comes from the ISNULL(VU.ENUSO, 0) column of the load query.
            EnUso = aRow.CampoBool("VersionEnUso")

            pCondiciones_ = Nothing
            Return True
        Catch ex As Exception
            TrataError(ex.Message, "LoadXRow")
            Return False
        End Try
    End Function
#End Region
#Region " Cargar Condiciones"

    ''' <summary>
    ''' Loads the conditions lazily, or again when ForzarRefresco is set. If Id is not numeric,
    ''' nothing is loaded and the cached value is returned, which is Nothing before any load or
    ''' copy.
    ''' </summary>
    Public Function GetCondiciones(ForzarRefresco As Boolean) As Collection
        If pCondiciones_ Is Nothing Or ForzarRefresco Then
            Cargar_Condiciones_Regla()
        End If
        Return pCondiciones_
    End Function
    ''' <summary>
    ''' Works in two passes. First it reads this version's rows ordered by ORDEN into a flat
    ''' collection keyed by ID, keeping the first row of any repeated ID. Then it links each
    ''' condition to its parent through IDAnterior. Rows are sorted by ORDEN rather than by depth,
    ''' so a child may come before its parent; the keyed flat list lets the parent be found
    ''' regardless.
    ''' </summary>
    Public Sub Cargar_Condiciones_Regla()
        Dim aListaPlana As Object = New Collection
        If IsNumeric(Id) Then
            Dim Q As cQueryGen = NewQueryGen()
            Q.Table = "REGLA_CONDICION"


            ' Id has already passed IsNumeric here, which is why it is concatenated straight into
            ' the condition.
            Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("IDREGLAVERSION=" & Id))
            Q.OrderBy.Add(New cQueryGen.cExpCol("ORDEN"))
            Q.DbgTipo = CDebugItem.eTipoCodigo.Normal
            Q.DbgInfo = DbgInfo("Cargar_Condiciones_Regla")
            Dim R As cSelect_ = Q.Build_And_Execute_Select
            Dim aRC As cReglaCondicion
            Do While Not R.EOF
                aRC = New cReglaCondicion(Me)

                If aRC.LoadXRow(R) Then
                    ' Sets the back reference so later edits and evaluation can reach this
                    ' version.
                    aRC.MiReglaVersion = Me
                    If Not aListaPlana.Contains(aRC.ID) Then
                        aListaPlana.Add(aRC, aRC.ID)
                    End If
                End If

                R.MoveNext()
            Loop

            ' Nos sirve esta lista Plana, pero la recorremos para montar el arbol ahora va en desorden
            pCondiciones_ = New Collection

            For Each RC As cReglaCondicion In aListaPlana
                ' An empty IDAnterior marks a root condition. A condition whose IDAnterior is not
                ' in the flat list is neither a root nor attached, so it is left out of the tree.
                If cUtilCadena.IsNull(RC.IDAnterior) Then
                    If Not pCondiciones_.Contains(RC.ID) Then
                        pCondiciones_.Add(RC, RC.ID)
                    End If
                Else
                    If Not aListaPlana.Contains(RC.IDAnterior) Then
                    Else
                        Dim aCPadre As cReglaCondicion = aListaPlana(RC.IDAnterior)
                        RC.CondicionAnterior = aCPadre
                        ' The guard avoids adding a child twice under the same key.
                        If Not aCPadre.CondicionesSiguientes.Contains(RC.ID) Then
                            aCPadre.AniadirCondicionSiguiente(RC)
                        End If
                    End If
                End If
            Next
            ' Sorts every level by Orden and renumbers each level 1..n.
            ReordenarCondicionesXPropiedadOrden(pCondiciones_, True)
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Replaces this version's tree with saved clones of the source version's tree. A failed save
    ''' stops the copy: conditions already saved stay in the database and in the new cache. The
    ''' result is then sorted and renumbered like a fresh load.
    ''' </summary>
    Public Function Copiarcondiciones(aVersionOrigen As cReglaVersion) As Boolean
        Try
            Me.pCondiciones_ = New Collection
            If Not pCopiarcondicionesRec(Me.pCondiciones_, aVersionOrigen.GetCondiciones(False), Nothing) Then Return False
            Me.ReordenarCondicionesXPropiedadOrden(Me.pCondiciones_, True)
            Return True
        Catch ex As Exception
            TrataError(ex, "Copiarcondiciones")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Depth-first copy. Anterior is the already saved clone of the parent, or Nothing for the root
    ''' level. Each clone points to it through both CondicionAnterior and IDAnterior.
    ''' </summary>
    Protected Function pCopiarcondicionesRec(ByRef CondicionesResultado As Collection, CondicionesOrigen As Collection, Anterior As cReglaCondicion) As Boolean
        Dim aCondOrigen As cReglaCondicion
        Dim aCondResult As cReglaCondicion
        Dim Msg As String = String.Empty
        For Each aCondOrigen In CondicionesOrigen
            aCondResult = aCondOrigen.clonar
            aCondResult.IdReglaVersion = Me.Id
            aCondResult.MiReglaVersion = Me
            aCondResult.CondicionAnterior = Anterior
            If Not Anterior Is Nothing Then aCondResult.IDAnterior = Anterior.ID

            ' The clone is saved before it is added, so its ID is the new one. That ID is the key
            ' here and the IDAnterior of its own copied children.
            If Not aCondResult.Save(Msg) Then Return False
            CondicionesResultado.Add(aCondResult, aCondResult.ID)
            ' A new, empty collection that the recursive call fills with the copied children.
            aCondResult.CondicionesSiguientes = New Collection
            If Not pCopiarcondicionesRec(aCondResult.CondicionesSiguientes, aCondOrigen.CondicionesSiguientes, aCondResult) Then Return False
        Next
        Return True

    End Function

#Region "Numero Niveles"
    ''' <summary>
    ''' The deepest tree among the roots, taken as the largest NumNivelesInferiores; for example,
    ''' roots reporting 2 and 4 give 4. No conditions, or an exception, give 0.
    ''' </summary>
    Public ReadOnly Property Condiciones_NumNiveles As Integer
        Get
            Try
                If GetCondiciones(False) Is Nothing Then Return 0
                Dim Num As Integer = 0
                For Each RC As cReglaCondicion In GetCondiciones(False)
                    Dim aNiv As Integer = RC.NumNivelesInferiores()
                    If Num < aNiv Then
                        Num = aNiv
                    End If
                Next
                Return Num
            Catch ex As Exception
                TrataError(ex, "Condiciones_NumNiveles")
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Finds the parent anywhere in the tree. An unknown id adds nothing and returns Nothing.
    ''' </summary>
    Public Function AniadirCondicionSiguienteXId(ByVal IdRCPadre As String, ByRef Mensaje As String) As cReglaCondicion
        Dim RCPadre As cReglaCondicion = Me.BuscarCondicionXId(IdRCPadre)
        If Not RCPadre Is Nothing Then
            Return AniadirCondicionSiguiente(RCPadre, Mensaje)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Inserts a new condition as the last one at a level: the root level when RCPadre is Nothing,
    ''' otherwise under RCPadre. If the parent held a value, the new child inherits it. The parent
    ''' then becomes a branching condition (SigienteCondicion), with its result and dictamen cleared
    ''' and saved. The new object is returned even if Insert fails, but it is added to the level
    ''' only on success.
    ''' </summary>
    Public Function AniadirCondicionSiguiente(ByVal RCPadre As cReglaCondicion, ByRef Mensaje As String) As cReglaCondicion
        Try
            Dim RC As New cReglaCondicion(Me)
            RC.IdReglaVersion = Id
            Dim ColeccionDelNivel As Collection = Nothing
            If RCPadre Is Nothing Then
                ColeccionDelNivel = GetCondiciones(False)
                RC.IDAnterior = String.Empty
                RC.CondicionAnterior = Nothing
            Else
                ColeccionDelNivel = RCPadre.CondicionesSiguientes
                RC.IDAnterior = RCPadre.ID
                RC.CondicionAnterior = RCPadre
            End If

            ' Orden is the level's highest Orden plus 10. Siblings numbered 1, 2 and 3 give 13,
            ' and an empty level gives 10. Numbers are compacted back to 1..n only when the level
            ' is reordered.
            RC.Orden = pAuxOrdenUltimo(ColeccionDelNivel) + 10
            ' Si el RC padre es un Resultado
            If Not RCPadre Is Nothing Then
                If RCPadre.TipoResultado = cReglaCondicion.eTipoReglaResultado.Valor Then
                    RC.TipoResultado = cReglaCondicion.eTipoReglaResultado.Valor
                    RC.Resultado = RCPadre.Resultado
                    If Not RC.DatoResultado_ Is Nothing AndAlso Not RC.DatoResultado_.MiDato Is Nothing Then
                        RC.DatoResultado_.MiDato.ObjValor = RCPadre.Resultado
                    End If
                End If
                ' Any parent that gains a child becomes branching, whatever its previous result
                ' type.
                RCPadre.TipoResultado = cReglaCondicion.eTipoReglaResultado.SigienteCondicion
                RCPadre.Resultado = String.Empty
                RCPadre.Dictamen = String.Empty
                RCPadre.Save(Mensaje)
            End If

            ' Insert assigns the ID that is used as the collection key.
            If RC.Insert Then
                ColeccionDelNivel.Add(RC, RC.ID)
            End If
            Return RC
        Catch ex As Exception
            TrataError(ex, "AniadirCondicion")
            Return Nothing
        End Try


    End Function
    ''' <summary>
    ''' Highest Orden in the level, starting from 0, so an empty or missing level gives 0 and
    ''' negative values never win.
    ''' </summary>
    Protected Function pAuxOrdenUltimo(ColeccionDelNivel As Collection) As Integer
        Dim OrdenMayor As Integer = 0
        If ColeccionDelNivel Is Nothing Then
            Return 0
        End If
        For Each RC As cReglaCondicion In ColeccionDelNivel
            If RC.Orden > OrdenMayor Then
                OrdenMayor = RC.Orden
            End If
        Next
        Return OrdenMayor
    End Function

    ''' <summary>
    ''' Deletes a condition, and optionally its descendants, through cReglaCondicion.Delete, then
    ''' unlinks it from the parent's children or from the root collection. An unknown id counts as
    ''' success. When the deleted condition held a value and was the last child of a branching
    ''' parent, the parent becomes a value condition again. For example, a parent whose only child C
    ''' held "X" ends up as a value condition with "X".
    ''' </summary>
    Public Function BorrarCondicion(ByVal aIdCondicion As String, BorarTodasLasCondicionesSiguientes As Boolean, ByRef Mensaje As String) As Boolean
        Try
            Dim RC As cReglaCondicion = Me.BuscarCondicionXId(aIdCondicion)
            If RC Is Nothing Then Return True
            If Not RC.Delete(BorarTodasLasCondicionesSiguientes, Mensaje, True) Then Return False

            If Not RC.CondicionAnterior Is Nothing Then
                If RC.CondicionAnterior.CondicionesSiguientes.Contains(aIdCondicion) Then
                    RC.CondicionAnterior.CondicionesSiguientes.Remove(aIdCondicion)
                End If
                If RC.TipoResultado = cReglaCondicion.eTipoReglaResultado.Valor And RC.CondicionAnterior.TipoResultado = cReglaCondicion.eTipoReglaResultado.SigienteCondicion Then
                    If RC.CondicionAnterior.CondicionesSiguientes.Count <= 0 Then
                        RC.CondicionAnterior.TipoResultado = cReglaCondicion.eTipoReglaResultado.Valor
                        RC.CondicionAnterior.Resultado = RC.Resultado

                        If Not RC.CondicionAnterior.DatoResultado_ Is Nothing AndAlso Not RC.CondicionAnterior.DatoResultado_.MiDato Is Nothing Then
                            RC.CondicionAnterior.DatoResultado_.MiDato.ObjValor = RC.Resultado
                        End If

                        RC.CondicionAnterior.Save(Mensaje)
                    End If
                End If
            Else
                ' Without a parent the condition is a root, so it is removed from the cached root
                ' collection.
                If pCondiciones_.Contains(aIdCondicion) Then
                    pCondiciones_.Remove(aIdCondicion)
                End If
            End If


            Return True
        Catch ex As Exception
            Mensaje = ex.Message
            Me.TrataError(ex, "BorrarCondicon")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Depth-first search. It checks the keys of the current level first, then descends into each
    ''' condition's CondicionesSiguientes in collection order. It relies on each level being keyed
    ''' by condition ID.
    ''' </summary>
    Public Function BuscarCondicionXId(aIdCondicon As String, Optional ByVal Lista As Collection = Nothing) As cReglaCondicion
        If Lista Is Nothing Then Lista = Me.GetCondiciones(False)
        If Lista Is Nothing Then Return Nothing

        If Lista.Contains(aIdCondicon) Then Return Lista(aIdCondicon)

        For Each RC As cReglaCondicion In Lista
            Dim aRC As cReglaCondicion = Me.BuscarCondicionXId(aIdCondicon, RC.CondicionesSiguientes)
            If Not aRC Is Nothing Then Return aRC
        Next

        Return Nothing
    End Function


    ''' <summary>
    ''' Moves a condition one place among its siblings: up when aInc is negative, down when
    ''' positive. Only the sign matters. While scanning, it renumbers siblings 1..n in collection
    ''' order and swaps Orden with the neighbour. For example, with A, B, C and C moving up, A=1,
    ''' B=3 and C=2, so sorting gives A, C, B. Changes stay in memory.
    ''' </summary>
    Public Function ReordenarCondicion(ByVal aIdCondicion As String, aInc As Integer, ByRef Mensaje As String) As Boolean
        Try
            Dim RCEncontrado As cReglaCondicion = BuscarCondicionXId(aIdCondicion)
            If RCEncontrado Is Nothing Then Return True
            Dim Nivel As Collection = Nothing
            If Not RCEncontrado.CondicionAnterior Is Nothing Then
                Nivel = RCEncontrado.CondicionAnterior.CondicionesSiguientes
            Else
                Nivel = Me.GetCondiciones(False)
            End If
            ' Está en el primer lugar 
            If RCEncontrado.Orden = 1 And aInc < 0 Then Return True
            ' Está en ultimo Lugar
            If RCEncontrado.Orden = Nivel.Count And aInc > 0 Then Return True

            Dim Lista As New SortedList(Of cReglaCondicion, Integer)
            Dim RCAnterior As cReglaCondicion = Nothing
            ' VB Collection indexes are 1-based.
            For si As Integer = 1 To Nivel.Count
                Dim RCEval As cReglaCondicion = Nivel(si)
                RCEval.Orden = si
                If RCEval Is RCEncontrado Then
                    If aInc < 0 And Not RCAnterior Is Nothing Then
                        RCAnterior.Orden = si
                        RCEval.Orden = si - 1
                        Exit For
                    ElseIf aInc > 0 And si < Nivel.Count Then
                        Dim RCSiguiente As cReglaCondicion = Nivel(si + 1)
                        RCSiguiente.Orden = si
                        RCEval.Orden = si + 1
                        Exit For
                    End If
                End If
                RCAnterior = RCEval
            Next
            ' Only this level is sorted again. Children keep their order.
            ReordenarCondicionesXPropiedadOrden(Nivel, False)
            Return True
        Catch ex As Exception
            TrataError(ex, "ReordenarCondicion")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Insertion sort by Orden into an ArrayList, then the collection is rebuilt keyed by ID and
    ''' renumbered 1..n. A new item goes before the first one whose Orden is equal or greater, so
    ''' items with equal Orden end up in reverse of their collection order. For example, two items
    ''' both at 10 swap places. With the recursive flag, each child level is sorted as well.
    ''' </summary>
    Public Sub ReordenarCondicionesXPropiedadOrden(Lista As Collection, ByVal ORdenarRecursivamentecondicionesHijas As Boolean)
        Dim aListaAsArray As New ArrayList
        For Each aReglaCondicion As cReglaCondicion In Lista
            If ORdenarRecursivamentecondicionesHijas Then
                If Not aReglaCondicion.CondicionesSiguientes Is Nothing Then
                    For Each aReglaCondicionHija As cReglaCondicion In aReglaCondicion.CondicionesSiguientes
                        ReordenarCondicionesXPropiedadOrden(aReglaCondicion.CondicionesSiguientes, True)
                    Next
                End If
            End If

            Dim Pos As Integer = 0
            Dim Añadido As Boolean = False
            For Each aOtroReglaCondicion As cReglaCondicion In aListaAsArray
                If aReglaCondicion.Orden <= aOtroReglaCondicion.Orden Then
                    aListaAsArray.Insert(Pos, aReglaCondicion)
                    Añadido = True
                    Exit For
                Else
                    Pos += 1
                End If
            Next
            If Not Añadido Then aListaAsArray.Add(aReglaCondicion)
        Next

        ' Clear and re-add keep each condition's ID as its key, so lookups by ID still work
        ' afterwards.
        Lista.Clear()
        For Pos As Integer = 0 To aListaAsArray.Count - 1
            Dim aReglaCondicion As cReglaCondicion = aListaAsArray(Pos)
            aReglaCondicion.Orden = Pos + 1
            Lista.Add(aReglaCondicion, aReglaCondicion.ID)
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Inserts when Id is empty, otherwise updates, then saves every root condition. And evaluates
    ''' both sides, so each condition's Save still runs after an earlier failure, and any failure
    ''' makes the result False. Exceptions are logged and give False.
    ''' </summary>
    Public Function Save(ByRef MensajeError As String) As Boolean
        Try
            Save = False
            Dim IsNew As Boolean = cUtilCadena.IsNull(Id)

            If IsNew Then
                ' With versioning disabled, the insert activates the version at once. With
                ' versioning enabled, it starts with no start date and stays Editable.
                Save = pInsert(MensajeError, Not MiCom.Habilitado("CONFIG_PROCESO_MOTOR_DE_REGLAS_VERSIONADO"))
            Else
                Save = pUpdate(MensajeError)
            End If
            ' Ahora TODAS las Condiciones
            For Each RC As cReglaCondicion In GetCondiciones(False)
                Save = Save And RC.Save(MensajeError)
            Next

            Return Save

        Catch ex As Exception
            TrataError(ex.Message, "Save")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts the version row. FECHAINI (when Activar is set) and FECHACREACION come from the
    ''' database function FORMATOFECHAHORA_ACTUAL, and FECHAFIN starts as NULL. The generated ID is
    ''' then read back into Id. MiRegla.ID must convert with CInt.
    ''' </summary>
    Protected Function pInsert(ByRef MensajeError As String, Activar As Boolean) As Boolean
        Try
            Dim Q As cQueryGen = NewQueryGen
            Q.TipoOperacion = cQueryGen.eTipoOperacion.Insert
            Q.Table = "REGLA_VERSION"
            Q.Values.Add(New cQueryGen.cParam2Insert("PIDR", CInt(Me.MiRegla.ID), cQueryGen.eTipoDato.Numerico, "IDREGLA"))
            Q.Values.Add(New cQueryGen.cParam2Insert("PNBV", Me.NombreVersion, cQueryGen.eTipoDato.Texto, "NOMBRE"))
            If Activar Then
                Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FECHAINI"))
            Else
                Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "FECHAINI"))
            End If

            Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "FECHAFIN"))
            Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FECHACREACION"))

            Q.DbgTipo = CDebugItem.eTipoCodigo.Normal
            Q.DbgInfo = DbgInfo("pInsert")

            ' Id must be set before the row is read back below.
            Me.Id = Q.Build_And_Execute_Insert_And_GetId("ID")
            ' The start date the insert stored is kept, so a later save of this version keeps it.
            Me.FechaIniVersion = New cALVAVEXFecha(BaseDatos.Select_AllColumnsXId("REGLA_VERSION", -1, "ID", CInt(Me.Id), cQueryGen.eTipoDato.Numerico, -1, CDebugItem.eTipoCodigo.Normal, DbgInfo("pInsert")).Campo("FechaIni"), "dd/MM/yyyy", Nothing)
            Return True
        Catch ex As Exception
            TrataError(ex, "pInsert")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes IDREGLA, NOMBRE and both dates. Each date is sent as 12-digit text, year down to
    ''' minute (yyyyMMddHHmm, so seconds are dropped), or as NULL when missing or empty.
    ''' FECHACREACION is not touched. The row is matched by a numeric parameter built from Id.
    ''' </summary>
    Protected Function pUpdate(ByRef MensajeError As String) As Boolean
        Try
            Dim Q As cQueryGen = NewQueryGen
            Q.TipoOperacion = cQueryGen.eTipoOperacion.Update
            Q.Table = "REGLA_VERSION"
            Q.Values.Add(New cQueryGen.cParam2Insert("PIDR", CInt(Me.MiRegla.ID), cQueryGen.eTipoDato.Numerico, "IDREGLA"))
            Q.Values.Add(New cQueryGen.cParam2Insert("PNBV", Me.NombreVersion, cQueryGen.eTipoDato.Texto, "NOMBRE"))
            If Me.FechaIniVersion Is Nothing OrElse Me.FechaIniVersion.IsNothing Then
                Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "FECHAINI"))
            Else
                Q.Values.Add(New cQueryGen.cParam2Insert("PFI", Me.FechaIniVersion.ToString("yyyyMMddHHmm"), cQueryGen.eTipoDato.Texto, "FECHAINI"))
            End If
            If Me.FechaFinVersion Is Nothing OrElse Me.FechaFinVersion.IsNothing Then
                Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "FECHAFIN"))
            Else
                Q.Values.Add(New cQueryGen.cParam2Insert("PFF", Me.FechaFinVersion.ToString("yyyyMMddHHmm"), cQueryGen.eTipoDato.Texto, "FECHAFIN"))
            End If

            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.EQ, Q.AddParam(New cQueryGen.cParam("PIDRV", CInt(Me.Id), cQueryGen.eTipoDato.Numerico))))

            Q.DbgTipo = CDebugItem.eTipoCodigo.Normal
            Q.DbgInfo = DbgInfo("pUpdate")
            Q.Build_And_Execute_Update()

            Return True
        Catch ex As Exception
            TrataError(ex, "pInsert")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes this version's conditions first and then the version row, sent together as one query
    ''' set. An unsaved version (empty Id) counts as success. The in-memory condition cache is left
    ''' as it was.
    ''' </summary>
    Public Function Delete(ByRef MensajeError As String) As Boolean
        Try
            If cUtilCadena.IsNull(Id) Then Return True
            Dim q As cQueryGen = NewQueryGen
            q.TipoOperacion = cQueryGen.eTipoOperacion.Delete
            q.Table = "REGLA_CONDICION"
            q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("IDREGLAVERSION=" & Me.Id))

            Dim q2 As cQueryGen = NewQueryGen
            q2.TipoOperacion = cQueryGen.eTipoOperacion.Delete
            q2.Table = "REGLA_VERSION"
            q2.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("ID=" & Me.Id))

            Dim QS As New cQuerySet
            QS.Add(q)
            QS.Add(q2)
            QS.Build_And_Execute(BaseDatos)


            Return True
        Catch ex As Exception
            TrataError(ex, "Delete")
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Appends each failing root condition's message to Mensaje on a new line. The result is True
    ''' only when Mensaje ends up empty. A non-empty Mensaje passed in therefore gives False, and so
    ''' does a failure with an empty message, because the line break alone makes Mensaje non-empty.
    ''' </summary>
    Public Function Validar(ByRef Mensaje As String) As Boolean
        Try
            For Each RC As cReglaCondicion In GetCondiciones(False)
                Dim msgAux As String = String.Empty
                If Not RC.Validar(msgAux) Then
                    Mensaje = Mensaje & vbCrLf & msgAux
                End If
            Next

            Return cUtilCadena.IsNull(Mensaje)
        Catch ex As Exception
            TrataError(ex, "Validar")
            Return False
        End Try
    End Function


#Region " EvaluarRegla "


    ''' <summary>
    ''' Convenience overload that passes the process's AgendaId and the response's Id.
    ''' </summary>
    Public Sub EvaluarYAplicarRegla(Proceso As cProceso, ByVal Respuesta As cCatalogProcesoRespuesta, RGEjec As cGrupoReglaEjecucionBasica)
        EvaluarYAplicarRegla(Proceso.AgendaId, Respuesta.Id, RGEjec)
    End Sub
    ''' <summary>
    ''' Data sources of type RegistroMultipleXPadreId are evaluated once per child record found for
    ''' the process. Every other type is evaluated once, on the record whose id is the process id.
    ''' </summary>
    Public Sub EvaluarYAplicarRegla(ByVal aIdProceso As String, aIDRespuesta As String, RGEjec As cGrupoReglaEjecucionBasica)
        If Me.MiRegla.OrigenDeDatos.Tipo = cReglaOrigenDatos.eTipo.RegistroMultipleXPadreId Then
            pEvaluarYAplicarReglaConPadreId(aIdProceso, aIDRespuesta, RGEjec)
        Else
            pEvaluarYAplicarRegla(aIdProceso, aIDRespuesta, RGEjec)
        End If

    End Sub
    Protected Sub pEvaluarYAplicarRegla(Proceso As cProceso, ByVal Respuesta As cCatalogProcesoRespuesta, RGEjec As cGrupoReglaEjecucionBasica)
        pEvaluarYAplicarRegla(Proceso.Agenda.IdAgenda, Respuesta.Id, RGEjec)
    End Sub
    ''' <summary>
    ''' Loads the data source for the process id; a failed load is recorded on RGEjec and nothing
    ''' more happens. The result and dictamen targets are resolved by name and are Nothing when no
    ''' name is set. Conditions are then reloaded from the database and tried in root order. Only
    ''' the first one that evaluates true is applied. If none matches, nothing is written.
    ''' Exceptions are logged, not rethrown.
    ''' </summary>
    Protected Sub pEvaluarYAplicarRegla(ByVal aIdProceso As String, aIdRespuesta As String, RGEjec As cGrupoReglaEjecucionBasica)
        Try
            If Not Me.MiRegla.OrigenDeDatos.ActualizarOrigenDeDatosXId(aIdProceso) Then
                RGEjec.AddError("¬Se haproducido un error al cargar los datos para evaluar la regla", Me.MiRegla.OrigenDeDatosNB & " [" & aIdProceso & "]")
                Return
            End If

            Dim rResultado As cDatoProceso = Nothing
            If Not String.IsNullOrEmpty(MiRegla.ObjetoResultadoNB) Then
                ' The named entry in Listadatos is cast to cReglaDato, and its MiDato is the value
                ' that gets written back.
                rResultado = CType(Me.MiRegla.OrigenDeDatos.Listadatos(Me.MiRegla.ObjetoResultadoNB), cReglaDato).MiDato
            End If

            Dim rDictamen As cDatoProceso = Nothing
            If Not String.IsNullOrEmpty(MiRegla.ObjetoDictamenNB) Then
                rDictamen = CType(Me.MiRegla.OrigenDeDatos.Listadatos(Me.MiRegla.ObjetoDictamenNB), cReglaDato).MiDato
            End If

            ' One execution record is created per evaluation and passed to every condition tried.
            Dim RE As cReglaEjecucion = RGEjec.CrearReglaDeEjecucion(aIdProceso)
            ' The forced refresh means every evaluation reads the conditions currently stored,
            ' ignoring unsaved edits held in memory.
            For Each aReglaCondicion As cReglaCondicion In Me.GetCondiciones(True)
                If aReglaCondicion.EvaluarCondicion(Me.MiRegla.OrigenDeDatos.Listadatos, rResultado, rDictamen, RE) Then
                    Select Case MiRegla.TipoRegla
                        Case cRegla.eTipoRegla.Asignacion
                            If AplicarReglaDeAsignacion(aIdProceso, rResultado, rDictamen, RE) Then
                            Else
                                Return
                            End If
                        Case cRegla.eTipoRegla.Incremental
                            If AplicarReglaIncremental(aIdProceso, rResultado, rDictamen, RE) Then
                            Else
                                Return
                            End If
                    End Select
                    ' Stops after the first matching condition, whether or not it was applied.
                    Exit For
                End If

            Next
        Catch ex As Exception
            Me.TrataError(ex, "pEvaluarYAplicarRegla:" & Me.MiRegla.Nombre & "[" & Me.MiRegla.ID & "]:" & Me.NombreVersion & "[" & Me.Id & "]")

        End Try
    End Sub

    Protected Sub pEvaluarYAplicarReglaConPadreId(Proceso As cProceso, ByVal Respuesta As cCatalogProcesoRespuesta, RGEjec As cGrupoReglaEjecucionBasica)
        pEvaluarYAplicarReglaConPadreId(Proceso.Agenda.IdAgenda, Respuesta.Id, RGEjec)
    End Sub
    ''' <summary>
    ''' For each child record id of the process, reloads the data source, resolves the result and
    ''' dictamen targets, and applies the first matching root condition to that record. A record
    ''' that fails to load is logged and skipped. A failed apply ends the condition loop for that
    ''' record only, and the next record is still processed.
    ''' </summary>
    Protected Sub pEvaluarYAplicarReglaConPadreId(ByVal aIProceso As String, aIdRespuesta As String, RGEjec As cGrupoReglaEjecucionBasica)
        Try
            Dim ListaDeIds As List(Of String) = Me.MiRegla.OrigenDeDatos.ObtenerIdsPorPadreId(aIProceso)
            For Each aIdDeRegistro As String In ListaDeIds
                ' Created before the load, so each record gets an execution record even when its
                ' data cannot be loaded.
                Dim RE As cReglaEjecucion = RGEjec.CrearReglaDeEjecucion(aIProceso)

                If Not Me.MiRegla.OrigenDeDatos.ActualizarOrigenDeDatosXId(aIdDeRegistro) Then
                    RGEjec.AddError("¬Se haproducido un error al cargar los datos para evaluar la regla", Me.MiRegla.OrigenDeDatosNB & " [" & aIProceso & "]")
                    Continue For
                End If

                Dim rResultado As cDatoProceso = Nothing
                If Not String.IsNullOrEmpty(MiRegla.ObjetoResultadoNB) Then
                    rResultado = CType(Me.MiRegla.OrigenDeDatos.Listadatos(Me.MiRegla.ObjetoResultadoNB), cReglaDato).MiDato
                End If

                Dim rDictamen As cDatoProceso = Nothing
                If Not String.IsNullOrEmpty(MiRegla.ObjetoDictamenNB) Then
                    rDictamen = CType(Me.MiRegla.OrigenDeDatos.Listadatos(Me.MiRegla.ObjetoDictamenNB), cReglaDato).MiDato
                End If

                For Each aReglaCondicion As cReglaCondicion In Me.GetCondiciones(True)
                    If aReglaCondicion.EvaluarCondicion(Me.MiRegla.OrigenDeDatos.Listadatos, rResultado, rDictamen, RE) Then
                        Select Case MiRegla.TipoRegla
                            Case cRegla.eTipoRegla.Asignacion
                                ' The update targets the child record's id, not the process id.
                                If AplicarReglaDeAsignacion(aIdDeRegistro, rResultado, rDictamen, RE) Then
                                Else
                                    Exit For
                                End If
                            Case cRegla.eTipoRegla.Incremental
                                If AplicarReglaIncremental(aIdDeRegistro, rResultado, rDictamen, RE) Then
                                Else
                                    Exit For
                                End If
                        End Select
                        Exit For
                    End If
                Next
            Next

        Catch ex As Exception
            Me.TrataError(ex, "pEvaluarYAplicarReglaConPadreId:" & Me.MiRegla.Nombre & "[" & Me.MiRegla.ID & "]:" & Me.NombreVersion & "[" & Me.Id & "]")
        End Try

    End Sub

#Region "Actualizaciones Regla de Asignación"
    ''' <summary>
    ''' Builds an UPDATE on the form's data table that sets the result column from Resultado, for
    ''' the row whose id column equals aId. When ResultadoDictamen is given, a second UPDATE sets
    ''' the dictamen column. Both run as one query set. A Nothing Resultado throws, which is logged
    ''' and returns False.
    ''' </summary>
    Public Function AplicarReglaDeAsignacion(aId As String, _
                         Resultado As cDatoProceso, _
                         ResultadoDictamen As cDatoProceso, REjec As cReglaEjecucion _
                 ) As Boolean
        Try
            Dim aFormulario As cCatalogFormulario = Me.MiRegla.OrigenDeDatos.Formulario
            Dim qs As New cQuerySet
            Dim q As cQueryGen = Me.NewQueryGen
            q.TipoOperacion = cQueryGen.eTipoOperacion.Update
            q.Table = aFormulario.TablaDatos
            q.Values.Add(Resultado.SQlQueryParam2Insert(Resultado.fColumnName))
            Dim P As cQueryGen.cParam = Nothing
            ' IsNumeric also accepts text such as "12.0", which CInt turns into 12. Other ids are
            ' compared as text.
            If IsNumeric(aId) Then
                P = q.AddParam(New cQueryGen.cParam("PID", CInt(aId), cQueryGen.eTipoDato.Numerico))
            Else
                P = q.AddParam(New cQueryGen.cParam("PID", aId, cQueryGen.eTipoDato.Texto))
            End If
            q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(aFormulario.NbCampoID, cQueryGen.eTipoCond.EQ, P))
            qs.Add(q)
            If ResultadoDictamen Is Nothing Then
            Else
                Dim q2 As cQueryGen = NewQueryGen
                q2.TipoOperacion = cQueryGen.eTipoOperacion.Update
                q2.Table = aFormulario.TablaDatos
                q2.Values.Add(ResultadoDictamen.SQlQueryParam2Insert(ResultadoDictamen.fColumnName))
                q2.WhereCondition.Condiciones.Add(New cQueryGen.cCond(aFormulario.NbCampoID, cQueryGen.eTipoCond.EQ, P))
                ' The same parameter object was registered on q through AddParam. It is added to
                ' q2 as well so the second statement carries its own PID.
                q2.Parameters.Add(P)
                qs.Add(q2)
            End If
            qs.DbgInfo = DbgInfo("AplicarReglaDeAsignacion")
            qs.DbgTipo = CDebugItem.eTipoCodigo.Normal
            qs.Build_And_Execute(Me.BaseDatos)

            Return True
        Catch ex As Exception
            Me.TrataError(ex, "AplicarReglaDeAsignacion:" & Me.MiRegla.Nombre & "[" & Me.MiRegla.ID & "]:" & Me.NombreVersion & "[" & Me.Id & "]")
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Same shape as AplicarReglaDeAsignacion. The difference is that the result column's new value
    ''' is the expression from SQlQueryParam2ReglaIncremental, built around the result's parameter.
    ''' That parameter is registered on q so the expression can reference it. The dictamen, when
    ''' present, is still assigned directly.
    ''' </summary>
    Public Function AplicarReglaIncremental(aId As String, _
                         Resultado As cDatoProceso, _
                         ResultadoDictamen As cDatoProceso, REjec As cReglaEjecucion _
             ) As Boolean
        Try

            Dim aFormulario As cCatalogFormulario = Me.MiRegla.OrigenDeDatos.Formulario
            Dim qs As New cQuerySet
            Dim q As cQueryGen = Me.NewQueryGen
            q.TipoOperacion = cQueryGen.eTipoOperacion.Update
            q.Table = aFormulario.TablaDatos
            Dim P As cQueryGen.cParam = Resultado.SQlQueryParam2Insert(Resultado.fColumnName)
            q.Parameters.Add(P)
            ' The value added to the UPDATE is the expression from SQlQueryParam2ReglaIncremental,
            ' not the raw parameter P.
            q.Values.Add(Resultado.SQlQueryParam2ReglaIncremental(P, Resultado.fColumnName))
            Dim P2 As cQueryGen.cParam = Nothing
            If IsNumeric(aId) Then
                P2 = q.AddParam(New cQueryGen.cParam("PID", CInt(aId), cQueryGen.eTipoDato.Numerico))
            Else
                P2 = q.AddParam(New cQueryGen.cParam("PID", aId, cQueryGen.eTipoDato.Texto))
            End If
            q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(aFormulario.NbCampoID, cQueryGen.eTipoCond.EQ, P2))
            qs.Add(q)
            If ResultadoDictamen Is Nothing Then
            Else
                Dim q2 As cQueryGen = NewQueryGen
                q2.TipoOperacion = cQueryGen.eTipoOperacion.Update
                q2.Table = aFormulario.TablaDatos
                q2.Values.Add(ResultadoDictamen.SQlQueryParam2Insert(ResultadoDictamen.fColumnName))
                q2.WhereCondition.Condiciones.Add(New cQueryGen.cCond(aFormulario.NbCampoID, cQueryGen.eTipoCond.EQ, P2))
                q2.Parameters.Add(P2)
                qs.Add(q2)
            End If
            qs.DbgInfo = DbgInfo("AplicarReglaIncremental")
            qs.DbgTipo = CDebugItem.eTipoCodigo.Normal
            qs.Build_And_Execute(Me.BaseDatos)

            Return True
        Catch ex As Exception
            Me.TrataError(ex, "AplicarReglaIncremental:" & Me.MiRegla.Nombre & "[" & Me.MiRegla.ID & "]:" & Me.NombreVersion & "[" & Me.Id & "]")
            Return False
        End Try

    End Function
#End Region

#End Region

End Class
