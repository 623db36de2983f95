Namespace _Comunes

    ''' <summary>
    ''' Sentencias (cQueryGen) que se ejecutan juntas, en el orden en que se añaden, cada una según
    ''' su TipoOperacion.
    ''' </summary>
    Public Class cQuerySet
        Private ReadOnly pQueries As New List(Of cQueryGen)
        ''' <summary>Traza de las sentencias que no tienen DbgInfo propio.</summary>
        Public Property DbgTipo As CDebugItem.eTipoCodigo
        Public Property DbgInfo As String

        Public Sub Add(ByVal Query As cQueryGen)
            pQueries.Add(Query)
        End Sub

        ''' <summary>
        ''' Ejecuta todas, en la base de datos dada si se da. Una que falla no para las demás: su
        ''' error queda en el debug de la base de datos (si está activo) y el resultado es False.
        ''' </summary>
        Public Function Build_And_Execute(Optional ByVal Bd As cbasedatos = Nothing) As Boolean
            Dim TodasBien As Boolean = True
            For Each Q As cQueryGen In pQueries
                If Bd IsNot Nothing Then Q.pBd = Bd
                If String.IsNullOrEmpty(Q.DbgInfo) Then
                    Q.DbgTipo = DbgTipo
                    Q.DbgInfo = DbgInfo
                End If
                Try
                    Q.Build_And_Execute()
                Catch ex As Exception
                    TodasBien = False
                End Try
            Next
            Return TodasBien
        End Function
    End Class

End Namespace
