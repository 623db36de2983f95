Imports System.Xml.Serialization

''' <summary>
''' Runs after a phase advance. The answer id is stored in pSys.forkId, and the script's results
''' are the actions it queues.
''' </summary>
Public Class cCalculoScriptEvaluator_Proceso_AccionDespuesDeAvanzarFase
    Inherits cCalculoScriptEvaluator_ConFuncionesComoResultado

    ''' <summary>
    ''' solicita en este caso, una nueva ficha para ser calculada
    ''' </summary>
    Public Sub New(ByVal aCom As cComunArea, ByVal aRespuestaID As String, aProcess As cProceso, aForm As cCatalogFormulario)
        MyBase.New(aCom, aForm, aProcess)
        pSys.forkId = aRespuestaID
    End Sub
End Class
