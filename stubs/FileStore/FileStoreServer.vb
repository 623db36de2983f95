' Stand-in for the outside servers that the code reaches over HTTP: the Documentum JSP pages that
' cUFDocumentum calls (store UFDOC), and a plain file store for Livelink-like stores and for the
' URLs that jobs and scripts read or write (cCalcSys.exeURL, cCalcWS, the exec-url and
' upload-file-from-url actions). It listens on 127.0.0.1 and keeps the files on disk.
Imports System.IO
Imports System.Net
Imports System.Threading

Namespace FileStore

    ''' <summary>
    ''' An HTTP server on http://127.0.0.1:port/ keeping its files under one folder.
    ''' Documentum pages (the settings UFDOCUMENTUM_URLJSP_ALTA, _VER and _BORRAR point at them; the
    ''' first two must already carry a query string, e.g. ".../documentum/alta.jsp?v=1"):
    '''   /documentum/alta.jsp?ruta=PATH&amp;id_documento=ID   stores the file at PATH as document ID
    '''   /documentum/ver.jsp?ruta=PATH&amp;id_documento=ID    writes document ID to the file PATH
    '''   /documentum/borrar.jsp?id_documento=ID              deletes document ID
    ''' Each answers 200 with &lt;retorno_documentum&gt;&lt;codigo&gt;C&lt;/codigo&gt;&lt;descripcion&gt;...
    ''' where C is 0 on success, 1 for a missing or bad parameter, 2 when the file at PATH does not
    ''' exist, 3 when document ID does not exist and 9 for any other failure. PATH is a path on this
    ''' machine, taken as it comes (UFDOCUMENTUM_PARAMFTPROOT is the folder that the staging folder
    ''' UFDOCUMENTUM_LOCALFTP is seen as). Documents are kept in FOLDER/documentum/ID.
    ''' Plain files, kept in FOLDER/files/NAME:
    '''   GET /files/NAME gives the file (404 when missing), PUT or POST stores the request body,
    '''   DELETE removes it (404 when missing).
    ''' Any other path answers 404. Requests are served one at a time.
    ''' </summary>
    Public Class FileStoreServer

        Private ReadOnly pCarpeta As String
        Private ReadOnly pPuerto As Integer
        Private pEscucha As HttpListener
        Private pHilo As Thread

        Public Sub New(folder As String, port As Integer)
            pCarpeta = Path.GetFullPath(folder)
            pPuerto = port
        End Sub

        ''' <summary>
        ''' The base address, ending in "/".
        ''' </summary>
        Public ReadOnly Property Url As String
            Get
                Return "http://127.0.0.1:" & pPuerto & "/"
            End Get
        End Property

        Public Sub Start()
            Directory.CreateDirectory(Path.Combine(pCarpeta, "documentum"))
            Directory.CreateDirectory(Path.Combine(pCarpeta, "files"))
            pEscucha = New HttpListener()
            pEscucha.Prefixes.Add(Url)
            pEscucha.Start()
            pHilo = New Thread(AddressOf Atender) With {.IsBackground = True, .Name = "FileStoreServer"}
            pHilo.Start()
        End Sub

        Public Sub [Stop]()
            If pEscucha Is Nothing Then Return
            pEscucha.Close()
            pHilo.Join()
            pEscucha = Nothing
        End Sub

        Private Sub Atender()
            While True
                Dim ctx As HttpListenerContext
                Try
                    ctx = pEscucha.GetContext()
                Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                    Return
                End Try
                Try
                    Dim ruta As String = Uri.UnescapeDataString(ctx.Request.Url.AbsolutePath)
                    If ruta.StartsWith("/documentum/", StringComparison.OrdinalIgnoreCase) Then
                        Documentum(ctx, ruta.Substring("/documentum/".Length).ToLowerInvariant())
                    ElseIf ruta.StartsWith("/files/", StringComparison.OrdinalIgnoreCase) Then
                        Fichero(ctx, ruta.Substring("/files/".Length))
                    Else
                        Responder(ctx, 404, "text/plain", "Not found")
                    End If
                Catch ex As Exception
                    Try
                        Responder(ctx, 500, "text/plain", ex.Message)
                    Catch
                        ' The client has gone: nothing left to answer.
                    End Try
                End Try
            End While
        End Sub

        Private Sub Documentum(ctx As HttpListenerContext, pagina As String)
            Dim id As String = ctx.Request.QueryString("id_documento")
            Dim rutaFichero As String = ctx.Request.QueryString("ruta")
            Dim codigo As Integer = 0
            Dim descripcion As String = "OK"
            Try
                If String.IsNullOrEmpty(id) OrElse id <> Path.GetFileName(id) OrElse id = "." OrElse id = ".." Then
                    codigo = 1 : descripcion = "id_documento no válido"
                ElseIf pagina <> "borrar.jsp" AndAlso String.IsNullOrEmpty(rutaFichero) Then
                    codigo = 1 : descripcion = "Falta la ruta"
                Else
                    Dim documento As String = Path.Combine(pCarpeta, "documentum", id)
                    Select Case pagina
                        Case "alta.jsp"
                            If File.Exists(rutaFichero) Then
                                File.Copy(rutaFichero, documento, True)
                            Else
                                codigo = 2 : descripcion = "No existe el fichero " & rutaFichero
                            End If
                        Case "ver.jsp"
                            If File.Exists(documento) Then
                                File.Copy(documento, rutaFichero, True)
                            Else
                                codigo = 3 : descripcion = "No existe el documento " & id
                            End If
                        Case "borrar.jsp"
                            If File.Exists(documento) Then
                                File.Delete(documento)
                            Else
                                codigo = 3 : descripcion = "No existe el documento " & id
                            End If
                        Case Else
                            Responder(ctx, 404, "text/plain", "Not found")
                            Return
                    End Select
                End If
            Catch ex As Exception
                codigo = 9 : descripcion = ex.Message
            End Try
            Dim xml As New Xml.Linq.XElement("retorno_documentum", New Xml.Linq.XElement("codigo", codigo), New Xml.Linq.XElement("descripcion", descripcion))
            Responder(ctx, 200, "text/xml; charset=utf-8", xml.ToString())
        End Sub

        Private Sub Fichero(ctx As HttpListenerContext, nombre As String)
            Dim raiz As String = Path.Combine(pCarpeta, "files") & Path.DirectorySeparatorChar
            Dim ruta As String = Path.GetFullPath(Path.Combine(raiz, nombre))
            If nombre = String.Empty OrElse Not ruta.StartsWith(raiz, StringComparison.Ordinal) Then
                Responder(ctx, 400, "text/plain", "Bad file name")
                Return
            End If
            Select Case ctx.Request.HttpMethod
                Case "GET", "HEAD"
                    If Not File.Exists(ruta) Then
                        Responder(ctx, 404, "text/plain", "Not found")
                    Else
                        Responder(ctx, 200, TipoContenido(ruta), File.ReadAllBytes(ruta))
                    End If
                Case "PUT", "POST"
                    Directory.CreateDirectory(Path.GetDirectoryName(ruta))
                    Using destino = File.Create(ruta)
                        ctx.Request.InputStream.CopyTo(destino)
                    End Using
                    Responder(ctx, 200, "text/plain", "Stored")
                Case "DELETE"
                    If Not File.Exists(ruta) Then
                        Responder(ctx, 404, "text/plain", "Not found")
                    Else
                        File.Delete(ruta)
                        Responder(ctx, 200, "text/plain", "Deleted")
                    End If
                Case Else
                    Responder(ctx, 405, "text/plain", "Method not allowed")
            End Select
        End Sub

        Private Shared Function TipoContenido(ruta As String) As String
            Select Case Path.GetExtension(ruta).ToLowerInvariant()
                Case ".txt" : Return "text/plain; charset=utf-8"
                Case ".htm", ".html" : Return "text/html; charset=utf-8"
                Case ".xml" : Return "text/xml; charset=utf-8"
                Case ".json" : Return "application/json; charset=utf-8"
                Case ".pdf" : Return "application/pdf"
                Case Else : Return "application/octet-stream"
            End Select
        End Function

        Private Shared Sub Responder(ctx As HttpListenerContext, estado As Integer, tipo As String, texto As String)
            Responder(ctx, estado, tipo, Text.Encoding.UTF8.GetBytes(texto))
        End Sub

        Private Shared Sub Responder(ctx As HttpListenerContext, estado As Integer, tipo As String, datos As Byte())
            ctx.Response.StatusCode = estado
            ctx.Response.ContentType = tipo
            ctx.Response.ContentLength64 = datos.Length
            If ctx.Request.HttpMethod <> "HEAD" Then ctx.Response.OutputStream.Write(datos, 0, datos.Length)
            ctx.Response.Close()
        End Sub

    End Class

End Namespace
