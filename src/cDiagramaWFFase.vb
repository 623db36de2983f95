''' <summary>
''' Public-field data for one workflow phase: ids, role, form, level, answers, layout box, start and
''' end markers, serialized with its process.
''' </summary>
Public Class cDiagramaWFFase
	Public id As String = String.Empty
	Public title As String = String.Empty
	Public rol As String = String.Empty
	Public formname As String = String.Empty
	Public nivel As Integer = 0
	Public respuestas As New List(Of String)
	Public x As Integer = 0
	Public y As Integer = 0
	Public alto As Integer = 0
	Public ancho As Integer = 0
	Public inicio As Boolean = False
	Public tipofin As String = String.Empty
	Public sePuedeBorrar As Boolean = False
End Class
