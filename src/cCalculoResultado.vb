' Turns the output of field, label, tab, form, validation, iframe and subform calculations into
' serializable result objects. Each object is filled either from the current row of a cSelect_
' cursor, read by column position, or from a script result object. The base class holds the value
' and the -1 "not set" flags, and the subclasses add their own fields and column layouts. The form
' and validation results read every remaining row into a list of per-field items, advancing the
' cursor until EOF. The sentinel VALMELOR_NOT_SET marks a value the caller should leave untouched,
' so ModificarCampo and ModificarSubtitulo are the checks to use before writing anything back.
Imports System.Text
Imports System.Web.UI.WebControls
Imports _Comunes
Imports _Comunes.cFunciones

Imports System.Web
Imports System.Web.HttpContext

''' <summary>
''' Result of one field calculation. Every flag uses -1 for "not set", and Resultado uses
''' VALMELOR_NOT_SET for "leave the value unchanged". Because the class is Serializable, any field
''' added here must hold a serializable type.
''' </summary>
<Serializable()> _
Public Class cCalculoResultado
    Inherits cClaseBase

    ''' <summary>
    ''' Kept entirely lower-case so the lower-cased, trimmed comparisons in ModificarCampo and
    ''' ModificarSubtitulo can match it. If any capital letter were added here, those checks would
    ''' always report a change.
    ''' </summary>
    Public Const VALMELOR_NOT_SET As String = "[@valmelor!notset]"
    Public Resultado As Object = Nothing
    Public Escritura As Integer = -1
    Public PonerFoco As Integer = -1
    Public Visible As Integer = -1
    Public Obligatorio As Integer = -1
    Public Mensaje As String = String.Empty
    Public NivelDeError As Integer = -1
    ''' <summary>
    ''' Levels of NivelDeError: 0 no error, 1 warning, 2 error, 3 critical error.
    ''' </summary>
    Public Enum eNivelError
        MuestraNota_AvisoToUser = 1
    End Enum
    Public CssClass As String = String.Empty
    Public Label As String = Nothing

    ''' <summary>
    ''' Reads columns 0 to 7 of the current row in this order: value, write, focus, visible,
    ''' message, mandatory, error level, css class. On EOF every field keeps its default, so
    ''' Resultado stays Nothing and ModificarCampo returns False.
    ''' </summary>
    Public Sub New(ByRef sel As cSelect_)
        MyBase.New()
        If Not sel.EOF Then
            Resultado = sel.CampoSiExiste(0, Nothing)
            ' IIf evaluates both branches, so CampoSiExiste runs twice per flag. A DBNull column
            ' becomes -1, and any other value is converted implicitly to Integer.
            Escritura = IIf(sel.CampoSiExiste(1, Nothing) Is DBNull.Value, -1, sel.CampoSiExiste(1, Nothing))
            PonerFoco = IIf(sel.CampoSiExiste(2, Nothing) Is DBNull.Value, -1, sel.CampoSiExiste(2, Nothing))
            Visible = IIf(sel.CampoSiExiste(3, Nothing) Is DBNull.Value, -1, sel.CampoSiExiste(3, Nothing))
            Mensaje = sel.CampoSiExiste(4, String.Empty).ToString
            Obligatorio = IIf(sel.CampoSiExiste(5, Nothing) Is DBNull.Value, -1, sel.CampoSiExiste(5, Nothing))
            NivelDeError = IIf(sel.CampoSiExiste(6, Nothing) Is DBNull.Value, -1, sel.CampoSiExiste(6, Nothing))
            ' A message that arrives without an error level is promoted to level 0. For example,
            ' column 6 DBNull and column 4 "Check date" give NivelDeError 0, not -1.
            If NivelDeError < 0 And Not cUtilCadena.IsNull(Mensaje) Then
                NivelDeError = 0
            End If
            CssClass = sel.CampoSiExiste(7, String.Empty).ToString
        End If
    End Sub


    ''' <summary>
    ''' Copies the script result one field at a time and also takes the label, which the row
    ''' constructor never sets. A Nothing argument leaves every default in place, including
    ''' Resultado = Nothing.
    ''' </summary>
    Public Sub New(ByRef aResultJScript As cCalcResultadoScript_Campo)
        MyBase.New()
        If Not (aResultJScript Is Nothing) Then
            Resultado = aResultJScript.value
            Escritura = aResultJScript.__Escritura
            PonerFoco = aResultJScript.__foco
            Visible = aResultJScript.__Visible
            Mensaje = aResultJScript.alert
            Obligatorio = aResultJScript.__Obligatorio
            NivelDeError = aResultJScript.alertLevel
            CssClass = aResultJScript.cssClass
            Label = aResultJScript.label
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other constructors, this one starts Resultado at the sentinel. An object built
    ''' this way therefore reports ModificarCampo = False until Resultado is assigned.
    ''' </summary>
    Public Sub New()
        Resultado = VALMELOR_NOT_SET
    End Sub

    Public Overrides Function ToString() As String
        Dim _Result As String
        If Resultado Is Nothing Then
            _Result = String.Empty
        Else
            _Result = Resultado.ToString
        End If
        Return _Result
    End Function

    ''' <summary>
    ''' Returns the same text as the base ToString but as an overridable property. It still gives
    ''' the raw value for subclasses whose ToString override returns String.Empty.
    ''' </summary>
    Public Overridable ReadOnly Property ResultadoToString() As String
        Get
            Dim _res As String
            If Resultado Is Nothing Then
                _res = String.Empty
            Else
                _res = Resultado.ToString
            End If
            Return _res
        End Get
    End Property

    Public Overridable ReadOnly Property ModificarCampo() As Boolean
        Get
            If Resultado Is Nothing Then
                Return False
            Else
                Return IIf(Resultado.ToString.Trim.ToLower = VALMELOR_NOT_SET, False, True)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Flags below 0 print as empty brackets. Escritura -1 gives "Edit:[]" and Escritura 1 gives
    ''' "Edit:[1]". The aCom argument is not used here.
    ''' </summary>
    Public Overridable Function Tostring4Degug(ByVal aCom As cComunArea) As String
        Dim sb As New StringBuilder
        sb.AppendLine("Result:[" & Resultado & "]")
        sb.AppendLine("Edit:[" & IIf(Me.Escritura >= 0, Me.Escritura, String.Empty) & "]")
        sb.AppendLine("Focus:[" & IIf(Me.PonerFoco >= 0, Me.PonerFoco, String.Empty) & "]")
        sb.AppendLine("Visible:[" & IIf(Me.Visible >= 0, Me.Visible, String.Empty) & "]")
        sb.AppendLine("Oblig:[" & IIf(Me.Obligatorio >= 0, Me.Obligatorio, String.Empty) & "]")
        sb.AppendLine("Msj:[" & Me.Mensaje & "]")
        sb.AppendLine("ErrLev:[" & IIf(Me.NivelDeError >= 0, Me.NivelDeError, String.Empty) & "]")
        sb.AppendLine("CssClass:[" & Me.CssClass & "]")
        Return sb.ToString
    End Function

End Class


<Serializable()> _
Public Class cCalculoResultado_ParaEtiqueta_Onload
    Inherits cCalculoResultado
    ''' <summary>
    ''' Starts at the sentinel so that a label with no subtitle data reports no subtitle change.
    ''' </summary>
    Public subtitulo As String = VALMELOR_NOT_SET

    ''' <summary>
    ''' Applies the same trimmed, lower-case sentinel test as ModificarCampo, but to subtitulo
    ''' instead of Resultado.
    ''' </summary>
    Public ReadOnly Property ModificarSubtitulo() As String
        Get
            Return IIf(subtitulo.ToString.Trim.ToLower = VALMELOR_NOT_SET, False, True)
        End Get
    End Property

    ''' <summary>
    ''' Para los cálculos JS de la etiqueta. Extraemos
    ''' el subtitulo de la etiqueta asi como su titulo (en Resultado).
    ''' </summary>
    ''' <param name="sel"></param>
    ''' <remarks></remarks>
    Public Sub New(ByRef sel As cSelect_)
        MyBase.New()
        Visible = 0
        If Not sel.EOF Then
            Visible = IIf(sel.CampoSiExiste(0, Nothing) Is DBNull.Value, 1, sel.CampoSiExiste(0, Nothing))
            ' The sentinel is passed as the fallback for the title and subtitle columns, so the
            ' Modificar checks see no change when those columns are absent.
            Resultado = sel.CampoSiExiste(1, VALMELOR_NOT_SET)
            CssClass = sel.CampoSiExiste(2, String.Empty)
            subtitulo = sel.CampoSiExiste(3, VALMELOR_NOT_SET)
        End If
    End Sub

    Public Sub New(ByVal ResultCalcJS As cCalcResultadoScript_EtiquetaOnLoad)
        MyBase.New()
        Visible = 0 'Por Defecto es No VISIBLE
        If Not (ResultCalcJS Is Nothing) Then
            '!!!!El 0 conrresponde a la pos: _visible (JS)!!
            Visible = ResultCalcJS.___visible
            '!!!!El 1 conrresponde a la pos: title (JS)!!
            Resultado = ResultCalcJS.title
            '!!!!El 2 conrresponde a la pos: cssClass (JS)!!
            CssClass = ResultCalcJS.cssClass
            '!!!!El 3 conrresponde a la pos: subtitle (JS)!!
            subtitulo = ResultCalcJS.subtitle
        End If
    End Sub

    ''' <summary>
    ''' This constructor defaults to visible (1), while both data-driven constructors default to
    ''' hidden (0). Callers that build an empty label get a shown label.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Resultado = VALMELOR_NOT_SET
        Visible = 1 'Por Defecto es VISIBLE
    End Sub

    ''' <summary>
    ''' Prints only the visibility, title and css class. The subtitle and the other inherited flags
    ''' are left out of the trace.
    ''' </summary>
    Public Overrides Function Tostring4Degug(ByVal aCom As cComunArea) As String
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("Visible:[" & IIf(Me.Visible >= 0, Me.Visible, String.Empty) & "]")
        sb.AppendLine("Result:[" & Resultado & "]")
        sb.AppendLine("CssClass:[" & Me.CssClass & "]")
        Return sb.ToString
    End Function

End Class
<Serializable()> _
Public Class cCalculoResultado_ParaTabOnload
    Inherits cCalculoResultado
    ''' <summary>
    ''' Uses the same convention as the inherited flags: -1 means no value came from the row or the
    ''' script.
    ''' </summary>
    Public Estatico As Integer = -1

    ''' <summary>
    ''' Reads columns 0 to 5: title, write, focus, visible, static, css class. A DBNull css class
    ''' becomes String.Empty instead of -1.
    ''' </summary>
    Public Sub New(ByRef sel As cSelect_)
        MyBase.New()
        If Not sel.EOF Then
            Resultado = sel.CampoSiExiste(0, Nothing)
            '######Vamos pasando al siguiente campo.
            'cuando el FutureStep necestie+ mas datos
            'añadimos atributos para almacenarlos y 
            'accedemos a ellos mediante el indice del
            'campo que va entre parentesis!!
            Escritura = IIf(sel.CampoSiExiste(1, Nothing) Is DBNull.Value, -1, sel.CampoSiExiste(1, Nothing))
            PonerFoco = IIf(sel.CampoSiExiste(2, Nothing) Is DBNull.Value, -1, sel.CampoSiExiste(2, Nothing))
            Visible = IIf(sel.CampoSiExiste(3, Nothing) Is DBNull.Value, -1, sel.CampoSiExiste(3, Nothing))
            Estatico = IIf(sel.CampoSiExiste(4, Nothing) Is DBNull.Value, -1, sel.CampoSiExiste(4, Nothing))
            CssClass = IIf(sel.CampoSiExiste(5, Nothing) Is DBNull.Value, String.Empty, sel.CampoSiExiste(5, Nothing))
            'Los que siguen, no son necesarios, ya que cabecerasTabs no los trata
            'completita!
            Mensaje = String.Empty
            Obligatorio = -1
        End If
    End Sub
    Public Sub New(ByRef aResultJSCalc As cCalcResultadoScript_Tab)
        MyBase.New()
        If Not (aResultJSCalc Is Nothing) Then
            Resultado = aResultJSCalc.title
            Escritura = aResultJSCalc.__Escritura
            PonerFoco = aResultJSCalc.__foco
            Visible = aResultJSCalc.__Visible
            Estatico = aResultJSCalc.__Estatico
            CssClass = aResultJSCalc.cssClass
            'Los que siguen, no son necesarios, ya que cabecerasTabs no los trata
            'completita!
            Mensaje = String.Empty
            Obligatorio = -1
        End If
    End Sub

    Public Sub New()
        MyBase.New()
        Resultado = VALMELOR_NOT_SET
    End Sub

    ''' <summary>
    ''' Only an explicit 0 hides the tab. For example, Visible -1 (not set) or 2 both count as
    ''' visible.
    ''' </summary>
    Public ReadOnly Property EsUnTabVisible() As Boolean
        Get
            Return Not Me.Visible = 0
        End Get
    End Property

    ''' <summary>
    ''' Only a positive value marks the tab as static, so both -1 (not set) and 0 mean not static.
    ''' </summary>
    Public ReadOnly Property EsUnTabEstatico() As Boolean
        Get
            Return Me.Estatico > 0
        End Get
    End Property

    ''' <summary>
    ''' Leaves out the message, mandatory flag and css class, which the tab constructors reset or
    ''' ignore.
    ''' </summary>
    Public Overrides Function Tostring4Degug(ByVal aCom As cComunArea) As String
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("Result:[" & Resultado & "]")
        sb.AppendLine("Edit:[" & IIf(Me.Escritura >= 0, Me.Escritura, String.Empty) & "]")
        sb.AppendLine("Focus:[" & IIf(Me.PonerFoco >= 0, Me.PonerFoco, String.Empty) & "]")
        sb.AppendLine("Visible:[" & IIf(Me.Visible >= 0, Me.Visible, String.Empty) & "]")
        sb.AppendLine("Static:[" & IIf(Me.Estatico >= 0, Me.Estatico, String.Empty) & "]")
        Return sb.ToString
    End Function
End Class

<Serializable()> _
Public Class cCalculoFormularioResultado
    Inherits cCalculoResultado

    ''' <summary>
    ''' The field initializer ensures that a form result built with the parameterless constructor
    ''' still has an empty, non-null list.
    ''' </summary>
    Public ListaDeResultados As New ArrayList

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Consumes the cursor. Each row from the current position to EOF becomes one
    ''' cCalculoFormularioResultado_Item, so the cursor is left at EOF afterwards. The container's
    ''' own Resultado stays at the sentinel from the base parameterless constructor.
    ''' </summary>
    Public Sub New(ByRef sel As cSelect_)
        MyBase.New()
        If Not sel.EOF Then
            ListaDeResultados = New ArrayList
            While Not sel.EOF
                Dim resultfrmItem As New cCalculoFormularioResultado_Item(sel)
                ListaDeResultados.Add(resultfrmItem)
                sel.MoveNext()
            End While
        End If
    End Sub

    ''' <summary>
    ''' The form result carries no single value of its own. Per-field values live in
    ''' ListaDeResultados.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Joins the traces of every item in list order. Each entry must be a
    ''' cCalculoFormularioResultado_Item, or the For Each cast fails.
    ''' </summary>
    Public Overrides Function Tostring4Degug(ByVal aCom As cComunArea) As String
        If ListaDeResultados Is Nothing Then
            Return String.Empty
        End If
        Dim sb As New StringBuilder
        For Each resultfrmItem As cCalculoFormularioResultado_Item In Me.ListaDeResultados
            sb.AppendLine(resultfrmItem.Tostring4Degug(aCom))
        Next
        Return sb.ToString
    End Function

End Class

<Serializable()> _
Public Class cCalculoValidacionFormularioResultado
    Inherits cCalculoResultado

    ''' <summary>
    ''' Holds cCalculoValidacionFormularioResultado_Item entries. Only items whose field name could
    ''' be extracted are added.
    ''' </summary>
    Public ListaDeResultados As New ArrayList
    Public MensajeValidador As String = String.Empty
    Public Confirm As Boolean = False
    Public AlertLevel As Integer = 0
    ''' <summary>
    ''' Kept so the constructors can translate message text through GetWord. The row-based
    ''' constructor dereferences it, so aCom must not be Nothing there.
    ''' </summary>
    Protected MiCom As cComunArea = Nothing
    ''' <summary>
    ''' Filled only by the row constructor, with the raw column 0 of each row. The script
    ''' constructor leaves it empty.
    ''' </summary>
    Protected pTraza4debug As New StringBuilder

    ''' <summary>
    ''' El Comunarea es imprescindible
    ''' crearlo para poder devolver el texto de los errores!.
    ''' </summary>
    ''' <param name="aCom">El comunarea del usuario invocador</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal aCom As cComunArea)
        Me.MiCom = aCom
    End Sub


    ''' <summary>
    ''' El Comunarea es imprescindible
    ''' crearlo para poder devolver el texto de los errores!.
    ''' </summary>
    ''' <param name="aCom">El comunarea del usuario invocador</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal aCom As cComunArea, ByRef sel As cSelect_)
        'La primera linea
        ' @pgsout![campo1]	nulll	1	@valmelor!p1	Los datos del campo 1 están mal.!@valmelor!p2||
        ' @pgsout![campo2]	nulll	1|0|	@valmelor!p1	Los datos del campo 1 están mal.!@valmelor!p2||	Los datos del campo 2 son 0 o 1!!
        'Nota: @valmelor!p1 y @valmelor!p2 es el texto obtebido a partir de la etiqueta.

        'El tratamiento debe ser:
        '   Viendo los | detectar cada uno de los campos junto con el nivel de error que traiga.
        '   Concatenar los mensajes localizados a la configuración personalidada, esto es, traducir
        '   lo que haya entre @valmelor! y que no contenga | ni [. No olvidad obtener los traducción, 
        '   utilizando el comunarea.

        Me.MiCom = aCom
        ' For each row, column 0 is split on "|". Parts containing "@pgsout!" (in any case) become
        ' field items that carry the row's level from column 1, where -1 is the fallback. Every
        ' other non-empty part is translated and appended to stremp. For example,
        ' "@pgsout![campo1]|msg|" yields item campo1 and stremp = GetWord("msg").
        If Not (sel.EOF) Then
            ListaDeResultados = New ArrayList
            MensajeValidador = String.Empty
            pTraza4debug = New StringBuilder
            While Not sel.EOF
                Dim stremp As String = String.Empty
                Dim strCampos As String = String.Empty
                Dim strNiveles As String = String.Empty
                strCampos = sel.Campo(0).ToString
                pTraza4debug.AppendLine(strCampos)
                ' The number is held in a String and later converted implicitly to the Integer
                ' Nivel parameter of the item constructor.
                strNiveles = sel.CampoNumSiExiste(1, -1)
                '------------------------------------------------
                'Para cada campo de la configuración obtenemos el nivel de error
                '###Tiene que venir ordenado cronologicamente
                Dim aCampos() As String = strCampos.Split("|")
                For varIndice As Integer = 0 To aCampos.Length - 1
                    If (aCampos(varIndice).ToLower.Contains("@pgsout!")) Then
                        'El primer campo donde se produce el error: lindando al @pgsout!,
                        Dim resultfrmItemValidator As _
                        New cCalculoValidacionFormularioResultado_Item(aCampos(varIndice), strNiveles)
                        'No lo incluimos en la lista de campos si está vacío!
                        'Ya que Puede tratarse de un error C o H, no de la configuración.
                        If Not cUtilCadena.IsNull(resultfrmItemValidator.NombreCampo) Then
                            ' Parts whose brackets are missing produce an empty NombreCampo and
                            ' are skipped here, so they never reach the list.
                            ListaDeResultados.Add(resultfrmItemValidator)
                        End If
                    ElseIf (Not cUtilCadena.IsNull(aCampos(varIndice))) Then
                        stremp &= MiCom.GetWord(aCampos(varIndice).Trim, Nothing)
                    End If
                Next
                ' Adds each row's message line only once. When a row has no message parts, stremp
                ' is empty, and String.Contains("") is True, so nothing is appended.
                If Not MensajeValidador.Contains(stremp) Then
                    ' The text built from the row's parts goes through GetWord a second time
                    ' before it is added, with one CRLF after each added line.
                    MensajeValidador &= MiCom.GetWord(stremp, Nothing) & vbCrLf
                End If
                '------------------------------------------------
                sel.MoveNext()
            End While

        End If
    End Sub

    ''' <summary>
    ''' Takes the message, confirm flag and alert level from the script as they are, with no GetWord
    ''' translation. Field entries come from errCampos, and each nbCampo must hold the bracketed
    ''' name for an item to be kept.
    ''' </summary>
    Public Sub New(ByVal aCom As cComunArea, ByRef aResultJScript As cCalcResultadoScript_FormularioValidador)
        MyBase.New()
        Me.MiCom = aCom
        ListaDeResultados = New ArrayList
        MensajeValidador = aResultJScript.err
        Confirm = aResultJScript.confirm
        AlertLevel = aResultJScript.alertLevel
        For Each item As cCalcResultadoScript_FormularioValidador.ErrorInfoXCampo In aResultJScript.errCampos
            Dim strMensaje As String = String.Empty
            Dim strNiveles As String = String.Empty
            Dim strCampos As String = String.Empty
            strCampos = item.nbCampo
            Dim resultfrmItemValidator As New cCalculoValidacionFormularioResultado_Item(strCampos, item.nivel)
            If Not cUtilCadena.IsNull(resultfrmItemValidator.NombreCampo) Then
                ListaDeResultados.Add(resultfrmItemValidator)
            End If
        Next
    End Sub

    Public Overrides Function ToString() As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the raw row text collected by the row constructor. The aCom argument is ignored.
    ''' </summary>
    Public Overrides Function Tostring4Degug(ByVal aCom As cComunArea) As String
        Return pTraza4debug.ToString
    End Function

End Class

<Serializable()> _
Public Class cCalculoFormularioResultado_Item
    Inherits cCalculoResultado

    Public NombreCampo As String = String.Empty

    Public Sub New(ByRef sel As cSelect_)
        MyBase.New()
        If Not sel.EOF Then
            NombreCampo = sel.CampoSiExiste(0, String.Empty).ToString
            NombreCampo = NombreCampo.ToLower.Replace("@pgsout!", "").Replace("[", "").Replace("]", "").Trim
            Resultado = sel.CampoSiExiste(1, Nothing)
            Escritura = IIf(sel.CampoSiExiste(2, Nothing) Is DBNull.Value, -1, sel.CampoSiExiste(2, Nothing))
            PonerFoco = IIf(sel.CampoSiExiste(3, Nothing) Is DBNull.Value, -1, sel.CampoSiExiste(3, Nothing))
            Visible = IIf(sel.CampoSiExiste(4, Nothing) Is DBNull.Value, -1, sel.CampoSiExiste(4, Nothing))
            Mensaje = sel.CampoSiExiste(5, Nothing).ToString
            Obligatorio = IIf(sel.CampoSiExiste(6, Nothing) Is DBNull.Value, -1, sel.CampoSiExiste(6, Nothing))
            NivelDeError = IIf(sel.CampoSiExiste(7, Nothing) Is DBNull.Value, -1, sel.CampoSiExiste(7, Nothing))
            ' Applies the same promotion to level 0 as the base class when a message comes without
            ' a level.
            If NivelDeError < 0 And Not cUtilCadena.IsNull(Mensaje) Then
                NivelDeError = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Puts the field name line in front of the base trace of value and flags.
    ''' </summary>
    Public Overrides Function Tostring4Degug(ByVal aCom As cComunArea) As String
        Dim sb As New StringBuilder
        sb.AppendLine("Field:[" & NombreCampo & "]")
        sb.AppendLine(MyBase.Tostring4Degug(aCom))
        Return sb.ToString
    End Function

End Class

<Serializable()> _
Public Class cCalculoValidacionFormularioResultado_Item
    Inherits cCalculoResultado

    Public NombreCampo As String = String.Empty

    Public Sub New(ByVal StrCampo As String, ByVal Nivel As Integer)
        MyBase.New()
        '@pgsout![campo1]	1	@valmelor!p1	Los datos del campo 1 están mal.!@valmelor!p2||
        StrCampo = StrCampo.Trim
        If (StrCampo.IndexOf("[") >= 0 And StrCampo.IndexOf("]") >= 0) Then
            StrCampo = StrCampo.Substring(StrCampo.IndexOf("["))
            StrCampo = StrCampo.Substring(0, StrCampo.IndexOf("]"))
            NombreCampo = StrCampo.ToLower.Replace("@pgsout!", "").Replace("[", "").Replace("]", "").Trim
            ' Any bracketed field defaults to level 0. A positive Nivel replaces that default, and
            ' zero or negative values are ignored.
            NivelDeError = 0
            If Nivel > 0 Then
                NivelDeError = Nivel
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only levels 0 and 1 mark the field. For example, levels 2, 3 and -1 all return False.
    ''' </summary>
    Public ReadOnly Property MarcarComoError() As Boolean
        Get
            Return Me.NivelDeError = 0 Or Me.NivelDeError = 1
        End Get
    End Property

    Public Overrides Function Tostring4Degug(ByVal aCom As cComunArea) As String
        Dim sb As New StringBuilder
        sb.AppendLine("Field:[" & NombreCampo & "]")
        sb.AppendLine("ErrLev:[" & IIf(Me.NivelDeError >= 0, Me.NivelDeError, String.Empty) & "]")
        Return sb.ToString
    End Function

End Class

<Serializable()> _
Public Class cCalculoFormularioResultadoIframe
    Inherits cCalculoResultado

    ''' <summary>
    ''' The URL is stored in the inherited Resultado, so ModificarCampo and ResultadoToString
    ''' operate on it.
    ''' </summary>
    Public Property URL() As String
        Get
            Return Resultado
        End Get
        Set(ByVal value As String)
            Resultado = value
        End Set
    End Property
    Public Domain As String = String.Empty
    Public User As String = String.Empty
    Public password As String = String.Empty
    ''' <summary>
    ''' No constructor in this class fills this dictionary, so it starts empty.
    ''' </summary>
    Public Parameters As New Dictionary(Of String, String)

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Column 0 is the URL. Column 1 is read only when the cursor's table has more than one column.
    ''' That column holds "|"-separated domain, user and password, and each missing part leaves its
    ''' field empty.
    ''' </summary>
    Public Sub New(ByRef sel As cSelect_)
        MyBase.New()
        If Not sel.EOF Then
            'Resultado fijo
            Resultado = sel.CampoSiExiste(0, String.Empty).ToString.Trim
            If (sel.DataTable.Columns.Count > 1) Then
                Dim arrParts() As String = sel.CampoSiExiste(1, String.Empty).ToString.Trim.Split("|")
                If (arrParts.Length > 0) Then
                    Me.Domain = arrParts(0)
                End If
                If (arrParts.Length > 1) Then
                    Me.User = arrParts(1)
                End If
                If (arrParts.Length > 2) Then
                    Me.password = arrParts(2)
                End If
                ' Everything after the third part is joined back with "|", so a password may
                ' contain the separator. For example, "dom|usr|pa|ss" gives password "pa|ss".
                For i As Integer = 3 To arrParts.Length - 1
                    Me.password &= "|" & arrParts(i)
                Next
            End If
        End If
    End Sub

End Class

<Serializable()> _
Public Class cCalculoFormularioResultadoSubformulario
    Inherits cCalculoResultado

    Public NbFormulario As String = String.Empty
    Public IdValue As String = String.Empty
    Public PadreIDValue As String = String.Empty
    Public SLValue As Boolean = False

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByRef sel As cSelect_)
        MyBase.New()
        ' Reads columns 0 to 3: form name, id, read-only marker and parent id. Every value is
        ' trimmed, and absent columns fall back to String.Empty.
        If Not sel.EOF Then
            'Nombre del formulario
            NbFormulario = sel.CampoSiExiste(0, String.Empty).ToString.Trim
            'Id del formulario:
            IdValue = sel.CampoSiExiste(1, String.Empty).ToString.Trim
            'Si es de lectura
            Dim varSoloLectura As String = sel.CampoSiExiste(2, String.Empty).ToString.ToLower.Trim
            PadreIDValue = sel.CampoSiExiste(3, String.Empty).ToString.Trim
            ' Only the exact marker "sl", after trimming and lower-casing, makes the subform
            ' read-only. Any other text, including empty, means writable.
            Me.SLValue = IIf(varSoloLectura = "sl", True, False)
        End If
    End Sub

    ''' <summary>
    ''' Creamos un cCalculoFormularioResultadoSubformulario a partir
    ''' del cCalcResultadoScript_DefinirSubformulario que tenemos.
    ''' </summary>
    ''' <param name="ResultCalcJS"></param>
    ''' <remarks></remarks>
    Public Sub New(ByRef ResultCalcJS As cCalcResultadoScript_DefinirSubformulario)
        MyBase.New()
        If Not (ResultCalcJS Is Nothing) Then
            'Nombre del formulario
            NbFormulario = ResultCalcJS.nombre
            'Id del formulario:
            IdValue = ResultCalcJS.id
            'Si es de lectura. Debería estar True, pero....
            Me.SLValue = IIf(ResultCalcJS.__soloLectura = 0, False, True)
            PadreIDValue = ResultCalcJS.padreId
        End If
    End Sub

    ''' <summary>
    ''' Shows the read-only state as "sl" or "w" instead of True or False.
    ''' </summary>
    Public Overrides Function Tostring4Degug(ByVal aCom As cComunArea) As String
        Dim sb As New StringBuilder
        sb.AppendLine("Form:[" & NbFormulario & "]")
        sb.AppendLine("IdVal:[" & IdValue & "]")
        sb.AppendLine("PIdVal:[" & PadreIDValue & "]")
        sb.AppendLine("SL:[" & IIf(Me.SLValue, "sl", "w") & "]")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' A subform result has no value of its own. Its data is in the named fields above.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Empty
    End Function

End Class
