' Loads, decrypts and validates a license, then checks the running installation against the
' license's limits. A license comes either from a SYS_VERSION row (cLicInfo) or from a file under
' the session application path (cLicInfoXInstalacion). Its encrypted text is decrypted into an XML
' element whose attributes fill a cLDetail. ComprobarValidezDeLicencia runs the sequence: read the
' text, decode it, compare the server identifiers with those recorded in the request, then let
' cLicValoresProyecto count database usage and check the expiry date. Flags set at each stage feed
' LicenciaTodoOk, and a fully successful run is cached so later calls return at once.
#Region "Imports"
Imports System
Imports DSO = System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Drawing
Imports System.IO
Imports System.Xml
Imports _Comunes
Imports _Comunes.cGlobales
Imports _Comunes.cUtilCadena
Imports _Comunes.cUtilArf
Imports _Comunes.cMensajes
Imports _Comunes.cFicheros
Imports _UtilCr.cUtilCr
Imports _UtilDll
Imports _UtilDll.cDir
Imports _UtilDll.cFicheroTXT
Imports _PWResources
Imports Microsoft.JScript
#End Region

#Region "Clase cLicInfo"

<Serializable> _
Public Class cLicInfo
    Inherits cLicRequest

#Region "Clases internas"
    ''' <summary>
    ''' Holds the decoded license terms. DesenredaDatosLicencia fills it from XML attributes, and
    ''' NoLicencia fills it with empty-license values.
    ''' </summary>
    <Serializable> _
    Public Class cLDetail
        Public Nombre As String = strEmpty
        Public Descripcion As String = strEmpty
        ''' <summary>
        ''' A negative value switches off the matching check in ValidarLimitesDelProyecto. Zero
        ''' still checks, so any counted row breaches it.
        ''' </summary>
        Public ProcesosAnio As Int32 = 0
        Public Usuarios As Int32 = 0
        Public Fases As Int32 = 0
        Public Observaciones As String = strEmpty
        ''' <summary>
        ''' Server identifiers captured when the license was requested, parsed by
        ''' cLServerInfo.LoadText during ValidarLicencia.
        ''' </summary>
        Public RequestInfo As String = strEmpty
        Public RequestIdentif As String = strEmpty
        ''' <summary>
        ''' Per-project is also the fallback DesenredaDatosLicencia uses when the tipov attribute is
        ''' absent.
        ''' </summary>
        Public TipoLicenciamiento As eTipoDeLicenciamiento = eTipoDeLicenciamiento.LicenciamientoXProyecto
        Public Licenciante As String = strEmpty
        Public UsuarioFinal As String = strEmpty
        Public MailLicenciante As String = strEmpty
        Public MailUsuarioFinal As String = strEmpty
        Public CondicionesDeUso As String = strEmpty
        ''' <summary>
        ''' Built from the integer flimit attribute. When it reports IsNothing,
        ''' ValidarLimitesDelProyecto skips the expiry check.
        ''' </summary>
        Public FechaLimite As New cALVAVEXFecha


        ''' <summary>
        ''' Builds a GetWord-style key from the enum member name, prefixed with "¬" like the other
        ''' keys in this file. No member of eTipoDeLicenciamiento contains an underscore, so the
        ''' Replace leaves the name unchanged, e.g. "¬LicenciamientoXInstalacion". With no As clause
        ''' the property returns Object.
        ''' </summary>
        ReadOnly Property strTipoValidacion()
            Get
                Return "¬" + [Enum].GetName(GetType(eTipoDeLicenciamiento), TipoLicenciamiento).Replace("_", " ")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Counts current usage through the query generator inherited from its base class and compares
    ''' the counts with a cLDetail. The counts stay in the public fields so callers reaching the
    ''' checker through ComprobadorLimites can read them.
    ''' </summary>
    <Serializable> _
    Public Class cLicValoresProyecto
        Inherits cClaseBaseConCCom

        Public UsuariosActivos As Int32
        Public FasesDeProcesos As Int32
        Public ProcesosPorAnio As Int32

        Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' Each limit is checked independently and adds one translated line per breach, so several
        ''' breaches are reported together. Example: Usuarios = 10 with 12 active users appends the
        ''' users line and the result is False. A count field is refreshed only when its limit is
        ''' non-negative; otherwise it keeps its previous value, which is 0 on a new checker.
        ''' </summary>
        Overridable Function ValidarLimitesDelProyecto(ByVal DetalleLicencia As cLDetail, ByRef Mensaje As String) As Boolean
            Mensaje = strEmpty
            If DetalleLicencia.Usuarios >= 0 Then
                UsuariosActivos = ContarUsuariosActivos()
                If UsuariosActivos > DetalleLicencia.Usuarios Then
                    Mensaje &= MiCom.GetWord("¬Límite de usuarios rebasado") & vbCrLf
                End If
            End If

            If DetalleLicencia.Fases >= 0 Then
                FasesDeProcesos = ContarFasesDeProcesos()
                If FasesDeProcesos > DetalleLicencia.Fases Then
                    Mensaje &= MiCom.GetWord("¬Límite de fases rebasado") & vbCrLf
                End If
            End If

            If DetalleLicencia.ProcesosAnio >= 0 Then
                ProcesosPorAnio = ContarProcesosPorAnioActual()
                If ProcesosPorAnio > DetalleLicencia.ProcesosAnio Then
                    Mensaje &= MiCom.GetWord("¬Límite de proceso rebasado") & vbCrLf
                End If
            End If

            If DetalleLicencia.FechaLimite IsNot Nothing AndAlso Not DetalleLicencia.FechaLimite.IsNothing Then
                ' The plain Or evaluates both sides, and the license counts as expired when the
                ' limit is earlier than either the local clock or the database clock.
                If DetalleLicencia.FechaLimite.Fecha < Date.Now Or DetalleLicencia.FechaLimite.Fecha < MiCom.BaseDatos.Now Then
                    Mensaje &= MiCom.GetWord("¬Licencia caducada") & vbCrLf
                End If
            End If

            ' Success depends only on whether any line was appended to Mensaje.
            Return IsNull(Mensaje)
        End Function

        ''' <summary>
        ''' Counts enabled USUARIO rows joined to CONTRATO on DNI where ISNULL(CONTRATO.FBAJA, 0) =
        ''' 0, so a contract with a null FBAJA counts as current. COUNT over the join counts one row
        ''' per matching contract, so a user with two current contracts adds 2.
        ''' </summary>
        Protected Function ContarUsuariosActivos() As Int32
            Dim SQL As cQueryGen
            SQL = NewQueryGen
            SQL.Table = "USUARIO"
            SQL.Columnas.Add(New cQueryGen.cExpFuncion("COUNT*"))
            Dim Join As New cQueryGen.cJoin(Nothing, "CONTRATO")
            Join.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("USUARIO.DNI=CONTRATO.DNI"))
            SQL.Joins.Add(Join)
            SQL.WhereCondition.Booleancond = cQueryGen.eBooleanCond.eAnd
            SQL.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("USUARIO.HABILITADO=1"))
            Dim FuncIsNull As New cQueryGen.cExpFuncion("ISNULL")
            FuncIsNull.ParametrosDeFuncion.Add(New cQueryGen.cExpCol("FBAJA", , "CONTRATO"))
            FuncIsNull.ParametrosDeFuncion.Add(New cQueryGen.cExp(0))
            SQL.WhereCondition.Condiciones.Add(New cQueryGen.cCond(FuncIsNull, cQueryGen.eTipoCond.eIgual, "0"))
            SQL.DbgInfo = DbgInfo("ContarUsuariosActivos")
            SQL.DbgTipo = CDebugItem.eTipoCodigo.Prog
            Dim rdo As cSelect_ = SQL.Build_And_Execute_Select
            Return rdo.CampoNum(0)
        End Function

        ''' <summary>
        ''' Counts every row of the phase catalogue table named by the data model, with no filter.
        ''' </summary>
        Protected Function ContarFasesDeProcesos() As Int32
            Dim SQL As cQueryGen
            SQL = NewQueryGen
            SQL.Table = MiCom.DataModel.WF_CATALOGFASE
            SQL.Columnas.Add(New cQueryGen.cExpFuncion("COUNT*"))
            SQL.DbgTipo = CDebugItem.eTipoCodigo.Prog
            SQL.DbgInfo = DbgInfo("ContarFasesDeProcesos")
            SQL.DbgTipo = CDebugItem.eTipoCodigo.Prog
            SQL.DbgInfo = DbgInfo("ContarFasesDeProcesos")
            Dim rdo As cSelect_ = SQL.Build_And_Execute_Select
            Return rdo.CampoNum(0)
        End Function

        ''' <summary>
        ''' Counts AGENDA rows joined to WF_PROCESO whose FECHA falls in the database server's
        ''' current year. FECHA is turned into a year by dividing ISNULL(FECHA, 0) by 10000; for a
        ''' number in yyyymmdd form, integer division keeps only the year, e.g. 20240315 / 10000 =
        ''' 2024. A null FECHA becomes 0, which never equals the current year.
        ''' </summary>
        Protected Function ContarProcesosPorAnioActual() As Int32
            Dim SQL As cQueryGen
            SQL = NewQueryGen
            SQL.Table = "AGENDA"
            SQL.Columnas.Add(New cQueryGen.cExpFuncion("COUNT*"))
            Dim join As New cQueryGen.cJoin(Nothing, "WF_PROCESO")
            join.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("WF_PROCESO.AGENDA=AGENDA.ID"))
            SQL.Joins.Add(join)
            Dim NumTrunc As New cQueryGen.cExpFuncion("ISNULL")
            NumTrunc.ParametrosDeFuncion.Add(New cQueryGen.cExpCol("FECHA", , "AGENDA"))
            NumTrunc.ParametrosDeFuncion.Add(New cQueryGen.cExp(0))
            Dim ExpFecha2Num As New cQueryGen.cExpFuncion("/")
            ExpFecha2Num.ParametrosDeFuncion.Add(NumTrunc)
            ExpFecha2Num.ParametrosDeFuncion.Add(New cQueryGen.cExp("10000"))
            Dim Year As New cQueryGen.cExpFuncion("YEAR")
            Year.ParametrosDeFuncion.Add(New cQueryGen.cExpFuncion("GETDATE"))
            SQL.WhereCondition.Condiciones.Add(New cQueryGen.cCond(Year, cQueryGen.eTipoCond.eIgual, ExpFecha2Num))
            ' Grouping by the same year expression leaves at most one group because of the WHERE.
            ' No rows means EOF, handled below as 0.
            SQL.GroupBy.Add(ExpFecha2Num)
            SQL.DbgTipo = CDebugItem.eTipoCodigo.Prog
            SQL.DbgInfo = DbgInfo("ContarProcesosPorAnioActual")
            Dim rdo As cSelect_ = SQL.Build_And_Execute_Select
            If rdo.EOF Then
                Return 0
            Else
                Return rdo.CampoNum(0)
            End If
        End Function

    End Class

#End Region

#Region "Enumerados"
    Public Enum eTipoDeLicenciamiento
        LicenciamientoXProyecto = 0
        LicenciamientoXInstalacion = 1
    End Enum
#End Region

#Region "Miembros de instancia predeterminados (de Licencia) "
    Public LDetail As cLDetail = Nothing
    ''' <summary>
    ''' Created by each full run of ComprobarValidezDeLicencia and exposed through the default
    ''' property ComprobadorLimites.
    ''' </summary>
    Protected pLComprobar As cLicValoresProyecto = Nothing
    ''' <summary>
    ''' Set only at the end of a fully successful check, after which ComprobarValidezDeLicencia
    ''' returns pOK without reading anything again.
    ''' </summary>
    Protected pComprobarValidezDeLicencia As Boolean = False
    ''' <summary>
    ''' Stage flags are set in order (loaded, valid, limits), so after a failure they show how far
    ''' the check got.
    ''' </summary>
    Protected pLicenciaCargada As Boolean = False '¿Se ha cargado la licencia?
    Protected pLicenciaValida As Boolean = False ' ¿Es válida?
    Protected pLimitesDeLicenciaSobrepasados As Boolean = False
    Protected pOK As Boolean = False
#End Region

#Region "Constructores"
    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Used by Crear_LicInfoObject to wrap details that are already decoded.
    ''' </summary>
    Sub New(ByVal aLDetail As cLDetail)
        LDetail = aLDetail
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The twelve-digit yyyyMMddHHmm stamp means two loads in the same minute produce the same file
    ''' name.
    ''' </summary>
    Function GetLicName() As String
        Return "PLANLic" & FechaCarga.ToString("yyyyMMddHHmm") & ".txt"
    End Function

    ''' <summary>
    ''' The subclass overrides this property. ValidarLicencia switches on
    ''' LDetail.TipoLicenciamiento, not on this property.
    ''' </summary>
    Public Overridable ReadOnly Property TipoLicenciamiento As eTipoDeLicenciamiento
        Get
            Return eTipoDeLicenciamiento.LicenciamientoXProyecto
        End Get
    End Property

    Public ReadOnly Property LicenciaCargada() As Boolean
        Get
            LicenciaCargada = pLicenciaCargada
        End Get
    End Property

    ''' <summary>
    ''' Returns the same flag as LicenciaValida.
    ''' </summary>
    Public ReadOnly Property LicenciaOk() As Boolean
        Get
            LicenciaOk = pLicenciaValida
        End Get
    End Property

    Public ReadOnly Property LimitesDeLicenciaSobrepasados() As Boolean
        Get
            LimitesDeLicenciaSobrepasados = pLimitesDeLicenciaSobrepasados
        End Get
    End Property

    Public ReadOnly Property LicenciaValida() As Boolean
        Get
            LicenciaValida = pLicenciaValida
        End Get
    End Property

    Public ReadOnly Property LicenciaTodoOk() As Boolean
        Get
            ' pOK becomes True only after the limits also pass, so the extra flags here add no
            ' further condition to a completed run.
            LicenciaTodoOk = CBool(pOK And pLicenciaCargada And LicenciaValida() And Not LimitesDeLicenciaSobrepasados())
        End Get
    End Property

    Public Overridable Function ComprobarValidezDeLicencia(ByVal aCom As cComunArea, ByVal Path2tmpFiles As String) As Boolean
        Dim iPathFicheroLicencia As String
        'Lee la licencia de BBDD (esta dentro del entorno de validación de la licencia)
        If pComprobarValidezDeLicencia Then Return pOK 'it already done
        ' The session id in the temp file name keeps concurrent sessions from sharing a file. Any
        ' stale copy is deleted so LeerArchivo writes fresh content.
        iPathFicheroLicencia = Path2tmpFiles & "\pactiv" & aCom.MiSesionId.ToString & ".lic"
        Dim F As New FileInfo(iPathFicheroLicencia)
        If F.Exists Then
            F.Delete()
        End If
        ' Copies the RESPONSE column of the SYS_VERSION row with this Id into the temp file.
        If Not aCom.BaseDatos.LeerArchivo("SYS_VERSION", "RESPONSE", "WHERE ID=" & cUtilCadena.SQL(Id), iPathFicheroLicencia) Then
            Err = aCom.GetWord(ErrLoadLic)
            Return False
        End If
        Dim TextoLicencia As String
        Dim LicFile As StreamReader = File.OpenText(F.FullName)
        TextoLicencia = LicFile.ReadToEnd
        LicFile.Close()

        'Desencripta los datos de la licencia y los carga en el objeto
        If Not DesenredaDatosLicencia(TextoLicencia, Err) Then
            ' On a decoding failure the temp file is removed and the detailed Err from
            ' DesenredaDatosLicencia is replaced by the generic format message.
            F.Delete()
            Err = aCom.GetWord(ErrLicFormat)
            Return False
        End If
        pLicenciaCargada = True

        'Valida la integridad de la licencia
        If Not ValidarLicencia(aCom, TextoLicencia, Err) Then
            F.Delete()
            Err = aCom.GetWord(ErrLicValidate)
            Return False
        End If
        pLicenciaValida = True

        ' A new checker on every full run, so its counts reflect this run.
        pLComprobar = New cLicValoresProyecto(aCom)

        'Comprueba que no se ha rebasado los límites del proyecto
        If Not pLComprobar.ValidarLimitesDelProyecto(Me.LDetail, Err) Then
            ' Puts the general limits message in front of the per-limit lines from
            ' ValidarLimitesDelProyecto.
            Err = aCom.GetWord(ErrLicLimits) & vbCrLf & Err
            pLimitesDeLicenciaSobrepasados = True
            Return False
        End If

        pOK = True
        pComprobarValidezDeLicencia = True
        Return pOK
    End Function

    ''' <summary>
    ''' The argument is not used. Returns the checker from the last run of
    ''' ComprobarValidezDeLicencia, or Nothing before any run.
    ''' </summary>
    Default Public ReadOnly Property ComprobadorLimites(ByVal aCom As cComunArea) As cLicValoresProyecto
        Get
            ComprobadorLimites = pLComprobar
        End Get
    End Property


#End Region

#Region "Metodos"

    ''' <summary>
    ''' Writes the stored RESPONSE into a file named by GetLicName in the given folder and returns
    ''' that file's full path. The path is returned whatever LeerArchivo reports.
    ''' </summary>
    Public Function GetResponse(ByVal aCom As cComunArea, ByVal Path2tmpFiles As String) As String
        Dim iPathFicheroLicencia As String
        iPathFicheroLicencia = Path2tmpFiles & "/" & GetLicName()
        Dim F As New FileInfo(iPathFicheroLicencia)
        If F.Exists Then
            F.Delete()
        End If
        aCom.BaseDatos.LeerArchivo("SYS_VERSION", "RESPONSE", "WHERE ID=" & cUtilCadena.SQL(Id), iPathFicheroLicencia)
        Return F.FullName
    End Function

    ''' <summary>
    ''' The comparison is chosen by the decoded licensing type; TextoLicencia is not used.
    ''' Per-installation licenses skip the fifth identifier.
    ''' </summary>
    Public Function ValidarLicencia(ByVal aCom As cComunArea, ByVal TextoLicencia As String, ByRef Mensaje As String) As Boolean
        Select Case LDetail.TipoLicenciamiento
            Case eTipoDeLicenciamiento.LicenciamientoXInstalacion
                Return pValidarLicenciaXParametrosMultiBaseDeDatos(aCom, Mensaje)
            Case Else
                Return pValidarLicenciaXParametros(aCom, Mensaje)
        End Select
    End Function

    ''' <summary>
    ''' Valida los parámetros.
    ''' Comprueba los identificadores del servidor.
    ''' </summary>
    Protected Function pValidarLicenciaXParametros(ByVal aCom As cComunArea, ByRef Mensaje As String) As Boolean
        ' Gets the identifiers of the running server, then parses the ones recorded at request
        ' time from LDetail.RequestInfo. If either step fails, Mensaje explains which one.
        Dim LicInfo As cLicBase.cLServerInfo
        LicInfo = New cLicBase.cLServerInfo
        If IsNull(LicInfo.GetServerParameters(aCom, Mensaje)) Then
            ' Keeps a message already set by GetServerParameters and falls back to ErrVerifParams
            ' only when none was given.
            Mensaje = IIf(IsNull(Mensaje), ErrVerifParams, Mensaje)
            Return False
        End If
        Dim CurrentLicServerInfo As New cLicBase.cLServerInfo
        If Not CurrentLicServerInfo.LoadText(LDetail.RequestInfo) Then
            Mensaje = ErrVerifCurrentParams
            Return False
        End If
        Dim NewIdentifV2ListValidation As Boolean = False
        ' IdentifV2List holds alternative V2 values, each wrapped in braces. The braces make the
        ' match exact: a recorded "ab" does not match a list holding "{abc}", while "abc" does.
        If Not IsNull(LicInfo.IdentifV2List) Then
            NewIdentifV2ListValidation = LicInfo.IdentifV2List.Contains("{" + CurrentLicServerInfo.IdentifV2 + "}")

        End If
        ' All five identifiers must match, with V2 also accepted through the list. The
        ' non-short-circuit And evaluates every comparison.
        If LicInfo.IdentifV1 = CurrentLicServerInfo.IdentifV1 _
        And (LicInfo.IdentifV2 = CurrentLicServerInfo.IdentifV2 Or NewIdentifV2ListValidation) _
        And LicInfo.IdentifV3 = CurrentLicServerInfo.IdentifV3 _
        And LicInfo.IdentifV4 = CurrentLicServerInfo.IdentifV4 _
        And LicInfo.IdentifV5 = CurrentLicServerInfo.IdentifV5 Then
            Return True
        End If

        Mensaje = ErrVerifCurrentParams
        Return False
    End Function


    ''' <summary>
    ''' Same as pValidarLicenciaXParametros except that IdentifV5 is not compared, so a change in
    ''' that identifier alone does not invalidate a per-installation license.
    ''' </summary>
    Protected Function pValidarLicenciaXParametrosMultiBaseDeDatos(ByVal aCom As cComunArea, ByRef Mensaje As String) As Boolean
        Dim LicInfo As cLicBase.cLServerInfo
        LicInfo = New cLicBase.cLServerInfo
        If IsNull(LicInfo.GetServerParameters(aCom, Mensaje)) Then
            Mensaje = IIf(IsNull(Mensaje), ErrVerifParams, Mensaje)
            Return False
        End If
        Dim CurrentLicServerInfo As New cLicBase.cLServerInfo
        If Not CurrentLicServerInfo.LoadText(LDetail.RequestInfo) Then
            Mensaje = ErrVerifCurrentParams
            Return False
        End If

        Dim NewIdentifV2ListValidation As Boolean = False
        If Not IsNull(LicInfo.IdentifV2List) Then
            NewIdentifV2ListValidation = LicInfo.IdentifV2List.Contains("{" + CurrentLicServerInfo.IdentifV2 + "}")

        End If

        If LicInfo.IdentifV1 = CurrentLicServerInfo.IdentifV1 _
        And (LicInfo.IdentifV2 = CurrentLicServerInfo.IdentifV2 Or NewIdentifV2ListValidation) _
        And LicInfo.IdentifV3 = CurrentLicServerInfo.IdentifV3 _
        And LicInfo.IdentifV4 = CurrentLicServerInfo.IdentifV4 Then
            Return True
        End If

        Mensaje = ErrVerifCurrentParams
        Return False
    End Function

    ''' <summary>
    ''' Removes this license's SYS_VERSION row. An empty Id returns False without querying;
    ''' otherwise the result is True once the delete has been executed.
    ''' </summary>
    Public Overridable Function Delete(ByVal aCom As cComunArea) As Boolean
        If IsNull(Id) Then Return False
        Dim SQL As cQueryGen = aCom.BaseDatos.NewQueryGenerator
        SQL.TipoOperacion = cQueryGen.eTipoOperacion.Delete
        SQL.Table = "SYS_VERSION"
        SQL.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("ID=" + Id))
        SQL.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.Prog
        SQL.DbgInfo = "cLicInfo|Delete(ID=" & Id & ")"
        SQL.Build_And_Execute_Delete()
        Return True
    End Function

    ''' <summary>
    ''' Decodes into a throwaway object only to learn the licensing type, then builds the matching
    ''' class. The same cLDetail instance is handed to the new object.
    ''' </summary>
    Shared Function Crear_LicInfoObject(ByVal RawString As String, ByRef Mensaje As String) As cLicInfo
        Dim TmpocLicInfo As New cLicInfo
        TmpocLicInfo.DesenredaDatosLicencia(RawString, Mensaje)
        Dim TipoDeLicencia As cLicInfo.eTipoDeLicenciamiento = TmpocLicInfo.LDetail.TipoLicenciamiento
        Select Case TipoDeLicencia
            Case cLicInfo.eTipoDeLicenciamiento.LicenciamientoXInstalacion
                Return New cLicInfoXInstalacion(TmpocLicInfo.LDetail)
            Case Else
                Return New cLicInfo(TmpocLicInfo.LDetail)
        End Select
    End Function

    ''' <summary>
    ''' Undoes three layers of encryption, each pass using a different combination of key parts and
    ''' parameters. Any exception from decryption is turned into Mensaje and a False result.
    ''' </summary>
    Public Function DesenredaDatosLicencia(ByVal RawString As String, ByRef Mensaje As String) As Boolean
        Dim TxtXML As String = RawString
        Dim NodoLicencia As XmlNode
        Try
            TxtXML = Decrypt(TxtXML, P5, "<LIC_KEY_PART_A>" & "<LIC_KEY_PART_B>" & "<LIC_KEY_PART_C>", 2, P30, KeysizeValue.v256)
            TxtXML = Decrypt(TxtXML, "<LIC_KEY_PART_D>" & "<LIC_KEY_PART_A>", "<LIC_KEY_PART_B>" & "<LIC_KEY_PART_C>", 2, P30, KeysizeValue.v256)
            TxtXML = Decrypt(TxtXML, "<LIC_KEY_PART_D>" & "<LIC_KEY_PART_A>" & "<LIC_KEY_PART_B>", P8, 2, P30, KeysizeValue.v256)
            If IsNull(TxtXML) Then
                Mensaje = ErrLicFormat
                Return False
            End If
        Catch ex As Exception
            Mensaje = ex.Message
            Return False
        End Try

        Dim XmlDoc As New XmlDocument
        ' Loading and attribute reading run outside the Try, so malformed XML or a missing
        ' required attribute raises to the caller.
        XmlDoc.LoadXml(TxtXML)
        ' Expects the license element to be the document's first child node.
        NodoLicencia = XmlDoc.ChildNodes.Item(0)
        LDetail = New cLDetail
        ' These eight attributes are read without a default and are required. The numeric ones are
        ' converted implicitly from their string values.
        LDetail.Nombre = NodoLicencia.Attributes("nombre").Value
        LDetail.Descripcion = NodoLicencia.Attributes("descripcion").Value
        LDetail.ProcesosAnio = NodoLicencia.Attributes("procesosanio").Value
        LDetail.Usuarios = NodoLicencia.Attributes("usuarios").Value
        LDetail.Fases = NodoLicencia.Attributes("fases").Value
        LDetail.Observaciones = NodoLicencia.Attributes("observaciones").Value
        LDetail.RequestInfo = NodoLicencia.Attributes("requestinfo").Value
        LDetail.RequestIdentif = NodoLicencia.Attributes("requestidentif").Value
        ' The remaining attributes go through cUtilXML helpers with defaults, so older license
        ' texts without them still load.
        LDetail.TipoLicenciamiento = CType(cUtilXML.IntAttribute(NodoLicencia, "tipov", eTipoDeLicenciamiento.LicenciamientoXProyecto), eTipoDeLicenciamiento)
        LDetail.FechaLimite = New _Comunes.cALVAVEXFecha(cUtilXML.IntAttribute(NodoLicencia, "flimit", 0))
        LDetail.Licenciante = cUtilXML.strAttribute(NodoLicencia, "licenciante", strEmpty)
        LDetail.UsuarioFinal = cUtilXML.strAttribute(NodoLicencia, "usuariofinal", strEmpty)
        LDetail.MailLicenciante = cUtilXML.strAttribute(NodoLicencia, "maillicenciante", strEmpty)
        LDetail.MailUsuarioFinal = cUtilXML.strAttribute(NodoLicencia, "mailusuariofinal", strEmpty)
        LDetail.CondicionesDeUso = cUtilXML.strAttribute(NodoLicencia, "condiciones", strEmpty)
        Return True
    End Function


    ''' <summary>
    ''' Selects the SYS_VERSION rows that have a RESPONSE, newest FECHAFIN first, and loads the
    ''' first row. DATALENGTH returns only the sizes of REQUEST and RESPONSE, as REQ and RES; the
    ''' content is read later by Id in ComprobarValidezDeLicencia. Every failure returns a
    ''' NoLicencia object with mensaje set, never Nothing.
    ''' </summary>
    Shared Function CargarLicenciaActual(ByVal aCom As cComunArea, ByRef mensaje As String) As cLicInfo
        Try

            Dim sql As cQueryGen
            sql = aCom.BaseDatos.NewQueryGenerator
            sql.Table = "SYS_VERSION"
            sql.Columnas = cQueryGen._Str2ListOfColumns("ID,FECHAINI,FECHAFIN,ERR")
            Dim cReq As New cQueryGen.cExpFuncion("DATALENGTH", "REQUEST")
            cReq.AliasAs = "REQ"
            sql.Columnas.Add(cReq)
            Dim cRes As New cQueryGen.cExpFuncion("DATALENGTH", "RESPONSE")
            cRes.AliasAs = "RES"
            sql.Columnas.Add(cRes)
            sql.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("RESPONSE IS NOT NULL"))
            Dim colorden As New cQueryGen.cExpCol("FECHAFIN")
            colorden.TipoOrden = cQueryGen.eTipoOrderBy.DESC
            sql.OrderBy.Add(colorden)
            sql.DbgInfo = "cLicInfo|CargarLicenciaActual"
            sql.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.Prog
            Dim rdo As cSelect_ = sql.Build_And_Execute_Select
            If rdo.EOF Then
                mensaje = aCom.GetWord(ErrNoLic)
                Return NoLicencia(New cLicInfo)
            End If

            Dim Licencia As cLicInfo = New cLicInfo
            If Not Licencia.LoadXrow(rdo) Then
                mensaje = aCom.GetWord(ErrLoadLic)
                Return NoLicencia(New cLicInfo)
            End If

            Return Licencia
        Catch Ex As Exception
            mensaje = "CargarLicenciaActual.Exception:" & Ex.Message
            Return NoLicencia(New cLicInfo)
        End Try
    End Function

    ''' <summary>
    ''' Resets the given object to an empty-license state and returns that same instance, so callers
    ''' can pass either class. All limits are set to 0, not negative, so if these details were
    ''' checked any non-zero count would breach them.
    ''' </summary>
    Shared Function NoLicencia(ByVal L As cLicInfo) As cLicInfo

        L.Err = ErrNoLic
        L.LDetail = New cLDetail
        L.LDetail.Descripcion = L.Err
        L.LDetail.Nombre = "No"
        L.LDetail.Observaciones = strEmpty
        L.LDetail.Fases = 0
        L.LDetail.ProcesosAnio = 0
        L.LDetail.RequestIdentif = strEmpty
        L.LDetail.Usuarios = 0
        L.LDetail.FechaLimite = New cALVAVEXFecha
        L.LDetail.Licenciante = strEmpty
        L.LDetail.MailLicenciante = strEmpty
        L.LDetail.UsuarioFinal = strEmpty
        L.LDetail.MailUsuarioFinal = strEmpty
        L.LDetail.CondicionesDeUso = strEmpty
        Return L

    End Function

#End Region

End Class

#End Region

#Region "Clase cLicInfoXInstalacion"
''' <summary>
''' A license kept as a file at SessionAppPath\lc\plan.lic instead of in the database.
''' </summary>
<Serializable> _
Public Class cLicInfoXInstalacion
    Inherits cLicInfo

#Region "Miembros de instancia predeterminados (de Licencia XInstalacion)"
    Public Const FICHEROLICENCIA As String = "plan.lic"
    Public Const RUTALICENCIA As String = "lc"
    Public RutaFicheroLicencia As String = String.Empty
#End Region

#Region "Constructores"
    Sub New()
        MyBase.New()
    End Sub

    Sub New(ByVal aLDetail As cLDetail)
        MyBase.New(aLDetail)
    End Sub
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property TipoLicenciamiento As eTipoDeLicenciamiento
        Get
            Return eTipoDeLicenciamiento.LicenciamientoXInstalacion
        End Get
    End Property

    ''' <summary>
    ''' Records the path and resets the inherited fields without reading the file. plicenciado ends
    ''' up reflecting only whether the file exists, and the result is always True.
    ''' </summary>
    Public Overloads Function LoadXPath(ByRef aPath As String) As Boolean
        RutaFicheroLicencia = aPath
        Id = String.Empty
        FechaSolicitud = New cALVAVEXFechaHora
        FechaCarga = New cALVAVEXFechaHora
        Err = String.Empty
        plicenciado = True
        pConError = False
        plicenciado = System.IO.File.Exists(RutaFicheroLicencia)

        Return True
    End Function

    ''' <summary>
    ''' Renames the license file in place with a timestamp and "bak" prefix, e.g. plan.lic becomes
    ''' &lt;yyyyMMddHHmmss&gt;bakplan.lic. A missing file counts as success.
    ''' </summary>
    Public Overrides Function Delete(ByVal aCom As cComunArea) As Boolean
        Dim File As FileInfo
        If Not System.IO.File.Exists(RutaFicheroLicencia) Then
            Return True
        End If
        File = New FileInfo(RutaFicheroLicencia)
        File.MoveTo(System.IO.Path.Combine(File.Directory.FullName, Date.Now.ToString("yyyyMMddHHmmss") & "bak" & File.Name))
        File = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Same stages as the base method, but the text comes straight from RutaFicheroLicencia. The
    ''' file is deleted only when decoding fails, not when identifier validation fails.
    ''' </summary>
    Public Overrides Function ComprobarValidezDeLicencia(ByVal aCom As cComunArea, ByVal Path2tmpFiles As String) As Boolean
        If Me.pComprobarValidezDeLicencia Then Return Me.pOK 'it already done

        Dim TextoLicencia As String
        Dim LicFile As StreamReader
        Dim File As New FileInfo(Me.RutaFicheroLicencia)

        If Not System.IO.File.Exists(Me.RutaFicheroLicencia) Then
            Err = aCom.GetWord(ErrLoadLic)
            Return False
        End If

        LicFile = File.OpenText()
        TextoLicencia = LicFile.ReadToEnd
        LicFile.Close()

        'Desencripta los datos de la licencia y los carga en el objeto
        If Not DesenredaDatosLicencia(TextoLicencia, Err) Then
            File.Delete()
            Err = aCom.GetWord(ErrLicFormat)
            Return False
        End If

        pLicenciaCargada = True

        'Valida la integridad de la licencia
        If Not ValidarLicencia(aCom, TextoLicencia, Err) Then
            Err = aCom.GetWord(ErrLicValidate)
            Return False
        End If
        pLicenciaValida = True

        pLComprobar = New cLicInfo.cLicValoresProyecto(aCom)

        'Comprueba que no se ha rebasado los límites del proyecto
        If Not pLComprobar.ValidarLimitesDelProyecto(Me.LDetail, Err) Then
            Err = aCom.GetWord(ErrLicLimits) & vbCrLf & Err
            pLimitesDeLicenciaSobrepasados = True
            Return False
        End If

        pOK = True
        pComprobarValidezDeLicencia = True
        Return pOK
    End Function

    ''' <summary>
    ''' Installs a new license file: the currently installed per-installation file is first renamed
    ''' as a backup by Delete, then the file at Ruta is moved over the standard path. Because it is
    ''' moved, the file no longer exists at Ruta afterwards. Exceptions end up in Mensaje.
    ''' </summary>
    Public Overrides Function CargarFicheroDeLicencia(ByVal aCom As cComunArea, Ruta As String, ByRef Mensaje As String) As Boolean
        Try
            If Not System.IO.File.Exists(Ruta) Then Return False
            If Not aCom.Licencia Is Nothing AndAlso aCom.Licencia.TipoLicenciamiento = eTipoDeLicenciamiento.LicenciamientoXInstalacion AndAlso System.IO.File.Exists(CType(aCom.Licencia, cLicInfoXInstalacion).RutaFicheroLicencia) Then
                CType(aCom.Licencia, cLicInfoXInstalacion).Delete(aCom)
            End If
            RutaFicheroLicencia = GetRutaLicencia(aCom)
            If System.IO.File.Exists(RutaFicheroLicencia) Then System.IO.File.Delete(RutaFicheroLicencia)
            System.IO.File.Move(Ruta, RutaFicheroLicencia)
            Return True
        Catch ex As Exception
            Mensaje = ex.Message
            Return False
        End Try
    End Function

    Protected Shared Function GetRutaLicencia(ByVal aCom As cComunArea) As String
        ' Example: SessionAppPath "C:\App" gives "C:\App\lc\plan.lic".
        Return System.IO.Path.Combine(System.IO.Path.Combine(aCom.SessionAppPath, RUTALICENCIA), FICHEROLICENCIA)
    End Function

    ''' <summary>
    ''' When no file exists it returns a NoLicencia object of this class without setting mensaje.
    ''' Otherwise the file is only located here; decoding happens in ComprobarValidezDeLicencia.
    ''' </summary>
    Public Shared Function CargarLicenciaActualXInstalacion(ByVal aCom As cComunArea, ByRef mensaje As String) As cLicInfo
        Dim RutaLicencia As String

        Try
            RutaLicencia = GetRutaLicencia(aCom)
            If Not System.IO.File.Exists(RutaLicencia) Then
                Return NoLicencia(New cLicInfoXInstalacion)
            End If
            Dim Licencia As New cLicInfoXInstalacion
            If Not Licencia.LoadXPath(RutaLicencia) Then
                mensaje = aCom.GetWord(ErrLoadLic)
                Return NoLicencia(New cLicInfoXInstalacion)
            End If
            Return Licencia

        Catch Ex As Exception
            mensaje = "CargarLicenciaActualXInstalacion.Exception:" & Ex.Message
            Return NoLicencia(New cLicInfoXInstalacion)
        End Try
    End Function
#End Region
End Class
#End Region
