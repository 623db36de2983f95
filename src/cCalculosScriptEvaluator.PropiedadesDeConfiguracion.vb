Public Class cCalculoScriptEvaluator_PropiedadDeConfiguracion
    Inherits cCalculoScriptEvaluator

    Public Sub New(aCom As cComunArea, aItemConf As cItemConfWeb)
        ' Configuration scripts run without a form or a process; both are passed as Nothing.
        MyBase.New(aCom, Nothing, Nothing)
        pResult = New cCalcResultadoScript_PropiedadDeConfiguracion(aItemConf)
    End Sub

End Class

''' <summary>
''' Al calcular, la funcion hara un toggle a partir de una variable booleana
''' por ejemplo al dar click a la opcion detallada toggle, evaulara si esta
''' activo o no... pues bien diahora podra cambiar su estatus a activo o inactivo.
''' </summary>
Public Class cCalcResultadoScript_PropiedadDeConfiguracion
    Inherits cCalcResultadoScript
    ''' <summary>
    ''' Reads and writes go to the cItemConfWeb given to the constructor: enabled maps to Value
    ''' and value maps to Value2.
    ''' </summary>
    Protected pItemConf As cItemConfWeb

    Public Sub New(aItemConf As cItemConfWeb)
        pItemConf = aItemConf
    End Sub

    Public Overridable Property enabled As String
        Get
            Return pItemConf.Value
        End Get
        Set(value As String)
            pItemConf.Value = value
        End Set
    End Property

    Public Overridable Property value As String
        Get
            Return pItemConf.Value2
        End Get
        Set(value As String)
            pItemConf.Value2 = value
        End Set
    End Property

End Class
