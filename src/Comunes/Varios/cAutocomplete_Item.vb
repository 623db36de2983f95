Namespace _Comunes

    ''' <summary>
    ''' One suggestion of an autocomplete field. It is sent to the browser as JSON, so the field
    ''' names (value, label, active) are the keys that the page reads.
    ''' </summary>
    <Serializable()>
    Public Class cAutocomplete_Item
        Public value As String = String.Empty
        Public label As String = String.Empty
        Public active As Boolean = True
    End Class

End Namespace
