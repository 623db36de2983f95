''' <summary>
''' Specializes the script evaluator so that its result object is a nested result type with an extra
''' newId slot of any type. Parameter setup is passed unchanged to the base class.
''' </summary>
Public Class Public_Class_cCalculoScriptEvaluator_MyInsert : Inherits cCalculoScriptEvaluator

  Public Sub New( _
                ByVal aCom As cComunArea, _
                ByVal aForm As cCatalogFormulario, _
                ByVal aProcess As cProceso, _
                ByVal aCampo As cCatalogProcesoCampo _
                )
    MyBase.New(aCom, aForm, aProcess)
    ' This runs after MyBase.New, so this result object is the one in place when construction
    ' ends.
    pResult = New cCalcResultadoScript_Campo
  End Sub

  Protected Overrides Sub pSetParametros(ByRef Evaluator As Object)
    MyBase.pSetParametros(Evaluator)
  End Sub

  Public Class cCalcResultadoScript_Campo : Inherits cCalcResultadoScript

#Region "NewId"
    Protected pNewId As Object
    Public Property newId() As Object
      Get
        Return pNewId
      End Get
      Set(ByVal value As Object)
        pNewId = value
      End Set
    End Property
#End Region

  End Class


End Class
