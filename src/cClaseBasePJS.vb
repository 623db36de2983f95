' cClaseBaseParaJSScript wraps cClaseBaseConCCom and shadows MiCom and BaseDatos with Private
' members. Those members are invisible to derived classes, so cCalcWebConfiguration's Me.MiCom
' resolves to the inherited member. It exposes Habilitado and Get_ConfigValue2 lookups by key.
#Region "Base de datos herencia clase"


Public Class cClaseBaseParaJSScript
    Inherits cClaseBaseConCCom
    Private LogEnBaseDeDatos As Boolean

    Sub New(ByVal acom As cComunArea)
        MyBase.New(acom)
    End Sub

    Private Shadows Property MiCom() As cComunArea
        Get
            Return MyBase.MiCom
        End Get
        Set(ByVal value As cComunArea)
            MyBase.MiCom = value
        End Set
    End Property

    Private Shadows ReadOnly Property BaseDatos() As _Comunes.cbasedatos
        Get
            Return pBaseDatos
        End Get
    End Property

End Class

Public Class cCalcWebConfiguration
    Inherits cClaseBaseParaJSScript
    Sub New(ByVal acom As cComunArea)
        MyBase.New(acom)
    End Sub
    ''' <summary>
    ''' As the default property, obj("key") returns Habilitado("key") directly.
    ''' </summary>
    Default Public ReadOnly Property isEnabled(ByVal key As String) As Boolean
        Get
            Return Me.MiCom.Habilitado(key)
        End Get
    End Property

    Public ReadOnly Property value(ByVal key As String) As String
        Get
            Return Me.MiCom.Get_ConfigValue2(key)
        End Get
    End Property

End Class
#End Region
