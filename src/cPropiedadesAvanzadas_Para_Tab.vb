' Defines the advanced properties of a form tab (cCatalogFormularioBloque): the list offered in
' the designer, and how each property is checked and stored.
' Todas_Las_Propiedades_Posibles_XDefecto adapts the list to the data model, adding the CSS class
' only where the tab table has that column. Exists queries the tab _PA table by integer tab id and
' property name. Insert, Update and Delete reject other targets and let the property write itself.
Imports _Comunes
Imports _UtilDll

<Serializable()> _
Public Class cPropiedadesAvanzadas_Para_Tab
    Inherits cPropiedadesAvanzadas

    Public Const MIN_HEIGHT As String = "min_height" ' Alto mínimo en Px
    Public Const CONT_CAMPOFORM As String = "cont_campoform"
    Public Const CFDBQT_ID As String = "CFDBQT_ID"
    Public Const CFDBQT_TITULO As String = "CFDBQT_TITULO"
    Public Const CFDBQT_CSSCLASS As String = "CFDBQT_CSSCLASS"
    ''' <summary>
    ''' The constant name lacks the T, but the stored key text is CFDBQT_ORDEN.
    ''' </summary>
    Public Const CFDBQ_ORDEN As String = "CFDBQT_ORDEN"
    Public Const CFDBQ_NCOL As String = "CFDBQT_NCOL"
    Public Const CFDBQT_CALC_LOAD As String = "CFDBQT_CALC_LOAD"
    ''' <summary>
    ''' Help text for the OnLoad script, listing in order the columns it selects. The &amp;ntilde;
    ''' entity means the text is rendered as HTML.
    ''' </summary>
    Public Const HELP_CALC_LOAD As String = "SELECT 'Titulo' , [Escritura = 1/0] , [Con Foco = 1/0] , [Visible = 1/0] ,  [Pesta&ntilde;a Estática = 1/0]"


    Public Sub New(ByRef aXMLItemnode As Xml.XmlNode)
        MyBase.New(aXMLItemnode)
    End Sub


    Public Sub New()
        MyBase.New
    End Sub
    ''' <summary>
    ''' Builds a new list on every call; unlike the form class, it reads aCom to check the data
    ''' model.
    ''' </summary>
    Public Overrides Function Todas_Las_Propiedades_Posibles_XDefecto(aCom As cComunArea) As cListaDePropiedades
        Dim mLista As New cListaDePropiedades
        mLista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDBQT_ID, Nothing, cPropiedad.eTipoValor.NumeroEntero, False, "¬Id", "¬Identificador del elemento", Nothing, False))
        mLista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDBQT_TITULO, Nothing, cPropiedad.eTipoValor.Texto, True, "¬Título", "¬Titulo para usar como nombre de la solapa", Nothing, True))

        ' CFDBQT_CSSCLASS is offered only when CATALOGFORMULARIOTAB has a CSSCLASS column, so
        ' databases without that column never show the property.
        If aCom.DataModel.Existe(aCom.DataModel.CATALOGFORMULARIOTAB, "CSSCLASS") Then
            ' The only preset option is blank, and the property type is an editable selector
            ' rather than a fixed one.
            Dim mLst As New SortedList(Of String, String) From {{String.Empty, String.Empty}}
            mLista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDBQT_CSSCLASS, Nothing, cPropiedad.eTipoValor.SelectorEditable, True, "¬CssClass", "¬Clases de CSS para añadir al Tab", mLst, False))
        End If

        mLista.Add(cPropiedad_CFD_TABLA.CrearPAXDefecto(GRUPO_DEFINICION, CFDBQ_ORDEN, Nothing, cPropiedad.eTipoValor.NumeroEntero, False, "¬Orden", "¬Orden del tab", Nothing, False))


        ' The tab's only calculation is tied to the OnLoad event, with HELP_CALC_LOAD as its help.
        mLista.Add(cPropiedad_CalculoTab.CrearPAXDefecto(CFDBQT_CALC_LOAD, cFormularioEventoCampo.eTipoEventoCampo.OnLoad, "¬On Load", "¬Calculo constructor del elemento", HELP_CALC_LOAD))

        mLista.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_GENERAL, MIN_HEIGHT, Nothing, cPropiedad.eTipoValor.NumeroEntero, True, "¬Alto mínimo", "¬Alto mínimo definido para el bloque", Nothing, False))
        mLista.Add(cPropiedadAvanzada.CrearPAXDefecto(GRUPO_DEFINICION, CONT_CAMPOFORM, String.Empty, cPropiedad.eTipoValor.Texto, True, "¬Contador de campo formulario", "¬Contador asociado a un campo formulario", Nothing, False))
        Return mLista
    End Function
    ''' <summary>
    ''' CType throws if O is not a cCatalogFormularioBloque, whereas Exists and the write methods
    ''' return False for other targets.
    ''' </summary>
    Public Overrides Function Modifica_PropiedadAvanzada_Desde_Disenio(P As cPropiedad, O As Object) As Boolean
        Return MyBase.Modifica_PropiedadAvanzada_Desde_Disenio(P, CType(O, cCatalogFormularioBloque))
    End Function


    ''' <summary>
    ''' Works like the form lookup but is keyed by TabId. The tab Id is converted with CInt and
    ''' bound as an integer parameter, so a non-numeric or out-of-range Id raises inside the Try, is
    ''' reported and gives False.
    ''' </summary>
    Public Overrides Function Exists(P As cPropiedad, ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf ObjetoCalificado Is cCatalogFormularioBloque Then Return False

        Dim mTAB As cCatalogFormularioBloque = ObjetoCalificado

        Try
            Dim mQ As cQueryGen = mTAB.BaseDatos.NewQueryGenerator
            mQ.Table = mTAB.MiCom.DataModel.CATALOGFORMULARIOTAB_PA
            mQ.TipoOperacion = cQueryGen.eTipoOperacion.Selects
            Dim mParamId As cQueryGen.cParam = New cQueryGen.cParam("PF", CInt(mTAB.Id), cQueryGen.eTipoDato.Entero)
            Dim mParamPropiedad As cQueryGen.cParam = New cQueryGen.cParam("PP", P.Nombre, cQueryGen.eTipoDato.Texto_ANSI)
            mQ.Parameters.Add(mParamId)
            mQ.Parameters.Add(mParamPropiedad)

            mQ.Columnas.Add(New cQueryGen.cExpCol("TabId"))
            mQ.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND
            mQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("TabId"), cQueryGen.eTipoCond.EqualTo, New cQueryGen.cExpParameter(mParamId)))
            mQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("PROPIEDAD"), cQueryGen.eTipoCond.EqualTo, New cQueryGen.cExpParameter(mParamPropiedad)))

            mQ.DbgTipo = CDebugItem.eTipoCodigo.NoHayCodigo
            mQ.DbgInfo = Me.GetType.ToString & "|" & "Exists" & "(" & mTAB.Id & "." & P.Nombre & ")"

            Return Not mQ.Build_And_Execute_Select().EOF
        Catch ex2 As Exception
            mTAB.TrataError(ex2.Message, "Exists_TABPA")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The write methods only check the target type, then hand the tab to the property's own
    ''' Update, Insert or Delete.
    ''' </summary>
    Public Overrides Function Update(P As cPropiedad, ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf ObjetoCalificado Is cCatalogFormularioBloque Then Return False
        Dim mTab As cCatalogFormularioBloque = ObjetoCalificado

        Return P.Update(mTab)
    End Function
    Public Overrides Function Insert(P As cPropiedad, ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf ObjetoCalificado Is cCatalogFormularioBloque Then Return False
        Dim mTab As cCatalogFormularioBloque = ObjetoCalificado

        Return P.Insert(mTab)
    End Function
    Public Overrides Function Delete(P As cPropiedad, ObjetoCalificado As cClaseBaseConBd) As Boolean
        If Not TypeOf ObjetoCalificado Is cCatalogFormularioBloque Then Return False
        Dim mTab As cCatalogFormularioBloque = ObjetoCalificado

        Return P.Delete(mTab)
    End Function

End Class
