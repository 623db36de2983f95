Imports _Comunes

<System.Serializable()> _
Public Class cCredencialControl
	''' <summary>
	''' Enables the ntk shortcut in ComprobarCredencial. It is set from the second field of the
	''' configuration string.
	''' </summary>
	Protected PermitirNTK As Boolean = False
	Protected SessionId As String = String.Empty
    Protected Contrato As String = String.Empty
    ''' <summary>
    ''' The validity window in hours, used by BorrarCredencialesCaducadas.
    ''' </summary>
    Protected HorasValidez As Integer = "15"
	''' <summary>
	''' Holds hash codes of reduced URLs, not the URLs themselves. ComprobarCredencial accepts any
	''' URL whose reduced form hashes to one of them.
	''' </summary>
	Protected URLsHabituales As New List(Of Integer)
	''' <summary>
	''' A whitelist applied after lowercasing. Any other character, such as a space, %, + or -, is
	''' dropped from the reduced URL.
	''' </summary>
	Protected Const CARACTERES_VALIDOS As String = "abcdefghijklmnopqrstuvwxyz1234567890?=&_./;,'<>""()[]{}#@:"
	''' <summary>
	''' Encrypted credentials are cut to this length both when stored and when checked, so both
	''' sides truncate identically.
	''' </summary>
	Protected Const TAMANIO_MAXIMO As Integer = 890

	''' <summary>
	''' The key passed to FastEncrypt on both creation and checking, so SessionId and Contrato must
	''' be the same in both calls for a stored credential to be found.
	''' </summary>
	Protected ReadOnly Property clave() As String
		Get
			Return SessionId & "&" & Contrato
		End Get
	End Property

    ''' <summary>
    ''' The configuration string has the form "hours|ntk". For example, "24|NTK" gives 24 hours with
    ''' ntk enabled, while "24" alone leaves ntk off. Split always yields at least one element, so
    ''' valores(0) exists.
    ''' </summary>
    Public Sub New(ByVal aSessionId As String, ByVal aContrato As String, ByVal ConfiguracionValues As String)
        Dim valores() As String = ConfiguracionValues.Split("|")
        Me.HorasValidez = cUtilCadena.Str2Int(valores(0), "15")
        If valores.Length > 1 Then
            Me.PermitirNTK = valores(1).ToLower.Trim = "ntk"
        End If
        Me.SessionId = aSessionId
        Me.Contrato = aContrato
    End Sub

    Public Enum eTipoCredencial
        Web = 0
        Sql = 1
    End Enum
    Public Function AniadirURLHabitual(ByVal aURL As String) As Boolean
        ' Stores the hash of the reduced form, so URLs that differ only in host, path prefix,
        ' spacing, case or a traducir parameter count as the same.
        Dim aux As Integer = pExtraerDatosParaCredencial(aURL).GetHashCode
        If Not Me.URLsHabituales.Contains(aux) Then Me.URLsHabituales.Add(aux)
    End Function
    ''' <summary>
    ''' Stores an encrypted credential for the URL so that a later ComprobarCredencial with the same
    ''' session, contract and reduced URL succeeds.
    ''' </summary>
    Public Function CrearCredencial(ByVal aCom As cComunArea, ByVal aURL As String, Optional ByRef aMensaje As String = "") As Boolean
        Try
            aURL = pExtraerDatosParaCredencial(aURL)
            ' URLs for pages outside the protected list reduce to empty and need no credential, so
            ' success is reported without touching the database.
            If cUtilCadena.IsNull(aURL) Then Return True
            Dim mQsReturn As New cQuerySet

            Dim acredencial As String = cUtilCrypto.FastEncrypt(aURL, Me.clave, aMensaje)
            If acredencial.Length > TAMANIO_MAXIMO Then acredencial = acredencial.Substring(0, TAMANIO_MAXIMO)

            ' The delete of any identical credential for this contract is queued before the insert
            ' in the same query set. Repeated calls therefore leave one row per credential and
            ' contract instead of duplicates.
            Dim qg As cQueryGen = aCom.BaseDatos.NewQueryGenerator
            qg.TipoOperacion = cQueryGen.eTipoOperacion.Delete
            qg.Table = "SYS_CREDENCIAL"
            qg.Parameters.Add(New cQueryGen.cParam("PCR", acredencial, cQueryGen.eTipoDato.Str))
            qg.WhereCondition.Booleancond = cQueryGen.eBooleanCond.And
            qg.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CREDENCIAL", cQueryGen.eTipoCond.IGUAL, New cQueryGen.cExpParameter(qg.BuscaParam("PCR"))))
            qg.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CONTRATO=" & Me.Contrato))
            qg.DbgInfo = "cCredencialcontrol|CrearCredencial"
            qg.DbgTipo = CDebugItem.eTipoCodigo.I
            mQsReturn.Add(qg)

            qg = aCom.BaseDatos.NewQueryGenerator
            qg.TipoOperacion = cQueryGen.eTipoOperacion.Insert
            qg.Table = "SYS_CREDENCIAL"
            qg.Values.Add(New cQueryGen.cParam2Insert("PCR", acredencial, cQueryGen.eTipoDato.Str, "CREDENCIAL"))
            qg.Values.Add(New cQueryGen.cParam2Insert("PTP", CInt(eTipoCredencial.Web), cQueryGen.eTipoDato.Int32, "TIPO"))
            ' CInt requires Contrato to be numeric. Otherwise the exception reaches the handler
            ' and False is returned.
            qg.Values.Add(New cQueryGen.cParam2Insert("PCT", CInt(Contrato), cQueryGen.eTipoDato.Int32, "CONTRATO"))
            ' FECHA takes the database GETDATE at insertion, and BorrarCredencialesCaducadas
            ' measures expiry from this value.
            qg.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("GETDATE"), "FECHA"))
            ' The plain reduced URL is stored alongside the encrypted credential.
            qg.Values.Add(New cQueryGen.cParam2Insert("PURL", aURL, cQueryGen.eTipoDato.Str, "URL"))
            qg.DbgInfo = "cCredencialcontrol|CrearCredencial"
            qg.DbgTipo = CDebugItem.eTipoCodigo.I
            mQsReturn.Add(qg)
            mQsReturn.Build_And_Execute(aCom.BaseDatos)
            Return True
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aCom, "cCredencialcontrol.CrearCredencial", False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Canonicalises the URL before it is encrypted or hashed: lowercase, trim, collapse runs of
    ''' spaces, drop spaces around =, &amp; and ?, and turn backslashes into slashes. For example, "
    ''' WfProceso.aspx ? id = 5 " becomes "wfproceso.aspx?id=5".
    ''' </summary>
    Private Shared Function pNormalizaUnPocoLaURL(ByVal aURL As String) As String
        aURL = aURL.ToLower.Trim.Replace("   ", " ").Replace("  ", " ")
        aURL = aURL.Replace("= ", "=")
        aURL = aURL.Replace(" =", "=")
        aURL = aURL.Replace("& ", "&")
        aURL = aURL.Replace(" &", "&")
        aURL = aURL.Replace(" ?", "?")
        aURL = aURL.Replace("? ", "?")
        aURL = aURL.Replace("\", "/")
        Return aURL
    End Function

    ''' <summary>
    ''' Returns empty when the URL names none of the listed pages. Otherwise it returns the text
    ''' from the matched page name onward, without the traducir parameter and without
    ''' non-whitelisted characters.
    ''' </summary>
    Private Shared Function pExtraerDatosParaCredencial(ByVal aUrl As String) As String
        If cUtilCadena.IsNull(aUrl) Then Return String.Empty
        Dim strRet As String
        Dim pos As Integer
        aUrl = pNormalizaUnPocoLaURL(aUrl)
        ' Page names are tried in this order, and the first one found fixes pos; later names are
        ' checked only when the earlier ones are absent.
        pos = aUrl.ToLower.IndexOf("wfproceso.aspx")
        If pos < 0 Then pos = aUrl.ToLower.IndexOf("wfprocesoprint.aspx")
        If pos < 0 Then pos = aUrl.ToLower.IndexOf("wfformulario.aspx")
        If pos < 0 Then pos = aUrl.ToLower.IndexOf("wfrepositorioform.aspx")
        If pos < 0 Then pos = aUrl.ToLower.IndexOf("wfinicioform.aspx")
        If pos < 0 Then pos = aUrl.ToLower.IndexOf("wfcalendario.aspx")
        If pos < 0 Then pos = aUrl.ToLower.IndexOf("wforganigramaform.aspx")
        If pos < 0 Then Return String.Empty

        ' Removes the traducir parameter so a page with or without it yields the same credential.
        ' The three branches cover the first of several parameters, the only parameter and a later
        ' one: "?traducir=1&id=5" becomes "?id=5", "?traducir=1" disappears, and
        ' "?id=5&traducir=1" becomes "?id=5".
        If aUrl.Contains("traducir") Then
            Dim params() As String = aUrl.Split("?")
            If params.Length > 1 Then
                Dim blo() As String = params(1).Split("&")
                For indice As Integer = 0 To blo.Length - 1
                    Dim val() As String = blo(indice).Split("=")
                    If val.Length > 0 AndAlso val(0) = "traducir" Then
                        If indice = 0 And blo.Length > 1 Then
                            aUrl = aUrl.Replace(val(0) & "=" & val(1) & "&", String.Empty)
                        ElseIf indice = 0 And blo.Length = 1 Then
                            aUrl = aUrl.Replace("?" & val(0) & "=" & val(1), String.Empty)
                        Else
                            aUrl = aUrl.Replace("&" & val(0) & "=" & val(1), String.Empty)
                        End If
                    End If
                Next
            End If
        End If

        aUrl = aUrl.Substring(pos, aUrl.Length - pos) 'reducimos  la url
        strRet = String.Empty
        Dim cad() As Char = aUrl.ToCharArray
        For i As Integer = 0 To aUrl.Length - 1
            If CARACTERES_VALIDOS.Contains(cad(i)) Then strRet &= cad(i)
        Next
        Return strRet
    End Function
    ''' <summary>
    ''' Deletes rows whose FECHA is earlier than GETDATE shifted back by HorasValidez hours. With
    ''' 15, anything stored more than 15 hours ago is removed.
    ''' </summary>
    Private Sub BorrarCredencialesCaducadas(ByVal aCom As cComunArea)
        Dim qg As cQueryGen = aCom.BaseDatos.NewQueryGenerator
        qg.TipoOperacion = cQueryGen.eTipoOperacion.Delete
        qg.Table = "SYS_CREDENCIAL"
        Dim func As New cQueryGen.cExpFuncion("ADD_HOUR")
        func.ParametrosDeFuncion.Add(New cQueryGen.cExp(0 - HorasValidez))
        func.ParametrosDeFuncion.Add(New cQueryGen.cExpFuncion("GETDATE"))
        qg.WhereCondition.Condiciones.Add(New cQueryGen.cCond("FECHA", cQueryGen.eTipoCond.MENOR, func))
        qg.DbgTipo = CDebugItem.eTipoCodigo.I
        qg.DbgInfo = "cCredencialControl|BorrarCredencialesCaducadas"
        qg.Build_And_Execute_Delete()
    End Sub
    ''' <summary>
    ''' Checks in this order: the ntk shortcut, remembered URLs, unprotected URLs, a stored Web
    ''' credential, then a stored Sql credential. The first success returns True.
    ''' </summary>
    Public Function ComprobarCredencial(ByVal aCom As cComunArea, ByVal aURL As String, Optional ByRef aMensaje As String = "") As Boolean
        Dim acredencial As String
        Dim qsSelect As cSelect_

        Try
            If Me.PermitirNTK Then
                Dim uriIn As Uri = Nothing
                ' The shortcut needs ntk enabled in the configuration, an absolute URL whose ntk
                ' query value equals "1", and a path containing one of these page names. It then
                ' returns without any database access.
                If Uri.TryCreate(aURL, UriKind.Absolute, uriIn) AndAlso cUtilCadena.IsNotNull(System.Web.HttpUtility.ParseQueryString(uriIn.Query)("ntk")) = "1" Then
                    Dim path As String = uriIn.LocalPath.ToLower.Trim
                    If path.Contains("wfproceso.aspx") Or path.Contains("wfprocesoprint.aspx") Or path.Contains("wfrepositorio.aspx") Or path.Contains("wfinicioform.asp") Then
                        Return True
                    End If
                End If
            End If

            aURL = pExtraerDatosParaCredencial(aURL)
            ' The hash lookup runs on the reduced URL before the empty check.
            If Me.URLsHabituales.Contains(aURL.GetHashCode) Then Return True
            If cUtilCadena.IsNull(aURL) Then Return True
            acredencial = cUtilCrypto.FastEncrypt(aURL, Me.clave, aMensaje)
            If acredencial.Length > TAMANIO_MAXIMO Then acredencial = acredencial.Substring(0, TAMANIO_MAXIMO)

            ' Expired rows are purged before the lookups so an expired credential cannot match.
            Me.BorrarCredencialesCaducadas(aCom)

            ' Runs after the purge and before both queries, so a True result would skip the
            ' lookups.
            If ComprobarSiExcepcion(aCom, aURL) Then Return True

            Dim qg As cQueryGen = aCom.BaseDatos.NewQueryGenerator
            qg.Columnas.Add(New cQueryGen.cExpFuncion("COUNT", "*"))
            qg.Table = "SYS_CREDENCIAL"
            qg.Parameters.Add(New cQueryGen.cParam("PCRED", acredencial))
            qg.WhereCondition.Booleancond = cQueryGen.eBooleanCond.And
            qg.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CREDENCIAL", cQueryGen.eTipoCond.IGUAL, New cQueryGen.cExpParameter(qg.BuscaParam("PCRED"))))
            ' The Web lookup matches the encrypted value and type only. No CONTRATO condition is
            ' added; the contract enters only through the encryption key.
            qg.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("TIPO=" & CInt(eTipoCredencial.Web).ToString))
            qg.DbgTipo = CDebugItem.eTipoCodigo.I
            qg.DbgInfo = Me.GetType.Name & "|ComprobarCredencial"
            qsSelect = qg.Build_And_Execute_Select()
            If Not qsSelect.EOF AndAlso CInt(qsSelect.CampoNum(0)) > 0 Then
                qsSelect.Close()
                Return True
            End If
            qsSelect.Close()
            'vemos sin un a credencial sql
            Dim aConsultaSql = aURL
            ' The Sql lookup compares the plain reduced URL, cut to 8000 characters, against
            ' Sql-type rows in CREDENCIAL, with no encryption.
            If aConsultaSql.Length > 8000 Then
                aConsultaSql = aConsultaSql.Substring(0, 8000)
            End If
            Dim acredencial2 As New cQueryGen.cParam("PCRED2", aConsultaSql)
            qg = aCom.BaseDatos.NewQueryGenerator
            qg.Columnas.Add(New cQueryGen.cExpFuncion("COUNT", "*"))
            qg.Table = "SYS_CREDENCIAL"
            qg.Parameters.Add(acredencial2)
            qg.WhereCondition.Booleancond = cQueryGen.eBooleanCond.And
            qg.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CREDENCIAL", cQueryGen.eTipoCond.IGUAL, New cQueryGen.cExpParameter(acredencial2)))
            qg.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("TIPO=" & CInt(eTipoCredencial.Sql).ToString))
            qg.DbgTipo = CDebugItem.eTipoCodigo.I
            qg.DbgInfo = Me.GetType.Name & "|ComprobarCredencial"
            qsSelect = qg.Build_And_Execute_Select()
            If Not qsSelect.EOF AndAlso CInt(qsSelect.CampoNum(0)) > 0 Then
                qsSelect.Close()
                Return True
            End If
            qsSelect.Close()

            'si llegamos aquí no esta. así que ...
            Return False
        Catch ex As Exception
            ' Any failure, including a database error, reports False and passes the exception
            ' message back through aMensaje.
            aMensaje = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Every path returns False, so no URL bypasses the credential lookups.
    ''' </summary>
    Public Function ComprobarSiExcepcion(ByVal acom As cComunArea, ByVal aUrl As String) As Boolean
        Try
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function
End Class
