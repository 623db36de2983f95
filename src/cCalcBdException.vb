' Builds the error raised by the database calls, joining the inner message and the SQL text.
Option Explicit On

Imports _Comunes
Imports System.Data.SqlClient
Imports Microsoft.JScript


Public Class cCalcBdException
    Inherits System.Exception

    Public Sub New(ByVal ex As System.Exception, ByVal strSQL As String)
        MyBase.New("db.executeSql: " & ex.Message & vbCrLf & " SQLCode:" & vbCrLf & strSQL, ex)
    End Sub

End Class
