' Represents a file attached to an agenda or other origin record. The file is a row in the ARCHIVO
' table, and its content lives either in that row's DATOS column or in an external store chosen by
' the CONFIG_FILE_STORAGE setting. Instances are filled from a query row by LoadXRow, as
' LeerArchivosXOrigen does, or built by the caller and saved with Insert. Insert inserts the row
' to get the Id and then uploads the content through InsertFichero. Delete checks permissions,
' then removes the content and then the row. The pId field is the shared key: empty means the file
' is not stored yet, and every storage call addresses the content through it.
Imports _Comunes
Imports _UtilDll

<Serializable()>
Public Class cAgendaArchivo
       Inherits cClaseBaseConCCom

	''' <summary>
	''' Database key kept as text. It stays empty until Insert or LoadXRow sets it, and Insert
	''' empties it again on failure. EnBaseDeDatos and ExtractFichero test it before acting.
	''' </summary>
	Protected pId As String = String.Empty
	Public Nombre As String = String.Empty
	Public Fecha As New cALVAVEXFecha
	Public Descripcion As String = String.Empty
	''' <summary>
	''' Defaults to Agenda. Insert and Delete write audit entries only for this origin type.
	''' </summary>
	Public TipoOrigen As eTipoOrigenArchivo = eTipoOrigenArchivo.Agenda
	''' <summary>
	''' Key of the owning record. Validar requires it, and Insert writes it to ORIGEN only when it
	''' is numeric. LoadXRow does not assign it, so it keeps its previous value after a load.
	''' </summary>
	Public IdOrigen As String = String.Empty
	''' <summary>
	''' Insert converts this with CInt without checking, so a non-numeric value makes Insert fail
	''' through its Catch. PuedoborrarElArchivo also compares it.
	''' </summary>
	Public IdContrato As String = String.Empty
	Public IdTipoArchivo As String = String.Empty
	Public TipoNb As String = String.Empty
	''' <summary>
	''' Written to FELIMINACION only when it holds a date. It is written as an eight-digit
	''' year-month-day integer.
	''' </summary>
	Public FEliminacion As cALVAVEXFecha = New cALVAVEXFecha
	''' <summary>
	''' Starts as Nothing, unlike the other date fields. Only LoadXRow gives it a value.
	''' </summary>
	Public FLimpieza As cALVAVEXFecha = Nothing
	Public FechaHoraUpdateFrom As cALVAVEXFecha = New cALVAVEXFecha

	''' <summary>
	''' Cleared after a successful load, insert or description update. Nothing in this class sets it
	''' to True.
	''' </summary>
	Public Modificado As Boolean = False
	''' <summary>
	''' Local path of the content to upload. Validar rejects an empty value, and every storage mode
	''' in InsertFichero reads from it.
	''' </summary>
	Public RutaArchivoTemporal As String = String.Empty
	''' <summary>
	''' Byte length that the list query computes from DATALENGTH of the DATOS column.
	''' </summary>
	Public Tamano As Integer = 0

	Public QuienIncorporaApell As String = String.Empty
       Public QuienIncorporaNb As String = String.Empty
       Public MarcadoParaBorrar As Boolean = False

       Public Sub New(ByRef Com As cComunArea)
		MyBase.New(Com)
       End Sub

	Public ReadOnly Property EnBaseDeDatos() As Boolean
		Get
			Return _Comunes.cUtilCadena.IsNotNull(pId)
		End Get
	End Property

	Public Property Id() As String
		Get
			Return pId
		End Get
		Set(ByVal value As String)
			pId = value
		End Set
	End Property

	Public ReadOnly Property QuienIncorporaNombrecompleto() As String
		Get
			Return MiCom.CadenaNombre_(QuienIncorporaNb, QuienIncorporaApell)
		End Get
	End Property

	''' <summary>
	''' Copies the current row of an open cursor into the fields without advancing it; the caller
	''' must call MoveNext. Returns False at EOF, or after logging through TrataError when a read
	''' fails. Concatenating with "" turns a null column into an empty string.
	''' </summary>
	Public Function LoadXRow(ByVal Sel As cSelect_) As Boolean
		Try
			If Sel.EOF Then
				Return False
			End If

			pId = "" & Sel.Campo("Id")
			Nombre = "" & Sel.Campo("Nombre")
			Dim sFecha As String = "" & Sel.Campo("Fecha")
			' The date is read only when the column is numeric. Otherwise Fecha keeps the empty
			' date it was created with.
			If IsNumeric(sFecha) Then Fecha = New _Comunes.cALVAVEXFecha(Val(sFecha), "dd/MM/yyyy")
			Descripcion = "" & Sel.Campo("Descripcion")
			' The numeric column is converted implicitly to the enum.
			TipoOrigen = Sel.CampoNum("TipoOrigen")
			IdContrato = "" & Sel.Campo("contrato")
			IdTipoArchivo = "" & Sel.Campo("TipoArchivo")
               FEliminacion = New _Comunes.cALVAVEXFecha(Sel.Campo("FEliminacion"))
               FLimpieza = New _Comunes.cALVAVEXFecha(Sel.Campo("FLimpieza"))
               ' The column name here matches the FECHAHORAUPDATEFORM column selected by
               ' LeerArchivosXOrigen.
               FechaHoraUpdateFrom = New _Comunes.cALVAVEXFecha(Sel.Campo("FechaHoraUpdateForm"))

               Tamano = Sel.CampoNum("Tamano")
               QuienIncorporaApell = "" & Sel.Campo("QuienIncorporaApell")
               QuienIncorporaNb = "" & Sel.Campo("QuienIncorporaNb")
               TipoNb = "" & Sel.Campo("TipoNb")

               Modificado = False
               Return True
           Catch ex As Exception
               TrataError(ex, "LoadXRow")
               Return False
           End Try
       End Function


	''' <summary>
	''' Order matters. Validate first, then insert the row to obtain the Id, then upload the content
	''' keyed by that Id. If the upload fails, the row is deleted again. The audit entry is written
	''' only after both steps succeed.
	''' </summary>
	Public Function Insert() As Boolean
		Try
			If Not Validar() Then Return False
			Dim qg As cQueryGen = Me.NewQueryGen()
			qg.TipoOperacion = cQueryGen.eTipoOperacion.sqlINSERT
			qg.Table = "ARCHIVO"
               qg.Values.Add(New cQueryGen.cParam2Insert("PNB", Me.Nombre, cQueryGen.eTipoDato.Cadena, "NOMBRE"))
			' FECHA comes from a database-side current date-time function, not from the Fecha
			' field.
			qg.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FECHA"))
			qg.Values.Add(New cQueryGen.cParam2Insert("PDESC", Descripcion, cQueryGen.eTipoDato.Cadena, "DESCRIPCION"))
               qg.Values.Add(New cQueryGen.cParam2Insert("PTIPOORIGEN", CInt(Me.TipoOrigen), cQueryGen.eTipoDato.Numerico, "TIPOORIGEN"))
               If IsNumeric(Me.IdOrigen) Then
                   qg.Values.Add(New cQueryGen.cParam2Insert("PORIGEN", CInt(Me.IdOrigen), cQueryGen.eTipoDato.Numerico, "ORIGEN"))
               End If
               ' CInt throws for a non-numeric contract. The Catch then clears pId and returns
               ' False.
               qg.Values.Add(New cQueryGen.cParam2Insert("PC", CInt(Me.IdContrato), cQueryGen.eTipoDato.Numerico, "CONTRATO"))
               If Not Me.IdTipoArchivo Is Nothing AndAlso IsNumeric(Me.IdTipoArchivo) Then qg.Values.Add(New cQueryGen.cParam2Insert("PTA", CInt(IdTipoArchivo), cQueryGen.eTipoDato.Numerico, "TIPOARCHIVO"))
               If Not FEliminacion Is Nothing AndAlso Not FEliminacion.IsNothing Then qg.Values.Add(New cQueryGen.cParam2Insert("PFE", CInt(FEliminacion.ToString("yyyyMMdd")), cQueryGen.eTipoDato.Numerico, "FELIMINACION"))
               qg.DbgTipo = CDebugItem.eTipoCodigo.BaseSistema
			qg.DbgInfo = DbgInfo("Insert")
			' The new ID must be known before InsertFichero, because each storage mode addresses
			' the content by it.
			Me.pId = qg.Build_And_Execute_Insert_And_GetId("ID")

               ' Compensates for a failed upload by removing the row just inserted, so no row is
               ' left without content. Clearing pId makes EnBaseDeDatos False again.
               If Not InsertFichero() Then
                   Dim qd As cQueryGen = NewQueryGen()
                   qd.TipoOperacion = cQueryGen.eTipoOperacion.sqlDELETE
                   qd.Table = "ARCHIVO"
                   qd.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Igual, qd.AddParam(New cQueryGen.cParam("PID", CInt(Me.pId), cQueryGen.eTipoDato.Numerico))))
                   qd.Build_And_Execute_Delete()
                   Me.pId = ""
                   Return False
               End If

               Modificado = False
			If Me.TipoOrigen = eTipoOrigenArchivo.Agenda Then cAuditoria.LogAudit_Agenda_(MiCom, Me.IdOrigen, cAuditoria.eAuditoriaAccion.AniadirArchivo, pId, Nombre)
			Return True
           Catch ex As Exception
               ' Any exception leaves the object marked as not stored.
               Me.pId = ""
               TrataError(ex, "Insert")
               Return False
           End Try
       End Function

	''' <summary>
	''' Reads CONFIG_FILE_STORAGE on each call. The first two modes address content by
	''' IdentifDocumento. The other two named handlers receive the table, column, WHERE clause, key
	''' and file name instead. Any other value, including empty, stores the bytes in the DATOS
	''' column. Only the first mode reports its error text through TrataError; the others just
	''' return the handler's result.
	''' </summary>
	Public Function InsertFichero() As Boolean
           Try
               Dim st As String = MiCom.Get_ConfigValue2("CONFIG_FILE_STORAGE")
               Select Case st
                   Case "UFDOC"
                       Dim uf As New cUFDocumentum(MiCom)
                       Dim errT As String = ""
                       If uf.SubirFichero(RutaArchivoTemporal, IdentifDocumento(), errT) Then
                           Return True
                       Else
                           Me.TrataError(New cALVAVEXException(errT), errT, errT)
                           Return False
                       End If
                   Case "RUTADIR"
                       Dim s As String = ""
                       Dim mdf As New cDatoProcesoArchivo_FileHandle(MiCom)
                       Return mdf.SubirFichero(RutaArchivoTemporal, IdentifDocumento(), s)
                   Case "RUTADIRV2"
                       Dim s As String = ""
                       Dim mdf As New cDatoProcesoArchivo_FileHandle_V2_(MiCom, "ARCHIVO", "DATOS", " WHERE Id=" & pId, "ID", Me.pId, Me.Nombre)
                       Return mdf.SubirFichero(RutaArchivoTemporal, "", s)
                   Case "BBVALIVELINK"
                       Dim s As String = ""
                       Dim mdf As New cDatoProcesoArchivo_FileHandle_DORNETECLivelink(MiCom, "ARCHIVO", "DATOS", " WHERE Id=" & Id, "ID", Me.pId, Me.Nombre)
                       Return mdf.SubirFichero(RutaArchivoTemporal, "", s)
                   Case Else
                       ' On failure this branch deletes the row itself. Insert then sends its own
                       ' delete for the same ID.
                       If Not BaseDatos.GuardarArchivo("ARCHIVO", "DATOS", "WHERE ID=" & pId, RutaArchivoTemporal) Then
                           BaseDatos.EjecutarComando("DELETE ARCHIVO WHERE ID=" & pId)
                           Return False
                       Else
                           Return True
                       End If
               End Select

           Catch ex As Exception
			TrataError(ex, "InsertFichero")
			Return False
		End Try
	End Function

	''' <summary>
	''' The audit entry is logged only after pDelete has removed both content and row, and only for
	''' agenda-origin files.
	''' </summary>
	Public Function Delete() As Boolean
		If pDelete() Then
			If Me.TipoOrigen = eTipoOrigenArchivo.Agenda Then cAuditoria.LogAudit_Agenda_(MiCom, IdOrigen, cAuditoria.eAuditoriaAccion.EliminarArchivo, pId, Nombre)
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Updates only DESCRIPCION, matching the row by a parameterised ID. If pId is empty, CInt
	''' throws and the method returns False.
	''' </summary>
	Public Function UpdateDesc() As Boolean
		Try
			Dim qg As cQueryGen = NewQueryGen()
			qg.TipoOperacion = cQueryGen.eTipoOperacion.sqlUPDATE
			qg.Table = "ARCHIVO"
               qg.Values.Add(New cQueryGen.cParam2Insert("PDESC", Descripcion, cQueryGen.eTipoDato.Cadena, "DESCRIPCION"))
               Dim Ppid As New cQueryGen.cParam("PID", CInt(Me.pId), cQueryGen.eTipoDato.Numerico)
               qg.Parameters.Add(Ppid)
               qg.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Igual, Ppid))
               qg.DbgTipo = CDebugItem.eTipoCodigo.BaseSistema
               qg.DbgInfo = DbgInfo("update")
               qg.Build_And_Execute_Update()
               Me.Modificado = False
               Return True
           Catch ex As Exception
               TrataError(ex, "UpdateDesc")
			Return False
		End Try
	End Function

       ''' <summary>
       ''' Deletion is allowed for the current employee's own contract, for the super administrator
       ''' flag, or for a contract in the current employee's dependent list. The list is built with
       ''' the arguments as passed.
       ''' </summary>
       Public ReadOnly Property PuedoborrarElArchivo As Boolean
           Get
               Return Me.IdContrato = MiCom.MiEmpleadoObject.IDContrato _
                       OrElse MiCom.SUPERADMINISTRADOR _
                       OrElse MiCom.MiEmpleadoObject.EmpleadosDependientes(False, False, True).Contains(Me.IdContrato)
           End Get
       End Property

       ''' <summary>
       ''' Removes the stored content before the row. If the content removal fails, the row stays,
       ''' so the file is still listed and the delete can be retried. In the default mode the
       ''' content is inside the row, so no separate removal is needed and BorradoFile is set
       ''' directly.
       ''' </summary>
       Protected Function pDelete() As Boolean
           Try
               If Not Me.PuedoborrarElArchivo Then Return False

               Dim BorradoFile As Boolean = False
               Dim sErr As String = String.Empty
               Dim st As String = MiCom.Get_ConfigValue2("CONFIG_FILE_STORAGE")
               Select Case st
                   Case "UFDOC"
                       Dim mdf As New cUFDocumentum(MiCom)
                       BorradoFile = mdf.EliminarFichero(IdentifDocumento(), sErr)
                   Case "RUTADIR"
                       Dim mdf As New cDatoProcesoArchivo_FileHandle(MiCom)
                       BorradoFile = mdf.EliminarFichero(IdentifDocumento(), sErr)
                   Case "RUTADIRV2"
                       Dim mdf As New cDatoProcesoArchivo_FileHandle_V2_(MiCom, "ARCHIVO", "DATOS", " WHERE ID=" & pId, "ID", Me.pId, Me.Nombre)
                       BorradoFile = mdf.EliminarFichero(IdentifDocumento(), sErr)
                   Case "BBVALIVELINK"
                       Dim mdf As New cDatoProcesoArchivo_FileHandle_DORNETECLivelink(MiCom, "ARCHIVO", "DATOS", " WHERE ID=" & pId, "ID", Me.pId, Me.Nombre)
                       BorradoFile = mdf.EliminarFichero(IdentifDocumento(), sErr)
                   Case Else
                       BorradoFile = True
               End Select

               ' The empty branch just falls through to the row delete.
               If BorradoFile Then

               Else
                   ' The handler's error text is reported, and the row is kept.
                   Me.TrataError(sErr, "cAgendaArchivo.pDelete")
                   Return False
               End If

               Dim qg As cQueryGen = NewQueryGen()
               qg.TipoOperacion = cQueryGen.eTipoOperacion.sqlDELETE
               qg.Table = "ARCHIVO"
               Dim Ppid As New cQueryGen.cParam("PID", CInt(Me.pId), cQueryGen.eTipoDato.Numerico)
               qg.Parameters.Add(Ppid)
               qg.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Igual, Ppid))
               qg.DbgTipo = CDebugItem.eTipoCodigo.BaseSistema
               qg.DbgInfo = DbgInfo("pDelete", pId)
               qg.Build_And_Execute_Delete()
               Return True
           Catch ex As Exception
               TrataError(ex, "pDelete")
               Return False
           End Try
       End Function

       ''' <summary>
       ''' Checks only for presence: origin, contract, name and temp path must be set. Numeric
       ''' format is not checked here, so Insert's CInt conversions can still fail. Or evaluates
       ''' every operand, which has no side effect here.
       ''' </summary>
       Public Function Validar() As Boolean
           If cUtilCadena.IsNull(Me.IdOrigen) _
               Or cUtilCadena.IsNull(Me.IdContrato) _
               Or cUtilCadena.IsNull(Me.Nombre) Then Return False
           If Me.RutaArchivoTemporal = String.Empty Then Return False
           Return True
       End Function


       ''' <summary>
       ''' Writes the content to Ruta using the same storage-mode dispatch as InsertFichero. Returns
       ''' False without touching storage when the file has no Id yet.
       ''' </summary>
       Public Function ExtractFichero(Optional ByVal Ruta As String = "") As Boolean
           Try
               If cUtilCadena.IsNull(Me.Id) Then Return False
               Dim MiF As String = MiCom.Get_ConfigValue2("CONFIG_FILE_STORAGE")
               Select Case MiF
                   Case "UFDOC"
                       Dim uf As New cUFDocumentum(MiCom)
                       Dim errT As String = String.Empty
                       If uf.BajarFichero(Ruta, Me.IdentifDocumento(), errT) Then
                           Return True
                       Else
                           Me.TrataError(New cALVAVEXException(errT), errT, errT)
                           Return False
                       End If
                   Case "RUTADIR"
                       Dim s As String = String.Empty
                       Dim mdf As New cDatoProcesoArchivo_FileHandle(MiCom)
                       Return mdf.BajarFichero(Ruta, IdentifDocumento(), s)
                   Case "RUTADIRV2"
                       Dim s As String = String.Empty
                       Dim mdf As New cDatoProcesoArchivo_FileHandle_V2_(MiCom, "ARCHIVO", "DATOS", " WHERE ID=" & Id, "ID", Me.Id, Me.Nombre)
                       Return mdf.BajarFichero(Ruta, IdentifDocumento(), s)
                   Case "BBVALIVELINK"
                       Dim s As String = String.Empty
                       Dim mdf As New cDatoProcesoArchivo_FileHandle_DORNETECLivelink(MiCom, "ARCHIVO", "DATOS", " WHERE ID=" & Id, "ID", Me.Id, Me.Nombre)
                       Return mdf.BajarFichero(Ruta, IdentifDocumento(), s)
                   Case Else
                       Return BaseDatos.LeerArchivo("ARCHIVO", "DATOS", " WHERE ID=" & Me.Id, Ruta)
               End Select


   		Catch ex As Exception
			Me.TrataError(ex, "ExtractFichero")
			Return False
		End Try
	End Function

	''' <summary>
	''' This overload always reads from the DATOS column into Buffer, whatever CONFIG_FILE_STORAGE
	''' says.
	''' </summary>
	Public Function ExtractFichero(ByRef Buffer() As Byte) As Boolean
		Try
			ExtractFichero = BaseDatos.LeerArchivo("ARCHIVO", "DATOS", " WHERE ID=" & Me.Id, Buffer)
		Catch ex As Exception
			Me.TrataError(ex, "ExtractFichero")
			Return False
		End Try
	End Function

	''' <summary>
	''' Key used by the external stores. For example, Id "57" gives "Archivo_57".
	''' </summary>
	Public Function IdentifDocumento() As String
		Return "Archivo_" & Me.Id
       End Function

       ''' <summary>
       ''' Loads every file of one origin in a single query, ordered by name. Left joins add the
       ''' uploader's name through the contract and the type description. A file with no matching
       ''' contract, person or type is still returned, with those fields empty. The result is a
       ''' Collection keyed by Id. On error it logs and returns whatever was collected so far.
       ''' </summary>
       Public Shared Function LeerArchivosXOrigen(aCom As cComunArea, ByVal IdOrigen As String) As Collection
           Dim Col As New Collection
		Try
			Dim qg1 As cQueryGen = aCom.BaseDatos.NewQueryGenerator
               qg1.Table = "ARCHIVO"
               qg1.AliasAs = "A"
               qg1.Columnas.Add(New cQueryGen.cExpCol("ID", , "A"))
               qg1.Columnas.Add(New cQueryGen.cExpCol("NOMBRE", , "A"))
               qg1.Columnas.Add(New cQueryGen.cExpCol("FECHA", , "A"))
               qg1.Columnas.Add(New cQueryGen.cExpCol("DESCRIPCION", , "A"))
               qg1.Columnas.Add(New cQueryGen.cExpCol("TIPOORIGEN", , "A"))
               qg1.Columnas.Add(New cQueryGen.cExpCol("ORIGEN", , "A"))
               qg1.Columnas.Add(New cQueryGen.cExpCol("CONTRATO", , "A"))
               qg1.Columnas.Add(New cQueryGen.cExpCol("TIPOARCHIVO", , "A"))
               qg1.Columnas.Add(New cQueryGen.cExpCol("FELIMINACION", , "A"))
               qg1.Columnas.Add(New cQueryGen.cExpCol("FLIMPIEZA", , "A"))
               qg1.Columnas.Add(New cQueryGen.cExpCol("FECHAHORAUPDATEFORM", , "A"))
               qg1.Columnas.Add(New cQueryGen.cExpFuncion("DATALENGTH", New cQueryGen.cExpCol("DATOS", , "A"), "TAMANO"))
               qg1.Columnas.Add(New cQueryGen.cExpCol("NOMBRE", "QUIENINCORPORANB", "P"))
               qg1.Columnas.Add(New cQueryGen.cExpCol("APELLIDOS", "QUIENINCORPORAAPELL", "P"))
               qg1.Columnas.Add(New cQueryGen.cExpCol("DESCRIPCION", "TIPONB", "T"))


               Dim Jcontrato As New cQueryGen.cJoin("C", "CONTRATO", cQueryGen.eTipoJoin.LeftJoin)
               Jcontrato.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("C.ID=A.CONTRATO"))
               qg1.Joins.Add(Jcontrato)
               Dim JPer As New cQueryGen.cJoin("P", "PERSONAL", cQueryGen.eTipoJoin.LeftJoin)
               JPer.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("P.DNI=C.DNI"))
               qg1.Joins.Add(JPer)
               Dim JCat As New cQueryGen.cJoin("T", "CATALOGTIPOARCHIVO", cQueryGen.eTipoJoin.LeftJoin)
               JCat.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("T.ID=A.TIPOARCHIVO"))
               qg1.Joins.Add(JCat)

               ' A non-numeric IdOrigen throws here, so the method logs and returns an empty
               ' collection.
               Dim Porg As New cQueryGen.cParam("POG", CInt(IdOrigen), cQueryGen.eTipoDato.Numerico)
               qg1.Parameters.Add(Porg)
               qg1.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("ORIGEN", , "A"), cQueryGen.eTipoCond.Igual, Porg))

               qg1.OrderBy.Add(New cQueryGen.cExpCol("NOMBRE", , "A"))
               qg1.DbgTipo = CDebugItem.eTipoCodigo.BaseSistema
               qg1.DbgInfo = "cAgenda|LeerArchivosXOrigen(" & IdOrigen & ")"

			Dim sel As cSelect_ = qg1.Build_And_Execute_Select()
			Try
			While Not sel.EOF
				Dim Api As New cAgendaArchivo(aCom)
				If Api.LoadXRow(sel) Then
					' Collection.Add throws on a duplicate key. Skipping an Id already present
					' keeps one entry per file if the joins repeat a row.
					If Not Col.Contains(Api.Id) Then
						Col.Add(Api, Api.Id)
					End If
				End If
				sel.MoveNext()
			End While
			Finally
				' Finally closes the cursor even when a row load throws.
				sel.Close()
			End Try
			Return Col
		Catch ex As Exception
               aCom.Log(ex)
               Return Col
		End Try
	End Function

	''' <summary>
	''' Returns True when the agenda has at least one file with FECHA later than aFecha, leaving out
	''' files of the given contract. TOP 1 is enough because only existence matters. FECHA is
	''' compared against a yyyyMMddHHmm string parameter. A missing date or any error gives False,
	''' and errors are not logged.
	''' </summary>
	Public Shared Function HayNuevosArchivosXContrato(ByVal BaseDatos As _Comunes.cbasedatos, ByVal IdAgenda As String, ByVal aFecha As cALVAVEXFecha, ByVal IdContrato As String) As Boolean
		Try
               If aFecha Is Nothing OrElse aFecha.IsNothing Then Return False
               Dim qg1 As cQueryGen = BaseDatos.NewQueryGenerator
               qg1.Columnas.Add(New cQueryGen.cExpCol("ID"))
               qg1.Top = 1
               qg1.Table = "ARCHIVO"
               Dim Porg As New cQueryGen.cParam("PORG", CInt(IdAgenda), cQueryGen.eTipoDato.Numerico)
               Dim PF As New cQueryGen.cParam("PF", aFecha.ToString("yyyyMMddHHmm"), cQueryGen.eTipoDato.Cadena)
               qg1.Parameters.Add(Porg)
               qg1.Parameters.Add(PF)

               qg1.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ORIGEN", cQueryGen.eTipoCond.Igual, Porg))
			qg1.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND
			qg1.WhereCondition.Condiciones.Add(New cQueryGen.cCond("FECHA", cQueryGen.eTipoCond.Mayor, PF))
               ' The contract filter is applied only when IdContrato is numeric. Otherwise files
               ' of every contract count.
               If cUtilCadena.IsNotNull(IdContrato) AndAlso IsNumeric(IdContrato) Then
                   Dim PC As New cQueryGen.cParam("PC", CInt(IdContrato), cQueryGen.eTipoDato.Numerico)
                   qg1.Parameters.Add(PC)
                   qg1.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Distinto, PC))
               End If

               qg1.DbgTipo = CDebugItem.eTipoCodigo.BaseSistema
			qg1.DbgInfo = "cAgendaArchivo|HayNuevosArchivosXContrato(" & IdAgenda & ")"

			Dim sel As cSelect_ = qg1.Build_And_Execute_Select()
			' Reading EOF before closing is enough to tell whether a matching row exists.
			Dim vb As Boolean = Not sel.EOF
			sel.Close()

			Return vb
		Catch ex As Exception
			Return False
		End Try
	End Function
End Class
