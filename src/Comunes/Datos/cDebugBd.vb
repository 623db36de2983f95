Namespace _Comunes
    ''' <summary>
    ''' Traza de depuración de una base de datos: las entradas que se van anotando mientras está
    ''' activa (cbasedatos.debug distinto de Nothing).
    ''' </summary>
    <Serializable()> Public Class cDebugBd
        Inherits List(Of CDebugItem)
        ''' <summary>Anota una entrada y la devuelve para completarla (error, tiempo...).</summary>
        Public Overloads Function Add(ByVal Texto As String, ByVal Tipo As CDebugItem.eTipoCodigo, ByVal Info As String) As CDebugItem
            Dim it As New CDebugItem(Texto, Tipo, Info)
            MyBase.Add(it)
            Return it
        End Function
    End Class
End Namespace
