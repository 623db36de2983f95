Imports System.Text

Namespace _Comunes

    Partial Public Class cQueryGen

        Private Enum eModo
            Lectura
            Comando
            Escalar
        End Enum

        ''' <summary>
        ''' Lo que se reúne al construir una sentencia: el dialecto y los parámetros que usa,
        ''' también los de sus subselects. Un parámetro sin nombre toma "P" y su columna, y uno
        ''' distinto con un nombre ya usado recibe un número detrás.
        ''' </summary>
        Friend Class cContexto
            Friend ReadOnly Dialecto As eDialecto
            Friend ReadOnly Parametros As New List(Of cParam)

            Friend Sub New(ByVal Q As cQueryGen)
                Dialecto = Q.pDialecto()
            End Sub

            ''' <summary>Registra el parámetro y devuelve cómo se escribe en el SQL.</summary>
            Friend Function Param(ByVal P As cParam) As String
                If Not Parametros.Contains(P) Then
                    Dim Base As String = P.Nombre
                    If String.IsNullOrEmpty(Base) Then
                        Base = "P" & If(TypeOf P Is cParam2Insert, DirectCast(P, cParam2Insert).Columna, String.Empty)
                    End If
                    Dim Nombre As String = Base, n As Integer = 0
                    While Parametros.Exists(Function(O) String.Equals(O.Nombre, Nombre, StringComparison.OrdinalIgnoreCase))
                        n += 1
                        Nombre = Base & n
                    End While
                    P.Nombre = Nombre
                    Parametros.Add(P)
                End If
                Return "@" & P.Nombre
            End Function

            Friend ReadOnly Property Valores As IList(Of KeyValuePair(Of String, Object))
                Get
                    Return Parametros.ConvertAll(Function(P) New KeyValuePair(Of String, Object)(P.Nombre, P.ValorParaBD))
                End Get
            End Property
        End Class

        Friend Function pDialecto() As eDialecto
            Return pBd.DialectoQueryGen
        End Function

        ''' <summary>Secuencia de Oracle de la columna autonumérica: TABLA_COLUMNA_SEQ.</summary>
        Private Function pSecuencia(ByVal Columna As String) As String
            Return Table & "_" & Columna & "_SEQ"
        End Function

        ''' <summary>Un valor escrito en el SQL: textos tal cual, números en formato invariante.</summary>
        Friend Shared Function _Literal(ByVal Valor As Object) As String
            If Valor Is Nothing OrElse IsDBNull(Valor) Then Return "NULL"
            If TypeOf Valor Is Boolean Then Return If(CBool(Valor), "1", "0")
            Return Convert.ToString(Valor, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Function pLista(ByVal Expresiones As List(Of cExp), ByVal Ctx As cContexto, ByVal ConAlias As Boolean) As String
            Return String.Join(", ", Expresiones.ConvertAll(Function(E) If(ConAlias, E.BuildColumna(Ctx), E.Build(Ctx))))
        End Function

        ''' <summary>
        ''' SQL de la operación. Fuente es el subselect de un InsertSelect (si no se da,
        ''' SubSelectAsTable) y ColumnaId la columna autonumérica que un insert en Oracle toma de su
        ''' secuencia.
        ''' </summary>
        Friend Function pBuild(ByVal Operacion As eTipoOperacion, ByVal Ctx As cContexto, Optional ByVal Fuente As cExpSubselect = Nothing, Optional ByVal ColumnaId As String = Nothing) As String
            ' Los parámetros registrados a mano también se envían, aunque el SQL no los nombre.
            For Each P As cParam In Parameters
                Ctx.Param(P)
            Next
            If Fuente Is Nothing Then Fuente = SubSelectAsTable
            Dim Where As String = WhereCondition.Build(Ctx)
            If Where <> String.Empty Then Where = " WHERE " & Where
            Select Case Operacion
                Case eTipoOperacion.Insert
                    Dim Cols As New List(Of String), Vals As New List(Of String)
                    For Each V As cParam2Insert In Values
                        Cols.Add(V.Columna)
                        Vals.Add(V.BuildValor(Ctx))
                    Next
                    If String.IsNullOrEmpty(ColumnaId) Then ColumnaId = AutonumericIdentityColumn
                    If Ctx.Dialecto = eDialecto.Oracle AndAlso Not String.IsNullOrEmpty(ColumnaId) AndAlso
                       Not Cols.Exists(Function(C) String.Equals(C, ColumnaId, StringComparison.OrdinalIgnoreCase)) Then
                        Cols.Insert(0, ColumnaId)
                        Vals.Insert(0, pSecuencia(ColumnaId) & ".NEXTVAL")
                    End If
                    Return "INSERT INTO " & Table & " (" & String.Join(", ", Cols) & ") VALUES (" & String.Join(", ", Vals) & ")"
                Case eTipoOperacion.InsertSelect
                    Dim Cols As String = If(Columnas.Count = 0, String.Empty, " (" & pLista(Columnas, Ctx, False) & ")")
                    Return "INSERT INTO " & Table & Cols & " " & Fuente.Query.pBuildSelect(Ctx)
                Case eTipoOperacion.Update
                    Dim Sets As List(Of String) = Values.ConvertAll(Function(V) V.Columna & " = " & V.BuildValor(Ctx))
                    Return "UPDATE " & Table & " SET " & String.Join(", ", Sets) & Where
                Case eTipoOperacion.Delete
                    Return "DELETE FROM " & Table & Where
                Case Else
                    Return pBuildSelect(Ctx, Where)
            End Select
        End Function

        ''' <summary>
        ''' SELECT con joins, WHERE, GROUP BY, uniones, ORDER BY y Top (TOP en SQL Server, LIMIT en
        ''' PostgreSQL, ROWNUM en Oracle). Sin tabla no hay FROM, salvo FROM DUAL en Oracle.
        ''' </summary>
        Friend Function pBuildSelect(ByVal Ctx As cContexto, Optional ByVal Where As String = Nothing) As String
            If Where Is Nothing Then Return pBuild(eTipoOperacion.Seleccion, Ctx)
            Dim S As New StringBuilder("SELECT ")
            If Distinct Then S.Append("DISTINCT ")
            If Top > 0 AndAlso Ctx.Dialecto = eDialecto.SQLServer Then S.Append("TOP " & Top & " ")
            S.Append(If(Columnas.Count = 0, "*", pLista(Columnas, Ctx, True)))
            Dim Alias_ As String = If(String.IsNullOrEmpty(AliasAs), String.Empty, " " & AliasAs)
            If SubSelectAsTable IsNot Nothing Then
                S.Append(" FROM " & SubSelectAsTable.Build(Ctx) & Alias_)
            ElseIf Not String.IsNullOrEmpty(Table) Then
                S.Append(" FROM " & Table & Alias_)
            ElseIf Ctx.Dialecto = eDialecto.Oracle Then
                S.Append(" FROM DUAL")
            End If
            For Each J As cJoin In Joins
                S.Append(" " & J.Build(Ctx))
            Next
            S.Append(Where)
            If GroupBy.Count > 0 Then S.Append(" GROUP BY " & pLista(GroupBy, Ctx, False))
            For Each U As cQueryGen In Unions
                S.Append(" UNION " & U.pBuildSelect(Ctx))
            Next
            If OrderBy.Count > 0 Then S.Append(" ORDER BY " & String.Join(", ", OrderBy.ConvertAll(Function(E) E.BuildOrden(Ctx))))
            If Top > 0 AndAlso Ctx.Dialecto = eDialecto.PostgreSQL Then S.Append(" LIMIT " & Top)
            If Top > 0 AndAlso Ctx.Dialecto = eDialecto.Oracle Then Return "SELECT * FROM (" & S.ToString & ") WHERE ROWNUM <= " & Top
            Return S.ToString
        End Function

        ''' <summary>
        ''' Ejecuta en la base de datos con DbgTipo y DbgInfo para su debug: una orden devuelve las
        ''' filas afectadas, una lectura el cSelect_ abierto y un escalar el primer valor (Nothing
        ''' sin filas). Las sentencias del log no dejan traza en el debug.
        ''' </summary>
        Private Function pEjecutar(ByVal SQL As String, ByVal Ctx As cContexto, ByVal Modo As eModo) As Object
            If Modo = eModo.Comando Then
                Dim Params As New Dictionary(Of String, Object)
                For Each P As KeyValuePair(Of String, Object) In Ctx.Valores
                    Params(P.Key) = P.Value
                Next
                Return pBd.EjecutarComando(SQL, TimeOut, pEsLog, DbgTipo, DbgInfo, Params)
            End If
            Dim Traza As cDebugBd = pBd.debug
            If pEsLog Then pBd.debug = Nothing
            Try
                Dim Sel As cSelect_ = pSelect(SQL, Ctx)
                Sel.Open_(pBd, TimeOut, DbgTipo, DbgInfo)
                If Modo = eModo.Lectura Then Return Sel
                Return If(Sel.EOF, Nothing, Sel.DataTable.Rows(0)(0))
            Finally
                pBd.debug = Traza
            End Try
        End Function

        ''' <summary>Un cSelect_ sin abrir con el SQL y los parámetros.</summary>
        Private Function pSelect(ByVal SQL As String, ByVal Ctx As cContexto) As cSelect_
            Dim Sel As New cSelect_
            Sel.Query = SQL
            For Each P As KeyValuePair(Of String, Object) In Ctx.Valores
                Sel.AddParam(P.Key, P.Value)
            Next
            Return Sel
        End Function

    End Class

End Namespace
