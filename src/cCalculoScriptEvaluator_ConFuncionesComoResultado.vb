''' <summary>
''' Script evaluator whose constructor, after the base setup, replaces pResult with a result that
''' holds functions as results.
''' </summary>
Public Class cCalculoScriptEvaluator_ConFuncionesComoResultado
        Inherits cCalculoScriptEvaluator

        Public Sub New(ByVal aCom As cComunArea, ByVal aForm As cCatalogFormulario, ByVal aProcess As cProceso)
                MyBase.New(aCom, aForm, aProcess)
                pResult = New cCalcResultadoScript_ConFuncionesComoResultado()
        End Sub
End Class
