' Models one design element of a form designer (line, text label, image, iframe, HTML block,
' subform, report or embedded application) and moves it between the database, two XML layouts and
' the in-memory form. The shared loaders create a typed element through the
' GetApropateElementodiseno factory and fill it with LoadXRow or one of the XML loaders. They then
' register it in the container form's _ElementosDiseno collection, keyed by Id, and attach load,
' click, hover and validate calculations chosen by element type and event type. At run time the
' Ejecuta_ methods evaluate those calculations and store their output in override fields, which
' Titulo, CssClass_Actual, Subtitulo and Visible_ read in preference to the designed values.
' Designer edits arrive through Todas_Las_Propiedades_Posibles and the ModificarPropiedad_
' overrides. Save, Insert, Update and Delete persist the element, opening their own transaction
' unless the caller passes True to say one is already open.
Option Explicit On
Imports _Comunes

''' <summary>
''' Base design element; subtypes for subform, report, iframe and embedded application are created
''' by GetApropateElementodiseno and override the Overridable members, while every other type uses
''' this class directly.
''' </summary>
<System.Serializable()> Public Class cCatalogFormularioElementoDiseno
    Inherits cCatalogFormularioElementoGenerico

    ''' <summary>
    ''' Default sizes for new elements in CrearNewED: 25 is the responsive height, 750 is the
    ''' fixed-layout height (one responsive unit equals 15 fixed units, so 750 is 50 units) and 100
    ''' is the width; element types without a specific case in CrearNewED keep these values.
    ''' </summary>
    Public Const MIN_HEIGHTRESP As Integer = 25, MIN_HEIGHTPA As Integer = 750, MIN_WIDTH As Integer = 100
    ''' <summary>
    ''' CSS classes that the designer offers for HTML elements.
    ''' </summary>
    Public Class sCtlHtmlType
        ''' <summary>
        ''' Class names only; nothing in this class reads them, so they matter only to callers that
        ''' offer or compare CSS classes.
        ''' </summary>
        Public Const BTN As String = "btn", LBL As String = "lbl"
        Public Const TITULO1 As String = "titulo1", TITULO2 As String = "titulo2", TITULO3 As String = "titulo3"
        Public Const TARJETAMAXI As String = "tarjetamaxi", TARJETAMINI As String = "tarjetamini"
    End Class
#Region "Definiciones"
    ''' <summary>
    ''' Tags appended to TrazaParaDebug so that debug traces show which event ran a calculation; the
    ''' validate path passes TRAZA_ONCLICK.
    ''' </summary>
    Protected Const TRAZA_ONLOAD As String = "[ On Load ]"
    Protected Const TRAZA_ONCLICK As String = "[ On Click ]"
    Protected Const TRAZA_ONVALIDATE As String = "[ On Click ]"

    Private Shared Sel As Object

    ''' <summary>
    ''' Numeric values are stored in the CATALOGELEMENTODISENO column and the catalogelementodiseno
    ''' XML attribute, so they must not be renumbered: Linea=1 through Report=7 follow implicitly,
    ''' and ApplicacionEmbebida is pinned to 8.
    ''' </summary>
    Public Enum eTipoElementoDiseno
        SinDefinir = 0
        Linea = 1
        Texto
        Imagen
        Iframe
        Html
        SubFormulario
        Report
        ApplicacionEmbebida = 8
    End Enum
#End Region
#Region "Propiedades"
    ''' <summary>
    ''' Owning form, set by the shared loaders after loading; Height, Insert, Update, Delete and the
    ''' property list dereference it, so most persistence calls require it to be set.
    ''' </summary>
    Public MiFormularioContenedor As cCatalogFormulario = Nothing
    ''' <summary>
    ''' Form name as read from the row or the V1 XML; persistence uses MiFormularioContenedor.Nombre
    ''' instead.
    ''' </summary>
    Public NombreFormulario As String = String.Empty
    Public TipoElementoDiseno As eTipoElementoDiseno = eTipoElementoDiseno.SinDefinir
    ''' <summary>
    ''' Holds the tab id in fixed layouts and the block id in responsive layouts, depending on which
    ''' loader filled it.
    ''' </summary>
    Public IdFormularioTab As String = String.Empty
    ''' <summary>
    ''' Designed title; Titulo returns pTituloXCalculo instead whenever an onload calculation has
    ''' set it, even to an empty string, because only Nothing falls back to this field.
    ''' </summary>
    Protected pTitulo As String = String.Empty
    ''' <summary>
    ''' Starts as Nothing, not empty, so Titulo can tell "no calculated title" from "calculated
    ''' empty title".
    ''' </summary>
    Protected pTituloXCalculo As String = Nothing
    Protected pSubtituloXCalculo As String = String.Empty
    ''' <summary>
    ''' Fixed-layout and responsive heights are kept in step by HeightPA and HeightResp at a ratio
    ''' of 15 to 1, but direct field writes (LoadXRow, CrearNewED, the Height setter) can leave them
    ''' out of step.
    ''' </summary>
    Protected pHeightPA As Integer = 0
    Protected pHeightRESP As Integer = 0

    ''' <summary>
    ''' Width and the four margins map to WIDTH and DISTELEMTOP/BOTTOM/RIGHT/LEFT; the BBDD loader
    ''' orders fixed-layout elements by top and then left margin.
    ''' </summary>
    Public Width As Integer = 0
    Public Top As Integer = 0
    Public Bottom As Integer = 0
    Public Right As Integer = 0
    Public Left As Integer = 0
    ''' <summary>
    ''' Anchor flags are stored as 1/0 integers by pPrepareQueryGenToUpdateOrInsert.
    ''' </summary>
    Public BloqueoElementTop As Boolean = False
    Public BloqueoElementBottom As Boolean = False
    Public BloqueoElementRight As Boolean = False
    Public BloqueoElementLeft As Boolean = False
    Public strFontElement As String = String.Empty
    Public FontInfo As _Comunes.cUtilFuente = New _Comunes.cUtilFuente()

    ''' <summary>
    ''' Responsive block that holds this element; MiTab goes through it, and Insert_RESP,
    ''' Update_RESP and Save_PA2RESP write its Id to BLOQUE only when that Id is numeric.
    ''' </summary>
    Public MiTabBloqueContenedor As cCatalogFormularioBloque = Nothing
    ''' <summary>
    ''' Responsive sort key stored in RORDEN; ElementosDisenoXFormulario_BBDD orders responsive
    ''' forms by RORDEN and then ID.
    ''' </summary>
    Public Orden As Integer = 0
    Public PrimeroenLinea As Boolean = False
    ''' <summary>
    ''' Column span, 4 by default; CrearNewED and the responsive loaders replace the instance, while
    ''' IncrementNcolumns and setNColumns recalculate it in place.
    ''' </summary>
    Public NCol As cNcol = New cNcol(4)
    Protected pCssClass As String = String.Empty
    ''' <summary>
    ''' CSS class produced by the onload calculation, appended after pCssClass by CssClass_Actual.
    ''' </summary>
    Protected pCssClassXCalculo As String = String.Empty
    ''' <summary>
    ''' Byte length of the DATOS column as returned by the DATALENGTH expression in the select, or
    ''' the datoslength attribute in V1 XML.
    ''' </summary>
    Public DLDatos As Long = 0
    Public Msjconfirm As String = String.Empty
    Public MsjAyuda As String = String.Empty
    Public DisabledSL As Integer = 0
    ''' <summary>
    ''' Mirror of FontInfo.FontColor, refreshed by every loader after the colour is parsed.
    ''' </summary>
    Public ColorElement_ As System.Nullable(Of System.Drawing.Color) = Nothing
    ''' <summary>
    ''' Declared as the generic design-element calculation, but the BBDD and XML loaders store
    ''' type-specific subclasses here (subform, report, HTML, iframe, label onload), and the
    ''' Ejecuta_ methods cast it back to the subclass they need.
    ''' </summary>
    Public Calculo_Onload As cCalculo_ElementoDiseno = Nothing
    Public Calculo_OnClick As cCalculo_ConFuncionesComoResultados = Nothing
    Public Calculo_OnHover As cCalculo_ConFuncionesComoResultados = Nothing
    Public Calculo_Validate As cCalculo_ValidacionDeEtiqueta = Nothing

    ''' <summary>
    ''' Collections of cCatalogProcesoCampo that alter this element on load, click or hover;
    ''' SoyObjetoDeCalculo_Asincrono iterates the onload one, and Clonar gives the copy fresh empty
    ''' collections.
    ''' </summary>
    Public Calculo_SoyModificadoONLoadPor As New Collection
    Public Calculo_SoyModificadoOnClickPor As New Collection
    Public Calculo_SoyModificadoOnHoverPor As New Collection
    ''' <summary>
    ''' Clonar stores the source element here, so a clone can reach the object it was copied from.
    ''' </summary>
    Public misc As Object = Nothing '@param: copia de propiedades visibles etc que nunca son recalculadas 
    ''' <summary>
    ''' Nothing means that no calculation has decided; Visible_ then returns True and Bloqueado_
    ''' returns False.
    ''' </summary>
    Public VisibleCalculo As System.Nullable(Of Boolean) = Nothing
    Public BloquedadoCalculo As System.Nullable(Of Boolean) = Nothing

    ''' <summary>
    ''' JavaScript control name used by EjecutarCalculoOnlLoadParaAjax; it is set to Nombre on each
    ''' call.
    ''' </summary>
    Public AjaxJSInfoNombreControl As String = String.Empty
#End Region
#Region "Metodos generales"
    ''' <summary>
    ''' Changes the column span by a delta and persists at once: Save(False, False) resolves to the
    ''' two-argument overload, which ignores its first argument and saves outside any caller
    ''' transaction. For example, a span of 4 with increment 2 is recalculated from 6 before saving.
    ''' </summary>
    Public Sub IncrementNcolumns(increment As Integer)
        NCol.Recalcule(NCol.NcolLg + increment)
        Save(False, False)
    End Sub
    ''' <summary>
    ''' Unlike IncrementNcolumns, this and ChangeOrder change memory only; a later Save or
    ''' Save_PA2RESP is needed to store them.
    ''' </summary>
    Public Sub setNColumns(value As Integer)
        NCol.Recalcule(value)
    End Sub
    Public Sub ChangeOrder(value As Integer)
        Orden = value
    End Sub

    ''' <summary>
    ''' Detaches the element from both the tab id and the block object, so MiTab becomes Nothing and
    ''' later saves write NULL to CATALOGFORMULARIOTAB and omit BLOQUE.
    ''' </summary>
    Public Sub UnassigendTAB()
        IdFormularioTab = String.Empty
        MiTabBloqueContenedor = Nothing
    End Sub
    ''' <summary>
    ''' Replaces the inherited advanced-property set with the design-element variant;
    ''' CargarPropiedadesAvanzadas_XMLV1 keeps this empty set when it gets no XML.
    ''' </summary>
    Public Sub New(aCom As cComunArea)
        MyBase.new(aCom)
        PropiedadesAvanzadas = New cPropiedadesAvanzadas_Para_ED()
    End Sub
    ''' <summary>
    ''' Untyped write-only setter that sets only the designed title; an existing calculated title
    ''' still takes precedence in Titulo.
    ''' </summary>
    Public WriteOnly Property setTitulo
        Set(value)
            pTitulo = value
        End Set
    End Property

#End Region
#Region "PROPIEDADES HEREDABLES"
    ''' <summary>
    ''' Control name built from the raw id, for example pId "42" gives "ID42"; a new unsaved element
    ''' with an empty id gives "ID".
    ''' </summary>
    Public ReadOnly Property Nombre As String
        Get
            Return "ID" & Me.pId
        End Get
    End Property
    ''' <summary>
    ''' Returns the responsive height unless there is a container form that is not responsive and
    ''' whose schema version is not V3; only that case uses the fixed-layout height. The setter
    ''' writes only the responsive height and does not derive pHeightPA.
    ''' </summary>
    Public Property Height As Integer
        Get
            If Me.MiFormularioContenedor Is Nothing Then
                Return Me.pHeightRESP
            ElseIf Me.MiFormularioContenedor.PA_Responsive Then
                Return Me.pHeightRESP
            ElseIf Me.MiFormularioContenedor.MiEsquemaXML.Version = cSys_EsquemaXMLBase.eVersionEsquemaXML.V3 Then
                Return Me.pHeightRESP
            Else
                Return Me.pHeightPA
            End If
        End Get
        Set(ByVal value As Integer)
            Me.pHeightRESP = value
        End Set
    End Property

    ''' <summary>
    ''' Setting the fixed-layout height also derives the responsive one by dividing by 15 and
    ''' rounding to the nearest integer, with halves going to the even number: 750 gives 50, and 200
    ''' gives 13 from 13.33.
    ''' </summary>
    Public Property HeightPA As Integer
        Get
            Return Me.pHeightPA
        End Get
        Set(value As Integer)
            Me.pHeightPA = value
            Me.pHeightRESP = value / 15
        End Set
    End Property
    ''' <summary>
    ''' Setting the responsive height derives the fixed-layout one by multiplying by 15, for example
    ''' 18 gives 270, so the two stay consistent for elements loaded from DPLAN V2 XML.
    ''' </summary>
    Public Property HeightResp As Integer
        Get
            Return Me.pHeightRESP
        End Get
        Set(value As Integer)
            Me.pHeightRESP = value
            Me.pHeightPA = value * 15
        End Set
    End Property

    ''' <summary>
    ''' Resolves the tab through the containing block; when the element has no block this is Nothing
    ''' even if IdFormularioTab holds a tab id.
    ''' </summary>
    Public Overridable ReadOnly Property MiTab As cCatalogFormularioTab
        Get
            If MiTabBloqueContenedor Is Nothing Then
                Return Nothing
            Else
                Return MiTabBloqueContenedor.MiTab
            End If
        End Get
    End Property
    ''' <summary>
    ''' Reads and writes the nullable VisibleCalculo; once set, the stored value wins over the
    ''' default True.
    ''' </summary>
    Public Property Visible_ As Boolean
        Get
            If Me.VisibleCalculo Is Nothing Then
                Return True
            Else
                Return Me.VisibleCalculo
            End If
        End Get
        Set(value As Boolean)
            Me.VisibleCalculo = value
        End Set
    End Property
    Public Property Bloqueado_ As Boolean
        Get
            If Me.BloquedadoCalculo Is Nothing Then
                Return False
            Else
                Return Me.BloquedadoCalculo
            End If
        End Get
        Set(value As Boolean)
            Me.BloquedadoCalculo = value
        End Set
    End Property
    ''' <summary>
    ''' Only the designed class, without any calculated addition; the property list and persistence
    ''' use this value.
    ''' </summary>
    Public ReadOnly Property CssClass_Propiedad As String
        Get
            Return pCssClass
        End Get
    End Property
    ''' <summary>
    ''' Designed class plus calculated class, trimmed: "btn" with "titulo1" gives "btn titulo1", and
    ''' "btn" with an empty calculated class gives "btn".
    ''' </summary>
    Public ReadOnly Property CssClass_Actual As String
        Get
            Return (pCssClass & " " & Me.pCssClassXCalculo).Trim()
        End Get
    End Property
    Public ReadOnly Property CssClass As String
        Get
            Return Me.CssClass_Actual
        End Get
    End Property


    Public ReadOnly Property Titulo As String
        Get
            If Me.pTituloXCalculo Is Nothing Then
                Return Me.pTitulo
            Else
                Return Me.pTituloXCalculo
            End If
        End Get
    End Property
    ''' <summary>
    ''' Calculated subtitle when the onload calculation set one, otherwise the SUBTITLE advanced
    ''' property; IIf evaluates both branches, so the advanced-property lookup runs even when the
    ''' calculated value is used.
    ''' </summary>
    Public ReadOnly Property Subtitulo As String
        Get
            Return IIf(cUtilCadena.IsNull(Me.pSubtituloXCalculo), Me.PropiedadesAvanzadas.ItemValueSTR("SUBTITLE", String.Empty), Me.pSubtituloXCalculo)
        End Get
    End Property

    ''' <summary>
    ''' Only Html, Iframe and Texto elements can be refreshed asynchronously;
    ''' SoyObjetoDeCalculo_Asincrono returns False early for every other type.
    ''' </summary>
    Public Overridable ReadOnly Property SoportoCalculo_Asincrono As Boolean
        Get
            Return (Me.TipoElementoDiseno = eTipoElementoDiseno.Html) Or (Me.TipoElementoDiseno = eTipoElementoDiseno.Iframe) Or (Me.TipoElementoDiseno = eTipoElementoDiseno.Texto)
        End Get
    End Property
    ''' <summary>
    ''' Decides whether the element appears as a column. Html elements need their configuration
    ''' flag, then default to visible through cfcolumn_visible. Texto elements need their own flag,
    ''' then default to visible only when they have a click or hover calculation, and
    ''' cfcolumn_visible can override that default either way. Every other type is hidden.
    ''' </summary>
    Public Overridable ReadOnly Property Visible_En_columna As Boolean
        Get
            Dim v As Boolean = False
            Select Case Me.TipoElementoDiseno
                Case eTipoElementoDiseno.Html
                    If Not Me.MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_MOSTRARELEMENTOSHTML") Then
                        Return False
                    End If
                    v = Me.PropiedadesAvanzadas.ItemValueBool("cfcolumn_visible", True)
                    Return v
                Case eTipoElementoDiseno.Texto
                    If Not Me.MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_MOSTRARETIQUETAS") Then
                        Return False
                    End If
                    If Not Me.Calculo_OnClick Is Nothing Then
                        v = True
                    ElseIf Not Me.Calculo_OnHover Is Nothing Then
                        v = True
                    End If
                    v = Me.PropiedadesAvanzadas.ItemValueBool("cfcolumn_visible", v)
                    Return v
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Tells whether this element must be recalculated asynchronously on load. ControlAntibucles
    ''' records the ids already visited as "[id]" markers, so a repeated visit returns True at once;
    ''' an empty string becomes "[7]" for element 7. It then needs a non-empty set of onload
    ''' modifiers, a type that supports async, and either no own onload calculation or an async one.
    ''' It returns True as soon as any modifying process reports that it triggers async.
    ''' </summary>
    Default Public ReadOnly Property SoyObjetoDeCalculo_Asincrono(ControlAntibucles As String) As Boolean
        Get
            If ControlAntibucles Is Nothing Then ControlAntibucles = String.Empty
            If ControlAntibucles.Contains("[" & Me.Id & "]") Then Return True
            ControlAntibucles = ControlAntibucles & "[" & Me.Id & "]"

            If Me.Calculo_SoyModificadoONLoadPor Is Nothing Then Return False
            If Me.Calculo_SoyModificadoONLoadPor.Count = 0 Then Return False
            If Not SoportoCalculo_Asincrono Then Return False
            ' A synchronous onload calculation of the element itself rules out async refresh,
            ' whatever the modifying processes do.
            If Not Me.Calculo_Onload Is Nothing Then If Not Calculo_Onload.Asincrono Then Return False
            For Each o As cCatalogProcesoCampo In Me.Calculo_SoyModificadoONLoadPor
                ' Each process check starts with an empty marker string, not the one extended
                ' above.
                If o.DisparaCalculo_Asincrono(String.Empty) Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property
#End Region
#Region "Metodos comunes de carga"

    ''' <summary>
    ''' Loads one element by numeric id; CInt throws on a non-numeric id, which the outer Catch
    ''' turns into False. The row also carries DATALENGTH(DATOS), so DLDatos can be filled without
    ''' transferring the data itself.
    ''' </summary>
    Public Function LoadXId(aIdElement As String, aIndResponsive As Integer) As Boolean
        Try
            Dim aCom As cComunArea = Me.MiCom

            Dim Q As _Comunes.cQueryGen = Me.NewQueryGen()
            Q.Table = aCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO
            Q.Columnas.Add(New _Comunes.cQueryGen.cExp(aCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO & ".*"))
            Q.Columnas.Add(New _Comunes.cQueryGen.cExpFuncion("DATALENGTH", "DATOS"))
            Dim p As _Comunes.cQueryGen.cParam = Q.AddParam(New _Comunes.cQueryGen.cParam("PID", CInt(aIdElement), _Comunes.cQueryGen.eTipoDato.Entero))
            Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("ID", _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpParameter(p)))

            Q.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.cQueryGen
            Q.DbgInfo = Me.DbgInfo("LoadXId", aIdElement)
            Dim Sel As _Comunes.cSelect_ = Q.Build_And_Execute_Select()
            '--
            Try
                ' The Finally closes the select whether LoadXRow succeeds, returns False on an
                ' empty result, or throws.
                Return Me.LoadXRow(Sel, aIndResponsive <> 0)
            Finally
                If Not Sel Is Nothing Then Sel.Close()
            End Try
        Catch ex As Exception
            TrataError(ex, "LoadXId", "", False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills the element from the current row without advancing the cursor; the caller moves to the
    ''' next row. It returns False when positioned past the end. In fixed layouts IdFormularioTab
    ''' comes from CatalogFormularioTab; in responsive layouts it comes from the optional BLOQUE
    ''' column, as do NCOL, PRIMEROENLINEA and RORDEN.
    ''' </summary>
    Public Function LoadXRow(ByRef Sel As _Comunes.cSelect_, indResponsive As Boolean) As Boolean
        Try
            If Sel.EOF Then Return False
            '----------------------------------------------------------------------------------
            pId = Sel.Campo("Id").ToString
            NombreFormulario = CStr(Sel.Campo("Formulario"))

            TipoElementoDiseno = CType(Sel.Campo("CatalogElementoDiseno"), eTipoElementoDiseno)
            If Not indResponsive Then
                'TABS
                IdFormularioTab = Sel.Campo("CatalogFormularioTab").ToString()
            Else
                'BLOQUES
                IdFormularioTab = Sel.CampoSiExiste("BLOQUE", String.Empty).ToString
            End If
            '
            pTitulo = Sel.Campo("Titulo").ToString
            '
            pHeightPA = CInt(Sel.CampoNum("Height", 0))
            ' A row without RHeight falls back to the fixed height divided by 15, for example 750
            ' gives 50.
            pHeightRESP = Sel.CampoNum("RHeight", pHeightPA / 15)
            Width = CInt(Sel.CampoNum("Width", 0))
            Top = CInt(Sel.CampoNum("DistElemTop", 0))
            Bottom = CInt(Sel.CampoNum("DistElemBottom", 0))
            Right = CInt(Sel.CampoNum("DistElemRight", 0))
            Left = CInt(Sel.CampoNum("DistElemLeft", 0))
            BloqueoElementTop = Sel.CampoBool("BloqueoElemTop")
            BloqueoElementBottom = Sel.CampoBool("BloqueoElemBottom")
            BloqueoElementRight = Sel.CampoBool("BloqueoElemRight")
            BloqueoElementLeft = Sel.CampoBool("BloqueoElemLeft")
            Me.DLDatos = Sel.CampoNumSiExiste("DLDatos", 0)
            strFontElement = Sel.Campo("FontElem").ToString
            pCssClass = Sel.CampoSiExiste("CssClass", "").ToString
            Me.Msjconfirm = Sel.CampoSiExiste("Msjconfirm", "").ToString
            Me.MsjAyuda = Sel.CampoSiExiste("MsjAyuda", "").ToString()
            ' The font is rebuilt only from a non-empty descriptor; otherwise the default
            ' cUtilFuente from the field initializer is kept, and only its colour is set next.
            If strFontElement <> "" Then FontInfo = New _Comunes.cUtilFuente(strFontElement)
            Me.FontInfo.Set_FontColor = Sel.CampoNum("ColorElem", "")
            Me.ColorElement_ = Me.FontInfo.FontColor
            '
            If indResponsive Then
                ' Column span and ordering exist only for responsive forms; fixed-layout loads
                ' keep the initializer default of 4 columns and order 0.
                NCol = New cNcol(Sel.CampoNumSiExiste("NCOL", 4))
                Me.PrimeroenLinea = Sel.CampoBoolSiExiste("PRIMEROENLINEA", False, False)
                Orden = Sel.CampoNumSiExiste("RORDEN", 0)
            End If
            Return True
        Catch ex As Exception
            Me.TrataError(ex, "LoadXRow", "", False)
        End Try
    End Function

    ''' <summary>
    ''' Loads an element from a V1 XML node whose attributes mirror the table columns; height goes
    ''' through HeightPA so that the responsive height is derived. The result is that of loading the
    ''' advanced properties from the same node.
    ''' </summary>
    Public Function LoadXXmlV1(ByRef aXMLED As System.Xml.XmlNode) As Boolean
        Try
            If aXMLED Is Nothing Then Return False

            Me.pId = cUtilXML.strAttribute(aXMLED, "id", "")
            NombreFormulario = cUtilXML.strAttribute(aXMLED, "formulario", "")
            TipoElementoDiseno = cUtilXML.IntAttribute(aXMLED, "catalogelementodiseno", 0)
            IdFormularioTab = cUtilXML.strAttribute(aXMLED, "catalogformulariotab", "").ToString
            pTitulo = cUtilXML.strAttribute(aXMLED, "titulo", "").ToString
            Me.HeightPA = cUtilXML.IntAttribute(aXMLED, "height", 0)

            Width = cUtilXML.IntAttribute(aXMLED, "width", 0)
            Me.Top = cUtilXML.IntAttribute(aXMLED, "distelemtop", 0)
            Me.Bottom = cUtilXML.IntAttribute(aXMLED, "distelembottom", 0)
            Me.Right = cUtilXML.IntAttribute(aXMLED, "distelemright", 0)
            Me.Left = cUtilXML.IntAttribute(aXMLED, "distelemleft", 0)

            BloqueoElementTop = cUtilXML.BoolAttribute(aXMLED, "bloqueoelemtop", False)
            BloqueoElementBottom = cUtilXML.BoolAttribute(aXMLED, "bloqueoelembottom", False)
            BloqueoElementRight = cUtilXML.BoolAttribute(aXMLED, "bloqueoelemright", False)
            BloqueoElementLeft = cUtilXML.BoolAttribute(aXMLED, "bloqueoelemleft", False)
            Me.DLDatos = cUtilXML.IntAttribute(aXMLED, "datoslength", 0)
            strFontElement = cUtilXML.strAttribute(aXMLED, "fontelem", "")
            pCssClass = cUtilXML.strAttribute(aXMLED, "cssclass", "").ToString
            Me.Msjconfirm = cUtilXML.strAttribute(aXMLED, "msjconfirm", "").ToString
            Me.MsjAyuda = cUtilXML.strAttribute(aXMLED, "msjayuda", "").ToString()

            If strFontElement <> "" Then FontInfo = New _Comunes.cUtilFuente(strFontElement)

            Me.FontInfo.Set_FontColor = cUtilXML.strAttribute(aXMLED, "colorelem", "")
            '
            Me.ColorElement_ = Me.FontInfo.FontColor

            Return Me.CargarPropiedadesAvanzadas_XMLV1(aXMLED)
        Catch ex As Exception
            Me.TrataError(ex, "LoadXRow", "", False)
        End Try
    End Function

    ''' <summary>
    ''' Loads an element from a DPLAN V2 node, whose attribute names differ from V1 (idbloque, alto,
    ''' ancho, orden, ncol). The responsive height is primary here and the fixed-layout height is
    ''' derived by multiplying by 15.
    ''' </summary>
    Public Function LoadXXmlDPLANV2(ByRef aXMLED As System.Xml.XmlNode) As Boolean
        Try
            If aXMLED Is Nothing Then Return False

            Me.pId = cUtilXML.strAttribute(aXMLED, "id", "")
            TipoElementoDiseno = cUtilXML.IntAttribute(aXMLED, "catalogelementodiseno", 0)
            IdFormularioTab = cUtilXML.strAttribute(aXMLED, "idbloque", "").ToString
            pTitulo = cUtilXML.strAttribute(aXMLED, "titulo", "").ToString

            Me.HeightResp = cUtilXML.IntAttribute(aXMLED, "alto", 0)
            Width = cUtilXML.IntAttribute(aXMLED, "ancho", 0)
            Orden = cUtilXML.IntAttribute(aXMLED, "orden", 0)
            PrimeroenLinea = cUtilXML.BoolAttribute(aXMLED, "primeroenlinea", False)
            NCol = New cNcol(cUtilXML.IntAttribute(aXMLED, "ncol", 4))
            pCssClass = cUtilXML.strAttribute(aXMLED, "cssclass", "").ToString
            Me.Msjconfirm = cUtilXML.strAttribute(aXMLED, "msjconfirm", "").ToString
            Me.MsjAyuda = cUtilXML.strAttribute(aXMLED, "msjayuda", "").ToString

            ' strFontElement is not read from this node, so the font is rebuilt only from a value
            ' the object already held.
            If strFontElement <> "" Then FontInfo = New _Comunes.cUtilFuente(strFontElement)

            Me.FontInfo.Set_FontColor = cUtilXML.strAttribute(aXMLED, "colorelem", "")
            '
            Me.ColorElement_ = Me.FontInfo.FontColor

            ' Runs last so that cssclass, msjconfirm and msjayuda from the advanced properties
            ' replace the attribute values read above.
            Return Me.CargarPropiedadesAvanzadas_XMLDPLANV2(aXMLED)
        Catch ex As Exception
            Me.TrataError(ex, "LoadXRow", "", False)
        End Try
    End Function
    ''' <summary>
    ''' Loads the advanced properties as in V1, then copies three of them into the direct fields;
    ''' the overwrite happens even when the property is absent, using whatever ValorXClave returns.
    ''' </summary>
    Public Overridable Function CargarPropiedadesAvanzadas_XMLDPLANV2(ByRef aXMLForm As System.Xml.XmlNode) As Boolean
        If Not Me.CargarPropiedadesAvanzadas_XMLV1(aXMLForm) Then Return False
        Me.pCssClass = Me.PropiedadesAvanzadas.ValorXClave("cssclass", Me.MiCom, Nothing, Nothing, Nothing)
        Me.Msjconfirm = Me.PropiedadesAvanzadas.ValorXClave("msjconfirm", Me.MiCom, Nothing, Nothing, Nothing)
        Me.MsjAyuda = Me.PropiedadesAvanzadas.ValorXClave("msjayuda", Me.MiCom, Nothing, Nothing, Nothing)

        Return True
    End Function
    ''' <summary>
    ''' A Nothing node counts as success and leaves the current advanced-property set in place;
    ''' otherwise the whole set is rebuilt from the node.
    ''' </summary>
    Public Overridable Function CargarPropiedadesAvanzadas_XMLV1(ByRef aXMLForm As System.Xml.XmlNode) As Boolean
        If aXMLForm Is Nothing Then
            'En EdiciónPro se ha creado el ElementoDiseño con el formato X y sin Xml Form
            Return True
        End If
        Me.PropiedadesAvanzadas = New cPropiedadesAvanzadas_Para_ED(aXMLForm)
        Return True
    End Function

#End Region
#Region "Copiar etiqueta"
    ''' <summary>
    ''' Factory hook for Clonar; subtypes override it so that the copy keeps their concrete type.
    ''' </summary>
    Protected Overridable Function GetApropiateClon() As cCatalogFormularioElementoDiseno
        Return New cCatalogFormularioElementoDiseno(Me.MiCom)
    End Function
    ''' <summary>
    ''' Copies layout, text and style fields by value. FontInfo, NCol and PropiedadesAvanzadas are
    ''' assigned by reference, so the copy shares those instances with the source. Each calculation
    ''' is cloned against the target form, the modifier collections start empty, and misc points
    ''' back at the source.
    ''' </summary>
    Public Overridable Function Clonar(ByRef aFormulario As cCatalogFormulario) As cCatalogFormularioElementoDiseno
        Try
            Dim NW As cCatalogFormularioElementoDiseno = Me.GetApropiateClon()
            NW.pId = Me.pId
            NW.NombreFormulario = Me.NombreFormulario
            NW.TipoElementoDiseno = Me.TipoElementoDiseno
            NW.IdFormularioTab = Me.IdFormularioTab
            NW.pTitulo = Me.pTitulo
            NW.pHeightPA = Me.pHeightPA
            NW.pHeightRESP = Me.pHeightRESP
            NW.Width = Me.Width
            NW.Top = Me.Top
            NW.Bottom = Me.Bottom
            NW.Right = Me.Right
            NW.Left = Me.Left
            NW.BloqueoElementTop = Me.BloqueoElementTop
            NW.BloqueoElementBottom = Me.BloqueoElementBottom
            NW.BloqueoElementRight = Me.BloqueoElementRight
            NW.BloqueoElementLeft = Me.BloqueoElementLeft
            NW.DLDatos = Me.DLDatos
            NW.strFontElement = Me.strFontElement
            NW.pCssClass = Me.pCssClass
            NW.Msjconfirm = Me.Msjconfirm
            NW.MsjAyuda = Me.MsjAyuda
            NW.FontInfo = Me.FontInfo
            NW.ColorElement_ = Me.ColorElement_

            ' Each calculation is reset first so that one missing in the source leaves the copy
            ' without it instead of keeping anything set by GetApropiateClon.
            NW.Calculo_Onload = Nothing
            If Not Me.Calculo_Onload Is Nothing Then
                NW.Calculo_Onload = Me.Calculo_Onload.clonarF(aFormulario)
            End If
            NW.Calculo_OnClick = Nothing
            If Not Me.Calculo_OnClick Is Nothing Then
                NW.Calculo_OnClick = Me.Calculo_OnClick.clonarF(aFormulario)
            End If
            NW.Calculo_OnHover = Nothing
            If Not Me.Calculo_OnHover Is Nothing Then
                NW.Calculo_OnHover = Me.Calculo_OnHover.clonarF(aFormulario)
            End If
            NW.Calculo_Validate = Nothing
            If Not Me.Calculo_Validate Is Nothing Then
                NW.Calculo_Validate = Me.Calculo_Validate.clonar_()
            End If

            NW.Calculo_SoyModificadoOnClickPor = New Collection
            NW.Calculo_SoyModificadoONLoadPor = New Collection
            NW.Calculo_SoyModificadoOnHoverPor = New Collection
            NW.misc = Me
            NW.NCol = Me.NCol
            NW.Orden = Me.Orden
            NW.PrimeroenLinea = Me.PrimeroenLinea
            NW.PropiedadesAvanzadas = Me.PropiedadesAvanzadas
            Return NW
        Catch ex As Exception
            Me.TrataError(ex, "Clonar", "", False)
            Return Nothing
        End Try
    End Function
#End Region
#Region "FUNCIONES COMUNES DE ELEMENTOS DISEÑO EN DISEÑADOR"
    ''' <summary>
    ''' Rebuilds the form's element collection from the database in two passes: first the element
    ''' rows, then their calculations. Calculation rows are linked through the CAMPO column, which
    ''' holds "_" followed by the element id. With SoloBotones, an inner join keeps only Texto
    ''' elements that have at least one calculation row.
    ''' </summary>
    Public Shared Function ElementosDisenoXFormulario_BBDD(aCom As cComunArea, ByRef aFormulario As cCatalogFormulario, Optional SoloBotones As Boolean = False) As Boolean
        Try
            'INICIALIZA la coleccion de ED
            aFormulario._ElementosDiseno.Clear()
            '2- Leo Los Ed
            Dim aListaDeIdsElementDiseno As String = String.Empty
            ' The form-name parameter is lowercased and trimmed, and the WHERE lowercases the
            ' column too, so the match ignores case; Insert_RESP stores the name lowercased as
            ' well.
            Dim Q As _Comunes.cQueryGen = aCom.BaseDatos.NewQueryGenerator
            Dim p As _Comunes.cQueryGen.cParam = New _Comunes.cQueryGen.cParam("PNBFORM", aFormulario.Nombre.ToLower.Trim, _Comunes.cQueryGen.eTipoDato.Caracteres)
            Q.Table = aCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO
            Q.AliasAs = "ED"
            '
            Dim ColDatalegth As New _Comunes.cQueryGen.cExpFuncion("DATALENGTH") : ColDatalegth.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExpCol("DATOS", Nothing, Q.AliasAs)) : ColDatalegth.AliasAs = "DLDATOS"

            Q.Columnas.Add(New _Comunes.cQueryGen.cExpCol("*", Nothing, Q.AliasAs))
            Q.Columnas.Add(ColDatalegth)
            If SoloBotones Then
                Dim J As _Comunes.cQueryGen.cJoin = New _Comunes.cQueryGen.cJoin("C", aCom.DataModel.CATALOGFORMULARIODESIGNERCALCULO, _Comunes.cQueryGen.eTipoJoin.InnerJoin)
                J.OnCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.AndConj
                J.OnCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("C.CATALOGFORMULARIODESIGNER=ED.FORMULARIO"))
                ' Join condition: CAMPO must equal "_" concatenated with the element id as text,
                ' which limits the join to calculations of that element.
                J.OnCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("ED.CATALOGELEMENTODISENO=" & CInt(cCatalogFormularioElementoDiseno.eTipoElementoDiseno.Texto).ToString))
                Dim fun As New _Comunes.cQueryGen.cExpFuncion("INT_TO_CHAR")
                fun.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExpCol("ID", Nothing, "ED"))
                Dim fun1 As New _Comunes.cQueryGen.cExpFuncion("&")
                fun1.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExp("'_'"))
                fun1.ParametrosDeFuncion.Add(fun)
                J.OnCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(fun1, _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpCol("CAMPO", Nothing, "C")))
                Q.Joins.Add(J)
            End If
            'Condicion de robo
            Q.Parameters.Add(p)
            Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpColToLower("FORMULARIO", Nothing, Q.AliasAs), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpParameter(p)))


            ' Responsive forms are read in designer order (RORDEN, then ID); fixed layouts are
            ' read top to bottom, then left to right.
            If aFormulario.PA_Responsive Then
                Q.OrderBy = _Comunes.cQueryGen._Str2ListOfColumns("ED.RORDEN,ED.ID")
            Else
                Q.OrderBy = _Comunes.cQueryGen._Str2ListOfColumns("DISTELEMTOP,DISTELEMLEFT")
            End If
            Q.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.cQueryGen
            Q.DbgInfo = "cCatalogFormularioElementoDiseno|ElementosDisenoXFormulario_BBDD(" & aFormulario.Nombre & ")"
            Dim Sel As _Comunes.cSelect_ = Q.Build_And_Execute_Select()
            While Not Sel.EOF
                ' The stored type picks the concrete class before the row is read, so
                ' subtype-specific LoadXRow overrides apply.
                Dim EDTYPE As eTipoElementoDiseno = CInt(Sel.Campo("CatalogElementoDiseno"))
                Dim aED As cCatalogFormularioElementoDiseno = cCatalogFormularioElementoDiseno.GetApropateElementodiseno(aCom, EDTYPE)
                aED.LoadXRow(Sel, aFormulario.PA_Responsive)
                ' Builds a quoted IN list of calculation keys; for ids 3 and 5 it becomes
                ' ",'_3','_5'", and the leading comma is stripped below.
                aListaDeIdsElementDiseno &= ",'_" & aED.Id & "'"
                aED.MiFormularioContenedor = aFormulario
                ' The SoloBotones join can return one row per matching calculation, so the
                ' Contains check keeps only the first copy of each element.
                If Not aFormulario._ElementosDiseno.Contains(aED.Id) Then aFormulario._ElementosDiseno.Add(aED, aED.Id)
                Sel.MoveNext()
            End While
            Sel.Close()

            ' With no elements there are no calculations to read and the second query is skipped.
            If cUtilCadena.IsNull(aListaDeIdsElementDiseno) Then Return True
            aListaDeIdsElementDiseno = aListaDeIdsElementDiseno.Substring(1, aListaDeIdsElementDiseno.Length - 1)

            'Leo los calculos a esos Elementos diseño
            Q = aCom.BaseDatos.NewQueryGenerator()
            Q.Table = aCom.DataModel.CATALOGFORMULARIODESIGNERCALCULO
            Q.Parameters.Add(p)
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AndConj
            Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("CATALOGFORMULARIODESIGNER"), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpParameter(p)))
            ' The IN list is inserted as a raw expression built from the element ids read above,
            ' not as parameters.
            Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("CAMPO"), _Comunes.cQueryGen.eTipoCond.IN, New _Comunes.cQueryGen.cExp(aListaDeIdsElementDiseno)))
            Sel = Q.Build_And_Execute_Select()
            While Not Sel.EOF
                ' Converts the CAMPO key back to an element id for the collection lookup;
                ' calculations of unknown elements are ignored.
                Dim aID As String = cCalculo_ElementoDiseno.AuxIdElement(Sel.Campo("CAMPO").ToString)
                If aFormulario._ElementosDiseno.Contains(aID) Then
                    Dim aED As cCatalogFormularioElementoDiseno = aFormulario._ElementosDiseno(aID)
                    Dim Tipo As cFormularioEventoCampo.eTipoEventoCampo = CInt(Sel.CampoNumSiExiste("TIPO", 0))
                    ' Subtype checks must precede the base-class check, because every element
                    ' passes TypeOf ... Is cCatalogFormularioElementoDiseno.
                    If TypeOf (aFormulario._ElementosDiseno(aID)) Is cCatalogFormularioElementoDiseno_SubFormulario Then
                        Dim aCalcu As New cCalculo_ParaDefinirUnSubformulario(aFormulario)
                        aCalcu.LoadXRow(Sel)
                        CType(aFormulario._ElementosDiseno(aID), cCatalogFormularioElementoDiseno).Calculo_Onload = aCalcu
                    ElseIf TypeOf (aFormulario._ElementosDiseno(aID)) Is cCatalogFormularioElementoDiseno_Report Then
                        Dim aCalcu As New cCalculo_ParaDefinirUnReport(aFormulario)
                        aCalcu.LoadXRow(Sel)
                        CType(aFormulario._ElementosDiseno(aID), cCatalogFormularioElementoDiseno).Calculo_Onload = aCalcu
                    ElseIf TypeOf (aFormulario._ElementosDiseno(aID)) Is cCatalogFormularioElementoDiseno Then
                        ' Labels and images can hold one calculation per event: OnLoad, OnHover
                        ' and Validate get their own slots, and any other event type, including 0
                        ' when TIPO is absent, lands in the click slot.
                        If aED.TipoElementoDiseno = eTipoElementoDiseno.Texto Or aED.TipoElementoDiseno = eTipoElementoDiseno.Imagen Then
                            If Tipo = cFormularioEventoCampo.eTipoEventoCampo.OnLoad Then
                                Dim aCalcu As New cCalculo_EtiquetaOnLoad(aFormulario)
                                aCalcu.LoadXRow(Sel)
                                CType(aFormulario._ElementosDiseno(aID), cCatalogFormularioElementoDiseno).Calculo_Onload = aCalcu
                            ElseIf Tipo = cFormularioEventoCampo.eTipoEventoCampo.OnHover Then
                                Dim aCalcu As New cCalculo_ConFuncionesComoResultados(aFormulario)
                                aCalcu.LoadXRow(Sel)
                                CType(aFormulario._ElementosDiseno(aID), cCatalogFormularioElementoDiseno).Calculo_OnHover = aCalcu
                            ElseIf Tipo = cFormularioEventoCampo.eTipoEventoCampo.Validate Then
                                Dim aCalcu As New cCalculo_ValidacionDeEtiqueta(aCom)
                                aCalcu.LoadXRow(Sel)
                                CType(aFormulario._ElementosDiseno(aID), cCatalogFormularioElementoDiseno).Calculo_Validate = aCalcu
                            Else
                                Dim aCalcu As New cCalculo_ConFuncionesComoResultados(aFormulario)
                                aCalcu.LoadXRow(Sel)
                                CType(aFormulario._ElementosDiseno(aID), cCatalogFormularioElementoDiseno).Calculo_OnClick = aCalcu
                            End If
                        ElseIf aED.TipoElementoDiseno = eTipoElementoDiseno.Html Then
                            Dim aCalcu As New cCalculo_ParaDefinirUnEdHTML(aFormulario)
                            aCalcu.LoadXRow(Sel)
                            aED.Calculo_Onload = aCalcu
                        ElseIf aED.TipoElementoDiseno = eTipoElementoDiseno.Iframe Then
                            Dim aCalcu As New cCalculo_ParaDefinirUnEdIFRAME(aFormulario)
                            aCalcu.LoadXRow(Sel)
                            aED.Calculo_Onload = aCalcu
                        Else
                            Dim aCalcu As New cCalculo_ConFuncionesComoResultados(aFormulario)
                            aCalcu.LoadXRow(Sel)
                            CType(aFormulario._ElementosDiseno(aID), cCatalogFormularioElementoDiseno).Calculo_Onload = aCalcu
                        End If
                    End If
                End If
                Sel.MoveNext()
            End While
            Sel.Close()
            Return True
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aCom, "ElementosDisenoXFormulario_BBDD", False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the element collection from the child "elementodiseno" nodes of a V1 form node, with
    ''' each element's calculations as "calculo" child nodes. Dispatch by type and event matches the
    ''' BBDD loader. With SoloBotones, non-Texto nodes are skipped and a Texto element is kept only
    ''' if it ends up with a click calculation.
    ''' </summary>
    Public Shared Function ElementosDisenoXFormulario_XMLV1(ByVal aCom As cComunArea, ByRef aFormulario As cCatalogFormulario, ByRef aXMLForm As System.Xml.XmlNode, Optional SoloBotones As Boolean = False) As Boolean
        Try
            'INICIALIZA la coleccion de ED
            aFormulario._ElementosDiseno.Clear()
            For Each aXMLEd As System.Xml.XmlNode In (aXMLForm.ChildNodes)
                If aXMLEd.Name.ToLower.Trim = "elementodiseno" Then
                    Dim EDTYPE As eTipoElementoDiseno = cUtilXML.IntAttribute(aXMLEd, "catalogelementodiseno", 0)
                    If SoloBotones And EDTYPE <> eTipoElementoDiseno.Texto Then Continue For
                    Dim aED As cCatalogFormularioElementoDiseno = cCatalogFormularioElementoDiseno.GetApropateElementodiseno(aCom, EDTYPE)
                    aED.LoadXXmlV1(aXMLEd)
                    aED.MiFormularioContenedor = aFormulario
                    '---------------------------------------------------------------
                    'CALCULOS
                    For Each CalcuNode As System.Xml.XmlNode In (aXMLEd.ChildNodes)
                        If CalcuNode.Name.ToLower.Trim = "calculo" Then
                            Dim Tipo As cFormularioEventoCampo.eTipoEventoCampo = cUtilXML.IntAttribute(CalcuNode, "tipo", 0)
                            If TypeOf (aED) Is cCatalogFormularioElementoDiseno_SubFormulario Then
                                Dim aCalcu As New cCalculo_ParaDefinirUnSubformulario(aFormulario)
                                ' Calculations get the form name and the key "_" plus element id,
                                ' the same key used by the CAMPO column in the database.
                                aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                                aED.Calculo_Onload = aCalcu
                            ElseIf TypeOf (aED) Is cCatalogFormularioElementoDiseno_Report Then
                                Dim aCalcu As New cCalculo_ParaDefinirUnReport(aFormulario)
                                aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                                aED.Calculo_Onload = aCalcu
                            ElseIf TypeOf (aED) Is cCatalogFormularioElementoDiseno Then
                                If aED.TipoElementoDiseno = eTipoElementoDiseno.Texto Or aED.TipoElementoDiseno = eTipoElementoDiseno.Imagen Then
                                    If Tipo = cFormularioEventoCampo.eTipoEventoCampo.OnLoad Then
                                        Dim aCalcu As New cCalculo_EtiquetaOnLoad(aFormulario)
                                        aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                                        aED.Calculo_Onload = aCalcu
                                    ElseIf Tipo = cFormularioEventoCampo.eTipoEventoCampo.OnHover Then
                                        Dim aCalcu As New cCalculo_ConFuncionesComoResultados(aFormulario)
                                        aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                                        aED.Calculo_OnHover = aCalcu
                                    ElseIf Tipo = cFormularioEventoCampo.eTipoEventoCampo.Validate Then
                                        Dim aCalcu As New cCalculo_ValidacionDeEtiqueta(aCom)
                                        aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                                        aED.Calculo_Validate = aCalcu
                                    Else
                                        Dim aCalcu As New cCalculo_ConFuncionesComoResultados(aFormulario)
                                        aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                                        aED.Calculo_OnClick = aCalcu
                                    End If
                                ElseIf aED.TipoElementoDiseno = eTipoElementoDiseno.Html Then
                                    Dim aCalcu As New cCalculo_ParaDefinirUnEdHTML(aFormulario)
                                    aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                                    aED.Calculo_Onload = aCalcu
                                ElseIf aED.TipoElementoDiseno = eTipoElementoDiseno.Iframe Then
                                    Dim aCalcu As New cCalculo_ParaDefinirUnEdIFRAME(aFormulario)
                                    aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                                    aED.Calculo_Onload = aCalcu
                                Else
                                    Dim aCalcu As New cCalculo_ConFuncionesComoResultados(aFormulario)
                                    aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                                    aED.Calculo_Onload = aCalcu
                                End If
                            End If
                        End If
                    Next
                    'CALCULOS
                    '---------------------------------------------------------------
                    If Not SoloBotones OrElse Not aED.Calculo_OnClick Is Nothing Then
                        If Not aFormulario._ElementosDiseno.Contains(aED.Id) Then aFormulario._ElementosDiseno.Add(aED, aED.Id)
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aCom, "ElementosDisenoXFormulario_XML", False)
        End Try
    End Function

    ''' <summary>
    ''' Loads a single DPLAN V2 element node into the form and, when given, into its block through
    ''' AddED. It returns False only for a node of another name. It returns True for elements
    ''' skipped by SoloBotones and returns Nothing if an exception is caught.
    ''' </summary>
    Public Shared Function ElementoDisenoXFormulario_XMLDPLANV2(aCom As cComunArea, aFormulario As cCatalogFormulario, aXMLEd As System.Xml.XmlNode, aBloqueOTabContenedor As cCatalogFormularioBloque, Optional SoloBotones As Boolean = False) As Boolean
        Try
            If aXMLEd.Name.ToLower.Trim <> "elementodiseno" Then Return False

            Dim EDTYPE As eTipoElementoDiseno = cUtilXML.IntAttribute(aXMLEd, "catalogelementodiseno", 0)
            If SoloBotones And EDTYPE <> eTipoElementoDiseno.Texto Then Return True
            Dim aED As cCatalogFormularioElementoDiseno = cCatalogFormularioElementoDiseno.GetApropateElementodiseno(aCom, EDTYPE)
            aED.LoadXXmlDPLANV2(aXMLEd)

            aED.MiFormularioContenedor = aFormulario

            '---------------------------------------------------------------
            'CALCULOS
            For Each CalcuNode As System.Xml.XmlNode In (aXMLEd.ChildNodes)
                If CalcuNode.Name.ToLower.Trim = "calculo" Then
                    Dim Tipo As cFormularioEventoCampo.eTipoEventoCampo = cUtilXML.IntAttribute(CalcuNode, "tipo", 0)
                    If TypeOf (aED) Is cCatalogFormularioElementoDiseno_SubFormulario Then
                        Dim aCalcu As New cCalculo_ParaDefinirUnSubformulario(aFormulario)
                        aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                        aED.Calculo_Onload = aCalcu
                    ElseIf TypeOf (aED) Is cCatalogFormularioElementoDiseno_Report Then
                        Dim aCalcu As New cCalculo_ParaDefinirUnReport(aFormulario)
                        aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                        aED.Calculo_Onload = aCalcu
                    ElseIf TypeOf (aED) Is cCatalogFormularioElementoDiseno Then
                        If aED.TipoElementoDiseno = eTipoElementoDiseno.Texto Or aED.TipoElementoDiseno = eTipoElementoDiseno.Imagen Then
                            If Tipo = cFormularioEventoCampo.eTipoEventoCampo.OnLoad Then
                                Dim aCalcu As New cCalculo_EtiquetaOnLoad(aFormulario)
                                aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                                aED.Calculo_Onload = aCalcu
                            ElseIf Tipo = cFormularioEventoCampo.eTipoEventoCampo.OnHover Then
                                Dim aCalcu As New cCalculo_ConFuncionesComoResultados(aFormulario)
                                aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                                aED.Calculo_OnHover = aCalcu
                            ElseIf Tipo = cFormularioEventoCampo.eTipoEventoCampo.Validate Then
                                Dim aCalcu As New cCalculo_ValidacionDeEtiqueta(aCom)
                                aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                                aED.Calculo_Validate = aCalcu
                            Else
                                Dim aCalcu As New cCalculo_ConFuncionesComoResultados(aFormulario)
                                aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                                aED.Calculo_OnClick = aCalcu
                            End If
                        ElseIf aED.TipoElementoDiseno = eTipoElementoDiseno.Html Then
                            Dim aCalcu As New cCalculo_ParaDefinirUnEdHTML(aFormulario)
                            aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                            aED.Calculo_Onload = aCalcu
                        ElseIf aED.TipoElementoDiseno = eTipoElementoDiseno.Iframe Then
                            Dim aCalcu As New cCalculo_ParaDefinirUnEdIFRAME(aFormulario)
                            aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                            aED.Calculo_Onload = aCalcu
                        ElseIf aED.TipoElementoDiseno = eTipoElementoDiseno.ApplicacionEmbebida Then
                            Dim aCalcu As New cCalculo_ParaDefinirUnEdIFRAME(aFormulario)
                            aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                            aED.Calculo_Onload = aCalcu
                        Else
                            Dim aCalcu As New cCalculo_ConFuncionesComoResultados(aFormulario)
                            aCalcu.LoadXXML(CalcuNode, aFormulario.Nombre, "_" & aED.Id)
                            aED.Calculo_Onload = aCalcu
                        End If
                    End If
                End If
            Next

            '   CALCULOS
            '---------------------------------------------------------------
            If SoloBotones AndAlso aED.Calculo_OnClick Is Nothing Then
                Return True
            End If

            If Not aFormulario._ElementosDiseno.Contains(aED.Id) Then
                aFormulario._ElementosDiseno.Add(aED, aED.Id)
            End If

            ' The element is added to the block even when an element with the same id was already
            ' in the form collection.
            If Not aBloqueOTabContenedor Is Nothing Then
                aBloqueOTabContenedor.AddED(aED, False)
            End If
            Return True
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aCom, "ElementoDisenoXFormulario_XMLDPLANV2", False)
        End Try
    End Function

#End Region
#Region "Metodos de extraccion de lo Subido"
    ''' <summary>
    ''' Writes the element's uploaded binary to the file Nombre. From schema V3 on it reads IMAGEN
    ''' from the schema archive table, keyed by schema id and the name "ed" plus the element id, and
    ''' only when the schema is stored in the database; any other location returns False. Before V3
    ''' it reads the DATOS column of the element row.
    ''' </summary>
    Public Function ExtractFichero(Nombre As String) As Boolean
        Try
            If MiCom.MiEsquemaXML.Version >= cSys_EsquemaXMLBase.eVersionEsquemaXML.V3 Then
                If Me.MiCom.MiEsquemaXML.TipoUb = cSys_EsquemaXMLBase.eTipoUbicacion.BDplan Then
                    Return Me.BaseDatos.LeerArchivo("SYS_ESQUEMAXML_ARCHIVO", "IMAGEN", "WHERE IDESQUEMA=" & MiCom.MiEsquemaXML.Id & " AND " & "NOMBRE=" & cUtilCadena.SQL("ed" + Me.Id, True, -1), Nombre, -1)
                Else
                    Return False
                End If
            Else
                ' The id is quoted only when it is not numeric, so numeric ids compare against the
                ' column as numbers.
                Dim WB As String = " WHERE ID=" & cUtilCadena.SQL(pId, Not IsNumeric(pId), -1)
                Return Me.BaseDatos.LeerArchivo(MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO, "DATOS", WB, Nombre, -1)
            End If
        Catch ex As Exception
            TrataError(ex, "ExtractFichero", "", False)
        End Try
    End Function
#End Region
#Region "FUNCIONES COMUNES En Puesto CLiente"
    ''' <summary>
    ''' Evaluates the label onload calculation and applies the result to both the ByRef arguments
    ''' and the override fields. Visible_ is first reset to True so that an earlier hidden result
    ''' does not persist when the calculation is missing or yields nothing. Calculo_Onload is cast
    ''' to the label onload type; another type throws and is only logged.
    ''' </summary>
    Public Overridable Sub Ejecuta_Calculo_OnLoad_ParaEtiqueta(ByRef Titulo As String, ByRef visibleByref As Boolean)
        Try
            Me.Visible_ = True
            Dim aCalculo As cCalculo_EtiquetaOnLoad = Me.Calculo_Onload
            If aCalculo Is Nothing Then Return
            If cUtilCadena.IsNull(aCalculo.StrCalculo) Then Return
            Dim Mensaje As String = String.Empty
            ' Forms running inside a process pass the process, so the calculation can see its
            ' values; plain forms pass Nothing.
            If TypeOf (Me.MiFormularioContenedor) Is cCatalogFormulario_Proceso Then
                aCalculo.ActualizarResultadoCalculo(Nothing, CType(Me.MiFormularioContenedor, cCatalogFormulario_Proceso).MiCatalogProceso, Me.MiFormularioContenedor, Mensaje, _Comunes.CDebugItem.eTipoCodigo.CampoCalculadoEnPuestoCliente, Me.TrazaParaDebug & TRAZA_ONLOAD)
            Else
                aCalculo.ActualizarResultadoCalculo(Nothing, Nothing, Me.MiFormularioContenedor, Mensaje, CDebugItem.eTipoCodigo.CampoCalculadoEnPuestoCliente, Me.TrazaParaDebug & TRAZA_ONLOAD)
            End If
            If aCalculo.Resultado Is Nothing Then Return
            ' A negative Visible in the result means "leave unchanged"; 0 or more is applied to
            ' both the element and the caller.
            If aCalculo.Resultado.Visible >= 0 Then
                Me.Visible_ = aCalculo.Resultado.Visible
                visibleByref = aCalculo.Resultado.Visible
            End If
            ' A calculated title is kept in pTituloXCalculo, so later reads of Titulo return it
            ' instead of the designed one.
            If aCalculo.Resultado.ModificarCampo Then
                Titulo = aCalculo.Resultado.Resultado
                Me.pTituloXCalculo = Titulo
            End If
            If Not cUtilCadena.IsNull(aCalculo.Resultado.CssClass) Then
                Me.pCssClassXCalculo = aCalculo.Resultado.CssClass
            End If
            ' Only Texto results carry a subtitle; for images the cast is skipped.
            If Me.TipoElementoDiseno = eTipoElementoDiseno.Texto Then
                If CType(aCalculo.Resultado, cCalculoResultado_ParaEtiqueta_Onload).ModificarSubtitulo Then
                    Me.pSubtituloXCalculo = CType(aCalculo.Resultado, cCalculoResultado_ParaEtiqueta_Onload).subtitulo
                End If
            End If
        Catch ex As Exception
            Me.TrataError(ex, "Ejecuta_Calculo_OnLoad_ParaEtiqueta", "", False)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the validate calculation and reports its message through MensajeError. A missing or
    ''' empty calculation passes, and it returns False only when an exception occurs, with the
    ''' exception message as error text.
    ''' </summary>
    Public Overridable Function Ejecuta_Calculo_Validate_ParaEtiqueta(ByRef MensajeError As String) As Boolean
        Try
            If Me.Calculo_Validate Is Nothing Then Return True
            If cUtilCadena.IsNull(Me.Calculo_Validate.StrCalculo) Then Return True
            MensajeError = String.Empty
            If TypeOf (Me.MiFormularioContenedor) Is cCatalogFormulario_Proceso Then
                Me.Calculo_Validate.ActualizarResultadoCalculo(Nothing, CType(Me.MiFormularioContenedor, cCatalogFormulario_Proceso).MiCatalogProceso, Me.MiFormularioContenedor, MensajeError, CDebugItem.eTipoCodigo.CampoCalculadoEnPuestoCliente, Me.TrazaParaDebug & TRAZA_ONCLICK)
            Else
                Me.Calculo_Validate.ActualizarResultadoCalculo(Nothing, Nothing, Me.MiFormularioContenedor, MensajeError, CDebugItem.eTipoCodigo.CampoCalculadoEnPuestoCliente, Me.TrazaParaDebug & TRAZA_ONCLICK)
            End If
            Return True
        Catch ex As Exception
            Me.TrataError(ex, "Ejecuta_Calculo_Validate_ParaEtiqueta", "", False)
            MensajeError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the HTML produced by the onload calculation, or an empty string for non-Html
    ''' elements, a missing calculation or an exception; the cast to the HTML calculation type
    ''' throws, and so yields empty, when another calculation type is stored.
    ''' </summary>
    Public Overridable Function Ejecuta_Calculo_OnLoad_ParaHTML() As String
        Try
            If Me.TipoElementoDiseno <> eTipoElementoDiseno.Html Then Return String.Empty
            Dim aCalculo As cCalculo_ParaDefinirUnEdHTML = Me.Calculo_Onload
            If aCalculo Is Nothing Then Return String.Empty
            Dim Mensaje As String = String.Empty
            If TypeOf (Me.MiFormularioContenedor) Is cCatalogFormulario_Proceso Then
                aCalculo.ActualizarResultadoCalculo(Nothing, CType(Me.MiFormularioContenedor, cCatalogFormulario_Proceso).MiCatalogProceso, Me.MiFormularioContenedor, Mensaje, _Comunes.CDebugItem.eTipoCodigo.CatalogFormularioDiseñoEnHTML, Me.TrazaParaDebug & " " & TRAZA_ONLOAD)
            Else
                aCalculo.ActualizarResultadoCalculo(Nothing, Nothing, Me.MiFormularioContenedor, Mensaje, CDebugItem.eTipoCodigo.CatalogFormularioDiseñoEnHTML, Me.TrazaParaDebug & " " & TRAZA_ONLOAD)
            End If
            Return aCalculo.Resultado.Resultado
        Catch ex As Exception
            Me.TrataError(ex, "Ejecuta_Calculo_OnLoad_ParaHTML", "", False)
            Return String.Empty
        End Try
    End Function
#End Region
#Region "Funciones de ajax"
    ''' <summary>
    ''' Produces a JavaScript statement that refreshes the element in the browser. Texto elements
    ''' are recalculated only if SoyObjetoDeCalculo_Asincrono says so, then split into icon and text
    ''' and sent with visibility, CSS and icon classes to set_cEDLabel. Html elements send their
    ''' recalculated markup to set_cEDHTML. Other types, and labels that are not async targets,
    ''' return an empty string.
    ''' </summary>
    Public Overridable Function EjecutarCalculoOnlLoadParaAjax() As String
        Try
            Me.AjaxJSInfoNombreControl = Me.Nombre
            Select Case Me.TipoElementoDiseno
                Case eTipoElementoDiseno.Texto
                    If Not Me.SoyObjetoDeCalculo_Asincrono(String.Empty) Then Return String.Empty
                    Dim aTitulo As String = Me.Titulo
                    Dim aVisible As Boolean = Me.Visible_
                    Me.Ejecuta_Calculo_OnLoad_ParaEtiqueta(aTitulo, aVisible)
                    Dim aTexto As String = String.Empty
                    Dim aIcono As String = String.Empty
                    ' Reads Titulo after the calculation, so the calculated title is the one split
                    ' into icon and text.
                    cUtilCaracteresEspeciales.Grupo_Icono_Idioma(Me.MiCom, Me.Titulo, aIcono, aTexto)
                    If cUtilCadena.IsNotNull(aIcono) Then aIcono = cAppIco.UrlIcoXId(aIcono, Me.MiCom)
                    Dim aStr As String = "set_cEDLabel(" & cUtilCadena.Str2JavascriptParametro(Me.AjaxJSInfoNombreControl, "'") & "," & cUtilCadena.Str2JavascriptParametro(aTexto, "'") & "," &
                        cUtilCadena.Str2JavascriptParametro(aIcono, "'") & "," & IIf(Me.Visible_, "true", "false") & "," &
                        cUtilCadena.Str2JavascriptParametro(Me.CssClass_Actual, "'") & "," &
                        cUtilCadena.Str2JavascriptParametro(" PWicono PWicono_usuario ", "'") &
                        ");"
                    Return aStr
                Case eTipoElementoDiseno.Html

                    Return "set_cEDHTML(" & cUtilCadena.Str2JavascriptParametro(Me.AjaxJSInfoNombreControl, "'") & "," & cUtilCadena.Str2JavascriptParametro(Me.Ejecuta_Calculo_OnLoad_ParaHTML(), "'") & ");"
                Case Else
                    Return String.Empty
            End Select
        Catch ex As Exception
            ' Errors become a JavaScript alert statement instead of an exception, so the caller
            ' always gets script text back.
            Return "alert(" & cUtilCadena.Str2JavascriptParametro(ex.Message, "'") & ")"
        End Try
    End Function
#End Region
#Region "Controles"
    ''' <summary>
    ''' Debug label: the container form's trace, then " (ED=7)" for element 7, then the current
    ''' title and a line break.
    ''' </summary>
    Public Overridable ReadOnly Property TrazaParaDebug As String
        Get
            Dim Resultado As String = String.Empty
            If Not Me.MiFormularioContenedor Is Nothing Then Resultado &= Me.MiFormularioContenedor.TrazaParaDebug
            Resultado &= " (ED=" & Me.Id & ")" & Me.Titulo & vbCrLf
            Return Resultado
        End Get
    End Property
    ''' <summary>
    ''' Runs the click calculation and returns it only if it produced functions, which the caller
    ''' then executes. Otherwise it returns Nothing, and when the call is token-driven and the
    ''' calculation left no message it sets a default message. It requires MiFormularioContenedor,
    ''' which it dereferences for the trace text.
    ''' </summary>
    Public Function EjecutarInterna_EtiquetaClick(ByVal EsToken As Boolean, ByRef Mensaje As String) As cCalculo_ConFuncionesComoResultados
        Try
            Dim aCalculo As cCalculo_ConFuncionesComoResultados = Me.Calculo_OnClick
            If aCalculo Is Nothing Then Mensaje = "¬Calculo sin resultado." : Return Nothing
            aCalculo.ActualizarResultadoCalculo(Nothing, Nothing, Me.MiFormularioContenedor, Mensaje, CDebugItem.eTipoCodigo.CampoCalculadoEnPuestoCliente, Me.MiFormularioContenedor.Nombre & ".Label " & Me.Id & "->OnClick")
            If Not aCalculo.ContieneFunciones Then
                If cUtilCadena.IsNull(Mensaje) And EsToken Then Mensaje = "¬Calculo sin resultado."
                Return Nothing
            Else
                Return aCalculo
            End If
        Catch ex As Exception
            Me.TrataError(ex, "EjecutarInterna_EtiquetaClick", "", False)
            Return Nothing
        End Try
    End Function
#End Region
#Region "Coleccion De Elementos Diseno"
    ''' <summary>
    ''' Maps a stored type to its class: subform, report, iframe and embedded application have
    ''' subtypes, and all other values, including unknown numbers, get the base class. The type is
    ''' written back on the instance, and any failure in a constructor returns Nothing.
    ''' </summary>
    Public Shared Function GetApropateElementodiseno(acom As cComunArea, aTipo As cCatalogFormularioElementoDiseno.eTipoElementoDiseno) As cCatalogFormularioElementoDiseno
        Try
            Dim resultado As cCatalogFormularioElementoDiseno = Nothing
            Select Case aTipo
                Case eTipoElementoDiseno.SubFormulario
                    resultado = New cCatalogFormularioElementoDiseno_SubFormulario(acom)
                Case eTipoElementoDiseno.Report
                    resultado = New cCatalogFormularioElementoDiseno_Report(acom)
                Case eTipoElementoDiseno.Iframe
                    resultado = New cCatalogFormularioElementoDiseno_Iframe(acom)
                Case eTipoElementoDiseno.ApplicacionEmbebida
                    resultado = New cCatalogFormularioElementoDiseno_EmbedApp(acom)
                Case Else
                    resultado = New cCatalogFormularioElementoDiseno(acom)
            End Select
            resultado.TipoElementoDiseno = aTipo
            Return resultado
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region
#Region "Propiedades"
    ''' <summary>
    ''' Builds the designer property list. It starts from the defaults for design elements, then
    ''' overlays the stored advanced values; keys the defaults lack are kept as editable text
    ''' properties in a separate group. It fills the CFDED_ entries from the element's fields and
    ''' calculations, removes entries that do not apply to the element type, and keeps either the
    ''' responsive or the fixed height entry. MiFormularioContenedor must be set.
    ''' </summary>
    Public Overridable ReadOnly Property Todas_Las_Propiedades_Posibles As cListaDePropiedades
        Get
            Dim resultado As New cListaDePropiedades
            ' The list created on the previous line is replaced here by the defaults.
            resultado = PropiedadesAvanzadas.Todas_Las_Propiedades_Posibles_XDefecto(MiCom)
            'ARreglar propiedades no soportadas

            For Each aClave As String In PropiedadesAvanzadas.Keys
                Dim aItem As cPropiedad = PropiedadesAvanzadas.Item(aClave)
                If resultado.Contains(aClave) Then
                    resultado.Item(aClave).ValorReal = aItem.Valor
                Else
                    Dim nw As New cPropiedadAvanzada(aItem.Nombre)
                    nw.ValorReal = aItem.Valor
                    nw.TipoValor = cPropiedad.eTipoValor.Texto
                    nw.ModificableXDisenio = True
                    nw.Titulo = aItem.Nombre
                    nw.Descripcion = "¬Propiedad no soportada en esta versión de Plan"
                    nw.Grupo = "¬No soportada"
                    resultado.Add(nw)
                End If
            Next
            '
            resultado.Item("CFDED_FORMULARIO").ValorReal = Me.MiFormularioContenedor.Nombre
            resultado.Item("CFDED_ID").ValorReal = Me.Id
            resultado.Item("CFDED_CATALOGELEMENTODISENO").ValorReal = CInt(Me.TipoElementoDiseno).ToString
            If Not Me.MiTabBloqueContenedor Is Nothing Then
                resultado.Item("CFDED_CATALOGFORMULARIOTAB").ValorReal = Me.MiTabBloqueContenedor.Id
            End If
            resultado.Item("CFDED_TITULO").ValorReal = Me.Titulo
            resultado.Item("CFDED_WIDTH").ValorReal = CStr(Me.Width)
            Dim ValoresParaCombo As Global.System.Collections.Generic.SortedList(Of String, String)
            Dim Sel As _Comunes.cSelect_

            ' The CSS combo is extended with the classes returned for "ED" only when the query
            ' returns rows; the select is closed whenever it exists.
            Sel = cSQLDesigner.GetListaCss(Me.MiCom, "ED")
            If (Not Sel Is Nothing) AndAlso Sel.Count > 0 Then
                ValoresParaCombo = resultado.Item("CFDED_CSSCLASS").ValoresParaCombo
                resultado.Item("CFDED_CSSCLASS").ValoresParaCombo = _Comunes.cUtilSortedList.GetListFromSelect(Sel, ValoresParaCombo)
            End If
            If Not Sel Is Nothing Then Sel.Close()
            resultado.Item("CFDED_CSSCLASS").ValorReal = pCssClass
            resultado.Item("CFDED_MSJCONFIRM").ValorReal = Me.Msjconfirm
            resultado.Item("CFDED_MSJAYUDA").ValorReal = Me.MsjAyuda
            '
            If Not Me.Calculo_Onload Is Nothing Then resultado.Item("CFDED_CALC_LOAD").ValorReal = Me.Calculo_Onload.StrCalculo
            If Me.TipoElementoDiseno = eTipoElementoDiseno.Texto Then
                ' Help texts describe the column layout each calculation's SELECT must return for
                ' this element type.
                CType(resultado.Item("CFDED_CALC_LOAD"), cPropiedad_Calculo).MsjAyuda = "SELECT [Visible = 1/0] , '[Texto de etiqueta/botón]' , '[CssClass]' , '[Subtitulo]' "
            ElseIf Me.TipoElementoDiseno = eTipoElementoDiseno.Html Then
                CType(resultado.Item("CFDED_CALC_LOAD"), cPropiedad_Calculo).MsjAyuda = "SELECT 'HTML' "
            ElseIf Me.TipoElementoDiseno = eTipoElementoDiseno.SubFormulario Then
                CType(resultado.Item("CFDED_CALC_LOAD"), cPropiedad_Calculo).MsjAyuda = "SELECT 'Nombre Formulario' [, &lt;Id formulario&gt;] [, 'SL/W'] [, &lt;PadreId&gt;] "
            End If

            If Not Me.Calculo_OnClick Is Nothing Then resultado.Item("CFDED_CALC_CLICK").ValorReal = Me.Calculo_OnClick.StrCalculo
            If Me.TipoElementoDiseno = eTipoElementoDiseno.Texto Then
                CType(resultado.Item("CFDED_CALC_CLICK"), cPropiedad_Calculo).MsjAyuda = "SELECT [Acción a realizar]"
            End If
            If Not Me.Calculo_OnHover Is Nothing Then resultado.Item("CFDED_CALC_HOVER").ValorReal = Me.Calculo_OnHover.StrCalculo
            If Not Me.Calculo_Validate Is Nothing Then resultado.Item("CFDED_CALC_VALIDATE").ValorReal = Me.Calculo_Validate.StrCalculo
            '
            Select Case Me.TipoElementoDiseno
                Case eTipoElementoDiseno.Html
                    pAuxPropiedadesQueNoAplicanHTML(resultado)
                Case eTipoElementoDiseno.Imagen
                    pAuxPropiedadesQueNoAplicanImagen(resultado)
                Case eTipoElementoDiseno.Linea
                    pAuxPropiedadesQueNoAplicanLinea(resultado)
                Case eTipoElementoDiseno.Texto
                    pAuxPropiedadesQueNoAplicanTexto(resultado)
            End Select
            ' Responsive forms expose the column span and the Height value as RHEIGHT; fixed
            ' layouts expose Height as HEIGHT and drop both the span and RHEIGHT.
            If Me.MiFormularioContenedor.PA_Responsive Then
                resultado.Item("CFDED_NCOL").ValorReal = CStr(Me.NCol.NcolLg)
                resultado.Item("CFDED_RHEIGHT").ValorReal = CStr(Me.Height)
                resultado.Remove("CFDED_HEIGHT")
            Else
                resultado.Remove("CFDED_NCOL")
                resultado.Item("CFDED_HEIGHT").ValorReal = CStr(Me.Height)
                resultado.Remove("CFDED_RHEIGHT")
            End If
            Return resultado
        End Get
    End Property
    ''' <summary>
    ''' Html elements keep their title, CSS, help text and onload calculation, but lose click,
    ''' hover, validate, confirmation and data entries.
    ''' </summary>
    Private Sub pAuxPropiedadesQueNoAplicanHTML(P As cListaDePropiedades)
        P.Remove("waitscreen")
        P.Remove("ajustariframe")
        P.Remove("touch")
        P.Remove("disabled_sl")
        P.Remove("CFDED_MSJCONFIRM")
        P.Remove("CFDED_CALC_CLICK")
        P.Remove("CFDED_CALC_HOVER")
        P.Remove("CFDED_CALC_VALIDATE")
        P.Remove("CFDED_DATOS")
        P.Remove("SUBTITLE")
    End Sub
    ''' <summary>
    ''' Images lose all text, CSS and calculation properties, keeping mainly the layout entries.
    ''' </summary>
    Private Sub pAuxPropiedadesQueNoAplicanImagen(P As cListaDePropiedades)
        P.Remove("waitscreen")
        P.Remove("ajustariframe")
        P.Remove("touch")
        P.Remove("disabled_sl")
        P.Remove("CFDED_MSJCONFIRM")
        P.Remove("CFDED_MSJAYUDA")
        P.Remove("CFDED_TITULO")
        P.Remove("CFDED_CSSCLASS")
        P.RemoveGroup("¬Calculos")
        P.Remove("cfcolumn_visible")
        P.Remove("SUBTITLE")
    End Sub
    Private Sub pAuxPropiedadesQueNoAplicanLinea(P As cListaDePropiedades)
        P.Remove("waitscreen")
        P.Remove("ajustariframe")
        P.Remove("touch")
        P.Remove("disabled_sl")
        P.Remove("CFDED_MSJCONFIRM")
        P.Remove("CFDED_MSJAYUDA")
        P.Remove("CFDED_DATOS")
        P.Remove("cfcolumn_visible")
        P.Remove("SUBTITLE")
        P.RemoveGroup("¬Calculos")
    End Sub
    ''' <summary>
    ''' Texto elements keep everything except the data entry.
    ''' </summary>
    Private Sub pAuxPropiedadesQueNoAplicanTexto(P As cListaDePropiedades)
        P.Remove("CFDED_DATOS")
    End Sub
    ''' <summary>
    ''' Applies an edited calculation property. An empty value marks it deleted. Otherwise it is
    ''' marked new, unless the matching calculation already has text, in which case it is marked
    ''' modified and updated in place. A missing or empty calculation is replaced by a fresh object
    ''' of the slot's type. The property then saves itself against this element, and its Save result
    ''' is returned.
    ''' </summary>
    Public Overrides Function ModificarPropiedad_Calculo(P As cPropiedad) As Boolean
        Dim calc As cPropiedad_CalculoED = CType(P, cPropiedad_CalculoED)
        calc.CatalogFormularioDesigner = Me.MiFormularioContenedor.Nombre
        If cUtilCadena.IsNull(calc.Valor) Then
            calc.Estado = eEstadoModificacion.Eliminado
        Else
            calc.Estado = eEstadoModificacion.Nuevo
            ' Event types other than the four handled here still get the Nuevo state and are
            ' saved, with no in-memory calculation changed.
            Select Case calc.TipoEvento
                Case cFormularioEventoCampo.eTipoEventoCampo.OnLoad
                    If Not Me.Calculo_Onload Is Nothing AndAlso Not cUtilCadena.IsNull(Me.Calculo_Onload.StrCalculo) Then
                        calc.Estado = eEstadoModificacion.Modificado
                        Me.Calculo_Onload.StrCalculo = calc.Valor
                    Else
                        Dim aC As New cCalculo_ElementoDiseno(Me.MiFormularioContenedor)
                        aC.StrCalculo = calc.Valor
                        Me.Calculo_Onload = aC
                    End If
                Case cFormularioEventoCampo.eTipoEventoCampo.OnCLick
                    If Not Me.Calculo_OnClick Is Nothing AndAlso Not cUtilCadena.IsNull(Me.Calculo_OnClick.StrCalculo) Then
                        calc.Estado = eEstadoModificacion.Modificado
                        Me.Calculo_OnClick.StrCalculo = calc.Valor
                    Else
                        Dim aC As New cCalculo_ConFuncionesComoResultados(Me.MiFormularioContenedor)
                        aC.StrCalculo = calc.Valor
                        Me.Calculo_OnClick = aC
                    End If
                Case cFormularioEventoCampo.eTipoEventoCampo.Validate
                    If Not Me.Calculo_Validate Is Nothing AndAlso Not cUtilCadena.IsNull(Me.Calculo_Validate.StrCalculo) Then
                        calc.Estado = eEstadoModificacion.Modificado
                        Me.Calculo_Validate.StrCalculo = calc.Valor
                    Else
                        Dim aC As New cCalculo_ValidacionDeEtiqueta(Me.MiCom)
                        aC.StrCalculo = calc.Valor
                        Me.Calculo_Validate = aC
                    End If
                Case cFormularioEventoCampo.eTipoEventoCampo.OnHover
                    If Not Me.Calculo_OnHover Is Nothing AndAlso Not cUtilCadena.IsNull(Me.Calculo_OnHover.StrCalculo) Then
                        calc.Estado = eEstadoModificacion.Modificado
                        Me.Calculo_OnHover.StrCalculo = calc.Valor
                    Else
                        Dim aC As New cCalculo_ConFuncionesComoResultados(Me.MiFormularioContenedor)
                        aC.StrCalculo = calc.Valor
                        Me.Calculo_OnHover = aC
                    End If
            End Select
        End If
        Return calc.Save(Me)
    End Function
    ''' <summary>
    ''' Writes one directly stored property to its column of this element's row. Numeric properties
    ''' with a non-numeric value return False before any database work. The row is matched by
    ''' CInt(Id), so the element must already have a numeric id.
    ''' </summary>
    Public Overrides Function ModificarPropiedad_CFD(P As cPropiedad) As Boolean
        Dim Q As _Comunes.cQueryGen = Me.NewQueryGen
        Q.Table = Me.MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO
        Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Update
        Select Case P.Nombre.ToUpper
            Case "CFDED_TITULO" : Q.AddValue("P", P.Valor, _Comunes.cQueryGen.eTipoDato.Caracteres, "TITULO")
            Case "CFDED_RHEIGHT" : If Not IsNumeric(P.Valor) Then Return False Else Q.AddValue("P", CInt(P.Valor), _Comunes.cQueryGen.eTipoDato.Entero, "RHEIGHT")
            Case "CFDED_CATALOGELEMENTODISENO" : If Not IsNumeric(P.Valor) Then Return False Else Q.AddValue("P", CInt(P.Valor), _Comunes.cQueryGen.eTipoDato.Entero, "CATALOGELEMENTODISENO")
            Case "CFDED_MSJCONFIRM" : Q.AddValue("P", P.Valor, _Comunes.cQueryGen.eTipoDato.Caracteres, "MSJCONFIRM")
            Case "CFDED_CSSCLASS" : Q.AddValue("P", P.Valor, _Comunes.cQueryGen.eTipoDato.Caracteres, "CSSCLASS")
            Case "CFDED_MSJAYUDA", "msjayuda" : Q.AddValue("P", P.Valor, _Comunes.cQueryGen.eTipoDato.Caracteres, "MSJAYUDA")
        End Select


        Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("ID"), _Comunes.cQueryGen.eTipoCond.Igual, Q.AddParam(New _Comunes.cQueryGen.cParam("C", CInt(Me.Id), _Comunes.cQueryGen.eTipoDato.Entero))))
        Q.Build_And_Execute_Update()
        '--
        Return True

    End Function

    ''' <summary>
    ''' Overload that ignores its first argument; IncrementNcolumns reaches it with Save(False,
    ''' False).
    ''' </summary>
    Public Overridable Function Save(NoseUsa As String, InTransaction As Boolean) As String
        Return Me.Save(InTransaction)
    End Function

    ''' <summary>
    ''' A numeric id means the row exists and is updated; anything else, such as the empty id from
    ''' CrearNewED, inserts. It returns the id, which Insert_RESP has replaced by the new one, or
    ''' the text "False" when an exception escapes.
    ''' </summary>
    Public Overridable Function Save(InTransaction As Boolean) As String
        Try
            If IsNumeric(Me.Id) Then
                Me.Update(InTransaction)
            Else
                Me.Insert(InTransaction)
            End If
            Return Me.Id
        Catch ex As Exception
            TrataError(ex, "Save", "", False)
            Return CStr(False)
        End Try
    End Function
    ''' <summary>
    ''' Responsive forms insert a row; for fixed layouts Insert_PA writes nothing and returns the
    ''' current id.
    ''' </summary>
    Public Overridable Function Insert(Intransaction As Boolean) As Boolean
        If Me.MiFormularioContenedor.PA_Responsive Then
            Return Insert_RESP(Intransaction)
        Else
            Return Insert_PA(Intransaction)
        End If
    End Function
    Public Overridable Function Insert_PA(intransaction As Boolean) As String
        Return Me.Id
    End Function
    ''' <summary>
    ''' Inserts a row with the shared column values plus block, type and lowercased form name, then
    ''' adopts the generated id. A title starting with the language marker is also registered as a
    ''' system string under that id, inside the same transaction. On failure it rolls back its own
    ''' transaction and returns an empty string, leaving pId unchanged.
    ''' </summary>
    Public Overridable Function Insert_RESP(intransaction As Boolean) As String
        Try
            Dim NewId As String
            If Not intransaction Then BaseDatos.BeginTransaction()
            '---------------------------------------------------
            'Preparo el querygen(Insert_RESP)
            Dim Q As _Comunes.cQueryGen = Me.pPrepareQueryGenToUpdateOrInsert(_Comunes.cQueryGen.eTipoOperacion.Insert)
            If Not Me.MiTabBloqueContenedor Is Nothing Then
                If IsNumeric(Me.MiTabBloqueContenedor.Id) Then Q.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PBLOQUE", CInt(Me.MiTabBloqueContenedor.Id), _Comunes.cQueryGen.eTipoDato.Entero, "BLOQUE"))
            End If
            Q.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PTIPO", CInt(Me.TipoElementoDiseno), _Comunes.cQueryGen.eTipoDato.Entero, "CATALOGELEMENTODISENO"))
            Q.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PFORMULARIO", Me.MiFormularioContenedor.Nombre.ToLower.Trim, _Comunes.cQueryGen.eTipoDato.Caracteres, "FORMULARIO"))
            '---------------------------------------------------
            Q.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.cCatalogFormularioElementoDiseno
            Q.DbgInfo = Me.DbgInfo("INSERT_ED_RESP", Me.MiFormularioContenedor.Nombre)
            NewId = Q.Build_And_Execute_Insert_And_GetId("ID")
            ' Titulo is read here, so a calculated title would be the one stored.
            If Me.Titulo.StartsWith(cUtilCaracteresEspeciales.INDICADOR_IDIOMA) Then cSQLDesigner.InsertSysCadena(Me.BaseDatos, Me.Titulo, NewId)
            If Not intransaction Then BaseDatos.CommitTransaction()
            pId = NewId
        Catch ex As Exception
            If Not intransaction Then BaseDatos.rollbacktransaction()
            TrataError(ex, "Insert_ED_RESP", "", False) : Return String.Empty
        End Try
        Return Id
    End Function
    ''' <summary>
    ''' Updates this element's row with the shared column values; responsive forms also add BLOQUE
    ''' through Update_RESP. The transaction is opened and committed here only when the caller is
    ''' not already in one, and failures roll it back and are logged without rethrowing.
    ''' </summary>
    Public Overridable Function Update(Intransaction As Boolean) As Boolean
        Try

            If Not Intransaction Then BaseDatos.BeginTransaction()
            Dim Q As _Comunes.cQueryGen = Me.pPrepareQueryGenToUpdateOrInsert(_Comunes.cQueryGen.eTipoOperacion.Update)
            If Me.MiFormularioContenedor.PA_Responsive Then
                Me.Update_RESP(Q)
            Else
                Me.Update_PA(Q)
            End If
            Q.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.AndConj
            ' The id is always quoted in this condition.
            Q.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("ID=" & cUtilCadena.SQL(Me.Id, True, -1)))
            Q.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.cCatalogFormularioElementoDiseno
            Q.DbgInfo = Me.DbgInfo("Update_ED", Me.MiFormularioContenedor.Nombre, Me.Id)
            Q.Build_And_Execute_Update()
            If Not Intransaction Then BaseDatos.CommitTransaction()
        Catch ex As Exception
            If Not Intransaction Then BaseDatos.rollbacktransaction()
            TrataError(ex, "Update", "", False)
        End Try
    End Function

    Public Overridable Sub Update_PA(Q As _Comunes.cQueryGen)
    End Sub

    ''' <summary>
    ''' Adds the block column to the update when the block has a numeric id; without a block, BLOQUE
    ''' is left out and keeps its stored value.
    ''' </summary>
    Public Overridable Sub Update_RESP(Q As _Comunes.cQueryGen)
        Try
            Dim sIdTAb As String = String.Empty
            If Me.MiTabBloqueContenedor Is Nothing And Not Me.MiTab Is Nothing Then
                sIdTAb = Me.MiTab.Id
            ElseIf Not Me.MiTabBloqueContenedor Is Nothing Then
                sIdTAb = Me.MiTabBloqueContenedor.Id
            End If
            If Not Me.MiTabBloqueContenedor Is Nothing Then
                If IsNumeric(Me.MiTabBloqueContenedor.Id) Then Q.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PBLOQUE", CInt(Me.MiTabBloqueContenedor.Id), _Comunes.cQueryGen.eTipoDato.Entero, "BLOQUE"))
            End If
        Catch ex As Exception
            TrataError(ex, "Update_ED_RESP", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Converts a fixed-layout row to responsive form by writing only the responsive columns that
    ''' exist in the data model (order, span, first-in-line, responsive height) plus block and tab.
    ''' The tab is set to NULL when there is none. It returns the id whether or not the update
    ''' succeeded.
    ''' </summary>
    Public Overridable Function Save_PA2RESP(InTransaction As Boolean) As String
        Try
            If Not InTransaction Then BaseDatos.BeginTransaction()
            '---------------------------------------------------
            'Preparo el querygen(Insert/)
            Dim Q As _Comunes.cQueryGen = NewQueryGen()
            Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Update
            Q.Table = Me.MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO
            If Me.MiCom.DataModel.Existe(MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO, "RORDEN") Then Q.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PORDEN", Me.Orden, _Comunes.cQueryGen.eTipoDato.Entero, "RORDEN"))
            If Me.MiCom.DataModel.Existe(MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO, "NCOL") Then Q.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PNCOL", Me.NCol.NcolLg, _Comunes.cQueryGen.eTipoDato.Entero, "NCOL"))
            If Me.MiCom.DataModel.Existe(MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO, "PRIMEROENLINEA") Then Q.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PPRIEL", IIf(Me.PrimeroenLinea, 1, 0), _Comunes.cQueryGen.eTipoDato.Entero, "PRIMEROENLINEA"))
            If Me.MiCom.DataModel.Existe(MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO, "RHEIGHT") Then Q.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PRHEIGHT", Me.pHeightRESP, _Comunes.cQueryGen.eTipoDato.Entero, "RHEIGHT"))
            If Not Me.MiTabBloqueContenedor Is Nothing Then
                If IsNumeric(Me.MiTabBloqueContenedor.Id) Then Q.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PBLOQUE", CInt(Me.MiTabBloqueContenedor.Id), _Comunes.cQueryGen.eTipoDato.Entero, "BLOQUE"))
            End If
            If Not Me.MiTab Is Nothing Then
                Q.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PTTAB", CInt(Me.MiTab.Id), _Comunes.cQueryGen.eTipoDato.Entero, "CATALOGFORMULARIOTAB"))
            Else
                Q.Values.Add(New _Comunes.cQueryGen.cParam2Insert_Expr(New _Comunes.cQueryGen.cExpNull(), "CATALOGFORMULARIOTAB"))
            End If

            '---------------------------------------------------
            Q.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.AndConj
            ' Unlike Update, the id here is not quoted.
            Q.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("ID=" & cUtilCadena.SQL(Me.Id, False, -1)))
            Q.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.cCatalogFormularioElementoDiseno
            Q.DbgInfo = Me.DbgInfo("Update_ED", Me.MiFormularioContenedor.Nombre, Me.Id)
            Q.Build_And_Execute_Update()
            If Not InTransaction Then BaseDatos.CommitTransaction()
        Catch ex As Exception
            If Not InTransaction Then BaseDatos.rollbacktransaction()
            TrataError(ex, "Update", "", False)
        End Try
        Return Me.Id
    End Function

    ''' <summary>
    ''' Builds the values shared by insert and update: title, font, colour, CSS, messages, margins,
    ''' anchors, layout, both heights and tab. Optional columns are added only if the data model has
    ''' them, so older schemas still accept the statement. The colour becomes NULL without a font
    ''' object, and the tab becomes NULL without a resolvable tab. No WHERE clause is set; callers
    ''' add it.
    ''' </summary>
    Protected Function pPrepareQueryGenToUpdateOrInsert(aTipoOperacion As _Comunes.cQueryGen.eTipoOperacion) As _Comunes.cQueryGen
        Dim resultado As _Comunes.cQueryGen = Me.BaseDatos.NewQueryGenerator()
        resultado.TipoOperacion = aTipoOperacion
        resultado.Table = Me.MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO
        ' Titulo, not pTitulo, is stored, so a calculated title at save time replaces the designed
        ' one.
        resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PTIT", Me.Titulo, _Comunes.cQueryGen.eTipoDato.Caracteres, "TITULO"))
        resultado.Values.Add(_Comunes.cQueryGen._Param2Insert_Str(Me.strFontElement, "FONTELEM"))
        If Not Me.FontInfo Is Nothing Then
            resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PCOLORELEM", Me.FontInfo.int_FontColor, _Comunes.cQueryGen.eTipoDato.Entero, "COLORELEM"))
        Else
            resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert_Expr(New _Comunes.cQueryGen.cExpNull(), "COLORELEM"))
        End If
        If Me.MiCom.DataModel.Existe(MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO, "CSSCLASS") Then resultado.Values.Add(_Comunes.cQueryGen._Param2Insert_Str(Me.pCssClass, "CSSCLASS"))
        If Me.MiCom.DataModel.Existe(MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO, "MSJCONFIRM") Then resultado.Values.Add(_Comunes.cQueryGen._Param2Insert_Str(Me.Msjconfirm, "MSJCONFIRM"))
        If Me.MiCom.DataModel.Existe(MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO, "MSJAYUDA") Then resultado.Values.Add(_Comunes.cQueryGen._Param2Insert_Str(Me.MsjAyuda, "MSJAYUDA"))
        resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PTOP", Me.Top, _Comunes.cQueryGen.eTipoDato.Entero, "DISTELEMTOP"))
        resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PBOTTOM", Me.Bottom, _Comunes.cQueryGen.eTipoDato.Entero, "DISTELEMBOTTOM"))
        resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PRIGHT", Me.Right, _Comunes.cQueryGen.eTipoDato.Entero, "DISTELEMRIGHT"))
        resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PLEFT", Me.Left, _Comunes.cQueryGen.eTipoDato.Entero, "DISTELEMLEFT"))
        resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PBLOQUEOELEMTOP", IIf(Me.BloqueoElementTop, 1, 0), _Comunes.cQueryGen.eTipoDato.Entero, "BLOQUEOELEMTOP"))
        resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PBLOQUEOELEMBOTTOM", IIf(Me.BloqueoElementBottom, 1, 0), _Comunes.cQueryGen.eTipoDato.Entero, "BLOQUEOELEMBOTTOM"))
        resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PBLOQUEOELEMRIGHT", IIf(Me.BloqueoElementRight, 1, 0), _Comunes.cQueryGen.eTipoDato.Entero, "BLOQUEOELEMRIGHT"))
        resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PBLOQUEOELEMLEFT", IIf(Me.BloqueoElementLeft, 1, 0), _Comunes.cQueryGen.eTipoDato.Entero, "BLOQUEOELEMLEFT"))
        If Me.MiCom.DataModel.Existe(MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO, "RORDEN") Then resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PORDEN", Me.Orden, _Comunes.cQueryGen.eTipoDato.Entero, "RORDEN"))
        If Me.MiCom.DataModel.Existe(MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO, "NCOL") Then resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PNCOL", Me.NCol.NcolLg, _Comunes.cQueryGen.eTipoDato.Entero, "NCOL"))
        If Me.MiCom.DataModel.Existe(MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO, "PRIMEROENLINEA") Then resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PPRIEL", IIf(Me.PrimeroenLinea, 1, 0), _Comunes.cQueryGen.eTipoDato.Entero, "PRIMEROENLINEA"))
        resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PWIDTH", Me.Width, _Comunes.cQueryGen.eTipoDato.Entero, "WIDTH"))
        resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PHEIGHT", Me.pHeightPA, _Comunes.cQueryGen.eTipoDato.Entero, "HEIGHT"))
        If Me.MiCom.DataModel.Existe(MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO, "RHEIGHT") Then resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PRHEIGHT", Me.pHeightRESP, _Comunes.cQueryGen.eTipoDato.Entero, "RHEIGHT"))
        If Not Me.MiTab Is Nothing Then
            resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PTTAB", CInt(Me.MiTab.Id), _Comunes.cQueryGen.eTipoDato.Entero, "CATALOGFORMULARIOTAB"))
        Else
            resultado.Values.Add(New _Comunes.cQueryGen.cParam2Insert_Expr(New _Comunes.cQueryGen.cExpNull(), "CATALOGFORMULARIOTAB"))
        End If

        Return resultado
    End Function
    '
    Public Overridable Function Delete(intransaction As Boolean) As Boolean
        Try
            If Not intransaction Then BaseDatos.BeginTransaction()
            Dim p As _Comunes.cQueryGen.cParam = New _Comunes.cQueryGen.cParam("PID", Me.Id, _Comunes.cQueryGen.eTipoDato.Entero)
            Dim Q As _Comunes.cQueryGen = BaseDatos.NewQueryGenerator()
            Q.Table = Me.MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO_PA
            Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Delete
            Q.Parameters.Add(p)
            Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("EDID"), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpParameter(p)))
            Q.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.cCatalogFormularioElementoDiseno
            Q.DbgInfo = Me.DbgInfo("Delete_EDPA", "EDID=" & cUtilCadena.SQL(Me.Id, False, -1))
            Q.Build_And_Execute_Delete()

            Q = BaseDatos.NewQueryGenerator()
            cSQLDesigner.DeleteCalculo(Me.MiCom, Q, Me.MiFormularioContenedor.Nombre, "_" & Me.Id, cFormularioEventoCampo.eTipoEventoCampo.Todos)
            Q.Build_And_Execute_Delete()

            Q = BaseDatos.NewQueryGenerator()
            Q.Table = Me.MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO
            Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Delete
            Q.Parameters.Add(p)
            Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("ID"), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpParameter(p)))
            Q.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.cCatalogFormularioElementoDiseno
            Q.DbgInfo = Me.DbgInfo("Delete_ED", "ID=" & cUtilCadena.SQL(Me.Id, True, -1))
            Q.Build_And_Execute_Delete()
            If Not intransaction Then BaseDatos.CommitTransaction()
            Return True
        Catch ex As Exception
            If Not intransaction Then BaseDatos.rollbacktransaction()
            TrataError(ex, "DELETE_ED", "", False) : Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies an edited property to memory after it is stored. Title and help text are also
    ''' registered as system strings under this id. The calculation cases write into the existing
    ''' calculation object, so the matching Calculo field must already be set.
    ''' </summary>
    Protected Overrides Sub ActualizarEnMemoria(P As cPropiedad)
        Select Case P.Nombre.ToUpper
            Case "CFDED_TITULO"
                Me.pTitulo = P.Valor
                cSQLDesigner.InsertSysCadena(Me.MiCom.BaseDatos, Me.Titulo, Me.Id)
            Case "CFDED_CALC_LOAD"
                Me.Calculo_Onload.StrCalculo = P.Valor
            Case "CFDED_CALC_CLICK"
                Me.Calculo_OnClick.StrCalculo = P.Valor
            Case "CFDED_CALC_HOVER"
                Me.Calculo_OnHover.StrCalculo = P.Valor
            Case "CFDED_CALC_VALIDATE"
                Me.Calculo_Validate.StrCalculo = P.Valor
            Case "CFDED_MSJAYUDA", "MSJAYUDA"
                Me.MsjAyuda = P.Valor
                cSQLDesigner.InsertSysCadena(Me.MiCom.BaseDatos, Me.MsjAyuda, Me.Id)
        End Select
        Return
    End Sub


#End Region
    ''' <summary>
    ''' Creates an unsaved element with an empty id, so that Save inserts it. Its title is "Nuevo "
    ''' plus the type name, and it starts from the minimum sizes before per-type defaults are
    ''' applied. For example Imagen gets 6 columns with heights 4000 and 265, while
    ''' ApplicacionEmbebida, which has no case, keeps 4 columns, 750, 25 and width 100.
    ''' </summary>
    Public Shared Function CrearNewED(aCom As cComunArea, tipo As eTipoElementoDiseno) As cCatalogFormularioElementoDiseno
        '--- Este constructor se utiliza SOLO en la ALTA de elementos Diseño o EN la creacion de formularios(Crea codigo Consulta lo hace un constructor de campos normal...)
        Dim res As cCatalogFormularioElementoDiseno = cCatalogFormularioElementoDiseno.GetApropateElementodiseno(aCom, tipo)
        res.pId = String.Empty
        res.TipoElementoDiseno = tipo
        res.pTitulo = "Nuevo " & tipo.ToString()
        res.pHeightPA = MIN_HEIGHTPA
        res.pHeightRESP = MIN_HEIGHTRESP
        res.Width = MIN_WIDTH

        Select Case tipo
            Case eTipoElementoDiseno.Texto, eTipoElementoDiseno.Html, eTipoElementoDiseno.SinDefinir
                res.NCol = New cNcol(2)
                res.pHeightPA = 195
                res.pHeightRESP = 18
            Case eTipoElementoDiseno.Imagen, eTipoElementoDiseno.Iframe, eTipoElementoDiseno.SubFormulario, eTipoElementoDiseno.Report
                res.NCol = New cNcol(6)
                res.pHeightPA = 4000
                res.pHeightRESP = 265
            Case eTipoElementoDiseno.Linea
                res.NCol = New cNcol(12)
                res.pHeightPA = 50
                res.pHeightRESP = 3
        End Select

        Return res
    End Function

    ''' <summary>
    ''' Copies the source element's calculations to this element by cloning their entries from the
    ''' source's property list. Each copy is marked as new and bound to this element's form before
    ''' it is saved against this element. Sources that are not design elements are ignored, and
    ''' slots that are empty in the source are skipped.
    ''' </summary>
    Public Overrides Sub ClonarCalculosDesde(Origen As cCatalogComponentePlan)
        If TypeOf (Origen) Is cCatalogFormularioElementoDiseno Then
            Dim ED As cCatalogFormularioElementoDiseno = CType(Origen, cCatalogFormularioElementoDiseno)
            Dim todas As cListaDePropiedades = ED.Todas_Las_Propiedades_Posibles
            Dim NewProp As cPropiedad_CalculoED
            If Not ED.Calculo_Onload Is Nothing Then
                NewProp = CType(todas.Item("CFDED_CALC_LOAD").Clonar(), cPropiedad_CalculoED) : NewProp.Estado = eEstadoModificacion.Nuevo : NewProp.CatalogFormularioDesigner = Me.MiFormularioContenedor.Nombre : NewProp.Save(Me)
            End If

            If Not ED.Calculo_OnClick Is Nothing Then
                NewProp = CType(todas.Item("CFDED_CALC_CLICK").Clonar(), cPropiedad_CalculoED) : NewProp.Estado = eEstadoModificacion.Nuevo : NewProp.CatalogFormularioDesigner = Me.MiFormularioContenedor.Nombre : NewProp.Save(Me)
            End If
            If Not ED.Calculo_OnHover Is Nothing Then
                NewProp = CType(todas.Item("CFDED_CALC_HOVER").Clonar(), cPropiedad_CalculoED) : NewProp.Estado = eEstadoModificacion.Nuevo : NewProp.CatalogFormularioDesigner = Me.MiFormularioContenedor.Nombre : NewProp.Save(Me)
            End If
            If Not ED.Calculo_Validate Is Nothing Then
                NewProp = CType(todas.Item("CFDED_CALC_VALIDATE").Clonar(), cPropiedad_CalculoED) : NewProp.Estado = eEstadoModificacion.Nuevo : NewProp.CatalogFormularioDesigner = Me.MiFormularioContenedor.Nombre : NewProp.Save(Me)
            End If
        End If
    End Sub

End Class
