' Maps logical data-dictionary, workflow, repository and XML-schema object names to physical
' table, view and column names, and answers whether tables, views, columns and procedures exist.
' cDataModel supplies default names through overridable properties. cDataModel_CFD replaces many
' of them with CFD_ or WF_CT names or column names cut to 30 characters, and picks union columns
' by probing which ones exist. cDataModel_CTALOGFORMULARIODESIGNER keeps every default. Existence
' answers are cached in a shared dictionary keyed by a hash of the connection string, so all
' models on one connection share them until the 60-minute lifetime lapses.
Imports _Comunes.cTipos

<Serializable()> Public MustInherit Class cDataModel
    Inherits cClaseBaseConBd

    Public Const CFD_TABLASYVISTAS As String = "CFD_TABLASYVISTAS"
    ''' <summary>
    ''' Table name returned by ALLCOLUMNS in both the base and the CFD model.
    ''' </summary>
    Public Const CFD_COLUMNAS As String = "CFD_COLUMNAS"

#Region "Control autoreset: En cache el catálogo del diccionario de datos, se resetea cuando expira"

    ''' <summary>
    ''' Mantiene en caché la lista de comprobaciones de tablas, columnas y procedimientos
    ''' </summary>
    Protected Class cListaComprobaciones
        ''' <summary>
        ''' Lifetime in minutes, not a clock value. HaExpirado compares it with the minutes elapsed
        ''' since Fecha.
        ''' </summary>
        Public Timestamp As Integer = 0
        Public Fecha As Date = Nothing
        ''' <summary>
        ''' Keys are uppercased, trimmed names, with "TABLA+COLUMNA" for columns. Values record
        ''' whether the object exists. Misses are cached as False, just as hits are cached as True.
        ''' </summary>
        Public ListaDeComprobaciones As New Dictionary(Of String, Boolean)

        Public Sub New(ByVal aTimestamp As Integer)
            Fecha = Date.Now
            Timestamp = aTimestamp
        End Sub

        ''' <summary>
        ''' TotalMinutes is fractional and the test is &gt;=. A list created at 10:00 with a
        ''' Timestamp of 60 counts as expired from 11:00 on, and a Timestamp of 0 is expired at
        ''' once.
        ''' </summary>
        Public Function HaExpirado() As Boolean
            Return (Date.Now - Fecha).TotalMinutes >= Timestamp
        End Function
        Public Function HasValue(ByVal aKey As String) As Boolean
            Return ListaDeComprobaciones.ContainsKey(aKey)
        End Function

        ''' <summary>
        ''' Throws for an absent key, which is why every caller tests HasValue first.
        ''' </summary>
        Public Function GetValue(ByVal aKey As String) As Boolean
            Return ListaDeComprobaciones.Item(aKey)
        End Function

        ''' <summary>
        ''' Assigns through Item, so a repeated key overwrites the old value instead of throwing.
        ''' </summary>
        Public Function Add(ByVal aKey As String, ByVal aValue As Boolean) As Boolean
            ListaDeComprobaciones.Item(aKey) = aValue
        End Function

    End Class

    ''' <summary>
    ''' Almacena en cache la lista de comprobaciones por siglas de Proyecto. El identificador es la cadena de conexión
    ''' </summary>
    <NonSerialized()> Protected Shared pListaDeComprobacionesXProyecto As New Dictionary(Of String, cDataModel.cListaComprobaciones)

    ''' <summary>
    ''' Per-instance reference to the shared list. It is filled on first access to
    ''' MiListaDecomprobaciones and then reused without another dictionary lookup.
    ''' </summary>
    <NonSerialized()> Protected pMiListaDecomprobaciones As cDataModel.cListaComprobaciones = Nothing
    ''' <summary>
    ''' Identificador unico de ruta/proyecto
    ''' </summary>
    Protected pIdentificadorDeAplicacion As String = String.Empty

    ''' <summary>
    ''' The cache key is the hash of the connection string's text. Two models built on equal
    ''' connection strings therefore share one list of checks.
    ''' </summary>
    Public Sub New(ByVal aBD As _Comunes.cbasedatos)
        MyBase.New(aBD)
        pIdentificadorDeAplicacion = aBD.ConnectionString.ToString.GetHashCode.ToString

        ' Reading the property here first resolves or creates the shared list. When that list is
        ' 60 minutes or older, its shared entry is removed, so a model that resolves the property
        ' after the removal gets a new, empty list.
        If (MiListaDecomprobaciones.HaExpirado) Then
            ReseteaListaDecomprobaciones()
        End If
    End Sub

    ''' <summary>
    ''' False here; only cDataModel_CFD returns True.
    ''' </summary>
    Public Overridable ReadOnly Property isCFD() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Lazily fetches this connection's list from the shared dictionary. If the connection has none
    ''' yet, it first creates one with a 60-minute lifetime.
    ''' </summary>
    Protected ReadOnly Property MiListaDecomprobaciones() As cDataModel.cListaComprobaciones
        Get
            If pMiListaDecomprobaciones Is Nothing Then
                If Not pListaDeComprobacionesXProyecto.ContainsKey(pIdentificadorDeAplicacion) Then
                    pListaDeComprobacionesXProyecto.Item(pIdentificadorDeAplicacion) = New cDataModel.cListaComprobaciones(60)

                End If
                pMiListaDecomprobaciones = pListaDeComprobacionesXProyecto.Item(pIdentificadorDeAplicacion)
            End If

            Return pMiListaDecomprobaciones

        End Get
    End Property

    ''' <summary>
    ''' The name is uppercased and trimmed, so "clientes " and "CLIENTES" share one entry. The
    ''' result is True when a table or a view exists; OrElse skips the view query once the table is
    ''' found. A Nothing name raises at ToUpper.
    ''' </summary>
    Public Function Existe(ByVal Tabla As String) As Boolean
        Tabla = Tabla.ToUpper.Trim
        If MiListaDecomprobaciones.HasValue(Tabla) Then
            Return MiListaDecomprobaciones.GetValue(Tabla)
        Else
            Dim Valor As Boolean = BaseDatos.ExisteTabla(Tabla) OrElse BaseDatos.ExisteVista(Tabla)
            MiListaDecomprobaciones.Add(Tabla, Valor)
            Return Valor
        End If
    End Function

    ''' <summary>
    ''' The key joins both names with "+", for example "CFD_UNIONES+CATALOGFORMULARIODESIGNERT1".
    ''' Only the key is normalized; ExisteColumna receives the names exactly as passed.
    ''' </summary>
    Public Function Existe(ByVal Tabla As String, ByVal columna As String) As Boolean
        Dim lUnicaClave As String = Tabla.ToUpper.Trim & "+" & columna.ToUpper.Trim
        If MiListaDecomprobaciones.HasValue(lUnicaClave) Then
            Return MiListaDecomprobaciones.GetValue(lUnicaClave)
        Else
            Dim Valor As Boolean = BaseDatos.ExisteColumna(columna, Tabla)
            MiListaDecomprobaciones.Add(lUnicaClave, Valor)
            Return Valor
        End If
    End Function

    ''' <summary>
    ''' Unlike the column check, the normalized name is also the one sent to ExisteElProcedimiento.
    ''' </summary>
    Public Function ExisteProcedimiento(ByVal Procedimeinto As String) As Boolean
        Dim lUnicaClave As String = Procedimeinto.ToUpper.Trim
        If MiListaDecomprobaciones.HasValue(lUnicaClave) Then
            Return MiListaDecomprobaciones.GetValue(lUnicaClave)
        Else
            Dim Valor As Boolean = BaseDatos.ExisteElProcedimiento(lUnicaClave)
            MiListaDecomprobaciones.Add(lUnicaClave, Valor)
            Return Valor
        End If
    End Function

    ''' <summary>
    ''' Removes only the shared dictionary entry and does nothing when it is absent. Fields already
    ''' holding the old list are not cleared.
    ''' </summary>
    Protected Sub ReseteaListaDecomprobaciones()
        If (pListaDeComprobacionesXProyecto.ContainsKey(pIdentificadorDeAplicacion)) Then
            pListaDeComprobacionesXProyecto.Remove(pIdentificadorDeAplicacion)
        End If
    End Sub

#End Region

#Region "Diccionario de datos. Éste se encuentra 2 veces, cfd, y procesosysobjetos: .Existe(lviewname)"

    ''' <summary>
    ''' Each base name equals its property name. cDataModel_CFD overrides it, so this one becomes
    ''' CFD_CAMPO there.
    ''' </summary>
    Public Overridable ReadOnly Property CATALOGFORMULARIODESIGNER() As String
        Get
            Return "CATALOGFORMULARIODESIGNER"
        End Get
    End Property

    ''' <summary>
    ''' The _PA variants follow the same pattern, returning "CFD_CAMPO_PA" in the CFD model.
    ''' </summary>
    Public Overridable ReadOnly Property CATALOGFORMULARIODESIGNER_PA() As String
        Get
            Return "CATALOGFORMULARIODESIGNER_PA"
        End Get
    End Property

    Public Overridable ReadOnly Property CATALOGFORMULARIODESIGNERCALCULO() As String
        Get
            Return "CATALOGFORMULARIODESIGNERCALCULO"
        End Get
    End Property

    Public Overridable ReadOnly Property CATALOGFORMULARIODESIGNERCAMPOTAB() As String
        Get
            Return "CATALOGFORMULARIODESIGNERCAMPOTAB"
        End Get
    End Property

    Public Overridable ReadOnly Property CATALOGFORMULARIODESIGNERCONDICIONAL() As String
        Get
            Return "CATALOGFORMULARIODESIGNERCONDICIONAL"
        End Get
    End Property

    ''' <summary>
    ''' In the CFD model ELEMENTODISENO is shortened to ED, giving CFD_ED and CFD_ED_PA.
    ''' </summary>
    Public Overridable ReadOnly Property CATALOGFORMULARIODESIGNERELEMENTODISENO() As String
        Get
            Return "CATALOGFORMULARIODESIGNERELEMENTODISENO"
        End Get
    End Property

    Public Overridable ReadOnly Property CATALOGFORMULARIODESIGNERELEMENTODISENO_PA() As String
        Get
            Return "CATALOGFORMULARIODESIGNERELEMENTODISENO_PA"
        End Get
    End Property

    Public Overridable ReadOnly Property CATALOGFORMULARIODESIGNERMODELO() As String
        Get
            Return "CATALOGFORMULARIODESIGNERMODELO"
        End Get
    End Property

    Public Overridable ReadOnly Property CATALOGFORMULARIODESIGNERPLANTILLA() As String
        Get
            Return "CATALOGFORMULARIODESIGNERPLANTILLA"
        End Get
    End Property

    Public Overridable ReadOnly Property CATALOGFORMULARIODESIGNERTABLAANEXA() As String
        Get
            Return "CATALOGFORMULARIODESIGNERTABLAANEXA"
        End Get
    End Property

    Public Overridable ReadOnly Property CATALOGFORMULARIODESIGNERTABLAANEXA_PA() As String
        Get
            Return "CATALOGFORMULARIODESIGNERTABLAANEXA_PA"
        End Get
    End Property

    Public Overridable ReadOnly Property CATALOGFORMULARIODESIGNERTABLAANEXATAB() As String
        Get
            Return "CATALOGFORMULARIODESIGNERTABLAANEXATAB"
        End Get
    End Property

    Public Overridable ReadOnly Property CATALOGFORMULARIODESIGNERUNIONES() As String
        Get
            Return "CATALOGFORMULARIODESIGNERUNIONES"
        End Get
    End Property

    ''' <summary>
    ''' This returns a column name, not a table name. The UNIONES_COL_ part of the property name is
    ''' dropped, so the value is CATALOGFORMULARIODESIGNERTABLAANEXAPRINCIPAL. The CFD model returns
    ''' it only when both of its probed columns are missing.
    ''' </summary>
    Public Overridable ReadOnly Property CATALOGFORMULARIODESIGNERUNIONES_COL_CATALOGFORMULARIODESIGNERTABLAANEXAPRINCIPAL() As String
        Get
            Return "CATALOGFORMULARIODESIGNERTABLAANEXAPRINCIPAL"
        End Get
    End Property

    ''' <summary>
    ''' Secondary counterpart of the column above. It is likewise the CFD model's last fallback.
    ''' </summary>
    Public Overridable ReadOnly Property CATALOGFORMULARIODESIGNERUNIONES_COL_CATALOGFORMULARIODESIGNERTABLAANEXASECUNDARIO() As String
        Get
            Return "CATALOGFORMULARIODESIGNERTABLAANEXASECUNDARIO"
        End Get
    End Property
    Public Overridable ReadOnly Property CATALOGFORMULARIODESIGNERVALIDADOR() As String
        Get
            Return "CATALOGFORMULARIODESIGNERVALIDADOR"
        End Get
    End Property

    Public Overridable ReadOnly Property CATALOGFORMULARIOTAB() As String
        Get
            Return "CATALOGFORMULARIOTAB"
        End Get
    End Property

    Public Overridable ReadOnly Property CATALOGFORMULARIOTAB_PA() As String
        Get
            Return "CATALOGFORMULARIOTAB_PA"
        End Get
    End Property

    ''' <summary>
    ''' The CFD override returns CFD_TABLANEXAALMACENAMIENTO, spelled exactly as shown there.
    ''' </summary>
    Public Overridable ReadOnly Property CATALOGFORMULARIOTABLAANEXAALMACENAMIENTO() As String
        Get
            Return "CATALOGFORMULARIOTABLAANEXAALMACENAMIENTO"
        End Get
    End Property


    Public Overridable ReadOnly Property CATALOGFORMULARIOTIPODATOS() As String
        Get
            Return "CATALOGFORMULARIOTIPODATOS"
        End Get
    End Property

    Public Overridable ReadOnly Property CATALOGFORMULARIOTIPODATOS_PA() As String
        Get
            Return "CATALOGFORMULARIOTIPODATOS_PA"
        End Get
    End Property

    ''' <summary>
    ''' Returns the CFD_COLUMNAS constant. The CFD override returns the same value.
    ''' </summary>
    Public Overridable ReadOnly Property ALLCOLUMNS() As String
        Get
            Return CFD_COLUMNAS
        End Get
    End Property


#End Region

#Region "Diccionario de Procesos. Éste siempre es la primera vista que genera cada proveedor"

    ''' <summary>
    ''' Catálogo de Iconos de Idioma
    ''' </summary>
    Public Overridable ReadOnly Property CATALOGICONO() As String
        Get
            ' Not overridden by either subclass, so every model uses CATALOGICONO.
            Return "CATALOGICONO"
        End Get
    End Property

    ''' <summary>
    ''' MACROAGENDA and the PRIMERVISTAZO names below have no overrides in this file, so both
    ''' subclasses return these defaults.
    ''' </summary>
    Public Overridable ReadOnly Property MACROAGENDA() As String
        Get
            Return "MACROAGENDA"
        End Get
    End Property

    Public Overridable ReadOnly Property PRIMERVISTAZOATRIBUTO() As String
        Get
            Return "PRIMERVISTAZOATRIBUTO"
        End Get
    End Property

    Public Overridable ReadOnly Property PRIMERVISTAZOATRIBUTOEXCLUIDO() As String
        Get
            Return "PRIMERVISTAZOATRIBUTOEXCLUIDO"
        End Get
    End Property

    Public Overridable ReadOnly Property PRIMERVISTAZOCARPETA() As String
        Get
            Return "PRIMERVISTAZOCARPETA"
        End Get
    End Property

    Public Overridable ReadOnly Property PRIMERVISTAZOCARPETAEXCLUIDO() As String
        Get
            Return "PRIMERVISTAZOCARPETAEXCLUIDO"
        End Get
    End Property


#End Region

#Region " Repositorio "

    ''' <summary>
    ''' None of the repository names is overridden in this file, so both subclasses return these
    ''' defaults.
    ''' </summary>
    Public Overridable ReadOnly Property REPOSITORIO() As String
        Get
            Return "REPOSITORIO"

        End Get

    End Property


    Public Overridable ReadOnly Property REPOSITORIO_PA() As String
        Get
            Return "REPOSITORIO_PA"

        End Get

    End Property

    Public Overridable ReadOnly Property REPOSITORIOELEMENTO() As String
        Get
            Return "REPOSITORIOELEMENTO"
        End Get
    End Property

    Public Overridable ReadOnly Property REPOSITORIOELEMENTOBUSQUEDA() As String
        Get
            Return "REPOSITORIOELEMENTOBUSQUEDA"

        End Get

    End Property

    Public Overridable ReadOnly Property REPOSITORIOELEMENTOFILTRO() As String
        Get
            Return "REPOSITORIOELEMENTOFILTRO"

        End Get


    End Property

#End Region


#Region "WF"

    ''' <summary>
    ''' In the CFD model most WF catalog names swap CATALOG for CT, so this one becomes
    ''' WF_CTGRUPOTIPOROL.
    ''' </summary>
    Public Overridable ReadOnly Property WF_CATALOG_GRUPOTIPOROL() As String
        Get
            Return "WF_CATALOG_GRUPOTIPOROL"

        End Get
    End Property
    Public Overridable ReadOnly Property WF_CATALOG_NOTIFICACION_RESPUESTA() As String
        Get
            Return "WF_CATALOG_NOTIFICACION_RESPUESTA"
        End Get
    End Property
    Public Overridable ReadOnly Property WF_CATALOG_TIPOROL() As String
        Get
            Return "WF_CATALOG_TIPOROL"
        End Get
    End Property
    Public Overridable ReadOnly Property WF_CATALOGFASE() As String
        Get
            Return "WF_CATALOGFASE"
        End Get
    End Property

    ''' <summary>
    ''' This returns a column name. It is the same value as
    ''' WF_CATALOGFASERESPUESTA_COL_Catalogformulariodesignerreadonly. The CFD model cuts it to its
    ''' first 30 characters: 33 characters become CATALOGFORMULARIODESIGNERREADO.
    ''' </summary>
    Public Overridable ReadOnly Property WF_CATALOGFASE_COL_Catalogformulariodesignerreadonly() As String
        Get
            Return "CATALOGFORMULARIODESIGNERREADONLY"
        End Get
    End Property

    Public Overridable ReadOnly Property WF_CATALOGFASERESPUESTA() As String
        Get
            Return "WF_CATALOGFASERESPUESTA"
        End Get
    End Property
    Public Overridable ReadOnly Property WF_CATALOGFASERESPUESTA_COL_Catalogformulariodesignerreadonly() As String
        Get
            Return "CATALOGFORMULARIODESIGNERREADONLY"
        End Get
    End Property

    ''' <summary>
    ''' Column name. The CFD model cuts this 34-character name to 30, giving
    ''' CATALOGFORMULARIODESIGNERIGUAL.
    ''' </summary>
    Public Overridable ReadOnly Property WF_CATALOGFASERESPUESTA_COL_CatalogFormularioDesignerIgualFase As String
        Get
            Return "CATALOGFORMULARIODESIGNERIGUALFASE"
        End Get
    End Property

    ''' <summary>
    ''' Column name. The CFD model cuts it to 30 characters, giving DYNAFORMULARIODESIGNERIGUALFAS.
    ''' </summary>
    Public Overridable ReadOnly Property WF_CATALOGFASERESPUESTA_COL_DynaFormularioDesignerIgualFase As String
        Get
            Return "DYNAFORMULARIODESIGNERIGUALFASE"
        End Get
    End Property

    Public Overridable ReadOnly Property WF_CATALOGMODELOSTATUS() As String
        Get
            Return "WF_CATALOGMODELOSTATUS"
        End Get
    End Property
    Public Overridable ReadOnly Property WF_CATALOGNOTIFICACIONCADUCIDAD() As String
        Get
            Return "WF_CATALOGNOTIFICACIONCADUCIDAD"
        End Get
    End Property
    Public Overridable ReadOnly Property WF_CATALOGPROCESO() As String
        Get
            Return "WF_CATALOGPROCESO"
        End Get
    End Property
    ''' <summary>
    ''' This name and the next two have no CFD override. The CFD model therefore keeps the
    ''' WF_CATALOGPROCESO_ prefix for them, while WF_CATALOGPROCESO itself becomes WF_CTPROCESO.
    ''' </summary>
    Public Overridable ReadOnly Property WF_CATALOGPROCESO_ASIGNARPRODUCTOS() As String
        Get
            Return "WF_CATALOGPROCESO_ASIGNARPRODUCTOS"
        End Get
    End Property
    Public Overridable ReadOnly Property WF_CATALOGPROCESO_ASIGNARRECURSOS() As String
        Get
            Return "WF_CATALOGPROCESO_ASIGNARRECURSOS"
        End Get
    End Property
    Public Overridable ReadOnly Property WF_CATALOGPROCESO_CONDICIONES() As String
        Get
            Return "WF_CATALOGPROCESO_CONDICIONES"
        End Get
    End Property
    Public Overridable ReadOnly Property WF_CATALOGPROCESOAUTORIZADO() As String
        Get
            Return "WF_CATALOGPROCESOAUTORIZADO"
        End Get
    End Property
    Public Overridable ReadOnly Property WF_CATALOGPROCESOBOTON() As String
        Get
            Return "WF_CATALOGPROCESOBOTON"
        End Get
    End Property
    Public Overridable ReadOnly Property WF_CATALOGPROCESOCARPETA() As String
        Get
            Return "WF_CATALOGPROCESOCARPETA"
        End Get
    End Property
    Public Overridable ReadOnly Property WF_CATALOGPROCESOPROYECTO() As String
        Get
            Return "WF_CATALOGPROCESOPROYECTO"
        End Get
    End Property
    Public Overridable ReadOnly Property WF_CATALOGPROCESOTIPOROL() As String
        Get
            Return "WF_CATALOGPROCESOTIPOROL"
        End Get
    End Property

    ''' <summary>
    ''' Becomes WF_CTRESPUESTA in the CFD model.
    ''' </summary>
    Public Overridable ReadOnly Property WF_CATALOGRESPUESTA() As String
        Get
            Return "WF_CATALOGRESPUESTA"
        End Get
    End Property

    Public Overridable ReadOnly Property WF_CATALOGSTATUS() As String
        Get
            Return "WF_CATALOGSTATUS"
        End Get
    End Property

    Public Overridable ReadOnly Property WF_CATALOGTIPOFASE() As String
        Get
            Return "WF_CATALOGTIPOFASE"
        End Get
    End Property
    Public Overridable ReadOnly Property WF_CATALOGTIPOROLPARAMETRIZABLE() As String
        Get
            Return "WF_CATALOGTIPOROLPARAMETRIZABLE"
        End Get
    End Property

    ''' <summary>
    ''' Becomes WF_CTTIPOTIPOROL in the CFD model.
    ''' </summary>
    Public Overridable ReadOnly Property WF_CATALOGTIPOTIPOROL() As String
        Get
            Return "WF_CATALOGTIPOTIPOROL"
        End Get
    End Property

#End Region

#Region "Grupos TipoRol"

    ''' <summary>
    ''' The CFD model overrides this but returns the same string, so every model gives
    ''' WF_GRUPOTIPOROL_TIPOROL.
    ''' </summary>
    Public Overridable ReadOnly Property WF_GRUPOTIPOROL_TIPOROL() As String
        Get
            Return "WF_GRUPOTIPOROL_TIPOROL"
        End Get
    End Property
#End Region

#Region "Procesos Catalogo TipoRol"
    ''' <summary>
    ''' This name and the process parent-child and history names below have no overrides, so all
    ''' models share them.
    ''' </summary>
    Public Overridable ReadOnly Property WF_PROCESOCATALOGTIPOROL() As String
        Get
            Return "WF_PROCESOCATALOGTIPOROL"
        End Get
    End Property
#End Region

#Region "Procesos Padre Hijo"

    Public Overridable ReadOnly Property WF_PROCESOPADREHIJO() As String
        Get
            Return "WF_PROCESOPADREHIJO"
        End Get
    End Property

#End Region

#Region "Historial WF"

    Public Overridable ReadOnly Property WF_HISTORIALPROCESO() As String
        Get
            Return "WF_HISTORIALPROCESO"
        End Get
    End Property
    Public Overridable ReadOnly Property WF_HISTORIALPROCESO_ASUMIRDELEGAR() As String
        Get
            Return "WF_HISTORIALPROCESO_ASUMIRDELEGAR"
        End Get
    End Property
    Public Overridable ReadOnly Property WF_HISTORIALPROCESO_REGLA() As String
        Get
            Return "WF_HISTORIALPROCESO_REGLA"
        End Get
    End Property

#End Region

#Region "Esquemas XML"

    ''' <summary>
    ''' Not overridden, so every model uses SYS_ESQUEMAXML_ARCHIVO.
    ''' </summary>
    Public Overridable ReadOnly Property SYS_ESQUEMAXML_ARCHIVO() As String
        Get
            Return "SYS_ESQUEMAXML_ARCHIVO"
        End Get
    End Property


#End Region

End Class

''' <summary>
''' Data model whose table names carry the CFD_ or WF_CT prefix and whose long column names are cut
''' to 30 characters. Its two union-column properties pick a name by checking which columns exist in
''' CFD_UNIONES.
''' </summary>
<Serializable()>
Public Class cDataModel_CFD
    Inherits cDataModel

    ''' <summary>
    ''' Only forwards the database object to the base constructor, so the connection-hash key and
    ''' the 60-minute cache check run exactly as in cDataModel.
    ''' </summary>
    Public Sub New(ByVal aBD As _Comunes.cbasedatos)
        MyBase.New(aBD)
    End Sub

#Region "Composicion y traduccion Prefijos y Nombres de Modelo CFD"

    ''' <summary>
    ''' Lets callers tell this model from the default-named ones without comparing names.
    ''' </summary>
    Public Overrides ReadOnly Property isCFD() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CATALOGFORMULARIODESIGNER() As String
        Get
            Return "CFD_CAMPO"
        End Get
    End Property

    Public Overrides ReadOnly Property CATALOGFORMULARIODESIGNER_PA() As String
        Get
            Return "CFD_CAMPO_PA"
        End Get
    End Property

    Public Overrides ReadOnly Property CATALOGFORMULARIODESIGNERCALCULO() As String
        Get
            Return "CFD_CALCULO"
        End Get
    End Property

    Public Overrides ReadOnly Property CATALOGFORMULARIODESIGNERCAMPOTAB() As String
        Get
            Return "CFD_CAMPOTAB"
        End Get
    End Property

    Public Overrides ReadOnly Property CATALOGFORMULARIODESIGNERCONDICIONAL() As String
        Get
            Return "CFD_CONDICIONAL"
        End Get
    End Property

    ''' <summary>
    ''' ELEMENTODISENO is shortened to ED here.
    ''' </summary>
    Public Overrides ReadOnly Property CATALOGFORMULARIODESIGNERELEMENTODISENO() As String
        Get
            Return "CFD_ED"
        End Get
    End Property

    Public Overrides ReadOnly Property CATALOGFORMULARIODESIGNERELEMENTODISENO_PA() As String
        Get
            Return "CFD_ED_PA"
        End Get
    End Property

    Public Overrides ReadOnly Property CATALOGFORMULARIODESIGNERMODELO() As String
        Get
            Return "CFD_MODELO"
        End Get
    End Property

    Public Overrides ReadOnly Property CATALOGFORMULARIODESIGNERPLANTILLA() As String
        Get
            Return "CFD_PLANTILLA"
        End Get
    End Property

    Public Overrides ReadOnly Property CATALOGFORMULARIODESIGNERTABLAANEXA() As String
        Get
            Return "CFD_TABLAANEXA"
        End Get
    End Property

    Public Overrides ReadOnly Property CATALOGFORMULARIODESIGNERTABLAANEXA_PA() As String
        Get
            Return "CFD_TABLAANEXA_PA"
        End Get
    End Property

    Public Overrides ReadOnly Property CATALOGFORMULARIODESIGNERTABLAANEXATAB() As String
        Get
            Return "CFD_TABLAANEXATAB"
        End Get
    End Property

    Public Overrides ReadOnly Property CATALOGFORMULARIODESIGNERUNIONES() As String
        Get
            Return "CFD_UNIONES"
        End Get
    End Property

    ''' <summary>
    ''' Me.CATALOGFORMULARIODESIGNERUNIONES resolves to CFD_UNIONES in this class. The first probe's
    ''' cache key is therefore "CFD_UNIONES+CATALOGFORMULARIODESIGNERT1".
    ''' </summary>
    Public Overrides ReadOnly Property CATALOGFORMULARIODESIGNERUNIONES_COL_CATALOGFORMULARIODESIGNERTABLAANEXAPRINCIPAL() As String
        Get
            ' Tries the T1 column, then the 1 column, and otherwise returns the base principal column
            ' name. Each probe is cached, so it reaches the database at most once per cache lifetime.
            If Existe(Me.CATALOGFORMULARIODESIGNERUNIONES, "CATALOGFORMULARIODESIGNERT1") Then
                Return "CATALOGFORMULARIODESIGNERT1"
            ElseIf Existe(Me.CATALOGFORMULARIODESIGNERUNIONES, "CATALOGFORMULARIODESIGNER1") Then
                Return "CATALOGFORMULARIODESIGNER1"
            Else

                ' Reached when neither probed column exists. It yields
                ' CATALOGFORMULARIODESIGNERTABLAANEXAPRINCIPAL.
                Return MyBase.CATALOGFORMULARIODESIGNERUNIONES_COL_CATALOGFORMULARIODESIGNERTABLAANEXAPRINCIPAL
            End If

        End Get
    End Property

    ''' <summary>
    ''' When T2 is missing and 2 exists, both probes are cached: T2 as False and 2 as True. Later
    ''' calls answer from the cache.
    ''' </summary>
    Public Overrides ReadOnly Property CATALOGFORMULARIODESIGNERUNIONES_COL_CATALOGFORMULARIODESIGNERTABLAANEXASECUNDARIO() As String
        Get
            ' Tries T2, then 2, and otherwise returns the base secondary column name. The base
            ' property is called, not the override, so no further existence checks run.
            If Existe(Me.CATALOGFORMULARIODESIGNERUNIONES, "CATALOGFORMULARIODESIGNERT2") Then
                Return "CATALOGFORMULARIODESIGNERT2"
            ElseIf (Existe(Me.CATALOGFORMULARIODESIGNERUNIONES, "CATALOGFORMULARIODESIGNER2")) Then
                Return "CATALOGFORMULARIODESIGNER2"
            Else
                ' Reached when neither column exists. It yields
                ' CATALOGFORMULARIODESIGNERTABLAANEXASECUNDARIO.
                Return MyBase.CATALOGFORMULARIODESIGNERUNIONES_COL_CATALOGFORMULARIODESIGNERTABLAANEXASECUNDARIO
            End If

        End Get
    End Property
    Public Overrides ReadOnly Property CATALOGFORMULARIODESIGNERVALIDADOR() As String
        Get
            Return "CFD_VALIDADOR"
        End Get
    End Property

    Public Overrides ReadOnly Property CATALOGFORMULARIOTAB() As String
        Get
            Return "CFD_TAB"
        End Get
    End Property

    Public Overrides ReadOnly Property CATALOGFORMULARIOTAB_PA() As String
        Get
            Return "CFD_TAB_PA"
        End Get
    End Property

    Public Overrides ReadOnly Property CATALOGFORMULARIOTABLAANEXAALMACENAMIENTO() As String
        Get
            ' Spelled TABLANEXA here, unlike CFD_TABLAANEXA above.
            Return "CFD_TABLANEXAALMACENAMIENTO"
        End Get
    End Property

    Public Overrides ReadOnly Property CATALOGFORMULARIOTIPODATOS() As String
        Get
            Return "CFD_TIPODATOS"
        End Get
    End Property

    Public Overrides ReadOnly Property CATALOGFORMULARIOTIPODATOS_PA() As String
        Get
            Return "CFD_TIPODATOS_PA"
        End Get
    End Property

    ''' <summary>
    ''' Returns the same value as the base property.
    ''' </summary>
    Public Overrides ReadOnly Property ALLCOLUMNS() As String
        Get
            Return CFD_COLUMNAS
        End Get
    End Property

#End Region

#Region "WF CFD"

    ''' <summary>
    ''' The WF overrides below replace CATALOG with CT in table names. The names of any WF
    ''' properties not overridden here stay as in the base class.
    ''' </summary>
    Public Overrides ReadOnly Property WF_CATALOG_GRUPOTIPOROL() As String
        Get
            Return "WF_CTGRUPOTIPOROL"
        End Get
    End Property
    Public Overrides ReadOnly Property WF_CATALOG_NOTIFICACION_RESPUESTA() As String
        Get
            Return "WF_CTNOTIFICACION_RESPUESTA"
        End Get
    End Property
    Public Overrides ReadOnly Property WF_CATALOG_TIPOROL() As String
        Get
            Return "WF_CTTIPOROL"
        End Get
    End Property
    Public Overrides ReadOnly Property WF_CATALOGFASE() As String
        Get
            Return "WF_CTFASE"
        End Get
    End Property

    ''' <summary>
    ''' First 30 characters of CATALOGFORMULARIODESIGNERREADONLY. The 33-character base name loses
    ''' its last 3 letters.
    ''' </summary>
    Public Overrides ReadOnly Property WF_CATALOGFASE_COL_Catalogformulariodesignerreadonly() As String
        Get
            Return "CATALOGFORMULARIODESIGNERREADO"
        End Get
    End Property
    Public Overrides ReadOnly Property WF_CATALOGFASERESPUESTA() As String
        Get
            Return "WF_CTFASERESPUESTA"
        End Get
    End Property
    Public Overrides ReadOnly Property WF_CATALOGFASERESPUESTA_COL_Catalogformulariodesignerreadonly() As String
        Get
            ' Same 30-character cut as the fase column above, applied to the fase-response table.
            Return "CATALOGFORMULARIODESIGNERREADO"
        End Get
    End Property

    Public Overrides ReadOnly Property WF_CATALOGFASERESPUESTA_COL_CatalogFormularioDesignerIgualFase As String
        Get
            ' First 30 characters of CATALOGFORMULARIODESIGNERIGUALFASE.
            Return "CATALOGFORMULARIODESIGNERIGUAL"
        End Get
    End Property

    Public Overrides ReadOnly Property WF_CATALOGFASERESPUESTA_COL_DynaFormularioDesignerIgualFase As String
        Get
            ' First 30 characters of DYNAFORMULARIODESIGNERIGUALFASE.
            Return "DYNAFORMULARIODESIGNERIGUALFAS"
        End Get
    End Property

    Public Overrides ReadOnly Property WF_CATALOGMODELOSTATUS() As String
        Get
            Return "WF_CTMODELOSTATUS"
        End Get
    End Property
    Public Overrides ReadOnly Property WF_CATALOGNOTIFICACIONCADUCIDAD() As String
        Get
            Return "WF_CTNOTIFICACIONCADUCIDAD"
        End Get
    End Property
    ''' <summary>
    ''' Only the plain process table is renamed here. Its _ASIGNARPRODUCTOS, _ASIGNARRECURSOS and
    ''' _CONDICIONES variants keep their base names.
    ''' </summary>
    Public Overrides ReadOnly Property WF_CATALOGPROCESO() As String
        Get
            Return "WF_CTPROCESO"
        End Get
    End Property
    Public Overrides ReadOnly Property WF_CATALOGPROCESOAUTORIZADO() As String
        Get
            Return "WF_CTPROCESOAUTORIZADO"
        End Get
    End Property
    Public Overrides ReadOnly Property WF_CATALOGPROCESOBOTON() As String
        Get
            Return "WF_CTPROCESOBOTON"
        End Get
    End Property
    Public Overrides ReadOnly Property WF_CATALOGPROCESOCARPETA() As String
        Get
            Return "WF_CTPROCESOCARPETA"
        End Get
    End Property
    Public Overrides ReadOnly Property WF_CATALOGPROCESOPROYECTO() As String
        Get
            Return "WF_CTPROCESOPROYECTO"
        End Get
    End Property
    Public Overrides ReadOnly Property WF_CATALOGPROCESOTIPOROL() As String
        Get
            Return "WF_CTPROCESOTIPOROL"
        End Get
    End Property

    Public Overrides ReadOnly Property WF_CATALOGRESPUESTA() As String
        Get
            Return "WF_CTRESPUESTA"
        End Get
    End Property
    Public Overrides ReadOnly Property WF_CATALOGSTATUS() As String
        Get
            Return "WF_CTSTATUS"
        End Get
    End Property

    Public Overrides ReadOnly Property WF_CATALOGTIPOFASE() As String
        Get
            Return "WF_CTTIPOFASE"
        End Get
    End Property
    Public Overrides ReadOnly Property WF_CATALOGTIPOROLPARAMETRIZABLE() As String
        Get
            Return "WF_CTTIPOROLPARAMETRIZABLE"
        End Get
    End Property
    Public Overrides ReadOnly Property WF_CATALOGTIPOTIPOROL() As String
        Get
            Return "WF_CTTIPOTIPOROL"
        End Get
    End Property
    ''' <summary>
    ''' Returns the same string as the base property, so overriding it changes nothing.
    ''' </summary>
    Public Overrides ReadOnly Property WF_GRUPOTIPOROL_TIPOROL() As String
        Get
            Return "WF_GRUPOTIPOROL_TIPOROL"
        End Get
    End Property

#End Region


End Class

''' <summary>
''' Model that adds nothing to cDataModel beyond its constructor. Every table and column name keeps
''' its default, and isCFD stays False.
''' </summary>
<Serializable()>
Public Class cDataModel_CTALOGFORMULARIODESIGNER
    Inherits cDataModel

    ''' <summary>
    ''' Forwards the database object so the shared existence cache is set up as in the base class.
    ''' </summary>
    Public Sub New(ByVal aBD As _Comunes.cbasedatos)
        MyBase.New(aBD)
    End Sub


End Class
