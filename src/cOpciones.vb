' Reads a single text value from the OPCIONES table by its CLAVE column.
Imports _Comunes

Public Class cOpciones


    ''' <summary>
    ''' Returns VALOR from the first matching row. It returns an empty string when no row matches or
    ''' on any error, so an empty result cannot tell a missing key from a failure.
    ''' </summary>
    Public Shared Function RecuperarValorOpciones(ByRef BaseDatos As cBaseDatos, ByVal aClave As String) As String
        Try
            RecuperarValorOpciones = String.Empty
            Dim Rows As cSelect_

            Rows = BaseDatos.Select_ListOfColumnXId("OPCIONES", -1, _
                "VALOR", _
                "CLAVE", aClave, _
                cQueryGen.eTipoDato.Texto, -1, _
                CDebugItem.eTipoCodigo.compatibilidad, _
                "cOpciones|RecuperarValorOpciones(" & aClave & ")")
            If Rows.Count > 0 Then
                RecuperarValorOpciones = Rows.Campo("VALOR").ToString
            End If
            Rows.Close()
            Return RecuperarValorOpciones
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

End Class
