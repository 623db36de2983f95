''' <summary>
''' Stores and reloads a web link as a row of the ENLACEWEB table holding an id, a parameter text
''' and, when that column exists, a token. LoadXId reads a row by numeric id. Save inserts a row
''' only for an object that has no id yet, storing whatever GenerarParametro returns.
''' cEnlacePlan_URLParams builds that parameter as an IdAgenda/IdContrato query string and, after
''' loading, splits the stored text into lowercase keys read through Querystring.
''' </summary>
<Serializable()> Public Class cEnlacePlan
  Inherits cClaseBaseConBd
  '+++++++++++++++++++++++++  VARIABLES PROTEGIDAS  +++++++++++++++++++++++++++
  Protected pId As String = String.Empty
  Protected pParametro As String = String.Empty
  Protected pTk As String = String.Empty
  '+++++++++++++++++++++++++++  PROPIEDADES  ++++++++++++++++++++++++++++++++++
  Public ReadOnly Property Parametro As String
    Get
      Parametro = pParametro
    End Get
  End Property
  Public ReadOnly Property Id As String
    Get
      id = pId
    End Get
  End Property
  Public ReadOnly Property Tk As String
    Get
      Tk = pTk
    End Get
  End Property
  '+++++++++++++++++++++++++++++  METODOS  +++++++++++++++++++++++++++++++++++++
  Public Sub New(ByVal BD As _Comunes.cbasedatos)
    MyBase.new(BD)
  End Sub 'New
  '--------------------------------------------------------------------------
  Public Overridable Function LoadXId(ByVal aId As String) As Boolean
    Try
      ' Non-numeric ids fail without a query. A numeric one is sent as an integer, so " 07" looks
      ' up 7, while pId keeps the text as given.
      If Not IsNumeric(aId) Then Return False
      Dim Sel_ As _Comunes.cSelect_ = BaseDatos.Select_AllColumnsXId("ENLACEWEB", -1, "ID", CStr(CInt(aId)), _Comunes.cQueryGen.eTipoDato.Entero, -1, _Comunes.CDebugItem.eTipoCodigo.CodigoDeNegocio, DbgInfo("LoadXId", aId))
      If Sel_.EOF Then Return False
      pId = aId
      pParametro = Sel_.Campo("parametro").ToString.Trim
      ' The token is read through CampoSiExiste with an empty default, and Save never writes it.
      pTk = Sel_.CampoSiExiste("token", String.Empty).ToString.Trim
      Return True
    Catch ex As Exception
      TrataError(ex, "LoadXId")
      Return False
    End Try
  End Function
  '--------------------------------------------------------------------------
  ' OJO NO GUARDA UN NUEVO ENLACE SI YA EXISTE SU ID
  Public Overridable Function Save() As Boolean
    ' Any object with an id, whether loaded or saved, returns True without writing, so a changed
    ' parameter is never stored again.
    If Not _Comunes.cUtilCadena.IsNull(pId) Then Return True
    Try
      Dim Qry_ As _Comunes.cQueryGen = BaseDatos.NewQueryGenerator
      Dim PARAM As String = GenerarParametro()
      Qry_.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.eInsert
      Qry_.Table = "ENLACEWEB"
      Qry_.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PPARAM", PARAM, _Comunes.cQueryGen.eTipoDato.Alfanumerico, "PARAMETRO"))
      Qry_.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.CodigoDeNegocio
      Qry_.DbgInfo = DbgInfo("Save", PARAM)
      ' The new row's ID becomes pId, so a second Save call does nothing.
      pId = Qry_.Build_And_Execute_Insert_And_GetId("ID")
      Return True
    Catch ex As Exception
      TrataError(ex, "Save")
      Return False
    End Try
  End Function
  '--------------------------------------------------------------------------
  '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
  Public Overridable Function GenerarParametro() As String
    ' The base version stores the current parameter text, which is empty for a fresh object.
    GenerarParametro = Me.Parametro
  End Function
End Class
'==============================================================================
'==============================================================================
<Serializable()> Public Class cEnlacePlan_URLParams
  Inherits cenlaceplan
  Public IdContrato As String = String.Empty
  Public IdAgenda As String = String.Empty
  ''' <summary>
  ''' Parsed query-string values keyed by lowercase, trimmed names.
  ''' </summary>
  Protected pValues As New Microsoft.VisualBasic.Collection

  Public Sub New(ByVal BD As _Comunes.cbasedatos)
    MyBase.new(BD)
  End Sub 'New
  Public Overrides Function LoadXId(ByVal aId As String) As Boolean
    ' Cleared first so that a failed load leaves no values from an earlier one.
    pValues.Clear()
    If Not MyBase.LoadXId(aId) Then Return False
    ' Returns False when the stored parameter is empty, even though the row was found.
    Return AnalizaParametro()
  End Function ' LOAD X ID
  '--------------------------------------------------------------------------
  Protected Function AnalizaParametro() As Boolean
    If pParametro = "" Then Return False
    ' Removing the leading question mark also changes pParametro, so Parametro returns the text
    ' without it after loading.
    If pParametro.Substring(0, 1) = "?" Then pParametro = pParametro.Substring(1, pParametro.Length - 1)
    Dim Lista_() As String = pParametro.Split("&".ToCharArray)
    For Each Param_ As String In Lista_
      Dim index__ As Integer = Param_.IndexOf("=")
      ' Segments without '=' or starting with it are skipped. The value is everything after the
      ' first '=', trimmed and not URL-decoded; example: "?IdAgenda=5&IdContrato=a%20b&x" gives
      ' idagenda 5 and idcontrato a%20b.
      If index__ > 0 Then
        Dim clave As Object = Param_.Substring(0, index__).ToLower.Trim
        Dim value As Object = Param_.Substring(index__ + 1).Trim
        ' For a repeated name the first value wins.
        If Not pValues.Contains(clave) Then pValues.Add(value, clave)
      End If
    Next Param_
    Return True
  End Function 'UCtualiza parámetro de entrada
  '--------------------------------------------------------------------------
  Public Function Querystring(ByVal Clave As String) As String
    ' A name that is not present gives Nothing, not an empty string. LoadXId does not fill
    ' IdAgenda or IdContrato, so loaded values are read here as idagenda and idcontrato.
    If (pValues.Contains(Clave.ToLower.Trim)) Then
      Return pValues.Item(Clave.ToLower.Trim)
    Else
      Return Nothing
    End If
  End Function
  '--------------------------------------------------------------------------
  '--------------------------------------------------------------------------
  Public Overrides Function GenerarParametro() As String
    ' Both values pass through Str2URLEncode, and AnalizaParametro does not decode them when the
    ' stored text is read back.
    GenerarParametro = "?IdAgenda=" & _Comunes.cUtilCadena.Str2URLEncode(IdAgenda) & "&IdContrato=" & _Comunes.cUtilCadena.Str2URLEncode(IdContrato)
  End Function
  '--------------------------------------------------------------------------
End Class
