' Holds one area of an organisational tree that is loaded from a database row. Parent and child
' links are plain fields. LoadXRow resets them, and the class then walks them upward for ancestors
' and the inherited manager, and downward for all descendants. The area type and the manager
' employee are loaded lazily on first access and cached in protected fields.
Imports _Comunes
Imports _Comunes.cUtilCadena

<Serializable()>
Public Class cArea
	Inherits cClaseBaseConCCom

	Protected pId As String = String.Empty

	''' <summary>
	''' Identificador de bd del área
	''' </summary>
	Public ReadOnly Property Id As String
		Get
			Id = pId
		End Get
	End Property


	''' <summary>
	''' Brief name
	''' </summary>
	Public Nombre As String = String.Empty
	''' <summary>
	''' Long description
	''' </summary>
	Public Descripcion As String = String.Empty

	''' <summary>
	''' Tipo de área del tipo
	''' </summary>
	Public IdAreaTipo As String = String.Empty
	Protected pAreaTipo As cAreaTipo = Nothing
	Public ReadOnly Property AreaTipo As cAreaTipo
		Get
			' The lookup is cached. If it fails, the field stays Nothing and every later access
			' queries the database again.
			If pAreaTipo Is Nothing And Not IsNull(IdAreaTipo) Then
				pAreaTipo = New cAreaTipo(BaseDatos)
				If pAreaTipo.LoadXId(IdAreaTipo) = False Then pAreaTipo = Nothing
			End If

			Return pAreaTipo
		End Get
	End Property

	Public IDAreaSuperior As String = String.Empty
	''' <summary>
	''' Punt
	''' Relació d'àrees
	''' </summary>
	Public AreaSuperior As cArea = Nothing

	Protected pAreasInferiores As Collection = Nothing
	''' <summary>
	''' Àrees inferiors, i les inferiors d'aquestes quan Todas es True
	''' </summary>
	''' <returns>Col·lecció amb arrees</returns>
	ReadOnly Property AreasInferiores(Optional Todas As Boolean = False) As Collection
		Get
			' Todas builds a new flattened collection on each call; without it the live child
			' collection itself is returned.
			If Todas Then
				Dim A As New Collection
				Return Me.pTodasLasAreasInferiores(A)
			Else
				Return pAreasInferiores
			End If
		End Get
	End Property

	Public pIDResponsable As String = String.Empty
	Public pResponsable As cEmpleado = Nothing
	''' <summary>
	''' Responsable de l'àrea, si no es fixa i pot heredar del seu canvi
	''' </summary>
	Public ReadOnly Property IdResponsable As String
		Get
			' A blank manager is inherited upward. For example, with area C under B under A, only
			' A having manager 7, and B and C blank, C reports 7. It is empty if no ancestor has
			' one.
			If IsNull(pIDResponsable) Then
				If Me.AreaSuperior Is Nothing Then Return String.Empty
				Return Me.AreaSuperior.IdResponsable
			Else
				Return pIDResponsable
			End If
		End Get
	End Property

	Public ReadOnly Property Responsable As String
		Get
			If IsNull(pIDResponsable) Then
				If Me.AreaSuperior Is Nothing Then
					Return String.Empty
				End If
				Return Me.AreaSuperior.Responsable
			Else
				' Returns the id and not an employee. It loads a cEmpleado into pResponsable only
				' when the employee organigram has none for that id.
				If pResponsable Is Nothing And Not IsNull(pIDResponsable) Then
					If MiCom.OrganigramaEmpleados(False).GetEmpleado(pIDResponsable) Is Nothing Then
						pResponsable = New cEmpleado(MiCom)
						If pResponsable.LoadXContrato(pIDResponsable) = False Then pResponsable = Nothing
					End If
				End If
				Return pIDResponsable
			End If
		End Get
	End Property

	Public IdEmpresa As String = String.Empty

	Protected pNivel As Integer = 0
	Public ReadOnly Property Nivel As Integer
		Get
			Return pNivel
		End Get
	End Property

	''' <summary>
	''' Icono del área
	''' </summary>
	Public IdIcono As String = String.Empty

	Public Sub New(aCom As cComunArea)
		MyBase.New(aCom)
	End Sub

	Function LoadXRow(ByRef Sel As _Comunes.cSelect_) As Boolean
		Try
			If Sel.EOF Then Return False

			pId = Sel.Campo("ID").ToString
			Nombre = Sel.Campo("Nombre").ToString
			Descripcion = Sel.Campo("Descripcion").ToString
			' CampoNum returns Nothing for a null Tipo, which leaves IdAreaTipo as an empty
			' string, so AreaTipo skips the lookup.
			IdAreaTipo = Sel.CampoNum("Tipo", Nothing)
			pAreaTipo = Nothing
			IDAreaSuperior = Sel.Campo("Superior").ToString
			IdEmpresa = Sel.Campo("Empresa").ToString
			pNivel = Sel.CampoNum("Nivel", 0)

			pIDResponsable = Sel.Campo("Responsable").ToString

			AreaSuperior = Nothing
			' The tree links start empty on every load, so the parent and children must be linked
			' again after reloading.
			pAreasInferiores = New Collection

			Return True
		Catch ex As Exception
			TrataError(ex, "LoadXRow", "", False)
			Return False
		End Try
	End Function

	''' <summary>
	''' Retorna la col·lecció amb les àrees superiors a la que aporta
	''' </summary>
	Public Function AreasSuperiores(Optional ByVal C As Collection = Nothing) As Collection
		' Walks parent links and returns the ancestors nearest first; for C under B under A it
		' gives B, then A. The Contains check stops the walk if an area appears twice, so a cyclic
		' chain still ends.
		If C Is Nothing Then C = New Collection()

		If Me.AreaSuperior Is Nothing Then
			Return C
		ElseIf Not C.Contains(AreaSuperior.Id) Then
			C.Add(AreaSuperior, AreaSuperior.Id)
			Return AreaSuperior.AreasSuperiores(C)
		Else
			Return C
		End If
	End Function


	Private Function pTodasLasAreasInferiores(ByRef aColAreas As Collection) As Collection
		Try

			For Each A As cArea In pAreasInferiores
				' Depth-first: each child comes before its own children. A repeated key makes Add
				' throw, and the whole result becomes Nothing.
				aColAreas.Add(A, A.Id)
				If A.pTodasLasAreasInferiores(aColAreas) Is Nothing Then Return Nothing
			Next A
			Return aColAreas
		Catch ex As Exception
			TrataError(ex, "TodasLasAreasInferiores", "", False)
			Return Nothing
		End Try
	End Function


End Class
