''' <summary>
''' Defines an iframe design element whose clone is created as this same subclass. GetApropiateClon
''' supplies a fresh instance bound to the same common area. Clonar casts the base clone to this
''' type and, on any exception, reports it and returns Nothing.
''' </summary>
<Serializable>
Public Class cCatalogFormularioElementoDiseno_EmbedApp
    Inherits cCatalogFormularioElementoDiseno_Iframe

#Region "Construir"

    Protected pUrl As String = String.Empty
    Protected pParametros As Dictionary(Of String, String)
    Protected pStrJsonValue As String = String.Empty
    Protected pTokenParametros As cTokenParametros = Nothing


    Sub New(aCom As cComunArea)
        MyBase.New(aCom)
    End Sub
#End Region

   

    Protected Overrides Function GetApropiateClon() As cCatalogFormularioElementoDiseno
        Return New cCatalogFormularioElementoDiseno_EmbedApp(MiCom)
    End Function

    Public Overrides Function Clonar(ByRef aFormulario As cCatalogFormulario) As cCatalogFormularioElementoDiseno
        Try
            ' DirectCast throws if the base clone is of another type. The Catch then turns that
            ' into Nothing.
            Return DirectCast(MyBase.Clonar(aFormulario), cCatalogFormularioElementoDiseno_EmbedApp)

        Catch ex As Exception
            TrataError(ex, "Clonar", "", False)
            Return Nothing
        End Try
    End Function

End Class
