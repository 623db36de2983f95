' Holds a flat, public-field copy of a catalog process response, compiled only when
' CompactFramework is not defined. The copying constructor transfers the response's values and
' derives the icon and translated text from its Texto. ToJSon then renders a few of those fields
' as labelled text lines.
#If Not CompactFramework Then
Imports System
Imports System.Xml.Serialization
#End If

#If Not CompactFramework Then
Public Class cXMLSer_CatalogProcesoRespuesta

    Public Id As String
    Public Texto As String
    Public Texto_Traducido As String
    Public Texto_IdIcono As String
    Public ComentarioObligatorio As Boolean
    Public CatalogFaseOrigenId As String = String.Empty
    Public CatalogFaseDestinoId As String = String.Empty
    Public PesoReq As Int32 = 0
    ''' <summary>
    ''' Objects built with the empty constructor keep this default of PesoXRespuesta.
    ''' </summary>
    Public ModoAvance As cCatalogProcesoRespuesta.eModoAvanceRespuesta = cCatalogProcesoRespuesta.eModoAvanceRespuesta.PesoXRespuesta
    Public Orden As Int32 = 0
    Public CatalogFormularioDesignerID As String = String.Empty
    Public CatalogFormularioDesignerReadOnly As Boolean = True
    Public CatalogFormularioDesignerIgualFase As Boolean = False
    Public DescRespuesta As String = String.Empty
    Public ConfirmarAvanceFase As Boolean = True
    Public SalirEnAvanceFase As Boolean = False
    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor to create instances.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal R As cCatalogProcesoRespuesta)
        '6.900	13/05/2020	Traducir sobre Formidable
        Me.Id = R.Id
        Me.Texto = R.Texto
        With R
            ' The icon and translated-text fields are passed here and not assigned anywhere else
            ' in this constructor, so any value they get comes from this call.
            cUtilCaracteresEspeciales.Grupo_Icono_Idioma(.MiCom, Me.Texto, Texto_IdIcono, Texto_Traducido)
        End With
        Me.ComentarioObligatorio = R.ComentarioObligatorio
        Me.CatalogFaseOrigenId = R.CatalogFaseOrigenId
        Me.CatalogFaseDestinoId = R.CatalogFaseDestinoId
        Me.PesoReq = R.PesoReq
        Me.ModoAvance = R.ModoAvance
        Me.Orden = R.Orden
        Me.CatalogFormularioDesignerID = R.CatalogFormularioDesignerID
        Me.CatalogFormularioDesignerReadOnly = R.CatalogFormularioDesignerReadOnly
        Me.CatalogFormularioDesignerIgualFase = R.CatalogFormularioDesignerIgualFase
        Me.DescRespuesta = R.DescRespuesta
        Me.SalirEnAvanceFase = R.SalirEnAvanceFase
    End Sub
    Public Function ToJSon() As String

        Dim St As String = String.Empty
        St &= "ID:" & Id & vbNewLine
        St &= "Texto:" & Texto & vbNewLine
        '6.900	13/05/2020	Traducir sobre Formidable
        St &= "Texto_Traducido:" & Texto_Traducido & vbNewLine
        St &= "IdIcono:" & Texto_IdIcono & vbNewLine
        ' IIf picks "1" or "0", so True gives the line "ComentarioObligatorio:1".
        St &= "ComentarioObligatorio:" & IIf(ComentarioObligatorio, "1", "0") & vbNewLine
        ' Values are concatenated without escaping, and the result ends with "....." after the
        ' last line break.
        Return St & "....."

    End Function
    Public Function test() As String
        Return "OK"
    End Function
End Class

#End If
