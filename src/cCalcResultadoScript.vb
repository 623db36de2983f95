''' <summary>
''' Holds the result objects that script evaluators expose. Each evaluator subclass calls the base
''' constructor with its context and then replaces MyBase.pResult with its own result type, whose
''' properties a script sets. Some results write straight into domain objects such as a button or
''' dynamic-form info; others keep their own fields. Spanish-named properties alias English ones.
''' The base IsNull always returns True, and none of the result types here overrides it.
''' </summary>
Public Class cCalcResultadoScript
    Public ReadOnly Overridable Property IsNull() As Boolean
        Get
            Return True
        End Get
    End Property
End Class

#Region "Clases Eventos para VersionArbol"

Public Class cCalculoScriptEvaluator_CatalogProcesoBoton_Definicion
    Inherits cCalculoScriptEvaluator

    Sub New(ByVal aCom As cComunArea, ByVal aProcess As cProceso, ByVal aBoton As cCatalogProcesoBoton)
        MyBase.new(aCom, Nothing, aProcess)
        ' The result wraps aBoton, so a script's changes to title, tooltip and visible land
        ' directly on the button.
        MyBase.pResult = New cCalcResultadoScript_CatalogProcesoBoton_Definicion(aBoton)
    End Sub

End Class

Public Class cCalcResultadoScript_CatalogProcesoBoton_Definicion
    Inherits cCalcResultadoScript
    Protected pBoton As cCatalogProcesoBoton

    Sub New(ByVal aBoton As cCatalogProcesoBoton)
        pBoton = aBoton
    End Sub


    Public Property title() As String
        Get
            If pBoton Is Nothing Then
                Return String.Empty
            Else
                Return pBoton.Titulo
            End If
        End Get
        Set(ByVal value As String)
            If pBoton Is Nothing Then
            Else
                pBoton.Titulo = value
            End If
        End Set
    End Property
    Public Property titulo() As String
        Get
            Return title
        End Get
        Set(ByVal value As String)
            title = value
        End Set
    End Property
    Public Property tooltip() As String
        Get
            If pBoton Is Nothing Then
                Return String.Empty
            Else
                Return pBoton.Tooltip
            End If
        End Get
        Set(ByVal value As String)
            If pBoton Is Nothing Then
            Else
                pBoton.Tooltip = value
            End If
        End Set
    End Property
    Public Property visible() As Boolean
        Get
            If pBoton Is Nothing Then
                ' Unlike most defaults here, a missing button reads as not visible.
                Return False
            Else
                Return pBoton.Visible
            End If
        End Get
        Set(ByVal value As Boolean)
            If pBoton Is Nothing Then
            Else
                pBoton.Visible = value
            End If
        End Set
    End Property

End Class

Public Class cCalculoScriptEvaluator_ConUnStringComoResultado
    Inherits cCalculoScriptEvaluator

    Sub New(ByVal aCom As cComunArea, ByVal aForm As cCatalogFormulario, ByVal aProcess As cProceso)
        MyBase.new(aCom, aForm, aProcess)
        ' The result is a single string that starts empty, and the script can set it through value
        ' or valor.
        MyBase.pResult = New cCalcResultadoScript_ConUnStringComoResultado
    End Sub

End Class

Public Class cCalcResultadoScript_ConUnStringComoResultado
    Inherits cCalcResultadoScript
    Protected pValue As String

    Sub New()
        pValue = String.Empty
    End Sub
    Public Property value() As String
        Get
            Return pValue
        End Get
        Set(ByVal value As String)
            pValue = value
        End Set
    End Property
    Public Property valor() As String
        Get
            Return value
        End Get
        Set(ByVal value As String)
            Me.value = value
        End Set
    End Property

End Class

Public Class cCalculoScriptEvaluator_DefinePropiedadAvanzada
    Inherits cCalculoScriptEvaluator

    Sub New(ByVal aCom As cComunArea, ByVal aForm As cCatalogFormulario, ByVal aProcess As cProceso)
        MyBase.new(aCom, aForm, aProcess)
        ' Reuses the same single-string result type as
        ' cCalculoScriptEvaluator_ConUnStringComoResultado.
        MyBase.pResult = New cCalcResultadoScript_ConUnStringComoResultado
    End Sub

End Class

Public Class cCalculoScriptEvaluator_DefinirUnEdHTML
    Inherits cCalculoScriptEvaluator

    Sub New(ByVal aCom As cComunArea, ByVal aForm As cCatalogFormulario, ByVal aProcess As cProceso)
        MyBase.new(aCom, aForm, aProcess)
        MyBase.pResult = New cCalcResultadoScript_DefinirUnEdHTML
    End Sub

End Class

Public Class cCalcResultadoScript_DefinirUnEdHTML
    Inherits cCalcResultadoScript_ConUnStringComoResultado

    ''' <summary>
    ''' HTML is another name for the inherited value, so HTML, value and valor all share one string.
    ''' </summary>
    Public Property HTML() As String
        Get
           Return value
        End Get
        Set(ByVal value As String)
             Me.value = value
        End Set
    End Property

End Class

Public Class cCalculoScriptEvaluator_DefinirUnEdWeb
    Inherits cCalculoScriptEvaluator

    Sub New(ByVal aCom As cComunArea, ByVal aForm As cCatalogFormulario, ByVal aProcess As cProceso)
        MyBase.new(aCom, aForm, aProcess)
        MyBase.pResult = New cCalcResultadoScript_DefinirUnEdWeb
    End Sub

End Class

Public Class cCalcResultadoScript_DefinirUnEdWeb
    Inherits cCalcResultadoScript_ConUnStringComoResultado

    Protected pDomain As String
    Protected pUser As String
    Protected pPassword As String
    Protected pParameters As System.Collections.Generic.Dictionary(Of String, String)

    Sub New()
        pDomain = String.Empty
        pUser = String.Empty
        pPassword = String.Empty
        ' Created empty up front so the parameter methods work at once; the parameters setter can
        ' replace the whole dictionary.
        pParameters = New System.Collections.Generic.Dictionary(Of String, String)
    End Sub

    ''' <summary>
    ''' URL shares the inherited string with value and valor, in the same way as HTML does.
    ''' </summary>
    Public Property URL() As String
        Get
            Return value
        End Get
        Set(ByVal value As String)
            Me.value = value
        End Set
    End Property
    Public Property domain() As String
        Get
            Return pDomain
        End Get
        Set(ByVal value As String)
            pDomain = value
        End Set
    End Property
    Public Property user() As String
        Get
            Return pUser
        End Get
        Set(ByVal value As String)
            pUser = value
        End Set
    End Property
    Public Property password() As String
        Get
            Return pPassword
        End Get
        Set(ByVal value As String)
            pPassword = value
        End Set
    End Property
    Public Property parameters() As System.Collections.Generic.Dictionary(Of String, String)
        Get
            Return pParameters
        End Get
        Set(ByVal value As System.Collections.Generic.Dictionary(Of String, String))
            pParameters = value
        End Set
    End Property
    ''' <summary>
    ''' Inserts or overwrites: calling addParameter("a", "1") and then addParameter("a", "2") leaves
    ''' one key "a" with value "2". Lookups use the dictionary's default, case-sensitive string
    ''' comparer.
    ''' </summary>
    Public Sub addParameter(ByVal name As String, ByVal value As String)
        If pParameters.ContainsKey(name) Then
            pParameters(name) = value
        Else
            pParameters.Add(name, value)
        End If
    End Sub
    Public Sub setParameter(ByVal name As String, ByVal value As String)
        addParameter(name, value)
    End Sub
    ''' <summary>
    ''' Removing a name that is not present does nothing.
    ''' </summary>
    Public Sub removeParameter(ByVal name As String)
        If pParameters.ContainsKey(name) Then
            pParameters.Remove(name)
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing for a missing name, where the dictionary indexer would throw
    ''' KeyNotFoundException.
    ''' </summary>
    Public Function getParameter(ByVal name As String) As Object
        If pParameters.ContainsKey(name) Then
            Return pParameters(name)
        Else
            Return Nothing
        End If
    End Function

End Class

Public Class cCalculoScriptEvaluator_DefinirUnJRVisor
    Inherits cCalculoScriptEvaluator

    Sub New(ByVal aCom As cComunArea)
        ' No form and no process are passed to the base.
        MyBase.new(aCom, Nothing, Nothing)
        MyBase.pResult = New cCalcResultadoScript_DefinirUnJRVisor
    End Sub

End Class

''' <summary>
''' Adds no members; everything comes from cCalcResultadoScript_DefinirUnReport.
''' </summary>
Public Class cCalcResultadoScript_DefinirUnJRVisor
    Inherits cCalcResultadoScript_DefinirUnReport


    Sub New()

    End Sub
End Class


<Serializable()> _
Public Class cCalculoFormularioResultadoJRVisor
    Inherits cCalculoResultado
    Public miReportInfo As cReportInfo = Nothing

    ''' <summary>
    ''' Reads only the current row: column 0 becomes RutaInforme, column 1 the parameters and column
    ''' 2 the attributes, each trimmed and empty if the column is absent. At EOF, miReportInfo stays
    ''' Nothing and both string methods return empty.
    ''' </summary>
    Sub New(ByRef sel As _Comunes.cSelect_, ByVal acom As cComunArea)
        If Not sel.EOF() Then
            miReportInfo = New cReportInfo(acom)
            miReportInfo.RutaInforme = sel.CampoSiExiste(0, String.Empty).ToString.Trim
            miReportInfo.SetParametros = sel.CampoSiExiste(1, String.Empty).ToString.Trim
            miReportInfo.SetAtributos = sel.CampoSiExiste(2, String.Empty).ToString.Trim
        End If
    End Sub

    Public Sub New(ByVal ResultCalcJS As cCalcResultadoScript_DefinirUnJRVisor, ByVal acom As cComunArea)
        MyBase.New()
        ' A Nothing script result leaves miReportInfo Nothing.
        If Not ResultCalcJS Is Nothing Then
            miReportInfo = New cReportInfo(ResultCalcJS, acom)
        End If
    End Sub

    Public Overrides Function ToString() As String
        If miReportInfo Is Nothing Then
            Return String.Empty
        Else
            Return miReportInfo.ToString
        End If
    End Function

    Public Overrides Function Tostring4Degug(ByVal aCom As cComunArea) As String
        If miReportInfo Is Nothing Then
            Return String.Empty
        Else
            ' Wraps the same text ToString gives, e.g. "abc" becomes "Result:[abc]".
            Return "Result:[" & miReportInfo.ToString & "]"
        End If
    End Function
End Class


#End Region

Public Class cCalculoScriptEvaluator_Proceso_DestinoDinamico
    Inherits cCalculoScriptEvaluator

    Sub New(ByVal aCom As cComunArea, ByVal aRespuestaID As String, ByVal aFormulario As cCatalogFormulario, ByVal aProcess As cProceso)
        MyBase.new(aCom, aFormulario, aProcess)
        ' Stores the response id in the base's pSys.forkId. The form-dynamic, visible-response and
        ' phase-validator evaluators below do the same.
        MyBase.pSys.forkId = aRespuestaID
        MyBase.pResult = New cCalcResultadoScript_Proceso_DestinoDinamico
    End Sub
End Class

Public Class cCalcResultadoScript_Proceso_DestinoDinamico
    Inherits cCalcResultadoScript
    Protected pFase As String

    Sub New()
        pFase = String.Empty
    End Sub

    Public Property nextPhaseId() As String
        Get
            Return pFase
        End Get
        Set(ByVal value As String)
            ' Non-numeric values are ignored: "12" is stored, but "abc" keeps the previous value,
            ' which starts empty.
            If IsNumeric(value) Then pFase = value
        End Set
    End Property
    Public Property fase() As String
        Get
            Return nextPhaseId
        End Get
        Set(ByVal value As String)
            nextPhaseId = value
        End Set
    End Property
End Class



Public Class cCalculoScriptEvaluator_Proceso_FormularioDynamico
    Inherits cCalculoScriptEvaluator

    Sub New(ByVal aCom As cComunArea, ByVal aRespuestaId As String, ByVal aProcess As cProceso, ByVal aInfoFD as cInfoFormularioDinamico)
        MyBase.new(aCom, Nothing, aProcess)
        MyBase.pSys.forkId = aRespuestaId
        ' The result wraps aInfoFD, so formName, focus and enabled write straight into it.
        MyBase.pResult = New cCalcResultadoScript_Proceso_FormularioDynamico(aInfoFD)
    End Sub

End Class

Public Class cCalcResultadoScript_Proceso_FormularioDynamico
    Inherits cCalcResultadoScript

    Protected pInfoFD As cInfoFormularioDinamico

    Sub New(ByVal aInfoFD as cInfoFormularioDinamico)
        pInfoFD = aInfoFD
    End Sub

    'Esto es para la respuesta 
    Public Property formName() As String
        Get
            If pInfoFD Is Nothing Then
                Return String.Empty
            Else
                Return pInfoFD.DynaFormNombreForm
            End If
        End Get
        Set(ByVal value As String)
            If pInfoFD Is Nothing Then
            Else
                pInfoFD.DynaFormNombreForm = value
            End If
        End Set
    End Property
    Public Property focus() As Boolean
        Get
            If pInfoFD Is Nothing Then
                Return False
            Else
                Return pInfoFD.DynaFormFoco
            End If
        End Get
        Set(ByVal value As Boolean)
            If pInfoFD Is Nothing Then
            Else
                pInfoFD.DynaFormFoco = value
            End If
        End Set
    End Property
    Public Property enabled() As Boolean
        Get
            If pInfoFD Is Nothing Then
                Return True
            Else
                ' enabled is the inverse of DynaFormSoloLectura: enabled = False stores True. With
                ' no info object it reads True.
                Return Not pInfoFD.DynaFormSoloLectura
            End If
        End Get
        Set(ByVal value As Boolean)
            If pInfoFD Is Nothing Then
            Else
                pInfoFD.DynaFormSoloLectura = Not value
            End If
        End Set
    End Property

    Public Property soloLectura() As Boolean
        Get
            Return Not enabled
        End Get
        Set(ByVal value As Boolean)
            enabled = Not value
        End Set
    End Property
    Public Property foco() As Boolean
        Get
            Return focus
        End Get
        Set(ByVal value As Boolean)
            focus = value
        End Set
    End Property
    Public Property nombre() As String
        Get
            Return formName
        End Get
        Set(ByVal value As String)
            formName = value
        End Set
    End Property


End Class

Public Class cCalculoScriptEvaluator_Proceso_RespuestaVisible
    Inherits cCalculoScriptEvaluator

    Sub New(ByVal aCom As cComunArea, ByVal aRespuestaID As String, ByVal aProcess As cProceso)
        MyBase.new(aCom, Nothing, aProcess)
        MyBase.pSys.forkId = aRespuestaID
        MyBase.pResult = New cCalcResultadoScript_Proceso_RespuestaVisible
    End Sub

End Class

Public Class cCalcResultadoScript_Proceso_RespuestaVisible
    Inherits cCalcResultadoScript
    Protected pVisible As Boolean

    Sub New()
        pVisible = True
    End Sub

    ''' <summary>
    ''' Typed Object so a script can assign any value, which Obj2Bool turns into a Boolean; it
    ''' starts True, so it reads True until a script assigns it.
    ''' </summary>
    Public Property visible() As Object
        Get
            Return pVisible
        End Get
        Set(ByVal value As Object)
            pVisible = _Comunes.cObj2Aux.Obj2Bool(value)
        End Set
    End Property
End Class


Public Class cCalculoScriptEvaluator_Proceso_ValidadorFase
    Inherits cCalculoScriptEvaluator

    Sub New(ByVal aCom As cComunArea, ByVal aRespuestaID As String, ByVal aForm As cCatalogFormulario, ByVal aProcess As cProceso)
        MyBase.new(aCom, aForm, aProcess)
        MyBase.pSys.forkId = aRespuestaID
        MyBase.pResult = New cCalcResultadoScript_Proceso_ValidadorFase
    End Sub

End Class

Public Class cCalcResultadoScript_Proceso_ValidadorFase
    Inherits cCalcResultadoScript
    Protected pErr As String

    Sub New()
        pErr = String.Empty
    End Sub
    ''' <summary>
    ''' Starts empty; the getter returns whatever text a script assigns, unchanged.
    ''' </summary>
    Public Property err() As String
        Get
            Return pErr
        End Get
        Set(ByVal value As String)
            pErr = value
        End Set
    End Property

End Class
