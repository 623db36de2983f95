' Loads workflow role definitions and the contracts linked to them, and holds one process history
' entry read from a query row. GetApropiateRolObject reads the role's catalogue row with LoadXId
' and LoadXRow, then copies it into the subclass chosen by its Tipo. That subclass is given the
' process it belongs to. Contracts are read lazily on the first ContratosRol access; with the base
' Leer_Roles they are fetched for the process agenda and role id. The collection is keyed by
' contract id, so a contract appears at most once.
Imports _Comunes.Fechas
Imports _Comunes.cUtilCadena
Imports _Comunes.cQuery
Imports _Comunes.cQueryGen
Imports _Comunes.cDefsEval.Tipos
Imports _Comunes.cDefsEval
Imports _Comunes
Imports _Evaluator
''' <summary>
''' One history entry of a process, filled field by field from the current row of a select.
''' </summary>
<Serializable()> Public Class cProcesoHistorialApunte
    Inherits cClaseBase
    Public pId As String = String.Empty
    Public AgendaId As String = String.Empty
    Public FechaHoraIni As String = String.Empty
    Public FechaHora As String = String.Empty
    Public ContratoId As String = String.Empty
    Public Nombre As String = String.Empty
    Public Apellidos As String = String.Empty
    Public CatalogFaseId As String = String.Empty
    Public CatalogFaseNB As String = String.Empty
    Public CatalogRespuestaId As String = String.Empty
    Public CatalogRespuestaNB As String = String.Empty
    Public CatalogTipoRolId As String = String.Empty
    Public CatalogTipoRolNB As String = String.Empty
    ''' <summary>
    ''' Set by Load only, from the row's EsFinal, ContReglas and Nivel columns.
    ''' </summary>
    Public EsFinal As Boolean = False
    Public Nivel As Integer = 0
    Public ContReglas As Integer = 0

    Public ReadOnly Property Id() As String
        Get
            Return (pId)
        End Get
    End Property

    ''' <summary>
    ''' Depends only on IsNull applied to the response id, which Load copies from the IdRespuesta
    ''' column.
    ''' </summary>
    Public ReadOnly Property EstaPendiente() As Boolean
        Get
            Return IsNull(CatalogRespuestaId)
        End Get
    End Property

    ''' <summary>
    ''' Reads the current row without moving the cursor, so the caller advances Sel between entries.
    ''' Returns False when Sel is Nothing or at EOF. Also returns False after TrataError has handled
    ''' an exception; fields already assigned keep their new values.
    ''' </summary>
    Public Function Load(ByRef Sel As _Comunes.cSelect_) As Boolean
        Try
            If Sel Is Nothing OrElse Sel.EOF Then Return False
            pId = Sel.Campo("Id").ToString()
            AgendaId = Sel.Campo("Agenda").ToString()
            FechaHoraIni = Sel.Campo("FechaHoraIni").ToString()
            FechaHora = Sel.Campo("Fecha_Hora").ToString()
            ContratoId = Sel.Campo("Contrato").ToString()
            Nombre = Sel.Campo("Nombre").ToString()
            Apellidos = Sel.Campo("Apellidos").ToString()
            CatalogFaseId = Sel.Campo("IdFase").ToString()
            CatalogFaseNB = Sel.Campo("NBFase").ToString()
            CatalogRespuestaId = Sel.Campo("IdRespuesta").ToString()
            CatalogRespuestaNB = Sel.Campo("NBRespuesta").ToString()
            CatalogTipoRolId = Sel.Campo("IdTipoRol").ToString()
            CatalogTipoRolNB = Sel.Campo("NBTipoRol").ToString()
            ' ContReglas falls back to 0 when the column is not in the result.
            ContReglas = CInt(Sel.CampoNumSiExiste("ContReglas", 0))
            EsFinal = Sel.CampoBool("EsFinal")
            Nivel = CInt(Sel.CampoNum("Nivel", Nothing))
            Return True
        Catch ex As Exception
            Call TrataError(ex, "Load")
            Return False
        End Try
    End Function

End Class

''' <summary>
''' One contract attached to a role. Peso defaults to 1, and AddContrato defaults GrupoDecision to
''' the contract id.
''' </summary>
<Serializable()> Public Class cContratoRolInfo
    Public IdContrato As String = String.Empty
    Public Peso As Integer = 1
    Public GrupoDecision As String = String.Empty
End Class

<Serializable()> Public Class cCatalogRol
    Inherits cClaseBaseConCCom
    Protected pId As String = String.Empty
    Public Descripcion As String = String.Empty
    Public Tipo As eTipoRol = eTipoRol.TIPO_ROL_SINASIGNAR
    Public Id_Tipo As String = String.Empty
    ''' <summary>
    ''' Nothing means "not yet read". The ContratosRol getter and LoadXRow depend on that state.
    ''' </summary>
    Protected pContratosRol As Collection = Nothing
    ''' <summary>
    ''' Needed by Leer_ContratosRolAnterioresXProceso; without it that method returns an empty list.
    ''' </summary>
    Public MiProceso As cProceso = Nothing
    Public Peso As Integer = 1

    Public Sub New(ByVal C As cComunArea)
        MyBase.New(C)
    End Sub
    ''' <summary>
    ''' Copy of a loaded role, used to turn the catalogue row into its subclass (GetApropiateRolObject).
    ''' The contracts are not copied; each subclass reads its own.
    ''' </summary>
    Public Sub New(ByRef OtroRol As cCatalogRol)
        MyBase.New(OtroRol.MiCom)
        pId = OtroRol.pId : Descripcion = OtroRol.Descripcion : Tipo = OtroRol.Tipo
        Id_Tipo = OtroRol.Id_Tipo : MiProceso = OtroRol.MiProceso : Peso = OtroRol.Peso
    End Sub
    ''' <summary>
    ''' First access with no collection calls the overridable Leer_Roles, so a subclass decides
    ''' where contracts come from. Later accesses return the cached collection until LoadXRow clears
    ''' it.
    ''' </summary>
    Public Overridable ReadOnly Property ContratosRol() As Collection
        Get
            If pContratosRol Is Nothing Then Leer_Roles()
            Return pContratosRol
        End Get
    End Property

    Protected Overridable Sub Leer_Roles()
        pContratosRol = Leer_ContratosRolAnterioresXProceso()
    End Sub
    ''' <summary>
    ''' Reads the field, not ContratosRol, so it never triggers a load and gives an empty string
    ''' before contracts exist. Contracts 12 then 40 give "12,40".
    ''' </summary>
    Public ReadOnly Property ListaContratosRol() As String
        Get
            Dim s As String = String.Empty
            Dim B As cContratoRolInfo
            Dim ss As String = String.Empty
            If pContratosRol Is Nothing Then Return s
            For Each B In pContratosRol
                s = s & ss & B.IdContrato
                ss = ","
            Next
            ListaContratosRol = s
        End Get
    End Property

    Public ReadOnly Property [Id]() As String
        Get
            Id = pId
        End Get
    End Property
    Public ReadOnly Property Rol() As eTipoRolDinamico
        Get
            ' Converts the string id to the enum, so a non-numeric id throws here.
            Rol = CType(pId, eTipoRolDinamico)
        End Get
    End Property

    Public Overridable Sub AddContrato(ByVal IdContrato As String, Optional ByVal Peso As Integer = 1, Optional ByVal GrupoDecision As String = Nothing)
        Dim CR As New cContratoRolInfo
        CR.IdContrato = IdContrato
        CR.Peso = Peso
        ' With no group given, each contract is its own group: contract "7" gets GrupoDecision
        ' "7".
        CR.GrupoDecision = CStr(IIf(GrupoDecision Is Nothing, CR.IdContrato, GrupoDecision))
        AddContrato(CR)
    End Sub
    Public Overridable Sub AddContrato(ByRef CRol As cContratoRolInfo)
        If pContratosRol Is Nothing Then pContratosRol = New Collection
        ' A contract id already present is ignored, so the first entry's Peso and group are kept.
        If Not pContratosRol.Contains(CRol.IdContrato) Then pContratosRol.Add(CRol, CRol.IdContrato)
    End Sub

    Public Function LoadXId(ByVal IdTipoRol As String) As Boolean
        Try
            ' CInt fails on a non-numeric id; the Catch then returns False. Only ID, TIPO, ID_TIPO
            ' and DESCRIPCION are selected, matching what LoadXRow reads.
            Dim Sel As _Comunes.cSelect_ = BaseDatos.Select_ListOfColumnXId(MiCom.DataModel.WF_CATALOG_TIPOROL, -1, "ID,TIPO,ID_TIPO,DESCRIPCION", "ID", CInt(IdTipoRol), eTipoDato.Double, -1, CDebugItem.eTipoCodigo.CodigoAux, DbgInfo("LoadXId", IdTipoRol))
            If Not Sel.EOF Then Return Me.LoadXRow(Sel)
            Return False
        Catch ex As Exception
            Call TrataError(ex, "Load")
            Return False
        End Try
    End Function


    Public Function LoadXRow(ByRef sel As _Comunes.cSelect_) As Boolean
        Try
            If sel.EOF Then Return False
            pId = sel.Campo("ID").ToString()
            Me.Descripcion = sel.Campo("Descripcion").ToString()
            Me.Tipo = CType(sel.CampoNum("Tipo", Nothing), eTipoRol)
            Me.Id_Tipo = sel.Campo("Id_Tipo").ToString()
            ' Dropping the cached contracts makes the next ContratosRol access read them again for
            ' the newly loaded role.
            Me.pContratosRol = Nothing
            Return True
        Catch ex As Exception
            Call TrataError(ex, "Load")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the catalogue row is missing or anything throws.
    ''' </summary>
    Public Shared Function GetApropiateRolObject(ByVal aCom As cComunArea, ByVal IDTipoRol As String, ByRef Proc As cProceso) As cCatalogRol
        Try
            GetApropiateRolObject = Nothing
            Dim Plantl As New cCatalogRol(aCom)
            If Not Plantl.LoadXId(IDTipoRol) Then Return Nothing
            ' Three selectable kinds all map to cCatalogRolSeleccionable. A Tipo with no case
            ' leaves the result Nothing, so the assignment below throws and the Catch returns
            ' Nothing.
            Select Case Plantl.Tipo
                Case eTipoRol.TIPO_ROL_ESTATICO 'Rol estatico
                    GetApropiateRolObject = New cCatalogRolEstatico(Plantl)
                Case eTipoRol.TIPO_ROL_DINAMICO 'Rol dinamico
                    GetApropiateRolObject = New cCatalogRolDinamico(Plantl)
                Case eTipoRol.TIPO_ROL_GRUPO 'el rol es de un grupo
                    GetApropiateRolObject = New cCatalogRolGrupo(Plantl)
                Case eTipoRol.TIPO_ROL_SELECCIONABLE, eTipoRol.TIPO_ROL_GRUPO_SELECCIONABLE, eTipoRol.TIPO_ROL_AREA_SELECCIONABLE 'el rol es el seleccionado en una fase anterior.
                    GetApropiateRolObject = New cCatalogRolSeleccionable(Plantl)
                Case eTipoRol.TIPO_ROL_AREA 'es de un area
                    GetApropiateRolObject = New cCatalogRolArea(Plantl)
                Case eTipoRol.TIPO_ROL_PUESTO 'El tipo de rol es el del agente introducido en ese Puesto
                    GetApropiateRolObject = New cCatalogRolPuesto(Plantl)
                Case eTipoRol.TIPO_ROL_PARAMETRIZABLE 'El tipo de rol es el introducido en ese parametro
                    GetApropiateRolObject = New cCatalogRolParametrizable(Plantl)
            End Select
            ' Set after construction because the copy constructor takes MiProceso from the
            ' template, which has none.
            GetApropiateRolObject.MiProceso = Proc
            Return GetApropiateRolObject
        Catch ex As Exception
            GetApropiateRolObject = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the contracts recorded for this role in the process agenda. AgendaId and Id must both
    ''' be numeric for CInt. On an error, the contracts read so far are returned.
    ''' </summary>
    Public Function Leer_ContratosRolAnterioresXProceso() As Collection
        Dim Lista As New Collection
        If Me.MiProceso Is Nothing Then Return Lista
        Try
            Dim Q As cQueryGen = Me.NewQueryGen
            Q.Table = Me.MiCom.DataModel.WF_PROCESOCATALOGTIPOROL
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", eTipoCond.Igual, Q.AddParam(New cQueryGen.cParam("PAG", CInt(Me.MiProceso.AgendaId), eTipoDato.Double))))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOGTIPOROL", eTipoCond.Igual, Q.AddParam(New cQueryGen.cParam("PROL", CInt(Me.Id), eTipoDato.Double))))
            Q.DbgTipo = CDebugItem.eTipoCodigo.CodigoAux
            Q.DbgInfo = Me.DbgInfo("Leer_ContratosRolAnterioresXProceso", New Object() {"Agenda=" & Me.MiProceso.AgendaId, "TipoRol=" & Me.Id})
            Dim S As cSelect_ = Q.Build_And_Execute_Select
            While Not S.EOF
                Dim Ctto As New cContratoRolInfo
                Ctto.IdContrato = S.Campo("CONTRATO").ToString()
                ' Peso defaults to 1 when the result has no PESO column. GrupoDecision is left
                ' empty here, unlike AddContrato.
                Ctto.Peso = CType(S.CampoNumSiExiste("PESO", 1), Integer)
                ' Repeated contract rows keep the first one read.
                If Not Lista.Contains(Ctto.IdContrato) Then
                    Lista.Add(Ctto, Ctto.IdContrato)
                End If
                S.MoveNext()
            End While
            Return Lista
        Catch ex As Exception
            Call Me.TrataError(ex, "Leer_RolProceso")
            Return Lista
        End Try
    End Function

End Class
