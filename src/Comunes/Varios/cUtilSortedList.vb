Namespace _Comunes

    ''' <summary>
    ''' Builds the value lists of the designer's combos.
    ''' </summary>
    Public NotInheritable Class cUtilSortedList

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The values of the first column of aSel, trimmed, as both key and text, added to a copy
        ''' of aListaActual (its entries are kept). Empty values and values already present are
        ''' skipped. aSel is read from its current row to the end.
        ''' </summary>
        Public Shared Function GetListFromSelect(ByVal aSel As cSelect_,
                                                 Optional ByVal aListaActual As SortedList(Of String, String) = Nothing) As SortedList(Of String, String)
            Dim Lista As SortedList(Of String, String)
            If aListaActual Is Nothing Then
                Lista = New SortedList(Of String, String)
            Else
                Lista = New SortedList(Of String, String)(aListaActual)
            End If
            If aSel Is Nothing Then Return Lista
            While Not aSel.EOF
                Dim Valor As Object = aSel.Campo(0)
                Dim Texto As String = If(Valor Is Nothing, String.Empty, Valor.ToString.Trim)
                If Texto <> String.Empty AndAlso Not Lista.ContainsKey(Texto) Then Lista.Add(Texto, Texto)
                aSel.MoveNext()
            End While
            Return Lista
        End Function

    End Class

End Namespace
