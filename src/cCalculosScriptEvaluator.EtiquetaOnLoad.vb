' Provides the evaluators used for labels: one for loading a label, a variant that also records
' the selected element, and an on-click evaluator built on the action-queue evaluator. The load
' result carries the label's visibility, title, subtitle and CSS class.
Imports System.Xml.Serialization
Public Class cCalculoScriptEvaluator_EtiquetaOnLoad
    Inherits cCalculoScriptEvaluator

    Public Sub New(ByVal aCom As cComunArea, ByVal aForm As cCatalogFormulario, ByVal aProcess As cProceso)
        MyBase.New(aCom, aForm, aProcess)
        pResult = New cCalcResultadoScript_EtiquetaOnLoad
    End Sub

End Class

Public Class cCalculoScriptEvaluator_EtiquetaOnLoadEnTabla
    Inherits cCalculoScriptEvaluator_EtiquetaOnLoad

    Public Sub New(aCom As cComunArea, aForm As cCatalogFormulario, aProcess As cProceso, aIdElementoSeleccionado As String)
        MyBase.New(aCom, aForm, aProcess)
        ' Runs after the base constructor has installed the load result, so only the selected id
        ' is added to pSys.
        pSys.idSelected = aIdElementoSeleccionado
    End Sub

End Class

''' <summary>
''' Evalua al dar click sobre una etiqueta
''' notese que no existe un cuadro de propiedades o etiqueta que resuma esta accion por lo que se coloco
''' en calculos funciones como resultados
''' </summary>
Public Class cCalculoScriptEvaluator_Etiqueta_OnClick
    Inherits cCalculoScriptEvaluator_ConFuncionesComoResultado

    Public Sub New(ByVal aCom As cComunArea, ByVal aForm As cCatalogFormulario, ByVal aProcess As cProceso)
        MyBase.New(aCom, aForm, aProcess)
    End Sub
End Class

Public Class cCalcResultadoScript_EtiquetaOnLoad
    Inherits cCalcResultadoScript
    ''' <summary>
    ''' Tri-state flag: -1 means never set and reads as visible, while 1 and 0 come from the setter;
    ''' ___visible exposes the raw value so callers can tell unset from True.
    ''' </summary>
    Protected pVisible As Integer = -1
    Protected pTitulo As String = "[@valmelor!notset]"
    Protected pCssClass As String = String.Empty
    Protected pSubtitulo As String = "[@valmelor!notset]"

    Public Property visible As Boolean
        Get
            Return IIf(pVisible < 0, True, pVisible > 0)
        End Get
        Set(value As Boolean)
            pVisible = IIf(value, 1, 0)
        End Set
    End Property
    <XmlIgnore()>
    Public ReadOnly Property ___visible As Integer
        Get
            Return pVisible
        End Get
    End Property
    Public Overridable Property title As String
        Get
            Return pTitulo
        End Get
        Set(ByVal value As String)
            pTitulo = value
        End Set
    End Property
    ''' <summary>
    ''' Agrega un subtitulo para decir el siguiente texto en titulos tipo menu
    ''' </summary>
    Public Overridable Property subtitle As String
        Get
            Return pSubtitulo
        End Get
        Set(ByVal value As String)
            pSubtitulo = value
        End Set
    End Property

    Public Overridable Property cssClass As String
        Get
            Return pCssClass
        End Get
        Set(ByVal value As String)
            pCssClass = value
        End Set
    End Property

    ''' <summary>
    ''' Goes through title rather than pTitulo, so an override of title also changes titulo.
    ''' </summary>
    Public Overridable Property titulo As String
        Get
            Return title
        End Get
        Set(ByVal value As String)
            title = value
        End Set
    End Property
End Class
