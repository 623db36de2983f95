Imports System.Web
Imports _Comunes

''' <summary>
''' Clase que me almacenar las variables del servidor que asocia  IIS al Request
''' </summary>
<Serializable()> _
Public Class cServerVariables

#Region "Propiedades"
    ''' <summary>
    ''' Coleccion de las propiedades array del servidor
    ''' </summary>
    Protected pServerVarialbles As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Nombre del host asociada a la direccion ip
    ''' </summary>
    Protected pRemoteHostMane As String = Nothing
#End Region

#Region "Constructores"
    ''' <summary>
    ''' Crea un objeto cServerVariables con las variables del servidor del Request
    ''' </summary>
    Public Sub New(ByVal aServerVariables As System.Collections.Specialized.NameValueCollection)
        ' Only a fixed set of variables is copied into a Dictionary, so the object can be
        ' serialized without holding the request's collection.
        pServerVarialbles = NameValueCollection2Disctionary(aServerVariables)
    End Sub
#End Region

#Region "Sobrecargas"
    ''' <summary>
    ''' Devuelve el usuario remoto
    ''' </summary>
    ReadOnly Property RemoteUser() As String
        Get
            If pServerVarialbles Is Nothing Then Return String.Empty
            ' The key is always present because the constructor fills all sixteen keys. The
            ' value may be Nothing when the request did not carry it.
            Return pServerVarialbles("REMOTE_USER")
        End Get
    End Property

    ''' <summary>
    ''' Devuelve la direccion ip del cliente
    ''' </summary>
    ReadOnly Property RemoteAddr() As String
        Get
            If pServerVarialbles Is Nothing Then Return String.Empty
            Return pServerVarialbles("REMOTE_ADDR")
        End Get
    End Property

    ''' <summary>
    ''' Devuelve el host remoto
    ''' </summary>
    ReadOnly Property RemoteHost() As String
        Get
            If pServerVarialbles Is Nothing Then Return String.Empty
            Return pServerVarialbles("REMOTE_HOST")
        End Get
    End Property

    ''' <summary>
    ''' Devuelve el nombre del cliente o, si no es posible, el host remoto
    ''' </summary>
    ReadOnly Property RemoteHostName() As String
        Get
            ' A resolved name is cached for later reads. When the RemoteHost check fails,
            ' nothing is cached and the next read tries again.
            If Not pRemoteHostMane Is Nothing Then Return pRemoteHostMane
            If _Comunes.cUtilCadena.IsNotNull(RemoteHost) Then
                Try
                    ' Get the DNS IPHostEntry record
                    pRemoteHostMane = System.Net.Dns.GetHostEntry(RemoteAddr).HostName
                Catch ex As Exception
                    'No resuelve el nombre
                    pRemoteHostMane = RemoteHost
                End Try
            End If
            Return pRemoteHostMane
        End Get

    End Property

    ''' <summary>
    ''' Devuelve el contenido de las variables del servidor y los datos de usuario posibles
    ''' </summary>
    Public Function StringToLog() As String
        ' This overload never does a DNS lookup.
        Return ServerVariables2String(pServerVarialbles, False)
    End Function
    ''' <summary>
    ''' Devuelve el contenido de las variables del servidor y los datos de usuario posibles
    ''' </summary>
    Public Function StringToLog(ByVal checkComputerName As Boolean) As String
        Return ServerVariables2String(pServerVarialbles, checkComputerName)
    End Function

    ''' <summary>
    ''' Transforma la coleccion de variables del servidor en un dicitionnary de String para 
    ''' poder serializarlo siempre
    ''' </summary>
    Public Shared Function NameValueCollection2Disctionary(ByVal ServerVariables As System.Collections.Specialized.NameValueCollection) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)

        ' These sixteen keys are the only ones kept. The dictionary overload of
        ' ServerVariables2String reads exactly these, and a key missing here would throw
        ' KeyNotFoundException there. A variable absent from the request is stored as Nothing.
        d("REMOTE_HOST") = ServerVariables("REMOTE_HOST")
        d("REMOTE_ADDR") = ServerVariables("REMOTE_ADDR")
        d("HTTP_USER_AGENT") = ServerVariables("HTTP_USER_AGENT")
        d("SERVER_SOFTWARE") = ServerVariables("SERVER_SOFTWARE")
        d("SERVER_NAME") = ServerVariables("SERVER_NAME")
        d("GATEWAY_INTERFACE") = ServerVariables("GATEWAY_INTERFACE")
        d("SERVER_PROTOCOL") = ServerVariables("SERVER_PROTOCOL")
        d("SERVER_PORT") = ServerVariables("SERVER_PORT")
        d("REQUEST_METHOD") = ServerVariables("REQUEST_METHOD")
        d("PATH_INFO") = ServerVariables("PATH_INFO")
        d("PATH_TRANSLATED") = ServerVariables("PATH_TRANSLATED")
        d("SCRIPT_NAME") = ServerVariables("SCRIPT_NAME")
        d("QUERY_STRING") = ServerVariables("QUERY_STRING")
        d("AUTH_TYPE") = ServerVariables("AUTH_TYPE")
        d("REMOTE_USER") = ServerVariables("REMOTE_USER")
        d("REMOTE_IDENT") = ServerVariables("REMOTE_IDENT")
        Return d
    End Function

    ''' <summary>
    ''' Devuelve el contenido de las variables del servidor y los datos de usuario posibles
    ''' </summary>
    Public Shared Function ServerVariables2String(ByVal Request As System.Web.HttpRequest, ByVal checkComputerName As Boolean) As String
        Return ServerVariables2String(Request.ServerVariables, checkComputerName)
    End Function


    ''' <summary>
    ''' Devuelve el contenido de las variables del servidor y los datos de usuario posibles
    ''' </summary>
    Public Shared Function ServerVariables2String(ByVal ServerVariables As System.Collections.Specialized.NameValueCollection, ByVal checkComputerName As Boolean) As String
        ' Converting first keeps only the sixteen known variables, so the dictionary overload
        ' finds every key it reads.
        Return ServerVariables2String(NameValueCollection2Disctionary(ServerVariables), checkComputerName)
    End Function

    ''' <summary>
    ''' Devuelve el contenido de las variables del servidor y los datos de usuario posibles
    ''' </summary>
    Public Shared Function ServerVariables2String(ByVal ServerVariables As Dictionary(Of String, String), ByVal checkComputerName As Boolean) As String
        ' The line looks like
        ' "[REMOTE_HOST:value],[REMOTE_ADDR:value],...,[REMOTE_IDENT:value]", with no comma
        ' after the last item. A Nothing value concatenates as an empty string.
        Dim str As String = String.Empty
        str &= "[REMOTE_HOST:" & ServerVariables("REMOTE_HOST") & "],"
        str &= "[REMOTE_ADDR:" & ServerVariables("REMOTE_ADDR") & "],"
        str &= "[HTTP_USER_AGENT:" & ServerVariables("HTTP_USER_AGENT") & "],"
        str &= "[SERVER_SOFTWARE:" & ServerVariables("SERVER_SOFTWARE") & "],"
        str &= "[SERVER_NAME:" & ServerVariables("SERVER_NAME") & "],"
        str &= "[GATEWAY_INTERFACE:" & ServerVariables("GATEWAY_INTERFACE") & "],"
        str &= "[SERVER_PROTOCOL:" & ServerVariables("SERVER_PROTOCOL") & "],"
        str &= "[SERVER_PORT:" & ServerVariables("SERVER_PORT") & "],"
        str &= "[REQUEST_METHOD:" & ServerVariables("REQUEST_METHOD") & "],"
        str &= "[PATH_INFO:" & ServerVariables("PATH_INFO") & "],"
        str &= "[PATH_TRANSLATED:" & ServerVariables("PATH_TRANSLATED") & "],"
        str &= "[SCRIPT_NAME:" & ServerVariables("SCRIPT_NAME") & "],"
        str &= "[QUERY_STRING:" & ServerVariables("QUERY_STRING") & "],"
        str &= "[AUTH_TYPE:" & ServerVariables("AUTH_TYPE") & "],"
        str &= "[REMOTE_USER:" & ServerVariables("REMOTE_USER") & "],"
        str &= "[REMOTE_IDENT:" & ServerVariables("REMOTE_IDENT") & "]"
        Dim hostname As String = String.Empty
        If checkComputerName Then
            Try
                ' Get the DNS IPHostEntry record
                hostname = System.Net.Dns.GetHostEntry(ServerVariables("REMOTE_ADDR")).HostName
            Catch ex As Exception
                ' The exception message takes the place of the host name, so a failed lookup
                ' still produces the log line.
                hostname = ex.Message
            End Try
            ' Only this segment ends with vbCrLf and has no comma before it. Without
            ' checkComputerName the string has no line break.
            str &= "[REMOTE_HOSTNAME:" & hostname & "]" & vbCrLf
        End If

        Return str
    End Function
#End Region


End Class

Public Class cOrganigramaGeneral
    Inherits cClaseBaseConBd
    Public AreasRaiz As Collection = Nothing
    Public TodasLasAreas As Collection = Nothing
    Public TodosLosIconosXIdArea As Collection = Nothing
    Public Fecha As Date = Date.MinValue
    Public Sub New(ByVal bd As cbasedatos)
        MyBase.New(bd)
    End Sub
    Public Function HaExpirado(ByVal Timestamp As Integer) As Boolean
        ' Fecha starts at Date.MinValue, so an object that was never filled is always expired,
        ' and a timeout of 0 expires at once. Example: loaded at 10:00 with Timestamp 30, it
        ' is expired from 10:30 on.
        Return ((Date.Now - Fecha).TotalMinutes >= Timestamp)

    End Function
End Class

''' <summary>
''' Organigrama de areas
''' </summary>
<Serializable()> _
Public Class cOrganigramaAreas
    Inherits cClaseBaseConCCom


#Region "variables principales "
    ''' <summary>
    ''' This field is not serialized, so after deserialization it is Nothing. The properties
    ''' then fetch the chart again from the shared hashtable or the database.
    ''' </summary>
    <NonSerialized()> Protected pMiReferenciaAlOrganigrama As cOrganigramaGeneral = Nothing 'Nuestra referencia
    Protected pAreasAutorizadas As String = String.Empty

    Protected pIdentificadorDeAplicacion As String = String.Empty
    ''' <summary>
    ''' -1 means the timeout has not been read from configuration yet. That forces the config
    ''' read and the expiry check on the first load.
    ''' </summary>
    Protected pTimestamp As Integer = -1 ' Por defecto lo cargaremos la primera vez
    'Proteger la referencia
    <NonSerialized()> Protected Shared pOrganigramaXAplicacion As Hashtable = Nothing 'Los objetos no son serializables
#End Region

#Region "Properties"


    Protected ReadOnly Property pAreasRaiz()
        Get
            If pMiReferenciaAlOrganigrama Is Nothing Then Me.CargarTodasLasAreas(True)
            Return pMiReferenciaAlOrganigrama.AreasRaiz
        End Get
    End Property

    Protected ReadOnly Property pTodasLasAreas()
        Get
            If pMiReferenciaAlOrganigrama Is Nothing Then Me.CargarTodasLasAreas(True)
            Return pMiReferenciaAlOrganigrama.TodasLasAreas
        End Get
    End Property

    Protected ReadOnly Property pTodosLosIconosXIdArea()
        Get
            If pMiReferenciaAlOrganigrama Is Nothing Then Me.CargarTodasLasAreas(True)
            Return pMiReferenciaAlOrganigrama.TodosLosIconosXIdArea
        End Get
    End Property

#End Region

#Region "Constructores"
    ''' <summary>
    ''' Consturctor de la clase
    ''' </summary>
    ''' <param name="c">Referencia a la base de datos</param>
    Public Sub New(ByVal c As cComunArea)
        MyBase.New(c)
        ' The cache key is the hash of the connection string, so all instances on the same
        ' connection string share one chart in the shared hashtable. Connection strings that
        ' differ in any character get separate entries.
        Me.pIdentificadorDeAplicacion = c.BaseDatos.ConnectionString.ToString.GetHashCode.ToString


    End Sub
#End Region

#Region "Acciones"

    ''' <summary>
    ''' Carga el objeto cOrganigrama en la hashaTable pOrganigramaXAplicacion
    ''' </summary>
    Public Function CargarTodasLasAreas(Optional ByVal ForzarRecarga As Boolean = False) As Boolean
        Dim TimestampChanged As Boolean = False
        'Cargamos el valor del timestamp si es necesario
        If pTimestamp < 0 Then 'Por defecto la primera vez cargamos obligatoriamente
            ' The timeout in minutes is read once per instance and clamped to 0..1440. A
            ' configured 2000 becomes 1440, and -5 becomes 0.
            pTimestamp = MiCom.Get_ConfigValue2LongValue("CONFIG_TIMESTAMP_CATALOGOS", cSysConfiguracionWeb.CONFIG_TIMESTAMP_CATALOGOS_DefValue)
            If pTimestamp > cSysConfiguracionWeb.CONFIG_TIMESTAMP_CATALOGOS_MaxValue Then
                'Mas de un día no tiene sentido
                pTimestamp = cSysConfiguracionWeb.CONFIG_TIMESTAMP_CATALOGOS_MaxValue
            ElseIf pTimestamp < 0 Then
                pTimestamp = 0
            End If
            TimestampChanged = True 'Forzamos a que lo recargue por seguridad
        End If
        'Inicializamos pOrganigramaXAplicacion si no está hecho
        If pOrganigramaXAplicacion Is Nothing Then pOrganigramaXAplicacion = New Hashtable
        ' Expiry is only checked on the first call of each instance, right after the timeout
        ' is read. Later calls reuse the cached entry whatever its age until
        ' ForzarActualizacion sets pTimestamp back to -1.
        If pOrganigramaXAplicacion.Contains(pIdentificadorDeAplicacion) Then
            'Existe en la Hash
            pMiReferenciaAlOrganigrama = pOrganigramaXAplicacion(pIdentificadorDeAplicacion)
            'Comprobar si está expirado a no ser que TimestampChanged=true
            If Not TimestampChanged Then
                Return True
            ElseIf Not pMiReferenciaAlOrganigrama.HaExpirado(pTimestamp) Then
                Return True
            End If

        End If
        pMiReferenciaAlOrganigrama = New cOrganigramaGeneral(Me.BaseDatos)
        Try
            If Not ForzarRecarga And pMiReferenciaAlOrganigrama.AreasRaiz IsNot Nothing Then Return True 'Ya está cargado

            pMiReferenciaAlOrganigrama.AreasRaiz = New Collection
            pAreasAutorizadas = String.Empty
            pMiReferenciaAlOrganigrama.TodasLasAreas = New Collection
            ' Rows come ordered by NIVEL, TIPO, NOMBRE. TodasLasAreas, AreasRaiz and the child
            ' lists keep that insertion order.
            Dim RsArea As cSelect_ = Me.BaseDatos.Select_AllRows("AREA", -1, "NIVEL,TIPO,NOMBRE", -1, , NombreClase & "|CargarTodasLasAreas")


            Dim oArea As cArea
            Do Until RsArea.EOF
                oArea = New cArea(Me.MiCom)
                oArea.LoadXRow(RsArea)
                ' VB Collection keys are case-insensitive. Ids that differ only in case count
                ' as duplicates, and the first row read wins.
                If Not pMiReferenciaAlOrganigrama.TodasLasAreas.Contains(oArea.Id) Then pMiReferenciaAlOrganigrama.TodasLasAreas.Add(oArea, oArea.Id)
                RsArea.MoveNext()
            Loop
            ' Parents are linked in a second pass, after every area is in TodasLasAreas, so a
            ' child row read before its parent row still finds it.
            For Each oArea In pMiReferenciaAlOrganigrama.TodasLasAreas
                ' pMiReferenciaAlOrganigrama is already set here, so IconoXArea does not
                ' reload the areas. CargarIconos creates an empty icon collection, so this
                ' gives String.Empty for any Id not in it.
                oArea.IdIcono = Me.IconoXArea(oArea.Id)
                ' Only an area with no parent Id and Nivel 0 is a root. An area with an empty
                ' parent but another level is neither a root nor anyone's child.
                If oArea.IDAreaSuperior = "" And oArea.Nivel = 0 Then
                    pMiReferenciaAlOrganigrama.AreasRaiz.Add(oArea, oArea.Id)
                End If
                ' An IDAreaSuperior that names no loaded area leaves AreaSuperior unset and
                ' adds the area to no child list.
                If pMiReferenciaAlOrganigrama.TodasLasAreas.Contains(oArea.IDAreaSuperior) Then 'Precalculamos sus padres
                    Dim LasAreaSuperior As cArea = pMiReferenciaAlOrganigrama.TodasLasAreas.Item(oArea.IDAreaSuperior)
                    'Lo añadimos si no está ya incluido
                    If Not LasAreaSuperior.AreasInferiores().Contains(oArea.Id) Then LasAreaSuperior.AreasInferiores().Add(oArea, oArea.Id)
                    oArea.AreaSuperior = LasAreaSuperior
                End If
            Next
            ' Fecha is set after the build, so the age counts from the end of the load.
            pMiReferenciaAlOrganigrama.Fecha = Date.Now
            ' The entry is replaced only after the chart is fully built. If the load throws,
            ' the previous entry stays in the hashtable.
            SyncLock pOrganigramaXAplicacion.SyncRoot
                If pOrganigramaXAplicacion.Contains(pIdentificadorDeAplicacion) Then pOrganigramaXAplicacion.Remove(pIdentificadorDeAplicacion)
                pOrganigramaXAplicacion.Add(pIdentificadorDeAplicacion, pMiReferenciaAlOrganigrama)
            End SyncLock
            Return True

        Catch ex As Exception
            pMiReferenciaAlOrganigrama = Nothing
            Me.TrataError(ex, "CargarTodasLasAreas")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fuerza la actualizacion en la cache
    ''' </summary>
    Public Sub ForzarActualizacion()
        Try
            ' Resetting pTimestamp makes the next load read the configuration again. Removing
            ' the entry makes that load rebuild from the database.
            pTimestamp = -1
            pMiReferenciaAlOrganigrama = Nothing
            If pOrganigramaXAplicacion IsNot Nothing Then
                SyncLock pOrganigramaXAplicacion.SyncRoot
                    pOrganigramaXAplicacion.Remove(pIdentificadorDeAplicacion)
                End SyncLock
            End If
            CargarTodasLasAreas(True)
        Catch ex As Exception
            Me.TrataError(ex, "ForzarActualizacion")

        End Try

    End Sub

    ''' <summary>
    ''' Esta función asegura que la colección de iconos está cargada
    ''' </summary>
    Public Function CargarIconos() As Boolean
        Try
            If pMiReferenciaAlOrganigrama Is Nothing Then Me.CargarTodasLasAreas(True)
            ' The icon collection is created once per chart object. Each reload builds a new
            ' cOrganigramaGeneral, so it starts again with Nothing.
            If Not pMiReferenciaAlOrganigrama.TodosLosIconosXIdArea Is Nothing Then Return True
            pMiReferenciaAlOrganigrama.TodosLosIconosXIdArea = New Collection
            'Por ahora solo devuelve el icono por defecto
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Devuelve el nombre del icono de un area
    ''' </summary>
    Default Public ReadOnly Property IconoXArea(ByVal IdArea As String) As String
        Get
            If pMiReferenciaAlOrganigrama Is Nothing Then Me.CargarIconos()
            'Si no existe, iniciamos
            If pMiReferenciaAlOrganigrama.TodosLosIconosXIdArea Is Nothing AndAlso Not Me.CargarIconos Then Return String.Empty

            If pMiReferenciaAlOrganigrama.TodosLosIconosXIdArea.Contains(IdArea) Then
                Return pMiReferenciaAlOrganigrama.TodosLosIconosXIdArea(IdArea)
            Else
                Return String.Empty
            End If

        End Get
    End Property

    ''' <summary>
    ''' This returns the shared collection itself, not a copy. Anything a caller adds or removes
    ''' is seen by every instance on the same database until the next reload.
    ''' </summary>
    ReadOnly Property TodasLasAreas() As Collection
        Get
            If pMiReferenciaAlOrganigrama Is Nothing Then Me.CargarTodasLasAreas(True)
            Return pMiReferenciaAlOrganigrama.TodasLasAreas
        End Get
    End Property

    ReadOnly Property AreasRaiz() As Collection
        Get
            If pMiReferenciaAlOrganigrama Is Nothing Then Me.CargarTodasLasAreas(True)
            Return pMiReferenciaAlOrganigrama.AreasRaiz
        End Get
    End Property

#End Region


End Class

Public Class cOrganigramaEmpleadosGeneral
    Inherits cClaseBaseConBd

    Public TodosLosEmpleados As Collection = Nothing
    Public Fecha As Date = Date.MinValue
    Public Sub New(ByVal bd As cbasedatos)
        MyBase.New(bd)
    End Sub
    Public Function HaExpirado(ByVal Timestamp As Integer) As Boolean
        Return ((Date.Now - Fecha).TotalMinutes >= Timestamp)

    End Function
End Class

<Serializable()> _
Public Class cOrganigramaEmpleados
    Inherits cClaseBaseConCCom

#Region "variables principales "

    <NonSerialized()> Protected pMiRef2OrganigramaEmpleado As cOrganigramaEmpleadosGeneral = Nothing 'Nuestra referencia
    Protected pIdentificadorDeAplicacion As String = String.Empty
    Protected pTimestamp As Integer = -1 ' Por defecto lo cargaremos la primera vez
    'Proteger la referencia
    <NonSerialized()> Protected Shared pOrganigramaEmpleadoXAplicacion As Hashtable = Nothing 'Los objetos no son serializables
#End Region

#Region "Constructores"

    Public Sub New(ByVal c As cComunArea)
        MyBase.New(c)
        pIdentificadorDeAplicacion = c.BaseDatos.ConnectionString.ToString.GetHashCode.ToString
    End Sub
#End Region

#Region "Acciones"

    ''' <summary>
    ''' Carga el objeto cTodosLosEmpleado en la hashaTable 
    ''' pOrganigramaEmpleadoXAplicacion
    ''' </summary>
    Public Function CargarTodosLosEmpleados(Optional ByVal ForzarRecarga As Boolean = False) As Boolean
        Dim TimestampChanged As Boolean = False
        'Cargamos el valor del timestamp si es necesario
        If pTimestamp < 0 Then 'Por defecto la primera vez cargamos obligatoriamente
            pTimestamp = MiCom.Get_ConfigValue2LongValue("CONFIG_TIMESTAMP_CATALOGOS", cSysConfiguracionWeb.CONFIG_TIMESTAMP_CATALOGOS_DefValue)
            If pTimestamp > cSysConfiguracionWeb.CONFIG_TIMESTAMP_CATALOGOS_MaxValue Then
                'Mas de un día no tiene sentido
                pTimestamp = cSysConfiguracionWeb.CONFIG_TIMESTAMP_CATALOGOS_MaxValue
            ElseIf pTimestamp < 0 Then
                pTimestamp = 0
            End If
            TimestampChanged = True 'Forzamos a que lo recargue por seguridad
        End If
        'Inicializamos pOrganigramaEmpleadoXAplicacion si no esta hecho
        If pOrganigramaEmpleadoXAplicacion Is Nothing Then pOrganigramaEmpleadoXAplicacion = New Hashtable
        If pOrganigramaEmpleadoXAplicacion.Contains(pIdentificadorDeAplicacion) Then
            'Si existe
            pMiRef2OrganigramaEmpleado = pOrganigramaEmpleadoXAplicacion(pIdentificadorDeAplicacion)
            'Comprobar si está expirado a no ser que TimestampChanged=true
            If Not TimestampChanged Then
                Return True
            ElseIf Not pMiRef2OrganigramaEmpleado.HaExpirado(pTimestamp) Then
                Return True
            End If
        End If
        ' As with areas, the shared entry is replaced only after a complete load. A failed
        ' load leaves the previous entry in the hashtable.
        pMiRef2OrganigramaEmpleado = New cOrganigramaEmpleadosGeneral(Me.BaseDatos)
        Try
            pMiRef2OrganigramaEmpleado.TodosLosEmpleados = New Collection
            ' Employees come ordered by APELLIDOS, NOMBRE and are keyed by IDContrato. Keys
            ' are case-insensitive, and the first row for a key wins.
            Dim oRsEmp As cSelect_ = Me.BaseDatos.Select_AllRows("VIEW_MASTER", -1, "APELLIDOS,NOMBRE", -1, , NombreClase & "|CargarTodosLosEmpleados")
            Dim oEmp As cEmpleado
            Do Until oRsEmp.EOF
                oEmp = New cEmpleado(MiCom)
                oEmp.LoadXRow(oRsEmp)
                If Not pMiRef2OrganigramaEmpleado.TodosLosEmpleados.Contains(oEmp.IDContrato) Then pMiRef2OrganigramaEmpleado.TodosLosEmpleados.Add(oEmp, oEmp.IDContrato)
                oRsEmp.MoveNext()
            Loop
            pMiRef2OrganigramaEmpleado.Fecha = Date.Now
            SyncLock pOrganigramaEmpleadoXAplicacion.SyncRoot
                If pOrganigramaEmpleadoXAplicacion.Contains(pIdentificadorDeAplicacion) Then pOrganigramaEmpleadoXAplicacion.Remove(pIdentificadorDeAplicacion)
                pOrganigramaEmpleadoXAplicacion.Add(pIdentificadorDeAplicacion, pMiRef2OrganigramaEmpleado)
            End SyncLock
            Return True

        Catch ex As Exception
            pMiRef2OrganigramaEmpleado = Nothing
            Me.TrataError(ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Fuerza la actualizacion en la cache
    ''' </summary>
    Public Sub ForzarActualizacion()
        ' Resetting pTimestamp and removing the shared entry makes CargarTodosLosEmpleados
        ' reread the configuration and rebuild from the database.
        pTimestamp = -1
        pMiRef2OrganigramaEmpleado = Nothing
        If pOrganigramaEmpleadoXAplicacion IsNot Nothing Then
            SyncLock pOrganigramaEmpleadoXAplicacion.SyncRoot
                pOrganigramaEmpleadoXAplicacion.Remove(pIdentificadorDeAplicacion)
            End SyncLock
        End If
        CargarTodosLosEmpleados(True)

    End Sub

    ''' <summary>
    ''' This returns the shared collection, not a copy. Changes by a caller are seen by every
    ''' instance on the same database.
    ''' </summary>
    Public ReadOnly Property TodosLosEmpleados() As Collection
        Get
            If pMiRef2OrganigramaEmpleado Is Nothing Then Me.CargarTodosLosEmpleados(False)
            Return pMiRef2OrganigramaEmpleado.TodosLosEmpleados
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the contract Id is not in the list or when reading the list fails.
    ''' </summary>
    Public Function GetEmpleado(ByVal Idcontrato As String) As cEmpleado
        Try
            If TodosLosEmpleados Is Nothing Then Return Nothing
            If TodosLosEmpleados.Contains(Idcontrato) Then
                Return TodosLosEmpleados.Item(Idcontrato)
            Else
                'No esta en la lista
                Return Nothing
            End If
        Catch ex As Exception
            Me.TrataError(ex.Message)
            Return Nothing
        End Try

    End Function

#End Region

End Class
