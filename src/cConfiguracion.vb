Imports System.Xml

<System.Serializable()> _
Public Class cConfiguracion
    ''' <summary>
    ''' Defaults to True, so a missing file, a missing Agenda node or a load error leaves project
    ''' and client mandatory and the default ids unused.
    ''' </summary>
    Public ProyectoYClienteObligatorio As Boolean = True
    Protected pIdProyectoDefault As String = String.Empty
    Protected pIdClienteDefault As String = String.Empty
    ''' <summary>
    ''' The Boolean result of LeerXml is discarded, so any failure simply leaves the field defaults
    ''' in place.
    ''' </summary>
    Public Sub New(ByVal RutaXML As String)
        LeerXml(RutaXML)
    End Sub
    Protected Function LeerXml(ByVal RutaXML As String) As Boolean
        Try
            If Not IO.File.Exists(RutaXML) Then
                Return False
            End If
            Dim xmlDoc As New XmlDocument
            ' XmlResolver is cleared before Load so external entities and DTDs that the file
            ' references are not fetched.
            xmlDoc.XmlResolver = Nothing
            Dim att As XmlAttribute = Nothing
            xmlDoc.Load(RutaXML)
            ' Each Agenda node is processed in document order, so with several nodes the last one
            ' carrying the attribute decides the values.
            Dim nList As XmlNodeList = xmlDoc.SelectNodes("/OpcionesAplicacion/Agenda")
            For Each nodo As XmlNode In nList
                If nodo.Attributes("ProyectoYClienteObligatorio") IsNot Nothing Then
                    att = nodo.Attributes("ProyectoYClienteObligatorio")
                    If att IsNot Nothing Then
                        ' Only the exact text "0" turns the flag off; any other value, including
                        ' "false" or an empty string, counts as True.
                        Me.ProyectoYClienteObligatorio = CBool(IIf(att.InnerText = "0", False, True))
                    End If
                    ' The default ids are read only when this node has just switched the flag off.
                    If Not Me.ProyectoYClienteObligatorio Then
                        att = nodo.Attributes("IdProyectoDefault")
                        If att IsNot Nothing Then
                            Me.pIdProyectoDefault = att.InnerText
                        End If
                        att = nodo.Attributes("IdClienteDefault")
                        If att IsNot Nothing Then
                            Me.pIdClienteDefault = att.InnerText
                        End If
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored default only while the flag is False, and otherwise an empty string, so
    ''' callers never see a default when both values are mandatory.
    ''' </summary>
    Public ReadOnly Property IdProyectoDefault() As String
        Get
            If Not Me.ProyectoYClienteObligatorio Then
                Return Me.pIdProyectoDefault
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property IdClienteDefault() As String
        Get
            If Not Me.ProyectoYClienteObligatorio Then
                Return Me.pIdClienteDefault
            Else
                Return ""
            End If
        End Get
    End Property
End Class
