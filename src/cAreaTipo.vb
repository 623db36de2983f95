' Loads one area type from CATALOGAREATIPO by its numeric id; cArea.AreaTipo calls LoadXId on
' demand.
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic
Imports System.Web
Imports _Comunes
Imports _Comunes.cUtilCadena

<Serializable()> _
Public Class cAreaTipo
	Inherits cClaseBaseConBd

	Public pId as String = String.Empty
	Public ReadOnly Property Id As String
		Get
			Return pId
		End Get
	End Property

	Public Nombre as String = String.Empty
	Public Contenedor As Boolean = False
	Public CatalogFormularioDesigner As String = String.Empty

	Public Sub New(BD As _Comunes.cbasedatos)
		MyBase.New(BD)
	End Sub

	Public Function LoadXId(aId As String) As Boolean
		Try
			Dim sel As cSelect_ = BaseDatos.Select_AllColumnsXId("CATALOGAREATIPO", -1, "ID", aId, cQueryGen.eTipoDato.Numerico, -1, CDebugItem.eTipoCodigo.AreaTipo, DbgInfo("LoadXId", aId))
			If sel.EOF Then Return False

			pId = aId
			Nombre = sel.Campo("Nombre").ToString
			' The text value is converted implicitly to Boolean, which accepts True or False text
			' or a number; other text throws and is handled by the Catch.
			Contenedor = sel.Campo("Contenedor").ToString
			CatalogFormularioDesigner = sel.Campo("CatalogFormularioDesigner").ToString

			Return True
		Catch ex As Exception
			TrataError(ex, "LoadXId", "", False)
		End Try
	End Function


End Class
