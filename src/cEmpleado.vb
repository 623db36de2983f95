' Represents one employee, built from a row of the VIEW_MASTER view and extended with data that is
' looked up only when first needed. LoadXContrato and LoadXDNI build a query and hand the
' resulting row to LoadXRow, which fills the fields and reloads the user preferences. Position,
' area, culture, time zone, dictionary, delegates and dependent employees are held in protected
' cache fields. Each one is filled the first time its property is read, and some of these
' properties rebuild the cache when ForzarRefresco is passed. The shared functions run searches
' and single-value lookups; the employee collections they return go through pEmpleadosAux and are
' keyed by contract id.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Security
Imports VB = Microsoft.VisualBasic
Imports _Comunes
Imports _PWResources.ResourceAccess
Imports _Comunes.cUtilCadena

''' <summary>
''' Serializable employee that adds the master-row fields to cEmpleadoBase. The cache fields below
''' start as Nothing, or as the "?" marker for the dictionary, so that each matching property can
''' tell whether it still has to query the database.
''' </summary>
<Serializable()> _
Public Class cEmpleado
    Inherits cEmpleadoBase

    ' Campos de EMPLEADOS_MASTER
    Public Tarjeta As String = String.Empty
    ''' <summary>
    ''' Filled from the "alias" column, with DNI passed to CampoSiExiste as the default, so a row
    ''' without that column gives an alias equal to the DNI.
    ''' </summary>
    Public NbAlias As String = String.Empty
    ''' <summary>
    ''' LoadXRow replaces this object with a new cALVAVEXFecha built from the fEntrada column; it
    ''' does not update the initial instance in place.
    ''' </summary>
    Public FEntrada As New cALVAVEXFecha
    ''' <summary>
    ''' AreaEmpleado looks this value up as a key in the organigram's TodasLasAreas, so it must
    ''' match the Id values used there.
    ''' </summary>
    Public IDArea As String = String.Empty

    ''' <summary>
    ''' Cache for AreaEmpleado. It stays Nothing while the area is not found, so the organigram
    ''' lookup runs again on every access until it succeeds.
    ''' </summary>
    Protected pArea As cArea = Nothing
    Public IdEmpresa As String = String.Empty
    Public NBEmpresa As String = String.Empty
    ''' <summary>
    ''' Comes from the "Puesto" column in LoadXRow. When it is empty, Puesto returns Nothing without
    ''' querying.
    ''' </summary>
    Public IdPuesto As String = String.Empty
    ''' <summary>
    ''' Cache for Puesto; it is reset to Nothing when LoadXId fails.
    ''' </summary>
    Protected pPuesto As cPuesto = Nothing
    ''' <summary>
    ''' LoadXRow passes True as the default when the "Habilitado" column is absent, so a loaded
    ''' employee without the column is enabled despite this False initializer.
    ''' </summary>
    Public Habilitado As Boolean = False


    ''' <summary>
    ''' Full dependency tree cache for EmpleadosDependientes with SoloInmediatos False. It is only
    ''' assigned when at least one dependent area exists.
    ''' </summary>
    Protected pEmpleadosDependientesTodos As VB.Collection = Nothing
    ''' <summary>
    ''' Cache for EmpleadosDependientes with SoloInmediatos True. Like the full cache, it is only
    ''' set when the area list is non-empty.
    ''' </summary>
    Protected pEmpleadosDependientesSoloInmediatos As VB.Collection = Nothing
    ''' <summary>
    ''' Employees who named this contract as their delegate; EmpleadosDelegados fills it and
    ''' rebuilds it on ForzarRefresco.
    ''' </summary>
    Protected pEmpleadosDelegados As VB.Collection = Nothing
    ''' <summary>
    ''' Cache for GruposContrato, filled through cGrupoContrato.GruposXContrato.
    ''' </summary>
    Protected pGruposContrato As VB.Collection = Nothing
    Protected pListaEmpleadosDependientes As String = Nothing

    Public Idioma As String = String.Empty
    Protected pCulturaPais As String = String.Empty
    ''' <summary>
    ''' Built by LoadCultura or pEstablecerCulturaXDefecto from Idioma plus the country code;
    ''' CultureInfo triggers LoadCultura while it is Nothing.
    ''' </summary>
    Protected pCultureInfo As System.Globalization.CultureInfo = Nothing
    ''' <summary>
    ''' "?" means not loaded yet. LoadDiccionarios overwrites it with an empty string before it
    ''' queries, so a failed load returns an empty dictionary afterwards and is not retried.
    ''' </summary>
    Protected pDiccionarioAdicional As String = "?"
    ''' <summary>
    ''' Filled by LoadTimeZone with the user's zone or with MiCom.TimeZoneXDefecto.
    ''' </summary>
    Protected pTimeZone As cTimeZoneInfo = Nothing
    Protected pCultureDesc As String = String.Empty

    ''' <summary>
    ''' A new instance is created and loaded on every LoadXRow, so reloading an employee discards
    ''' any unsaved preference changes held here.
    ''' </summary>
    Public PreferenciasDeUsuario As cPreferenciasDeUsuario = Nothing


    ''' <summary>
    ''' Only hands the shared cComunArea to the base class; no data is loaded until one of the Load
    ''' methods runs.
    ''' </summary>
    Public Sub New(ByRef acom As cComunArea)
        MyBase.New(acom)
    End Sub

    ''' <summary>
    ''' Returns the cached position unless ForzarRefresco is set. A missing IdPuesto or a failed
    ''' LoadXId leaves Nothing in the cache, which makes the next ordinary access try again.
    ''' </summary>
    Public Overridable ReadOnly Property Puesto(Optional ByVal ForzarRefresco As Boolean = False) As cPuesto
        Get
            If ForzarRefresco Or pPuesto Is Nothing Then
                If IdPuesto = "" Or IdPuesto Is Nothing Then
                    pPuesto = Nothing
                Else
                    ' A new cPuesto is created on each refresh rather than reloading the old one,
                    ' so earlier callers keep the instance they already hold.
                    pPuesto = New cPuesto(BaseDatos)
                    If Not pPuesto.LoadXId(IdPuesto) Then pPuesto = Nothing
                End If
            End If
            Puesto = pPuesto
        End Get
    End Property

    ''' <summary>
    ''' Loads the employee whose CONTRATO equals aIdContrato and returns LoadXRow's result. Any
    ''' exception, including a non-numeric id rejected by CInt, returns False without calling
    ''' TrataError.
    ''' </summary>
    Public Overridable Function LoadXContrato(ByVal aIdContrato As String) As Boolean
        Try
            Dim oQGen As cQueryGen = BaseDatos.NewQueryGenerator
            oQGen.Table = "VIEW_MASTER"
            ' IDIOMA comes from USUARIO and is listed before the view's own columns; LoadXRow
            ' reads it by name into Idioma.
            oQGen.Columnas.Add(New cQueryGen.cExpCol("IDIOMA", Nothing, "USUARIO"))
            oQGen.Columnas.Add(New cQueryGen.cExpCol("*", Nothing, "VIEW_MASTER"))
            ' Left join, so an employee with no USUARIO row is still found; only the USUARIO
            ' columns are then missing values.
            Dim Join As New cQueryGen.cJoin(Nothing, "USUARIO", cQueryGen.eTipoJoin.LeftJoin)
            Join.OnCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("DNI", Nothing, Join.Table), cQueryGen.eTipoCond.EqualTo, New cQueryGen.cExpCol("DNI", Nothing, oQGen.Table)))
            oQGen.Joins.Add(Join)
            ' CInt throws for text that is not numeric or that is outside the Integer range; the
            ' Catch below turns this into False.
            Dim pCont As New cQueryGen.cParam("PC", CInt(aIdContrato), cQueryGen.eTipoDato.entero)
            oQGen.Parameters.Add(pCont)
            oQGen.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("CONTRATO", Nothing, oQGen.Table), cQueryGen.eTipoCond.EqualTo, New cQueryGen.cExpParameter(pCont)))
            oQGen.DbgTipo = CDebugItem.eTipoCodigo.SoloValoresAUsuarioConFlag
            oQGen.DbgInfo = DbgInfo("LoadXContrato", IDContrato)
            Dim Sel As cSelect_ = oQGen.Build_And_Execute_Select
            Return Me.LoadXRow(Sel)
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Same load as LoadXContrato but by DNI, using the alias form of the query builder. Unlike
    ''' LoadXContrato, its failures are reported through TrataError.
    ''' </summary>
    Public Overridable Function LoadXDNI(ByVal aDNI As String) As Boolean
        Try
            Dim oQGen As cQueryGen = BaseDatos.NewQueryGenerator
            oQGen.Table = "VIEW_MASTER"
            oQGen.AliasAs = "VM"
            oQGen.Columnas = cQueryGen._Str2ListOfColumns("U.IDIOMA, VM.*")

            Dim Join As New cQueryGen.cJoin("U", "USUARIO", cQueryGen.eTipoJoin.LeftJoin)
            Join.OnCondition = New cQueryGen.cBooleanExp(New cQueryGen.cCond(New cQueryGen.cExpCol("U.DNI"), cQueryGen.eTipoCond.EqualTo, New cQueryGen.cExpCol("VM.DNI")))
            oQGen.Joins.Add(Join)

            ' AddParam registers the PDNI parameter and returns the expression used as the right
            ' side of the equality.
            oQGen.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("VM.DNI"), cQueryGen.eTipoCond.EqualTo, oQGen.AddParam("PDNI", CInt(aDNI), cQueryGen.eTipoDato.entero)))
            ' A DNI can match several contract rows; ordering by FBAJA decides which row LoadXRow
            ' reads first.
            oQGen.OrderBy = cQueryGen._Str2ListOfColumns("VM.FBAJA")
            oQGen.DbgTipo = CDebugItem.eTipoCodigo.SoloValoresAUsuarioConFlag
            oQGen.DbgInfo = DbgInfo("LoadXDNI", aDNI)
            Dim sel As cSelect_ = oQGen.Build_And_Execute_Select
            Return LoadXRow(sel)
        Catch ex As Exception
            TrataError(ex.Message, "LoadXDNI")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills the base fields first and then this class's columns from the current row of sel, and
    ''' does not move the cursor. Callers that loop over a select must call MoveNext themselves.
    ''' </summary>
    Public Overrides Function LoadXRow(ByRef sel As _Comunes.cSelect_) As Boolean
        Try
            ' If the base load fails, none of the fields below are touched.
            If Not MyBase.LoadXRow(sel) Then Return False
            ' Tarjeta, fEntrada, IDArea and NBArea are read with Campo, so a row without any of
            ' them throws and the Catch returns False.
            Tarjeta = sel.Campo("Tarjeta").ToString
            FEntrada = New cALVAVEXFecha(sel.Campo("fEntrada"))
            IDArea = sel.Campo("IDArea").ToString
            NbArea = sel.Campo("NBArea").ToString
            ' Optional columns go through CampoSiExiste with a default, so rows from queries that
            ' do not join USUARIO, such as PAuXEmpleadosDependientesSQL, still load.
            IdEmpresa = sel.CampoSiExiste("IdEmpresa", String.Empty).ToString
            NBEmpresa = sel.CampoSiExiste("NBEmpresa", String.Empty).ToString
            IdPuesto = sel.CampoSiExiste("Puesto", String.Empty).ToString
            NbPuesto = sel.CampoSiExiste("NBPUESTO", String.Empty).ToString
            Habilitado = sel.CampoBoolSiExiste("Habilitado", True)
            NbAlias = sel.CampoSiExiste("alias", DNI).ToString
            ' Lower-cased and trimmed because LoadCultura and pEstablecerCulturaXDefecto join it
            ' with "-" and the upper-case country code to form a culture name.
            Idioma = sel.CampoSiExiste("idioma", String.Empty).ToString.ToLower.Trim
            ' Every loaded employee, including each one added to a dependent or search collection,
            ' loads its own preferences here. That adds work per row.
            PreferenciasDeUsuario = New cPreferenciasDeUsuario(Me)
            PreferenciasDeUsuario.Cargar_Preferencias_de_usuario()
            ' Overrides the stored PREF_MENUFACIL_INICIO preference with the row's
            ' MenuFacilMostrarAlInicio value, which is False when the column is absent.
            PreferenciasDeUsuario.Cambiar_Preferencia("PREF_MENUFACIL_INICIO", sel.CampoBoolSiExiste("MenuFacilMostrarAlInicio", False))
            Return True
        Catch ex As Exception
            TrataError(ex, "LoadXRow")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the culture on first use. Afterwards the cached instance is returned even if Idioma
    ''' changes, until LoadCultura is called again.
    ''' </summary>
    Public ReadOnly Property CultureInfo() As System.Globalization.CultureInfo
        Get
            If pCultureInfo Is Nothing Then LoadCultura()
            Return pCultureInfo
        End Get
    End Property
    ''' <summary>
    ''' Loads the zone on first use. If the default zone from MiCom is Nothing, every access repeats
    ''' LoadTimeZone.
    ''' </summary>
    Public ReadOnly Property TimeZone() As cTimeZoneInfo
        Get
            If pTimeZone Is Nothing Then LoadTimeZone()
            Return pTimeZone
        End Get
    End Property

    ''' <summary>
    ''' Reloads whenever IsNull reports the cached country code as unset, which also rebuilds
    ''' pCultureInfo.
    ''' </summary>
    Public ReadOnly Property CulturaPais() As String
        Get
            If IsNull(pCulturaPais) Then LoadCultura()
            Return pCulturaPais
        End Get
    End Property

    ''' <summary>
    ''' Compares against the "?" marker instead of Nothing because an empty dictionary is a valid
    ''' loaded value.
    ''' </summary>
    Public ReadOnly Property DiccionarioAdicional() As String
        Get
            If pDiccionarioAdicional = "?" Then LoadDiccionarios()
            Return pDiccionarioAdicional
        End Get
    End Property

    ''' <summary>
    ''' Returns False when the data model lacks USUARIO.CULTURA, when the query fails, or when the
    ''' user row is missing; each of these paths applies the default culture first. Returns True
    ''' both after a real load and when CONFIG_CULTURA is disabled.
    ''' </summary>
    Public Function LoadCultura() As Boolean
        Try
            If MiCom.Habilitado("CONFIG_CULTURA") Then
                ' The column is checked before querying so an older schema gets the default
                ' culture instead of a SQL error.
                If Not MiCom.DataModel.Existe("USUARIO", "CULTURA") Then
                    pEstablecerCulturaXDefecto()
                    Return False 'Modelo de datos desactualizado
                End If
                Dim Sel As cSelect_ = Nothing
                Try
                    Sel = BaseDatos.Select_ListOfColumnXId("USUARIO", -1, "CULTURA", "DNI", CInt(DNI), cQueryGen.eTipoDato.entero, -1, CDebugItem.eTipoCodigo.SoloValoresAUsuarioConFlag, DbgInfo("LoadCultura"))
                Catch ex As Exception
                    pEstablecerCulturaXDefecto()
                    TrataError(ex, "LoadCultura", True)
                    Return False
                End Try
                ' No USUARIO row for this DNI; the error is reported with the third TrataError
                ' argument set to True.
                If Sel.EOF Then
                    pEstablecerCulturaXDefecto()
                    TrataError("Error al Cargar los datos de Cultura del Usuario", "LoadCultura", True)
                    Return False
                End If
                pCulturaPais = Sel.Campo("CULTURA").ToString.ToUpper.Trim
                ' An empty country code is replaced by the default country; the culture is then
                ' rebuilt below with that code.
                If _Comunes.cUtilCadena.IsNull(pCulturaPais) Then pEstablecerCulturaXDefecto()
                Try
                    ' For example, Idioma "es" and CULTURA "mx" give "es-MX". With an empty Idioma
                    ' the name becomes "-MX", the constructor throws, and the default culture is
                    ' used.
                    pCultureInfo = New Globalization.CultureInfo(Idioma.ToLower.Trim & "-" & pCulturaPais.ToUpper.Trim)
                Catch ex As Exception
                    pEstablecerCulturaXDefecto()
                End Try
                Return True
            Else
                pEstablecerCulturaXDefecto()
                Return True 'No tiene leida esta parametrizacion
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function



    ''' <summary>
    ''' Loads the user's zone when CONFIG_TIMEZONE is enabled or AGENDA_FECHA_TIMEZONES is visible.
    ''' Unlike LoadCultura, it returns False when neither applies, after setting the default zone.
    ''' </summary>
    Public Function LoadTimeZone() As Boolean
        Try
            If MiCom.Habilitado("CONFIG_TIMEZONE") Or MiCom.EsVisible("AGENDA_FECHA_TIMEZONES") Then
                Dim sel As cSelect_ = Nothing
                ' Same schema guard as LoadCultura: without USUARIO.TIMEZONE the default zone is
                ' set and False is returned.
                If Not MiCom.DataModel.Existe("USUARIO", "TIMEZONE") Then
                    pEstablecerTimeZoneXDefecto()
                    Return False 'Modelo de datos desactualizado
                End If
                Dim IdTimeZone As String = String.Empty
                Dim DescTimeZone As String = String.Empty
                Try
                    Dim oQGen As cQueryGen = BaseDatos.NewQueryGenerator
                    oQGen.Table = "USUARIO"
                    oQGen.Columnas.Add(New cQueryGen.cExpCol("TIMEZONEID", Nothing, "CATALOGTIMEZONE"))
                    oQGen.Columnas.Add(New cQueryGen.cExpCol("NOMBRE", Nothing, "CATALOGTIMEZONE"))
                    oQGen.Columnas.Add(New cQueryGen.cExpCol("DESCRIPCION", Nothing, "CATALOGTIMEZONE"))
                    oQGen.Columnas.Add(New cQueryGen.cExpCol("ID", Nothing, "CATALOGTIMEZONE"))
                    ' Left join on USUARIO.TIMEZONE = CATALOGTIMEZONE.TIMEZONEID. A user whose
                    ' zone is not in the catalogue still returns a row, but with an empty
                    ' TIMEZONEID, which leads to the default zone below.
                    oQGen.Joins.Add(New cQueryGen.cJoin(String.Empty, "CATALOGTIMEZONE", cQueryGen.eTipoJoin.LeftJoin, New cQueryGen.cCond(New cQueryGen.cExpCol("TIMEZONE", String.Empty, "USUARIO"), cQueryGen.eTipoCond.EqualTo, New cQueryGen.cExpCol("TIMEZONEID", String.Empty, "CATALOGTIMEZONE"))))
                    ' CInt(DNI) throws for a non-numeric DNI; the inner Catch applies the default
                    ' zone and returns False.
                    oQGen.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("DNI", String.Empty, "USUARIO"), cQueryGen.eTipoCond.EqualTo, oQGen.AddParam("PDNI", CInt(DNI), cQueryGen.eTipoDato.entero)))
                    sel = oQGen.Build_And_Execute_Select
                Catch ex As Exception
                    pEstablecerTimeZoneXDefecto()
                    TrataError(ex, "LoadTimeZone", True)
                    Return False
                End Try
                If sel.EOF Then
                    pEstablecerTimeZoneXDefecto()
                    TrataError("Error falta usuario", "LoadTimeZone", True)
                    Return False
                End If
                'Si está vacio el campo timezone en BBDD, no busco en la DBTimeZone
                IdTimeZone = sel.Campo("TIMEZONEID").ToString.Trim
                ' The catalogue DESCRIPCION is copied onto the created zone so callers see the
                ' catalogue text.
                DescTimeZone = sel.Campo("DESCRIPCION").ToString.Trim
                ' An empty zone id is a valid choice meaning "use the default", so this path
                ' returns True rather than False.
                If _Comunes.cUtilCadena.IsNull(IdTimeZone) Then
                    pEstablecerTimeZoneXDefecto() 'Si esta vacio asigno UTC
                    Return True
                End If
                Try 'Si está relleno, es que ya está seleccionado, lo busco en la DBTimeZone
                    ' A creation error is caught, reported and replaced by the default zone, yet
                    ' the method still returns True.
                    pTimeZone = cTimeZoneInfo.Create(IdTimeZone)
                    pTimeZone.Descripcion = DescTimeZone
                Catch ex As Exception
                    pEstablecerTimeZoneXDefecto()
                    TrataError(ex, "LoadTimeZone", True)
                End Try

                ' Covers a Create call that returns Nothing without throwing.
                If pTimeZone Is Nothing Then pEstablecerTimeZoneXDefecto()
                Return True
            Else
                pEstablecerTimeZoneXDefecto() 'No tiene leida esta parametrizacion
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies MiCom.TimeZoneXDefecto into the cache; every fallback path in LoadTimeZone goes
    ''' through here.
    ''' </summary>
    Protected Function pEstablecerTimeZoneXDefecto() As Boolean
        pTimeZone = MiCom.TimeZoneXDefecto
    End Function

    ''' <summary>
    ''' Sets pDiccionarioAdicional from USUARIO.DICCIONARIO, upper-cased and trimmed. When the
    ''' column does not exist it returns True and leaves the value empty. The error paths return
    ''' False after the value has already been cleared to empty.
    ''' </summary>
    Public Function LoadDiccionarios() As Boolean
        Try
            pDiccionarioAdicional = String.Empty
            If MiCom.DataModel.Existe("USUARIO", "DICCIONARIO") Then
                Dim Sel As cSelect_ = Nothing
                Try
                    Sel = BaseDatos.Select_ListOfColumnXId("USUARIO", -1, "DICCIONARIO", "DNI", CInt(DNI), cQueryGen.eTipoDato.entero, -1, CDebugItem.eTipoCodigo.SoloValoresAUsuarioConFlag, DbgInfo("LoadDiccionarios"))
                Catch ex As Exception
                    TrataError(ex, "LoadDiccionarios", True)
                    Return False
                End Try
                If Sel.EOF Then
                    ' A missing user row is reported with the DNI in the message, and the
                    ' dictionary stays empty.
                    TrataError("Error al Cargar los diccionarios del Usuario DNI=" & DNI, "LoadDiccionarios", True)
                    Return False
                End If
                pDiccionarioAdicional = Sel.Campo("DICCIONARIO").ToString.ToUpper.Trim
                Return True
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resets the country code and culture, then takes the country from configuration when
    ''' CONFIG_CULTURA is enabled, otherwise "ES". The culture is built from Idioma; if that name is
    ''' rejected, the fixed "es-ES" culture is used, so pCultureInfo is never left Nothing here.
    ''' </summary>
    Protected Sub pEstablecerCulturaXDefecto()
        pCulturaPais = String.Empty
        pCultureInfo = Nothing
        ' The value passed to Get_ConfigValue2 is the key that is read. If configuration yields
        ' nothing, the next line supplies the country.
        If MiCom.Habilitado("CONFIG_CULTURA") Then pCulturaPais = MiCom.Get_ConfigValue2("ES")
        If _Comunes.cUtilCadena.IsNull(pCulturaPais) Then pCulturaPais = "ES"
        Try
            ' For example, with Idioma "" the name "-ES" is rejected and the Catch falls back to
            ' "es-ES".
            pCultureInfo = New Globalization.CultureInfo(Idioma.ToLower.Trim & "-" & pCulturaPais.ToUpper.Trim)
        Catch ex As Exception
            pCultureInfo = New Globalization.CultureInfo("es-ES")
        End Try
    End Sub








    ''' <summary>
    ''' Resolves IDArea against the organigram and caches the area once it is found. Contains is
    ''' checked first because Item on a missing key would throw.
    ''' </summary>
    Public Overridable ReadOnly Property AreaEmpleado() As cArea
        Get
            If pArea Is Nothing Then
                If MiCom.OrganigramaAreas(False).TodasLasAreas.Contains(Me.IDArea) Then pArea = MiCom.OrganigramaAreas(False).TodasLasAreas.Item(Me.IDArea)
            End If
            Return pArea
        End Get
    End Property


    ''' <summary>
    ''' Devuelve las áreas cuya responsabilidad recae sobre este empleado
    ''' </summary>
    Public Overridable ReadOnly Property AreasResponsable() As VB.Collection
        Get
            ' A new collection is built on every call, keyed by area Id; AreasDependientes relies
            ' on this because it adds to the result.
            Dim Avolver As New VB.Collection
            For Each Elemento As cArea In MiCom.OrganigramaAreas(False).TodasLasAreas
                ' The area's IdResponsable is compared as a string with this employee's contract
                ' id.
                If Elemento.IdResponsable = IDContrato Then Avolver.Add(Elemento, Elemento.Id)
            Next
            Return Avolver
        End Get
    End Property

    ''' <summary>
    ''' Devuelve las áreas cuyo CONTRATO es superior al delegado
    ''' </summary>
    Public Overridable ReadOnly Property AreasDependientes(Optional ByVal SoloInmediatas As Boolean = False) As VB.Collection
        Get
            ' Starts from the areas this employee is responsible for; the steps below add
            ' delegated areas and sub-areas to this same collection.
            Dim Avolver As VB.Collection = AreasResponsable

            ' Delegated areas from AREAAUTORIZADO are only added for the full set, not when
            ' SoloInmediatas is set.
            If Not SoloInmediatas Then
                'Obtengo las Áreas donde es Delegado
                Dim Sel As cSelect_ = _
                  BaseDatos.Select_ListOfColumnXId("AREAAUTORIZADO", -1, "AREA", _
                                            "CONTRATO", CInt(IDContrato), _
                                            cQueryGen.eTipoDato.entero, _
                                            -1, _
                                            CDebugItem.eTipoCodigo.SoloValoresAUsuarioConFlag, _
                                            DbgInfo("AreasDependientes"))
                ' Only the row the select is positioned on is read; the cursor is never advanced
                ' here.
                If Not Sel.EOF Then
                    Dim sAux As String = Sel.Campo("Area").ToString
                    ' The area must exist in the organigram, and Collection.Add would throw on a
                    ' repeated key, so both are checked before adding.
                    If MiCom.OrganigramaAreas(False).TodasLasAreas.Contains(sAux) And Not Avolver.Contains(sAux) Then
                        Dim ElElemento As cArea = MiCom.OrganigramaAreas(False).TodasLasAreas.Item(sAux)
                        Avolver.Add(ElElemento, ElElemento.Id)
                    End If
                End If
            End If

            'por aquí añado las áreas que dependen de AREAS responsables
            For Each Elemento As cArea In MiCom.OrganigramaAreas(False).TodasLasAreas
                ' Single pass over TodasLasAreas: an area is added when its superior is already
                ' collected at the moment it is visited. For example, with A collected and areas
                ' visited in the order B (under A) then C (under B), both are added; if C comes
                ' before B, C is not added.
                If Avolver.Contains(Elemento.IDAreaSuperior) Then
                    If SoloInmediatas Then
                        'Si lo que pide son las inmediatas, solo se lo damos si el Area NO tiene responsable
                        If Elemento.IdResponsable = "" Or Elemento.IdResponsable = "0" Or Elemento.IdResponsable Is Nothing Then
                            If Not Avolver.Contains(Elemento.Id) Then Avolver.Add(Elemento, Elemento.Id)
                        End If
                    Else
                        If Not Avolver.Contains(Elemento.Id) Then Avolver.Add(Elemento, Elemento.Id)
                    End If
                End If
            Next

            Return Avolver
        End Get
    End Property

    ''' <summary>
    ''' Returns the dependent contract ids as text. For example, contracts 12 and 34 give " 12  34 "
    ''' after the loop, and replacing the double space gives " 12,34 ". A single contract gives " 12
    ''' ", and no dependents give "".
    ''' </summary>
    Public Overridable ReadOnly Property Str_EmpleadosDependientes(Optional ByVal SoloInmediatos As Boolean = False) As String
        Get
            Dim sAvolver As String = String.Empty
            ' Uses the cached collections (ForzarRefresco False) and includes delegates.
            For Each ElEmp As cEmpleado In EmpleadosDependientes(SoloInmediatos, False, True)
                sAvolver = sAvolver & " " & ElEmp.IDContrato & " "
            Next
            sAvolver = sAvolver.Replace("  ", ",")
            Return sAvolver
        End Get
    End Property

    ''' <summary>
    ''' Devuelve los empleados a los cuales puede ver este empleado y que pueden depender de él y de otros
    ''' de forma indirecta.
    ''' </summary>
    Protected Overridable Function pAddEmpleadosDependientes_Recursiva(ByRef YaIncluidos As VB.Collection) As VB.Collection
        ' Walks this employee's dependent areas and adds every active employee in them to the
        ' shared YaIncluidos collection, then repeats from each newly added employee. The same
        ' collection is returned.
        Dim Lista As String = String.Empty
        For Each elArea As cArea In AreasDependientes(False)
            Lista = Lista & IIf(Lista = "", "", ",") & elArea.Id
        Next
        ' With no dependent areas, the walk stops here for this employee.
        If IsNull(Lista) Then Return YaIncluidos
        'Aux
        Dim Sel As cSelect_ = PAuXEmpleadosDependientesSQL(Lista)
        While (Not Sel.EOF)
            ' Only contracts not yet in YaIncluidos are loaded and expanded, so each contract is
            ' visited once and loops in the chart cannot recurse forever.
            If YaIncluidos.Contains(Sel.Campo("CONTRATO")) = False Then
                Dim Emp As New cEmpleado(MiCom)
                Emp.LoadXRow(Sel)
                YaIncluidos.Add(Emp, Emp.IDContrato)
                ' Recursion is on the new employee's own AreasDependientes; its return value is
                ' ignored because YaIncluidos is filled in place.
                Emp.pAddEmpleadosDependientes_Recursiva(YaIncluidos)
            End If
            Sel.MoveNext()
        End While
        'fin aux
        Return YaIncluidos
    End Function

    ''' <summary>
    ''' Selects active employees whose IDAREA is in the comma-separated list, excluding this
    ''' employee, ordered by name according to AuxSqlOrden.
    ''' </summary>
    Protected Overridable Function PAuXEmpleadosDependientesSQL(ByVal Lista As String) As cSelect_
        Dim oQGen As cQueryGen = BaseDatos.NewQueryGenerator
        oQGen.Table = "VIEW_MASTER"
        oQGen.WhereCondition.Booleancond = cQueryGen.eBooleanCond.andd
        ' Excludes the employee themselves, who could sit in one of their own dependent areas.
        oQGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CONTRATO <> " & IDContrato))
        ' Lista is passed as a raw expression, so it must be a comma-separated list of ids such as
        ' "3,7,12".
        oQGen.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("IDAREA"), cQueryGen.eTipoCond.VariosIN, New cQueryGen.cExp(Lista)))
        Dim fun As New cQueryGen.cExpFuncion("ISNULL")
        fun.ParametrosDeFuncion.Add(New cQueryGen.cExpCol("FBAJA"))
        fun.ParametrosDeFuncion.Add(New cQueryGen.cExp("0"))
        ' ISNULL(FBAJA,0)=0 keeps rows with a NULL FBAJA as well as rows with FBAJA equal to 0.
        oQGen.WhereCondition.Condiciones.Add(New cQueryGen.cCond(fun, cQueryGen.eTipoCond.EqualTo, New cQueryGen.cExp(0)))
        oQGen.OrderBy = cQueryGen._Str2ListOfColumns(AuxSqlOrden(MiCom))
        oQGen.DbgTipo = CDebugItem.eTipoCodigo.SoloAdministradorConFlag
        oQGen.DbgInfo = DbgInfo("PAuXEmpleadosDependientesSQL")
        Return oQGen.Build_And_Execute_Select
    End Function

    ''' <summary>
    ''' Employees who have this contract as CONTRATODELEGADO in DELEGADO, cached until
    ''' ForzarRefresco. Rows that fail LoadXRow are skipped.
    ''' </summary>
    Public Overridable ReadOnly Property EmpleadosDelegados(Optional ByVal ForzarRefresco As Boolean = False) As VB.Collection
        Get
            If pEmpleadosDelegados Is Nothing Or ForzarRefresco Then

                pEmpleadosDelegados = New VB.Collection
                ' The contract id is concatenated into the SQL text here; unlike most queries in
                ' this class, it is not passed as a parameter.
                Dim SQL As String = "SELECT * FROM VIEW_MASTER WHERE CONTRATO " & _
                                    "IN (SELECT DISTINCT CONTRATO FROM DELEGADO WHERE CONTRATODELEGADO=" & IDContrato & ")"
                Dim sel As New cSelect_(BaseDatos, SQL)
                While Not sel.EOF
                    Dim E1 As cEmpleado = New cEmpleado(MiCom)
                    If E1.LoadXRow(sel) Then
                        ' DISTINCT already limits the subquery, and the key check also keeps
                        ' Collection.Add from throwing on a repeated contract.
                        If Not pEmpleadosDelegados.Contains(E1.IDContrato) Then
                            pEmpleadosDelegados.Add(E1, E1.IDContrato)
                        End If
                    End If
                    sel.MoveNext()
                End While
            End If
            Return pEmpleadosDelegados
        End Get
    End Property

    ''' <summary>
    ''' Returns delegates (when IncluirDelegados is set) followed by active employees in the
    ''' dependent areas. Without SoloInmediatos, the employees under those employees' areas are
    ''' added recursively. Returns Nothing on error.
    ''' </summary>
    Public Overridable ReadOnly Property EmpleadosDependientes(Optional ByVal SoloInmediatos As Boolean = False, _
                                                               Optional ByVal ForzarRefresco As Boolean = False, _
                                                               Optional ByVal IncluirDelegados As Boolean = True) As VB.Collection
        Get
            Try
                ' Cached results are returned whatever IncluirDelegados is, so the first call's
                ' choice decides the cached contents.
                If pEmpleadosDependientesTodos IsNot Nothing And Not SoloInmediatos And Not ForzarRefresco Then Return pEmpleadosDependientesTodos
                If pEmpleadosDependientesSoloInmediatos IsNot Nothing And SoloInmediatos And Not ForzarRefresco Then Return pEmpleadosDependientesSoloInmediatos
                Dim Lista As String = ""
                For Each ElemArea As cArea In AreasDependientes(SoloInmediatos)
                    Lista = Lista & IIf(Lista = "", "", ",") & ElemArea.Id
                Next
                'determinamos los empleados
                Dim Avolver As New VB.Collection
                ' Delegates are added first, so when a delegate also works in a dependent area,
                ' the delegate instance is the one kept.
                If IncluirDelegados Then
                    If Not EmpleadosDelegados Is Nothing Then
                        For Each Emp As cEmpleado In EmpleadosDelegados
                            If Not Avolver.Contains(Emp.IDContrato) Then Avolver.Add(Emp, Emp.IDContrato)
                        Next
                    End If
                End If
                ' With no dependent areas, only the delegates are returned and nothing is cached,
                ' so later calls repeat the work.
                If Not IsNull(Lista) Then
                    Dim Sel As cSelect_ = PAuXEmpleadosDependientesSQL(Lista)
                    ' Moves to the first row explicitly before reading.
                    Sel.MoveFirst()
                    While (Not Sel.EOF)
                        If Avolver.Contains(Sel.Campo("CONTRATO")) = False Then
                            Dim Emp As New cEmpleado(MiCom)
                            Emp.LoadXRow(Sel)
                            If Not Avolver.Contains(Emp.IDContrato) Then
                                Avolver.Add(Emp, Emp.IDContrato)
                                ' Only the full view expands recursively; the immediate view stops
                                ' at the employees in the listed areas.
                                If Not SoloInmediatos Then
                                    Emp.pAddEmpleadosDependientes_Recursiva(Avolver)
                                End If
                            End If
                        End If
                        Sel.MoveNext()
                    End While

                    ' The cache is chosen by SoloInmediatos, matching the checks at the start of
                    ' the property.
                    If SoloInmediatos Then
                        pEmpleadosDependientesSoloInmediatos = Avolver
                    Else
                        pEmpleadosDependientesTodos = Avolver
                    End If


                End If
                ' fin. determinamos los empleados

                Return Avolver
            Catch ex As Exception
                TrataError(ex, "EmpleadosDependientes")
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Loads this contract's favourite employees through an inner join on
    ''' CONTRATO_FAVORITO.CONTRATOFAV. IncluirBajas False keeps only rows with FBAJA=0. Returns
    ''' Nothing on error.
    ''' </summary>
    Public Overridable Function Leer_Favoritos(Optional ByVal IncluirBajas As Boolean = True) As VB.Collection
        Try
            Dim Avolver As New VB.Collection
            Dim oQGen As cQueryGen = BaseDatos.NewQueryGenerator
            oQGen.Table = "VIEW_MASTER"
            Dim JoinFavoritos As New cQueryGen.cJoin(Nothing, "CONTRATO_FAVORITO", cQueryGen.eTipoJoin.innerjoin)
            JoinFavoritos.OnCondition.Booleancond = cQueryGen.eBooleanCond.andd
            JoinFavoritos.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CONTRATO_FAVORITO.CONTRATOFAV=VIEW_MASTER.CONTRATO"))
            JoinFavoritos.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CONTRATO_FAVORITO.CONTRATO=" & IDContrato))
            oQGen.Joins.Add(JoinFavoritos)

            oQGen.WhereCondition.Booleancond = cQueryGen.eBooleanCond.andd
            ' DNI<>-1 excludes rows with DNI -1; the same filter is used by the other list queries
            ' in this class.
            oQGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("DNI<>-1"))
            If Not IncluirBajas Then
                oQGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("FBAJA=0"))
            End If
            oQGen.OrderBy = cQueryGen._Str2ListOfColumns(AuxSqlOrden(MiCom))
            oQGen.DbgTipo = CDebugItem.eTipoCodigo.SoloAdministradorConFlag
            oQGen.DbgInfo = DbgInfo("Leer_Favoritos")
            Dim Sel As cSelect_ = oQGen.Build_And_Execute_Select
            While Not Sel.EOF
                Dim Elemento As New cEmpleado(MiCom)
                Elemento.LoadXRow(Sel)
                If Not Avolver.Contains(Elemento.IDContrato) Then Avolver.Add(Elemento, Elemento.IDContrato)
                Sel.MoveNext()
            End While
            Return Avolver
        Catch ex As Exception
            TrataError(ex, "Leer_Favoritos")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds the pair (this contract, favourite) only when it is not already stored, so repeated
    ''' calls do not duplicate it. Returns True in both cases, and False on error.
    ''' </summary>
    Public Overridable Function AgregarAFavoritos(ByVal IdContratoFavorito As String) As Boolean
        Try
            ' CInt on the favourite id runs while this text is built, so a non-numeric id fails
            ' before any insert and returns False.
            Dim SQLStr As String = "SELECT 1 FROM CONTRATO_FAVORITO " & _
                                   " WHERE CONTRATO=" & IDContrato & " AND CONTRATOFAV=" & CInt(IdContratoFavorito)
            Dim SelExist As New cSelect_(BaseDatos, SQLStr)
            If SelExist.EOF Then
                Dim q As cQueryGen = BaseDatos.NewQueryGenerator
                q.TipoOperacion = cQueryGen.eTipoOperacion.insert
                q.Table = "CONTRATO_FAVORITO"
                q.Values.Add(New cQueryGen.cParam2Insert("PC", IDContrato, cQueryGen.eTipoDato.entero, "CONTRATO"))
                q.Values.Add(New cQueryGen.cParam2Insert("PCF", IdContratoFavorito, cQueryGen.eTipoDato.entero, "CONTRATOFAV"))
                q.DbgTipo = CDebugItem.eTipoCodigo.SoloAdministradorConFlag
                q.DbgInfo = DbgInfo("AgregarAFavoritos", "CONTRATO=" & IDContrato, NombreCompleto, "CONTRATOFAV=" & IdContratoFavorito)
                q.Build_And_Execute_Insert()
            End If
            SelExist.Close()
            Return True
        Catch ex As Exception
            TrataError(ex, "AgregarAFavoritos")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the pair for this contract and returns True even when no row matched. Any exception
    ''' returns Nothing rather than False.
    ''' </summary>
    Public Overridable Function SacarDeFavoritos(ByVal IdContratoFavorito As String) As Object
        Try
            Dim q As cQueryGen = BaseDatos.NewQueryGenerator
            q.TipoOperacion = cQueryGen.eTipoOperacion.delete
            q.Table = "CONTRATO_FAVORITO"

            q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.andd
            q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CONTRATO=" & IDContrato))
            q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CONTRATOFAV=" & CInt(IdContratoFavorito)))

            q.DbgTipo = CDebugItem.eTipoCodigo.SoloAdministradorConFlag
            q.DbgInfo = DbgInfo("SacarDeFavoritos", IdContratoFavorito)
            q.Build_And_Execute_Delete()
            Return True
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Cached groups of this contract; a failure is reported and returns Nothing while leaving the
    ''' cache as it was.
    ''' </summary>
    Public Overridable ReadOnly Property GruposContrato(Optional ByVal ForzarRefresco As Boolean = False) As VB.Collection
        Get
            Dim Avolver As VB.Collection
            Try
                If pGruposContrato Is Nothing Or ForzarRefresco Then pGruposContrato = cGrupoContrato.GruposXContrato(BaseDatos, IDContrato)
                Avolver = pGruposContrato
            Catch ex As Exception
                TrataError(ex, "GruposContrato")
                Avolver = Nothing
            End Try
            Return Avolver
        End Get
    End Property

    ''' <summary>
    ''' Employees linked to the group through GRUPOCONTRATOCONTRATO, ordered per AuxSqlOrden.
    ''' TipoObjetoRespuesta "basic" gives cEmpleadoBase items, and any other value gives full
    ''' cEmpleado items. A non-numeric group id or any other error returns Nothing.
    ''' </summary>
    Public Shared Function EmpleadosXGrupoContrato(ByRef aCom As cComunArea, _
                                                   ByVal IdGrupoContrato As String, _
                                                   Optional ByVal IncluirBajas As Boolean = True, _
                                                   Optional ByVal TipoObjetoRespuesta As String = "full") As VB.Collection
        Try
            Dim oQGen As cQueryGen = aCom.BaseDatos.NewQueryGenerator
            oQGen.Table = "VIEW_MASTER"
            Dim Join As New cQueryGen.cJoin(Nothing, "GRUPOCONTRATOCONTRATO", cQueryGen.eTipoJoin.innerjoin)
            Join.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("GRUPOCONTRATOCONTRATO.CONTRATO=VIEW_MASTER.CONTRATO"))
            oQGen.Joins.Add(Join)
            oQGen.WhereCondition.Booleancond = cQueryGen.eBooleanCond.andd
            oQGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("GRUPOCONTRATOCONTRATO.GRUPOCONTRATO=" & CInt(IdGrupoContrato)))
            oQGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("VIEW_MASTER.DNI<>-1"))
            If Not IncluirBajas Then oQGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("VIEW_MASTER.FBAJA=0"))
            oQGen.OrderBy = cQueryGen._Str2ListOfColumns(AuxSqlOrden(aCom))
            oQGen.DbgTipo = CDebugItem.eTipoCodigo.SoloAdministradorConFlag
            oQGen.DbgInfo = "cEmpleado|EmpleadosXGrupoContrato"
            Dim Sel As cSelect_ = oQGen.Build_And_Execute_Select()
            Return pEmpleadosAux(aCom, Sel, TipoObjetoRespuesta)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Employees whose IDAREA equals IdArea, with the same DNI, FBAJA and result-type rules as
    ''' EmpleadosXGrupoContrato.
    ''' </summary>
    Public Shared Function EmpleadosXArea(ByRef aCom As cComunArea, _
                                          ByVal IdArea As String, _
                                          Optional ByVal IncluirBajas As Boolean = True, _
                                          Optional ByVal TipoObjetoRespuesta As String = "full") As VB.Collection
        Try
            Dim oQGen As cQueryGen = aCom.BaseDatos.NewQueryGenerator
            oQGen.Table = "VIEW_MASTER"
            oQGen.WhereCondition.Booleancond = cQueryGen.eBooleanCond.andd
            oQGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("IDAREA=" & CInt(IdArea)))
            oQGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("DNI<>-1"))
            If Not IncluirBajas Then oQGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("FBAJA=0"))
            oQGen.OrderBy = cQueryGen._Str2ListOfColumns(AuxSqlOrden(aCom))
            oQGen.DbgTipo = CDebugItem.eTipoCodigo.SoloAdministradorConFlag
            oQGen.DbgInfo = "cEmpleado|EmpleadosXArea(" & IdArea & ")"
            Dim Sel As cSelect_ = oQGen.Build_And_Execute_Select
            Return pEmpleadosAux(aCom, Sel, TipoObjetoRespuesta)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the Boolean from LoadXDNI boxed as Object; the loaded employee is discarded.
    ''' </summary>
    Public Shared Function ExistXDni(ByVal aDNI As String, ByVal aCom As cComunArea) As Object
        Dim aux As cEmpleado = New cEmpleado(aCom)
        Return aux.LoadXDNI(aDNI)
    End Function

    ''' <summary>
    ''' Same as ExistXDni but for a contract id, through LoadXContrato, so errors also give False.
    ''' </summary>
    Public Shared Function ExistXContrato(ByVal aContrato As String, ByVal aCom As cComunArea) As Object
        Dim aux As cEmpleado = New cEmpleado(aCom)
        Return aux.LoadXContrato(aContrato)
    End Function

    ''' <summary>
    ''' Free-text search only; every specific criterion is passed as Nothing to
    ''' EmpleadosXVariosCriteriosDeBusqueda.
    ''' </summary>
    Public Shared Function EmpleadosXTextoBusqueda(ByRef aCom As cComunArea, ByVal TextoBusqueda As String, Optional ByVal IncluirBajas As Boolean = True, _
                                                   Optional ByRef ListaDeContratos As String = "", Optional ByVal Top As Integer = -1, _
                                                   Optional ByVal TipoObjetoRespuesta As String = "full") As VB.Collection
        Return EmpleadosXVariosCriteriosDeBusqueda(aCom, Nothing, Nothing, Nothing, Nothing, Nothing, TextoBusqueda, IncluirBajas, _
                                                   ListaDeContratos, Top, TipoObjetoRespuesta)
    End Function

    ''' <summary>
    ''' Combines an optional free-text OR group with AND filters for status, contract list,
    ''' contract, DNI, area, position and alias. A filter is added only when its value is present
    ''' and, for the numeric ones, when IsNumeric accepts it. ListaDeContratos is ByRef but is only
    ''' read.
    ''' </summary>
    Public Shared Function EmpleadosXVariosCriteriosDeBusqueda(ByRef aCom As cComunArea, ByVal aDNI As String, ByVal aContrato As String, ByVal aIdArea As String, _
                                                   ByVal aIdPuesto As String, ByVal aAlias As String, ByVal TextoBusqueda As String, _
                                                   Optional ByVal IncluirBajas As Boolean = True, _
                                                   Optional ByRef ListaDeContratos As String = "", _
                                                   Optional ByVal Top As Integer = -1, Optional ByVal TipoObjetoRespuesta As String = "full") As VB.Collection
        Dim Avolver As VB.Collection
        ' TextoBusqueda is first normalised for LIKE according to the database type, so the text
        ' used in the pattern and in the debug info is the normalised form.
        Try
            'Normalizo la cadena
            TextoBusqueda = _Comunes.cUtilCadena.NormalizarCadenaParaSQLLike(TextoBusqueda, aCom.BaseDatos.type)
            'Creo el QueryGen.
            Dim oQGen As _Comunes.cQueryGen = aCom.BaseDatos.NewQueryGenerator

            oQGen.Table = "VIEW_MASTER" 'Actua usuario para mostrar todos los datos, pero solamente si son activos
            ' Top is handed to the query builder unchanged.
            oQGen.Top = Top
            oQGen.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.andd
            'Filtro condiciones generales.
            oQGen.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("DNI<>-1"))
            'Filtro la búsqueda.
            Dim CondicBusq As _Comunes.cQueryGen.cBooleanExp
            ' The search terms form a nested OR group that is added as one condition of the outer
            ' AND, so status and id filters apply to every match.
            If Not IsNull(TextoBusqueda) Then
                CondicBusq = New _Comunes.cQueryGen.cBooleanExp
                oQGen.WhereCondition.Condiciones.Add(CondicBusq)
                CondicBusq.Booleancond = _Comunes.cQueryGen.eBooleanCond.OrR
                Dim fun As New _Comunes.cQueryGen.cExpFuncion("ISNULL")
                fun.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExpColToLower("NOMBRE"))
                fun.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExp("''"))
                Dim fun2 As New _Comunes.cQueryGen.cExpFuncion("ISNULL")
                fun2.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExpColToLower("APELLIDOS"))
                fun2.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExp("''"))
                ' fun3 is "nombre apellidos" and fun4 is "apellidos nombre", both lower-cased with
                ' NULLs turned into ''. For example, "garcia ana" matches an employee named Ana
                ' García through fun4 once accents are removed on both sides.
                Dim fun3 As New _Comunes.cQueryGen.cExpFuncion("&")
                fun3.ParametrosDeFuncion.Add(fun)
                fun3.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExp("' '"))
                fun3.ParametrosDeFuncion.Add(fun2)
                Dim fun4 As New _Comunes.cQueryGen.cExpFuncion("&")
                fun4.ParametrosDeFuncion.Add(fun2)
                fun4.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExp("' '"))
                fun4.ParametrosDeFuncion.Add(fun)
                ' The pattern wraps the text in %, so matches anywhere in the full name or
                ' position are found.
                Dim TB As New _Comunes.cQueryGen.cParam("TB", "%" & TextoBusqueda & "%", _Comunes.cQueryGen.eTipoDato.cadena)
                oQGen.Parameters.Add(TB)
                CondicBusq.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpFuncion("TRANSLATEACCENTMARK", fun3), _
                                                                        _Comunes.cQueryGen.eTipoCond.LikeString, _
                                                                        New _Comunes.cQueryGen.cExpFuncion("TRANSLATEACCENTMARK", New _Comunes.cQueryGen.cExpParameter(TB))))
                CondicBusq.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpFuncion("TRANSLATEACCENTMARK", fun4), _
                                                                        _Comunes.cQueryGen.eTipoCond.LikeString, _
                                                                        New _Comunes.cQueryGen.cExpFuncion("TRANSLATEACCENTMARK", New _Comunes.cQueryGen.cExpParameter(TB))))
                CondicBusq.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpFuncion("TRANSLATEACCENTMARK", New _Comunes.cQueryGen.cExpColToLower("NBPUESTO")), _
                                                                        _Comunes.cQueryGen.eTipoCond.LikeString, _
                                                                        New _Comunes.cQueryGen.cExpFuncion("TRANSLATEACCENTMARK", New _Comunes.cQueryGen.cExpParameter(TB))))
                ' Numeric text also matches the DNI exactly. A value IsNumeric accepts but that
                ' overflows CInt, such as "99999999999", throws, and the function returns Nothing.
                If IsNumeric(TextoBusqueda) Then
                    Dim PTextoBusqueda As New _Comunes.cQueryGen.cParam("PTBDNI", CInt(TextoBusqueda), _Comunes.cQueryGen.eTipoDato.entero)
                    oQGen.Parameters.Add(PTextoBusqueda)
                    CondicBusq.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("DNI"), _
                                                                            _Comunes.cQueryGen.eTipoCond.EqualTo, _
                                                                            New _Comunes.cQueryGen.cExpParameter(PTextoBusqueda)))
                End If
            End If
            'solamente los que no estan de baja
            If IncluirBajas = False Then
                oQGen.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("FBAJA=0"))
            End If
            'Condiciones hechas en código ajenas a la pantalla
            If _Comunes.cUtilCadena.IsNotNull(ListaDeContratos) Then oQGen.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("CONTRATO"), _Comunes.cQueryGen.eTipoCond.VariosIN, New _Comunes.cQueryGen.cExp(ListaDeContratos)))

            'PARÁMETROS DE BÚSQUEDA
            If cUtilCadena.IsNotNull(aContrato) Then
                ' A non-numeric value is ignored rather than rejected. A value like "7.5" passes
                ' IsNumeric and CInt rounds it to 8.
                If Microsoft.VisualBasic.IsNumeric(aContrato) Then oQGen.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("CONTRATO"), _Comunes.cQueryGen.eTipoCond.EqualTo, oQGen.AddParam("PCONTRATO", CInt(aContrato), _Comunes.cQueryGen.eTipoDato.entero)))
            End If
            If cUtilCadena.IsNotNull(aDNI) Then
                If Microsoft.VisualBasic.IsNumeric(aDNI) Then oQGen.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("DNI"), _Comunes.cQueryGen.eTipoCond.EqualTo, oQGen.AddParam("PDNI", CInt(aDNI), _Comunes.cQueryGen.eTipoDato.entero)))
            End If
            If cUtilCadena.IsNotNull(aIdArea) Then
                If Microsoft.VisualBasic.IsNumeric(aIdArea) Then oQGen.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("IDAREA"), _Comunes.cQueryGen.eTipoCond.EqualTo, oQGen.AddParam("PIDAREA", CInt(aIdArea), _Comunes.cQueryGen.eTipoDato.entero)))
            End If
            If cUtilCadena.IsNotNull(aIdPuesto) Then
                If Microsoft.VisualBasic.IsNumeric(aIdPuesto) Then oQGen.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("PUESTO"), _Comunes.cQueryGen.eTipoCond.EqualTo, oQGen.AddParam("PIDPUESTO", CInt(aIdPuesto), _Comunes.cQueryGen.eTipoDato.entero)))
            End If
            If cUtilCadena.IsNotNull(aAlias) Then
                ' The alias is compared lower-cased and trimmed against the lower-cased column, so
                ' the match ignores case but requires the exact alias.
                oQGen.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpColToLower("ALIAS"), _Comunes.cQueryGen.eTipoCond.EqualTo, oQGen.AddParam("PALIAS", aAlias.ToLower.Trim, _Comunes.cQueryGen.eTipoDato.cadena)))
            End If
            'Le indico el orden correcto
            oQGen.OrderBy = cQueryGen._Str2ListOfColumns(AuxSqlOrden(aCom))
            'Monto y ejecuto el Select
            oQGen.DbgTipo = CDebugItem.eTipoCodigo.SoloAdministradorConFlag
            oQGen.DbgInfo = "cEmpleado|EmpleadosXVariosCriteriosDeBusqueda(" & TextoBusqueda & ")"
            Dim Sel As _Comunes.cSelect_ = oQGen.Build_And_Execute_Select()
            'Lo pongo en las variables de retorno.
            Avolver = pEmpleadosAux(aCom, Sel, TipoObjetoRespuesta)
        Catch ex As Exception
            ' Any error in building or running the query returns Nothing, not an empty collection.
            Return Nothing
        End Try
        'Devuelvo la Colección
        Return Avolver
    End Function

    Public Shared Function TodosLosEmpleados(ByRef aCom As cComunArea, Optional ByVal IncluirBajas As Boolean = True, _
                                             Optional ByVal TipoObjetoRespuesta As String = "full") As VB.Collection
        Try
            Dim oQGen As cQueryGen = aCom.BaseDatos.NewQueryGenerator
            oQGen.Table = "VIEW_MASTER"
            oQGen.WhereCondition.Booleancond = cQueryGen.eBooleanCond.andd
            oQGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("DNI<>-1"))
            If Not IncluirBajas Then oQGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("FBAJA=0"))
            oQGen.OrderBy = cQueryGen._Str2ListOfColumns(AuxSqlOrden(aCom))
            oQGen.DbgTipo = CDebugItem.eTipoCodigo.SoloAdministradorConFlag
            oQGen.DbgInfo = "cEmpleado|TodosLosEmpleados"
            Dim Sel As cSelect_ = oQGen.Build_And_Execute_Select()
            Return pEmpleadosAux(aCom, Sel, TipoObjetoRespuesta)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns each select row into a cEmpleadoBase ("basic") or a cEmpleado (any other value) keyed
    ''' by contract id. Rows whose contract is already present, or that fail LoadXRow, are skipped,
    ''' and the select is closed at the end.
    ''' </summary>
    Protected Shared Function pEmpleadosAux(ByRef aCom As cComunArea, ByRef Sel As cSelect_, _
                                            ByVal TipoObjetoRespuesta As String) As VB.Collection
        Try
            ' Declared as Object, so Contains and Add are late-bound calls on the VB.Collection.
            Dim Avolver As Object = New VB.Collection
            ' Case and surrounding spaces are ignored, so " Basic " also selects cEmpleadoBase.
            Dim EsBasic As Boolean = (TipoObjetoRespuesta.ToLower.Trim = "basic")
            While Not Sel.EOF
                Dim Elemento As cEmpleadoBase = Nothing
                If EsBasic Then
                    Elemento = New cEmpleadoBase(aCom)
                Else
                    Elemento = New cEmpleado(aCom)
                End If
                ' The key is checked before LoadXRow, so a repeated contract row is not loaded at
                ' all.
                If Not Avolver.Contains(Sel.Campo("CONTRATO").ToString) Then
                    If Elemento.LoadXRow(Sel) Then Avolver.Add(Elemento, Elemento.IDContrato)
                End If
                Sel.MoveNext()
            End While
            Sel.Close()
            Return Avolver
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns NOMBRE and APELLIDOS joined with a space for the given contract, with NULL parts as
    ''' ''. No row, or any error including a non-numeric id, returns an empty string.
    ''' </summary>
    Public Shared Function NombreXId(ByVal aBd As cbasedatos, ByVal aId As String) As String
        Try
            Dim FunIsNull As New _Comunes.cQueryGen.cExpFuncion("ISNULL")
            FunIsNull.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExpCol("NOMBRE"))
            FunIsNull.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExp("''"))
            Dim FunIsNull2 As New _Comunes.cQueryGen.cExpFuncion("ISNULL")
            FunIsNull2.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExpCol("APELLIDOS"))
            FunIsNull2.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExp("''"))
            Dim fun As New _Comunes.cQueryGen.cExpFuncion("&")
            fun.ParametrosDeFuncion.Add(FunIsNull)
            fun.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExp("' '"))
            fun.ParametrosDeFuncion.Add(FunIsNull2)
            Dim QGen As _Comunes.cQueryGen = aBd.NewQueryGenerator
            QGen.Table = "VIEW_MASTER"
            QGen.Columnas.Add(fun)
            QGen.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("CONTRATO=" & CInt(aId)))
            QGen.DbgTipo = CDebugItem.eTipoCodigo.SoloAdministradorConFlag
            QGen.DbgInfo = "cEmpleado|NombreXId(" & aId & ")"
            Dim Sel As _Comunes.cSelect_ = QGen.Build_And_Execute_Select()
            If Not Sel.EOF Then
                Return Sel.Campo(0).ToString
            Else
                Sel.Close()
                Return String.Empty
            End If
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns the contract of the active (FBAJA=0) row for the DNI, limited to the first row, or
    ''' an empty string when the DNI is empty, has no active row, or the lookup fails.
    ''' </summary>
    Public Shared Function ContratoXDNI(ByVal aBD As _Comunes.cbasedatos, ByVal aDNI As String) As String
        Try
            If IsNull(aDNI) Then Return String.Empty
            Dim QGen As _Comunes.cQueryGen = aBD.NewQueryGenerator
            QGen.Table = "VIEW_MASTER"
            QGen.Top = 1
            QGen.Columnas.Add(New _Comunes.cQueryGen.cExp("CONTRATO"))   'IDCONTRATO
            QGen.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.andd
            QGen.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("DNI=" & CInt(aDNI)))
            QGen.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("FBAJA=0"))
            QGen.DbgTipo = CDebugItem.eTipoCodigo.SoloValoresAUsuarioConFlag
            QGen.DbgInfo = "cEmpleado|ContratoXDNI(" & aDNI & ")"
            Dim Sel As _Comunes.cSelect_ = QGen.Build_And_Execute_Select
            Dim sAvolver As String
            If Sel.EOF Then
                sAvolver = String.Empty
            Else
                sAvolver = Sel.Campo(0).ToString
            End If
            Sel.Close()
            Return sAvolver
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aBD, "IdContratoXDNI")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Finds the contract of the user with this alias. The alias is passed as a parameter, and only
    ''' contracts with FBAJA=0 are returned.
    ''' </summary>
    Public Shared Function ContratoXAlias(ByVal aBD As cbasedatos, ByVal aAlias As String) As String
        Try
            If IsNull(aAlias) Then Return String.Empty
            Dim QGen As _Comunes.cQueryGen = aBD.NewQueryGenerator
            QGen.Table = "USUARIO"
            QGen.Top = 1
            QGen.Columnas.Add(New _Comunes.cQueryGen.cExpCol("ID", Nothing, "CONTRATO"))   'IDCONTRATO
            'CONTRATO
            Dim Join As New _Comunes.cQueryGen.cJoin(Nothing, "CONTRATO", _Comunes.cQueryGen.eTipoJoin.LeftJoin)
            Join.OnCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("CONTRATO.DNI=USUARIO.DNI"))
            QGen.Joins.Add(Join)

            Dim PAlias As New _Comunes.cQueryGen.cParam("PA", aAlias, _Comunes.cQueryGen.eTipoDato.cadena)
            QGen.Parameters.Add(PAlias)
            QGen.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.andd
            QGen.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("ALIAS", Nothing, "USUARIO"), _Comunes.cQueryGen.eTipoCond.EqualTo, New _Comunes.cQueryGen.cExpParameter(PAlias)))
            ' Rows from the left join with no matching CONTRATO have a NULL FBAJA, fail this
            ' filter, and produce the empty result.
            QGen.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("CONTRATO.FBAJA=0"))

            QGen.DbgTipo = CDebugItem.eTipoCodigo.SoloValoresAUsuarioConFlag
            QGen.DbgInfo = "cEmpleado|ContratoXAlias(" & aAlias & ")"
            Dim Sel As _Comunes.cSelect_ = QGen.Build_And_Execute_Select
            Dim sAvolver As String
            If Sel.EOF() Then
                sAvolver = String.Empty
            Else
                sAvolver = Sel.Campo(0).ToString
            End If
            Sel.Close()
            Return sAvolver
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aBD, "ContratoXAlias")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns the DNI stored in VIEW_MASTER for the contract, or an empty string when the id is
    ''' empty, no row is found, or an error occurs.
    ''' </summary>
    Public Shared Function DNIxContrato(ByVal aBD As cbasedatos, ByVal aIdContrato As String) As String
        Try
            If IsNull(aIdContrato) Then Return String.Empty
            Dim Sel As cSelect_ = aBD.Select_ListOfColumnXId("VIEW_MASTER", _
                                                             -1, _
                                                             "DNI", _
                                                             "CONTRATO", _
                                                             CInt(aIdContrato), _
                                                             cQueryGen.eTipoDato.entero, _
                                                             -1, _
                                                             CDebugItem.eTipoCodigo.SoloValoresAUsuarioConFlag, _
                                                             "cEmpleado|DNIxContrato(" & aIdContrato & ")")
            Dim sAvolver As String
            If Sel.EOF Then
                sAvolver = String.Empty
            Else
                sAvolver = Sel.Campo(0).ToString
            End If
            Sel.Close()
            Return sAvolver
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aBD, "DNIxIdContrato")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Builds the ORDER BY list shared by the list queries. A configured FORMATO_NOMBREUSUARIO of
    ''' "0", or a missing cComunArea, orders by surname then name; any other value orders by name
    ''' then surname.
    ''' </summary>
    Protected Shared Function AuxSqlOrden(ByVal acom As cComunArea) As String
        If acom Is Nothing Then
            Return " APELLIDOS,NOMBRE "
        ElseIf acom.Get_ConfigValue2("FORMATO_NOMBREUSUARIO") = "0" Then
            Return " APELLIDOS,NOMBRE "
        Else
            Return " NOMBRE,APELLIDOS "
        End If
    End Function

End Class
