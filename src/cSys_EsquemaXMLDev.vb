Imports _Comunes

''' <summary>
''' Modelo 2013 ,Almacena el Esquema XML para el control de métodos que producirán formularios (visualizar/Editar)
''' </summary>
''' <remarks></remarks>
<Serializable()> Public Class cSys_EsquemaXMLDev
    Inherits cSys_EsquemaXMLBase

    ''' <summary>
    ''' Ruta de desarrollo de base
    ''' </summary>
    ''' <remarks></remarks>
    Public Const RUTADESARROLLO As String = "xml\tools"

    ''' <summary>
    ''' These are fixed values for development: no database Id, the folder RUTADESARROLLO, and
    ''' version V4.
    ''' </summary>
    Public Sub New(ByVal acom As cComunArea)
        MyBase.New(acom)
        pId = String.Empty
        Nombre = "DEV"
        TipoUb = eTipoUbicacion.Rutadir
        RutaUbicacion = RUTADESARROLLO
        Descripcion = String.Empty
        XDefecto = False
        Version = eVersionEsquemaXML.V4
    End Sub

    ''' <summary>
    ''' Solo indica modo carga desde Fichero XML
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property ModoCarga As eModoCarga
        Get
            Return eModoCarga.xFichero_XML 'Hace Get_EsquemaXML desde Fichero XML
        End Get
    End Property

    ''' <summary>
    ''' Solo se usará Desarrollo.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Desarrollo As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Carga el XML del Repositorio de Datos. (Versiones 3,4+,...)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Cargar_EsquemaXML_Repositorios() As System.Xml.XmlDocument
        Return Get_EsquemaXMLDPLANV2_DesdeFichero(REPOSITORIOS)
    End Function

    ''' <summary>
    ''' Carga el XML del Repositorio de Arbol indicado. (Versiones 3,4+,...)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Cargar_EsquemaXML_ArbolDeRepositorio(ByVal aRep As cRepositorio) As System.Xml.XmlDocument
        ' Every "DEV" in the Id is removed, and the match is case-sensitive. Example: "DEV12"
        ' gives "_arbol.12.xml".
        Return Get_EsquemaXMLDPLANV2_DesdeFichero("_arbol." & aRep.Id.Replace("DEV", String.Empty) & ".xml")
    End Function

    Public Overrides Function Cargar_EsquemaXML_Formulario(ByVal aNombre As String) As System.Xml.XmlDocument
        ' No normalisation happens here. Get_EsquemaXMLDPLANV2_DesdeFichero trims and
        ' lower-cases the whole name, extension included.
        Return Get_EsquemaXMLDPLANV2_DesdeFichero(aNombre & ".xml")
    End Function

    ''' <summary>
    ''' Carga el Esquema XML v2+ (DPLANV2) usando un fichero XML de disco. (Versión 3, ...)
    ''' </summary>
    ''' <param name="Nombre">Identificador de Fichero (Nombre formateado sin extensión)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function Get_EsquemaXMLDPLANV2_DesdeFichero(ByVal Nombre As String) As System.Xml.XmlDocument
        Try
            Dim sruta As String = RutaUbicacion_FullPath & Nombre.ToLower.Trim
            Dim mydoc As New System.Xml.XmlDocument
            ' Desarrollo is always True in this class, so the branch depends only on isCFD.
            If Desarrollo AndAlso Not MiCom.DataModel.isCFD Then
                'En desarrollo modo Normal
                Using r As New System.IO.StreamReader(sruta)
                    Dim xmlstring As String = r.ReadToEnd
                    ' The text goes through XMLRepare before parsing, and XMLRepare returns it
                    ' unchanged.
                    xmlstring = XMLRepare(xmlstring)
                    mydoc.LoadXml(xmlstring)
                End Using
            Else
                'CFD: Instalado en el server o en modo Release
                mydoc.Load(sruta)
            End If

            Return mydoc
        Catch ex As Exception
            ' Any read or parse error is reported and Nothing is returned.
            TrataErrorSTATIC(ex, MiCom, "Get_EsquemaXML_DesdeFichero(" & Nombre & ")")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Implementa el acceso al XML de Repositorios y Menús desde Ruta de Desarrollo.
    ''' Obtiene la Ruta Desarrollo del servidor actual (RutaDesarrollo).
    ''' MODELO V4.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property RutaUbicacion_FullPath As String
        Get
            ' The parts are joined with no separator after SessionAppPath, so it must already
            ' end in "\". Example: "app\" gives "app\xml\tools\".
            Return MiCom.SessionAppPath & RutaUbicacion & "\"
        End Get
    End Property

    ''' <summary>
    ''' Reemplazo de caracateres incluidos en el Navegador que dan error en terminos de ID al conviertir a XML.
    ''' </summary>
    ''' <param name="aXMLstring"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function XMLRepare(ByVal aXMLstring As Object) As String
        ' The input is returned as given, converted to String.
        Return aXMLstring

    End Function


End Class
