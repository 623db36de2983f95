''' <summary>
''' Public-field data for one workflow answer: id, title, origen and destino strings, and a layout
''' box.
''' </summary>
Public Class cDiagramaWFRespuesta
	Public id As String = String.Empty
	Public title As String = String.Empty
	Public origen As String = String.Empty
	Public destino As String = String.Empty
	Public x As Integer = 0
	Public y As Integer = 0
	Public alto As Integer = 0
	Public ancho As Integer = 0
	Public sePuedeBorrar As Boolean = False
End Class
