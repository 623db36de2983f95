Imports _Comunes

''' <summary>
''' Code-editor field built on the text field. Depending on the load flags, it produces snippet text
''' for SQL or JavaScript from field names, and a list of form names. It also reads the edited
''' content to decide whether the editor works in SQL, JS or CSS mode.
''' </summary>
<System.Serializable()> Public Class cCatalogProcesoCampo_EditorCodigo
    Inherits cCatalogProcesoCampo_Texto

    ''' <summary>
    ''' pModoEditor compares this marker against the trimmed, lower-cased content, so the marker
    ''' must stay lower case for the match to work.
    ''' </summary>
    Public Const TYPECSS As String = "/*[type=css]*/"

#Region " campos relacionados con el entorno - DEBEN ESTAR SERIALIADOS"
    ''' <summary>
    ''' These flags choose which snippet groups are produced. SetScope can only switch them on, so
    ''' CargarForms and CargarUser, which default to True, can never be turned off through
    ''' load_snippet.
    ''' </summary>
    Public CargarCampos As Boolean = False
    Public CargarForms As Boolean = True
    Public CargarUser As Boolean = True
    Public CargarCte As Boolean = False
    Public CargarFunc As Boolean = False

    Protected ModoEditor As Boolean = False
#End Region

    Public Sub New(ByVal aCom As cComunArea, ByVal marcarerrores As Boolean)
        MyBase.New(aCom, marcarerrores)
    End Sub
    Public Overrides ReadOnly Property UsarHeight() As Boolean
        Get
            Return True
        End Get
    End Property

#Region " Lista de propiedades desplegables"

#Region " GESTION SNIPPETS "
#Region " Snippets Campo_CampoValue"
    '[snippet PLAN.CAMPO._Titulo|PLAN.] [$F.getValue('_PlanCampo')]
    'snippet VALMELOR.CAMPO._Titulo [@VALMELOR![_PlanCampo]]
    Protected Shared SnippetsForms As String = String.Empty
    ''' <summary>
    ''' Per-instance caches for the field snippets. One of the GetSnippetCampos routines rewrites
    ''' both together, and the kind that was not requested is left empty, so a later request for
    ''' that kind rebuilds it.
    ''' </summary>
    Protected SnippetsCampoSQL As String = String.Empty
    Protected SnippetsCampoJS As String = String.Empty
    ''' <summary>
    ''' Returns empty when field snippets are disabled or the mode is CSS. Otherwise it rebuilds the
    ''' cache for the requested mode only if that cache is empty, then returns it. With no form name
    ''' it takes the fields of this field's own form; with a name it lists that form's fields from
    ''' the database.
    ''' </summary>
    Default Public ReadOnly Property pSnippetsCampo(ByVal nbform As String, ByVal modo As eTipoCodigo) As String
        Get
            If Not Me.CargarCampos Or modo = eTipoCodigo.CSS Then Return String.Empty

            ' Each flag is True only when its own mode was requested and its cache is empty, so at
            ' most one of them is True on any call.
            Dim NoHayCodigoSQL As Boolean = cUtilCadena.IsNull(SnippetsCampoSQL) And modo = eTipoCodigo.SQL
            Dim NoHayCodigojs As Boolean = cUtilCadena.IsNull(SnippetsCampoJS) And modo = eTipoCodigo.JS


            If CargarCampos Then
                If cUtilCadena.IsNull(nbform) Then
                    GetSnippetCamposMiForm(NoHayCodigoSQL, NoHayCodigojs)
                Else
                    GetSnippetCamposBBDD(NoHayCodigoSQL, NoHayCodigojs, nbform)
                End If

                If modo = eTipoCodigo.JS Then
                    Return SnippetsCampoJS
                ElseIf modo = eTipoCodigo.SQL Then
                    Return SnippetsCampoSQL
                End If


            End If
            Return String.Empty
        End Get
    End Property
    ''' <summary>
    ''' Reads the CAMPO and TITULO columns of each row returned for nbform and builds one snippet
    ''' per field. The ElseIf means only the SQL text is built if both flags were True. If no result
    ''' set comes back, both caches are left unchanged.
    ''' </summary>
    Private Sub GetSnippetCamposBBDD(ByVal getSQL As Boolean, ByVal getJS As Boolean, ByVal nbform As String)
        If Not getSQL And Not getJS Then Exit Sub
        Dim h As cSelect_ = cSQLDesigner.GetListaCampos(MiCom, nbform)
        If h Is Nothing Then Exit Sub
        Dim SnipCampo As String = String.Empty
        Dim SnipCampoJS As String = String.Empty
        Dim Coderesult As String = String.Empty
        Dim CoderesultJS As String = String.Empty

        Dim planCampo As String = String.Empty
        Dim PlanCampotitulo As String = String.Empty

        Do While Not h.EOF
            planCampo = h.CampoSiExiste("CAMPO", Nothing)
            PlanCampotitulo = h.CampoSiExiste("TITULO", String.Empty)
            ' An empty title becomes NOLABEL so the snippet name never ends in "PLAN.CAMPO.".
            If cUtilCadena.IsNull(PlanCampotitulo) Then PlanCampotitulo = "NOLABEL"
            If getSQL Then
                ' Example with CAMPO "IMPORTE" and TITULO "Total": "# CAMPO IMPORTE", then
                ' "snippet PLAN.CAMPO.Total [IMPORTE]", then a tab-indented body
                ' "[@VALMELOR![IMPORTE]]", each line ending in CR LF.
                SnipCampo = "# CAMPO [%PLANCAMPO%] " & vbCrLf & "snippet PLAN.CAMPO.[%PLANTITULO%] [[%PLANCAMPO%]]" & vbCrLf & vbTab & "[@VALMELOR![%PLANCAMPO%]]" & vbCrLf
                SnipCampo = SnipCampo.Replace("[%PLANCAMPO%]", planCampo)
                SnipCampo = SnipCampo.Replace("[%PLANTITULO%]", PlanCampotitulo)
                Coderesult &= SnipCampo
            ElseIf getJS Then
                ' The JS body for the same field is "\$F.getValue('IMPORTE')". The backslash keeps
                ' the dollar sign literal inside the snippet body.
                SnipCampoJS = "# CAMPO [%PLANCAMPO%] " & vbCrLf & "snippet PLAN.CAMPO.[%PLANTITULO%] [[%PLANCAMPO%]]" & vbCrLf & vbTab & "\$F.getValue('[%PLANCAMPO%]')" & vbCrLf
                SnipCampoJS = SnipCampoJS.Replace("[%PLANCAMPO%]", planCampo)
                SnipCampoJS = SnipCampoJS.Replace("[%PLANTITULO%]", PlanCampotitulo)
                CoderesultJS &= SnipCampoJS
            End If
            h.MoveNext()
        Loop
        ' The reader is closed before the caches are replaced, and the results are written only
        ' after the whole loop has finished.
        Call h.Close()
        SnippetsCampoSQL = Coderesult
        SnippetsCampoJS = CoderesultJS
    End Sub
    ''' <summary>
    ''' Builds the same snippet text as GetSnippetCamposBBDD, but from the Nombre and Titulo of each
    ''' field in this field's own form. When there is no form, the caches keep their previous
    ''' contents.
    ''' </summary>
    Private Sub GetSnippetCamposMiForm(ByVal getSQL As Boolean, ByVal getJS As Boolean)
        If Not getSQL And Not getJS Then Exit Sub
        Dim SnipCampo As String = String.Empty

        Dim SnipCampoJS As String = String.Empty
        Dim Coderesult As String = String.Empty
        Dim CoderesultJS As String = String.Empty

        Dim planCampo As String = String.Empty
        Dim planCampoTitulo As String = String.Empty
        If Not Me.MiFormulario Is Nothing Then
            For Each c As cCatalogProcesoCampo In Me.MiFormulario.CamposFormulario
                planCampo = c.Nombre
                planCampoTitulo = c.Titulo
                If cUtilCadena.IsNull(planCampoTitulo) Then planCampoTitulo = "NOLABEL"

                If getSQL Then

                    SnipCampo = "# CAMPO [%PLANCAMPO%] " & vbCrLf & "snippet PLAN.CAMPO.[%PLANTITULO%] [[%PLANCAMPO%]]" & vbCrLf & vbTab & "[@VALMELOR![%PLANCAMPO%]]" & vbCrLf
                    SnipCampo = SnipCampo.Replace("[%PLANCAMPO%]", planCampo)
                    SnipCampo = SnipCampo.Replace("[%PLANTITULO%]", planCampoTitulo)
                    Coderesult &= SnipCampo

                ElseIf getJS Then

                    SnipCampoJS = "# CAMPO [%PLANCAMPO%] " & vbCrLf & "snippet PLAN.CAMPO.[%PLANTITULO%] [[%PLANCAMPO%]]" & vbCrLf & vbTab & "\$F.getValue('[%PLANCAMPO%]')" & vbCrLf
                    SnipCampoJS = SnipCampoJS.Replace("[%PLANCAMPO%]", planCampo)
                    SnipCampoJS = SnipCampoJS.Replace("[%PLANTITULO%]", planCampoTitulo)
                    CoderesultJS &= SnipCampoJS

                End If
            Next


            SnippetsCampoSQL = Coderesult
            SnippetsCampoJS = CoderesultJS

        End If
    End Sub
#End Region
#Region " Snippets FORMULARIOS"
    ''' <summary>
    ''' SnippetsForms is Shared, so the list is built once on the first request after it is found
    ''' empty and then reused by every instance. It is rebuilt only while it stays empty.
    ''' </summary>
    Public ReadOnly Property pListaForms() As String
        Get
            If Not Me.CargarForms Then
                Return String.Empty
            End If
            If cUtilCadena.IsNull(SnippetsForms) Then
                'Aqui cargamos los Snippets de los formularios contenidos en la empresa
                Me.GetSnippetForms()
            End If
            Return SnippetsForms
        End Get

    End Property

    ''' <summary>
    ''' Builds one snippet per form name. For example, "CLIENTES" gives "snippet PLAN.FORM.CLIENTES"
    ''' with the body 'CLIENTES' in single quotes. If the query returns nothing, the cache stays
    ''' empty and the next request tries again.
    ''' </summary>
    Private Sub GetSnippetForms()
        Dim h As cSelect_ = cSQLDesigner.GetFormLists(MiCom)
        If h Is Nothing Then Exit Sub

        Dim SnipForms As String = String.Empty
        Dim CodeResult As String = String.Empty
        Dim x As String = String.Empty
        Do While Not h.EOF
            x = h.CampoSiExiste("CATALOGFORMULARIODESIGNER", Nothing)
            SnipForms = "# FORM [%PLANFORM%] " & vbCrLf & "snippet PLAN.FORM.[%PLANFORM%]" & vbCrLf & vbTab & "'[%PLANFORM%]'" & vbCrLf
            SnipForms = SnipForms.Replace("[%PLANFORM%]", x)
            CodeResult &= SnipForms
            h.MoveNext()
        Loop
        Call h.Close()
        SnippetsForms = CodeResult
    End Sub
#End Region

#Region " Snippets usuarios"
    Public Enum eTipoCodigo
        SQL = 1
        JS = 2
        CSS = 3
    End Enum
    Public ReadOnly Property pModoEditor() As eTipoCodigo
        Get
            If Me.MiDatoProceso.ToString.Trim.ToLower.StartsWith("/*[type=jscript]*/") Then
                Return eTipoCodigo.JS
            ElseIf Me.MiDatoProceso.ToString.Trim.ToLower.StartsWith(TYPECSS) Then
                Return eTipoCodigo.CSS
            Else
                Return eTipoCodigo.SQL
            End If
        End Get
    End Property
#End Region

#End Region

    ''' <summary>
    ''' Splits the load_snippet property on "|". For example, "campo|funcion" sets CargarCampos and
    ''' CargarFunc. Items are compared lower-cased but not trimmed, so " campo" matches nothing.
    ''' Unknown items are ignored.
    ''' </summary>
    Public Sub SetScope()
        Dim items() As String = Me.PropiedadesAvanzadas.ItemValueSTR("load_snippet", String.Empty).Split("|"c)
        For Each item As String In items
            Select Case item.ToLower
                Case "campo"
                    Me.CargarCampos = True
                Case "constante"
                    Me.CargarCte = True
                Case "form"
                    Me.CargarForms = True
                Case "funcion"
                    Me.CargarFunc = True
                Case "usuario"
                    Me.CargarUser = True
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Takes the base list of possible properties and drops "computed" from it.
    ''' </summary>
    Public Overrides ReadOnly Property Todas_las_propiedades_posibles() As cListaDePropiedades
        Get
            Dim l As cListaDePropiedades = MyBase.Todas_las_propiedades_posibles
            l.Remove("computed")
            Return l
        End Get
    End Property

#End Region
End Class
