Imports System.Xml
Imports _Comunes

''' <summary>
''' Reads the form from the database, whatever XML schema is in use: the reader of forms
''' designed from the web. Responsive forms are rebuilt from the design tables by the responsive
''' schema generator; forms in absolute proportions are read from the annex table's ESQUEMAXML.
''' The XML reader of that document's kind then fills this reader's form, and later structure
''' reloads and the field order go to that reader.
''' </summary>
<Serializable()>
Public Class cCatalogFormulario_Lector_BBDD
    Inherits cCatalogFormulario_Lector

    Protected pLectorXML As cCatalogFormulario_Lector_XML_V1 = Nothing

    Public Sub New(ByVal aFormulario As cCatalogFormulario)
        MyBase.New(aFormulario)
    End Sub

    ''' <summary>
    ''' aEsquemaXML is not used: the definition always comes from the database. Returns False when
    ''' the form is not in the design tables or any step fails.
    ''' </summary>
    Public Overrides Function CargarFormulario(ByVal aNombre As String, ByVal aEsquemaXML As cSys_EsquemaXMLBase, ByVal CargarEstructura As Boolean, ByVal CargarDatos As Boolean, ByVal aIdRegistroDatos As String, ByVal aIdRegistroDatosPadre As String, ByVal ActualizarFormularioCondicional As Boolean) As Boolean
        Try
            ' Forms in absolute proportions: the version 1 reader with no schema reads the
            ' definition kept in the annex table (ESQUEMAXML), rewritten on every design save.
            If Not cCatalogFormulario.PreloadCheckResponsive_(MiCom, aNombre) Then
                pLectorXML = New cCatalogFormulario_Lector_XML_V1(MiFormulario)
                Return pLectorXML.CargarFormulario(aNombre, Nothing, CargarEstructura, CargarDatos, aIdRegistroDatos, aIdRegistroDatosPadre, ActualizarFormularioCondicional)
            End If

            ' Responsive forms: the document is built from the design tables. The generator
            ' matches the name with LIKE, so the form is picked out by its id.
            Dim Doc As XmlDocument = Nothing
            Dim Clave As String = aNombre.ToLower.Trim.Replace(" ", String.Empty)
            For Each G As cEsquemaXMLGenerador_Formulario In cEsquemaXMLGenerador_Formulario_XML4.GenerarEsquemaXML_Formularios_Responsive(MiCom, aNombre)
                If G.Id = Clave Then Doc = G.Doc
            Next
            If Doc Is Nothing Then Return False

            ' The generated document is a version 3 one, read as a responsive form from a schema is.
            pLectorXML = New cCatalogFormulario_Lector_XMLDPLANV2(MiFormulario)
            Return pLectorXML.CargarFormularioXXmlDocument(Doc, CargarEstructura, CargarDatos, aIdRegistroDatos, aIdRegistroDatosPadre, ActualizarFormularioCondicional)
        Catch ex As Exception
            TrataError(ex, "CargarFormulario (" & aNombre & ")", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' False until CargarFormulario has read the form.
    ''' </summary>
    Public Overrides Function CargarEstructuraFormulario(Optional ByVal SoyFormularioCondicional As Boolean = False, Optional ByRef aXmlForm As XmlNode = Nothing) As Boolean
        If pLectorXML Is Nothing Then Return False
        Return pLectorXML.CargarEstructuraFormulario(SoyFormularioCondicional, aXmlForm)
    End Function

    ''' <summary>
    ''' An empty list until CargarFormulario has read the form.
    ''' </summary>
    Public Overrides Function CargarOrdenCamposBotones() As ArrayList
        If pLectorXML Is Nothing Then Return MyBase.CargarOrdenCamposBotones()
        Return pLectorXML.CargarOrdenCamposBotones()
    End Function

End Class
