Namespace _Comunes

    ''' <summary>
    ''' One id/name pair of a list offered to the user.
    ''' </summary>
    <Serializable()>
    Public Class cUtilListItem
        Public Id As String = String.Empty
        Public Nombre As String = String.Empty
    End Class

End Namespace
