' Stand-in for System.Data.OleDb.OleDbCommand with the Jet/ACE provider reading Excel (Mono has no
' such provider): the SELECT on a sheet and the connection it runs on.
Namespace OleDb

    ''' <summary>
    ''' A SELECT on a sheet, as OleDbDataAdapter.Fill reads it.
    ''' </summary>
    Public Class OleDbCommand

        Public Property CommandText As String
        Public Property Connection As OleDbConnection

    End Class

End Namespace
