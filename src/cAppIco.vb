' Turns icon identifiers and icon file names into URLs for web pages, either as plain paths or
' wrapped as CSS url('...') values. An id is looked up in the icon catalog through the shared
' area, and the icon's type decides the result: a configured folder plus extension, a stored URL,
' or a file written from the database under the session's tmpfiles folder. The html, CSS and
' config-string entry points all end in UrlIcoXId or UrlIcoXNombre. In the id path, a failed
' lookup or write returns the placeholder "Vacio.gif".
Imports _Comunes

Public Class cAppIco
    Inherits _PWResources.cAppRsIco


    ''' <summary>
    ''' Returns an empty string when the id is null or there is no shared area. Any exception
    ''' returns "Vacio.gif", including the one raised when GetIcono yields Nothing and TipoIcono is
    ''' read on it.
    ''' </summary>
    Public Shared Function UrlIcoXId(ByVal aId As String, ByVal aCom As cComunArea) As String
        Try
            If (cUtilCadena.IsNull(aId) Or aCom Is Nothing) Then
                Return String.Empty
            End If
            Dim lCatalogIcon As cIcono = aCom.GetIcono(aId)

            Select Case lCatalogIcon.TipoIcono
                Case cIcono.eTipo.ConLosDEmasIconos
                    ' Predefined icons are the configured folder, "/", the icon Id and the
                    ' configured extension. For example, folder "img/plan", Id "12" and extension
                    ' ".png" give "img/plan/12.png".
                    Return aCom.Get_ConfigValue2("CONFIG_RUTA_ICONOS_PREDEFINIDOS_PLAN") & "/" & lCatalogIcon.Id & aCom.Get_ConfigValue2("CONFIG_EXTENSION_ICONOS_PREDEFINIDOS_PLAN")
                Case cIcono.eTipo.Url
                    Return lCatalogIcon.URL
                Case cIcono.eTipo.ArchivoEnBD
                    ' The file-name prefix is the hash of AppKey, today's date as yyyyMMdd and the
                    ' data length, with "-" replaced by "_". A hash of -12345 becomes "_12345".
                    ' Because the date is part of the input, the name changes each day.
                    Dim lRutaYNombreDeArchivoTemporal As Object = ((((aCom.AppKey & Date.Now.ToString("yyyyMMdd") & CInt(lCatalogIcon.Datalength).ToString).GetHashCode).ToString).Replace("-", "_"))
                    ' Disk path under SessionAppPath\tmpfiles. When Nombre is empty, the
                    ' configured extension takes its place at the end of the name.
                    Dim LaRutaLocal As String = aCom.SessionAppPath & "tmpfiles\I" & lRutaYNombreDeArchivoTemporal & "_" & lCatalogIcon.Id & "_" & IIf(cUtilCadena.IsNull(lCatalogIcon.Nombre), aCom.Get_ConfigValue2("CONFIG_EXTENSION_ICONOS_PREDEFINIDOS_PLAN"), lCatalogIcon.Nombre)
                    Dim LaVISTA As String = "./tmpfiles/I" & lRutaYNombreDeArchivoTemporal & "_" & lCatalogIcon.Id & "_" & IIf(cUtilCadena.IsNull(lCatalogIcon.Nombre), aCom.Get_ConfigValue2("CONFIG_EXTENSION_ICONOS_PREDEFINIDOS_PLAN"), lCatalogIcon.Nombre)

                    ' The relative URL is returned only when LeerIcono, given the disk path,
                    ' reports True. Otherwise the placeholder is returned.
                    If lCatalogIcon.LeerIcono(LaRutaLocal, False) Then
                        Return LaVISTA
                    Else
                        Return "Vacio.gif"
                    End If

            End Select
            ' Reached for any TipoIcono that none of the three cases matches.
            Return "Vacio.gif"
        Catch EX As Exception
            Return "Vacio.gif"
        End Try
    End Function

    ''' <summary>
    ''' Returns the name unchanged when there is no shared area. Names containing "_blink.gif" keep
    ''' .gif. For other names every ".gif" is replaced by the configured web extension, so "ok.gif"
    ''' with ".png" becomes "&lt;ruta&gt;/ok.png".
    ''' </summary>
    Public Shared Function UrlIcoXNombre(ByVal aIconName As String, ByVal aCom As cComunArea) As String
        If (aCom Is Nothing) Then
            Return aIconName
        End If

        If (aIconName.Contains("_blink.gif")) Then
            Return aCom.Get_ConfigValue2("CONFIG_RUTA_ICONOS_WEB") & "/" & aIconName
        Else
            Return aCom.Get_ConfigValue2("CONFIG_RUTA_ICONOS_WEB") & "/" & aIconName.Replace(".gif", aCom.Get_ConfigValue2("CONFIG_EXTENSION_ICONOS_WEB"))
        End If
    End Function

    Public Shared Function UrlIcoXId_html(ByVal aId As String, ByVal aCom As cComunArea) As String
        'Pasa de '~' a '.', ya que este simbolo no pude validarse en las directivas <%=+"URL_de_movimiento"%>
        Return UrlIcoXId(aId, aCom).Replace("~", ".")
    End Function

    ''' <summary>
    ''' Unlike UrlIcoXId_html, this does not turn "~" into "." before wrapping the URL in
    ''' url('...').
    ''' </summary>
    Public Shared Function CSSUrlIcoXId_html(ByVal aId As String, ByVal aCom As cComunArea) As String
        Return "url('" & UrlIcoXId(aId, aCom) & "')"
    End Function

    Public Shared Function CSSUrlIcoXNombre(ByVal aIconName As String, ByVal aCom As cComunArea) As String
        Return "url('" & UrlIcoXNombre(aIconName, aCom) & "')"
    End Function

    ''' <summary>
    ''' Extrae el idIcono de la URL que sigue el patron de:
    ''' ~[key identificadora del icono en catálogo] ==> se usa para obtener el icono
    ''' ~URL directa (debe estar cargada con la URL y el sitio al que debe ser enviado) y lo devuelve
    ''' </summary>
    Public Shared Function UrlIcoXUrlConfig(ByVal aURLConfig As String, ByVal aCom As cComunArea) As String
        ' The input is trimmed first. If it starts with a marker, Replace removes every occurrence
        ' of that marker, not only the prefix, and the rest is resolved as a catalog id. The
        ' current marker is tested before the old one. Any other string comes back trimmed, as a
        ' direct URL.
        Dim lNewURL As String = aURLConfig.Trim()
        If (lNewURL.StartsWith(cUtilCaracteresEspeciales.INDICADOR_ICONO_)) Then
            lNewURL = UrlIcoXId(lNewURL.Replace(cUtilCaracteresEspeciales.INDICADOR_ICONO_, String.Empty), aCom)
        ElseIf (lNewURL.StartsWith(cUtilCaracteresEspeciales.INDICADOR_ICONO_OLD)) Then
            lNewURL = UrlIcoXId(lNewURL.Replace(cUtilCaracteresEspeciales.INDICADOR_ICONO_OLD, String.Empty), aCom)

        End If
        Return lNewURL


    End Function





End Class
