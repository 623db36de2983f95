' Models one element of a repository as a tree: elements are loaded either from
' REPOSITORIOELEMENTO database rows or from nested "repositorioelemento" XML nodes, and each one
' is linked to its parent through ElementoPadre and to its children through ElementosHijos. An
' element can be written back to XML with the same attribute names that LoadXXML reads. Each
' element also builds SQL from its configured column and clause fields and runs it after
' repository variables are substituted. The result is turned into cRespositorioNodo objects:
' either a single node looked up by id, or a whole node tree built from a list query.
' cSortedRepElementCollection stores child elements keyed by id and kept in ascending
' OrdenDelElemento, and both loaders and the lookup methods rely on that ordering.
#Region "Imports"
Imports System.Xml
Imports System.Web.HttpContext

Imports _Comunes
Imports _Comunes.cTextos
Imports _Comunes.cUtilidades
Imports _Comunes.cCodErrores
Imports _Comunes.Publicacion

Imports _Comunes.cHerenciaCamposCorta


#End Region

''' <summary>
''' Repository element; IComparable orders instances only by OrdenDelElemento.
''' </summary>
<System.Serializable()> _
Public Class cRepositorioElemento
    Inherits cClaseBaseConCCom
    Implements IComparable

    '===================================================================
    '============================== MÉTODOS ============================
    '===================================================================

    '------------------------ Compartimiento Público-------------------
    Public Sub New(ByVal C As cComunArea)
        MyBase.New(C)
    End Sub
    ''' <summary>
    ''' Assigned only by LoadXRow and LoadXXML and exposed read-only through Id.
    ''' </summary>
    Protected pId As String = String.Empty
    Public IdRepositorio As String = String.Empty
    ''' <summary>
    ''' Id of the parent element; both loaders clear it when it equals the element's own id, so a
    ''' row naming itself as parent is treated as a root.
    ''' </summary>
    Public IdRepositorioSuperior As String = String.Empty
    ''' <summary>
    ''' Drives both the insertion order in cSortedRepElementCollection and CompareTo.
    ''' </summary>
    Public OrdenDelElemento As Integer = 0

    'LECTURA DE LOS ELEMENTOS
    Public NBTabla As String = String.Empty
    Public IDFiltroXDefecto As String = String.Empty
    Public IDBusquedaXDefecto As String = String.Empty
    ''' <summary>
    ''' Column expressions placed in the generated SELECT under the aliases NBCAMPOID,
    ''' NBCAMPODESCRIPCION and NBCAMPOSUPERIOR; an empty one is left out of the column list.
    ''' </summary>
    Public NbCampoId As String = String.Empty
    Public NbCampoDescripcion As String = String.Empty
    Public NbCampoSuperior As String = String.Empty
    Public NbCampoOrden As String = String.Empty
    ''' <summary>
    ''' SQLFrom and SQLWhere are appended verbatim after the column list, so they must carry their
    ''' own FROM and WHERE keywords.
    ''' </summary>
    Public SQLFrom As String = String.Empty
    Public SQLWhere As String = String.Empty
    Public SQLAccesoFormulario As String = String.Empty
    ''' <summary>
    ''' A non-empty value makes Tipo return Vacio, and CargarNodosDelRepositorio then loads no
    ''' nodes.
    ''' </summary>
    Public NombreFormularioColumnas As String = String.Empty
    Public SQLNbFormularioEdiccion As String = String.Empty
    Public NBCampoIcono As String = String.Empty

    ''' <summary>
    ''' Clave and NivelDelRepositorio walk these parent links upward; the loaders set both
    ''' directions of each link.
    ''' </summary>
    Public ElementoPadre As cRepositorioElemento = Nothing
    Public ElementosHijos As New cSortedRepElementCollection
    Public MiRepositorio As cRepositorio
    ''' <summary>
    ''' Searched by EncontrarNodo; while it is Nothing that search returns Nothing without visiting
    ''' child elements.
    ''' </summary>
    Protected pContenido As Collection = Nothing

#Region "Propiedades"
    Public ReadOnly Property Id() As String

        Get
            Return pId
        End Get
    End Property


    ''' <summary>
    ''' Joins the ids from the root down with "|": a root "A", its child "B" and grandchild "C" give
    ''' "A|B|C" for the grandchild.
    ''' </summary>
    Public ReadOnly Property Clave() As String
        Get
            If ElementoPadre Is Nothing Then
                Return Me.Id
            Else
                Return ElementoPadre.Clave & "|" & Me.Id
            End If
        End Get
    End Property
#End Region

    Public ReadOnly Property Tipo() As cRepositorio.eTipo
        Get
            If cUtilCadena.IsNull(Me.NombreFormularioColumnas) Then
                Return cRepositorio.eTipo.Arbol
            Else
                Return cRepositorio.eTipo.Vacio
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds the list query for this element. For example, with NbCampoId "COD",
    ''' NbCampoDescripcion "NOM", no order column and SQLFrom "FROM T", the result is SELECT
    ''' DISTINCT with COD aliased NBCAMPOID and NOM aliased NBCAMPODESCRIPCION, then FROM T, then
    ''' ORDER BY NBCAMPODESCRIPCION.
    ''' </summary>
    Public Function SQLLecturaLista_() As String
        Dim B As cQueryGen = Me.BaseDatos.NewQueryGenerator

        SQLLecturaLista_ = " SELECT DISTINCT " & _
            IIf(cUtilCadena.IsNull(Me.NbCampoId), "", B.AddAlias(Me.NbCampoId, "NBCAMPOID")) & _
            IIf(cUtilCadena.IsNull(Me.NbCampoDescripcion), "", "," & B.AddAlias(Me.NbCampoDescripcion, "NBCAMPODESCRIPCION")) & _
            IIf(cUtilCadena.IsNull(Me.NbCampoSuperior), "", "," & B.AddAlias(Me.NbCampoSuperior, "NBCAMPOSUPERIOR")) & _
            IIf(cUtilCadena.IsNull(Me.NbCampoOrden), "", "," & Me.NbCampoOrden) & _
            " " & IIf(cUtilCadena.IsNull(Me.SQLFrom), "", Me.SQLFrom) & vbNewLine & _
            " " & IIf(cUtilCadena.IsNull(Me.SQLWhere), "", Me.SQLWhere) & vbNewLine & " "

        ' Sort priority is the explicit order column, then the description alias, then the id
        ' alias; when all three are empty the query has no ORDER BY.
        If Not cUtilCadena.IsNull(Me.NbCampoOrden) Then
            SQLLecturaLista_ = SQLLecturaLista_ & " ORDER BY " & Me.NbCampoOrden
        ElseIf Not cUtilCadena.IsNull(Me.NbCampoDescripcion) Then
            SQLLecturaLista_ = SQLLecturaLista_ & " ORDER BY NBCAMPODESCRIPCION "
        ElseIf Not cUtilCadena.IsNull(Me.NbCampoId) Then
            SQLLecturaLista_ = SQLLecturaLista_ & " ORDER BY NBCAMPOID "
        End If
    End Function
    ''' <summary>
    ''' Wraps the same select, without the order column, in a subquery aliased S so the outer WHERE
    ''' can refer to the alias NBCAMPOID; an empty NodoId yields an empty string.
    ''' </summary>
    Public Function SQLLecturaXId(ByVal NodoId As String) As String


        If cUtilCadena.IsNull(NodoId) Then Return String.Empty
        Dim B As cQueryGen = Me.BaseDatos.NewQueryGenerator


        SQLLecturaXId = "SELECT * FROM (" & vbNewLine & _
            " SELECT DISTINCT " & _
            IIf(cUtilCadena.IsNull(Me.NbCampoId), "", B.AddAlias(Me.NbCampoId, "NBCAMPOID")) & vbNewLine & _
            IIf(cUtilCadena.IsNull(Me.NbCampoDescripcion), "", "," & B.AddAlias(Me.NbCampoDescripcion, "NBCAMPODESCRIPCION")) & vbNewLine & _
            IIf(cUtilCadena.IsNull(Me.NbCampoSuperior), "", "," & B.AddAlias(Me.NbCampoSuperior, "NBCAMPOSUPERIOR")) & vbNewLine & _
            " " & IIf(cUtilCadena.IsNull(Me.SQLFrom), "", Me.SQLFrom) & vbNewLine & _
            " " & IIf(cUtilCadena.IsNull(Me.SQLWhere), "", Me.SQLWhere) & vbNewLine & ") " & B.AddAlias("", "S")


        ' Without NbCampoId no filter is added, and the query returns every row of the subquery.
        If Not cUtilCadena.IsNull(NodoId) And Not cUtilCadena.IsNull(Me.NbCampoId) Then
            ' The id alias is passed through TO_MAXCHAR before it is compared with the literal
            ' that cUtilCadena.SQL produces from NodoId.
            Dim ExpCampoId As New cQueryGen.cExpFuncion("TO_MAXCHAR", "NBCAMPOID")
            SQLLecturaXId = SQLLecturaXId & " WHERE " & B.Build_Expresion(ExpCampoId) & "=" & cUtilCadena.SQL(NodoId, True, -1)
        End If

    End Function

    ''' <summary>
    ''' Reads the current row of sel without advancing it. Returns False at EOF or on any error,
    ''' which is reported through TrataError. MiRepositorio is not set here, so callers assign it
    ''' themselves.
    ''' </summary>
    Public Overridable Function LoadXRow(ByVal sel As cSelect_) As Boolean

        Try
            If sel.EOF Then Return False
            Me.pId = sel.Campo("Id").ToString
            Me.IdRepositorio = sel.Campo("Repositorio").ToString

            Me.IdRepositorioSuperior = sel.Campo("Superior").ToString
            Me.NBTabla = sel.Campo("NbTabla").ToString
            Me.NbCampoId = sel.Campo("NbCampoId").ToString
            Me.NbCampoDescripcion = sel.Campo("NbCampoDescripcion").ToString
            Me.NbCampoSuperior = sel.Campo("NbCampoSuperior").ToString
            Me.NbCampoOrden = sel.Campo("NbCampoOrden").ToString
            Me.SQLFrom = sel.Campo("SQLFrom").ToString
            Me.SQLWhere = sel.Campo("SQLWhere").ToString
            Me.SQLAccesoFormulario = sel.Campo("SQLAccesoFormulario").ToString
            ' FormularioColumnas and orden are read with the SiExiste variants, so rows lacking
            ' those columns still load with "" and 0.
            Me.NombreFormularioColumnas = sel.CampoSiExiste("FormularioColumnas", "").ToString
            Me.SQLNbFormularioEdiccion = sel.Campo("SQLNbFormularioEdiccion").ToString

            Me.IDFiltroXDefecto = sel.Campo("FiltroXDefecto").ToString
            Me.IDBusquedaXDefecto = sel.Campo("BusquedaXDefecto").ToString
            Me.OrdenDelElemento = CInt(sel.CampoNumSiExiste("orden", 0))

            'Presets Oper
            Me.ElementoPadre = Nothing

            Me.ElementosHijos = New cSortedRepElementCollection
            If Me.pId = Me.IdRepositorioSuperior Then Me.IdRepositorioSuperior = String.Empty
            Return True

        Catch ex As Exception
            TrataError(ex, "LoadXRow")
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Accepts only a node named "repositorioelemento". It links the element to aRepElementPadre,
    ''' registering it in that parent's children, and then recursively loads nested element nodes.
    ''' It returns True even if some children fail. Errors are reported under the "LoadXRow" label.
    ''' </summary>
    Public Overridable Function LoadXXML(ByVal aXMLElem As XmlNode, ByVal aRep As cRepositorio, ByVal aRepElementPadre As cRepositorioElemento) As Boolean

        Try
            If aXMLElem.Name <> "repositorioelemento" Then Return False

            'IDs
            Me.pId = _Comunes.cUtilXML.strAttribute(aXMLElem, "id", "")
            Me.IdRepositorio = aRep.Id
            Me.MiRepositorio = aRep
            Me.OrdenDelElemento = _Comunes.cUtilXML.IntAttribute(aXMLElem, "orden", 0)
            If Not aRepElementPadre Is Nothing Then
                Me.IdRepositorioSuperior = aRepElementPadre.Id
                Me.ElementoPadre = aRepElementPadre
                ' The parent registers the child here; the recursive caller checks ContainsEl
                ' again below, so the child is never added twice.
                If Not aRepElementPadre.ElementosHijos.ContainsEl(Me.Id) Then
                    aRepElementPadre.ElementosHijos.AddEl(Me, Me.Id)
                End If
            End If


            Me.NBTabla = _Comunes.cUtilXML.strAttribute(aXMLElem, "nbtabla", "")
            Me.NbCampoId = _Comunes.cUtilXML.strAttribute(aXMLElem, "nbcampoid", "")
            Me.NbCampoDescripcion = _Comunes.cUtilXML.strAttribute(aXMLElem, "nbcampodescripcion", "")
            Me.NbCampoSuperior = _Comunes.cUtilXML.strAttribute(aXMLElem, "nbcamposuperior", "")
            Me.NbCampoOrden = _Comunes.cUtilXML.strAttribute(aXMLElem, "nbcampoorden", "")
            Me.SQLFrom = _Comunes.cUtilXML.strAttribute(aXMLElem, "sqlfrom", "")
            Me.SQLWhere = _Comunes.cUtilXML.strAttribute(aXMLElem, "sqlwhere", "")
            Me.SQLAccesoFormulario = _Comunes.cUtilXML.strAttribute(aXMLElem, "sqlaccesoformulario", "")
            Me.NombreFormularioColumnas = _Comunes.cUtilXML.strAttribute(aXMLElem, "formulariocolumnas", "")
            Me.SQLNbFormularioEdiccion = _Comunes.cUtilXML.strAttribute(aXMLElem, "sqlnbformularioediccion", "")
            Me.IDFiltroXDefecto = _Comunes.cUtilXML.strAttribute(aXMLElem, "filtroxdefecto", "")
            Me.IDBusquedaXDefecto = _Comunes.cUtilXML.strAttribute(aXMLElem, "busquedaxdefecto", "")
            Me.OrdenDelElemento = _Comunes.cUtilXML.IntAttribute(aXMLElem, "orden", 0)

            ' Children are replaced before the nested nodes are read, so anything previously
            ' attached to this instance is discarded.
            Me.ElementosHijos = New cSortedRepElementCollection
            ' IdRepositorioSuperior comes only from aRepElementPadre here, so it is cleared only
            ' when the parent's id equals this element's id.
            If Me.pId = Me.IdRepositorioSuperior Then Me.IdRepositorioSuperior = String.Empty

            For Each subChildNode As XmlNode In aXMLElem.ChildNodes
                If subChildNode.Name = "repositorioelemento" Then
                    ' Each child shares this element's MiCom and receives Me as its parent.
                    Dim re As New cRepositorioElemento(Me.MiCom)
                    If re.LoadXXML(subChildNode, aRep, Me) Then
                        If Not Me.ElementosHijos.ContainsEl(re.Id) Then
                            Me.ElementosHijos.AddEl(re, re.Id)
                        End If
                    End If
                End If
            Next subChildNode

            Return True

        Catch ex As Exception
            TrataError(ex, "LoadXRow")
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Loads one element by id. It returns True even when no row matches (the fields then stay
    ''' unchanged) or when LoadXRow fails, and returns False only when the query itself throws.
    ''' </summary>
    Public Function LoadXId(ByVal aId As String) As Boolean
        Try
            Dim SQL = "SELECT * FROM REPOSITORIOELEMENTO WHERE ID=" & cUtilCadena.SQL(aId, True, -1)
            Dim sel As New cSelect_(Me.BaseDatos, SQL)
            If Not sel.EOF Then Me.LoadXRow(sel)
            sel.Close()
            Return True

        Catch ex As Exception
            TrataError(ex, "LoadXId:" & aId)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Appends a "repositorioelemento" node under Parent, then recurses so child nodes nest under
    ''' it in ElementosHijos order. On any error it returns Nothing, and nodes already appended stay
    ''' in the document.
    ''' </summary>
    Public Function RepositorioElemento2XML(ByRef XML As XmlDocument, ByVal Parent As XmlElement) As XmlElement
        Try
            Dim NewHijo As XmlElement = XML.CreateElement("repositorioelemento")

            NewHijo.SetAttribute("id", Me.pId)
            If Not Me.MiRepositorio Is Nothing Then
                NewHijo.SetAttribute("repositorio", Me.MiRepositorio.Id)
            End If
            If Not Me.ElementoPadre Is Nothing Then
                ' "superior" comes from ElementoPadre rather than IdRepositorioSuperior. LoadXXML
                ' ignores this attribute and "repositorio", and derives both from nesting and from
                ' its arguments instead.
                NewHijo.SetAttribute("superior", Me.ElementoPadre.Id)
            End If
            NewHijo.SetAttribute("nbtabla", Me.NBTabla)
            NewHijo.SetAttribute("nbcampoid", Me.NbCampoId)
            NewHijo.SetAttribute("nbcampodescripcion", Me.NbCampoDescripcion)
            NewHijo.SetAttribute("nbcamposuperior", Me.NbCampoSuperior)
            NewHijo.SetAttribute("nbcampoorden", Me.NbCampoOrden)
            NewHijo.SetAttribute("sqlfrom", Me.SQLFrom)
            NewHijo.SetAttribute("sqlwhere", Me.SQLWhere)
            NewHijo.SetAttribute("sqlaccesoformulario", Me.SQLAccesoFormulario)
            NewHijo.SetAttribute("formulariocolumnas", Me.NombreFormularioColumnas)
            NewHijo.SetAttribute("sqlnbformularioediccion", Me.SQLNbFormularioEdiccion)
            NewHijo.SetAttribute("filtroxdefecto", Me.IDFiltroXDefecto)
            NewHijo.SetAttribute("busquedaxdefecto", Me.IDBusquedaXDefecto)
            NewHijo.SetAttribute("orden", Me.OrdenDelElemento.ToString)

            Parent.AppendChild(NewHijo)

            For Each Hijo As cRepositorioElemento In Me.ElementosHijos.InnerCollection
                Hijo.RepositorioElemento2XML(XML, NewHijo)
            Next Hijo


            RepositorioElemento2XML = NewHijo


        Catch ex As Exception
            RepositorioElemento2XML = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up one node. It builds SQLLecturaXId, substitutes repository variables using IdNodo
    ''' and the parent node ids, and wraps the first returned row in a cRespositorioNodo bound to
    ''' this element. It returns Nothing when there is no row or on error.
    ''' </summary>
    Public Overridable Function NodoXClave(ByVal IdNodo As String, ByVal IdsDeNodosRepositoriosPadre As String(), ByVal IdRepSuperior As String) As cRespositorioNodo
        Try
            NodoXClave = Nothing

            Dim SQL As String = Me.SQLLecturaXId(IdNodo)

            SQL = cUtilSustituirVariables.SustituirVariablesEnRepositorio( _
                Me.MiCom, SQL, IdNodo, Me, IdsDeNodosRepositoriosPadre, _
                Nothing, cDatoProceso.eModoSqlValue.AniadirComillas)

            Dim sel As New cSelect_(Me.BaseDatos, SQL)
            If Not sel.EOF Then
                NodoXClave = New cRespositorioNodo(Me.MiCom)
                NodoXClave.LoadXSel(sel)
                NodoXClave.IDElementoRepositorioSuperior = IdRepSuperior
                NodoXClave.ElementoRepositorioContenedor = Me
                NodoXClave.ArrIDSNodos_Padres = IdsDeNodosRepositoriosPadre
            End If
            sel.Close()

        Catch ex As Exception
            Me.TrataError(ex, "NodoXClave(" & IdRepSuperior & "," & IdNodo & ")")
            NodoXClave = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Only tree-type elements (empty NombreFormularioColumnas) load nodes; any other type returns
    ''' Nothing.
    ''' </summary>
    Public Overridable Function CargarNodosDelRepositorio(ByVal IdsDeNodosRepositoriosPadre As String(), _
                                                          ByVal IdRepSuperior As String, _
                                                          ByVal NodoElementoRepositorioSuperior As cRespositorioNodo) As Collection
        Try
            If Me.Tipo = cRepositorio.eTipo.Arbol Then
                Return Me.pCargarNodosDelRepositorio_Arbol(IdsDeNodosRepositoriosPadre, IdRepSuperior, NodoElementoRepositorioSuperior)
            Else
                Return Nothing
            End If


        Catch ex As Exception
            Me.TrataError(ex, "pCargarNodosDelRepositorio_Arbol(" & IdRepSuperior & ")")
            Return Nothing
        End Try

    End Function
    Public Overridable ReadOnly Property NivelDelRepositorio() As Integer
        Get
            'Devuelve el nivel jerarquico del repositorio
            'El nivel jerarquico de un repositorio es el nivel
            'de profundidad que tiene en la jerarquía de elementos anidados del repositorio
            'su Nivel es el número de teldos los repositorios desde el superior de todos hasta el repositorio en sí
            'ej: Repositorio superior: queda en el Nivel 0
            '    Los hijos del repositorio superior son de nivel 1
            '       Los hijos de estos son de nivel 2
            If Me.ElementoPadre Is Nothing Then
                Return 0
            Else
                Return Me.ElementoPadre.NivelDelRepositorio + 1
            End If

        End Get
    End Property

    ''' <summary>
    ''' Works in two passes. First every row is read into Inicio keyed by node id, skipping empty
    ''' ids and keeping only the first row for a duplicate id. Then each node whose PadreId is a key
    ''' in Inicio, other than its own id, is attached to that node, and every other node becomes a
    ''' root in coll. For example, rows 1 (no parent), 2 (parent 1) and 3 (parent 9) return roots 1
    ''' and 3, with 2 under 1.
    ''' </summary>
    Public Overridable Function pCargarNodosDelRepositorio_Arbol(ByVal IdsDeNodosRepositoriosPadre As String(), ByVal IdRepSuperior As String, _
                                                       ByVal NodoElementoRepositorioSuperior As cRespositorioNodo) As Collection
        Try

            Dim coll As New Collection
            Dim Inicio As New Collection
            Dim Repositorio = Me
            Dim SQL As String = Repositorio.SQLLecturaLista_

            ' The node id is passed as "" because the list query has no node filter.
            SQL = cUtilSustituirVariables.SustituirVariablesEnRepositorio(Me.MiCom, SQL, "", Repositorio, _
                                IdsDeNodosRepositoriosPadre, Nothing, cDatoProceso.eModoSqlValue.AniadirComillas)

            Dim sel As New cSelect_(Me.BaseDatos, SQL)
            Do While Not sel.EOF
                Dim Nodo As New cRespositorioNodo(Me.MiCom)
                Nodo.LoadXSel(sel)
                Nodo.IDElementoRepositorioSuperior = IdRepSuperior
                Nodo.ElementoRepositorioContenedor = Repositorio
                Nodo.NodoElementoRepositorioSuperior = NodoElementoRepositorioSuperior
                ' Keys of a Visual Basic Collection are case-insensitive, so ids differing only in
                ' letter case count as duplicates here.
                If (Nodo.Id <> "") And (Not Inicio.Contains(Nodo.Id)) Then
                    Inicio.Add(Nodo, Nodo.Id)
                End If
                sel.MoveNext()
            Loop
            sel.Close()
            For Each Nodo As cRespositorioNodo In Inicio
                If (Nodo.PadreId <> "") Then
                    ' Excluding PadreId equal to Id stops a node from being attached as its own
                    ' child; such a node becomes a root instead.
                    If (Inicio.Contains(Nodo.PadreId) And (Nodo.PadreId <> Nodo.Id)) Then
                        Dim Padre As cRespositorioNodo = CType(Inicio(Nodo.PadreId), cRespositorioNodo)
                        Padre.AddNodoHijo(Nodo)
                    Else
                        If Not coll.Contains(Nodo.Id) Then coll.Add(Nodo, Nodo.Id)
                    End If
                Else
                    If Not coll.Contains(Nodo.Id) Then coll.Add(Nodo, Nodo.Id)
                End If
            Next Nodo

            Return coll

        Catch ex As Exception
            Me.TrataError(ex, "pCargarNodosDelRepositorio_Arbol(" & IdRepSuperior & ")")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Depth-first search that returns the first match: first each node in pContenido, through
    ''' cRespositorioNodo.EncontrarNodo, then each child element in its sorted order.
    ''' </summary>
    Public Overridable Function EncontrarNodo(ByVal Clave As String) As cRespositorioNodo
        Try
            If Me.pContenido Is Nothing Then Return Nothing

            For Each NodoTmp As cRespositorioNodo In Me.pContenido
                Dim Resultado As cRespositorioNodo = NodoTmp.EncontrarNodo(Clave)
                If Not Resultado Is Nothing Then Return Resultado
            Next NodoTmp

            For Each Elemento As cRepositorioElemento In Me.ElementosHijos.InnerCollection
                Dim Resultado As cRespositorioNodo = Elemento.EncontrarNodo(Clave)
                If Not Resultado Is Nothing Then Return Resultado
            Next
            Return Nothing

        Catch ex As Exception
            Me.TrataError(ex, "EncontrarNodo(" & Clave & ")")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns Me on an id match, then a direct child by key, and otherwise recurses into the
    ''' children in sorted order; Nothing if the id is not in the subtree.
    ''' </summary>
    Public Function EncontrarElementoHijo(ByVal IdElemento As String) As cRepositorioElemento
        If Me.Id = IdElemento Then Return Me
        If Me.ElementosHijos Is Nothing Then
            Return Nothing
        ElseIf Me.ElementosHijos.ContainsEl(IdElemento) Then
            Return Me.ElementosHijos.ItemEl(IdElemento)
        Else
            For Each Elemento As cRepositorioElemento In Me.ElementosHijos.InnerCollection
                Dim Resultado As cRepositorioElemento = Elemento.EncontrarElementoHijo(IdElemento)
                If Not Resultado Is Nothing Then Return Resultado
            Next

            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Only repositories in database load mode are read; any other mode returns Nothing.
    ''' </summary>
    Public Shared Function TodosLosElementosXRepositorio(ByVal aCom As cComunArea, ByVal aRep As cRepositorio) As cSortedRepElementCollection
        If aRep.ModoDeCarga = cRepositorio.eModoDeCargaDelRepositorio.BaseDeDatos Then
            Return pTodosLosElementosXRepositorio_BD(aCom, aRep)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reads every REPOSITORIOELEMENTO row of aRep ordered by ORDEN and ID into Temp. A second pass
    ''' then links each element under its parent once all rows are present, so a child read before
    ''' its parent is still linked. Only elements whose parent id is not a key in Temp are returned;
    ''' the rest are reachable through ElementosHijos.
    ''' </summary>
    Protected Shared Function pTodosLosElementosXRepositorio_BD(ByVal aCom As cComunArea, ByVal aRep As cRepositorio) As cSortedRepElementCollection


        If aRep Is Nothing Then Return Nothing
        Dim Temp As New cSortedRepElementCollection
        pTodosLosElementosXRepositorio_BD = New cSortedRepElementCollection
        Dim Sel As cSelect_ = Nothing
        Try
            With aCom.BaseDatos.NewQueryGenerator
                .Table = "REPOSITORIOELEMENTO"
                .Columnas.Add(New cQueryGen.cExp("REPOSITORIOELEMENTO.*"))
                .Columnas.Add(New cQueryGen.cExp("REPOSITORIO.TIPO"))
                Dim J As New cQueryGen.cJoin(Nothing, "REPOSITORIO", cQueryGen.eTipoJoin.LeftOuterJoin)
                J.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("REPOSITORIO.ID=REPOSITORIOELEMENTO.REPOSITORIO"))
                .Joins.Add(J)
                .WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("REPOSITORIOELEMENTO.REPOSITORIO =" & aRep.Id))
                .OrderBy = cQueryGen._Str2ListOfColumns("REPOSITORIOELEMENTO.ORDEN,REPOSITORIOELEMENTO.ID")
                .DbgTipo = _Comunes.CDebugItem.eTipoCodigo.cmeRepositorios
                .DbgInfo = "cRepositorio|pTodosLosElementosXRepositorio_BD(IdRep=" & aRep.Id

                Sel = .Build_And_Execute_Select
                Do While Not Sel.EOF
                    Dim RE As New cRepositorioElemento(aCom)
                    ' Must be set before LoadXRow, because LoadXRow does not assign MiRepositorio.
                    RE.MiRepositorio = aRep
                    If RE.LoadXRow(Sel) Then
                        If Not Temp.ContainsEl(RE.Id) Then Temp.AddEl(RE, RE.Id)
                    End If
                    Sel.MoveNext()

                Loop

                For Each RE As cRepositorioElemento In Temp.InnerCollection
                    ' A cleared or missing parent id, or one that points outside this repository,
                    ' makes the element a root.
                    If Temp.ContainsEl(RE.IdRepositorioSuperior) Then
                        Dim elpadre As cRepositorioElemento = Temp.ItemEl(RE.IdRepositorioSuperior)
                        If Not elpadre.ElementosHijos.ContainsEl(RE.Id) Then
                            elpadre.ElementosHijos.AddEl(RE, RE.Id)
                            RE.ElementoPadre = elpadre
                        End If
                    Else
                        If Not pTodosLosElementosXRepositorio_BD.ContainsEl(RE.Id) Then pTodosLosElementosXRepositorio_BD.AddEl(RE, RE.Id)
                    End If
                Next RE
                Return pTodosLosElementosXRepositorio_BD
            End With

        Catch ex As Exception
            ' Any error is logged under this label and Nothing is returned; the Finally block
            ' closes Sel on both paths.
            TrataErrorSTATIC(ex, aCom, "cEstrucutraOrganigrama.TodasLasEstructuras", False)
            Return Nothing
        Finally
            If Not Sel Is Nothing Then Sel.Close()
        End Try

    End Function

    ''' <summary>
    ''' Nothing is compared as order 0, so an element with order 3 compared with Nothing gives 1; a
    ''' non-element argument throws ArgumentException.
    ''' </summary>
    Public Function CompareTo(ByVal Obj As Object) As Integer Implements System.IComparable.CompareTo
        If Obj Is Nothing Then
            Return Me.OrdenDelElemento.CompareTo(0)
        Else
            If TypeOf Obj Is cRepositorioElemento Then
                Dim ocs As cRepositorioElemento = CType(Obj, cRepositorioElemento)
                Return Me.OrdenDelElemento.CompareTo(ocs.OrdenDelElemento)
            Else
                Throw New ArgumentException("cRepositorioelemento.CompareTo Error. Object Dont set")
            End If
        End If
    End Function ' CompareTo

End Class
''' <summary>
''' Wraps a Visual Basic Collection keyed by element id, with case-insensitive keys, and keeps the
''' items in ascending OrdenDelElemento; equal orders keep their insertion order.
''' </summary>
<System.Serializable()> _
Public Class cSortedRepElementCollection


    ''' <summary>
    ''' Public and live: items added to it directly skip the ordered insertion done by AddEl.
    ''' </summary>
    Public pEC As New Collection

    ''' <summary>
    ''' A duplicate key is ignored silently. Otherwise the new item goes before the first item
    ''' (1-based) with a strictly greater order: with orders 1, 3, 5, adding 4 inserts at position
    ''' 3, and adding another 3 also lands before 5. If nothing is greater, the item is appended.
    ''' </summary>
    Public Sub AddEl(ByVal aRE As cRepositorioElemento, ByVal Key As String)
        If Not pEC.Contains(Key) Then


            For i As Integer = 1 To pEC.Count
                Dim re As cRepositorioElemento = CType(pEC(i), cRepositorioElemento)
                If aRE.OrdenDelElemento < re.OrdenDelElemento Then
                    Try
                        ' The Before argument inserts at index i; if the insert throws, the item
                        ' is appended instead.
                        pEC.Add(aRE, Key, i, Nothing)
                    Catch ex As Exception
                        pEC.Add(aRE, Key, , Nothing)
                    End Try

                    Exit Sub
                End If

            Next
            pEC.Add(aRE, Key, , Nothing)

        End If
    End Sub
    Public Function ContainsEl(ByVal Key As String) As Boolean
        Return pEC.Contains(Key)
    End Function
    ''' <summary>
    ''' Removing a key that is not present does nothing.
    ''' </summary>
    Public Sub RemoveEL(ByVal Key As Object)
        If pEC.Contains(Key) Then
            pEC.Remove(Key)

        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing key instead of letting the Collection throw.
    ''' </summary>
    Public Function ItemEl(ByVal Key As String) As cRepositorioElemento
        If pEC.Contains(Key) Then
            Return CType(pEC.Item(Key), cRepositorioElemento)
        Else
            Return Nothing
        End If
    End Function
    Public ReadOnly Property InnerCollection() As Collection
        Get
            Return pEC
        End Get
    End Property
    Public ReadOnly Property CountEL() As Integer
        Get
            Return pEC.Count
        End Get
    End Property
End Class
