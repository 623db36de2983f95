''' <summary>
''' Holds one catalog product read from CATALOGPRODUCTO, loaded singly by LoadXId or in bulk by the
''' shared ListaProductosDisponibles. That method joins projects, clients and resources to list what
''' a contract can use. Both paths read through a _Comunes.cSelect_ cursor that a Finally block
''' closes, and neither lets an exception escape: LoadXId reports through TrataError and returns
''' False, and the list returns an empty Collection.
''' </summary>
<Serializable()> Public Class cProducto
    Inherits cClaseBaseConBd
    Sub New(ByVal BD As _Comunes.cbasedatos)
        MyBase.New(BD)
    End Sub

    Protected pId As String = String.Empty
    Public Nombre As String = String.Empty
    Public Descripcion As String = String.Empty
    Protected pProyectoId As String = String.Empty
    Protected pProyectoNB As String = String.Empty
    Protected pProyecto As cProyecto = Nothing
    ''' <summary>
    ''' The getter returns the attached project's Nombre when pProyecto is set, otherwise the stored
    ''' text; the setter trims, so " Obra " is kept as "Obra", and it needs a non-Nothing value
    ''' because Trim is called on it.
    ''' </summary>
    Public Property ProyectoNb As String
        Get
            If pProyecto Is Nothing Then
                Return pProyectoNB
            Else
                Return pProyecto.Nombre
            End If
        End Get
        Set(ByVal Value As String)
            pProyectoNB = Value.Trim
        End Set
    End Property
    Public Property Id As String
        Get
            Return pId
        End Get
        Set(ByVal Value As String)
            pId = Value
        End Set
    End Property
    Public ResponsableTecnico As String = String.Empty
    Public Responsablecomercial As String = String.Empty
    Public ResponsablePreventa As String = String.Empty

    ''' <summary>
    ''' Reads the row whose numeric ID equals aIdProducto; CInt runs before the query, so a
    ''' non-numeric or Nothing id throws, reaches the Catch and gives False, just as an id with no
    ''' row does.
    ''' </summary>
    Public Function LoadXId(ByVal aIdProducto As String) As Boolean
        'Carga en la clase propiedades desde
        Dim Sel As _Comunes.cSelect_ = Nothing
        Try
            'Cargar registro actual
            Sel = Me.BaseDatos.Select_AllColumnsXId( _
                "CATALOGPRODUCTO", -1, "ID", CInt(aIdProducto), _Comunes.cQueryGen.eTipoDato.Numero, -1, _Comunes.CDebugItem.eTipoCodigo.Select6, DbgInfo("LoadXId", aIdProducto))
            If Sel.EOF Then Return False
            pId = Sel.Campo("Id").ToString '"ID"
            Nombre = Sel.Campo("Nombre") '"NOMBRE"
            Descripcion = Sel.Campo("Descriptivo") '"Descriptivo"
            ' Project id and name are reset on every load, so values from an earlier use of the
            ' same object do not survive.
            pProyectoId = String.Empty
            pProyectoNB = String.Empty
            ResponsableTecnico = Sel.Campo("RESP_TECNICO").ToString '"RESP_TECNICO"
            Responsablecomercial = Sel.Campo("RESP_COMERCIAL").ToString '"RESP_COMERCIAL"
            ResponsablePreventa = Sel.Campo("RESPPREVENTA").ToString '"RESPPREVENTA"
            Return True
        Catch ex As Exception
            TrataError(ex, "LoadXId", "", False)
            Return False
        Finally
            ' Runs on every exit, including the early Return False and the error path, so the
            ' cursor is never left open.
            If Sel IsNot Nothing Then Sel.Close()
        End Try
    End Function


    ''' <summary>
    ''' Lists projects whose ESTADO is not 0 and that have a RECURSO row for the given contract,
    ''' optionally limited to one client, sorted by project name and then product name.
    ''' </summary>
    Public Shared Function ListaProductosDisponibles( _
    ByVal aBD As _Comunes.cbasedatos, _
    ByVal pAgeContratoID As String, _
    ByVal IdCliente As String, _
    ByVal SoloFavoritosNOAPLICA As Boolean) As Collection
        Dim Sel As _Comunes.cSelect_ = Nothing
        Try
            Dim aColl As New Collection
            Dim aQuery As _Comunes.cQueryGen = aBD.NewQueryGenerator
            aQuery.Columnas = _Comunes.cQueryGen._Str2ListOfColumns("PROYECTO.ID AS PROYECTOID,PROYECTO.NOMBRE AS PROYECTONB,CATALOGPRODUCTO.NOMBRE AS PRODUCTONB,CATALOGPRODUCTO.ID AS PRODUCTO")
            aQuery.Table = "PROYECTO"
            'SELECT PROYECTO.ID AS PROYECTOID,PROYECTO.NOMBRE AS PROYECTONB, CATALOGPRODUCTO.ID AS PRODUCTOID, CATALOGPRODUCTO.NOMBRE AS PRODUCTONB
            'From(PROYECTO inner join CATALOGPRODUCTO on CATALOGPRODUCTO.ID = PROYECTO.PRODUCTO) 
            ' inner join RECURSO ON RECURSO.PROYECTO = PROYECTO.ID
            'WHERE PROYECTO.Estado <> 0 AND RECURSO.CONTRATO = @AGECONTRATOID 
            'ORDER BY CATALOGPRODUCTO.NOMBRE, PROYECTO.NOMBRE
            'Añadimos el join
            Dim aJoin As New _Comunes.cQueryGen.cJoin(Nothing, "CATALOGPRODUCTO", _Comunes.cQueryGen.eTipoJoin.Inner)
            ' Being inner joins, these drop any project lacking a matching catalog product, client
            ' or resource row.
            aJoin.OnCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("CATALOGPRODUCTO.ID=PROYECTO.PRODUCTO"))
            aQuery.Joins.Add(aJoin)
            Dim aJoin1 As New _Comunes.cQueryGen.cJoin(Nothing, "CLIENTE", _Comunes.cQueryGen.eTipoJoin.Inner)
            aJoin1.OnCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("CLIENTE.ID=PROYECTO.CLIENTE"))
            aQuery.Joins.Add(aJoin1)
            Dim aJoin2 As New _Comunes.cQueryGen.cJoin(Nothing, "RECURSO", _Comunes.cQueryGen.eTipoJoin.Inner)
            aJoin2.OnCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("RECURSO.PROYECTO=PROYECTO.ID"))
            aQuery.Joins.Add(aJoin2)
            aQuery.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond._AND
            'Añadimos las condiciones siempre se añade como un and
            aQuery.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("PROYECTO.ESTADO<>0"))
            ' An empty or null IdCliente leaves this filter out, so projects of every client are
            ' listed.
            If _Comunes.cUtilCadena.IsNotNull(IdCliente) Then
                aQuery.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("CLIENTE.ID=" & CLng(IdCliente)))
            End If
            ' The contract filter is always added; CLng converts before concatenation, so an empty
            ' or non-numeric pAgeContratoID throws and the method returns an empty Collection.
            aQuery.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("RECURSO.CONTRATO=" & CLng(pAgeContratoID)))
            aQuery.OrderBy = _Comunes.cQueryGen._Str2ListOfColumns("PROYECTO.NOMBRE,CATALOGPRODUCTO.NOMBRE")
            aQuery.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.Select6
            aQuery.DbgInfo = "cProducto|ListaProductosDisponibles(" & pAgeContratoID & ")"
            Sel = aQuery.Build_And_Execute_Select
            Do Until Sel.EOF
                Dim aProducto As New cProducto(aBD)
                aProducto.Id = Sel.Campo("PROYECTOID").ToString
                aProducto.pProyectoId = Sel.Campo("PRODUCTO").ToString
                aProducto.Nombre = Sel.Campo("PRODUCTONB").ToString
                aProducto.ProyectoNb = Sel.Campo("PROYECTONB").ToString
                ' A repeated project id, for example two RECURSO rows for one project, is added
                ' only once.
                If Not aColl.Contains(aProducto.Id) Then aColl.Add(aProducto, aProducto.Id)
                Sel.MoveNext()
            Loop
            Return aColl
        Catch ex As Exception
            ' Failures give an empty Collection rather than Nothing, so callers can loop over the
            ' result without a null check.
            Return New Collection
        Finally
            If Sel IsNot Nothing Then Sel.Close()
        End Try
    End Function


End Class
