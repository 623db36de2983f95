' Models a combo-box field of a catalog process. It reads a pipe-separated subtype into two flags,
' shows the field's value as text, builds option lists for web-service XML and for AJAX JavaScript
' updates, and supports cascading parent/child combos. The loaders call the base loader first and
' then parse the subtype, and pReconstruirSubtipo writes the flags back into subtype form.
' GetItems is the shared item source: with a parent field it asks the type for items matching the
' current value, otherwise for the whole combo list. TostringJSAjax climbs the parent chain
' through TostringJSAjax_ParaComboPadreHijo, so the ancestors' script comes before this field's
' own output.
Imports _Comunes
Imports _PWResources.cPWResourcesCSS
Imports System.web.UI.HtmlControls
Imports System.Web.UI
Imports System.Xml

<Serializable()> _
Public Class cCatalogProcesoCampo_Combo
    Inherits cCatalogProcesoCampo
    ''' <summary>
    ''' Set from the first subtype segment. When true, ToString falls back to a value typed outside
    ''' the item list.
    ''' </summary>
    Public SelectorAbierto As Boolean = False
    ''' <summary>
    ''' Set from the second subtype segment. When true, GetItems always refreshes the list for
    ''' fields without a parent, so newly added items show up.
    ''' </summary>
    Public PermitirAltas As Boolean = False

    Public Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(aCom, MarcarErrores)
    End Sub

    ''' <summary>
    ''' Walks up the CampoPadre chain starting with this field and returns the first field whose
    ''' Nombre matches. It returns Nothing when the chain ends. The DirectCast throws if any parent
    ''' is not a combo field.
    ''' </summary>
    Public Overloads Function BuscarCampoPadre(ByVal NbCampoPadre As String) As cCatalogProcesoCampo_Combo
        If Me.Nombre = NbCampoPadre Then
            Return Me
        ElseIf Not Me.CampoPadre Is Nothing Then
            Return DirectCast(Me.CampoPadre, cCatalogProcesoCampo_Combo).BuscarCampoPadre(NbCampoPadre)
        Else
            Return Nothing
        End If
    End Function

#Region "Load"
    ''' <summary>
    ''' The base load runs first so SubTipo is filled before the flags are parsed from it. The parse
    ''' result is ignored. On an exception the error is reported and the function returns its
    ''' default, False.
    ''' </summary>
    Public Overrides Function LoadXMLV1(ByRef aXmlNode As Xml.XmlNode) As Boolean
        Try
            LoadXMLV1 = MyBase.LoadXMLV1(aXmlNode)
            pAuxTratamientoDeSubtipo()
            Return LoadXMLV1
        Catch ex As Exception
            TrataError(ex, "Load")
        End Try
    End Function
    ''' <summary>
    ''' Only delegates to the base loader, so SelectorAbierto and PermitirAltas keep whatever values
    ''' they already had.
    ''' </summary>
    Public Overrides Function LoadXMLDPLANV2(ByRef aXmlNode As Xml.XmlNode) As Boolean
        Try
            LoadXMLDPLANV2 = MyBase.LoadXMLDPLANV2(aXmlNode)
        Catch ex As Exception
            TrataError(ex, "LoadXMLDPLANV2")
        End Try
    End Function
    Public Overrides Function Load(ByRef sel As cSelect_) As Boolean
        Try
            Load = MyBase.Load(sel)
            pAuxTratamientoDeSubtipo()
            Return Load
        Catch ex As Exception
            TrataError(ex, "Load")
        End Try
    End Function
    ''' <summary>
    ''' Splits SubTipo on "|" and treats any segment other than blank or "0" as true. For example,
    ''' "1|0" gives SelectorAbierto True and PermitirAltas False, and "x" also sets SelectorAbierto.
    ''' An empty SubTipo splits into one blank segment, which clears SelectorAbierto and leaves
    ''' PermitirAltas unchanged. A Nothing SubTipo throws inside Split, which is caught and
    ''' reported.
    ''' </summary>
    Protected Overrides Function pAuxTratamientoDeSubtipo() As Boolean
        Try
            Dim SubTipoTrozos() As String
            SubTipoTrozos = Me.SubTipo.Split("|".ToCharArray)
            If SubTipoTrozos.Length >= 1 Then
                SelectorAbierto = IIf(SubTipoTrozos(0).Trim = "" Or SubTipoTrozos(0).Trim = "0", False, True)
            End If
            If SubTipoTrozos.Length >= 2 Then
                PermitirAltas = IIf(SubTipoTrozos(1).Trim = "" Or SubTipoTrozos(1).Trim = "0", False, True)
            End If
            Return True
        Catch ex As Exception
            TrataError(ex, "pAuxTratamientoDeSubtipo")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the inverse of the parse. Both flags true give "1|1", only SelectorAbierto gives "1",
    ''' and neither gives "". Only PermitirAltas gives "|1", which the parser reads back as a blank
    ''' first segment and "1", so the round trip holds.
    ''' </summary>
    Protected Overrides Function pReconstruirSubtipo() As String
        Try
            pReconstruirSubtipo = String.Empty
            'SELECTOR ABIERTO
            If SelectorAbierto Then
                pReconstruirSubtipo &= "1"
            End If
            'PERMITIR ALTAS
            If PermitirAltas Then
                pReconstruirSubtipo &= "|1"
            End If

            Return pReconstruirSubtipo
        Catch ex As Exception
            TrataError(ex, "pAuxTratamientoDeSubtipo")
            Return False
        End Try
    End Function
#End Region
#Region "Clonar"
    ''' <summary>
    ''' The two subtype flags are copied before Auxclonar_ so the clone matches this field. The
    ''' clone shares MiCom and the same error-marking setting.
    ''' </summary>
    Public Overrides Function clonar(ByVal completo As Boolean) As cCatalogProcesoCampo
        Dim Nuevo As New cCatalogProcesoCampo_Combo(MiCom, ConError.Habilitado)
        Nuevo.SelectorAbierto = SelectorAbierto
        Nuevo.PermitirAltas = PermitirAltas
        Return MyBase.Auxclonar_(Nuevo, completo)
    End Function
#End Region
#Region "Valor en Texto"
    ''' <summary>
    ''' Applies the first-segment rule to any subtype string without needing an instance. Split
    ''' always returns at least one element, so the first segment is always examined.
    ''' </summary>
    Public Shared Function Subtipo2EsSelectorAbierto(ByVal aSubtipo As String) As Boolean
        Dim SubTipoTrozos() As String
        SubTipoTrozos = aSubtipo.Split("|".ToCharArray)
        If SubTipoTrozos.Length >= 1 Then
            Return IIf(SubTipoTrozos(0).Trim = "" Or SubTipoTrozos(0).Trim = "0", False, True)
        End If
    End Function
    Public Overrides ReadOnly Property RepresentacionDelValorEnTexto() As String
        Get
            Return Me.ToString()
        End Get
    End Property
    ''' <summary>
    ''' Returns empty when there is no data or the value is null. Otherwise the value is used as a
    ''' key into the cached ComboItems and the matching item's Nombre is returned. If the key is
    ''' missing and the selector is open, the data must be a cDatoProcesoComboAbierto, or the cast
    ''' throws. Its ValorEstablecido is returned when one is set.
    ''' </summary>
    Public Overrides Function ToString() As String
        If MiDatoProceso Is Nothing Then Return String.Empty
        If MiDatoProceso.IsNull Then Return String.Empty

        If Me.Tipo(False).ComboItems(False) IsNot Nothing AndAlso Me.Tipo(False).ComboItems(False).Contains(MiDatoProceso.ObjValor) Then
            Return DirectCast(Me.Tipo(False).ComboItems(False)(MiDatoProceso.ObjValor), cCatalogItem).Nombre
        Else
            If SelectorAbierto Then
                With DirectCast(MiDatoProceso, cDatoProcesoComboAbierto)
                    If .HayUnValorEstablecido Then
                        Return .ValorEstablecido
                    End If
                End With
            End If
            Return String.Empty
        End If
    End Function
#End Region
#Region "Pintar o control de Formulario"


    ''' <summary>
    ''' SelectorClientes fields always use "dropdowntoggle". Other fields read the advanced property
    ''' "dropdown_mode", which defaults to "select". The value is trimmed and lower-cased, so "
    ''' DropDownToggle " matches the comparisons in AjaxJSFunction and cssClass_Modif.
    ''' </summary>
    Public ReadOnly Property DropDownList_Modo() As String
        Get
            If Tipo(False).TipoCampo = eTipoCampoformulario.SelectorClientes Then
                Return "dropdowntoggle"
            Else
                Return Tipo(False).PropiedadesAvanzadas__.ItemValueSTR("dropdown_mode", "select").Trim.ToLower
            End If
        End Get
    End Property
#End Region

#Region "Web Service"
    ''' <summary>
    ''' After the base update succeeds, one "opcion" child is appended per item from a
    ''' forced-refresh list. Each child carries id = Clave and valor = the text part returned by
    ''' Grupo_Icono_Idioma. Hidden fields get no options but still return True. If the list is
    ''' Nothing, the result is False even though the base has already changed the node.
    ''' </summary>
    Public Overrides Function ActualizaNodoXML(ByRef aXMLCampo As Xml.XmlNode) As Boolean
        Try
            If Not MyBase.ActualizaNodoXML(aXMLCampo) Then Return False

            If Not Me.Visible_ Then Return True
            If Not Me.Tipo(False) Is Nothing Then
                Dim ValorActual As String = String.Empty
                If Not MiDatoProceso.IsNull Then
                    ValorActual = MiDatoProceso.ObjValor.ToString
                End If

                Dim Items As Object = Me.Tipo(False).ComboItems(True)
                If Items Is Nothing Then Return False
                Dim Ic As cCatalogItem
                For Each Ic In Items
                    ' Read-only fields only emit options whose key equals the current value.
                    ' Editable fields emit every option.
                    If Not Me.Sololectura_ OrElse Ic.Clave = ValorActual Then
                        Dim txt As String = String.Empty
                        Dim IcoID As String = String.Empty
                        Call cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiDatoProceso.MiCom, Ic.Nombre, IcoID, txt)

                        Dim xml As XmlNode
                        Dim xmldata As XmlAttribute
                        Dim xmlvalor As XmlAttribute

                        xml = aXMLCampo.OwnerDocument.CreateNode(aXMLCampo.NodeType, "opcion", aXMLCampo.NamespaceURI)

                        xmldata = aXMLCampo.OwnerDocument.CreateAttribute("id")
                        xmldata.Value = Ic.Clave
                        xml.Attributes.Append(xmldata)

                        xmlvalor = aXMLCampo.OwnerDocument.CreateAttribute("valor")
                        xmlvalor.Value = txt
                        xml.Attributes.Append(xmlvalor)

                        aXMLCampo.AppendChild(xml)
                    End If
                Next
            End If
            Return True

        Catch ex As Exception
            TrataError(ex, "ActualizaNodoXML")
            Return False
        End Try
    End Function
    Public Sub ActualizaCampoPadreXNuevoIdDelHijo(ByVal Value As Object)
    End Sub
    ''' <summary>
    ''' Returns three extra JavaScript arguments, each with a leading comma because they follow the
    ''' base argument list: the display text, a CSS url() for the item's icon, and the item list for
    ''' the current value. With no icon id, pAUXUrlIcoXID returns empty, so the second argument is
    ''' built from "url()".
    ''' </summary>
    Public Overrides ReadOnly Property TostringJSAjax_ParametrosAdicionales(ByVal ResultadoCalculo As cCalculoResultado) As Object
        Get
            Dim Icono As String = String.Empty
            Dim Nombre As String = String.Empty
            Dim aux As String
            aux = Me.pGetTxtXId(False, Me.MiDatoProceso.ObjValor)
            Call cUtilCaracteresEspeciales.Grupo_Icono_Idioma(
                    Me.MiCom, aux, Icono, Nombre)

            'ToStringJSAjaxParametrosAdicionales
            Dim retStr As New Text.StringBuilder
            retStr.Append(String.Concat(",", cUtilCadena.Str2JavascriptParametro(Nombre, "'")))
            retStr.Append(String.Concat(",", cUtilCadena.Str2JavascriptParametro("url(" & pAUXUrlIcoXID(Icono) & ")", "'")))
            retStr.Append(String.Concat(",", cUtilCadena.Str2JavascriptParametro(Me.pAUXListItems(True, Me.MiDatoProceso.ObjValor), "'")))
            Return retStr.ToString
        End Get
    End Property

    ''' <summary>
    ''' Builds the same three arguments as TostringJSAjax_ParametrosAdicionales, but for an explicit
    ''' value instead of MiDatoProceso. The cascade builder uses it for parent fields, whose value
    ''' is derived from the child.
    ''' </summary>
    Public ReadOnly Property TostringJSAjax_ParametrosAdicionalesComboPadre(ByVal ResultadoCalculo As cCalculoResultado, ByVal Valor As String) As Object
        Get
            Dim Icono As String = String.Empty
            Dim Nombre As String = String.Empty
            Dim aux As String = Me.pGetTxtXId(True, Valor)
            Call cUtilCaracteresEspeciales.Grupo_Icono_Idioma(Me.MiCom, aux, Icono, Nombre)

            Dim retStr As New Text.StringBuilder
            retStr.Append("," & cUtilCadena.Str2JavascriptParametro(Nombre, "'"))
            retStr.Append("," & cUtilCadena.Str2JavascriptParametro("url(" & pAUXUrlIcoXID(Icono) & ")", "'"))
            retStr.Append("," & cUtilCadena.Str2JavascriptParametro(Me.pAUXListItems(True, Valor), "'"))
            Return retStr.ToString
        End Get
    End Property

    ''' <summary>
    ''' Maps an icon id to a URL according to the icon's type. Predefined icons become the
    ''' configured path + "/" + id + the configured extension. Url icons return their stored URL.
    ''' Icons stored in the database are written to ./tmpfiles under a name built from the day, the
    ''' data length and the id. Any exception returns "" without reporting.
    ''' </summary>
    Protected Function pAUXUrlIcoXID(ByVal aId As String) As String
        Try
            If cUtilCadena.IsNull(aId) Then Return String.Empty
            Dim oIco As cIcono = Me.MiCom.GetIcono(aId)
            Select Case oIco.TipoIcono
                Case cIcono.eTipo.ConLosDEmasIconos
                    Return Me.MiCom.Get_ConfigValue2("CONFIG_RUTA_ICONOS_PREDEFINIDOS_PLAN") & _
                        "/" & oIco.Id & Me.MiCom.Get_ConfigValue2("CONFIG_EXTENSION_ICONOS_PREDEFINIDOS_PLAN")

                Case cIcono.eTipo.Url
                    Return oIco.URL

                Case cIcono.eTipo.ArchivoEnBD
                    Dim tmpF As String
                    ' Example name: Datalength 512, Id 7 and no Nombre give "./tmpfiles/I" +
                    ' yyyyMMdd + "512_7" + the configured extension. Because the day is part of
                    ' the name, the path changes daily.
                    tmpF = "./tmpfiles/I" & DateTime.Now.ToString("yyyyMMdd") _
                                        & CInt(oIco.Datalength).ToString & "_" & oIco.Id _
                                        & IIf(cUtilCadena.IsNull(oIco.Nombre), Me.MiCom.Get_ConfigValue2("CONFIG_EXTENSION_ICONOS_PREDEFINIDOS_PLAN"), oIco.Nombre)
                    Dim tmpFR As String
                    tmpFR = "./tmpfiles/I" & DateTime.Now.ToString("yyyyMMdd") _
                                        & CInt(oIco.Datalength).ToString & "_" & oIco.Id _
                                        & IIf(cUtilCadena.IsNull(oIco.Nombre), Me.MiCom.Get_ConfigValue2("CONFIG_EXTENSION_ICONOS_PREDEFINIDOS_PLAN"), oIco.Nombre)
                    ' The path is returned only when LeerIcono reports success. Otherwise no icon
                    ' is shown.
                    If oIco.LeerIcono(tmpF, False) Then
                        Return tmpFR
                    Else
                        Return String.Empty
                    End If

                Case Else
                    Return String.Empty
            End Select
        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Dropdown-toggle types produce either the selected item's text (autocomplete) or an HTML li
    ''' list. All other types produce a JSON array of Citem.
    ''' </summary>
    Protected Function pAUXListItems(ByVal ForzarRefresco As Boolean, ByVal ValorActual As String) As String
        If Me.Tipo(False).EsDopDownToggle Then
            If Me.Tipo(False).Autocomplete Then
                Return Me.pAUXListItems_Autocomplete_DD(ValorActual)
            Else
                Return Me.pAUXListItems_DD(ValorActual)
            End If
        Else
            Return Me.pAUXListItems_SelectOption(ForzarRefresco, ValorActual)
        End If

    End Function


    ''' <summary>
    ''' The array is sized from the item count, so an empty collection gives Items.Count - 1 = -1, a
    ''' zero-length array, and JSON "[]".
    ''' </summary>
    Protected Function pAUXListItems_SelectOption(ByVal ForzarRefresco As Boolean, ByVal ValorActual As String) As String
        Dim Items As Collection = Me.GetItems(ForzarRefresco, ValorActual)

        Dim ItemsJS(Items.Count - 1) As Citem
        Dim indx As Integer = 0
        Dim strIco As String = String.Empty
        Dim Found As Boolean = False
        For Each Ic As cCatalogItem In Items
            Dim item As New Citem
            ItemsJS(indx) = item
            item.value = Ic.Clave
            ' Double and single quotes in the name are backslash-escaped before Grupo_Icono_Idioma
            ' splits it into title text and icon id, writing both back into the item.
            item.titulo = Ic.Nombre.Replace("""", "\""").Replace("'", "\'")
            cUtilCaracteresEspeciales.Grupo_Icono_Idioma(Me.MiCom, item.titulo, strIco, item.titulo)
            If Not cUtilCadena.IsNull(strIco) Then
                strIco = Me.pAUXUrlIcoXID(strIco)
            End If
            item.cssclass = "PWComboItem"

            If Not cUtilCadena.IsNull(strIco) Then
                item.cssstyle = "background-image:url(" & strIco & ");"
                Found = True
            End If
            indx += 1
        Next

        ' Once any item has an icon, every item gets the padding. This keeps the titles aligned
        ' with the 16px background icons, including items without an icon.
        If Found Then
            For i As Integer = 0 To indx - 1
                ItemsJS(i).cssstyle += " padding-left:20px; min-height:16px;"
            Next
        End If


        ' The public fields of Citem become the JSON keys value, titulo, cssclass and cssstyle.
        Dim jSerializer As New System.Web.Script.Serialization.JavaScriptSerializer
        Return jSerializer.Serialize(ItemsJS)
    End Function
    ''' <summary>
    ''' Fixed-value combos return an empty string here. Other combos are rendered as the inner HTML
    ''' of a ul, built by CargarComboHTML with this control's name and the current value.
    ''' </summary>
    Protected Function pAUXListItems_DD(ByVal ValorActual As String) As String

        If Me.Tipo(False).ComboConValoresFijos Then
            Return String.Empty
        Else
            Dim ul As HtmlGenericControl = New HtmlGenericControl("ul")
            Dim Items As Collection = Me.GetItems(False, ValorActual)
            Me.Tipo(False).CargarComboHTML(Items, ul, Me.AjaxJSInfoNombreControl, ValorActual)
            Return cUtilHTML.RenderInnerHTMLControl(ul)
        End If
    End Function

    ''' <summary>
    ''' For autocomplete, only the selected item's text is sent, never the full list.
    ''' </summary>
    Protected Function pAUXListItems_Autocomplete_DD(ByVal ValorActual As String) As String
        Return Me.Tipo(False).ObtenerTextoItemXValor(ValorActual)
    End Function

    ''' <summary>
    ''' Returns three strings for a child combo after its parent changes. The first is the li HTML
    ''' of the items under ValuePadre. The second is the child's value if it is still among those
    ''' items, else empty. The third is the id of the matching list item element.
    ''' </summary>
    Public Function AUXListItems_DDPorIdPadre(ByVal ValuePadre As String, ByVal ValorActualDelHijo As String) As String()
        Dim ul As HtmlGenericControl = New HtmlGenericControl("ul")
        Dim Items As Collection = Me.Tipo(False).ObtenerComboItemsXValorPadre(ValuePadre)
        Me.Tipo(False).CargarComboHTML(Items, ul, Me.AjaxJSInfoNombreControl, ValorActualDelHijo)
        Dim Res(2) As String
        ':Caja HTML principal del combo cargado con sus <lis> 
        Res(0) = cUtilHTML.RenderInnerHTMLControl(ul)
        If Items.Contains(ValorActualDelHijo) Then
            Res(1) = ValorActualDelHijo
            ' For control "C1" and a kept value V, the id is "ListItem_C1_" + normalized V. A
            ' value that is no longer present gives "ListItem_C1_".
            Res(2) = "ListItem_" & AjaxJSInfoNombreControl & "_" & cUtilCadena.NormalizarCadenaParaComparaciones(ValorActualDelHijo)
        Else
            Res(1) = String.Empty
            Res(2) = "ListItem_" & AjaxJSInfoNombreControl & "_" 'Este es un item que no debería mostrar ninguna URL
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Autocomplete types ask the type for the text. Other types scan the items linearly for a
    ''' matching Clave and return "" when none matches.
    ''' </summary>
    Protected Function pGetTxtXId(ByVal ForzarRefresco As Boolean, ByVal ValorActual As String) As String
        If Me.Tipo(False).Autocomplete Then
            Return Me.Tipo(False).ObtenerTextoItemXValor(ValorActual)
        Else
            Dim Items As Collection = Me.GetItems(False, ValorActual)
            For Each Ic As cCatalogItem In Items
                If Ic.Clave = ValorActual Then
                    Return Ic.Nombre
                End If
            Next
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' Collection.Contains tests aId against the collection's keys, not against the item objects.
    ''' </summary>
    Public Function ExisteItem(ByVal aId As String, ByVal ValorActual As String) As Boolean
        Dim ocol As Collection = Me.GetItems(False, ValorActual)
        Return ocol.Contains(aId)
    End Function

    ''' <summary>
    ''' Never returns Nothing; a missing list becomes an empty Collection. For a field with a
    ''' parent, the passed value is replaced by this field's own value whenever data exists, or by
    ''' Nothing when that value is null. So the argument only counts when MiDatoProceso is Nothing.
    ''' Fields without a parent get the full list, refreshed when forced or when PermitirAltas is
    ''' set.
    ''' </summary>
    Public Overloads Function GetItems(ByVal ForzarRefresco As Boolean, ByVal ValorActualParaPadre_ As String) As Collection
        Dim aux As New Collection
        If Not Me.CampoPadre Is Nothing Then


            If Not MiDatoProceso Is Nothing Then
                ValorActualParaPadre_ = Nothing
                If Not Me.MiDatoProceso.IsNull Then _
                    ValorActualParaPadre_ = Me.MiDatoProceso.ObjValor.ToString
            End If
            aux = Me.Tipo(False).ObtenerComboItemsXValor(ValorActualParaPadre_)
        Else
            aux = Me.Tipo(False).ComboItems(ForzarRefresco Or Me.PermitirAltas)
        End If
        If aux Is Nothing Then
            Return New Collection
        Else
            Return aux
        End If
    End Function

    ''' <summary>
    ''' Uses the current value as text, or "" when it is Nothing. MiDatoProceso itself must not be
    ''' Nothing.
    ''' </summary>
    Public Overloads Function GetItems(ByVal ForzarRefresco As Boolean) As Collection
        If Not Me.MiDatoProceso.ObjValor Is Nothing Then
            Return GetItems(ForzarRefresco, Me.MiDatoProceso.ObjValor.ToString)
        Else
            Return GetItems(ForzarRefresco, String.Empty)
        End If
    End Function

    ''' <summary>
    ''' The client function is chosen by mode, so the "dropdowntoggle" string must match
    ''' DropDownList_Modo exactly.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property AjaxJSFunction() As String
        Get
            If Me.DropDownList_Modo = "dropdowntoggle" Then
                Return "set_cControlCampoComboDD"
            Else
                Return "set_cControlCampoCombo"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Fields with a parent start the cascade at level 0, passing themselves as the child. Fields
    ''' without a parent use the base script. Any exception yields an empty script.
    ''' </summary>
    Public Overrides ReadOnly Property TostringJSAjax(ByVal ResultadoCalculo As cCalculoResultado, ByVal MensajeDeErrorRepetido As Boolean) As String
        Get
            Try
                If Not Me.pCampoPadre Is Nothing Then
                    Return TostringJSAjax_ParaComboPadreHijo(Me, MiDatoProceso.ObjValor, ResultadoCalculo, Me.AjaxJSFunction, 0, MensajeDeErrorRepetido)
                Else
                    Return MyBase.TostringJSAjax(ResultadoCalculo, MensajeDeErrorRepetido)
                End If
            Catch ex As Exception
                TrataError(ex, "TostringJSAjax")
                Return String.Empty
            End Try
        End Get
    End Property

#Region "Funciones de Forms"
    ''' <summary>
    ''' Joins the "cssclass" advanced property and CssClassXCalculo, padded with spaces. For
    ''' example, "a" and "b" give " a b ", and toggle mode returns "PWDropdownList dropdown  a b ".
    ''' In any other mode this computed string is discarded and the base value is returned.
    ''' </summary>
    Public Overrides ReadOnly Property cssClass_Modif() As String
        Get
            Dim ret As String
            ret = Me.PropiedadesAvanzadas.ItemValueSTR("cssclass", String.Empty)
            If Me.CssClassXCalculo <> String.Empty Then
                ret &= " " & Me.CssClassXCalculo
            End If
            ret = String.Format(" {0} ", ret)
            If Me.DropDownList_Modo = "dropdowntoggle" Then
                Return "PWDropdownList dropdown " & ret
            Else
                Return MyBase.cssClass_Modif
            End If
        End Get
    End Property
#End Region
#Region "COMBOS EN CASCADA"

    ''' <summary>
    ''' Each level first recurses into its parent with the parent id derived from this level's value
    ''' and level + 1, copying Escritura, Obligatorio and Visible. The parent's lines are therefore
    ''' appended before this level's own. At level 0 with data, the base script is appended. Higher
    ''' levels emit an explicit call using the AjaxFunction passed down from level 0. For a child C
    ''' with parent P, the output is P's call followed by C's base script.
    ''' </summary>
    Public Overridable ReadOnly Property TostringJSAjax_ParaComboPadreHijo(ByVal CampoHijo As cCatalogProcesoCampo_Combo, ByVal Valor_ As Object _
                                    , ByVal ResultadoCalculo As cCalculoResultado, ByVal AjaxFunction As String, ByVal NivelREcursividad As Integer _
                                    , ByVal MensajeDeErrorRepetido As Boolean) As String
        Get
            Try
                '1ero Parareconfigurar los padres
                Dim Str As New Text.StringBuilder
                Dim retStr As Text.StringBuilder
                If Not Me.pCampoPadre Is Nothing Then
                    Dim ResultadoCalculoPadre As New cCalculoResultado
                    ResultadoCalculoPadre.Escritura = ResultadoCalculo.Escritura
                    ResultadoCalculoPadre.Obligatorio = ResultadoCalculo.Obligatorio
                    ResultadoCalculoPadre.Visible = ResultadoCalculo.Visible
                    Dim ValorPadre As String = Nothing
                    ' The parent's value is derived from this field's value. It is only sent
                    ' as a new value when the field was recalculated. Otherwise the
                    ' "[@valmelor!notset]" marker is sent, which the client reads as leaving the
                    ' value as it is.
                    ValorPadre = Me.Tipo(False).ObtenerIdPadre(Valor_)
                    If ResultadoCalculo.ModificarCampo Then
                        'CAMPO RECALCULADO
                        ResultadoCalculoPadre.Resultado = ValorPadre
                    Else
                        ResultadoCalculoPadre.Resultado = "[@valmelor!notset]"
                    End If
                    Str.AppendLine(" " & Me.pCampoPadre.TostringJSAjax_ParaComboPadreHijo(Me, ValorPadre, ResultadoCalculoPadre, AjaxFunction, NivelREcursividad + 1, MensajeDeErrorRepetido))
                End If

                ' Both conditions are always evaluated. At level 0 with no data, execution falls
                ' through and builds an explicit call for this field as well.
                If Not Me.MiDatoProceso Is Nothing And NivelREcursividad = 0 Then
                    Str.AppendLine(MyBase.TostringJSAjax(ResultadoCalculo, MensajeDeErrorRepetido))
                    Return Str.ToString
                End If

                retStr = New Text.StringBuilder(String.Concat(AjaxFunction, "('", Me.AjaxJSInfoNombreControl, "',"))
                If ResultadoCalculo.ModificarCampo Then 'Asignamos el valor calculado
                    If CampoHijo Is Nothing Then
                        retStr.Append("'[@valmelor!notset]'")
                    Else
                        ' Valor_ is an Object here. Nothing or "" are both sent as an empty
                        ' literal.
                        If String.IsNullOrEmpty(Valor_) Then

                            retStr.Append("''")
                        Else
                            ' The value is escaped so it stays inside its quoted
                            ' JavaScript literal.
                            retStr.Append(cUtilCadena.Str2JavascriptParametro(CStr(Valor_), "'"))
                        End If
                    End If
                Else
                    retStr.Append("'[@valmelor!notset]'")
                End If
                'Escritura
                If ResultadoCalculo.Escritura >= 0 Then
                    ' Any negative Escritura, Visible or Obligatorio is sent as -1.
                    retStr.Append("," & CStr(ResultadoCalculo.Escritura))
                Else
                    retStr.Append(",-1")
                End If
                'Divisa / Idioma?
                retStr.Append(",null")
                'Visible
                If ResultadoCalculo.Visible >= 0 Then
                    retStr.Append("," & CStr(ResultadoCalculo.Visible))
                Else
                    retStr.Append(",-1")
                End If
                'Mensaje 
                retStr.Append(",''")
                'Obligatorio
                If ResultadoCalculo.Obligatorio >= 0 Then
                    retStr.Append("," & CStr(ResultadoCalculo.Obligatorio))
                Else
                    retStr.Append(",-1")
                End If
                retStr.Append(",null")
                'Nivel Error
                retStr.Append("," & IIf(ResultadoCalculo.NivelDeError >= 0 And ResultadoCalculo.NivelDeError <= 3, ResultadoCalculo.NivelDeError, -1))
                'clase CSS Adicional
                If cUtilCadena.IsNull(Me.cssClass_Modif) Then
                    retStr.Append(",null")
                Else
                    retStr.Append("," & cUtilCadena.Str2JavascriptParametro(Me.cssClass_Modif, "'"))
                End If

                ' The extra arguments are built from Valor_, the derived parent id, rather than
                ' from this field's stored data.
                retStr.Append(Me.TostringJSAjax_ParametrosAdicionalesComboPadre(ResultadoCalculo, Valor_))
                retStr.Append("); ")
                Str.AppendLine(retStr.ToString)
                Return Str.ToString
            Catch ex As Exception
                TrataError(ex, "TostringJSAjax")
                Return ""
            End Try
        End Get
    End Property
#End Region

#Region "Autocomplete"
    ''' <summary>
    ''' Returns an empty list when the query is blank, there is no type, the type is not
    ''' autocomplete, or SQLInit is blank. Otherwise the query is run with SQLInit. An exception
    ''' returns Nothing rather than an empty list.
    ''' </summary>
    Public Overrides Function GetAutocompleteValues(ByVal Query As String) As System.Collections.Generic.List(Of _Comunes.cAutocomplete_Item)
        Try
            GetAutocompleteValues = New List(Of _Comunes.cAutocomplete_Item)
            If cUtilCadena.IsNull(Query) Then Return GetAutocompleteValues
            If Me.Tipo(False) Is Nothing Then Return GetAutocompleteValues
            If Not Me.Tipo(False).Autocomplete Then Return GetAutocompleteValues
            If cUtilCadena.IsNull(Me.Tipo(False).SQLInit) Then Return GetAutocompleteValues
            Return pGetAutocompleteValues(Query, Me.Tipo(False).SQLInit)
        Catch ex As Exception
            TrataError(ex, "GetAutocompleteValues")
            Return Nothing
        End Try
    End Function
#End Region
    ''' <summary>
    ''' The two subtype properties update both the in-memory flag and the matching subtype segment,
    ''' 1 or 2, through GenerarSubTipo, so the flag and SubTipo stay in step. P.Valor is converted
    ''' implicitly to Boolean. All other properties go to the base.
    ''' </summary>
    Protected Overrides Sub ActualizarEnMemoria(ByVal P As cPropiedad)
        Select Case P.Nombre
            Case "SUBTIPO_SELECTORABIERTO"
                Me.SelectorAbierto = P.Valor
                GenerarSubTipo(eSubtipo.subtipo, P.Valor, 1, True)

            Case "SUBTIPO_SELECTORPERMITIRALTAS"
                Me.PermitirAltas = P.Valor
                GenerarSubTipo(eSubtipo.subtipo, P.Valor, 2, True)

            Case Else
                MyBase.ActualizarEnMemoria(P)
        End Select
    End Sub

    ''' <summary>
    ''' Item shape serialized to the client by pAUXListItems_SelectOption. Renaming a field changes
    ''' the JSON keys the client reads.
    ''' </summary>
    Public Class Citem
        Public value As String = String.Empty
        Public titulo As String = String.Empty
        Public cssclass As String = String.Empty
        Public cssstyle As String = String.Empty
    End Class
End Class
