''' <summary>
''' Agenda catalog item that adds a form name and default minutes. The base constructor gets
''' aDescripcion as NombreFinal, aUrlIcon as IdIcon and an empty parent key.
''' </summary>
<Serializable()> Public Class cCatalogItemAgenda
    Inherits cCatalogItem

    Public NombreParaForm As String = String.Empty
    Public MinutosPredef As Integer = 0
    Public CabeceraVisble As Boolean = True

    Public Sub New(ByVal aClave As String, ByVal aNombre As String, ByVal aNombreParaForm As String, ByVal aMinutos As Integer, ByVal aDescripcion As String, ByVal aUrlIcon As String)
        MyBase.New(aClave, aNombre, aDescripcion, aUrlIcon, String.Empty)
        NombreParaForm = aNombreParaForm
        MinutosPredef = aMinutos
    End Sub

End Class
