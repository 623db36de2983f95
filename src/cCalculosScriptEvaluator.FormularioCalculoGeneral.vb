''' <summary>
''' Both evaluators replace the base result in their constructors. The general one installs a result
''' that adds no members, and the new-record one installs a result that carries the new record's id.
''' </summary>
Public Class cCalculoScriptEvaluator_FormularioCalculoGeneral_
    Inherits cCalculoScriptEvaluator

    Public Sub New(aCom As cComunArea, aForm As cCatalogFormulario, aProcess As cProceso, aCampo As cCatalogProcesoCampo)
        MyBase.New(aCom, aForm, aProcess)
        pResult = New cCalcResultadoScript_FormularioCalculoGeneral_
    End Sub
End Class

Public Class cCalculoScriptEvaluator_FormularioCalculoNuevoRegistro
    Inherits cCalculoScriptEvaluator

    Public Sub New(aCom As cComunArea, aForm As cCatalogFormulario, aProcess As cProceso, aCampo As cCatalogProcesoCampo)
        MyBase.New(aCom, aForm, aProcess)
        pResult = New cCalcResultadoScript_FormularioCalculoNuevoRegistro
    End Sub
End Class

Public Class cCalcResultadoScript_FormularioCalculoGeneral_
    Inherits cCalcResultadoScript

End Class

Public Class cCalcResultadoScript_FormularioCalculoNuevoRegistro
    Inherits cCalcResultadoScript
    Protected pNewId As Object = String.Empty

    Public Property newId As Object
        Get
            ' A Nothing id reads back as an empty string, so callers never get Nothing from newId.
            If pNewId Is Nothing Then
                Return String.Empty
            End If
            Return pNewId
        End Get
        Set(value As Object)
            pNewId = value
        End Set
    End Property

End Class
