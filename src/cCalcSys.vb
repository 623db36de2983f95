Imports _Comunes.cUtilCadena
Imports _Comunes
''' <summary>
''' Script-facing helper. Each public member is what server-side scripts call. The
''' Spanish-named members in the compatibility region forward to the English ones, so
''' changes belong in the English member.
''' </summary>
Public Class cCalcSys
        Inherits cClaseBaseParaJSScript


        Protected pProc As cProceso = Nothing
        Protected pForm As cCatalogFormulario = Nothing
        Protected pDb As cCalcBd = Nothing
        Protected pidElementoSeleccionado As String = String.Empty
        Protected pRespuestaId As String = String.Empty
        Protected pLg As cCalcJsLanguaje = Nothing


        ''' <summary>
        ''' aForm and aProc may be Nothing. Members that depend on them check for that and
        ''' fall back to -1 or False.
        ''' </summary>
        Public Sub New(ByVal acom As cComunArea, ByRef aForm As cCatalogFormulario, ByRef aProc As cProceso)
                MyBase.New(acom)
                pDb = New cCalcBd(acom.BaseDatos)
                pProc = aProc
                pForm = aForm
        End Sub
        Public ReadOnly Property db() As cCalcBd
                Get
                        Return pDb
                End Get
        End Property

        ''' <summary>
        ''' Returns the area's default database when IsNull(identifier) holds. Returns
        ''' Nothing when the identifier names no additional database, or when the lookup
        ''' fails after the error is handled.
        ''' </summary>
        Public Function getdb(ByVal identifier As String) As cCalcBd
                Try
                        If IsNull(identifier) Then Return db
                        Dim odb As _Comunes.cBaseDatos = MiCom.AdicionalDataBase(identifier)
                        If odb Is Nothing Then Return Nothing
                        Return New cCalcBd(odb)
                Catch ex As Exception
                        TrataError(ex, "getdb")
                        Return Nothing
                End Try
        End Function
        ''' <summary>
        ''' Numeric identifiers go through their string form, so 3 and "3" select the same
        ''' database.
        ''' </summary>
        Public Function getdb(ByVal identifier As Integer) As Object
                Return getdb(identifier.ToString())
        End Function
        Public ReadOnly Property id() As Integer
                Get
                        ' -1 means the script runs without a process.
                        If pProc Is Nothing Then Return -1
                        Return CInt(pProc.AgendaId)

                End Get
        End Property
        Public ReadOnly Property idForm() As String
                Get
                        ' The Integer -1 is converted to the String "-1" when there is no
                        ' form.
                        If pForm Is Nothing Then Return -1
                        Return pForm.IdRegistroDatos
                End Get
        End Property
        Public ReadOnly Property contract() As Integer
                Get
                        Return MiCom.MiContratoId
                End Get
        End Property
        Public ReadOnly Property DNI() As Integer
                Get
                        Return MiCom.MiDNI
                End Get
        End Property
        Public ReadOnly Property nbAlias() As String
                Get
                        ' The alias is upper-cased, so scripts comparing it must use upper
                        ' case.
                        Return MiCom.MiEmpleadoObject.NbAlias.ToUpper
                End Get
        End Property
        Public ReadOnly Property idArea() As Integer
                Get
                        Return CInt(MiCom.MiAreaId)
                End Get
        End Property
        Public ReadOnly Property idJob() As String
                Get
                        Return MiCom.MiPuestoId
                End Get
        End Property

        Public ReadOnly Property language() As cCalcJsLanguaje
                Get
                        ' Created on first use and cached for the life of this object.
                        If pLg Is Nothing Then pLg = New cCalcJsLanguaje(MiCom)
                        Return pLg
                End Get
        End Property
        Public ReadOnly Property culture() As String
                Get
                        ' Lower-cased culture, so comparisons in scripts must use lower
                        ' case.
                        Return MiCom.MiEmpleadoObject.CulturaPais.ToLower
                End Get
        End Property
        ''' <summary>
        ''' Shares its backing field with idEnEjecucion and idElementoSeleccionado; setting
        ''' any one of them changes all three.
        ''' </summary>
        Public Property idSelected() As String
                Get
                        Return pidElementoSeleccionado
                End Get
                Set(ByVal value As String)
                        pidElementoSeleccionado = value
                End Set
        End Property
        ''' <summary>
        ''' Shares its backing field with respuestaId.
        ''' </summary>
        Public Property forkId() As String
                Get
                        Return pRespuestaId
                End Get
                Set(ByVal value As String)
                        pRespuestaId = value
                End Set
        End Property

        ''' <summary>
        ''' Alias over the same field as idSelected.
        ''' </summary>
        Public Property idEnEjecucion() As String
                Get
                        Return pidElementoSeleccionado
                End Get
                Set(ByVal value As String)
                        pidElementoSeleccionado = value
                End Set
        End Property

        Public ReadOnly Property parentId() As String
                Get
                        ' Same rule as padreId: the String "-1" when there is no form.
                        If pForm Is Nothing Then Return -1
                        Return pForm.IdRegistroDatosPadre
                End Get
        End Property


        ''' <summary>
        ''' Throws when the formatted text is not numeric. This happens with any format that
        ''' adds separators or letters.
        ''' </summary>
        Public Function formatNumDate(ByVal aDate As Object, ByVal formato$) As Long
                Dim ofecha = formatStrDate(aDate, formato)
                If IsNumeric(ofecha) Then
                        Return CLng(ofecha)
                Else
                        Throw New cALVAVEXException(MiCom.GetWord("¬La Fecha no puede convertirse a formato numerico:") & formato)
                End If


        End Function

        Public Function formatStrDate(ByVal aDate As Object, ByVal formato$) As String
                ' JS dates format themselves with the given format string.
                If TypeOf aDate Is cCalcJSDate Then
                        Dim oCalcJsDate As cCalcJSDate = aDate
                        formatStrDate = oCalcJsDate.ToString(formato)
                ElseIf TypeOf aDate Is cALVAVEXFecha Then
                        formatStrDate = CType(aDate, cALVAVEXFecha).ToString(formato)
                Else
                        Dim oFecha = New cALVAVEXFecha(aDate)
                        formatStrDate = oFecha.ToString(formato)
                End If


        End Function

        Public Function getCurrentDate() As cCalcJSDate
                ' The current time comes from the database, not from the web server clock,
                ' so all scripts share one clock.
                Dim aFecha As Date = pDb.now
                Return New cCalcJSDate(aFecha)
        End Function
        ''' <summary>
        ''' mes is zero-based, as in JavaScript Date: 0 gives January and 11 gives December.
        ''' A mes of 12 becomes month 13 and throws.
        ''' </summary>
        Public Function getDate(ByVal anio As Integer, ByVal mes As Integer, ByVal dia As Integer) As cCalcJSDate
                Dim aFecha As Date = New Date(anio, mes + 1, dia)
                Return New cCalcJSDate(aFecha)
        End Function
        ''' <summary>
        ''' Same zero-based month rule; seconds are fixed at 0.
        ''' </summary>
        Public Function getDate(ByVal anio As Integer, ByVal mes As Integer, ByVal dia As Integer, ByVal hora As Integer, ByVal minuto As Integer) As cCalcJSDate
                Dim aFecha As Date = New Date(anio, mes + 1, dia, hora, minuto, 0)
                Return New cCalcJSDate(aFecha)
        End Function

        ''' <summary>
        ''' Same zero-based month rule as the other getDate overloads.
        ''' </summary>
        Public Function getDate(ByVal anio As Integer, ByVal mes As Integer, ByVal dia As Integer, ByVal hora As Integer, ByVal minuto As Integer, ByVal segundo As Integer) As cCalcJSDate
                Dim aFecha As Date = New Date(anio, mes + 1, dia, hora, minuto, segundo)
                Return New cCalcJSDate(aFecha)
        End Function
        Public Function getDate(ByVal StrDate As String) As cCalcJSDate
                Return New cCalcJSDate(StrDate)
        End Function
        Public Function getDate(ByVal LngDate As Long) As cCalcJSDate
                Return New cCalcJSDate(LngDate)
        End Function
        Public Function getDate() As cCalcJSDate
                Return New cCalcJSDate
        End Function

        ''' <summary>
        ''' Without MiCom this returns an empty string. With MiCom it does not check that
        ''' the option exists, unlike the two-argument overload.
        ''' </summary>
        Public Function getOption(ByVal Clave As String) As String
                If MiCom Is Nothing Then Return String.Empty
                Return MiCom.GetOpcionValue(Clave)
        End Function
        ''' <summary>
        ''' AltValue is returned both when there is no MiCom and when the option is not
        ''' defined.
        ''' </summary>
        Public Function getOption(ByVal Clave As String, ByVal AltValue As String) As String
                If MiCom Is Nothing Then Return AltValue
                If MiCom.GetOpcion(Clave) Is Nothing Then Return AltValue
                Return MiCom.GetOpcionValue(Clave)
        End Function
        Public ReadOnly Property configuration() As cCalcWebConfiguration
                Get
                        ' A new wrapper is built on every access, so state set on one
                        ' instance is not seen through the next read.
                        If MiCom Is Nothing Then Return Nothing
                        Return New cCalcWebConfiguration(MiCom)
                End Get
        End Property
        ''' <summary>
        ''' Devuelve la traduccion de la cadena
        ''' </summary>
        ''' <param name="Cadena"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function translate(Cadena$) As Object
                ' With no MiCom the text comes back untranslated.
                If MiCom Is Nothing Then Return Cadena
                Return MiCom.GetWord(Cadena)
        End Function

        ''' <summary>
        ''' Crea un proceso con en la fecha actual y con la fase de iniciacion sp por defecto.
        ''' Esta funcion solo puede llamarse desde un proceso de tipo areas que tiene en su orden de diseño la caracteristica "permitirOtrosProcesos"- true.
        ''' También puede llamarse desde el Seleccionador de llamadas. 
        ''' </summary>
        ''' <param name="idProyecto">int numero de proyecto</param>
        ''' <param name="fecha">fecha de inicio del proceso a crear. Jsdate o string que será traducido a fecha</param>
        ''' <param name="asunto">Cadena con el asunto del proceso a crear.</param>
        ''' <param name="idContratoCreador">contrato que crea el proceso puede ser 0 para indicar el sistema</param>
        ''' <param name="idTipoProceso">Int numero del tipo de proceso</param>
        ''' <param name="idFaseInicial">Int numero de la fase de inicio. Puede dejarse en blanco para que lo seleccione</param>
        ''' <remarks>La llamada del proceso se traslada a la bd de destino</remarks>
        ''' <returns>Devuelbe el id del proceso con COMSU</returns>
        Public Function createProcess(ByVal idProyecto As Integer, ByVal fecha As Object, ByVal asunto As String, ByVal idContratoCreador As Integer _
                        , ByVal idTipoProceso As Integer, ByVal idFaseInicial As Integer) As Integer

                ' Defaults visto to False.
                Return createProcess(idProyecto, fecha, asunto, idContratoCreador, idTipoProceso, idFaseInicial, False)
        End Function


        Public Function createProcess(ByVal idProyecto As Integer, ByVal fecha As Object, ByVal asunto As String, ByVal idContratoCreador As Integer _
        , ByVal idTipoProceso As Integer, ByVal idFaseInicial As Integer, ByVal visto As Boolean) As Integer
                ' Defaults EjecutarRolesSegunFase to False.
                Return createProcess(idProyecto, fecha, asunto, idContratoCreador, idTipoProceso, idFaseInicial, visto, False)
        End Function
        Public Function createProcess(ByVal idProyecto As Integer, ByVal fecha As Object, ByVal asunto As String, ByVal idContratoCreador As Integer _
                        , ByVal idTipoProceso As Integer, ByVal idFaseInicial As Integer, ByVal visto As Boolean, ByVal EjecutarRolesSegunFase As Boolean) As Integer
                ' Errors are handed to MiCom.TrataError instead of rethrown. The caller
                ' then receives the Integer default 0 in place of an agenda id.
                Try
                        Return cProceso.CreateProcess(MiCom, idProyecto, fecha, asunto, idContratoCreador, idTipoProceso, idFaseInicial, visto, EjecutarRolesSegunFase).AgendaId
                Catch ex As Exception
                        MiCom.TrataError(ex.Message, "createProcess")
                End Try
        End Function



        Public Function NewProcess(ByVal idProyecto As Integer, ByVal fecha As Object, ByVal asunto As String, ByVal idContratoCreador As Integer _
                        , ByVal idTipoProceso As Integer, ByVal idFaseInicial As Integer, ByVal visto As Boolean, ByVal EjecutarRolesSegunFase As Boolean) As cCalcProceso
                ' Unlike createProcess, exceptions from creation reach the script. A
                ' Nothing result is returned as Nothing, not wrapped.
                Dim oPRoc As cProceso = cProceso.CreateProcess(MiCom, idProyecto, fecha, asunto, idContratoCreador, idTipoProceso, idFaseInicial, visto, EjecutarRolesSegunFase)
                If oPRoc Is Nothing Then Return Nothing
                Return New cCalcProceso(oPRoc)
        End Function
        Public Function NewProcess(ByVal idProyecto As Integer, ByVal fecha As Object, ByVal asunto As String, ByVal idContratoCreador As Integer _
                        , ByVal idTipoProceso As Integer, ByVal idFaseInicial As Integer, ByVal visto As Boolean) As cCalcProceso
                ' Defaults EjecutarRolesSegunFase to False.
                Return NewProcess(idProyecto, fecha, asunto, idContratoCreador, idTipoProceso, idFaseInicial, visto, False)
        End Function
        Public Function NewProcess(ByVal idProyecto As Integer, ByVal fecha As Object, ByVal asunto As String, ByVal idContratoCreador As Integer _
        , ByVal idTipoProceso As Integer, ByVal idFaseInicial As Integer) As cCalcProceso
                ' Defaults both visto and EjecutarRolesSegunFase to False.
                Return NewProcess(idProyecto, fecha, asunto, idContratoCreador, idTipoProceso, idFaseInicial, False, False)
        End Function


        Public Function advanceProcess(ByVal idContrato As Integer, ByVal IdAgenda As Integer, ByVal IdBifurcacion As Integer, _
                               ByVal Respuesta As String, ByVal ValidaCamino As Boolean, ByVal ValidaFormulario As Boolean, _
                         ByVal ValidaRespuesta As Boolean, ByVal EjecutaLaAccion As Boolean) As Boolean


                ' False is returned only here, when the helper has no current process.
                ' Every other outcome is True or an exception.
                If pProc Is Nothing Then Return False
                Dim Ruta As String = Me.MiCom.RutaFicherosTemporales
                Dim sError As String = String.Empty
                Dim oProc As cProceso = pProc
                ' Reuses the in-memory process when the agenda matches, so changes it
                ' holds are not replaced by a reload.
                If Not (pProc Is Nothing) AndAlso IdAgenda = pProc.AgendaId Then
                        oProc = pProc
                Else
                        Dim oAgenda As New cAgenda(MiCom)
                        ' If the agenda cannot be loaded, oProc keeps the current process
                        ' instead of becoming Nothing.
                        If oAgenda.LoadXId(IdAgenda) Then oProc = oAgenda.Proceso
                End If
                If oProc Is Nothing Then
                        Throw New cALVAVEXException(MiCom.GetWord("¬Error: No existe la agenda " & IdAgenda))
                End If
                ' A Nothing phase means the advance failed; the details are in sError.
                Dim oFase As cCatalogProcesoFase = cProceso.sAvanzarProceso_(Me.MiCom, oProc, IdBifurcacion, Respuesta, ValidaCamino, ValidaFormulario, _
                                                                 ValidaRespuesta, EjecutaLaAccion, True, sError, Ruta)
                If oFase Is Nothing Then
                        Throw New cALVAVEXException("¬Error al avanzar de fase.")
                Else
                        Return True
                End If


        End Function
        ''' <summary>
        ''' ejecuta una url directamente realiza una llamada de tipo GET sin necesidad de sacar ninguna respuesta
        ''' </summary>
        ''' <param name="aURL">Direccion que se llamara desde servidor</param>
        ''' <remarks></remarks>
        Public Function exeURL(ByVal aURL As String) As Boolean
                ' Every outcome is logged. Failures return False and never throw to the
                ' script.
                Try
                        Dim lerror As String = String.Empty
                        MiCom.Log("cCalcSys.execURL:" & aURL, "OpenUrl")
                        ' The response is requested only to complete the GET; its content
                        ' is never read.
                        Dim oReqLlamada As System.Net.HttpWebRequest = System.Net.WebRequest.Create(aURL)
                        If oReqLlamada Is Nothing Then
                                lerror = MiCom.GetWord("¬Error al Crear la Llamada a la url") & ":" & aURL
                                MiCom.Log("cCalcSys.exeURL:" & lerror, "ERROR")
                                Return False
                        End If
                        ' GetResponse throws for HTTP error statuses, which lands in the
                        ' Catch and returns False.
                        Dim oRep As System.Net.HttpWebResponse = oReqLlamada.GetResponse
                        oRep.Close() ' Frees the connection: the host takes only two open at a time.
                        Return True
                Catch ex As Exception
                        MiCom.Log("cCalcSys.exeURL:" & ex.Message, "ERROR")
                        Return False
                End Try
        End Function
        Public Function newShellCommand() As cCalcJsExeCommand
                Return New cCalcJsExeCommand(MiCom)
        End Function
        ''' <summary>
        ''' crea un nuevo cliente de llamada a servicio web
        ''' </summary>
        ''' <returns>Devuelbe un objeto de tipo CalcWebService</returns>
        ''' <remarks>
        ''' el objeto creado permite de momento hacer llamadas tipo POST y GET es decir uno manda datos asincrono 
        ''' y el otro carga una url y espera un objeto DOM de respuesta que puede tratarse mediante XPATH
        ''' </remarks>
        Public Function newWs() As cCalcWS
                Return New cCalcWS(MiCom)
        End Function

        Public Overloads Function exeButton(ByVal idBoton As Integer, ByVal idRegistroDatos As String) As Boolean
                Return exeButton(idBoton, idRegistroDatos, String.Empty)
        End Function
        ''' <summary>
        ''' Ejecuta las acciones asociadas a un boton de un elementos de diseño
        ''' </summary>
        ''' <param name="idBoton">id del boton de un elemento de diseño que se quiere ejecutar</param>
        ''' <param name="idRegistroDatos">IdRegistroDatos del formulario que contiene el elemento de diseño</param>
        ''' <param name="idPadre">idRegistrodatos del formulario padre</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Function exeButton(ByVal idBoton As Integer, ByVal idRegistroDatos As String, ByVal idPadre As String) As Boolean
                Try
                        Dim lerror As String = String.Empty
                        ' Logged before running so the button, record and parent are
                        ' traced even if execution fails.
                        MiCom.Log("cCalcSys.exeButton [" & idBoton & "," & idRegistroDatos & "," & idPadre & "]", "exeButton")
                        Dim Resultado As cCalculo_ConFuncionesComoResultados = cCatalogFormulario.EjecutarBotonDeUnFormulario_(MiCom, idBoton, idRegistroDatos, idPadre, False, lerror, Nothing, Nothing)
                        ' Nothing means the button produced no result functions to run,
                        ' which counts as success.
                        If Resultado Is Nothing Then Return True
                        ' Result functions run here on the server, using the temporary
                        ' files folder.
                        Dim oevaluator As New cEjecutorDeFuncionesResultado(MiCom, MiCom.RutaFicherosTemporales, Nothing)
                        Return oevaluator.EjecutarFuncionesResultado(Resultado.FuncionesResultadoCalculo, lerror)
                Catch ex As Exception
                        ' Errors are handled without rethrowing, so the script only sees
                        ' False.
                        TrataErrorSTATIC(ex, MiCom, "exeButton", False)
                        Return False
                End Try
        End Function

        ''' <summary>
        ''' Writes a script-tagged debug entry; Nothing is recorded as the text "null".
        ''' </summary>
        Public Sub trace(ByVal value As Object)

                If value Is Nothing Then
                        trace("null")
                        Return
                End If
                Dim odeb As CDebugItem = BaseDatos.AddDebugInfo(value.ToString)
                ' AddDebugInfo may return Nothing, so the tag is set only when an entry
                ' was created.
                If Not odeb Is Nothing Then
                        odeb.Tipo = _Comunes.CDebugItem.eTipoCodigo.iScript

                End If
        End Sub

#Region "PARA Compatibilidad"
        ''' <summary>
        ''' devuelve el contrato seleccionado
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property contrato() As Integer
                Get
                        Return contract()
                End Get
        End Property

        ''' <summary>
        ''' devuelve el id del puesto
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property idPuesto() As String
                Get
                        Return idJob()
                End Get
        End Property

        Public ReadOnly Property idioma() As cCalcJsLanguaje
                Get
                        Return language()
                End Get
        End Property


        Public ReadOnly Property cultura() As String
                Get
                        Return culture()
                End Get
        End Property

        Public Property idElementoSeleccionado() As String
                Get
                        Return idSelected
                End Get
                Set(ByVal value As String)
                        idSelected = value
                End Set
        End Property

        Public Property respuestaId() As String
                Get
                        Return forkId
                End Get
                Set(ByVal value As String)
                        forkId = value
                End Set
        End Property


        Public ReadOnly Property padreId() As String
                Get
                        ' Duplicates parentId; both must keep the same "-1" rule.
                        If pForm Is Nothing Then Return -1
                        Return pForm.IdRegistroDatosPadre
                End Get
        End Property

        ''' <summary>
        ''' Convierte un objeto fecha transformandolo en un numero en el formato indicado
        ''' </summary>
        ''' <param name="aDate">Fecha que se quiere convertir</param>
        ''' <param name="formato">Formato en que se quiere convertir</param>
        ''' <returns>Devuelve un Long con el formato indicado</returns>
        ''' <remarks>El objeto puede ser un Date, un cALVAVEXFecha o un cCalcJSCDate</remarks>
        Public Function formatoNumFecha(ByVal aDate As Object, ByVal formato As String) As Long
                Return formatNumDate(aDate, formato)
        End Function
        ''' <summary>
        ''' Convierte un objeto fecha transformandolo en un string en el formato indicado
        ''' </summary>
        ''' <param name="aDate">Fecha que se quiere convertir</param>
        ''' <param name="formato">Formato en que se quiere convertir</param>
        ''' <returns>Devuelve un string con el formato indicado</returns>
        ''' <remarks>El objeto puede ser un Date, un cALVAVEXFecha o un cCalcJSCDate</remarks>
        Public Function formatoStrFecha(ByVal aDate As Object, ByVal formato As String) As String
                Return formatStrDate(aDate, formato)
        End Function

        ''' <summary>
        ''' Devuelve un JSDate con la fecha actual
        ''' </summary>
        ''' <returns>Objeto JsDate</returns>
        ''' <remarks>Se tiene en cuenta la mascara de sistema para la fecha</remarks>
        Public Function getFechaActual() As cCalcJSDate
                Return getCurrentDate()
        End Function
        ''' <summary>
        ''' Devuelve un JSDate con la fecha y hora especificada en el parametro cadena
        ''' </summary>
        ''' <param name="StrDate">Cadena a partir de la cual se obtiene la fecha</param>
        ''' <returns>Objeto JsDate</returns>
        ''' <remarks>Se tiene en cuenta la mascara de sistema para la fecha</remarks>
        Public Function getFecha(ByVal StrDate As String) As cCalcJSDate
                Return getDate(StrDate)
        End Function

        Public Function getFecha(ByVal LngDate As Long) As cCalcJSDate
                Return getDate(LngDate)
        End Function

        Public Function getFecha() As cCalcJSDate
                Return getDate()
        End Function

        ''' <summary>
        ''' Permite obtener un parametro de la seccion OPCIONES del web.config
        ''' </summary>
        ''' <param name="Clave">clave que se quiere obtener</param>
        ''' <returns>Devuelve un string</returns>
        Public Function getOpcion(ByVal Clave As String) As String
                Return getOption(Clave)
        End Function
        Public Function getOpcion(ByVal Clave As String, ByVal AltValue As String) As String
                Return getOption(Clave, AltValue)
        End Function


        ''' <summary>
        ''' Devuelve la traduccion de la cadena
        ''' </summary>
        ''' <param name="Cadena"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function traducir(ByVal Cadena$) As Object
                ' Same behaviour as translate; both must change together.
                If MiCom Is Nothing Then Return Cadena
                Return MiCom.GetWord(Cadena)
        End Function

#End Region

End Class
