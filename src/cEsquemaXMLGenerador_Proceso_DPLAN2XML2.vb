' Builds an XML description of a workflow process from database rows. The constructor creates a
' root proceso element, and the Load methods add fase children, respuesta elements under their
' origin fase, tiporol elements under fases or respuestas, and boton elements under the root or a
' fase. pFases and pRespuestas index the created elements by id so later rows can find their
' parent. That makes call order matter: first LoadProcXRow, whose id fills catalog_proceso on each
' fase, then fases, then respuestas and their notified roles, with buttons after the fases they
' hang on. Option Strict Off lets numeric field values go straight into SetAttribute and lets
' collection items be used as XmlElement or cDPLAN_AuxTipoRol without casts.
Option Strict Off
Imports System.Xml
Imports _Comunes

Public Class cEsquemaXMLGenerador_Proceso_DPLAN2XML2
    Inherits cClaseBaseConCCom

#Region " Atributos "
    Protected pId As String = String.Empty
    Protected pNombre As String = String.Empty
    ''' <summary>
    ''' The document and its root belong to this instance, every Load method appends to this same
    ''' tree, and Doc returns it as built so far.
    ''' </summary>
    Protected pDoc As XmlDocument = New XmlDocument()
    Protected pNodoProceso As XmlElement = Nothing
    ' Listado de XMLElement de fases para crear relaciones padre-hijo
    Protected pFases As Collection = New Collection()
    ''' <summary>
    ''' Respuesta elements keyed by their id, used by LoadRolNotificadoXFase to find where a
    ''' notified role goes.
    ''' </summary>
    Public pRespuestas As Collection = New Collection()

#End Region
    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
        ' Field initializers have already created pDoc when this runs, so the root can be appended
        ' here. It is the document element, so everything else must hang below it rather than on
        ' pDoc.
        pNodoProceso = pDoc.CreateElement("proceso")
        pDoc.AppendChild(pNodoProceso)
    End Sub

    Public ReadOnly Property Doc() As XmlDocument
        Get
            Return pDoc
        End Get
    End Property

    Public ReadOnly Property Id() As String
        Get
            Return pId
        End Get
    End Property

    Public ReadOnly Property Nombre() As String
        Get
            Return pNombre
        End Get
    End Property

    Public Function LoadProcXRow(ByRef Sel As cSelect_) As Boolean
        Try
            pId = Sel.Campo("id").ToString()
            pNombre = Sel.Campo("nombre").ToString()
            pNodoProceso.SetAttribute("id", pNombre) ' Ponemos el Id con el mismo valor que el Nombre.
            pNodoProceso.SetAttribute("nombre", Sel.CampoSiExiste("nombre", String.Empty).ToString())
            ' Missing optional columns fall back to defaults written as text: activo becomes 0 and
            ' publico becomes 1 when the row lacks them.
            pNodoProceso.SetAttribute("activo", Sel.CampoSiExiste("activo", "0").ToString())
            pNodoProceso.SetAttribute("publico", Sel.CampoSiExiste("publico", "1").ToString())
            pNodoProceso.SetAttribute("padre", Sel.CampoSiExiste("padre", String.Empty).ToString())
            pNodoProceso.SetAttribute("fase_inicial", Sel.CampoSiExiste("fase_inicial", String.Empty).ToString())
            pNodoProceso.SetAttribute("version", "2") ' Requisito para cargar desde el Designer
            Dim AuxTiempoCaducidad As String = Sel.CampoSiExiste("TiempoCaducidad", String.Empty).ToString
            ' tiempocaducidad is written only when the column is present and non-empty and its
            ' cALVAVEXTimeSpan is not IsNothing; otherwise the attribute is absent rather than
            ' empty.
            If Not cUtilCadena.IsNull(AuxTiempoCaducidad) Then
                Dim TiempoAux As New cALVAVEXTimeSpan(AuxTiempoCaducidad)
                If Not TiempoAux.IsNothing Then
                    pNodoProceso.SetAttribute("tiempocaducidad", TiempoAux.ToXML)
                End If
            End If
            Return True
        Catch ex As Exception
            TrataError(ex, "LoadProcXRow. (Proceso:" & pId & ")")
            Return False
        End Try
    End Function

    Public Function LoadFaseXRow(ByRef Sel As cSelect_, ByVal TiposDeRol As Collection) As Boolean
        Try
            Dim IdFase As String = Sel.Campo("id").ToString()
            Dim IdTipoRol As String = Sel.CampoSiExiste("tipo_rol", String.Empty).ToString()
            Dim FaseElement As XmlElement = pDoc.CreateElement("fase")
            ' The fase is appended before its attributes are set, so it stays in the tree even if
            ' a later line throws and the method returns False.
            pNodoProceso.AppendChild(FaseElement)
            FaseElement.SetAttribute("id", IdFase)
            ' pId is set by LoadProcXRow; if that has not run yet, this attribute is empty.
            FaseElement.SetAttribute("catalog_proceso", pId)
            FaseElement.SetAttribute("nivel", Sel.CampoNumSiExiste("nivel", 0))
            FaseElement.SetAttribute("texto", Sel.CampoSiExiste("texto", String.Empty).ToString())
            FaseElement.SetAttribute("tipo_rol", IdTipoRol)
            FaseElement.SetAttribute("catalogformulariodesigner", Sel.CampoSiExiste("catalogformulariodesigner", String.Empty).ToString())
            ' The shorter column name is read first and the longer one only supplies its default,
            ' so with both columns present the shorter wins; with neither the value is False,
            ' written below as 0.
            Dim AuxCampoFaseFormularioDesignerReadOnly As Boolean = Sel.CampoBoolSiExiste("CatalogFormularioDesignerReadO", Sel.CampoBoolSiExiste("CatalogFormularioDesignerReadOnly", False, False), False)
            FaseElement.SetAttribute("catalogformulariodesignerreadonly", IIf(AuxCampoFaseFormularioDesignerReadOnly = True, "1", "0"))
            FaseElement.SetAttribute("esfinal", Sel.CampoSiExiste("esfinal", String.Empty).ToString())
            FaseElement.SetAttribute("catalogtipofinal", Sel.CampoSiExiste("catalogtipofinal", String.Empty).ToString())
            FaseElement.SetAttribute("dynaformulariodesigner", SustituirPorIncludes(Sel, "dynaformulariodesigner"))
            FaseElement.SetAttribute("momentovalidacion", Sel.CampoNumSiExiste("MomentoValidacion", 0))
            FaseElement.SetAttribute("modovalidacion", Sel.CampoNumSiExiste("ModoValidacion", 0))

            ' Both spans are read with Campo rather than CampoSiExiste, and each attribute is
            ' omitted when its span IsNothing.
            Dim TiempoAvisoAux As New cALVAVEXTimeSpan(Sel.Campo("TiempoAviso").ToString)
            Dim TiempoCadAux As New cALVAVEXTimeSpan(Sel.Campo("TiempoCaducidad").ToString)
            If Not TiempoAvisoAux.IsNothing Then FaseElement.SetAttribute("tiempoaviso", TiempoAvisoAux.ToXML)
            If Not TiempoCadAux.IsNothing Then FaseElement.SetAttribute("tiempocaducidad", TiempoCadAux.ToXML)

            ' Collection keys compare without regard to case, and a repeated fase id keeps the
            ' first element here while the duplicate is still appended to the tree. For example,
            ' two rows with id F1 give two fase nodes, but respuestas and botones only attach to
            ' the first.
            If Not pFases.Contains(IdFase) Then
                pFases.Add(FaseElement, IdFase)
            End If

            ' Insertamos el tipo de rol directamente en las fases
            If Not TiposDeRol Is Nothing AndAlso TiposDeRol.Contains(IdTipoRol) Then
                ' Only the role whose key matches the fase's tipo_rol is embedded; a Nothing
                ' collection or an unknown tipo_rol leaves the fase without a tiporol child.
                Dim AuxRol As cDPLAN_AuxTipoRol = TiposDeRol(IdTipoRol)
                AniadirTipoRol(AuxRol, FaseElement)
            End If

            Return True
        Catch ex As Exception
            TrataError(ex, "LoadProcXRow. (Proceso:" & pId & ")")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Shared by fases and respuestas. tipo is stored as the enum's integer value, and txtsql is
    ''' written only for parametrizable roles, so other role types never carry it.
    ''' </summary>
    Protected Sub AniadirTipoRol(ByVal AuxRol As cDPLAN_AuxTipoRol, ByVal NodoPadre As XmlElement)
        Dim RolElement As XmlElement = pDoc.CreateElement("tiporol")
        NodoPadre.AppendChild(RolElement)
        RolElement.SetAttribute("id", AuxRol.id)
        RolElement.SetAttribute("tipo", CInt(AuxRol.tipo).ToString)
        RolElement.SetAttribute("id_tipo", AuxRol.id_tipo)
        ' NUEVO Almacenamos el textoSQL
        If AuxRol.tipo = eTipoRol.TIPO_ROL_PARAMETRIZABLE Then
            RolElement.SetAttribute("txtsql", AuxRol.Param_TxtSQL)
        End If
    End Sub
    Public Function LoadRespuestaXRow(ByRef Sel As cSelect_) As Boolean
        Try
            Dim IdRespuesta As String = Sel.Campo("id").ToString()
            Dim IdFaseOrigen As String = Sel.Campo("catalog_fase_origen").ToString()

            ' Respuestas nest under their origin fase, so that fase must already have been loaded
            ' by LoadFaseXRow. A respuesta with an unknown origin is dropped and False is returned
            ' without creating any element.
            If Not pFases.Contains(IdFaseOrigen) Then Return False

            Dim RespuestaElement As XmlElement = pDoc.CreateElement("respuesta")
            CType(pFases(IdFaseOrigen), XmlElement).AppendChild(RespuestaElement)
            RespuestaElement.SetAttribute("id", IdRespuesta)
            RespuestaElement.SetAttribute("catalog_fase_origen", IdFaseOrigen)
            RespuestaElement.SetAttribute("catalog_fase_destino", Sel.CampoSiExiste("catalog_fase_destino", String.Empty).ToString())
            RespuestaElement.SetAttribute("peso", Sel.CampoNumSiExiste("peso", 1))
            RespuestaElement.SetAttribute("orden", Sel.CampoNumSiExiste("orden", 0))
            RespuestaElement.SetAttribute("texto", Sel.CampoSiExiste("texto", String.Empty).ToString())
            RespuestaElement.SetAttribute("comentario", Sel.CampoNumSiExiste("comentario_obligatorio", 0))
            RespuestaElement.SetAttribute("exestoreprocedure", SustituirPorIncludes(Sel, "exestoreprocedure"))
            ' Unlike the fase's designer reference, this value is lower-cased.
            RespuestaElement.SetAttribute("catalogformulariodesigner", Sel.CampoSiExiste("catalogformulariodesigner", String.Empty).ToString.ToLower)
            RespuestaElement.SetAttribute("catalogformulariodesignerreadonly", Sel.CampoNumSiExiste("catalogformulariodesignerreadonly", 0))
            ' The igualfase flags and peso default to 1 when their column is missing, while the
            ' other numeric flags default to 0.
            RespuestaElement.SetAttribute("catalogformulariodesignerigualfase", Sel.CampoNumSiExiste("catalogformulariodesignerigualfase", 1))
            RespuestaElement.SetAttribute("dynaformulariodesigner", SustituirPorIncludes(Sel, "dynaformulariodesigner"))
            RespuestaElement.SetAttribute("dynaformulariodesignerigualfase", Sel.CampoNumSiExiste("dynaformulariodesignerigualfase", 1))
            RespuestaElement.SetAttribute("dynadestino", Sel.CampoSiExiste("dynadestino", String.Empty).ToString())
            RespuestaElement.SetAttribute("confirmaravancefase", Sel.CampoNumSiExiste("confirmaravancefase", 0))
            RespuestaElement.SetAttribute("Msjconfirm", Sel.CampoSiExiste("msjconfirm", String.Empty).ToString())
            RespuestaElement.SetAttribute("sqlvisible", SustituirPorIncludes(Sel, "sqlvisible"))
            RespuestaElement.SetAttribute("validador", SustituirPorIncludes(Sel, "validador"))
            RespuestaElement.SetAttribute("salirenavancefase", Sel.CampoNumSiExiste("salirenavancefase", 0))
            RespuestaElement.SetAttribute("msjayuda", Sel.CampoSiExiste("msjayuda", String.Empty).ToString())
            RespuestaElement.SetAttribute("msjok", Sel.CampoSiExiste("msjok", String.Empty).ToString())
            RespuestaElement.SetAttribute("modoavance", Sel.CampoNumSiExiste("modoavance", 0))
            RespuestaElement.SetAttribute("sqlavance", SustituirPorIncludes(Sel, "sqlavance"))
            RespuestaElement.SetAttribute("omitirvalidacion", Sel.CampoNumSiExiste("omitirvalidacion", 0))

            ' A duplicate respuesta id keeps the first element, as with fases.
            If Not pRespuestas.Contains(IdRespuesta) Then
                pRespuestas.Add(RespuestaElement, IdRespuesta)
            End If
            Return True
        Catch ex As Exception
            TrataError(ex, "LoadProcXRow. (Proceso:" & pId & ")")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Carga los roles a notificar de una respuesta en un array asociativo con clave el id de la respuesta
    ''' </summary>
    Public Function LoadRolNotificadoXFase(ByVal IdRespuesta As String, ByVal Rol As cDPLAN_AuxTipoRol) As Boolean


        Try
            ' An unknown respuesta id counts as success and nothing is added, unlike
            ' LoadRespuestaXRow, which reports a missing parent as False. Respuestas must
            ' therefore be loaded before their notified roles.
            If Not (pRespuestas.Contains(IdRespuesta)) Then Return True
            AniadirTipoRol(Rol, pRespuestas(IdRespuesta))
            Return True
        Catch ex As Exception
            TrataError(ex, "LoadRolNotificadoXFase. (IdRespuesta:" + IdRespuesta + ", IdRol:" + Rol.id + ")")
            Return False
        End Try

    End Function

    Public Sub LoadBotonXRow(ByRef Sel As cSelect_)
        Dim Id As String = String.Empty
        Dim IdProceso As String = String.Empty
        Dim IdFase As String = String.Empty
        Try
            Id = Sel.Campo("id").ToString()
            IdProceso = Sel.Campo("CatalogProceso").ToString()
            IdFase = Sel.Campo("CatalogFase").ToString()
            Dim BotonXML As XmlElement = pDoc.CreateElement("boton")
            ' Both sides of the Or require an empty fase, so the test reduces to IdFase being
            ' empty. CatalogProceso=P1 with CatalogFase empty, or both empty, puts the button on
            ' the root; any non-empty fase sends it to that fase.
            If (cUtilCadena.IsNull(IdProceso) And cUtilCadena.IsNull(IdFase)) Or (Not cUtilCadena.IsNull(IdProceso) And cUtilCadena.IsNull(IdFase)) Then
                pNodoProceso.AppendChild(BotonXML)
            Else
                ' When the fase id is not in pFases, the element is never attached, so the
                ' attributes below are set on a node that does not appear in Doc.
                If pFases.Contains(IdFase) Then CType(pFases(IdFase), XmlElement).AppendChild(BotonXML)
            End If
            BotonXML.SetAttribute("id", Id)
            BotonXML.SetAttribute("tipo", Sel.Campo("tipo").ToString())
            BotonXML.SetAttribute("catalogproceso", IdProceso)
            BotonXML.SetAttribute("catalogfase", IdFase)
            BotonXML.SetAttribute("sqltitulo", SustituirPorIncludes(Sel, "SQLTitulo"))
            BotonXML.SetAttribute("sqltooltip", SustituirPorIncludes(Sel, "SQLTooltip"))
            BotonXML.SetAttribute("grupo", Sel.Campo("Grupo").ToString())
            BotonXML.SetAttribute("orden", Sel.Campo("Orden").ToString())
            BotonXML.SetAttribute("sqlaccion", SustituirPorIncludes(Sel, "SQLAccion"))
            BotonXML.SetAttribute("sqlacceso", SustituirPorIncludes(Sel, "SQLAcceso"))
        Catch ex As Exception
            TrataError(ex, "LoadBotonXRow. (Proceso:" & pId & ", Id=" & Id & ")")
        End Try
    End Sub

    ''' <summary>
    ''' Reads an optional column as text, empty when absent, and passes it through
    ''' cCalculoScriptEvaluator.SustituirIncludes with this instance's MiCom. The SQL and script
    ''' attributes of fases, respuestas and botones are all produced here.
    ''' </summary>
    Protected Function SustituirPorIncludes(sel As cSelect_, campo As String) As String
        Dim txtSql As String = String.Empty
        txtSql = sel.CampoSiExiste(campo, String.Empty).ToString
        Return cCalculoScriptEvaluator.SustituirIncludes(txtSql, Nothing, MiCom)
    End Function

#Region "Clases Auxiliares al generar el documento"
    ''' <summary>
    ''' Holds one respuesta-to-role pairing read from a row; LoadXRow copies the two ids and always
    ''' returns True.
    ''' </summary>
    Public Class cDPLAN_AuxNotificadoXRespuesta
        Public IdRespuesta As String
        Public IdRol As String

        Public Function LoadXRow(ByRef Sel As cSelect_) As Boolean
            IdRespuesta = Sel.Campo("CATALOG_RESPUESTA").ToString
            IdRol = Sel.Campo("CATALOG_TIPOROL").ToString
            Return True
        End Function
    End Class

    Public Class cDPLAN_AuxTipoRol
        Public id As String
        Public descripcion As String
        Public tipo As eTipoRol
        Public id_tipo As String
        Public Param_Id As String = Nothing
        Public Param_TxtSQL As String = Nothing
        Public Param_CatalogProceso As String = Nothing
        Public Function LoadXRow(ByRef Sel As cSelect_, ByRef acom As cComunArea) As Boolean
            id = Sel.Campo("id").ToString
            descripcion = Sel.CampoSiExiste("Descripcion", String.Empty).ToString
            ' A row without a Tipo column is treated as dynamic, and a dynamic role uses its own
            ' id as id_tipo, ignoring any Id_Tipo column.
            tipo = Sel.CampoNumSiExiste("Tipo", eTipoRol.TIPO_ROL_DINAMICO)
            If tipo = eTipoRol.TIPO_ROL_DINAMICO Then
                id_tipo = id
            Else
                id_tipo = Sel.CampoSiExiste("Id_Tipo", String.Empty).ToString ' Se puede estar usando para almacenar el idespecífico
            End If

            Param_Id = Sel.CampoSiExiste("param_id", Nothing).ToString
            Param_TxtSQL = Sel.CampoSiExiste("param_TxtSql", Nothing).ToString
            ' The role's SQL is expanded here at load time, so AniadirTipoRol writes out the
            ' already processed text.
            Param_TxtSQL = cCalculoScriptEvaluator.SustituirIncludes(Param_TxtSQL, Nothing, acom)
            Param_CatalogProceso = Sel.CampoSiExiste("param_CatalogProceso", Nothing).ToString
            Return True
        End Function
    End Class
#End Region
End Class
