' Wraps an HttpWebResponse and exposes its content headers, method, status, body text and a
' JSON-parsed form of the body. Each property first checks for a missing response and then returns
' Nothing, 0, False or an empty string instead of failing. The body is read from the response
' stream once and cached in pStrResult. The entity property parses that cached text and caches the
' parsed object as well.
Imports _Comunes.cUtilCadena

Imports System.Net
Imports System.IO

Public Class cCalWSResponse

#Region "Ctor"

  Protected pResponse As HttpWebResponse = Nothing
  Protected MiCom As cComunArea = Nothing
  Public Sub New(ByVal aCom As cComunArea, ByVal R As HttpWebResponse)
    MiCom = aCom
    pResponse = R
  End Sub

#End Region

#Region "Atributos"

  Public ReadOnly Property contentType As String
    Get
      If pResponse Is Nothing Then
        Return Nothing
      Else
        Return pResponse.ContentType
      End If
    End Get
  End Property

  Public ReadOnly Property contentEncoding As String
    Get
      If pResponse Is Nothing Then
        Return Nothing
      Else
        Return pResponse.ContentEncoding
      End If
    End Get
  End Property

  Public ReadOnly Property contentLength As Long
    Get
      If pResponse Is Nothing Then
        Return 0
      Else
        Return pResponse.ContentLength
      End If
    End Get
  End Property

  Public ReadOnly Property method As String
    Get
      If pResponse Is Nothing Then
        Return Nothing
      Else
        Return pResponse.Method
      End If
    End Get
  End Property

  Public ReadOnly Property status As Integer
    Get
      If pResponse Is Nothing Then
        Return 0
      Else
        ' The HttpStatusCode value is returned as its number, for example 404 for NotFound.
        Return pResponse.StatusCode
      End If
    End Get
  End Property

  Public ReadOnly Property isOk As Boolean
    Get
      If pResponse Is Nothing Then
        Return False
      Else
        ' Only exactly 200 counts as OK, so 201 or 204 give False.
        Return pResponse.StatusCode = HttpStatusCode.OK
      End If
    End Get
  End Property

  Public ReadOnly Property statusDescription As String
    Get
      If pResponse Is Nothing Then
        Return Nothing
      Else
        Return pResponse.StatusDescription
      End If
    End Get
  End Property

  Protected pStrResult As String = Nothing
  Public ReadOnly Property result As String
    Get
      If pResponse Is Nothing Then
        Return String.Empty
      Else
        ' A response stream can be read only once, so the text is cached and later reads return
        ' the same string.
        If pStrResult Is Nothing Then
          Using sr As New StreamReader(pResponse.GetResponseStream())
            pStrResult = sr.ReadToEnd()
          End Using
        End If
        Return pStrResult
      End If
    End Get
  End Property

  Protected pEntity As Object = Nothing
  Public ReadOnly Property entity As Object
    Get
      If pEntity IsNot Nothing Then
        Return pEntity
      End If
      ' When cUtilCadena.IsNull judges the body empty, an empty string is returned and nothing is
      ' cached, so this check runs again on the next read.
      If IsNull(result) Then
        Return String.Empty
      End If
      Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
      ' JavaScriptSerializer.DeserializeObject returns a Dictionary(Of String, Object) for a JSON
      ' object, an Object() for an array, or a primitive value. Malformed JSON throws here and is
      ' not caught.
      pEntity = js.DeserializeObject(result)
      Return pEntity
    End Get
  End Property


#End Region


End Class
