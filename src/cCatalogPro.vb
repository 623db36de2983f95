' Loads named scripts from the CATALOGPRO table into Nombre, script and tipo, and can turn the
' loaded entry into XML. It can load one row by name, one row by type and name, or all rows of one
' type joined into a single script with each part labelled by its name. The constructors that take
' a type or a name load at once, so the fields are filled when construction returns.
Imports _Comunes
Imports _Comunes.cUtilCadena
Public Class cCatalogPro
  Inherits cClaseBaseConCCom

#Region "Ctor"
  Sub New(ByVal aCom As cComunArea)
    MyBase.New(aCom)
  End Sub

  ''' <summary>
  ''' The enum value is stored in the Integer tipo, so Javascript is 0, SQL is 1 and CSS is 2.
  ''' </summary>
  Public Sub New(acom As cComunArea, ByVal Tipo As eTipoScript)
    Me.New(acom)
    Me.tipo = Tipo
    LoadXTipo()
  End Sub

  Public Sub New(ByVal aCom As cComunArea, ByVal aNombre As String)
    Me.New(aCom)
    Me.Nombre = aNombre
    LoadXNombre()
  End Sub
#End Region


  Public Nombre As String = String.Empty
  Public script As String = String.Empty
  Public tipo As Integer = 0
  ''' <summary>
  ''' Matches tipo exactly and compares the nombre column, through cExpColToLower, against Nombre as
  ''' given. Any error leaves script empty and returns False.
  ''' </summary>
  Public Function LoadOne() As Boolean
    Try

      script = String.Empty
      Dim Q As cQueryGen = BaseDatos.NewQueryGenerator
      Dim pTipo As New cQueryGen.cParam("pTipo", Me.tipo, cQueryGen.eTipoDato.Num)
      Dim pNombre As New cQueryGen.cParam("pNombre", Me.Nombre, cQueryGen.eTipoDato.Str)

      Q.TipoOperacion = cQueryGen.eTipoOperacion.select
      Q.Table = "CATALOGPRO"

      Q.Columnas.Add(New cQueryGen.cExpCol("value"))
      Q.Columnas.Add(New cQueryGen.cExpCol("nombre"))
      Q.Columnas.Add(New cQueryGen.cExpCol("tipo"))

      Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("tipo"), cQueryGen.eTipoCond.Igual, Q.AddParam(pTipo)))
      Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("nombre"), cQueryGen.eTipoCond.Igual, Q.AddParam(pNombre)))

      Dim s As cSelect_ = Q.Build_And_Execute_Select
      ' LoadXRow reads only the current row, so if several rows match, only the first is used.
      Dim r As Boolean = LoadXRow(s)
      s.Close()
      Return r
    Catch ex As Exception
      script = String.Empty
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Carga los catalogos de un tipo fundiendo estos en uno solo
  ''' </summary>
  Public Function LoadXTipo() As Boolean
    Try
      script = String.Empty
      Dim Q As cQueryGen = BaseDatos.NewQueryGenerator
      Dim pTipo As New cQueryGen.cParam("pTipo", Me.tipo, cQueryGen.eTipoDato.Num)

      Q.TipoOperacion = cQueryGen.eTipoOperacion.select
      Q.Table = "CATALOGPRO"

      Q.Columnas.Add(New cQueryGen.cExpCol("value"))
      Q.Columnas.Add(New cQueryGen.cExpCol("nombre"))

      Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("tipo"), cQueryGen.eTipoCond.Igual, Q.AddParam(pTipo)))

      Dim s As cSelect_ = Q.Build_And_Execute_Select
      While Not s.EOF
        script &= "/*" & s.CampoSiExiste("nombre", String.Empty).ToString & "*/" & vbNewLine & s.CampoSiExiste("value", String.Empty) & vbNewLine
        s.MoveNext()
      End While
      s.Close()
      Return True
    Catch ex As Exception
      script = String.Empty
      Return False
    End Try
  End Function

  Public Function LoadXNombre() As Boolean
    Try
      script = String.Empty
      ' Exceptions go to TrataError, and the function then returns its default value, False. The
      ' inner Finally closes the select even when LoadXRow throws.
      Dim s As cSelect_ = BaseDatos.Select_AllColumnsXId("CATALOGPRO", -1, "NOMBRE", Nombre, cQueryGen.eTipoDato.Str, -1, CDebugItem.eTipoCodigo.cCatalogPro, DbgInfo("LoadXNombre", Nombre))
      Try
        Return LoadXRow(s)
      Finally
        s.Close()
      End Try
    Catch ex As Exception
      TrataError(ex, "LoadXNombre", "", False)
    End Try
  End Function

  Public Function LoadXRow(ByVal aSel As cSelect_) As Boolean
    ' On EOF the fields keep their earlier values and False is returned.
    If (aSel.EOF) Then Return False
    Nombre = aSel.Campo("nombre").ToString
    script = aSel.Campo("value").ToString
    tipo = aSel.CampoNum("tipo", 0)
    Return True
  End Function

  Public Function CatalogPro2XML() As System.Xml.XmlDocument
    Try
      Dim xmlDoc As New System.Xml.XmlDocument
      Dim n_Catalogpro As System.Xml.XmlElement = xmlDoc.CreateElement("catalogpro")
      n_Catalogpro.SetAttribute("nombre", Nombre)
      n_Catalogpro.SetAttribute("tipo", tipo)
      ' InnerText escapes markup characters, so script text containing < or & is stored as text,
      ' not as XML.
      n_Catalogpro.InnerText = script
      xmlDoc.AppendChild(n_Catalogpro)
      Return xmlDoc
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  Public Enum eTipoScript
    Javascript
    SQL
    CSS
  End Enum

End Class
