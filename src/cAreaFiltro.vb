' Represents a stored area filter: a description plus a SQL text that selects area ids.
' FiltrarAreas runs that text and matches the ids against a set of loaded cArea objects. It adds
' each match with all its ancestors so the result keeps complete paths to the tree root.
' LeerAreaFiltros loads every stored filter.
Imports System.Collections.ObjectModel
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic
Imports System.Web
Imports _Comunes
Imports _Comunes.cUtilCadena

<Serializable()> _
Public Class cAreaFiltro
	Inherits cClaseBaseConCCom

	Protected pId As String = String.Empty

	ReadOnly Property Id As String
		Get
			Id = pId
		End Get
	End Property

	Public Descripcion As String = String.Empty
	Public TxtSelect As String = String.Empty

	Public Sub New(acom As cComunArea)
		MyBase.New(acom)
	End Sub

	Public Function LoadXRow(ByRef sel As _Comunes.cSelect_) As Boolean
		Try

			If sel.EOF Then Return False

			pId = sel.Campo("Id").ToString
			Descripcion = sel.Campo("Descripcion").ToString
			TxtSelect = sel.Campo("TxtSelect").ToString

			Return True

		Catch ex As Exception
			TrataError(ex, "LoadXRow", "", False)
			Return False
		End Try
	End Function

	Public Overrides Function ToString() As String
		Return Descripcion
	End Function

	Public Function FiltrarAreas(Optional TodasLasAreas As Collection = Nothing) As Collection
		Try
			If TodasLasAreas Is Nothing Then
				TodasLasAreas = MiCom.OrganigramaAreas.TodasLasAreas
			End If

			Dim ColAreas As New Collection

			' TxtSelect is run as stored; only its first column is read, and it must hold area ids
			' in the same form as the collection keys.
			Dim sel As New _Comunes.cSelect_(BaseDatos, Me.TxtSelect)
			Do While Not sel.EOF
				Dim aId As String = sel.Campo(0).ToString
				' Ids not present in TodasLasAreas are skipped silently.
				If TodasLasAreas.Contains(aId) Then
					Dim A As cArea = TodasLasAreas(aId)
					If Not ColAreas.Contains(A.Id) Then ColAreas.Add(A, A.Id)
					' Ancestors are added so that, for example, a match on C under B under A
					' returns C, B and A, and the tree can be drawn from the root.
					For Each AS2 As cArea In A.AreasSuperiores
						If Not ColAreas.Contains(AS2.Id) Then ColAreas.Add(AS2, AS2.Id)
					Next
				End If

				sel.MoveNext()
			Loop

			Return ColAreas
		Catch ex As Exception
			TrataError(ex, "FiltrarAreas", "", False)
			Return Nothing
		End Try
	End Function

	Public Shared Function LeerAreaFiltros(acom As cComunArea) As Collection
		Try
			Dim col As New Collection

			' Reads all AREAFILTRO rows with DESCRIPCION passed as the ordering column.
			Dim sel As cSelect_ = acom.BaseDatos.Select_AllRows("AREAFILTRO", -1, "DESCRIPCION", -1, CDebugItem.eTipoCodigo.Area, "cAreaFiltro|LeerAreaFiltros")
			Do While Not sel.EOF
				Dim col2 As New cAreaFiltro(acom)
				If col2.LoadXRow(sel) Then col.Add(col2, col2.Id)
				sel.MoveNext()
			Loop

			Return col
		Catch ex As Exception
			' TrataError is an instance method, so a throwaway filter is created just to report
			' the error from this shared method.
			Dim af As New cAreaFiltro(acom)
			af.TrataError(ex, "LeerAreaFiltros", "", True)
			Return Nothing
		End Try
	End Function

End Class
