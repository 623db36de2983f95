''' <summary>
''' Builds once, in the shared constructor, a Hashtable of catalog items keyed by eCatalogAreas,
''' holding the single SinAsignar entry.
''' </summary>
<Serializable()> _
    Public Class cCatalogAreas

        Private Shared Nombres As Hashtable

        Enum eCatalogAreas
            SinAsignar = -1
        End Enum

        Shared Sub New()
            RellenarColeccionDeNombres()
        End Sub

        Private Shared Sub RellenarColeccionDeNombres()
            Nombres = New Hashtable

            Nombres.Add(eCatalogAreas.SinAsignar, New cCatalogItem(0, "Actividad", "Actividad", String.Empty, String.Empty))

        End Sub


    End Class
