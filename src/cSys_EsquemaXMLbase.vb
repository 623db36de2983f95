Imports System.Xml

<Serializable()>
Public Class cSys_EsquemaXMLBase
    Inherits cClaseBaseConCCom
    Public Const REPOSITORIOS = "_repositorios.xml"
    Public Const ARBOL = "_arbol"
    Public Const PROCESO = "_proceso"

    Public Enum eModoCarga
        Sin_Definir = 0
        Base_De_Datos = 1
        Base_De_Datos_XML = 2
        XML = 3
        xFichero_XML = 4
    End Enum

    Public Enum eTipoUbicacion
        BDplan = 0 'En la base de datos del plan contable
        Rutadir = 1    'Fichero dentro del directorio FileRep
        TablaAnexa_EnPrueba = 2    'Solo disponible parcialmente, pq el contenido del XML no esta dentro del repositorio
    End Enum

    Public Enum eVersionEsquemaXML
        _Sindefinir = 0
        V1 = 1 'cVersion de formularios(FICHAS)

        DPLANV2 = 2 'Esquemas DPLAN  (Formularios (FICHAS) y repositorios)
        V3 = 3 'Version de formularios desarrollo compatible con Responsive
        V4 = 4 'Version de formularios Web 12
    End Enum


    ''' <summary>
    ''' A new instance defaults to location BDplan and schema version V1 until set.
    ''' </summary>
    Protected pId As String = String.Empty

    Public Nombre As String = String.Empty
    Public TipoUb As eTipoUbicacion = eTipoUbicacion.BDplan
    Public RutaUbicacion As String = String.Empty
    Public Descripcion As String = String.Empty
    Public XDefecto As Boolean = False
    Public Version As eVersionEsquemaXML = eVersionEsquemaXML.V1

    Public Sub New(acom As cComunArea)
        MyBase.New(acom)

    End Sub

    ''' <summary>
    ''' Callers get Nothing unless a subclass overrides this, and they must handle that result.
    ''' </summary>
    Public Overridable Function Cargar_EsquemaXML_Repositorios() As XmlDocument
        Return Nothing
    End Function

    Public Overridable Function Cargar_EsquemaXML_ArbolDeRepositorio(aRep As cRepositorio) As XmlDocument
        Return Nothing
    End Function

    Public Overridable Function Cargar_EsquemaXML_Formulario(aNombre As String) As XmlDocument
        Return Nothing
    End Function

    Protected Overridable Function Get_EsquemaXMLDPLANV2_DesdeFichero(Nombre As String) As XmlDocument
        Return Nothing
    End Function

    Public Overridable ReadOnly Property RutaUbicacion_FullPath As String
        Get
            Return String.Empty
        End Get
    End Property


    ''' <summary>
    ''' Sin_Definir means no load mode has been chosen. Only subclasses report a real mode.
    ''' </summary>
    Public Overridable ReadOnly Property ModoCarga As eModoCarga
        Get
            Return eModoCarga.Sin_Definir
        End Get
    End Property

    Public Overridable ReadOnly Property Desarrollo As Boolean
        Get
            Return False
        End Get
    End Property


End Class
