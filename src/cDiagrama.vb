' Represents one diagram row from the DIAGRAMA table together with its elements from
' DIAGRAMAELEMENTO, and saves it back. A diagram is filled by LoadXId or LoadXRow. Its elements
' are loaded the first time Elementos is read, keyed by element Id, and linked to their parents
' afterwards, and ElementosRaiz picks those without a parent. Insert and Update share the column
' list built by pInsertUpdate_Comun, and Insert also writes the creator and creation time and
' keeps the new Id. NewDiagram and NewDiagramMindMap create and save a mind map with one root
' element.
Imports _Comunes
Imports _Comunes.cUtilCadena
Imports _Comunes.cUtilFecha

<Serializable()> _
Public Class cDiagrama
  Inherits cClaseBaseConCCom

  Public Sub New(ByVal aCom As cComunArea)
    MyBase.New(aCom)
    ' The title starts as the text aCom.GetWord returns for this key, and LoadXRow replaces it.
    Titulo = aCom.GetWord("¬Nuevo Diagrama", Nothing)
  End Sub

#Region "Atributos"

  ''' <summary>
  ''' This is the numeric database Id kept as text. It is empty until LoadXRow or Insert sets it,
  ''' and CargaElementos and Update convert it with CInt.
  ''' </summary>
  Protected pId As String = String.Empty
  Public ReadOnly Property Id As String
    Get
      Return pId
    End Get
  End Property

#Region "Crear/Modificar"

  ''' <summary>
  ''' LoadXRow fills these from FNEW and FACT, while Insert and Update write those columns with the
  ''' database function FORMATOFECHAHORA_ACTUAL rather than from these properties.
  ''' </summary>
  Protected pFNew As New cALVAVEXFechaHora
  Public Property FNew As cALVAVEXFechaHora
    Get
      Return pFNew
    End Get
    Set(ByVal value As cALVAVEXFechaHora)
      pFNew = value
    End Set
  End Property

  Protected pFAct As New cALVAVEXFechaHora
  Public Property FAct As cALVAVEXFechaHora
    Get
      Return pFAct
    End Get
    Set(ByVal value As cALVAVEXFechaHora)
      pFAct = value
    End Set
  End Property

  Protected pContratoCreador As String = String.Empty
  Public Property ContratoCreador As String
    Get
      Return pContratoCreador
    End Get
    Set(ByVal value As String)
      pContratoCreador = value
    End Set
  End Property

#End Region

#Region "Titulo"

  Protected pTitulo As String = String.Empty
  Public Property Titulo As String
    Get
      Return pTitulo
    End Get
    Set(ByVal value As String)
      pTitulo = value
    End Set
  End Property

#End Region

#Region "Descripcion"

  Protected pDescripcion As String = String.Empty
  Public Property Descripcion As String
    Get
      Return pDescripcion
    End Get
    Set(ByVal value As String)
      pDescripcion = value
    End Set
  End Property

#End Region

  Protected pDatos As String = String.Empty
  Public Property Datos As String
    Get
      Return pDatos
    End Get
    Set(ByVal value As String)
      pDatos = value
    End Set
  End Property

#Region "Tipo"

  Public Const Default_TipoDiagrama As eTipoDiagrama = eTipoDiagrama.MindMap
  Public Enum eTipoDiagrama
    MindMap
  End Enum
  Protected pTipo As eTipoDiagrama = eTipoDiagrama.MindMap
  Public Property Tipo As eTipoDiagrama
    Get
      Return pTipo
    End Get
    Set(value As eTipoDiagrama)
      pTipo = value
    End Set
  End Property

#End Region

#Region "Estilo"

  Protected pEstilo As String = String.Empty
  Public Property Estilo As String
    Get
      Return pEstilo
    End Get
    Set(ByVal value As String)
      pEstilo = value
    End Set
  End Property

#End Region

#Region "Elementos"

  Protected pElementos As Dictionary(Of String, cDiagramaElemento) = Nothing
  Protected pElemento As Dictionary(Of String, cDiagramaElemento) = Nothing
  Public ReadOnly Property Elementos As Dictionary(Of String, cDiagramaElemento)
    Get
      ' Elements are loaded on the first read only. Later reads return the same dictionary until
      ' CargaElementos runs again.
      If (pElementos Is Nothing) Then CargaElementos()
      Return pElementos
    End Get
  End Property

  Public Function CargaElementos() As Boolean
    ' A new dictionary replaces any earlier one, so a reload starts clean.
    pElementos = New Dictionary(Of String, cDiagramaElemento)
    Dim Q As cQueryGen = NewQueryGen()
    Q.Table = "DIAGRAMAELEMENTO"
    Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("DIAGRAMA", cQueryGen.eTipoCond.Igual, Q.AddParam("PID", CInt(pId), cQueryGen.eTipoDato.Num)))
    Q.OrderBy = cQueryGen._Str2ListOfColumns("SUPERIOR,ID")
    Q.DbgInfo = Me.DbgInfo("CargaElementos", Id)
    Q.DbgTipo = CDebugItem.eTipoCodigo.cDiagrama
    Dim s As cSelect_ = Q.Build_And_Execute_Select
    While Not s.EOF
      Dim Elemento As New cDiagramaElemento(MiCom)
      If (Elemento.LoadXRow(s)) Then
        ' If two rows share an Id, the first row read is kept.
        If (Not pElementos.ContainsKey(Elemento.Id)) Then
          pElementos.Add(Elemento.Id, Elemento)
        End If
      End If
      s.MoveNext()
    End While
    s.Close()
    '/<<< Cargamos los hijos
    For Each d In pElementos.Keys
      Dim el As cDiagramaElemento = pElementos(d)
      If (cUtilCadena.IsNotNull(el.IdSuperior) AndAlso pElementos.ContainsKey(el.IdSuperior)) Then
        el.Superior = pElementos(el.IdSuperior)
      End If
    Next
    '/>>>

  End Function

  Public Function LoadXId(ByVal aId As String) As Boolean
    Try
      Dim Sel As cSelect_ = Me.BaseDatos.Select_AllColumnsXId("DIAGRAMA", 1, "ID", aId, cQueryGen.eTipoDato.Num, -1, CDebugItem.eTipoCodigo.cDiagrama, DbgInfo("LoadXId", aId))
      ' Returns False when no DIAGRAMA row has this Id.
      If Sel.EOF Then
        LoadXId = False
      Else
        LoadXId = LoadXRow(Sel)
        Sel.Close()
      End If
    Catch ex As Exception
      TrataError(ex, "LoadXId(" & aId & ")", "", False)
      LoadXId = False
    End Try
  End Function

  Public Function LoadXRow(ByVal aSel As cSelect_) As Boolean
    If aSel Is Nothing Then Return False
    If aSel.EOF Then Return False
    pId = aSel.Campo("ID").ToString
    pTitulo = aSel.Campo("TITULO").ToString
    pDescripcion = aSel.Campo("DESCRIPCION").ToString
    ' A missing TIPO column gives Default_TipoDiagrama, which is MindMap.
    pTipo = aSel.CampoNumSiExiste("TIPO", Default_TipoDiagrama)
    ' The style is kept lowercased and trimmed, so " Dark " is stored as "dark".
    pEstilo = aSel.Campo("ESTILO").ToString.ToLower.Trim
    pContratoCreador = aSel.Campo("CREADOR").ToString
    ' Each date is copied into a new cALVAVEXFechaHora, and a missing column gives a
    ' default-constructed value.
    Me.pFNew = New cALVAVEXFechaHora(aSel.CampoSiExiste("FNEW", New cALVAVEXFechaHora))
    Me.pFAct = New cALVAVEXFechaHora(aSel.CampoSiExiste("FACT", New cALVAVEXFechaHora))
    pDatos = aSel.Campo("DATOS").ToString
    Return True
  End Function

#End Region

#End Region

  Public ReadOnly Property ElementosRaiz As Dictionary(Of String, cDiagramaElemento)
    Get
      ' A new dictionary is built on each read from the current Elementos, which may trigger the
      ' first load.
      Dim DicElementosRaiz As New Dictionary(Of String, cDiagramaElemento)
      For Each d In Elementos.Keys
        Dim el As cDiagramaElemento = Elementos(d)
        If (el.Superior Is Nothing) Then
          DicElementosRaiz.Add(el.Id, el)
        End If
      Next
      Return DicElementosRaiz
    End Get
  End Property

#Region "Insert/Update"

  ''' <summary>
  ''' These columns are written by both Insert and Update, and FACT is always set by the database
  ''' function. CREADOR and FNEW are added only by Insert.
  ''' </summary>
  Protected Function pInsertUpdate_Comun() As cQueryGen
    Dim Q As cQueryGen = NewQueryGen()
    Q.Table = "DIAGRAMA"
    Q.Values.Add(New cQueryGen.cParam2Insert("PTIT", pTitulo, cQueryGen.eTipoDato.Str, "TITULO"))
    Q.Values.Add(New cQueryGen.cParam2Insert("PDES", pDescripcion, cQueryGen.eTipoDato.Str, "DESCRIPCION"))
    Q.Values.Add(New cQueryGen.cParam2Insert("PTIP", CInt(pTipo), cQueryGen.eTipoDato.Num, "TIPO"))
    Q.Values.Add(New cQueryGen.cParam2Insert("PEST", pEstilo, cQueryGen.eTipoDato.Str, "ESTILO"))
    Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FACT"))
    Q.Values.Add(New cQueryGen.cParam2Insert("PDAT", pDatos, cQueryGen.eTipoDato.Txt, "DATOS"))
    Return Q
  End Function

  Public Function Insert() As Boolean
    Try
      Dim Q As cQueryGen = pInsertUpdate_Comun()
      Q.TipoOperacion = cQueryGen.eTipoOperacion.Insert
      ' The creator comes from MiCom.MiContratoId, not from the ContratoCreador property.
      Q.Values.Add(New cQueryGen.cParam2Insert("PCRE", MiCom.MiContratoId, cQueryGen.eTipoDato.Num, "CREADOR"))
      Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FNEW"))
      Q.DbgInfo = Me.DbgInfo("Insert")
      Q.DbgTipo = CDebugItem.eTipoCodigo.cDiagrama
      ' pId takes the Id produced by the insert. FNew and FAct in memory are not refreshed.
      pId = Q.Build_And_Execute_Insert_And_GetId("ID")
      Return True
    Catch ex As Exception
      TrataError(ex, "Insert", "", False)
      Return False
    End Try
  End Function

  Public Function Update() As Boolean
    Try
      Dim Q As cQueryGen = pInsertUpdate_Comun()
      Q.TipoOperacion = cQueryGen.eTipoOperacion.Update
      ' Update changes only the row whose ID equals the current pId, so the diagram must have been
      ' loaded or inserted first.
      Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Igual, Q.AddParam("PID", CInt(pId), cQueryGen.eTipoDato.Num)))
      Q.DbgInfo = Me.DbgInfo("Update")
      Q.DbgTipo = CDebugItem.eTipoCodigo.cDiagrama
      Q.Build_And_Execute_Update()
      Return True
    Catch ex As Exception
      TrataError(ex, "Update", "", False)
      Return False
    End Try
  End Function
#End Region

#Region "Creación"

  Public Shared Function NewDiagram(ByVal aCom As _Apunte.cComunArea, ByVal Tipo As _Apunte.cDiagrama.eTipoDiagrama) As cDiagrama
    Try
      ' NewDiagramMindMap sets Tipo back to MindMap, so every diagram made here is a mind map
      ' whatever Tipo is passed.
      Return NewDiagramMindMap(New cDiagrama(aCom) With {.Tipo = Tipo})
    Catch ex As Exception
      cClaseBase.TrataErrorSTATIC(ex, aCom, "NewDiagram", False)
      Return Nothing
    End Try
  End Function

  Public Shared Function NewDiagramMindMap(ByVal aD As cDiagrama) As cDiagrama
    Dim aCom As cComunArea = Nothing
    Try

      aCom = aD.MiCom
      aD.Tipo = cDiagrama.eTipoDiagrama.MindMap
      aD.ContratoCreador = aCom.MiContratoId
      ' The diagram is saved before its root element, so aD.Id is already set when the element
      ' that refers to aD is inserted.
      aD.Insert()
      Dim PrincipalElemento As New cDiagramaElemento(aCom)
      PrincipalElemento.TipoElemento = cDiagramaElemento.eTipoDiagramaElemento.MindMapNodeRoot
      PrincipalElemento.Diagrama = aD
      PrincipalElemento.Titulo = aCom.GetWord("¬Elemento principal", Nothing)
      PrincipalElemento.ContratoCreador = aCom.MiContratoId
      ' The element is added to the collection only if its own insert succeeded. Reading
      ' Elementos loads the saved rows, this element among them, so its entry is set, not added.
      If (PrincipalElemento.Insert) Then
        aD.Elementos(PrincipalElemento.Id) = PrincipalElemento
      End If
      Return aD
    Catch ex As Exception
      ' Errors are reported under the label "NewDiagram" and Nothing is returned, even if the
      ' diagram row was already saved.
      cClaseBase.TrataErrorSTATIC(ex, aCom, "NewDiagram", False)
      Return Nothing
    End Try
  End Function

#End Region

End Class
