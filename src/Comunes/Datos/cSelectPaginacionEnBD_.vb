Namespace _Comunes
    ''' <summary>
    ''' Consulta paginada en la base de datos: sólo se leen las filas de la página AbsolutePage
    ''' (OFFSET ... FETCH NEXT ...) y Count cuenta las de toda la consulta. El SQL termina con
    ''' OrdenSQL (su ORDER BY), que se quita para contar.
    ''' </summary>
    <Serializable()> Public Class cSelectPaginacionEnBD_
        Inherits cSelectPaginacionManual_

        Protected pSQL As String
        Protected pOrden As String
        Protected pTimeOut As Integer
        Protected pPagina As Integer = 1
        Protected pTotal As Integer = -1

        Public Sub New(ByVal aBD As cbasedatos, ByVal SQL As String, ByVal OrdenSQL As String, Optional ByVal TimeOut As Integer = -1)
            pBD = aBD
            pSQL = SQL.TrimEnd
            pOrden = (OrdenSQL & "").Trim
            pTimeOut = TimeOut
        End Sub

        ''' <summary>El SQL sin el ORDER BY final.</summary>
        Protected ReadOnly Property SQLSinOrden As String
            Get
                If pOrden <> String.Empty AndAlso pSQL.EndsWith(pOrden, StringComparison.OrdinalIgnoreCase) Then Return pSQL.Substring(0, pSQL.Length - pOrden.Length)
                Return pSQL
            End Get
        End Property
        ''' <summary>Lee las filas de la página (todas si no hay tamaño de página).</summary>
        Protected Sub CargarPagina(ByVal Pagina As Integer)
            pPagina = Math.Max(Pagina, 1)
            Dim Parametros As New List(Of KeyValuePair(Of String, Object))
            Query = pSQL
            If pPageSize > 0 Then
                Query = SQLSinOrden & " " & If(pOrden = String.Empty, "ORDER BY (SELECT NULL)", pOrden) & " OFFSET @DESDE ROWS FETCH NEXT @FILAS ROWS ONLY"
                Parametros.Add(New KeyValuePair(Of String, Object)("DESDE", (pPagina - 1) * pPageSize))
                Parametros.Add(New KeyValuePair(Of String, Object)("FILAS", pPageSize))
            End If
            Cargar(pBD.LeerResultados(Query, Parametros, pTimeOut, CDebugItem.eTipoCodigo.Seleccion_Registros, String.Empty))
        End Sub

        ''' <summary>Filas de toda la consulta.</summary>
        Public Overrides ReadOnly Property Count As Integer
            Get
                If pTotal < 0 Then pTotal = Convert.ToInt32(pBD.EjecutarEscalarParametrizado("SELECT COUNT(*) FROM (" & SQLSinOrden & ") T", Nothing, pTimeOut))
                Return pTotal
            End Get
        End Property
        Public Overrides ReadOnly Property EOF As Boolean
            Get
                If pTabla Is Nothing Then CargarPagina(pPagina)
                Return MyBase.EOF
            End Get
        End Property
        Public Overrides Property PageSize As Integer
            Get
                Return pPageSize
            End Get
            Set(ByVal value As Integer)
                pPageSize = Math.Max(value, 0)
                pTabla = Nothing
            End Set
        End Property
        ''' <summary>Página leída (-1 pasada su última fila); al asignarla se leen sus filas.</summary>
        Public Overrides Property AbsolutePage As Integer
            Get
                If EOF Then Return -1
                Return pPagina
            End Get
            Set(ByVal value As Integer)
                CargarPagina(value)
            End Set
        End Property
    End Class
End Namespace
