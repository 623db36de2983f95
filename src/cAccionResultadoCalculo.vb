' Turns the action text that a calculation returns, or an action item that is already split, into
' a kind from eTipoFuncion plus a list of string parameters. Text goes through DeterminarFuncion.
' Whole system markers are matched first. Otherwise the prefixes, a trailing "--" comment and the
' outer brackets are stripped, the name before the first parenthesis is looked up by
' pSrt2TipoFuncion, and the text inside the parentheses is split by StrParametros2Array. Callers
' then read TiPoFuncion and the trimmed parameters through the default Parametro property. For
' ExeMacro, Macro loads the macro named by the first parameter on first read, through the
' inherited BaseDatos.
Option Explicit On

<Serializable()>
Public Class cAccionResultadoCalculo
    Inherits cClaseBaseConBd

    ''' <summary>
    ''' Lower-case function names. pSrt2TipoFuncion compares them against the lowered, trimmed name,
    ''' so "OpenForm" and "OPENFORM" both match openform.
    ''' </summary>
    Public Const OPENURL As String = "openurl"
    Public Const URL As String = "url"
    Public Const EXECURL As String = "execurl"
    Public Const OPENFORM As String = "openform"
    Public Const REFRESHFORM As String = "refreshform"
    Public Const REBUILDFORM As String = "rebuildform"
    Public Const EXECALC As String = "execalc"
    Public Const EXEMACRO As String = "exemacro"
    Public Const OPENAGENDA As String = "openagenda"
    Public Const EXEDLL As String = "exedll"
    Public Const EXESHELL As String = "exeshell"
    Public Const DONOTHING As String = "donothing"
    Public Const OPENROW As String = "openrow"

    ''' <summary>
    ''' Whole-action markers. DeterminarFuncion compares the entire input against these and
    ''' CONST_EXECCALC and CONST_REFRESHXML, ignoring case. On a match it sets the kind with no
    ''' parameters and skips all further parsing.
    ''' </summary>
    Public Const COSNT_UPDATEFORM As String = "[@VALMELOR!Sys.UpdateForm]"
    Public Const COSNT_REBUILDFORM As String = "[@VALMELOR!Sys.RebuildForm]"
    Public Const COSNT_REFRESHFORM As String = "[@VALMELOR!Sys.RefreshForm]"
    Public Const COSNT_FIN As String = "[@VALMELOR!Sys.End]"
    Public Const COSNT_REFRESHVARSTATIC As String = "[@VALMELOR!Sys.RefreshVarStatic]"

    Public Const CONST_EXECCALC As String = "[@VALMELOR!Sys.ExeCalc]"
    Public Const CONST_REFRESHXML As String = "[@VALMELOR!Sys.RefreshXML]"

    Public Const OPENFOLDER As String = "openfolder"
    Public Const OPENATTRIBUTE As String = "openattribute"
    Public Const OPENSEARCH As String = "opensearch"
    Public Const OPENEXCEL As String = "openexcel"
    Public Const OPENPREVIEW As String = "openpreview"
    Public Const INFO As String = "info"
    Public Const CHANGETAB As String = "changetab"
    Public Const OPENFILE As String = "openfile"
    Public Const DOWNLOADFILEFROMURL As String = "downloadfilefromurl"
    Public Const OPENDBFILE As String = "opendbfile"
    Public Const UPLOADFILEFROMURL As String = "uploadfilefromurl"
    Public Const UPLOADFILEFROMURL2 As String = "uploadfilefromurl2"
    Public Const OPENREPORT As String = "openreport"
    Public Const UPLOADFILEFROMREPORT As String = "uploadfilefromreport"
    Public Const OPENREPOSITORIO As String = "openrepositorio"
    Public Const OPENSUBREPOSITORIO As String = "opensubrepositorio"
    Public Const IMPORTEXCEL As String = "importexcel"
    Public Const OPENCAMPOFORMEXCEL As String = "opencampoformexcel"
    Public Const OPENCAMPOFOR2MEXCEL As String = "opencampofor2mexcel"
    Public Const OPENBE4WEB As String = "openbe4web"
    Public Const REFRESHVARSTATIC As String = "refreshvarstatic"
    Public Const SENDMAIL As String = "sendmail"
    Public Const CLOSEFORM As String = "closeform"
    Public Const CLOSEAGENDA As String = "closeagenda"
    Public Const FIN As String = "end"
    Public Const ADVANCEPROCESS As String = "advanceprocess"
    Public Const CREATEPROCESS As String = "createprocess"
    Public Const UPDATEFORM As String = "updateform"
    Public Const EXEBUTTON As String = "exebutton"
    Public Const EXERULE As String = "exerule"
    Public Const INVOXCALL As String = "invoxcall"
    Public Const INVOXSMS As String = "invoxsms"
    Public Const INVOXCONTACT As String = "invoxcontact"
    Public Const REFRESHXML As String = "refreshxml"
    Protected strFunc As String = ""
    ''' <summary>
    ''' Kinds of action. SinFuncion (0) stands for unknown names and for input that failed to parse.
    ''' The numbers are set per member and have gaps, so a member's value is not its position in the
    ''' list.
    ''' </summary>
    Public Enum eTipoFuncion
        SinFuncion = 0
        OpenURL = 1
        OpenForm = 2
        RefreshForm = 3
        ExeMacro = 4
        UpdateForm = 5
        OpenAgenda = 6
        ExeDll = 7
        ExeShell = 8
        ExecCalc = 9
        OpenFolder = 10
        OpenAttribute = 11
        Info = 12
        ChangeTab = 13
        OpenSearch = 14
        RebuildForm = 15
        OpenExcel = 16
        OpenFile = 17
        OpenDbFile = 18
        ExecURL = 19
        UploadFileFromUrl = 20
        OpenRepositorio = 22
        SendMail = 23
        CloseForm = 24
        CloseAgenda = 25
        UploadFileFromUrl2 = 26
        OpenReport = 27
        UploadFileFromReport = 28
        AdvanceProcess = 29
        ImportExcel = 30
        ExeButton = 31
        OpenCampoFormExcel = 32
        OpenBe4Web = 33
        RefreshVarStatic = 34
        OpenSubRepositorio = 35
        DownloadFileFromURL = 40
        RefreshXML = 41
        Url = 42
        OpenPreview = 43
        CreateAgenda = 44
        CreateProcess = 45
        ExeRule = 46
        InvoxCall = 100
        InvoxSMS = 101
        InvoxContact = 102
        Fin = 999
    End Enum
    ''' <summary>
    ''' Result of the last DeterminarFuncion call. pSrt2TipoFuncion also writes it as a side effect.
    ''' </summary>
    Public TiPoFuncion As eTipoFuncion
    ''' <summary>
    ''' Parameters in call order. Nothing for the whole-marker actions, for unknown names on the
    ''' constructor path and after a parse failure.
    ''' </summary>
    Public Parametros() As String = Nothing
    ''' <summary>
    ''' Reads one parameter, trimmed. An empty array or an index outside 0..Length-1 gives
    ''' ValorSiNoExiste, but a Nothing array gives Nothing whatever default was passed. Example:
    ''' with Parametros {" 12 ", "a,b"}, Parametro(0) is "12" and Parametro(2, "x") is "x".
    ''' </summary>
    Default Public ReadOnly Property Parametro(ByVal Index As Integer, Optional ByVal ValorSiNoExiste As String = Nothing) As String
        Get
            If Parametros Is Nothing Then
                Return Nothing
            ElseIf Parametros.Length < 1 Then
                Return ValorSiNoExiste
            ElseIf Index >= Parametros.Length Then
                Return ValorSiNoExiste
            ElseIf Index < 0 Then
                Return ValorSiNoExiste
            Else
                Return Parametros(Index).Trim()
            End If
        End Get
    End Property
    ''' <summary>
    ''' Only works for ExeMacro with at least one parameter; the first parameter is the id passed to
    ''' LoadXId. A loaded macro is cached in pMacro. A failed load leaves pMacro Nothing, so the
    ''' next read tries again.
    ''' </summary>
    Public ReadOnly Property Macro() As cMacroAgenda
        Get
            If TiPoFuncion <> eTipoFuncion.ExeMacro Then Return Nothing
            If Parametros Is Nothing Then Return Nothing
            If Parametros.Length < 1 Then Return Nothing
            If pMacro Is Nothing Then
                pMacro = New cMacroAgenda(BaseDatos)
                If Not pMacro.LoadXId(Parametros(0)) Then
                    pMacro = Nothing
                End If
            End If
            Return pMacro
        End Get
    End Property
    Protected pMacro As cMacroAgenda = Nothing
    ''' <summary>
    ''' Parsing happens only in the constructors, since both DeterminarFuncion overloads are
    ''' protected. A different action text therefore needs a new instance.
    ''' </summary>
    Public Sub New(ByVal aBD As _Comunes.cbasedatos, ByVal Str As String)
        MyBase.New(aBD)
        DeterminarFuncion(Str)
    End Sub
    Public Sub New(ByVal aBD As _Comunes.cbasedatos, ByVal aResAcIt As cCalcResultadoScript_ConFuncionesComoResultado.cCalcResultadoScript_Accion_Item)
        MyBase.New(aBD)
        DeterminarFuncion(aResAcIt)
    End Sub
    ''' <summary>
    ''' Uses the name and parameters already separated in the item. The name goes through the same
    ''' lookup. The parameter array is used as it is, with no splitting and no single-parameter
    ''' rule, and strFunc is not set.
    ''' </summary>
    Protected Sub DeterminarFuncion(ByVal aResAcIt As cCalcResultadoScript_ConFuncionesComoResultado.cCalcResultadoScript_Accion_Item)
        Dim ParametroUnico As Boolean = False
        TiPoFuncion = eTipoFuncion.SinFuncion
        Parametros = Nothing
        TiPoFuncion = pSrt2TipoFuncion(aResAcIt.VALMELORSys, ParametroUnico)
        Parametros = aResAcIt.VALMELORSysParam
    End Sub
    Protected Sub DeterminarFuncion(ByVal Str As String)
        Dim ParametroUnico As Boolean = False
        Try
            ' Markers must equal the whole text, ignoring case only. With surrounding spaces or
            ' extra characters the text goes through the general parse below instead.
            If Str.ToLower = COSNT_UPDATEFORM.ToLower Then
                TiPoFuncion = eTipoFuncion.UpdateForm
                Parametros = Nothing
                strFunc = COSNT_UPDATEFORM
                Exit Sub
            End If

            If Str.ToLower = COSNT_REBUILDFORM.ToLower Then
                TiPoFuncion = eTipoFuncion.RebuildForm
                Parametros = Nothing
                strFunc = COSNT_REBUILDFORM
                Exit Sub
            End If

            If Str.ToLower = COSNT_REFRESHFORM.ToLower Then
                TiPoFuncion = eTipoFuncion.RefreshForm
                Parametros = Nothing
                strFunc = COSNT_REFRESHFORM
                Exit Sub
            End If

            If Str.ToLower = CONST_EXECCALC.ToLower Then
                TiPoFuncion = eTipoFuncion.ExecCalc
                Parametros = Nothing
                strFunc = CONST_EXECCALC
                Exit Sub
            End If

            If Str.ToLower = COSNT_FIN.ToLower Then
                TiPoFuncion = eTipoFuncion.Fin
                Parametros = Nothing
                strFunc = FIN
                Exit Sub
            End If

            If Str.ToLower = COSNT_REFRESHVARSTATIC.ToLower Then
                TiPoFuncion = eTipoFuncion.RefreshVarStatic
                Parametros = Nothing
                strFunc = REFRESHVARSTATIC
                Exit Sub
            End If

            If Str.ToLower = CONST_REFRESHXML.ToLower Then
                TiPoFuncion = eTipoFuncion.RefreshXML
                Parametros = Nothing
                strFunc = REFRESHXML
                Exit Sub
            End If

            ' There is no Exit Sub here, so parsing goes on. The kind set here is replaced by the
            ' lookup further down, and only strFunc keeps the untouched input.
            If Str.Contains("[@VALMELORFunc!") Then
                TiPoFuncion = eTipoFuncion.SinFuncion
                Parametros = Nothing
                strFunc = Str
            End If

            ' Both prefixes are removed ignoring case, so "[@VALMELOR!Sys.OpenForm(12, "a,b")]"
            ' becomes "[OpenForm(12, "a,b")]". That then gives OpenForm with parameters 12 and
            ' a,b.
            Str = Replace(Str, "[@VALMELORFunc!", "[", 1, -1, CompareMethod.Text).Trim
            Str = Replace(Str, "[@VALMELOR!Sys.", "[", 1, -1, CompareMethod.Text).Trim
            ' Runs before the brackets are removed. The cut does not look at quotes, so it applies
            ' wherever the first "--" stands.
            Str = EliminarComentarios(Str)
            ' Keeps what lies between the first "[" and the last "]". Text that lacks either
            ' bracket is left as it is.
            Str = CType(AuxEliminarParentesisExternos(Str, "[", "]"), String)

            Dim StrNombreFunc As String = Str
            ' The test is greater than zero, so a "(" in the first position leaves the whole text
            ' as the name, which then matches no function. Line breaks are removed from the name
            ' only.
            If Str.IndexOf("(") > 0 Then
                StrNombreFunc = Str.Substring(0, Str.IndexOf("(")).Trim.Replace(vbCrLf, "")
            End If
            TiPoFuncion = pSrt2TipoFuncion(StrNombreFunc, ParametroUnico)
            ' Parameters are parsed only for known names. For an unknown name Parametros keeps its
            ' earlier value, which is Nothing on the constructor path.
            If TiPoFuncion <> eTipoFuncion.SinFuncion Then
                ' Takes the text between the first "(" and the last ")", so inner calls stay
                ' whole: "f(a(b), c)" gives "a(b), c", which the split then turns into "a(b)" and
                ' "c".
                Dim StrParametros As String = CType(AuxEliminarParentesisExternos(Str, "(", ")"), String)
                ' importexcel and info take the whole parenthesised text as one parameter, commas
                ' and quotes included.
                If ParametroUnico Then
                    Parametros = New String() {StrParametros}
                Else
                    Parametros = StrParametros2Array(StrParametros)
                End If
            End If
        Catch ex As Exception
            TiPoFuncion = eTipoFuncion.SinFuncion
            Parametros = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Maps a name, lowered and trimmed, to a kind. It writes the TiPoFuncion field as well as
    ''' returning it. It only ever sets ParametroUnico to True (for importexcel and info), so
    ''' callers start it at False. Both opencampoformexcel spellings give OpenCampoFormExcel. Any
    ''' other name, including constants with no Case here such as donothing, gives SinFuncion.
    ''' </summary>
    Protected Function pSrt2TipoFuncion(ByVal StrNombrefunc As String, ByRef ParametroUnico As Boolean) As eTipoFuncion
        Select Case StrNombrefunc.ToLower.Trim
            Case OPENURL
                TiPoFuncion = eTipoFuncion.OpenURL
            Case URL
                TiPoFuncion = eTipoFuncion.Url
            Case EXECURL
                TiPoFuncion = eTipoFuncion.ExecURL
            Case OPENFORM
                TiPoFuncion = eTipoFuncion.OpenForm
            Case REFRESHFORM
                TiPoFuncion = eTipoFuncion.RefreshForm
            Case REBUILDFORM
                TiPoFuncion = eTipoFuncion.RebuildForm
            Case EXECALC
                TiPoFuncion = eTipoFuncion.ExecCalc
            Case EXEMACRO
                TiPoFuncion = eTipoFuncion.ExeMacro
            Case OPENAGENDA
                TiPoFuncion = eTipoFuncion.OpenAgenda
            Case EXEDLL
                TiPoFuncion = eTipoFuncion.ExeDll
            Case EXESHELL
                TiPoFuncion = eTipoFuncion.ExeShell
            Case OPENFOLDER
                TiPoFuncion = eTipoFuncion.OpenFolder
            Case OPENATTRIBUTE
                TiPoFuncion = eTipoFuncion.OpenAttribute
            Case OPENREPOSITORIO
                TiPoFuncion = eTipoFuncion.OpenRepositorio
            Case OPENSUBREPOSITORIO
                TiPoFuncion = eTipoFuncion.OpenSubRepositorio
            Case OPENSEARCH
                TiPoFuncion = eTipoFuncion.OpenSearch
            Case OPENCAMPOFORMEXCEL, OPENCAMPOFOR2MEXCEL
                TiPoFuncion = eTipoFuncion.OpenCampoFormExcel
            Case OPENEXCEL
                TiPoFuncion = eTipoFuncion.OpenExcel
            Case IMPORTEXCEL
                TiPoFuncion = eTipoFuncion.ImportExcel
                ParametroUnico = True
            Case INFO
                TiPoFuncion = eTipoFuncion.Info
                ParametroUnico = True
            Case CHANGETAB
                TiPoFuncion = eTipoFuncion.ChangeTab
            Case OPENFILE
                TiPoFuncion = eTipoFuncion.OpenFile
            Case DOWNLOADFILEFROMURL
                TiPoFuncion = eTipoFuncion.DownloadFileFromURL
            Case OPENDBFILE
                TiPoFuncion = eTipoFuncion.OpenDbFile
            Case UPLOADFILEFROMURL
                TiPoFuncion = eTipoFuncion.UploadFileFromUrl
            Case UPLOADFILEFROMURL2
                TiPoFuncion = eTipoFuncion.UploadFileFromUrl2
            Case OPENREPORT
                TiPoFuncion = eTipoFuncion.OpenReport
            Case OPENBE4WEB
                TiPoFuncion = eTipoFuncion.OpenBe4Web
            Case UPLOADFILEFROMREPORT
                TiPoFuncion = eTipoFuncion.UploadFileFromReport
            Case ADVANCEPROCESS
                TiPoFuncion = eTipoFuncion.AdvanceProcess
            Case CREATEPROCESS
                TiPoFuncion = eTipoFuncion.CreateProcess
            Case UPDATEFORM
                TiPoFuncion = eTipoFuncion.UpdateForm
            Case CLOSEFORM
                TiPoFuncion = eTipoFuncion.CloseForm
            Case SENDMAIL
                TiPoFuncion = eTipoFuncion.SendMail
            Case EXEBUTTON
                TiPoFuncion = eTipoFuncion.ExeButton
            Case EXERULE
                TiPoFuncion = eTipoFuncion.ExeRule
            Case FIN
                TiPoFuncion = eTipoFuncion.Fin
            Case REFRESHVARSTATIC
                TiPoFuncion = eTipoFuncion.RefreshVarStatic
            Case REFRESHXML
                TiPoFuncion = eTipoFuncion.RefreshXML
            Case OPENPREVIEW
                TiPoFuncion = eTipoFuncion.OpenPreview
            Case INVOXCALL
                TiPoFuncion = eTipoFuncion.InvoxCall
            Case INVOXSMS
                TiPoFuncion = eTipoFuncion.InvoxSMS
            Case INVOXCONTACT
                TiPoFuncion = eTipoFuncion.InvoxContact
            Case Else
                TiPoFuncion = eTipoFuncion.SinFuncion
        End Select
        Return TiPoFuncion
    End Function
    ''' <summary>
    ''' Splits on commas, except those inside double quotes. A doubled quote is first swapped for a
    ''' placeholder. Each quoted run then has its commas masked and its enclosing quotes removed,
    ''' and after the split the placeholders are restored.
    ''' </summary>
    Protected Function StrParametros2Array(ByVal StrParametros As String) As String()
        Dim RES As String() = Nothing
        Dim Aux As String = StrParametros.Replace("""""", "[%CoMiLlaDoBle%]")
        Dim ini As Integer = Aux.IndexOf("""", 0)
        Dim Fin As Integer = 0
        ' A quote in the last position is never taken as an opening quote. An opening quote with
        ' no partner ends the loop, because IndexOf gives -1, and that quote stays in the text.
        While ini >= 0 And ini < Aux.Length - 1
            Fin = Aux.IndexOf("""", ini + 1)
            If Fin > 0 Then
                Dim Str As String = Aux.Substring(ini + 1, Fin - ini - 1)
                Str = Str.Replace(",", "[%ComADeSeparaciOnEnLiteral%]")
                Aux = Aux.Substring(0, ini) & Str & Aux.Substring(Fin + 1, Aux.Length - Fin - 1)
                ' The search resumes at ini because the two quote characters were just removed, so
                ' the next unread text now starts there.
                ini = Aux.IndexOf("""", ini)
            Else
                ini = Fin
            End If
        End While
        RES = Aux.Split(",".ToCharArray)

        For i As Integer = 0 To RES.Length - 1
            ' A parameter that was only "" becomes an empty string rather than a lone quote
            ' character.
            If RES(i).Trim = "[%CoMiLlaDoBle%]" Then RES(i) = String.Empty
            RES(i) = RES(i).Replace("[%ComADeSeparaciOnEnLiteral%]", ",").Replace("[%CoMiLlaDoBle%]", """")
            RES(i) = RES(i).Trim
        Next
        Return RES

    End Function

    ''' <summary>
    ''' Returns the text between the first opening marker and the last closing marker, so
    ''' "[OpenForm(12)]" with "[" and "]" gives "OpenForm(12)". If either marker is missing, or the
    ''' closing one comes first, the input comes back unchanged. Any exception, such as one from a
    ''' Nothing input, also returns the input. The return type is undeclared, so callers convert it
    ''' with CType.
    ''' </summary>
    Public Shared Function AuxEliminarParentesisExternos(ByVal Cadena As String, ByVal Apertura As String, ByVal Cierre As String)
        Try
            Dim Res As String = Cadena
            Dim i0 As Object = Cadena.IndexOf(Apertura)
            Dim fin As Object = Cadena.LastIndexOf(Cierre)
            If i0 >= 0 And fin > 0 And i0 < fin Then
                Res = Cadena.Substring(i0 + Apertura.Length, fin - (i0 + Apertura.Length))
            End If
            Return Res
        Catch ex As Exception
            Return Cadena
        End Try
    End Function
    ''' <summary>
    ''' Cuts at the first comment marker, "--" by default, without regard to quotes. "OpenForm(1) --
    ''' note" gives "OpenForm(1) " with the trailing space kept, and text without the marker is
    ''' returned unchanged.
    ''' </summary>
    Public Shared Function EliminarComentarios(ByVal Cadena As String, Optional ByVal MarcaComentario As String = "--") As String
        If Not Cadena.Contains(MarcaComentario) Then
            Return Cadena
        Else
            Return Cadena.Substring(0, Cadena.IndexOf(MarcaComentario))
        End If
    End Function
End Class
