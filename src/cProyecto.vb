''' <summary>
''' Holds one PROYECTO row with its responsible-person ids and loads its product and client on
''' demand through the Producto and Cliente properties, caching each until its id changes. LoadXId
''' fetches one row by id and hands the cursor to LoadXRow, which ProyectosXCliente also reuses for
''' every row of a client. ListaProyectosDisponibles builds lighter objects from a joined query,
''' filling NBClienteParaListaRapida so display text needs no extra client lookup.
''' NombreClienteYProyecto combines these for display, falling back to the lazily loaded Cliente
''' when the quick name is empty.
''' </summary>
<Serializable()> Public Class cProyecto
    Inherits cClaseBaseConCCom

    Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
    End Sub


    Protected pId As String = String.Empty
    Public Nombre As String = String.Empty
    Public Descripcion As String = String.Empty
    Public IdResponsable As String = String.Empty
    Public IdResponsableDocumental As String = String.Empty
    Public IdResponsableCliente As String = String.Empty
    Public IdResponsableFacturacion As String = String.Empty
    Public IdResponsableComercial As String = String.Empty
    Public IdProducto As String = String.Empty
    Protected pIdCliente As String = String.Empty
    Public NBClienteParaListaRapida As String = String.Empty
    ''' <summary>
    ''' Cache for the Cliente property; it is cleared whenever the IdCliente setter receives a
    ''' different id.
    ''' </summary>
    Protected pCliente As cCliente = Nothing
    Public Privado As Boolean = False

    Public Property Id As String
        Get
            Return pId
        End Get
        Set(ByVal Value As String)
            pId = Value
        End Set
    End Property
    Protected pProducto As cProducto = Nothing
    ''' <summary>
    ''' Loads the product on first access when IdProducto is set; a failed load leaves pProducto as
    ''' Nothing, so the next access tries again rather than caching the failure.
    ''' </summary>
    Public ReadOnly Property Producto As cProducto
        Get
            If pProducto Is Nothing And _Comunes.cUtilCadena.IsNotNull(IdProducto) Then
                pProducto = New cProducto(BaseDatos)
                If Not pProducto.LoadXId(IdProducto) Then
                    pProducto = Nothing
                End If
            End If
            Return pProducto
        End Get
    End Property

    Public Property IdCliente As String
        Get
            Return pIdCliente
        End Get
        Set(ByVal Value As String)
            ' Only a changed id drops the cached client, so assigning the same id keeps an already
            ' loaded cCliente.
            If Not Value = pIdCliente Then
                pIdCliente = Value
                pCliente = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the cached client, or loads it from pIdCliente; an empty id or a failed LoadXId
    ''' gives Nothing and caches nothing.
    ''' </summary>
    Public ReadOnly Property Cliente As cCliente
        Get
            If Not pCliente Is Nothing Then Return pCliente
            If _Comunes.cUtilCadena.IsNull(pIdCliente) Then Return Nothing
            pCliente = New cCliente(BaseDatos)
            If Not pCliente.LoadXId(pIdCliente) Then
                pCliente = Nothing
                Return Nothing
            End If
            Return pCliente
        End Get
    End Property

    ''' <summary>
    ''' CInt converts the id before the query, so a non-numeric id goes to the Catch and returns
    ''' False; an id with no row also returns False, since LoadXRow is then not called.
    ''' </summary>
    Public Function LoadXId(ByVal aIdProyecto As String) As Boolean
        'Carga en la clase propiedades desde
        'Cargar registro actual
        Try
            Dim aSel As _Comunes.cSelect_
            aSel = BaseDatos.Select_AllColumnsXId("PROYECTO", -1, "ID", CInt(aIdProyecto), _
            _Comunes.cQueryGen.eTipoDato.Numero, -1, _Comunes.CDebugItem.eTipoCodigo.Select6, DbgInfo("LoadXId", aIdProyecto))
            Dim aOk As Boolean = False
            If Not aSel.EOF Then
                aOk = LoadXRow(aSel)
            End If
            aSel.Close()
            Return aOk
        Catch ex As Exception
            TrataError(ex, "LoadXId(" & aIdProyecto & ")", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills the fields from the current row without advancing the cursor, which lets callers such
    ''' as ProyectosXCliente call MoveNext themselves.
    ''' </summary>
    Public Function LoadXRow(ByRef Sel As _Comunes.cSelect_) As Boolean
        'Carga en la clase propiedades desde
        'Cargar registro actual
        Try
            If Sel.EOF Then Return False
            Id = Sel.Campo("Id").ToString '"ID"
            Nombre = Sel.Campo("Nombre").ToString '"NOMBRE"
            Descripcion = Sel.Campo("Descripcion").ToString '"Descriptivo"
            IdResponsable = Sel.Campo("Responsable").ToString '"RESPON" 
            IdResponsableDocumental = Sel.Campo("ResponsableDocumental").ToString '"RESPDOC"
            IdResponsableCliente = Sel.Campo("ResponsableCliente").ToString '"RESPCLI"
            IdResponsableFacturacion = Sel.Campo("ResponsableFacturacion").ToString '"RESPFAC"
            IdResponsableComercial = Sel.Campo("ResponsableComercial").ToString '"RESPCOMERCIAL"
            IdProducto = Sel.Campo("Producto").ToString '"PRODUCTO"
            ' Goes through the property rather than the field, so a different client id discards
            ' the cached cCliente.
            IdCliente = Sel.Campo("Cliente").ToString '"CLIENTE"

            Privado = Sel.CampoBool("Privado")
            ' Clears the cached product so that Producto reloads it for the IdProducto just read.
            pProducto = Nothing

            Return True
        Catch ex As Exception
            TrataError(ex, "LoadXRow", "", False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Same filters as cProducto.ListaProductosDisponibles, without the product join, ordered by
    ''' client name and then project name; any failure, including a non-numeric contract or client
    ''' id in CLng, gives an empty Collection.
    ''' </summary>
    Public Shared Function ListaProyectosDisponibles( _
    ByVal aCom As cComunArea, _
    ByVal pAgeContratoID As String, _
    ByVal IdCliente As String) As Collection
        'Select PROYECTO.ID AS PROYECTOID,PROYECTO.NOMBRE AS PROYECTONB, CLIENTE.ID AS CLIENTEID, CLIENTE.RAZONSOCIAL AS CLIENTENB
        'From PROYECTO inner join RECURSO ON RECURSO.PROYECTO = PROYECTO.ID
        'WHERE PROYECTO.Estado <> 0 AND RECURSO.CONTRATO = @AGECONTRATOID 
        'ORDER BY PROYECTO.NOMBRE
        '@AGECONTRATOID
        Dim Sel As _Comunes.cSelect_ = Nothing
        Try
            Dim aColl As New Collection
            Dim aQuery As _Comunes.cQueryGen = aCom.BaseDatos.NewQueryGenerator
            aQuery.Columnas = _Comunes.cQueryGen._Str2ListOfColumns("PROYECTO.ID AS PROYECTOID,PROYECTO.NOMBRE AS PROYECTONB, CLIENTE.ID AS CLIENTEID, CLIENTE.RAZONSOCIAL AS CLIENTENB")
            aQuery.Table = "PROYECTO"
            Dim aJoin1 As New _Comunes.cQueryGen.cJoin(Nothing, "CLIENTE", _Comunes.cQueryGen.eTipoJoin.Inner)
            aJoin1.OnCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("CLIENTE.ID=PROYECTO.CLIENTE"))
            aQuery.Joins.Add(aJoin1)
            Dim aJoin As New _Comunes.cQueryGen.cJoin(Nothing, "RECURSO", _Comunes.cQueryGen.eTipoJoin.Inner)
            aJoin.OnCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("RECURSO.PROYECTO=PROYECTO.ID"))
            aQuery.Joins.Add(aJoin)
            aQuery.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond._AND
            'Añadimos las condiciones siempre se añade como un and
            aQuery.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("PROYECTO.ESTADO<>0"))
            If _Comunes.cUtilCadena.IsNotNull(IdCliente) Then
                aQuery.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("CLIENTE.ID=" & CLng(IdCliente)))
            End If
            aQuery.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("RECURSO.CONTRATO=" & CLng(pAgeContratoID)))
            aQuery.OrderBy = _Comunes.cQueryGen._Str2ListOfColumns("CLIENTE.RAZONSOCIAL,PROYECTO.NOMBRE")
            aQuery.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.Select6
            aQuery.DbgInfo = "cProducto|ListaProyectosDisponibles(" & pAgeContratoID & ")"
            Sel = aQuery.Build_And_Execute_Select
            Do Until Sel.EOF
                Dim aProyecto As New cProyecto(aCom)
                aProyecto.Id = Sel.Campo("PROYECTOID").ToString
                aProyecto.Nombre = Sel.Campo("PROYECTONB").ToString
                ' Writes the field directly; on a new object the client cache is already Nothing,
                ' so skipping the setter loses nothing.
                aProyecto.pIdCliente = Sel.Campo("CLIENTEID").ToString
                ' Lets NombreClienteYProyecto show the client without loading a cCliente for each
                ' project in the list.
                aProyecto.NBClienteParaListaRapida = Sel.Campo("CLIENTENB").ToString
                ' A repeated project id is skipped.
                If Not aColl.Contains(aProyecto.Id) Then aColl.Add(aProyecto, aProyecto.Id)
                Sel.MoveNext()
            Loop
            Return aColl
        Catch ex As Exception
            Return New Collection
        Finally
            If Sel IsNot Nothing Then Sel.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads every project of one client with all columns through LoadXRow; a non-numeric IdCliente
    ''' or any error returns Nothing, unlike the list method above, which returns an empty
    ''' Collection.
    ''' </summary>
    Public Shared Function ProyectosXCliente(ByVal aCom As cComunArea, ByVal IdCliente As String) As Collection
        Dim aSel As _Comunes.cSelect_ = Nothing
        Try
            aSel = aCom.BaseDatos.Select_AllColumnsXId("PROYECTO", -1, "CLIENTE", CInt(IdCliente), _Comunes.cQueryGen.eTipoDato.Numero _
            , "NOMBRE", -1, _Comunes.CDebugItem.eTipoCodigo.Select6, "cProyecto|ProyectosXCliente(" & IdCliente & ")")
            ProyectosXCliente = New Collection
            Do Until aSel.EOF
                Dim aObj As New cProyecto(aCom)
                If aObj.LoadXRow(aSel) Then
                    ' Rows that fail LoadXRow are skipped, and a duplicate Id keeps only its first
                    ' object.
                    If Not ProyectosXCliente.Contains(aObj.Id) Then _
                    ProyectosXCliente.Add(aObj, aObj.Id)
                End If
                aSel.MoveNext()
            Loop
            Return ProyectosXCliente
        Catch ex As Exception
            Return Nothing
        Finally
            If aSel IsNot Nothing Then aSel.Close()
        End Try
    End Function

    Public Overrides Function ToString() As String
        Return Nombre
    End Function

    ''' <summary>
    ''' Builds "[Id] name" with the translated project name, prefixed by the translated client name;
    ''' with Id 7 the result starts "[7] ". The quick list name is preferred, and only when it is
    ''' empty does the Cliente property trigger a database load.
    ''' </summary>
    Public ReadOnly Property NombreClienteYProyecto As String
        Get
            Dim aResult As String = "[" & Id & "] " & MiCom.GetWord(Nombre, Nothing)
            If _Comunes.cUtilCadena.IsNotNull(NBClienteParaListaRapida) Then
                ' Trim removes the leading space when the translated client name is empty.
                aResult = (MiCom.GetWord(NBClienteParaListaRapida, Nothing) & " " & aResult).Trim
            ElseIf Not Cliente Is Nothing Then
                aResult = (MiCom.GetWord(Cliente.RazonSocial, Nothing) & " " & aResult).Trim
            End If
            Return aResult
        End Get
    End Property


End Class
