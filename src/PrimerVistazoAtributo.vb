' Loads query-driven tree nodes and folders from database rows and expands a node into nested
' grouping nodes. An attribute node holds SQL fragments (select, count, condition, order, group,
' from, variables, sum) that query Vw_Tarea_Trabajo_Corta. Those fragments have variables
' substituted using the tree's EmpleadoAlt when loaded and again before each query. After LoadXRow
' or LoadXId, NumeroElementosNodo counts matching rows, and CargarAgrupacionesSegunNodo runs one
' GROUP BY query and builds one child level per group column, each child with a narrowed condition
' and a count in its name. Both classes write themselves and their Inferiores to XML recursively.
Option Strict Off
Option Explicit On
Imports System.Xml
Imports _Comunes.Constantes
Imports _Comunes.cUtilCadena
Imports _PWGlobal
Imports _UtilAccesoDatos
Imports System.Data
Imports _Comunes
Imports _Apunte.Constantes
Imports System
Imports _Evaluator.cCalculadora


<Serializable()> _
Public Class cPrimerVistazoAtributo
  Inherits cPrimerVistazoItem

  ''' <summary>
  ''' Separates segments of grouping keys and, after conversion, the group columns split in
  ''' pCargarAgrupacionesSegunNodo.
  ''' </summary>
  Public Const PIPE As String = "|"
  ''' <summary>
  ''' Separator used in the stored SqlGroup text; it becomes "," for the SQL and PIPE for splitting
  ''' into columns.
  ''' </summary>
  Public Const PIPE2 As String = "¥"
  Public Const IDENTIFICADOR_SELECTOR_CON_ICONO As String = "¤"

  ''' <summary>
  ''' Default select over the task view; LoadXRow replaces it with the row's stored text.
  ''' </summary>
  Private Const SQL_CON_CAMPOS As String = " SELECT ID, FECHA, HORA, ASUNTO, TIPO, " & _
  " NBPROYECTO, NBCLIENTE,  " & _
  " CREADOR, NBCREADOR, APELLCREADOR, FACT, MODO, MARCA, VISTO,NBACTIVIDAD " & _
  " FROM Vw_Tarea_Trabajo_Corta"
  Private Const SQL_COUNT As String = " SELECT COUNT(*) FROM Vw_Tarea_Trabajo_Corta "
  Private Const SQL_ORDER As String = " ORDER BY FECHA ASC, HORA ASC "

  Public Const SQL_ID As String = "Vw_Tarea_Trabajo_Corta.ID"

  ''' <summary>
  ''' For grouping children this holds the select composed by CargarAgrupacionesSegunNodo rather
  ''' than a stored value.
  ''' </summary>
  Public SqL4Select As String = SQL_CON_CAMPOS

  'Cadena SQL necesaria para la funcion Select de la base de datos y que hace que
  'en el resultado solo aparezcan los elementos que llevan este atributo en su 'imputable' (pantalla detalle de la tarea)
  Public Sql4Count As String = SQL_COUNT
  'Condiciones de busqueda SQL
  Public SqlCond As String = String.Empty
  'Cadena SQL necesaria para la funcion Select de la base de datos y que hace que
  'en el resultado solo aparezcan los elementos que llevan este atributo en su 'imputable' (pantalla detalle de la tarea)
  Public SqlOrden As String = SQL_ORDER
  'Condiciones por las que se agrupa en arbol arbol Select de la base de datos y que hace que
  'en el resultado solo aparezcan los elementos que llevan este atributo en su 'imputable' (pantalla detalle de la tarea)
  Public SqlGroup As String = String.Empty
  ''' <summary>
  ''' Used as the FROM part of grouping queries only when CatalogFormularioDesigner is set.
  ''' </summary>
  Public SqlFromGroup As String = String.Empty
  'Contiene las variables que se insertaba como primer campo de campos
  Public SqlVariables As String = String.Empty
  ''' <summary>
  ''' Loaded, copied and written to XML here but not used in any query in this class.
  ''' </summary>
  Public SqlSum As String = String.Empty
  'Actualizar Numero
  Public ActualizarNumero As Boolean = True

  'Es un atributo que existe de origen
  Public Sistema As Boolean = False


  'Id de la Carpeta del Vistazo
  Public IdPrimerVistazoCarpeta As String = String.Empty
  'Puntero al Primer Vistazo
  Public MiPrimerVistazo As cPrimerVistazo = Nothing
  'Referencia a la carpeta superior
  Public Carpeta As cPrimerVistazoCarpeta = Nothing
  'Uso interno
  Protected pPrimerVistazoCarpeta As cPrimerVistazoCarpeta = Nothing

  'Usa Interno
  Public DNI As String = String.Empty
  Public IdCopiadoDesde As String = String.Empty

  Public IdPuesto As String = String.Empty

  Public CatalogFormularioDesigner As String = String.Empty
  Protected pFormulario As cCatalogFormulario = Nothing

  ''' <summary>
  ''' -1 for a node loaded from the database; generated grouping children get their column depth
  ''' plus one, and any value of 0 or more makes CargarAgrupacionesSegunNodo return without
  ''' grouping.
  ''' </summary>
  Public NivelDeAgrupacion As Integer = -1
  Public RealizadaAgrupacion As Boolean = False

  'GLOBAL
  Public Sub New(ByRef Com As cComunArea, ByVal aPrimerVistazo As cPrimerVistazo)
    MyBase.New(Com, aPrimerVistazo)

  End Sub

  ''' <summary>
  ''' Copies every field of this class; object fields such as Carpeta, MiPrimerVistazo and
  ''' pFormulario end up shared with the source, not duplicated. Base members come only from
  ''' MyBase.New with the source's MiCom and tree.
  ''' </summary>
  Public Sub New(ByVal Copia As cPrimerVistazoAtributo)
    MyBase.New(Copia.MiCom, Copia.ArbolPrimerVistazo)

    Me.SqL4Select = Copia.SqL4Select
    Me.Sql4Count = Copia.Sql4Count
    Me.SqlCond = Copia.SqlCond
    Me.SqlOrden = Copia.SqlOrden
    Me.SqlGroup = Copia.SqlGroup
    Me.SqlFromGroup = Copia.SqlFromGroup
    Me.SqlVariables = Copia.SqlVariables
    Me.SqlSum = Copia.SqlSum
    Me.ActualizarNumero = Copia.ActualizarNumero
    Me.Sistema = Copia.Sistema
    Me.MiPrimerVistazo = Copia.MiPrimerVistazo
    Me.IdPrimerVistazoCarpeta = Copia.IdPrimerVistazoCarpeta
    Me.Carpeta = Copia.Carpeta
    Me.pPrimerVistazoCarpeta = Copia.pPrimerVistazoCarpeta
    Me.DNI = Copia.DNI
    Me.IdCopiadoDesde = Copia.IdCopiadoDesde
    Me.IdPuesto = Copia.IdPuesto
    Me.CatalogFormularioDesigner = Copia.CatalogFormularioDesigner
    Me.pFormulario = Copia.pFormulario
    Me.NivelDeAgrupacion = Copia.NivelDeAgrupacion
    Me.RealizadaAgrupacion = Copia.RealizadaAgrupacion

  End Sub

  ''' <summary>
  ''' Returns False for a missing or exhausted reader, or when any column read fails, since the
  ''' exception is caught and reported through TrataError.
  ''' </summary>
  Public Overridable Function LoadXRow(ByVal sel As cSelect_) As Boolean
    Try
      If sel Is Nothing Then
        LoadXRow = False
        Exit Function
      End If
      If sel.EOF Then
        LoadXRow = False
        Exit Function
      End If

      Me.pId = sel.Campo("Id").ToString
      ' Attribute keys start with "A", folder keys with "C", and generated grouping keys with "G".
      pKey = "A" & pId
      Nombre = sel.Campo("Nombre").ToString

      Me.SqL4Select = sel.Campo("SqL4Select").ToString
      Me.Sql4Count = sel.Campo("Sql4Count").ToString
      Me.SqlCond = sel.Campo("SqlCond").ToString
      Me.SqlOrden = sel.Campo("SqlOrden").ToString
      Me.SqlGroup = sel.Campo("SqlGroup").ToString
      Me.SqlFromGroup = sel.Campo("SqlFromGroup").ToString
      Me.SqlVariables = sel.Campo("SqlVariables").ToString
      Me.SqlSum = sel.Campo("SqlSum").ToString
      Me.ActualizarNumero = sel.CampoBool("ActualizarNumero")
      Me.Sistema = sel.CampoBool("Sistema")
      Me.IdPrimerVistazoCarpeta = sel.Campo("PrimerVistazoCarpeta").ToString
      ' Links to the tree and folder objects are cleared here; the caller must set them after
      ' loading.
      Me.MiPrimerVistazo = Nothing
      Me.Carpeta = Nothing
      Me.pPrimerVistazoCarpeta = Nothing
      Me.DNI = sel.Campo("Dni").ToString
      Me.IdCopiadoDesde = sel.Campo("CopiadoDesde").ToString
      Me.IdPuesto = sel.Campo("Puesto").ToString
      Me.CatalogFormularioDesigner = sel.Campo("CatalogFormularioDesigner").ToString

      ' CampoSiExiste lets rows without a Busqueda column still load, with an empty search id.
      IdBusqueda = sel.CampoSiExiste("Busqueda", "").ToString

      Dim EmpleadoAlt As cEmpleado = Nothing

      ' EmpleadoAlt stays Nothing when the node is not attached to a tree, and substitution still
      ' runs with it.
      If Not Me.ArbolPrimerVistazo Is Nothing Then EmpleadoAlt = Me.ArbolPrimerVistazo.EmpleadoAlt
      Me.SqL4Select = cUtilSustituirVariables.SustituirVariablesEnPrimerVistazo(EmpleadoAlt, Me.MiCom, Me.SqL4Select, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SinAniadirComillas, True)
      Me.Sql4Count = cUtilSustituirVariables.SustituirVariablesEnPrimerVistazo(EmpleadoAlt, Me.MiCom, Me.Sql4Count, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SinAniadirComillas, True)
      Me.SqlCond = cUtilSustituirVariables.SustituirVariablesEnPrimerVistazo(EmpleadoAlt, Me.MiCom, Me.SqlCond, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SinAniadirComillas, True)
      Me.SqlOrden = cUtilSustituirVariables.SustituirVariablesEnPrimerVistazo(EmpleadoAlt, Me.MiCom, Me.SqlOrden, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SinAniadirComillas, True)
      Me.SqlGroup = cUtilSustituirVariables.SustituirVariablesEnPrimerVistazo(EmpleadoAlt, Me.MiCom, Me.SqlGroup, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SinAniadirComillas, True)
      Me.SqlFromGroup = cUtilSustituirVariables.SustituirVariablesEnPrimerVistazo(EmpleadoAlt, Me.MiCom, Me.SqlFromGroup, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SinAniadirComillas, True)
      Me.SqlVariables = cUtilSustituirVariables.SustituirVariablesEnPrimerVistazo(EmpleadoAlt, Me.MiCom, Me.SqlVariables, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SinAniadirComillas, True)
      Me.SqlSum = cUtilSustituirVariables.SustituirVariablesEnPrimerVistazo(EmpleadoAlt, Me.MiCom, Me.SqlSum, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SinAniadirComillas, True)


      Return True
    Catch ex As Exception
      TrataError(ex, "LoadXRow")
      Return False
    End Try
  End Function

  Public Function LoadXId(ByVal aId As String) As Boolean
    Try
      ' CInt throws on a non-numeric id; the exception is caught and the method returns False.
      Dim sel As cSelect_ = BaseDatos.Select_AllColumnsXId("VIEW_PRIMERVISTAZOATRIBUTO", -1, "ID", CInt(aId), cQueryGen.eTipoDato.Entero, -1, CDebugItem.eTipoCodigo.Inf_fc_general_Bloque_General, DbgInfo("LoadXId", aId))

      Return Me.LoadXRow(sel)
    Catch ex As Exception
      TrataError(ex, "LoadXId")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Returns the first column of the count query's first row, or -1 when no row comes back or
  ''' anything fails.
  ''' </summary>
  Public Overridable Function NumeroElementosNodo() As Integer
    Try
      NumeroElementosNodo = -1
      ' SqlVariables goes first so any variable statements precede the COUNT statement, and
      ' SqlCond is appended after its FROM clause.
      Dim sql4NumElem As String = Me.SqlVariables & " " & Me.Sql4Count & " " & Me.SqlCond
      Dim EmpleadoAlt As cEmpleado = Nothing
      If Me.ArbolPrimerVistazo IsNot Nothing Then EmpleadoAlt = Me.ArbolPrimerVistazo.EmpleadoAlt
      sql4NumElem = cUtilSustituirVariables.SustituirVariablesEnPrimerVistazo(EmpleadoAlt, Me.MiCom, sql4NumElem, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SinAniadirComillas, True)
      ' -1 means the configured timeout is not applied; it is replaced only when the
      ' PRIMERVISTAZO_CONSULTA_TIMEOUT setting is enabled.
      Dim Timeout As Integer = -1
      If MiCom.Habilitado("PRIMERVISTAZO_CONSULTA_TIMEOUT") Then
        Timeout = CInt(MiCom.Get_ConfigValue2LongValue("PRIMERVISTAZO_CONSULTA_TIMEOUT", cSysConfiguracionWeb.PRIMERVISTAZO_CONSULTA_TIMEOUT_defvalue))
      End If
      Dim sel As New cSelect_(BaseDatos, sql4NumElem, Timeout)
      If Not sel.EOF Then
        NumeroElementosNodo = sel.CampoNum(0, -1)
      Else
        Return NumeroElementosNodo
      End If
    Catch ex As Exception
      TrataError(ex, "NumeroElementosNodo")
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' Builds one grouped count query from the node's fragments and hands it to
  ''' pCargarAgrupacionesSegunNodo, which creates the child levels.
  ''' </summary>
  Public Overridable Function CargarAgrupacionesSegunNodo() As Boolean
    ' Generated children have NivelDeAgrupacion of at least 1, so they are never regrouped; only a
    ' node still at -1 proceeds.
    If Me.NivelDeAgrupacion >= 0 Then
      Return True
    End If

    Dim TxtSql As String
    Dim SqlSelect As String = String.Empty
    Dim SqlGroup As String = String.Empty

    ' Existing children are discarded so a regrouping rebuilds the tree from scratch.
    Inferiores.Clear()

    If IsNull(CatalogFormularioDesigner) Then
      TxtSql = Me.Sql4Count
      ' Keeps Sql4Count from " FROM " onward, so the grouping query reuses the count query's
      ' source tables.
      Dim Pos As Integer = InStr(1, TxtSql, " FROM ", CompareMethod.Text)
      TxtSql = Mid$(TxtSql, Pos)
      SqlSelect = " " & Me.SqL4Select
    Else
      TxtSql = Me.SqlFromGroup
      SqlSelect = Me.SqL4Select
      ' Keeps the select up to the space before FROM and appends SqlFromGroup; for example "SELECT
      ' ID FROM T" gives "SELECT ID " followed by that text.
      Dim Pos As Integer = InStr(1, SqlSelect, " FROM ", CompareMethod.Text)
      SqlSelect = " " & Left(SqlSelect, Pos) & TxtSql
    End If

    ' A trailing "-" may mark a column; for example "NBCLIENTE-¥NBPROYECTO" becomes
    ' "NBCLIENTE¥NBPROYECTO" and then "NBCLIENTE,NBPROYECTO".
    SqlGroup = Replace(Me.SqlGroup, "-" & PIPE2, PIPE2)
    SqlGroup = Replace(SqlGroup, PIPE2, ",")

    ' The distinct task count is the last column, which pCargarAgrupacionesSegunNodo reads as each
    ' row's count.
    TxtSql = "SELECT " & SqlGroup & ",COUNT(Distinct(vw_tarea_trabajo_corta.id))" & TxtSql

    TxtSql = TxtSql & " " & Me.SqlCond & " GROUP BY " & SqlGroup & " ORDER BY " & SqlGroup

    ' This copy keeps the "-" markers and uses PIPE, giving "NBCLIENTE-|NBPROYECTO"; the markers
    ' are stripped per column later.
    SqlGroup = Replace(Me.SqlGroup, PIPE2, PIPE)

    If TxtSql <> "" Then
      If Not IsNull(Me.SqlVariables) Then TxtSql = Me.SqlVariables & " " & vbNewLine & TxtSql
      Me.pCargarAgrupacionesSegunNodo(TxtSql, SqlSelect, SqlGroup, Me.CatalogFormularioDesigner, Me.SqlVariables, Me.SqlCond)
      Me.RealizadaAgrupacion = True
    End If
    Return True
  End Function

  ''' <summary>
  ''' Each result row is a path of group values from this node downward; nodes along the path are
  ''' found or created, and the row's count is added to each of them.
  ''' </summary>
  Protected Sub pCargarAgrupacionesSegunNodo(ByVal TxtSql As String, ByVal SqlSelect As String, ByVal SqlGroup As String, _
                                             ByVal CatalogFormularioDesigner As String, ByVal SqlVariables As String, ByVal SqlCondPadre As String)

    Dim Tb As DataTable = Nothing
    Dim Dr As DataRow
    Dim Numero As Integer
    Dim i As Integer

    ' Column i of the result matches vColGroup(i), so the group list and the SELECT column order
    ' must agree.
    Dim vColGroup() As String = SqlGroup.Split(PIPE.ToCharArray)

    Dim EmpleadoAlt As cEmpleado = Nothing

    If Me.ArbolPrimerVistazo IsNot Nothing Then EmpleadoAlt = Me.ArbolPrimerVistazo.EmpleadoAlt
    ' All fragments are substituted again here because children receive them for their own later
    ' queries.
    TxtSql = cUtilSustituirVariables.SustituirVariablesEnPrimerVistazo(EmpleadoAlt, Me.MiCom, TxtSql, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SinAniadirComillas, True)
    SqlSelect = cUtilSustituirVariables.SustituirVariablesEnPrimerVistazo(EmpleadoAlt, Me.MiCom, SqlSelect, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SinAniadirComillas, True)
    SqlGroup = cUtilSustituirVariables.SustituirVariablesEnPrimerVistazo(EmpleadoAlt, Me.MiCom, SqlGroup, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SinAniadirComillas, True)
    SqlVariables = cUtilSustituirVariables.SustituirVariablesEnPrimerVistazo(EmpleadoAlt, Me.MiCom, SqlVariables, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SinAniadirComillas, True)
    SqlCondPadre = cUtilSustituirVariables.SustituirVariablesEnPrimerVistazo(EmpleadoAlt, Me.MiCom, SqlCondPadre, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SinAniadirComillas, True)
    Dim Timeout As Long = -1
    If MiCom.Habilitado("PRIMERVISTAZO_CONSULTA_TIMEOUT") Then Timeout = MiCom.Get_ConfigValue2LongValue("PRIMERVISTAZO_CONSULTA_TIMEOUT", cSysConfiguracionWeb.PRIMERVISTAZO_CONSULTA_TIMEOUT_defvalue)

    ' When the query cannot be opened, no children are created.
    If BaseDatos.AbrirSelect(TxtSql, Tb, CInt(Timeout), False) Then
      For Each Dr In Tb.Rows
        ' Every row restarts at this node and its key, then descends one level per group column.
        Dim Key As String = Me.Key
        Dim Padre As cPrimerVistazoAtributo = Me
        Dim SqlCond As String = Me.SqlCond

        ' Stops before the last column, which holds the count.
        For i = 0 To Tb.Columns.Count - 2

          Dim OrdenSelCol As String = vColGroup(i).ToString
          ' Removes the trailing "-" marker so the column name can be used in the condition.
          If Right$(OrdenSelCol, 1) = "-" Then
            OrdenSelCol = Mid$(OrdenSelCol, 1, Len(OrdenSelCol) - 1)
          End If

          ' For key "A12" and value ACME the subkey is "G12|ACME"; at the next level with P1 it
          ' becomes "G12|ACME|P1". A null value uses "ISNULL" and the name "[Vacio]".
          Dim SubKey As String = "G" & Mid(Key, 2) & cPrimerVistazoAtributo.PIPE
          Dim NombreNodo As String = String.Empty

          If Dr.IsNull(i) Then
            SubKey = SubKey & "ISNULL"
            NombreNodo = "[Vacio]"
          Else
            SubKey = SubKey & Dr(i).ToString
            NombreNodo = Dr(i).ToString
          End If

          ' "+" in a value is rewritten so keys stay free of that character.
          SubKey = SubKey.Replace("+", "(PLUS)")

          ' Rows sharing leading values reuse the same child, so each distinct prefix yields one
          ' node.
          Dim nodoHijo As cPrimerVistazoAtributo = Padre.Find(SubKey)

          If nodoHijo Is Nothing Then

            ' Each child narrows its parent's condition: the first "where " is removed
            ' (case-insensitive, once), the rest, if any, is bracketed, and column = value is appended. For
            ' example, "WHERE A=1" with NBCLIENTE 'ACME' gives "WHERE (A=1) AND NBCLIENTE='ACME'".
            ' Single quotes in the value are doubled.
            Dim CondPadre As String = Trim(Replace(SqlCond, "where ", "", 1, 1, CompareMethod.Text))
            If CondPadre = "" Then
              SqlCond = "WHERE " & OrdenSelCol
            Else
              SqlCond = "WHERE (" & CondPadre & ") AND " & OrdenSelCol
            End If
            Dim Item As String


            If Dr.IsNull(i) Then
              SqlCond = SqlCond & " IS NULL "
            Else
              Item = Dr(i).ToString()

              If InStr(1, Item, PIPE, CompareMethod.Text) Then
                SqlCond += "='" & Replace(CStr(Dr(i)), "'", "''") & "'"
              Else
                SqlCond += "='" & Replace(CStr(Dr(i)), "'", "''") & "'"
              End If
            End If

            ' Children take the parent's Id and fragments, but their select and narrowed condition
            ' come from this grouping pass.
            nodoHijo = New cPrimerVistazoAtributo(MiCom, Me.ArbolPrimerVistazo)
            nodoHijo.Id = Padre.Id
            nodoHijo.Key = SubKey
            nodoHijo.Nombre = NombreNodo
            nodoHijo.SqL4Select = SqlSelect
            nodoHijo.SqlCond = SqlCond
            nodoHijo.SqlOrden = Padre.SqlOrden
            nodoHijo.SqlGroup = Padre.SqlGroup
            nodoHijo.SqlFromGroup = Padre.SqlFromGroup
            nodoHijo.CatalogFormularioDesigner = Padre.CatalogFormularioDesigner
            nodoHijo.SqlVariables = Padre.SqlVariables
            nodoHijo.Padre = Padre
            ' Counts of generated children are set here, so ActualizarNumero is off for them.
            nodoHijo.ActualizarNumero = False
            nodoHijo.NivelDeAgrupacion = i + 1
            nodoHijo.IdBusqueda = IdBusqueda
            If Not Padre.Inferiores.Contains(SubKey) Then
              Padre.Inferiores.Add(nodoHijo, SubKey, Nothing, Nothing)
            End If

          Else
            ' A reused child's own condition becomes the base for deeper levels on this row.
            SqlCond = nodoHijo.SqlCond
          End If

          ' The last column holds this row's count, assigned to every node along its path.
          Numero = Dr(Tb.Columns.Count - 1)
          nodoHijo.Numero = Numero

          ' A name already carrying " [n]" has n added and the suffix removed; for example rows
          ' (ACME,P1,5) and (ACME,P2,3) turn "ACME [5]" into "ACME [8]".
          Dim Pos As Integer = InStr(1, nodoHijo.NombreTraducido, " [")
          If Pos <> 0 Then
            Numero += Val(New StringTuning(nodoHijo.NombreTraducido).CortarPorElFinal("["))
            nodoHijo.Nombre = Mid$(nodoHijo.NombreTraducido, 1, Pos - 1)
            nodoHijo.Numero = CStr(Numero)
          End If

          nodoHijo.Nombre = nodoHijo.NombreTraducido & " [" & Numero & "]"
          ' The child becomes the parent for the next column of the same row.
          Padre = nodoHijo
          Key = SubKey
        Next
      Next
    End If
    Tb.Dispose()
  End Sub


  ''' <summary>
  ''' Reads the REPOSITORIO column for the given attribute id, escaping the id with
  ''' CambiarCaracteresEspecialesSQL; returns Nothing when no row matches or the query fails.
  ''' </summary>
  Public Shared Function RepositorioXPrimervistazoAtributo(ByRef BD As _Comunes.cbasedatos, ByVal IdAtributo As String) As String
    Try
      Dim sql As _Comunes.cQueryGen = BD.NewQueryGenerator()
      sql.Table = "PRIMERVISTAZOATRIBUTO"
      sql.Columnas.Add(New cQueryGen.cExpCol("REPOSITORIO"))
      sql.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("ID=" & cUtilCadena.CambiarCaracteresEspecialesSQL(IdAtributo)))
      sql.DbgTipo = CDebugItem.eTipoCodigo.Inf_fc_general_Bloque_General
      sql.DbgInfo = "cPrimerVistazoAtributo|RepositorioXPrimervistazoAtributo(" & IdAtributo & ")"
      Dim sel As _Comunes.cSelect_ = sql.Build_And_Execute_Select()
      If sel.EOF Then
        Return Nothing
      End If
      RepositorioXPrimervistazoAtributo = sel.Campo(0).ToString
      sel.Close()
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Writes the node's fragments as attributes, appends the element to Parent, then recurses into
  ''' Inferiores, so generated grouping children are written too.
  ''' </summary>
  Public Overrides Function PrimerVistazoItem2XML(ByRef XML As XmlDocument, ByVal Parent As XmlElement) As XmlElement

    PrimerVistazoItem2XML = XML.CreateElement("atributo")
    PrimerVistazoItem2XML.SetAttribute("id", pId)
    PrimerVistazoItem2XML.SetAttribute("nombre", Me.NombreOriginal)
    PrimerVistazoItem2XML.SetAttribute("actualizarnumero", CStr(Me.ActualizarNumero))
    PrimerVistazoItem2XML.SetAttribute("sistema", CStr(Me.Sistema))
    ' The form designer name is stored lowercased and trimmed.
    PrimerVistazoItem2XML.SetAttribute("catalogformulariodesigner", Me.CatalogFormularioDesigner.ToLower.Trim)
    PrimerVistazoItem2XML.SetAttribute("sqL4select", Me.SqL4Select)
    PrimerVistazoItem2XML.SetAttribute("sql4count", Me.Sql4Count)
    PrimerVistazoItem2XML.SetAttribute("sqlcond", Me.SqlCond)
    PrimerVistazoItem2XML.SetAttribute("sqlgroup", Me.SqlGroup)
    PrimerVistazoItem2XML.SetAttribute("sqlfromgroup", Me.SqlFromGroup)
    PrimerVistazoItem2XML.SetAttribute("sqlvariables", Me.SqlVariables)
    PrimerVistazoItem2XML.SetAttribute("sqlsum", Me.SqlSum)

    Parent.AppendChild(PrimerVistazoItem2XML)

    Dim PrimerVistazoItem As cPrimerVistazoItem
    For Each PrimerVistazoItem In Inferiores
      PrimerVistazoItem.PrimerVistazoItem2XML(XML, PrimerVistazoItem2XML)
    Next

  End Function

End Class

''' <summary>
''' Folder node of the tree; it holds its level, order and parent id, and its Inferiores hold the
''' items written beneath it in XML.
''' </summary>
<Serializable()> _
Public Class cPrimerVistazoCarpeta
  Inherits cPrimerVistazoItem

  Public IdSuperior As String = String.Empty
  Public Superior As cPrimerVistazoCarpeta = Nothing
  Public DNI As String = String.Empty
  Public Sistema As Boolean = False

  Public Nivel As Integer = 0
  Public Orden As Integer = 0

  Public Sub New(ByRef Com As cComunArea)
    MyBase.New(Com, Nothing)
  End Sub

  ''' <summary>
  ''' Returns False for a missing or exhausted reader or on any read error; Nivel and Orden default
  ''' to 0 when their columns are empty.
  ''' </summary>
  Public Function LoadXRow(ByVal sel As cSelect_) As Boolean
    Try
      If sel Is Nothing Then
        LoadXRow = False
        Exit Function
      End If
      If sel.EOF Then
        LoadXRow = False
        Exit Function
      End If

      Me.pId = sel.Campo("Id").ToString
      pKey = "C" & pId

      Me.Nombre = sel.Campo("Nombre").ToString
      Me.Nivel = sel.CampoNum("Nivel", 0)
      Me.Orden = sel.CampoNum("Orden", 0)
      Me.IdSuperior = sel.Campo("Superior").ToString
      Me.IdBusqueda = sel.CampoSiExiste("Busqueda", "").ToString

      Me.Superior = Nothing
      ' A fresh collection is created, so loading a folder drops any children it had before.
      Me.Inferiores = New Collection
      Me.DNI = sel.Campo("Dni").ToString
      Return True
    Catch ex As Exception
      TrataError(ex, "LoadXRow")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' CInt throws on a non-numeric id; the exception is caught and the method returns False.
  ''' </summary>
  Public Function LoadXId(ByVal aId As String) As Boolean
    Try
      Dim sel As cSelect_ = BaseDatos.Select_AllColumnsXId("PRIMERVISTAZOCARPETA", -1, "ID", CInt(aId), cQueryGen.eTipoDato.Entero, -1, CDebugItem.eTipoCodigo.Inf_fc_general_Bloque_General, DbgInfo("LoadXId", aId))
      Return Me.LoadXRow(sel)
    Catch ex As Exception
      TrataError(ex, "LoadXId")
      Return False
    End Try
  End Function


  ''' <summary>
  ''' Writes a "carpeta" element with id, name, level, order and system flag, then recurses into
  ''' Inferiores.
  ''' </summary>
  Public Overrides Function PrimerVistazoItem2XML(ByRef XML As XmlDocument, ByVal Parent As XmlElement) As XmlElement

    PrimerVistazoItem2XML = XML.CreateElement("carpeta")
    PrimerVistazoItem2XML.SetAttribute("id", pId)
    PrimerVistazoItem2XML.SetAttribute("nombre", Me.NombreOriginal)
    PrimerVistazoItem2XML.SetAttribute("nivel", CStr(Me.Nivel))
    PrimerVistazoItem2XML.SetAttribute("orden", CStr(Me.Orden))
    PrimerVistazoItem2XML.SetAttribute("sistema", CStr(Me.Sistema))

    Parent.AppendChild(PrimerVistazoItem2XML)

    Dim PrimerVistazoItem As cPrimerVistazoItem
    For Each PrimerVistazoItem In Inferiores
      PrimerVistazoItem.PrimerVistazoItem2XML(XML, PrimerVistazoItem2XML)
    Next

  End Function

End Class
