''' <summary>
''' Holds one search definition from the BUSQUEDA table and what depends on it. LoadXRow copies the
''' current row into the fields, and LoadXId fetches a row by numeric id and passes it to LoadXRow.
''' The related first-glance attribute and catalog form are loaded on first property access and
''' cached, and LoadXRow clears both caches so they follow the new row. GetListaIDSResultadoBusqueda
''' runs the stored SQL after variable substitution that can use the cached form. The shared
''' BusquedasXTabla lists the searches for a data table, then drops those that PC_BUSQUEDA_FILTRO
''' does not authorise for the current contract.
''' </summary>
<Serializable()> _
Public Class cBusqueda
    Inherits cClaseBaseConCCom
#Region "Propiedades"
    '! [Campo]
    '!IdCampo     : pId
    ' [Entidad]
    '!NombreCampo : Id
    '!TipoDato    : Integer
    '!Key         : True
    '!Req         : True
    Protected pId As String = String.Empty
    Public Texto As String = String.Empty
    Public NBTablaDatos As String = String.Empty
    Public NBTablaBusqueda As String = String.Empty
    Public CatalogFormularioDesigner As String = String.Empty
    'Propiedad temporal
    Public Nombreformulario As String = String.Empty
    Public SelectBusqueda As String = String.Empty
    '!No BD
    Public IdPrimervistazoAtributo As String = String.Empty
    ''' <summary>
    ''' Cache for PrimerVistazoAtributo, built from IdPrimervistazoAtributo and reset to Nothing by
    ''' LoadXRow.
    ''' </summary>
    Protected pPrimervistazoAtributo As cPrimerVistazoAtributo = Nothing
    Public IdPrimerVistazoCarpeta As String = String.Empty

    ''' <summary>
    ''' Cache for FormularioBusqueda, built from CatalogFormularioDesigner;
    ''' CargaDatosDelFormularioDeBusqueda and GetListaIDSResultadoBusqueda read this field directly,
    ''' so they only see a form once the property has been read.
    ''' </summary>
    Protected pFormularioBusqueda As cCatalogFormulario = Nothing

#End Region

#Region "Constructor"
    Sub New(ByRef Com As cComunArea)
        MyBase.New(Com)
    End Sub
#End Region

#Region "Accessor"
    Public ReadOnly Property Id() As String
        Get
            Return pId
        End Get
    End Property
    Public ReadOnly Property PrimerVistazoAtributo() As cPrimerVistazoAtributo
        Get
            ' Loads only when an id is set. A failed LoadXId leaves the cache empty, so the next
            ' access tries the load again.
            If pPrimervistazoAtributo Is Nothing And IdPrimervistazoAtributo <> "" Then
                pPrimervistazoAtributo = New cPrimerVistazoAtributo(MiCom, Nothing)
                If Not pPrimervistazoAtributo.LoadXId(IdPrimervistazoAtributo) Then
                    pPrimervistazoAtributo = Nothing
                End If
            End If
            Return pPrimervistazoAtributo
        End Get
    End Property
#End Region

#Region "LoadXRow/LoadXId"
    Public Function LoadXRow(ByRef Sel As _Comunes.cSelect_) As Boolean
        Try
            ' LoadXRow reads the row under the cursor and never advances it; callers such as
            ' BusquedasXTabla call MoveNext themselves.
            If Sel.EOF Then
                Return False
            End If
            pId = Sel.Campo("Id").ToString()
            Texto = Sel.Campo("Texto").ToString()
            NBTablaDatos = Sel.Campo("NBTablaDatos").ToString()
            NBTablaBusqueda = Sel.Campo("NBTablaBusqueda").ToString()
            CatalogFormularioDesigner = Sel.Campo("CatalogFormularioDesigner").ToString()
            ' Cleared so the form is reloaded for the designer name of the new row and not kept
            ' from an earlier load.
            pFormularioBusqueda = Nothing
            SelectBusqueda = Sel.Campo("SelectBusqueda").ToString()
            ' CampoSiExiste with default "" lets rows without these optional columns still load,
            ' leaving the related ids empty.
            IdPrimervistazoAtributo = Sel.CampoSiExiste("PrimerVistazoAtributo", "").ToString()
            pPrimervistazoAtributo = Nothing
            IdPrimerVistazoCarpeta = Sel.CampoSiExiste("PrimerVistazoCarpeta", "").ToString()
            Return True
        Catch ex As Exception
            Me.TrataError(ex, "LoadXRow")
            Return False
        End Try
    End Function

    Public Function LoadXId(ByVal IdBusqueda As String) As Boolean
        Try
            If _Comunes.cUtilCadena.IsNull(IdBusqueda) Then
                Return False
            End If
            ' CInt makes non-numeric ids throw, which the Catch turns into False; a numeric id is
            ' normalised, so "007" is queried as 7.
            Dim SelId As _Comunes.cSelect_ = Me.BaseDatos.Select_AllColumnsXId("BUSQUEDA", -1, "ID", CStr(CInt(IdBusqueda)), _Comunes.cQueryGen.eTipoDato.CampoEntero, -1, _Comunes.CDebugItem.eTipoCodigo.Bd, DbgInfo("LoadXId", IdBusqueda))
            Dim Cargado As Boolean = Me.LoadXRow(SelId)
            ' LoadXRow catches its own errors, so the selection is always closed here once it was
            ' opened.
            SelId.Close()
            Return Cargado
        Catch ex As Exception
            Me.TrataError(ex, "LoadXId:" & IdBusqueda)
            Return False
        End Try
    End Function

#End Region

#Region "Formulario de inferfaz a mostrar en el resultado de la búsqueda"

    Public ReadOnly Property FormularioBusqueda() As cCatalogFormulario
        Get
            ' Only loads when a designer name exists; after a failed load the field stays Nothing
            ' and each later access retries.
            If pFormularioBusqueda Is Nothing And CatalogFormularioDesigner <> "" Then
                Me.CargarFormularioBusqueda("")
            End If
            Return pFormularioBusqueda
        End Get
    End Property

    Private Sub CargarFormularioBusqueda(Optional ByVal aIdcontrato As String = "")
        Try
            pFormularioBusqueda = New cCatalogFormulario(MiCom)
            ' The fourth argument is True only for a non-empty contract id; the property passes
            ' "", so it is False on that path.
            If Not pFormularioBusqueda.LoadXNombre(Me.CatalogFormularioDesigner, Nothing, True, CBool(IIf(aIdcontrato <> "" And aIdcontrato IsNot Nothing, True, False)), aIdcontrato, String.Empty, True) Then
                pFormularioBusqueda = Nothing
            End If
        Catch ex As Exception
            Me.TrataError(ex, "CargarFormularioBusqueda")
        End Try
    End Sub

    'Carga los datos que hubiera del registro de detalle del formulario de búsqueda.
    'Si no existe crea un registro.
    Public Function CargaDatosDelFormularioDeBusqueda(ByVal aIDcontrato As String) As Boolean
        Try
            ' Checks the field, not the property, so FormularioBusqueda must have been read first
            ' or this returns False.
            If pFormularioBusqueda Is Nothing Or aIDcontrato = "" Then
                Return False
            End If

            Dim Error_ As Boolean = False

            If Not Me.FormularioBusqueda.CargarDatosDelformularioXId(aIDcontrato, False, False, False) Then
                'Se produjo un error de carga
                Error_ = True
            End If

            ' When loading failed or no detail row exists, a row holding only the contract id in
            ' the form's id column is inserted and the data loaded again; the result of that
            ' second load is returned. A non-numeric contract id throws in CInt and ends in False.
            If Me.FormularioBusqueda.SinRegistroDeDatos Or Error_ Then
                'Generar el registro
                Dim Q As _Comunes.cQueryGen = Me.BaseDatos.NewQueryGenerator()
                Q.Table = Me.FormularioBusqueda.TablaDatos
                Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Insert
                Q.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PCONT", CInt(aIDcontrato), _Comunes.cQueryGen.eTipoDato.CampoEntero, Me.FormularioBusqueda.NbCampoID))
                Q.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.Bd
                Q.DbgInfo = DbgInfo("CargaDatosDelFormularioDeBusqueda", "CONTRATO=" & aIDcontrato)
                Q.Build_And_Execute_Insert()
                Return Me.FormularioBusqueda.CargarDatosDelformularioXId(aIDcontrato, False, False, False)
            Else
                Return True
            End If

        Catch ex As Exception
            Me.TrataError(ex, "CargaFormularioDeBusqueda")
            Return False
        End Try
    End Function

#End Region

    'Ejecuta la select de búsqueda y devuelve la lista de IDS (string separado por comas)
    Public Function GetListaIDSResultadoBusqueda() As String
        Try
            If _Comunes.cUtilCadena.IsNull(SelectBusqueda) Then
                Return String.Empty
            End If
            ' pFormularioBusqueda may be Nothing here, in which case the substitution gets no form
            ' to draw values from.
            Dim SelBusqueda As String = cUtilSustituirVariables.SustituirVariables(MiCom, Me.SelectBusqueda, Nothing, "", Nothing, pFormularioBusqueda, cDatoProceso.eModoSqlValue.AniadirComillas, True, True, True, 0)
            Dim Sel As _Comunes.cSelect_ = Nothing
            Try
                ' A query that cannot be opened yields an empty list without going through
                ' TrataError.
                Sel = New _Comunes.cSelect_(Me.BaseDatos, SelBusqueda)
            Catch ex As Exception
                Return String.Empty
            End Try
            Dim rtn As String = String.Empty
            While Not Sel.EOF
                ' Only the first column is used; rows 4, 9 and 12 build "4,9,12," and the trailing
                ' comma is cut below to give "4,9,12".
                rtn = rtn & Sel.Campo(0).ToString() & ","
                Sel.MoveNext()
            End While
            Sel.Close()
            If rtn <> "" Then
                rtn = rtn.Substring(0, rtn.Length - 1)
            End If
            Return rtn
        Catch ex As Exception
            Me.TrataError(ex, "GetListaIDSResultadoBusqueda")
            Return ""
        End Try
    End Function

#Region "Métodos estáticos"

    Public Shared Function BusquedasXTabla(ByVal acom As cComunArea, ByVal aNBTabla As String, Optional ByVal IdRepositorio As String = "") As Collection
        Try
            Dim rtn As New Collection
            ' The repository filter is applied only when the column exists; otherwise
            ' IdRepositorio is ignored and every search for the table is listed.
            Dim bExisteCampoREPOSITORIO As Boolean = acom.BaseDatos.ExisteColumna("REPOSITORIO", "BUSQUEDA")

            Dim Q As _Comunes.cQueryGen = acom.BaseDatos.NewQueryGenerator()
            Q.Table = "BUSQUEDA"
            Q.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.IgL
            Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("NBTABLADATOS", _Comunes.cQueryGen.eTipoCond.Equal, Q.AddParam(New _Comunes.cQueryGen.cParam("PT", aNBTabla, _Comunes.cQueryGen.eTipoDato.CampoTexto))))
            If bExisteCampoREPOSITORIO Then
                ' An empty repository id selects searches with REPOSITORIO null; a non-numeric one
                ' throws in CInt and the method returns Nothing.
                If _Comunes.cUtilCadena.IsNull(IdRepositorio) Then
                    'Buscar las que no están asociadas a ningún repositiorio
                    Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("REPOSITORIO", _Comunes.cQueryGen.eTipoCond.IsNull))
                Else
                    'Buscar las de ese repositorio
                    Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("REPOSITORIO", _Comunes.cQueryGen.eTipoCond.Equal, Q.AddParam(New _Comunes.cQueryGen.cParam("PIDR", CInt(IdRepositorio), _Comunes.cQueryGen.eTipoDato.CampoEntero))))
                End If
            End If
            Q.OrderBy.Add(New _Comunes.cQueryGen.cExpCol("TEXTO"))
            Q.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.Bd
            Q.DbgInfo = "cBusqueda|BusquedasXTabla(" & aNBTabla & ")"
            Dim Sel As _Comunes.cSelect_ = Q.Build_And_Execute_Select()
            While Not Sel.EOF
                Dim BE As New cBusqueda(acom)
                ' The Collection is keyed by Id, so the Contains check skips repeated ids that Add
                ' would reject.
                If BE.LoadXRow(Sel) Then
                    If Not rtn.Contains(BE.Id) Then
                        rtn.Add(BE, BE.Id)
                    End If
                End If
                Sel.MoveNext()
            End While
            Sel.Close()
            'Nuevo 17/05/11
            pFiltrarBusquedas(acom, aNBTabla, rtn)

            Return rtn
        Catch ex As Exception
            ' Any failure gives Nothing rather than an empty Collection, so callers must test for
            ' it.
            Return Nothing
        End Try
    End Function

    'Les pasamos la lista de bísquedas y eliminará del listado las que NO estén autorizadas.
    Protected Shared Function pFiltrarBusquedas(ByVal acom As cComunArea, ByVal aNBTabla As String, ByRef Listabusquedas As Collection) As Boolean
        ' The authorisation string is "*" or a run of bracketed ids such as "[3][7]"; an empty
        ' string means none is authorised.
        Dim Busqueda As String = pGetBusquedasAutorizadas(acom, aNBTabla)
        'Ahora si alguna de las búsquedas de la lista no está autorizada las quitamos
        If Busqueda.Trim() = "*" Then
            Return True 'Las tienen todas Wow!
        End If
        ' Each search whose "[Id]" token is absent is removed by key. With "[3][7]" and searches
        ' 3, 5 and 7, only 5 goes. The brackets stop id 1 from matching "[12]". Only the "*" path
        ' sets a return value, so the function otherwise returns False.
        For Each B As cBusqueda In Listabusquedas
            If Not Busqueda.Contains("[" & B.Id & "]") Then
                If Listabusquedas.Contains(B.Id) Then
                    Listabusquedas.Remove(B.Id)
                End If
            End If
        Next
    End Function

    Protected Shared Function pGetBusquedasAutorizadas(ByVal acom As cComunArea, ByVal aNBTabla As String) As String
        Try
            Dim rtn As String = String.Empty

            'Llamar al procedimiento si existe
            If Not acom.BaseDatos.ExisteElProcedimiento("PC_BUSQUEDA_FILTRO") Then
                Return "*" 'Si no existe el PC, no hay que filtrar, así se ve todo.
            End If

            ' The procedure gets the current contract id as its only argument.
            Dim SQL As String = "EXEC dbo.PC_BUSQUEDA_FILTRO " & CStr(acom.MiContratoId)
            Dim Sel As New _Comunes.cSelect_(acom.BaseDatos, SQL)
            If Sel.EOF Then
                Return String.Empty
            End If
            While Not Sel.EOF
                Dim id As String = Sel.Campo(0).ToString.Trim
                'IF PC=ALL BREAK
                If id = "*" Then
                    Sel.Close()
                    Return "*"
                End If

                ' Blank ids and ids already added are skipped, so each id appears in the string
                ' once.
                If id <> "" And Not rtn.Contains("[" & id & "]") Then
                    'rtn=rtn trim +[id]
                    rtn = rtn & "[" & id & "]"
                End If

                Sel.MoveNext()
            End While
            Sel.Close()
            Return rtn
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

#End Region

End Class
