' Builds the SQL for an activity list and holds two small data records for activities and agenda
' entries. cListaActividades keeps the query as separate fragments (select, where, extra
' condition, order, variables), and each setter marks the list as touched. SqlCompleta wraps the
' base query in a DEFAULT_LISTAACTIV derived table and joins one subquery per workflow form found
' for the listed activities. Sel runs that SQL once, on first access, through a manually paged
' select, with page size and timeout taken from configuration settings. cAgendaInfo fills its
' dates, subject and process or phase fields from the current row of a cSelect_.
Imports _Comunes

<Serializable()> Public Class cListaActividades
    Inherits cClaseBaseConCCom
    ''' <summary>
    ''' Same text as the derived-table alias written literally in SqlCompleta and in the ON clause
    ''' built by pForm2SQLAux, so renaming one without the others breaks the joins.
    ''' </summary>
    Public Const DEFAULT_LISTAACTIV As String = "DEFAULT_LISTAACTIV"
    Public Const ID_TABLE As String = "LISTAACTIVTABLE"
    Public Const ID_TDCHECK As String = "ATDCHECK"
    Public Const ID_CHECKSELECTEDROW As String = "CHKSELECTEDROW_" 'lugo añadir ID_CHECKSELECTEDROW & fila.id
    Public Const ID_TDOPENNEWWINDOW As String = "ATDOPENNEWWINDOW"
    Public Const ID_BTNOPENNEWWINDOW As String = "BTNOPENNEWWINDOW_" 'lugo añadir ID_BTNOPENNEWWINDOW & fila.id
    Public Const ID_MARCESEGUIMIENTOROW As String = "MARCESEGUIMIENTOROW_" 'lugo añadir ID_MARCESEGUIMIENTOROW & fila.id
    Public Const ID_TDMARCA As String = "ATDMARCA"
    Public Id As String = String.Empty
    Protected pSelSQL As String = String.Empty
    ''' <summary>
    ''' Cached query result, Nothing until Sel is first read; TotalPaginas, TotalRegistros and Count
    ''' return 0 while it is Nothing and never run the query themselves.
    ''' </summary>
    Protected pSel As cSelectPaginacionManual_ = Nothing
    Protected pSelCount As Integer = 0
    Protected pSqlSelect As String = String.Empty
    Protected pSQlWhere As String = String.Empty
    Protected pSqlGroup As String = String.Empty
    Protected pSqlFromGroup As String = String.Empty
    Protected pSqlVariables As String = String.Empty
    Protected pSqlAdicionalCond As String = String.Empty
    Protected pSqlOrder As String = String.Empty
    Public Columnas As New Collection
    Public ColumnasXNombre As New Collection
    Public ColumnaId As String
    Public SeleccionarRows As Boolean = False
    Public SelectedRowIdex As Integer
    Public SelectedRowId As String
    Public OnClientSelect As String
    Protected pNombreForm As String = String.Empty
    Protected pForm As cCatalogFormulario = Nothing 'Sólo necesario si se usa como ORIGEN
    ''' <summary>
    ''' Join clauses keyed by form name, while the Alt collection holds the loaded
    ''' cCatalogFormulario objects under the same keys; both stay Nothing until SqlCompleta first
    ''' calls pCargarFomularios.
    ''' </summary>
    Protected pListaDeFormularios As Collection = Nothing
    Protected pListaDeFormulariosAlt As Collection = Nothing
    Public NumeroResultados As Integer = 0
    Protected pPaginaActual As Integer = 1
    Public UltimoOrden As String = String.Empty
    Public UltimoAsc As Boolean = True
    Public PaginacionDeshabilitadaLocalmente As Boolean = False
    ''' <summary>
    ''' Set to True by each SQL fragment setter and by NombreForm; this class has no code that sets
    ''' it back to False.
    ''' </summary>
    Protected pTocado As Boolean = False

    Public Sub New(ByRef Com As cComunArea)
        MyBase.New(Com)
    End Sub

    ''' <summary>
    ''' Gives 0 (no paging) when paging is switched off locally, when the setting is not enabled, or
    ''' when converting its value throws; Val keeps the leading number, so "25 filas" gives 25 and
    ''' "abc" gives 0.
    ''' </summary>
    Public ReadOnly Property TamanioPagina() As Integer
        Get
            If PaginacionDeshabilitadaLocalmente Then
                Return 0
            Else
                If MiCom.Habilitado("LISTAACTIVIDADES_PAGINAR_RESULTADOS") Then
                    Try
                        Return CInt(Val(MiCom.Get_ConfigValue2("LISTAACTIVIDADES_PAGINAR_RESULTADOS")))
                    Catch ex As Exception
                        Return 0
                    End Try
                Else
                    Return 0
                End If

            End If
        End Get
    End Property
    ''' <summary>
    ''' A zero or negative configured size both count as no paging.
    ''' </summary>
    Public ReadOnly Property PaginarResultados() As Boolean
        Get
            Return (TamanioPagina > 0)
        End Get
    End Property
    Public Property PaginaActual() As Integer
        Get
            Return pPaginaActual
        End Get
        Set(ByVal value As Integer)
            Me.pPaginaActual = value
        End Set
    End Property
    Public ReadOnly Property TotalPaginas() As Integer
        Get
            If pSel Is Nothing Then
                Return 0
            Else
                Return pSel.PageCount
            End If
        End Get
    End Property
    Public ReadOnly Property TotalRegistros() As Integer
        Get
            If pSel Is Nothing Then
                Return 0
            Else
                Return pSel.Count
            End If

        End Get
    End Property

    ''' <summary>
    ''' The query runs once, on first access, and only if pSelSQL is set (from SqlCompleta when
    ''' empty). The timeout stays -1 unless the setting is enabled, and then its value must be
    ''' integer text.
    ''' </summary>
    Public ReadOnly Property Sel() As cSelectPaginacionManual_
        Get
            ' The fragments are read only at this first access; pSel is then cached, so fragment
            ' changes made afterwards do not change the result.
            If pSel Is Nothing And cUtilCadena.IsNull(pSelSQL) Then pSelSQL = SqlCompleta
            If pSel Is Nothing And Not cUtilCadena.IsNull(pSelSQL) Then
                '' Lanzo la consulta
                Dim TimeOut As Integer = -1
                If (MiCom.Habilitado("PRIMERVISTAZO_CONSULTA_TIMEOUT")) Then
                    TimeOut = CType(MiCom.Get_ConfigValue2("PRIMERVISTAZO_CONSULTA_TIMEOUT"), Integer)
                End If
                ' The SQL passed here is the full SqlCompleta text, with the form joins and any
                ' variable prefix.
                pSel = New cSelectPaginacionManual_(Me.BaseDatos, pSelSQL, True, "ID", TimeOut)
            End If
            Return pSel
        End Get
    End Property

    Public ReadOnly Property SqlBasica() As String
        Get
            ' Only select, where, extra condition and order are joined, without variables or form
            ' joins; empty fragments just leave extra spaces.
            Return pSqlSelect & " " & pSQlWhere & " " & pSqlAdicionalCond & " " & pSqlOrder


        End Get
    End Property
    '' Lo he puesto distinto a cook, por si quisiera cambiar algo...
    Public ReadOnly Property Tocado() As Boolean
        Get
            Return pTocado
        End Get
    End Property

    Public Property SqlSelect() As String
        Get
            Return pSqlSelect
        End Get
        Set(ByVal value As String)
            pSqlSelect = value
            pTocado = True
        End Set
    End Property

    Public Property SqlWhere() As String
        Get
            Return pSQlWhere
        End Get
        Set(ByVal value As String)
            pSQlWhere = value
            pTocado = True
        End Set
    End Property

    Public Property SqlAdicionalcond() As String
        Get
            Return pSqlAdicionalCond
        End Get
        Set(ByVal value As String)
            pSqlAdicionalCond = value
            pTocado = True
        End Set
    End Property
    Public Property SqlOrder() As String
        Get
            Return pSqlOrder
        End Get
        Set(ByVal value As String)
            pSqlOrder = value
            pTocado = True
        End Set
    End Property
    Public Property SqlGroup() As String
        Get
            Return pSqlGroup
        End Get
        Set(ByVal value As String)
            pSqlGroup = value
            pTocado = True
        End Set
    End Property
    Public Property SqlFromGroup() As String
        Get
            Return pSqlFromGroup
        End Get
        Set(ByVal value As String)
            pSqlFromGroup = value
            pTocado = True
        End Set
    End Property
    Public Property SqlVariables() As String
        Get
            Return pSqlVariables
        End Get
        Set(ByVal value As String)
            pSqlVariables = value
            pTocado = True
        End Set
    End Property

    Public Property NombreForm() As String
        Get
            Return pNombreForm
        End Get
        Set(ByVal value As String)
            pNombreForm = value
            pTocado = True
        End Set
    End Property

    Public ReadOnly Property Form() As cCatalogFormulario
        Get
            If pForm Is Nothing Then
                If cUtilCadena.IsNull(pNombreForm) Then
                    Return Nothing
                Else
                    pForm = New cCatalogFormulario(MiCom)
                    If Not pForm.LoadXNombre(pNombreForm, Nothing, True, False, String.Empty, String.Empty, False) Then
                        pForm = Nothing
                    End If
                    Return pForm
                End If
            Else
                Return pForm
            End If
        End Get
    End Property

    ''' <summary>
    ''' With no form name, the form list comes from the data: the FROM part of pSqlSelect is reused
    ''' in an IN subquery over WF_PROCESO.AGENDA to find the distinct process catalogs of the listed
    ''' activities.
    ''' </summary>
    Protected Sub pCargarFomularios()
        ' Rellena pListaDeFormularios

        pListaDeFormularios = New Collection
        pListaDeFormulariosAlt = New Collection
        ''Monta la querie de formularios que se generara a partir de pSqlSelect.

        If NombreForm = "" Or (NombreForm Is Nothing) Then
            Dim PosDesde As Integer = pSqlSelect.ToUpper.IndexOf(" FROM ")
            Dim SqlInnerSelect As String = "SELECT DISTINCT VW_TAREA_TRABAJO_CORTA.ID FROM VW_TAREA_TRABAJO_CORTA"
            ' IndexOf gives -1 when " FROM " is missing, and then the inner select stays on the
            ' whole view; for "SELECT a FROM VW_TAREA_TRABAJO_CORTA JOIN X" it becomes "SELECT
            ' DISTINCT VW_TAREA_TRABAJO_CORTA.ID  FROM VW_TAREA_TRABAJO_CORTA JOIN X", and an
            ' unqualified Id is used when the view is not named after FROM.
            If PosDesde > 0 Then
                If pSqlSelect.Substring(PosDesde, pSqlSelect.Length - PosDesde).ToUpper.Contains("VW_TAREA_TRABAJO_CORTA") Then
                    SqlInnerSelect = "SELECT DISTINCT VW_TAREA_TRABAJO_CORTA.ID  " & pSqlSelect.Substring(PosDesde, pSqlSelect.Length - PosDesde)
                Else
                    SqlInnerSelect = "SELECT DISTINCT Id  " & pSqlSelect.Substring(PosDesde, pSqlSelect.Length - PosDesde)
                End If
            End If

            ' The where and extra condition go inside the subquery, so only processes of
            ' activities the list shows are counted; order is left out.
            Dim Sqlformularios As String = "SELECT DISTINCT CATALOG_PROCESO FROM WF_PROCESO WHERE AGENDA IN (" & SqlInnerSelect & " " & pSQlWhere & " " & pSqlAdicionalCond & ")"
            Dim SelForms As cSelect_ = Nothing
            SelForms = New cSelect_(Me.BaseDatos, Sqlformularios)
            '' Cargo un formulario por cada proceso...
            If Not SelForms.EOF Then
                Dim NombreProceso As String
                While Not SelForms.EOF
                    ' For catalog value 12 the form name is "WorkFlow12.VistaGeneral".
                    NombreProceso = "WorkFlow" & SelForms.Campo("Catalog_Proceso").ToString & ".VistaGeneral"
                    ' With several processes a LEFT JOIN keeps activities whose process lacks the
                    ' other forms; an inner join would drop those rows.
                    pForm2SQLAux(NombreProceso, IIf(SelForms.Count = 1, "JOIN", "LEFT JOIN"))
                    '' Si sólo hay un formulario, se hace un inner join, será más rápido que un left outer join
                    SelForms.MoveNext()
                End While
            End If

            ' Reached whether or not any rows came back.
            SelForms.Close()
        Else
            pForm2SQLAux(NombreForm, "JOIN")
        End If

    End Sub

    ''' <summary>
    ''' Turns a form's first-glance SQL into a joined subquery; forms without that SQL, or that fail
    ''' to load, add nothing. Adding a name already in the collections throws, and the error is
    ''' passed to TrataError and not rethrown.
    ''' </summary>
    Private Sub pForm2SQLAux(ByVal Nombreform As String, ByVal TipoJoin As String)
        Try

            Dim fr As New cCatalogFormulario(Me.MiCom)
            If fr.LoadXNombre(Nombreform, Nothing, False, False, String.Empty, String.Empty, True) AndAlso (fr.SqlCamposVista_OLD_ParaPrimerVistazo <> "") Then
                Dim StrSel As String = fr.SqlCamposVista_OLD_ParaPrimerVistazo
                ' Removes every "WHERE table.idfield=" occurrence, ignoring case, so the subquery
                ' no longer filters on one record.
                StrSel = Replace(StrSel, "WHERE " & fr.TablaDatos & "." & fr.NbCampoID & "=", "", 1, -1, CompareMethod.Text)

                ' For form "WorkFlow12.VistaGeneral" with id field ID this gives " LEFT JOIN (...)
                ' WorkFlow12_VistaGeneral ON WorkFlow12_VistaGeneral.ID=DEFAULT_LISTAACTIV.Id ",
                ' because dots cannot appear in the alias.
                StrSel = " " & TipoJoin & " (" & StrSel & ") " & fr.Nombre.Replace(".", "_") & " ON " & fr.Nombre.Replace(".", "_") & "." & fr.NbCampoID & "=DEFAULT_LISTAACTIV.Id "
                pListaDeFormularios.Add(StrSel, fr.Nombre)
                pListaDeFormulariosAlt.Add(fr, fr.Nombre)
            End If
        Catch ex As Exception
            TrataError(ex, "pForm2SQLAux", "", False)
        End Try

    End Sub

    Public ReadOnly Property SqlCompleta() As String
        Get
            Try

                Dim StrSql As String = String.Empty
                StrSql = StrSql & pSqlSelect & " " & pSQlWhere & " " & pSqlAdicionalCond
                ' The form joins are built only on the first call, so later fragment changes do
                ' not rebuild them.
                Dim OrderPorFuera As String = pSqlOrder
                ''Seleccionamos locales:
                If pListaDeFormularios Is Nothing Then pCargarFomularios()

                ' With no forms the plain query plus order is returned, and SqlVariables is not
                ' prepended on this path.
                If pListaDeFormularios Is Nothing Then
                    Return StrSql & " " & pSqlOrder
                End If
                If pListaDeFormularios.Count = 0 Then
                    Return StrSql & " " & pSqlOrder
                End If

                ' The base query becomes a derived table so that every form subquery can join on
                ' DEFAULT_LISTAACTIV.Id.
                StrSql = "SELECT DISTINCT * FROM (" & StrSql & ") DEFAULT_LISTAACTIV" & vbCrLf
                ' The view name is not visible outside the derived table, so "ORDER BY
                ' Vw_Tarea_trabajo_Corta.FECHA" becomes "ORDER BY DEFAULT_LISTAACTIV.FECHA",
                ' matched without regard to case.
                OrderPorFuera = Replace(pSqlOrder, "Vw_Tarea_trabajo_Corta.", "DEFAULT_LISTAACTIV.", 1, -1, CompareMethod.Text)
                For Each Formularios As String In pListaDeFormularios
                    StrSql = StrSql + vbCrLf + Formularios
                Next
                StrSql = StrSql & " " & OrderPorFuera

                ' Variables go first, on their own line, ahead of the wrapped SELECT.
                If Not cUtilCadena.IsNull(SqlVariables) Then
                    StrSql = SqlVariables & " " & vbCrLf & StrSql
                End If

                Return StrSql


            Catch ex As Exception
                ' Errors are passed to TrataError, and an empty string is returned in place of the
                ' SQL.
                Me.TrataError(ex, "Get:SqlCompleta", "", False)
                Return String.Empty
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Same value as TotalRegistros; reading it does not start the query.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            If pSel Is Nothing Then Return 0
            Return pSel.Count
        End Get
    End Property
End Class

''' <summary>
''' Plain id, name and text holder with no loading logic of its own.
''' </summary>
<Serializable()> Public Class cActividad
    Inherits cClaseBase
    Protected pId As String = String.Empty
    Protected pNombre As String = String.Empty
    Protected pTexto As String = String.Empty

    Public Property Nombre() As String
        Get
            Return pNombre
        End Get
        Set(ByVal value As String)
            pNombre = value
        End Set
    End Property
    Public Property Texto() As String
        Get
            Return pTexto
        End Get
        Set(ByVal value As String)
            pTexto = value
        End Set
    End Property

    Public Property Id() As String
        Get
            Return pId
        End Get
        Set(ByVal value As String)
            pId = value
        End Set
    End Property

End Class

<Serializable()> Public Class cAgendaInfo
    Public IdAgenda As String = String.Empty
    Public Fecha As New cALVAVEXFecha     ''Fecha de realización de la actividad
    Public FechaCreacion As New cALVAVEXFecha
    Public FechaFinal As New cALVAVEXFecha
    Public FechaAct As New cALVAVEXFecha

    Public Asunto As String = String.Empty
    Public Tipo As eCatalogAgenda = eCatalogAgenda.Actividad

    'Datos de Tipo de proceso:
    Public TipoProcesoId As String = String.Empty
    Public TipoProcesoNB As String = String.Empty
    Public FaseId As String = String.Empty
    Public FaseNb As String = String.Empty
    Public TipoFinal As String = String.Empty

    ''' <summary>
    ''' False both when no FechaFinal object exists and when it holds no date.
    ''' </summary>
    Public ReadOnly Property Finalizado() As Boolean
        Get
            If FechaFinal Is Nothing Then Return False
            Return Not FechaFinal.IsNothing
        End Get
    End Property

    ''' <summary>
    ''' Reads only the current row and does not move the cursor; returns False for a missing or
    ''' finished select, or when reading any field throws.
    ''' </summary>
    Public Function LoadXRow(ByVal Sel As cSelect_) As Boolean
        Try
            If Sel Is Nothing Then Return False
            If Sel.EOF Then Return False
            IdAgenda = Sel.Campo("ID").ToString
            ' Fields are assigned in order, so an exception partway through leaves the earlier
            ' fields updated while the function returns False.
            Fecha = New cALVAVEXFecha(Sel.Campo("FECHA"), "dd/MM/yyyy", Nothing)
            FechaCreacion = New cALVAVEXFecha(Sel.Campo("FNEW"), "dd/MM/yyyy", Nothing)
            Me.FechaAct = New cALVAVEXFecha(Sel.Campo("FACT"), "dd/MM/yyyy", Nothing)
            FechaFinal = New cALVAVEXFecha(Sel.Campo("FECHA_FINAL"), "dd/MM/yyyy", Nothing)
            Asunto = Sel.Campo("ASUNTO").ToString

            ' The current Tipo value is passed as the fallback to CampoNumSiExiste.
            Tipo = Sel.CampoNumSiExiste("TIPO", Tipo)
            TipoProcesoId = Sel.Campo("TIPOPROCESOID").ToString
            TipoProcesoNB = Sel.Campo("TIPOPROCESONB").ToString
            FaseId = Sel.Campo("FASEID").ToString
            FaseNb = Sel.Campo("FASENB").ToString
            TipoFinal = Sel.Campo("CATALOGTIPOFINAL").ToString
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
End Class
