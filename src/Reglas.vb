' Builds an XML trace of how a rule version was evaluated, saves that trace as one row of the
' process history, and builds an edit form for a single rule condition. A group object owns one
' XmlDocument whose root element carries rule, version, process and user metadata. Each per-record
' execution created through the group appends its own element under that root, and condition
' elements nest beneath it along each condition's chain of previous conditions. Saving inserts the
' whole serialized document as the RESULTADO column. A collection object hands one history id to
' many groups before saving them, while the form class clones the rule's result, dictamen and
' operand fields into fixed column names.
Imports System.Xml
Imports _Comunes

''' <summary>
''' Element and attribute names for the evaluation XML, shared by the writers below and by anything
''' that reads the stored trace. Some writers use the literals "condicion", "id", "descripcion" and
''' "rres" directly, so changing a constant here alone does not rename those.
''' </summary>
Public Class cReglalt
    Public Const ltReglaEjecucion As String = "reglaejecucion"
    Public Const ltGrupoReglaEjecucion As String = "greglaejecucion"
    Public Const ltItem As String = "item"
    Public Const ltEjecMultiple As String = "ejecmultiple"


    Public Const ltIdRegla As String = "idregla"
    Public Const ltRegla As String = "regla"
    Public Const ltTipoRegla As String = "tregla"
    Public Const ltIdVersion As String = "idversion"
    Public Const ltVersion As String = "version"
    Public Const ltIdProceso As String = "idproceso"
    Public Const ltProceso As String = "proceso"
    Public Const ltIdRespuesta As String = "idrespuesta"
    Public Const ltRespuesta As String = "respuesta"
    Public Const ltContrato As String = "contrato"
    Public Const ltNombre As String = "nombre"
    Public Const ltFecha As String = "fecha"
    Public Const ltError As String = "error"
    Public Const ltErrorTexto As String = "texto"
    Public Const ltErrorMisc As String = "misc"

    Public Const ltCondicion As String = "condicion"
    Public Const ltCondicionId As String = "id"
    Public Const ltCondicionDescripcion As String = "descripcion"
    Public Const ltVariableResultado As String = "nres"
    Public Const ltVariableDictamen As String = "ndict"
    Public Const ltReglaResultado As String = "rres"

    Public Const ltMomento As String = "momento"


    Public Const ltCondicionTipoNB As String = "cond"
    Public Const ltCondicionTipoId As String = "condid"
    Public Const ltCondicionConEvaluacion As String = "eval"
    Public Const ltCondicionOperador1 As String = "op1"
    Public Const ltCondicionOperador2 As String = "op2"
    Public Const ltCondicionOperador3 As String = "op3"
    Public Const ltCondicionOperador1NB As String = "op1nb"
    Public Const ltCondicionOperador2NB As String = "op2nb"
    Public Const ltCondicionOperador3NB As String = "op3nb"
    Public Const ltCondicionTexto As String = "text"
    Public Const ltCondicionConAsignacion As String = "asig"
    Public Const ltCondicionResultado As String = "res"
    Public Const ltCondicionResultadoDictamen As String = "dict"

End Class


''' <summary>
''' One rule execution for one record: a reglaejecucion element inside the group's document, plus
''' nested condicion elements, a result attribute and error marks.
''' </summary>
<Serializable()> _
Public Class cReglaEjecucion
    Inherits cClaseBaseConCCom


    ''' <summary>
    ''' Owning group. Its XMLEvaluacion document creates every element this object writes, so it
    ''' must be set before any XML method runs; only the three-argument constructor sets it.
    ''' </summary>
    Public MiGrupoEjecucion As cGrupoReglaEjecucionBasica
    Public XMLRENode As XmlElement = Nothing
    Public IdRegistro As String = String.Empty
    ''' <summary>
    ''' Keyed by condition ID and read by AddReglaEjecucion to return an element already stored for
    ''' a condition.
    ''' </summary>
    Protected NodosXCondicion As New Collection
    Protected ConError As Boolean = False

    ''' <summary>
    ''' Leaves the group and XMLRENode as Nothing. AddResultado and XMLNodeX2Condicion then fail
    ''' with a null reference, while AddError swallows the failure.
    ''' </summary>
    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)

    End Sub

    ''' <summary>
    ''' The element is appended to the group root immediately, so executions appear in the XML in
    ''' creation order. The item attribute is written only for data origins of type
    ''' RegistroMultipleXPadreId, to tell apart several executions of one rule.
    ''' </summary>
    Public Sub New(ByRef aCom As cComunArea, ByRef aGrupoEjec As cGrupoReglaEjecucionBasica, ByVal aIdRegistro As String)
        MyBase.New(aCom)
        MiGrupoEjecucion = aGrupoEjec
        IdRegistro = aIdRegistro

        XMLRENode = CType(MiGrupoEjecucion.XMLGRENode.AppendChild(MiGrupoEjecucion.XMLEvaluacion.CreateElement(cReglalt.ltReglaEjecucion)), XmlElement)

        If MiGrupoEjecucion.MiReglaVersion.MiRegla.OrigenDeDatos.Tipo = cReglaOrigenDatos.eTipo.RegistroMultipleXPadreId Then
            XMLRENode.SetAttribute(cReglalt.ltItem, aIdRegistro)
        End If
    End Sub


    ''' <summary>
    ''' Pure lookup: it tries the condition's own ID first, then IDAnterior if that is not null. It
    ''' returns Nothing when neither key is stored and never creates an element.
    ''' </summary>
    Function AddReglaEjecucion(ByVal aCondicion As cReglaCondicion) As XmlElement

        Dim node As XmlElement = Nothing
        If Me.NodosXCondicion.Contains(aCondicion.ID) Then
            node = CType(Me.NodosXCondicion.Item(aCondicion.ID), XmlElement)
        ElseIf Not cUtilCadena.IsNull(aCondicion.IDAnterior) AndAlso NodosXCondicion.Contains(aCondicion.IDAnterior) Then
            node = CType(Me.NodosXCondicion.Item(aCondicion.IDAnterior), XmlElement)
        End If

        Return node

    End Function

    ''' <summary>
    ''' Returns the condicion element for aCondicion, creating any missing ancestors first. Example:
    ''' C has anterior B, and B has anterior A, with none present. Recursion reaches A, which is
    ''' appended under XMLRENode. B is then appended under A, and C under B, giving XMLRENode/A/B/C.
    ''' A second call for C finds it by search and adds nothing.
    ''' </summary>
    Function XMLNodeX2Condicion(ByVal aCondicion As cReglaCondicion) As XmlElement

        Dim node As XmlElement = pRecXMLNodeXCondicion(aCondicion.ID, Me.XMLRENode)


        If Not node Is Nothing Then
            Return node
        Else
            Dim parent As XmlElement = Nothing
            If Not aCondicion.CondicionAnterior Is Nothing Then
                parent = Me.XMLNodeX2Condicion(aCondicion.CondicionAnterior)
            End If

            ' A condition with no anterior, or whose anterior yielded no element, hangs directly
            ' under the execution element.
            If parent Is Nothing Then
                node = CType(Me.XMLRENode.AppendChild(Me.MiGrupoEjecucion.XMLEvaluacion.CreateElement("condicion")), XmlElement)
            Else
                node = CType(parent.AppendChild(Me.MiGrupoEjecucion.XMLEvaluacion.CreateElement("condicion")), XmlElement)
            End If

            node.SetAttribute("id", aCondicion.ID)
            node.SetAttribute("descripcion", aCondicion.Descripcion)
            Return node

        End If


    End Function

    ''' <summary>
    ''' Depth-first search through nested condicion elements for the first one whose id attribute
    ''' equals aIdCondicion. A Nothing start element means the search begins at this execution's
    ''' element.
    ''' </summary>
    Protected Function pRecXMLNodeXCondicion(ByVal aIdCondicion As String, ByVal aXMLElement As XmlElement) As XmlElement
        Dim Child As XmlNode

        If aXMLElement Is Nothing Then
            aXMLElement = Me.XMLRENode
        End If

        ' Only condicion children are examined or descended into; other children, such as error
        ' elements, are skipped. Matches are returned in document pre-order, so a parent wins over
        ' its descendants.
        For Each Child In aXMLElement.ChildNodes
            If Child.Name = "condicion" Then
                If cUtilXML.strAttribute(Child, "id", String.Empty) = aIdCondicion Then
                    Return CType(Child, XmlElement)
                ElseIf Child.ChildNodes.Count > 0 Then
                    Dim result As XmlElement = pRecXMLNodeXCondicion(aIdCondicion, CType(Child, XmlElement))
                    If Not result Is Nothing Then Return result
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Sets the rres attribute on the execution element; a later call overwrites the earlier value.
    ''' </summary>
    Sub AddResultado(ByVal Result As String)
        XMLRENode.SetAttribute("rres", Result)
    End Sub

    ''' <summary>
    ''' Appends an empty error element and writes the texto and misc attributes onto the execution
    ''' element itself. Repeated calls therefore add one error element each but keep only the last
    ''' message. Any exception is swallowed, so ConError is set only if the XML writes succeeded.
    ''' </summary>
    Public Sub AddError(ByVal aMensajeError As String, ByVal aDetalleError As String)
        Try
            Dim child As XmlElement = CType(XMLRENode.AppendChild(Me.MiGrupoEjecucion.XMLEvaluacion.CreateElement(cReglalt.ltError)), XmlElement)
            XMLRENode.SetAttribute(cReglalt.ltErrorTexto, aMensajeError)
            XMLRENode.SetAttribute(cReglalt.ltErrorMisc, aDetalleError)
            ConError = True

        Catch ex As Exception
        End Try
    End Sub

End Class

''' <summary>
''' Groups all executions of one rule version within one process run. It owns the evaluation
''' document and writes it to WF_HISTORIALPROCESO_REGLA.
''' </summary>
<Serializable()> _
Public Class cGrupoReglaEjecucionBasica
    Inherits cClaseBaseConCCom

    Protected pId As String = String.Empty

    Public MiReglaVersion As cReglaVersion = Nothing
    Public MiProceso As cProceso = Nothing
    Public IdHistorial As String = String.Empty
    Public IdReglaVersion As String = String.Empty

    ''' <summary>
    ''' Created empty per instance. The second constructor gives it its single root element;
    ''' LoadXRow in the subclass replaces its content.
    ''' </summary>
    Public XMLEvaluacion As New XmlDocument
    Public XMLGRENode As XmlElement = Nothing
    Public Fecha As Date
    Protected ConError As Boolean = False
    ''' <summary>
    ''' Written to the ORDEN column. The second constructor sets 99999999, and cGrupoReglaEjecucion
    ''' overwrites it with the caller's order.
    ''' </summary>
    Protected Orden As Integer = 0
    Public Ejecuciones As New List(Of cReglaEjecucion)


    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
    End Sub

    ''' <summary>
    ''' Root attributes are written here once, at creation. tregla and ejecmultiple store numeric
    ''' enum values, and nres or ndict appear only when the rule has the matching result or dictamen
    ''' object.
    ''' </summary>
    Public Sub New(ByVal aCom As cComunArea, ByRef aReglaVersion As cReglaVersion, _
                    ByRef aProceso As cProceso)
        MyBase.New(aCom)
        MiReglaVersion = aReglaVersion
        MiProceso = aProceso
        Fecha = DateTime.Now


        Orden = 99999999

        XMLGRENode = CType(XMLEvaluacion.AppendChild(XMLEvaluacion.CreateElement(cReglalt.ltGrupoReglaEjecucion)), XmlElement)

        XMLGRENode.SetAttribute(cReglalt.ltIdRegla, MiReglaVersion.MiRegla.ID)
        XMLGRENode.SetAttribute(cReglalt.ltRegla, MiReglaVersion.MiRegla.Nombre)
        XMLGRENode.SetAttribute(cReglalt.ltTipoRegla, CInt(MiReglaVersion.MiRegla.TipoRegla).ToString)
        XMLGRENode.SetAttribute(cReglalt.ltMomento, CStr(MiReglaVersion.MiRegla.MomentoEjecucion))


        XMLGRENode.SetAttribute(cReglalt.ltIdVersion, MiReglaVersion.Id)
        XMLGRENode.SetAttribute(cReglalt.ltVersion, MiReglaVersion.NombreVersion)

        If Not MiReglaVersion.MiRegla.ObjetoDictamen Is Nothing Then
            XMLGRENode.SetAttribute(cReglalt.ltVariableDictamen, MiReglaVersion.MiRegla.ObjetoDictamenNB)
        End If


        If Not MiReglaVersion.MiRegla.ObjetoResultado Is Nothing Then
            XMLGRENode.SetAttribute(cReglalt.ltVariableResultado, MiReglaVersion.MiRegla.ObjetoResultadoNB)
        End If

        XMLGRENode.SetAttribute(cReglalt.ltIdProceso, MiProceso.AgendaId)
        XMLGRENode.SetAttribute(cReglalt.ltProceso, MiProceso.CatalogProceso.Nombre)
        XMLGRENode.SetAttribute(cReglalt.ltContrato, MiCom.MiContratoId.ToString)
        XMLGRENode.SetAttribute(cReglalt.ltNombre, MiCom.MiEmpleadoObject.NombreCompleto)
        ' Minute precision with a fixed-width, year-first layout, so the stored strings sort
        ' chronologically as text.
        XMLGRENode.SetAttribute(cReglalt.ltFecha, Fecha.ToString("yyyyMMddHHmm"))
        XMLGRENode.SetAttribute(cReglalt.ltEjecMultiple, CInt(MiReglaVersion.MiRegla.OrigenDeDatos.Tipo).ToString)


    End Sub

    ''' <summary>
    ''' The new execution's constructor appends its XML element to this group; the list keeps the
    ''' same objects in the same order.
    ''' </summary>
    Public Function CrearReglaDeEjecucion(ByVal aId As String) As cReglaEjecucion

        CrearReglaDeEjecucion = New cReglaEjecucion(Me.MiCom, Me, aId)
        Me.Ejecuciones.Add(CrearReglaDeEjecucion)

    End Function

    Public Overridable Sub AddError(ByVal aMensajeError As String, ByVal aDetalleError As String)
        Try
            Dim child As XmlElement = CType(XMLGRENode.AppendChild(XMLEvaluacion.CreateElement(cReglalt.ltError)), XmlElement)
            XMLGRENode.SetAttribute(cReglalt.ltErrorTexto, aMensajeError)
            XMLGRENode.SetAttribute(cReglalt.ltErrorMisc, aDetalleError)
            ConError = True

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Needs a process. If no history id was assigned, it asks the process for the id used by
    ''' free-run rules. It returns False, without inserting, when no id can be obtained.
    ''' </summary>
    Public Overridable Function GuardarLogDeEjecucion() As Boolean
        Try
            If MiProceso Is Nothing Then
                Return False
            ElseIf cUtilCadena.IsNull(Me.IdHistorial) Then
                Me.IdHistorial = MiProceso.IdHistorialParaReglasDeLibreEjecucion()
            End If

            If cUtilCadena.IsNull(Me.IdHistorial) Then
                Return False
            Else
                Return pGuardarLogDeEjecucion(IdHistorial)
            End If

        Catch ex As Exception
            TrataError(ex, "GuardarLogDeEjecucion", "", False)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Inserts one history row and keeps the generated ID in pId, which the subclass exposes as Id.
    ''' Any failure, including a non-numeric MiReglaVersion.Id in CInt, is passed to TrataError and
    ''' returns False.
    ''' </summary>
    Protected Overridable Function pGuardarLogDeEjecucion(ByVal IdHistorial As String) As Boolean
        Try
            Dim sql As cQueryGen = NewQueryGen()



            sql.TipoOperacion = cQueryGen.eTipoOperacion.Insert
            sql.Table = Me.MiCom.DataModel.WF_HISTORIALPROCESO_REGLA

            ' A non-numeric history id is not converted; the IDHISTORIAL column is simply left out
            ' of the insert.
            If IsNumeric(IdHistorial) Then
                sql.Values.Add(New cQueryGen.cParam2Insert("PIDH", CInt(IdHistorial), _
                                                           cQueryGen.eTipoDato.EntreroLargo, "IDHISTORIAL"))
            End If


            sql.Values.Add(New cQueryGen.cParam2Insert("PIDRV", CInt(Me.MiReglaVersion.Id), _
                                                       cQueryGen.eTipoDato.EntreroLargo, "IDREGLAVERSION"))

            sql.Values.Add(New cQueryGen.cParam2Insert("PORDEN", Orden, _
                                                  cQueryGen.eTipoDato.EntreroLargo, "ORDEN"))

            ' ConError reflects only errors added to the group itself. Errors on individual
            ' executions set their own flag, not this one.
            sql.Values.Add(New cQueryGen.cParam2Insert("PERROR", IIf(Me.ConError, 1, 0), _
                                                  cQueryGen.eTipoDato.EntreroLargo, "ERROR"))

            ' The entire document, root and all nested executions, is stored as one XML value.
            sql.Values.Add(New cQueryGen.cParam2Insert("PRESULTADO", XMLEvaluacion.InnerXml, _
                                          cQueryGen.eTipoDato.MemoXML, "RESULTADO"))

            sql.DbgTipo = CDebugItem.eTipoCodigo.QueryUpdate
            sql.DbgInfo = DbgInfo("GuardarLogDeEjecucion")
            pId = sql.Build_And_Execute_Insert_And_GetId("ID")

            Return True

        Catch ex As Exception
            TrataError(ex, "GuardarLogDeEjecucion", "", False)
            Return False

        End Try

    End Function

End Class


''' <summary>
''' Group tied to one process answer. It adds the answer's id and text to the root and takes its
''' order from the caller.
''' </summary>
<Serializable()> _
Public Class cGrupoReglaEjecucion
    Inherits cGrupoReglaEjecucionBasica

    Public MiRespuesta As cCatalogProcesoRespuesta = Nothing
    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)

    End Sub

    Public Sub New(ByRef aCom As cComunArea, _
                   ByRef aReglaVersion As cReglaVersion, _
                   ByRef aProceso As cProceso, _
                   ByVal aRespuesta As cCatalogProcesoRespuesta, ByVal aOrden As Integer)
        MyBase.New(aCom, aReglaVersion, aProceso)

        MiRespuesta = aRespuesta
        ' The base constructor has already created XMLGRENode, so the answer attributes can be
        ' added to the same root.
        Orden = aOrden
        XMLGRENode.SetAttribute(cReglalt.ltIdRespuesta, MiRespuesta.Id)
        XMLGRENode.SetAttribute(cReglalt.ltRespuesta, MiRespuesta.Texto)
    End Sub

    ''' <summary>
    ''' Empty until the row is inserted by pGuardarLogDeEjecucion or read by LoadXRow.
    ''' </summary>
    Public ReadOnly Property Id() As String
        Get
            Return Me.pId
        End Get
    End Property

    ''' <summary>
    ''' Fills the group from the current row of a select. It returns False at EOF. Orden defaults to
    ''' 0 and Error to False when missing. Fields are assigned before the XML is parsed, so a parse
    ''' failure returns False with those fields already changed.
    ''' </summary>
    Public Function LoadXRow(ByRef sel As cSelect_) As Boolean
        Try
            If sel.EOF Then
                Return False
            Else
                Me.pId = sel.Campo("id").ToString
                Me.IdHistorial = sel.Campo("idHistorial").ToString
                Me.IdReglaVersion = sel.Campo("idReglaversion").ToString
                Me.Orden = CInt(sel.CampoNum("Orden", 0))
                ConError = CBool(sel.CampoBoolSiExiste("Error", False, False))
                Dim lsres As String = sel.Campo("Resultado").ToString

                ' LoadXml replaces the whole document, and the first child node becomes the root
                ' used by later attribute writes.
                XMLEvaluacion.LoadXml(lsres)
                If XMLEvaluacion.ChildNodes.Count > 0 Then
                    XMLGRENode = CType(XMLEvaluacion.ChildNodes(0), XmlElement)
                End If
            End If

            Return True

        Catch ex As Exception
            TrataError(ex, "LoadXRow", "", False)
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Unlike the base version, it never asks the process for a history id. IdHistorial must
    ''' already be set, for example by cEjecucionesDeReDeglas.
    ''' </summary>
    Public Overrides Function GuardarLogDeEjecucion() As Boolean
        Try
            If cUtilCadena.IsNull(Me.IdHistorial) Then
                Return False
            Else
                Return pGuardarLogDeEjecucion(IdHistorial)
            End If

        Catch ex As Exception
            TrataError(ex, "GuardarLogDeEjecucion", "", False)
            Return False

        End Try

    End Function

End Class

''' <summary>
''' Collects the groups run for one process answer so they can be saved under one history id.
''' </summary>
Public Class cEjecucionesDeReDeglas
    Inherits cClaseBaseConCCom

    Public MiProceso As cProceso
    Public ReglasEjecutadas As New ArrayList
    Public Respuesta As cCatalogProcesoRespuesta
    Public IdHistorial As String

    Public Sub New(ByVal aProceso As cProceso, ByVal aRespuesta As cCatalogProcesoRespuesta)
        MyBase.New(aProceso.MiCom)
        MiProceso = aProceso
        Respuesta = aRespuesta
    End Sub

    Public Sub Add(ByVal aRGEjecucion As cGrupoReglaEjecucion)
        ReglasEjecutadas.Add(aRGEjecucion)
    End Sub

    ''' <summary>
    ''' Does nothing while IdHistorial is empty. Otherwise it copies the id into every group before
    ''' saving, and the per-group return values are ignored.
    ''' </summary>
    Sub GuardarLogDeEjecucion()
        If Not cUtilCadena.IsNull(Me.IdHistorial) Then
            For Each RGEjecucion As cGrupoReglaEjecucion In Me.ReglasEjecutadas
                RGEjecucion.IdHistorial = Me.IdHistorial
                RGEjecucion.GuardarLogDeEjecucion()
            Next
        End If

    End Sub

End Class


''' <summary>
''' Form over the Regla_Condicion table for editing one condition. It exposes cloned fields named
''' resultado, dictamen, operador2 and operador3, built from the rule's result and dictamen objects
''' and from operand 1's field.
''' </summary>
<Serializable()> _
Public Class cReglaFormularioParaCampo
    Inherits cCatalogFormulario
    Public MiCondicion As cReglaCondicion
    ''' <summary>
    ''' Field type that last produced the operand columns; starts as SinAsingnar so the first
    ''' AddCampo always builds them.
    ''' </summary>
    Protected pTipoDatosDeReferencia As eTipoCampoformulario = eTipoCampoformulario.SinAsingnar

    Sub New(ByVal aCom As cComunArea, ByVal aCondicion As cReglaCondicion)
        MyBase.New(aCom)
        MiCondicion = aCondicion
        ' The name, data table and record id all derive from the condition ID, so each condition
        ' gets its own form bound to its own row.
        Nombre = "Regla_Condicion_" & Me.MiCondicion.ID
        Me.pCamposFormulario = New Collection
        Me.pDatosFormulario = New Collection
        Me.pTabs = New Collection
        pTablaDatos = "Regla_Condicion"
        pNbTablaOriginal = "Regla_Condicion"

        IdRegistroDatos = Me.MiCondicion.ID
        NbCampoID = "Id"

        Dim Tab0 As New cCatalogFormularioTab(MiCom)
        Tab0.setID = "0"
        Me.Tabs.Add(Tab0, Tab0.Id)
        Dim lR As cReglaDato

        ' The rule's result field is cloned, not shared, so renaming its column and attaching it
        ' to this form leaves the rule's own field untouched. Its value starts as the condition's
        ' Resultado.
        lR = MiCondicion.MiReglaVersion.MiRegla.ObjetoResultado
        If Not lR Is Nothing Then
            Dim lCampo As cCatalogProcesoCampo
            Dim lDato As cDatoProceso

            lCampo = lR.MiCampo.clonar(True)
            lDato = lR.MiDato.Clonar

            lDato.fColumnName = "resultado"
            lCampo.ColumnName = "resultado"
            lCampo.MiDatoProceso = lDato
            lDato.AddFormulario(Me, False)
            lCampo.PropagarMiFormulario(Me)
            lCampo.SetObligatorio_ = False
            lCampo.Sololectura_ = False

            ' Fields and data are keyed by Nombre in these collections, and Collection.Add throws
            ' on a duplicate key.
            Me.pCamposFormulario.Add(lCampo, lCampo.Nombre)
            Me.pDatosFormulario.Add(lDato, lDato.Nombre)
            lDato.ObjValor = Me.MiCondicion.Resultado
            Tab0.Campos.Add(lCampo, lCampo.Nombre)
        End If

        Dim lR2 As cReglaDato = MiCondicion.MiReglaVersion.MiRegla.ObjetoDictamen
        If Not lR2 Is Nothing Then
            Dim lCampo As cCatalogProcesoCampo
            Dim lDato As cDatoProceso

            lCampo = lR2.MiCampo.clonar(True)
            lDato = lR2.MiDato.Clonar

            lDato.fColumnName = "dictamen"
            lCampo.ColumnName = "dictamen"
            lCampo.MiDatoProceso = lDato
            lDato.AddFormulario(Me, False)
            lCampo.PropagarMiFormulario(Me)
            lCampo.SetObligatorio_ = False
            lCampo.Sololectura_ = False

            Me.pCamposFormulario.Add(lCampo, lCampo.Nombre)
            Me.pDatosFormulario.Add(lDato, lDato.Nombre)
            lDato.ObjValor = Me.MiCondicion.Dictamen
            Tab0.Campos.Add(lCampo, lCampo.Nombre)

        End If


        ' The operand columns take their type from operand 1's field, so a value typed into
        ' operador2 or operador3 matches what it is compared against.
        If aCondicion.DatoOperador1 IsNot Nothing AndAlso aCondicion.DatoOperador1.MiCampo IsNot Nothing Then
            AddCampo(aCondicion.DatoOperador1.MiCampo)
        End If

        ' Marks loading as being in the data phase.
        Me.EstadoDecarga = eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos

    End Sub

    ''' <summary>
    ''' Rebuilds the operador2 and operador3 columns only when the field's type differs from the
    ''' last one used. A second call with a field of the same type changes nothing, while a
    ''' different type replaces both columns.
    ''' </summary>
    Sub AddCampo(ByVal aCampo As cCatalogProcesoCampo)
        If pTipoDatosDeReferencia <> aCampo.Tipo(False).TipoCampo Then

            pTipoDatosDeReferencia = aCampo.Tipo(False).TipoCampo

            Dim lCampo As cCatalogProcesoCampo
            Dim lDato As cDatoProceso

            lCampo = aCampo.clonar(True)
            lDato = aCampo.MiDatoProceso.Clonar

            lDato.fColumnName = "operador2"
            lCampo.ColumnName = "operador2"
            lCampo.MiDatoProceso = lDato
            lDato.AddFormulario(Me, False)
            lCampo.PropagarMiFormulario(Me)
            lCampo.SetObligatorio_ = True
            lCampo.Sololectura_ = False

            If pCamposFormulario.Contains(lCampo.Nombre) Then
                pCamposFormulario.Remove(lCampo.Nombre)
            End If

            If Me.pDatosFormulario.Contains(lDato.Nombre) Then Me.pDatosFormulario.Remove(lDato.Nombre)

            Me.pCamposFormulario.Add(lCampo, lCampo.Nombre)
            Me.pDatosFormulario.Add(lDato, lDato.Nombre)
            ' Prefilled only when the operand is a literal value. Other operand kinds leave the
            ' cloned data's own value.
            If Me.MiCondicion.TipoOperador2 = cReglaCondicion.eTipoOperador.Valor Then lDato.ObjValor = Me.MiCondicion.NombreOperador2


            Dim lCampo2 As cCatalogProcesoCampo
            Dim lDato2 As cDatoProceso

            lCampo2 = aCampo.clonar(True)
            lDato2 = aCampo.MiDatoProceso.Clonar

            lDato2.fColumnName = "operador3"
            lCampo2.ColumnName = "operador3"
            lCampo2.MiDatoProceso = lDato2
            lDato2.AddFormulario(Me, False)
            lCampo2.PropagarMiFormulario(Me)
            lCampo2.SetObligatorio_ = True
            lCampo2.Sololectura_ = False

            If pCamposFormulario.Contains(lCampo2.Nombre) Then
                pCamposFormulario.Remove(lCampo2.Nombre)
            End If

            If Me.pDatosFormulario.Contains(lDato2.Nombre) Then Me.pDatosFormulario.Remove(lDato2.Nombre)

            Me.pCamposFormulario.Add(lCampo2, lCampo2.Nombre)
            Me.pDatosFormulario.Add(lDato2, lDato2.Nombre)
            If Me.MiCondicion.TipoOperador3 = cReglaCondicion.eTipoOperador.Valor Then lDato2.ObjValor = Me.MiCondicion.NombreOperador3

            Dim Tab0 As cCatalogFormularioTab
            ' Uses the first tab (Collection is 1-based) or creates tab "0" if none exists.
            ' Entries with the same names are removed before re-adding, so a rebuild replaces
            ' fields instead of hitting duplicate keys.
            If Me.Tabs.Count = 0 Then
                Tab0 = New cCatalogFormularioTab(MiCom)
                Tab0.setID = "0"
                Me.Tabs.Add(Tab0, Tab0.Id)
            Else
                Tab0 = CType(Me.Tabs.Item(1), cCatalogFormularioTab)
            End If


            If Tab0.Campos.Contains(lCampo.Nombre) Then Tab0.Campos.Remove(lCampo.Nombre)
            If Tab0.Campos.Contains(lCampo2.Nombre) Then Tab0.Campos.Remove(lCampo2.Nombre)

            Tab0.Campos.Add(lCampo, lCampo.Nombre)
            Tab0.Campos.Add(lCampo2, lCampo2.Nombre)

        End If

    End Sub

    ''' <summary>
    ''' A new empty collection on every call: this form has no embedded subforms, and the
    ''' design-elements property below likewise returns none.
    ''' </summary>
    Public Overrides ReadOnly Property SubFormulariosIncrustados() As Microsoft.VisualBasic.Collection
        Get
            Return New Collection
        End Get
    End Property

    Public Overrides ReadOnly Property ElementosDiseno() As Microsoft.VisualBasic.Collection
        Get
            Return New Collection
        End Get
    End Property
    ''' <summary>
    ''' Report success without work, since no hidden fields are calculated for this form.
    ''' </summary>
    Public Overrides Function CargarCamposOcultosXCalculos_() As Boolean
        Return True
    End Function
    Public Overrides Function CargarCamposOcultosXCalculos_DPLANV2() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Clears any conditional form and reports success, without using the argument.
    ''' </summary>
    Public Overrides Function ActualizarFormularioCondicional(ByVal Actualizar_FormularioCondicionado As Boolean) As Boolean
        FormularioCondicional = Nothing
        Return True
    End Function

End Class
