''' <summary>
''' cara script diferida entre cada campo, esto con el fin de optimizar
''' el código del expediente. PAra que solo se compile esta dirección
''' cuando sea necesario
''' </summary>
Public Class cCalculoScriptEvaluator_FormularioValidador
    Inherits cCalculoScriptEvaluator

    ''' <summary>
    ''' The base constructor runs first, and then pResult is replaced with this evaluator's own
    ''' result type.
    ''' </summary>
    Public Sub New(aCom As cComunArea, aForm As cCatalogFormulario, aProcess As cProceso, aCampo As cCatalogProcesoCampo)
        MyBase.New(aCom, aForm, aProcess)
        pResult = New cCalcResultadoScript_FormularioValidador
    End Sub

End Class
