' Manages access tokens stored as rows of SYS_TOKENACCESOS. Shared creator functions insert a row
' with a GUID key, creation time, expiry and access count, and instances read a row back, validate
' it, and record use or disable it. The usual path is New with a key, then Load (which selects the
' row and hands it to LoadByRow), then Validar, then SetUsoToken or DeshabilitarToken; each update
' matches the row by its TOKEN column. cTokenWebSeal inserts its own short-lived row and skips the
' action check, while cTokenParametros treats a row as one parameter string.
Imports System.Web
Imports System.Web.SessionState
Imports _Comunes

''' <summary>
''' Los tokens que se generan y validan mediante esta clase, se utilizan mayoritariamente en la autenticación de comunicación entre servidores
''' Por tanto no habŕa sesión obtenida por login, y el token representaŕa al contrato sobre el que se ejecutan las operaciones.
''' Lo habitual serái que el usuario no necesite volver a introducir usuario y contraseña cada vez que se quiera ejecutar la acción
''' </summary>
<Serializable()> Public Class cToken
    Inherits cClaseBaseConCCom

#Region " ErrCodes "
    ''' <summary>
    ''' These codes are what Load and Validar write into their ByRef message parameters, so callers
    ''' can compare the returned text against these constants.
    ''' </summary>
    Public Const ErrCode_TokenNoExiste As String = "¬TOKENCONTROL No Existe"
    Public Const ErrCode_TokenMalFormado As String = "¬TOKENCONTROL Mal Formado"
    Public Const ErrCode_TokenNoSoportado As String = "¬TOKENCONTROL Tipo de token no soportado"
    Public Const ErrCode_TokenAccionNoSoportada As String = "¬TOKENCONTROL Tipo de acción no soportada"
    Public Const ErrCode_TokenAccesoNoPermitido As String = "¬TOKENCONTROL Acceso no permitido"
    Public Const ErrCode_TokenCaducado As String = "¬TOKENCONTROL Caducado"
    Public Const ErrCode_TokenInactivo As String = "¬TOKENCONTROL Inactivo"
    Public Const ErrCode_TokenDeshabilitado As String = "¬TOKENCONTROL Deshabilitado"
    Public Const ErrCode_URLNoValida As String = "¬TOKENCONTROL Acceso a url no permitido"
    Public Const ErrCode_URLFalloBD As String = "¬TOKENCONTROL Fallo al conectar con base de datos"

    Public Const Msj_TokenSinResultado As String = "¬TOKENCONTROL La función ha finalizado sin devolver ningún resultado"

    Public Const ErrCode_ErrorGenerarToken As String = "¬TOKENCONTROL Error al Generar el token"
    Public Const ErrCode_parametroErroneo As String = "¬TOKENCONTROL Bloque de parametros erroneo"
    Public Const ErrCode_CampoNosoportaFirma As String = "¬El Campo Archivo no está configurado para firma digital"
    Public Const ErrCode_FaltaInfoDocFirma As String = "¬Faltan los documentos de firma, o el formato del XML de firma no es correcto"
#End Region
    'Estos son los tipos que habrá en la tabla ASPX_Core_Util.SYS_TokenAcesos
    Public Enum TiposDeAutenticacion
        ''' <summary>
        ''' El token concede acceso con identificación del agente y contrato autenticado con un token de tipo 2
        ''' </summary>
        Nunca = 0
        ''' <summary>
        ''' El token no requiere autenticar, sino tampoco si hay sesión valida
        ''' </summary>
        No_Autenticar_Si_Hay_Sesion_Abierta = 1
        ''' <summary>
        ''' El token conceden el acceso después de autenticar usuario con otro token
        ''' </summary>
        Siempre = 2
        ''' <summary>
        ''' Para tokens cuyos parametros se encuentran en la tabla Aspx_App_General Def, deberán autenticar exp
        ''' </summary>
        TokenParametros = 3
        ''' <summary>
        ''' El token no requiere autenticar, pero sí que el Diccionario de Valores utilice como datos del usuario los del contrato asociado a este
        ''' <para>Requiere que el contrato esté identificado (IdContrato>0)</para>
        ''' </summary>
        Forzar_Cambio_Password = 4
        ''' <summary>
        ''' cToken.Desarrollo
        ''' <para>Si CIBERII soporta AUTH:DESARROLLO=TRUE, el usuario será el usuario de desarrollo con el mismo idioma que este contrato (requiere que el contrato esté identificado)</para>
        ''' </summary>
        Desarrollo = 5
        ''' <summary>
        ''' LoadByRow keeps the stored value 6 as OAuthToken, while unlisted values such as 2, 3 or
        ''' 7 are all mapped to Siempre.
        ''' </summary>
        OAuthToken = 6
    End Enum

    'Estos son los campos de la tabla Aspx_Core_Util.SYS_TokenAcesos
    Public ClaveToken As String = String.Empty
    ''' <summary>
    ''' Held as text, but CrearToken and GenerarToken pass it through CInt before inserting, so it
    ''' must be numeric there.
    ''' </summary>
    Public Contrato As String = String.Empty
    ''' <summary>
    ''' Stays Siempre until LoadByRow assigns it from the AUTENTICAR column.
    ''' </summary>
    Protected pAutenticar As TiposDeAutenticacion = TiposDeAutenticacion.Siempre
    Public Habilitado As Boolean = False
    ''' <summary>
    ''' Validar rejects only exactly 0, so a count of -1, which the creators store for negative
    ''' input, passes that check.
    ''' </summary>
    Protected pNumeroDeAccesos As Integer = 0
    ''' <summary>
    ''' These are only assigned in LoadByRow, so Validar needs Load or LoadByRow to have run first.
    ''' </summary>
    Public FechaAlta As cALVAVEXFecha
    Public FechaCaducidad As cALVAVEXFecha
    Public IdAsociado As String = String.Empty
    Public IdEtiqueta As String = String.Empty
    Public Accion As String = String.Empty
    Protected pAccesoCompleto As Boolean = False
    Public Datos As String = String.Empty

    Public Sub New(ByVal aCom As cComunArea, ByVal aClave As String)
        MyBase.New(aCom)
        ClaveToken = aClave
    End Sub

    Protected Overridable Function pDefHorasValidez() As Integer
        ' Returns the hours used by Validar to derive an expiry when the row has no
        ' FECHACADUCIDAD, with 48 as the fallback passed to the config lookup.
        Return Me.MiCom.Get_ConfigValue2LongValue("ASPX_DEFTOKEN", 48)
    End Function

    Public Overridable ReadOnly Property Autenticar() As cToken.TiposDeAutenticacion
        Get
            Return pAutenticar
        End Get
    End Property

    Public Overridable Property NumeroDeAccesos() As Integer
        Get
            Return pNumeroDeAccesos
        End Get
        Set(ByVal value As Integer)
            pNumeroDeAccesos = value
        End Set
    End Property

    ''' <summary>
    ''' Indica si, además de identificar al agente y el usuario, el token tiene el acceso completo o si solo está pensado para acceder a puntos muy determinados
    ''' </summary>
    Public Overridable ReadOnly Property AccesoCompleto() As Boolean
        Get
            Return pAccesoCompleto
        End Get
    End Property

    Public Overridable Function Load(ByRef aErrcode As String) As Boolean
        Try
            ' Fails before touching the database when no key was given to the constructor.
            If cUtilCadena.IsNull(ClaveToken) Then
                aErrcode = ErrCode_TokenNoExiste
                Return False
            End If

            ' Fetches the row whose TOKEN column equals the key. No row at all is reported the
            ' same way as a blank key.
            Dim Sel As cSelect_ = BaseDatos.Select_AllColumnsXId("SYS_TOKENACCESOS", -1, "TOKEN", ClaveToken, cQueryGen.eTipoDato.Str, -1, CDebugItem.eTipoCodigo.versioncf, DbgInfo("Load"))
            If Sel.EOF Then
                aErrcode = ErrCode_TokenNoExiste
                Return False
            End If

            If LoadByRow(Sel, aErrcode) Then
                Return True
            Else
                ' Produces the malformed code, followed by a colon, a line break and any code
                ' LoadByRow set. When LoadByRow failed through its own exception handler, it sets
                ' no code, so only the malformed text remains.
                aErrcode = ErrCode_TokenMalFormado & IIf(cUtilCadena.IsNull(aErrcode), "", ":" & vbCrLf & aErrcode)
                Return False
            End If
        Catch ex As Exception
            ' On an exception aErrcode keeps whatever it held, and the function returns False.
            TrataError(ex, "Load", "", False)
            Return False
        End Try
    End Function

    Public Overridable Function LoadByRow(ByVal Sel As cSelect_, ByRef aErrcode As String) As Boolean
        Try
            Me.ClaveToken = Sel.Campo("token").ToString
            Me.Contrato = Sel.Campo("contrato").ToString
            ' A missing AUTENTICAR column defaults to 1. For example, a stored 3 falls to Case
            ' Else and becomes Siempre here, which is why cTokenParametros reassigns it
            ' afterwards.
            Select Case CInt(Sel.CampoNumSiExiste("autenticar", CInt(TiposDeAutenticacion.No_Autenticar_Si_Hay_Sesion_Abierta)))
                Case TiposDeAutenticacion.Nunca
                    Me.pAutenticar = TiposDeAutenticacion.Nunca
                Case TiposDeAutenticacion.No_Autenticar_Si_Hay_Sesion_Abierta
                    Me.pAutenticar = TiposDeAutenticacion.No_Autenticar_Si_Hay_Sesion_Abierta
                Case TiposDeAutenticacion.Forzar_Cambio_Password
                    Me.pAutenticar = TiposDeAutenticacion.Forzar_Cambio_Password ' Siempre tiene que ser con acceso completo
                Case TiposDeAutenticacion.Desarrollo
                    Me.pAutenticar = TiposDeAutenticacion.Desarrollo
                Case TiposDeAutenticacion.OAuthToken
                    Me.pAutenticar = TiposDeAutenticacion.OAuthToken
                Case Else
                    Me.pAutenticar = TiposDeAutenticacion.Siempre
            End Select
            Me.Habilitado = CBool(Sel.CampoBoolSiExiste("habilitado", True, False))
            ' A missing NUMERODEACCESOS column defaults to a count of 1.
            Me.pNumeroDeAccesos = CInt(Sel.CampoNumSiExiste("numerodeaccesos", 1))

            ' A null date is wrapped rather than left as Nothing, so Validar can test IsNothing on
            ' these fields.
            Me.FechaAlta = New cALVAVEXFecha(Sel.CampoFecha("fechaalta", Nothing))
            Me.FechaCaducidad = New cALVAVEXFecha(Sel.CampoFecha("fechacaducidad", Nothing))

            Me.IdAsociado = Sel.Campo("idasociado").ToString
            Me.IdEtiqueta = Sel.Campo("idetiqueta").ToString
            Me.Accion = Sel.Campo("accion").ToString
            Me.pAccesoCompleto = CBool(Sel.CampoBoolSiExiste("accesocompleto", False, False))
            Return True
        Catch ex As Exception
            TrataError(ex, "LoadByRow", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks run in a fixed order, and the first failure sets Mensaje and returns False. The order
    ''' is: the config switch, the access count, the enabled flag, the key, the action check, then
    ''' the dates, and finally the contract rule for types 4 and 0.
    ''' </summary>
    Public Overridable Function Validar(ByRef Mensaje As String) As Boolean
        Try
            Mensaje = String.Empty

            ' The same ASPX_DEFTOKEN entry gates every token and also supplies the default
            ' validity hours.
            If Not MiCom.Habilitado("ASPX_DEFTOKEN") Then
                Mensaje = ErrCode_TokenAccesoNoPermitido
                Return False
            End If

            If Me.NumeroDeAccesos = 0 Then
                Mensaje = ErrCode_TokenCaducado
                Return False
            End If
            If Not Me.Habilitado Then
                Mensaje = ErrCode_TokenDeshabilitado
                Return False
            End If

            If cUtilCadena.IsNull(Me.ClaveToken) Then
                Mensaje = ErrCode_TokenMalFormado
                Return False
            End If

            ' Overridable hook. Subclasses replace it to drop the action requirement.
            If Not pAuxValidarAccion(Mensaje) Then
                Return False
            End If


            ' A row must carry at least one date. When only the creation date exists, the expiry
            ' is derived from it, for example a creation time of 10:00 plus 48 hours gives 10:00
            ' two days later. This assignment changes the instance.
            If Me.FechaAlta.IsNothing And Me.FechaCaducidad.IsNothing Then
                Mensaje = ErrCode_TokenMalFormado
                Return False
            ElseIf Me.FechaCaducidad.IsNothing Then
                Me.FechaCaducidad = New cALVAVEXFecha(Me.FechaAlta.Fecha.AddHours(Me.pDefHorasValidez))
            End If

            ' Uses the database clock rather than the local one, matching the GETDATE values
            ' written by the creators.
            Dim Ahora As DateTime = BaseDatos.Now
            If Me.FechaCaducidad.Fecha < Ahora Then
                Mensaje = ErrCode_TokenCaducado
                Return False
            End If

            If Not Me.FechaAlta.IsNothing Then
                ' A negative minute difference means the creation date is later than now. For
                ' example, if creation is 12:05 and now is 12:00, the difference is -5, so the
                ' token is rejected as malformed.
                If DateAndTime.DateDiff(DateInterval.Minute, Me.FechaAlta.Fecha, Ahora) < 0 Then
                    Mensaje = ErrCode_TokenMalFormado
                    Return False
                End If
            End If

            ' Types Forzar_Cambio_Password and Nunca both require a contract on the row.
            If Me.Autenticar = TiposDeAutenticacion.Forzar_Cambio_Password And cUtilCadena.IsNull(Me.Contrato) Then
                Mensaje = ErrCode_TokenMalFormado
                Return False
            End If
            If Me.Autenticar = TiposDeAutenticacion.Nunca And cUtilCadena.IsNull(Me.Contrato) Then
                Mensaje = ErrCode_TokenMalFormado
                Return False
            End If
            Return True
        Catch ex As Exception
            ' Any exception, such as the date fields never having been loaded, ends validation
            ' with False and Mensaje possibly empty.
            TrataError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Type Forzar_Cambio_Password always passes this check. Any other type needs at least one of
    ''' IdEtiqueta, Accion or AccesoCompleto to be set.
    ''' </summary>
    Protected Overridable Function pAuxValidarAccion(ByRef Mensaje As String) As Boolean
        If Me.Autenticar = TiposDeAutenticacion.Forzar_Cambio_Password Then
            Return True
        ElseIf cUtilCadena.IsNull(Me.IdEtiqueta) And cUtilCadena.IsNull(Me.Accion) And Not Me.AccesoCompleto Then
            Mensaje = ErrCode_TokenMalFormado
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Se desactivan los token generados. Excepción producida por el tiempo de vida o el numero de accesos realizados.
    ''' </summary>
    Public Function DeshabilitarToken() As Boolean
        Try
            'Deshabilitar Token
            Habilitado = False
            Dim QUpdate As cQueryGen = BaseDatos.NewQueryGenerator
            QUpdate.TipoOperacion = cQueryGen.eTipoOperacion.Update

            QUpdate.Table = "SYS_TOKENACCESOS"
            ' Writes 0 to HABILITADO on the row matched by TOKEN, which makes later Validar calls
            ' on a reloaded token fail with the disabled code.
            QUpdate.Values.Add(New cQueryGen.cParam2Insert("PH", 0, 1, "HABILITADO"))
            QUpdate.Parameters.Add(New cQueryGen.cParam("PT", ClaveToken, 3))
            QUpdate.WhereCondition.Condiciones.Add(New cQueryGen.cCond("TOKEN", cQueryGen.eTipoCond.igual, New cQueryGen.cExpParameter(QUpdate.BuscaParam("PT"))))

            QUpdate.DbgTipo = CDebugItem.eTipoCodigo.versioncf
            QUpdate.DbgInfo = DbgInfo("DeshabilitarToken", ClaveToken)

            QUpdate.Build_And_Execute_Update()

            Return True
        Catch ex As Exception
            ' No Return on this path, so the function yields the default False.
            TrataError(ex.Message, "DeshabilitarToken")
        End Try
    End Function

    Public Sub SetUsoToken()
        Try
            ' Lowers the in-memory count unconditionally, so a -1 count becomes -2 here even
            ' though the row itself is not changed.
            NumeroDeAccesos = NumeroDeAccesos - 1

            Dim QUpdate As cQueryGen = BaseDatos.NewQueryGenerator
            QUpdate.TipoOperacion = cQueryGen.eTipoOperacion.Update

            QUpdate.Table = "SYS_TOKENACCESOS"
            ' The decrement is computed in SQL from the stored value, not from the in-memory
            ' count.
            QUpdate.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExp("NUMERODEACCESOS-1"), "NUMERODEACCESOS"))
            QUpdate.Parameters.Add(New cQueryGen.cParam("PT", ClaveToken, 3))
            QUpdate.WhereCondition.Booleancond = 2
            QUpdate.WhereCondition.Condiciones.Add(New cQueryGen.cCond("TOKEN", cQueryGen.eTipoCond.igual, New cQueryGen.cExpParameter(QUpdate.BuscaParam("PT"))))
            ' Together with the TOKEN match, this condition keeps the row from dropping below 0
            ' and leaves rows with -1 untouched.
            QUpdate.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("NUMERODEACCESOS > 0"))

            QUpdate.DbgTipo = CDebugItem.eTipoCodigo.versioncf
            QUpdate.DbgInfo = DbgInfo("SetUsoToken", ClaveToken)

            QUpdate.Build_And_Execute_Update()

        Catch ex As Exception
            ' Errors are only reported, and the caller gets no signal that the row was not
            ' updated.
            TrataError(ex.Message, "SetUsoToken")
        End Try
    End Sub

    Shared Function CrearToken(ByRef aCom As cComunArea, _
                                      ByVal Contrato As String, _
                                      ByVal Autenticar As cToken.TiposDeAutenticacion, _
                                      ByVal AccesoCompleto As Boolean, _
                                      ByVal Habilitado As Boolean, _
                                      ByVal NumeroDeAccesos As Integer, _
                                      ByVal DuracionEnMinutos As Integer, _
                                      ByVal IdEtiqueta As String, _
                                      ByVal IdValor As String, _
                                      ByVal Accion As String _
                                      ) As String
        ' Any negative count is stored as -1 and a negative duration is stored as 0; a duration of
        ' 0 makes the expiry equal to the creation time.
        NumeroDeAccesos = IIf(NumeroDeAccesos < 0, -1, NumeroDeAccesos)
        DuracionEnMinutos = IIf(DuracionEnMinutos < 0, 0, DuracionEnMinutos)
        If cUtilCadena.IsNull(Contrato) Then
            ' A blank contract falls back to the current context's contract id.
            Contrato = aCom.MiContratoId.ToString
        End If

        ' Converts minutes to the seconds expected by ADD_SECOND. For example, 30 minutes gives
        ' 1800 seconds added to GETDATE.
        Dim Segundos As Integer = DuracionEnMinutos * 60
        Dim Clave As String = aCom.BaseDatos.NewGUID()
        Dim QInsert As cQueryGen = aCom.BaseDatos.NewQueryGenerator
        QInsert.TipoOperacion = cQueryGen.eTipoOperacion.Insert

        QInsert.Table = "SYS_TOKENACCESOS"
        QInsert.Values.Add(New cQueryGen.cParam2Insert("PTOKEN", Clave, 3, "TOKEN"))
        ' CInt throws on a non-numeric contract. There is no handler in this function, so the
        ' exception reaches the caller and no row is inserted.
        QInsert.Values.Add(New cQueryGen.cParam2Insert("PCONTRATO", CInt(Contrato), 1, "CONTRATO"))
        QInsert.Values.Add(New cQueryGen.cParam2Insert("PAUTENTICAR", CInt(Autenticar), 1, "AUTENTICAR"))
        QInsert.Values.Add(New cQueryGen.cParam2Insert("PACCESOCOMPLETO", IIf(AccesoCompleto, 1, 0), 1, "ACCESOCOMPLETO"))
        QInsert.Values.Add(New cQueryGen.cParam2Insert("PHABILITADO", IIf(Habilitado, 1, 0), 1, "HABILITADO"))
        QInsert.Values.Add(New cQueryGen.cParam2Insert("PNUMERODEACCESOS", NumeroDeAccesos, 1, "NUMERODEACCESOS"))
        QInsert.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("GETDATE"), "FECHAALTA"))
        Dim AddSeg As New cQueryGen.cExpFuncion("ADD_SECOND")
        AddSeg.ParametrosDeFuncion.Add(New cQueryGen.cExp(Segundos))
        AddSeg.ParametrosDeFuncion.Add(New cQueryGen.cExpFuncion("GETDATE"))
        QInsert.Values.Add(New cQueryGen.cParam2Insert_Expr(AddSeg, "FECHACADUCIDAD"))
        ' IDETIQUETA is written only when the value is numeric, and IDASOCIADO only when it is
        ' non-empty. ACCION is always written.
        If Not cUtilCadena.IsNull(IdEtiqueta) AndAlso IsNumeric(IdEtiqueta) Then
            QInsert.Values.Add(New cQueryGen.cParam2Insert("PIDETIQUETA", CInt(IdEtiqueta), 1, "IDETIQUETA"))
        End If
        If Not cUtilCadena.IsNull(IdValor) Then
            QInsert.Values.Add(New cQueryGen.cParam2Insert("PIDASOCIADO", IdValor, 3, "IDASOCIADO"))
        End If
        QInsert.Values.Add(New cQueryGen.cParam2Insert("PACCION", Accion, 3, "ACCION"))

        QInsert.DbgTipo = CDebugItem.eTipoCodigo.versioncf
        QInsert.DbgInfo = "cToken|CrearToken(" & Clave & ")"

        QInsert.Build_And_Execute_Insert()

        ' The returned GUID is the only handle to the new row; it is the key a later New plus Load
        ' needs.
        Return Clave
    End Function
End Class

''' <summary>
''' Estos son los tokens que se generan cuando un usuario anónimo accede a una aplicación publicada en la WEB
''' Deducen automáticament un '<seg>' que identifica al usuario asociado al contrato genérico-anónimo.
''' Autentica con "HTTP_IV_USER" del compoente WEBSEAL
''' </summary>
Public Class cTokenWebSeal
    Inherits cToken

    ''' <summary>
    ''' Text written into the ACCION column by GenerarToken.
    ''' </summary>
    Protected pServerInfo As String = String.Empty

    Public Sub New(ByVal aCom As cComunArea, ByVal aServerInfo As String)
        ' Starts with an empty key, so Load fails with the missing-token code until GenerarToken
        ' sets ClaveToken.
        MyBase.New(aCom, String.Empty)
        pServerInfo = aServerInfo
    End Sub

    ''' <summary>
    ''' Contrato must already hold a numeric string before this call. It is empty after
    ''' construction, and CInt on it would throw, which the handler below turns into False.
    ''' </summary>
    Public Function GenerarToken() As Boolean
        Try
            'Chequear si se utilizan estos tokens
            If Not Me.MiCom.Habilitado("ASPX_DEFWSCONTROL") Then
                Return False
            End If

            'Generar Token en Bd para someterlo a validación en webseal
            Dim SegsValidez As Integer = Me.MiCom.Get_ConfigValue2LongValue("ASPX_DEFWSCONTROL", 16)
            If SegsValidez < 0 Then SegsValidez = 0

            Dim Clave As String = Me.BaseDatos.NewGUID()
            Dim QInsert As cQueryGen = Me.BaseDatos.NewQueryGenerator()
            QInsert.TipoOperacion = cQueryGen.eTipoOperacion.Insert
            QInsert.Table = "SYS_TOKENACCESOS"
            QInsert.Values.Add(New cQueryGen.cParam2Insert("PTOKEN", Clave, 3, "TOKEN"))
            QInsert.Values.Add(New cQueryGen.cParam2Insert("PCONTRATO", CInt(Me.Contrato), 1, "CONTRATO"))
            ' The row is written with AUTENTICAR 1, no full access, enabled, and an access count
            ' of -1, which Validar's zero check never rejects.
            QInsert.Values.Add(New cQueryGen.cParam2Insert("PAUTENTICAR", 1, 1, "AUTENTICAR"))
            QInsert.Values.Add(New cQueryGen.cParam2Insert("PACCESOCOMPLETO", 0, 1, "ACCESOCOMPLETO"))
            QInsert.Values.Add(New cQueryGen.cParam2Insert("PHABILITADO", 1, 1, "HABILITADO"))
            QInsert.Values.Add(New cQueryGen.cParam2Insert("PNUMERODEACCESOS", -1, 1, "NUMERODEACCESOS"))
            QInsert.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("GETDATE"), "FECHAALTA"))
            Dim AddSeg As cQueryGen.cExpFuncion = New cQueryGen.cExpFuncion("ADD_SECONDS")
            AddSeg.ParametrosDeFuncion.Add(New cQueryGen.cExp(SegsValidez))
            AddSeg.ParametrosDeFuncion.Add(New cQueryGen.cExpFuncion("GETDATE"))
            QInsert.Values.Add(New cQueryGen.cParam2Insert_Expr(AddSeg, "FECHACADUCIDAD"))
            ' The server info, as returned by cUtilCadena.SQL with the arguments False and 3000,
            ' becomes the stored action.
            QInsert.Values.Add(New cQueryGen.cParam2Insert("PACCION", cUtilCadena.SQL(Me.pServerInfo, False, 3000), 3, "ACCION"))
            QInsert.DbgTipo = CDebugItem.eTipoCodigo.versioncf
            QInsert.DbgInfo = "cTokenWebSeal|GenerarToken(" & Clave & ")"

            QInsert.Build_And_Execute_Insert()
            ' The key is assigned only after the insert has run, so a failed insert leaves
            ' ClaveToken empty.
            ClaveToken = Clave

            Return Not cUtilCadena.IsNull(Me.ClaveToken)
        Catch ex As Exception
            Me.TrataError(ex, "GenerarToken")
            Return False
        End Try
    End Function

    Protected Overrides Function pAuxValidarAccion(ByRef Mensaje As String) As Boolean
        ' These tokens carry server info in Accion instead of an action or label, so the base
        ' check is skipped.
        Return True
    End Function

End Class

<Serializable()> Public Class cTokenParametros
    Inherits cToken
    Protected pUtilizado As Boolean = False

    Public Sub New(ByVal aCom As cComunArea, ByVal aToken As String)
        MyBase.New(aCom, aToken)
    End Sub

    ''' <summary>
    ''' Always False here, whatever the row's ACCESOCOMPLETO column holds.
    ''' </summary>
    Public Overrides ReadOnly Property AccesoCompleto() As Boolean
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property Contenido() As String
        Get
            ' Exposes the parameter string that CrearTokenParametros stored in the ACCION column.
            Return Me.Accion
        End Get
    End Property


    Public Overrides Function LoadByRow(ByVal Sel As _Comunes.cSelect_, ByRef aErrcode As String) As Boolean
        Try
            If Not MyBase.LoadByRow(Sel, aErrcode) Then
                Return False
            End If
            ' Overrides the base mapping, which would have turned the stored 3 into Siempre.
            Me.pAutenticar = TiposDeAutenticacion.TokenParametros
            ' A positive count is capped at one use. For example, a row with 5 loads as 1, while
            ' -1 and 0 are kept as they are.
            If Me.pNumeroDeAccesos > 0 Then Me.pNumeroDeAccesos = 1
            IdAsociado = String.Empty
            IdEtiqueta = String.Empty
            Me.pAccesoCompleto = False
            Return True
        Catch ex As Exception
            TrataError(ex, "LoadByRow", "", False)
            Return False
        End Try
    End Function

    Protected Overrides Function pAuxValidarAccion(ByRef Mensaje As String) As Boolean
        'estos tokens no requieren acción
        Return True
    End Function

    Public Shared Function CrearTokenParametros(ByRef aCom As cComunArea, ByVal IdValor As String, ByVal CadenaDeParametros As String, ByVal Duracion As Integer, ByVal NumeroDeAccesos As Integer) As String
        ' Negative counts become -1, as in CrearToken. The duration is not clamped, and it goes
        ' directly into the seconds argument, so 90 means an expiry 90 seconds after creation.
        NumeroDeAccesos = IIf(NumeroDeAccesos < 0, -1, NumeroDeAccesos)
        Dim Clave As String = aCom.BaseDatos.NewGUID()
        Dim QInsert As cQueryGen = aCom.BaseDatos.NewQueryGenerator
        QInsert.TipoOperacion = cQueryGen.eTipoOperacion.Insert

        QInsert.Table = "SYS_TOKENACCESOS"
        QInsert.Values.Add(New cQueryGen.cParam2Insert("PTOKEN", Clave, 3, "TOKEN"))
        ' The contract always comes from the current context, and the type is always
        ' TokenParametros.
        QInsert.Values.Add(New cQueryGen.cParam2Insert("PCONTRATO", aCom.MiContratoId, 1, "CONTRATO"))
        QInsert.Values.Add(New cQueryGen.cParam2Insert("PAUTENTICAR", CInt(TiposDeAutenticacion.TokenParametros), 1, "AUTENTICAR"))
        QInsert.Values.Add(New cQueryGen.cParam2Insert("PACCESOCOMPLETO", 0, 1, "ACCESOCOMPLETO"))
        QInsert.Values.Add(New cQueryGen.cParam2Insert("PHABILITADO", 1, 1, "HABILITADO"))
        QInsert.Values.Add(New cQueryGen.cParam2Insert("PNUMERODEACCESOS", NumeroDeAccesos, 1, "NUMERODEACCESOS"))
        QInsert.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("GETDATE"), "FECHAALTA"))
        Dim AddSeg As New cQueryGen.cExpFuncion("ADD_SECOND")
        AddSeg.ParametrosDeFuncion.Add(New cQueryGen.cExp(Duracion))
        AddSeg.ParametrosDeFuncion.Add(New cQueryGen.cExpFuncion("GETDATE"))
        QInsert.Values.Add(New cQueryGen.cParam2Insert_Expr(AddSeg, "FECHACADUCIDAD"))
        ' The whole parameter string is stored in ACCION, where the Contenido property reads it
        ' back.
        QInsert.Values.Add(New cQueryGen.cParam2Insert("PACCION", CadenaDeParametros, 3, "ACCION"))

        QInsert.DbgTipo = CDebugItem.eTipoCodigo.versioncf
        QInsert.DbgInfo = "cTokenParametros|CrearTokenParametros(" & Clave & ")"

        QInsert.Build_And_Execute_Insert()

        Return Clave
    End Function
End Class
