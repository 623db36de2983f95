' Stand-in for System.Data.OleDb.OleDbConnection with the Jet/ACE provider opening an Excel file
' (Mono has no such provider): it only keeps the connection string's file and header setting.
Namespace OleDb

    ''' <summary>
    ''' A connection to one Excel file (xlsx, xlsm, xlsb or xls), named by "Data Source" in the
    ''' connection string; "Extended Properties" may say HDR=NO (no header row). The Provider is
    ''' not looked at. Open checks that the file exists.
    ''' </summary>
    Public Class OleDbConnection

        Private pEstado As ConnectionState = ConnectionState.Closed

        Public Property ConnectionString As String

        Public ReadOnly Property State As ConnectionState
            Get
                Return pEstado
            End Get
        End Property

        Public Sub Open()
            If Not IO.File.Exists(Fichero) Then Throw New IO.FileNotFoundException("The Excel file does not exist", Fichero)
            pEstado = ConnectionState.Open
        End Sub

        Public Sub Close()
            pEstado = ConnectionState.Closed
        End Sub

        Friend ReadOnly Property Fichero As String
            Get
                Return Valor("Data Source")
            End Get
        End Property

        Friend ReadOnly Property ConCabecera As Boolean
            Get
                Return Not Text.RegularExpressions.Regex.IsMatch(Valor("Extended Properties"), "HDR\s*=\s*NO", Text.RegularExpressions.RegexOptions.IgnoreCase)
            End Get
        End Property

        Private Function Valor(clave As String) As String
            Dim b As New Common.DbConnectionStringBuilder() With {.ConnectionString = ConnectionString}
            Dim v As Object = Nothing
            Return If(b.TryGetValue(clave, v), CStr(v), String.Empty)
        End Function

    End Class

End Namespace
