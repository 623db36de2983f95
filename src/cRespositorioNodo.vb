' Represents one node of a repository tree and the queries that hang off it. A node is filled from
' a query row by LoadXSel and linked under its parent through NodosHijo, which is keyed by each
' child's clave. The clave joins the container element's Id, the superior record Id and the node's
' own Id, and is prefixed with the clave of NodoElementoRepositorioSuperior when that node is set.
' Lookups, removal and collection of ancestors or descendants walk this tree recursively. The edit
' form name and the access rights come from text stored on the container element, which is run
' either as SQL or as a JScript script depending on cCalculo.StrScript2TipoCalculo, and failures
' are reported to TrataError and answered with an empty or locked result.
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports _Comunes.cFunciones
Imports _Comunes.cUtilDocumentos
Imports _Comunes.cUtilCadena
Imports _Comunes
Imports cCalculoScriptEvaluator

<Serializable()> Public Class cRespositorioNodo
    Inherits cClaseBaseConCCom

    ''' <summary>
    ''' AuxGetIdNodoFromClave strips this text from a key wherever it occurs, not only at the start.
    ''' </summary>
    Public Const PREFIJO As String = "ST"


    Public Id As String = String.Empty
    Protected pDescripcion As String = String.Empty
    ''' <summary>
    ''' Written only through ArrIDSNodos_Padres and read back joined by IDSNodos_Padres.
    ''' </summary>
    Protected pIDSNodos_Padres() As String = Nothing


    ''' <summary>
    ''' While this is Nothing, clave and claveParaId are just Id and NivelDeRepositorio is 0.
    ''' </summary>
    Public ElementoRepositorioContenedor As cRepositorioElemento = Nothing  'Es decir, las columnas que corresponden...
    ''' <summary>
    ''' Keyed by each child's clave, so a given clave can appear only once among direct children.
    ''' </summary>
    Public NodosHijo As New Collection 'OJO OJO Registro Hijo en el repositorio
    Public NodoPadre As cRespositorioNodo = Nothing 'OJO OJO Registro Padre en el repositorio
    ''' <summary>
    ''' When set, its clave is put in front of this node's clave, so keys nest one level per
    ''' superior repository.
    ''' </summary>
    Public NodoElementoRepositorioSuperior As cRespositorioNodo = Nothing 'OJO OJO Registro Repositorio Padre en el repositorio y registro padre en el repositorio resultante... El campo Id será en este caso un campo con el código del registo en el repositorio...


    Public PadreId As String = String.Empty 'Id del nodo padre
    Public CampoRepositorioSuperior As String = String.Empty
    Public IDElementoRepositorioSuperior As String = String.Empty 'Id del nodo de repositorio padre
    Public SoloLectura As Boolean = False
    Public Nivel As Integer = 0
    Public Orden As Integer = 0

    Public Obj As Object = Nothing

    Public Sub New(ByVal C As cComunArea)
        MyBase.new(C)
    End Sub


    ''' <summary>
    ''' Built recursively: container "E1", superior record "P7" and Id "42" give "E1|P7|42". A
    ''' superior node with clave "E0|P0|9" turns this into "E0|P0|9|E1|P7|42".
    ''' </summary>
    Public ReadOnly Property clave() As String
        Get
            If ElementoRepositorioContenedor Is Nothing Then
                clave = Id
            Else
                clave = ElementoRepositorioContenedor.Id & "|" & IDElementoRepositorioSuperior & "|" & Id
                clave = If(NodoElementoRepositorioSuperior Is Nothing, clave, NodoElementoRepositorioSuperior.clave & "|" & clave)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same construction as clave but joined with ":", so the same example gives
    ''' "E0:P0:9:E1:P7:42".
    ''' </summary>
    Public ReadOnly Property claveParaId() As String 'Con los IDs anomalizados en el repositorio, los caracteres | se queman...
        Get
            If ElementoRepositorioContenedor Is Nothing Then
                claveParaId = Id
            Else
                claveParaId = ElementoRepositorioContenedor.Id & ":" & IDElementoRepositorioSuperior & ":" & Id
                claveParaId = If(NodoElementoRepositorioSuperior Is Nothing, claveParaId, NodoElementoRepositorioSuperior.claveParaId & ":" & claveParaId)
            End If
        End Get
    End Property


    Public ReadOnly Property NivelDeRepositorio() As Integer
        Get
            If ElementoRepositorioContenedor Is Nothing Then
                NivelDeRepositorio = 0
            Else
                NivelDeRepositorio = ElementoRepositorioContenedor.NivelDelRepositorio
            End If
        End Get
    End Property

    ''' <summary>
    ''' Each stored id is preceded by "|", so {"A","B"} yields "|A|B". With no array set, the result
    ''' is an empty string.
    ''' </summary>
    Public ReadOnly Property IDSNodos_Padres() As String
        Get
            Dim strResultado As String = ""

            If pIDSNodos_Padres Is Nothing Then
                Return strResultado
            Else
                For i As Integer = 0 To pIDSNodos_Padres.Length - 1
                    strResultado &= "|" & pIDSNodos_Padres(i)
                Next
                Return strResultado
            End If
        End Get
    End Property

    Public WriteOnly Property ArrIDSNodos_Padres() As String()
        Set(ByVal value As String())
            pIDSNodos_Padres = value
        End Set
    End Property

    ''' <summary>
    ''' Reads from the end of the key, so nested and simple forms both work. The third-from-last
    ''' segment is where clave places the container element's Id: "E0|P0|9|E1|P7|42" gives "E1".
    ''' </summary>
    Public Shared Function IdRepositorioXClave(Clave As String) As String
        '1ª forma de la clave:
        ' clave = ID_del_Elemento_Repositorio_Contenedor &"|"& ID_del_Registro_Superior_Padre & "|" & Id
        ' Formas derivadas...
        ' clave = ID_RepositorioSuperior &"|"& ID_RegistroRepositorioSuperior &"|" & "ID_del_Elemento_Repositorio_Contenedor &"|"& ID_del_Registro_Superior_Padre & "|" & Id
        ' clave = NodoElementoRepositorioSuperior.clave & "|" & 1ª forma de la clave

        If Clave Is Nothing Then Return String.Empty
        Dim C() As String = Clave.Split("|")
        ' Keys with fewer than three segments, such as a bare Id, yield an empty string rather
        ' than an index error.
        If C.Length < 3 Then Return String.Empty
        Return C(C.Length - 3)
    End Function

    Public Shared Function IdElementoRepositorioXClave(Clave As String) As String
        '1ª forma de la clave:
        ' clave = ID_del_Elemento_Repositorio_Contenedor &"|"& ID_del_Registro_Superior_Padre & "|" & Id
        ' Formas derivadas...
        ' clave = ID_RepositorioSuperior &"|"& ID_RegistroRepositorioSuperior &"|" & "ID_del_Elemento_Repositorio_Contenedor &"|"& ID_del_Registro_Superior_Padre & "|" & Id
        ' clave = NodoElementoRepositorioSuperior.clave & "|" & 1ª forma de la clave

        If Clave Is Nothing Then Return String.Empty
        Dim C() As String = Clave.Split("|")
        If C.Length < 3 Then Return String.Empty
        ' The second-from-last segment is the superior record Id, "P7" in the clave example.
        Return C(C.Length - 2)
    End Function
    Public Shared Function IdNodoXClave(Clave As String) As String
        '1ª forma de la clave:
        ' clave = ID_del_Elemento_Repositorio_Contenedor &"|"& ID_del_Registro_Superior_Padre & "|" & Id
        ' Formas derivadas...
        ' clave = ID_RepositorioSuperior &"|"& ID_RegistroRepositorioSuperior &"|" & "ID_del_Elemento_Repositorio_Contenedor &"|"& ID_del_Registro_Superior_Padre & "|" & Id
        ' clave = NodoElementoRepositorioSuperior.clave & "|" & 1ª forma de la clave

        If Clave Is Nothing Then Return String.Empty
        Dim C() As String = Clave.Split("|")
        If C.Length < 3 Then Return String.Empty
        ' The last segment is the node's own Id, "42" in the clave example.
        Return C(C.Length - 1)
    End Function

    ''' <summary>
    ''' Special characters are removed before the text is passed to MiCom.GetWord. IdIcono, by
    ''' contrast, reads the raw pDescripcion.
    ''' </summary>
    Public ReadOnly Property Descripcion() As String
        Get
            If pDescripcion Is Nothing Then
                Return ""
            Else
                Return MiCom.GetWord(cUtilCaracteresEspeciales.QuitarCaracteresEspeciales(pDescripcion))
            End If
        End Get
    End Property

    Public ReadOnly Property IdIcono() As String
        Get
            If pDescripcion Is Nothing Then
                Return ""
            Else
                Return cUtilCaracteresEspeciales.IdDeIcono(pDescripcion)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Missing columns fall back to the given defaults, and non-numeric Nivel or Orden become 0
    ''' through Str2Int. On an exception the fields set so far remain and False is returned.
    ''' ElementoRepositorioContenedor is not touched, so clave equals Id until the node is linked.
    ''' </summary>
    Public Function LoadXSel(ByVal Sel As cSelect_) As Boolean
        Try
            Id = Sel.CampoSiExiste("NbCampoId", "").ToString
            pDescripcion = Sel.CampoSiExiste("NbCampoDescripcion", "").ToString
            PadreId = Sel.CampoSiExiste("NbCampoSuperior", "").ToString
            Nivel = Str2Int(Sel.CampoSiExiste("NbCampoNivel", "0").ToString, 0)
            Orden = Str2Int(Sel.CampoSiExiste("NbCampoOrden", "0").ToString, 0)
            CampoRepositorioSuperior = Sel.CampoSiExiste("NbCampoRepositorioSuperior", "").ToString

            Return True
        Catch ex As Exception
            Call TrataError(ex, "LoadXSel")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks the node itself, then a direct keyed lookup among the children, then searches each
    ''' child depth-first. Returns Nothing when no match is found.
    ''' </summary>
    Public Overridable Function EncontrarNodo(ByVal Clave As String) As cRespositorioNodo
        If Me.clave = Clave Then Return Me
        If NodosHijo.Contains(Clave) Then Return NodosHijo(Clave)
        For Each itmNodo As cRespositorioNodo In NodosHijo
            Dim aRepo As cRespositorioNodo = itmNodo.EncontrarNodo(Clave)
            If Not aRepo Is Nothing Then Return aRepo
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The collection key is the clave at the moment of adding, so the fields that make up clave
    ''' must be set before the call. The child's NodoPadre is not set here. A duplicate key returns
    ''' False and leaves the existing child in place.
    ''' </summary>
    Public Overridable Function AddNodoHijo(ByVal aNodo As cRespositorioNodo) As Boolean
        If Not NodosHijo.Contains(aNodo.clave) Then
            NodosHijo.Add(aNodo, aNodo.clave)
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Removes the key from the direct children, then from every descendant subtree that still
    ''' contains it. The node's own clave is not considered.
    ''' </summary>
    Public Sub Remove(ByVal clave As String)
        If NodosHijo.Contains(clave) Then NodosHijo.Remove(clave)
        For Each itm As cRespositorioNodo In NodosHijo
            If itm.Contains(clave) Then itm.Remove(clave)
        Next
    End Sub

    ''' <summary>
    ''' Only descendants are searched; unlike GetNodo and EncontrarNodo, a match on this node's own
    ''' clave returns False.
    ''' </summary>
    Public Function Contains(ByVal clave As String) As Boolean
        If NodosHijo.Contains(clave) Then Return True
        For Each itm As cRespositorioNodo In NodosHijo
            If itm.Contains(clave) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Compares the computed clave of every node depth-first instead of using the collection keys,
    ''' and returns the first match.
    ''' </summary>
    Public Function GetNodo(ByVal clave As String) As cRespositorioNodo
        If Me.clave = clave Then Return Me
        For Each itm As cRespositorioNodo In NodosHijo
            GetNodo = itm.GetNodo(clave)
            If Not GetNodo Is Nothing Then Return GetNodo
        Next
        Return Nothing
    End Function

    'Sobreescribir esta propiedad en el Repositorio especial (el repositorio que contiene al repositorio de llamada):
    Protected Overridable ReadOnly Property NodoZero() As cRespositorioNodo  'Raiz del repositorio...
        Get
            ' Follows NodoPadre up to the node that has no parent, which is taken as the root.
            If NodoPadre Is Nothing Then
                Return Me
            Else
                Return NodoPadre.NodoZero
            End If
        End Get
    End Property


    Public ReadOnly Property TodosLosNodosInferiores() As Collection
        Get
            ' A fresh collection is built on each read, filled in pre-order: each child, then its
            ' descendants.
            Dim C As New Collection
            Return pTodosLosNodosInferiores(C)
        End Get
    End Property

    Public ReadOnly Property TodosLosNodosSuperiores() As Collection
        Get
            ' A fresh collection is built on each read, holding ancestors nearest first.
            Dim C As New Collection
            Return pTodosLosNodosSuperiores(C)
        End Get
    End Property

    Private Function pTodosLosNodosSuperiores(Optional ByRef C As Collection = Nothing) As Collection
        If C Is Nothing Then C = New Collection
        If NodoPadre Is Nothing Then Return C
        ' Stops when an ancestor's clave is already collected, so a cycle in NodoPadre ends
        ' instead of recursing forever.
        If Not C.Contains(NodoPadre.clave) Then
            C.Add(NodoPadre, NodoPadre.clave)
            Return NodoPadre.pTodosLosNodosSuperiores(C)
        Else
            Return C
        End If
    End Function


    Private Function pTodosLosNodosInferiores(Optional ByRef C As Collection = Nothing) As Collection
        Try
            If C Is Nothing Then C = New Collection
            For Each itm As cRespositorioNodo In NodosHijo
                ' Adding throws if two descendants share a clave; the error goes to TrataError and
                ' the whole result becomes Nothing.
                C.Add(itm, itm.clave)
                itm.pTodosLosNodosInferiores(C)
            Next
            Return C
        Catch ex As Exception
            Call TrataError(ex, "pTodosLosNodosInferiores")
            Return Nothing
        End Try
    End Function



    Public Function Get_NbFormularioEdiccion(Optional ByVal IdsDeNodosPadre() As String = Nothing) As String
        Try

            ' Without a container element there is no query text, so an empty name is returned.
            If Me.ElementoRepositorioContenedor Is Nothing Then Return ""
            Dim SQL = Me.ElementoRepositorioContenedor.SQLNbFormularioEdiccion


            ' The stored text decides the engine: script text is evaluated as JScript, and
            ' anything else is run as SQL.
            If cCalculo.StrScript2TipoCalculo(SQL) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                Return Get_NbFormularioEdiccion_JSCRIPT(SQL, IdsDeNodosPadre)
            Else
                Return Get_NbFormularioEdiccion_SQL(SQL, IdsDeNodosPadre)
            End If

        Catch ex As Exception
            Call TrataError(ex, "Get_NbFormularioEdiccion")
            Return ""
        End Try
    End Function

    Public Function Get_NbFormularioEdiccion_SQL(ByVal SQL As String, ByVal IdsDeNodosPadre() As String) As String
        Try
            ' Placeholders are filled from this node's Id, the container element and the parent
            ' ids before the query runs.
            SQL = cUtilSustituirVariables.SustituirVariablesEnRepositorio(MiCom, SQL, Id, ElementoRepositorioContenedor, IdsDeNodosPadre)
            If IsNull(SQL) Then Return String.Empty

            Dim Sel As New cSelect_(BaseDatos, SQL)
            ' The name is the first column of the first row; no rows gives an empty string.
            If Sel.EOF Then Return String.Empty
            Return Sel.Campo(0).ToString
        Catch ex As Exception
            Call TrataError(ex, "Get_NbFormularioEdiccion_SQL")
            Return String.Empty
        End Try
    End Function

    Public Function Get_NbFormularioEdiccion_JSCRIPT(ByVal strScript As String, ByVal IdsDeNodosPadre() As String) As String
        Try
            ' The evaluator receives this node's Id and the parent ids. The form name is the
            ' nombre field of the script result, or empty when the script yields nothing.
            Dim oObject As New cCalculoScriptEvaluator_RepositorioElemento_SQLNbFormulario(MiCom, Me.Id, IdsDeNodosPadre)
            Dim strResultado As String = String.Empty
            Dim obj As cCalcResultadoScript_Repositorio_NBFormulario = oObject.EvaluaScript(strScript, strResultado)
            If obj Is Nothing Then Return String.Empty
            Return obj.nombre
        Catch ex As Exception
            Call TrataError(ex, "Get_NbFormularioEdiccion_JSCRIPT")
            Return String.Empty

        End Try
    End Function


    Public Function Get_NbFormularioColumnas(Optional ByVal IdsDeNodosPadre() As String = Nothing) As String
        Try
            If Me.ElementoRepositorioContenedor Is Nothing Then Return String.Empty
            ' IdsDeNodosPadre is not used; the name comes directly from the container element.
            Return Me.ElementoRepositorioContenedor.NombreFormularioColumnas
        Catch ex As Exception
            Call TrataError(ex, "Get_NbFormularioEdiccion")
            Return ""
        End Try
    End Function


    Public Function Get_InfoEdicion(Optional ByVal IdsDeNodosPadre() As String = Nothing) As cRepositorioInfoEdicion
        Try
            ' A missing container and an empty access query both give no read and no edit rights.
            If Me.ElementoRepositorioContenedor Is Nothing Then Return cRepositorioInfoEdicion.Bloqueado
            Dim SQL As String = Me.ElementoRepositorioContenedor.SQLAccesoFormulario
            If IsNull(SQL) Then Return New cRepositorioInfoEdicion


            If cCalculo.StrScript2TipoCalculo(SQL) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                Return Get_InfoEdicion_JSCRIPT(SQL, IdsDeNodosPadre)
            Else
                Return Get_InfoEdicion_SQL(SQL, IdsDeNodosPadre)
            End If

        Catch ex As Exception
            Call TrataError(ex, "Get_InfoEdicion")
            Return cRepositorioInfoEdicion.Bloqueado
        End Try
    End Function

    Public Function Get_InfoEdicion_SQL(ByVal SQL As String, ByVal IdsDeNodosPadre() As String) As cRepositorioInfoEdicion
        Try
            ' Starts from the default rights, so a query with no rows returns no read, no edit, no
            ' Alta and no Borrado.
            Dim R As New cRepositorioInfoEdicion
            SQL = cUtilSustituirVariables.SustituirVariablesEnRepositorio(MiCom, SQL, Id, ElementoRepositorioContenedor, IdsDeNodosPadre)
            Dim Sel As New cSelect_(BaseDatos, SQL)
            If Sel.EOF Then Return R
            ' Columns are read by position: 0 read level, 1 Edicion, 2 Alta, 3 Borrado; missing
            ' columns keep the current value. SetLectura clamps the read level, so a row (5, 1,
            ' True, False) gives Oculto, shows the save button and allows Alta only.
            R.SetLectura = Sel.CampoNumSiExiste(0, 0)
            ' Edicion is stored as read without clamping; ConBotonDeGrabar is True only when it
            ' equals 1.
            R.Edicion = Sel.CampoNumSiExiste(1, R.Edicion)
            R.Alta = Sel.CampoBoolSiExiste(2, R.Alta)
            R.Borrado = Sel.CampoBoolSiExiste(3, R.Borrado)
            Return R

        Catch ex As Exception
            Call TrataError(ex, "Get_InfoEdicion_SQL")
            Return cRepositorioInfoEdicion.Bloqueado
        End Try
    End Function

    Public Function Get_InfoEdicion_JSCRIPT(ByVal strScript As String, ByVal IdsDeNodosPadre() As String) As cRepositorioInfoEdicion
        Try
            Dim oObject As New cCalculoScriptEvaluator_RepositorioElemento_SQLAcceso(MiCom, Me.Id, IdsDeNodosPadre)
            Dim strResultado As String = String.Empty
            Dim obj As cCalcResultadoScript_Repositorio_SQLAcceso = oObject.EvaluaScript(strScript, strResultado)
            ' When the script returns no object, the node is readable and editable, with Alta and
            ' Borrado denied.
            If obj Is Nothing Then Return New cRepositorioInfoEdicion(1, 1, False, False)
            ' Maps the script result's visible, enabled, alta, borrar and refrescar onto the
            ' rights object; SetLectura clamps visible to the range 0 to 2.
            Return New cRepositorioInfoEdicion With {.SetLectura = obj.visible, .Edicion = obj.enabled, .Alta = obj.alta, .Borrado = obj.borrar, .Refresh = obj.refrescar}
        Catch ex As Exception
            Call TrataError(ex, "Get_InfoEdicion_SQL")
            Return cRepositorioInfoEdicion.Bloqueado
        End Try
    End Function

    ''' <summary>
    ''' Antigua funcionalidad de esta función que se intentó sustituir, y que no se puede con los nodos... Para no romper otras partes del código hay que mantener.
    ''' </summary>
    ''' <param name="clave"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function AuxGetIdNodoFromClave(ByVal clave As String) As String
        ' Every occurrence of PREFIJO is removed. A result with exactly three segments returns the
        ' third, so "E1|P7|42" gives "42". Any other shape, including a nested key, returns the
        ' stripped text unchanged.
        clave = clave.Replace(PREFIJO, String.Empty)
        Dim C() As String = clave.Split("|")
        If C.Length <> 3 Then Return clave
        Return C(2)
    End Function

End Class
