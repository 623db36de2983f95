''' <summary>
''' Provides a selectable role whose HayRol is True only when ContratosRol returns a non-empty
''' collection. ContratosRol is read twice, and each read may repeat the lookup.
''' </summary>
<Serializable()> _
Public Class cCatalogRolSeleccionable
    Inherits cCatalogRol

    Public Sub New(ByVal c As cComunArea)
        MyBase.New(c)
    End Sub

    Public Sub New(ByRef OtroRol As cCatalogRol)
        MyBase.New(OtroRol)
    End Sub

    Public ReadOnly Property HayRol As Boolean
        Get

            If ContratosRol Is Nothing Then
                Return False
            Else
                Return ContratosRol.Count > 0
            End If

        End Get
    End Property
End Class
