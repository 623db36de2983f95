' Reads form definitions on behalf of a cCatalogFormulario, sharing its common area. The base
' loaders do nothing and report that nothing was loaded. Subclasses override them to fill the
' form's structure and data.
Imports System.Xml
Imports _Comunes.Consultas
Imports _Comunes.Estructura
Imports _Comunes.cCampo
Imports _Comunes.tipos

Imports _Comunes

<Serializable()>
Public Class cCatalogFormulario_Lector
  Inherits cClaseBaseConCCom

  Protected MiFormulario As cCatalogFormulario

  Public Sub New(ByVal aFormulario As cCatalogFormulario)
    ' aFormulario must not be Nothing, since its MiCom is read before the field is assigned.
    MyBase.New(aFormulario.MiCom)
    MiFormulario = aFormulario
  End Sub

  Public ReadOnly Property __Nombre() As String
    Get
      If MiFormulario Is Nothing Then
        Return String.Empty
      Else
        Return MiFormulario.__Nombre
      End If
    End Get
  End Property

  ''' <summary>
  ''' With no Return statement the base version yields False, the documented "nothing loaded"
  ''' result. The same holds for CargarEstructuraFormulario.
  ''' </summary>
  Public Overridable Function CargarFormulario(ByVal aNombre As String, ByVal aEsquemaXML As cSys_EsquemaXMLBase, ByVal CargarEstructura As Boolean, ByVal CargarDatos As Boolean, ByVal aIdRegistroDatos As String, ByVal aIdRegistroDatosPadre As String, ByVal ActualizarFormularioCondicional As Boolean) As Boolean
    ' Devuelve True si ha cargado realmente algo
  End Function

  Public Overridable Function CargarEstructuraFormulario(Optional ByVal SoyFormularioCondicional As Boolean = False, Optional ByRef aXmlForm As XmlNode = Nothing) As Boolean
    ' Devuelve True si ha cargado realmente algo
  End Function

  Public Overridable Function CargarOrdenCamposBotones() As ArrayList
    ' The base version gives an empty list rather than Nothing, so callers can iterate it
    ' directly.
    Return New ArrayList
  End Function

End Class
