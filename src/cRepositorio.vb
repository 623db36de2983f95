' Models one navigation repository and the trees built from such repositories. A repository is
' filled from a row of the REPOSITORIO table (LoadXRow) or from a `repositorio` XML node
' (LoadXXML), and either call must run first, because it sets pModoDeCarga, which Elementos uses
' to load the element tree. The title, form name, form id and access rights are each worked out on
' demand from stored text: an empty text gives a default, JScript text goes to a script evaluator,
' and any other text runs as SQL after profile variables are substituted. The shared loaders build
' each repository as its subclass for the type, drop ones the user cannot access, and link parents
' and children by Id. They then prune repeated ancestors, and Repositorio2XML writes the same
' attribute names LoadXXML reads.
Imports _Comunes


<System.Serializable()> Public Class cRepositorio
    Inherits cClaseBaseConCCom

#Region "Propiedades de la clase"
    ''' <summary>
    ''' Raw identifier as loaded; the public Id adds the DEV prefix for development repositories,
    ''' while XML export writes this raw value.
    ''' </summary>
    Protected pId As String = String.Empty

    Protected pNombre As String = String.Empty

    Public Nivel2Expand As Integer = 1
    Public Orden As Integer = 0
    Public Columna As Integer = 0


    ''' <summary>
    ''' Cached element tree; Nothing means not loaded yet, and Elementos fills it on first access or
    ''' when a refresh is forced.
    ''' </summary>
    Protected pElementosDelRepositorio As cSortedRepElementCollection = Nothing
    Protected pArbolDelRepositorio As Collection = Nothing

    ''' <summary>
    ''' Chooses the subclass in InstanciarObjetoRepositorioApropiado and, when Calendario, lets the
    ''' access query or script grant Alta.
    ''' </summary>
    Public Tipo As eTipo = eTipo.Vacio
    ''' <summary>
    ''' Each SQL* field holds either a SQL statement or a JScript script; an empty value makes the
    ''' matching Get_ method return its default without evaluating anything.
    ''' </summary>
    Public SQLAcceso As String = String.Empty
    Public SQLNbFormulario As String = String.Empty
    Public SQLIdFormulario As String = String.Empty
    Public SQLTitulo As String = String.Empty

    Protected pTitulo As String = String.Empty

    Protected pTooltip As String = String.Empty
    Protected pTituloExtendido As String = String.Empty
    ''' <summary>
    ''' Marks that the title fields below are filled. Being NonSerialized, it comes back False after
    ''' deserialization, so the title is evaluated again rather than trusted from the stream.
    ''' </summary>
    <NonSerialized()> Protected pLeidoTitulo As Boolean = False
    Protected pDescripcion As String = String.Empty
    Protected pImagen As String = String.Empty
    Protected pCssClass As String = String.Empty

    ''' <summary>
    ''' Only honoured for root repositories; the ModoPresentacionHijos property reports
    ''' MenuPorDefecto for any repository that has a parent id.
    ''' </summary>
    Protected pModoPresentacionHijos As eModoPresentacionHijos = eModoPresentacionHijos.MenuPorDefecto

    ''' <summary>
    ''' Starts with the same values Get_InfoEdicion returns for an empty SQLAcceso, and is replaced
    ''' each time ComprobarVisibilidad or ComprobarAccesibilidad_ runs.
    ''' </summary>
    Public InfoAcceso As cRepositorioInfoEdicion = New cRepositorioInfoEdicion(1, 1, False, False)

    ''' <summary>
    ''' Empty for a root repository; otherwise it holds the parent's Id, as read from
    ''' PadreId/padreid or set by SetRepositorioPadre.
    ''' </summary>
    Public IdRepositorioPadre As String = String.Empty
    ''' <summary>
    ''' Children keyed by their Id, so adding a second child with the same key would throw; callers
    ''' check Contains first.
    ''' </summary>
    Public RepositoriosHijos As New Collection


    Protected pRepositorioPadre As cRepositorio = Nothing

    Protected Const DEV As String = "DEV"
    ''' <summary>
    ''' When True, Id gets the DEV prefix, the element tree is read from the development XML schema,
    ''' and the repository is skipped by XML export.
    ''' </summary>
    Public Desarrollo As Boolean = False

    ''' <summary>
    ''' Set only by LoadXRow (BaseDeDatos) or LoadXXML (EsquemaXML); while it is still 0 neither
    ''' branch of pCargarElementosDelRepositorio runs.
    ''' </summary>
    Protected pModoDeCarga As eModoDeCargaDelRepositorio
    ''' <summary>
    ''' Moves from NoLeido_0 to LeidoRepositorio_1 after a load method and to
    ''' LeidoRepositorioYArbol_2 after the XML element tree is read.
    ''' </summary>
    Protected pEstadoDeCarga As eEstadoDeCargaDelRepositorio = eEstadoDeCargaDelRepositorio.NoLeido_0

    Public Sub New(ByVal C As cComunArea)
        MyBase.New(C)
    End Sub
#End Region '---------------------------------- Ffin Propiedades de la clase

#Region "Identificación del Objeto Repositorio"
    Public Overloads ReadOnly Property Id() As String
        Get
            ' For example, pId "12" gives "DEV12" when Desarrollo is True and "12" otherwise, so
            ' development and normal repositories do not share keys in collections indexed by Id.
            Return IIf(Desarrollo, DEV, String.Empty) & pId
        End Get
    End Property
    Public ReadOnly Property NombreInterno() As String
        Get
            Return pNombre

        End Get
    End Property
    ''' <summary>
    ''' With a SQLTitulo the displayed name is the evaluated title, and Get_Titulo is evaluated
    ''' again on each access until one evaluation succeeds and sets pLeidoTitulo.
    ''' </summary>
    Public Overloads ReadOnly Property Nombre() As String
        Get
            If cUtilCadena.IsNull(SQLTitulo) Then
                Return pNombre
            Else
                Return Get_Titulo()
            End If

        End Get
    End Property
    Public ReadOnly Property ModoPresentacionHijos() As eModoPresentacionHijos
        Get
            If cUtilCadena.IsNull(IdRepositorioPadre) Then
                Return pModoPresentacionHijos
            Else
                Return eModoPresentacionHijos.MenuPorDefecto
            End If
        End Get
    End Property


    Public ReadOnly Property ModoDeCarga() As eModoDeCargaDelRepositorio
        Get
            Return pModoDeCarga
        End Get
    End Property
    Public Overridable Function LoadXRow(ByVal sel As cSelect_) As Boolean

        Try
            If sel.EOF Then Return False

            pId = sel.Campo("Id").ToString
            pNombre = sel.Campo("Nombre").ToString

            Nivel2Expand = sel.CampoNum("Nivel2Expand", 1)
            Me.Tipo = CType(sel.CampoNumSiExiste("Tipo", 0), cRepositorio.eTipo)

            Me.SQLAcceso = sel.CampoSiExiste("SQLAcceso", "").ToString
            Me.SQLNbFormulario = sel.CampoSiExiste("SQLNbFormulario", "").ToString
            Me.SQLIdFormulario = sel.CampoSiExiste("SQLIdFormulario", "").ToString
            Me.SQLTitulo = sel.CampoSiExiste("SQLTitulo", "").ToString

            Me.IdRepositorioPadre = sel.CampoSiExiste("PadreId", "").ToString

            Me.Orden = CInt(sel.CampoNumSiExiste("orden", 0))
            ' The database column is named "grupo", while the XML attribute for the same value is
            ' "columna".
            Me.Columna = CInt(sel.CampoNumSiExiste("grupo", 0))

            Me.pModoPresentacionHijos = CType(sel.CampoNumSiExiste("modo", 0), eModoPresentacionHijos)

            ' Resetting the flag makes the next Get_Titulo or Get_Tooltip re-evaluate the newly
            ' loaded SQLTitulo instead of returning a title cached from earlier data.
            Me.pLeidoTitulo = False

            ' Recording the source here decides how Elementos later loads the tree: from the
            ' database or from the XML schema.
            Me.pModoDeCarga = eModoDeCargaDelRepositorio.BaseDeDatos
            Me.pEstadoDeCarga = eEstadoDeCargaDelRepositorio.LeidoRepositorio_1

            Return True

        Catch ex As Exception
            Me.TrataError(ex, "LoadXRow")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' CInt normalises the id before it is sent as a numeric key, so "007" queries ID 7, and a
    ''' non-numeric aId throws into the Catch, which returns False. The True result only reports
    ''' that the query ran; an empty result leaves the object as it was.
    ''' </summary>
    Public Function LoadXId(ByVal aId As String) As Boolean
        Try
            Dim sel As _Comunes.cSelect_

            sel = Me.BaseDatos.Select_AllColumnsXId("REPOSITORIO", -1, "ID", CStr(CInt(aId)), cQueryGen.eTipoDato.Numerico, -1, CDebugItem.eTipoCodigo.MesaDeTrabajo, DbgInfo("LoadXId", aId))
            If Not sel.EOF Then Me.LoadXRow(sel)
            sel.Close()

            Return True
        Catch error_ As System.Exception
            Me.TrataError(error_, "LoadXId:" & aId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Mirrors LoadXRow field for field, reading lower-case attributes with the same defaults. The
    ''' element name check ignores case, so a node named "Repositorio" is accepted too.
    ''' </summary>
    Public Function LoadXXML(ByVal aXMLRep As Xml.XmlNode) As Boolean
        Try

            If aXMLRep Is Nothing Then Return False
            If aXMLRep.Name.ToLower <> "repositorio" Then Return False

            pId = cUtilXML.strAttribute(aXMLRep, "id", "")
            pNombre = cUtilXML.strAttribute(aXMLRep, "nombre", "")

            Nivel2Expand = cUtilXML.IntAttribute(aXMLRep, "nivel2expand", 1)
            Me.Tipo = CType(cUtilXML.IntAttribute(aXMLRep, "tipo", 0), cRepositorio.eTipo)

            Me.SQLAcceso = cUtilXML.strAttribute(aXMLRep, "sqlacceso", "")
            Me.SQLNbFormulario = cUtilXML.strAttribute(aXMLRep, "sqlnbformulario", "")
            Me.SQLIdFormulario = cUtilXML.strAttribute(aXMLRep, "sqlidformulario", "")
            Me.SQLTitulo = cUtilXML.strAttribute(aXMLRep, "sqltitulo", "")

            Me.IdRepositorioPadre = cUtilXML.strAttribute(aXMLRep, "padreid", "")

            Me.Orden = cUtilXML.IntAttribute(aXMLRep, "orden", 0)
            Me.Columna = cUtilXML.IntAttribute(aXMLRep, "columna", 0)

            Me.pModoPresentacionHijos = CType(cUtilXML.IntAttribute(aXMLRep, "modo", 0), eModoPresentacionHijos)

            Me.pLeidoTitulo = False

            Me.pModoDeCarga = eModoDeCargaDelRepositorio.EsquemaXML
            Me.pEstadoDeCarga = eEstadoDeCargaDelRepositorio.LeidoRepositorio_1

            Return True

        Catch ex As Exception
            ' The error message uses Id, which by this point may hold a pId loaded from this node
            ' or the previous value.
            Me.TrataError(ex, "LoadXXML (" & Me.Id & ")")
            Return False
        End Try
    End Function


#End Region

#Region "Repositorio Padre"

    Public ReadOnly Property RepositorioPadre() As cRepositorio
        Get
            Return Me.pRepositorioPadre
        End Get
    End Property
    ''' <summary>
    ''' MEtodo para setear el RepositorioPadre de un Repositorio (Al cargarse todo el esquema del repositorio)
    ''' </summary>
    Public Sub SetRepositorioPadre(ByVal aPadre As cRepositorio)
        ' The parent's Id is read through the public property, so a development parent stores its
        ' DEV-prefixed key. Removing an existing entry under the same key before adding lets the
        ' same child be attached again without a duplicate-key exception, and the new object
        ' replaces the old one.
        pRepositorioPadre = aPadre
        If aPadre Is Nothing Then
            IdRepositorioPadre = String.Empty
        Else
            IdRepositorioPadre = pRepositorioPadre.Id
            ' Guards against a parent whose collection was set to Nothing, for example after
            ' deserialization.
            If pRepositorioPadre.RepositoriosHijos Is Nothing Then pRepositorioPadre.RepositoriosHijos = New Microsoft.VisualBasic.Collection

            If pRepositorioPadre.RepositoriosHijos.Contains(Me.Id) Then pRepositorioPadre.RepositoriosHijos.Remove(Me.Id)
            pRepositorioPadre.RepositoriosHijos.Add(Me, Me.Id)

        End If
    End Sub
#End Region

#Region "Cargar el Arbol de Elementos del Repositorio"
    ''' <summary>
    ''' Loads once and caches. Passing ForzarRefresco True reloads from the source recorded in
    ''' ModoDeCarga.
    ''' </summary>
    Public ReadOnly Property Elementos(Optional ByVal ForzarRefresco As Boolean = False) As cSortedRepElementCollection
        Get
            If pElementosDelRepositorio Is Nothing Or ForzarRefresco Then
                pElementosDelRepositorio = pCargarElementosDelRepositorio()
            End If
            Return pElementosDelRepositorio
        End Get
    End Property
    ''' <summary>
    ''' Both branches store the result in pElementosDelRepositorio themselves; if no load mode was
    ''' ever set, the current value, Nothing on a first call, is returned.
    ''' </summary>
    Protected Function pCargarElementosDelRepositorio() As cSortedRepElementCollection
        If Me.ModoDeCarga = eModoDeCargaDelRepositorio.BaseDeDatos Then
            Me.pElementosDelRepositorio = cRepositorioElemento.TodosLosElementosXRepositorio(Me.MiCom, Me)
        End If
        If pModoDeCarga = eModoDeCargaDelRepositorio.EsquemaXML Then
            Me.CargarArbolDelRpositorioXEsquemaXML()
        End If

        Return pElementosDelRepositorio
    End Function

#End Region

#Region "Encontrar un Elemento del Repositorio"
    ''' <summary>
    ''' Tries a direct key lookup among the top-level elements first, then searches each top-level
    ''' element's descendants through EncontrarElementoHijo in collection order, returning the first
    ''' match. Reading Elementos here triggers the tree load if it has not happened yet.
    ''' </summary>
    Public Function EncontrarElemento(ByVal IdElemento As String) As cRepositorioElemento
        If Elementos Is Nothing Then
            Return Nothing
        ElseIf Elementos.ContainsEl(IdElemento) Then
            Return Elementos.ItemEl(IdElemento)
        Else
            For Each Elem As cRepositorioElemento In Elementos.InnerCollection
                Dim Encontrado As cRepositorioElemento = Elem.EncontrarElementoHijo(IdElemento)

                If Encontrado IsNot Nothing Then Return Encontrado
            Next
            Return Nothing
        End If
    End Function
#End Region

#Region "Características del Repositorio"

    ''' <summary>
    ''' Refreshes InfoAcceso as a side effect; any error counts as not visible.
    ''' </summary>
    Public Function ComprobarVisibilidad() As Boolean
        Try
            InfoAcceso = Me.Get_InfoEdicion()
            Return InfoAcceso.Visible
        Catch ex As Exception
            Me.TrataError(ex, "ComprobarAccesibilidad", "", True)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Unlike ComprobarVisibilidad, this tests the Prohibido flag rather than Visible. The loaders
    ''' use it to filter repositories, and any error counts as not accessible.
    ''' </summary>
    Public Function ComprobarAccesibilidad_() As Boolean
        Try
            InfoAcceso = Me.Get_InfoEdicion()
            Return Not InfoAcceso.Prohibido
        Catch ex As Exception
            Me.TrataError(ex, "ComprobarAccesibilidad", "", True)
            Return False
        End Try
    End Function

#End Region

#Region "Formularios que se abre con el repositorio"
    ''' <summary>
    ''' The button id is discarded. Its initial value "NOSEUSA" stays unless the query or script
    ''' supplies one.
    ''' </summary>
    Public Function Get_NBFormulario() As String
        Try
            Dim aNbFormulario As String = String.Empty
            Dim aNbButton As String = "NOSEUSA"
            Get_NBFormulario_And_ButtonId(aNbFormulario, aNbButton)
            Return aNbFormulario

        Catch ex As Exception
            Me.TrataError(ex, "Get_NombreFormulario")
            Return String.Empty
        End Try

    End Function
    ''' <summary>
    ''' Both arguments are passed by reference and are only written when the source returns data, so
    ''' whatever the caller passes in acts as the default; an empty SQLNbFormulario leaves both
    ''' untouched.
    ''' </summary>
    Public Sub Get_NBFormulario_And_ButtonId(ByRef NbFormulario As String, ByRef NbButton As String)

        Try

            If cUtilCadena.IsNull(Me.SQLNbFormulario) Then
                Exit Sub
            End If
            If cCalculo.StrScript2TipoCalculo(Me.SQLNbFormulario) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                Get_NBFormulario_JSCRIPT(NbFormulario, NbButton)
            Else
                Get_NBFormulario_SQL(NbFormulario, NbButton)
            End If
        Catch ex As Exception
            Me.TrataError(ex, "pProcesar_NBFormularioScript")
        End Try

    End Sub
    ''' <summary>
    ''' Only the first row is read: column 0 is the form name and an optional column 1 is the button
    ''' id. The Finally block closes the reader even when reading throws.
    ''' </summary>
    Protected Sub Get_NBFormulario_SQL(ByRef NbFormulario As String, ByRef NbButton As String)
        Dim mSQL As String = cUtilSustituirVariables.SustituirVariables_Perfil(MiCom, Me.SQLNbFormulario)
        Dim sel As New _Comunes.cSelect_(Me.BaseDatos, mSQL)

        Try
            If Not sel.EOF Then
                NbFormulario = sel.Campo(0).ToString
                NbButton = CStr(sel.CampoSiExiste(1, String.Empty))
            End If
        Finally
            sel.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing result from the evaluator leaves both values as the caller passed them; the error
    ''' text in msgError is not examined.
    ''' </summary>
    Protected Sub Get_NBFormulario_JSCRIPT(ByRef NbFormulario As String, ByRef NbButton As String)

        Dim mEvaluator As New cCalculoScriptEvaluator_Repositorio_SQLNbFormulario(Me.MiCom, Me)
        Dim msgError As String = String.Empty
        Dim Salida As cCalcResultadoScript_Repositorio_NBFormulario = CType(mEvaluator.EvaluaScript(Me.SQLNbFormulario, msgError), cCalcResultadoScript_Repositorio_NBFormulario)

        If Not Salida Is Nothing Then
            NbFormulario = Salida.formName
            NbButton = Salida.buttonId
        End If
    End Sub

    ''' <summary>
    ''' Same dispatch as Get_NBFormulario_And_ButtonId, but it returns the id directly and gives an
    ''' empty string for an empty source or an error.
    ''' </summary>
    Public Function Get_IdFormulario() As String

        Try

            If cUtilCadena.IsNull(Me.SQLIdFormulario) Then
                Return String.Empty
            End If
            If cCalculo.StrScript2TipoCalculo(Me.SQLIdFormulario) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                Return Get_IdFormulario_JSCRIPT()
            Else
                Return Get_IdFormulario_SQL()
            End If
        Catch ex As Exception
            Me.TrataError(ex, "Get_NombreFormulario")
            Return String.Empty
        End Try

    End Function
    ''' <summary>
    ''' Returns column 0 of the first row, or an empty string when the query yields no rows.
    ''' </summary>
    Public Function Get_IdFormulario_SQL() As String

        Dim mSQL As String = cUtilSustituirVariables.SustituirVariables_Perfil(MiCom, Me.SQLIdFormulario)
        Dim sel As New _Comunes.cSelect_(Me.BaseDatos, mSQL)

        Try
            If sel.EOF Then
                Return String.Empty
            Else
                Return sel.Campo(0).ToString
            End If
        Finally
            sel.Close()
        End Try

    End Function
    ''' <summary>
    ''' An evaluator result of Nothing maps to an empty string.
    ''' </summary>
    Public Function Get_IdFormulario_JSCRIPT() As String

        Dim mEvaluator As New cCalculoScriptEvaluator_Repositorio_SQLIdFormulario(Me.MiCom, Me)
        Dim msgError As String = String.Empty
        Dim Salida As cCalcResultadoScript_Repositorio_SQLIdFormulario = CType(mEvaluator.EvaluaScript(Me.SQLIdFormulario, msgError), cCalcResultadoScript_Repositorio_SQLIdFormulario)

        If Salida Is Nothing Then
            Return String.Empty
        Else
            Return Salida.id
        End If

    End Function
#End Region

#Region "Titulo del repositorio"
    ''' <summary>
    ''' Returns the cached title once any evaluation has succeeded. While the query returns no row
    ''' or the script returns Nothing, pLeidoTitulo stays False and every call evaluates the source
    ''' again.
    ''' </summary>
    Public Function Get_Titulo() As String
        If pLeidoTitulo Then
            Return pTitulo
        Else
            Dim retVal As String = String.Empty
            Dim retVal2 As String = String.Empty
            Return Get_Titulo(retVal, retVal2)
        End If
    End Function


    ''' <summary>
    ''' The helpers fill pTitulo, pTooltip, pTituloExtendido, pDescripcion, pImagen and pCssClass as
    ''' well as returning the title; the other values are read afterwards through Get_Tooltip and
    ''' the read-only properties below.
    ''' </summary>
    Public Function Get_Titulo(ByRef Tooltip As String, ByRef TituloExtendido As String) As String

        Try

            If cUtilCadena.IsNull(Me.SQLTitulo) Then
                Return String.Empty
            End If
            If cCalculo.StrScript2TipoCalculo(Me.SQLTitulo) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                Return Get_Titulo_JSCRIPT()
            Else
                Return Get_Titulo_SQL()
            End If
        Catch ex As Exception
            Me.TrataError(ex, "Get_Titulo")
            Return String.Empty
        End Try

    End Function
    ''' <summary>
    ''' The first row supplies up to six columns in fixed order: 0 title, 1 tooltip, 2 extended
    ''' title, 3 description, 4 image id, 5 CSS class. Missing trailing columns become empty
    ''' strings.
    ''' </summary>
    Public Function Get_Titulo_SQL() As String

        Dim mSQL As String = cUtilSustituirVariables.SustituirVariables_Perfil(MiCom, Me.SQLTitulo)
        Dim sel As New _Comunes.cSelect_(Me.BaseDatos, mSQL)

        Try
            If sel.EOF Then
                Return ""
            Else
                pTitulo = sel.Campo(0).ToString
                pTooltip = sel.CampoSiExiste(1, String.Empty).ToString
                pTituloExtendido = sel.CampoSiExiste(2, String.Empty).ToString
                pDescripcion = sel.CampoSiExiste(3, String.Empty).ToString
                pImagen = sel.CampoSiExiste(4, String.Empty).ToString
                pCssClass = sel.CampoSiExiste(5, String.Empty).ToString
                pLeidoTitulo = True

                Return sel.Campo(0).ToString

            End If
        Finally
            sel.Close()
        End Try

    End Function

    ''' <summary>
    ''' Copies every field of the script result, so a script fills the same six values as the SQL
    ''' form.
    ''' </summary>
    Public Function Get_Titulo_JSCRIPT() As String

        Dim mEvaluator As New cCalculoScriptEvaluator_Repositorio_SQLTitulo(Me.MiCom, Me)
        Dim msgError As String = String.Empty
        Dim Salida As cCalcResultadoScript_Repositorio_SQLTitulo = CType(mEvaluator.EvaluaScript(Me.SQLTitulo, msgError), cCalcResultadoScript_Repositorio_SQLTitulo)

        If Salida Is Nothing Then
            Return String.Empty
        Else
            pTitulo = Salida.title
            pTooltip = Salida.tooltip
            pTituloExtendido = Salida.extendedTitle
            pDescripcion = Salida.description
            pImagen = Salida.imagen
            pCssClass = Salida.cssClass
            pLeidoTitulo = True

            Return pTitulo
        End If

    End Function
    ''' <summary>
    ''' Forces a title evaluation when none has succeeded. The development wrapper built in
    ''' RepositoriosDeDesarrollo presets pTooltip and pLeidoTitulo, so its tooltip is returned
    ''' without running anything.
    ''' </summary>
    Public Function Get_Tooltip() As String
        If pLeidoTitulo Then
            Return pTooltip
        Else
            Dim aTituloCorto As String = String.Empty
            Dim aTituloExtendido As String = String.Empty

            Get_Titulo(aTituloCorto, aTituloExtendido)

            Return pTooltip
        End If
    End Function
    ''' <summary>
    ''' TituloExtendido, Descripcion, IdImagen and cssClass do not trigger loading; they stay empty
    ''' until Get_Titulo or Get_Tooltip has succeeded.
    ''' </summary>
    Public ReadOnly Property TituloExtendido() As String
        Get
            Return pTituloExtendido
        End Get
    End Property
    Public ReadOnly Property Descripcion() As String
        Get
            Return pDescripcion
        End Get
    End Property
    Public ReadOnly Property IdImagen() As String
        Get
            Return pImagen
        End Get
    End Property
    Public ReadOnly Property cssClass() As String
        Get
            Return pCssClass
        End Get
    End Property
#End Region

#Region "Edicion del Repositorio - Accesos al mismo "
    ''' <summary>
    ''' An empty SQLAcceso gives the permissive default (1, 1, False, False), while an exception
    ''' gives (0, 0, False, False). Callers such as ComprobarAccesibilidad_ rely on this difference.
    ''' </summary>
    Public Function Get_InfoEdicion() As cRepositorioInfoEdicion
        Try
            If cUtilCadena.IsNull(Me.SQLAcceso) Then
                Return New cRepositorioInfoEdicion(1, 1, False, False)
            End If
            If cCalculo.StrScript2TipoCalculo(Me.SQLAcceso) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                Return Get_InfoEdicion_JSCRIPT()
            Else
                Return Get_InfoEdicion_SQL()
            End If
        Catch ex As Exception
            Me.TrataError(ex, "Get_NombreFormulario")
            Return New cRepositorioInfoEdicion(0, 0, False, False)
        End Try
    End Function
    ''' <summary>
    ''' Overridable so subclasses can read access rights differently. Column 0 sets lectura, with 0
    ''' when absent, and column 1 sets Edicion, keeping the constructor value when absent. Alta
    ''' comes from column 2 only for Calendario repositories, and Borrado is always False. An empty
    ''' result gives the permissive default.
    ''' </summary>
    Protected Overridable Function Get_InfoEdicion_SQL() As cRepositorioInfoEdicion
        Dim RetVal

        Try
            Dim mSQL As String = cUtilSustituirVariables.SustituirVariables_Perfil(MiCom, Me.SQLAcceso)
            Dim sel As New _Comunes.cSelect_(Me.BaseDatos, mSQL)

            Try
                If sel.EOF Then
                    Return New cRepositorioInfoEdicion(1, 1, False, False)

                Else

                    RetVal = New cRepositorioInfoEdicion()
                    RetVal.SetLectura = sel.CampoNumSiExiste(0, 0)
                    RetVal.Edicion = sel.CampoNumSiExiste(1, RetVal.Edicion)
                    RetVal.Alta = False
                    RetVal.Borrado = False

                    If Tipo = eTipo.Calendario Then
                        RetVal.Alta = sel.CampoBoolSiExiste(2, RetVal.Alta)
                    End If


                    Return RetVal
                End If
            Finally
                sel.Close()
            End Try

        Catch error_ As System.Exception
            Me.TrataError(error_, "Get_InfoEdicion_SQL", "", True)
            Return New cRepositorioInfoEdicion(0, 0, False, False)
        End Try
    End Function
    ''' <summary>
    ''' Maps the script result onto the same structure: visible sets lectura, enabled sets Edicion,
    ''' a non-zero refrescar sets Refresh, and a non-zero alta sets Alta only for Calendario
    ''' repositories.
    ''' </summary>
    Protected Overridable Function Get_InfoEdicion_JSCRIPT() As cRepositorioInfoEdicion

        Dim mEvaluator As New cCalculoScriptEvaluator_Repositorio_SQLAcceso(Me.MiCom, Me)
        Dim msgError As String = String.Empty
        Dim Salida As cCalcResultadoScript_Repositorio_SQLAcceso = CType(mEvaluator.EvaluaScript(Me.SQLAcceso, msgError), cCalcResultadoScript_Repositorio_SQLAcceso)

        If Salida Is Nothing Then
            Return New cRepositorioInfoEdicion(1, 1, False, False)
        Else

            Dim mRetVal As New cRepositorioInfoEdicion()

            mRetVal.SetLectura = Salida.visible
            mRetVal.Edicion = Salida.enabled
            mRetVal.Alta = False
            mRetVal.Borrado = False
            mRetVal.Refresh = (Salida.refrescar <> 0)

            If Tipo = eTipo.Calendario Then
                mRetVal.Alta = (Salida.alta <> 0)
            End If

            Return mRetVal

        End If

    End Function


#End Region

#Region "XML - Exportación de los Repositorios"
    ''' <summary>
    ''' Writes the same attribute names that LoadXXML reads, using pId so the DEV prefix is never
    ''' exported. "modo" goes through ModoPresentacionHijos, so non-root repositories always export
    ''' 0. The element is appended before recursing so that children nest inside it, and development
    ''' children are skipped.
    ''' </summary>
    Public Function Repositorio2XML(ByRef XML As Xml.XmlDocument, ByVal Parent As Xml.XmlElement) As Xml.XmlElement

        Dim XMLRepositorio As Xml.XmlElement
        XMLRepositorio = XML.CreateElement("repositorio")

        XMLRepositorio.SetAttribute("id", pId)
        XMLRepositorio.SetAttribute("padreid", Me.IdRepositorioPadre)
        XMLRepositorio.SetAttribute("tipo", CStr(CInt(Me.Tipo)))

        XMLRepositorio.SetAttribute("nombre", pNombre)
        XMLRepositorio.SetAttribute("orden", Me.Orden)
        XMLRepositorio.SetAttribute("columna", Me.Columna)
        XMLRepositorio.SetAttribute("nivel2expand", Nivel2Expand)

        XMLRepositorio.SetAttribute("sqlacceso", Me.SQLAcceso)
        XMLRepositorio.SetAttribute("sqlnbformulario", Me.SQLNbFormulario)
        XMLRepositorio.SetAttribute("sqlidformulario", Me.SQLIdFormulario)
        XMLRepositorio.SetAttribute("sqltitulo", Me.SQLTitulo)

        XMLRepositorio.SetAttribute("modo", CStr(CInt(Me.ModoPresentacionHijos)))

        Parent.AppendChild(XMLRepositorio)

        For Each Rep As cRepositorio In Me.RepositoriosHijos
            If Not Rep.Desarrollo Then
                Rep.Repositorio2XML(XML, XMLRepositorio)
            End If
        Next

        Return XMLRepositorio
    End Function
    ''' <summary>
    ''' Exports the whole hierarchy from the database without access filtering; the levelled
    ''' collection holds only roots, and each root exports its descendants recursively.
    ''' </summary>
    Public Shared Function TodosLosRepositorios2XML(ByVal acom As cComunArea) As Xml.XmlDocument
        Return cRepositorio.TodosLosRepositorios2XML(acom, TodosLosRepositoriosXBBDD(acom, False, True))
    End Function
    ''' <summary>
    ''' Only the repositories in the given collection are written at the top level, under a
    ''' `repositorios` root; each one adds its non-development descendants.
    ''' </summary>
    Public Shared Function TodosLosRepositorios2XML(ByVal acom As cComunArea, ByVal Repositorios As Microsoft.VisualBasic.Collection) As Xml.XmlDocument
        Dim XMLRet As Xml.XmlDocument = New Xml.XmlDocument()

        Dim XMLRepositorios As Xml.XmlElement

        XMLRepositorios = XMLRet.CreateElement("repositorios")
        XMLRet.AppendChild(XMLRepositorios)

        For Each Repositorio As cRepositorio In Repositorios
            If Repositorio.Desarrollo = False Then
                Repositorio.Repositorio2XML(XMLRet, XMLRepositorios)
            End If
        Next

        Return XMLRet
    End Function


#End Region

#Region "XML - Exportación de los Elementos de los Repositorios"
    ''' <summary>
    ''' Returns Nothing when there are no elements or when an error occurs. Otherwise it builds an
    ''' `arbol` root tagged with the raw id and expansion depth, the same root name
    ''' CargarArbolDelRpositorioXEsquemaXML checks when reading a tree back.
    ''' </summary>
    Public Function TodosLosElementos2XML() As Xml.XmlDocument
        Try
            If Me.Elementos Is Nothing Then Return Nothing
            If Me.Elementos.CountEL <= 0 Then Return Nothing

            Dim XMLRet As New Xml.XmlDocument()

            Dim XMLArbol As Xml.XmlElement

            XMLArbol = XMLRet.CreateElement("arbol")
            XMLArbol.SetAttribute("repositorio", Me.pId)
            XMLArbol.SetAttribute("nivel2expand", Nivel2Expand)
            XMLRet.AppendChild(XMLArbol)

            For Each Elem As cRepositorioElemento In Me.Elementos.InnerCollection
                Elem.RepositorioElemento2XML(XMLRet, XMLArbol)
            Next

            Return XMLRet
        Catch ex As Exception
            Me.TrataError(ex, "TodosLosElementos2XML")
            Return Nothing
        End Try
    End Function


#End Region

#Region "Lectura de Objetos Repositorios desde la XMLManager"
    ''' <summary>
    ''' The schema's first child must be `repositorios`; otherwise an empty collection comes back.
    ''' The result holds only the top-level repositories, and deeper ones hang from
    ''' RepositoriosHijos. Any exception, such as a missing schema, also yields an empty collection.
    ''' </summary>
    Public Shared Function TodosLosRepositoriosXEsquemaXML(ByVal aCom As cComunArea) As Collection
        Dim RetVal As New Collection

        Try

            Dim XMLEspeRepositorios As Xml.XmlNode
            Dim XMLEspeRepositoriosLst As Xml.XmlNodeList

            XMLEspeRepositorios = aCom.MiEsquemaXML.Cargar_EsquemaXML_Repositorios.ChildNodes(0)

            If XMLEspeRepositorios.Name.ToLower.Trim <> "repositorios" Then
                Return RetVal
            End If

            'Crear los objetos Acceso apropiados
            Dim dummy As String = String.Empty
            RetVal = CargarRepositoriosHijosXEsquemaXML(aCom, Nothing, XMLEspeRepositorios.ChildNodes, False)

            pAuxEliminarRelacionesEnbucladas(RetVal, String.Empty)

            Return RetVal

        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aCom, "cRepositorioSet.TodosLosRepositorios", False)
            Return New Collection
        End Try

    End Function
    ''' <summary>
    ''' Reads the tree from the development schema when Desarrollo is set, otherwise from the normal
    ''' one. The first child must be `arbol`. Only nodes named exactly "repositorioelemento" are
    ''' loaded, and this comparison is case-sensitive, unlike the repository loaders. An element
    ''' whose Id is already present is skipped, so the first occurrence wins.
    ''' </summary>
    Public Function CargarArbolDelRpositorioXEsquemaXML() As Boolean
        Dim XMLEspeElementos As Xml.XmlDocument = Nothing
        If Me.Desarrollo Then
            XMLEspeElementos = Me.MiCom.MiEsquemaXMLDev.Cargar_EsquemaXML_ArbolDeRepositorio(Me)
        Else
            XMLEspeElementos = Me.MiCom.MiEsquemaXML.Cargar_EsquemaXML_ArbolDeRepositorio(Me)
        End If

        Dim XMLEspeElementosLst As Xml.XmlNode
        XMLEspeElementosLst = XMLEspeElementos.ChildNodes(0)
        If XMLEspeElementosLst.Name.ToLower.Trim <> "arbol" Then
            Return False
        Else
            pElementosDelRepositorio = New cSortedRepElementCollection
            For Each mRepElemXML As Xml.XmlNode In XMLEspeElementosLst.ChildNodes
                If mRepElemXML.Name = "repositorioelemento" Then
                    Dim mRepElem As New cRepositorioElemento(Me.MiCom)

                    If mRepElem.LoadXXML(mRepElemXML, Me, Nothing) Then
                        If Not pElementosDelRepositorio.ContainsEl(mRepElem.Id) Then
                            pElementosDelRepositorio.AddEl(mRepElem, mRepElem.Id)
                        End If
                    End If
                End If
            Next
            Me.pEstadoDeCarga = eEstadoDeCargaDelRepositorio.LeidoRepositorioYArbol_2

            Return True
        End If

    End Function
    ''' <summary>
    ''' Devuelve una colección con un único objeto: el Repositorio que encierra todos los Repositorios de Desarrollo,
    ''' si no hay reps de Desarrollo, devuelve una colección vacía
    ''' </summary>
    Public Shared Function RepositoriosDeDesarrollo(ByVal aCom As cComunArea) As Collection
        ' Without a developer on the common area there is nothing to show, so an empty collection
        ' is returned.
        If aCom.MiDesarrollador Is Nothing Then
            Return New Collection
        Else
            Dim RetVal As New Microsoft.VisualBasic.Collection
            Dim mRepositoriosDeDesarrollo As New Collection
            Dim RepDev As New cRepositorio(aCom)
            RepDev.Tipo = eTipo.Vacio
            RepDev.Desarrollo = True

            ' With an empty pId and Desarrollo True, the wrapper's Id is just "DEV", which is the
            ' key used in RetVal.
            RepDev.pId = String.Empty

            RepDev.pNombre = cUtilCaracteresEspeciales.INDICADOR_ICONO_ & "596|"
            RepDev.pTooltip = aCom.GetWord("¬Herramientas de desarrollo", Nothing)
            ' Presetting pLeidoTitulo stops Get_Titulo and Get_Tooltip from evaluating anything
            ' for the wrapper, which has no SQLTitulo of its own.
            RepDev.pLeidoTitulo = True
            RetVal.Add(RepDev, RepDev.Id)

            Try

                Dim XMLEspeRepositorios As Xml.XmlNode
                Dim XMLEspeRepositoriosLst As Xml.XmlNodeList

                XMLEspeRepositorios = aCom.MiEsquemaXMLDev.Cargar_EsquemaXML_Repositorios.ChildNodes(0)

                If XMLEspeRepositorios.Name.ToLower.Trim <> "repositorios" Then
                    Return mRepositoriosDeDesarrollo
                End If

                'Crear los objetos Acceso apropiados
                Dim dummy As String = String.Empty
                ' Passing RepDev as the parent makes SetRepositorioPadre attach every top-level
                ' development repository to the wrapper's RepositoriosHijos. That is how they
                ' reach the caller, since RetVal, not this collection, is returned.
                mRepositoriosDeDesarrollo = CargarRepositoriosHijosXEsquemaXML(aCom, RepDev, XMLEspeRepositorios.ChildNodes, True)

                pAuxEliminarRelacionesEnbucladas(mRepositoriosDeDesarrollo, String.Empty)

                Return RetVal

            Catch ex As Exception
                cClaseBase.TrataErrorSTATIC(ex, aCom, "cRepositorioSet.TodosLosRepositorios", False)
                Return New Collection
            End Try


        End If

    End Function
    ''' <summary>
    ''' Walks one level of `repositorio` nodes and recurses into each node's children. A repository
    ''' that fails to load or is not accessible is dropped together with its whole subtree, because
    ''' the recursion happens only inside the accessibility check. The returned collection holds
    ''' this level only; deeper levels are linked through SetRepositorioPadre.
    ''' </summary>
    Protected Shared Function CargarRepositoriosHijosXEsquemaXML(ByVal aCom As cComunArea, ByVal repositorioPadre As cRepositorio, ByVal aXMLReps As Xml.XmlNodeList, ByVal IndDesarrollo As Boolean) As Collection
        Dim mTipo As cRepositorio.eTipo = eTipo.Vacio
        Dim mRep As cRepositorio = Nothing
        Dim RetVal As New Collection

        For Each XMLRep As Xml.XmlNode In aXMLReps
            If XMLRep.Name.ToLower.Trim = "repositorio" Then


                mTipo = CType(cUtilXML.IntAttribute(XMLRep, "tipo", 0), cRepositorio.eTipo)


                Dim mNombre As String = cUtilXML.strAttribute(XMLRep, "nombre", "")
                mRep = InstanciarObjetoRepositorioApropiado(aCom, mTipo)
                ' Desarrollo is set before loading so that Id, which carries the DEV prefix, is
                ' already correct when used as a collection key.
                mRep.Desarrollo = IndDesarrollo

                If mRep.LoadXXML(XMLRep) Then
                    If mRep.ComprobarAccesibilidad_ Then

                        ' For a repeated Id at the same level, the first object stays in the
                        ' returned collection, while SetRepositorioPadre makes the later one
                        ' replace it in the parent's children.
                        If Not RetVal.Contains(mRep.Id) Then
                            RetVal.Add(mRep, mRep.Id)
                        End If

                        If repositorioPadre IsNot Nothing Then
                            mRep.SetRepositorioPadre(repositorioPadre)

                        End If
                        CargarRepositoriosHijosXEsquemaXML(aCom, mRep, XMLRep.ChildNodes, IndDesarrollo)
                    End If
                End If

            End If
        Next

        Return RetVal
    End Function

#End Region

#Region "Lectura de Objetos Repositorios desde la Base de Datos"

    ''' <summary>
    ''' The query excludes ids 0 and below unless the user works in programmer mode. It orders by
    ''' group, treating NULL as 0 when the GRUPO column exists, then by ORDEN and ID, so collections
    ''' keep that order. XUsuario adds the access filter, and the last flag chooses between roots
    ''' only and every loaded repository.
    ''' </summary>
    Public Shared Function TodosLosRepositoriosXBBDD(ByVal aCom As cComunArea, _
                                                ByVal XUsuario As Boolean, _
                                                ByVal DevolverLosRepositoriosOrganizadosXNiveles As Boolean) As Collection

        Dim RetVal_Loose As New Collection
        Dim RetVal_Organized As New Collection
        Try
            Dim sel As cSelect_
            Dim Tip As eTipo


            'Crear los objetos Acceso apropiados
            With aCom.BaseDatos.NewQueryGenerator()
                .Table = "REPOSITORIO"
                If aCom.ModoTrabajo <> cComunArea.eModoTrabajoUsuario.ModoProgramador Then
                    .WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("ID > 0"))
                End If
                If aCom.BaseDatos.ExisteColumna("GRUPO", "REPOSITORIO") Then
                    .OrderBy.Add(New cQueryGen.cExpFuncion("ISNULL", "GRUPO", 0))
                End If
                .OrderBy.Add(New cQueryGen.cExp("ORDEN"))
                .OrderBy.Add(New cQueryGen.cExp("ID"))
                .DbgTipo = CDebugItem.eTipoCodigo.MesaDeTrabajo
                .DbgInfo = "cRepositorio|TodosLosRepositoriosXBBDD"
                sel = .Build_And_Execute_Select()
            End With

            Do Until sel.EOF

                Tip = CType(sel.CampoNumSiExiste("Tipo", 0), eTipo)
                Dim Rep As cRepositorio = InstanciarObjetoRepositorioApropiado(aCom, Tip)

                ' LoadXRow does not move the cursor, so MoveNext below is what advances the loop;
                ' a row that fails to load is simply skipped.
                If Rep.LoadXRow(sel) Then
                    Dim IndPuedeAgregarlo As Boolean = True

                    If XUsuario Then
                        IndPuedeAgregarlo = Rep.ComprobarAccesibilidad_
                    End If

                    If IndPuedeAgregarlo Then
                        If Not RetVal_Loose.Contains(Rep.Id) Then RetVal_Loose.Add(Rep, Rep.Id)
                    End If

                End If

                sel.MoveNext()

            Loop

            sel.Close()

            'ORGANIZAR EN NIVELES
            For Each Rep As cRepositorio In RetVal_Loose

                ' Roots are the repositories with an empty parent id. A child whose parent was
                ' filtered out or is missing is linked to nothing and appears only in the
                ' unorganised collection.
                If cUtilCadena.IsNull(Rep.IdRepositorioPadre) Then
                    If Not RetVal_Organized.Contains(Rep.Id) Then RetVal_Organized.Add(Rep, Rep.Id)
                End If

                If RetVal_Loose.Contains(Rep.IdRepositorioPadre) Then
                    Dim RepPadre As cRepositorio = RetVal_Loose(Rep.IdRepositorioPadre)
                    ' The field is set directly instead of through SetRepositorioPadre, so
                    ' IdRepositorioPadre keeps the value read from the row.
                    Rep.pRepositorioPadre = RepPadre
                    If Not RepPadre.RepositoriosHijos.Contains(Rep.Id) Then RepPadre.RepositoriosHijos.Add(Rep, Rep.Id)

                End If

            Next

            ' Pruning runs from the roots down, so it affects the child collections reachable from
            ' RetVal_Organized whichever collection is returned.
            pAuxEliminarRelacionesEnbucladas(RetVal_Organized, "")

            If DevolverLosRepositoriosOrganizadosXNiveles Then
                Return RetVal_Organized
            Else
                Return RetVal_Loose
            End If

        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aCom, "cRepositorioSet.TodosLosRepositorios", False)
            Return New Collection
        End Try

    End Function

#End Region

#Region "Funciones Miscaláneas"
    ''' <summary>
    ''' Flattens a hierarchy depth-first, parent before children, by sharing one list through the
    ''' recursion. For example, roots A and C, where A has child B and B has child D, give A, B, D,
    ''' C. A Nothing collection adds nothing.
    ''' </summary>
    Public Shared Function Secuenciar(ByVal repositorios As Collection, _
                                      Optional ByRef secuencia As List(Of cRepositorio) = Nothing) As List(Of cRepositorio)
        If (secuencia Is Nothing) Then secuencia = New List(Of cRepositorio)
        If Not repositorios Is Nothing Then
            For Each repositorio As cRepositorio In repositorios
                secuencia.Add(repositorio)
                Secuenciar(repositorio.RepositoriosHijos, secuencia)
            Next
        End If
        Return secuencia
    End Function
    ''' <summary>
    ''' Calendario becomes cCalendario, Gantt becomes cGantt, and the three Jasper types become
    ''' cRepositorioJRView. Every other value, including integers outside the enum, gets the base
    ''' class. Returns Nothing only if a constructor throws.
    ''' </summary>
    Public Shared Function InstanciarObjetoRepositorioApropiado(ByVal aCom As cComunArea, ByVal Tipo As cRepositorio.eTipo) As cRepositorio
        Dim mRep As cRepositorio = Nothing

        Try

            Select Case Tipo
                Case cRepositorio.eTipo.Calendario
                    mRep = New cCalendario(aCom)
                Case cRepositorio.eTipo.Gantt
                    mRep = New cGantt(aCom)
                Case cRepositorio.eTipo.VisorJasperReports, eTipo.WizardJasperReports, eTipo.VisorJasperReports2
                    mRep = New cRepositorioJRView(aCom)
                Case Else
                    mRep = New cRepositorio(aCom)
            End Select
            Return mRep
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aCom, "GenerarObjetoRepositorioXSel", False)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Sup accumulates the bracketed Ids on the path from the top, for example "[3][8]". A
    ''' repository whose Id already appears on that path is removed from the collection being
    ''' walked, which cuts ancestor loops. The brackets stop partial matches: Id "1" is not found in
    ''' "[12]".
    ''' </summary>
    Protected Shared Sub pAuxEliminarRelacionesEnbucladas(ByRef c As Collection, ByVal Sup As String)

        For Each repositorio As cRepositorio In c
            If Sup.Contains("[" & repositorio.Id & "]") Then
                c.Remove(repositorio.Id)
            End If

            pAuxEliminarRelacionesEnbucladas(repositorio.RepositoriosHijos, Sup & "[" & repositorio.Id & "]")

        Next
    End Sub
#End Region

#Region "Funciones "
    ''' <summary>
    ''' Section identifiers.
    ''' </summary>
    Public Enum eSeccion
        Cabecera_Repositorios = 0
        Cabecera_Lanzadores = 1
    End Enum
    ''' <summary>
    ''' These values are stored as integers in the Tipo column and the tipo attribute and are turned
    ''' back into the enum with CType, so renumbering them would change how saved repositories load.
    ''' </summary>
    Public Enum eTipo
        Vacio = 0
        Arbol = 1
        PrimerVistazo = 2
        Formulario = 3
        Lista = 4
        Calendario = 5
        GestionDeUsuariosViaLDAP = 6
        Gantt = 7
        Accion = 8
        VisorJasperReports = 9
        VisorJasperReports2 = 11
        WizardJasperReports = 10


        DiseniadorDeFormularios = 1000
    End Enum
    ''' <summary>
    ''' Read from the modo column or attribute; only root repositories report a value other than
    ''' MenuPorDefecto.
    ''' </summary>
    Public Enum eModoPresentacionHijos
        MenuPorDefecto = 0
        Exposicion = 1

    End Enum

    ''' <summary>
    ''' No member has the value 0, so a repository that was never loaded matches neither load
    ''' branch.
    ''' </summary>
    Public Enum eModoDeCargaDelRepositorio
        BaseDeDatos = 1
        EsquemaXML = 2
    End Enum
    ''' <summary>
    ''' The suffix of each name repeats its numeric value, which marks how far loading has
    ''' progressed.
    ''' </summary>
    Public Enum eEstadoDeCargaDelRepositorio
        NoLeido_0 = 0
        LeidoRepositorio_1 = 1
        LeidoRepositorioYArbol_2 = 2
    End Enum
#End Region

End Class
