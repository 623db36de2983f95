''' <summary>
''' Provides an evaluator whose result exposes the caller's parameter dictionary and an output slot
''' that the script sets.
''' </summary>
Public Class cCalculoScriptEvaluator_ScriptGenericoConParametros
    Inherits cCalculoScriptEvaluator

    Public Sub New(aCom As cComunArea, aParametros As Dictionary(Of String, Object))
        MyBase.New(aCom, Nothing, Nothing)
        pResult = New cCalcResultadoScript_ScriptGenericoConParametros(aParametros)
    End Sub

End Class

Public Class cCalcResultadoScript_ScriptGenericoConParametros
    Inherits cCalcResultadoScript
    ''' <summary>
    ''' Parametros
    ''' </summary>
    Protected pParameters As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Resultado alcanzado
    ''' </summary>
    Protected pResultado As Object = Nothing

    Public Sub New(aParametros As Dictionary(Of String, Object))
        ' Keeps the caller's dictionary reference in place of the empty one created above, so
        ' changes on either side are shared; a Nothing argument leaves parameters as Nothing.
        pParameters = aParametros
    End Sub

    Public Overridable ReadOnly Property parameters As Dictionary(Of String, Object)
        Get
            Return pParameters
        End Get
    End Property
    Public Overridable Property output As Object
        Get
            Return pResultado
        End Get
        Set(value As Object)
            pResultado = value
        End Set
    End Property
End Class
