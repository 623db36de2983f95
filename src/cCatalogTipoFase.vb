''' <summary>
''' Holds a phase type's id and name, which are set once in the constructor and exposed read-only.
''' Both default to an empty string.
''' </summary>
<Serializable()> _
Public Class cCatalogTipoFase
    Inherits cClaseBase

    Public Sub New(ByVal aId As String, ByVal aNombre As String)
        MyBase.New()

        pId = aId
        pNombre = aNombre
    End Sub

    Protected pId As String = String.Empty
    Protected pNombre As String = String.Empty

    Public ReadOnly Property Nombre() As String
        Get
            Return pNombre
        End Get
    End Property

    Public ReadOnly Property Id() As String
        Get
            Return pId
        End Get
    End Property

End Class
