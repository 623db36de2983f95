' Saves a form's field values to its SQL table, either by building INSERT or UPDATE statements
' from the field data or by running configured replacement calculations instead. A conditional
' form takes over the whole save. Otherwise the flow is: validate, build the column or assignment
' lists, open a transaction when needed, run the pre-step calculations, write the row, and then
' apply file deletions and uploads. After that it saves editable folded forms and embedded
' subforms, validates again, runs the post-step calculations, commits, audits and resets the
' change state. The transaction flag is shared across these steps and decides whether a failure
' rolls back.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.IO
Imports System.Drawing.Color
Imports System.Web.HttpContext
Imports System.Drawing
Imports System.Math


Imports _Comunes.Constantes
Imports _Comunes
Imports _Comunes.cfGeneral
Imports _Comunes.cTipos
Imports _Comunes.cfDiccionario
Imports _Comunes.cFicheroMultiUso_
Imports _Comunes.cMimeTypes
Imports _Comunes.cUtilTipo
Imports _Comunes.cUtilCadena
Imports _Comunes.cWebUsuario
Partial Public Class cCatalogFormulario
    Inherits cCatalogComponentePlan

#Region " Inicializar "

#End Region

#Region " Eventos "

#End Region

#Region " Metodos Generales "

    ''' <summary>
    ''' Returns True when the record, its files and its subforms are saved. Returns False on a
    ''' failed validation (unless GrabarSiempre), a failed replacement calculation, a failed subform
    ''' save under an own transaction, or any exception. After a successful save, IdRegistroDatos
    ''' holds the id of the new or updated record.
    ''' </summary>
    Public Overridable Function GuardarValoresDelFormulario_SQL_(Optional ByVal aIdRegistro As String = "", Optional ByRef Mensaje As String = "", Optional ByVal SeValidaFormularioAntesDeGuardar As Boolean = True, Optional ByVal SeValidaFormularioDespuesDeGuardar As Boolean = True, Optional ByVal GuardarCamposSoloLectura As Boolean = False, Optional ByVal GrabarSiempre As Boolean = False, Optional ByVal InsertarNuevoRegistro As Boolean = False, Optional ByVal PadreIdNbColumn As String = "", Optional ByVal PadreIdValue As String = "", Optional ByVal ActualizarFormularioCondicionalDespuesDeGuardar As Boolean = True, Optional ByVal FormaParteDeUnaTransaccion As Boolean = False, Optional ByVal DesMarcarCampos_HACambiado As Boolean = True) As Boolean
        Dim HayQueUsarTxn As Boolean = False
        Try


            ' Once the form has been validated before saving, the second validation after saving
            ' is turned off, so validation runs at most once.
            If SeValidaFormularioAntesDeGuardar Then
                SeValidaFormularioDespuesDeGuardar = False
            End If


            'Preparar los SQL participantes y los datos del formulario.

            aIdRegistro = CType(IIf(aIdRegistro = "", IdRegistroDatos, aIdRegistro), String)
            ' An empty id is only accepted when a new record is being inserted. Otherwise nothing
            ' is saved and False is returned.
            If aIdRegistro = "" And InsertarNuevoRegistro = False Then
                Return False
            End If
            ' When data loading is disabled, the method reports success without writing anything.
            If OmitirCargaDeDatos Then
                Return True
            End If
            IdRegistroDatos = aIdRegistro

            ' The conditional form handles the entire save and its result is returned directly, so
            ' none of this form's own SQL, subforms or post steps run.
            If FormularioCondicional IsNot Nothing Then
                Dim CiPadreIdNbColumn As String = PadreIdNbColumn
                Dim CiPadreIdValue As String = PadreIdValue
                ' OmitirPadreId clears both the parent column and the parent value. A configured
                ' NombreColumnaPadreId replaces only the column name and keeps the caller's parent
                ' value.
                If FormularioCondicional.OmitirPadreId Then
                    CiPadreIdNbColumn = ""
                    CiPadreIdValue = ""
                Else
                    If Not cUtilCadena.IsNull(FormularioCondicional.NombreColumnaPadreId) Then
                        CiPadreIdNbColumn = FormularioCondicional.NombreColumnaPadreId
                    End If
                End If
                Return FormularioCondicional.GuardarValoresDelFormulario_(aIdRegistro, Mensaje, SeValidaFormularioAntesDeGuardar, SeValidaFormularioDespuesDeGuardar, GuardarCamposSoloLectura, GrabarSiempre, InsertarNuevoRegistro:=InsertarNuevoRegistro, PadreIdNbColumn:=CiPadreIdNbColumn, PadreIdValue:=CiPadreIdValue, ActualizarFormularioCondicionalDespuesDeGuardar:=True, FormaParteDeUnaTransaccion:=FormaParteDeUnaTransaccion, DesMarcarCampos_HACambiado:=DesMarcarCampos_HACambiado)
            Else
                If SeValidaFormularioAntesDeGuardar Then
                    ' A failed validation stops the save unless GrabarSiempre forces the write to
                    ' go ahead anyway.
                    If Not ValidarFormulario_(Mensaje, GrabarSiempre, InsertarNuevoRegistro, True) Then
                        If GrabarSiempre = False Then
                            Return False
                        End If
                    End If
                End If

                ' Captured before the INSERT fills IdRegistroDatos, so the post-insert calculation
                ' below can still tell that this save created the record.
                Dim EsInsert As Boolean = cUtilCadena.IsNull(IdRegistroDatos)


                ' The generic SQL path is used only when no replacement calculation is configured
                ' for the current operation: the insert replacement when there is no id, the
                ' update replacement when there is one.
                If (cUtilCadena.IsNull(_SQLCalculoEnVezDeInsertar) And cUtilCadena.IsNull(IdRegistroDatos)) Or (cUtilCadena.IsNull(_SQLCalculoEnVezDeGuardar) And Not cUtilCadena.IsNull(IdRegistroDatos)) Then

                    ' Field lists are grouped by key. Key "" is the main bucket. Index 0 holds the
                    ' comma-prefixed column names, or the assignments for an UPDATE, and index 1
                    ' holds the comma-prefixed values for an INSERT.
                    Dim Campos As New Collection
                    Dim Lista(1) As String
                    Lista(0) = "" 'Los campos
                    Lista(1) = "" 'Los valores
                    Campos.Add(Lista, "")

                    Dim Fichero As New Collection

                    Dim Formularios As New Collection

                    '--------------------

                    For Each mdp As cDatoProceso In pDatosFormulario


                        ' Computed fields are never written. Any other field without its own
                        ' record id receives the form's id.
                        If Not mdp.Computed Then
                            If IdRegistroDatos <> "" And mdp.IdRegistroDatos = "" Then
                                mdp.IdRegistroDatos = IdRegistroDatos
                            End If

                            ' Read-only fields are skipped unless the caller explicitly asks for
                            ' them to be saved.
                            If GuardarCamposSoloLectura = False Then
                                If ComprobarSiDatoEnSoloLectura(mdp) Then
                                    Continue For
                                End If
                            End If


                            If mdp.ExcluidoDelFormulario(Nombre) Then
                                Continue For
                            End If

                            Dim IdxColeccionCampos As String = ""
                            ' A column starting with "_" that comes from a join gets its own
                            ' bucket, keyed by the text before "__". For example, "_Dir__Calle"
                            ' goes into bucket "_Dir". A "_" column that does not come from a join
                            ' falls into bucket "".
                            If mdp.fColumnName.Trim.Substring(0, 1) = "_" Then
                                Dim IdxColeccionCampos_SinUnionTabla As String = ""
                                If mdp.ProcedeDeUnion Then
                                    IdxColeccionCampos_SinUnionTabla = mdp.fColumnName.Trim.Substring(0, mdp.fColumnName.Trim.IndexOf("__"))
                                    If Not Campos.Contains(IdxColeccionCampos_SinUnionTabla) Then
                                        Dim NewItemCampos(1) As String
                                        NewItemCampos(0) = ""
                                        NewItemCampos(1) = ""
                                        Campos.Add(NewItemCampos, IdxColeccionCampos_SinUnionTabla)
                                    End If
                                End If
                                IdxColeccionCampos = IdxColeccionCampos_SinUnionTabla
                            Else
                                IdxColeccionCampos = ""
                            End If

                            ' File and subform field data are collected here as well. The file
                            ' entries are deleted or uploaded after the row is written.
                            If TypeOf (mdp) Is cDatoProcesoArchivo Then
                                Fichero.Add(mdp)
                            End If
                            If TypeOf (mdp) Is cDatoProcesoFormulario Then
                                Formularios.Add(mdp)
                            End If

                            ' IdRegistroDatos does not change inside this loop, so every field
                            ' takes the same branch: column and value lists for a new record,
                            ' assignments for an existing one.
                            If IdRegistroDatos = "" Then
                                'Nuevo Registro
                                Dim ListaCampos As String = CType(Campos(IdxColeccionCampos), String())(0)
                                Dim ListaValores As String = CType(Campos(IdxColeccionCampos), String())(1)
                                Dim Nombre As String = mdp.fColumnName.ToUpper
                                ' The value comes back already quoted for SQL. An empty result
                                ' means the field is left out of the INSERT entirely.
                                Dim Valor As String = mdp.SQlValue(cDatoProceso.eModoSqlValue.AniadirComillas)


                                '#Problema: el objDato esta fijado con el valor de PadreId
                                If Valor <> "" And
                                    PadreIdNbColumn <> "" And
                                    mdp.fColumnName.ToUpper.Trim = PadreIdNbColumn.ToUpper.Trim Then
                                    ' When a field already supplies a value for the parent column,
                                    ' the separate parent column and value are cleared so the
                                    ' column is not listed twice in the INSERT.
                                    PadreIdNbColumn = ""
                                    PadreIdValue = ""
                                End If

                                ' Each non-empty field appends ",NAME" and ",value". For example,
                                ' fields A=1 and B='x' build ",A,B" and ",1,'x'". The leading
                                ' comma is removed when the statement is built.
                                Dim CiListaCampos As String = CType(ListaCampos & IIf(Valor = "", "", "," & Nombre), String)
                                Dim ListaValores_Post As String = CType(ListaValores & IIf(Valor = "", "", "," & Valor), String)

                                ' The bucket is replaced under the same key with the extended
                                ' lists.
                                Campos.Remove(IdxColeccionCampos)
                                Dim CiNewItemCampos(1) As String
                                CiNewItemCampos(0) = CiListaCampos
                                CiNewItemCampos(1) = ListaValores_Post
                                Campos.Add(CiNewItemCampos, IdxColeccionCampos)
                            Else
                                'Registro Existente
                                Dim EnUpdateCampos As String = CType(Campos(IdxColeccionCampos), String())(0)
                                ' Empty assignments are skipped, so the UPDATE only sets fields
                                ' that produce assignment text.
                                Dim CampoValor As String = mdp.SQlAsignacion_(True)
                                EnUpdateCampos = CType(EnUpdateCampos & IIf(CampoValor = "", "", "," & CampoValor), String)

                                Campos.Remove(IdxColeccionCampos)
                                Dim NewItemCampos(1) As String
                                NewItemCampos(0) = EnUpdateCampos
                                NewItemCampos(1) = ""
                                Campos.Add(NewItemCampos, IdxColeccionCampos)
                            End If
                        End If
                    Next

                    ' A transaction is opened only when the caller is not already running one and
                    ' ComprobarSiHayQueUsarTransaccion requires it. HayQueUsarTxn then decides
                    ' every commit and rollback that follows, including the one in the exception
                    ' handler.
                    If Not FormaParteDeUnaTransaccion Then
                        HayQueUsarTxn = ComprobarSiHayQueUsarTransaccion()
                        If HayQueUsarTxn Then BaseDatos.BeginTransaction()
                    End If


                    ' With no field data, no SQL statement is run, but the file loop below still
                    ' runs.
                    If pDatosFormulario.Count > 0 Then

                        If cUtilCadena.IsNull(IdRegistroDatos) Then
                            ' The result of the pre-insert calculation is not checked on this
                            ' path, so the INSERT runs even if the calculation fails.
                            cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(MiCom, Me, _SQLCalculoAntesDeInsertar, Mensaje, CDebugItem.eTipoCodigo.CalculoSQL, TrazaParaDebug & "[ pre insert ]")
                            For Each _Campos As String() In Campos
                                ' One INSERT into TablaDatos is run per bucket that has both names
                                ' and values. Buckets that are still empty, such as the initial ""
                                ' bucket when no field has a value, produce no statement.
                                If _Campos.Length = 2 Then '_Campos(0)="" es la concatenacion de campos.
                                    Dim ListaNombres As String = _Campos(0)
                                    Dim ListaValores As String = _Campos(1)
                                    If ListaNombres <> "" And ListaValores <> "" Then
                                        ListaNombres = ListaNombres.Substring(1, ListaNombres.Length - 1)
                                        ListaValores = ListaValores.Substring(1, ListaValores.Length - 1)

                                        ' The parent value becomes NULL when empty, is kept as-is
                                        ' when numeric, and is otherwise quoted with apostrophes
                                        ' doubled. For example, O'Neil becomes 'O''Neil'.
                                        Dim SqlPadreIdValue As String = CType(IIf(PadreIdValue = "", "NULL", IIf(IsNumeric(PadreIdValue), PadreIdValue, "'" & PadreIdValue.Replace("'", "''") & "'")), String)
                                        ' SCOPE_IDENTITY() is appended to the batch so that the
                                        ' same query returns the identity generated by this
                                        ' INSERT.
                                        Dim Sql As String = "INSERT INTO " & TablaDatos & " (" & ListaNombres & IIf(PadreIdNbColumn = "", "", "," & PadreIdNbColumn) & ") " & " VALUES (" & ListaValores & IIf(PadreIdNbColumn = "", "", "," & SqlPadreIdValue) & "); " & " SELECT SCOPE_IDENTITY();"
                                        Dim SqlInsert = New cSelect_(BaseDatos, Sql)
                                        If Not SqlInsert.EOF Then
                                            IdRegistroDatos = SqlInsert.Campo(0).ToString
                                            ' When no identity comes back, the id is taken from
                                            ' the form's ID field, but only if that field holds
                                            ' text or an integer.
                                            If cUtilCadena.IsNull(IdRegistroDatos) Then
                                                If pDatosFormulario.Contains(NbCampoID) Then
                                                    Dim mdpId As cDatoProceso = pDatosFormulario.Item(NbCampoID)
                                                    If TypeOf (mdpId) Is cDatoProcesoTexto Or TypeOf (mdpId) Is cDatoProcesoNumeroEntero Then
                                                        IdRegistroDatos = mdpId.ObjValor.ToString
                                                    End If
                                                End If
                                            End If
                                        End If

                                    End If
                                End If
                            Next

                        Else

                            cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(MiCom, Me, _SQLCalculoAntesDeGuardar, Mensaje, CDebugItem.eTipoCodigo.CalculoSQL, TrazaParaDebug & "[ Pre Update ]")

                            For Each _Campos As String() In Campos
                                If _Campos.Length = 2 Then '_Campos(0)="" es la concatenacion de campos.
                                    Dim ListaAsignaciones As String = _Campos(0)
                                    If ListaAsignaciones <> "" Then
                                        ListaAsignaciones = ListaAsignaciones.Substring(1, ListaAsignaciones.Length - 1)

                                        ' The record is matched by aIdRegistro. A numeric id is
                                        ' written unquoted. Any other id is quoted with
                                        ' apostrophes doubled.
                                        Dim Sql As String = "UPDATE " & TablaDatos & " SET " & ListaAsignaciones & " WHERE " & NbCampoID & "=" & _
                                            IIf(IsNumeric(aIdRegistro), aIdRegistro, "'" & aIdRegistro.Replace("'", "''") & "'")

                                        BaseDatos.EjecutarComando(Sql, -1, False, CDebugItem.eTipoCodigo.CalculoSQL, Nombre & " [" & pNbCampoId & "=" & aIdRegistro & "]")
                                    End If
                                End If
                            Next
                        End If


                    End If
                    ' After the row is written, a file marked for deletion is removed; otherwise,
                    ' a modified file is uploaded from its temporary path. Deletion takes priority
                    ' over upload. Both cases clear the temporary path, the temporary name and
                    ' both flags, so a later save does not repeat the action.
                    For Each FichBorrar As cDatoProcesoArchivo In Fichero
                        If FichBorrar.Borrar Then
                            FichBorrar.BorrarFichero()
                            FichBorrar.RutaFicheroTemporal = ""
                            FichBorrar.NombreFicheroTemporal = ""
                            FichBorrar.Modificar = False
                            FichBorrar.Borrar = False
                        ElseIf FichBorrar.Modificar Then
                            FichBorrar.SubirFichero(FichBorrar.RutaFicheroTemporal)
                            FichBorrar.RutaFicheroTemporal = ""
                            FichBorrar.NombreFicheroTemporal = ""
                            FichBorrar.Modificar = False
                            FichBorrar.Borrar = False
                        End If
                    Next

                Else

                    '------------------
                    Dim OkCalcD As Object = False
                    ' Replacement insert: the pre-insert calculation must succeed first, and then
                    ' the replacement calculation is expected to leave the new record's id
                    ' available.
                    If cUtilCadena.IsNull(IdRegistroDatos) Then
                        OkCalcD = cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(MiCom, Me, _SQLCalculoAntesDeInsertar, Mensaje, CDebugItem.eTipoCodigo.CalculoSQL, TrazaParaDebug & "[ Pre Insert ]")
                        If OkCalcD Then
                            If cCalculo.Ejecutar_Caculo_De_Insercion_Generico(MiCom, Me, _SQLCalculoEnVezDeInsertar, Mensaje, CDebugItem.eTipoCodigo.CalculoSQL, TrazaParaDebug & "[ Replace Insert ]") Then
                                OkCalcD = True
                                'El resultado del Sql debe ser el Id del nuevo item.
                                If cUtilCadena.IsNull(IdRegistroDatos) Then
                                    'El Calculo ha podido recuperar el Id del registro.
                                    If pDatosFormulario.Contains(NbCampoID) Then
                                        Dim mdpId As cDatoProceso = pDatosFormulario.Item(NbCampoID)
                                        If TypeOf (mdpId) Is cDatoProcesoTexto Or TypeOf (mdpId) Is cDatoProcesoNumeroEntero Then
                                            IdRegistroDatos = mdpId.ObjValor.ToString
                                        End If
                                    End If
                                End If
                            Else
                                OkCalcD = False
                            End If

                        End If
                    Else
                        ' The replacement update runs only if the pre-update calculation succeeds.
                        ' OkCalcD ends up holding the last result.
                        OkCalcD = cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(MiCom, Me, _SQLCalculoAntesDeGuardar, Mensaje, CDebugItem.eTipoCodigo.CalculoSQL, TrazaParaDebug & "[ Pre Update ]")
                        If OkCalcD Then
                            OkCalcD = cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(MiCom, Me, _SQLCalculoEnVezDeGuardar, Mensaje, CDebugItem.eTipoCodigo.CalculoSQL, TrazaParaDebug & " [ Replace Update ]")
                        End If
                    End If

                    ' A failed calculation on this path ends the save with False. The folded-form,
                    ' subform, validation, post-calculation and audit steps are all skipped.
                    If Not OkCalcD Then
                        If HayQueUsarTxn Then
                            HayQueUsarTxn = False
                            Try
                                BaseDatos.CommitTransaction() 'fin TODO BIEN
                            Catch ex As Exception
                                TrataError(ex, "GuardarValoresDelFormulario_", "", False)
                            End Try
                        End If

                        Return False
                    End If

                End If

                ' Each folded form field that is visible, and is either editable or read-only with
                ' a calculation, saves its editable forms. Accordion-style fields also save the
                ' sections that are currently expanded.
                For Each FormularioItem As cCatalogProcesoCampo In CamposFormulario
                    If FormularioItem.MiDatoProceso Is Nothing Then Continue For
                    If TypeOf FormularioItem Is cCatalogProcesoCampo_Formulario Then
                        'Si es un campo "Formulario plegable dentro del mismo formulario", y no es visible, 
                        'lo tendremos en modo edicionPassword. Tendremos que detectar si se ha modificado algún campo del formulario editable.
                        'Y grabarlo.
                        Dim CiFormularioItem As cCatalogProcesoCampo_Formulario = CType(FormularioItem, cCatalogProcesoCampo_Formulario)

                        If Not CiFormularioItem.Visible_ Or (CiFormularioItem.Sololectura_ And CiFormularioItem.Calculo Is Nothing) Then Continue For
                        CiFormularioItem.GuardarDatosDeFormulariosEditables_(Mensaje, False, False)


                        If CiFormularioItem.ModoVisualizarFormularioEmergente = eCampoFormularioModoFormularioemergente.Acordeon Then
                            CiFormularioItem.GuardarDatosDeFormulariosAcordeonDesplegados_(Mensaje, False, False)
                        End If
                    End If
                Next




                ' Embedded subforms are saved recursively with no parent column and their own
                ' parent id. They join this transaction through FormaParteDeUnaTransaccion.
                ' Subforms that are not loaded from the database yet, or whose SLValue is set, are
                ' skipped.
                For Each subformulario As cCatalogFormularioElementoDiseno_SubFormulario In SubFormulariosIncrustados

                    Dim FormularioIncrustado As cCatalogFormulario = subformulario.FormularioIncrustado
                    If FormularioIncrustado Is Nothing Then Continue For
                    If FormularioIncrustado.EstadoDecarga < cCatalogFormulario.eEstadoDeCargaDelFormulario.DatosLeidosDesdeBbDD Then Continue For
                    If subformulario.SLValue Then Continue For
                    ' A subform failure rolls back and aborts only when this call opened the
                    ' transaction. Without its own transaction, the failure is not acted on and
                    ' the loop continues.
                    If FormularioIncrustado.GuardarValoresDelFormulario_(FormularioIncrustado.IdRegistroDatos, Mensaje, SeValidaFormularioAntesDeGuardar, SeValidaFormularioDespuesDeGuardar, GuardarCamposSoloLectura, GrabarSiempre, InsertarNuevoRegistro:=InsertarNuevoRegistro, PadreIdNbColumn:="", PadreIdValue:=FormularioIncrustado.IdRegistroDatosPadre, ActualizarFormularioCondicionalDespuesDeGuardar:=ActualizarFormularioCondicionalDespuesDeGuardar, FormaParteDeUnaTransaccion:=HayQueUsarTxn Or FormaParteDeUnaTransaccion, DesMarcarCampos_HACambiado:=DesMarcarCampos_HACambiado) = False And HayQueUsarTxn Then
                        Try
                            BaseDatos.rollbacktransaction() 'error
                        Catch ex As Exception
                            TrataError(ex, "GuardarValoresDelFormulario_", "", False)
                        End Try

                        Return False
                    End If
                Next

                ' When the after-save validation fails, GrabarSiempre keeps the written data by
                ' committing, and otherwise the transaction is rolled back. The method returns
                ' False in both cases.
                If SeValidaFormularioDespuesDeGuardar Then
                    If Not ValidarFormulario_(Mensaje, GrabarSiempre, InsertarNuevoRegistro, True) Then
                        If HayQueUsarTxn Then
                            Try
                                If GrabarSiempre Then
                                    BaseDatos.CommitTransaction() 'fin TODO BIEN
                                Else
                                    BaseDatos.rollbacktransaction() 'error
                                End If
                            Catch ex As Exception
                                TrataError(ex, "GuardarValoresDelFormulario_", "", False)
                            End Try

                        End If
                        Return False
                    End If
                End If

                ' The post-insert calculation runs only for records created by this call. The
                ' post-save calculation runs for both inserts and updates.
                If EsInsert Then
                    cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(MiCom, Me, _SQLCalculoDespuesDeInsertar, Mensaje, CDebugItem.eTipoCodigo.CalculoSQL, TrazaParaDebug & "[ Post Insert ]")
                End If
                cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(MiCom, Me, _SQLCalculoDespuesDeGuardar, Mensaje, CDebugItem.eTipoCodigo.CalculoSQL, TrazaParaDebug & "[ Post Update ]")

                '---------------- Commit según el origen de llamada.
                If HayQueUsarTxn Then
                    HayQueUsarTxn = False
                    Try
                        BaseDatos.CommitTransaction() 'fin TODO BIEN
                    Catch ex As Exception
                        TrataError(ex, "GuardarValoresDelFormulario_", "", False)
                    End Try

                End If

                ' The audit entry uses the Modificar action for both inserts and updates.
                cAuditoria.LogAudit_Formulario_(MiCom, cAuditoria.eAuditoriaAccion.Modificar, Me, -1)

                '-------------- QuitarFormularioEdicion
                For Each FormularioItem As cCatalogProcesoCampo In CamposFormulario
                    If FormularioItem.MiDatoProceso Is Nothing Then Continue For
                    If TypeOf FormularioItem Is cCatalogProcesoCampo_Formulario Then
                        CType(FormularioItem, cCatalogProcesoCampo_Formulario).QuitarFormularioEdicion()
                    End If
                Next

                Dim Feedback As Boolean = (check_HaCambiado Or LoHanTocado)

                '-------------------------Calculo
                If ActualizarFormularioCondicionalDespuesDeGuardar Then
                    ActualizarFormularioCondicional(True)
                End If

                ' Resets the change tracking so the form starts out unchanged after the save.
                InicializarEstadoCambioa()

                Return True
            End If

        Catch ex As Exception
            ' Any exception rolls back a transaction this call opened and is then reported. A
            ' rollback error is reported separately, and the method returns False.
            If HayQueUsarTxn Then
                Try
                    BaseDatos.rollbacktransaction() 'error
                Catch ex2 As Exception
                    TrataError(ex2, "GuardarValoresDelFormulario_", "", False)
                End Try

            End If
            TrataError(ex, "GuardarValoresDelFormulario_", "", False)
            Return False
        End Try
    End Function

#End Region

End Class
