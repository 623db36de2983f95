' Models one field of a form designer definition. It loads the field's flags, layout, type and
' subtype settings from a designer row or from two XML formats. It writes them back to the
' designer tables on insert, update or delete, and the owning form's PA_Responsive flag picks the
' PA or RESP path. Subtype strings are pipe-separated: pAuxTratamientoDeSubtipo and
' pAuxTratamientoDeSubtipo1 parse them into length, decimals, password and expandable-box
' settings, and the pReconstruirSubtipo pair rebuilds them on every save or clone. At run time,
' Calculo_ModificoA and the related collections link fields whose calculations depend on each
' other. Ejecuta_Calculo_Asincrono walks those links with a visited collection, stores results as
' nullable overrides of the stored mandatory, read-only and visible flags, and TostringJSAjax
' turns each result into a client call.
Imports System.Web
Imports _Comunes
Imports _Comunes.cDateTime
Imports _PWResources
Imports _Evaluator
Imports _Comunes.Estructuras
Imports System.Text.RegularExpressions

''' <summary>
''' Marked serializable, so every instance field declared here, including MiFormulario, the
''' calculation collections and the parent and child links, belongs to any serialized graph of a
''' field.
''' </summary>
<Serializable()> _
Public Class cCatalogProcesoCampo
    Inherits cCatalogFormularioElementoGenerico
    ''' <summary>Global of the responsive detail: the form-type field last added by a block (cCatalogFormularioBloque).</summary>
    Public Shared CampoForm As cCatalogProcesoCampo = Nothing

    ''' <summary>
    ''' Holds a field's validation state: separate flags for mandatory, format and calculation
    ''' errors, the messages for the last two, and a level for calculation errors; EsError combines
    ''' them only while marking is enabled.
    ''' </summary>
    <Serializable()> _
    Public Class cConError
        Protected pConErrorObligatorio As Boolean = False
        Protected pConErrorFormato As Boolean = False
        Protected pConErrorCalculo As Boolean = False
        ''' <summary>
        ''' Level of the calculation error; Ejecuta_Calculo_Asincrono resets it to -1 and otherwise
        ''' copies the result's NivelDeError into it.
        ''' </summary>
        Protected pNivelDeError As Integer = 0

        Protected pConErrorFormatoTxt As String = String.Empty
        Protected pConErrorCalculoTxt As String = String.Empty
        ''' <summary>
        ''' When False, EsError reports no error whatever the flags say; the owning field sets it
        ''' from the CONFIG_FORM_MARCARERRORES setting through its constructor or Limpiar.
        ''' </summary>
        Protected pHabilitado As Boolean = True


        Public ReadOnly Property EsError() As Boolean
            Get
                If Not pHabilitado Then
                    Return False
                Else
                    ' And binds tighter than Or, so this is Formato Or (Calculo And NivelDeError
                    ' <= 1) Or Obligatorio: a calculation error at level 2 alone gives False,
                    ' while levels 1, 0 and the reset value -1 count.
                    Return pConErrorFormato Or ConErrorCalculo And NivelDeError <= 1 Or pConErrorObligatorio
                End If
            End Get
        End Property

        ''' <summary>
        ''' The flag decides once whether this state can report errors; Limpiar builds a new
        ''' instance instead of resetting flags.
        ''' </summary>
        Public Sub New(ByVal MarcarErrores As Boolean)
            pHabilitado = MarcarErrores
        End Sub

        Public Property ConErrorObligatorio() As Boolean
            Get
                Return pConErrorObligatorio
            End Get
            Set(ByVal Value As Boolean)
                pConErrorObligatorio = Value
            End Set
        End Property


        Public Property ConErrorFormato() As Boolean
            Get
                Return pConErrorFormato
            End Get
            Set(ByVal Value As Boolean)
                pConErrorFormato = Value
            End Set
        End Property

        Public Property ConErrorCalculo() As Boolean
            Get
                Return pConErrorCalculo
            End Get
            Set(ByVal value As Boolean)
                pConErrorCalculo = value
            End Set
        End Property

        Public Property ConErrorFormatoTxt() As String
            Get
                Return pConErrorFormatoTxt
            End Get
            Set(ByVal Value As String)
                pConErrorFormatoTxt = Value
            End Set
        End Property

        Public Property ConErrorCalculoTxt() As String
            Get
                Return pConErrorCalculoTxt
            End Get
            Set(ByVal Value As String)
                pConErrorCalculoTxt = Value
            End Set
        End Property

        Public Property NivelDeError() As Integer
            Get
                Return pNivelDeError
            End Get

            Set(ByVal Value As Integer)
                pNivelDeError = Value
            End Set
        End Property

        Public Property Habilitado() As Boolean
            Get
                Return pHabilitado
            End Get
            Set(ByVal Value As Boolean)
                pHabilitado = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Minimum sizes for a field and its label in pairs, RESP for responsive layout and PA for the
    ''' other one; CrearNewCampo and the short clone in Auxclonar_ use the height and label-height
    ''' minimums.
    ''' </summary>
    Public Const MIN_HEIGHTRESP_LABEL As Integer = 20
    Public Const MIN_HEIGHTPA_LABEL As Integer = 600
    Public Const MIN_WIDTHRESP_LABEL As Integer = 100
    Public Const MIN_WIDTHPA_LABEL As Integer = 3000
    Public Const MIN_HEIGHTRESP As Integer = 30
    Public Const MIN_HEIGHTPA As Integer = 900
    Public Const MIN_WIDTHRESP As Integer = 100
    Public Const MIN_WIDTHPA As Integer = 3000
    Public Const MIN_TXTAREA_HEIGHTRESP As Integer = 200
    Public Const MIN_TXTAREA_HEIGHTPA As Integer = 6000

    ''' <summary>
    ''' Owning form. It is Nothing after CrearNewCampo and after cloning. Save, Insert, Delete,
    ''' Decimales, the loaders of responsive settings and calculations all dereference it, so it
    ''' must be set first.
    ''' </summary>
    Public MiFormulario As cCatalogFormulario = Nothing
    ''' <summary>
    ''' Runtime value holder; ToString, IsNull, AjaxJSValue, HaCambiado and the calculation methods
    ''' read and write the value through it.
    ''' </summary>
    Public MiDatoProceso As cDatoProceso = Nothing
    Public MiCatalogProceso As cCatalogProceso = Nothing
    ''' <summary>
    ''' Block that contains the field; MiTab comes from it, and Insert_RESP and Update_RESP store
    ''' its Id as BLOQUE, or NULL when it is Nothing.
    ''' </summary>
    Public MiTabBloqueContenedor As cCatalogFormularioBloque = Nothing

#Region "CreadoCampo"
    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Metodos para recalcular los campos del formulario'
    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub IncrementNcolumns(ByVal increment As Integer)
        ' Recalculates from the current NcolLg plus the increment, e.g. NcolLg 4 with increment -1
        ' recalculates with 3; setNColumns passes an absolute count instead.
        ncol.Recalcule(ncol.NcolLg + increment)
    End Sub

    Public Sub setNColumns(ByVal value As Integer)
        ncol.Recalcule(value)
    End Sub

    Public Sub ChangeOrder(ByVal value As Integer)
        Me.Orden = value
    End Sub

    ''' <summary>
    ''' Detaches the field from its block in memory only; the next Update_RESP then writes BLOQUE as
    ''' NULL.
    ''' </summary>
    Public Sub UnassigendTAB()
        MiTabBloqueContenedor = Nothing
        Me.idbloque = ""
    End Sub

#End Region

#Region "SubTipo"
    ''' <summary>
    ''' Chooses which pipe-separated string GenerarSubTipo edits: SubTipo or Subtipo1.
    ''' </summary>
    Public Enum eSubtipo
        subtipo
        subtipo1
    End Enum

    ''' <summary>
    ''' Writes Valor into the 1-based segment pos of the chosen string, padding with empty segments
    ''' when the string is too short, and optionally saves the field.
    ''' </summary>
    Public Sub GenerarSubTipo(ByVal campo As cCatalogProcesoCampo.eSubtipo, ByVal Valor As String, ByVal pos As Integer, Optional ByVal Save As Boolean = False)
        ' Converts the 1-based position into an array index.
        pos -= 1
        Dim subtipos() As String
        Select Case campo
            Case cCatalogProcesoCampo.eSubtipo.subtipo
                subtipos = Me.SubTipo.Split("|"c)
                ' Too few segments: one pipe is appended per missing slot and the string is split
                ' again. E.g. SubTipo "8" with pos 3 gives index 2, the loop appends two pipes to
                ' make "8||", and the result is "8||Valor".
                If subtipos.Length <= pos Then
                    For i As Integer = subtipos.Length To pos
                        Me.SubTipo &= "|"
                    Next i
                    subtipos = Me.SubTipo.Split("|"c)
                End If
                subtipos(pos) = Valor
                Me.SubTipo = String.Join("|", subtipos)
            Case cCatalogProcesoCampo.eSubtipo.subtipo1
                subtipos = Me.Subtipo1.Split("|"c)
                If subtipos.Length <= pos Then
                    For i As Integer = subtipos.Length To pos
                        Me.Subtipo1 &= "|"
                    Next i
                    subtipos = Me.Subtipo1.Split("|"c)
                End If
                subtipos(pos) = Valor
                Me.Subtipo1 = String.Join("|", subtipos)
        End Select
        ' Save(False, False) opens its own transaction and goes to Update_RESP or Update_PA, which
        ' store the subtype rebuilt by pReconstruirSubtipo from the parsed fields, not the string
        ' built here.
        If Save Then Me.Save(False, False)

    End Sub
#End Region

#Region "Variables"
    ''' <summary>
    ''' Passes MarcarErrores to the error state so EsError honours it, and starts with an empty
    ''' advanced-property set that the XML loaders replace.
    ''' </summary>
    Public Sub New(ByRef aCom As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(aCom)
        ConError = New cConError(MarcarErrores)
        PropiedadesAvanzadas = New cPropiedadesAvanzadas_Para_Campos
    End Sub

    ''' <summary>
    ''' Nothing when the field has no containing block.
    ''' </summary>
    Public Overridable ReadOnly Property MiTab() As cCatalogFormularioTab
        Get
            If MiTabBloqueContenedor Is Nothing Then Return Nothing
            Return MiTabBloqueContenedor.MiTab


        End Get

    End Property

    ''' <summary>
    ''' Only Texto, TextoLargo and Formulario fields use a height; Tipo must resolve to a type
    ''' before this is read.
    ''' </summary>
    Public Overridable ReadOnly Property UsarHeight As Boolean
        Get
            Select Case Me.Tipo.TipoCampo
                Case eTipoCampoformulario.Texto, eTipoCampoformulario.TextoLargo, eTipoCampoformulario.Formulario
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    Public ReadOnly Property __Nombre As String
        Get
            Return Me.Nombre
        End Get
    End Property

    ''' <summary>
    ''' Default indexed property: field(i) returns the trimmed zero-based segment i of Subtipo1, or
    ''' an empty string past the end; e.g. Subtipo1 "1| 1 |400" gives field(1) = "1" and field(5) =
    ''' "".
    ''' </summary>
    Default Public ReadOnly Property Subtipo1XPosicion_(ByVal aInt As Integer) As String
        Get
            Dim subtipos() As String = Me.Subtipo1.Split("|"c)
            If subtipos.Length > aInt Then Return subtipos(aInt).Trim Else Return String.Empty
        End Get

    End Property

    Public ReadOnly Property TextBoxEXpandible() As Boolean
        Get
            Return pTextBoxExpandible
        End Get
    End Property

    ''' <summary>
    ''' Uses the configured pixel width when it is positive; the default -1 and 0 both fall back to
    ''' Width converted by ConvertDim.Ancho2Px.
    ''' </summary>
    Public ReadOnly Property TextBoxEXpandibleAncho() As Integer
        Get
            If pTextBoxExpandibleAncho > 0 Then Return pTextBoxExpandibleAncho Else Return ConvertDim.Ancho2Px(Me.Width, Me.MiCom)
        End Get
    End Property

    ''' <summary>
    ''' Returns the RESP height when there is no form, the form is responsive or its schema is V3,
    ''' and the PA height otherwise; Update_RESP and the property list read this choice.
    ''' </summary>
    Public ReadOnly Property Height() As Integer
        Get
            If Me.MiFormulario Is Nothing Then
                Return pHeightRESP
            ElseIf MiFormulario.PA_Responsive Then
                Return pHeightRESP
            ElseIf MiFormulario.MiEsquemaXML.Version = cSys_EsquemaXMLBase.eVersionEsquemaXML.V3 Then
                Return pHeightRESP
            Else
                Return pHeightPA
            End If
        End Get
    End Property


    ''' <summary>
    ''' Setting either height also sets the other with a factor of 15.
    ''' </summary>
    Public Property HeightPA As Integer
        Get
            Return pHeightPA
        End Get

        Set(ByVal Value As Integer)
            pHeightPA = Value
            ' Value / 15 is a Double rounded on assignment to Integer, e.g. 900 gives 60 and 905
            ' gives 60 (60.33 rounded).
            pHeightRESP = Value / 15
        End Set
    End Property

    Public Property HeightRESP As Integer
        Get
            Return pHeightRESP
        End Get
        Set(ByVal value As Integer)
            pHeightRESP = value
            ' The reverse is exact: 30 gives 450. When HeightPA is set and then HeightRESP, as in
            ' CrearNewCampo, the PA height is the one derived by this second setter.
            pHeightPA = value * 15
        End Set
    End Property

    ''' <summary>
    ''' Without a configured height, Height is doubled when it exceeds 25 and 50 is used otherwise,
    ''' then converted with Ancho2Px; e.g. Height 30 gives Ancho2Px(60).
    ''' </summary>
    Public ReadOnly Property TextBoxEXpandibleAlto() As Integer
        Get
            If pTextBoxExpandibleAlto > 0 Then Return pTextBoxExpandibleAlto Else Return ConvertDim.Ancho2Px(IIf(Me.Height > 25, Me.Height * 2, 50), Me.MiCom)
        End Get
    End Property

    ''' <summary>
    ''' Needs MiDatoProceso; unlike ToString it has no guard for a missing value holder.
    ''' </summary>
    Public Overridable ReadOnly Property RepresentacionDelValorEnTexto() As String
        Get
            Return Me.MiDatoProceso.ToString
        End Get
    End Property

    Public ReadOnly Property LongitudCaracteres() As Integer
        Get
            Return pLongitudEnCaracteres
        End Get
    End Property

    Public ReadOnly Property Password() As Boolean
        Get
            Return pPassword
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 for non-decimal fields. From DPLANV2 XML on, pDecimales as read is returned. For
    ''' older sources SubTipo must be a plain number: "3" gives 3, while "3|x" isn't numeric and
    ''' gives 2. MiFormulario must be set.
    ''' </summary>
    Public ReadOnly Property Decimales() As Integer
        Get
            If Me.Tipo.TipoCampo <> eTipoCampoformulario.NumericoDecimal Then Return 0
            If Me.MiFormulario.VersionXML >= cSys_EsquemaXMLBase.eVersionEsquemaXML.DPLANV2 Then Return pDecimales
            If IsNumeric(Me.SubTipo) Then
                Return CInt(Me.SubTipo)
            Else
                Return 2
            End If
        End Get
    End Property

    ''' <summary>
    ''' Minimum column width in pixels: the column-specific key first, then the general minwidth_px,
    ''' and -1 when neither is set.
    ''' </summary>
    Public ReadOnly Property MinWidthCol() As Integer
        Get
            Dim min As Integer = Me.PropiedadesAvanzadas.ItemValueInt("minwidthcol_px", -1)
            If min < 0 Then min = Me.PropiedadesAvanzadas.ItemValueInt("minwidth_px", -1)
            Return min
        End Get
    End Property

    ''' <summary>
    ''' Same lookup order as MinWidthCol for the maximum, -1 when neither key is set.
    ''' </summary>
    Public ReadOnly Property MaxWidthCol() As Integer
        Get
            Dim max As Integer = Me.PropiedadesAvanzadas.ItemValueInt("maxwidthcol_px", -1)
            If max < 0 Then max = Me.PropiedadesAvanzadas.ItemValueInt("maxwidth_px", -1)
            Return max
        End Get
    End Property
    ''' <summary>
    ''' Fixed column width in pixels, -1 when the key is absent.
    ''' </summary>
    Public ReadOnly Property FixWidthCol() As Integer
        Get
            Return Me.PropiedadesAvanzadas.ItemValueInt("widthcol_px", -1)
        End Get
    End Property

    Public ReadOnly Property MinWidth_ParaResponsive() As Integer
        Get
            Return Me.PropiedadesAvanzadas.ItemValueInt("minwidth_px", -1)
        End Get
    End Property

    Public ReadOnly Property MaxWidth_ParaResponsive() As Integer
        Get
            Return Me.PropiedadesAvanzadas.ItemValueInt("maxwidth_px", -1)
        End Get
    End Property
    ''' <summary>
    ''' Returns 0 to hide and -1 to show, -1 being the Integer value of VB True. Computed fields,
    ''' fields with cfcolumn_visible off, and Formulario fields unless
    ''' CONFIG_CAMPOFORMULARIO_MOSTRARCAMPOSFORM is enabled, are hidden.
    ''' </summary>
    Public Overridable ReadOnly Property Visible_En_Tabla() As Integer
        Get
            If Me.OmitirAlLeer Then Return 0
            If Not Me.PropiedadesAvanzadas.ItemValueBool("cfcolumn_visible", True) Then Return 0
            If Me.Tipo IsNot Nothing AndAlso Me.Tipo.TipoCampo = eTipoCampoformulario.Formulario AndAlso Not MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_MOSTRARCAMPOSFORM") Then Return 0
            Return -1
        End Get
    End Property

    ''' <summary>
    ''' Same rules as Visible_En_Tabla, with the Excel-specific key cfcolumn_visible_xls in place of
    ''' cfcolumn_visible.
    ''' </summary>
    Public Overridable ReadOnly Property Visible_En_Exportacion_Excel() As Integer

        Get
            If Me.OmitirAlLeer Then Return 0
            If Not Me.PropiedadesAvanzadas.ItemValueBool("cfcolumn_visible_xls", True) Then Return 0
            If Me.Tipo IsNot Nothing AndAlso Me.Tipo.TipoCampo = eTipoCampoformulario.Formulario AndAlso Not MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_MOSTRARCAMPOSFORM") Then Return 0

            Return -1
        End Get


    End Property

    ''' <summary>
    ''' Never empty: cssclass "a" with CssClassXCalculo "b" gives " a b input-group  ", and with
    ''' neither set the result is still padded around input-group.
    ''' </summary>
    Public Overridable ReadOnly Property cssClass_Modif() As String
        Get
            Dim cls As String = PropiedadesAvanzadas.ItemValueSTR("cssclass", String.Empty)
            If CssClassXCalculo <> String.Empty Then cls &= " " & CssClassXCalculo

            Return String.Format(" {0} ", cls & " input-group ")
        End Get
    End Property

    ''' <summary>
    ''' Prefixes the form's own trace when a form is attached and ends with a line break, so traces
    ''' of nested calls stack line by line.
    ''' </summary>
    Public Overridable ReadOnly Property TrazaParaDebug() As String
        Get
            Dim strTraza As String = Me.ColumnName
            If Me.MiFormulario IsNot Nothing Then strTraza = Me.MiFormulario.TrazaParaDebug & strTraza
            Return strTraza & vbCrLf
        End Get
    End Property

    ''' <summary>
    ''' Unlike Visible_En_Tabla, this hides every Formulario field whatever the configuration, and
    ''' it inspects the field passed in, not Me; that field's Tipo must resolve.
    ''' </summary>
    Protected Overridable Function OcultarColumnaXPropiedadesDelCampo(ByVal aCampo As cCatalogProcesoCampo) As Boolean
        If Not aCampo.PropiedadesAvanzadas.ItemValueBool("cfcolumn_visible", True) Then Return True
        If aCampo.Tipo.TipoCampo = eTipoCampoformulario.Formulario Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Drops all error flags and messages by replacing the error state, re-reading
    ''' CONFIG_FORM_MARCARERRORES so a configuration change takes effect.
    ''' </summary>
    Public Overridable Sub Limpiar()
        Me.ConError = New cConError(MiCom.Habilitado("CONFIG_FORM_MARCARERRORES"))
    End Sub

    ''' <summary>
    ''' Creates a plain cCatalogProcesoCampo that keeps this field's error-marking flag, then lets
    ''' Auxclonar_ copy the state into it.
    ''' </summary>
    Public Overridable Function clonar(ByVal completo As Boolean) As cCatalogProcesoCampo
        Dim C As New cCatalogProcesoCampo(Me.MiCom, ConError.Habilitado)
        Return Auxclonar_(C, completo)
    End Function

    ''' <summary>
    ''' Copies the source field's calculation, and for Formulario fields its record events, as new
    ''' calculation rows saved on this field. Both fields need MiFormulario, since the property list
    ''' and the rows use form names.
    ''' </summary>
    Public Overrides Sub ClonarCalculosDesde(ByVal Origen As cCatalogComponentePlan)
        Dim OrigenField As cCatalogProcesoCampo
        Dim Props As cListaDePropiedades
        If TypeOf Origen Is cCatalogProcesoCampo Then

            OrigenField = DirectCast(Origen, cCatalogProcesoCampo)
            ' Props is built from the source field, so its CFDCC_CALCULO and event properties
            ' carry the source's texts.
            Props = OrigenField.Todas_las_propiedades_posibles

            If OrigenField.Calculo IsNot Nothing Then
                Dim EventoCalculo As cPropiedad_CalculoCampo = DirectCast(Props.Item("CFDCC_CALCULO").Clonar(), cPropiedad_CalculoCampo)
                ' Marking the cloned property Nuevo makes Save(Me) store it as a new row for this
                ' field under this field's form.
                EventoCalculo.Estado = eEstadoModificacion.Nuevo
                EventoCalculo.CatalogFormularioDesigner = MiFormulario.Nombre
                EventoCalculo.Save(Me)

            End If

            ' Each action type is mapped to its property id by IdEventoXIdProp; types without a
            ' mapping return an empty string and are skipped.
            If Me.TipoCampoId = eTipoCampoformulario.Formulario Then
                ' Guardamos los eventos que no sean OnChange y OnLoad, ya que esos eventos se guardan en el propio campo al que afectan
                For Each EventoCampo As cFormularioEventoCampo In OrigenField.Acciones
                    Dim IdSame As String = IdEventoXIdProp(EventoCampo.Tipo)
                    If cUtilCadena.IsNotNull(IdSame) Then
                        Dim EventoCalculo As cPropiedad_CalculoCampo = DirectCast(Props.Item(IdSame).Clonar(), cPropiedad_CalculoCampo)
                        EventoCalculo.Estado = eEstadoModificacion.Nuevo
                        EventoCalculo.CatalogFormularioDesigner = MiFormulario.Nombre
                        EventoCalculo.Save(Me)

                    End If


                Next


            End If

        End If

    End Sub

    ''' <summary>
    ''' Also hands the form to the cached type, so a type loaded before the form was attached refers
    ''' to the same form.
    ''' </summary>
    Public Sub PropagarMiFormulario(ByVal aF As cCatalogFormulario)
        Me.MiFormulario = aF
        If Me.pTipo IsNot Nothing Then Me.pTipo.MiFormulario = aF
    End Sub

    ''' <summary>
    ''' Infers the label position from coordinates, testing below, above, left and right in that
    ''' order, so the first test that holds wins.
    ''' </summary>
    Public Function PosicionDeEtiquetaXCoordenadas() As eTipoPosicionEtiqueta

        ' E.g. Y 1000 with Height 900 makes the bottom edge 1900; YLabel 2000 is at or past it and
        ' gives Inferior_Izquierda, while YLabel 1050 is within 100 of Y and counts as above.
        Dim izg_derecha_inf As Boolean = Me.YLabel >= Me.Y + Me.Height
        Dim izg_derecha_arriba As Boolean = Me.YLabel < Me.Y + 100
        Dim izg_lateral As Boolean = Me.XLabel < Me.X
        Dim derecha_lateral As Boolean = Me.XLabel >= Me.X + Me.Width

        If izg_derecha_inf Then
            Return eTipoPosicionEtiqueta.Inferior_Izquierda
        ElseIf izg_derecha_arriba Then

            ' Above with a horizontal offset over 200 counts as centred, e.g. XLabel 1300 with X
            ' 1000 gives Centrada.
            If Me.XLabel - Me.X > 200 Then
                Return eTipoPosicionEtiqueta.Centrada
            Else
                Return eTipoPosicionEtiqueta.Superior_Izquierda
            End If

        ElseIf izg_lateral Then
            Return eTipoPosicionEtiqueta.Lateral_Izquierdo
        ElseIf derecha_lateral Then
            Return eTipoPosicionEtiqueta.Lateral_Derecho

        ElseIf izg_derecha_inf = False AndAlso _
               izg_derecha_arriba = False AndAlso _
               izg_lateral = False AndAlso _
               derecha_lateral = False Then
            ' Reached when the label lies inside the control's box on both axes, so no position
            ' applies.
            Return eTipoPosicionEtiqueta.No_Tiene
        Else
            Return eTipoPosicionEtiqueta.Superior_Izquierda
        End If
    End Function

    ''' <summary>
    ''' Base fields report False.
    ''' </summary>
    Public Overridable ReadOnly Property SoyCampoFormAgenda() As Boolean
        Get
            Return False
        End Get

    End Property

    ''' <summary>
    ''' Copies this field into C. Links, calculation overrides, dependency collections and actions
    ''' are reset. With completo the full layout and a cloned calculation are copied; without it the
    ''' default layout of a new field is used.
    ''' </summary>
    Public Overridable Function Auxclonar_(ByVal C As cCatalogProcesoCampo, ByVal completo As Boolean) As cCatalogProcesoCampo
        Try
            ' The clone starts without a form; the caller must attach one, e.g. with
            ' PropagarMiFormulario, before anything that reads MiFormulario.
            C.MiFormulario = Nothing
            C.MiDatoProceso = Me.MiDatoProceso

            C.MiCatalogProceso = MiCatalogProceso
            C.MiTabBloqueContenedor = Me.MiTabBloqueContenedor
            C.pColumnName = Me.pColumnName
            C.Titulo = Me.Titulo
            C.TituloOriginal = Me.TituloOriginal
            C.Publico = Me.Publico
            C.pObligatorio = Me.pObligatorio
            C.pSololectura = Me.pSololectura
            C.pVisible = Me.pVisible

            ' Calculation overrides are not carried over, so the clone shows its stored mandatory,
            ' read-only and visible flags.
            C.pObligatorioCalculo = Nothing
            C.SoloLecturaCalculo = Nothing
            C.VisibleCalculo = Nothing

            C.pTipoCampoID = Me.pTipoCampoID
            ' Only combo types are carried over: combos with fixed values share the same type
            ' object and other combos get a cloned one. Every other type stays Nothing, and Tipo
            ' reloads it from pTipoCampoID on first access.
            C.pTipo = Nothing
            If Me.pTipo IsNot Nothing AndAlso Me.pTipo.EsCombo Then
                If Me.pTipo.ComboConValoresFijos Then
                    C.pTipo = Me.pTipo
                Else
                    C.pTipo = Me.pTipo.Clonar
                End If

            End If

            ' pTipoCampoID is already set, so the source's parsed settings are rebuilt into
            ' strings and parsed again on the clone; e.g. a Texto source with length 50 and no
            ' password gets SubTipo "50" and Subtipo1 "|0||".
            C.SubTipo = pReconstruirSubtipo()
            C.Subtipo1 = pReconstruirSubtipo1()
            C.pAuxTratamientoDeSubtipo()
            C.NombreCampoHijo = Me.NombreCampoHijo
            ' Parent and child links are dropped and only NombreCampoHijo survives, so the links
            ' must be resolved again for the clone.
            C.pCampoHijo = Nothing
            C.pCampoPadre = Nothing


            ' A complete clone gets empty dependency collections and no actions, so the
            ' calculation graph must be rebuilt separately; its cloned calculation is bound to the
            ' clone.
            If completo Then
                C.Calculo_ModificoA = New Collection
                C.Calculo_CondicionoAElemDisOnClick = New Collection
                C.Calculo_ModificoAElemDisOnload = New Collection
                C.Calculo_SoyModificadoPor = New Collection

                If Me.Calculo IsNot Nothing Then
                    C.Calculo = Me.Calculo.clonar_()
                    C.Calculo.MiCampo = C
                End If
                C.Calculo_ParticipoEnElCampoGeneralDelFormulario = Me.Calculo_ParticipoEnElCampoGeneralDelFormulario

                C.Acciones = New Collection
                C.X = Me.X
                C.Y = Me.Y
                C.Width = Me.Width
                C.pHeightRESP = Me.pHeightRESP
                C.pHeightPA = Me.pHeightPA
                C.XLabel = Me.XLabel
                C.YLabel = Me.YLabel
                C.WidthObj = Me.WidthObj
                C.HeightObj = Me.HeightObj
                C.WidthLabel = Me.WidthLabel
                C.HeightLabel = Me.HeightLabel
                C.DistObjTop = Me.DistObjTop
                C.DistObjBottom = Me.DistObjBottom
                C.DistObjRight = Me.DistObjRight
                C.DistObjLeft = Me.DistObjLeft
                C.DistObjLbTop = Me.DistObjLbTop

                C.BloqueoObjTop = Me.BloqueoObjTop
                C.BloqueoObjBottom = Me.BloqueoObjBottom
                C.BloqueoObjLeft = Me.BloqueoObjLeft
                C.BloqueoObjRight = Me.BloqueoObjRight

                C.BloqueoLblTop = Me.BloqueoLblTop
                C.BloqueoLblBottom = Me.BloqueoLblBottom
                C.BloqueoLblLeft = Me.BloqueoLblLeft
                C.BloqueoLblRight = Me.BloqueoLblRight

                C.FontCampo = Me.FontCampo
                C.FontCampoInfo = Me.FontCampoInfo
                C.FontLabel = Me.FontLabel
                C.FontLabelInfo = Me.FontLabelInfo
                C.ColorCampo = Me.ColorCampo
                C.ColorLabel = Me.ColorLabel
                C.ValorXdefecto = Me.ValorXdefecto
                C.Ayuda = Me.Ayuda
                C.Placeholder = Me.Placeholder
                C.PropiedadesAvanzadas = Me.PropiedadesAvanzadas
            Else
                C.X = 0
                C.Y = 602
                C.Width = 3000
                C.HeightPA = cCatalogProcesoCampo.MIN_HEIGHTPA
                C.HeightRESP = cCatalogProcesoCampo.MIN_HEIGHTRESP
                C.XLabel = 0
                C.YLabel = 0
                C.WidthLabel = 3000
                C.HeightLabel = cCatalogProcesoCampo.MIN_HEIGHTPA_LABEL

            End If

            ' These settings are copied in both modes.
            C.Orden = Me.Orden
            C.primeroenlinea = Me.primeroenlinea
            C.posicionetiqueta = Me.posicionetiqueta
            C.ncol = Me.ncol
            C.pPassword = Me.pPassword
            C.pDecimales = Me.pDecimales
            C.pLongitudEnCaracteres = Me.pLongitudEnCaracteres
            C.pTextBoxExpandible = Me.pTextBoxExpandible
            C.pTextBoxExpandibleAncho = Me.pTextBoxExpandibleAncho
            C.pTextBoxExpandibleAlto = Me.pTextBoxExpandibleAlto

            Return C
        Catch ex As Exception
            TrataError(ex, MiCom, "clonar")
            Return Nothing
        End Try
    End Function
#End Region

#Region "Campo"


#Region "De Los Campos del formulario: Generales"
    ''' <summary>
    ''' Column name; every loader upper-cases it, and Update, Delete and the tab relation compare it
    ''' lower-cased.
    ''' </summary>
    Protected pColumnName As String = String.Empty
    ''' <summary>
    ''' Titulo may change at run time while TituloOriginal keeps the loaded title; the loaders strip
    ''' asterisks from both when the field names a child.
    ''' </summary>
    Public Titulo As String = String.Empty
    Public TituloOriginal As String = String.Empty
    Public Publico As Boolean = True
    ''' <summary>
    ''' Stored flags as loaded; Obligatorio_, Sololectura_ and Visible_ check the calculation
    ''' overrides below first.
    ''' </summary>
    Protected pObligatorio As Boolean = False
    Protected pSololectura As Boolean = False
    Protected pVisible As Boolean = True


    ''' <summary>
    ''' Nothing means no override; the values come from calculation results and are cleared in
    ''' clones.
    ''' </summary>
    Protected pObligatorioCalculo As Nullable(Of Boolean) = Nothing
    Public SoloLecturaCalculo As Nullable(Of Boolean) = Nothing
    Public VisibleCalculo As Nullable(Of Boolean) = Nothing

    ''' <summary>
    ''' Replaced in the constructor with an instance that carries the caller's error-marking flag.
    ''' </summary>
    Public ConError As cConError = New cConError(False)
    ''' <summary>
    ''' Type id as text. The code compares it with eTipoCampoformulario values after Val, and Val
    ''' turns a non-numeric id into 0.
    ''' </summary>
    Protected pTipoCampoID As String
    ''' <summary>
    ''' Cached type, loaded lazily by Tipo; TipoCampoId clears it when the id changes.
    ''' </summary>
    Protected pTipo As cCatalogFormularioTipoDatos = Nothing
    ''' <summary>
    ''' Pipe-separated subtype strings; pAuxTratamientoDeSubtipo and pAuxTratamientoDeSubtipo1
    ''' define the segment layout.
    ''' </summary>
    Public SubTipo As String = String.Empty
    Public Subtipo1 As String = String.Empty
    Public NombreCampoHijo As String = String.Empty
    ''' <summary>
    ''' Combo-typed links to a parent and child field; CampoPadre and CampoHijo expose them as plain
    ''' fields.
    ''' </summary>
    Protected pCampoHijo As cCatalogProcesoCampo_Combo = Nothing
    Protected pCampoPadre As cCatalogProcesoCampo_Combo = Nothing

    ''' <summary>
    ''' Extra CSS class from the last calculation result, appended by cssClass_Modif.
    ''' </summary>
    Public CssClassXCalculo As String = String.Empty

    ''' <summary>
    ''' Fields whose calculations depend on this one, walked by Ejecuta_Calculo_Asincrono,
    ''' DisparaCalculo_Asincrono and ProvocaCalculo.
    ''' </summary>
    Public Calculo_ModificoA As Collection = New Collection()
    ''' <summary>
    ''' Design elements whose onload calculation depends on this field; Ejecuta_Calculo_Asincrono
    ''' marks them as "_" plus their Id in its visited collection.
    ''' </summary>
    Public Calculo_ModificoAElemDisOnload As Collection = New Collection()
    Public Calculo_CondicionoAElemDisOnClick As Collection = New Collection
    ''' <summary>
    ''' Inverse link: fields whose change modifies this one, read by SoyObjetoDeCalculo_Asincrono.
    ''' </summary>
    Public Calculo_SoyModificadoPor As Collection = New Collection()
    ''' <summary>
    ''' Active calculation, and the one displaced by ResolverConflictoConCalculosDeCampo; each later
    ''' conflict overwrites Calculo_Obsoleto.
    ''' </summary>
    Public Calculo As cCalculo_Campo = Nothing
    Public Calculo_Obsoleto As cCalculo_Campo = Nothing
    ''' <summary>
    ''' When True, ProvocaCalculo reports a calculation even when nothing depends on the field.
    ''' </summary>
    Public Calculo_ParticipoEnElCampoGeneralDelFormulario As Boolean = False

    ''' <summary>
    ''' Field events keyed by the name of their eTipoEventoCampo value, the key AccionXTipo looks
    ''' up.
    ''' </summary>
    Public Acciones As Collection = New Collection()

    ''' <summary>
    ''' Layout coordinates and sizes, stored by Insert_RESP and compared by
    ''' PosicionDeEtiquetaXCoordenadas.
    ''' </summary>
    Public X As Integer = 0
    Public Y As Integer = 0
    Public Width As Integer = 0
    ''' <summary>
    ''' Backing values of Height, HeightPA and HeightRESP; direct assignments such as those in Load
    ''' and Auxclonar_ skip the factor-15 coupling.
    ''' </summary>
    Protected pHeightPA As Integer = 0
    Protected pHeightRESP As Integer = 0

    'de la etiqueta
    Public XLabel As Integer = 0
    Public YLabel As Integer = 0

    Public WidthObj As Integer = 0
    Public HeightObj As Integer = 0
    Public WidthLabel As Integer = 0
    Public HeightLabel As Integer = 0

    Public DistObjTop As Integer = 0
    Public DistObjBottom As Integer = 0
    Public DistObjRight As Integer = 0
    Public DistObjLeft As Integer = 0
    Public DistObjLbTop As Integer = 0


    Public BloqueoObjTop As Integer = 0
    Public BloqueoObjBottom As Integer = 0
    Public BloqueoObjLeft As Integer = 0
    Public BloqueoObjRight As Integer = 0

    Public BloqueoLblTop As Integer = 0
    Public BloqueoLblBottom As Integer = 0
    Public BloqueoLblLeft As Integer = 0
    Public BloqueoLblRight As Integer = 0

    Public FontCampo As String = String.Empty
    ''' <summary>
    ''' Parsed font details; the loaders rebuild them only from a non-empty font string, otherwise
    ''' the default instance stays and only its colour is set.
    ''' </summary>
    Public FontCampoInfo As New cUtilFuente
    Public FontLabel As String = String.Empty
    Public FontLabelInfo As New _Comunes.cUtilFuente
    Public ColorCampo As Integer = 0
    Public ColorLabel As Integer = 0
    Public ValorXdefecto As String = String.Empty

    Public Ayuda As String = String.Empty
    Public Placeholder As String = String.Empty

    Public Orden As Integer = 0
    Public primeroenlinea As Boolean = False
    ''' <summary>
    ''' Members without a value continue the sequence, so Lateral_Izquierdo is 5 and No_Tiene 6;
    ''' LoadXMLDPLANV2 casts the etiqueta attribute straight to this type.
    ''' </summary>
    Public Enum eTipoPosicionEtiqueta
        Inferior_Izquierda = 1
        Superior_Izquierda = 2
        Centrada = 3
        Lateral_Derecho = 4
        Lateral_Izquierdo
        No_Tiene
    End Enum
    Public posicionetiqueta As eTipoPosicionEtiqueta = cCatalogProcesoCampo.eTipoPosicionEtiqueta.Superior_Izquierda
    ''' <summary>
    ''' Column count, 4 by default; CrearNewCampo starts new fields at 3, or 1 for SiNo.
    ''' </summary>
    Public ncol As cNcol = New cNcol(4)


    ''' <summary>
    ''' Block id read from BLOQUE on responsive loads; UnassigendTAB and CrearNewCampo clear it.
    ''' </summary>
    Public idbloque As String = String.Empty

#End Region


#Region "Subtipo"
    ''' <summary>
    ''' -1 means no length is set; pReconstruirSubtipo writes a length only when it is above zero.
    ''' </summary>
    Protected pLongitudEnCaracteres As Integer = -1
    ''' <summary>
    ''' 2 decimals unless the subtype or the DPLANV2 attribute gives another number.
    ''' </summary>
    Protected pDecimales As Integer = 2
    'Boolean
    Protected pPassword As Boolean = False
    Protected pTextBoxExpandible As Boolean = False

    ''' <summary>
    ''' -1 means no explicit size; TextBoxEXpandibleAncho and TextBoxEXpandibleAlto then derive one
    ''' from Width or Height.
    ''' </summary>
    Protected pTextBoxExpandibleAncho As Integer = -1
    Protected pTextBoxExpandibleAlto As Integer = -1
#End Region

    ''' <summary>
    ''' Client control name, sent as the first argument of the call built by TostringJSAjax.
    ''' </summary>
    Public AjaxJSInfoNombreControl As String = String.Empty

    ''' <summary>
    ''' The calculation override wins over the stored flag when it has a value.
    ''' </summary>
    Public ReadOnly Property Obligatorio_ As Boolean
        Get
            Return If(pObligatorioCalculo.HasValue, pObligatorioCalculo.Value, pObligatorio)
        End Get
    End Property
    ''' <summary>
    ''' Nothing clears the override and returns at once, leaving any mandatory error in place. A
    ''' value sets the override; if the field then isn't mandatory, a pending mandatory error is
    ''' dropped, e.g. setting False on a field flagged ConErrorObligatorio clears that flag.
    ''' </summary>
    Public WriteOnly Property SetObligatorio_ As Nullable(Of Boolean)
        Set(ByVal Value As Nullable(Of Boolean))
            If Not Value.HasValue Then
                pObligatorioCalculo = Nothing
                Exit Property
            End If
            If Value.HasValue Then
                pObligatorioCalculo = CType(Value, Boolean)
            End If
            If Me.Obligatorio_ = False And ConError.ConErrorObligatorio Then
                ConError.ConErrorObligatorio = False
            End If
        End Set
    End Property

    Public ReadOnly Property ObligatorioCalculo_HasValue As Nullable(Of Boolean)
        Get
            Return pObligatorioCalculo.HasValue
        End Get

    End Property

    ''' <summary>
    ''' The setter writes only the override, so pSololectura and what Insert_RESP stores stay
    ''' unchanged; ActualizaNodoXML writes the effective value.
    ''' </summary>
    Public Property Sololectura_ As Boolean
        Get
            Return If(SoloLecturaCalculo.HasValue, SoloLecturaCalculo.Value, pSololectura)
        End Get
        Set(ByVal Value As Boolean)
            SoloLecturaCalculo = Value
        End Set
    End Property

    ''' <summary>
    ''' Like Sololectura_, the setter only writes the calculation override and leaves pVisible as
    ''' loaded.
    ''' </summary>
    Public Property Visible_ As Boolean
        Get
            Return If(VisibleCalculo.HasValue, VisibleCalculo.Value, pVisible)
        End Get
        Set(ByVal Value As Boolean)
            VisibleCalculo = Value
        End Set
    End Property

    ''' <summary>
    ''' Needs MiFormulario. In manual mode nothing triggers; otherwise a dependent field, a
    ''' dependent HTML, iframe, text or subform element, or a part in the form's general
    ''' calculation, does.
    ''' </summary>
    Public ReadOnly Property ProvocaCalculo() As Boolean
        Get
            If Me.MiFormulario.ModoCalculo = cCatalogFormulario.eModoCalculo.ModoCalculo_Manual Then Return False
            Return Calculo_ModificoA.Count > 0 Or ElementosDis_ModificablesXCalculos.Count > 0 Or Calculo_ParticipoEnElCampoGeneralDelFormulario

        End Get
    End Property
    ''' <summary>
    ''' Builds a new collection on every read, keyed by element Id; Collection.Add throws on a
    ''' repeated key.
    ''' </summary>
    Protected ReadOnly Property ElementosDis_ModificablesXCalculos() As Collection
        Get
            Dim col As New Collection
            For Each D As cCatalogFormularioElementoDiseno In Calculo_ModificoAElemDisOnload
                If D.TipoElementoDiseno = cCatalogFormularioElementoDiseno.eTipoElementoDiseno.Html Or
                    D.TipoElementoDiseno = cCatalogFormularioElementoDiseno.eTipoElementoDiseno.Iframe Or
                    D.TipoElementoDiseno = cCatalogFormularioElementoDiseno.eTipoElementoDiseno.Texto Or
                    D.TipoElementoDiseno = cCatalogFormularioElementoDiseno.eTipoElementoDiseno.SubFormulario Then
                    col.Add(D, D.Id)
                End If
            Next

            Return col


        End Get
    End Property

    ''' <summary>
    ''' Setting a combo parent passes this field's effective mandatory and read-only state on to it,
    ''' so the parent follows its child.
    ''' </summary>
    Public Property CampoPadre() As cCatalogProcesoCampo
        Get
            Return Me.pCampoPadre
        End Get
        Set(ByVal Value As cCatalogProcesoCampo)
            pCampoPadre = Value
            If Value IsNot Nothing AndAlso TypeOf Me.pCampoPadre Is cCatalogProcesoCampo_Combo Then
                pCampoPadre.SetObligatorio_ = Me.Obligatorio_
                'es el campo padre, le transmitimos nuestro estado de sololectura
                pCampoPadre.Sololectura_ = Me.Sololectura_
            End If

        End Set
    End Property

    ''' <summary>
    ''' Walks up the parent chain comparing Nombre with exact case, and returns the first match, or
    ''' Nothing at the top.
    ''' </summary>
    Public Function Find_CampoPadreXNombre(ByVal nombre As String) As cCatalogProcesoCampo
        If Me.Nombre = nombre Then
            Return Me
        ElseIf Me.CampoPadre Is Nothing Then
            Return Nothing
        Else
            Return Me.CampoPadre.Find_CampoPadreXNombre(nombre)
        End If


    End Function
    ''' <summary>
    ''' Keeps NombreCampoHijo in step with the link: the child's name, or an empty string after
    ''' clearing.
    ''' </summary>
    Public Property CampoHijo() As cCatalogProcesoCampo
        Get
            Return pCampoHijo
        End Get
        Set(ByVal Value As cCatalogProcesoCampo)
            pCampoHijo = Value
            If pCampoHijo Is Nothing Then
                NombreCampoHijo = String.Empty
            Else
                NombreCampoHijo = pCampoHijo.Nombre

            End If
        End Set
    End Property


    Public ReadOnly Property Tipo_() As cCatalogFormularioTipoDatos
        Get
            Return Me.Tipo
        End Get
    End Property
    ''' <summary>
    ''' Loads the type on first use, or again when ForzarRefresco is True, and only when the id
    ''' isn't empty; a failed load leaves Nothing, so the next read tries again.
    ''' </summary>
    Public ReadOnly Property Tipo(Optional ByVal ForzarRefresco As Boolean = False) As cCatalogFormularioTipoDatos
        Get
            If (pTipo Is Nothing Or ForzarRefresco) And Me.pTipoCampoID <> String.Empty Then
                pTipo = New cCatalogFormularioTipoDatos(Me.MiFormulario)
                If Not pTipo.Load__BD_Or_XMLV1(pTipoCampoID) Then pTipo = Nothing

            End If
            Return pTipo
        End Get
    End Property

    ''' <summary>
    ''' Replaces the cached type from a V1 XML node; a Nothing node leaves no type, and Tipo then
    ''' loads it lazily by id.
    ''' </summary>
    Public Sub LoadTipoDatosXXMLV1(ByRef aXMLTipoD As Xml.XmlNode)
        Try
            pTipo = Nothing
            If aXMLTipoD Is Nothing Then Exit Sub
            pTipo = New cCatalogFormularioTipoDatos(Me.MiFormulario)
            If Not pTipo.Load__BD_Or_XMLV1(pTipoCampoID, aXMLTipoD) Then pTipo = Nothing


        Catch ex As Exception
            TrataError(ex, MiCom, "LoadTipoDatosXXML")
        End Try

    End Sub
    ''' <summary>
    ''' Reads the type from the node's tipocampo child; LoadXMLDPLANV2 sets pTipoCampoID before
    ''' calling it.
    ''' </summary>
    Public Sub LoadTipoDatosXDPLANXMLV2(ByRef aXMLTipoD As Xml.XmlNode)
        Try
            pTipo = Nothing
            If aXMLTipoD Is Nothing Then Exit Sub
            Dim xmlTipoCampo As Xml.XmlNode = cUtilXML.GetNodoHijoXNombre(aXMLTipoD, "tipocampo")
            pTipo = New cCatalogFormularioTipoDatos(Me.MiFormulario)
            If Not pTipo.LoadXDPLANXMLV2(pTipoCampoID, xmlTipoCampo) Then pTipo = Nothing


        Catch ex As Exception
            TrataError(ex, MiCom, "LoadTipoDatosXXML")
        End Try

    End Sub

    ''' <summary>
    ''' Overridable; Delete and the debug texts use it, so a subclass can change which name they
    ''' match.
    ''' </summary>
    Public Overridable ReadOnly Property Nombre() As String
        Get
            Return Me.pColumnName
        End Get
    End Property

    Public Overridable Property ColumnName() As String
        Get
            Return Me.pColumnName
        End Get
        Set(ByVal Value As String)

            Me.pColumnName = Value
        End Set
    End Property

    ''' <summary>
    ''' A new id drops the cached type so Tipo reloads it; assigning the same id keeps the cache.
    ''' </summary>
    Public Property TipoCampoId() As String

        Get

            Return Me.pTipoCampoID
        End Get

        Set(ByVal Value As String)
            If Me.pTipoCampoID <> Value Then
                Me.pTipo = Nothing
            End If
            Me.pTipoCampoID = Value
        End Set

    End Property


    ''' <summary>
    ''' Names containing a double underscore are not stored in the database, e.g. "A__B" gives
    ''' False.
    ''' </summary>
    Public ReadOnly Property SeGuardaEnBaseDatos() As Boolean
        Get
            If Me.pColumnName.IndexOf("__") >= 0 Then Return False Else Return True
        End Get
    End Property

#End Region

#Region "Carga/Salvar/Borrar campos del formulario-proceso"

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   CARGAR DEL SELECT    
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Overridable Function Load(ByRef sel As cSelect_) As Boolean
        'cargamos el campos con las PARAMETROS 

        Try

            ' Reads one designer row into the field; the column name is upper-cased here.
            Me.pColumnName = sel.Campo("Campo").ToString.ToUpper

            Me.Titulo = sel.Campo("Titulo").ToString
            Me.TituloOriginal = Me.Titulo
            Me.Publico = sel.CampoBool("Publico")
            Me.pObligatorio = sel.CampoBool("Obligatorio")
            Me.pSololectura = sel.CampoBool("SoloLectura")
            ' The row has no visibility column, so every field loaded this way starts visible.
            Me.pVisible = True
            Me.pTipoCampoID = sel.Campo("Tipo").ToString
            Me.SubTipo = sel.Campo("SubTipo").ToString
            ' SUBTIPO1 and the columns read with the SiExiste calls may be missing from the row;
            ' defaults are used then.
            Me.Subtipo1 = sel.CampoSiExiste("SubTipo1", String.Empty).ToString
            Me.NombreCampoHijo = sel.Campo("CampoHijo").ToString

            Me.X = sel.CampoNum("X")
            Me.Y = sel.CampoNum("Y")
            Me.Width = sel.CampoNum("Width")
            ' Assigned to pHeightPA directly, so unlike HeightPA it leaves pHeightRESP untouched.
            Me.pHeightPA = sel.CampoNum("Height")
            Me.XLabel = sel.CampoNum("xLabel")
            Me.YLabel = sel.CampoNum("yLabel")

            Me.WidthObj = sel.CampoNum("WidthObj")
            Me.HeightObj = sel.CampoNum("HeightObj")
            Me.WidthLabel = sel.CampoNum("WidthLbl")
            Me.HeightLabel = sel.CampoNum("HeightLbl")

            Me.DistObjTop = sel.CampoNum("DistObjTop")
            Me.DistObjBottom = sel.CampoNum("DistObjBottom")
            Me.DistObjRight = sel.CampoNum("DistObjRight")
            Me.DistObjLeft = sel.CampoNum("DistObjLeft")

            Me.BloqueoObjTop = sel.CampoNumSiExiste("BloqueoObjTop")
            Me.BloqueoObjBottom = sel.CampoNum("BloqueoObjBottom")
            Me.BloqueoObjLeft = sel.CampoNum("BloqueoObjLeft")

            Me.BloqueoObjRight = sel.CampoNum("BloqueoObjRight")

            Me.BloqueoLblTop = sel.CampoNum("BloqueoLblTop")
            Me.BloqueoLblBottom = sel.CampoNum("BloqueoLblBottom")
            Me.BloqueoLblLeft = sel.CampoNum("BloqueoLblLeft")
            Me.BloqueoLblRight = sel.CampoNum("BloqueoLblRight")

            Me.FontCampo = sel.Campo("FontCampo").ToString
            Me.ColorCampo = sel.CampoNum("ColorCampo")
            If Me.FontCampo <> String.Empty Then Me.FontCampoInfo = New cUtilFuente(Me.FontCampo)
            ' The colour passed to the font is the column value as read, not the converted
            ' ColorCampo.
            FontCampoInfo.Set_FontColor = sel.Campo("ColorCampo")

            Me.FontLabel = sel.Campo("FontLabel").ToString
            Me.ColorLabel = sel.CampoNum("ColorLabel")
            If Me.FontLabel <> "" Then Me.FontLabelInfo = New cUtilFuente(Me.FontLabel)
            Me.FontLabelInfo.Set_FontColor = sel.Campo("ColorLabel")


            ' Responsive columns are read only when the form is already attached and responsive,
            ' so MiFormulario must be set before Load for them to apply.
            If Me.MiFormulario IsNot Nothing AndAlso Me.MiFormulario.PA_Responsive Then
                ncol = New cNcol(sel.CampoNumSiExiste("NCOL", 4))
                primeroenlinea = sel.CampoBoolSiExiste("PRIMEROENLINEA", False)
                Me.Orden = sel.CampoNumSiExiste("RORDEN", 0)
                idbloque = sel.CampoSiExiste("BLOQUE", String.Empty).ToString
                pHeightRESP = sel.CampoNumSiExiste("RHeight", Me.Height / 15)
            End If

            Me.ValorXdefecto = sel.Campo("ValorXdefecto").ToString
            Me.Ayuda = sel.Campo("Ayuda").ToString


            ' Links are resolved later by name; titles of fields that name a child lose their
            ' asterisks.
            pCampoHijo = Nothing
            pCampoPadre = Nothing
            If cUtilCadena.IsNotNull(Me.NombreCampoHijo) Then
                Me.Titulo = Me.Titulo.Replace("*", "")
                Me.TituloOriginal = Me.Titulo
            End If

            ' Decimal fields: a numeric SubTipo gives the count, otherwise the first segment split
            ' by SEPARADOR is tried; e.g. "3" gives 3 and "x" keeps 2.
            If IsNumeric(pTipoCampoID) Then
                Select Case CType(Val(pTipoCampoID), eTipoCampoformulario)
                    Case eTipoCampoformulario.NumericoDecimal
                        pDecimales = 2
                        If cUtilCadena.IsNotNull(Me.SubTipo) Then
                            If IsNumeric(Me.SubTipo) Then
                                pDecimales = CType(Me.SubTipo, Integer)
                            Else
                                Dim subtipos() As String = Me.SubTipo.Split(cUtilCaracteresEspeciales.SEPARADOR)
                                If IsNumeric(subtipos(0)) Then pDecimales = CType(subtipos(0), Integer)
                            End If
                            ' A negative count read here is raised to 0.
                            If pDecimales < 0 Then pDecimales = 0
                        End If


                    Case eTipoCampoformulario.Texto
                        Me.pAuxTratamientoDeSubtipo()
                End Select
            End If
            ' The final pass parses SubTipo and Subtipo1 by type, recomputing pDecimales for
            ' decimal fields from the first pipe segment, and its result is the return value.
            Return pAuxTratamientoDeSubtipo()

        Catch ex As Exception
            ' On failure the error is reported and the function returns False, the Boolean
            ' default.
            TrataError(ex, MiCom, "Load(cSelect)")

        End Try

    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  Carga de XML V1 es el XML original que representaba las ventanas PA
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Overridable Function LoadXMLV1(ByRef aXmlNode As Xml.XmlNode) As Boolean
        Try
            ' V1 nodes hold the same settings as the row loader under lower-case attribute names;
            ' HeightPA is used, so the RESP height becomes height / 15.
            Me.pColumnName = cUtilXML.strAttribute(aXmlNode, "id").ToUpper
            Me.Titulo = cUtilXML.strAttribute(aXmlNode, "titulo")
            Me.TituloOriginal = Me.Titulo
            Me.Publico = cUtilXML.BoolAttribute(aXmlNode, "publico", True)
            Me.pObligatorio = cUtilXML.BoolAttribute(aXmlNode, "obligatorio", False)
            Me.pSololectura = cUtilXML.BoolAttribute(aXmlNode, "sololectura", False)
            Me.pTipoCampoID = cUtilXML.strAttribute(aXmlNode, "tipo")
            Me.SubTipo = cUtilXML.strAttribute(aXmlNode, "subtipo")
            Me.Subtipo1 = cUtilXML.strAttribute(aXmlNode, "subtipo1")
            Me.NombreCampoHijo = cUtilXML.strAttribute(aXmlNode, "campohijo")

            Me.X = cUtilXML.IntAttribute(aXmlNode, "x")
            Me.Y = cUtilXML.IntAttribute(aXmlNode, "y")
            Me.Width = cUtilXML.IntAttribute(aXmlNode, "width")
            Me.HeightPA = cUtilXML.IntAttribute(aXmlNode, "height")
            Me.XLabel = cUtilXML.IntAttribute(aXmlNode, "xlabel")
            Me.YLabel = cUtilXML.IntAttribute(aXmlNode, "ylabel")

            Me.WidthObj = cUtilXML.IntAttribute(aXmlNode, "widthobj")
            Me.HeightObj = cUtilXML.IntAttribute(aXmlNode, "heightobj")
            Me.WidthLabel = cUtilXML.IntAttribute(aXmlNode, "widthlbl")
            Me.HeightLabel = cUtilXML.IntAttribute(aXmlNode, "heightlbl")

            Me.DistObjTop = cUtilXML.IntAttribute(aXmlNode, "distobjtop")
            Me.DistObjBottom = cUtilXML.IntAttribute(aXmlNode, "distobjbottom")
            Me.DistObjRight = cUtilXML.IntAttribute(aXmlNode, "distobjright")
            Me.DistObjLeft = cUtilXML.IntAttribute(aXmlNode, "distobjleft")

            Me.BloqueoObjTop = cUtilXML.IntAttribute(aXmlNode, "bloqueoobjtop")
            Me.BloqueoObjBottom = cUtilXML.IntAttribute(aXmlNode, "bloqueoobjbottom")
            Me.BloqueoObjLeft = cUtilXML.IntAttribute(aXmlNode, "bloqueoobjleft")

            Me.BloqueoObjRight = cUtilXML.IntAttribute(aXmlNode, "bloqueoobjright")

            Me.BloqueoLblTop = cUtilXML.IntAttribute(aXmlNode, "bloqueolbltop")
            Me.BloqueoLblBottom = cUtilXML.IntAttribute(aXmlNode, "bloqueolblbottom")
            Me.BloqueoLblLeft = cUtilXML.IntAttribute(aXmlNode, "bloqueolblleft")
            Me.BloqueoLblRight = cUtilXML.IntAttribute(aXmlNode, "bloqueolblright")

            Me.FontCampo = cUtilXML.strAttribute(aXmlNode, "fontcampo")
            Me.ColorCampo = cUtilXML.IntAttribute(aXmlNode, "colorcampo")
            If Me.FontCampo <> "" Then Me.FontCampoInfo = New cUtilFuente(Me.FontCampo)
            FontCampoInfo.Set_FontColor = ColorCampo

            Me.FontLabel = cUtilXML.strAttribute(aXmlNode, "fontlabel")
            If Me.FontLabel <> "" Then Me.FontLabelInfo = New cUtilFuente(Me.FontLabel)
            ' The label colour is applied only when the attribute is present, so an absent
            ' colorlabel keeps the font's own colour.
            If cUtilCadena.IsNotNull(cUtilXML.strAttribute(aXmlNode, "colorlabel")) Then
                Me.ColorLabel = cUtilXML.IntAttribute(aXmlNode, "colorlabel")
                Me.FontLabelInfo.Set_FontColor = Me.ColorLabel
            End If

            Me.ValorXdefecto = cUtilXML.strAttribute(aXmlNode, "valorxdefecto")
            Me.Ayuda = cUtilXML.strAttribute(aXmlNode, "ayuda")

            pCampoHijo = Nothing
            pCampoPadre = Nothing
            If Me.NombreCampoHijo <> String.Empty Then
                Me.Titulo = Me.Titulo.Replace("*", "")
                Me.TituloOriginal = Me.Titulo
            End If

            ' Advanced properties are read from the same field node.
            CargarPropiedadesAvanzadas__(aXmlNode)

            Return pAuxTratamientoDeSubtipo()

        Catch ex As Exception
            TrataError(ex, MiCom, "LoadXMLV1")
        End Try
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  Carga de XML DPLAN 2.0  es el XML con el que Arquero guarda los formularios 
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Overridable Function LoadXMLDPLANV2(ByRef aXmlNode As Xml.XmlNode) As Boolean
        Try

            ' DPLAN V2 nodes carry the column name in campo and the element id in id, plus
            ' responsive settings.
            Me.pColumnName = cUtilXML.strAttribute(aXmlNode, "campo").ToUpper
            Me.pTipoCampoID = cUtilXML.strAttribute(aXmlNode, "tipo")
            Me.Titulo = cUtilXML.strAttribute(aXmlNode, "titulo")
            Me.TituloOriginal = Me.Titulo
            Me.setID = cUtilXML.strAttribute(aXmlNode, "id")
            Me.Orden = cUtilXML.IntAttribute(aXmlNode, "orden")
            Me.primeroenlinea = cUtilXML.BoolAttribute(aXmlNode, "primeroenlinea", False)
            Me.posicionetiqueta = CType(cUtilXML.IntAttribute(aXmlNode, "etiqueta"), cCatalogProcesoCampo.eTipoPosicionEtiqueta)



            Me.SubTipo = cUtilXML.strAttribute(aXmlNode, "subtipo")
            Me.Subtipo1 = cUtilXML.strAttribute(aXmlNode, "subtipo1")

            ' Publico is always True for this format, and visible defaults to False when the
            ' attribute is absent.
            Me.Publico = True
            Me.pObligatorio = cUtilXML.BoolAttribute(aXmlNode, "obligatorio", False)
            Me.pSololectura = cUtilXML.BoolAttribute(aXmlNode, "sololectura", False)
            Me.pVisible = cUtilXML.BoolAttribute(aXmlNode, "visible", False)

            Me.ncol = New cNcol(cUtilXML.IntAttribute(aXmlNode, "ncol", 4))
            ' alto is a RESP height, so the PA height becomes alto × 15; the default 1 gives 15.
            Me.HeightRESP = cUtilXML.IntAttribute(aXmlNode, "alto", 1)

            ' Length, decimals and password come from their own attributes here, and
            ' pAuxTratamientoDeSubtipo isn't called; Decimales returns this pDecimales for this
            ' version.
            Me.pLongitudEnCaracteres = cUtilXML.IntAttribute(aXmlNode, "longitud", -1)
            Me.pDecimales = cUtilXML.IntAttribute(aXmlNode, "decimales", 2)
            Me.pPassword = cUtilXML.BoolAttribute(aXmlNode, "password", False)

            Me.Ayuda = cUtilXML.strAttribute(aXmlNode, "ayuda", String.Empty)

            ' pTipoCampoID was set above, and the type loader uses it.
            LoadTipoDatosXDPLANXMLV2(aXmlNode)
            CargarPropiedadesAvanzadas__(aXmlNode)


            Return True
        Catch ex As Exception
            TrataError(ex, MiCom, "LoadXMLDPLANV2")
            Return False
        End Try
    End Function


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  Carga del XML DPLAN 2.0  SOLO del los calculos 
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Overridable Function LoadCalculoXDPLANXMLV2(ByRef aXmlNodeCampo As Xml.XmlNode) As Boolean
        ' Each calculo child is attached to the field named by its own column, which may be
        ' another field of the form; MiFormulario must be set.
        Try
            'recuperamos el nombre del campo
            Dim NombreCampo As String = cUtilXML.strAttribute(aXmlNodeCampo, "campo")

            ' Comprobamos todos los códigos de campo que nos están llegando con los calculos
            ' los recuperamos, los convertimos a dcalc y los vamos asociando al campo del formulario                
            ''Recogemos los datos del calculo
            For Each xNode As Xml.XmlNode In aXmlNodeCampo.ChildNodes
                If xNode.Name.ToLower.Trim = "calculo" Then
                    ' The type defaults to 1; the substring test accepts the single digits 0 to 3.
                    Dim Tipo As String = cUtilXML.strAttribute(xNode, "tipo", "1").Trim
                    If "0_1_2_3".Contains(Tipo) Then
                        Dim miCalculo As New cCalculo_Campo(MiCom)
                        miCalculo.LoadXXML(xNode, Me.MiFormulario.Nombre, NombreCampo)

                        ' tenemos que asociar el origen al codigo del campo
                        Dim Nombrecampodelcalculo As String = MiFormulario.NombreCampoXNombrecolumna(miCalculo.NombreColumna)
                        If Nombrecampodelcalculo <> String.Empty AndAlso MiFormulario.CamposFormulario.Contains(Nombrecampodelcalculo) Then
                            Dim miCampoProceso As cCatalogProcesoCampo = MiFormulario.CamposFormulario.Item(Nombrecampodelcalculo)
                            ' When the target already has a calculation, the conflict rules pick
                            ' which one stays active. The stale entry in _Calculos is dropped only
                            ' when the loaded calculation won, so the Add below registers it.
                            If miCampoProceso.Calculo IsNot Nothing Then
                                ResolverConflictoConCalculosDeCampo(miCampoProceso, miCalculo)
                                If MiFormulario._Calculos.Contains(Nombrecampodelcalculo) AndAlso miCampoProceso.Calculo Is miCalculo Then
                                    MiFormulario._Calculos.Remove(Nombrecampodelcalculo)
                                End If
                            Else
                                miCampoProceso.Calculo = miCalculo
                            End If

                            ' Calculos is keyed by field name; an existing entry stays as it is
                            ' and only a missing one is added.
                            If Not MiFormulario.Calculos.Contains(Nombrecampodelcalculo) Then MiFormulario.Calculos.Add(miCalculo, Nombrecampodelcalculo)
                            ' The loaded calculation points to its target field even when it lost
                            ' the conflict and is kept only as Calculo_Obsoleto.
                            miCalculo.MiCampo = miCampoProceso
                        End If
                    End If
                End If
            Next


            Return True
        Catch ex As Exception
            TrataError(ex, MiCom, "LoadCalculoXDPLANXMLV2")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Picks which of two calculations stays active on a field and puts the loser in
    ''' Calculo_Obsoleto: type 1 beats any other type, then type 3 beats any other type but 1, and
    ''' in every other case the current one stays.
    ''' </summary>
    Shared Sub ResolverConflictoConCalculosDeCampo(ByVal CampoCalculo As cCatalogProcesoCampo, ByVal Calc As cCalculo_Campo)

        Select Case True
            Case CampoCalculo.Calculo Is Nothing

                CampoCalculo.Calculo = Calc

            Case CampoCalculo.Calculo IsNot Nothing


                Select Case True
                    ' E.g. current type 3 and incoming type 1: the incoming one becomes active and
                    ' the type 3 one obsolete; current type 2 and incoming type 2 fall to Case
                    ' Else, which keeps the current one.
                    Case Calc.TipoEnDefinicion = cCalculo_Campo.eTipoDeCalculo.Tipo1 And CampoCalculo.Calculo.TipoEnDefinicion <> cCalculo_Campo.eTipoDeCalculo.Tipo1
                        CampoCalculo.Calculo_Obsoleto = CampoCalculo.Calculo
                        CampoCalculo.Calculo = Calc
                    Case CampoCalculo.Calculo.TipoEnDefinicion = cCalculo_Campo.eTipoDeCalculo.Tipo1 And Calc.TipoEnDefinicion <> cCalculo_Campo.eTipoDeCalculo.Tipo1
                        CampoCalculo.Calculo_Obsoleto = Calc
                    Case Calc.TipoEnDefinicion = cCalculo_Campo.eTipoDeCalculo.Tipo3 And CampoCalculo.Calculo.TipoEnDefinicion <> cCalculo_Campo.eTipoDeCalculo.Tipo3
                        CampoCalculo.Calculo_Obsoleto = CampoCalculo.Calculo
                        CampoCalculo.Calculo = Calc
                    Case CampoCalculo.Calculo.TipoEnDefinicion = cCalculo_Campo.eTipoDeCalculo.Tipo1 And Calc.TipoEnDefinicion <> cCalculo_Campo.eTipoDeCalculo.Tipo1
                        CampoCalculo.Calculo_Obsoleto = Calc
                    Case Else

                        CampoCalculo.Calculo_Obsoleto = Calc

                End Select
        End Select

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  Carga del los parametros avanzados
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Overridable Function CargarPropiedadesAvanzadas__(ByRef aXMLForm As Xml.XmlNode) As Boolean

        ' A missing node keeps the current set, such as the empty one from the constructor;
        ' otherwise the set is rebuilt from the node.
        If aXMLForm Is Nothing Then Return True
        Me.PropiedadesAvanzadas = New cPropiedadesAvanzadas_Para_Campos(aXMLForm)
        Return True
    End Function
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' EJECUTAR CAMPOS CALCULADOS
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overridable Function EjecutarCalculo() As cCalculoResultado
        Try
            ' MiDatoProceso is read first, so a field without a value holder ends in the catch
            ' block and returns Nothing.
            Dim strCampo As String = MiDatoProceso.Nombre
            Dim strError As String = String.Empty
            If Calculo Is Nothing Then Return Nothing


            Dim miresultado As cCalculoResultado
            ' Process forms pass their process catalog to the evaluator; other forms pass Nothing.
            If TypeOf MiFormulario Is cCatalogFormulario_Proceso Then
                miresultado = Calculo.ResultadoCalculo(Nothing, DirectCast(MiFormulario, cCatalogFormulario_Proceso).MiCatalogProceso, MiFormulario, strError, CDebugItem.eTipoCodigo.Calculo, TrazaParaDebug & " [ Calculo ]")
            Else
                miresultado = Calculo.ResultadoCalculo(Nothing, Nothing, MiFormulario, strError, CDebugItem.eTipoCodigo.Calculo, TrazaParaDebug & " [ Calculo ]")
            End If

            ' The value is written only when the result asks for it; flags and messages in the
            ' result are left to the caller, e.g. Ejecuta_Calculo_Asincrono.
            If miresultado IsNot Nothing AndAlso miresultado.ModificarCampo AndAlso MiDatoProceso IsNot Nothing Then
                MiDatoProceso.ObjValor = miresultado.Resultado
            End If

            Return miresultado

        Catch ex As Exception
            TrataError(ex, MiCom, "EjecutarCalculo")

        End Try
        Return Nothing
    End Function

#Region "Tipos Campo Formualario"
    ''' <summary>
    ''' Maps a field type to the subclass that handles it: Combo and SelectorClientes share the
    ''' combo class, Imagen and SelectorArchivos the file class, Texto and TextoLargo the text
    ''' class.
    ''' </summary>
    Public Shared Function GetApropateCampoProceso(ByVal acom As cComunArea, ByVal aTipo As eTipoCampoformulario) As cCatalogProcesoCampo
        Try
            GetApropateCampoProceso = Nothing
            ' Every typed field gets the CONFIG_FORM_MARCARERRORES flag, except Formulario and
            ' CampoAvanzado, whose constructors take only the area.
            Dim ConError As Boolean = acom.Habilitado("CONFIG_FORM_MARCARERRORES")

            Select Case aTipo

                Case eTipoCampoformulario.SiNo
                    GetApropateCampoProceso = New cCatalogProcesoCampo_Boolean(acom, ConError)
                Case eTipoCampoformulario.NumericoDecimal
                    GetApropateCampoProceso = New cCatalogProcesoCampo_NumeroDecimal(acom, ConError)
                Case eTipoCampoformulario.NumericoEntero
                    GetApropateCampoProceso = New cCatalogProcesoCampo_NumeroEntero(acom, ConError)
                Case eTipoCampoformulario.Combo
                    GetApropateCampoProceso = New cCatalogProcesoCampo_Combo(acom, ConError)
                Case eTipoCampoformulario.SelectorClientes
                    GetApropateCampoProceso = New cCatalogProcesoCampo_Combo(acom, ConError)
                Case eTipoCampoformulario.Formulario
                    GetApropateCampoProceso = New cCatalogProcesoCampo_Formulario(acom)
                Case eTipoCampoformulario.CampoAvanzado
                    GetApropateCampoProceso = New cCatalogProcesoCampo_Avanzado(acom)
                Case eTipoCampoformulario.Imagen, eTipoCampoformulario.SelectorArchivos
                    GetApropateCampoProceso = New cCatalogProcesoCampo_Archivo(acom, ConError)
                Case eTipoCampoformulario.SelectorEmpleados
                    GetApropateCampoProceso = New cCatalogProcesoCampo_Empleado(acom, ConError)
                Case eTipoCampoformulario.TextoLargo, eTipoCampoformulario.Texto
                    GetApropateCampoProceso = New cCatalogProcesoCampo_Texto(acom, ConError)
                Case eTipoCampoformulario.eMail
                    GetApropateCampoProceso = New cCatalogProcesoCampo_eMail(acom, ConError)
                Case eTipoCampoformulario.Web
                    GetApropateCampoProceso = New cCatalogProcesoCampo_Web(acom, ConError)
                Case eTipoCampoformulario.TextoHTML
                    GetApropateCampoProceso = New cCatalogProcesoCampo_TxtHTML(acom, ConError)
                Case eTipoCampoformulario.Lista
                    GetApropateCampoProceso = New cCatalogProceso_CampoLista(acom, ConError)
                Case eTipoCampoformulario.Diagrama
                    GetApropateCampoProceso = New cCatalogProcesoCampo_Diagrama(acom, ConError)
                Case eTipoCampoformulario.DiagramaProceso
                    GetApropateCampoProceso = New cCatalogProcesoCampo_DiagramaProceso(acom, ConError)
                Case eTipoCampoformulario.EditorCodigo
                    GetApropateCampoProceso = New cCatalogProcesoCampo_EditorCodigo(acom, ConError)
                Case eTipoCampoformulario.CodigoCuentaCliente
                    GetApropateCampoProceso = New cCatalogProcesoCampo_CCC(acom, ConError)
                Case eTipoCampoformulario.CodigoCuentaClienteCorto
                    GetApropateCampoProceso = New cCatalogProcesoCampo_CCCCorto(acom, ConError)
                Case eTipoCampoformulario.Fecha
                    GetApropateCampoProceso = New cCatalogProcesoCampo_Fecha(acom, ConError)
                Case eTipoCampoformulario.FechaHora
                    GetApropateCampoProceso = New cCatalogProcesoCampo_FechaHora(acom, ConError)
                Case eTipoCampoformulario.FechaHoraSegundos
                    GetApropateCampoProceso = New cCatalogProcesoCampo_FechaHoraSegundos(acom, ConError)
                Case eTipoCampoformulario.Hora
                    GetApropateCampoProceso = New cCatalogProcesoCampo_Hora(acom, ConError)
                ' Types without a subclass get a plain cCatalogProcesoCampo.
                Case Else
                    GetApropateCampoProceso = New cCatalogProcesoCampo(acom, ConError)

            End Select
            Return GetApropateCampoProceso
        Catch ex As Exception
            ' Failures yield Nothing without being reported.
            Return Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Empty text when there is no value holder.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Me.MiDatoProceso Is Nothing Then
            Return String.Empty
        Else
            Return Me.MiDatoProceso.ToString
        End If

    End Function

    ''' <summary>
    ''' A field without a value holder counts as null.
    ''' </summary>
    Public Overridable Function IsNull() As Boolean

        If Me.MiDatoProceso Is Nothing Then
            Return True
        Else
            Return Me.MiDatoProceso.IsNull
        End If
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Acciones del proceso
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overridable Function AccionXTipo(ByVal Tipo As cFormularioEventoCampo.eTipoEventoCampo) As cFormularioEventoCampo

        ' Actions are keyed by the enum name, e.g. OnChange, as stored in Acciones.
        If Me.Acciones IsNot Nothing AndAlso Me.Acciones.Contains(Tipo.ToString) Then
            Return CType(Me.Acciones(Tipo.ToString), cFormularioEventoCampo)
        End If

        Return Nothing
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Escribir en memoria los atributos del XML en el campo
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overridable Function ActualizaNodoXML(ByRef aXMLCampo As Xml.XmlNode) As Boolean
        Try

            'obligatorio , sololectura y visible
            Dim aXMLAtributo As Xml.XmlAttribute = aXMLCampo.Attributes("sololectura")
            ' Each flag is written as "1" or "0", creating the attribute when the node lacks it;
            ' the effective values, overrides included, are written.
            If aXMLAtributo Is Nothing Then
                aXMLAtributo = aXMLCampo.OwnerDocument.CreateAttribute("sololectura")
                aXMLAtributo.Value = IIf(Me.Sololectura_, "1", "0")
                aXMLCampo.Attributes.Append(aXMLAtributo)
            Else
                aXMLAtributo.Value = IIf(Me.Sololectura_, "1", "0")
            End If

            'visible
            aXMLAtributo = aXMLCampo.Attributes("visible")
            If aXMLAtributo Is Nothing Then
                aXMLAtributo = aXMLCampo.OwnerDocument.CreateAttribute("visible")
                aXMLAtributo.Value = IIf(Me.Visible_, "1", "0")
                aXMLCampo.Attributes.Append(aXMLAtributo)
            Else
                aXMLAtributo.Value = IIf(Me.Visible_, "1", "0")
            End If


            'obligatorio
            aXMLAtributo = aXMLCampo.Attributes("obligatorio")
            If aXMLAtributo Is Nothing Then
                aXMLAtributo = aXMLCampo.OwnerDocument.CreateAttribute("obligatorio")
                aXMLAtributo.Value = IIf(Me.Obligatorio_, "1", "0")
                aXMLCampo.Attributes.Append(aXMLAtributo)
            Else
                aXMLAtributo.Value = IIf(Me.Obligatorio_, "1", "0")
            End If

            'valor
            If Me.MiDatoProceso Is Nothing Then Return False
            ' The value is written by the value holder; without one the flags above are still
            ' written but the result is False.
            Return Me.MiDatoProceso.ActualizaNodoXML(aXMLCampo)

        Catch ex As Exception
            TrataError(ex, MiCom, "ActualizaNodoXML")
        End Try
        Return False
    End Function


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Método que depende del tipo de campo para construir el subtipo
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected Overridable Function pAuxTratamientoDeSubtipo() As Boolean
        ' An empty SubTipo returns True at once, so Subtipo1 is not parsed either in that case.
        If cUtilCadena.IsNull(Me.SubTipo) Then Return True
        ' Val of a non-numeric id gives 0, which matches no case here.
        Select Case CType(Val(pTipoCampoID), eTipoCampoformulario)
            ' Text fields: the first segment is the length, e.g. "50|1" gives length 50 and, for
            ' Texto, password on; a non-numeric first segment gives -1.
            Case eTipoCampoformulario.Texto, eTipoCampoformulario.TextoLargo
                Dim subtipos() As String = SubTipo.Split("|"c)

                If IsNumeric(subtipos(0)) Then
                    pLongitudEnCaracteres = Val(subtipos(0))
                Else
                    pLongitudEnCaracteres = -1
                End If

                ' Only Texto reads a password from the second segment; TextoLargo ignores it.
                If subtipos.Length > 1 AndAlso CInt(Val(pTipoCampoID)) = eTipoCampoformulario.Texto Then
                    pPassword = cUtilCadena.Str2Bool(subtipos(1))
                End If
            ' Decimal fields: a numeric first segment gives the count, e.g. "4|x" gives 4;
            ' otherwise 2.
            Case eTipoCampoformulario.NumericoDecimal
                Dim subtipos() As String = SubTipo.Split("|"c)

                If IsNumeric(subtipos(0)) Then
                    pDecimales = Val(subtipos(0))
                Else
                    pDecimales = 2
                End If


        End Select
        ' Subtipo1 is parsed after SubTipo, so a password given there overrides the one from
        ' SubTipo.
        Return pAuxTratamientoDeSubtipo1()
    End Function

    ''' <summary>
    ''' Delegates to the value holder, passing the alias only when one is given.
    ''' </summary>
    Public Overridable Function Add2SQLCamposVista(ByVal Q As cQueryGen, ByVal AliasAs As String) As cQueryGen.cExp
        If cUtilCadena.IsNull(AliasAs) Then
            Return Me.MiDatoProceso.Add2SQLCamposVista(Q, Me)
        Else

            Return Me.MiDatoProceso.Add2SQLCamposVista(Q, Me, AliasAs)
        End If

    End Function

    Protected Overridable Function pAuxTratamientoDeSubtipo1() As Boolean
        ' Subtipo1 of text fields holds password, expandable flag, width and height, in that
        ' order.
        If cUtilCadena.IsNull(Me.Subtipo1) Then Return True

        Select Case CType(Val(pTipoCampoID), eTipoCampoformulario)
            Case eTipoCampoformulario.Texto, eTipoCampoformulario.TextoLargo
                ' E.g. "1|1|400|" gives password on, expandable on and width 400; the empty fourth
                ' segment isn't numeric, so the height comes from Height.
                Dim subtipos() As String = Me.Subtipo1.Split("|"c)

                ' An empty first segment leaves the password as SubTipo set it.
                If Not cUtilCadena.IsNull(subtipos(0)) Then pPassword = cUtilCadena.Str2Bool(subtipos(0))
                If subtipos.Length > 1 Then pTextBoxExpandible = cUtilCadena.Str2Bool(subtipos(1))
                If subtipos.Length > 2 Then
                    If IsNumeric(subtipos(2)) Then
                        pTextBoxExpandibleAncho = CType(subtipos(2), Integer)
                    Else
                        ' A non-numeric width is derived from Width with Ancho2Px, and a
                        ' non-numeric height from Height with Alto2Px.
                        pTextBoxExpandibleAncho = ConvertDim.Ancho2Px(Me.Width, Me.MiCom)
                    End If
                End If
                If subtipos.Length > 3 Then
                    If IsNumeric(subtipos(3)) Then
                        pTextBoxExpandibleAlto = CType(subtipos(3), Integer)
                    Else
                        pTextBoxExpandibleAlto = ConvertDim.Alto2Px(Me.Height, Me.MiCom)
                    End If
                End If

        End Select

        Return True


    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Método que depende del tipo de campo para construir el subtipo
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected Overridable Function pReconstruirSubtipo() As String
        ' Text fields give the length when positive, then "|1" for a password, e.g. "50|1", or
        ' "|1" without a length; decimal fields give the decimal count; other types give an empty
        ' string.
        Dim pSubtipo As String = String.Empty
        Select Case CType(Val(pTipoCampoID), eTipoCampoformulario)
            Case eTipoCampoformulario.Texto, eTipoCampoformulario.TextoLargo
                If Me.LongitudCaracteres > 0 Then pSubtipo &= pLongitudEnCaracteres

                If Me.Password Then
                    pSubtipo &= "|1"
                End If

            Case eTipoCampoformulario.NumericoDecimal

                ' Decimales reads MiFormulario, so rebuilding a decimal field's subtype needs an
                ' attached form.
                pSubtipo = Me.Decimales.ToString

        End Select
        Return pSubtipo
    End Function
    Protected Overridable Function pReconstruirSubtipo1() As String
        ' Text fields always get four segments, with width and height only when expandable and not
        ' negative; e.g. password off, expandable on, width 400 and height -1 give "|1|400|", and
        ' a plain field gives "|0||".
        Dim pSubtipo As String = String.Empty
        Select Case CType(Val(pTipoCampoID), eTipoCampoformulario)
            Case eTipoCampoformulario.Texto, eTipoCampoformulario.TextoLargo
                If Me.Password Then
                    pSubtipo &= "1"
                End If
                If Me.TextBoxEXpandible Then
                    pSubtipo &= "|1"
                Else
                    pSubtipo &= "|0"
                End If

                If Me.TextBoxEXpandible And pTextBoxExpandibleAncho >= 0 Then
                    pSubtipo &= "|" & pTextBoxExpandibleAncho.ToString
                Else
                    pSubtipo &= "|"
                End If
                If Me.TextBoxEXpandible And pTextBoxExpandibleAlto >= 0 Then
                    pSubtipo &= "|" & pTextBoxExpandibleAlto.ToString
                Else
                    pSubtipo &= "|"
                End If

        End Select
        Return pSubtipo
    End Function
    Public Overridable Function GetAutocompleteValues(ByVal Query As String) As List(Of cAutocomplete_Item)
        Try
            ' An empty query, autocomplete off or no script gives an empty list; failures are
            ' reported and give Nothing.
            GetAutocompleteValues = New List(Of cAutocomplete_Item)
            If cUtilCadena.IsNull(Query) Then Exit Function
            If Not Me.PropiedadesAvanzadas.ItemValueBool("autocomplete", False) Then Exit Function
            Dim Script As String = Me.PropiedadesAvanzadas.SQLxClave("autocomplete_script")
            If cUtilCadena.IsNull(Script) Then Exit Function
            Return pGetAutocompleteValues(Query, Script)
        Catch ex As Exception
            TrataError(ex, MiCom, "GetAutocompleteValues")
            Return Nothing
        End Try
    End Function

    Protected Overridable Function pGetAutocompleteValues(ByVal Query As String, ByVal Script As String) As List(Of cAutocomplete_Item)
        Dim ListaAutocompletaKeyValues As New List(Of cAutocomplete_Item)
        ' Needs MiFormulario; the agenda is passed only for process forms with a catalog.
        Dim catproc As cCatalogProceso = Me.MiFormulario.MiCatalogProceso
        Dim Agenda As cAgenda = Nothing
        If TypeOf MiFormulario Is cCatalogFormulario_Proceso AndAlso catproc IsNot Nothing Then

            Agenda = catproc.MiProceso.Agenda
        End If

        ' Variables, including the typed query, are substituted into the script before it runs.
        Script = cUtilSustituirVariables.SustituirVariablesParaAutocomplete(MiCom, Script, Agenda, catproc, MiFormulario, Query)

        Dim sel As cSelect_ = New cSelect_(Me.BaseDatos, Script)
        Dim maxresults As Integer = Me.PropiedadesAvanzadas.ItemValueInt("autocomplete_maxresults", 100)
        While (Not sel.EOF)
            Dim oAutocompleteItem As New cAutocomplete_Item
            ' The first column is the value, and a missing second column makes the label equal the
            ' value.
            oAutocompleteItem.value = sel.Campo(0).ToString
            oAutocompleteItem.label = sel.CampoSiExiste(1, oAutocompleteItem.value).ToString
            oAutocompleteItem.active = True

            ListaAutocompletaKeyValues.Add(oAutocompleteItem)
            ' The cap is counted after adding, so one row comes back whenever any exists; e.g.
            ' autocomplete_maxresults 0 still returns one row, and 100 returns at most 100.
            maxresults -= 1
            If maxresults <= 0 Then Exit While
            sel.MoveNext()
        End While
        Return ListaAutocompletaKeyValues
    End Function

#End Region

#Region "Modificación del dato proceso ( si el campo es calculado del Calculo_CamposFormulario)"
    Public Overridable Function ModificarDato(ByVal ObjValue As Object, ByRef MensajeError As String) As Boolean
        Try
            ' Delegates to the value holder; on an exception the error is reported and False, the
            ' Boolean default, is returned.
            Return MiDatoProceso.ModificarDato(ObjValue, MensajeError)
        Catch ex As Exception
            TrataError(ex, "ModificarDatoProceso(" & Me.Nombre & ")")
        End Try
    End Function
#End Region

#Region "Guardar en FORMS/Modificar/m_Guardar/eliminar/insertar"

#Region "Insert"
    Public Overridable Function Insert(ByVal intransaction As Boolean) As Boolean

        ' Needs MiFormulario; the PA path does nothing and returns False.
        If Me.MiFormulario.PA_Responsive Then Return Insert_RESP(intransaction) Else Return Insert_PA(intransaction)
    End Function
    Public Overridable Function Insert_PA(ByVal intransaction As Boolean) As Boolean
        Return False
    End Function
    Public Overridable Function Insert_RESP(ByVal intransaction As Boolean) As Boolean
        Try
            'Este método sirve tanto para insertar un campo como para darlo de alta. esto se debe tener en cuenta, porque cada vez
            'que se haga un cambio en el control, si el control no existe, y si se previó dar de alta con anterioridad, se deberá
            'de dar de alta también.

            If Not intransaction Then BaseDatos.BeginTransaction()
            Dim Q As cQueryGen = BaseDatos.NewQueryGenerator
            Q.TipoOperacion = cQueryGen.eTipoOperacion.tInsert
            Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNER

            ' The form name is stored lower-cased and trimmed, as Update_RESP and the tab relation
            ' compare it.
            Q.Values.Add(New cQueryGen.cParam2Insert("pFORM", Me.MiFormulario.Nombre.ToLower.Trim, cQueryGen.eTipoDato.Str, "NOMBRE"))
            ' CAMPO receives the element Id, while updates and deletes match on ColumnName or
            ' Nombre.
            Q.Values.Add(New cQueryGen.cParam2Insert("pCAMPO", Me.Id, cQueryGen.eTipoDato.Str, "CAMPO"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pTIT", Me.Titulo, cQueryGen.eTipoDato.Str, "TITULO"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pCREADOR", Me.MiCom.MiDNI, cQueryGen.eTipoDato.id, "CREADOR"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pPUBLICO", 1, cQueryGen.eTipoDato.id, "PUBLICO"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pSIS", 0, cQueryGen.eTipoDato.id, "SISTEMA"))
            ' The stored flags are written, not the calculation overrides.
            Q.Values.Add(New cQueryGen.cParam2Insert("pOB", IIf(pObligatorio, 1, 0), cQueryGen.eTipoDato.id, "OBLIGATORIO"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pSL", IIf(pSololectura, 1, 0), cQueryGen.eTipoDato.id, "SOLOLECTURA"))
            ' CInt throws on a non-numeric type id, which sends control to the catch block.
            Q.Values.Add(New cQueryGen.cParam2Insert("pTIPO", CInt(TipoCampoId), cQueryGen.eTipoDato.id, "TIPO"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pSUBTIPO", pReconstruirSubtipo(), cQueryGen.eTipoDato.Str, "SUBTIPO"))

            Q.Values.Add(New cQueryGen.cParam2Insert("pX", Me.X, cQueryGen.eTipoDato.id, "X"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pY", Me.Y, cQueryGen.eTipoDato.id, "Y"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pWIDTH", Me.Width, cQueryGen.eTipoDato.id, "WIDTH"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pHEIGHT", Me.HeightPA, cQueryGen.eTipoDato.id, "HEIGHT"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pXLAB", Me.XLabel, cQueryGen.eTipoDato.id, "XLABEL"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pYLAB", Me.YLabel, cQueryGen.eTipoDato.id, "YLABEL"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pWOBJ", Me.WidthObj, cQueryGen.eTipoDato.id, "WIDTHOBJ"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pHOBJ", Me.HeightObj, cQueryGen.eTipoDato.id, "HEIGHTOBJ"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pWIDTHLABEL", Me.WidthLabel, cQueryGen.eTipoDato.id, "WIDTHLBL"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pHEIGHTLABEL", Me.HeightLabel, cQueryGen.eTipoDato.id, "HEIGHTLBL"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pDISTOBJTOP", Me.DistObjTop, cQueryGen.eTipoDato.id, "DISTOBJTOP"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pDISTOBJBOTTOM", Me.DistObjBottom, cQueryGen.eTipoDato.id, "DISTOBJBOTTOM"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pDISTOBJRIGHT", Me.DistObjRight, cQueryGen.eTipoDato.id, "DISTOBJRIGHT"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pDISTOBJLEFT", Me.DistObjLeft, cQueryGen.eTipoDato.id, "DISTOBJLEFT"))

            ' Label distances are always written as 0.
            Q.Values.Add(New cQueryGen.cParam2Insert("pDISTLBLTOP", 0, cQueryGen.eTipoDato.id, "DISTLBLTOP"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pDISTLBLBOTTOM", 0, cQueryGen.eTipoDato.id, "DISTLBLBOTTOM"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pDISTLBLRIGHT", 0, cQueryGen.eTipoDato.id, "DISTLBLRIGHT"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pDISTLBLLEFT", 0, cQueryGen.eTipoDato.id, "DistLblLeft"))

            Q.Values.Add(New cQueryGen.cParam2Insert("pBLOQUEOOBJTOP", Me.BloqueoObjTop, cQueryGen.eTipoDato.id, "BLOQUEOOBJTOP"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pBLOQUEOOBJBOTTOM", Me.BloqueoObjBottom, cQueryGen.eTipoDato.id, "BLOQUEOOBJBOTTOM"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pBLOQUEOOBJLEFT", Me.BloqueoObjLeft, cQueryGen.eTipoDato.id, "BLOQUEOOBJLEFT"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pBLOQUEOOBJRIGHT", Me.BloqueoObjRight, cQueryGen.eTipoDato.id, "BLOQUEOOBJRIGHT"))

            Q.Values.Add(New cQueryGen.cParam2Insert("pBLOQUEOLBLTOP", Me.BloqueoLblTop, cQueryGen.eTipoDato.id, "BLOQUEOLBLTOP"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pBLOQUEOLBLBOTTOM", Me.BloqueoLblBottom, cQueryGen.eTipoDato.id, "BLOQUEOLBLBOTTOM"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pBLOQUEOLBLLEFT", Me.BloqueoLblLeft, cQueryGen.eTipoDato.id, "BloqueoLblLeft"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pBLOQUEOLBLRIGHT", Me.BloqueoLblRight, cQueryGen.eTipoDato.id, "BLOQUEOLBLRIGHT"))

            Q.Values.Add(New cQueryGen.cParam2Insert("pFONTCAMPO", Me.FontCampo, cQueryGen.eTipoDato.Str, "FONTCAMPO"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pFONTLABEL", Me.FontLabel, cQueryGen.eTipoDato.Str, "FONTLABEL"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pCOLORCAMPO", Me.ColorCampo, cQueryGen.eTipoDato.id, "COLORCAMPO"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pCOLORLABEL", Me.ColorLabel, cQueryGen.eTipoDato.id, "COLORLABEL"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pVALORXDEFECTO", Me.ValorXdefecto, cQueryGen.eTipoDato.Str, "VALORXDEFECTO"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pAYUDA", Me.Ayuda, cQueryGen.eTipoDato.Str, "AYUDA"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pSUBTIPO1", pReconstruirSubtipo1, cQueryGen.eTipoDato.Str, "SUBTIPO1"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pNCOL", Me.ncol.NcolLg, cQueryGen.eTipoDato.id, "NCOL"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pPRIMEROENLINEA", IIf(Me.primeroenlinea, 1, 0), cQueryGen.eTipoDato.id, "PRIMEROENLINEA"))
            Q.Values.Add(New cQueryGen.cParam2Insert("pRORDEN", Me.Orden, cQueryGen.eTipoDato.Str, "RORDEN"))

            ' A field without a block stores BLOQUE as NULL.
            If Me.MiTabBloqueContenedor Is Nothing Then
                Q.Values.Add(New cQueryGen.cParam2Insert_Expr("pBLOQUE", New cQueryGen.cExpNull, cQueryGen.eTipoDato.id, "BLOQUE"))
            Else

                Q.Values.Add(New cQueryGen.cParam2Insert("pBLOQUE", CInt(Me.MiTabBloqueContenedor.Id), cQueryGen.eTipoDato.id, "BLOQUE"))
            End If

            Q.Values.Add(New cQueryGen.cParam2Insert("pRHEIGHT", Me.HeightRESP, cQueryGen.eTipoDato.id, "RHEIGHT"))

            Q.DbgTipo = CDebugItem.eTipoCodigo.CatalogoProcesoGuardar
            Q.DbgInfo = DbgInfo("INSERT_CAMPO", New String() {Me.MiFormulario.Nombre, Me.Nombre})
            Q.Build_And_Execute_Insert()
            ' The tab relation row is written only for fields inside a block.
            If Me.MiTabBloqueContenedor IsNot Nothing Then
                CrearRelacionCampoTab(Q)
            End If
            ' Titles starting with INDICADOR_IDIOMA are also registered as system strings under
            ' the field name.
            If Titulo.StartsWith(cUtilCaracteresEspeciales.INDICADOR_IDIOMA) Then cSQLDesigner.InsertSysCadena(Me.BaseDatos, Titulo, Me.Nombre)

            If Not intransaction Then BaseDatos.CommitTransaction()
            Return True
        Catch ex As Exception
            ' Any failure rolls back, reports and returns False.
            BaseDatos.rollbacktransaction()
            TrataError(ex, MiCom, "INSERT_CTRL")
            Return False
        End Try
    End Function
#End Region


#Region "Save/UPDATE"
    Public Overridable Function Save_PA2RESP(ByVal Noseusa As Boolean, ByVal InTransaction As Boolean) As String
        ' Same as Save.
        Return Save(Noseusa, InTransaction)
    End Function

    Public Overridable Function Save(ByVal Noseusa As Boolean, ByVal InTransaction As Boolean) As String

        Try
            ' The Boolean from Update_RESP or Update_PA is returned as text, "True" or "False";
            ' failures give "False".
            If Me.MiFormulario.PA_Responsive Then Return Me.Update_RESP(InTransaction) Else Return Me.Update_PA(InTransaction)
        Catch ex As Exception
            TrataError(ex, MiCom, "Save")
            Return CStr(False)
        End Try
    End Function
    Public Overridable Function Update_RESP(ByVal InTransaction As Boolean) As Boolean
        Try

            If Not InTransaction Then BaseDatos.BeginTransaction()
            ' Only title, order, column count, first-in-line, block, RESP height and both rebuilt
            ' subtypes are updated; coordinates stay as inserted.
            Dim Tit As New cQueryGen.cParam2Insert("PTIT", Me.Titulo, cQueryGen.eTipoDato.Str, "TITULO")
            Dim Ord As New cQueryGen.cParam2Insert("PORDEN", Me.Orden, cQueryGen.eTipoDato.id, "RORDEN")
            Dim NumCol As New cQueryGen.cParam2Insert("PNCOL", Me.ncol.NcolLg, cQueryGen.eTipoDato.id, "NCOL")
            Dim PriEL As New cQueryGen.cParam2Insert("PPRIEL", IIf(Me.primeroenlinea, 1, 0), cQueryGen.eTipoDato.id, "PRIMEROENLINEA")

            Dim Sub_ As New cQueryGen.cParam2Insert("pSub", Me.pReconstruirSubtipo, cQueryGen.eTipoDato.Str, "SUBTIPO")
            Dim Sub_1 As New cQueryGen.cParam2Insert("pSub1", Me.pReconstruirSubtipo1, cQueryGen.eTipoDato.TList, "SUBTIPO1")
            ' Height returns the RESP height on responsive forms, the only ones Save routes here.
            Dim H As New cQueryGen.cParam2Insert("PH", Me.Height, cQueryGen.eTipoDato.id, "RHEIGHT")

            Dim Q As cQueryGen = BaseDatos.NewQueryGenerator
            Q.TipoOperacion = cQueryGen.eTipoOperacion.tUpdate
            Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNER
            Q.Values.Add(Tit)
            Q.Values.Add(Ord)
            Q.Values.Add(NumCol)
            Q.Values.Add(PriEL)
            If Me.MiTabBloqueContenedor Is Nothing Then
                Q.Values.Add(New cQueryGen.cParam2Insert_Expr("PBLQ", New cQueryGen.cExpNull, cQueryGen.eTipoDato.id, "BLOQUE"))
            Else
                Q.Values.Add(New cQueryGen.cParam2Insert("PBLQ", Me.MiTabBloqueContenedor.Id, cQueryGen.eTipoDato.id, "BLOQUE"))
            End If

            Q.Values.Add(H)
            Q.Values.Add(Sub_)
            Q.Values.Add(Sub_1)

            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND_
            ' Rows are matched by lower-cased form name and lower-cased, trimmed column name.
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("NOMBRE"), cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("PF", Me.MiFormulario.Nombre.ToLower.Trim, cQueryGen.eTipoDato.Str))))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("CAMPO"), cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("PC", Me.ColumnName.ToLower.Trim, cQueryGen.eTipoDato.Str))))

            Q.DbgTipo = CDebugItem.eTipoCodigo.CatalogoProcesoGuardar
            Q.DbgInfo = DbgInfo("Update", New String() {Me.MiFormulario.Nombre, Me.Nombre})

            Q.Build_And_Execute_Update()
            ' The tab relation is synced only for an existing tab with an Id: a missing row is
            ' inserted, an existing one gets the current tab, and errors of that update are
            ' ignored.
            If Me.MiTab IsNot Nothing AndAlso Not Me.MiTab.CreandoNuevoTab AndAlso cUtilCadena.IsNotNull(Me.MiTab.Id) Then
                Q = BaseDatos.NewQueryGenerator
                Q.TipoOperacion = cQueryGen.eTipoOperacion.tSelect
                Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERCAMPOTAB
                Q.Columnas.Add(New cQueryGen.cExpCol("CATALOGFORMULARIOTAB"))
                Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND_
                Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("NOMBRE"), cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("PF", Me.MiFormulario.Nombre.ToLower.Trim, cQueryGen.eTipoDato.Str))))
                Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("CAMPO"), cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("PC", Me.ColumnName.ToLower.Trim, cQueryGen.eTipoDato.Str))))
                Q.DbgTipo = CDebugItem.eTipoCodigo.CatalogoProcesoGuardar
                Q.DbgInfo = DbgInfo("Update", New String() {Me.MiFormulario.Nombre, Me.Nombre})
                If Q.Build_And_Execute_Select.EOF Then
                    CrearRelacionCampoTab(Q)
                Else

                    Try
                        ActualizarRelacionCampoTab(Q)
                    Catch ex As Exception

                    End Try


                End If
            End If
            ' Commits only when this call opened the transaction.
            If Not InTransaction Then BaseDatos.CommitTransaction()
            Return True

        Catch ex As Exception
            BaseDatos.rollbacktransaction()
            TrataError(ex, MiCom, "Update")
            Return False

        End Try
    End Function
    Public Overridable Function Update_PA(ByVal InTransaction As Boolean) As Boolean
        Try

            If Not InTransaction Then BaseDatos.BeginTransaction()
            ' PA forms update only the title and the two rebuilt subtypes.
            Dim Tit As New cQueryGen.cParam2Insert("PTIT", Me.Titulo, cQueryGen.eTipoDato.Str, "TITULO")
            Dim Sub_ As New cQueryGen.cParam2Insert("pSub", Me.pReconstruirSubtipo, cQueryGen.eTipoDato.Str, "SUBTIPO")
            Dim Sub_1 As New cQueryGen.cParam2Insert("pSub1", Me.pReconstruirSubtipo1, cQueryGen.eTipoDato.TList, "SUBTIPO1")

            Dim Q As cQueryGen = BaseDatos.NewQueryGenerator
            Q.TipoOperacion = cQueryGen.eTipoOperacion.tUpdate
            Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNER
            Q.Values.Add(Tit)
            Q.Values.Add(Sub_)
            Q.Values.Add(Sub_1)


            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND_
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("NOMBRE"), cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("PF", Me.MiFormulario.Nombre.ToLower.Trim, cQueryGen.eTipoDato.Str))))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("CAMPO"), cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("PC", Me.ColumnName.ToLower.Trim, cQueryGen.eTipoDato.Str))))

            Q.DbgTipo = CDebugItem.eTipoCodigo.CatalogoProcesoGuardar
            Q.DbgInfo = DbgInfo("Update", New String() {Me.MiFormulario.Nombre, Me.Nombre})
            Q.Build_And_Execute_Update()


            If Not InTransaction Then BaseDatos.CommitTransaction()
            Return True

        Catch ex As Exception
            BaseDatos.rollbacktransaction()
            TrataError(ex, MiCom, "Update")
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Builds its own insert rather than using the query passed in; names are lower-cased only on
    ''' case-sensitive databases, and MiTab must be set.
    ''' </summary>
    Protected Sub CrearRelacionCampoTab(ByVal Q As cQueryGen)
        Dim F As String = MiFormulario.Nombre
        Dim C As String = ColumnName
        If pBaseDatos.CaseSensitive Then
            F = F.ToLower
            C = C.ToLower
        End If
        Q = BaseDatos.NewQueryGenerator
        Q.TipoOperacion = cQueryGen.eTipoOperacion.tInsert
        Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERCAMPOTAB
        Q.Values.Add(New cQueryGen.cParam2Insert("PT", CInt(MiTab.Id), cQueryGen.eTipoDato.id, "CATALOGFORMULARIOTAB"))
        Q.Values.Add(New cQueryGen.cParam2Insert("PN", F, cQueryGen.eTipoDato.Str, "NOMBRE"))
        Q.Values.Add(New cQueryGen.cParam2Insert("PC", C, cQueryGen.eTipoDato.Str, "CAMPO"))
        Q.DbgTipo = CDebugItem.eTipoCodigo.CatalogoProcesoGuardar
        Q.DbgInfo = DbgInfo("INSERT_TAB", New String() {F, C, "Tab=" & MiTab.Id})
        Q.Build_And_Execute_Insert()
    End Sub

    ''' <summary>
    ''' Moves the existing relation row to the current tab; the WHERE clause compares lower-cased
    ''' form and column names.
    ''' </summary>
    Protected Sub ActualizarRelacionCampoTab(ByVal Q As cQueryGen)
        Dim F As String = MiFormulario.Nombre
        Dim C As String = ColumnName
        If pBaseDatos.CaseSensitive Then
            F = F.ToLower
            C = C.ToLower
        End If
        Q = BaseDatos.NewQueryGenerator
        Q.TipoOperacion = cQueryGen.eTipoOperacion.tUpdate
        Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERCAMPOTAB
        Q.AddValue("PT", CInt(MiTab.Id), cQueryGen.eTipoDato.id, "CATALOGFORMULARIOTAB")
        Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND_
        Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("NOMBRE"), cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("PN", Me.MiFormulario.Nombre.ToLower.Trim, cQueryGen.eTipoDato.Str))))
        Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("CAMPO"), cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("PC", Me.ColumnName.ToLower.Trim, cQueryGen.eTipoDato.Str))))
        Q.DbgTipo = CDebugItem.eTipoCodigo.CatalogoProcesoGuardar
        Q.DbgInfo = DbgInfo("UPDATE_TAB", New String() {F, C, "Tab=" & MiTab.Id})
        Q.Build_And_Execute_Update()
    End Sub

#End Region

#End Region

#Region " Campos Calculados del Formularios Proceso"

#Region "Detectar si el campo dispara campo calculado"


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Detectar si el campo provoca un calculo
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property DisparaCalculo_Asincrono(ByVal ControlAntibucles As String) As Boolean
        Get
            'Comprobamos si involucra algun elemento del diseño
            If Me.Calculo_ModificoA.Count = 0 AndAlso Me.Calculo_ModificoAElemDisOnload.Count = 0 AndAlso cUtilCadena.IsNull(ControlAntibucles) Then Return False
            ' And and AndAlso bind tighter than Or, so tree-style forms always return False and
            ' TabsNET forms only when they have more than one tab.
            If Me.MiFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Estilo_Arbol _
                Or Me.MiFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Estilo_TabsNET AndAlso Me.MiFormulario.Tabs.Count > 1 Then Return False ' Lo deshabilitamos para disparar modificacion del campo con calculos con varios tab y usando arbol

            ' ControlAntibucles is a path of "[Name]" markers passed by value, so each branch of
            ' the recursion extends its own copy; a name already on the path counts as True, so a
            ' cycle doesn't veto the asynchronous mode.
            If ControlAntibucles Is Nothing Then ControlAntibucles = String.Empty
            If ControlAntibucles.Contains("[" & Me.Nombre & "]") Then Return True
            ControlAntibucles &= "[" & Me.Nombre & "]"
            ' Involucra algun campo del diseño
            ' Si dispara alguna accion, devolvemos falso
            ' y salimos del calculo
            If Me.Calculo_ModificoAElemDisOnload IsNot Nothing Then

                ' Every dependent design element must support asynchronous calculation, and its
                ' onload calculation, if any, must be asynchronous.
                For Each E As cCatalogFormularioElementoDiseno In Me.Calculo_ModificoAElemDisOnload
                    If Not E.SoportoCalculo_Asincrono Then Return False
                    If E.Calculo_Onload IsNot Nothing AndAlso Not E.Calculo_Onload.Asincrono Then Return False
                Next
            End If

            ' si el campo provoca el calculo de otro campo
            ' recorremos los campos que dispara el actual
            ' para ver si alguno de ellos provoca un calculo
            If Me.Calculo_ModificoA IsNot Nothing Then
                ' Every dependent field must support asynchronous calculation, have an
                ' asynchronous calculation if any, and pass this same test down its own
                ' dependants.
                For Each item As cCatalogProcesoCampo In Me.Calculo_ModificoA
                    If Not item.SoportoCalculo_Asincrono Then Return False
                    If item.Calculo IsNot Nothing AndAlso Not item.Calculo.Asincrono Then Return False
                    If Not item.DisparaCalculo_Asincrono(ControlAntibucles) Then Return False
                Next
            End If
            ' With a non-empty path and no dependants, both loops are empty and the result is
            ' True.
            Return True
        End Get
    End Property


    ReadOnly Property SoyObjetoDeCalculo_Asincrono(ByVal ControlAntibucles As String) As Boolean
        Get
            ' Uses the same "[Name]" path marker as DisparaCalculo_Asincrono; a name already on
            ' the path gives True.
            If ControlAntibucles Is Nothing Then ControlAntibucles = String.Empty
            If ControlAntibucles.Contains("[" & Me.Nombre & "]") Then Return True
            ControlAntibucles &= "[" & Me.Nombre & "]"
            ' True only when the field has modifiers, supports asynchronous calculation, has no
            ' synchronous calculation, and at least one modifier triggers asynchronously; each
            ' modifier is tested with a fresh empty path.
            If Me.Calculo_SoyModificadoPor Is Nothing Then Return False
            If Me.Calculo_SoyModificadoPor.Count = 0 Then Return False
            If Not Me.SoportoCalculo_Asincrono Then Return False
            Dim resultado As Boolean = False

            If Me.Calculo IsNot Nothing AndAlso Not Me.Calculo.Asincrono Then Return False

            For Each item As cCatalogProcesoCampo In Me.Calculo_SoyModificadoPor
                If item.DisparaCalculo_Asincrono(String.Empty) Then Return True

            Next


            Return False

        End Get
    End Property
    ReadOnly Property SoportoCalculo_Asincrono() As Boolean
        Get
            ' Tipo must resolve; the listed plain input types qualify and every other type,
            ' including advanced, code-editor and form fields, doesn't.
            Select Case Me.Tipo.TipoCampo
                Case eTipoCampoformulario.Texto, eTipoCampoformulario.Combo, _
                eTipoCampoformulario.NumericoEntero, eTipoCampoformulario.NumericoDecimal, _
                eTipoCampoformulario.Lista, eTipoCampoformulario.Fecha, _
                eTipoCampoformulario.SiNo, eTipoCampoformulario.TextoLargo, _
                eTipoCampoformulario.Web, eTipoCampoformulario.eMail, _
                    eTipoCampoformulario.TextoHTML, eTipoCampoformulario.FechaHora, eTipoCampoformulario.FechaHoraSegundos, _
                    eTipoCampoformulario.Hora, eTipoCampoformulario.SelectorClientes
                    Return True
                Case eTipoCampoformulario.CampoAvanzado, eTipoCampoformulario.EditorCodigo, eTipoCampoformulario.Formulario

                    Return False
                Case Else
                    Return False
            End Select

        End Get

    End Property

#End Region
#Region "Ejecutar el calculo"

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Ejecutar el calculo 
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overridable Function Ejecuta_Calculo_Asincrono(ByVal ControlAntibucles As Collection, ByVal ControlDeElementosActualizados As Collection, ByVal SentenciasJSParaAjax As ArrayList) As Boolean

        Try
            ' ControlAntibucles holds the fields already evaluated in this run and
            ' ControlDeElementosActualizados the fields needing a redraw; both are created when
            ' missing and shared with recursive calls. SentenciasJSParaAjax must be supplied.
            If ControlAntibucles Is Nothing Then ControlAntibucles = New Collection
            If ControlDeElementosActualizados Is Nothing Then ControlDeElementosActualizados = New Collection
            Dim Campo As String = Me.Nombre

            'recorremos todos los campos que están relacionados con el actual, y que sus calculos dependen de él.
            For Each JS_Nombre_Variable As cCatalogProcesoCampo In Me.Calculo_ModificoA
                Dim AUX As String = JS_Nombre_Variable.Nombre

                ' Only fields with a calculation not yet evaluated in this run are processed, so
                ' each runs at most once per run.
                If JS_Nombre_Variable.Calculo IsNot Nothing AndAlso Not ControlAntibucles.Contains(JS_Nombre_Variable.Nombre) Then

                    Dim resultado As cCalculoResultado = JS_Nombre_Variable.EjecutarCalculo()
                    If Not ControlAntibucles.Contains(JS_Nombre_Variable.Nombre) Then ControlAntibucles.Add(JS_Nombre_Variable, JS_Nombre_Variable.Nombre)
                    ' The previous error state is kept to decide below whether the client needs a
                    ' refresh, then cleared before the new result is applied.
                    Dim erroranterior_existia As Boolean = JS_Nombre_Variable.ConError.ConErrorCalculo
                    Dim erroranteriorcalculo_txt As String = JS_Nombre_Variable.ConError.ConErrorCalculoTxt
                    Dim ErrorAnteriorCalculo_Nivel As String = JS_Nombre_Variable.ConError.NivelDeError

                    JS_Nombre_Variable.ConError.ConErrorCalculo = False
                    JS_Nombre_Variable.ConError.ConErrorCalculoTxt = String.Empty
                    JS_Nombre_Variable.ConError.NivelDeError = -1

                    Dim elementomodificado As Boolean = False
                    Dim errorrepetido As Boolean = False
                    If resultado IsNot Nothing Then
                        If resultado.ModificarCampo Then
                            JS_Nombre_Variable.MiDatoProceso.ObjValor = resultado.Resultado
                            'Correccion para el caso de selectores con datos 
                            'que sean consecuencia de un calculo.
                            If TypeOf JS_Nombre_Variable Is cCatalogProcesoCampo_Combo Then
                                'Si esta en modo calculo html se procede a borrar los datos, ya que al no 
                                'existir el campo selector del tipo combo, cuando se envie el post los datos
                                'de los selectores no los graba.
                                Dim Cmb As cCatalogProcesoCampo_Combo = CType(JS_Nombre_Variable, cCatalogProcesoCampo_Combo)
                                ' For combos without autocomplete, a value that isn't among the
                                ' combo items is cleared, whether or not the calculation set it.
                                If Cmb.Tipo.Autocomplete = False Then
                                    Dim valores As Microsoft.VisualBasic.Collection = Cmb.GetItems(True)

                                    If JS_Nombre_Variable.MiDatoProceso.ObjValor IsNot Nothing AndAlso valores.Contains(JS_Nombre_Variable.MiDatoProceso.ObjValor) = False Then
                                        JS_Nombre_Variable.MiDatoProceso.ObjValor = Nothing
                                    End If

                                End If
                            End If
                            elementomodificado = True
                        Else
                            If TypeOf JS_Nombre_Variable Is cCatalogProcesoCampo_Combo Then
                                'Si esta en modo calculo html se procede a borrar los datos, ya que al no 
                                'existir el campo selector del tipo combo, cuando se envie el post los datos
                                'de los selectores no los graba.
                                If CType(JS_Nombre_Variable, cCatalogProcesoCampo_Combo).Tipo.Autocomplete = False Then
                                    Dim valores As Microsoft.VisualBasic.Collection = CType(JS_Nombre_Variable, cCatalogProcesoCampo_Combo).GetItems(True)

                                    If JS_Nombre_Variable.MiDatoProceso.ObjValor IsNot Nothing AndAlso valores.Contains(JS_Nombre_Variable.MiDatoProceso.ObjValor) = False Then
                                        JS_Nombre_Variable.MiDatoProceso.ObjValor = Nothing
                                    End If

                                End If
                            End If

                        End If
                        ''la escritura
                        If resultado.Escritura >= 0 Then
                            ' Escritura, Visible and Obligatorio use -1 for unchanged: Escritura 0
                            ' makes the field read-only and any other non-negative value writable,
                            ' while Visible and Obligatorio are on when above 0.
                            JS_Nombre_Variable.Sololectura_ = IIf(resultado.Escritura = 0, True, False)
                            elementomodificado = True
                        End If
                        ''la visibilidad
                        If resultado.Visible >= 0 Then
                            JS_Nombre_Variable.Visible_ = IIf(resultado.Visible > 0, True, False)
                            elementomodificado = True
                        End If
                        Dim pf As Boolean = resultado.PonerFoco
                        If resultado.Obligatorio >= 0 Then
                            JS_Nombre_Variable.SetObligatorio_ = IIf(resultado.Obligatorio > 0, True, False)
                            elementomodificado = True
                        End If


                        'Si tiene valor cambiamos el cssclass del campo
                        If JS_Nombre_Variable.CssClassXCalculo <> resultado.CssClass Then
                            JS_Nombre_Variable.CssClassXCalculo = resultado.CssClass
                            elementomodificado = True
                        End If

                        'tratamos el tema de los mensaje de error 
                        ' ojo, si el campo esta en error solo actualizamos los DATOS.
                        ' no necesitamos refrescar más nada, ya que si existe el error
                        ' ya estara refrescado el elemento con el error y en su clase se 
                        ' mantiene la correcta

                        ' eliminamos el mensaje de error del campo de los mensajes de error
                        'el campo (No Sigue el conducto regular ), quitamos el error si lo hay
                        'en definitiva. el campo se libera de cualquier tipo de error sigue o no el conducto regular            
                        If cUtilCadena.IsNull(resultado.Mensaje) Then

                            JS_Nombre_Variable.ConError.ConErrorCalculo = False
                            JS_Nombre_Variable.ConError.ConErrorCalculoTxt = String.Empty
                            JS_Nombre_Variable.ConError.NivelDeError = -1

                            If erroranterior_existia Then elementomodificado = True

                        Else

                            ' A message at level MuestraNota_AvisoToUser is shown without flagging
                            ' a calculation error.
                            JS_Nombre_Variable.ConError.ConErrorCalculo = IIf(resultado.NivelDeError = cCalculoResultado.eNivelError.MuestraNota_AvisoToUser, False, True)
                            JS_Nombre_Variable.ConError.ConErrorCalculoTxt = resultado.Mensaje
                            JS_Nombre_Variable.ConError.NivelDeError = resultado.NivelDeError

                            'REFRESCAR EL ERROR si el campo no es el actual solo si tiene un error existente sino no hay que mirar el mensaje error anterior
                            'Si hay error siempre se refresca
                            'si no ha habido error se lanza si es distinto al mensaje anterior
                            If erroranterior_existia = False Then
                                elementomodificado = True
                            ElseIf erroranteriorcalculo_txt <> resultado.Mensaje Then
                                elementomodificado = True
                            Else


                                ' Same message as before: marked as a repeat, so TostringJSAjax
                                ' sends a marker instead of the text.
                                errorrepetido = True

                            End If


                        End If


                        ' Modified fields are recorded once and each gets a client call; the tab's
                        ' mandatory marker follows the effective mandatory state, which is off
                        ' while the field is read-only, e.g. mandatory and read-only gives False.
                        If elementomodificado Then
                            If Not ControlDeElementosActualizados.Contains(JS_Nombre_Variable.Nombre) Then
                                'Elemento necesita actualizar su imagen
                                ControlDeElementosActualizados.Add(JS_Nombre_Variable, JS_Nombre_Variable.Nombre)
                            End If
                            'Sentencia Required by Ajax
                            Dim SentenciaJS As String = JS_Nombre_Variable.TostringJSAjax(resultado, errorrepetido)
                            SentenciasJSParaAjax.Add(SentenciaJS)

                            Dim obviglocal As Boolean
                            If Not JS_Nombre_Variable.pObligatorioCalculo.HasValue Then
                                obviglocal = JS_Nombre_Variable.pObligatorio And Not JS_Nombre_Variable.Sololectura_
                            Else
                                obviglocal = JS_Nombre_Variable.pObligatorioCalculo And Not JS_Nombre_Variable.Sololectura_
                            End If

                            If cUtilCadena.IsNotNull(JS_Nombre_Variable.SetTabMandatary(obviglocal)) Then
                                SentenciasJSParaAjax.Add(JS_Nombre_Variable.SetTabMandatary(obviglocal))
                            End If
                        End If

                        ''Lanzamos los calculos que se disparan a partir del field auxiliar
                        'Si la variable está en la pila de variables actualizadas
                        If JS_Nombre_Variable.Calculo_ModificoA.Count > 0 AndAlso
                            Not ControlAntibucles.Contains(Me.Nombre) Then
                            ' Dependants of the dependant run in a recursive call; Me stays on
                            ' ControlAntibucles only for its duration, while the fields evaluated
                            ' inside stay marked.
                            ControlAntibucles.Add(Me, Me.Nombre)
                            JS_Nombre_Variable.Ejecuta_Calculo_Asincrono(ControlAntibucles, ControlDeElementosActualizados, SentenciasJSParaAjax)
                            ControlAntibucles.Remove(Me.Nombre)
                        End If

                    End If
                End If
            Next

            ' Then the onload calculations of dependent design elements run, each once per run
            ' under "_" plus its Id, adding their client script.
            For Each E As cCatalogFormularioElementoDiseno In Me.Calculo_ModificoAElemDisOnload
                Dim Cod = "_" & E.Id
                If E.Calculo_Onload IsNot Nothing AndAlso Not ControlAntibucles.Contains(Cod) Then
                    Dim Jscalculo As String = E.EjecutarCalculoOnlLoadParaAjax()
                    ControlAntibucles.Add(E, Cod)
                    SentenciasJSParaAjax.Add(Jscalculo)
                End If
            Next

            Return True

        Catch ex As Exception
            ' Failures are reported and give False; statements already added stay in the list.
            TrataError(ex.Message, MiCom, "Ejecuta_Calculo_Asincrono:" & Nombre)
            Return False
        End Try
    End Function

#End Region

#Region "Generamos la sentencia  de ejecucuión de calculos en el lado del cliente"

    ' Generamos la sentencia del calculo del campo
    Public Overridable ReadOnly Property TostringJSAjax(ByVal ResultadoCalculo As cCalculoResultado, ByVal MensajeDeErrorRepetido As Boolean) As String
        Get
            ' Builds AjaxJSFunction('control', value, escritura, foco, visible, message,
            ' obligatorio, label, level, css, extras), using -1 for unchanged numbers and null for
            ' absent texts.
            Try
                'Sentencia Required by Ajax
                Dim Sentencia As New Text.StringBuilder(AjaxJSFunction & "('" & AjaxJSInfoNombreControl & "',")
                If ResultadoCalculo.ModificarCampo Then

                    If Me.MiDatoProceso IsNot Nothing Then
                        Dim sValue As String = Me.AjaxJSValue
                        ' The value is escaped for a single-quoted JavaScript string, backslashes
                        ' first so later escapes aren't doubled and CR LF before lone CR or LF so
                        ' a pair gives one \n. The last Replace is called on the StringBuilder, so
                        ' it escapes / in the whole call built so far.
                        Sentencia.Append("'" & sValue.Replace("\", "\\").Replace("'", "\'").Replace(Chr(13) & Chr(10), "\n").Replace(Chr(13), "\n").Replace(Chr(10), "\n").Replace("%", "\%").Replace(Chr(9), "\t") & "'").Replace("/", "\/")

                    Else
                        Sentencia.Append("''")

                    End If

                Else
                    ' This marker takes the place of the value when the calculation didn't modify
                    ' the field.
                    Sentencia.Append("'[@valmelor!notset]'")
                End If

                If ResultadoCalculo.Escritura >= 0 Then
                    Sentencia.Append("," & ResultadoCalculo.Escritura)
                Else
                    Sentencia.Append(",-1")
                End If

                If ResultadoCalculo.PonerFoco >= 0 Then
                    Sentencia.Append("," & ResultadoCalculo.PonerFoco)
                Else
                    Sentencia.Append(",-1")
                End If

                If ResultadoCalculo.Visible >= 0 Then
                    Sentencia.Append("," & ResultadoCalculo.Visible)
                Else
                    Sentencia.Append(",-1")
                End If

                'El pongo error al final de todo
                'se pasa el mensaje de error evitar transformar el texto 
                If cUtilCadena.IsNull(ResultadoCalculo.Mensaje) Then
                    Sentencia.Append(",null")
                Else

                    ' A repeated message sends the marker; a new one is translated with
                    ' MiCom.GetWord before being sent.
                    If MensajeDeErrorRepetido Then
                        Sentencia.Append("," & cUtilCadena.Str2JavascriptParametro("[@valmelor!notset]"))
                    Else
                        Sentencia.Append("," & cUtilCadena.Str2JavascriptParametro(MiCom.GetWord(ResultadoCalculo.Mensaje, Nothing)))
                    End If

                End If

                If ResultadoCalculo.Obligatorio >= 0 Then
                    Sentencia.Append("," & ResultadoCalculo.Obligatorio)
                Else
                    Sentencia.Append(",-1")
                End If

                If ResultadoCalculo.Label Is Nothing Then
                    Sentencia.Append(",null")
                Else
                    Dim lb As String = ResultadoCalculo.Label
                    lb = lb.Replace("\", "\\").Replace("'", "\'").Replace(Chr(13) & Chr(10), "\n").Replace(Chr(13), "\n").Replace(Chr(10), "\n").Replace("%", "\%").Replace(Chr(9), "\t") _
                        .Replace("/", "\/")
                    Sentencia.Append("," & cUtilCadena.Str2JavascriptParametro(lb))

                End If

                ' Error levels outside 0 to 3 are sent as -1.
                Sentencia.Append("," & IIf(ResultadoCalculo.NivelDeError >= 0 And ResultadoCalculo.NivelDeError <= 3, ResultadoCalculo.NivelDeError, -1))

                If cUtilCadena.IsNull(Me.cssClass_Modif) Then
                    Sentencia.Append(",null")
                Else
                    Sentencia.Append("," & cUtilCadena.Str2JavascriptParametro(Me.cssClass_Modif))
                End If

                ' Extra arguments are appended as given; the base field adds none.
                Sentencia.Append(Me.TostringJSAjax_ParametrosAdicionales(ResultadoCalculo))

                Sentencia.Append("); ")
                Return Sentencia.ToString
            Catch ex As Exception
                TrataError(ex, MiCom, "TostringJSAjax")
                Return String.Empty
            End Try
        End Get
    End Property


    ''' <summary>
    ''' E.g. form "Ventas" with tab title "Datos Generales" gives
    ''' "SetMandatoryTab('Ventas_datosgenerales',true);"; without a tab the result is empty and the
    ''' caller adds nothing.
    ''' </summary>
    ReadOnly Property SetTabMandatary(ByVal ob As Boolean) As String
        Get
            If MiTab IsNot Nothing Then
                Dim Tab As String = MiFormulario.Nombre & "_" & MiTab.TituloXCalculo.ToLower.Replace(" ", String.Empty)
                Return "SetMandatoryTab('" & Tab & "'," & ob.ToString.ToLower & ");"
            Else
                Return String.Empty
            End If
        End Get

    End Property

    ''' <summary>
    ''' Needs MiDatoProceso; a null value gives an empty string, anything else its trimmed text.
    ''' </summary>
    Public Overridable ReadOnly Property AjaxJSValue() As String
        Get
            If Me.MiDatoProceso.IsNull Then
                Return String.Empty
            Else
                Return Me.MiDatoProceso.ToString.Trim
            End If
        End Get
    End Property
    ' Método que define el tipo de función de cliente AJAX
    ' que esta operando con el campo .
    Public Overridable ReadOnly Property AjaxJSFunction() As String
        Get
            ' The text-HTML setter needs the exact runtime type cCatalogProcesoCampo_TxtHTML, so a
            ' subclass of it gets the input-text setter.
            If Me.Tipo.TipoCampo = eTipoCampoformulario.SiNo Then
                Return "set_cControlCampoCheckBox"
            ElseIf Me.Tipo.TipoCampo = eTipoCampoformulario.Fecha Then
                Return "set_cControlCampoFecha"
            ElseIf Me.Tipo.TipoCampo = eTipoCampoformulario.FechaHora Then
                ' hour_mode defaults to the area's Modo_SelectorHora; only "button" picks the
                ' button variant, anything else the drop-down one.
                If Me.PropiedadesAvanzadas.ItemValueSTR("hour_mode", Me.MiCom.Modo_SelectorHora) = "button" Then
                    Return "set_cControlCampoFechaHora"
                Else
                    Return "set_cControlCampoFechaHoraDD"
                End If
            ElseIf Me.Tipo.TipoCampo = eTipoCampoformulario.FechaHoraSegundos Then
                Return "set_cControlCampoFechaHora"

            ElseIf Me.Tipo.TipoCampo = eTipoCampoformulario.Hora Then
                If Me.PropiedadesAvanzadas.ItemValueSTR("hour_mode", Me.MiCom.Modo_SelectorHora) = "button" Then
                    Return "set_cControlCampoHora"
                Else
                    Return "set_cControlCampoHoraDD"
                End If
            ElseIf Me.Tipo.TipoCampo = eTipoCampoformulario.SelectorArchivos Or Me.Tipo.TipoCampo = eTipoCampoformulario.Imagen Then
                Return "set_cControlCampoSelectorDeArchivo"
            ElseIf Me.Tipo.TipoCampo = eTipoCampoformulario.Combo Then
                Return "set_cControlCampoCombo"
            ElseIf Me.GetType Is GetType(cCatalogProcesoCampo_TxtHTML) Then
                Return "set_cControlCampoTextHTML"
            Else
                Return "set_cControlCampoInputText"
            End If


        End Get
    End Property
    ' Método que obtiene los parametros adicionales que requiere cada objeto
    ' para su correcto funcionamiento.
    Public Overridable ReadOnly Property TostringJSAjax_ParametrosAdicionales(ByVal ResultadoCalculo As cCalculoResultado) As Object
        'La extensión la deben realizar cada campo que compete.
        Get
            ' Base fields pass no extra arguments.
            Return String.Empty

        End Get


    End Property
#End Region

#End Region

#Region "Configuracion"
    Public ReadOnly Property Convertir_Fecha_A_ZonaHoraria() As Boolean
        Get
            ' Only date-time fields convert, and only when the area enables conversion and the
            ' field's user_timezone property is on.
            If Not (Me.Tipo.TipoCampo = eTipoCampoformulario.FechaHora Or Me.Tipo.TipoCampo = eTipoCampoformulario.FechaHoraSegundos) Then Return False
            If Not Me.MiCom.Convertir_Fecha_A_ZonaHoraria Then Return False

            Return Me.PropiedadesAvanzadas.ItemValueBool("user_timezone", False)
        End Get
    End Property
    ''' <summary>
    ''' Off unless the save_instantly property is set.
    ''' </summary>
    Public ReadOnly Property Guardar_Automaticamente As Boolean
        Get
            Return Me.PropiedadesAvanzadas.ItemValueBool("save_instantly", False)
        End Get
    End Property
    'Variable recogida de la propiedades avanzada computed
    Public Overridable ReadOnly Property OmitirAlGuardar_ As Boolean
        Get
            ' OmitirAlGuardar_, NoSeGuardaEnBaseDeDatos and OmitirAlLeer share the computed key,
            ' so turning it on also hides the field in tables and Excel exports.
            Return Me.PropiedadesAvanzadas.ItemValueBool("computed", False)
        End Get
    End Property

    'Variable recogida de la propiedades avanzada computed
    Public Overridable ReadOnly Property NoSeGuardaEnBaseDeDatos As Boolean
        Get
            Return Me.PropiedadesAvanzadas.ItemValueBool("computed", False)
        End Get
    End Property
    Public Overridable ReadOnly Property Auditable As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Needs MiDatoProceso; the change check is the value holder's.
    ''' </summary>
    Public Overridable ReadOnly Property HaCambiado As Boolean
        Get
            Return Me.MiDatoProceso.check_HaCambiado
        End Get
    End Property

    'Variable recogida de la propiedades avanzada computed
    Public Overridable ReadOnly Property OmitirAlLeer As Boolean
        Get
            Return Me.PropiedadesAvanzadas.ItemValueBool("computed", False)
        End Get
    End Property


#End Region

#Region "Funciones Campo"

    Public Overridable Sub CargarDatoXXML__(ByVal aXmlCampo As Xml.XmlNode)
        ' Only nodes named campo are read; others are ignored.
        If aXmlCampo Is Nothing Then Exit Sub
        If aXmlCampo.Name <> "campo" Then Exit Sub
        Try
            Dim Value As Xml.XmlAttribute = aXmlCampo.Attributes("valor")
            ' A missing valor attribute clears the value; otherwise the value holder converts the
            ' text into its own type.
            If Value Is Nothing Then
                Me.MiDatoProceso.ObjValor = Nothing
                Exit Sub
            End If
            Me.MiDatoProceso.ObjValor = MiDatoProceso.StrXMLAjaxValue2CorrectObject(Value.Value)


        Catch ex As Exception
            TrataError(ex, "CargarDatoXXML__(" & Me.Nombre & ")")

        End Try

    End Sub

    Public Overridable Sub CargarDatoXSerializedJSONObject(ByVal aObj As Object)
        If aObj Is Nothing Then Exit Sub

        Try
            ' aObj is read late-bound through Item("value"); a missing value clears the field, and
            ' the value holder converts the rest.
            Dim valuearray As Object = aObj.Item("value")
            If valuearray Is Nothing Then
                Me.MiDatoProceso.ObjValor = Nothing
                Exit Sub
            End If
            Me.MiDatoProceso.ObjValor = MiDatoProceso.StrSerializedJSONValue2CorrectObject(valuearray)


        Catch ex As Exception
            TrataError(ex, "CargarDatoXSerializedJSONObject(" & Me.Nombre & ")")

        End Try

    End Sub


    ''' <summary>
    ''' Base fields accept any value.
    ''' </summary>
    Public Overridable Function ValidarParaCampo(ByVal aObj As Object, ByRef Mensaje As String) As Boolean
        Return True
    End Function


#End Region

#Region "Propiedades"

    Public Overridable ReadOnly Property Todas_las_propiedades_posibles() As cListaDePropiedades
        Get
            ' Starts from the default property list and fills the core designer values; needs
            ' MiFormulario and a resolvable Tipo.
            Dim PS As New cListaDePropiedades
            PS = Me.PropiedadesAvanzadas.Todas_Las_Propiedades_Posibles_XDefecto(MiCom)

            PS.Item("CFDC_NOMBRE").ValorReal = MiFormulario.Nombre
            PS.Item("CFDC_CAMPO").ValorReal = Me.ColumnName
            PS.Item("CFDC_TITULO").ValorReal = Titulo
            PS.Item("CFDC_TIPO").ValorReal = Tipo.Nombre
            PS.Item("CFDC_OBLIGATORIO").ValorReal = IIf(Me.pObligatorio, 1, 0)
            PS.Item("CFDC_SOLOLECTURA").ValorReal = IIf(Me.pSololectura, 1, 0)
            PS.Item("CFDC_HEIGHT").ValorReal = Me.Height
            PS.Item("CFDC_RHEIGHT").ValorReal = Me.Height
            PS.Item("CFDC_WIDTH").ValorReal = Me.Width
            PS.Item("CFDC_AYUDA").ValorReal = Me.Ayuda
            ''Campos que haya que añadir manualmente
            ''nos basamos en las propiedades avanzadas
            For Each Ak As String In Me.PropiedadesAvanzadas.Keys


                ' Advanced properties overwrite matching entries; unknown keys are added as
                ' editable text properties in a separate group, so their values survive editing.
                Dim PA As cPropiedad = Me.PropiedadesAvanzadas.Item(Ak)
                If PS.Contains(Ak) Then
                    PS.Item(Ak).ValorReal = PA.Valor
                Else
                    ''generamos una propiedad , ya que hay alguna propiedad no soportada
                    Dim pAux As New cPropiedadAvanzada(PA.Nombre)
                    pAux.ValorReal = PA.Valor
                    pAux.TipoValor = cPropiedad.eTipoValor.Texto
                    pAux.ModificableXDisenio = True
                    pAux.Titulo = PA.Nombre

                    pAux.Descripcion = "¬Propiedad no soportada en esta versión de Plan"
                    pAux.Grupo = "¬No soportada"

                    PS.Add(pAux)

                End If

            Next

            ' Non-responsive forms drop the responsive width keys and RHEIGHT; responsive forms
            ' drop HEIGHT.
            If Not Me.MiFormulario.PA_Responsive Then
                PS.Remove("minwidth_px")
                PS.Remove("maxwidth_px")
                PS.Remove("CFDC_RHEIGHT")

            Else
                PS.Remove("CFDC_HEIGHT")

            End If

            ' E holds the active calculation's type number, -1 without one.
            Dim E As Integer = -1
            If Calculo IsNot Nothing Then
                PS.Item("CFDCC_CALCULO").ValorReal = Calculo.StrCalculo
                DirectCast(PS.Item("CFDCC_CALCULO"), cPropiedad_CalculoCampo).TipoEvento = _
                cFormularioEventoCampo.eTipoEventoCampo.OnChange
                E = CType(Calculo.TipoEnDefinicion, Integer)
            End If

            For Each EV As cFormularioEventoCampo In Me.Acciones

                Select Case EV.Tipo
                    Case cFormularioEventoCampo.eTipoEventoCampo.Calculo, _
                        cFormularioEventoCampo.eTipoEventoCampo.OnChange, cFormularioEventoCampo.eTipoEventoCampo.OnLoad
                        ' A Calculo, OnChange or OnLoad action whose type number differs from E
                        ' becomes an extra property named CFDCC_CALCULO_ plus that number; without
                        ' an active calculation every such action does.
                        If E <> CType(EV.Tipo, Integer) Then
                            ' Creamos tipo obsoletos 
                            Dim CalculoObsoleto As New cPropiedad_CalculoCampo("CFDCC_CALCULO_" & CType(EV.Tipo, Integer).ToString) With _
                                      {.ValorReal = Me.AccionXTipo(EV.Tipo).SQlAccion, .TipoValor = cPropiedad.eTipoValor.Script, _
                                       .ModificableXDisenio = True, .Titulo = "ERROR! CODIGO OBSOLETO:" & CType(EV.Tipo, Integer), _
                                       .Descripcion = "¬Tipo Calculo erróneo para campos. Solo soporta Tipo 1", _
                                       .TipoGuardado = cPropiedad.eTipoGuardado.Calculo, _
                                       .Grupo = "¬No soportada", _
                                       .TipoEvento = EV.Tipo}
                            PS.Add(CalculoObsoleto)
                        End If
                End Select

            Next

            ' Record and kanban events are offered only for Formulario fields.
            If Me.TipoCampoId <> eTipoCampoformulario.Formulario Then
                Me.pBorrarCalculosInnecesarios(PS)
            End If

            'llenar cssclass y cssclass_label con sus posibles valores


            Dim o As _Comunes.cSelect_ = cSQLDesigner.GetListaCss(MiCom, "C")
            ' The C and L CSS class lists, when the designer has entries, become the combo choices
            ' of cssclass and cssclass_label.
            If o IsNot Nothing AndAlso o.Count > 0 Then
                Dim keyvalue2Combo As Generic.SortedList(Of String, String)
                keyvalue2Combo = PS.Item("cssclass").ValoresParaCombo
                PS.Item("cssclass").ValoresParaCombo = cUtilSortedList.GetListFromSelect(o, keyvalue2Combo)
            End If
            o = cSQLDesigner.GetListaCss(MiCom, "L")
            If o IsNot Nothing AndAlso o.Count > 0 Then
                Dim keyvalue2Combo As Generic.SortedList(Of String, String)
                keyvalue2Combo = PS.Item("cssclass").ValoresParaCombo
                PS.Item("cssclass_label").ValoresParaCombo = cUtilSortedList.GetListFromSelect(o, keyvalue2Combo)
            End If
            Return PS
        End Get
    End Property


    Protected Sub pBorrarCalculosInnecesarios(ByRef P As cListaDePropiedades)

        ' These are the property ids that IdEventoXIdProp returns, plus the form-only read-only
        ' property.
        P.Remove("CFDCC_ACCION_ANTES_DE_ELIMINAR_102")
        P.Remove("CFDCC_DESPUES_DE_ELIMINAR_103")
        P.Remove("CFDCC_ACCION_AL_PULSARNUEVO_104")
        P.Remove("CFDCC_DESPUES_DE_INSERTAR_105")
        P.Remove("CFDCC_CANCELAR_EDICION_106")
        P.Remove("CFDCC_ACCION_ANTES_DE_GUARDAR_107")
        P.Remove("CFDCC_DESPUES_DE_MODIFICAR_108")
        P.Remove("CFDCC_EN_VEZ_DE_MODIFICAR_109")
        P.Remove("CFDCC_EN_VEZ_DE_INSERTAR_110")
        P.Remove("CFDCC_EN_VEZ_DE_ELIMINAR_111")

        P.Remove("VALIDAR_ANTES_DE_MOVER_KANBAN_CARD_150")
        P.Remove("CFDCC_MOVER_KANBAN_151")
        P.Remove("CFDCC_DESPUES_DE_MOVER_KANBAN_CARD_152")
        P.Remove("CFDCC_FORMULARIO_VALIDAR_DATOS_KANBAN_153")

        P.Remove("CFDC_SOLOLECTURA_FORM")
    End Sub

    Public Overrides Function Modifica_propiedad(ByRef mensaje As String, ByVal P As cPropiedad) As Boolean
        Try

            ' Subtype properties change only in memory here, and ActualizarEnMemoria saves the
            ' field through GenerarSubTipo; every other property goes to the base class.
            Select Case P.TipoGuardado

                Case cPropiedad.eTipoGuardado.Subtipo, cPropiedad.eTipoGuardado.Subtipo1
                    Me.ActualizarEnMemoria(P)
                    Return True
                Case Else
                    Return MyBase.Modifica_propiedad(mensaje, P)

            End Select
        Catch ex As Exception
            TrataError(ex, MiCom, "Modifica_Propiedad")
            Return False
        End Try

    End Function

    Public Overrides Function ModificarPropiedad_Calculo(ByVal P As cPropiedad) As Boolean
        ' P must be a cPropiedad_CalculoCampo; the result is that of the last save, or False when
        ' nothing was saved.
        Dim PC As cPropiedad_CalculoCampo = DirectCast(P, cPropiedad_CalculoCampo)

        PC.CatalogFormularioDesigner = MiFormulario.Nombre
        Select Case PC.TipoEvento
            Case cFormularioEventoCampo.eTipoEventoCampo.OnChange


                If Me.Calculo IsNot Nothing Then
                    Me.Calculo.StrCalculo = PC.Valor

                    ' Replacing a calculation of another type: the stored rows for that type and
                    ' for type 1 are deleted, then a non-empty text is saved as new; with an empty
                    ' text the deletion's result is returned.
                    If Me.Calculo.TipoEnDefinicion <> cCalculo_Campo.eTipoDeCalculo.Tipo1 Then
                        If cUtilCadena.IsNotNull(Me.Calculo.TipoEnDefinicion) Then
                            Dim P1 As New cPropiedad_CalculoCampo("CFDCC_CALCULO_" & CType(Me.Calculo.TipoEnDefinicion, String))
                            P1.Estado = eEstadoModificacion.Eliminado
                            P1.TipoEvento = CType(Me.Calculo.TipoEnDefinicion, cFormularioEventoCampo.eTipoEventoCampo)
                            P1.CatalogFormularioDesigner = MiFormulario.Nombre
                            P1.Save(Me)

                        End If
                        Dim P0 As New cPropiedad_CalculoCampo("CFDCC_CALCULO_" & CStr(cCalculo_Campo.eTipoDeCalculo.Tipo1))
                        P0.Estado = eEstadoModificacion.Eliminado
                        P0.TipoEvento = cFormularioEventoCampo.eTipoEventoCampo.OnChange
                        P0.CatalogFormularioDesigner = MiFormulario.Nombre
                        Dim B As Boolean = P0.Save(Me)

                        If cUtilCadena.IsNotNull(PC.Valor) Then
                            PC.Estado = eEstadoModificacion.Nuevo

                            Return PC.Save(Me)
                        Else
                            Return B
                        End If

                    End If
                End If

                ' Empty text deletes. On a field without a calculation, text creates one and is
                ' saved as new; on an existing one the text was assigned above, so it is saved as
                ' modified, e.g. editing "a" to "b".
                If cUtilCadena.IsNull(PC.Valor) Then
                    PC.Estado = eEstadoModificacion.Eliminado
                Else
                    PC.Estado = eEstadoModificacion.Nuevo
                    If Me.Calculo Is Nothing Then
                        Me.Calculo = New cCalculo_Campo(MiCom)
                    ElseIf cUtilCadena.IsNotNull(Me.Calculo.StrCalculo) Then
                        PC.Estado = eEstadoModificacion.Modificado
                    End If

                End If
                Return PC.Save(Me)


            ' OnLoad and Calculo entries are only deleted when emptied; other edits aren't saved
            ' and the function returns False.
            Case cFormularioEventoCampo.eTipoEventoCampo.OnLoad, cFormularioEventoCampo.eTipoEventoCampo.Calculo
                If cUtilCadena.IsNull(PC.Valor) Then
                    PC.Estado = eEstadoModificacion.Eliminado
                    PC.Save(Me)
                End If
        End Select
    End Function
    Public Overrides Function ModificarPropiedad_CFD(ByVal P As cPropiedad) As Boolean

        ' Updates one designer column for the named property, matched by lower-cased form and
        ' column; unknown names and a non-numeric RHEIGHT return False without running the update.
        Dim Q As cQueryGen = Me.NewQueryGen
        Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNER
        Q.TipoOperacion = cQueryGen.eTipoOperacion.tUpdate
        Select Case P.Nombre.ToUpper
            Case "CFDC_TITULO"
                Q.AddValue("P", P.Valor, cQueryGen.eTipoDato.Str, "TITULO")
            Case "CFDC_OBLIGATORIO"
                Q.AddValue("P", IIf(cUtilCadena.Str2Bool(P.Valor), 1, 0), cQueryGen.eTipoDato.id, "OBLIGATORIO")
            Case "CFDC_SOLOLECTURA"
                Q.AddValue("P", IIf(cUtilCadena.Str2Bool(P.Valor), 1, 0), cQueryGen.eTipoDato.id, "SOLOLECTURA")
            Case "CFDC_SOLOLECTURA_FORM"
                ' CInt throws on a non-numeric value, and this method doesn't catch it.
                Q.AddValue("P", CInt(P.Valor), cQueryGen.eTipoDato.id, "SOLOLECTURA")

            Case "CFDC_AYUDA"
                Q.AddValue("P", P.Valor, cQueryGen.eTipoDato.Str, "AYUDA")
            Case "CFDC_RHEIGHT"
                If Not IsNumeric(P.Valor) Then Return False
                Q.AddValue("P", CType(P.Valor, Integer), cQueryGen.eTipoDato.id, "RHEIGHT")
            Case Else
                Return False

        End Select
        Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND_
        Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("NOMBRE"), cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("F", Me.MiFormulario.Nombre.ToLower.Trim, cQueryGen.eTipoDato.Str))))
        Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("CAMPO"), cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("C", Me.ColumnName.ToLower.Trim, cQueryGen.eTipoDato.Str))))
        Q.Build_And_Execute_Update()
        Return True
    End Function
    Protected Overrides Sub ActualizarEnMemoria(ByVal P As cPropiedad)
        ' Applies one edited property to the in-memory field; subtype properties also rewrite
        ' their segment and save the field.
        Select Case P.Nombre.ToUpper
            Case "CFDC_TITULO"
                Titulo = P.Valor
                Me.TituloOriginal = Me.Titulo
                ' The new title is also registered as a system string under the field's Id.
                cSQLDesigner.InsertSysCadena(MiCom.BaseDatos, Me.Titulo, Me.Id)
            Case "CFDC_OBLIGATORIO"
                Me.pObligatorio = CBool(P.Valor)
            Case "CFDC_SOLOLECTURA"
                Me.pSololectura = CBool(P.Valor)
            ' Both size properties write segment 1 of SubTipo and save; the parsed length or
            ' decimals are set first, since the save stores the subtype rebuilt from them.
            Case "SUBTIPO_SIZE", "SUBTIPO_SIZE_DEC"
                Select Case CType(Me.pTipoCampoID, eTipoCampoformulario)
                    Case eTipoCampoformulario.Texto, eTipoCampoformulario.TextoLargo
                        pLongitudEnCaracteres = CType(P.Valor, Integer)
                        Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 1, True)
                    Case eTipoCampoformulario.NumericoDecimal
                        pDecimales = CType(P.Valor, Integer)
                        Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 1, True)
                End Select
            Case "SUBTIPO_PASSWORD"
                ' Only Texto fields have a password; the value goes to segment 1 of Subtipo1 and
                ' segment 2 of SubTipo, and each write saves the field.
                If CType(Me.pTipoCampoID, eTipoCampoformulario) <> eTipoCampoformulario.Texto Then Exit Sub

                pPassword = IIf(cUtilCadena.IsNull(P.Valor), False, P.Valor)
                GenerarSubTipo(eSubtipo.subtipo1, P.Valor, 1, True)
                Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 2, True)

            Case "SUBTIPO1_TEXTBOXEXPANDIBLE"

                Select Case CType(Me.pTipoCampoID, eTipoCampoformulario)
                    Case eTipoCampoformulario.Texto, eTipoCampoformulario.TextoLargo
                        pTextBoxExpandible = IIf(cUtilCadena.IsNull(P.Valor), False, P.Valor)
                        ' The expandable flag is segment 2 of Subtipo1, the width segment 3 and
                        ' the height segment 4.
                        GenerarSubTipo(eSubtipo.subtipo1, P.Valor, 2, True)
                    Case Else
                        Exit Sub
                End Select


            Case "SUBTIPO1_TEXTBOXEXPANDIBLE_ANCHO"
                Select Case CType(Me.pTipoCampoID, eTipoCampoformulario)
                    Case eTipoCampoformulario.Texto, eTipoCampoformulario.TextoLargo
                        pTextBoxExpandibleAncho = CType(P.Valor, Integer)
                        GenerarSubTipo(eSubtipo.subtipo1, P.Valor, 3, True)


                    Case Else
                        Exit Sub
                End Select
            Case "SUBTIPO1_TEXTBOXEXPANDIBLE_ALTO"
                Select Case CType(Me.pTipoCampoID, eTipoCampoformulario)
                    Case eTipoCampoformulario.Texto, eTipoCampoformulario.TextoLargo

                        pTextBoxExpandibleAlto = CType(P.Valor, Integer)
                        GenerarSubTipo(eSubtipo.subtipo1, P.Valor, 4, True)

                    Case Else
                        Exit Sub
                End Select


            Case "CFDCC_CALCULO"
                ' Needs an existing Calculo.
                Calculo.StrCalculo = P.Valor

            Case "CFDC_AYUDA"
                ' Registers the help text the field currently holds under its Id.
                cSQLDesigner.InsertSysCadena(MiCom.BaseDatos, Me.Ayuda, Me.Id)
        End Select
    End Sub
#End Region

#Region "Alta Delete"


    Public Shared Function CrearNewCampo(ByVal aCom As cComunArea, ByVal tipo As eTipoCampoformulario, ByVal OB As Boolean, ByVal SL As Boolean, ByVal subtipo As String) As cCatalogProcesoCampo
        ' Builds an unsaved field of the matching subclass with no form, name or id and a default
        ' layout; the caller must attach a form and set a name before inserting it.
        Dim c As cCatalogProcesoCampo = GetApropateCampoProceso(aCom, tipo)
        c.setID = String.Empty
        ' Assigning the enum stores its number as text.
        c.pTipoCampoID = tipo
        ' E.g. Texto gives the title "Nuevo Texto".
        c.Titulo = "Nuevo " & tipo.ToString
        c.MiFormulario = Nothing
        c.pColumnName = String.Empty
        c.pObligatorio = OB
        c.pSololectura = SL
        c.SubTipo = String.Empty
        ' Three columns by default, one for SiNo.
        c.ncol = New cNcol(3)
        Select Case tipo
            Case eTipoCampoformulario.SiNo
                c.ncol = New cNcol(1)
            Case eTipoCampoformulario.TextoHTML, eTipoCampoformulario.TextoLargo
                c.pTextBoxExpandible = True
            Case eTipoCampoformulario.NumericoDecimal
                ' subtipo must be numeric for NumericoDecimal and Texto fields, since CInt throws
                ' otherwise and nothing here catches it.
                c.pDecimales = CInt(subtipo)
            Case eTipoCampoformulario.Texto
                c.pLongitudEnCaracteres = CInt(subtipo)

        End Select
        c.idbloque = String.Empty
        c.X = 0
        c.Y = 602
        c.Width = 3000
        ' Final heights are RESP 30 and PA 450, since the RESP setter runs last.
        c.HeightPA = cCatalogProcesoCampo.MIN_HEIGHTPA
        c.HeightRESP = cCatalogProcesoCampo.MIN_HEIGHTRESP


        c.XLabel = 0
        c.YLabel = 0
        c.WidthLabel = 3000
        c.HeightLabel = cCatalogProcesoCampo.MIN_HEIGHTPA_LABEL
        c.Orden = 0
        Return c
    End Function

    Public Overridable Function Delete(ByVal intransaction As Boolean) As Boolean
        Try
            If Not intransaction Then BaseDatos.BeginTransaction()

            ' Formulario fields are matched by the raw column name, others by Nombre, which
            ' subclasses can override.
            Dim C As String = String.Empty
            If Me.TipoCampoId = eTipoCampoformulario.Formulario Then
                C = pColumnName.ToLower
            Else
                C = Me.Nombre.ToLower
            End If

            ' Dependent rows go first: PA layout, tab relation and calculations. The main designer
            ' row is deleted last, all inside one transaction. CAMPO is compared lower-cased, as
            ' C is, since rows may store the column name with upper-case letters.
            Dim Q As cQueryGen = BaseDatos.NewQueryGenerator
            Q.TipoOperacion = cQueryGen.eTipoOperacion.tDelete
            Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNER_PA
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND_
            Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("NOMBRE=" & cUtilCadena.SQL(MiFormulario.Nombre, True, -1).ToLower))
            Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("LOWER(CAMPO)=" & cUtilCadena.SQL(C, True, -1).ToLower))
            Q.DbgTipo = CDebugItem.eTipoCodigo.CatalogoProcesoGuardar
            Q.DbgInfo = DbgInfo("Delete_PA", New String() {"NOMBRE=" & cUtilCadena.SQL(MiFormulario.Nombre, True, -1), "CAMPO=" & Me.Nombre})

            Q.Build_And_Execute_Delete()

            Q = BaseDatos.NewQueryGenerator
            Q.TipoOperacion = cQueryGen.eTipoOperacion.tDelete
            Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERCAMPOTAB
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND_
            Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("NOMBRE=" & cUtilCadena.SQL(MiFormulario.Nombre, True, -1).ToLower))
            Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("LOWER(CAMPO)=" & cUtilCadena.SQL(C, True, -1).ToLower))
            Q.DbgTipo = CDebugItem.eTipoCodigo.CatalogoProcesoGuardar
            Q.DbgInfo = DbgInfo("Delete_CAMPOTAB", New String() {"NOMBRE=" & cUtilCadena.SQL(MiFormulario.Nombre, True, -1), "CAMPO=" & Me.Nombre})


            Q.Build_And_Execute_Delete()

            Q = BaseDatos.NewQueryGenerator
            ' Removes every calculation and event row of the field, for all event types.
            cSQLDesigner.DeleteCalculo(MiCom, Q, MiFormulario.Nombre, Me.Nombre, cFormularioEventoCampo.eTipoEventoCampo.Todos)
            Q.Build_And_Execute_Delete()


            Q = BaseDatos.NewQueryGenerator
            Q.TipoOperacion = cQueryGen.eTipoOperacion.tDelete
            Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNER
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND_
            Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("NOMBRE=" & cUtilCadena.SQL(MiFormulario.Nombre, True, -1).ToLower))
            Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("LOWER(CAMPO)=" & cUtilCadena.SQL(C, True, -1).ToLower))
            Q.DbgTipo = CDebugItem.eTipoCodigo.CatalogoProcesoGuardar
            Q.DbgInfo = DbgInfo("Delete_CFD", New String() {"NOMBRE=" & cUtilCadena.SQL(MiFormulario.Nombre, True, -1), "CAMPO=" & Me.Nombre})

            Q.Build_And_Execute_Delete()

            If Not intransaction Then BaseDatos.CommitTransaction()
            Return True

        Catch ex As Exception
            ' Rolls back only when this call opened the transaction; an outer transaction is left
            ' to its owner.
            If Not intransaction Then BaseDatos.rollbacktransaction()
            TrataError(ex, "DELETE")
            Return False
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Maps record and kanban event types to their designer property ids; any other type, OnChange
    ''' and OnLoad included, gives an empty string, which ClonarCalculosDesde skips.
    ''' </summary>
    Protected Function IdEventoXIdProp(ByVal idAccion As cFormularioEventoCampo.eTipoEventoCampo) As String

        Select Case idAccion
            Case cFormularioEventoCampo.eTipoEventoCampo.Validar_Antes_De_Eliminar_Registro_CampoFormulario
                Return "CFDCC_ACCION_ANTES_DE_ELIMINAR_102"
            Case cFormularioEventoCampo.eTipoEventoCampo.Despues_De_Eliminar_Registro_CampoFormulario
                Return "CFDCC_DESPUES_DE_ELIMINAR_103"
            Case cFormularioEventoCampo.eTipoEventoCampo.Al_Editar_Nuevo_Registro_CampoFormulario
                Return "CFDCC_ACCION_AL_PULSARNUEVO_104"
            Case cFormularioEventoCampo.eTipoEventoCampo.Despues_De_Insertar_Nuevo_Registro_CampoFormulario
                Return "CFDCC_DESPUES_DE_INSERTAR_105"
            Case cFormularioEventoCampo.eTipoEventoCampo.Al_Cancelar_La_Edicion_CampoFormulario
                Return "CFDCC_CANCELAR_EDICION_106"
            Case cFormularioEventoCampo.eTipoEventoCampo.Validar_Antes_De_Guardar_Un_Registro_CampoFormulario
                Return "CFDCC_ACCION_ANTES_DE_GUARDAR_107"
            Case cFormularioEventoCampo.eTipoEventoCampo.Despues_De_Modificar_Un_Registro_CampoFormulario
                Return "CFDCC_DESPUES_DE_MODIFICAR_108"
            Case cFormularioEventoCampo.eTipoEventoCampo.En_Vez_De_Modificar_Un_Registro_CampoFormulario
                Return "CFDCC_EN_VEZ_DE_MODIFICAR_109"
            Case cFormularioEventoCampo.eTipoEventoCampo.En_Vez_De_Insertar_Un_Registro_CampoFormulario
                Return "CFDCC_EN_VEZ_DE_INSERTAR_110"
            Case cFormularioEventoCampo.eTipoEventoCampo.En_Vez_De_Eliminar_Un_Registro_CampoFormulario
                Return "CFDCC_EN_VEZ_DE_ELIMINAR_111"
            Case cFormularioEventoCampo.eTipoEventoCampo.Validar_Antes_De_Mover_Card
                Return "VALIDAR_ANTES_DE_MOVER_KANBAN_CARD_150"
            Case cFormularioEventoCampo.eTipoEventoCampo.Al_mover_Kanban_Card
                Return "CFDCC_MOVER_KANBAN_151"
            Case cFormularioEventoCampo.eTipoEventoCampo.Despues_De_Mover_Card
                Return "CFDCC_DESPUES_DE_MOVER_KANBAN_CARD_152"
            Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_Para_Mover_Card
                Return "CFDCC_FORMULARIO_VALIDAR_DATOS_KANBAN_153"
            Case Else
                Return String.Empty
        End Select
    End Function

End Class
