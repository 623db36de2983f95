Namespace _Comunes
    ''' <summary>
    ''' Resultado de una consulta: las filas se leen enteras al abrir (la conexión queda libre para
    ''' otras órdenes mientras se recorren) y se avanzan con EOF/MoveNext. Los nombres de campo se
    ''' buscan sin distinguir mayúsculas.
    ''' </summary>
    <Serializable()> Public Class cSelect_
        Protected pResultados As DataSet
        Protected pTabla As DataTable
        Protected pPos As Integer = 0
        <NonSerialized()> Protected pBD As cbasedatos
        Protected pParametros As New List(Of KeyValuePair(Of String, Object))
        ''' <summary>Texto SQL que abre Open_.</summary>
        Public Query As String = String.Empty

        Public Sub New()
        End Sub
        ''' <summary>Abre la consulta SQL sobre la base de datos (da excepción si falla).</summary>
        Public Sub New(ByVal aBD As cbasedatos, ByVal aSQL As String, Optional ByVal TimeOut As Integer = -1)
            Open_(aBD, aSQL, TimeOut)
        End Sub
        Friend Sub New(ByVal aBD As cbasedatos, ByVal aResultados As DataSet)
            pBD = aBD
            Cargar(aResultados)
        End Sub
        ''' <summary>Toma los resultados leídos: se recorre el primero.</summary>
        Protected Overridable Sub Cargar(ByVal aResultados As DataSet)
            pResultados = aResultados
            pTabla = If(aResultados.Tables.Count > 0, aResultados.Tables(0), New DataTable)
            pPos = 0
        End Sub

        ''' <summary>Añade un parámetro (@Nombre en Query) para Open_.</summary>
        Public Sub AddParam(ByVal Nombre As String, ByVal Valor As Object)
            pParametros.Add(New KeyValuePair(Of String, Object)(Nombre.TrimStart("@"c), Valor))
        End Sub
        ''' <summary>Ejecuta Query con los parámetros añadidos; da excepción si falla.</summary>
        Public Function Open_(ByVal aBD As cbasedatos, ByVal TimeOut As Integer, Optional ByVal DbgTipo As CDebugItem.eTipoCodigo = CDebugItem.eTipoCodigo.SELECT, Optional ByVal DbgInfo As String = "") As Boolean
            pBD = aBD
            Cargar(aBD.LeerResultados(Query, pParametros, TimeOut, DbgTipo, DbgInfo))
            Return True
        End Function
        ''' <summary>Ejecuta la consulta SQL (con los parámetros añadidos); da excepción si falla.</summary>
        Public Function Open_(ByVal aBD As cbasedatos, ByVal SQL As String, Optional ByVal TimeOut As Integer = -1, Optional ByVal DbgTipo As CDebugItem.eTipoCodigo = CDebugItem.eTipoCodigo.SELECT, Optional ByVal DbgInfo As String = "") As Boolean
            Query = SQL
            Return Open_(aBD, TimeOut, DbgTipo, DbgInfo)
        End Function

        ''' <summary>Todos los resultados leídos (una tabla por cada uno).</summary>
        Public ReadOnly Property DataTables As DataSet
            Get
                Return pResultados
            End Get
        End Property
        ''' <summary>Las filas leídas.</summary>
        Public ReadOnly Property DataTable As DataTable
            Get
                Return pTabla
            End Get
        End Property
        ''' <summary>Número de filas leídas.</summary>
        Public Overridable ReadOnly Property Count As Integer
            Get
                If pTabla Is Nothing Then Return 0
                Return pTabla.Rows.Count
            End Get
        End Property
        Public Overridable ReadOnly Property EOF As Boolean
            Get
                Return pTabla Is Nothing OrElse pPos >= pTabla.Rows.Count
            End Get
        End Property
        Public Overridable Sub MoveNext()
            If Not EOF Then pPos += 1
        End Sub
        Public Overridable Sub MoveFirst()
            pPos = 0
        End Sub
        ''' <summary>Libera las filas leídas.</summary>
        Public Overridable Sub Close()
            pTabla = Nothing
            pResultados = Nothing
            pPos = 0
        End Sub

        ''' <summary>Índice de la columna (número, o nombre sin distinguir mayúsculas) o -1.</summary>
        Protected Function IndiceColumna(ByVal Nombre As Object) As Integer
            If pTabla Is Nothing OrElse Nombre Is Nothing Then Return -1
            If TypeOf Nombre Is Integer OrElse TypeOf Nombre Is Short OrElse TypeOf Nombre Is Long OrElse TypeOf Nombre Is Byte Then
                Dim n As Integer = Convert.ToInt32(Nombre)
                Return If(n >= 0 AndAlso n < pTabla.Columns.Count, n, -1)
            End If
            Dim i As Integer = pTabla.Columns.IndexOf(CStr(Nombre))
            If i >= 0 Then Return i
            For i = 0 To pTabla.Columns.Count - 1
                If String.Equals(pTabla.Columns(i).ColumnName, CStr(Nombre).Trim, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function
        Public Function ExisteCampo(ByVal Nombre As Object) As Boolean
            Return IndiceColumna(Nombre) >= 0
        End Function
        ''' <summary>Valor del campo (nombre o número) en la fila actual, DBNull si es nulo; da excepción si no existe o no hay fila.</summary>
        Public Overridable Function Campo(ByVal Nombre As Object) As Object
            If EOF Then Throw New InvalidOperationException("No hay registro actual al leer el campo " & CStr(Nombre))
            Dim i As Integer = IndiceColumna(Nombre)
            If i < 0 Then Throw New ArgumentException("No existe el campo " & CStr(Nombre) & " en la consulta")
            Return pTabla.Rows(pPos)(i)
        End Function
        ''' <summary>Valor del campo (DBNull si es nulo) o ValorDefecto si la consulta no tiene ese campo o no hay fila.</summary>
        ''' <summary>Valor del campo (nombre o número) en la fila actual, como Campo.</summary>
        Public ReadOnly Property Fields(ByVal Nombre As Object) As Object
            Get
                Return Campo(Nombre)
            End Get
        End Property
        Public Function CampoSiExiste(ByVal Nombre As Object, Optional ByVal ValorDefecto As Object = "") As Object
            ' A missing field given Nothing as default reads as a null field (callers take ToString
            ' of it and test it against DBNull).
            If EOF OrElse Not ExisteCampo(Nombre) Then Return If(ValorDefecto, DBNull.Value)
            Return Campo(Nombre)
        End Function
        Public Function CampoIsNull(ByVal Nombre As Object) As Boolean
            Return Campo(Nombre) Is DBNull.Value
        End Function
        ''' <summary>Valor numérico (Double) del campo, o ValorSiNulo si es nulo o no es un número.</summary>
        Public Function CampoNum(ByVal Nombre As Object, Optional ByVal ValorSiNulo As Object = 0) As Object
            Return Obj2Num(Campo(Nombre), ValorSiNulo)
        End Function
        ''' <summary>Valor numérico del campo, o ValorDefecto si no existe o es nulo.</summary>
        Public Function CampoNumSiExiste(ByVal Nombre As Object, Optional ByVal ValorDefecto As Object = 0) As Object
            Return Obj2Num(CampoSiExiste(Nombre, Nothing), ValorDefecto)
        End Function
        ''' <summary>Valor lógico del campo (bit, número, "true"/"1"/"S"...), o ValorSiNulo si es nulo.</summary>
        Public Function CampoBool(ByVal Nombre As Object, Optional ByVal ValorSiNulo As Boolean = False) As Boolean
            Return Obj2Bool(Campo(Nombre), ValorSiNulo)
        End Function
        ''' <summary>Valor lógico del campo: ValorSiNoExiste si la consulta no lo tiene, ValorSiNulo (o si no se da, ValorSiNoExiste) si es nulo.</summary>
        Public Function CampoBoolSiExiste(ByVal Nombre As Object, Optional ByVal ValorSiNoExiste As Boolean = False, Optional ByVal ValorSiNulo As Object = Nothing) As Boolean
            If EOF OrElse Not ExisteCampo(Nombre) Then Return ValorSiNoExiste
            Return Obj2Bool(Campo(Nombre), If(ValorSiNulo Is Nothing, ValorSiNoExiste, CBool(ValorSiNulo)))
        End Function
        ''' <summary>Fecha del campo, o ValorSiNulo si es nulo.</summary>
        Public Function CampoFecha(ByVal Nombre As Object, Optional ByVal ValorSiNulo As Date = Nothing) As Date
            Return Obj2Fecha(Campo(Nombre), ValorSiNulo)
        End Function
        ''' <summary>Fecha del campo, o ValorDefecto si no existe o es nulo.</summary>
        Public Function CampoFechaSiExiste(ByVal Nombre As Object, Optional ByVal ValorDefecto As Date = Nothing) As Date
            Return Obj2Fecha(CampoSiExiste(Nombre, Nothing), ValorDefecto)
        End Function
        ''' <summary>Fecha y hora del campo como cALVAVEXFechaHora, o ValorDefecto (si no se da, una vacía) si no existe o es nula.</summary>
        Public Function CampoAlvavexFechaHoraSiExiste(ByVal Nombre As Object, Optional ByVal ValorDefecto As cALVAVEXFechaHora = Nothing) As cALVAVEXFechaHora
            Dim v As Object = CampoSiExiste(Nombre, Nothing)
            If v Is Nothing OrElse v Is DBNull.Value Then Return If(ValorDefecto, New cALVAVEXFechaHora())
            Return New cALVAVEXFechaHora(v)
        End Function

        Private Shared Function Obj2Num(ByVal v As Object, ByVal Defecto As Object) As Object
            If v Is Nothing OrElse v Is DBNull.Value Then Return Defecto
            If TypeOf v Is Boolean Then Return If(CBool(v), 1.0, 0.0)
            If TypeOf v Is String Then
                Dim d As Double
                If Double.TryParse(CStr(v), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d
                Return Defecto
            End If
            Return Convert.ToDouble(v)
        End Function
        Private Shared Function Obj2Bool(ByVal v As Object, ByVal Defecto As Boolean) As Boolean
            If v Is Nothing OrElse v Is DBNull.Value Then Return Defecto
            If TypeOf v Is Boolean Then Return CBool(v)
            If TypeOf v Is String Then
                Select Case CStr(v).Trim.ToUpperInvariant
                    Case "TRUE", "1", "S", "SI", "Y", "YES", "-1" : Return True
                    Case "" : Return Defecto
                    Case Else : Return False
                End Select
            End If
            Return Convert.ToDouble(v) <> 0
        End Function
        Private Shared Function Obj2Fecha(ByVal v As Object, ByVal Defecto As Date) As Date
            If v Is Nothing OrElse v Is DBNull.Value Then Return Defecto
            If TypeOf v Is Date Then Return CDate(v)
            If TypeOf v Is DateTimeOffset Then Return CType(v, DateTimeOffset).DateTime
            Dim d As Date
            If Date.TryParse(v.ToString, d) Then Return d
            Return Defecto
        End Function
    End Class
End Namespace
