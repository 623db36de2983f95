''' <summary>
''' Provides a static role whose single contract is Id_Tipo itself, added with the role's own Peso.
''' </summary>
<Serializable()> _
Public Class cCatalogRolEstatico
    Inherits cCatalogRol
    Public Sub New(ByVal c As cComunArea)
        MyBase.New(c)
    End Sub

    Public Sub New(ByRef OtroRol As cCatalogRol)
        MyBase.New(OtroRol)
    End Sub

    Protected Overrides Sub Leer_Roles()
        Me.AddContrato(Id_Tipo, Me.Peso)
    End Sub
End Class
