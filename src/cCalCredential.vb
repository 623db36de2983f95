''' <summary>
''' Holds a domain, user name and password as strings and builds a System.Net.NetworkCredential from
''' them on request. Each setter turns Nothing into an empty string, so the setters never store
''' Nothing.
''' </summary>
Public Class cCalCredential

#Region "Ctor"

  Sub New()

  End Sub

  ''' <summary>
  ''' The values go through the property setters, so Nothing arguments become empty strings.
  ''' </summary>
  Sub New(ByVal aDomain As String, ByVal aUser As String, ByVal aPass As String)
    domain = aDomain
    user = aUser
    pass = aPass
  End Sub

#End Region

  ''' <summary>
  ''' A new credential is built on each read, so later property changes do not alter credentials
  ''' already returned.
  ''' </summary>
  Public ReadOnly Property CreateNetWorkCredential_ As System.Net.NetworkCredential
    Get
      Return New System.Net.NetworkCredential(pDomain, pUser, pPass)
    End Get
  End Property

#Region "Dominio, Usuario, Contraseña"

  Protected pDomain As String = String.Empty
  Public Property domain As String
    Get
      Return pDomain
    End Get
    Set(ByVal value As String)
      If (value Is Nothing) Then
        pDomain = String.Empty
      Else
        pDomain = value
      End If
    End Set
  End Property

  Protected pUser As String = String.Empty
  Public Property user As String
    Get
      Return pUser
    End Get
    Set(ByVal value As String)
      If (value Is Nothing) Then
        pUser = String.Empty
      Else
        pUser = value
      End If
    End Set
  End Property

  Protected pPass As String = String.Empty
  Public Property pass As String
    Get
      Return pPass
    End Get
    Set(ByVal value As String)
      If (value Is Nothing) Then
        pPass = String.Empty
      Else
        pPass = value
      End If
    End Set
  End Property

#End Region


End Class
