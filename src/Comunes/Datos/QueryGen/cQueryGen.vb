Namespace _Comunes

    ''' <summary>
    ''' Generador de consultas: se rellena (Table, AliasAs, Columnas, Joins, WhereCondition,
    ''' GroupBy, OrderBy, Values...) y se construye y ejecuta sobre su base de datos. Todo valor
    ''' va como parámetro ('@' y su nombre); los textos sueltos (nombres de columna, condiciones de
    ''' _Str2SimpleCond, cExp) se escriben tal como vienen. Se crea con cbasedatos.NewQueryGenerator.
    ''' </summary>
    Partial Public Class cQueryGen

        Friend pBd As cbasedatos
        ''' <summary>Las consultas del log (NewQueryGeneratorLOG) no dejan traza en el debug de la base de datos.</summary>
        Friend pEsLog As Boolean

        Public Property Table As String
        Public Property AliasAs As String
        Public Property Columnas As New List(Of cExp)
        Public Property Values As New List(Of cParam2Insert)
        Public Property Parameters As New List(Of cParam)
        Public Property Joins As New List(Of cJoin)
        Public Property OrderBy As New List(Of cExp)
        Public Property GroupBy As New List(Of cExp)
        Public Property Unions As New List(Of cQueryGen)
        Public Property WhereCondition As New cBooleanExp
        ''' <summary>Con valor, la consulta lee de este subselect (con AliasAs) en lugar de Table.</summary>
        Public Property SubSelectAsTable As cExpSubselect
        ''' <summary>Número máximo de filas; 0 o menos, todas.</summary>
        Public Property Top As Integer = -1
        Public Property Distinct As Boolean
        Public Property TipoOperacion As eTipoOperacion = eTipoOperacion.Seleccion
        ''' <summary>Segundos; 0 o menos deja el de la base de datos.</summary>
        Public Property TimeOut As Integer
        Public Property DbgTipo As CDebugItem.eTipoCodigo
        Public Property DbgInfo As String
        ''' <summary>
        ''' Columna autonumérica de la tabla. En Oracle el insert le da el siguiente valor de la
        ''' secuencia TABLA_COLUMNA_SEQ; en SQL Server y PostgreSQL la rellena la propia tabla.
        ''' </summary>
        Public Property AutonumericIdentityColumn As String

        ''' <summary>Acepta la cbasedatos o un objeto con propiedad BaseDatos (cComunArea).</summary>
        Public Sub New(ByVal aBdOComunArea As Object)
            If TypeOf aBdOComunArea Is cbasedatos Then
                pBd = DirectCast(aBdOComunArea, cbasedatos)
            Else
                pBd = CType(CallByName(aBdOComunArea, "BaseDatos", CallType.Get), cbasedatos)
            End If
        End Sub

        ''' <summary>Generador sobre la misma base de datos, para un subselect.</summary>
        Public Function NewSubQueryGenerator() As cQueryGen
            Return New cQueryGen(pBd) With {.pEsLog = pEsLog}
        End Function

#Region "Añadir elementos"
        ''' <summary>Registra el parámetro una vez (el mismo objeto no se repite) y lo devuelve.</summary>
        Public Function AddParam(ByVal Param As cParam) As cParam
            If Not Parameters.Contains(Param) Then Parameters.Add(Param)
            Return Param
        End Function
        Public Function AddParam(ByVal Nombre As String, ByVal Valor As Object, Optional ByVal Tipo As eTipoDato = eTipoDato.Texto) As cParam
            Return AddParam(New cParam(Nombre, Valor, Tipo))
        End Function
        Public Function CrearYAniadirParametro(ByVal Nombre As String, ByVal Valor As Object, ByVal Tipo As eTipoDato) As cParam
            Return AddParam(New cParam(Nombre, Valor, Tipo))
        End Function
        ''' <summary>Busca por nombre, sin distinguir mayúsculas, entre los parámetros registrados.</summary>
        Public Function BuscaParam(ByVal Nombre As String) As cParam
            Return Parameters.Find(Function(P) String.Equals(P.Nombre, Nombre, StringComparison.OrdinalIgnoreCase))
        End Function
        ''' <summary>Añade el valor de una columna al insert o al update.</summary>
        Public Function AddValue(ByVal Nombre As String, ByVal Valor As Object, ByVal Tipo As eTipoDato, ByVal Columna As String) As cParam2Insert
            Dim V As New cParam2Insert(Nombre, Valor, Tipo, Columna)
            Values.Add(V)
            Return V
        End Function
        ''' <summary>Un texto se toma como nombre de columna.</summary>
        Public Function AddColumna(ByVal Columna As Object) As cExp
            Dim E As cExp = If(TypeOf Columna Is String, New cExpCol(CStr(Columna)), _Obj2Exp(Columna))
            Columnas.Add(E)
            Return E
        End Function
        Public Function AddJoin(ByVal Join As cJoin) As cJoin
            Joins.Add(Join)
            Return Join
        End Function
        ''' <summary>"Expresion AS Alias"; en Oracle sin AS, que no lo admite en alias de tabla.</summary>
        Public Function AddAlias(ByVal Expresion As String, ByVal Alias_ As String) As String
            Return Expresion & If(pDialecto() = eDialecto.Oracle, " ", " AS ") & Alias_
        End Function
#End Region

#Region "Conversiones"
        ''' <summary>Condición escrita como texto SQL, que se usa tal cual.</summary>
        Public Shared Function _Str2SimpleCond(ByVal Condicion As String) As cCond
            Return New cCond(New cExp(Condicion), eTipoCond.ceExpresion)
        End Function
        Public Shared Function _NotCond(ByVal Condicion As cExp) As cBooleanExp
            Return New cBooleanExp(Condicion) With {.Booleancond = eBooleanCond.bpNot}
        End Function
        Public Shared Function _Str2ColExp(ByVal Columna As String) As cExpCol
            Return New cExpCol(Columna)
        End Function
        ''' <summary>
        ''' "A.X, Y AS Z, F(a,b)" da una columna por cada coma que no esté entre paréntesis ni
        ''' comillas; " AS " separa el alias.
        ''' </summary>
        Public Shared Function _Str2ListOfColumns(ByVal Lista As String) As List(Of cExp)
            Dim Rdo As New List(Of cExp)
            Dim Nivel As Integer = 0, EnComillas As Boolean = False, Inicio As Integer = 0
            For i As Integer = 0 To Lista.Length
                Dim C As Char = If(i < Lista.Length, Lista(i), ","c)
                If C = "'"c Then EnComillas = Not EnComillas
                If EnComillas Then Continue For
                If C = "("c Then Nivel += 1
                If C = ")"c Then Nivel -= 1
                If C = ","c AndAlso Nivel = 0 Then
                    Dim Parte As String = Lista.Substring(Inicio, i - Inicio).Trim
                    Inicio = i + 1
                    If Parte = String.Empty Then Continue For
                    Dim PosAs As Integer = Parte.ToUpper.LastIndexOf(" AS ")
                    If PosAs > 0 Then
                        Rdo.Add(New cExpCol(Parte.Substring(0, PosAs).Trim, Parte.Substring(PosAs + 4).Trim))
                    Else
                        Rdo.Add(New cExpCol(Parte))
                    End If
                End If
            Next
            Return Rdo
        End Function
        ''' <summary>Valor de texto para una columna del insert o update.</summary>
        Public Shared Function _Param2Insert_Str(ByVal Valor As String, ByVal Columna As String) As cParam2Insert
            Return New cParam2Insert(Nothing, Valor, eTipoDato.Texto, Columna)
        End Function
        ''' <summary>
        ''' Operando de una expresión: un cExp queda igual, un cParam pasa a parámetro, un
        ''' cQueryGen a subselect y cualquier otro valor (texto SQL, número) a cExp literal.
        ''' </summary>
        Friend Shared Function _Obj2Exp(ByVal Operando As Object) As cExp
            If Operando Is Nothing OrElse TypeOf Operando Is cExp Then Return DirectCast(Operando, cExp)
            If TypeOf Operando Is cParam2Insert_Expr Then Return DirectCast(Operando, cParam2Insert_Expr).Expresion
            If TypeOf Operando Is cParam Then Return New cExpParameter(DirectCast(Operando, cParam))
            If TypeOf Operando Is cQueryGen Then Return New cExpSubselect(DirectCast(Operando, cQueryGen))
            Return New cExp(Operando)
        End Function
#End Region

#Region "Construir"
        ''' <summary>
        ''' La sentencia de TipoOperacion en un cSelect_ sin abrir: Query con el SQL y sus
        ''' parámetros añadidos.
        ''' </summary>
        Public Function Build_SQL() As cSelect_
            Dim Ctx As New cContexto(Me)
            Return pSelect(pBuild(TipoOperacion, Ctx), Ctx)
        End Function
        ''' <summary>La expresión como en la lista de columnas (con su alias, si tiene).</summary>
        Public Function Build_Expresion(ByVal Expresion As cExp) As String
            Return Expresion.BuildColumna(New cContexto(Me))
        End Function
        Public Function ColumnExpresion(ByVal Columna As cExp) As String
            Return Build_Expresion(Columna)
        End Function
#End Region

#Region "Ejecutar"
        Public Function Build_And_Execute_Select() As cSelect_
            Dim Ctx As New cContexto(Me)
            Return DirectCast(pEjecutar(pBuild(eTipoOperacion.Seleccion, Ctx), Ctx, eModo.Lectura), cSelect_)
        End Function
        ''' <summary>Devuelve las filas afectadas, como Update y Delete.</summary>
        Public Function Build_And_Execute_Insert() As Integer
            Dim Ctx As New cContexto(Me)
            Return CInt(pEjecutar(pBuild(eTipoOperacion.Insert, Ctx), Ctx, eModo.Comando))
        End Function
        Public Function Build_And_Execute_Update() As Integer
            Dim Ctx As New cContexto(Me)
            Return CInt(pEjecutar(pBuild(eTipoOperacion.Update, Ctx), Ctx, eModo.Comando))
        End Function
        Public Function Build_And_Execute_Delete() As Integer
            Dim Ctx As New cContexto(Me)
            Return CInt(pEjecutar(pBuild(eTipoOperacion.Delete, Ctx), Ctx, eModo.Comando))
        End Function
        ''' <summary>INSERT INTO Table (Columnas) con las filas del subselect.</summary>
        Public Function Build_And_Execute_InsertFromSubSelect(ByVal SubSelect As cExpSubselect) As Integer
            Dim Ctx As New cContexto(Me)
            Return CInt(pEjecutar(pBuild(eTipoOperacion.InsertSelect, Ctx, SubSelect), Ctx, eModo.Comando))
        End Function
        ''' <summary>
        ''' Inserta y devuelve el valor de la columna autonumérica de la fila nueva (texto vacío si
        ''' no lo hay): SCOPE_IDENTITY en SQL Server, RETURNING en PostgreSQL y CURRVAL de la
        ''' secuencia TABLA_COLUMNA_SEQ en Oracle.
        ''' </summary>
        Public Function Build_And_Execute_Insert_And_GetId(ByVal ColumnaId As String) As String
            Dim Ctx As New cContexto(Me)
            Dim SQL As String = pBuild(eTipoOperacion.Insert, Ctx, Nothing, ColumnaId)
            Dim Id As Object
            Select Case Ctx.Dialecto
                Case eDialecto.PostgreSQL
                    Id = pEjecutar(SQL & " RETURNING " & ColumnaId, Ctx, eModo.Escalar)
                Case eDialecto.Oracle
                    pEjecutar(SQL, Ctx, eModo.Comando)
                    Id = pEjecutar("SELECT " & pSecuencia(ColumnaId) & ".CURRVAL FROM DUAL", New cContexto(Me), eModo.Escalar)
                Case Else
                    Id = pEjecutar(SQL & "; SELECT SCOPE_IDENTITY()", Ctx, eModo.Escalar)
            End Select
            If Id Is Nothing OrElse IsDBNull(Id) Then Return String.Empty
            Return Convert.ToString(Id, Globalization.CultureInfo.InvariantCulture)
        End Function
        ''' <summary>
        ''' Ejecuta la sentencia de TipoOperacion: un cSelect_ para una selección y las filas
        ''' afectadas para las demás (InsertSelect lee de SubSelectAsTable).
        ''' </summary>
        Public Function Build_And_Execute() As Object
            Select Case TipoOperacion
                Case eTipoOperacion.Insert : Return Build_And_Execute_Insert()
                Case eTipoOperacion.Update : Return Build_And_Execute_Update()
                Case eTipoOperacion.Delete : Return Build_And_Execute_Delete()
                Case eTipoOperacion.InsertSelect : Return Build_And_Execute_InsertFromSubSelect(SubSelectAsTable)
                Case Else : Return Build_And_Execute_Select()
            End Select
        End Function
#End Region

    End Class

End Namespace
