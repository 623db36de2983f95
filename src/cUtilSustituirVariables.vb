Imports System.Web.UI.WebControls
Imports System.Web.UI

Imports _Comunes.cAdjunto
Imports _UtilDll
Imports _Comunes

''' <summary>
''' Holds the placeholder tokens that SQL and script templates may contain, and shared functions
''' that swap each token for a value taken from the session area, the connected employee, an agenda,
''' a catalog process or a rendered form. Tokens are matched without regard to case
''' (CompareMethod.Text or ToLower). The instance carries no fields, so the functions keep no state
''' between calls.
''' </summary>
<Serializable()> _
Public Class cUtilSustituirVariables

#Region "Constante para búsqueda y reemplazar"
    Public Const SCRIPT_PrefijoCampo As String = "[@VALMELOR!"
    ''' <summary>
    ''' Older-style tokens start with "[%". SustituirVariables checks for this prefix together with
    ''' SCRIPT_PrefijoCampo to decide whether any work is left after the profile pass.
    ''' </summary>
    Public Const SCRIPT_PrefijoAntiguo_Ini As String = "[%"
    Public Const SCRIPT_PrefijoAntiguo_Fin As String = "[%"
    ''' <summary>
    ''' Tokens for catalog-process data: this prefix, then a column name, then "]".
    ''' SustituirVariables resolves them before the plain field tokens.
    ''' </summary>
    Public Const SCRIPT_PrefijoCampoWF As String = "[@VALMELOR!WF_PROCESO."
    Public Const SCRIPT_PrefijoParametroFuncion As String = "[@VALMELORFunc!"
    Public Const SCRIPT_SufijoParametroFuncion As String = "]"

    Public Const SCRIPT_ArgumentoNoInformado As String = "[@VALMELOR!NotSet]"

    Public Const SCRIPT_PrefijoCampoDelFormularioPadre As String = "[@VALMELORPadre[SUSTITUIRxNIVEL]!"
    Public Const SCRIPT_PrefijoCampoIdDelFormularioPadre As String = "[@VALMELORPadre[SUSTITUIRxNIVEL]!Sys.IdForm]"

    Public Const SCRIPT_VALMELORSysId As String = "[@VALMELOR!Sys.Id]"
    Public Const SCRIPT_VALMELORSysIdForm As String = "[@VALMELOR!Sys.IdForm]"
    Public Const SCRIPT_IdForm As String = "[%IdForm%]"
    Public Const SCRIPT_IdEnEjecucion As String = "[%IdEnEjecucion%]" 'Es el id del lokkup actual (del formulario en curso)

    Public Const SCRIPT_VALMELORSysIdPadre As String = "[@VALMELOR!Sys.IdPadre]"
    Public Const SCRIPT_IdPadre As String = "[%IdPadre%]"
    Public Const SCRIPT_IdPadre_ProtegerParaCombo As String = "[%%IdPadre_ProtegerParaCombo%%]"
    Public Const SCRIPT_PadreId As String = "[%PadreId%]"
    ''' <summary>
    ''' SustituirVariablesEnRepositorio replaces "SUSTITUIR" with a node number, giving
    ''' "[%IdPadre1%]", "[%IdPadre2%]" and so on.
    ''' </summary>
    Public Const SCRIPT_IdPadreRep As String = "[%IdPadreSUSTITUIR%]"

    Public Const SCRIPT_VALMELORSysRespuestaId As String = "[@VALMELOR!Sys.RespuestaId]"

    Public Const SCRIPT_VALMELORSysContratoId As String = "[@VALMELOR!Sys.ContratoId]"  ' = Contrato con ser el 'personal vinculado' a un 'Proceso' 
    Public Const SCRIPT_IdContrato As String = "[%IdContrato%]"
    Public Const SCRIPT_ContratoId As String = "[%ContratoId%]"
    Public Const SCRIPT_IdContratoOLD As String = "@[IdContrato]"

    Public Const SCRIPT_VALMELORSysDesarrollador As String = "[@VALMELOR!Sys.IdDesarrollador]"
    Public Const SCRIPT_IdDesarrollador As String = "[%IdDesarrollador%]"

    Public Const SCRIPT_NombreUsuario As String = "[%nombreusuario%]"
    Public Const SCRIPT_NombreUsuarioDelega As String = "[%nombreusuariodelega%]"
    Public Const SCRIPT_NombreUsuarioAsume As String = "[%nombreusuarioasume%]"
    Public Const SCRIPT_NombreFase As String = "[%nombrefase%]"

    Public Const SCRIPT_Area As String = "[%IdArea%]"
    Public Const SCRIPT_NombreArea As String = "[%nombrearea%]"

    Public Const SCRIPT_Puesto As String = "[%IdPuesto%]" 'Id del puesto del empleado conectado
    Public Const SCRIPT_NombrePuesto As String = "[%NombrePuesto%]" 'Nombre del puesto del empleado conectado

    Public Const SCRIPT_VALMELORSysDNICreador As String = "[@VALMELOR!Sys.DNICreador]"

    Public Const SCRIPT_IdPersonal As String = "[%IdPersonal%]"
    Public Const SCRIPT_VALMELORSysDNI As String = "[@VALMELOR!Sys.dni]"
    Public Const SCRIPT_DNI As String = "[%dni%]" 'es el dni de 'personal vinculado'

    Public Const SCRIPT_VALMELORSysRol2Contrato As String = "[@VALMELOR!Sys.Rol2Contrato]"

    Public Const SCRIPT_VALMELORSysRefreshForm As String = "[@VALMELOR!Sys.RefreshForm]"
    Public Const SCRIPT_VALMELORSysUpdateForm As String = "[@VALMELOR!Sys.UpdateForm]"

    Public Const SCRIPT_PrefijoFunCionVALMELOR As String = "[@VALMELORFunc!"
    Public Const SCRIPT_PrefijoFunCionVALMELOR2 As String = "[@VALMELOR!Sys."

    Public Const SCRIPT_VALMELORSysIdElementoSeleccionado As String = "[@VALMELOR!Sys.IdElementoSeleccionado]"
    Public Const SCRIPT_IdElementoSeleccionado As String = "[%IdElementoSeleccionado%]" 'Ojo sustituir también alias lenguaje CLF del lenguaje KLF

    Public Const SCRIPT_IdSesion As String = "[%IdSesion%]"
    Public Const SCRIPT_VALMELORSysIdSesion As String = "[@VALMELOR!Sys.IdSesion]"

    Public Const SCRIPT_NbFormulario As String = "[%NbFormulario%]"
    Public Const SCRIPT_VALMELORSysNbFormulario As String = "[@VALMELOR!Sys.NbFormulario]"

    Public Const SCRIPT_SLFormulario As String = "[%SLFormulario%]"
    Public Const SCRIPT_VALMELORSysSLFormulario As String = "[@VALMELOR!Sys.SLFormulario]"
    Public Const SCRIPT_VALMELORSysHaCambiado As String = "[@VALMELOR!Sys.HaCambiado]"

    Public Const SCRIPT_EmpleadosDependientesTodos As String = "[%EmpleadosDependientesTodos%]"
    Public Const SCRIPT_EmpleadosDependientesInmediatos As String = "[%EmpleadosDependientesInmediatos%]"

    Public Const SCRIPT_ActivarDinamico As String = "[@VALMELOR!Sys.ActivarDinamico]"
    Public Const SCRIPT_ActivarDinamico1 As String = "[@VALMELOR!Sys.ActivarDinamico1]"
    Public Const SCRIPT_ActivarDinamico2 As String = "[@VALMELOR!Sys.ActivarDinamico2]"

    Public Const SCRIPT_VALMELORSysEntorno As String = "[@VALMELOR!Sys.Entorno]"
    Public Const SCRIPT_Entorno As String = "[%Entorno%]"
    Public Const Entorno_web As String = "web"

    Public Const SCRIPT_Idioma As String = "[%idioma%]"
    Public Const SCRIPT_Cultura As String = "[%cultura%]"
    Public Const SCRIPT_Nombre As String = "[%nombre%]"
    Public Const SCRIPT_Apellidos As String = "[%apellidos%]"
    Public Const SCRIPT_Alias As String = "[%alias%]"

    ''' <summary>
    ''' In pSustituirVariables_Perfil the date tokens receive the database's current time:
    ''' "yyyyMMdd" gives eight digits, and "yyyyMMddHHmm" adds a 24-hour time for twelve digits.
    ''' </summary>
    Public Const SCRIPT_VALMELORCurrentDate As String = "[VALMELOR!sys.currentDate] "
    Public Const SCRIPT_CurrentDate As String = "[%currentdate%]"
    Public Const SCRIPT_VALMELORCurrentDateHour As String = "[VALMELOR!sys.currentDateHour] "
    Public Const SCRIPT_CurrentDateHour As String = "[%currentdatehour%]"

    ''' <summary>
    ''' Autocomplete tokens. SustituirVariablesParaAutocomplete fills [%value%] with the typed query
    ''' and [%pattern%] with a LIKE pattern built from it.
    ''' </summary>
    Public Const SCRIPT_Pattern As String = "[%pattern%]"
    Public Const SCRIPT_Value As String = "[%value%]"

    ''' <summary>
    ''' Lane ids, filled only by SustituirVariablesKanban. A missing lane id becomes 0.
    ''' </summary>
    Public Const SCRIPT_IDLaneDestino As String = "[%DestLane%]"
    Public Const SCRIPT_IDLaneOrigen As String = "[%OrigenLane%]"

#End Region


    Public Shared Function DependienteDeCampos(ByVal TxtSql As String) As Boolean
        '**************************************
        'Devuelve si un propiedad(codición) depemde de algún dato  del formulario
        'El la sql vemos si aparece un campo de SCRIPT_PrefijoCampo
        '**************************************

        Return TxtSql.ToLower.Contains(SCRIPT_PrefijoCampo.ToLower)

    End Function

#Region " Sustituir variables en propiedades (CLF)"

    ''' <summary>
    ''' Profile pass used by every other entry point. It resolves the developer tokens from acom,
    ''' then hands the connected employee to pSustituirVariables_Perfil. With no acom the text comes
    ''' back unchanged.
    ''' </summary>
    Public Shared Function SustituirVariables_Perfil(ByVal acom As cComunArea, ByVal TxtSql As String) As String
        '************************************
        'NOTA. Esta función se puede usar en cualquier momento ...no consume recursos significativos
        '************************************

        Try

            If Not acom Is Nothing Then

                ' Outside development mode the developer tokens become the literal NULL, so "dni =
                ' [%IdDesarrollador%]" still parses as "dni = NULL".
                If acom.DesarrolloActivo Then
                    TxtSql = Replace(TxtSql, SCRIPT_VALMELORSysDesarrollador, acom.MiDesarrollador.DNI, , , CompareMethod.Text)
                    TxtSql = Replace(TxtSql, SCRIPT_IdDesarrollador, acom.MiDesarrollador.DNI, , , CompareMethod.Text)

                Else
                    TxtSql = Replace(TxtSql, SCRIPT_VALMELORSysDesarrollador, "NULL", , , CompareMethod.Text)
                    TxtSql = Replace(TxtSql, SCRIPT_IdDesarrollador, "NULL", , , CompareMethod.Text)

                End If

                Return pSustituirVariables_Perfil(acom.MiEmpleadoObject, TxtSql)
            Else
                Return TxtSql
            End If

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Replaces the employee tokens, but only when the employee has a contract id that is not "0"
    ''' and is not null. Otherwise every employee token stays in the text for later passes to meet.
    ''' </summary>
    Protected Shared Function pSustituirVariables_Perfil(ByVal Emp As cEmpleado, ByVal TxtSql As String) As String


        Try

            If Emp Is Nothing Then Return TxtSql

            If Emp.IDContrato <> "0" And Not cUtilCadena.IsNull(Emp.IDContrato) Then

                TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_IdContrato, Emp.IDContrato)
                TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_ContratoId, Emp.IDContrato)
                TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_VALMELORSysContratoId, Emp.IDContrato)

                TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_IdContratoOLD, Emp.IDContrato)

                TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_IdPersonal, Emp.DNI)
                TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_VALMELORSysDNI, Emp.DNI)
                TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_DNI, Emp.DNI)

                TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_Area, Emp.IDArea)
                TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_Puesto, Emp.IdPuesto)

                ' The environment tokens receive the constant "web", whatever the employee is.
                TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_VALMELORSysEntorno, Entorno_web)
                TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_Entorno, Entorno_web)

                TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_Idioma, Emp.Idioma)
                TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_Cultura, Emp.CulturaPais)

                TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_Nombre, Emp.Nombre)
                TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_Apellidos, Emp.Apellidos)
                TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_Alias, Emp.NbAlias)

                ' Emp.BaseDatos.Now() is called only when one of the four date tokens appears. The
                ' single call means every date token in the text gets the same instant.
                If cUtilCadena.ContanisIgnoreCase(TxtSql, SCRIPT_VALMELORCurrentDate) Or _
                    cUtilCadena.ContanisIgnoreCase(TxtSql, SCRIPT_VALMELORCurrentDateHour) Or _
                    cUtilCadena.ContanisIgnoreCase(TxtSql, SCRIPT_CurrentDate) Or _
                    cUtilCadena.ContanisIgnoreCase(TxtSql, SCRIPT_CurrentDateHour) Then
                    Dim fecha As Date = Emp.BaseDatos.Now()

                    TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_VALMELORCurrentDate, fecha.ToString("yyyyMMdd"))
                    TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_VALMELORCurrentDateHour, fecha.ToString("yyyyMMddHHmm"))

                    TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_CurrentDate, fecha.ToString("yyyyMMdd"))
                    TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_CurrentDateHour, fecha.ToString("yyyyMMddHHmm"))

                End If

                ' Session, user-name, area-name and position-name tokens need the employee's
                ' MiCom. These values pass through cUtilCadena.SQL before insertion; without MiCom
                ' the tokens remain.
                If Not Emp.MiCom Is Nothing Then
                    TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_IdSesion, cUtilCadena.SQL(Emp.MiCom.MiSesionId))
                    TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_VALMELORSysIdSesion, cUtilCadena.SQL(Emp.MiCom.MiSesionId))

                    ' The containment check guards each replacement, so NombreCompleto, NbArea and
                    ' NbPuesto are only read when their token is present.
                    If TxtSql.ToLower.Contains(SCRIPT_NombreUsuario) Then _
                        TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_NombreUsuario, cUtilCadena.SQL(Emp.NombreCompleto))
                    If TxtSql.ToLower.Contains(SCRIPT_NombreArea) Then _
                        TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_NombreArea, cUtilCadena.SQL(Emp.NbArea))
                    If TxtSql.ToLower.Contains(SCRIPT_NombrePuesto.ToLower) Then _
                        TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_NombrePuesto, cUtilCadena.SQL(Emp.NbPuesto))

                End If

                If InStr(1, TxtSql, SCRIPT_EmpleadosDependientesTodos, CompareMethod.Text) <> 0 Or _
                    InStr(1, TxtSql, SCRIPT_EmpleadosDependientesInmediatos, CompareMethod.Text) <> 0 AndAlso _
                    Emp.EmpleadosDependientes(False, False, True).Count > 0 Then

                    TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_EmpleadosDependientesTodos, Emp.Str_EmpleadosDependientes(False))
                    TxtSql = cUtilCadena.Reemplazar(TxtSql, SCRIPT_EmpleadosDependientesInmediatos, Emp.Str_EmpleadosDependientes(True))

                End If

            End If

            Return TxtSql

        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region

#Region " Sustituir variables en reglas de negocio (CLF)"
    ''' <summary>
    ''' Prepares a business-rule expression. It first runs the profile pass, then replaces each
    ''' datum's field token. Null data become the bare keyword null, and other data get SQlValue in
    ''' AniadirComillas mode. Items that are cReglaDato are unwrapped to MiDato; any other item is
    ''' cast to cDatoProceso, and that cast raises InvalidCastException on a foreign type. The
    ''' result is the substituted string, typed as Object.
    ''' </summary>
    Public Shared Function SustituirVariablesParaEvaluarRegla(ByVal acom As cComunArea, ByVal TxtSql As String, ByVal ColeccionDeDatos As Collection) As Object
        Dim Nombre As String

        TxtSql = SustituirVariables_Perfil(acom, TxtSql)

        ' A Nothing collection makes the For Each raise NullReferenceException after the profile
        ' pass has run.
        For Each ClausulaDato As Object In ColeccionDeDatos
            Dim Or_ClausulaDato As cDatoProceso = Nothing

            If TypeOf ClausulaDato Is cReglaDato Then
                Or_ClausulaDato = CType(ClausulaDato, cReglaDato).MiDato
            Else
                Or_ClausulaDato = CType(ClausulaDato, cDatoProceso)
            End If

            ' For example, a datum with fColumnName "Importe" builds "[@VALMELOR!Importe]".
            Nombre = SCRIPT_PrefijoCampo & Or_ClausulaDato.fColumnName & "]"

            If (Contiene(TxtSql, Nombre)) Then
                If Or_ClausulaDato.IsNull Then
                    ' "x = [@VALMELOR!Importe]" with a null datum becomes "x = null". The token is
                    ' matched in any casing because Contiene and CompareMethod.Text both ignore
                    ' case.
                    TxtSql = Replace(TxtSql, Nombre, "null", , , CompareMethod.Text)
                Else
                    TxtSql = Replace(TxtSql, Nombre, Or_ClausulaDato.SQlValue(cDatoProceso.eModoSqlValue.AniadirComillas), , , CompareMethod.Text)
                End If

            End If

        Next

        Return TxtSql
    End Function
#End Region

#Region " Sustituir variables en Coditions de propiedades de CLF "

    ''' <summary>
    ''' Main substitution pass. The order is: profile, an early exit, removal of the marker tokens,
    ''' developer, agenda, answer id, catalog-process data, and finally the form's name, flags, ids
    ''' and field values, climbing up through the parent forms. Each step replaces only the tokens
    ''' still present, so when several sources can fill the same token (for example Sys.Id), the
    ''' earliest source in this order wins.
    ''' </summary>
    Public Shared Function SustituirVariables(ByVal acom As cComunArea, ByVal TxtSql As String, _
                        Optional ByRef aAgenda As cAgenda = Nothing, _
                        Optional ByVal idRespuesta As String = "",
                        Optional ByRef aCatProceso As cCatalogProceso = Nothing, _
                        Optional ByRef aFormulario As cCatalogFormulario = Nothing, _
                        Optional ByVal ModoComillas As cDatoProceso.eModoSqlValue = cDatoProceso.eModoSqlValue.SinAniadirComillas, _
                        Optional ByVal IgnorarRefreshForm As Boolean = True, _
                        Optional ByVal SustituirVariablesDeSubformulariosHijos As Boolean = True, _
                        Optional ByVal SustituirVariablesDeFormularioContenedor As Boolean = True, _
                        Optional ByVal NivelRecursividad As Integer = 0) As String

        TxtSql = SustituirVariables_Perfil(acom, TxtSql)

        ' After the profile pass, text holding neither "[@VALMELOR!" nor "[%" in any casing is
        ' returned at once, so plain SQL costs only the profile pass.
        If InStr(1, TxtSql, SCRIPT_PrefijoCampo, CompareMethod.Text) <= 0 AndAlso InStr(1, TxtSql, SCRIPT_PrefijoAntiguo_Ini, CompareMethod.Text) <= 0 Then
            Return TxtSql
        End If

        ' The refresh marker is deleted only when IgnorarRefreshForm is True.
        ' SustituirVariablesKanban passes False, and the marker stays for its caller.
        If IgnorarRefreshForm Then
            TxtSql = Replace(TxtSql, SCRIPT_VALMELORSysRefreshForm, "", , , CompareMethod.Text)
        End If

        ' The ActivarDinamico markers are deleted outright whatever the arguments, so they never
        ' reach the executed text.
        TxtSql = Replace(TxtSql, SCRIPT_ActivarDinamico1, String.Empty, , , CompareMethod.Text)
        TxtSql = Replace(TxtSql, SCRIPT_ActivarDinamico2, String.Empty, , , CompareMethod.Text)
        TxtSql = Replace(TxtSql, SCRIPT_ActivarDinamico, String.Empty, , , CompareMethod.Text)

        ' Uses the same developer mapping as SustituirVariables_Perfil: the developer's DNI in
        ' development mode, otherwise NULL.
        If Not acom Is Nothing Then
            If acom.DesarrolloActivo Then
                TxtSql = Replace(TxtSql, SCRIPT_VALMELORSysDesarrollador, acom.MiDesarrollador.DNI, , , CompareMethod.Text)
                TxtSql = Replace(TxtSql, SCRIPT_IdDesarrollador, acom.MiDesarrollador.DNI, , , CompareMethod.Text)
            Else
                TxtSql = Replace(TxtSql, SCRIPT_VALMELORSysDesarrollador, "NULL", , , CompareMethod.Text)
                TxtSql = Replace(TxtSql, SCRIPT_IdDesarrollador, "NULL", , , CompareMethod.Text)
            End If
        End If

        ' Sys.Id takes the agenda id, or "-1" when it is null. Because the agenda runs first, the
        ' process and form sources later only fill a Sys.Id that is still present.
        If Not aAgenda Is Nothing Then
            TxtSql = Replace(TxtSql, SCRIPT_VALMELORSysId, IIf(cUtilCadena.IsNull(aAgenda.IdAgenda), "-1", aAgenda.IdAgenda), , , CompareMethod.Text)
            TxtSql = Replace(TxtSql, SCRIPT_VALMELORSysDNICreador, aAgenda.DNICreador, , , CompareMethod.Text)
        End If

        ' The answer-id token is replaced only for a non-null idRespuesta. Otherwise it is left as
        ' is.
        If cUtilCadena.IsNotNull(idRespuesta) Then
            TxtSql = Replace(TxtSql, SCRIPT_VALMELORSysRespuestaId, idRespuesta, , , CompareMethod.Text)
        End If

        If Not aCatProceso Is Nothing Then

            If Not aCatProceso.MiProceso Is Nothing Then
                TxtSql = Replace(TxtSql, SCRIPT_VALMELORSysId, IIf(cUtilCadena.IsNull(aCatProceso.MiProceso.AgendaId), "-1", aCatProceso.MiProceso.AgendaId), , , CompareMethod.Text)
            End If

            ' For column Estado the token is "[@VALMELOR!WF_PROCESO.Estado]". With a null value in
            ' SinAniadirComillas mode, a quoted occurrence is collapsed first. So "e =
            ' '[@VALMELOR!WF_PROCESO.Estado]'" becomes "e = null", not "e = 'null'".
            If InStr(1, TxtSql, SCRIPT_PrefijoCampoWF, CompareMethod.Text) <> 0 Then
                For Each DatoWF As cDatoProceso In aCatProceso.DatosProceso(False)
                    Dim NombreWF As String = SCRIPT_PrefijoCampoWF & DatoWF.fColumnName & "]"

                    If Contiene(TxtSql, NombreWF) Then
                        If DatoWF.IsNull Then
                            If ModoComillas = cDatoProceso.eModoSqlValue.SinAniadirComillas Then
                                TxtSql = Replace(TxtSql, "'" & NombreWF.Trim & "'", "null", , , CompareMethod.Text)
                            End If
                            TxtSql = Replace(TxtSql, NombreWF, "null", , , CompareMethod.Text)
                        Else
                            TxtSql = Replace(TxtSql, NombreWF, DatoWF.SQlValue(ModoComillas), , , CompareMethod.Text)
                        End If
                    End If
                Next
            End If

            ' The same process data are matched a second time under the plain field prefix, so a
            ' template may reference a process datum either way.
            If InStr(1, TxtSql, SCRIPT_PrefijoCampo, CompareMethod.Text) <> 0 Then
                For Each DatoCampo As cDatoProceso In aCatProceso.DatosProceso(False)
                    Dim NombreCampo As String = SCRIPT_PrefijoCampo & DatoCampo.fColumnName & "]"

                    If Contiene(TxtSql, NombreCampo) Then
                        If DatoCampo.IsNull Then
                            If ModoComillas = cDatoProceso.eModoSqlValue.SinAniadirComillas Then
                                TxtSql = Replace(TxtSql, "'" & NombreCampo.Trim & "'", "null", , , CompareMethod.Text)
                            End If
                            TxtSql = Replace(TxtSql, NombreCampo, "null", , , CompareMethod.Text)
                        Else
                            TxtSql = Replace(TxtSql, NombreCampo, DatoCampo.SQlValue(ModoComillas), , , CompareMethod.Text)
                        End If
                    End If
                Next
            End If

        End If

        If Not aFormulario Is Nothing Then

            ' The form's origin process is looked up only when no catalog process was passed. Its
            ' AgendaId then fills any Sys.Id left, with "-1" for null.
            If aCatProceso Is Nothing Then
                Dim ProcesoOrigen As cProceso = aFormulario.BuscarProcesoOrigen()
                If Not ProcesoOrigen Is Nothing Then
                    TxtSql = Replace(TxtSql, SCRIPT_VALMELORSysId, IIf(cUtilCadena.IsNull(ProcesoOrigen.AgendaId), "-1", ProcesoOrigen.AgendaId), , , CompareMethod.Text)
                End If
            End If

            ' The form name is lowercased and wrapped in single quotes, so a form named Alta
            ' yields 'alta'.
            TxtSql = Replace(TxtSql, SCRIPT_NbFormulario, "'" & aFormulario.Nombre.ToLower & "'", , , CompareMethod.Text)
            TxtSql = Replace(TxtSql, SCRIPT_VALMELORSysNbFormulario, "'" & aFormulario.Nombre.ToLower & "'", , , CompareMethod.Text)

            ' The read-only flag and the changed flag become the text "1" or "0".
            TxtSql = Replace(TxtSql, SCRIPT_SLFormulario, IIf(aFormulario.Formulario_Renderizado_En_Solo_Lectura, "1", "0"), , , CompareMethod.Text)
            TxtSql = Replace(TxtSql, SCRIPT_VALMELORSysSLFormulario, IIf(aFormulario.Formulario_Renderizado_En_Solo_Lectura, "1", "0"), , , CompareMethod.Text)
            TxtSql = Replace(TxtSql, SCRIPT_VALMELORSysHaCambiado, IIf(aFormulario.check_HaCambiado, "1", "0"), , , CompareMethod.Text)

            ' Both aliases of the form id go through pAux_SustituirIdGenerico, so a null
            ' IdRegistroDatos becomes -1 and quoting follows ModoComillas.
            TxtSql = pAux_SustituirIdGenerico(TxtSql, SCRIPT_VALMELORSysIdForm, aFormulario.IdRegistroDatos, ModoComillas)
            TxtSql = pAux_SustituirIdGenerico(TxtSql, SCRIPT_IdForm, aFormulario.IdRegistroDatos, ModoComillas)

            ' The parent-id aliases are resolved only when the form has a parent record id. That
            ' helper is called without ModoComillas, so it uses its own default, AniadirComillas.
            If cUtilCadena.IsNotNull(aFormulario.IdRegistroDatosPadre) Then
                TxtSql = aux_SustituirVariablesEnCamposFormularios__(TxtSql, aFormulario.IdRegistroDatosPadre)
            End If

            ' Starts the field walk at level 0, the form itself, using the plain field prefix.
            TxtSql = aux_RecorrerYReemplazarValoresDeCamposDelFormulario(acom, TxtSql, aFormulario, ModoComillas, 0)

        End If

        Return TxtSql

    End Function

    Protected Shared Function aux_RecorrerYReemplazarValoresDeCamposDelFormulario(ByVal acom As cComunArea, ByVal TxtSql As String, ByVal aFormulario As cCatalogFormulario, ByVal ModoComillas As cDatoProceso.eModoSqlValue, ByVal Nivel As Integer) As Object
        Dim Prefijo As Object = SCRIPT_PrefijoCampo

        ' For example, at Nivel 2 the prefix is "[@VALMELORPadre2!", and
        ' "[@VALMELORPadre2!Sys.IdForm]" receives this form's IdRegistroDatos.
        If Nivel > 0 Then
            Prefijo = SCRIPT_PrefijoCampoDelFormularioPadre.Replace("[SUSTITUIRxNIVEL]", Nivel.ToString())
            TxtSql = pAux_SustituirIdGenerico(TxtSql, SCRIPT_PrefijoCampoIdDelFormularioPadre.Replace("[SUSTITUIRxNIVEL]", Nivel.ToString()), aFormulario.IdRegistroDatos, ModoComillas)
        End If

        Dim FormPadre As cCatalogFormulario

        If InStr(1, TxtSql, Prefijo, CompareMethod.Text) <> 0 Then
            For Each Dato As cDatoProceso In aFormulario.DatosFormulario
                Dim NombreCampo As String = Prefijo + Dato.fColumnName + "]"

                If Contiene(TxtSql, NombreCampo) Then
                    If Dato.IsNull Then
                        ' With a null value in SinAniadirComillas mode, "'[@VALMELOR!X]'"
                        ' collapses to null rather than 'null'.
                        If ModoComillas = cDatoProceso.eModoSqlValue.SinAniadirComillas Then
                            TxtSql = Replace(TxtSql, "'" & NombreCampo & "'", "null", , , CompareMethod.Text)
                        End If
                        TxtSql = Replace(TxtSql, NombreCampo, "null", , , CompareMethod.Text)
                    Else
                        ' In AniadirComillas mode the template's own quotes around the token are
                        ' dropped first. "'[@VALMELOR!X]'" is then treated like "[@VALMELOR!X]"
                        ' before ReplaceValue(ModoComillas) is inserted.
                        If ModoComillas = cDatoProceso.eModoSqlValue.AniadirComillas Then
                            TxtSql = Replace(TxtSql, "'" & NombreCampo & "'", NombreCampo, , , CompareMethod.Text)
                        End If
                        TxtSql = Replace(TxtSql, NombreCampo, Dato.ReplaceValue(ModoComillas), , , CompareMethod.Text)
                    End If
                End If
            Next
        End If

        FormPadre = aFormulario.FormularioPadre()
        ' The Nivel < 10 bound caps the climb even if the chain of parent forms is longer or loops
        ' back on itself.
        If Not FormPadre Is Nothing And Nivel < 10 Then
            TxtSql = aux_RecorrerYReemplazarValoresDeCamposDelFormulario(acom, TxtSql, FormPadre, ModoComillas, Nivel + 1)
        End If

        Return TxtSql

    End Function
#End Region

#Region "Sustituir otras variables"

    ''' <summary>
    ''' Tests for a substring without regard to case by lowercasing both strings. Neither argument
    ''' may be Nothing.
    ''' </summary>
    Public Shared Function Contiene(ByVal Texto As String, ByVal ValorSustituido As String) As Boolean

        Return Texto.ToLower.Contains(ValorSustituido.ToLower)

    End Function

    ''' <summary>
    ''' Replaces without regard to case only when the value is present; otherwise it returns the
    ''' input string untouched.
    ''' </summary>
    Public Shared Function ReplaceSiExiste(ByVal Texto As String, ByVal ValorSustituido As String, ByVal ValorParaSustituir As String) As String

        If Contiene(Texto, ValorSustituido) Then
            Return Replace(Texto, ValorSustituido, ValorParaSustituir, , , CompareMethod.Text)
        Else
            Return Texto
        End If

    End Function


#End Region

#Region "Funciones para ganar tiempo. Solo sustituimos las Agendas y los elementos del repositorio que sean las que tienen el:  ACTIVAR_DINAMICO"
    ''' <summary>
    ''' Runs the profile pass for the given employee first, which may differ from acom's employee.
    ''' It then runs the full SustituirVariables, whose own profile pass only meets the tokens still
    ''' left.
    ''' </summary>
    Public Shared Function SustituirVariablesEnPrimerVistazo(ByVal aEmp As cEmpleado, ByVal acom As cComunArea, ByVal TxtSql As String, _
                        Optional ByRef aAgenda As cAgenda = Nothing, _
            Optional ByVal idRespuesta As String = "",
                        Optional ByRef aCatProceso As cCatalogProceso = Nothing, _
            Optional ByRef aFormulario As cCatalogFormulario = Nothing, _
            Optional ByVal ModoComillas As cDatoProceso.eModoSqlValue = cDatoProceso.eModoSqlValue.SinAniadirComillas, _
            Optional ByVal IgnorarRefreshForm As Boolean = True) As String

        Dim NuevoTxt As String = pSustituirVariables_Perfil(aEmp, TxtSql)

        NuevoTxt = SustituirVariables(acom, NuevoTxt, aAgenda, idRespuesta, aCatProceso, aFormulario, ModoComillas, IgnorarRefreshForm)

        Return NuevoTxt

    End Function

#End Region

#Region "Sustituir Variables en formularios renderizados . ¡ojo! Cuello de botella al minimo rendimiento"
    ''' <summary>
    ''' Used for rendered forms. Parent-id aliases come from the container's parent record id, then
    ''' [%IdEnEjecucion%] is filled (with -1 when cUtilCadena.IsNull holds). Last comes the full
    ''' pass over the container form, with the caller's ModoComillas, which defaults to
    ''' AniadirComillas.
    ''' </summary>
    Public Shared Function SustituirVariables_ObtenerRowsCamposFormularios__(ByVal acom As cComunArea, ByVal TxtSql As String, Optional ByVal IdEnEjecucion As String = "", _
                        Optional ByVal FormularioContenedor As cCatalogFormulario = Nothing, _
                        Optional ByVal ModoComillas As cDatoProceso.eModoSqlValue = cDatoProceso.eModoSqlValue.AniadirComillas)

        Dim NuevoTxt As String = TxtSql

        If Not FormularioContenedor Is Nothing AndAlso Not cUtilCadena.IsNull(FormularioContenedor.IdRegistroDatosPadre) Then
            NuevoTxt = aux_SustituirVariablesEnCamposFormularios__(NuevoTxt, FormularioContenedor.IdRegistroDatosPadre)
        End If

        NuevoTxt = pAux_SustituirIdGenerico(NuevoTxt, SCRIPT_IdEnEjecucion, IdEnEjecucion, ModoComillas)

        Return SustituirVariables(acom, NuevoTxt, Nothing, Nothing, Nothing, FormularioContenedor, ModoComillas)

    End Function
    ''' <summary>
    ''' Fills the three parent-id aliases, [%IdPadre%], Sys.IdPadre and [%PadreId%], with the same
    ''' id through pAux_SustituirIdGenerico.
    ''' </summary>
    Private Shared Function aux_SustituirVariablesEnCamposFormularios__(ByVal TxtSql As String, ByVal PadreId As String, Optional ByVal ModoComillas As cDatoProceso.eModoSqlValue = cDatoProceso.eModoSqlValue.AniadirComillas, Optional ByVal Nivel As Integer = 0) As String
        Dim NuevoTxt As String = TxtSql

        NuevoTxt = pAux_SustituirIdGenerico(NuevoTxt, SCRIPT_IdPadre, PadreId, ModoComillas)
        NuevoTxt = pAux_SustituirIdGenerico(NuevoTxt, SCRIPT_VALMELORSysIdPadre, PadreId, ModoComillas)
        NuevoTxt = pAux_SustituirIdGenerico(NuevoTxt, SCRIPT_PadreId, PadreId, ModoComillas)

        Return NuevoTxt
    End Function

#End Region

#Region "Sustituir Variables escenciales para atributos de controles web"

    ''' <summary>
    ''' Fills the long Sys.IdElementoSeleccionado form first, then the short
    ''' [%IdElementoSeleccionado%] form, both with the same id and quoting mode.
    ''' </summary>
    Public Shared Function SustituirVariable_IdElementoSeleccionado_(ByVal TxtSQL As String, ByVal IdElementoSeleccionado As String, Optional ByVal ModoComillas As cDatoProceso.eModoSqlValue = cDatoProceso.eModoSqlValue.SinAniadirComillas) As String

        Return pAux_SustituirIdGenerico(pAux_SustituirIdGenerico(TxtSQL, SCRIPT_VALMELORSysIdElementoSeleccionado, IdElementoSeleccionado, ModoComillas), SCRIPT_IdElementoSeleccionado, IdElementoSeleccionado, ModoComillas)

    End Function
    ''' <summary>
    ''' A null id becomes ValorSiEsNull, which is -1 unless the caller gives another value. In
    ''' AniadirComillas mode a non-numeric id is trimmed, its quotes doubled and the whole wrapped
    ''' in quotes, after any quotes in the template around the token are dropped: a'b gives 'a''b'.
    ''' A numeric id such as 42 goes in bare. In other modes the id only has its quotes doubled, and
    ''' any template quotes stay.
    ''' </summary>
    Protected Shared Function pAux_SustituirIdGenerico(ByVal TxtSQL As String, ByVal ClaveSustitucion As String, ByVal IdElemento As String, _
        Optional ByVal ModoComillas As cDatoProceso.eModoSqlValue = cDatoProceso.eModoSqlValue.SinAniadirComillas, _
        Optional ByVal ValorSiEsNull As String = "-1") As String
        '***********************
        'Objetivo:Sustituir un Id generico 
        'Importante: el modo de comillas no en el procedimiento por ésto. Al poner comillas. Primero se sustituye las variables y luego se inluyen las comillas
        '***********************
        If cUtilCadena.IsNull(IdElemento) Then
            TxtSQL = Replace(TxtSQL, ClaveSustitucion, ValorSiEsNull, , , CompareMethod.Text)
        Else
            If ModoComillas = cDatoProceso.eModoSqlValue.AniadirComillas Then
                If Not IsNumeric(IdElemento) Then
                    TxtSQL = Replace(TxtSQL, "'" & ClaveSustitucion & "'", ClaveSustitucion, , , CompareMethod.Text)
                    TxtSQL = Replace(TxtSQL, ClaveSustitucion, "'" & IdElemento.Trim.Replace("'", "''") & "'", , , CompareMethod.Text)
                Else
                    TxtSQL = Replace(TxtSQL, ClaveSustitucion, IdElemento, , , CompareMethod.Text)
                End If
            Else
                TxtSQL = Replace(TxtSQL, ClaveSustitucion, IdElemento.Replace("'", "''"), , , CompareMethod.Text)
            End If
        End If


        Return TxtSQL


    End Function
#End Region

    ''' <summary>
    ''' Returns String.Empty for null text. Otherwise it runs the full pass with IgnorarRefreshForm
    ''' False, which keeps the refresh marker. The selected card id comes next, then the lane ids,
    ''' whose null value is 0 instead of -1.
    ''' </summary>
    Public Shared Function SustituirVariablesKanban(ByVal acom As cComunArea, ByVal TxtSql As String, _
                       ByVal aAgenda As cAgenda, _
                       ByVal aCatProceso As cCatalogProceso, _
                       ByVal aFormulario As cCatalogFormulario, ByVal aid As String, _
                       ByVal idlanedestino As String, ByVal idlaneOrigen As String) As String

        Dim NuevoTxt As String

        If cUtilCadena.IsNull(TxtSql) Then Return String.Empty

        NuevoTxt = SustituirVariables(acom, TxtSql, aAgenda, , aCatProceso, aFormulario, _
                                      cDatoProceso.eModoSqlValue.SinAniadirComillas, False)

        NuevoTxt = SustituirVariable_IdElementoSeleccionado_(NuevoTxt, aid)

        NuevoTxt = pAux_SustituirIdGenerico(NuevoTxt, SCRIPT_IDLaneOrigen, idlaneOrigen, cDatoProceso.eModoSqlValue.SinAniadirComillas, 0)
        NuevoTxt = pAux_SustituirIdGenerico(NuevoTxt, SCRIPT_IDLaneDestino, idlanedestino, cDatoProceso.eModoSqlValue.SinAniadirComillas, 0)


        Return NuevoTxt

    End Function
#Region "Sustituir variabres en repositorio de elementos KLF y CLF"
    ''' <summary>
    ''' Fills the selected element id, then the numbered parent-node tokens, then runs the full pass
    ''' over FormularioContenedor. That final pass always uses AniadirComillas, whatever
    ''' ModoComillas is.
    ''' </summary>
    Public Shared Function SustituirVariablesEnRepositorio(ByVal acom As cComunArea, ByVal TxtSql As String, Optional ByVal IdItem As String = "", Optional ByVal RepositorioElemento As cRepositorioElemento = Nothing, Optional ByVal IdsDeNodosPadre() As String = Nothing, Optional ByVal FormularioContenedor As cCatalogFormulario = Nothing, Optional ByVal ModoComillas As cDatoProceso.eModoSqlValue = cDatoProceso.eModoSqlValue.AniadirComillas) As String
        Dim NuevoTxt As String
        Dim NivelMaximoRepositorio As Integer

        'Joyita: sustituir las variables de los campos padre en las propiedades del repositorio

        'Sustituir elementos comunes
        NuevoTxt = SustituirVariable_IdElementoSeleccionado_(TxtSql, IdItem, ModoComillas)

        ' Parent-node tokens are filled only when both the repository element and the id array are
        ' given.
        If Not RepositorioElemento Is Nothing And Not IdsDeNodosPadre Is Nothing Then

            NivelMaximoRepositorio = RepositorioElemento.NivelDelRepositorio


            Dim ContRec As Integer

            ' Only the last min(array length, NivelDelRepositorio) ids are used, and [%IdPadre1%]
            ' receives the last element. With ids {10, 20, 30} and level 5: IdPadre1 gets 30,
            ' IdPadre2 gets 20 and IdPadre3 gets 10. With level 2: IdPadre1 gets 20, IdPadre2 gets
            ' 10, and 30 is not used.
            ContRec = IdsDeNodosPadre.Length
            If ContRec > NivelMaximoRepositorio Then ContRec = NivelMaximoRepositorio

            For ContNodo As Integer = 1 To ContRec

                If IdsDeNodosPadre.Length >= (ContRec - ContNodo) + 1 Then
                    Dim ClavePadre As String = SCRIPT_IdPadreRep.Replace("SUSTITUIR", ContNodo.ToString())

                    NuevoTxt = pAux_SustituirIdGenerico(NuevoTxt, ClavePadre, IdsDeNodosPadre(ContRec - ContNodo), ModoComillas)
                End If

            Next

        End If

        Return SustituirVariables(acom, NuevoTxt, Nothing, Nothing, Nothing, FormularioContenedor, cDatoProceso.eModoSqlValue.AniadirComillas)

    End Function

#End Region

    ''' <summary>
    ''' For combo queries. [%IdPadre%] is filled from idComboPadre first, so the form's own parent
    ''' id only reaches the other aliases. With a form, its ids and its field values are
    ''' substituted, and a final profile pass runs in every case.
    ''' </summary>
    Public Shared Function SustituirVariablesParaCamposCombo(ByVal acom As cComunArea, ByVal TxtSql As String, Optional ByVal idComboPadre As String = "", _
                        Optional ByRef aFormulario As cCatalogFormulario = Nothing, _
                        Optional ByVal ModoComillas As cDatoProceso.eModoSqlValue = cDatoProceso.eModoSqlValue.SinAniadirComillas, _
                        Optional ByVal IgnorarRefreshForm As Boolean = True) As String

        ' ''Reemplazar variables del Perfil y hacer tx
        Dim NuevoTxt As String = TxtSql

        'Permite sustituir las clave del combo padre (del combo actual) en los campos combo(ojo no necesitan dependencias)
        ' Parece que el campo idpadre es multiuso se usa tambien en reports y avances
        NuevoTxt = pAux_SustituirIdGenerico(NuevoTxt, SCRIPT_IdPadre, idComboPadre, ModoComillas)

        If Not aFormulario Is Nothing Then

            'Permite sustituir las clave del formulario actual
            NuevoTxt = pAux_SustituirIdGenerico(NuevoTxt, SCRIPT_IdEnEjecucion, IIf(aFormulario.IdRegistroDatos = "", "-99", aFormulario.IdRegistroDatos), ModoComillas)
            NuevoTxt = pAux_SustituirIdGenerico(NuevoTxt, SCRIPT_VALMELORSysIdPadre, IIf(aFormulario.IdRegistroDatosPadre = "", "-99", aFormulario.IdRegistroDatosPadre), ModoComillas)
            NuevoTxt = pAux_SustituirIdGenerico(NuevoTxt, SCRIPT_IdPadre, IIf(aFormulario.IdRegistroDatosPadre = "", "-99", aFormulario.IdRegistroDatosPadre), ModoComillas)
            NuevoTxt = pAux_SustituirIdGenerico(NuevoTxt, SCRIPT_PadreId, IIf(aFormulario.IdRegistroDatosPadre = "", "-99", aFormulario.IdRegistroDatosPadre), ModoComillas)

            ''Reemplazar variables del formulario actual(CLF)
            NuevoTxt = SustituirVariables(acom, NuevoTxt, Nothing, , Nothing, aFormulario, ModoComillas, IgnorarRefreshForm, True, True)

        End If
        ' Without a form, this is the only profile pass the combo text receives.
        Return SustituirVariables_Perfil(acom, NuevoTxt)

    End Function


#Region "Autocomplete"
    ''' <summary>
    ''' Runs the full pass in AniadirComillas mode, then [%value%] with cUtilCadena.SQL(query), or
    ''' empty when query is null. Then [%pattern%] receives a LIKE pattern in which each space
    ''' becomes % and the whole is wrapped in %.
    ''' </summary>
    Public Shared Function SustituirVariablesParaAutocomplete(ByVal acom As cComunArea, ByVal TxtSql As String, _
                        ByRef aAgenda As cAgenda, _
                        ByRef aCatProceso As cCatalogProceso, _
                        ByRef aFormulario As cCatalogFormulario, _
                        ByVal query As String) As String

        ''reemplazamos el value que es realizado en código se debe facilitar en la condition de NO BBDD como valor para facilitar eñ trabajo al diseñador , algo del type SCRIPT_VALMELORCurrentDate 
        Dim NuevoTxt As String = Replace(SustituirVariables(acom, TxtSql, aAgenda, String.Empty, aCatProceso, aFormulario, cDatoProceso.eModoSqlValue.AniadirComillas), SCRIPT_Value, IIf(cUtilCadena.IsNull(query), String.Empty, cUtilCadena.SQL(query)), , , CompareMethod.Text)
        ' For example, the query "ab cd" gives "%ab%cd%", and a Nothing query gives "%%".
        Dim Pattern As String = "%" & If(query, String.Empty).Replace(" ", "%") & "%"
        Return Replace(NuevoTxt, SCRIPT_Pattern, IIf(cUtilCadena.IsNull(Pattern), "''", cUtilCadena.SQL(Pattern)), , , CompareMethod.Text)


    End Function

#End Region

End Class
