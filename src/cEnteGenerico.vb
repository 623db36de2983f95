''' <summary>
''' Loads one row of any table by its id column and keeps every column value in a collection keyed
''' by lowercase column name. LoadXId must run before the GetValue functions. Those read only that
''' collection and return the value as object, string, boolean or number, each with its own result
''' for a missing field.
''' </summary>
Public Class cEnteGenerico
  Inherits cClaseBaseConBd
  Public Tabla As String = ""
  Public IdColumn As String = ""
  Public pId As String = ""
  Public ElIDEsAlfanumerico As Boolean = False
  Protected pValues As New Microsoft.VisualBasic.Collection

  Public Sub New(ByVal aBD As _Comunes.cbasedatos, ByVal aTabla As String, ByVal aIdColumn As String, Optional ByVal IdAlfanumerico As Boolean = False)
    MyBase.new(aBD)
    Tabla = aTabla
    IdColumn = aIdColumn
    ElIDEsAlfanumerico = IdAlfanumerico
  End Sub 'New
  '------------------------------------------------------------------------
  Public Overridable Function LoadXId(ByVal aId As String) As Boolean
    Try
      ' pId and pValues are reset before the query, so a failed load leaves no values from an
      ' earlier row.
      pId = aId
      pValues = New Microsoft.VisualBasic.Collection
      Dim Qry As _Comunes.cQueryGen = BaseDatos.NewQueryGenerator
      Qry.Table = Tabla
      'Agregamos el id con el parámetro
      If ElIDEsAlfanumerico Then
        Qry.parameters.add(new _Comunes.cQueryGen.cparam("PID", aId, _Comunes.cQueryGen.eTipodato.alfanumerico))
      Else
        Qry.parameters.add(new _Comunes.cQueryGen.cparam("PID", cint(aId), _Comunes.cQueryGen.etipodato.Entero))
      End If

      Qry.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(IdColumn, _Comunes.cQueryGen.eTipoCond.ceExpresion, New _Comunes.cQueryGen.cExpParameter(Qry.BuscaParam("PID"))))


      Qry.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.CodigoDeNegocio
      Qry.DbgInfo = DbgInfo("LoadXId", aId)
      Dim Sel_ As _Comunes.cSelect_ = Qry.Build_And_Execute_Select
      ' Only the first row returned is used.
      If Sel_.EOF Then Return False

      'metemos valores de los campos 
      For Each col As System.Data.DataColumn In Sel_.DataTable.Columns
        Dim colName As String = col.ColumnName.ToLower.Trim
        ' If two column names differ only in case, the first keeps its value.
        If Not pValues.Contains(colName) Then
          pValues.Add(Sel_.Campo(colname), colname)
        End If
      Next col
      Return True
    Catch ex As Exception
      TrataError("cEntidadModificable", "LoadXId:" & aId)
      Return False
    End Try
  End Function ' LOAD X ID
  '-------------------------------------------------------------------------
  ' Carga el valor de un campo concreto
  Public Overridable Function GetValueObj(ByVal Campo As String) As Object
    Try
      Campo = Campo.Trim.ToLower
      If Not pValues.Contains(Campo) Then Return Nothing
      Return pValues.Item(Campo)
    Catch ex As Exception
      TrataError(ex, "GetValue(" & Campo & ")")
      Return Nothing
    End Try
  End Function
  '-------------------------------------------------------------------------
  Public Overridable Function GetValueStr(ByVal Campo As String) As String
    Try
      Campo = Campo.Trim.ToLower
      If Not pValues.Contains(Campo) Then Return String.Empty
      If pValues.Item(Campo) Is Nothing Then Return String.Empty
      Dim value_ As String = pValues.Item(Campo).Tostring
      If value_ Is Nothing Then Return String.Empty
      Return value_
    Catch ex As Exception
      TrataError(ex, "GetValue(" & Campo & ")")
      Return String.Empty
    End Try
  End Function
  '-------------------------------------------------------------------------
  Public Overridable Function GetValueBool(ByVal Campo As String) As Boolean
    Try
      Campo = Campo.Trim.ToLower
      ' A missing field returns Nothing, which as a Boolean is False.
      If Not pValues.Contains(Campo) Then Return Nothing
      Dim value_ As Object = pValues.Item(Campo)
      If value_ Is Nothing Then Return False
      ' Only empty text, "0" or "false" counts as false. Any other text counts as true.
      If value_.tostring.trim = String.Empty Or value_.tostring.trim = "0" Or String.Compare(value_.tostring.trim, "false", True) = 0 Then Return False
      Return True
    Catch ex As Exception
      TrataError(ex, "GetValue(" & Campo & ")")
      Return False
    End Try
  End Function 'Load De Un Valor Sin Conversiones Borde, asume que el valor es Valido.
  '------------------------------------------------------------------------------  
  ' Carga el valor numérico de un campo concreto, si es dbnull devuelve siDBNull
  Public Overridable Function GetValueNum(ByVal Campo As String, ByVal SiDBNull As Object) As Object
    Try
      Campo = Campo.Trim.ToLower
      ' Results are of mixed types: a missing field or non-numeric value gives False, DBNull gives
      ' SiDBNull and an error gives an empty string, so callers must check the type.
      If Not pValues.Contains(Campo) Then Return False
      Dim value_ As Object = pValues.Item(Campo)
      If value_ Is DBNull.Value Then Return SiDBNull
      If IsNumeric(value_) Then Return value_
      Return False
    Catch ex As Exception
      TrataError(ex, "GetValue(" & Campo & ")")
      Return String.Empty
    End Try
  End Function

End Class
