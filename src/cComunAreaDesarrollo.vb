''' <summary>
''' Shared-area subclass that only forwards the database object to cComunArea.
''' </summary>
<Serializable()> Public Class cComunAreaDesarrollo
    Inherits cComunArea

    Public Sub New(ByRef BD As _Comunes.cbasedatos)
        MyBase.New(BD)
    End Sub

End Class
