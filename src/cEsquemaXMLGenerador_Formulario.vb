' Builds and selects the XML schemas of catalog form designs. Shared query helpers list forms from
' the designer table: all forms, those not marked responsive (fixed proportions), or those marked
' responsive. This is decided by a "responsive" row in the companion property table.
' GenerarEsquemaXML_Formularios_ProporcionesAbsolutas walks the fixed-proportion list and asks the
' common area to regenerate each schema. It can also load each stored schema into a generator
' instance, collected by lowercase id. Nested helper classes hold block contents and control-type
' rows with their named properties.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web
Imports System.Web.Script.Serialization

Imports _Comunes
Imports _Comunes.tipos

Public Class cEsquemaXMLGenerador_Formulario
  Inherits cClaseBaseConCCom

  Protected pId As String = String.Empty
  Protected pNombre As String = String.Empty
  Protected pDoc As New XmlDocument
  ''' <summary>
  ''' Root "form" element made by the common-area-only constructor. The constructor that loads an
  ''' XML string leaves it Nothing.
  ''' </summary>
  Protected pNodoFormulario As XmlElement = Nothing
  Protected pSolapas As New Collection
  Protected pBloques As New Collection
  Protected pCampos As New Collection
  Protected pEds As New Collection
  Protected pBloquesYaOrganizados As Boolean = False

  Protected SolapaUnica As XmlElement = Nothing
  Protected SolapaUnicaBloque As XmlElement = Nothing

  Protected Friend Warnings As New Text.StringBuilder

  Public Sub New(ByVal aCom As cComunArea)
    MyBase.New(aCom)
    pNodoFormulario = pDoc.CreateElement("form")
    pDoc.AppendChild(pNodoFormulario)
  End Sub

  Public Sub New(ByVal aCom As cComunArea, ByVal aId As String, ByVal aSTRXML As String)
    MyBase.New(aCom)
    ' Id is lowercased and trimmed so it matches the collection keys used when gathering schemas.
    ' Nombre keeps the text as passed.
    pId = aId.ToLower.Trim
    pNombre = aId
    ' Through the base Doc property this loads into pDoc, replacing nothing since the document is
    ' still empty.
    Doc.LoadXml(aSTRXML)
  End Sub

  Public Overridable ReadOnly Property Doc() As XmlDocument
    Get
      Return pDoc
    End Get
  End Property

  Public Overridable ReadOnly Property Id() As String
    Get
      Return pId
    End Get
  End Property

  Public Overridable ReadOnly Property Nombre() As String
    Get
      Return pNombre
    End Get
  End Property

  Public Overloads Shared Function GenerarEsquemaXML_Formularios_ProporcionesAbsolutas _
    (ByVal acom As cComunArea, ByVal NBFormulario As String, _
     Optional ByVal SoloGenerarXML As Boolean = True) As Collection

    Dim mEsquemas_XML As New Collection
    cUtilCadena.IsNull(NBFormulario)

    'PASO 1.- De todos los formularios, leemos su esquema XML correspondiente si modificar nada
    Dim Qct = acom.BaseDatos.NewQueryGenerator
    Dim PCompCatalogformulariodesigner = New cQueryGen.cParam("F", String.Empty, cQueryGen.eTipoDato.Str)
    Qct.Table = acom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA
    Qct.Columnas.Add(New cQueryGen.cExpCol("ESQUEMAXML"))
    Qct.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOGFORMULARIODESIGNER", cQueryGen.eTipoCond.Like, PCompCatalogformulariodesigner))
    Qct.Parameters.Add(PCompCatalogformulariodesigner)

    Dim XaFormulario As cSelect_ = cEsquemaXMLGenerador_Formulario.TodosLosFormularios_ProporcionesAbsolutas(acom, NBFormulario)
    ' Forms arrive ordered by name, and each one has its schema regenerated whether or not schemas
    ' are returned.
    Do Until XaFormulario.EOF
      Dim mXCatalogformulariodesigner = XaFormulario.Campo("CATALOGFORMULARIODESIGNER").ToString.ToLower.Trim

      Call acom.GenerarEsquemaXMLV1(mXCatalogformulariodesigner)

      ' With the default SoloGenerarXML = True nothing is read back and the returned collection is
      ' empty. Otherwise each form name is loaded once, and a repeated name is skipped by the
      ' Contains check.
      If Not SoloGenerarXML And Not mEsquemas_XML.Contains(mXCatalogformulariodesigner) Then
        PCompCatalogformulariodesigner.Value = mXCatalogformulariodesigner
        Dim mSelEsq As cSelect_ = Qct.Build_And_Execute_Select()
        ' Takes the ESQUEMAXML text from the current row of the designer table for this form.
        Dim mEsqSec As String = mSelEsq.Campo(0).ToString
        mSelEsq.Close()
        Dim mEsq As New cEsquemaXMLGenerador_Formulario(acom, mXCatalogformulariodesigner, mEsqSec)
        ' Keyed by the lowercased, trimmed id, which is the same value tested by Contains above.
        mEsquemas_XML.Add(mEsq, mEsq.Id)
      End If
      XaFormulario.MoveNext()
    Loop
    XaFormulario.Close()

    Return mEsquemas_XML
  End Function


  Public Overloads Shared Function TodosLosFormularios(ByVal aCom As cComunArea, ByVal NBFormulario As String) As cSelect_
    Dim mQCT As cQueryGen = aCom.BaseDatos.NewQueryGenerator
    mQCT.Table = aCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA

    ' An empty or null name leaves the select unfiltered, returning every form. Otherwise it
    ' matches the lowercased, trimmed name as an SQL literal.
    If Not cUtilCadena.IsNull(NBFormulario) Then
      mQCT.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CATALOGFORMULARIODESIGNER=" & cUtilCadena.SQL(NBFormulario.ToLower.Trim, True)))
    End If
    mQCT.OrderBy.Add(New cQueryGen.cExpCol("CATALOGFORMULARIODESIGNER"))
    mQCT.DbgTipo = CDebugItem.eTipoCodigo.Seleccion_Registros
    mQCT.DbgInfo = "cEsquemaXMLGenerador_Formulario_XML3|TodosLosFormularios(" & NBFormulario & ")"
    Return mQCT.Build_And_Execute_Select
  End Function

  Public Overloads Shared Function TodosLosFormularios_ProporcionesAbsolutas(ByVal aCom As cComunArea, ByVal NBFormulario As String) As cSelect_
    Dim mQCT As cQueryGen = aCom.BaseDatos.NewQueryGenerator
    mQCT.Table = aCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA
    mQCT.Columnas.Add(New cQueryGen.cExp("F.*"))
    mQCT.AliasAs = "F"

    ' The left join keeps forms that have no "responsive" property row, giving PA.VALOR as NULL
    ' for them.
    Dim mJOIN As New cQueryGen.cJoin("PA", aCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA_PA, cQueryGen.eTipoJoin.Left_Join)
    mJOIN.OnCondition.Booleancond = cQueryGen.eBooleanCond.And
    mJOIN.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("F.CATALOGFORMULARIODESIGNER=PA.CATALOGFORMULARIODESIGNER"))
    mJOIN.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("PA.PROPIEDAD='responsive'"))
    mQCT.Joins.Add(mJOIN)

    ' Keeps forms explicitly marked 0 or lacking the property. For example, a form with VALOR '1'
    ' is dropped, while a form with no PA row is kept.
    Dim mBE As New cQueryGen.cBooleanExp
    mBE.Booleancond = cQueryGen.eBooleanCond.OR_
    mBE.Condiciones.Add(cQueryGen._Str2SimpleCond("PA.VALOR = '0'"))
    mBE.Condiciones.Add(cQueryGen._Str2SimpleCond("PA.VALOR IS NULL"))

    If cUtilCadena.IsNull(NBFormulario) Then
      ' With no name filter, the OR group becomes the whole WHERE clause.
      mQCT.WhereCondition = mBE
    Else
      mQCT.WhereCondition.Booleancond = cQueryGen.eBooleanCond.And
      ' With a name, the OR group is ANDed with a LIKE on the lowercased, trimmed name passed as a
      ' parameter.
      mQCT.WhereCondition.Condiciones.Add(mBE)
      mQCT.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("CATALOGFORMULARIODESIGNER", , "F"), cQueryGen.eTipoCond.Like, mQCT.AddParam(New cQueryGen.cParam("FORM", NBFormulario.ToLower.Trim, cQueryGen.eTipoDato.Str))))
    End If

    mQCT.OrderBy.Add(New cQueryGen.cExpCol("CATALOGFORMULARIODESIGNER", , "F"))
    mQCT.DbgTipo = CDebugItem.eTipoCodigo.Seleccion_Registros
    mQCT.DbgInfo = "cEsquemaXMLGenerador_Formulario_XML3|TodosLosFormularios_ProporcionesAbsolutas(" & NBFormulario & ")"
    Return mQCT.Build_And_Execute_Select
  End Function


  Public Overloads Shared Function TodosLosFormularios_Responsive(ByVal aCom As cComunArea, ByVal NBFormulario As String) As cSelect_
    Dim mQCT As cQueryGen = aCom.BaseDatos.NewQueryGenerator
    mQCT.Table = aCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA
    mQCT.Columnas.Add(New cQueryGen.cExp("F.*"))
    mQCT.AliasAs = "F"

    ' The inner join plus VALOR = '1' keeps only forms explicitly marked responsive. Forms without
    ' the property row are excluded, the reverse of the fixed-proportion query.
    Dim mJOIN As New cQueryGen.cJoin("PA", aCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA_PA, cQueryGen.eTipoJoin.Inner_Join)
    mJOIN.OnCondition.Booleancond = cQueryGen.eBooleanCond.And
    mJOIN.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("F.CATALOGFORMULARIODESIGNER=PA.CATALOGFORMULARIODESIGNER"))
    mJOIN.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("PA.PROPIEDAD='responsive'"))
    mQCT.Joins.Add(mJOIN)
    mQCT.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("PA.VALOR = '1'"))

    If Not cUtilCadena.IsNull(NBFormulario) Then mQCT.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("CATALOGFORMULARIODESIGNER", , "F"), cQueryGen.eTipoCond.Like, mQCT.AddParam(New cQueryGen.cParam("FORM", NBFormulario.ToLower.Trim, cQueryGen.eTipoDato.Str))))
    mQCT.OrderBy.Add(New cQueryGen.cExpCol("CATALOGFORMULARIODESIGNER", , "F"))
    mQCT.DbgTipo = CDebugItem.eTipoCodigo.Seleccion_Registros
    mQCT.DbgInfo = "cEsquemaXMLGenerador_Formulario|TodosLosFormularios_ProporcionesAbsolutas(" & NBFormulario & ")"
    Return mQCT.Build_And_Execute_Select
  End Function


#Region "Clases"

  ''' <summary>
  ''' Pairs an XML element with a collection of its contents.
  ''' </summary>
  Public Class cDPLAN_AuxBloque
    Public Contenido As New Collection
    Public Nodo As xmlElement
  End Class

  ''' <summary>
  ''' Holds one control-type row and its named extra properties.
  ''' </summary>
  Public Class cDPLAN_AuxTipo

    Public Class cInfoTipoPA
      Public nombre As String = String.Empty
      Public Valor As String = String.Empty
      Public Sql As String = String.Empty
    End Class

    Public id As String
    Public nombre As String
    Public padre As String
    Public catalogtipocontrol As String
    Public tiposql As String
    Public tipopgs As String

    Public vinculada As Integer
    Public nbtabla As String
    Public nbcampoid As String
    Public nbcampotitulo As String
    Public sqlinit As String
    Public sqlinithijo As String
    Public sqlleerregistro As String
    Public tiposcondicion As String
    Public formulasqlcamposvista As String
    Public sistema As Integer
    Public valoresfijos As Integer
    Public campoid As String
    Public campotitulo As String

    Public PAs As New Collection

    Public Overridable Function LoadXRow(ByRef Sel As cSelect_) As Boolean

      ' id is read with Campo, so the column must exist. Every other column falls back to a
      ' default when absent.
      id = Sel.Campo("id").ToString
      nombre = Sel.CampoSiExiste("nombre", String.Empty).ToString
      padre = Sel.CampoSiExiste("padre", String.Empty).ToString

      catalogtipocontrol = Sel.CampoSiExiste("catalogtipocontrol", String.Empty).ToString
      tiposql = Sel.CampoSiExiste("tiposql", String.Empty).ToString
      tipopgs = Sel.CampoSiExiste("tipopgs", String.Empty).ToString

      vinculada = Sel.CampoNumSiExiste("vinculada", 0)
      ' Table and field names are stored in upper case.
      nbtabla = Sel.CampoSiExiste("nbtabla", String.Empty).ToString.ToUpper
      nbcampoid = Sel.CampoSiExiste("nbcampoid", String.Empty).ToString.ToUpper
      nbcampotitulo = Sel.CampoSiExiste("nbcampotitulo", String.Empty).ToString.ToUpper
      sqlinit = Sel.CampoSiExiste("sqlinit", String.Empty).ToString
      sqlinithijo = Sel.CampoSiExiste("sqlinithijo", String.Empty).ToString
      sqlleerregistro = Sel.CampoSiExiste("sqlleerregistro", String.Empty).ToString
      tiposcondicion = Sel.CampoSiExiste("tiposcondicion", String.Empty).ToString
      formulasqlcamposvista = Sel.CampoNumSiExiste("formulasqlcamposvista", String.Empty)
      sistema = Sel.CampoNumSiExiste("sistema", Nothing)
      valoresfijos = Sel.CampoNumSiExiste("valoresfijos", 0)

      campoid = Sel.CampoSiExiste("campoid", String.Empty).ToString
      campotitulo = Sel.CampoSiExiste("campotitulo", String.Empty).ToString

      ' Always returns True once the row is read.
      Return True
    End Function

    Public Sub Load_PAXRow(ByVal IdTipo As String, ByRef Sel As cSelect_)
      Dim mInfoTipoPA As New cInfoTipoPA
      ' The property name is lowercased and trimmed before being used as the collection key.
      mInfoTipoPA.nombre = Sel.CampoSiExiste("propiedad", Nothing).ToString.ToLower.Trim
      mInfoTipoPA.Valor = Sel.CampoSiExiste("valor", Nothing).ToString
      mInfoTipoPA.Sql = Sel.CampoSiExiste("sql", Nothing).ToString
      ' The first row for a property name wins, and later rows with the same name are ignored.
      If Not PAs.Contains(mInfoTipoPA.nombre) Then
        PAs.Add(mInfoTipoPA, mInfoTipoPA.nombre)
      End If
    End Sub
  End Class
#End Region

End Class
