''' <summary>
''' Provides a role whose contracts come from a group of roles. cCatalogRolGrupo first asks the base
''' lookup. If that lookup yields no contracts, it builds a cGrupoRoles keyed by its own Id_Tipo.
''' cGrupoRoles reads the member role types linked to that group from the database, creating one
''' role object per row with the row's weight. Its ContratosRol merges the contracts of every
''' member, keyed by contract id, so a contract shared by several members appears once. LoadXId
''' remembers the group id and process of its last read and rereads only when either changes or
''' nothing has been loaded yet.
''' </summary>
<Serializable()> _
Public Class cCatalogRolGrupo
    Inherits cCatalogRol
    Public Sub New(ByVal c As cComunArea)
        MyBase.New(c)
    End Sub

    ''' <summary>
    ''' When the source is also a group role, the same cGrupoRoles instance is shared by reference,
    ''' so both roles see any later reload of it.
    ''' </summary>
    Public Sub New(ByRef OtroRol As cCatalogRol)
        MyBase.New(OtroRol)
        If TypeOf OtroRol Is cCatalogRolGrupo Then
            Me.pGrupoRoles = CType(OtroRol, cCatalogRolGrupo).pGrupoRoles
        End If
    End Sub
    Protected pGrupoRoles As cGrupoRoles = Nothing

    Public Overrides ReadOnly Property ContratosRol() As Collection
        Get
            'primero lanzamos la promesa del empleado

            MyBase.Leer_Roles()

            ' Contracts found by the base lookup take precedence over the group. After the group
            ' result has been cached in pContratosRol, later reads return it here, unless it is
            ' empty.
            If pContratosRol.Count > 0 Then
                Return pContratosRol
            End If

            'Definimos la propiedad de GrupoRoles
            If pGrupoRoles Is Nothing Then
                ' The group is loaded lazily, only on the first read that finds no direct
                ' contracts.
                Leer_RolesDelGrupo()
            End If

            If pGrupoRoles Is Nothing Then
                Return Nothing
            Else
                Me.pContratosRol = pGrupoRoles.ContratosRol
                ' Each read of cGrupoRoles.ContratosRol builds a new Collection, so the value
                ' returned is a separate instance from the one just stored in pContratosRol.
                Return pGrupoRoles.ContratosRol
            End If

        End Get
    End Property


    Public ReadOnly Property IdGrupo() As Object
        Get
            ' This is the same value that Leer_RolesDelGrupo passes to cGrupoRoles as the group
            ' key.
            Return Me.Id_Tipo
        End Get
    End Property

    Public Function Leer_RolesDelGrupo() As Boolean
        '---------------------------------------------------
        'Función: Leer_RolesDelGrupo
        '---------------------------------------------------------------------------------------
        Try

            ' A fresh cGrupoRoles is created on every call, so the cache inside LoadXId never
            ' carries over between calls made from here.
            pGrupoRoles = New cGrupoRoles(MiCom)
            pGrupoRoles.LoadXId(Me.Id_Tipo, MiProceso)

            ' This is True whenever no exception occurs, because pGrupoRoles was just assigned,
            ' even if LoadXId found no roles.
            Return Not pGrupoRoles Is Nothing

        Catch ex As Exception
            TrataError(ex, "Leer_RolesDelGrupo")
            Return False
        End Try

    End Function
End Class

<Serializable()> _
Public Class cGrupoRoles
    Inherits cClaseBaseConCCom

    ''' <summary>
    ''' This stays Nothing until a read succeeds. Members are keyed by role Id.
    ''' </summary>
    Protected pRolesDelGrupo As Collection = Nothing

    ''' <summary>
    ''' IdGrupo and MiProceso hold the key of the last load, which LoadXId compares against.
    ''' </summary>
    Public IdGrupo As String = String.Empty
    Public MiProceso As cProceso = Nothing

    Public Sub New(ByVal c As cComunArea)
        MyBase.New(c)
    End Sub

    Public Function LoadXId(ByVal aIdGrupo As String, Optional ByRef aProceso As cProceso = Nothing) As Boolean
        Try
            ' Or evaluates all three tests, and the process is compared by reference. Example: the
            ' first call with "7" reads because nothing is loaded; a second call with "7" and the
            ' same process skips the read; a call with "8" reads again.
            If pRolesDelGrupo Is Nothing Or aIdGrupo <> IdGrupo Or aProceso IsNot MiProceso Then
                Leer_RolesDelGrupo(BaseDatos, aIdGrupo, aProceso)
            End If

            ' The key is recorded even after a failed read. Because pRolesDelGrupo is then
            ' Nothing, the next call reads again anyway.
            IdGrupo = aIdGrupo
            MiProceso = aProceso

            Return Not pRolesDelGrupo Is Nothing
        Catch ex As Exception
            ' After an error the function falls through and returns the Boolean default, False.
            TrataError(ex, "LoadXId")

        End Try
    End Function

    ''' <summary>
    ''' The group id must convert to Integer. Errors are reported, return False and leave
    ''' pRolesDelGrupo as Nothing.
    ''' </summary>
    Public Function Leer_RolesDelGrupo(ByVal aBd As _Comunes.cbasedatos, ByVal aIdGrupo As String, Optional ByRef aProceso As cProceso = Nothing) As Boolean
        '---------------------------------------------------
        'Función: Leer_RolesDelGrupo
        '---------------------------------------------------------------------------------------
        Dim amiselect As _Comunes.cSelect_ = Nothing
        Try

            Dim mSeleccion As _Comunes.cQueryGen = NewQueryGen

            ' This selects each role type ID, with the PESO from the link table, joined on CTR.ID
            ' = GTRTR.CATALOG_TIPOROL and filtered by the group passed as a parameter.
            mSeleccion.Table = MiCom.DataModel.WF_CATALOG_TIPOROL
            mSeleccion.AliasAs = "CTR"
            mSeleccion.Columnas.Add(New _Comunes.cQueryGen.cExpCol("ID", , "CTR"))
            mSeleccion.Columnas.Add(New _Comunes.cQueryGen.cExpCol("PESO", , "GTRTR"))
            mSeleccion.AddJoin(New _Comunes.cQueryGen.cJoin("GTRTR", MiCom.DataModel.WF_GRUPOTIPOROL_TIPOROL, _Comunes.cQueryGen.eTipoJoin.cInnerJoin)).OnCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("CTR.ID=GTRTR." & _
                                                                                                                                            "CATALOG_TIPOROL"))
            mSeleccion.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("CATALOG_GRUPOTIPOROL", , "GTRTR"), _
                                                                                   _Comunes.cQueryGen.eTipoCond.cIgual, _
                                                                                   mSeleccion.AddParam(New _Comunes.cQueryGen.cParam("PGRUPO", CInt(aIdGrupo), _Comunes.cQueryGen.eTipoDato.cInteger))))

            mSeleccion.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.cEnDesarrollo
            mSeleccion.DbgInfo = DbgInfo("Leer_RolesDelGrupo", "IdGrupo=" & aIdGrupo)

            amiselect = mSeleccion.Build_And_Execute_Select()
            pRolesDelGrupo = New Collection
            Dim x As Boolean

            While Not amiselect.EOF
                ' Rows for which no role object can be built are skipped silently.
                Dim mRolDelGrupo As cCatalogRol = cCatalogRol.GetApropiateRolObject(MiCom, amiselect.Campo("Id").ToString, aProceso)
                If Not mRolDelGrupo Is Nothing Then
                    mRolDelGrupo.Peso = CInt(amiselect.CampoNum("Peso", 1))
                    ' If a role Id repeats, the first row is kept along with its weight, and the
                    ' later object is discarded.
                    x = pRolesDelGrupo.Contains(mRolDelGrupo.Id)
                    If Not x Then
                        pRolesDelGrupo.Add(mRolDelGrupo, mRolDelGrupo.Id)
                    End If
                End If
                amiselect.MoveNext()
            End While

            Return True

        Catch ex As Exception
            TrataError(ex, "Leer_RolesDelGrupo", "", True)
            pRolesDelGrupo = Nothing
            Return False
        Finally
            ' The cursor is closed on both success and failure.
            If amiselect IsNot Nothing Then amiselect.Close()
        End Try

    End Function

    ''' <summary>
    ''' This returns Nothing when the group has not been loaded. Example: member A has contracts
    ''' {10,11} and member B has {11,12}; the result is {10,11,12}, with contract 11 taken from A.
    ''' </summary>
    Public ReadOnly Property ContratosRol() As Collection
        Get

            Try
                'lista de responsables

                If pRolesDelGrupo Is Nothing Then Return Nothing

                Dim mol As New Collection

                'Recorremos los roles y creamos una colección de contratos de rol
                For Each mci As cCatalogRol In pRolesDelGrupo
                    ' If a member is itself a cCatalogRolGrupo, this call loads and merges that
                    ' member's own group.
                    Dim mColRol As Collection = mci.ContratosRol
                    If Not mColRol Is Nothing Then
                        For Each mRolInfo As cContratoRolInfo In mColRol
                            If Not mol.Contains(mRolInfo.IdContrato) Then
                                'Si hay un rol dinámico en el grupo de roles
                                ' vamos incluyendo los distintos contratos asociados a cada rol
                                mol.Add(mRolInfo, mRolInfo.IdContrato)
                            End If
                        Next

                    End If
                Next

                Return mol

            Catch ex As Exception
                ' After an error the property returns Nothing.
                TrataError(ex, "ContratosRol(Property)")

            End Try
        End Get
    End Property
End Class
