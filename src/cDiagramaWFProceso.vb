' Holds a workflow's phases and answers in public lists and serializes the whole object to JSON.
' Each lookup scans its list and returns the first match.
Imports System.Web.Script.Serialization

Public Class cDiagramaWFProceso
	Public fases As New List(Of cDiagramaWFFase)
	Public respuestas As New List(Of cDiagramaWFRespuesta)
	Public fCont As String = String.Empty
	Public cCont As String = String.Empty
	Public cpCont As String = String.Empty

	''' <summary>
	''' Returns Nothing when no item matches. The comparison is an exact, case-sensitive string
	''' match.
	''' </summary>
	Public Function RespuestaXId(Id As String) As cDiagramaWFRespuesta
		For Each item As cDiagramaWFRespuesta In respuestas
			If item.id = Id Then Return item
		Next
		Return Nothing
	End Function

	Public Function FaseXId(Id As String) As cDiagramaWFFase
		For Each item As cDiagramaWFFase In fases
			If item.id = Id Then Return item
		Next
		Return Nothing
	End Function

	Public Function ToJson() As String
		Dim Ser As New JavaScriptSerializer
		Return Ser.Serialize(Me)
	End Function

End Class
