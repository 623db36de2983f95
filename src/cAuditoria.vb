' Writes audit rows to the SYS_AUDITORIA table and purges old ones. Each public LogAudit_ helper
' first checks the CONFIG_AUDITORIA setting through the shared area object and returns Nothing
' when it is off. Otherwise it builds a readable "<object>.<action>-><detail>" text and maps its
' identifiers onto fixed slots of the protected LogAudit. LogAudit turns each non-null argument
' into one parameterised insert column and returns the new row ID, or an empty string when nothing
' is written. Mantenimiento is the purge entry point and uses the shared UltimoMantenimiento
' timestamp to run LimpiaHistorial no more than once per day.
Option Strict Off
Option Explicit On

Imports System.Web.HttpContext
Imports System.Data.SqlClient
Imports _Comunes
Imports _Comunes.Elements

Imports _Comunes.cUtilCadena
Imports _Comunes.cQueryGen


Public Class cAuditoria
    Inherits cClaseBaseConCCom

    Public Const DESDE_PLAN As String = "PLANWEB"

    ''' <summary>
    ''' Origin tags. The qualified variants extend the base "PLANWEB" tag with a dot and a suffix.
    ''' </summary>
    Public Const LUGAR_WEB As String = "PLANWEB"
    Public Const LUGAR_WEB_DEFAULTLOGIN As String = "PLANWEB.login"
    Public Const LUGAR_WEB_NEWPASSWORD As String = "PLANWEB.changepassword"
    Public Const LUGAR_WEB_DEVLOGIN As String = "PLANWEB.developer"
    Public Const LUGAR_APIREST As String = "API.REST"
    Public Const LUGAR_APISOAP As String = "API.SOAP"
    Public Const LUGAR_OLDWEBSERVICES As String = "¬DefWSControl"

    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
    End Sub

    ''' <summary>
    ''' Members are written to the ACCION column as plain integers. The implicit ones count up from
    ''' the last explicit value: Login=1 through Accion=7, and Asumir=11 through
    ''' EliminarNotificado=17. Inserting a member in the middle therefore renumbers every later one
    ''' and changes the meaning of rows already stored.
    ''' </summary>
    Public Enum eAuditoriaAccion

        '/* ¬CATALOGDEFINITION[catDefSysAud_Accion,pTitulo = 'Acción Auditada']*/

        _SinDefinir = 0

        '/* ¬CATALOGDEFINITION[catDefSysAud_Accion,pTitulo = 'Login']*/
        Login

        Abrir
        Modificar
        Baja
        Eliminar
        Cancelar
        Accion

        'proceso
        AvanzarProceso = 10
        Asumir
        Delegar
        AniadirDelegado
        AniadirArchivo
        EliminarArchivo
        AniadirNotificado
        EliminarNotificado
        'webservice
        EjecutaWebService = 18
        ''' <summary>
        ''' Used by LogAudit_ConsumirWebService_ActionError, so a failed web service call is stored
        ''' with ACCION 99.
        ''' </summary>
        Err = 99


    End Enum

    ''' <summary>
    ''' Stored in the ACTIVIDAD column, so these values must stay fixed.
    ''' </summary>
    Public Enum eObjetoAuditar
        ''' <summary>
        ''' Used for login rows, which are not tied to any repository, process or form.
        ''' </summary>
        Aplicacion = 0

        '/* ¬CATALOGDEFINITION[catDefSysAud_Actividad,pTitulo = 'Tipo Actividad Auditada']*/
        Proceso = 1
        Formulario = 2
        Repositorio = 3
        Inicio = 4
        PrimerVistazo = 5
        Organigrama = 6
        Calendario = 7
        WebService = 8

        ''' <summary>
        ''' Same value as ObjetosAAuditar_MinValue, so Otros sits exactly at the threshold.
        ''' </summary>
        Otros = 1000
    End Enum

    ''' <summary>
    ''' Thresholds from which integer codes lie beyond the built-in members. LogAudit takes Integer
    ''' action and object codes, so it can store such codes.
    ''' </summary>
    Public Const AccionesPersonalizadas_MinValue As Integer = 1000
    Public Const ObjetosAAuditar_MinValue As Integer = 1000
    ''' <summary>
    ''' Numeric audit depth levels from 0 to 4. None of the logging helpers in this class read them;
    ''' they are gated only by CONFIG_AUDITORIA.
    ''' </summary>
    Public Enum eNivelAuditoria

        '/* ¬CATALOGDEFINITION[catDefSysAud_HashNivelAuditoria,pTitulo = 'Nivel de Auditoria']*/
        '/* ¬CATALOGDEFINITION[catDefSysAud_NivelAuditoria,pTitulo = 'Nivel de Auditoria']*/

        SinAuditoria = 0
        SoloElementosAuditables = 1 'Standar
        Acciones = 2
        DatosYAcciones = 3
        AuditoriaCompleta = 4
    End Enum

    ''' <summary>
    ''' Shared, so one value applies to every instance and request in the process. It is also
    ''' reachable through pNivelAuditoria.
    ''' </summary>
    Public Shared NivelAuditoria As eNivelAuditoria
    ''' <summary>
    ''' Turns an object code into its enum member name, for example 2 into "Formulario", and passes
    ''' it through SubcadenaParaTraducir. A code with no member, such as 1500, makes GetName return
    ''' Nothing.
    ''' </summary>
    Public Shared Function Objeto2StrAux(ByVal En As cAuditoria.eObjetoAuditar) As String
        Return SubcadenaParaTraducir([Enum].GetName(GetType(cAuditoria.eObjetoAuditar), En))
    End Function
    ''' <summary>
    ''' Same conversion for action codes, for example 18 into "EjecutaWebService". Each helper uses
    ''' it as the second segment of the info text.
    ''' </summary>
    Public Shared Function Accion2StrAux(ByVal En As cAuditoria.eAuditoriaAccion) As String
        Return SubcadenaParaTraducir([Enum].GetName(GetType(cAuditoria.eAuditoriaAccion), En))
    End Function

    Public Shared Property pNivelAuditoria() As eNivelAuditoria
        Get
            Return NivelAuditoria
        End Get
        Set(ByVal Value As eNivelAuditoria)
            NivelAuditoria = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts at Date.MinValue, so the first Mantenimiento call in a process always passes the
    ''' one-day test.
    ''' </summary>
    Public Shared UltimoMantenimiento As Date

    ''' <summary>
    ''' Uses the database clock for both the test and the stored timestamp. The test is strictly
    ''' more than one day: a call 23 hours after the last run is skipped, and one 25 hours after
    ''' runs. The timestamp is only updated after both steps finish, so an exception in
    ''' LimpiaHistorial leaves it unchanged and the next call tries again.
    ''' </summary>
    Public Shared Sub Mantenimiento(ByVal aCom As cComunArea)
        If (aCom.BaseDatos.Now() - UltimoMantenimiento).TotalDays > 1 Then
            ActualizaCatalogos()
            LimpiaHistorial(aCom)
            UltimoMantenimiento = aCom.BaseDatos.Now()
        End If
    End Sub
    Public Shared Sub ActualizaCatalogos()

    End Sub
    ''' <summary>
    ''' Runs only when auditing is enabled. The retention period in days comes from the
    ''' CONFIG_AUDITORIA value, with 366 as the default.
    ''' </summary>
    Public Shared Sub LimpiaHistorial(ByVal aCom As cComunArea)
        If aCom.Habilitado("CONFIG_AUDITORIA") Then
            Dim tiempoAlmacen As Integer = aCom.Get_ConfigValue2LongValue("CONFIG_AUDITORIA", 366)

            ' A zero or negative retention disables purging entirely, and rows are then kept
            ' forever.
            If tiempoAlmacen > 0 Then
                Dim fechaBorrar As Date = aCom.BaseDatos.Now().AddDays(-tiempoAlmacen)
                ' The cutoff is embedded as a 14-digit year-to-second literal. The comparison
                ' therefore relies on FECHAHORA holding values in that same order-preserving form.
                Dim sfechaBorrar As String = fechaBorrar.ToString("yyyyMMddHHmmss")

                Dim q As New cQueryGen(aCom)
                With q
                    .Table = "SYS_AUDITORIA"
                    .TipoOperacion = cQueryGen.eTipoOperacion.delete
                    .WhereCondition.Condiciones.Add(_Str2SimpleCond("FECHAHORA < " & sfechaBorrar))
                    .DbgTipo = CDebugItem.eTipoCodigo.TraduccionNO
                    .DbgInfo = "cAuditoria|LimpiaHistorial"
                    .Build_And_Execute_Delete()
                End With
            End If
        End If
    End Sub

#Region "LogAudit"

    ''' <summary>
    ''' Central writer for every audit row. Optional columns are added only when their argument is
    ''' non-null, so absent values are simply left out of the INSERT. Repository, agenda and login
    ''' IDs go through CInt. A non-numeric value there throws, is caught below, and no row is
    ''' written. The return value is the generated ID, or String.Empty when there is no login or an
    ''' error occurs.
    ''' </summary>
    Protected Shared Function LogAudit(
                    ByVal aCom As cComunArea,
                    ByVal aTipoObjetoAuditado As Integer,
                    ByVal aTipoAccionAuditada As Integer,
                    ByVal aIdRepositorio As String,
                    ByVal aIdAgenda As String,
                    ByVal aIdObjeto1Auditado As String,
                    ByVal aIdObjeto2Auditado As String,
                    ByVal aIdObjeto3Auditado As String,
                    ByVal aIdObjeto4Auditado As String,
                    ByVal aIdObjeto5Auditado As String,
                    ByVal aNbFormulario As String,
                    ByVal aInfo As String,
                    ByVal aEdValue As Integer) As String

        Try
            ' Anonymous activity is never audited. Without a LoginID nothing is inserted and the
            ' caller gets an empty string.
            If IsNull(aCom.LoginID) Then
                Return String.Empty
            End If
            With aCom.BaseDatos.NewQueryGenerator
                .TipoOperacion = cQueryGen.eTipoOperacion.insert
                .Table = "SYS_AUDITORIA"
                ' The timestamp comes from a database function rather than application time. Every
                ' row therefore uses the database clock, which LimpiaHistorial also compares
                ' against.
                .Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORASEGUNDOS_ACTUAL"), "FECHAHORA"))
                .Values.Add(New cQueryGen.cParam2Insert("PACTIVIDAD", aTipoObjetoAuditado, cQueryGen.eTipoDato.Num, "ACTIVIDAD"))
                .Values.Add(New cQueryGen.cParam2Insert("PACCION", aTipoAccionAuditada, cQueryGen.eTipoDato.Num, "ACCION"))
                If Not IsNull(aCom.LoginID) Then
                    .Values.Add(New cQueryGen.cParam2Insert("PIDLOGIN", CInt(aCom.LoginID), cQueryGen.eTipoDato.Num, "IDLOGIN"))
                End If
                If Not IsNull(aIdRepositorio) Then
                    .Values.Add(New cQueryGen.cParam2Insert("IDREPOSITORIO", CInt(aIdRepositorio), cQueryGen.eTipoDato.Num, "IDREPOSITORIO"))
                End If
                If Not IsNull(aIdAgenda) Then
                    .Values.Add(New cQueryGen.cParam2Insert("PIDAGENDA", CInt(aIdAgenda), cQueryGen.eTipoDato.Num, "IDAGENDA"))
                End If
                If Not IsNull(aNbFormulario) Then
                    .Values.Add(New cQueryGen.cParam2Insert("PNBFORMULARIO", SQL(aNbFormulario, False, 255), cQueryGen.eTipoDato.Txt, "NBFORMULARIO"))
                End If
                ' The first three associated IDs are numeric columns. A non-numeric value such as
                ' "A12" is silently dropped and the row is still inserted without it.
                If Not IsNull(aIdObjeto1Auditado) AndAlso IsNumeric(aIdObjeto1Auditado) Then
                    .Values.Add(New cQueryGen.cParam2Insert("ID1", CInt(aIdObjeto1Auditado), cQueryGen.eTipoDato.Num, "IDASOCIADO1"))
                End If
                If Not IsNull(aIdObjeto2Auditado) AndAlso IsNumeric(aIdObjeto2Auditado) Then
                    .Values.Add(New cQueryGen.cParam2Insert("ID2", CInt(aIdObjeto2Auditado), cQueryGen.eTipoDato.Num, "IDASOCIADO2"))
                End If
                If Not IsNull(aIdObjeto3Auditado) AndAlso IsNumeric(aIdObjeto3Auditado) Then
                    .Values.Add(New cQueryGen.cParam2Insert("ID3", CInt(aIdObjeto3Auditado), cQueryGen.eTipoDato.Num, "IDASOCIADO3"))
                End If
                ' Slots 4 and 5 are text columns. They accept names and aliases and pass through
                ' SQL with a length argument of 255.
                If Not IsNull(aIdObjeto4Auditado) Then
                    .Values.Add(New cQueryGen.cParam2Insert("ID4", SQL(aIdObjeto4Auditado, False, 255), cQueryGen.eTipoDato.Txt, "IDASOCIADO4"))
                End If
                If Not IsNull(aIdObjeto5Auditado) Then
                    .Values.Add(New cQueryGen.cParam2Insert("ID5", SQL(aIdObjeto5Auditado, False, 255), cQueryGen.eTipoDato.Txt, "IDASOCIADO5"))
                End If

                ' Info gets a larger length argument of 500. The web service helpers place
                ' serialized parameters here.
                If Not IsNull(aInfo) Then
                    .Values.Add(New cQueryGen.cParam2Insert("PINFO", SQL(aInfo, False, 500), cQueryGen.eTipoDato.Txt, "INFO"))
                End If
                ' Any negative value omits EDIT. Callers that pass Nothing for this Integer
                ' parameter get 0, which is stored as EDIT = 0.
                If aEdValue >= 0 Then
                    .Values.Add(New cQueryGen.cParam2Insert("PEDIT", aEdValue, cQueryGen.eTipoDato.Num, "EDIT"))
                End If
                .DbgTipo = CDebugItem.eTipoCodigo.TraduccionNO
                .DbgInfo = "cAuditoria|LogAudit"

                Return .Build_And_Execute_Insert_And_GetId("ID")
            End With
        Catch ex As Exception
            TrataErrorSTATIC(ex, aCom, "LogAudit", False)
            Return String.Empty
        End Try

    End Function
    ''' <summary>
    ''' Records a login under Aplicacion/Login. When an employee object is present, its alias in
    ''' brackets and full name are appended to "LOGIN".
    ''' </summary>
    Public Shared Function LogAudit_Acceso_(ByVal aCom As cComunArea) As String
        If Not aCom.Habilitado("CONFIG_AUDITORIA") Then
            Return Nothing
        End If

        Dim Infoadicional As String = "LOGIN"
        If (aCOm.MiEmpleadoObject IsNot Nothing) Then
            infoadicional = infoadicional & "->[" & aCOm.MiEmpleadoObject.NbAlias & "] " & aCOm.MiEmpleadoObject.NombreCompleto()
        End If

        Return LogAudit(aCom, eObjetoAuditar.Aplicacion, eAuditoriaAccion.Login, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Infoadicional, -1)
    End Function

    ''' <summary>
    ''' Development-mode repositories are skipped before the configuration check and return
    ''' String.Empty. The repository ID goes to IDREPOSITORIO, and the edition number goes to EDIT
    ''' only when edition info is supplied.
    ''' </summary>
    Public Shared Function LogAudit_Repositorio_(ByVal aRep As cRepositorio,
                                                ByVal aTipoAccionAuditada As cAuditoria.eAuditoriaAccion,
                                                 ByVal aEDValue As cRepositorioInfoEdicion) As String

        'No guardamos los datos de la auditoria en el modo desarrollo
        If aRep.Desarrollo Then
            Return String.Empty
        End If

        If Not aRep.miCom.Habilitado("CONFIG_AUDITORIA") Then
            Return Nothing
        End If


        ' -1 keeps EDIT out of the row when no edition info is supplied.
        Dim ED As Integer = -1
        Dim Infoadicional As String

        Infoadicional = Objeto2StrAux(eObjetoAuditar.Repositorio) & "." & Accion2StrAux(aTipoAccionAuditada) & "->" & SubcadenaParaTraducir(aRep.Nombre)

        If aEDValue IsNot Nothing Then Ed = aEDValue.Edicion
        Return LogAudit(aRep.MiCom, eObjetoAuditar.Repositorio, aTipoAccionAuditada, aRep.Id, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Infoadicional, ED)

    End Function
    ''' <summary>
    ''' The repository ID goes to IDREPOSITORIO. A clicked node's container ID goes to the numeric
    ''' IDASOCIADO1, and the node's own ID to the text IDASOCIADO4. In development mode this variant
    ''' returns Nothing, whereas LogAudit_Repositorio_ returns String.Empty.
    ''' </summary>
    Public Shared Function LogAudit_RepositorioArbolNodeClick_(ByVal aRep As cRepositorio,
            ByVal aTipoAccionAuditada As cAuditoria.eAuditoriaAccion,
            ByVal aRepNode As cRespositorioNodo,
            ByVal aInfoEd As cRepositorioInfoEdicion) As String

        'No guardamos los datos de la auditoria en el modo desarrollo
        If aRep.Desarrollo Then
            Return Nothing
        End If

        If Not aRep.MiCom.Habilitado("CONFIG_AUDITORIA") Then
            Return Nothing
        End If
        'PARA NO EDITAR
        Dim aIdObjeto2 As String = Nothing
        Dim aIdObjeto3 As String = Nothing

        Dim Infoadicional As String = Objeto2StrAux(eObjetoAuditar.Repositorio) & "." & Accion2StrAux(aTipoAccionAuditada) & "->" & SubcadenaParaTraducir(aRep.Nombre)
        Dim AD As Integer = -1
        ' Without a node the row keeps only the repository data, and the info text stops after the
        ' repository name.
        If aRepNode IsNot Nothing Then
            If aRepNode.ElementoRepositorioContenedor IsNot Nothing Then aIdObjeto2 = aRepNode.ElementoRepositorioContenedor.Id
            aIdObjeto3 = aRepNode.Id
            Infoadicional = Infoadicional & "->" & SubcadenaParaTraducir(aRepNode.Descripcion)
        End If
        If aInfoEd IsNot Nothing Then AD = aInfoEd.Edicion
        Return LogAudit(aRep.MiCom, eObjetoAuditar.Repositorio, aTipoAccionAuditada, aRep.Id, Nothing, aIdObjeto2, Nothing, Nothing, aIdObjeto3, Nothing, Nothing, Infoadicional, AD)
    End Function
    ''' <summary>
    ''' Uses a fixed tag in place of an enum-derived object name. aSLValue is stored as EDIT only
    ''' when it is zero or more.
    ''' </summary>
    Public Shared Function LogAudit_Inicio_(ByVal aCom As cComunArea,
                                           ByVal aTipoAccionAuditada As cAuditoria.eAuditoriaAccion,
                                           ByVal aSLValue As Integer) As String

        If Not aCom.Habilitado("CONFIG_AUDITORIA") Then
            Return Nothing
        End If
        Dim Infoadicional As String = "[%¬inicio%]" & "." & Accion2StrAux(aTipoAccionAuditada)
        'En auditoria inicio guardamos la secuencia de tareas
        Return LogAudit(aCom, eObjetoAuditar.Inicio, aTipoAccionAuditada, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Infoadicional, aSLValue)
    End Function

    ''' <summary>
    ''' The repository ID is stored in IDREPOSITORIO, not in an associated-ID slot. The Nothing
    ''' passed for EDIT becomes 0.
    ''' </summary>
    Public Shared Function LogAudit_PrimerVistazo_(ByVal aCom As cComunArea, ByVal aRep As cRepositorio, ByVal aTipoAccionAuditada As cAuditoria.eAuditoriaAccion) As String

        If Not aCom.Habilitado("CONFIG_AUDITORIA") Then
            Return Nothing
        End If
        Dim aIdObjeto1 As String = Nothing
        Dim Infoadicional As String = Objeto2StrAux(eObjetoAuditar.PrimerVistazo) & "." & Accion2StrAux(aTipoAccionAuditada)
        If aRep IsNot Nothing Then
            aIdObjeto1 = aRep.Id
            Infoadicional = Infoadicional & "->" & SubcadenaParaTraducir(aRep.Get_Titulo)
        End If

        Return LogAudit(aCom, eObjetoAuditar.PrimerVistazo, aTipoAccionAuditada, aIdObjeto1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Infoadicional, Nothing)

    End Function
    ''' <summary>
    ''' The item ID goes to IDASOCIADO1, which keeps only numeric values. The caller's title is
    ''' appended after the repository title, or on its own when no repository is given.
    ''' </summary>
    Public Shared Function LogAudit_PrimerVistazoArbolNodeClick_(ByVal aCom As cComunArea, _
            ByVal aRep As cRepositorio,
            ByVal aTipoAccionAuditada As cAuditoria.eAuditoriaAccion,
            ByVal aPrimerVItem As cPrimerVistazoItem, ByVal Titulo As String) As String

        If Not aCom.Habilitado("CONFIG_AUDITORIA") Then
            Return Nothing
        End If

        Dim aIdObjeto1 As String = Nothing
        Dim aIdObjeto2 As String = Nothing
        Dim Infoadicional As String = Objeto2StrAux(eObjetoAuditar.PrimerVistazo) & "." & Accion2StrAux(aTipoAccionAuditada)

        If aPrimerVItem IsNot Nothing Then
            aIdObjeto2 = aPrimerVItem.Id
        End If

        If aRep IsNot Nothing Then
            aIdObjeto1 = aRep.Id
            Infoadicional = Infoadicional & "->" & SubcadenaParaTraducir(aRep.Get_Titulo) & "." & SubcadenaParaTraducir(Titulo)
        Else
            Infoadicional = Infoadicional & "->" & SubcadenaParaTraducir(Titulo)
        End If
        Return LogAudit(aCom, eObjetoAuditar.PrimerVistazo, aTipoAccionAuditada, aIdObjeto1, Nothing, aIdObjeto2, Nothing, Nothing, Nothing, Nothing, Nothing, Infoadicional, Nothing)

    End Function
    ''' <summary>
    ''' aInfo is ByVal, so replacing it with the composed text does not affect the caller's
    ''' variable.
    ''' </summary>
    Public Shared Function LogAudit_Organigrama_(ByVal aCom As cComunArea, ByVal aTipoAccionAuditada As cAuditoria.eAuditoriaAccion,
                                                 ByVal aInfo As String) As String
        If Not aCom.Habilitado("CONFIG_AUDITORIA") Then
            Return Nothing
        End If
        aInfo = Objeto2StrAux(eObjetoAuditar.Organigrama) & "." & Accion2StrAux(aTipoAccionAuditada) & "->" & SubcadenaParaTraducir(aInfo)
        Return LogAudit(aCom, eObjetoAuditar.Organigrama, aTipoAccionAuditada, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, aInfo, Nothing)
    End Function
    ''' <summary>
    ''' The area ID goes to IDASOCIADO1 and is kept only when numeric.
    ''' </summary>
    Public Shared Function LogAudit_OrganigramaNodeClick_(ByVal aCom As cComunArea, ByVal aTipoAccionAuditada As cAuditoria.eAuditoriaAccion,
                                            ByVal aIdArea As String,
                                            ByVal Titulo As String) As String
        If Not aCom.Habilitado("CONFIG_AUDITORIA") Then
            Return Nothing
        End If
        Titulo = Objeto2StrAux(eObjetoAuditar.Organigrama) & "." & Accion2StrAux(aTipoAccionAuditada) & "->" & SubcadenaParaTraducir(Titulo)
        Return LogAudit(aCom, eObjetoAuditar.Organigrama, aTipoAccionAuditada, Nothing, Nothing, aIdArea, Nothing, Nothing, Nothing, Nothing, Nothing, Titulo, Nothing)
    End Function

    ''' <summary>
    ''' A missing repository writes nothing, because the repository ID and title are the only
    ''' payload.
    ''' </summary>
    Public Shared Function LogAudit_Calendario_(ByVal aCom As cComunArea, ByVal aRep As cRepositorio, ByVal aTipoAccionAuditada As cAuditoria.eAuditoriaAccion) As String
        If Not aCom.Habilitado("CONFIG_AUDITORIA") Then
            Return Nothing
        End If

        If aRep Is Nothing Then
            Return Nothing
        End If
        Dim aIdObjeto1 As String = aRep.Id
        Dim Infoadicional As String = Objeto2StrAux(eObjetoAuditar.Calendario) & "." & Accion2StrAux(aTipoAccionAuditada) & "->" & SubcadenaParaTraducir(aRep.Get_Titulo)
        Return LogAudit(aCom, eObjetoAuditar.Calendario, aTipoAccionAuditada, aIdObjeto1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Infoadicional, Nothing)

    End Function

    ''' <summary>
    ''' Agenda actions are stored under the Proceso object type with EDIT = 0. The caller's Info is
    ''' appended as is, without SubcadenaParaTraducir.
    ''' </summary>
    Public Shared Function LogAudit_Agenda_(ByVal aCom As cComunArea,
                                       ByVal aIdAgenda As String,
                                       ByVal aTipoAccionAuditada As cAuditoria.eAuditoriaAccion,
                                       ByVal IdAdicional As String,
                                       ByVal Info As String) As String
        If Not aCom.Habilitado("CONFIG_AUDITORIA") Then
            Return Nothing
        End If
        Info = Objeto2StrAux(cAuditoria.eObjetoAuditar.Proceso) & "." & Accion2StrAux(aTipoAccionAuditada) & "->" & Info
        Return LogAudit(aCom, eObjetoAuditar.Proceso, aTipoAccionAuditada, Nothing, aIdAgenda, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Info, 0)
    End Function
    ''' <summary>
    ''' Slot mapping: agenda → IDAGENDA, phase → IDASOCIADO1, branch → IDASOCIADO2, IdAdicional →
    ''' IDASOCIADO3 (numeric only), data record → IDASOCIADO4, form name → NBFORMULARIO. EDIT is 1
    ''' when the process is under the user's control and 0 otherwise.
    ''' </summary>
    Public Shared Function LogAudit_Proceso_(ByVal aCom As cComunArea,
                                           ByVal aProceso As cProceso,
                                           ByVal aTipoAccionAuditada As cAuditoria.eAuditoriaAccion,
                                           ByVal aBifurcacion As cCatalogProcesoRespuesta, ByVal aFormulario As cCatalogFormulario,
                                           ByVal IdAdicional As String, ByVal InfoAdicional As String) As String

        If Not aCom.Habilitado("CONFIG_AUDITORIA") Then
            Return Nothing
        End If
        If aProceso Is Nothing Then
            Return Nothing
        End If

        Dim aIdObjeto1 As String = Nothing
        Dim aIdObjeto2 As String = Nothing
        Dim sInfo As String = Objeto2StrAux(eObjetoAuditar.Proceso) & "." & Accion2StrAux(aTipoAccionAuditada) & "->" & SubcadenaParaTraducir(aProceso.CatalogProceso.Nombre)

        Dim IdLogicoRegDatos As String = String.Empty
        Dim IdRegDatos As String = String.Empty

        If aProceso.CatalogFase IsNot Nothing Then
            aIdObjeto2 = aProceso.CatalogFase.ID
            sInfo = sInfo & "." & aProceso.CatalogFase.Texto
        End If

        If aBifurcacion IsNot Nothing Then
            aIdObjeto1 = aBifurcacion.Id
            sInfo = sInfo & "->" & aBifurcacion.Texto
        End If

        If aFormulario IsNot Nothing Then
            IdLogicoRegDatos = aFormulario.Nombre
            IdRegDatos = aFormulario.IdRegistroDatos
        End If

        ' A non-empty InfoAdicional replaces the whole composed text instead of being appended to
        ' it.
        If Not String.IsNullOrEmpty(InfoAdicional) Then
            sInfo = InfoAdicional
        End If

        Return LogAudit(aCom, eObjetoAuditar.Proceso, aTipoAccionAuditada, Nothing, aProceso.AgendaId, aIdObjeto2, aIdObjeto1, IdAdicional, IdRegDatos, Nothing, IdLogicoRegDatos, sInfo, CInt(IIf(aProceso.ControlDelProceso, 1,0)))

    End Function
    ''' <summary>
    ''' Only forms marked Auditable are logged. The data record ID goes to IDASOCIADO4 and the form
    ''' name to NBFORMULARIO. The control flag goes to EDIT when it is zero or more.
    ''' </summary>
    Public Shared Function LogAudit_Formulario_(ByVal aCom As cComunArea, ByVal aTipoAccionAuditada As cAuditoria.eAuditoriaAccion, ByVal aFormulario As cCatalogFormulario,
                                                ByVal TengoControlDelFormulario As Integer) As String
        If Not aCom.Habilitado("CONFIG_AUDITORIA") Then
            Return Nothing
        End If

        If aFormulario Is Nothing Then
            Return Nothing
        End If

        If Not aFormulario.Auditable Then
            Return Nothing
        End If

        ' An Abrir is recorded only while AuditarCargaInicial is set, and the flag is then cleared
        ' on the form object. A second Abrir on the same object writes nothing.
        If aTipoAccionAuditada = eAuditoriaAccion.Abrir Then
            If aFormulario.AuditarCargaInicial = False Then
                Return Nothing
            Else
                aFormulario.AuditarCargaInicial = False
            End If
        End If

        Dim Infoadicional As String = Objeto2StrAux(eObjetoAuditar.Formulario) & "." & Accion2StrAux(aTipoAccionAuditada) & "->" & aFormulario.Nombre

        Return LogAudit(aCom, eObjetoAuditar.Formulario, aTipoAccionAuditada, Nothing, Nothing, Nothing, Nothing, Nothing, aFormulario.IdRegistroDatos, Nothing, aFormulario.Nombre, Infoadicional,TengoControlDelFormulario)
    End Function
    ''' <summary>
    ''' Logs a design element of an auditable form. The element ID goes to the numeric IDASOCIADO1
    ''' and also appears in parentheses in the info text.
    ''' </summary>
    Public Shared Function LogAudit_Boton_(ByVal aCom As cComunArea, ByVal aTipoAccionAuditada As cAuditoria.eAuditoriaAccion, ByVal aEd As cCatalogFormularioElementoDiseno) As String
        If Not aCom.Habilitado("CONFIG_AUDITORIA") Then
            Return Nothing
        End If

        If aEd Is Nothing Then
            Return Nothing
        End If

        If aEd.MiFormularioContenedor Is Nothing Then
            Return Nothing
        End If

        If Not aEd.MiFormularioContenedor.Auditable Then
            Return Nothing
        End If
        Dim Infoadicional As String = Objeto2StrAux(eObjetoAuditar.Formulario) & "." & Accion2StrAux(aTipoAccionAuditada) & "->" & aEd.MiFormularioContenedor.Nombre & "->" & "(" & aEd.Id & ")" & SubcadenaParaTraducir(aEd.Titulo)
        Dim aIdObjeto1 As String = aEd.Id
        Return LogAudit(aCom, eObjetoAuditar.Formulario, aTipoAccionAuditada, Nothing, Nothing, aIdObjeto1, Nothing, Nothing, aEd.MiFormularioContenedor.IdRegistroDatos, Nothing, aEd.MiFormularioContenedor.Nombre, Infoadicional, Nothing)
    End Function
    ''' <summary>
    ''' Logs a field of an auditable form. The field name goes to the text slot IDASOCIADO5, and the
    ''' form's data record ID to IDASOCIADO4.
    ''' </summary>
    Public Shared Function LogAudit_Campoformulario_(ByVal aCom As cComunArea, ByVal aTipoAccionAuditada As cAuditoria.eAuditoriaAccion, ByVal aCampoFormulario As cCatalogProcesoCampo) As String
        If Not aCom.Habilitado("CONFIG_AUDITORIA") Then
            Return Nothing
        End If

        If aCampoFormulario Is Nothing Then
            Return Nothing
        End If

        If aCampoFormulario.MiFormulario Is Nothing Then
            Return Nothing
        End If

        If Not aCampoFormulario.MiFormulario.Auditable Then
            Return Nothing
        End If
        Dim Infoadicional As String = Objeto2StrAux(eObjetoAuditar.Formulario) & "." & Accion2StrAux(aTipoAccionAuditada) & "->" & aCampoFormulario.MiFormulario.Nombre & "->" & "(" & aCampoFormulario.Nombre & ")" & SubcadenaParaTraducir(aCampoFormulario.Titulo)

        Return LogAudit(aCom, eObjetoAuditar.Formulario, aTipoAccionAuditada, Nothing, Nothing, Nothing, Nothing, Nothing, aCampoFormulario.MiFormulario.IdRegistroDatos, aCampoFormulario.Nombre, aCampoFormulario.MiFormulario.Nombre, Infoadicional, Nothing)
    End Function

    ''' <summary>
    ''' Writes no row and returns String.Empty for any input, including Nothing.
    ''' </summary>
    Public Shared Function LogAudit_Datos(ByVal acom As cComunArea, ByVal colDatos As Collection, ByVal aFormulario As cCatalogFormulario) As String


        If colDatos Is Nothing Then
            Return String.Empty
        Else
            Select Case colDatos.Count
            End Select
        End If

        Return String.Empty

    End Function
#End Region

#Region "Ws"

    ''' <summary>
    ''' aProcExecutor.Procedimiento must be set, because it is dereferenced here, outside LogAudit's
    ''' Try. The parameters are serialized to JSON and appended to the info text. The procedure ID
    ''' goes to IDASOCIADO1 and its alias to IDASOCIADO4.
    ''' </summary>
    Public Shared Function LogAudit_ConsumirWebService_Action(ByVal aCom As cComunArea,
                                                             ByVal aProcExecutor As cSys_ProcedimientosWebService_Executor) As String
        If Not aCom.Habilitado("CONFIG_AUDITORIA") Then
            Return Nothing
        End If

        If aProcExecutor Is Nothing Then
            Return Nothing
        End If


        Dim oSerial As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim aJSon As String

        aJSon = oSerial.Serialize(aProcExecutor.Parametros)

        Dim sInfoAdicional As String = Objeto2StrAux(cAuditoria.eObjetoAuditar.WebService) & "." &
                                        Accion2StrAux(cAuditoria.eAuditoriaAccion.EjecutaWebService) & "->" &
                                        aProcExecutor.Procedimiento.AliasPro & "->" & aJSon

        Return LogAudit(aCom, eObjetoAuditar.WebService, eAuditoriaAccion.EjecutaWebService,
                        Nothing, Nothing,
                        aProcExecutor.Procedimiento.id, Nothing, Nothing,
                        aProcExecutor.Procedimiento.AliasPro,
                        Nothing, Nothing, sInfoAdicional, Nothing)

    End Function

    ''' <summary>
    ''' Uses the same slots as the success variant, but stores action Err (99) and appends the error
    ''' message instead of the JSON parameters.
    ''' </summary>
    Public Shared Function LogAudit_ConsumirWebService_ActionError(ByVal aCom As cComunArea,
                                                                   ByVal aProcExecutor As cSys_ProcedimientosWebService_Executor,
                                                                   ByVal MensajeError As String) As String
        If Not aCom.Habilitado("CONFIG_AUDITORIA") Then
            Return Nothing
        End If

        If aProcExecutor Is Nothing Then
            Return Nothing
        End If

        Dim oSerial As New System.Web.Script.Serialization.JavaScriptSerializer()

        Dim sInfoAdicional As String = Objeto2StrAux(cAuditoria.eObjetoAuditar.WebService) & "." & Accion2StrAux(cAuditoria.eAuditoriaAccion.Err) & "->" & aProcExecutor.Procedimiento.AliasPro & "->" & MensajeError

        Return LogAudit(aCom, eObjetoAuditar.WebService, eAuditoriaAccion.Err,
                        Nothing, Nothing,
                        aProcExecutor.Procedimiento.id, Nothing, Nothing,
                        aProcExecutor.Procedimiento.AliasPro,
                        Nothing, Nothing, sInfoAdicional, Nothing)

    End Function

#End Region

End Class
