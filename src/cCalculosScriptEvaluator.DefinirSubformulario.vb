Public Class cCalculoScriptEvaluator_DefinirSubformulario
    Inherits cCalculoScriptEvaluator

    Public Sub New(aCom As cComunArea, aForm As cCatalogFormulario, aProcess As cProceso)
        MyBase.New(aCom, aForm, aProcess)
        pResult = New cCalcResultadoScript_DefinirSubformulario()
    End Sub

End Class

''' <summary>
''' The flags are tri-state: -1 means the script never set the value, 0 means false and 1 means
''' true. __soloLectura and __Visible expose the raw value, so the host can tell "not set" from
''' an explicit choice.
''' </summary>
Public Class cCalcResultadoScript_DefinirSubformulario
    Inherits cCalcResultadoScript
    ''' <summary>
    ''' This marker stands for a formName the script did not assign, so it differs from an
    ''' explicit empty name.
    ''' </summary>
    Protected pNbFormulario As String = "[@valmelor!notset]"
    Protected pId As String = String.Empty
    Protected pPadreId As String = String.Empty
    Protected pSoloLectura As Integer = -1
    Protected pVisible As Integer = -1

    Public Property formName As String
        Get
            Return pNbFormulario
        End Get
        Set(value As String)
            pNbFormulario = value
        End Set
    End Property
    ''' <summary>
    ''' Parentesco del subformulario, forzar el vinculo del subformulario
    ''' </summary>
    Public Property formId As String
        Get
            Return pId.Trim
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, so formId never returns Nothing. Trimming
            ' happens on read, not on write.
            pId = IIf(value Is Nothing, String.Empty, value)
        End Set
    End Property
    ''' <summary>
    ''' Determina si se mostrara o no el ifrme.
    ''' Notese que no tiene efecto si hay otros iframes, simplemente lo guarda el visible y no mas
    ''' Posteriormente en JQuery y demas funciones debera evaluarse para mostrar su contenido o no
    ''' </summary>
    <Xml.Serialization.XmlIgnore()>
    Public Property visible As Boolean
        Get
            ' The unset value -1 reads as visible.
            Return IIf(pVisible < 0, True, pVisible > 0)
        End Get
        Set(value As Boolean)
            pVisible = IIf(value, 1, 0)
        End Set
    End Property

    Public Property parentId As String
        Get
            Return pPadreId.Trim
        End Get
        Set(value As String)
            pPadreId = IIf(value Is Nothing, String.Empty, value)
        End Set
    End Property
    ''' <summary>
    ''' Determina si se puede editar o no el subformulario, por si esta vacio
    ''' en caso de no llevar cambio alguno, editable = verdadero
    ''' </summary>
    Public Property enabled As Boolean
        Get
            ' Unlike visible, the unset value -1 reads as not enabled. Only an explicit 0
            ' reads as enabled.
            Return IIf(pSoloLectura = 0, True, False)
        End Get
        Set(value As Boolean)
            ' Stores 0 for editable and 1 for read-only, which is the opposite sense of the
            ' visible flag.
            pSoloLectura = IIf(value, 0, 1)
        End Set
    End Property
    Public ReadOnly Property __soloLectura As Integer
        Get
            Return pSoloLectura
        End Get
    End Property
    Public ReadOnly Property __Visible As Integer
        Get
            Return pVisible
        End Get
    End Property

    Public Property editable As Boolean
        Get
            Return enabled
        End Get
        Set(value As Boolean)
            enabled = value
        End Set
    End Property

#Region "Alias"
    ''' <summary>
    ''' The Spanish aliases forward to the English properties, so a script may use either name.
    ''' </summary>
    Public Property nombre As String
        Get
            Return formName
        End Get
        Set(value As String)
            formName = value
        End Set
    End Property
    Public Property id As String
        Get
            Return formId
        End Get
        Set(value As String)
            formId = value
        End Set
    End Property
    Public Property padreId As String
        Get
            Return parentId
        End Get
        Set(value As String)
            parentId = value
        End Set
    End Property
    ''' <summary>
    ''' soloLectura is the negation of editable, and therefore of enabled, so it shares the same
    ''' underlying field.
    ''' </summary>
    Public Property soloLectura As Boolean
        Get
            Return Not editable
        End Get
        Set(value As Boolean)
            editable = Not value

        End Set
    End Property


#End Region

End Class
