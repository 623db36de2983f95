Imports _Comunes
Imports System.Web
Imports System.Collections.Specialized

<Serializable>
Public Class cLogin

    ''' <summary>
    ''' HUp and HLw are the two spellings that the shared HistorialLoginUsuario table name switches
    ''' between. The switch happens after a write to the history table fails and the retry with the
    ''' other spelling succeeds.
    ''' </summary>
    Private Const HUp As String = "HISTORIALLOGINUSUARIO"
    Private Const HLw As String = "HistorialLoginUsuario"

#Region "Members"

    ''' <summary>
    ''' Shared application context. It supplies the database, configuration flags and DataModel
    ''' lookups, and it receives MiPersonalId, permissions and LoginID when a login succeeds or is
    ''' recorded.
    ''' </summary>
    Public cCom As cComunArea

    ''' <summary>
    ''' Outcome flags of the last ValidarLogin_XDNI call. pTieneEmpleado is set when the DNI is
    ''' missing from USUARIO but active in VIEW_MASTER. pTxtError holds an untranslated message that
    ''' the Finally block of ValidarLogin_XDNI turns into MensajeError through GetWord.
    ''' </summary>
    Private pTieneEmpleado As Boolean = False
    Private pDadoDeAlta As Boolean = False
    Private pEntradaCorrecta As Boolean = False
    Private pTxtError As String = String.Empty

    ''' <summary>
    ''' pSinPassWord marks a login admitted without a stored password, and ValidarLoginNewPass reads
    ''' it to let such a user set one with an empty old password. pForzarCambioPassword, when set by
    ''' the caller, makes a successful password change also clear the CAMBIARPASSWORD column.
    ''' </summary>
    Private pSinPassWord As Boolean = False
    Private pForzarCambioPassword As Boolean = False

    'Que vienen en la interface grafica
    Private pDNI As String = String.Empty
    ''' <summary>
    ''' Last DNI, login and password passed in. ValidarLogin_XDNI overwrites pDNI and pPassword at
    ''' its start, even when validation then fails.
    ''' </summary>
    Private pLogin As String = String.Empty
    Private pPassword As String = String.Empty

    ''' <summary>
    ''' Nothing when the caller passes no server variables. The Remote* properties then return empty
    ''' strings and the history row gets no client data at the start of its DATOS text.
    ''' </summary>
    Protected pServerVariables As cServerVariables = Nothing

#End Region
    'PARAMETROS DE CONFIGURACION --------------------
    Protected pNewPassConfigInfo As cNewPassWordCOnfigInfo = Nothing
    Protected PBloqueoConfigInfo As cBloqueoPassWordCOnfigInfo = Nothing

    ''' <summary>
    ''' Levels returned by NivelComplejidadPassword: a score of 4 character classes maps to STRONG,
    ''' 3 to FAIR, 2 to WEAK, and 0 or 1 to SHORT.
    ''' </summary>
    Public Enum eComplejidadPassword
        STRENGTH_SHORT = 0 'Password too short
        STRENGTH_WEAK = 1 '-> password is too weak 
        STRENGTH_FAIR = 2 ' -> get an idea
        STRENGTH_STRONG = 3 ' -> get an idea
        STRENGTH_XSTRONG = 4 ' -> get an idea
    End Enum

    Protected Const DEFAULT_TIPOPASSWORD As eComplejidadPassword = eComplejidadPassword.STRENGTH_SHORT
    Protected Const DEFAULT_MINPASSWORDCHAR As Integer = 1
    Protected Const DEFAULT_MAXPASSWORDCHAR As Integer = 8

    Protected Const DEFAULT_NUMERODEINTENTOS As Integer = 0
    Protected Const DEFAULT_DIASBLOQUEOPORDESUSO As Integer = 0
    Protected Const DEFAULT_DIASCAMBIOPASSWORD As Integer = 0
    Protected Const DEFAULT_CARACTERESDIFNUEVAPASSWORD As Integer = 0


    Public Enum eTipoLog
        Ninguno = -1
        SoloAcceso = 0
        TodosLosIntentosDeAcceso = 1
        Completo = 2
    End Enum

    Protected Const DEFAULT_TIPOLOG As eTipoLog = eTipoLog.SoloAcceso
    Protected Const DEFAULT_DIASCONSERVARLOGS As Integer = 365 * 1


    Protected pTipoPassword As eComplejidadPassword = DEFAULT_TIPOPASSWORD
    Protected pMinPasswordChar As Integer = DEFAULT_MINPASSWORDCHAR
    Protected pMaxPasswordChar As Integer = DEFAULT_MAXPASSWORDCHAR

    Protected pNumeroDeIntentos As Integer = DEFAULT_NUMERODEINTENTOS
    Protected pDiasBloqueoPorDesuso As Integer = DEFAULT_DIASBLOQUEOPORDESUSO
    Protected pDiasCambioPassword As Integer = DEFAULT_DIASCAMBIOPASSWORD
    Protected pCaracteresDifNuevaPassword As Integer = DEFAULT_CARACTERESDIFNUEVAPASSWORD

    Protected pTipoLog As eTipoLog = DEFAULT_TIPOLOG
    Protected pDiasConservarLogsAcceso As Integer = DEFAULT_DIASCONSERVARLOGS

    ''' <summary>
    ''' Lockout state of the user being validated. CargarInformacionDeBloqueo loads it from the
    ''' optional USUARIO columns, and ActualizarInformacionDeBloqueo and
    ''' EliminarInformacionDeBloqueo change it. An empty BloqueadoHasta means no unlock time.
    ''' </summary>
    Protected ploginStatus_Bloqueado As Boolean = False

    Protected BloqueadoHasta As New cALVAVEXFechaHora
    Protected ContadorFallos As Integer = 0
    Protected ContadorBloqueos As Integer = 0
    Protected MensajeBloqueo As String = String.Empty
    Public RedirectTo As String = String.Empty

    ''' <summary>
    ''' Current name of the login history table. It is Shared, so a switch made after a failed write
    ''' in one instance changes the name for every later login and for Actualizar_OutFechaHora in
    ''' the same process.
    ''' </summary>
    Private Shared HistorialLoginUsuario As String = "HistorialLoginUsuario"

    'DATOS DE AUDITORIA ------------------------------
    Public Sub New(ByRef C As cComunArea, ByRef ReQ As HttpRequest)
        Me.New(C, ReQ.ServerVariables)
    End Sub

    ''' <summary>
    ''' ServerVariables may be Nothing, which leaves pServerVariables unset and every Remote*
    ''' property empty.
    ''' </summary>
    Public Sub New(ByRef C As cComunArea, ServerVariables As NameValueCollection)
        cCom = C
        If (ServerVariables IsNot Nothing) Then
            pServerVariables = New cServerVariables(ServerVariables)
        End If
    End Sub

    Public ReadOnly Property ServerVariables As cServerVariables
        Get
            Return pServerVariables
        End Get
    End Property

    Public ReadOnly Property RemoteHost As String
        Get
            If (pServerVariables Is Nothing) Then Return String.Empty
            Return pServerVariables.RemoteHost
        End Get
    End Property

    Public ReadOnly Property RemoteAddr As String
        Get
            If (pServerVariables Is Nothing) Then Return String.Empty
            Return pServerVariables.RemoteAddr
        End Get
    End Property

    Public ReadOnly Property RemoteUser As String
        Get
            If (pServerVariables Is Nothing) Then Return String.Empty
            Return pServerVariables.RemoteUser
        End Get
    End Property

    Public ReadOnly Property RemoteHostName As String
        Get
            If (pServerVariables Is Nothing) Then Return String.Empty
            Return pServerVariables.RemoteHostName
        End Get
    End Property

    ''' <summary>
    ''' Locked only when the BLOQUEADO flag is set and either no unlock time exists (the Definitivo
    ''' mode sets none) or the database clock is still before that time. For example, with
    ''' FECHADESBLOQUEO 15 minutes ahead this is True; once that minute passes it becomes False,
    ''' even though BLOQUEADO is still 1 in the table.
    ''' </summary>
    Public ReadOnly Property Bloqueado As Boolean
        Get
            If Not ploginStatus_Bloqueado Then Return False
            If BloqueadoHasta.IsNothing Then Return ploginStatus_Bloqueado
            Return (cCom.BaseDatos.Now() < BloqueadoHasta.Fecha)
        End Get
    End Property

    ''' <summary>
    ''' True once a stored unlock time has been reached, and ValidarLogin_XDNI uses it to clear an
    ''' expired lock before checking Bloqueado. With no unlock time it is False, so a lock without
    ''' an end time is never cleared here.
    ''' </summary>
    Public ReadOnly Property HayQueDesbloquearAlUsuario As Boolean
        Get
            If BloqueadoHasta.IsNothing Then Return False
            Return cCom.BaseDatos.Now() >= BloqueadoHasta.Fecha
        End Get
    End Property

    ''' <summary>
    ''' The ASPX_DEFAULTNEW value is read through cCom. When it is empty, the defaults of
    ''' cNewPassWordCOnfigInfo apply, which leave NewPassword_ProcName empty and expiry disabled.
    ''' </summary>
    Public ReadOnly Property NewPassConfigInfo As cNewPassWordCOnfigInfo
        Get
            If pNewPassConfigInfo Is Nothing Then
                pNewPassConfigInfo = New cNewPassWordCOnfigInfo(cCom.Get_ConfigValue2String("ASPX_DEFAULTNEW", String.Empty))
                'Esta Opcion se lee de la BBDD establecin en el Area de mantenimiento "Configurar Aplicacion Web"
            End If
            Return pNewPassConfigInfo
        End Get
    End Property

    ''' <summary>
    ''' Read from ASPX_BLOQUEARPASSWORD, the same key whose enabled flag switches lockout on in
    ''' ValidarLogin_XDNI. An empty value gives 5 retries, 30 minutes and incremental mode.
    ''' </summary>
    Public ReadOnly Property BloqueoConfigInfo As cBloqueoPassWordCOnfigInfo
        Get
            If (PBloqueoConfigInfo Is Nothing) Then
                PBloqueoConfigInfo = New cBloqueoPassWordCOnfigInfo(cCom.Get_ConfigValue2String("ASPX_BLOQUEARPASSWORD", String.Empty))
                'Esta Opcion se lee de la BBDD establecin en el Area de mantenimiento "Configurar Aplicacion Web"
            End If
            Return PBloqueoConfigInfo
        End Get
    End Property

    Public Property ForzarCambioPassword As Boolean
        Get
            Return pForzarCambioPassword
        End Get
        Set(value As Boolean)
            pForzarCambioPassword = value
        End Set
    End Property

    Public ReadOnly Property SinPassWord As Boolean
        Get
            Return pSinPassWord
        End Get
    End Property

    Public Property Ultimo_DNI As String
        Get
            Return pDNI
        End Get
        Set(value As String)
            pDNI = value
        End Set
    End Property

    Public Property Ultimo_Login As String
        Get
            Return pLogin
        End Get
        Set(value As String)
            pLogin = value
        End Set
    End Property

    Public ReadOnly Property Ultima_PassWord As String
        Get
            Return pPassword
        End Get
    End Property

    ''' <summary>
    ''' Maximum login length. It falls back to the default when the key is disabled or its value is
    ''' not a number, and is raised to at least 1, so a configured 0 or -3 yields 1.
    ''' </summary>
    Public ReadOnly Property MaxCharLogin As Integer
        Get
            If Not cCom.Habilitado("LOGIN_MAXCHARLOGIN") Then Return cSysConfiguracionWeb.LOGIN_MAXCHARLOGIN_defValue
            Dim valor As Integer
            valor = cUtilCadena.Str2Num(cCom.Get_ConfigValue2("LOGIN_MAXCHARLOGIN"), cSysConfiguracionWeb.LOGIN_MAXCHARLOGIN_defValue)
            If valor < 1 Then valor = 1
            Return valor
        End Get
    End Property

    ''' <summary>
    ''' Same rules as MaxCharLogin, applied to the password length key.
    ''' </summary>
    Public ReadOnly Property MaxCharPassWord As Integer
        Get
            If Not cCom.Habilitado("LOGIN_MAXCHARPASSWORD") Then Return cSysConfiguracionWeb.LOGIN_MAXCHARPASSWORD_defValue
            Dim valor As Integer
            valor = cUtilCadena.Str2Num(cCom.Get_ConfigValue2("LOGIN_MAXCHARPASSWORD"), cSysConfiguracionWeb.LOGIN_MAXCHARPASSWORD_defValue)
            If valor < 1 Then valor = 1
            Return valor
        End Get
    End Property

    Public ReadOnly Property SeDebenGuardarDatosDeAuditoria(ByVal aCom As cComunArea) As Boolean
        Get
            If aCom Is Nothing Then Return False
            Return aCom.Habilitado("CONFIG_AUDITORIA")
        End Get
    End Property

    ''' <summary>
    ''' The host name is stored only when auditing is on and the current history table has a
    ''' REMOTE_HOSTNAME column, so that column is only written where the data model reports it.
    ''' </summary>
    Public ReadOnly Property SeDebeGuardarHostName(ByVal aCom As cComunArea) As Boolean
        Get
            If aCom Is Nothing Then Return False
            Return (SeDebenGuardarDatosDeAuditoria(aCom) AndAlso aCom.DataModel.Existe(HistorialLoginUsuario, "REMOTE_HOSTNAME"))
        End Get
    End Property

    'Permite Guardar un LOGIN de actividad forzado
    Public Sub GuardarHistorialLogin(ByVal Usuario As Long, ByVal aCom As cComunArea, ByVal EsCorrecto As Boolean, ByVal Desde As String, ByVal DatosAdicionales As String, ByVal LugarAcceso As String, ByVal Token As String, ByVal MensajeError As String, ByVal TipoAuntenticacion As String)

        ' Inserts one history row and stores its generated ID in cCom.LoginID. aCom supplies the
        ' database and audit data; when it is Nothing, the instance's cCom is used. Exceptions are
        ' caught and logged through aCom instead of propagating to the login code that calls this.
        Try

            Dim Sel As New cSelect_
            Dim SQL As String = Nothing

            If aCom Is Nothing Then aCom = Me.cCom

            ' The timestamp comes from the database clock and is stored in INFECHAHORA as
            ' yyyyMMddHHmm text, so it has minute precision.
            Dim H As New cALVAVEXFecha(aCom.BaseDatos.Now)

            Dim dtoLogs As cQueryGen = aCom.BaseDatos.NewQueryGenerator

            dtoLogs.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.NuevoInsert
            dtoLogs.Table = HistorialLoginUsuario

            dtoLogs.Values.Add(New cQueryGen.cParam2Insert("PUSUARIO", Usuario, cQueryGen.eTipoDato.ENtero, "USUARIO"))
            dtoLogs.Values.Add(New cQueryGen.cParam2Insert("PCORRECTO", IIf(EsCorrecto, 1, 0), cQueryGen.eTipoDato.ENtero, "CORRECTO"))
            ' Free-text values are cut to the widths used here (50 for DESDE and LUGARACCESO, 20
            ' or 50 for the audit columns below), so over-long inputs are truncated before the
            ' insert.
            dtoLogs.Values.Add(New cQueryGen.cParam2Insert("PDESDE", cUtilCadena.Truncar(Desde, 50), cQueryGen.eTipoDato.Str, "DESDE"))
            dtoLogs.Values.Add(New cQueryGen.cParam2Insert("PLUGARACCESO", cUtilCadena.Truncar(LugarAcceso, 50), cQueryGen.eTipoDato.Str, "LUGARACCESO"))
            dtoLogs.Values.Add(New cQueryGen.cParam2Insert("PINFECHAHORA", H.ToString("yyyyMMddHHmm"), cQueryGen.eTipoDato.Str, "INFECHAHORA"))

            Dim DatosSeguridadParaLog As String

            ' DATOS starts with the server-variable text and then adds comma-separated bracketed
            ' pairs. For example, token abc and error X add
            ' ,[AUTHENTICATION_TYPE:...],[TOKEN:abc],[ERROR:X]. A Nothing token or error gives
            ' empty brackets such as [TOKEN:]. DatosAdicionales is appended in brackets only when
            ' not empty.
            DatosSeguridadParaLog = If(pServerVariables Is Nothing, String.Empty, pServerVariables.StringToLog(SeDebeGuardarHostName(aCom)))
            DatosSeguridadParaLog += ",[" & "AUTHENTICATION_TYPE:" & TipoAuntenticacion & "]"
            DatosSeguridadParaLog += ",[TOKEN:" & Token & "]"
            DatosSeguridadParaLog += ",[ERROR:" & MensajeError & "]"
            DatosSeguridadParaLog &= IIf(cUtilCadena.IsNull(DatosAdicionales), String.Empty, ",[" & DatosAdicionales & "]")

            dtoLogs.Values.Add(New cQueryGen.cParam2Insert("PDATOS", DatosSeguridadParaLog, cQueryGen.eTipoDato.Memo, "DATOS"))

            ' Contract, area, post and client-address columns are written only when
            ' CONFIG_AUDITORIA is enabled for aCom. A non-numeric area or post id is passed as
            ' Nothing for that column.
            If SeDebenGuardarDatosDeAuditoria(aCom) Then
                dtoLogs.Values.Add(New cQueryGen.cParam2Insert("PCONTRATO", aCom.MiContratoId, cQueryGen.eTipoDato.ENtero, "CONTRATO"))
                dtoLogs.Values.Add(New cQueryGen.cParam2Insert("PAREA", IIf(IsNumeric(aCom.MiAreaId), aCom.MiAreaId, Nothing), cQueryGen.eTipoDato.ENtero, "AREA"))
                dtoLogs.Values.Add(New cQueryGen.cParam2Insert("PPUESTO", IIf(IsNumeric(aCom.MiPuestoId), aCom.MiPuestoId, Nothing), cQueryGen.eTipoDato.ENtero, "PUESTO"))
                dtoLogs.Values.Add(New cQueryGen.cParam2Insert("PREMOTE_HOST", cUtilCadena.Truncar(RemoteHost, 20), cQueryGen.eTipoDato.Str, "REMOTE_HOST"))
                dtoLogs.Values.Add(New cQueryGen.cParam2Insert("PREMOTE_ADDR", cUtilCadena.Truncar(RemoteAddr, 20), cQueryGen.eTipoDato.Str, "REMOTE_ADDR"))
                dtoLogs.Values.Add(New cQueryGen.cParam2Insert("PREMOTE_USER", cUtilCadena.Truncar(RemoteUser, 50), cQueryGen.eTipoDato.Str, "REMOTE_USER"))
                If SeDebeGuardarHostName(aCom) Then
                    dtoLogs.Values.Add(New cQueryGen.cParam2Insert("PREMOTE_HOSTNAME", cUtilCadena.Truncar(RemoteHostName, 50), cQueryGen.eTipoDato.Str, "REMOTE_HOSTNAME"))
                End If
            End If

            Try
                dtoLogs.DbgTipo = CDebugItem.eTipoCodigo.Funcion_FullMsg
                dtoLogs.DbgInfo = "cLogin|GuardarHistorialLogin(" & If(aCom.MiEmpleadoObject Is Nothing, String.Empty, aCom.MiEmpleadoObject.NombreCompleto) & ")"

                ' The generated ID goes to this instance's cCom even when a different aCom was
                ' passed. It is the value of the ID column that Actualizar_OutFechaHora uses to
                ' find the row.
                cCom.LoginID = dtoLogs.Build_And_Execute_Insert_And_GetId("ID")
            Catch ex As Exception

                ' On an insert failure the other spelling of the table name is tried. Only if that
                ' query opens is the shared name switched; otherwise the method returns without
                ' writing the access audit entry below.
                Dim nUpdatePendiente As String

                'SI ESTO SALE BIEN ES QUE ES UN ERROR DE UPDATE PENDIENTE
                nUpdatePendiente = IIf(HistorialLoginUsuario = HLw, HUp, HLw)

                If Not Sel.Open_(aCom.BaseDatos, SQL.Replace(HistorialLoginUsuario, nUpdatePendiente), -1, CDebugItem.eTipoCodigo.Ninguno, "") Then
                    Return  '****************************** RETURN '******************************
                End If

                HistorialLoginUsuario = nUpdatePendiente
            End Try

            Sel.Close()

            ' The access audit entry depends on the instance's cCom, not on aCom.
            If cCom.Habilitado("CONFIG_AUDITORIA") Then
                Call cAuditoria.LogAudit_Acceso_(cCom)
            End If

        Catch exAux As Exception
            If aCom IsNot Nothing Then aCom.Log(exAux)
        End Try

    End Sub

    ''' <summary>
    ''' When CONFIG_AUDITORIA_FECHA_ULTIMA_ACTIVIDAD is enabled, stamps OUTFECHAHORA on one history
    ''' row using the FORMATOFECHAHORA_ACTUAL function expression. It does nothing for an empty
    ''' LoginId, and it matches the row on the ID column, whose value GuardarHistorialLogin puts in
    ''' cCom.LoginID.
    ''' </summary>
    Public Shared Sub Actualizar_OutFechaHora(aCom As cComunArea, LoginId As String)

        If (aCom.Habilitado("CONFIG_AUDITORIA_FECHA_ULTIMA_ACTIVIDAD")) Then

            If cUtilCadena.IsNull(LoginId) Then Return

            Dim SQL As String = String.Empty
            Try
                Dim dtoUpdate As cQueryGen = aCom.BaseDatos.NewQueryGenerator

                dtoUpdate.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.NuevoUpdate
                dtoUpdate.Table = HistorialLoginUsuario

                ' CInt runs inside the Try, so a non-numeric LoginId lands in the catch below.
                Dim ParamId As New cQueryGen.cParam("PID", CInt(LoginId), cQueryGen.eTipoDato.ENtero)
                dtoUpdate.Parameters.Add(ParamId)
                dtoUpdate.Values.Add(New cQueryGen.cParam2Insert_Expr("POUTFECHAHORA", New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), cQueryGen.eTipoDato.Expr, "OUTFECHAHORA"))
                dtoUpdate.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("ID"), cQueryGen.eTipoCond.IqualThan, New cQueryGen.cExpParameter(ParamId)))

                dtoUpdate.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.Funcion_FullMsg
                dtoUpdate.DbgInfo = "cLogin|Actualizar_OutFechaHora"

                dtoUpdate.Build_And_Execute_Update()
            Catch ex As Exception
                ' Works like GuardarHistorialLogin: it retries with the other table-name spelling
                ' and switches the shared name only if that command runs. A second failure is
                ' handed to TrataErrorSTATIC and the method returns.
                Try
                    Dim nUpdatePendiente As String

                    'SI ESTO SALE BIEN ES QUE ES UN ERROR DE UPDATE PENDIENTE
                    nUpdatePendiente = IIf(HistorialLoginUsuario = HLw, HUp, HLw)

                    aCom.BaseDatos.EjecutarComando(SQL.Replace(HistorialLoginUsuario, nUpdatePendiente))
                    HistorialLoginUsuario = nUpdatePendiente
                Catch ex2 As Exception
                    cClaseBase.TrataErrorSTATIC(ex2, aCom, "Actualizar_OutFechaHora", False)
                    Return
                End Try
            End Try
        Else
            Return
        End If

    End Sub

#Region "Validar Login"

    'Si no es novalidar no hace caso a password...'
    Public Function ValidarLoginNewPass(StrDni As String, StrPass As String, StrNewPass As String,
                                        Desde_ParaLog As String, Datos_ParaLog As String, LugarAcceso_ParaLog As String, TipoAutenticacion_ParaLog As String,
                                        ByRef MensajeError As String) As Boolean
        ' Changes a password only after ValidarLogin_XDNI accepts the current credentials with
        ' password-less login disallowed. If that check fails, the change is still allowed when
        ' the same call left pSinPassWord True and no old password was given. An empty new
        ' password, a rejected login or any exception returns False.
        Try
            If Not cUtilCadena.IsNull(StrNewPass) Then
                If Me.ValidarLogin_XDNI(StrDni, StrPass, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog,
                    False, False, MensajeError, TipoAutenticacion_ParaLog) Then
                    Return pValidarLoginNewPass(StrDni, StrNewPass, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, TipoAutenticacion_ParaLog, MensajeError)

                Else
                    If pSinPassWord And cUtilCadena.IsNull(StrPass) Then
                        Return pValidarLoginNewPass(StrDni, StrNewPass, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, TipoAutenticacion_ParaLog, MensajeError)
                    End If
                End If
            End If
            Return False

        Catch ex As Exception
            Return False
        End Try
    End Function


    Protected Function pValidarLoginNewPass(StrDni As String, StrNewPass As String,
                                            Desde_ParaLog As String, Datos_ParaLog As String, LugarAcceso_ParaLog As String, TipoAutenticacion_ParaLog As String,
                                            ByRef MensajeError As String) As Boolean

        ' With no procedure configured in ASPX_DEFAULTNEW, the new password is written straight to
        ' USUARIO.PASSWORD. Otherwise the procedure receives DNI and PASSWORD and decides.
        Dim SPNewPassName As String = NewPassConfigInfo.NewPassword_ProcName
        If cUtilCadena.IsNull(SPNewPassName) Then

            Dim DTOChangePass As cQueryGen = cCom.BaseDatos.NewQueryGenerator
            DTOChangePass.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.NuevoUpdate
            DTOChangePass.Table = "USUARIO"

            ' CInt throws on a non-numeric DNI. This method has no catch, so the exception reaches
            ' the caller, and ValidarLoginNewPass turns it into False.
            Dim ParamDNI As New cQueryGen.cParam("PDNI", CInt(StrDni), cQueryGen.eTipoDato.ENtero)
            DTOChangePass.Parameters.Add(ParamDNI)
            DTOChangePass.Values.Add(New cQueryGen.cParam2Insert("PNEWP", StrNewPass.Trim, cQueryGen.eTipoDato.Str, "PASSWORD"))
            DTOChangePass.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("DNI"), cQueryGen.eTipoCond.IqualThan, New cQueryGen.cExpParameter(ParamDNI)))
            DTOChangePass.DbgTipo = CDebugItem.eTipoCodigo.Funcion_FullMsg
            DTOChangePass.DbgInfo = "cLogin|pValidarLoginNewPass"
            DTOChangePass.Build_And_Execute_Update()

            ' After the change, clear the forced-change flag if requested and push the expiry date
            ' forward. Then log in again with the new password, so the cCom permissions, the
            ' history row and MensajeError reflect the new credentials.
            If ForzarCambioPassword Then Me.CambioPasswordOk(StrDni)
            ActualizarFechaDeCaducidad(StrDni)
            Return ValidarLogin_XDNI(StrDni, StrNewPass.Trim, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog,
                                     False, False, MensajeError, TipoAutenticacion_ParaLog)

        Else

            Dim prms As New Dictionary(Of String, Object)
            ' Val turns non-numeric text into 0 here instead of throwing, unlike CInt in the
            ' direct-update branch.
            prms.Add("DNI", Val(StrDni))
            prms.Add("PASSWORD", StrNewPass.Trim)
            Dim Sel As cSelect_ = cCom.BaseDatos.EjecutarPA(SPNewPassName, prms, CDebugItem.eTipoCodigo.Funcion_FullMsg, String.Empty, -1)

            ' An empty result means the procedure accepted the password. Any returned row is a
            ' rejection, and its first column becomes MensajeError directly, without the GetWord
            ' lookup.
            If Sel.EOF Then
                If ForzarCambioPassword Then Me.CambioPasswordOk(StrDni)
                ActualizarFechaDeCaducidad(StrDni)
                Return ValidarLogin_XDNI(StrDni, StrNewPass.Trim, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog,
                                         False, False, MensajeError, TipoAutenticacion_ParaLog)
            Else
                MensajeError = Sel.Campo(0).ToString()
                Return False
            End If
        End If
    End Function

    '*****************************************************************************************************************
    '***     VALIDAR LOGIN POR DNI -----------------------------------------------------------------------------------
    '*****************************************************************************************************************
    Public Function ValidarLogin_XDNI(StrDni As String, StrPass As String,
                                      Desde_ParaLog As String, Datos_ParaLog As String, LugarAcceso_ParaLog As String,
                                      PermitirUsuarioSinPassword As Boolean,
                                      EsteTipoDeValidacionNoChequeaPasswordEnBaseDeDatos As Boolean,
                                      ByRef MensajeError As String, ByVal TipoDeAutenticacion_ParaLog As String) As Boolean

        ' Loads the USUARIO row by DNI and chooses a path. If
        ' EsteTipoDeValidacionNoChequeaPasswordEnBaseDeDatos is set, only HABILITADO is checked.
        ' If ASPX_DEFAULT names a procedure, the procedure decides. Otherwise the lockout,
        ' HABILITADO, empty-password and stored-password checks run here. The Finally block sets
        ' MensajeError from pTxtError.
        Try

            Dim dt As New cSelect_
            Dim dt2 As New cSelect_

            ' Recorded before any check, so Ultimo_DNI and Ultima_PassWord hold the attempted
            ' values even when validation fails.
            pDNI = StrDni
            pPassword = StrPass

            pTxtError = String.Empty

            MensajeError = String.Empty
            ' The lockout columns are appended only when the data model has them, which is why
            ' CargarInformacionDeBloqueo reads them with SiExiste defaults. CInt(StrDni) throws on
            ' non-numeric input, and the outer catch handles it.
            dt = cCom.BaseDatos.Select_ListOfColumnXId("USUARIO", -1, "DNI
                                                        ,ALIAS
                                                        ,ACCPERSONAL
                                                        ,EDIPERSONAL
                                                        ,ACCCLIENTE
                                                        ,EDICLIENTE
                                                        ,ACCPROYECTO
                                                        ,EDIPROYECTO
                                                        ,ACCAGENDA
                                                        ,EDIAGENDA
                                                        ,ACCRRHH
                                                        ,EDIRRHH
                                                        ,HABILITADO
                                                        ,IDWAP
                                                        ,SUPERUSUARIO" & IIf(cCom.DataModel.Existe("usuario", "BLOQUEADO"), ",BLOQUEADO", String.Empty) & IIf(cCom.DataModel.Existe("usuario", "FECHADESBLOQUEO"), ",FECHADESBLOQUEO", String.Empty) & IIf(cCom.DataModel.Existe("usuario", "CONTFALLOS"), ",CONTFALLOS", String.Empty) & IIf(cCom.DataModel.Existe("usuario", "CONTBLOQUEOS"), ",CONTBLOQUEOS", String.Empty),
                                                        "DNI", CInt(StrDni), cQueryGen.eTipoDato.ENtero, -1, CDebugItem.eTipoCodigo.Funcion_FullMsg, "cLogin|ValidatLogin_XDNI")

            ' No USUARIO row: look in VIEW_MASTER for an active employee (FBAJA=0) with the same
            ' DNI, to tell an unknown person apart from an employee without a user account.
            If dt.EOF Then

                dt.Close()

                pDadoDeAlta = False

                Dim dtoVIEW_MASTER As cQueryGen = cCom.BaseDatos.NewQueryGenerator
                dtoVIEW_MASTER.Table = "VIEW_MASTER"

                Dim ParamADNI As New cQueryGen.cParam("ADNI", Val(StrDni), cQueryGen.eTipoDato.ENtero)
                dtoVIEW_MASTER.Parameters.Add(ParamADNI)

                Dim Cond1 As cQueryGen.cCond = cQueryGen._Str2SimpleCond("FBAJA=0")

                Dim Cond2 As New cQueryGen.cCond(New cQueryGen.cExpCol("DNI"), cQueryGen.eTipoCond.IqualThan, New cQueryGen.cExpParameter(ParamADNI))
                dtoVIEW_MASTER.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AndCond
                dtoVIEW_MASTER.WhereCondition.Condiciones.Add(Cond1)
                dtoVIEW_MASTER.WhereCondition.Condiciones.Add(Cond2)

                dtoVIEW_MASTER.DbgTipo = CDebugItem.eTipoCodigo.Funcion_FullMsg
                dtoVIEW_MASTER.DbgInfo = "cLogin|ValidarLogin_XDNI(" & StrDni & ")"

                dt = dtoVIEW_MASTER.Build_And_Execute_Select()


                '***************************************************************
                '*** Si la Consulta no devuelve nada: Usuario NO Existente *****
                '***************************************************************
                If dt.EOF Then
                    ' Unknown DNI: the user gets the same generic text as for a wrong password,
                    ' while the AccesoSinUsuario reason prefix in the history row tells the two
                    ' cases apart.
                    pTxtError = "¬Usuario o password incorrecto"
                    GuardarHistorialLogin(CLng(Val(StrDni)), Nothing, False, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, Nothing, "AccesoSinUsuario:" & pTxtError, TipoDeAutenticacion_ParaLog)
                    dt.Close()
                    Return False
                End If


                '******************************************************************
                '*** Si existe y NO está de baja en la Empresa y tiene empleadoId ******
                '*** Si la carga es manual sin idempleado-> dice: usuario Existente pero NO está de Alta **************
                '******************************************************************
                pTieneEmpleado = True
                ' The employee exists but has no user account. The flag marks this case; no
                ' history row is written, and False is returned with pTxtError still empty.
                dt.Close()

                Return False

            Else

                ' A non-empty ASPX_DEFAULT names a procedure that replaces the built-in checks
                ' below.
                Dim ProcName As String = cCom.Get_ConfigValue2String("ASPX_DEFAULT", String.Empty)

                Dim Habilitado As Boolean = dt.CampoBool("HABILITADO")

                ' External-authentication path: neither the password nor the lockout columns are
                ' consulted, only HABILITADO. Success assigns identity and permissions and writes
                ' the history row with cCom.
                If EsteTipoDeValidacionNoChequeaPasswordEnBaseDeDatos Then
                    If Not Habilitado Then
                        pTxtError = "¬Usuario o password incorrecto"
                        GuardarHistorialLogin(CLng(Val(StrDni)), Nothing, False, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, Nothing, "UsuarioDeshabilitado:" & pTxtError, TipoDeAutenticacion_ParaLog)
                        Return False
                    Else
                        cCom.MiPersonalId = CInt(StrDni)
                        cCom.AsignarPermisos(dt)
                        Me.GuardarHistorialLogin(CLng(Val(StrDni)), cCom, True, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, Nothing, Nothing, TipoDeAutenticacion_ParaLog)
                        pEntradaCorrecta = True
                        Return True
                    End If
                End If


                If cUtilCadena.IsNull(ProcName) Then

                    'Tiene Usuario, Puede tener o no password
                    pDadoDeAlta = True

                    ' An expired lock is cleared before the checks, but CONTBLOQUEOS is kept
                    ' (second argument False), so the next lock lasts longer in incremental or
                    ' exponential mode.
                    If cCom.Habilitado("ASPX_BLOQUEARPASSWORD") Then
                        Me.CargarInformacionDeBloqueo(dt)
                        If (Me.HayQueDesbloquearAlUsuario) Then
                            EliminarInformacionDeBloqueo(StrDni, False)
                        End If
                    End If

                    ' A disabled user is rejected before the lock check and does not add to the
                    ' failure counter.
                    If Not Habilitado Then
                        pTxtError = "¬Usuario o password incorrecto"
                        GuardarHistorialLogin(CLng(Val(StrDni)), Nothing, False, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, Nothing, "UsuarioDeshabilitado:" & pTxtError, TipoDeAutenticacion_ParaLog)
                        Return False
                    End If

                    ' Attempts during an active lock still call ActualizarInformacionDeBloqueo.
                    ' Because Bloqueado is True there, only CONTFALLOS grows and the unlock time
                    ' is not extended.
                    If Me.Bloqueado Then
                        pTxtError = "¬Usuario ha sido bloqueado"
                        GuardarHistorialLogin(CLng(Val(StrDni)), Nothing, False, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, Nothing, "UsuarioBloqueado:" & pTxtError, TipoDeAutenticacion_ParaLog)
                        Me.ActualizarInformacionDeBloqueo(StrDni, 1, pTxtError, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, TipoDeAutenticacion_ParaLog)
                        Return False
                    End If

                    'SI Puede logarse sin password y la password de la BBDD es nula.. SE PERMITE LOGAR
                    If (PermitirUsuarioSinPassword AndAlso pCheckPaswordNull(CInt(StrDni))) Then
                        pSinPassWord = True
                        pEntradaCorrecta = True
                        pTxtError = "¬El usuario debe crear una constraseña en su primer acceso"
                        GuardarHistorialLogin(CLng(Val(StrDni)), Nothing, True, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, Nothing, "AccesoConUsuario:" & pTxtError, TipoDeAutenticacion_ParaLog)
                        Return True

                    ElseIf pCheckPasword(CInt(StrDni), StrPass) Then

                        cCom.MiPersonalId = CInt(StrDni)
                        cCom.AsignarPermisos(dt)
                        Me.GuardarHistorialLogin(CLng(Val(StrDni)), cCom, True, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, Nothing, Nothing, TipoDeAutenticacion_ParaLog)

                        pEntradaCorrecta = True
                        EliminarInformacionDeBloqueo(StrDni, True)
                        Return True

                    Else
                        pSinPassWord = False
                        pEntradaCorrecta = False
                        pTxtError = "¬Usuario o password incorrecto"
                        GuardarHistorialLogin(CLng(Val(StrDni)), Nothing, False, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, Nothing, "AccesoConUsuario:" & pTxtError, TipoDeAutenticacion_ParaLog)
                        ' pTxtError is passed ByRef, so if this failure reaches the retry limit,
                        ' the returned message becomes the blocked notice.
                        Me.ActualizarInformacionDeBloqueo(StrDni, 1, pTxtError, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, TipoDeAutenticacion_ParaLog)
                        Return False
                    End If

                Else

                    ' Procedure contract: the inputs are Dni, Pass and RC (sent as 0). The first
                    ' column of the first row is the result code, and an optional second column is
                    ' a message that overrides the default text. Lock counters are not maintained
                    ' on this path.
                    Dim Prms As New Dictionary(Of String, Object)
                    Prms.Add("Dni", Val(StrDni))
                    Prms.Add("Pass", StrPass)
                    Prms.Add("RC", 0)

                    Dim sel As cSelect_ = Nothing
                    Try
                        sel = cCom.BaseDatos.EjecutarPA(ProcName, Prms, CDebugItem.eTipoCodigo.Funcion_FullMsg, String.Empty, -1)

                    Catch exProc As Exception
                        ' A failing procedure call is written both to the history table and to
                        ' cCom.Log, and the user gets a generic error text.
                        GuardarHistorialLogin(CLng(Val(StrDni)), Nothing, False, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, Nothing, "Error al ejecutar pcInicio:" & exProc.Message, TipoDeAutenticacion_ParaLog)
                        cCom.Log(exProc.Message, "ValidarLogin_XDNI", StrDni, "")
                        pTxtError = "¬Se ha producido un error en la validacion del usuario"
                        Return False
                    End Try

                    If sel Is Nothing OrElse sel.EOF Then
                        pSinPassWord = False
                        pEntradaCorrecta = False
                        pTxtError = "¬Se ha producido un error en la validacion del usuario"
                        GuardarHistorialLogin(CLng(Val(StrDni)), Nothing, False, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, Nothing, "AccesoConUsuario:(XProcedimiento.Sin respuesta)" & pTxtError, TipoDeAutenticacion_ParaLog)
                        Return False
                    End If

                    Dim LoginCheck As String = sel.Campo(0).ToString
                    Dim LoginMessage As String = sel.CampoSiExiste(1, String.Empty).ToString

                    sel.Close()

                    ' Code 1 accepts the login. Code 0 means no password and is admitted only as a
                    ' flagged password-less login. Code 99 is logged as an unknown user, and any
                    ' other value is a rejection. Codes are compared as text, so a value such as "
                    ' 1" with a space falls into Case Else.
                    Select Case LoginCheck
                        Case "1"
                            'OK
                            cCom.MiPersonalId = CInt(StrDni)
                            cCom.AsignarPermisos(dt)
                            Me.GuardarHistorialLogin(CLng(Val(StrDni)), cCom, True, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, Nothing, Nothing, TipoDeAutenticacion_ParaLog)

                            pEntradaCorrecta = True
                            pTxtError = String.Empty
                            Return True

                        Case "0"
                            'NO OK -- no tiene pass
                            If PermitirUsuarioSinPassword Then
                                pSinPassWord = True
                                pEntradaCorrecta = True
                                pTxtError = If(cUtilCadena.IsNull(LoginMessage), "¬El usuario debe crear una constraseña en su primer acceso", LoginMessage)
                                GuardarHistorialLogin(CLng(Val(StrDni)), Nothing, True, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, Nothing, "AccesoConUsuario.SinPassword:(0)" & pTxtError, TipoDeAutenticacion_ParaLog)
                                Return False
                            Else
                                pSinPassWord = False
                                pEntradaCorrecta = False
                                pTxtError = If(cUtilCadena.IsNull(LoginMessage), "¬Usuario o password incorrecto", LoginMessage)
                                GuardarHistorialLogin(CLng(Val(StrDni)), Nothing, False, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, Nothing, "AccesoConUsuario:(0)" & pTxtError & ".¬Respuesta no permitida", TipoDeAutenticacion_ParaLog)
                                Return False
                            End If
                        Case "99"
                            'MessageId
                            pTxtError = If(cUtilCadena.IsNull(LoginMessage), "¬Usuario o password incorrecto", LoginMessage)
                            GuardarHistorialLogin(CLng(Val(StrDni)), Nothing, False, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, Nothing, "AccesoSinUsuario:(99)" & pTxtError, TipoDeAutenticacion_ParaLog)
                            Return False

                        Case Else
                            'NO OK
                            pTxtError = If(cUtilCadena.IsNull(LoginMessage), "¬Usuario o password incorrecto", LoginMessage)
                            GuardarHistorialLogin(CLng(Val(StrDni)), Nothing, False, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, Nothing, "AccesoConUsuario(?):" & pTxtError, TipoDeAutenticacion_ParaLog)
                            Return False

                    End Select


                End If

            End If


        Catch ex As Exception
            ' Any exception, including CInt on a non-numeric DNI, ends here with a generic
            ' message, and no history row is written for it.
            cCom.Log(ex.Message, "ValidarLogin_XDNI", StrDni, "")
            pTxtError = "¬Se ha producido un error al validar el usuario"
            Return False
        Finally
            ' Runs on every exit, so MensajeError is always the GetWord lookup of the final
            ' pTxtError, replacing whatever value the caller passed in.
            MensajeError = cCom.GetWord(pTxtError, Nothing)
        End Try


    End Function

    ''' <summary>
    ''' Reads the optional lock columns from the USUARIO row; missing columns give not-blocked, no
    ''' unlock time and zero counters. When ASPX_BLOQUEARPASSWORD is disabled it does nothing and
    ''' leaves the state at its defaults.
    ''' </summary>
    Protected Sub CargarInformacionDeBloqueo(aSel As cSelect_)
        If Not cCom.Habilitado("ASPX_BLOQUEARPASSWORD") Then Return
        ploginStatus_Bloqueado = aSel.CampoBoolSiExiste("BLOQUEADO", False, False)
        BloqueadoHasta = aSel.CampoAlvavexFechaHoraSiExiste("FECHADESBLOQUEO", New cALVAVEXFechaHora())
        ContadorFallos = aSel.CampoNumSiExiste("CONTFALLOS", 0)
        ContadorBloqueos = aSel.CampoNumSiExiste("CONTBLOQUEOS", 0)
    End Sub

    ''' <summary>
    ''' Adds IncrementoContadorErrores to the loaded failure count and either starts a new lock or
    ''' only stores the higher CONTFALLOS. A lock starts when the total reaches
    ''' BlockPassword_Reintentos and no lock is active; for example, with 5 retries and 4 stored
    ''' failures, one more failure locks. It is skipped when lockout is disabled or the DNI is empty
    ''' or non-numeric.
    ''' </summary>
    Protected Sub ActualizarInformacionDeBloqueo(ADNi As String, IncrementoContadorErrores As Integer, ByRef MensajeError As String,
                                                 Desde_ParaLog As String, Datos_ParaLog As String, LugarAcceso_ParaLog As String, TipoAutenticacion_ParaLog As String)
        If Not cCom.Habilitado("ASPX_BLOQUEARPASSWORD") Then Return
        If cUtilCadena.IsNull(ADNi) Then Return
        If Not IsNumeric(ADNi) Then Return

        If ContadorFallos + IncrementoContadorErrores >= BloqueoConfigInfo.BlockPassword_Reintentos And Not Me.Bloqueado Then
            'NUEVO BLOQUEO
            ploginStatus_Bloqueado = True
            ' Starts from an empty time. The Definitivo mode sets none, so FECHADESBLOQUEO stays
            ' NULL and the lock never ends by time.
            BloqueadoHasta = New cALVAVEXFechaHora()
            MensajeError = "¬Usuario ha sido bloqueado"
            ContadorBloqueos += 1

            ' Lock length in minutes, from BlockPassword_TiempoBloqueo_min (T) and the new lock
            ' count n: TiempoFijo gives T, TiempoIncremental gives T*n, and TiempoExponencial
            ' gives T*2^n. With T=30, the third lock lasts 30, 90 or 240 minutes respectively.
            ' Incremental and exponential results are capped at Integer.MaxValue.
            Select Case BloqueoConfigInfo.BlockPassword_ModoBloqueo
                Case eModoBloqueo.TiempoFijo
                    BloqueadoHasta = New cALVAVEXFechaHora(cCom.BaseDatos.Now.AddMinutes(BloqueoConfigInfo.BlockPassword_TiempoBloqueo_min))
                Case eModoBloqueo.TiempoIncremental
                    Dim aux As Long = BloqueoConfigInfo.BlockPassword_TiempoBloqueo_min * ContadorBloqueos
                    If aux > Integer.MaxValue Then aux = Integer.MaxValue
                    BloqueadoHasta = New cALVAVEXFechaHora(cCom.BaseDatos.Now.AddMinutes(aux))
                Case eModoBloqueo.TiempoExponencial
                    Dim aux As Long = BloqueoConfigInfo.BlockPassword_TiempoBloqueo_min
                    For i As Integer = 1 To ContadorBloqueos
                        aux *= 2
                        If aux > Integer.MaxValue Then
                            aux = Integer.MaxValue ' El valor mas alto que me "cabe"
                            Exit For
                        End If
                    Next
                    BloqueadoHasta = New cALVAVEXFechaHora(cCom.BaseDatos.Now.AddMinutes(aux))
            End Select


            ' The lock update writes BLOQUEADO, CONTBLOQUEOS and the unlock time as a yyyyMMddHHmm
            ' number. CONTFALLOS is not written here; EliminarInformacionDeBloqueo zeroes it
            ' later.
            Dim dtoBLOQ As cQueryGen = cCom.BaseDatos.NewQueryGenerator
            dtoBLOQ.TipoOperacion = cQueryGen.eTipoOperacion.NuevoUpdate
            dtoBLOQ.Table = "USUARIO"
            dtoBLOQ.Values.Add(New cQueryGen.cParam2Insert("PB", 1, cQueryGen.eTipoDato.ENtero, "BLOQUEADO"))
            dtoBLOQ.Values.Add(New cQueryGen.cParam2Insert("PCB", ContadorBloqueos, cQueryGen.eTipoDato.ENtero, "CONTBLOQUEOS"))
            If BloqueadoHasta.IsNothing Then
                dtoBLOQ.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull(), "FECHADESBLOQUEO"))
            Else
                dtoBLOQ.Values.Add(New cQueryGen.cParam2Insert("PFB", CLng(BloqueadoHasta.ToString("yyyyMMddHHmm")), cQueryGen.eTipoDato.ENtero, "FECHADESBLOQUEO"))
            End If
            dtoBLOQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(
                                                        New cQueryGen.cExpCol("DNI"), cQueryGen.eTipoCond.IqualThan,
                                                        dtoBLOQ.AddParam(New cQueryGen.cParam("PDNI", CInt(ADNi), cQueryGen.eTipoDato.ENtero))
                                                        )
                                                    )
            dtoBLOQ.Build_And_Execute_Update()

            ' The lock itself is written to history with cCom, with HASTA=Indefinido when there is
            ' no unlock time.
            Me.GuardarHistorialLogin(CLng(Val(ADNi)), Me.cCom, False, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, Nothing, "El Usuario Queda Bloqueado|DNI=" & ADNi & "|HASTA=" & IIf(BloqueadoHasta.IsNothing, "Indefinido", BloqueadoHasta.ToString("yyyyMMddHHmm")), TipoAutenticacion_ParaLog)

        ElseIf IncrementoContadorErrores > 0 Then
            'Contador de Fallos
            Dim dtoBLOQ As cQueryGen = cCom.BaseDatos.NewQueryGenerator
            ' Below the threshold, or while already locked, only the failure count is stored. The
            ' in-memory ContadorFallos is not updated, so a second call on the same instance
            ' starts from the loaded value.
            dtoBLOQ.TipoOperacion = cQueryGen.eTipoOperacion.NuevoUpdate
            dtoBLOQ.Table = "USUARIO"
            dtoBLOQ.Values.Add(New cQueryGen.cParam2Insert("PCF", ContadorFallos + IncrementoContadorErrores, cQueryGen.eTipoDato.ENtero, "CONTFALLOS"))
            dtoBLOQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(
                                                        New cQueryGen.cExpCol("DNI"), cQueryGen.eTipoCond.IqualThan,
                                                        dtoBLOQ.AddParam(New cQueryGen.cParam("PDNI", CInt(ADNi), cQueryGen.eTipoDato.ENtero))
                                                        )
                                                    )
            dtoBLOQ.Build_And_Execute_Update()
        End If

    End Sub

    ''' <summary>
    ''' Clears the lock flag, unlock time and failure count, both in USUARIO and in memory.
    ''' CONTBLOQUEOS is reset only when ResetarContadorDeBloqueos is True; ValidarLogin_XDNI passes
    ''' True after a correct password but False when clearing an expired lock. ContadorBloqueos in
    ''' memory is left unchanged either way.
    ''' </summary>
    Protected Sub EliminarInformacionDeBloqueo(ADNi As String, ResetarContadorDeBloqueos As Boolean)
        If Not cCom.Habilitado("ASPX_BLOQUEARPASSWORD") Then Return

        Dim dtoBLOQ As cQueryGen = cCom.BaseDatos.NewQueryGenerator
        dtoBLOQ.TipoOperacion = cQueryGen.eTipoOperacion.NuevoUpdate
        dtoBLOQ.Table = "USUARIO"
        dtoBLOQ.Values.Add(New cQueryGen.cParam2Insert("PB", 0, cQueryGen.eTipoDato.ENtero, "BLOQUEADO"))
        dtoBLOQ.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull(), "FECHADESBLOQUEO"))
        dtoBLOQ.Values.Add(New cQueryGen.cParam2Insert("PCF", 0, cQueryGen.eTipoDato.ENtero, "CONTFALLOS"))
        If ResetarContadorDeBloqueos Then
            dtoBLOQ.Values.Add(New cQueryGen.cParam2Insert("PCB", 0, cQueryGen.eTipoDato.ENtero, "CONTBLOQUEOS"))
        End If
        dtoBLOQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(
                                                    New cQueryGen.cExpCol("DNI"), cQueryGen.eTipoCond.IqualThan,
                                                    dtoBLOQ.AddParam(New cQueryGen.cParam("PDNI", CInt(ADNi), cQueryGen.eTipoDato.ENtero))
                                                    )
                                                )
        dtoBLOQ.Build_And_Execute_Update()

        ploginStatus_Bloqueado = False
        BloqueadoHasta = New cALVAVEXFechaHora()
        ContadorFallos = 0

    End Sub

    ''' <summary>
    ''' True when a USUARIO row has this DNI and this PASSWORD value, both passed as query
    ''' parameters. Any query error is logged and counts as a wrong password.
    ''' </summary>
    Protected Function pCheckPasword(aDni As Integer, aPass As String) As Boolean
        Try
            Dim Sel As cSelect_
            Dim dtoLogin As cQueryGen = cCom.BaseDatos.NewQueryGenerator
            dtoLogin.Columnas.Add(New cQueryGen.cExp("DNI"))
            dtoLogin.Table = "USUARIO"

            Dim pDNI As New cQueryGen.cParam("ADNI", aDni, cQueryGen.eTipoDato.ENtero)
            Dim pPASS As New cQueryGen.cParam("APASS", aPass, cQueryGen.eTipoDato.Str)
            dtoLogin.Parameters.Add(pDNI)
            dtoLogin.Parameters.Add(pPASS)

            Dim Cond1 As New cQueryGen.cCond(New cQueryGen.cExpCol("DNI"), cQueryGen.eTipoCond.IqualThan, New cQueryGen.cExpParameter(pDNI))
            Dim Cond2 As New cQueryGen.cCond(New cQueryGen.cExpCol("PASSWORD"), cQueryGen.eTipoCond.IqualThan, New cQueryGen.cExpParameter(pPASS))

            dtoLogin.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AndCond
            dtoLogin.WhereCondition.Condiciones.Add(Cond1)
            dtoLogin.WhereCondition.Condiciones.Add(Cond2)
            dtoLogin.DbgInfo = "cLogin|pCheckPasword"
            dtoLogin.DbgTipo = CDebugItem.eTipoCodigo.Funcion_FullMsg

            Sel = dtoLogin.Build_And_Execute_Select

            Dim auxok As Boolean = Not Sel.EOF
            Sel.Close()
            Return auxok

        Catch ex As Exception
            cCom.Log(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the row for the DNI has a null or empty PASSWORD. The test is an OR group of the
    ''' two simple conditions, joined by AND with the DNI match. Errors are logged and return False,
    ''' which closes the password-less path.
    ''' </summary>
    Protected Function pCheckPaswordNull(aDni As Integer) As Boolean
        Try
            Dim Sel As cSelect_

            Dim dtoLogin As cQueryGen = cCom.BaseDatos.NewQueryGenerator
            dtoLogin.Columnas.Add(New cQueryGen.cExp("DNI"))
            dtoLogin.Table = "USUARIO"

            Dim pDNI As New cQueryGen.cParam("ADNI", aDni, cQueryGen.eTipoDato.ENtero)
            dtoLogin.Parameters.Add(pDNI)

            Dim Cond1 As New cQueryGen.cCond(New cQueryGen.cExpCol("DNI"), cQueryGen.eTipoCond.IqualThan, New cQueryGen.cExpParameter(pDNI))
            dtoLogin.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AndCond
            dtoLogin.WhereCondition.Condiciones.Add(Cond1)

            Dim CondPass As New cQueryGen.cBooleanExp
            CondPass.Booleancond = cQueryGen.eBooleanCond.OrCond
            CondPass.Condiciones.Add(cQueryGen._Str2SimpleCond("PASSWORD=NULL"))
            CondPass.Condiciones.Add(cQueryGen._Str2SimpleCond("PASSWORD=''"))
            dtoLogin.WhereCondition.Condiciones.Add(CondPass)

            dtoLogin.DbgInfo = "cLogin|pCheckPaswordNull"
            dtoLogin.DbgTipo = CDebugItem.eTipoCodigo.Funcion_FullMsg

            Sel = dtoLogin.Build_And_Execute_Select
            Dim auxok As Boolean = Not Sel.EOF
            Sel.Close()
            Return auxok

        Catch ex As Exception
            cCom.Log(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets CAMBIARPASSWORD to 0 for the DNI. Every exception, including one from a non-numeric
    ''' DNI, is discarded without logging.
    ''' </summary>
    Public Sub CambioPasswordOk(ByVal StrDni As String)
        Try

            Dim dt As cQueryGen = cCom.BaseDatos.NewQueryGenerator
            dt.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.NuevoUpdate
            dt.Table = "USUARIO"
            Dim PDNI As New cQueryGen.cParam("PDNI", CInt(StrDni), cQueryGen.eTipoDato.ENtero)
            dt.Parameters.Add(PDNI)

            Dim PCAMBIARPASSWORD As New cQueryGen.cParam2Insert("PCAMBIARPASSWORD", 0, cQueryGen.eTipoDato.ENtero, "CAMBIARPASSWORD")
            dt.Values.Add(PCAMBIARPASSWORD)
            dt.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("DNI"), cQueryGen.eTipoCond.IqualThan, New cQueryGen.cExpParameter(PDNI)))
            dt.DbgTipo = CDebugItem.eTipoCodigo.Funcion_FullMsg
            dt.DbgInfo = "cLogin|CambioPasswordOk"
            dt.Build_And_Execute_Update()
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Actualiza la Fecha de caducidad del Pass... habitualmente despues del Cambio de pass
    ''' </summary>
    Public Function ActualizarFechaDeCaducidad(strdni As String) As Boolean

        If NewPassConfigInfo.NewPassword_DiasCaducidad <= 0 Then Return True 'Uno da 0 dias de validez y asume q no caduca
        ' Without a CADUCIDADPASSWORD column the step counts as done; only an empty or non-numeric
        ' DNI returns False.
        If Not cCom.DataModel.Existe("USUARIO", "CADUCIDADPASSWORD") Then Return True

        If cUtilCadena.IsNull(strdni) Or Not IsNumeric(strdni) Then Return False

        ' The new expiry is today's database date without its time, plus the configured days,
        ' stored as a yyyyMMdd integer. For example, with 90 days configured, the stored number is
        ' the date 90 days after today in that form.
        Dim dtActual As Date = (New cALVAVEXFecha(cCom.BaseDatos.Now())).Truncar
        dtActual = dtActual.AddDays(NewPassConfigInfo.NewPassword_DiasCaducidad)

        Dim dt As cQueryGen = cCom.BaseDatos.NewQueryGenerator
        dt.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.NuevoUpdate
        dt.Table = "USUARIO"

        If NewPassConfigInfo.NewPassword_DiasCaducidad = 0 Then
            'Pts si se caduca a 0 dias desde la asignacion la ponemos
            dt.Values.Add(New cQueryGen.cParam2Insert_Expr("PFC", New cQueryGen.cExpNull, cQueryGen.eTipoDato.ENtero, "CADUCIDADPASSWORD"))
        Else
            dt.Values.Add(New cQueryGen.cParam2Insert("PFC", CInt(dtActual.ToString("yyyyMMdd")), cQueryGen.eTipoDato.ENtero, "CADUCIDADPASSWORD"))
        End If

        dt.WhereCondition.Condiciones.Add(New cQueryGen.cCond(
            New cQueryGen.cExpCol("DNI"),
            cQueryGen.eTipoCond.IqualThan,
            dt.AddParam(New cQueryGen.cParam("PDNI", CInt(strdni), cQueryGen.eTipoDato.ENtero))
            ))

        dt.Build_And_Execute_Update()

        Return True

    End Function
#End Region

#Region "Propiedades de seguridad-password"

    ''' <summary>
    ''' Accepts only numeric text. The number is cast to the enum without a range check, so values
    ''' outside the defined members are stored as they are.
    ''' </summary>
    Public Sub Set_TipoPassword(ByVal str As String)
        If Not IsNumeric(str) Then Exit Sub
        pTipoPassword = CInt(str)
    End Sub

    ''' <summary>
    ''' Same numeric-only rule, applied to the log level.
    ''' </summary>
    Public Sub Set_TipoLog(ByVal str As String)
        If Not IsNumeric(str) Then Exit Sub
        pTipoLog = CInt(str)
    End Sub
    ''' <summary>
    ''' Returns AltValue for empty or non-numeric text, otherwise the CInt conversion.
    ''' </summary>
    Private Function pStr2Int(ByVal str As String, ByVal AltValue As Integer) As Integer
        If cUtilCadena.IsNull(str) Or Not IsNumeric(str) Then Return AltValue
        Return CInt(str)
    End Function

#End Region

#Region "Complejidad de Password"

#Region "Config Password"

    ''' <summary>
    ''' Lock durations: Definitivo has no end time, and ActualizarInformacionDeBloqueo computes the
    ''' others from the configured minutes and the lock count.
    ''' </summary>
    Public Enum eModoBloqueo
        Definitivo = 0
        TiempoFijo = 1
        TiempoIncremental = 2
        TiempoExponencial = 3
    End Enum

    ''' <summary>
    ''' Parses ASPX_BLOQUEARPASSWORD text of the form retries|minutes|mode; for example, 3|15|1
    ''' gives 3 retries and a fixed 15-minute lock. Missing or non-numeric parts keep the defaults,
    ''' negative minutes become 0, and the mode is clamped to the Definitivo..TiempoExponencial
    ''' range.
    ''' </summary>
    <Serializable>
    Public Class cBloqueoPassWordCOnfigInfo

        Public Const TIEMPOBLOQUEO_defValue As Long = 30
        Public Const REINTENTOS_defValue As Long = 5

        Public BlockPassword_Reintentos As Integer = REINTENTOS_defValue
        Public BlockPassword_TiempoBloqueo_min As Long = TIEMPOBLOQUEO_defValue
        Public BlockPassword_ModoBloqueo As eModoBloqueo = eModoBloqueo.TiempoIncremental

        Public Sub New(aConfigStr As String)
            If cUtilCadena.IsNull(aConfigStr) Then Return
            Dim aSplitted() As String = aConfigStr.Split("|"c)

            ' An empty string has already returned, so aSplitted(0) always exists here; the later
            ' parts are checked against Length before use.
            If cUtilCadena.IsNotNull(aSplitted(0)) And IsNumeric(aSplitted(0)) Then
                BlockPassword_Reintentos = CInt(aSplitted(0).Trim)
            End If
            If aSplitted.Length > 1 AndAlso (IsNumeric(aSplitted(1)) And cUtilCadena.IsNotNull(aSplitted(1))) Then
                BlockPassword_TiempoBloqueo_min = CInt(aSplitted(1))
                If BlockPassword_TiempoBloqueo_min <= 0 Then
                    BlockPassword_TiempoBloqueo_min = 0
                End If
            End If
            If aSplitted.Length > 2 AndAlso (IsNumeric(aSplitted(2)) And cUtilCadena.IsNotNull(aSplitted(2))) Then
                BlockPassword_ModoBloqueo = CInt(aSplitted(2))
                If BlockPassword_ModoBloqueo > eModoBloqueo.TiempoExponencial Then
                    BlockPassword_ModoBloqueo = eModoBloqueo.TiempoExponencial
                End If
                If BlockPassword_ModoBloqueo < eModoBloqueo.Definitivo Then
                    BlockPassword_ModoBloqueo = eModoBloqueo.Definitivo
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Parses ASPX_DEFAULTNEW, laid out as in the comment below: procedure name, minimum length,
    ''' complexity level and days until expiry. An empty first part keeps NewPassword_ProcName
    ''' empty, which selects the direct UPDATE in pValidarLoginNewPass.
    ''' </summary>
    <Serializable>
    Public Class cNewPassWordCOnfigInfo

        Public NewPassword_LongitudMinima As Integer = 1
        Public NewPassword_NivelDeComplejidad As eComplejidadPassword = eComplejidadPassword.STRENGTH_SHORT
        Public NewPassword_DiasCaducidad As Integer = -1
        Public NewPassword_ProcName As String = String.Empty

        Public Sub New(aConfigStr As String)

            If cUtilCadena.IsNull(aConfigStr) Then Return

            Dim aSplitted() As String = aConfigStr.Split("|"c)
            'ASPX_DEFAULTNEW=Pcn_InsertNuevaPassword|8|4|365
            If cUtilCadena.IsNotNull(aSplitted(0)) Then NewPassword_ProcName = aSplitted(0).Trim

            If aSplitted.Length > 1 AndAlso (IsNumeric(aSplitted(1)) And cUtilCadena.IsNotNull(aSplitted(1))) Then
                NewPassword_LongitudMinima = CInt(aSplitted(1))
                If NewPassword_LongitudMinima <= cLogin.DEFAULT_MAXPASSWORDCHAR Then
                    NewPassword_LongitudMinima = cLogin.DEFAULT_MAXPASSWORDCHAR
                End If
            End If

            ' The complexity level is clamped to the STRENGTH_SHORT..STRENGTH_XSTRONG range.
            If aSplitted.Length > 2 AndAlso (IsNumeric(aSplitted(2)) And cUtilCadena.IsNotNull(aSplitted(2))) Then
                NewPassword_NivelDeComplejidad = CInt(aSplitted(2))
                If NewPassword_NivelDeComplejidad > eComplejidadPassword.STRENGTH_XSTRONG Then
                    NewPassword_NivelDeComplejidad = eComplejidadPassword.STRENGTH_XSTRONG
                End If
                If NewPassword_NivelDeComplejidad < eComplejidadPassword.STRENGTH_SHORT Then
                    NewPassword_NivelDeComplejidad = eComplejidadPassword.STRENGTH_SHORT
                End If
            End If

            ' Any negative day count becomes -1, and ActualizarFechaDeCaducidad treats 0 or less
            ' as no expiry.
            If aSplitted.Length > 3 AndAlso (IsNumeric(aSplitted(3)) And cUtilCadena.IsNotNull(aSplitted(3))) Then
                NewPassword_DiasCaducidad = CInt(aSplitted(3))
                If NewPassword_DiasCaducidad < 0 Then NewPassword_DiasCaducidad = -1
            End If

        End Sub

    End Class

#End Region

#Region "System Value"

    ''' <summary>
    ''' Scores a password by character class, one point each for: any listed letter, both upper- and
    ''' lower-case letters, a digit, and a listed symbol. Examples: abc scores 1 (SHORT), abc1
    ''' scores 2 (WEAK), Abc1 scores 3 (FAIR), Abc1! scores 4 (STRONG). Length is not considered. An
    ''' empty password returns -1, and any exception returns STRENGTH_SHORT.
    ''' </summary>
    Public Shared Function NivelComplejidadPassword(ByVal Pass As String) As eComplejidadPassword
        If cUtilCadena.IsNull(Pass) Then Return CType(-1, eComplejidadPassword)

        Try

            Dim NumeroCar As String = "1234567890"
            Dim LetrasMayCar As String = "ABCDEFGHIJKLMNÑOPQRSTUVWXYZÇÁÉÍÓÚÀÈÌÒÙÄËÏÖÜÂÊÎÔÛ"
            ' The lower-case set is derived with ToLower, so the accented letters and Ñ count in
            ' both case checks; characters outside all the sets add no points.
            Dim LetrasMinCar As String = LetrasMayCar.ToLower
            Dim LetrasCar As String = LetrasMayCar & LetrasMinCar
            Dim Simbolos As String = "_-!|""@3·#$~¬%&/\()=?¿'`¡[]+*Çç{}:.;,<> "

            Dim hayMay As Boolean = False
            Dim hayMin As Boolean = False
            Dim hayNum As Boolean = False
            Dim hayLet As Boolean = False
            Dim haySimbolos As Boolean = False

            Dim nComplejidad As Integer
            For i As Integer = 0 To Pass.Length - 1
                Dim achar As Char = Pass.ToCharArray()(i)
                If NumeroCar.IndexOf(achar) >= 0 Then hayNum = True
                If LetrasCar.IndexOf(achar) >= 0 Then hayLet = True
                If Simbolos.IndexOf(achar) >= 0 Then haySimbolos = True
                If LetrasMayCar.IndexOf(achar) >= 0 Then hayMay = True
                If LetrasMinCar.IndexOf(achar) >= 0 Then hayMin = True
            Next

            nComplejidad = IIf(hayLet, 1, 0) + IIf(hayMay And hayMin, 1, 0) + IIf(hayNum, 1, 0) + IIf(haySimbolos, 1, 0)

            If nComplejidad > 4 Then
                Return eComplejidadPassword.STRENGTH_XSTRONG
            ElseIf nComplejidad = 4 Then
                Return eComplejidadPassword.STRENGTH_STRONG
            ElseIf nComplejidad = 3 Then
                Return eComplejidadPassword.STRENGTH_FAIR
            ElseIf nComplejidad = 2 Then
                Return eComplejidadPassword.STRENGTH_WEAK
            Else
                Return eComplejidadPassword.STRENGTH_SHORT
            End If

        Catch ex As Exception
            Return eComplejidadPassword.STRENGTH_SHORT
        End Try

    End Function

#End Region

#End Region

End Class
