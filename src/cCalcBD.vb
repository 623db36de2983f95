Option Explicit On

Imports _Comunes
Imports System.Data.SqlClient
Imports Microsoft.JScript
Imports System.Reflection
Imports System.Text

''' <summary>
''' esta clase se expone en JavaScript como "$db"
''' </summary>
''' <remarks></remarks>
Public Class cCalcBd
    Protected pBd As cbasedatos
    ''' <summary>
    ''' -1 is the only value stored for an unset or non-positive timeout, and every query and
    ''' command passes it on as it is.
    ''' </summary>
    Protected pTimeout As Integer = -1

    Public Sub New(ByVal aBD As cbasedatos)
        pBd = aBD
    End Sub

    Public Function now() As DateTime
        Return pBd.Now
    End Function

    Public Sub ping()
        '' No bace nada. Solo coloco esta orden en javascript para calentarle el ambito al interprete.
    End Sub



    ''' <summary>
    ''' Devuelve un string identificando el tipo de base de datos al que esta conectado el entorno
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property type() As String
        Get
            Return pBd.type
        End Get
    End Property

    ''' <summary>
    ''' Informacion de la version de la db. Puede ser una cadena con un identificador mas facil
    '''    para algunas bases de datos.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property version() As String
        Get
            Return pBd.version
        End Get
    End Property

    Public Property timeOut() As Integer
        Get
            Return pTimeout
        End Get
        Set(ByVal Value As Integer)
            ' Zero and negatives collapse to -1, so setting 0 or -5 reads back as -1 and the
            ' getter never returns 0 or another negative.
            If Value <= 0 Then
                pTimeout = -1
            Else
                pTimeout = Value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Ejecuta una cadena SQL. Devuelve un indiceable por numeros o por calves.
    ''' </summary>
    ''' <param name="strSQL">Consulta</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function pExecuteSql(ByVal strSQL As String, ByVal Parametros As IDictionary) As cCalcBdResult
        Dim _dt As System.Data.DataTable
        Dim _sql As cSelect_
        Try
            ' TratamientoSQL runs before parameters are bound. Because strSQL is reassigned here,
            ' a later error reports the processed text, while an error inside TratamientoSQL
            ' itself reports the text as received.
            strSQL = pBd.TratamientoSQL(strSQL)    'siempre actualizado

            _sql = New cSelect_

            If (Parametros IsNot Nothing) Then
                ' Keys go through CStr, so a non-string key is used as its text form; values are
                ' passed unchanged.
                For Each _clave As Object In Parametros.Keys
                    _sql.AddParam(CStr(_clave), Parametros(_clave))
                Next
            End If

            _sql.Query = strSQL
            _sql.Open_(pBd, Me.pTimeout, CDebugItem.eTipoCodigo.IndefinidoDependeDelContexto, "")      'da excepcion si da error

            _dt = _sql.DataTable


            Return New cCalcBdResult(_dt)

        Catch ex As Exception
            Dim Msg As String = ex.Message
            ' Every failure leaves as cCalcBdException carrying the SQL text, so a script error
            ' shows the query that failed.
            Throw New cCalcBdException(ex, strSQL)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Ejecuta una cadena SQL. Devuelve un indiceable por numeros o por calves.
    ''' </summary>
    ''' <param name="strSQL">Consulta</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function executeSql(ByVal strSQL As String) As cCalcBdResult
        Return pExecuteSql(strSQL, Nothing)
    End Function
    ''' <summary>
    ''' Ejecuta una cadena SQL preparada con interrogantes por Parametros ["p1","p2","p3","p4"].Devuelve un indiceable por numeros o por calves.
    ''' </summary>
    ''' <param name="strSQL">Consulta</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function executeSql(ByVal strSQL As String, ByVal Parametros As Object) As cCalcBdResult
        Dim L As IDictionary
        L = pPrepararListaDeParametros(Parametros)
        ' A non-empty string as second argument is not a parameter list. It is taken as a WHERE
        ' condition and strSQL becomes a table name, so executeSql("t", "id = 3") reads table t
        ' with WHERE id = 3.
        If (L Is Nothing) AndAlso (TypeOf Parametros Is String) AndAlso (cUtilCadena.IsNotNull(Parametros.ToString)) Then
            'Es un string. No una lista de parámetros
            Return Me.executeSql(strSQL, CStr(Parametros), Nothing)
        Else
            ' Reached with a parameter dictionary, or with Nothing for null, an empty string or
            ' any value that is not a JScript object.
            Return pExecuteSql(strSQL, L)
        End If
    End Function

    Public Function executeSql(ByVal Table As String, ByVal WhereCond As String, ByVal OrderBy As String) As cCalcBdResult
        Return executeSql(Table, WhereCond, OrderBy, Nothing)
    End Function
    Public Function executeSql(ByVal Table As String, ByVal WhereCond As String, ByVal OrderBy As String, ByVal Params As Object) As cCalcBdResult
        Dim _sql As System.Text.StringBuilder

        Try
            ' With WhereCond "id = 3" and OrderBy "name" this builds SELECT * FROM, the table text
            ' returned by cUtilCadena.SQL, then WHERE id = 3 ORDER BY name.
            _sql = New StringBuilder("SELECT * FROM " & cUtilCadena.SQL(Table, False, -1) & " ")

            ' The keyword is added only when the trimmed, lower-cased text does not already start
            ' with it, so "id = 3" and "WHERE id = 3" both work. ORDER BY follows the same rule,
            ' and null or empty values add nothing.
            If (Not (cUtilCadena.IsNull(WhereCond))) Then _sql.Append(IIf(WhereCond.Trim.ToLower.StartsWith("where"), String.Empty, "WHERE ") & WhereCond & " ")
            If (Not (cUtilCadena.IsNull(OrderBy))) Then _sql.Append(IIf(OrderBy.Trim.ToLower.StartsWith("order by"), String.Empty, "ORDER BY ") & OrderBy)

            ' Params go through the same JScript conversion as the two-argument form, so anything
            ' that is not a JScript object runs without parameters.
            Return pExecuteSql(_sql.ToString, pPrepararListaDeParametros(Params))


        Catch ex As Exception
            Dim Msg As String = ex.Message
            ' An error from pExecuteSql is wrapped a second time. Here the second argument is the
            ' inner message, so the query text is only in the inner exception.
            Throw New cCalcBdException(ex, ex.Message)
        Finally
        End Try
    End Function


    ''' <summary>
    ''' Returns Nothing for null and for anything that is not a JScript object, and callers rely on
    ''' that to spot plain strings. An empty JScript object gives an empty dictionary, not Nothing.
    ''' </summary>
    Protected Function pPrepararListaDeParametros(ByVal P As Object) As IDictionary
        Dim _diccionarioParam As Dictionary(Of String, Object)

        If P Is Nothing Then
            Return Nothing
        Else
            _diccionarioParam = New Dictionary(Of String, Object)

            If (TypeOf P Is JSObject) Then
                ' ArrayObject derives from JSObject, so it must be tested first or arrays would be
                ' read as plain objects.
                If (TypeOf P Is ArrayObject) Then
                    '-------------------------------------
                    Dim J As ArrayObject = P
                    pAddAsJSArrObject(_diccionarioParam, J)
                    '--------------------------------------
                Else
                    Dim J As JSObject = P
                    pAddAsJSObject(_diccionarioParam, J)
                End If
                Return _diccionarioParam
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Merges the fields of every element that is itself a JScript object into one dictionary and
    ''' skips elements that are not objects. [{a:1},{a:2,b:3}] gives a=2, b=3, because later keys
    ''' overwrite earlier ones.
    ''' </summary>
    Protected Sub pAddAsJSArrObject(ByVal D As IDictionary, ByVal ArrJsO As ArrayObject)
        Dim L As Object() = ArrJsO.GetFields(System.Reflection.BindingFlags.GetField)
        Dim I As Integer

        For I = 0 To L.Length - 1
            Dim Field As JSField
            Dim Obj As Object
            Field = L(I)

            Obj = Field.GetValue(Field)
            If TypeOf Obj Is JSObject Then
                pAddAsJSObject(D, Obj)
            End If
        Next
    End Sub

    Protected Sub pAddAsJSObject(ByVal D As IDictionary, ByVal JsO As JSObject)
        Dim L As Object() = JsO.GetFields(System.Reflection.BindingFlags.GetField)
        Dim I As Integer

        For I = 0 To L.Length - 1
            Dim Field As JSField
            Field = L(I)

            pAddAsJScriptField(D, Field)

        Next

    End Sub

    ''' <summary>
    ''' Names are trimmed and empty ones are ignored. The indexer replaces an existing key instead
    ''' of throwing, so a repeated name keeps its last value.
    ''' </summary>
    Protected Sub pAddAsJScriptField(ByVal D As IDictionary, ByVal F As JSField)
        Dim K As String
        Dim V As Object

        K = F.Name
        If cUtilCadena.IsNull(K) Then
            'No hacer nada
        Else
            K = K.Trim
            V = F.GetValue(F)
            D(K) = V
        End If

    End Sub

    Protected Function pExperimento(ByVal P As Object) As Object
        Return P.field_table.Count
    End Function

    ''' <summary>
    ''' The string Id goes through cUtilCadena.SQL with True, unlike the table and field names; the
    ''' Integer overload appends the number's text as it is.
    ''' </summary>
    Public Function findById(ByVal Table As String, ByVal FieldOrExpression As String, ByVal Id As String) As cCalcBdRowResult
        Dim _consulta As String

        _consulta = "SELECT * FROM " & cUtilCadena.SQL(Table, False, -1) & " WHERE " & cUtilCadena.SQL(FieldOrExpression, False, -1) & " = " & cUtilCadena.SQL(Id, True, -1)
        Return pfindById(_consulta)
    End Function
    Public Function findById(ByVal Table As String, ByVal FieldOrExpression As String, ByVal Id As Integer) As cCalcBdRowResult
        Dim _consulta As String

        _consulta = "SELECT * FROM " & cUtilCadena.SQL(Table, False, -1) & " WHERE " & cUtilCadena.SQL(FieldOrExpression, False, -1) & " = " & Id.ToString
        Return pfindById(_consulta)
    End Function

    ''' <summary>
    ''' Returns only the first row when several match, and Nothing (null in the script) when none
    ''' do. Without ORDER BY, the database decides which row comes first.
    ''' </summary>
    Protected Function pfindById(ByVal Consulta As String) As cCalcBdRowResult
        Dim _rs As cCalcBdResult

        Try
            _rs = pExecuteSql(Consulta, Nothing)

            If (_rs.size > 0) Then
                '' Puede haber varios
                Return _rs.getRow(0)
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Dim Msg As String = ex.Message
            Throw New cCalcBdException(ex, ex.Message)
        Finally
        End Try
    End Function

    Public Function count(ByVal Table As String, ByVal ColumnExpression As String, ByVal WhereCond As String) As Integer
        Return pConsulta2Int("SELECT COUNT(" & cUtilCadena.SQL(ColumnExpression, False, -1) & ") FROM " & cUtilCadena.SQL(Table, False, -1) & " ", WhereCond)
    End Function

    Public Function avg(ByVal Table As String, ByVal ColumnExpression As String, ByVal WhereCond As String) As Double
        Return pConsulta2Int("SELECT AVG(" & cUtilCadena.SQL(ColumnExpression, False, -1) & ") FROM " & cUtilCadena.SQL(Table, False, -1) & " ", WhereCond)
    End Function

    Public Function sum(ByVal Table As String, ByVal ColumnExpression As String, ByVal WhereCond As String) As Double
        Return pConsulta2Int("SELECT SUM(" & cUtilCadena.SQL(ColumnExpression, False, -1) & ") FROM " & cUtilCadena.SQL(Table, False, -1) & " ", WhereCond)
    End Function

    ''' <summary>
    ''' WhereCond is appended after the trailing space of Consulta, with WHERE added unless it is
    ''' already there. A NULL or non-numeric first cell, as from SUM or AVG over no rows, reads as
    ''' 0, and so does an empty result. The number keeps its fraction, for AVG and SUM.
    ''' </summary>
    Public Function pConsulta2Int(ByVal Consulta As String, ByVal WhereCond As String) As Double
        Dim _rs As cCalcBdResult

        Try
            If Not (cUtilCadena.IsNull(WhereCond)) Then Consulta = Consulta & IIf(WhereCond.Trim.ToLower.StartsWith("where"), String.Empty, "WHERE ") & WhereCond
            _rs = pExecuteSql(Consulta, Nothing)

            If (_rs.size > 0) Then
                '' Puede haber varios
                Return _rs.getNum(0, 0, 0)
            Else
                Return 0
            End If

        Catch ex As Exception
            Dim Msg As String = ex.Message
            Throw New cCalcBdException(ex, ex.Message)
        Finally
        End Try
    End Function


    ''' <summary>
    ''' The one- and two-argument forms return the affected count boxed as Object and tag the call
    ''' "$db.executeCommand". This method does not wrap errors, and params is used as given, without
    ''' the JScript object conversion.
    ''' </summary>
    Public Function executeCommand(ByVal strSQL As String) As Object
        Return executeCommand(strSQL, Nothing, CDebugItem.eTipoCodigo.IndefinidoDependeDelContexto, "$db.executeCommand")
    End Function


    Public Function executeCommand(ByVal strSQL As String, ByVal params As IDictionary) As Object
        Return executeCommand(strSQL, params, CDebugItem.eTipoCodigo.IndefinidoDependeDelContexto, "$db.executeCommand")
    End Function

    Public Function executeCommand(ByVal strSQL As String, ByVal params As IDictionary, ByVal Tipo As CDebugItem.eTipoCodigo, ByVal Info As String) As Integer
        ' Same TratamientoSQL step as queries, so commands and queries see their SQL processed the
        ' same way.
        strSQL = pBd.TratamientoSQL(strSQL)
        Return pBd.EjecutarComando(strSQL, pTimeout, False, Tipo, Info, params)
    End Function

    Public Sub executeCommandLog(ByVal strSQL As String, ByVal params As IDictionary, ByVal Tipo As CDebugItem.eTipoCodigo, ByVal Info As String)
        strSQL = pBd.TratamientoSQL(strSQL)
        pBd.EjecutarComandoLOG(strSQL, pTimeout, Tipo, Info, params)
    End Sub

    Public Sub executeCommandLog(ByVal strSQL As String)
        executeCommandLog(strSQL, Nothing, CDebugItem.eTipoCodigo.IndefinidoDependeDelContexto, "$db.executeCommand")
    End Sub


    ''' <summary>
    ''' Devuelve un objeto cCalcBdQuery para que podamos construir consultas y luego ejecutarlas 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function newQuery() As Object
        Return New cCalcBdQuery(pBd)
    End Function

    ''' <summary>
    ''' Devuelve una lista de parámetros para construir consultas
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function newListOfParams() As Object
        ' A plain dictionary fits the IDictionary parameter of executeCommand directly.
        Return New Dictionary(Of String, Object)
    End Function

    Public Function newParam() As Object
        Return New cQueryGen.cParam
    End Function
    Public Function newParam(ByVal name As String, ByVal value As Object) As Object
        Return New cQueryGen.cParam(name, value)
    End Function

End Class
