' Saves a form's values to its data table and serialises the loaded form back to XML. The save
' method works on the per-column data in pDatosFormulario. It either builds one generated insert
' or update per target table or runs configured replacement SQL. It then saves editable child
' forms and embedded subforms, validates, runs the post-save calculations, audits and resets
' change marks, all under one transaction if one is opened. The XML methods rewrite the stored
' form definition with the current record ids and each field's node.
Imports _Comunes.cTabla
Imports _Comunes.cWeb.cHTMLCtl
Imports _Comunes
Imports System.Xml
Imports _Comunes.cUtilCadena
Imports _Comunes.cWeb

Partial Public Class cCatalogFormulario
    Inherits cCatalogComponentePlan


    ''' <summary>
    ''' Returns True only when every step completes. Validation, missing ids, replacement SQL
    ''' reporting False, a failed embedded subform while a transaction is open, and exceptions all
    ''' end in False.
    ''' </summary>
    Public Overridable Function GuardarValoresDelFormulario_Querygen_(Optional ByVal aIdRegistro As String = "", Optional ByRef Mensaje As String = "", Optional ByVal SeValidaFormularioAntesDeGuardar As Boolean = True, Optional ByVal SeValidaFormularioDespuesDeGuardar As Boolean = True, Optional ByVal GuardarCamposSoloLectura As Boolean = False, Optional GrabarSiempre As Boolean = False, Optional InsertarNuevoRegistro As Boolean = False, Optional PadreIdNbColumn As String = "", Optional PadreIdValue As String = "", Optional ByVal ActualizarFormularioCondicionalDespuesDeGuardar As Boolean = True, Optional ByVal FormaParteDeUnaTransaccion As Boolean = False, Optional DesMarcarCampos_HACambiado As Boolean = True) As Boolean
        Dim checkTransaccion As Boolean = False
        Dim insertNeedsId As Boolean = True
        Dim IdNewRegistro As String = String.Empty
        Dim camposIdentidades As New Collection
        Try
            ' Validating before saving turns off the validation after saving, so the form is
            ' checked only once.
            If SeValidaFormularioAntesDeGuardar Then SeValidaFormularioDespuesDeGuardar = False
            ' An empty argument falls back to the id already loaded. If both are empty, the record
            ' stays empty and the method takes the insert path.
            aIdRegistro = IIf(cUtilCadena.IsNull(aIdRegistro), IdRegistroDatos, aIdRegistro)
            ' With no id, the method can only create a new record, and only when the caller asks
            ' for an insert.
            If cUtilCadena.IsNull(aIdRegistro) And Not InsertarNuevoRegistro Then Return False
            If OmitirCargaDeDatos Then Return True
            IdRegistroDatos = aIdRegistro

            ' A conditional form owns the real data, so the whole save is delegated to it and this
            ' form writes nothing. Its own parent column name overrides the caller's, unless it
            ' opts out of the parent id entirely.
            If Not FormularioCondicional Is Nothing Then
                Dim PadreIdNbColumn_ As String = PadreIdNbColumn
                Dim PadreIdValue_ As String = PadreIdValue
                If FormularioCondicional.OmitirPadreId Then
                    PadreIdNbColumn_ = String.Empty
                    PadreIdValue_ = String.Empty
                Else
                    If Not cUtilCadena.IsNull(FormularioCondicional.NombreColumnaPadreId) Then PadreIdNbColumn_ = FormularioCondicional.NombreColumnaPadreId
                End If
                Return FormularioCondicional.GuardarValoresDelFormulario_(aIdRegistro, Mensaje, SeValidaFormularioAntesDeGuardar, SeValidaFormularioDespuesDeGuardar, GuardarCamposSoloLectura, GrabarSiempre, InsertarNuevoRegistro, PadreIdNbColumn_, PadreIdValue_, True, FormaParteDeUnaTransaccion, DesMarcarCampos_HACambiado)
            End If

            Dim LoHaValidado As Object
            LoHaValidado = False
            If SeValidaFormularioAntesDeGuardar Then
                If Not ValidarFormulario_(Mensaje, GrabarSiempre, InsertarNuevoRegistro, True) Then
                    If Not GrabarSiempre Then
                        Return False
                    End If
                End If
                LoHaValidado = True
            End If

            ' Captured before the insert assigns an id, so the post-insert calculation at the end
            ' still knows the record was new.
            Dim eraInsert As Boolean = cUtilCadena.IsNull(IdRegistroDatos)


            ' The generated SQL is used unless replacement SQL exists for the current operation.
            ' For example, id "15" with no replace-update SQL gives a generated UPDATE. An empty
            ' id with replace-insert SQL set goes to the Else branch instead.
            If (cUtilCadena.IsNull(_SQLCalculoEnVezDeInsertar) And cUtilCadena.IsNull(IdRegistroDatos)) Or (cUtilCadena.IsNull(_SQLCalculoEnVezDeGuardar) And Not cUtilCadena.IsNull(IdRegistroDatos)) Then

                Dim Querys As New Collection
                Dim Query As _Comunes.cQueryGen = Me.NewQueryGen
                ' The main table's query is keyed by the empty string, and columns that are not
                ' from a union resolve to it.
                Querys.Add(Query, String.Empty)

                Dim ColCamposUpload As Collection = New Collection
                Dim ColHijos As Collection = New Collection
                Dim dat As cDatoProceso


                For Each dat In pDatosFormulario

                    ' Data for which the default member returns True when called with the
                    ' read-only flag is left out of the statement entirely.
                    If Not dat(GuardarCamposSoloLectura) Then
                        ' Gives each data item the record id so it can act on the row being saved.
                        If cUtilCadena.IsNotNull(IdRegistroDatos) And cUtilCadena.IsNull(dat.IdRegistroDatos) Then
                            dat.IdRegistroDatos = IdRegistroDatos
                        End If

                        ' When the form itself carries the id column, its value becomes the new
                        ' record id and the database is not asked to generate one.
                        If dat.fColumnName.ToLower.Trim = NbCampoID.ToLower.Trim Then
                            insertNeedsId = False
                            IdNewRegistro = dat.ObjValor
                        End If

                        If Not dat.ExcluidoDelFormulario(Nombre) Then

                            Dim tmpQueryID As String = String.Empty

                            ' An empty column name makes Substring throw here, which the outer
                            ' Catch turns into False.
                            If dat.fColumnName.Trim.Substring(0, 1) = "_" Then
                                Dim SQLTable As String = String.Empty
                                If dat.ProcedeDeUnion Then
                                    ' Union columns are named "_TABLE__column". For example,
                                    ' "_CLIENTES__NOMBRE" yields the key "_CLIENTES" and gets its
                                    ' own query. A name without "__" makes Substring throw.
                                    SQLTable = dat.fColumnName.Trim.Substring(0, dat.fColumnName.Trim.IndexOf("__"))
                                    If Not Querys.Contains(SQLTable) Then
                                        Dim Query2 As _Comunes.cQueryGen = Me.NewQueryGen
                                        Querys.Add(Query2, SQLTable)
                                    End If
                                End If
                                ' A "_" column that is not from a union keeps an empty key and so
                                ' goes into the main query.
                                tmpQueryID = SQLTable
                            Else
                                tmpQueryID = String.Empty
                            End If

                            ' Valores especiales que habrá que actualizar despues de insertar
                            If TypeOf dat Is cDatoProcesoArchivo Then
                                ' File fields are collected so the upload or delete runs only
                                ' after the row has been written.
                                ColCamposUpload.Add(dat)
                            End If
                            If TypeOf dat Is cDatoProcesoFormulario Then
                                ColHijos.Add(dat)
                            End If

                            ' Insert and update add the same value parameter. On insert, a column
                            ' the form supplies that matches the parent id column clears the
                            ' parent id, so it is not added a second time when the statement is
                            ' built.
                            If cUtilCadena.IsNull(IdRegistroDatos) Then

                                Dim miQuery = CType(Querys.Item(tmpQueryID), cQueryGen)
                                Dim PInsert As cQueryGen.cParam2Insert = dat.SQlQueryParam2Insert(dat.fColumnName.ToUpper)
                                If Not PInsert Is Nothing Then
                                    miQuery.Values.Add(PInsert)
                                End If
                                If miQuery.Values.Count > 0 And cUtilCadena.IsNotNull(PadreIdNbColumn) And dat.fColumnName.ToUpper.Trim = PadreIdNbColumn.ToUpper.Trim Then
                                    PadreIdNbColumn = String.Empty : PadreIdValue = String.Empty
                                End If
                            Else
                                Dim miQuery = CType(Querys.Item(tmpQueryID), cQueryGen)
                                Dim PInsert As cQueryGen.cParam2Insert = dat.SQlQueryParam2Insert(dat.fColumnName.ToUpper)
                                If Not PInsert Is Nothing Then
                                    miQuery.Values.Add(PInsert)
                                End If
                            End If

                        End If
                    End If
                Next

                ' Only the outermost call opens a transaction; nested saves receive
                ' FormaParteDeUnaTransaccion and reuse the caller's.
                If Not FormaParteDeUnaTransaccion Then
                    checkTransaccion = ComprobarSiHayQueUsarTransaccion()
                    If checkTransaccion Then
                        BaseDatos.BeginTransaction()
                    End If
                End If

                ' With no data items nothing is executed. The file loop below then has nothing to
                ' process.
                If pDatosFormulario.Count > 0 Then

                    If cUtilCadena.IsNull(IdRegistroDatos) Then


                        ' The pre-insert calculation's result is not checked; the insert proceeds
                        ' regardless.
                        cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(Me.MiCom, Me, _SQLCalculoAntesDeInsertar, Mensaje, CDebugItem.eTipoCodigo.Formulario, TrazaParaDebug & "[ pre insert ]")

                        For Each Query In Querys

                            Query.TipoOperacion = cQueryGen.eTipoOperacion.Insert
                            ' Every query, including the per-prefix ones for unions, is pointed at
                            ' TablaDatos.
                            Query.Table = TablaDatos
                            If cUtilCadena.IsNotNull(PadreIdNbColumn) Then
                                If cUtilCadena.IsNull(PadreIdValue) Then
                                    Query.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, PadreIdNbColumn.ToUpper.Trim))
                                Else
                                    ' A numeric parent id such as "42" is sent as the long integer
                                    ' 42. A value such as "A7" is sent as text. A numeric string
                                    ' too large for Integer makes CInt throw.
                                    If IsNumeric(PadreIdValue) Then
                                        Query.Values.Add(New cQueryGen.cParam2Insert(Nothing, CInt(PadreIdValue), cQueryGen.eTipoDato.Entero_largo, PadreIdNbColumn.ToUpper.Trim))
                                    Else
                                        Query.Values.Add(New cQueryGen.cParam2Insert(Nothing, PadreIdValue, cQueryGen.eTipoDato.text, PadreIdNbColumn.ToUpper.Trim))
                                    End If
                                End If
                            End If

                            Query.DbgTipo = CDebugItem.eTipoCodigo.Formulario
                            Query.DbgInfo = Me.DbgInfo("GuardarValoresDelFormulario_Querygen_", Nombre)

                            ' IdRegistroDatos is reassigned for each query, so with several
                            ' queries the id from the last one executed is kept.
                            If insertNeedsId Then
                                IdRegistroDatos = Query.Build_And_Execute_Insert_And_GetId(Me.NbCampoID)
                            Else
                                Query.Build_And_Execute_Insert()
                                IdRegistroDatos = IdNewRegistro
                            End If

                            ' If the insert produced no id, the id is read back from the form's
                            ' own id data, but only when that data is text or an integer.
                            If cUtilCadena.IsNull(IdRegistroDatos) AndAlso pDatosFormulario.Contains(Me.NbCampoID) Then
                                Dim pp As cDatoProceso = pDatosFormulario(Me.NbCampoID)
                                If TypeOf pp Is cDatoProcesoTexto Or TypeOf pp Is cDatoProcesoNumeroEntero Then _
                                    IdRegistroDatos = pp.ObjValor.ToString
                            End If

                        Next

                    Else

                        cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(Me.MiCom, Me, _SQLCalculoAntesDeGuardar, Mensaje, CDebugItem.eTipoCodigo.Formulario, TrazaParaDebug & "[ Pre Update ]")

                        For Each Query In Querys
                            ' Updates filter on NbCampoID equal to the id received, typed as a
                            ' long integer when numeric ("15" becomes 15) and as text otherwise.
                            Query.TipoOperacion = cQueryGen.eTipoOperacion.update
                            Query.Table = TablaDatos
                            Dim Pparam As cQueryGen.cParam
                            If IsNumeric(aIdRegistro) Then
                                Pparam = New cQueryGen.cParam(String.Empty, CInt(aIdRegistro), cQueryGen.eTipoDato.Entero_largo)
                            Else
                                Pparam = New cQueryGen.cParam(String.Empty, aIdRegistro, cQueryGen.eTipoDato.text)
                            End If
                            Query.WhereCondition.Condiciones.Add(New cQueryGen.cCond(NbCampoID, cQueryGen.eTipoCond.equal, Query.AddParam(Pparam)))

                            Query.DbgTipo = CDebugItem.eTipoCodigo.Formulario
                            Query.DbgInfo = Me.DbgInfo("GuardarValoresDelFormulario_Querygen_", Nombre)

                            ' A query that collected no values (every column skipped) is not
                            ' executed, which avoids an empty SET clause.
                            If Query.Values.Count > 0 Then
                                Query.Build_And_Execute_Update()
                            End If
                        Next
                    End If
                End If

No_Actualizamos_campos_normales:


                ' After writing the row, a file marked for deletion is removed, or a modified one
                ' is uploaded from its temporary path. Clearing the temporary data and both flags
                ' keeps a later save from repeating the action.
                For Each archivo As cDatoProcesoArchivo In ColCamposUpload

                    If archivo.Borrar Then
                        archivo.BorrarFichero()

                        archivo.RutaFicheroTemporal = String.Empty
                        archivo.NombreFicheroTemporal = String.Empty

                        archivo.Modificar = False
                        archivo.Borrar = False
                    ElseIf archivo.Modificar Then
                        archivo.SubirFichero(archivo.RutaFicheroTemporal)

                        archivo.RutaFicheroTemporal = String.Empty
                        archivo.NombreFicheroTemporal = String.Empty

                        archivo.Modificar = False
                        archivo.Borrar = False
                    End If

                Next
            Else

                ' The replacement path requires each calculation in the chain to report success.
                ' The replacement statement runs only if the pre-calculation returned True.
                Dim LoHanCalculado As Object
                LoHanCalculado = False


                If cUtilCadena.IsNull(IdRegistroDatos) Then

                    'no acutalizamos , hacemos un insert
                    LoHanCalculado = cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(Me.MiCom, Me, _SQLCalculoAntesDeInsertar, Mensaje, CDebugItem.eTipoCodigo.Formulario, TrazaParaDebug & "[ Pre Insert ]")

                    If CBool(LoHanCalculado) Then
                        If cCalculo.Ejecutar_Caculo_De_Insercion_Generico(Me.MiCom, Me, _SQLCalculoEnVezDeInsertar, Mensaje, CDebugItem.eTipoCodigo.Formulario, TrazaParaDebug & "[ Replace Insert ]") Then
                            LoHanCalculado = True
                            ' caculo reemplazando al insert
                            If cUtilCadena.IsNull(IdRegistroDatos) AndAlso pDatosFormulario.Contains(Me.NbCampoID) Then
                                Dim pp As cDatoProceso = pDatosFormulario(Me.NbCampoID)
                                If TypeOf pp Is cDatoProcesoTexto Or TypeOf pp Is cDatoProcesoNumeroEntero Then _
                                    IdRegistroDatos = pp.ObjValor.ToString
                            End If

                        Else
                            LoHanCalculado = False
                            'sehan a producido un error
                        End If
                    End If
                Else
                    'Actualizamos,  hacemos un update
                    LoHanCalculado = cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(Me.MiCom, Me, _SQLCalculoAntesDeGuardar, Mensaje, CDebugItem.eTipoCodigo.Formulario, TrazaParaDebug & "[ Pre Update ]")

                    If CBool(LoHanCalculado) Then
                        LoHanCalculado = cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(Me.MiCom, Me, _SQLCalculoEnVezDeGuardar, Mensaje, CDebugItem.eTipoCodigo.Formulario, TrazaParaDebug & " [ Replace Update ]")
                    End If
                End If

                ' When the replacement chain reports False, any open transaction is committed, not
                ' rolled back, before returning False.
                If Not LoHanCalculado Then
                    If checkTransaccion Then
                        checkTransaccion = False
                        Try
                            BaseDatos.CommitTransaction()
                        Catch ex As Exception
                            TrataError(ex, "GuardarValoresDelFormulario_")
                        End Try
                    End If
                    Return False
                End If
            End If


            ' Once the main record exists, child form fields are saved. A field is skipped when it
            ' is hidden, or when it is read-only and has no calculation. Accordion fields also
            ' save their expanded forms.
            For Each cmp As cCatalogProcesoCampo In CamposFormulario
                If Not cmp.MiDatoProceso Is Nothing Then
                    If TypeOf cmp Is cCatalogProcesoCampo_Formulario Then
                        With CType(cmp, cCatalogProcesoCampo_Formulario)
                            If (Not .Visible_) Or (.Sololectura_ And .Calculo Is Nothing) Then
                            Else

                                .GuardarDatosDeFormulariosEditables_(Mensaje, False, False)
                                If .ModoVisualizarFormularioEmergente = eCampoFormularioModoFormularioemergente.Acordeon Then
                                    .GuardarDatosDeFormulariosAcordeonDesplegados_(Mensaje, False, False)
                                End If
                            End If
                        End With
                    End If
                End If
            Next

            ' Only embedded subforms that have reached the data-loading phase and whose SLValue is
            ' False are saved. They skip validation if this form already validated, receive the
            ' transaction flag so they do not open their own, and take their own parent id value.
            For Each Form As cCatalogFormularioElementoDiseno_SubFormulario In Me.SubFormulariosIncrustados
                Dim FormInc As cCatalogFormulario = Form.FormularioIncrustado
                ' Because the result is And-ed with checkTransaccion, a failing subform aborts the
                ' save and rolls back only while this call holds an open transaction; otherwise
                ' the loop continues.
                If Not FormInc Is Nothing AndAlso FormInc.EstadoDecarga >= eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos AndAlso Not Form.SLValue _
                    AndAlso (Not FormInc.GuardarValoresDelFormulario_(FormInc.IdRegistroDatos, Mensaje, CBool(IIf(CBool(LoHaValidado), False, SeValidaFormularioAntesDeGuardar)), CBool(IIf(CBool(LoHaValidado), False, SeValidaFormularioDespuesDeGuardar)), GuardarCamposSoloLectura, GrabarSiempre, InsertarNuevoRegistro, String.Empty, FormInc.IdRegistroDatosPadre, ActualizarFormularioCondicionalDespuesDeGuardar, checkTransaccion Or FormaParteDeUnaTransaccion, DesMarcarCampos_HACambiado) And checkTransaccion) Then
                    Try : BaseDatos.rollbacktransaction() : Catch ex As Exception : TrataError(ex, "GuardarValoresDelFormulario_") : End Try
                    Return False
                End If
            Next

            ' Failure after saving rolls back an open transaction, unless GrabarSiempre asks to
            ' keep the data, in which case it is committed.
            If SeValidaFormularioDespuesDeGuardar Then
                If Not ValidarFormulario_(Mensaje, GrabarSiempre, InsertarNuevoRegistro, True) Then
                    If checkTransaccion Then
                        Try
                            If GrabarSiempre Then BaseDatos.CommitTransaction() Else BaseDatos.rollbacktransaction()
                        Catch ex As Exception
                            TrataError(ex, "GuardarValoresDelFormulario_")
                        End Try
                    End If
                    Return False
                End If
            End If

            ' The post-insert calculation runs only for new records, while the post-save
            ' calculation runs for both inserts and updates.
            If eraInsert Then cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(Me.MiCom, Me, _SQLCalculoDespuesDeInsertar, Mensaje, CDebugItem.eTipoCodigo.Formulario, TrazaParaDebug & "[ Post Insert ]")
            cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(Me.MiCom, Me, _SQLCalculoDespuesDeGuardar, Mensaje, CDebugItem.eTipoCodigo.Formulario, TrazaParaDebug & "[ Post Update ]")

            ' Committing after the post-save calculations makes their changes part of the same
            ' transaction.
            If checkTransaccion Then
                checkTransaccion = False
                Try : BaseDatos.CommitTransaction() : Catch ex As Exception : TrataError(ex, "GuardarValoresDelFormulario_") : End Try
            End If

            'AÑADO UNA AUDITORIA
            cAuditoria.LogAudit_Formulario_(Me.MiCom, cAuditoria.eAuditoriaAccion.Modificar, Me, -1)

            ' Child forms are taken out of edit mode only after everything has been committed.
            For Each cmp As cCatalogProcesoCampo In CamposFormulario
                If Not cmp.MiDatoProceso Is Nothing Then
                    If TypeOf cmp Is cCatalogProcesoCampo_Formulario Then
                        CType(cmp, cCatalogProcesoCampo_Formulario).QuitarFormularioEdicion()
                    End If
                End If
            Next
            Dim _HACambiado As Boolean = check_HaCambiado Or LoHanTocado
            If ActualizarFormularioCondicionalDespuesDeGuardar Then Me.ActualizarFormularioCondicional(True)
            ' Clearing the change marks last means a failed save leaves fields still flagged as
            ' changed.
            If DesMarcarCampos_HACambiado Then Me.InicializarEstadoCambioa()
            Return True
        Catch ex As Exception
            ' Any exception rolls back only a transaction this call opened; a caller's transaction
            ' is left to the caller.
            If checkTransaccion Then
                Try : BaseDatos.rollbacktransaction() : Catch ex2 As Exception : TrataError(ex2, "GuardarValoresDelFormulario_") : End Try
            End If
            TrataError(ex, "GuardarValoresDelFormulario_")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Turns a missing document into an empty string, so callers never receive Nothing.
    ''' </summary>
    Public Function Form2strXML(ByVal ForzarSoloLectura As Boolean, Version As cSys_EsquemaXMLBase.eVersionEsquemaXML) As String
        Dim docXML As XmlDocument = Form2XML(ForzarSoloLectura, Version)
        If docXML Is Nothing Then
            Return String.Empty
        Else
            Return docXML.InnerXml
        End If
    End Function

    ''' <summary>
    ''' Needs a stored XML definition and a form that has reached both the Cargado and
    ''' Rellenados_Valores load states; otherwise returns Nothing. DPLANV2 and V3 use the second
    ''' builder, and every other version uses V1.
    ''' </summary>
    Public Function Form2XML(ByVal ForzarSoloLectura As Boolean, Version As cSys_EsquemaXMLBase.eVersionEsquemaXML) As XmlDocument
        Try
            If cUtilCadena.IsNull(MiXML) Then Return Nothing
            If EstadoDecarga < eEstadoDeCargaDelFormulario.Cargado Then Return Nothing
            If EstadoDecarga < eEstadoDeCargaDelFormulario.Rellenados_Valores Then Return Nothing

            Select Case Version
                Case cSys_EsquemaXMLBase.eVersionEsquemaXML.DPLANV2, cSys_EsquemaXMLBase.eVersionEsquemaXML.V3
                    Return Form2XXMLDPLANV2(ForzarSoloLectura)
                Case Else
                    Return Form2XXMLV1(ForzarSoloLectura)
            End Select
        Catch ex As Exception
            TrataError(ex, "Form2XML")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The stored definition is parsed again on each call, so repeated exports start from the
    ''' original XML. Only the root ids and matching field nodes are rewritten.
    ''' </summary>
    Public Function Form2XXMLV1(ByVal ForzarSoloLectura As Boolean) As XmlDocument
        Try
            Dim resultado As XmlDocument
            Dim MiDocument As New XmlDocument
            MiDocument.LoadXml(Me.MiXML)

            ' Only the first child node is examined. A leading XML declaration or comment, or a
            ' root not named "form", leaves raiz as Nothing, and the next line throws, so the
            ' Catch returns Nothing.
            Dim raiz As XmlNode = MiDocument.ChildNodes(0)
            If raiz.Name.ToLower.Trim <> "form" Then raiz = Nothing
            'recogemos el idobjeto del XML inicial (supongo q es un numero
            Dim idaux As XmlAttribute = raiz.Attributes("idregistrodatos")
            ' The record id attribute is created if missing and overwritten if present; the parent
            ' id attribute below is handled the same way.
            If idaux Is Nothing Then
                idaux = raiz.OwnerDocument.CreateAttribute("idregistrodatos")
                idaux.Value = IdRegistroDatos
                raiz.Attributes.Append(idaux)
            Else
                idaux.Value = IdRegistroDatos
            End If

            Dim idpadre As XmlAttribute = raiz.Attributes("idregistrodatospadre")
            If idpadre Is Nothing Then
                idpadre = raiz.OwnerDocument.CreateAttribute("idregistrodatospadre")
                idpadre.Value = IdRegistroDatosPadre
                raiz.Attributes.Append(idpadre)
            Else
                idpadre.Value = IdRegistroDatosPadre
            End If


            ' Only "campo" nodes whose id matches a form field are updated, at any depth (a
            ' responsive form holds them in its tabs and blocks). Other nodes are copied unchanged.
            For Each nodo As XmlNode In raiz.SelectNodes("descendant::*")
                If nodo.Name.ToLower.Trim = "campo" Then

                    ' A node without an id gives an empty name, which matches no field and is left
                    ' unchanged.
                    Dim NbCampo As String = _Comunes.cUtilXML.strAttribute(nodo, "id", "")
                    ' A responsive form's id is "form|campo"; the collection holds the plain name.
                    NbCampo = NbCampo.Substring(NbCampo.LastIndexOf("|") + 1)
                    'Buscamos el campo
                    If CamposFormulario.Contains(NbCampo) Then
                        Dim compo As cCatalogProcesoCampo = CamposFormulario(NbCampo)

                        ' Forcing read-only sets the flag on the field object itself, so it stays
                        ' read-only after the export.
                        If ForzarSoloLectura Then compo.Sololectura_ = True
                        compo.ActualizaNodoXML(nodo)
                    End If
                End If
            Next
            resultado = MiDocument
            Return resultado
        Catch ex As Exception
            TrataError(ex, "Form2XXMLV1")
            Return Nothing
        End Try
    End Function
    Public Function Form2XXMLDPLANV2(ByVal ForzarSoloLectura As Boolean) As XmlDocument
        Try
            Return Nothing
        Catch ex As Exception
            TrataError("ex", "Form2XMLV0")
            Return Nothing
        End Try
    End Function

    Protected Function ComprobarSiHayQueUsarTransaccion() As Boolean

        Return False

    End Function


    ''' <summary>
    ''' Writes a single column of the current record with an UPDATE filtered by NbCampoID. It needs
    ''' a loaded id and defers to the conditional form when one exists.
    ''' </summary>
    Public Function SaveASimpleValue(ByVal NombreDato As String) As Boolean
        Try
            If IdRegistroDatos = "" Or IdRegistroDatos Is Nothing Then Return False
            If Not FormularioCondicional Is Nothing Then
                Return FormularioCondicional.SaveASimpleValue(NombreDato)
            End If
            ' An unknown data name returns False. A known one returns True even when it produced
            ' no value and nothing was executed.
            If pDatosFormulario.Contains(NombreDato) Then
                Dim Dato As cDatoProceso = pDatosFormulario(NombreDato)
                Dim Query As _Comunes.cQueryGen = Me.NewQueryGen
                Query.TipoOperacion = cQueryGen.eTipoOperacion.update
                Query.Table = TablaDatos
                Dim PInsert As cQueryGen.cParam2Insert = Dato.SQlQueryParam2Insert(Dato.fColumnName.ToUpper)
                If Not PInsert Is Nothing Then
                    Query.Values.Add(PInsert)
                End If
                Dim Pparam As cQueryGen.cParam
                ' The id is typed as a long integer when numeric and as text otherwise, as in the
                ' full save.
                If IsNumeric(IdRegistroDatos) Then
                    Pparam = New cQueryGen.cParam(String.Empty, CInt(IdRegistroDatos), cQueryGen.eTipoDato.Entero_largo)
                Else
                    Pparam = New cQueryGen.cParam(String.Empty, IdRegistroDatos, cQueryGen.eTipoDato.text)
                End If
                Query.WhereCondition.Condiciones.Add(New cQueryGen.cCond(NbCampoID, cQueryGen.eTipoCond.equal, Query.AddParam(Pparam)))

                Query.DbgTipo = CDebugItem.eTipoCodigo.Formulario
                Query.DbgInfo = Me.DbgInfo("SaveASimpleValue", Nombre)

                If Query.Values.Count > 0 Then
                    Query.Build_And_Execute_Update()
                End If
                Return True
            End If
            Return False
        Catch ex As Exception
            TrataError(ex, "SaveDato")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Computed data is never reported read-only. Data with no matching form field is also reported
    ''' writable.
    ''' </summary>
    Public Overridable Function ComprobarSiDatoEnSoloLectura(ByVal aDato As cDatoProceso) As Boolean
        If CamposFormulario.Contains(aDato.Nombre) Then
            If aDato.Computed Then
                Return False
            End If
            Return ComprobarSiCampoEnSoloLectura(CType(CamposFormulario(aDato.Nombre), cCatalogProcesoCampo))
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' A field with a calculation is always writable, regardless of its read-only flag. The field
    ''' is looked up again by name, so only the form's own entry is consulted.
    ''' </summary>
    Public Overridable Function ComprobarSiCampoEnSoloLectura(ByVal aCampo As cCatalogProcesoCampo) As Boolean
        If CamposFormulario.Contains(aCampo.Nombre) Then
            Dim Campoptr As cCatalogProcesoCampo = CType(CamposFormulario(aCampo.Nombre), cCatalogProcesoCampo)
            If Not Campoptr.Calculo Is Nothing Then
                Return False
            End If
            Return Campoptr.Sololectura_
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A data item with no matching form field counts as not visible. The return value is the
    ''' field's Visible_ value, untyped.
    ''' </summary>
    Protected Overridable Function pComprobarSiCamposVisible(ByVal aDato As cDatoProceso)
        If CamposFormulario.Contains(aDato.Nombre) Then
            Dim CampPtr As cCatalogProcesoCampo = CType(CamposFormulario(aDato.Nombre), cCatalogProcesoCampo)
            Return CampPtr.Visible_
        Else
            Return False
        End If
    End Function


End Class
