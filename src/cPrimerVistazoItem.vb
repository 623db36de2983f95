''' <summary>
''' Node of the first-glance tree. Children sit in Inferiores and the parent in Padre; Key is how
''' Find and AllInferiores tell nodes apart.
''' </summary>
<Serializable()> Public Class cPrimerVistazoItem
    Inherits cClaseBaseConCCom

    Public Enum eTipoAtributo
        DefaultPlan
        Personalizado
    End Enum

    ''' <summary>
    ''' Stores the tree this item belongs to; Padre is left for the caller to set.
    ''' </summary>
    Sub New(ByRef Com As cComunArea, ByVal aPrimerVistazo As cPrimerVistazo)
        MyBase.New(Com)
        Me.ArbolPrimerVistazo = aPrimerVistazo
    End Sub

    Private pNombre As String = String.Empty
    'El nombre que el usuario ha definido para el objeto CORRESPONDIENTE al Grupo ó Icono,
    'el jaja, es que podemos salvar el nombre original, incluso traducido como oljvar, pero... ¿y los nombres definibles por el usuario?
    'pués que o bien los mantemos externamente a su propio idioma,
    'o bién mantenemos dos identificativos,
    'el propio y el traducido, para el lenguaje escogido, pero tampoco podemos recurrir sólo a lo organizado por el lenguaje
    'Introducir el concepto ESTÁTICO y DEFINIBLE
    Public ReadOnly Property NombreTraducido As String
        Get
            Return pNombreTraducido
        End Get
    End Property
    Protected pNombreTraducido As String = String.Empty
    'Nombre original e inamovible
    Public ReadOnly Property NombreOriginal As String
        Get
            Return pNombre
        End Get
    End Property
    ''' <summary>
    ''' Set IdIcono before Nombre, because the translation call reads IdIcono at the moment the name
    ''' is assigned.
    ''' </summary>
    Public WriteOnly Property Nombre As String
        'si pasamos el nombre a traducir, si no lo tiene ya definido de manera personalizada,
        'automáticamente traducirá el nombre y definirá SU NombreDefinido
        'pudiendo incluso añadir el nuevo juego de traduccíón
        Set(value As String)
            ' The raw value is kept as given; NombreOriginal returns it unchanged.
            pNombre = value
            'En algunos casos no interesa mantener los puntos, en la traducción, como el tema grupo-acción
            Dim aStr As String
            ' Special characters are stripped only for the translation lookup, not from the stored
            ' original name.
            aStr = cUtilCaracteresEspeciales.QuitarCaracteresEspeciales(value)
            ' Fills pNombreTraducido by reference, so NombreTraducido stays empty until Nombre has
            ' been assigned.
            cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, aStr, IdIcono, pNombreTraducido)
        End Set
    End Property

    Public Numero As String = String.Empty
    'Identificativo, en el caso de una tabla, formateado meum queat
    Public IdIcono As String = String.Empty
    'Definible por el usuario, en el caso de que haya elegido manualmente un icono
    'en el caso de que Tipo<2 Asignado
    'en el caso de ser una acción, asignada
    'en cualquier caso, si no está asignado incluso en el caso de una acción, en el diccionario
    'de acciones genéricas, el que toque según la acción.
    Protected pId As String = String.Empty       'Es el identificativo de la búsqueda / objeto 
    Protected pKey As String = String.Empty      'La clave, que podrá ser CLI-T de Cliente con ID 3
    Private pPrefijoKey As String = String.Empty 'El prefijo, CLI-T 
    ''' <summary>
    ''' Depth-first search: own key first, then a direct child by collection key, then each subtree.
    ''' Returns Nothing when no node matches.
    ''' </summary>
    Public Function Find(ByVal aKey As String) As cPrimerVistazoItem
        If pKey = aKey Then Return Me
        If Inferiores Is Nothing Then Return Nothing
        ' Contains checks the key a child was added under, which need not equal that child's Key
        ' property.
        If Me.Inferiores.Contains(aKey) Then Return Inferiores.Item(aKey)
        For Each aItem As cPrimerVistazoItem In Inferiores
            Dim aFind As cPrimerVistazoItem
            aFind = aItem.Find(aKey)
            If Not aFind Is Nothing Then Return aFind
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A new flat collection of all descendants, not including this item, keyed by Key and built on
    ''' every read.
    ''' </summary>
    Public ReadOnly Property AllInferiores() As Collection
        Get
            Dim C As New Collection
            Return pAllInferiores(C)
        End Get
    End Property

    Private Function pAllInferiores(Optional ByRef C As Collection = Nothing) As Collection
        'Un camino un poco más eficiente
        If C Is Nothing Then C = New Collection
        If Inferiores Is Nothing Then Return C
        For Each aItem As cPrimerVistazoItem In Inferiores
            'Puede que existan artes de birlibirloque
            If Not C.Contains(aItem.Key) Then
                C.Add(aItem, aItem.Key)
                ' Recursion runs after the Add, so the collection is in pre-order: each parent
                ' comes before its children.
                aItem.pAllInferiores(C)
            End If
        Next
        Return C
    End Function

    Public Property Id As String
        Get
            Return pId
        End Get
        Set(ByVal Value As String)
            pId = Value
        End Set
    End Property

    ''' <summary>
    ''' Find stops at the first match and AllInferiores keeps only the first item per key. A
    ''' repeated key lower in a branch hides that item.
    ''' </summary>
    Public Overridable Property Key As String
        Get
            Return pKey
        End Get
        Set(ByVal Value As String)
            'OJO, una vez asignado, ha de tenerse cuidado de que ninguno de los padres de este item tenga un key igual
            pKey = Value
        End Set
    End Property

    Public Inferiores As New Collection
    Public Padre As cPrimerVistazoItem = Nothing

    ''' <summary>
    ''' True while the children have not all been loaded, so a reader must not treat Inferiores as
    ''' complete.
    ''' </summary>
    Public InferioresSinCargar As Boolean = False
    'Esta marca nos va a indicar, si hemos cargado todos los inferiores, totalmete o no.
    'esto se irá marcando a selectTrue del objeto correspondiente. Por ejemplo, la búsqueda de los usuarios que integran un grupo
    'si se encuentra, se descargará

    Public ArbolPrimerVistazo As cPrimerVistazo = Nothing
    'El árbol al que pertenece siempre que realmente pertenezca

    'Abrir la búsqueda asociada a este icono
    Public Function Get_Busqueda(ByVal aIdBusqueda As String) As cBusqueda
        ' Returns Nothing for a null id or when the search cannot be loaded.
        If aIdBusqueda Is Nothing Then Return Nothing
        Dim aBusqueda As New cBusqueda(MiCom)
        If aBusqueda.LoadXId(aIdBusqueda) Then
            Return aBusqueda
        End If
        Return Nothing
    End Function

    Public NBCampoAgenda As String = "id"

    'Si el item es por ejemplo contactos, para que sirve? 
    'Nos indica cuál es el campo por el que se hace link


    Public IdBusqueda As String = String.Empty  'Por si acaso alguno la necesita...

    Public TipoIcono As EnumTipoIcono
    'icono buscaun identificateivo, por ejemplo, si contactos, lista de comerciales
    'icono acción un acrónimo, por ejemplo exp para detección de expedientes por vencer

    Public AccionAlEditar As String = String.Empty
    'clientes, clienteedit.


    Public Overridable Function PrimerVistazoItem2XML(ByRef XML As System.Xml.XmlDocument, ByVal Parent As System.Xml.XmlElement) _
    As System.Xml.XmlElement
        Return Nothing
    End Function

End Class


''' <summary>
''' One row of VIEW_OPORTUNIDADES, as used for the opportunities list.
''' </summary>
<Serializable()> Public Class cPrimerVistazoMisOportunidades
    Inherits cClaseBase

    Public TipoFinal As String = String.Empty

    Public NombreExterno As String = String.Empty
    Public ProyectoId As String = String.Empty
    Public ProyectoNB As String = String.Empty

    Public ProductoNB As String = String.Empty
    Public ClienteNB As String = String.Empty

    Public ComercialId As String = String.Empty


    ''' <summary>
    ''' Reads the current row without advancing; the caller moves the cursor. Returns False on
    ''' Nothing, on EOF, or after logging a read error.
    ''' </summary>
    Public Function LoadXRow(ByVal Sel As _Comunes.cSelect_) As Boolean
        Try
            If Sel Is Nothing Then Return False
            If Sel.EOF Then Return False
            TipoFinal = Sel.Campo("Tipofinal").ToString
            NombreExterno = Sel.Campo("NombreExterno").ToString
            ProyectoId = Sel.Campo("ProyectoId").ToString
            ProyectoNB = Sel.Campo("ProyectoNb").ToString
            ProductoNB = Sel.Campo("ProductoNb").ToString
            ClienteNB = Sel.Campo("ClienteNb").ToString
            ComercialId = Sel.Campo("ComercialId").ToString
            Return True
        Catch ex As Exception
            TrataError(ex, "LoadXRow", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on any exception and an empty list when there are no rows, so callers can
    ''' tell the two apart.
    ''' </summary>
    Public Shared Function CargarOportunidadesXDNI(ByVal aBd As _Comunes.cbasedatos, ByVal aDNI As String) As ArrayList
        'Select fase,nombre,descriptivo,proyectoId,productoNb,proyectoNb,clienteNb,sum(nPersona) as nVendedores
        'from Proyecto_fase inner join view_recurso on view_recurso_id_proyecto_fase=Proyecto_fase.id
        'where tipofase=2 and Tipofinal<=3 and comercialId=getworker_id() and finalizado=0
        'group by fase,nombre,descriptivo,proyectoId,productoNb,proyectoNb,clienteNb
        'order by secuencia
        Dim Sel As _Comunes.cSelect_ = Nothing
        Try
            Dim aArray As New ArrayList
            Dim q As _Comunes.cQueryGen = aBd.NewQueryGenerator
            q.Columnas = _Comunes.cQueryGen._Str2ListOfColumns("TIPOFINAL,NOMBREEXTERNO,PROYECTOID,PROYECTONB,PRODUCTONB,CLIENTENB,COMERCIALID")
            q.Table = "VIEW_OPORTUNIDADES"
            ' A null or non-numeric DNI adds no filter, and every row of the view is returned.
            If _Comunes.cUtilCadena.IsNotNull(aDNI) Then
                If IsNumeric(aDNI) Then
                    q.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("COMERCIALID=" & aDNI))
                End If
            End If
            q.OrderBy.Add(New _Comunes.cQueryGen.cExpCol("SECUENCIA", Nothing, Nothing, _Comunes.cQueryGen.eTipoOrderBy.asc))
            q.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.Select4
            q.DbgInfo = "cPrimerVistazoMisOportunidades|CargarOportunidadesXDNI(" & aDNI & ")"
            Sel = q.Build_And_Execute_Select
            Do Until Sel.EOF
                Dim aOp As New cPrimerVistazoMisOportunidades
                ' A row that fails to load is skipped, but the cursor still advances, so the loop
                ' always ends.
                If aOp.LoadXRow(Sel) Then
                    aArray.Add(aOp)
                End If
                Sel.MoveNext()
            Loop
            Return aArray
        Catch ex As Exception
            Return Nothing
        Finally
            If Sel IsNot Nothing Then Sel.Close()
        End Try
    End Function

End Class
