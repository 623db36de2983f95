''' <summary>
''' Evaluator run when a form field is edited: after the base setup it stores the selected element
''' id in pSys.idSelected and replaces pResult with a result that holds functions as results.
''' </summary>
Public Class cCalculoScriptEvaluator_AccionAlEditarCampoFormulario
        Inherits cCalculoScriptEvaluator


        Public Sub New(ByVal aCom As cComunArea, ByVal aIDElementoSeleccionado As String, ByVal aForm As cCatalogFormulario, ByVal aProcess As cProceso)
                MyBase.New(aCom, aForm, aProcess)
                pSys.idSelected = aIDElementoSeleccionado
                pResult = New cCalcResultadoScript_ConFuncionesComoResultado()
        End Sub
End Class
