''' <summary>
''' Field class for advanced fields that only forwards the common area and error-marking flag to
''' cCatalogProcesoCampo.
''' </summary>
<Serializable>
Public Class cCatalogFormularioTipoDatos_CampoAvanzado
  Inherits cCatalogProcesoCampo

  Public Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
    MyBase.New(aCom, MarcarErrores)
  End Sub

End Class
