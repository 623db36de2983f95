''' <summary>
''' Provides an evaluator whose result carries a single form name, readable as formName or its alias
''' nombre.
''' </summary>
Public Class cCalculoScriptEvaluator_FormularioCondicional
    Inherits cCalculoScriptEvaluator

    Public Sub New(aCom As cComunArea, aForm As cCatalogFormulario, aProcess As cProceso)
        MyBase.New(aCom, aForm, aProcess)
        pResult = New cCalcResultadoScript_FormularioCondicional()
    End Sub

End Class

Public Class cCalcResultadoScript_FormularioCondicional
    Inherits cCalcResultadoScript
    Protected pNombre As String = String.Empty

    Public Property formName As Object
        Get
            Return pNombre
        End Get
        Set(value As Object)
            ' The Object value is converted to String on assignment, so setting 5 stores "5".
            pNombre = value
        End Set
    End Property

    Public Property nombre As Object
        Get
            Return formName
        End Get
        Set(value As Object)
            formName = value
        End Set
    End Property

End Class
