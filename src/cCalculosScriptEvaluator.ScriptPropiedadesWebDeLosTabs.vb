' Provides the evaluator for a tab and its result, which carries the tab title, a CSS class and
' four flags for write access, focus, visibility and static display. Each flag is kept as an
' Integer where -1 means unset and reads as True, while 1 and 0 come from the setters; the
' XmlIgnore __ properties expose that raw state. The Spanish-named properties are aliases that
' forward to the English ones.
Imports System.Xml.Serialization
Imports _Comunes

Public Class cCalculoScriptEvaluator_Tab
    Inherits cCalculoScriptEvaluator

    Public Sub New(ByVal aCom As cComunArea, ByVal aForm As cCatalogFormulario, ByVal aProcess As cProceso)
        MyBase.New(aCom, aForm, aProcess)
        pResult = New cCalcResultadoScript_Tab
    End Sub

End Class

Public Class cCalcResultadoScript_Tab
    Inherits cCalcResultadoScript
    Protected pValor As Object = "[@valmelor!notset]"
    Protected pEscritura As Integer = -1
    Protected pFoco As Integer = -1
    Protected pVisible As Integer = -1
    Protected pEstatico As Integer = -1
    Protected pCSSClass As String = String.Empty

    Public Property title() As String
        Get
            Return pValor
        End Get
        Set(ByVal value As String)
            ' Nothing is stored directly and clears any earlier title.
            If value Is Nothing Then
                pValor = Nothing
                Exit Property
            End If
            ' Writing the marker in any case or with surrounding spaces is ignored and keeps the
            ' current title; for example, " [@VALMELOR!NOTSET] " leaves pValor unchanged.
            If value.ToLower.Trim <> "[@valmelor!notset]" Then pValor = value
        End Set
    End Property
    Public Property enabled As Object
        Get
            Return IIf(pEscritura < 0, True, pEscritura > 0)
        End Get
        Set(value As Object)
            ' Any object is accepted and reduced to a Boolean by cUtilObject.Obj2Boolean before
            ' being stored as 1 or 0.
            pEscritura = IIf(cUtilObject.Obj2Boolean(value), 1, 0)
        End Set
    End Property

    <XmlIgnore()>
    Public ReadOnly Property __Escritura() As Integer
        Get
            Return pEscritura
        End Get
    End Property

    Public Property focus As Boolean
        Get
            Return IIf(pFoco < 0, True, pFoco > 0)
        End Get
        Set(ByVal value As Boolean)
            pFoco = IIf(value, 1, 0)
        End Set
    End Property
    <XmlIgnore()>
    Public ReadOnly Property __foco() As Integer
        Get
            Return pFoco
        End Get
    End Property
    Public Property visible As Object
        Get
            Return IIf(pVisible < 0, True, pVisible > 0)
        End Get
        Set(ByVal value As Object)
            pVisible = IIf(cUtilObject.Obj2Boolean(value), 1, 0)
        End Set
    End Property
    <XmlIgnore()>
    Public ReadOnly Property __Visible() As Integer
        Get
            Return pVisible
        End Get
    End Property
    ''' <summary>
    ''' CSS que se dara por propiedad de la etiqueta
    ''' </summary>
    Public Property cssClass As String
        Get
            Return pCSSClass
        End Get
        Set(ByVal value As String)
            pCSSClass = value
        End Set
    End Property
    Public Property staticTab As Boolean
        Get
            ' An unset flag reads as True, so a tab is static unless a script sets staticTab or
            ' estatico to False.
            Return IIf(pEstatico < 0, True, pEstatico > 0)
        End Get
        Set(ByVal value As Boolean)
            pEstatico = IIf(cUtilObject.Obj2Boolean(value), 1, 0)
        End Set

    End Property
    <XmlIgnore()>
    Public ReadOnly Property __Estatico() As Integer
        Get
            Return pEstatico
        End Get
    End Property

    Public Property estatico As Boolean
        Get
            Return Me.staticTab
        End Get
        Set(ByVal value As Boolean)
            Me.staticTab = value
        End Set
    End Property
    '''''''''Alias'''''''''''''
    Public Property foco As Boolean
        Get
            Return Me.focus
        End Get
        Set(value As Boolean)
            Me.focus = value
        End Set
    End Property

    Public Property escritura As Boolean
        Get
            ' enabled returns Object, so the alias converts it back to Boolean.
            Return CType(Me.enabled, Boolean)
        End Get
        Set(value As Boolean)
            Me.enabled = value
        End Set
    End Property

    Public Property titulo As String
        Get
            Return Me.title
        End Get
        Set(ByVal value As String)
            Me.title = value
        End Set
    End Property

End Class
