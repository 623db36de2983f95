' Tracks license requests kept as rows of SYS_VERSION, each with start and end timestamps, an
' error text and two binary columns, REQUEST and RESPONSE. Rows reach an instance through LoadXId
' or GetRequestList, and both feed LoadXrow, which turns the byte lengths of the binary columns
' into the Solicitado, Licenciado and ConError flags. To create a request, GenerarSolicitud
' encrypts five parameters and places them in an XML element, then encrypts that element three
' more times. The file and database variants write the result to disk and, for the database,
' insert an empty row before uploading the file. A license file is later stored in RESPONSE of the
' same row, and every read, save and delete locates that row by Id.
Imports _Comunes
Imports _UtilCr

<Serializable()> _
Public Class cLicRequest
    Inherits cLicBase
    ''' <summary>
    ''' GenerarSolicitud replaces each of Param0 to Param4 with encrypted text, so these initial
    ''' values last only until a request is generated.
    ''' </summary>
    Public Param0 As Object = String.Empty
    Public Param1 As Object = String.Empty
    Public Param2 As Object = String.Empty
    Public Param3 As Object = String.Empty
    Public Param4 As Object = "request.key"
    Public Id As String = String.Empty
    Public FechaSolicitud As cALVAVEXFechaHora
    Public FechaCarga As cALVAVEXFechaHora
    Public Err As String = String.Empty
    Public Request() As Byte
    Public Response() As Byte
    Protected psolicitado As Boolean = False
    ReadOnly Property Solicitado() As Boolean
        Get
            Return psolicitado
        End Get
    End Property
    Protected plicenciado As Boolean = False
    ReadOnly Property Licenciado() As Boolean
        Get
            Return plicenciado
        End Get
    End Property
    Protected pConError As Boolean = False
    ReadOnly Property ConError() As Boolean
        Get
            Return pConError
        End Get
    End Property

    Protected LServerInfo As Object


    ''' <summary>
    ''' Reads one row by Id; aId goes through CInt, so a non-numeric string throws here instead of
    ''' returning False.
    ''' </summary>
    Public Function LoadXId(ByVal aCom As cComunArea, ByVal aId As String) As Boolean
        Dim Sel As cQueryGen
        Sel = aCom.BaseDatos.NewQueryGenerator

        Sel.Columnas.Add(New cQueryGen.cExpCol("ID"))
        Sel.Columnas.Add(New cQueryGen.cExpCol("FECHAINI"))
        Sel.Columnas.Add(New cQueryGen.cExpCol("FECHAFIN"))
        Sel.Columnas.Add(New cQueryGen.cExpCol("ERR"))
        ' Only the byte counts of the binary columns are selected, aliased REQ and RES, so the
        ' flags can be set without transferring the payloads.
        Sel.Columnas.Add(New cQueryGen.cExpFuncion("DATALENGTH", "REQUEST", "REQ"))
        Sel.Columnas.Add(New cQueryGen.cExpFuncion("DATALENGTH", "RESPONSE", "RES"))
        Sel.Table = "SYS_VERSION"

        Dim pId As New cQueryGen.cParam("PID", CInt(aId), cQueryGen.eTipoDato.Numero)
        Sel.Parameters.Add(pId)

        Sel.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Igual, pId))

        Sel.DbgTipo = CDebugItem.eTipoCodigo.desarrollo
        Sel.DbgInfo = "cLicRequest|LoadXId"
        Dim Row As cSelect_
        Row = Sel.Build_And_Execute_Select

        Return LoadXrow(Row)
    End Function


    ''' <summary>
    ''' Holds the final encrypted request text from GenerarSolicitud, which
    ''' GenerarSolicitudYGuardarEnArchivo writes to disk; it stays empty until a request is
    ''' generated.
    ''' </summary>
    Protected pContenidoSolicitud As String = String.Empty
    ''' <summary>
    ''' Returns False on Nothing or EOF without touching any field, and does not advance the cursor,
    ''' so the caller must move to the next row. The flags are only ever set to True here, so
    ''' reusing an instance keeps flags from an earlier load.
    ''' </summary>
    Public Function LoadXrow(ByRef Sel As cSelect_) As Boolean
        If Sel Is Nothing Then Return False
        If Sel.EOF Then Return False

        Id = Sel.Campo("id").ToString
        FechaSolicitud = New cALVAVEXFechaHora(Sel.CampoFechaSiExiste("Fechaini", Nothing))
        FechaCarga = New cALVAVEXFechaHora(Sel.CampoFechaSiExiste("Fechafin", Nothing))
        Err = Sel.Campo("Err").ToString
        Dim LReq As Integer = Sel.CampoNumSiExiste("Req", 0)
        Dim LRes As Integer = Sel.CampoNumSiExiste("Res", 0)
        ' Example: REQ=512 and RES=0 sets only Solicitado; RES>0 with an empty Err sets
        ' Licenciado; RES>0 with error text sets ConError. This method never sets both Licenciado
        ' and ConError.
        If LReq > 0 Then psolicitado = True
        If LRes > 0 Then
            If cUtilCadena.IsNull(Err) Then
                plicenciado = True
            Else
                pConError = True
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' The name has minute precision and needs FechaSolicitud, so call it only after LoadXrow or a
    ''' generation has set the date.
    ''' </summary>
    Public Function GetReqName() As String
        Return "PLANReq" & FechaSolicitud.ToString("yyyyMMddHHmm") & ".txt"
    End Function

    ''' <summary>
    ''' Downloads this row's REQUEST column to a file under Path2tmpFiles and returns its full path.
    ''' Any older file of the same name is deleted first, so the result comes only from this read.
    ''' The file is left on disk.
    ''' </summary>
    Public Function GetRequest( _
        ByVal aCom As cComunArea, _
        ByVal Path2tmpFiles As String) As String

        Dim RutaRequestTemp As String = Path2tmpFiles & "/" & Me.GetReqName()
        'Escribir la solicitud en un archivo temporal
        Dim FTmp As New IO.FileInfo(RutaRequestTemp)
        If FTmp.Exists Then FTmp.Delete()
        aCom.BaseDatos.LeerArchivo("SYS_VERSION", "REQUEST", "WHERE ID=" & _
            cUtilCadena.SQL(Id, True, -1), _
            RutaRequestTemp, -1)
        Return FTmp.FullName
    End Function

    ''' <summary>
    ''' Selects the rows that lack REQUEST or RESPONSE, oldest FECHAINI first, and keys each element
    ''' by Id; a duplicate Id keeps the first element. On any exception it returns Nothing with
    ''' ErrMessage set, so callers must check for Nothing as well as for an empty collection.
    ''' </summary>
    Public Shared Function GetRequestList(ByVal aCom As cComunArea, ByRef ErrMessage As String) As Collection
        GetRequestList = New Collection
        ErrMessage = ""

        Try
            Dim Sel As cQueryGen
            Sel = aCom.BaseDatos.NewQueryGenerator

            Sel.Columnas.Add(New cQueryGen.cExpCol("ID"))
            Sel.Columnas.Add(New cQueryGen.cExpCol("FECHAINI"))
            Sel.Columnas.Add(New cQueryGen.cExpCol("FECHAFIN"))
            Sel.Columnas.Add(New cQueryGen.cExpCol("ERR"))
            Sel.Columnas.Add(New cQueryGen.cExpFuncion("DATALENGTH", "REQUEST", "REQ"))
            Sel.Columnas.Add(New cQueryGen.cExpFuncion("DATALENGTH", "RESPONSE", "RES"))
            Sel.Table = "SYS_VERSION"

            Sel.WhereCondition.Condiciones.Add(New cQueryGen.cCond("REQUEST", cQueryGen.eTipoCond.EsNull, New cQueryGen.cExpNull))
            Sel.WhereCondition.Booleancond = cQueryGen.eBooleanCond.O
            Sel.WhereCondition.Condiciones.Add(New cQueryGen.cCond("RESPONSE", cQueryGen.eTipoCond.EsNull, New cQueryGen.cExpNull))
            Sel.OrderBy.Add(New cQueryGen.cExpCol("FECHAINI"))
            Sel.DbgTipo = CDebugItem.eTipoCodigo.desarrollo
            Sel.DbgInfo = "cLicRequest|GetRequestList"
            Dim Row As cSelect_
            Row = Sel.Build_And_Execute_Select

            Dim LElement As cLicRequest
            Do Until Row.EOF
                ' Because of the OR filter, a row with RES>0 here must have a null REQUEST. Such a
                ' row holds a license loaded without a request, as
                ' CargarFicheroDeLicenciaSinSolicitud produces, and is built as cLicInfo.
                If Row.CampoNum("Res", 0) > 0 Then
                    LElement = New cLicInfo
                Else
                    LElement = New cLicRequest
                End If
                If LElement.LoadXrow(Row) Then
                    If Not GetRequestList.Contains(LElement.Id) Then
                        GetRequestList.Add(LElement, LElement.Id)
                    End If
                End If
                ' LoadXrow leaves the cursor in place, so this MoveNext is what ends the loop.
                Row.MoveNext()
            Loop
            Return GetRequestList
        Catch ex As Exception
            ErrMessage = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds the encrypted request in memory only. The result goes to pContenidoSolicitud,
    ''' FechaSolicitud is set to the current time to the second, and the flags are marked as
    ''' requested and not licensed. Nothing is written to disk or to the database.
    ''' </summary>
    Public Function GenerarSolicitud(ByVal aCom As cComunArea, ByVal RequestInfo As String, _
            ByVal RequestUser As String, ByVal Path2tmpFiles As String, _
            ByRef Mensaje As String) As Boolean

        Dim K As String = String.Empty
        Dim RandomKey As System.Security.Cryptography.RandomNumberGenerator
        RandomKey = System.Security.Cryptography.RandomNumberGenerator.Create()
        Dim RandomBytes(3) As Byte
        ' K is built from 401 draws (0 To 400 inclusive). Each draw reads 4 random bytes as a
        ' UInt32 and reduces it modulo Max(P1.Length - 1, 1) to pick an index into P10. For
        ' example, if P1.Length were 1 or 2, the modulus would be 1 and every draw would pick
        ' index 0.
        For I As Integer = 0 To 400
            RandomKey.GetBytes(RandomBytes)
            K = K & Me.P10(CInt(BitConverter.ToUInt32(RandomBytes, 0) Mod CUInt(Math.Max(Me.P1.Length - 1, 1))))
        Next

        'GENERAR PARAMETROS
        Dim LInfor As New cLicBase.cLServerInfo

        ' If the server parameters come back empty, generation stops. The message from LInfor is
        ' kept, or ErrGenRequest is used when that message is empty.
        Me.Param0 = LInfor.GetServerParameters(aCom, Mensaje)
        If cUtilCadena.IsNull(Me.Param0) Then
            Mensaje = IIf(cUtilCadena.IsNull(Mensaje), Me.ErrGenRequest, Mensaje)
            Return False
        End If
        ' Param0 is encrypted with its own pair of values, while Param1 to Param4 share a
        ' different pair.
        Me.Param0 = cUtilCr.Encrypt(Me.Param0, Me.P4, Me.P5, 2, Me.P30, cUtilCr.KeysizeValue.Size256)
        Dim tmp1 As Date = Date.Now
        ' This 14-digit timestamp is encrypted into Param1 and also sets FechaSolicitud, so both
        ' carry the same instant.
        Dim StrRequest As String = tmp1.ToString("yyyyMMddHHmmss")
        Me.Param1 = cUtilCr.Encrypt(StrRequest, "LICENSE-KEY-PLACEHOLDER-1", Me.P2, 2, Me.P30, cUtilCr.KeysizeValue.Size256)
        Me.Param2 = cUtilCr.Encrypt(K, "LICENSE-KEY-PLACEHOLDER-1", Me.P2, 2, Me.P30, cUtilCr.KeysizeValue.Size256)
        Me.Param3 = cUtilCr.Encrypt(RequestUser, "LICENSE-KEY-PLACEHOLDER-1", Me.P2, 2, Me.P30, cUtilCr.KeysizeValue.Size256)
        Me.Param4 = cUtilCr.Encrypt(RequestInfo, "LICENSE-KEY-PLACEHOLDER-1", Me.P2, 2, Me.P30, cUtilCr.KeysizeValue.Size256)

        'GENERAR XML CON PARAMETROS
        Dim FileRequest As String
        ' Each encrypted value has its double quotes doubled before being wrapped in quotes as an
        ' attribute; paramV is fixed at 2.
        FileRequest = "<solicitud" & _
                      " param0=""" & Me.Param0.Replace("""", """""") & """" & _
                      " param1=""" & Me.Param1.Replace("""", """""") & """" & _
                      " param2=""" & Me.Param2.Replace("""", """""") & """" & _
                      " param3=""" & Me.Param3.Replace("""", """""") & """" & _
                      " param4=""" & Me.Param4.Replace("""", """""") & """" & _
                      " paramV=""2""" & _
                      " />"
        ' Three layers are applied in order, so reading the request back requires removing the P1
        ' layer first and then the two earlier layers in reverse order.
        FileRequest = cUtilCr.Encrypt(FileRequest, "LICENSE-KEY-PLACEHOLDER-2", Me.P2, 2, Me.P30, cUtilCr.KeysizeValue.Size256)
        FileRequest = cUtilCr.Encrypt(FileRequest, "LICENSE-KEY-PLACEHOLDER-3", Me.P2, 2, Me.P30, cUtilCr.KeysizeValue.Size256)
        FileRequest = cUtilCr.Encrypt(FileRequest, Me.P1, Me.P2, 2, Me.P30, cUtilCr.KeysizeValue.Size256)

        pContenidoSolicitud = FileRequest

        Me.FechaSolicitud = New cALVAVEXFechaHora(StrRequest)
        Me.psolicitado = True
        Me.plicenciado = False

        Return True
    End Function
    ''' <summary>
    ''' Generates the request, writes pContenidoSolicitud to a text file under Path2tmpFiles whose
    ''' name carries the timestamp to the second, and returns the file's full path.
    ''' </summary>
    Public Function GenerarSolicitudYGuardarEnArchivo(ByVal aCom As cComunArea, ByVal RequestInfo As String, _
            ByVal RequestUser As String, ByVal Path2tmpFiles As String, _
            ByRef Mensaje As String) As String

        Call GenerarSolicitud(aCom:=aCom, RequestInfo:=RequestInfo, RequestUser:=RequestUser, Path2tmpFiles:=Path2tmpFiles, _
            Mensaje:=Mensaje)

        Dim NombreTmp As String
        NombreTmp = Path2tmpFiles & "/PLANReq" & Me.FechaSolicitud.ToString("yyyyMMddHHmmss") & ".txt"
        Dim FTmp As New IO.FileInfo(NombreTmp)
        ' The earlier file is deleted because AppendText appends to an existing file; otherwise a
        ' second generation in the same second would add to the old content.
        If FTmp.Exists Then FTmp.Delete()
        Dim MyFile As IO.StreamWriter

        MyFile = IO.File.AppendText(FTmp.FullName)
        MyFile.WriteLine(pContenidoSolicitud)
        MyFile.Flush()
        MyFile.Close()

        GenerarSolicitudYGuardarEnArchivo = FTmp.FullName

    End Function

    ''' <summary>
    ''' Runs in this order: generate and save the file, insert an empty row to obtain a new Id, then
    ''' upload the file into REQUEST of that row. If the upload fails, the new row is deleted so no
    ''' request row without content remains, and errors from that deletion are ignored.
    ''' </summary>
    Public Function GenerarSolicitudYGuardarEnBaseDeDatos(ByVal aCom As cComunArea, ByVal RequestInfo As String, _
            ByVal RequestUser As String, ByVal Path2tmpFiles As String, _
            ByRef Mensaje As String) As Boolean
        Dim RequestName As String

        RequestName = GenerarSolicitudYGuardarEnArchivo(aCom:=aCom, RequestInfo:=RequestInfo, RequestUser:=RequestUser, Path2tmpFiles:=Path2tmpFiles, _
            Mensaje:=Mensaje)

        Try
            If Not GenerarSolicitudVacia(aCom, Mensaje) Then Return False
            Me.FechaSolicitud = New cALVAVEXFechaHora(Me.Param1)
            Me.psolicitado = True
            Me.plicenciado = False
            ' Me.Id here is the value just assigned by GenerarSolicitudVacia, so the upload
            ' targets the new row.
            If Not aCom.BaseDatos.GuardarArchivo("SYS_VERSION", "REQUEST", "WHERE ID=" & cUtilCadena.SQL(Me.Id, True, -1), RequestName) Then
                Mensaje = Me.ErrSaveRequest
                Try
                    Call cLicRequest.BorrarSolicitud(aCom, Me.Id)
                Catch ex As Exception

                End Try
                Return False
            End If
        Catch ex As Exception
            Mensaje = Me.ErrSaveRequest
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Inserts a row with only FECHAINI set to the server's GETDATE() and stores the generated ID
    ''' in Me.Id, replacing any previous Id.
    ''' </summary>
    Public Function GenerarSolicitudVacia(ByVal aCom As cComunArea, ByRef Mensaje As String) As Boolean
        Try
            Dim Inserter As cQueryGen
            Inserter = aCom.BaseDatos.NewQueryGenerator
            Inserter.TipoOperacion = cQueryGen.eTipoOperacion.Insert
            Inserter.Table = "SYS_VERSION"
            Inserter.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("GETDATE"), "FECHAINI"))

            Inserter.DbgTipo = CDebugItem.eTipoCodigo.desarrollo
            Inserter.DbgInfo = "cLicRequest|GenerarSolicitudVacia"
            Me.Id = Inserter.Build_And_Execute_Insert_And_GetId("ID")
            Return True

        Catch ex As Exception
            Mensaje = Me.ErrSaveRequest
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes by numeric Id; CInt throws on a non-numeric string and database errors propagate, so
    ''' the result is True whenever no exception occurs.
    ''' </summary>
    Public Shared Function BorrarSolicitud(ByVal aCom As cComunArea, ByVal IdReq As String) As Boolean
        Dim Deleter As cQueryGen
        Deleter = aCom.BaseDatos.NewQueryGenerator
        Deleter.TipoOperacion = cQueryGen.eTipoOperacion.Delete
        Deleter.Table = "SYS_VERSION"

        Dim pId As New cQueryGen.cParam("PID", CInt(IdReq), cQueryGen.eTipoDato.Numero)
        Deleter.Parameters.Add(pId)
        Deleter.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Igual, pId))

        Deleter.DbgTipo = CDebugItem.eTipoCodigo.desarrollo
        Deleter.DbgInfo = "cLicRequest|BorrarSolicitud(id=" & IdReq & ")"
        Deleter.Build_And_Execute_Delete()
        Return True

    End Function

    ''' <summary>
    ''' Downloads REQUEST to a temporary file, reads it whole as text, and deletes the file before
    ''' returning the content. On a failed read it sets mensaje to ErrLoaddRequest.
    ''' </summary>
    Public Function StrSolicitud(ByVal aCom As cComunArea, ByVal Path2tmpFiles As String, ByRef mensaje As String) As String
        Dim RutaRequestTemp As String = Path2tmpFiles & "\" & Me.GetReqName()
        Dim FTmp As New IO.FileInfo(RutaRequestTemp)
        If FTmp.Exists Then FTmp.Delete()
        If Not aCom.BaseDatos.LeerArchivo("SYS_VERSION", "REQUEST", "WHERE ID=" & _
                cUtilCadena.SQL(Me.Id, True, -1), _
                RutaRequestTemp, -1) Then
            mensaje = Me.ErrLoaddRequest
            Return False
        End If
        Dim MyFile As IO.StreamReader
        Dim F As String
        MyFile = IO.File.OpenText(FTmp.FullName)
        F = MyFile.ReadToEnd
        MyFile.Close()
        FTmp.Delete()
        Return F
    End Function

    ''' <summary>
    ''' Stores the file at Ruta into RESPONSE. The RESPONSE IS NULL clause means a response already
    ''' loaded is not overwritten. FECHAFIN is stamped only when the save reports success.
    ''' </summary>
    Public Overridable Function CargarFicheroDeLicencia(ByVal aCom As cComunArea, ByVal Ruta As String, ByRef Mensaje As String) As Boolean
        Try
            If aCom.BaseDatos.GuardarArchivo("SYS_VERSION", "RESPONSE", "WHERE ID=" & cUtilCadena.SQL(Me.Id, True, -1) & " AND RESPONSE IS NULL", Ruta) Then
                Dim strSql As String
                strSql = "UPDATE SYS_VERSION SET FECHAFIN=GETDATE() WHERE ID=" & cUtilCadena.SQL(Me.Id, True, -1)
                aCom.BaseDatos.EjecutarComando(strSql)
            End If
            Return True
        Catch ex As Exception
            Mensaje = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Creates a new row first so the license has an Id to attach to. That row ends up with
    ''' FECHAINI and RESPONSE but no REQUEST.
    ''' </summary>
    Public Function CargarFicheroDeLicenciaSinSolicitud(ByVal aCom As cComunArea, ByVal Ruta As String, ByRef Mensaje As String) As Boolean
        Try
            If Not Me.GenerarSolicitudVacia(aCom, Mensaje) Then Return False
            Return Me.CargarFicheroDeLicencia(aCom:=aCom, Ruta:=Ruta, Mensaje:=Mensaje)
        Catch ex As Exception
            Mensaje = ex.Message
            Return False
        End Try
    End Function
End Class
