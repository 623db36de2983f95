''' <summary>
''' Evaluates a field script: pResult becomes a field result, the catalog field is wrapped together
''' with that result in cCalcCampoYDato, and pSetParametros passes the wrapper to the evaluator
''' through SetField after the base parameters are set.
''' </summary>
Public Class cCalculoScriptEvaluator_Campo
        Inherits cCalculoScriptEvaluator
        Private pCampo As cCalcCampoYDato


        Public Sub New(ByVal aCom As cComunArea, ByVal aForm As cCatalogFormulario, ByVal aProcess As cProceso, _
              ByVal aCampo As cCatalogProcesoCampo)
                MyBase.New(aCom, aForm, aProcess)
                pResult = New cCalcResultadoScript_Campo()
                pCampo = New cCalcCampoYDato(aCampo, pResult)
        End Sub
        Protected Overrides Sub pSetParametros(ByRef Evaluator As Object)
                MyBase.pSetParametros(Evaluator)
                If Not pCampo Is Nothing Then Evaluator.SetField(pCampo)

        End Sub
End Class
