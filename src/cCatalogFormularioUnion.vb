' Describes a union between a principal form and an annex table, loaded by id or from a row of
' CATALOGFORMULARIODESIGNERUNIONES. The secondary annex designer value read from that row then
' drives a lazy query on CATALOGFORMULARIODESIGNERTABLAANEXA for the union table name and its id
' column. The three name properties run that query while pNBCampoIDUnion is Nothing, so LoadXId or
' LoadXRow must come first, or the query runs with an empty parameter.
Imports System.Web
Imports _Comunes

<Serializable> _
Public Class cCatalogFormularioUnion
  Inherits cClaseBaseConCCom

  ''' <summary>
  ''' Set only by LoadXRow, as the text of the ID column.
  ''' </summary>
  Protected pId As String

  Public CatalogFormularioDesignerTablaAnexaPrincipal As String
  Public CatalogFormularioDesignerTablaAnexaSecundario As String

  Public PermitirEscritura As Boolean

  ''' <summary>
  ''' Nothing marks the union lookup as not done. Both fields are filled together, and only when the
  ''' lookup finds a row.
  ''' </summary>
  Public pNBCampoIDUnion As String
  Public pNBTablaUnion As String

  Public pFormularioPrincipal As cCatalogFormulario

  ''' <summary>
  ''' Takes MiCom from the principal form and keeps a reference to that form.
  ''' </summary>
  Public Sub New(ByVal aFormulario As cCatalogFormulario)
    MyBase.New(aFormulario.MiCom)
    pFormularioPrincipal = aFormulario
  End Sub

  ReadOnly Property Id() As String
    Get
      Id = pId
    End Get
  End Property

  ReadOnly Property MiFormularioPrincipal As cCatalogFormulario
    Get
      MiFormularioPrincipal = pFormularioPrincipal
    End Get
  End Property

  ''' <summary>
  ''' Carga desde la base de datos la Plantilla
  ''' </summary>
  ''' <param name="aId"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function LoadXId(ByVal aId As String) As Boolean
    Try

      LoadXId = False
      ' CInt(aId) raises on non-numeric input, which the Catch turns into False. True comes only
      ' from a found row that LoadXRow accepts.
      Dim sel As cSelect_ = BaseDatos.Select_AllColumnsXId(MiCom.DataModel.CATALOGFORMULARIODESIGNERUNIONES, -1, "ID", CInt(aId), cQueryGen.eTipoDato.Int, -1, cDebugItem.eTipoCodigo.sinCodificar, DbgInfo("LoadXId", aId))
      If Not (sel.EOF) Then
        LoadXId = LoadXRow(sel)
      End If
      sel.Close()
      Return LoadXId

    Catch ex As Exception
      TrataError(ex, "LoadXId (" & aId & ")")
      Return False
    End Try
  End Function

  Public Function LoadXRow(ByVal sel As cSelect_) As Boolean
    Try
      ' Reads the current row without advancing it; an exhausted reader gives False.
      If sel.EOF Then Return False

      pId = sel.Campo("ID").ToString

      CatalogFormularioDesignerTablaAnexaPrincipal = sel.Campo("CatalogFormularioDesignerTablaAnexaPrincipal").ToString
      CatalogFormularioDesignerTablaAnexaSecundario = sel.Campo("CatalogFormularioDesignerTablaAnexaSecundario").ToString
      PermitirEscritura = sel.CampoBool("PermitirEscritura")


      Return True
    Catch ex As Exception
      TrataError(ex, "LoadXRow")
      Return False
    End Try
  End Function

  Public ReadOnly Property NBCampoIDUnion() As String
    Get
      If pNBCampoIDUnion Is Nothing Then
        pGetDatosUnion()
      End If
      Return pNBCampoIDUnion
    End Get
  End Property

  ''' <summary>
  ''' Builds "_" + table + "__" + field; for example table Pedidos and field IdPedido give
  ''' "_Pedidos__IdPedido". If the lookup found nothing, both parts are Nothing, which string
  ''' concatenation treats as empty, giving "___".
  ''' </summary>
  Public ReadOnly Property NBCampoIDUnionEnTablaPrincipal() As String
    Get
      If pNBCampoIDUnion Is Nothing Then
        pGetDatosUnion()
      End If
      Return "_" + NBTablaUnion + "__" + NBCampoIDUnion
    End Get
  End Property

  Public ReadOnly Property NBTablaUnion() As String
    Get
      ' Checks pNBCampoIDUnion, not pNBTablaUnion, because both are set by the same lookup.
      If pNBCampoIDUnion Is Nothing Then
        pGetDatosUnion()
      End If
      Return pNBTablaUnion
    End Get
  End Property

  Protected Sub pGetDatosUnion()
    Try
      Dim myQG As cQueryGen = NewQueryGen
      myQG.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA
      ' ISNULL prefers NBTABLAORIGINAL and falls back to TABLAANEXA, returned under the TABLAANEXA
      ' alias; for example, a null original name with TABLAANEXA "X" yields "X".
      Dim mycol As New cQueryGen.cExpFuncion("ISNULL", New Object() {New cQueryGen.cExpCol("NBTABLAORIGINAL"), New cQueryGen.cExpCol("TABLAANEXA")})
      mycol.AliasAs = "TABLAANEXA"
      myQG.Columnas.Add(mycol)
      myQG.Columnas.Add(New cQueryGen.cExpCol("NBCAMPOID"))

      ' The secondary annex designer value is passed as an nvarchar parameter and matched against
      ' the CATALOGFORMULARIODESIGNER column.
      Dim myParam As New cQueryGen.cParam("P", CatalogFormularioDesignerTablaAnexaSecundario, cQueryGen.eTipoDato.Nvarchar)
      myQG.Parameters.Add(myParam)
      myQG.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOGFORMULARIODESIGNER", cQueryGen.eTipoCond.Igual, myParam))
      myQG.DbgInfo = DbgInfo("pGetDatosUnion", CatalogFormularioDesignerTablaAnexaSecundario)

      Dim sel As cSelect_ = myQG.Build_And_Execute_Select



      ' Only the first row is used. With no row the fields stay Nothing, so the next property read
      ' queries again.
      If Not sel.EOF Then
        pNBTablaUnion = sel.Campo("Tablaanexa").ToString
        pNBCampoIDUnion = sel.Campo("NbCampoId").ToString
      End If
      sel.Close()

    Catch ex As Exception
      ' Errors are reported and the cached names are left as they were.
      TrataError(ex, "pGetTablaUnion")
    End Try
  End Sub

End Class
