' Uploads, downloads and deletes files in a remote document store through HTTP calls to configured
' URLs, passing files through a local staging folder that the service also reads and writes. Each
' public method prefixes the caller's id with the UFDOCUMENTUM_ID option, builds the URL from
' options, sends a GET request and passes the response to TrataResultadoDocumentum. That method
' parses the XML reply into a code and description. Upload copies the file into the staging folder
' before the call; download expects the service to leave the file there and then copies it to the
' requested path.
Imports System.Net
Imports System.Xml
Imports System.IO


<Serializable()> _
Public Class cUFDocumentum
    Inherits cDatoProcesoArchivo_FileHandle

    Public Const EXTENSIONNOVALIDA As String = "Extension no válida"
    ''' <summary>
    ''' The common area is handed to the base class, which exposes it as MiCom for option lookups
    ''' and logging.
    ''' </summary>
    Public Sub New(ByRef Com As cComunArea)
        MyBase.new(Com)
    End Sub

    Public Overrides Function SubirFichero(ByVal aFileRutaCompleta As String, ByVal IDParaDocumentum As String, ByRef Mensaje As String, Optional ByVal CambiarNombreAlfichero As String = "") As Boolean
        Try
            Dim ID As String = MiCom.GetOpcionValue("UFDOCUMENTUM_ID")
            Dim ExtSubida As String = MiCom.GetOpcionValue("UFDOCUMENTUM_EXT")
            Dim ValidExt As String = MiCom.GetOpcionValue("UFDOCUMENTUM_VALIDEXT")
            ' Accepted extensions are listed in parentheses, so "(.PDF) (.Doc)" becomes
            ' "(pdf)(doc)" here and is then matched against "(pdf)" or "(doc)".
            ValidExt = ValidExt.ToLower.Replace(".", "").Replace(" ", "")

            ' The same option prefix is added in every method, so callers pass only their own part
            ' of the id, e.g. "123" becomes the prefix followed by "123".
            IDParaDocumentum = ID + IDParaDocumentum

            'Exyension por defecto.
            ExtSubida = IIf(_Comunes.cUtilCadena.IsNull(ExtSubida), ".zip", ExtSubida)


            MiCom.Log("Subiendo fichero:" & aFileRutaCompleta & "(" & IDParaDocumentum & ") a Documentum", "TRAZA", "", "")


            Dim FichOrigen As FileInfo
            FichOrigen = New FileInfo(aFileRutaCompleta)

            ' A missing source returns False before anything is copied or requested.
            If FichOrigen.Exists = False Then
                MiCom.Log("El fichero no Existe" & aFileRutaCompleta & " a Documentum", "TRAZA", "", "")
                Return False
            End If

            'asigno la extension del fichero original

            Dim Ext As String = FichOrigen.Extension.ToLower
            ' A file whose extension is not listed takes the configured upload extension, ".zip"
            ' by default. For example "a.PDF" is kept as ".pdf" when "(pdf)" is listed, and
            ' "a.txt" becomes ".zip" when "(txt)" is not.
            If ValidExt.Contains("(" & Ext.Replace(".", "") & ")") = False Then
                Ext = ExtSubida
            End If


            Dim NombreDestino As String
            NombreDestino = FichOrigen.Name
            ' The staged copy is named after the prefixed id plus the chosen extension, e.g. id
            ' "X123" with ".pdf" gives "X123.pdf". The service finds the file by this name.
            NombreDestino = IDParaDocumentum & Ext

            Dim PathDestino As String
            PathDestino = MiCom.GetOpcionValue("UFDOCUMENTUM_LOCALFTP")
            Dim NombreFCheroCambio As String = IIf(CambiarNombreAlfichero = "" Or _
                                                         CambiarNombreAlfichero Is Nothing, _
                                                         FichOrigen.Name, CambiarNombreAlfichero)

            Dim FichCopyDes As FileInfo
            FichCopyDes = New FileInfo(PathDestino & "\" & NombreDestino)

            ' When the source already is the staged file, no copy is made. Otherwise an old staged
            ' copy is deleted first, because File.Copy without overwrite throws if the target
            ' exists.
            If FichOrigen.FullName <> FichCopyDes.FullName Then
                If FichCopyDes.Exists Then File.Delete(FichCopyDes.FullName)
                File.Copy(FichOrigen.FullName, FichCopyDes.FullName)
            End If

            Dim SubirARanura As String = MiCom.GetOpcionValue("UFDOCUMENTUM_URLJSP_ALTA")
            Dim PathFTPRoot As String = MiCom.GetOpcionValue("UFDOCUMENTUM_PARAMFTPROOT")

            ' The base URL is joined with "&", so the configured value must already carry a query
            ' string. The ruta parameter gives the service the staged file's path under its own
            ' root folder.
            SubirARanura = SubirARanura & "&ruta=" & PathFTPRoot & "/" & FichCopyDes.Name & "&id_documento=" & IDParaDocumentum
            Dim WebServiceDocumentumReq As HttpWebRequest = Nothing

            Dim WebServiceDocumentumRes As HttpWebResponse = Nothing
            Try
                WebServiceDocumentumReq = WebRequest.Create(SubirARanura)
            Catch ex As Exception
                TrataError(ex, "SubirFicheroADocumentum(1):" & aFileRutaCompleta & ":" & IDParaDocumentum & ".Url:" & SubirARanura)
            End Try
            Try
                WebServiceDocumentumReq.KeepAlive = False
                ' KeepAlive off and a fresh connection group per call keep each request from
                ' reusing a pooled connection. Both timeouts are 180000 ms, i.e. three minutes.
                WebServiceDocumentumReq.ConnectionGroupName = System.Guid.NewGuid.ToString()
                WebServiceDocumentumReq.Timeout = 180000
                WebServiceDocumentumReq.ReadWriteTimeout = 180000
                MiCom.Log("URL Subir a Documentum:" & SubirARanura, "TRAZA", "", "")
                If WebServiceDocumentumReq Is Nothing Then
                    MiCom.Log("Error al Crear la Llamada a la url:" & SubirARanura, "ERROR", "", "")
                    Return False
                End If

            Catch ex As Exception
                TrataError(ex, "SubirFicheroADocumentum(2):" & aFileRutaCompleta & ":" & IDParaDocumentum & ".Url:" & SubirARanura)
            End Try

            Try
                WebServiceDocumentumRes = WebServiceDocumentumReq.GetResponse()
            Catch ex As Exception
                TrataError(ex, "SubirFicheroADocumentum(3):" & aFileRutaCompleta & ":" & IDParaDocumentum & ".Url:" & SubirARanura)
            End Try
            ' Passing True makes a non-zero reply code raise an exception, so an upload reports
            ' service errors through the outer Catch and TrataError, not only through a False
            ' result.
            Dim Resultado As Boolean = TrataResultadoDocumentum(WebServiceDocumentumRes, Mensaje, True)
            WebServiceDocumentumRes.Close()
            Return Resultado
        Catch ex As Exception
            MiCom.Log(ex.Message & ":SubirFicheroADocumentum:" & aFileRutaCompleta & ":" & IDParaDocumentum, "TRAZA", "", "")
            TrataError(ex, "SubirFicheroADocumentum:" & aFileRutaCompleta & ":" & IDParaDocumentum)
        End Try
    End Function


    ''' <summary>
    ''' Downloads via the staging folder. The staged name is the prefixed id plus the extension of
    ''' the requested target path, so the target's extension must match the stored file.
    ''' </summary>
    Public Overrides Function BajarFichero(ByVal aFileRutaCompleta As String, ByVal IDParaDocumentum As String, ByRef Mensaje As String) As Boolean
        Try

            IDParaDocumentum = MiCom.GetOpcionValue("UFDOCUMENTUM_ID") + IDParaDocumentum

            MiCom.Log("Bajando fichero:" & aFileRutaCompleta & "(" & IDParaDocumentum & ") a Documentum", "TRAZA", "", "")

            Dim PathFTP As String = MiCom.GetOpcionValue("UFDOCUMENTUM_LOCALFTP")
            Dim FichOrigen As New FileInfo(aFileRutaCompleta)


            Dim NombreOrigen As String
            NombreOrigen = IDParaDocumentum & FichOrigen.Extension

            Dim FichOrigen2 As New FileInfo(PathFTP & "\" & NombreOrigen)

            ' Any old staged file is removed first, so finding the file after the call shows that
            ' this request delivered it.
            If FichOrigen2.Exists Then File.Delete(FichOrigen2.FullName)
            Dim BajarARanura As String = MiCom.GetOpcionValue("UFDOCUMENTUM_URLJSP_VER")
            Dim PathFTPRoot As String = MiCom.GetOpcionValue("UFDOCUMENTUM_PARAMFTPROOT")
            BajarARanura = BajarARanura & "&ruta=" & PathFTPRoot & "/" & FichOrigen2.Name & "&id_documento=" & IDParaDocumentum
            Dim WebServiceDocumentumReq As HttpWebRequest = Nothing
            Dim WebServiceDocumentumRes As HttpWebResponse = Nothing
            Try
                WebServiceDocumentumReq = WebRequest.Create(BajarARanura)
            Catch ex As Exception
                TrataError(ex, "BajarFicheroDeDocumentum(1):" & aFileRutaCompleta & ":" & IDParaDocumentum & ".Url:" & BajarARanura)
            End Try
            Try
                WebServiceDocumentumReq.KeepAlive = False
                WebServiceDocumentumReq.ConnectionGroupName = System.Guid.NewGuid.ToString()
                WebServiceDocumentumReq.Timeout = 180000
                WebServiceDocumentumReq.ReadWriteTimeout = 180000
                MiCom.Log("URL bajar de Documentum:" & BajarARanura, "TRAZA", "", "")
                If WebServiceDocumentumReq Is Nothing Then
                    MiCom.Log("Error al Crear la Llamada a la url:" & BajarARanura, "ERROR", "", "")
                    Return False
                End If

            Catch ex As Exception
                TrataError(ex, "BajarFicheroDeDocumentum(2):" & aFileRutaCompleta & ":" & IDParaDocumentum & ".Url:" & BajarARanura)
            End Try
            Try
                WebServiceDocumentumRes = WebServiceDocumentumReq.GetResponse()
            Catch ex As Exception
                TrataError(ex, "BajarFicheroDeDocumentum(3):" & aFileRutaCompleta & ":" & IDParaDocumentum & ".Url:" & BajarARanura)
            End Try

            ' Passing False means a non-zero reply code only fills Mensaje. The value returned
            ' below depends on whether the file arrived.
            Dim Resultado As Boolean = TrataResultadoDocumentum(WebServiceDocumentumRes, Mensaje, False)
            WebServiceDocumentumRes.Close()

            ' FileInfo caches its state from the earlier Exists check, so Refresh is needed to see
            ' a file written during the call.
            FichOrigen2.Refresh()
            If FichOrigen2.Exists = False Then
                MiCom.Log("Error no ha llegado el fichero:" & FichOrigen2.FullName, "ERROR", "", "")
                Return False
            End If

            ' The staged file is copied over the requested path and then removed, so the staging
            ' folder does not keep downloads.
            If FichOrigen2.FullName <> FichOrigen.FullName Then
                File.Copy(FichOrigen2.FullName, FichOrigen.FullName, True)
                FichOrigen2.Delete()
            End If

            MiCom.Log("BajarFicheroDeDocumentum OK:" & FichOrigen2.FullName, "TRAZA", "", "")
            Return True
        Catch ex As Exception
            MiCom.Log(ex.Message & ":BajarFicheroDeDocumentum:" & aFileRutaCompleta & ":" & IDParaDocumentum, "TRAZA", "", "")
            TrataError(ex, "BajarFicheroDeDocumentum:" & aFileRutaCompleta & ":" & IDParaDocumentum)
        End Try
    End Function

    Public Overrides Function EliminarFichero(ByVal IDParaDocumentum As String, ByRef Mensaje As String) As Boolean
        Dim Resultado As Boolean
        Try
            'concateno el ID
            IDParaDocumentum = MiCom.GetOpcionValue("UFDOCUMENTUM_ID") + IDParaDocumentum

            MiCom.Log("Eliminando el fichero:(" & IDParaDocumentum & ") a Documentum", "TRAZA", "", "")

            Dim UrlBorrarEnRanura As String = MiCom.GetOpcionValue("UFDOCUMENTUM_URLJSP_BORRAR")
            ' Unlike upload and download, this URL starts its query with "?", so the configured
            ' delete URL must not contain one. No timeouts are set here, so the request defaults
            ' apply.
            UrlBorrarEnRanura = UrlBorrarEnRanura & "?id_documento=" & IDParaDocumentum
            Dim WebServiceDocumentumReq As HttpWebRequest = WebRequest.Create(UrlBorrarEnRanura)
            MiCom.Log("URL borrar de Documentum:" & UrlBorrarEnRanura, "TRAZA", "", "")
            If WebServiceDocumentumReq Is Nothing Then
                MiCom.Log("Error al Crear la Llamada a la url:" & UrlBorrarEnRanura, "ERROR", "", "")
                Return False
            End If
            Dim WebServiceDocumentumRes As HttpWebResponse = WebServiceDocumentumReq.GetResponse()
            ' Service errors come back as False with Mensaje filled.
            Resultado = TrataResultadoDocumentum(WebServiceDocumentumRes, Mensaje, False)
            WebServiceDocumentumRes.Close()
            Return Resultado
        Catch ex As Exception
            MiCom.Log(ex.Message & ":EliminarFicheroDeDocumentum:" & IDParaDocumentum, "TRAZA", "", "")
            TrataError(ex, "EliminarFicheroDeDocumentum:" & IDParaDocumentum)
        End Try
    End Function


    ''' <summary>
    ''' Reads the whole reply body in 256-character chunks and parses it as XML. It returns True
    ''' when the code child of a root retorno_documentum element is missing, empty or "0". Otherwise
    ''' it sets Mensaje to "Error Documentum:code:description" and either throws or returns False. A
    ''' thrown exception is caught by this method's own Catch and passed to TrataError together with
    ''' parse and read failures.
    ''' </summary>
    Protected Function TrataResultadoDocumentum(ByRef Res As HttpWebResponse, ByRef Mensaje As String, ByVal LanzarEscepcion As Boolean) As Boolean
        Try
            Dim readStream As New StreamReader(Res.GetResponseStream())
            Dim Byts(256) As Char
            Dim StrRes As String = ""
            Dim StrCodigo As String = ""
            Dim StrDescripcion As String = ""
            Dim Buf As Integer

            Buf = readStream.Read(Byts, 0, 256)

            While (Buf > 0)
                Dim aux2 As String
                aux2 = New String(Byts, 0, Buf)
                StrRes += aux2
                Buf = readStream.Read(Byts, 0, 256)
            End While
            MiCom.Log("Resultado Llamada:" & StrRes, "TRAZA", "", "")
            'Ya tengo el resultado de la llamada en StrRes, lo saco de otra forma
            'Aqui lo suyo sería sacar nodo a nodo, para el caso que nos ocupa vamos a sacar el resto de
            'hijos del mismo nivel que codigo, si fuera un xml más complejo tendriamos que recorrerlo nivel a nivel 
            'ir bajando hasta que no encuentre ningun hijo y una vez ahí sacar la informacion.
            Dim doc As New XmlDocument()
            ' With no resolver, external DTDs and entities named in the reply are not fetched
            ' while loading.
            doc.XmlResolver = Nothing
            doc.LoadXml(StrRes.Trim())
            Dim xList As XmlNodeList
            Dim nodo As XmlNode
            Dim Num As XmlNode
            ' This path only matches a root element with exactly this name. Under any other root
            ' the loops find nothing, the code stays empty and the call counts as success.
            xList = doc.SelectNodes("retorno_documentum")

            For Each nodo In xList
                For Each Num In nodo.ChildNodes
                    ' Child names are compared after lowercasing and trimming, so "Codigo" and
                    ' "CODIGO" are also read. If a tag repeats, the last one wins.
                    If (Num.Name.ToLower.Trim() = "codigo") Then
                        StrCodigo = Num.InnerText
                    End If
                    If (Num.Name.ToLower.Trim() = "descripcion") Then
                        StrDescripcion = Num.InnerText
                    End If
                Next
            Next

            MiCom.Log("Error Llamada:(" & StrCodigo & "):" & StrDescripcion, "TRAZA", "", "")
            If (_Comunes.cUtilCadena.IsNull(StrCodigo) Or StrCodigo = "0") Then
                'OK 
                Return True
            End If

            Mensaje = "Error Documentum:" & StrCodigo & ":" & StrDescripcion
            Dim Ex As cALVAVEXException = New cALVAVEXException(Mensaje)
            If LanzarEscepcion Then
                Throw Ex
            End If
            Return False
        Catch ex As Exception
            MiCom.Log("TrataResultadoDocumentum:" & ex.Message, "ERROR", "", "")
            TrataError(ex)
        End Try
    End Function

End Class
