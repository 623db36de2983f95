Imports _Comunes
Imports System.IO
Imports System.Net

''' <summary>
''' Almacenamiento BBVALIVELINK: el fichero de un registro se guarda en el almacén documental
''' Livelink y no en la base de datos. El almacén se alcanza por HTTP en la URL base de la opción
''' CONFIG_FILE_STORAGE_URL; cada documento es URLBASE/NOMBRE (PUT lo guarda, GET lo lee, DELETE lo
''' borra). La columna de datos del registro guarda "|LIVELINK|NOMBRE|ok", así el documento se
''' encuentra de nuevo sea cual sea el identificador que pasen los llamantes.
''' </summary>
Public Class cDatoProcesoArchivo_FileHandle_DORNETECLivelink
  Inherits cDatoProcesoArchivo_FileHandle

  Protected NBTabla As String
  Protected NBCampo As String
  Protected NBCampoID As String
  Protected WhereCond As String
  Protected IdRegistro As String
  Public NombreFicheroOrigen As String = String.Empty

  Protected Const MARCA_LIVELINK As String = "LIVELINK"
  Protected Const Error_1008 As String = "¬Error de configuración. falta la URL del almacén de documentos"
  Protected Const Error_1009 As String = "¬Error del almacén de documentos"

  Public Sub New(ByRef Com As cComunArea, ByVal aNBTabla As String, ByVal aNBCampo As String _
                 , ByVal aWhereCond As String, ByVal aNBCampoID As String, ByVal aIDRegistro As String _
                 , ByVal aNombreFicheroOrigen As String)
    MyBase.New(Com)
    Me.NBTabla = aNBTabla
    Me.NBCampo = aNBCampo
    Me.WhereCond = aWhereCond
    Me.NBCampoID = aNBCampoID
    Me.IdRegistro = aIDRegistro
    Me.NombreFicheroOrigen = If(aNombreFicheroOrigen, String.Empty)
  End Sub

  ''' <summary>
  ''' La URL base de los documentos del almacén, terminada en "/".
  ''' </summary>
  Protected ReadOnly Property UrlAlmacen() As String
    Get
      Dim Url As String = MiCom.GetOpcionValue(cClavesSysOpciones.cClavesParaParamAlmacenajeFicheros.CONFIG_FILE_STORAGE_URL)
      If cUtilCadena.IsNull(Url) Then TrataError(Error_1008, "UrlAlmacen")
      Url = Url.Trim
      Return If(Url.EndsWith("/"), Url, Url & "/")
    End Get
  End Property

  ''' <summary>
  ''' Prefijo de los documentos de este registro: TABLA_CAMPO_ID. Un documento que no empieza así
  ''' es de otro registro (la columna se copió) y este registro no lo borra.
  ''' </summary>
  Protected Function pPrefijoDocumento() As String
    Return cUtilCadena.NormalizarCadenaParaNombreDeFichero(NBTabla & "_" & NBCampo & "_" & IdRegistro)
  End Function

  Protected Function pEsPropio(ByVal aNombre As String) As Boolean
    Return aNombre = pPrefijoDocumento() OrElse aNombre.StartsWith(pPrefijoDocumento() & "_")
  End Function

  ''' <summary>
  ''' Nombre del documento en el almacén: el prefijo del registro y, si lo hay, el nombre del fichero
  ''' (sin "%" ni "#", como en el almacén por directorio).
  ''' </summary>
  Protected Function pNombreDocumento() As String
    If cUtilCadena.IsNull(NombreFicheroOrigen) Then Return pPrefijoDocumento()
    Return pPrefijoDocumento() & "_" & cUtilCadena.NormalizarCadenaParaNombreDeFichero(NombreFicheroOrigen.Trim).Replace("%", "_").Replace("#", "_")
  End Function

  ''' <summary>
  ''' El nombre del documento que guarda la columna de datos del registro; vacío si no hay registro,
  ''' la columna está vacía o no guarda un documento de este almacén.
  ''' </summary>
  Protected Function pLeerDocumento() As String
    Dim Buffer As Byte() = Nothing
    If Not BaseDatos.LeerArchivo(NBTabla, NBCampo, WhereCond, Buffer) OrElse Buffer.Length > 1000 Then Return String.Empty
    Dim v() As String = Text.Encoding.UTF8.GetString(Buffer).Split("|"c)
    If v.Length = 4 AndAlso v(1) = MARCA_LIVELINK AndAlso v(3) = "ok" Then Return v(2)
    Return String.Empty
  End Function

  ''' <summary>
  ''' Una petición al almacén: Metodo sobre el documento aNombre, enviando aDatos si se dan. Devuelve
  ''' el código HTTP (404 si el documento no existe) y deja el cuerpo de la respuesta en Respuesta.
  ''' </summary>
  Protected Function pPeticion(ByVal Metodo As String, ByVal aNombre As String, ByVal aDatos As Byte(), ByRef Respuesta As Byte()) As Integer
    Dim Url As String = UrlAlmacen & Uri.EscapeDataString(aNombre)
    MiCom.Log("Livelink." & Metodo & " [" & Url & "]", "TRAZA", "", "")
    Dim Req As HttpWebRequest = WebRequest.Create(Url)
    Req.Method = Metodo
    Req.KeepAlive = False
    Req.Timeout = 180000
    Req.ReadWriteTimeout = 180000
    If aDatos IsNot Nothing Then
      Req.ContentType = "application/octet-stream"
      Req.ContentLength = aDatos.Length
      Using s As Stream = Req.GetRequestStream()
        s.Write(aDatos, 0, aDatos.Length)
      End Using
    End If
    Dim Res As HttpWebResponse
    Try
      Res = Req.GetResponse()
    Catch ex As WebException When ex.Response IsNot Nothing
      ' Un código de error llega como excepción con su respuesta.
      Res = ex.Response
    End Try
    Using Res
      Using ms As New MemoryStream
        Res.GetResponseStream().CopyTo(ms)
        Respuesta = ms.ToArray
      End Using
      Return CInt(Res.StatusCode)
    End Using
  End Function

  Private Sub pErrorAlmacen(ByVal Codigo As Integer, ByVal Respuesta As Byte(), ByVal aNombre As String, ByVal Funcion As String)
    TrataError(Error_1009 & " [" & aNombre & "] HTTP " & Codigo & ": " & Text.Encoding.UTF8.GetString(If(Respuesta, New Byte() {})), Funcion, "")
  End Sub

  '----------------------------------------------------------------------------------------------------------------------------------------------------------------
  '-----  F U N C I O N E S  ----------------------------------------------------------------------------------------------------------------------------------------
  '----------------------------------------------------------------------------------------------------------------------------------------------------------------

  Public Overrides Function SubirFichero(ByVal aFileRutaCompleta As String, ByVal aIdentifDoc_NoSeUsa As String, ByRef Mensaje As String, Optional ByVal CambiarNombreAlfichero As String = "") As Boolean
    Mensaje = String.Empty
    Try
      If File.Exists(aFileRutaCompleta) = False Then
        TrataError(Error_1003, "SubirFichero", "")
        Return False
      End If
      Return Me.SubirFichero(File.ReadAllBytes(aFileRutaCompleta), aIdentifDoc_NoSeUsa, Mensaje)
    Catch ex As Exception
      Mensaje = ex.Message
      Me.TrataError(ex, "SubirFichero", "")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Guarda los bytes como documento del registro (PUT), apunta su nombre en la columna de datos y
  ''' borra del almacén el documento anterior del registro si tenía otro nombre.
  ''' </summary>
  Public Overrides Function SubirFichero(ByVal aBuffer() As Byte, ByVal aIdentifDoc_Noseusua As String, ByRef Mensaje As String, Optional ByVal CambiarNombreAlfichero As String = "") As Boolean
    Mensaje = String.Empty
    Try
      If aBuffer Is Nothing Then
        TrataError(Error_1003, "SubirFichero", "")
        Return False
      End If
      Dim Anterior As String = pLeerDocumento()
      Dim Nombre As String = pNombreDocumento()
      Dim Respuesta As Byte() = Nothing
      Dim Codigo As Integer = pPeticion("PUT", Nombre, aBuffer, Respuesta)
      If Codigo < 200 OrElse Codigo > 299 Then
        pErrorAlmacen(Codigo, Respuesta, Nombre, "SubirFichero")
        Return False
      End If
      If Not BaseDatos.GuardarArchivo(NBTabla, NBCampo, WhereCond, Text.Encoding.UTF8.GetBytes("|" & MARCA_LIVELINK & "|" & Nombre & "|ok")) Then
        TrataError(Error_1004, "SubirFichero", "")
        Return False
      End If
      If Not cUtilCadena.IsNull(Anterior) AndAlso Anterior <> Nombre AndAlso pEsPropio(Anterior) Then
        pPeticion("DELETE", Anterior, Nothing, Respuesta)
      End If
      Return True
    Catch ex As Exception
      Mensaje = ex.Message
      Me.TrataError(ex, "SubirFichero", "")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Escribe en aFileRutaCompleta el documento del registro (GET).
  ''' </summary>
  Public Overrides Function BajarFichero(ByVal aFileRutaCompleta As String, ByVal aIdentifDoc_NoSeUsa As String, ByRef Mensaje As String) As Boolean
    Try
      Dim Nombre As String = pLeerDocumento()
      If cUtilCadena.IsNull(Nombre) Then
        Mensaje = Error_1003
        Return False
      End If
      Dim Respuesta As Byte() = Nothing
      Dim Codigo As Integer = pPeticion("GET", Nombre, Nothing, Respuesta)
      If Codigo = 404 Then
        TrataError(Me.MiCom.GetWord(Error_1003, Nothing) & " [" & Nombre & "]", "BajarFichero", "")
        Return False
      ElseIf Codigo < 200 OrElse Codigo > 299 Then
        pErrorAlmacen(Codigo, Respuesta, Nombre, "BajarFichero")
        Return False
      End If
      File.WriteAllBytes(aFileRutaCompleta, Respuesta)
      Return True
    Catch ex As Exception
      Mensaje = ex.Message
      Me.TrataError(ex, "BajarFichero", "")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Borra del almacén el documento del registro (DELETE; uno que ya no está cuenta como borrado) y
  ''' vacía la columna de datos. Un documento de otro registro no se borra, solo se quita la referencia.
  ''' </summary>
  Public Overrides Function EliminarFichero(ByVal aIdentifDoc_NoSeUsa As String, ByRef Mensaje As String) As Boolean
    Try
      Dim Nombre As String = pLeerDocumento()
      If cUtilCadena.IsNull(Nombre) Then Return True
      If pEsPropio(Nombre) Then
        Dim Respuesta As Byte() = Nothing
        Dim Codigo As Integer = pPeticion("DELETE", Nombre, Nothing, Respuesta)
        If Codigo <> 404 AndAlso (Codigo < 200 OrElse Codigo > 299) Then
          pErrorAlmacen(Codigo, Respuesta, Nombre, "EliminarFichero")
          Return False
        End If
      End If
      Me.BaseDatos.EjecutarComando("UPDATE " & NBTabla & " SET " & NBCampo & " = NULL " & Me.WhereCond)
      Return True
    Catch ex As Exception
      Mensaje = ex.Message
      Me.TrataError(ex, "EliminarFichero", "")
      Return False
    End Try
  End Function

End Class
