Imports _Comunes

''' <summary>
''' Date-only field. It adds nothing to the shared date base. On XML load it gets the base's
''' time-zone conversion, and on output it sends the base's plain ToString with no reverse shift.
''' </summary>
<System.Serializable()> _
Public Class cCatalogProcesoCampo_Fecha
    Inherits cCatalogProcesoCampo_FechaBase

    Public Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(aCom, MarcarErrores)
    End Sub

End Class

''' <summary>
''' Date-and-time field. Its output reverses the zone shift that the base applies on load, so the
''' client sees the time in the employee's own zone again.
''' </summary>
<System.Serializable()> _
Public Class cCatalogProcesoCampo_FechaHora
    Inherits cCatalogProcesoCampo_FechaBase

    Public Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(aCom, MarcarErrores)
    End Sub

    ''' <summary>
    ''' Only forwards to the base load, which is where the conversion from the employee's zone to
    ''' the server's zone happens.
    ''' </summary>
    Public Overrides Sub CargarDatoXXML__(ByVal aXmlCampo As System.Xml.XmlNode)
        MyBase.CargarDatoXXML__(aXmlCampo)
    End Sub

    ''' <summary>
    ''' Builds the client value as "dd/MM/yyyy|HH:mm". A null value, an empty date object or a value
    ''' of any other type gives an empty string.
    ''' </summary>
    Public Overrides ReadOnly Property AjaxJSValue() As String
        Get
            If MiDatoProceso.IsNull Then
                Return String.Empty
            ElseIf TypeOf (MiDatoProceso.ObjValor) Is cALVAVEXFechaHora Then
                Dim aFH As cALVAVEXFechaHora = DirectCast(MiDatoProceso.ObjValor, cALVAVEXFechaHora)
                If aFH.IsNothing Then
                    Return String.Empty
                Else
                    ' This reverses the base CargarDatoXXML__ conversion. The stored value is read
                    ' as server-local time, taken to UTC, then moved into the employee's zone. If
                    ' the employee zone is two hours ahead of the server, a stored 08:00 is sent
                    ' as 10:00, which matches the 10:00 first received.
                    If Me.Convertir_Fecha_A_ZonaHoraria Then
                        Dim aLocalDate As DateTime = aFH.Fecha
                        Dim aDateGMT As DateTime = cTimeZoneInfo.LocalTimeZoneInfo.ConvertTimeZoneDateToUTC(aLocalDate)
                        Dim aServidorDate As DateTime = MiCom.MiEmpleadoObject.TimeZone.ConvertUTCToTimeZoneDate(aDateGMT)
                        aFH = New cALVAVEXFechaHora(aServidorDate)
                    End If
                    ' The pipe separates date from time. A value at half past two in the afternoon
                    ' ends in "|14:30", with no seconds.
                    Return (aFH.ToString("dd/MM/yyyy") & "|" & aFH.ToString("HH:mm"))
                End If
            Else
                Return String.Empty
            End If
        End Get
    End Property
End Class

''' <summary>
''' Email field. It keeps every behaviour of the text field and only gives the type its own
''' identity.
''' </summary>
<System.Serializable()> _
Public Class cCatalogProcesoCampo_eMail
    Inherits cCatalogProcesoCampo_Texto

    Public Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(aCom, MarcarErrores)
    End Sub
End Class

''' <summary>
''' Check-box field, sent to the client as "1" or "0".
''' </summary>
<System.Serializable()> _
Public Class cCatalogProcesoCampo_Boolean
    Inherits cCatalogProcesoCampo

    Public Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(aCom, MarcarErrores)
    End Sub

    Public Overrides ReadOnly Property AjaxJSValue() As String
        Get
            ' The CType needs MiDatoProceso to be a cDatoProcesoBoolean; any other data type
            ' raises an InvalidCastException here. There is no null branch, so whatever
            ' Obj2Boolean yields for an unset value decides between "1" and "0".
            If CType(MiDatoProceso, cDatoProcesoBoolean).Obj2Boolean Then
                Return "1"
            Else
                Return "0"
            End If
        End Get
    End Property
End Class

''' <summary>
''' Field that shows and edits the flow diagram of the process whose id is the form's record id. It
''' holds no value of its own. Node moves, new phases, new branches, deletions and target changes go
''' straight to the loaded cCatalogProceso or its items, which save themselves.
''' </summary>
<System.Serializable()> _
Public Class cCatalogProcesoCampo_DiagramaProceso
    Inherits cCatalogProcesoCampo

    ''' <summary>
    ''' Cached process for the diagram. It is not serialized, so after deserialization it is Nothing
    ''' and MiCatalogProcesoParaDiagrama loads it again on first use.
    ''' </summary>
    <NonSerialized()> _
    Protected pCatalogProceso As cCatalogProceso = Nothing
    Public Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(aCom, MarcarErrores)
    End Sub

    ''' <summary>
    ''' The copy is built with the same common area and error-marking flag; Auxclonar_ fills the
    ''' rest according to completo.
    ''' </summary>
    Public Overrides Function clonar(ByVal completo As Boolean) As cCatalogProcesoCampo
        Dim CampoSalida As New cCatalogProcesoCampo_DiagramaProceso(Me.MiCom, Me.ConError.Habilitado)
        Return (MyBase.Auxclonar_(CampoSalida, completo))
    End Function

    Public Overrides ReadOnly Property UsarHeight() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Together with NoSeGuardaEnBaseDeDatos and OmitirAlLeer below, this keeps the field out of
    ''' saving, database storage and reading. The diagram's data lives in the process record, not in
    ''' the form's data.
    ''' </summary>
    Public Overrides ReadOnly Property OmitirAlGuardar_() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property NoSeGuardaEnBaseDeDatos() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property OmitirAlLeer() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Stylesheets for the diagram, read from the "diagram_css" advanced property as a
    ''' pipe-separated list. For "a.css| b.css" the result is "a.css" and "b.css", each trimmed. An
    ''' absent property falls back to the empty default.
    ''' </summary>
    Public ReadOnly Property CssFiles() As List(Of String)
        Get
            Dim Salida As New List(Of String)
            ' The separator is the single "|" character. Entries that cUtilCadena.IsNotNull
            ' rejects are skipped before trimming.
            Dim CssS() As String = Me.PropiedadesAvanzadas.ItemValueSTR("diagram_css", String.Empty).Split("|"c)
            For c As Integer = 0 To CssS.Length - 1
                If cUtilCadena.IsNotNull(CssS(c)) Then
                    Salida.Add(CssS(c).Trim)
                End If
            Next
            Return Salida
        End Get
    End Property

    ''' <summary>
    ''' Clearing also drops the cached process, so the next access loads it again.
    ''' </summary>
    Public Overrides Sub Limpiar()
        MyBase.Limpiar()
        pCatalogProceso = Nothing
    End Sub

    ''' <summary>
    ''' Lazy loader for the process. It reloads when nothing is cached or when the cached id no
    ''' longer equals the form's record id, so moving the form to another record switches the
    ''' diagram. It gives Nothing when the form has no record id or loading fails, and each later
    ''' access then tries again.
    ''' </summary>
    Public ReadOnly Property MiCatalogProcesoParaDiagrama() As cCatalogProceso
        Get
            If pCatalogProceso Is Nothing Then
                Call pCargarCatalogProceso()
            ElseIf pCatalogProceso.Id <> MiFormulario.IdRegistroDatos Then
                Call pCargarCatalogProceso()
            End If
            Return pCatalogProceso
        End Get
    End Property

    ''' <summary>
    ''' Replaces the cache using the form's record id. Errors go to TrataError rather than up to the
    ''' caller.
    ''' </summary>
    Public Sub pCargarCatalogProceso()
        Try
            If cUtilCadena.IsNull(MiFormulario.IdRegistroDatos) Then
                pCatalogProceso = Nothing

            Else

                pCatalogProceso = New cCatalogProceso(MiCom)
                ' A failed Load leaves the cache empty instead of keeping an object that did not
                ' load.
                If Not pCatalogProceso.Load(MiFormulario.IdRegistroDatos) Then
                    pCatalogProceso = Nothing
                End If
            End If
        Catch ex As Exception
            TrataError(ex, "pCargarCatalogProceso", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a node edit sent by the diagram as JSON shaped as {tipo, fsid, label,
    ''' position:{x,y}, size:{width,height}}. It then saves that one phase or branch at once.
    ''' </summary>
    Public Sub Actualiza_NodoXGrafico(ByVal node As String)
        Try
            Dim js As New System.Web.Script.Serialization.JavaScriptSerializer
            ' For a JSON object, DeserializeObject yields a string-keyed dictionary, read here by
            ' late binding. A missing key or a non-numeric coordinate throws into the Catch, so
            ' nothing is saved.
            Dim objeto As Object = js.DeserializeObject(node)


            Dim tiponodo As String = objeto("tipo")
            ' Coordinates and sizes are multiplied by ten before storing. A node at x 12.5 with
            ' width 30 is saved as x 125 and width 300.
            Dim nx As Object = objeto("position")("x") * 10
            Dim ny As Object = objeto("position")("y") * 10
            Dim w As Object = objeto("size")("width") * 10
            Dim h As Object = objeto("size")("height") * 10
            Dim txt As Object = objeto("label")
            ' "fs" marks a phase. Every other tipo value is handled as a branch, and both kinds
            ' are identified by the same "fsid" key.
            If tiponodo = "fs" Then
                Dim IdFase As Object = objeto("fsid")
                ' An id not found among the phases is ignored without error. Each access to
                ' MiCatalogProcesoParaDiagrama repeats the cache check, which reloads only when
                ' the record id has changed.
                If MiCatalogProcesoParaDiagrama.Fases(False).Contains(IdFase) Then
                    Dim aCatalogProcesoFase As cCatalogProcesoFase = MiCatalogProcesoParaDiagrama.Fases(False).Item(IdFase)
                    aCatalogProcesoFase.x = nx
                    aCatalogProcesoFase.y = ny
                    aCatalogProcesoFase.ancho = w
                    aCatalogProcesoFase.alto = h
                    aCatalogProcesoFase.Texto = txt
                    ' Each node is saved on its own, so one call writes at most one phase or
                    ' branch.
                    aCatalogProcesoFase.Save()
                End If
            Else
                ' Branch ids are looked up in Bifurcaciones. An unknown id is ignored, as for
                ' phases.
                Dim IdBifurcacion As Object = objeto("fsid")
                If MiCatalogProcesoParaDiagrama.Bifurcaciones.Contains(IdBifurcacion) Then
                    Dim aCatalogProcesoRespuesta As cCatalogProcesoRespuesta = MiCatalogProcesoParaDiagrama.Bifurcaciones.Item(IdBifurcacion)
                    aCatalogProcesoRespuesta.x = nx
                    aCatalogProcesoRespuesta.y = ny
                    aCatalogProcesoRespuesta.ancho = w
                    aCatalogProcesoRespuesta.alto = h
                    aCatalogProcesoRespuesta.Texto = txt
                    aCatalogProcesoRespuesta.Save()
                End If
            End If
        Catch ex As Exception
            TrataError(ex, "Actualiza_NodoXGrafico", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' These five methods pass diagram edits to the loaded process, which reports problems through
    ''' MensajeError. They need MiCatalogProcesoParaDiagrama to resolve. When the form has no record
    ''' id or loading fails it is Nothing, and the call raises a NullReferenceException.
    ''' </summary>
    Public Function CrearNuevaBifurcacion(ByVal IdFaseOrigen As String, ByVal IdFaseDEstino As String, ByRef MensajeError As String) As cCatalogProcesoRespuesta
        Return MiCatalogProcesoParaDiagrama.CrearNuevaBifurcacion(IdFaseOrigen, IdFaseDEstino, MensajeError)
    End Function

    Public Function CrearNuevaFase(ByVal IdBifurcacionOrigen As String, ByRef MensajeError As String) As cCatalogProcesoFase
        Return MiCatalogProcesoParaDiagrama.CrearNuevaFase(IdBifurcacionOrigen, MensajeError)
    End Function

    Public Function BorrarFase(ByVal IdFase As String, ByRef MensajeError As String) As Boolean
        Return MiCatalogProcesoParaDiagrama.BorrarFase(IdFase, MensajeError)
    End Function

    Public Function BorrarBifurcacion(ByVal IdBifurcacion As String, ByRef MensajeError As String) As Boolean
        Return MiCatalogProcesoParaDiagrama.BorrarBifurcacion(IdBifurcacion, MensajeError)
    End Function

    Public Function ChangeDest(ByVal IdBifurcacion As String, ByVal IdFase As String, ByRef MensajeError As String) As Boolean
        Return MiCatalogProcesoParaDiagrama.ChangeDest(IdBifurcacion, IdFase, MensajeError)
    End Function

    ''' <summary>
    ''' Names of the forms opened to edit a phase and a branch. Each is read from an advanced
    ''' property, with a built-in default when unset.
    ''' </summary>
    Public ReadOnly Property NbFormulario_Edicion_fase() As String
        Get
            Return Me.PropiedadesAvanzadas.ItemValueSTR("diagramwf_formfs", "WF_CTFASE.FasesXProceso")
        End Get
    End Property
    Public ReadOnly Property NbFormulario_Edicion_bifurcacion() As String
        Get
            Return Me.PropiedadesAvanzadas.ItemValueSTR("diagramwf_formrs", "WF_CTRESPUESTA.Bsalidasxfase")
        End Get
    End Property
End Class

''' <summary>
''' Label validation calculation built on the form-validation calculation, always with an empty
''' third constructor argument.
''' </summary>
<System.Serializable()> _
Public Class cCalculo_ValidacionDeEtiqueta
    Inherits cCalculo_ValidacionDelFormulario

    Public Sub New(ByRef Com As cComunArea)
        MyBase.New(Com, String.Empty, String.Empty)
    End Sub

    Public Sub New(ByRef Com As cComunArea, ByVal aStrCalculo As String)
        MyBase.New(Com, aStrCalculo, String.Empty)
    End Sub

    ''' <summary>
    ''' The copy keeps only the calculation text and the form name; other state on this instance is
    ''' not carried over.
    ''' </summary>
    Public Overrides Function clonar_() As cCalculo
        Dim NewCalc As New cCalculo_ValidacionDeEtiqueta(MiCom, Me.StrCalculo)
        NewCalc.NombreFormulario = Me.NombreFormulario
        Return NewCalc
    End Function

End Class

''' <summary>
''' Calculation that inserts a record and reports its new id, either from the first column of an SQL
''' result or from a script result.
''' </summary>
Public Class cCalculo_InsertarNuevoRegistro_EnFormulario
    Inherits cCalculo_Campo

    ''' <summary>
    ''' Id from the last SQL run. It is reset to empty on each run, so empty means no row came back.
    ''' </summary>
    Public NewId As String = String.Empty

    Public Sub New(ByRef Com As cComunArea)
        MyBase.New(Com)
    End Sub

    ''' <summary>
    ''' Runs the statement and takes the first column of the first row as text. With no rows the
    ''' result is an empty string; on error TrataError is called and Nothing is returned.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_SQL(ByVal TxtSQL As String, ByRef aMensaje As String, ByVal DgbTipo As _Comunes.CDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try
            Dim Obj As cSelectDataset_
            Obj = pBaseEjecutaSQL(TxtSQL, DgbTipo, DbgInfo)
            NewId = String.Empty
            If Not Obj.EOF Then
                NewId = Obj.Campo(0).ToString
            End If
            Return NewId
        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_SQL", "", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The evaluator gets the form, the catalog's process when a catalog is given, and this
    ''' calculation's field. A Nothing result from the evaluator becomes an empty string.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_JSCRIP(ByVal aStrScript As String, ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String) As Object
        Try
            Dim CP As cProceso = Nothing
            If aCatProceso IsNot Nothing Then
                CP = aCatProceso.MiProceso
            End If

            Dim Evaluator As New cCalculoScriptEvaluator_FormularioCalculoNuevoRegistro(MiCom, aFormulario, CP, MiCampo)

            Dim aResultadoScript As cCalcResultadoScript_FormularioCalculoNuevoRegistro = _
                        Evaluator.EvaluaScript(aStrScript, aMensaje)
            If aResultadoScript Is Nothing Then
                Return String.Empty

            Else
                ' The id comes from the script result; NewId keeps whatever value it had before.
                Return (aResultadoScript.newId)

            End If
        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_JSCRIP", "", False)
            Return Nothing
        End Try
    End Function
End Class

''' <summary>
''' Calculation that defines an iframe element of a form design, from either SQL or script.
''' </summary>
<System.Serializable()> _
Public Class cCalculo_ParaDefinirUnEdIFRAME
    Inherits cCalculo_ElementoDiseno

    Public Sub New(ByRef aFormulario As cCatalogFormulario)
        MyBase.New(aFormulario)
    End Sub

    ''' <summary>
    ''' No rows gives an empty string. Otherwise the whole dataset goes into a
    ''' cCalculoFormularioResultadoIframe, which is kept in Resultado and returned as that object,
    ''' so callers get a different type in each case.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_SQL(ByVal TxtSQL As String, ByRef aMensaje As String, ByVal DgbTipo As _Comunes.CDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try
            Dim aRs As cSelectDataset_ = pBaseEjecutaSQL(TxtSQL, DgbTipo, DbgInfo)
            If aRs.EOF Then
                Return String.Empty
            End If
            Resultado = New cCalculoFormularioResultadoIframe(aRs)

            Return Resultado
        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_SQL", "", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The evaluator's string value is wrapped in an iframe result kept in Resultado, but the plain
    ''' string is what is returned. A Nothing from the evaluator is returned as Nothing, not as an
    ''' empty string.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_JSCRIP(ByVal aStrScript As String, ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String) As Object
        Try
            Dim CP As cProceso = Nothing
            If aCatProceso IsNot Nothing Then
                CP = aCatProceso.MiProceso
            End If

            Dim Evaluator As New cCalculoScriptEvaluator_DefinirUnEdWeb(MiCom, aFormulario, CP)

            Dim aResultadoScript As cCalcResultadoScript_ConUnStringComoResultado = _
                        Evaluator.EvaluaScript(aStrScript, aMensaje)

            If aResultadoScript Is Nothing Then
                Return Nothing

            Else
                Resultado = New cCalculoFormularioResultadoIframe()
                Resultado.Resultado = aResultadoScript.value

                Return Resultado.Resultado
            End If
        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_JSCRIP", "", False)
            Return Nothing
        End Try
    End Function

End Class

''' <summary>
''' Calculation that defines an HTML element of a form design. Only the script path is overridden;
''' SQL runs as the base class does it.
''' </summary>
<System.Serializable()> _
Public Class cCalculo_ParaDefinirUnEdHTML
    Inherits cCalculo_ElementoDiseno

    Public Sub New(ByRef aFormulario As cCatalogFormulario)
        MyBase.New(aFormulario)
    End Sub

    ''' <summary>
    ''' Same flow as the iframe script path, but the value is kept in a plain cCalculoResultado.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_JSCRIP(ByVal aStrScript As String, ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String) As Object
        Try
            Dim CP As cProceso = Nothing
            If aCatProceso IsNot Nothing Then
                CP = aCatProceso.MiProceso
            End If

            Dim Evaluator As New cCalculoScriptEvaluator_DefinirUnEdHTML(MiCom, aFormulario, CP)

            Dim aResultadoScript As cCalcResultadoScript_ConUnStringComoResultado = _
                        Evaluator.EvaluaScript(aStrScript, aMensaje)

            If aResultadoScript Is Nothing Then
                Return Nothing

            Else
                Resultado = New cCalculoResultado()
                Resultado.Resultado = aResultadoScript.value

                Return Resultado.Resultado
            End If
        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_JSCRIP", "", False)
            Return Nothing
        End Try
    End Function

End Class

''' <summary>
''' Calculation whose result can be a set of actions instead of a plain value. After an evaluation,
''' either Resultado holds the plain text and that text is returned, or FuncionesResultadoCalculo
''' holds the actions and that object is returned. Callers tell the two apart by the returned type
''' or by ContieneFunciones.
''' </summary>
<System.Serializable()> _
Public Class cCalculo_ConFuncionesComoResultados

    Inherits cCalculo_ElementoDiseno

    ''' <summary>
    ''' Actions parsed by the last evaluation. It is Nothing before any evaluation and after one
    ''' that gave no usable value.
    ''' </summary>
    Public FuncionesResultadoCalculo As cCalculoAccionResultados = Nothing

    Public Sub New(ByRef aFormulario As cCatalogFormulario)
        MyBase.New(aFormulario)
    End Sub

    Public Sub New(ByRef aFormulario As cCatalogFormulario, ByVal aStrCalculo As String)
        MyBase.New(aFormulario)
        Me.StrCalculo = aStrCalculo
    End Sub

    ''' <summary>
    ''' Copies the design data for a new form. The parsed actions and the last result are not
    ''' copied, so the clone must be evaluated again.
    ''' </summary>
    Public Overrides Function clonarF(ByRef aFormulario As cCatalogFormulario) As cCalculo
        Dim NewCalculo As New cCalculo_ConFuncionesComoResultados(aFormulario)
        NewCalculo.NombreFormulario = Me.NombreFormulario
        NewCalculo.NombreColumna = Me.NombreColumna
        NewCalculo.StrCalculo = Me.StrCalculo
        NewCalculo.Asincrono = Me.Asincrono
        Return NewCalculo
    End Function

    ''' <summary>
    ''' False until an evaluation has filled the action list; after that the action object decides.
    ''' </summary>
    Public ReadOnly Property ContieneFunciones() As Boolean
        Get
            If Me.FuncionesResultadoCalculo Is Nothing Then
                Return False
            ElseIf Me.FuncionesResultadoCalculo.Resultados Is Nothing Then
                Return False
            Else
                Return Me.FuncionesResultadoCalculo.ContieneFunciones
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same guards as ContieneFunciones, but the answer depends on the tab style passed in.
    ''' </summary>
    Public ReadOnly Property ContieneFuncionesRefresco(ByVal EstiloTab As cCatalogFormulario.eEstiloTabs) As Boolean
        Get
            If Me.FuncionesResultadoCalculo Is Nothing Then
                Return False
            ElseIf Me.FuncionesResultadoCalculo.Resultados Is Nothing Then
                Return False
            Else
                Return Me.FuncionesResultadoCalculo.ContieneFuncionesRefresco(EstiloTab)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Empty calculation text returns Nothing at once and leaves the previous actions in place.
    ''' Otherwise the actions are cleared before the base evaluation, so a result without actions
    ''' never carries stale ones.
    ''' </summary>
    Public Overrides Function ResultadoCalculo(ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String, ByVal DgbTipo As _Comunes.CDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try
            If cUtilCadena.IsNull(Me.StrCalculo) Then Return Nothing
            Me.FuncionesResultadoCalculo = Nothing
            Return MyBase.ResultadoCalculo(aAgenda, aCatProceso, aFormulario, aMensaje, DgbTipo, DbgInfo)

        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo", "", False)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' A query that cannot run returns Nothing after being reported. No rows, or a blank first
    ''' column, gives an empty string. Otherwise the whole dataset is parsed into actions. With
    ''' none, the first column is returned and kept in Resultado; with some, the action object
    ''' itself is returned.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_SQL(ByVal TxtSQL As String, ByRef aMensaje As String, ByVal DgbTipo As _Comunes.CDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try
            Dim Obj As cSelectDataset_ = Nothing
            Try
                Obj = pBaseEjecutaSQL(TxtSQL, DgbTipo, DbgInfo)
            Catch ex As Exception
                ' Probablemente no es SQL
                TrataError(ex, "ResultadoCalculo_SQL", "", False)
                Return Nothing
            End Try
            If Obj.EOF Then Return String.Empty
            Dim Ret As String = Obj.Campo(0).ToString
            If cUtilCadena.IsNull(Ret.Trim) Then
                Return String.Empty
            End If
            Me.FuncionesResultadoCalculo = New cCalculoAccionResultados(Me.BaseDatos, Obj)
            If Not Me.FuncionesResultadoCalculo.ContieneFunciones Then
                Me.Resultado = New cCalculoResultado

                Me.Resultado.Resultado = Ret

                Return Ret
            Else

                Return Me.FuncionesResultadoCalculo

            End If

        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_SQL", "", False)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Mirrors the SQL path: the evaluator's result is parsed into actions, and with none the text
    ''' from ResultadoSinFuncion is kept in Resultado and returned. A Nothing from the evaluator
    ''' becomes an empty string and leaves FuncionesResultadoCalculo untouched.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_JSCRIP(ByVal aStrScript As String, ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String) As Object
        Try
            Dim CP As cProceso = Nothing
            If aCatProceso IsNot Nothing Then
                CP = aCatProceso.MiProceso
            End If

            Dim Evaluator As New cCalculoScriptEvaluator_Etiqueta_OnClick(MiCom, aFormulario, CP)
            Dim sMensaje As String = String.Empty
            Dim aResultadoScript As cCalcResultadoScript_ConFuncionesComoResultado = _
                                Evaluator.EvaluaScript(aStrScript, aMensaje)
            If aResultadoScript Is Nothing Then
                Return String.Empty

            Else
                Me.FuncionesResultadoCalculo = New cCalculoAccionResultados(Me.BaseDatos, aResultadoScript)
                If Not Me.FuncionesResultadoCalculo.ContieneFunciones Then
                    Me.Resultado = New cCalculoResultado
                    Me.Resultado.Resultado = Me.FuncionesResultadoCalculo.ResultadoSinFuncion
                    Return Me.Resultado.Resultado
                Else
                    Return Me.FuncionesResultadoCalculo
                End If

            End If
        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_JSCRIP", "", False)
            Return Nothing
        End Try
    End Function
    Public ReadOnly Property ContieneUpdateForm() As Boolean
        Get
            Return StrCalculo.ToLower.Contains("/*" & "[@VALMELOR!Sys.UpdateForm]".ToLower & "*/")
        End Get
    End Property

    Public Overrides Sub ActualizarResultadoCalculo(ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String, ByVal DgbTipo As _Comunes.CDebugItem.eTipoCodigo, ByVal DbgInfo As String)
        MyBase.ActualizarResultadoCalculo(aAgenda, aCatProceso, aFormulario, aMensaje, DgbTipo, DbgInfo)
    End Sub

    ''' <summary>
    ''' Runs the calculation for one row of a table label, with that row's id placed into the SQL.
    ''' </summary>
    Public Overridable Function ActualizarResultadoCalculoParaEtiquetaEnTabla_OnHover(ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String, ByVal IdElementoSeleccionado As String, ByVal Ed As cCatalogFormularioElementoDiseno) As Object
        Try
            Try
                ' Resultado is reset first, so a skipped or failed run leaves an empty on-load
                ' result instead of the previous one.
                Me.Resultado = New cCalculoResultado_ParaEtiqueta_Onload()

                ' Empty text returns an empty string. Script calculations return Nothing, because
                ' only SQL is handled here.
                If Me.StrCalculo Is Nothing = True Or Me.StrCalculo = String.Empty Then Return String.Empty


                If cCalculo.StrScript2TipoCalculo(Me.StrCalculo) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                    Return Nothing
                End If


                ' General variables are substituted first, with quoting. The selected row's id is
                ' then put in by its own call.
                Dim TxtSQL As String = cUtilSustituirVariables.SustituirVariables(MiCom, Me.StrCalculo, aAgenda, String.Empty, aCatProceso, aFormulario, cDatoProceso.eModoSqlValue.AniadirComillas, True, True, True, 0)
                TxtSQL = cUtilSustituirVariables.SustituirVariable_IdElementoSeleccionado_(TxtSQL, IdElementoSeleccionado, cDatoProceso.eModoSqlValue.AniadirComillas)

                ' The debug trace joins the element's trace, the row id and "[ On Load ]" on
                ' separate lines. The result and its possible types are those of
                ' ResultadoCalculo_SQL above.
                Return Me.ResultadoCalculo_SQL(TxtSQL, aMensaje, CDebugItem.eTipoCodigo.CodigoSQL, Ed.TrazaParaDebug & "IdRow=" & IdElementoSeleccionado & vbCrLf & "[ On Load ]")

            Catch ex As Exception
                TrataError(ex, "ActualizarResultadoCalculoParaEtiquetaEnTabla", "", False)
                Return Nothing

            End Try
        Catch ex As Exception
            ' The outer handler returns Nothing without reporting anything.
            Return Nothing
        End Try
    End Function

End Class

''' <summary>
''' Base of the date field types. On XML load it moves a date received in the employee's time zone
''' into the server's local zone. By default it sends the value to the client as plain text.
''' </summary>
<System.Serializable()> _
Public Class cCatalogProcesoCampo_FechaBase
    Inherits cCatalogProcesoCampo

    Public Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(aCom, MarcarErrores)
    End Sub

    Public Overrides Sub CargarDatoXXML__(ByVal aXmlCampo As System.Xml.XmlNode)
        Try
            MyBase.CargarDatoXXML__(aXmlCampo)

            If TypeOf (Me.MiDatoProceso.ObjValor) Is cALVAVEXFechaBase Then
                ' Conversion runs only when the field asks for it and the date is not empty. It
                ' goes from the employee's zone to UTC, then from UTC to the server's zone. If the
                ' employee is two hours ahead of the server, a received 10:00 is kept as 08:00.
                If Me.Convertir_Fecha_A_ZonaHoraria AndAlso Not DirectCast(Me.MiDatoProceso.ObjValor, cALVAVEXFechaBase).IsNothing Then
                    Dim aALVAVEXFechaBase As cALVAVEXFechaBase = DirectCast(Me.MiDatoProceso.ObjValor, cALVAVEXFechaBase)
                    Dim aLocalDate As DateTime = aALVAVEXFechaBase.Fecha
                    Dim aDateGMT As DateTime = MiCom.MiEmpleadoObject.TimeZone.ConvertTimeZoneDateToUTC(aLocalDate)
                    Dim aServidorDate As DateTime = cTimeZoneInfo.LocalTimeZoneInfo.ConvertUTCToTimeZoneDate(aDateGMT)
                    ' The converted value is written back as a plain DateTime in place of the date
                    ' object.
                    MiDatoProceso.ObjValor = aServidorDate
                End If
            End If

        Catch ex As Exception
            TrataError(ex, "CargarDatoXXML__(" & Me.Nombre & ")", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' No zone conversion happens on output here. The date-time types in this file override this to
    ''' shift the value back to the employee's zone.
    ''' </summary>
    Public Overrides ReadOnly Property AjaxJSValue() As String
        Get
            Return MiDatoProceso.ToString
        End Get
    End Property
End Class

''' <summary>
''' Date-time field with seconds, sent to the client as "dd/MM/yyyy|HH:mm:ss".
''' </summary>
<System.Serializable()> _
Public Class cCatalogProcesoCampo_FechaHoraSegundos
    Inherits cCatalogProcesoCampo_FechaBase

    Public Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(aCom, MarcarErrores)
    End Sub

    Public Overrides Sub CargarDatoXXML__(ByVal aXmlCampo As System.Xml.XmlNode)
        MyBase.CargarDatoXXML__(aXmlCampo)
    End Sub
    ''' <summary>
    ''' Accepts both a seconds value and a plain date-time value. Each is converted back to the
    ''' employee's zone when enabled, and both are formatted with seconds. Other types and empty
    ''' values give an empty string.
    ''' </summary>
    Public Overrides ReadOnly Property AjaxJSValue() As String
        Get
            If MiDatoProceso.IsNull Then
                Return String.Empty
            ElseIf TypeOf (MiDatoProceso.ObjValor) Is cALVAVEXFechaHoraSegundos Then
                Dim aFH As cALVAVEXFechaHoraSegundos = DirectCast(MiDatoProceso.ObjValor, cALVAVEXFechaHoraSegundos)
                If aFH.IsNothing Then
                    Return String.Empty
                Else
                    If Me.Convertir_Fecha_A_ZonaHoraria Then
                        Dim aLocalDate As DateTime = aFH.Fecha
                        Dim aDateGMT As DateTime = cTimeZoneInfo.LocalTimeZoneInfo.ConvertTimeZoneDateToUTC(aLocalDate)
                        Dim aServidorDate As DateTime = MiCom.MiEmpleadoObject.TimeZone.ConvertUTCToTimeZoneDate(aDateGMT)
                        aFH = New cALVAVEXFechaHoraSegundos(aServidorDate)
                    End If
                    Return (aFH.ToString("dd/MM/yyyy") & "|" & aFH.ToString("HH:mm:ss"))
                End If
            ElseIf TypeOf (MiDatoProceso.ObjValor) Is cALVAVEXFechaHora Then
                Dim aFH As cALVAVEXFechaHora = DirectCast(MiDatoProceso.ObjValor, cALVAVEXFechaHora)
                If aFH.IsNothing Then
                    Return String.Empty
                Else
                    If Me.Convertir_Fecha_A_ZonaHoraria Then
                        Dim aLocalDate As DateTime = aFH.Fecha
                        Dim aDateGMT As DateTime = cTimeZoneInfo.LocalTimeZoneInfo.ConvertTimeZoneDateToUTC(aLocalDate)
                        Dim aServidorDate As DateTime = MiCom.MiEmpleadoObject.TimeZone.ConvertUTCToTimeZoneDate(aDateGMT)
                        aFH = New cALVAVEXFechaHora(aServidorDate)
                    End If
                    Return (aFH.ToString("dd/MM/yyyy") & "|" & aFH.ToString("HH:mm:ss"))
                End If
            Else
                Return String.Empty
            End If
        End Get
    End Property
End Class
