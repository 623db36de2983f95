' Lazily loads the form data types from the database and caches them in a Collection keyed by ID
' text. GetBTipo takes the enum member or its numeric text, loads on first use, and returns
' Nothing for an ID that is not cached.
Imports _Comunes

<Serializable>
Public Class cCatalogFormularioTiposDeDatosPredefinidos
    Inherits cClaseBaseConCCom
    ''' <summary>
    ''' Nothing means not yet loaded. The load replaces it with a new Collection before querying, so
    ''' after a failed query the empty or partial collection stays and is not reloaded.
    ''' </summary>
    Protected pTipos As Collection = Nothing
#Region "Construir"
    Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)

    End Sub
#End Region
    Public Function GetBTipo(ByVal aIdTipo As eTipoCampoformulario) As cCatalogFormularioTipoDatos
        ' The enum is turned into its integer text; a member whose value is 7 looks up key "7".
        Return Me.GetBTipo(CInt(aIdTipo).ToString)
    End Function
    Public Function GetBTipo(ByVal aIdTipo As String) As cCatalogFormularioTipoDatos
        If pTipos Is Nothing Then Me.pCargarTipos()
        If pTipos.Contains(aIdTipo) Then
            Return CType(pTipos(aIdTipo), cCatalogFormularioTipoDatos)
        End If
        Return Nothing

    End Function
    Public Sub pCargarTipos()
        Me.pCargarTipos_XBD()
    End Sub
    Public Sub pCargarTipos_XBD()
        Try
            Dim Q = NewQueryGen
            pTipos = New Collection
            With Q
                .Table = Me.MiCom.DataModel.CATALOGFORMULARIOTIPODATOS
                ' The query selects only the rows whose ID equals the Lista member.
                .WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("ID", cQueryGen.eTipoCond.Igual, CInt(eTipoCampoformulario.Lista)))
                .DbgInfo = DbgInfo("pCargarTipos_XBD")
                .DbgTipo = _Comunes.CDebugItem.eTipoCodigo.Modelo
                Dim [aS] = .Build_And_Execute_Select
                Dim a As cCatalogFormularioTipoDatos
                Dim k As String
                While Not [aS].EOF
                    a = New cCatalogFormularioTipoDatos(Me.MiCom)
                    k = [aS].CampoNum("ID", Nothing).ToString
                    ' Rows whose ID text is already cached, or that load2_Row rejects, are
                    ' skipped. The entry is keyed by a.Id, which must match the ID text for
                    ' GetBTipo to find it.
                    If Not pTipos.Contains(k) Then
                        If a.load2_Row([aS]) Then
                            pTipos.Add(a, a.Id)
                        End If
                    End If
                    [aS].MoveNext()
                End While
            End With
        Catch ex As Exception
            ' Errors are reported and not rethrown, so the callers continue with whatever was
            ' loaded.
            TrataError(ex, "pCargarTipos", "", False)
        End Try

    End Sub

End Class
