<Serializable()> _
Public Class cALVAVEXException
    Inherits Exception
    Protected m_MensajeError As String = String.Empty
    Protected m_MensajeUsuario As String = " ¬Se ha producido un error interno. Por favor contacte con soporte y facilite el código aquí indicado"
    Protected m_AdicionalInfo As String = String.Empty
    Protected m_ExcepcionOrigen As Exception = Nothing
    Protected m_IdLog As String = String.Empty
    Protected m_ErrSQLCode As Integer = 0

    Sub New()

    End Sub
    ''' <summary>
    ''' Wrapping another cALVAVEXException copies its log id, origin exception, SQL code and user
    ''' message, so the first classification survives re-wrapping. A null argument keeps every field
    ''' at its default.
    ''' </summary>
    Sub New(ByVal Ex As Exception)
        If Not Ex Is Nothing Then
            m_MensajeError = Ex.Message

            If TypeOf Ex Is cALVAVEXException Then
                m_IdLog = CType(Ex, cALVAVEXException).m_IdLog
                m_ExcepcionOrigen = CType(Ex, cALVAVEXException).m_ExcepcionOrigen
                m_ErrSQLCode = CType(Ex, cALVAVEXException).m_ErrSQLCode
                m_MensajeUsuario = CType(Ex, cALVAVEXException).m_MensajeUsuario
            ElseIf TypeOf Ex Is SqlClient.SqlException Then
                m_ExcepcionOrigen = Ex
                ' ErrorCode is the HRESULT inherited from ExternalException, not the SQL Server
                ' error Number.
                m_ErrSQLCode = CType(Ex, SqlClient.SqlException).ErrorCode
                m_MensajeUsuario = " ¬Se ha producido un error en el acceso a la información. Por favor contacte con soporte y facilite el código aquí indicado"
            Else
                m_ExcepcionOrigen = Ex
                m_MensajeUsuario = " ¬Se ha producido un error interno. Por favor contacte con soporte y facilite el código aquí indicado"
            End If
        End If
    End Sub
    Sub New(ByVal Mensaje As String)
        m_MensajeUsuario = Mensaje
        m_MensajeError = Mensaje
    End Sub
    Sub New(ByVal Mensaje As String, ByVal mensajeUsuario As String)
        m_MensajeUsuario = mensajeUsuario
        m_MensajeError = Mensaje
    End Sub
    ''' <summary>
    ''' Runs the wrapping constructor first, then replaces whatever user message it chose.
    ''' </summary>
    Sub New(ByVal ex As Exception, ByVal mensajeUsuario As String)
        Me.New(ex)
        m_MensajeUsuario = mensajeUsuario
    End Sub
    Public Property MensajeError() As String
        Get
            Return m_MensajeError
        End Get
        Set(ByVal value As String)
            m_MensajeError = value
        End Set
    End Property
    Public Property AdicionalInfo() As String
        Get
            Return m_AdicionalInfo
        End Get
        Set(ByVal value As String)
            m_AdicionalInfo = value
        End Set
    End Property
    Public Property IdLog() As String
        Get
            Return m_IdLog
        End Get
        Set(ByVal value As String)
            m_IdLog = value
        End Set
    End Property
    Protected ReadOnly Property pMensajeCompleto() As String
        Get
            ' With AdicionalInfo "X" and MensajeError "Y" this gives "(X) ", a new line, then "Y".
            ' An empty AdicionalInfo gives just "Y".
            Return IIf(_Comunes.cUtilCadena.IsNull(m_AdicionalInfo), String.Empty, "(" & m_AdicionalInfo & ") " & vbNewLine) + m_MensajeError
        End Get
    End Property

    ''' <summary>
    ''' InnerException is used only when no constructor recorded an origin.
    ''' </summary>
    Public ReadOnly Property ExcepcionOriginal() As Exception
        Get
            If m_ExcepcionOrigen Is Nothing Then
                Return Me.InnerException
            Else
                Return m_ExcepcionOrigen
            End If
        End Get
    End Property
    Protected ReadOnly Property MensajeDeErrorAlDesarrollador() As String
        Get
            'hacer que el Log lo muestre, deberia hacer lo mismo 
            Dim ExO As Exception
            ExO = Me.ExcepcionOriginal
            If ExO Is Nothing Then
                Return MyBase.ToString()
            ElseIf TypeOf ExO Is SqlClient.SqlException Then
                Return "ERRSql: " & ExO.Message & " - Code:" & CType(ExO, SqlClient.SqlException).ErrorCode.ToString
            ElseIf TypeOf ExO Is cALVAVEXException Then
                ' Recurses through nested wrappers until it reaches a non-wrapper origin or none.
                Return CType(ExO, cALVAVEXException).MensajeDeErrorAlDesarrollador
            Else
                Return MyBase.ToString()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt on every read, so later changes to MensajeError or AdicionalInfo change what callers
    ''' see. The base Exception message is never used.
    ''' </summary>
    ''' <summary>
    ''' With Avanzado the text for the developer; otherwise the message for the user with the log
    ''' code it asks to pass on.
    ''' </summary>
    Public Overloads Function ToString(ByVal Avanzado As Boolean) As String
        If Avanzado Then Return MensajeDeErrorAlDesarrollador
        Return m_MensajeUsuario & IIf(_Comunes.cUtilCadena.IsNull(m_IdLog), String.Empty, " (" & m_IdLog & ")")
    End Function
    Public Overrides ReadOnly Property Message() As String
        Get
            Return Me.pMensajeCompleto
        End Get
    End Property
End Class
