Imports _Comunes
<System.Serializable()> _
Public Class cContrato
    Inherits cClaseBase
    Protected pId As String
    Public FAlta As New cALVAVEXFecha
    Public FBaja As New cALVAVEXFecha
    Public Horario As Integer = 0


    Public IdPuesto As String = String.Empty
    Public DNI As String = String.Empty
    Public IDArea As String = String.Empty
    Public pArea As cArea = Nothing

    ''' <summary>
    ''' Fills the contract from the CONTRATO row with the given id. It returns False when no row
    ''' matches or when any step throws, and the exception is not reported.
    ''' </summary>
    Public Function Load(ByRef BD As cBaseDatos, ByVal IDContrato As String) As Boolean
        Dim qs As cSelect_ = Nothing
        Try
            qs = BD.Select_AllColumnsXId("CONTRATO", , "ID", IDContrato, , , , Me.DbgInfo("Load", IDContrato))
            If qs.EOF Then Return False

            Me.pId = IDContrato
            Me.FAlta = New cALVAVEXFecha(qs.Campo("FAlta"))
            Me.FBaja = New cALVAVEXFecha(qs.Campo("FBaja"))
            Me.Horario = qs.CampoNum("Horario")
            ' The numeric column is stored in a String field through implicit conversion.
            Me.IdPuesto = qs.CampoNum("Puesto")
            Me.DNI = qs.Campo("DNI").ToString
            Me.IDArea = qs.Campo("Area").ToString
            ' Clears the cached area so it cannot refer to a contract loaded earlier; only IDArea
            ' is refreshed from the row.
            Me.pArea = Nothing
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' Finally runs on every exit path, including the early EOF return, so the selection is
            ' always closed.
            If qs IsNot Nothing Then qs.Close()
        End Try

    End Function

End Class
