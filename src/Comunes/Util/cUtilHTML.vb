Imports System.IO
Imports System.Web.UI

Namespace _Comunes

    ''' <summary>
    ''' HTML de controles de servidor construidos en código, para devolverlo al cliente por Ajax.
    ''' </summary>
    Public NotInheritable Class cUtilHTML

        Private Sub New()
        End Sub

        ''' <summary>
        ''' HTML interior de aControl: sus controles hijos renderizados uno tras otro, sin la etiqueta
        ''' del propio control. Para un &lt;ul&gt; devuelve sus &lt;li&gt;.
        ''' </summary>
        Public Shared Function RenderInnerHTMLControl(ByVal aControl As Control) As String
            If aControl Is Nothing Then Return String.Empty
            Using Sw As New StringWriter
                Using Writer As New HtmlTextWriter(Sw)
                    For Each Hijo As Control In aControl.Controls
                        Hijo.RenderControl(Writer)
                    Next
                End Using
                Return Sw.ToString
            End Using
        End Function

    End Class

End Namespace
