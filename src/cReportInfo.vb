Imports _Comunes
Imports _Comunes.cUtilCadena
<Serializable()> _
Public Class cConfigReporting
    Public Dominio As String
    Public Usuario As String
    Public Password As String
    Public URL As String
    Public Overridable ReadOnly Property UsarCredenciales() As Boolean
        Get
            ' True only when both Usuario and Password pass the cUtilCadena.IsNull check; the
            ' Jasper subclass replaces this rule with one based on TipoAuth.
            Return Not (IsNull(Usuario) Or IsNull(Password))
        End Get
    End Property
    Public shared Function GetReportingConfig(acom as cComunArea) as cConfigReporting
        If acom is nothing Then
            Return nothing
        End If
        ' Only the exact text "jasper reports" selects the Jasper loader; any other value, or
        ' none, falls through to the Reporting Services settings.
        If acom.Get_ConfigValue2("CONFIG_REPORTING_TIPO") = "jasper reports" Then
            Return cConfigReporting_JasperReports.GetReportingConfig_JasperReports(acom)
        Else
            Return GetReportingConfig_ReportingServices(acom)
        End If
    End Function
    public shared function GetReportingConfig_ReportingServices(acom as cComunArea) as cConfigReporting
        if acom is nothing then return nothing 
        Dim retorno As New cConfigReporting
        With retorno
            .URL = acom.Get_ConfigValue2("CONSTANTES_GENERICAS_REPORTINGURL")
            ' Without a URL no configuration object is returned at all, so callers such as
            ' cReportInfo must cope with Nothing.
            If IsNull(.URL) Then Return Nothing
            If acom.Habilitado("CONFIG_REPORTING_CREDENCIAL") Then
                ' The credential setting is "domain|user|password"; a pipe inside the password is
                ' stored as [%SUSTITUIRXPIPE%] and restored below, so "D|u|a[%SUSTITUIRXPIPE%]b"
                ' yields the password "a|b".
                Dim cred() As String = acom.Get_ConfigValue2("CONFIG_REPORTING_CREDENCIAL").Split("|")
                ' With fewer than three pieces the object keeps its URL but gets no user or
                ' password, so UsarCredenciales reports False.
                If cred.Length < 3 Then Return retorno
                .Dominio = cred(0)
                .Usuario = cred(1)
                .Password = cred(2).Replace("[%SUSTITUIRXPIPE%]", "|")
            End If
        End With
        Return retorno
    End function
End Class

<Serializable()> _
Public Class cConfigReporting_JasperReports
    Inherits cConfigReporting
    Public TipoAuth As String = string.empty
    Public FormatoToken As String = string.empty
    Public FormatoFecha As String = string.empty 'yyyyMMddHHmmss
    Public Roles As String = string.empty
    ''' <summary>
    ''' Only token mode uses this, and there it is overwritten from configuration with 4 passed as
    ''' the default; in credentials mode the value stays 3.
    ''' </summary>
    Public HorasValidez As Int32 = 3
    Public PreAuth As Boolean = true
    Public TokenName as string = string.empty '"pp"
    public InternalOrganization as string
    Public Overrides ReadOnly Property UsarCredenciales() As Boolean
        Get
            ' Token mode fills Usuario too, yet this still returns False, so token settings never
            ' count as credentials.
            Return TipoAuth = "credentials"
        End Get
    End Property
    public shared function GetReportingConfig_JasperReports(acom as cComunArea) as cConfigReporting_JasperReports
        if acom is nothing then return nothing 
        Dim retorno As New cConfigReporting_JasperReports
        With retorno
            .URL = acom.Get_ConfigValue2("CONFIG_REPORTING_URL")
            If IsNull(.URL) Then Return Nothing
            'TipoAuth - "credentials"
            .TipoAuth = acom.Get_ConfigValue2String("CONFIG_REPORTING_AUTHMODE", "token").ToLower.Trim
            If .TipoAuth = "credentials" Then
                Dim cred() As String = acom.Get_ConfigValue2("CONFIG_REPORTING_CREDENCIAL").Split("|")
                If cred.Length < 3 Then Return retorno
                .Dominio = cred(0)
                .Usuario = cred(1)
                .Password = cred(2).Replace("[%SUSTITUIRXPIPE%]", "|")
                ' An optional fourth piece, as in "D|u|p|Org1", sets InternalOrganization to
                ' "Org1".
                If cred.Length >= 4 Then
                    .InternalOrganization = cred(3)
                End If
            Else
                .FormatoToken = acom.Get_ConfigValue2String("CONFIG_REPORTING_JRTOKEN_FORMAT", "u=[USER]|r=[ROLE]|o=[ORGANIZATION]|exp=[DATE]")
                .FormatoFecha = acom.Get_ConfigValue2String("CONFIG_REPORTING_JRTOKEN_DATEFORMAT", "yyyyMMddHHmmss")
                .HorasValidez = acom.Get_ConfigValue2LongValue("CONFIG_REPORTING_JRTOKEN_HOURS", 4)
                .Usuario = acom.Get_ConfigValue2String("CONFIG_REPORTING_JRTOKEN_USER", "PLANUSER")
                ' In token mode Dominio carries the organization for the token rather than a login
                ' domain.
                .Dominio = acom.Get_ConfigValue2String("CONFIG_REPORTING_JRTOKEN_ORG", string.empty)
                .Roles = acom.Get_ConfigValue2String("CONFIG_REPORTING_JRTOKEN_ROLE", "ROLE_USER")
                .PreAuth = acom.Habilitado("CONFIG_REPORTING_JRTOKEN_PREAUTH")
                .TokenName = acom.Get_ConfigValue2String("CONFIG_REPORTING_JRTOKEN_TOKENNAME", "pp")
            End If
        End With
        Return retorno
    End function
End Class
<Serializable()> _
Public Class cReportInfo
    Inherits cClaseBaseConCCom
    ''' <summary>
    ''' Stays Nothing when the reporting URL is not configured; UsarCredenciales guards for that
    ''' case.
    ''' </summary>
    Public Configuracion As cConfigReporting = Nothing
    Public RutaInforme As String = string.Empty
    Public strParameters As Hashtable = New Hashtable
    Public strAtributos As Hashtable = New Hashtable
    Public Titulo As String = string.Empty
    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
        Configuracion = aCom.GetReportingConfig
    End Sub
    Public Sub New(ByVal aCom As cComunArea, byval Parametro As String, ByVal Encryptado As Boolean)
        ' Chaining to the first constructor loads Configuracion before the parameter string is
        ' parsed.
        Me.New(aCom)
        ' If decryption fails, RecuperarDeParametro returns an empty string, nothing is parsed and
        ' Isnull becomes True.
        If Encryptado Then Parametro = RecuperarDeParametro(Parametro)
        If Not cUtilCadena.IsNull(Parametro) Then
            ' The expected layout is "route|name=value&...|attr=value&...", the same layout
            ' toString writes.
            Dim strValores() As String = Parametro.Split("|")
            If strValores.length > 0 Then
                RutaInforme = strValores(0).trim
                ' A route such as "Ventas\Mensual" becomes "\Ventas\Mensual"; the IsNull check
                ' runs first, so Substring is never called on an empty route.
                If Not cUtilCadena.IsNull(rutaInforme) AndAlso rutaInforme.Substring(0, 1) <> "\" Then rutaInforme = "\" + rutaInforme
            End If
            If strValores.length > 1 Then SetParametros = strValores(1)
            If strValores.length > 2 Then SetAtributos = strValores(2)
        End If
    End Sub
    'Este constructor se usa desde el JScript DEFINIRREPORT()
    Public Sub New(byval ResultCalcJS as cCalcResultadoScript_DefinirUnReport, byval aCom As cComunArea)
        MyBase.New(aCom)
        Me.Configuracion = aCom.GetReportingConfig
        ' The hashtables from the script result are assigned, not copied, so later changes on
        ' either side are shared.
        Me.RutaInforme = ResultCalcJS.ruta
        Me.Titulo = ResultCalcJS.titulo
        Me.strParameters = ResultCalcJS.parametros
        Me.strAtributos = ResultCalcJS.atributos
    End Sub
    ReadOnly Property Identif() As String
        Get
            ' Built from the full serialized text, so reports with equal route, parameters and
            ' attributes get the same identifier; dropping the minus sign turns -12345 into
            ' "12345".
            Return ToString.GetHashCode.ToString.Replace("-", "")
        End Get
    End Property
    WriteOnly Property SetParametros() As String
        Set(ByVal value As String)
            ' An empty value clears all parameters instead of keeping the old ones.
            If cUtilCadena.IsNull(value) Then strParameters = New Hashtable : Exit Property
            Dim Lista() As String = value.Split("&")
            For i As Integer = 0 To Lista.Length - 1
                Dim elem() As String = Lista(i).Split("=")
                ' Pieces without "=" are skipped, and a repeated name overwrites the earlier
                ' value.
                If elem.Length < 2 Then Continue For
                ' Names keep their case here, unlike attribute names, and values are unescaped to
                ' undo the escaping done in toString.
                strParameters(elem(0).Trim) = Uri.UnescapeDataString(elem(1).Trim)
            Next
        End Set
    End Property
    ReadOnly Property ListaParametros2Collection() As Collection
        Get
            Dim coll As New Collection
            For Each clave As String In strParameters.Keys
                Dim item As New ListItem
                item.Nombre = clave
                item.Valor = Convert.ToString(strParameters(clave))
                ' Each item is keyed by its name, so callers can look items up in the Collection
                ' by parameter name.
                coll.Add(item, item.Nombre)
            Next
            Return coll
        End Get
    End Property
    ReadOnly Property ListaAtributos2Collection() As Collection
        Get
            Dim coll As New Collection
            For Each clave As String In strAtributos.Keys
                coll.Add(strAtributos(clave), clave)
            Next
            Return coll
        End Get
    End Property
    WriteOnly Property SetAtributos() As String
        Set(ByVal value As String)
            If cUtilCadena.IsNull(value) Then strAtributos = New Hashtable : Exit Property
            Dim Lista() As String = value.Split("&")
            For i As Integer = 0 To Lista.Length - 1
                Dim elem() As String = Lista(i).Split("=")
                If elem.Length < 2 Then Continue For
                ' Attribute names are lowercased, so "Format=pdf" is stored under "format" and
                ' ExportarAFichero finds it.
                strAtributos(elem(0).Trim.ToLower) = Uri.UnescapeDataString(elem(1).Trim)
            Next
        End Set
    End Property
    ReadOnly Property UsarCredenciales() As Boolean
        Get
            If Configuracion Is Nothing Then Return False Else Return Configuracion.UsarCredenciales
        End Get
    End Property

    Class ListItem
        Public Nombre As String = string.empty
        Public Valor As String = string.empty
    End Class
    Public Overrides Function toString() As String
        ' Values are escaped as URI data, so an "&", "=" or "|" in them reads back through
        ' SetParametros and SetAtributos.
        Dim Retorno As String = RutaInforme & "|"
        If Not strParameters Is Nothing Then
            Dim ini As Boolean = True
            For Each clave As String In strParameters.Keys
                If strParameters(clave) Is Nothing Then
                    ' A Nothing value is written as the text NULL, which SetParametros later reads
                    ' back as that string.
                    Retorno &= IIf(ini, String.Empty, "&") & clave & "=NULL"
                Else
                    Retorno &= IIf(ini, String.Empty, "&") & clave & "=" & Uri.EscapeDataString(strParameters(clave).ToString)
                End If
                ini = False
            Next
        End If
        Retorno &= "|"
        If Not strAtributos Is Nothing Then
            Dim ini As Boolean = True
            For Each clave As String In strAtributos.Keys
                Retorno &= IIf(ini, String.Empty, "&") & clave & "=" & Uri.EscapeDataString(strAtributos(clave).ToString)
                ini = False
            Next
        End If
        Return Retorno
    End Function
    Function ConvertirEnParametro() As String
        Try
            ConvertirEnParametro = ToString()
            ' RecuperarDeParametro uses the same fixed arguments, and the two must stay in step
            ' for a round trip.
            ConvertirEnParametro = cUtilCrypto.FastEncrypt(ConvertirEnParametro, "cReportingInfo", "")
            ' URL encoding makes the encrypted text usable in a query string; RecuperarDeParametro
            ' does no URL decoding itself, so it expects text that is already decoded.
            ConvertirEnParametro = Str2URLEncode(ConvertirEnParametro)
            Return ConvertirEnParametro
        Catch ex As Exception
            ' Errors are reported through TrataError, and an empty string is returned instead of
            ' raising.
            TrataError(ex, "ConvertirEnParametro")
            Return ""
        End Try
    End Function
    Function RecuperarDeParametro(ByVal Cadena As String) As String
        Try
            If cUtilCadena.IsNull(Cadena) Then Return ""
            RecuperarDeParametro = Cadena
            RecuperarDeParametro = cUtilCrypto.FastDecrypt(RecuperarDeParametro, "cReportingInfo", "")
            Return RecuperarDeParametro
        Catch ex As Exception
            TrataError(ex, "RecuperarDeParametro")
            Return ""
        End Try
    End Function
    ReadOnly Property Isnull As Boolean
        Get
            Return cUtilCadena.IsNull(RutaInforme)
        End Get
    End Property
    ReadOnly Property ExportarAFichero() As Boolean
        Get
            ' Any "format" attribute, whatever its value, marks the report for export to a file.
            Return Not strAtributos Is Nothing AndAlso strAtributos.Contains("format")
        End Get
    End Property
End Class
