' Saves, reads, renames and clears a file attached to one field of a data record. Each call picks
' a backend from the CONFIG_FILE_STORAGE setting: a document store, a directory handler, a
' versioned directory handler or a Livelink handler, and by default the record's own binary
' column. Each field uses two columns: fColumnName holds the file name (ObjValor) and
' fColumnDatosName holds the content, and CreateColumn creates both. Successful uploads may check
' the stored size and clear the signature column. Assigning ObjValor or deleting the file resets
' MD5Hash and PrimeraCargaDelFichero, while the Modificar, Borrar and RutaFicheroTemporal state
' decides what IsNull reports.
Option Strict Off
Option Explicit On
Imports System.IO
Imports _Comunes

''' <summary>
''' Marked serializable, so its public fields (temp path, hash, flags, SavedDataLength) can travel
''' with the instance when it is serialized.
''' </summary>
<Serializable()> _
Public Class cDatoProcesoArchivo
    Inherits cDatoProceso


    ''' <summary>
    ''' Only IsNull reads this, and only when Modificar is True; a missing or zero-length file at
    ''' this path makes the value count as null.
    ''' </summary>
    Public RutaFicheroTemporal As String = String.Empty
    Public NombreFicheroTemporal As String = String.Empty
    ''' <summary>
    ''' Reset to empty whenever ObjValor is assigned or BorrarFichero completes without an
    ''' exception.
    ''' </summary>
    Public MD5Hash As String = String.Empty
    ''' <summary>
    ''' Set back to True by the same two events that clear MD5Hash.
    ''' </summary>
    Public PrimeraCargaDelFichero As Boolean = True


    '' Interno


    ' Este caso inserta o modifica datos en la ficha
    Protected pModificar As Boolean = False
    ''' <summary>
    ''' When True, IsNull reports null even though a file name is still set.
    ''' </summary>
    Protected pBorrar As Boolean = False
    ''' <summary>
    ''' Written only after a successful upload with CONFIG_SELECTOR_ARCHIVOS_COMPROBAR_ARCHIVO
    ''' enabled; it holds the byte count that ComprobarArchivo reports for the content column, and 0
    ''' or less raises an error message.
    ''' </summary>
    Public SavedDataLength As Integer = 0
    ''' <summary>
    ''' Gates BorrarDatosDeFirmaElectronica; while False that method returns True without touching
    ''' the database.
    ''' </summary>
    Public FirmaElectronica As Boolean = False

    Public Sub New(ByRef Com As cComunArea, ByVal aTipo As eTipoCampoformulario)
        MyBase.New(Com, aTipo)

    End Sub

    ''' <summary>
    ''' When True, IsNull also requires the temporary file to exist and be non-empty.
    ''' </summary>
    Public Property Modificar() As Boolean
        Get
            Return pModificar
        End Get
        Set(ByVal Value As Boolean)
            pModificar = Value
        End Set
    End Property

    Public Property Borrar() As Boolean
        Get
            Return pBorrar
        End Get
        Set(ByVal Value As Boolean)
            pBorrar = Value
        End Set
    End Property

    ''' <summary>
    ''' Uploads a file from disk. It rejects empty files, routes to the configured backend, and
    ''' after a success clears signature data and, if enabled, checks the stored size. Failures are
    ''' reported through TrataError and returned as False rather than thrown.
    ''' </summary>
    Public Function SubirFichero(ByVal RutaFichero As String) As Boolean
        Dim i As Boolean = False

        ' Indentifica una salvaguarda de datos
        Dim Nombre As String = String.Empty
        ' Nombre serves only as context for the trace and error messages in this overload.
        If Not (Me.ObjValor Is Nothing) Then
            Nombre = CStr(Me.ObjValor)
        End If
        ' FileInfo.Length throws if the file does not exist, and this runs before the Try, so
        ' RutaFichero must name an existing file or the exception reaches the caller.
        Dim FI As New IO.FileInfo(RutaFichero)
        Dim mytam As String = FI.Length.ToString
        ' Trace text such as " Nombre=a.pdf Tam=1024 [T].[DOC] WHERE [ID]=7"; it shows the name
        ' column, not the content column.
        Dim MiMsg As String = " Nombre=" & Nombre _
            & " Tam=" & mytam _
            & " [" & Me.TablaDatos & "].[" & fColumnName & "] WHERE [" & Me.NombreIdColumn & "]=" & Me.IdRegistroDatos
        Log("cDatoProcesoArchivo.Subirfichero.Ruta.Inicio:" & MiMsg, "TRAZA")

        ' This one setting enables both the early empty-file rejection and the check of the stored
        ' size after saving.
        Dim mComprobarArchivo As Boolean = MiCom.Habilitado("CONFIG_SELECTOR_ARCHIVOS_COMPROBAR_ARCHIVO")


        'Si la opcion de comprabar existe y tiene una longitud de 0 bytes 
        ' evitamos todas las opciones (se descarta el archivo)
        If mComprobarArchivo AndAlso FI.Length <= 0 Then
            TrataError(MiCom.GetWord("¬El archivo está vacío o es de tamaño 0"), "SubirFichero." & Nombre, "", False)

            'No se salva el archivo.
            Return False
        End If


        Try


            ' Unlike the check above, this one runs whatever the setting says, so a zero-length
            ' file is rejected in every storage mode.
            If FI.Length <= 0 Then
                TrataError(MiCom.GetWord("¬El archivo está vacío o es de tamaño 0"), "SubirFichero." & Nombre, "", False)
                Return False
            End If

            ' Depende de la configuración
            ' Por defecto se graban en la propia BD

            Select Case MiCom.Get_ConfigValue2("CONFIG_FILE_STORAGE")
                ' The document is keyed by IdentifDocumento. The size check is turned off because
                ' the content is not written to this record's content column.
                Case "UFDOC"
                    Dim Doc As New cUFDocumentum(MiCom)
                    Dim lastver As String = String.Empty
                    i = Doc.SubirFichero(RutaFichero, Me.IdentifDocumento, lastver)
                    mComprobarArchivo = False
                ' Same key and same reason for disabling the size check as the UFDOC branch.
                Case "RUTADIR"
                    Dim Doc As New cDatoProcesoArchivo_FileHandle(MiCom)
                    Dim lastid As String = String.Empty
                    i = Doc.SubirFichero(RutaFichero, Me.IdentifDocumento, lastid)
                    mComprobarArchivo = False
                ' The size check stays as configured here, so after the handler saves,
                ' ComprobarArchivo still reads this record's content column. The handler gets
                ' table, content column, WHERE clause, id column, id and file name, and a fixed
                ' literal in place of the document key.
                Case "RUTADIRV2"

                    'implementa subprocedimiento para el tema de los versionados

                    Dim lastid As String = String.Empty
                    Nombre = Me.ObjValor
                    Dim D2 As New cDatoProcesoArchivo_FileHandle_V2_(MiCom, Me.TablaDatos, Me.fColumnDatosName, " WHERE " & Me.NombreIdColumn & "=" & _Comunes.cUtilCadena.SQL(Me.IdRegistroDatos, Not IsNumeric(Me.IdRegistroDatos)) _
                                                                     , Me.NombreIdColumn, Me.IdRegistroDatos, Nombre)

                    i = D2.SubirFichero(RutaFichero, "NO_SE_USA", lastid)
                ' Reads the whole file into memory and hands it to the buffer overload, which
                ' routes it to the Livelink handler. The signature clearing and size check below
                ' therefore run here, not in that overload.
                Case "BBVALIVELINK"
                    Dim fs = New FileStream(FI.FullName, FileMode.Open, FileAccess.Read)

                    ' Upper bound is Length - 1, so a 1024-byte file gives indexes 0 to 1023.
                    Dim buffer As Byte()
                    '
                    ' Fix the size of the temp buffer to be the length of the file.
                    ReDim buffer(CInt(fs.Length) - 1)

                    fs.Read(buffer, 0, fs.Length)
                    fs.Close()

                    i = Me.SubirFichero(buffer)


                ' Default storage writes the file into the content column of the matching row. The
                ' last argument to cUtilCadena.SQL asks it to quote only non-numeric ids, so id 7
                ' gives " WHERE ID=7".
                Case Else

                    i = BaseDatos.GuardarArchivo(Me.TablaDatos, Me.fColumnDatosName, " WHERE " & Me.NombreIdColumn & "=" & _Comunes.cUtilCadena.SQL(Me.IdRegistroDatos, Not IsNumeric(Me.IdRegistroDatos)), RutaFichero)
            End Select

            Me.Log("cDatoProcesoArchivo.Subirfichero.Ruta.Fin:" & MiMsg, "TRAZA")

            ' Signature data is cleared only after a successful save, and before the size check;
            ' its own return value is ignored.
            If i Then
                Me.BorrarDatosDeFirmaElectronica()
                ' If the stored size comes back 0 or less, an error is reported but i stays True,
                ' so the method still returns True.
                If mComprobarArchivo Then
                    ' Comprobamos la cantidad de datos salvada
                    Me.SavedDataLength = Me.BaseDatos.ComprobarArchivo( _
                        Me.TablaDatos, Me.fColumnDatosName, _
                        " WHERE " & Me.NombreIdColumn & "=" & _Comunes.cUtilCadena.SQL(Me.IdRegistroDatos, Not IsNumeric(Me.IdRegistroDatos)), -1)
                    Me.Log("cDatoProcesoArchivo.Subirfichero.Ruta.Comprobar: " & MiMsg _
                    & " SavedData=" & CStr(Me.SavedDataLength), "TRAZA")
                    If Me.SavedDataLength <= 0 Then
                        TrataError(MiCom.GetWord("¬El archivo está vacío o es de tamaño 0"), "SubirFichero." & Nombre, "", False)
                    End If
                End If
            Else
                ' Any backend returning False ends here with a generic message.
                TrataError(MiCom.GetWord("¬No se ha podido cargar el archivo ") _
                   , "SubirFichero." & Nombre, "", False)
            End If
            Return i
        Catch ex As Exception
            ' Exceptions from the backends or the check become a logged error and a False result.
            TrataError(ex, "SubirFichero." & Nombre)
            Return False
        End Try
    End Function '' Subir Fichero


    ''' <summary>
    ''' Esta función SUSTITUYE a la anterior.
    ''' Sube un archivo cuyo contenido viene en un array de bytes.
    ''' </summary>
    ''' <param name="Buffer">Contenido del archivo a guardar.</param>
    ''' <returns>True si la operación OK.</returns>
    Public Function SubirFichero(ByRef Buffer() As Byte) As Boolean
        ' Buffer variant. Only the default branch reaches the closing trace and size check.
        ' RUTADIR, RUTADIRV2 and BBVALIVELINK return the handler's result directly, and UFDOC
        ' leaves i False. This overload never clears signature data itself.
        Dim i As Boolean = False

        ' Indentifica una salvaguarda de datos
        Dim Nombre As String = String.Empty

        ' Everything runs inside the Try here, so a Nothing buffer is reported through TrataError
        ' and returns False instead of throwing.
        Try
            If Not (Me.ObjValor Is Nothing) Then
                Nombre = CStr(Me.ObjValor)
            End If

            Dim mytam As String = CStr(Buffer.Length)
            Dim MiMsg As String = " Nombre=" & Nombre _
                & " Tam=" & mytam _
                & " [" & Me.TablaDatos & "].[" & fColumnName & "] WHERE [" & Me.NombreIdColumn & "]=" & Me.IdRegistroDatos
            Log("cDatoProcesoArchivo.Subirfichero.Buffer.Inicio:" & MiMsg, "TRAZA")

            Dim mComprobarArchivo As Boolean = MiCom.Habilitado("CONFIG_SELECTOR_ARCHIVOS_COMPROBAR_ARCHIVO")

            '' Si la opcíon de comprabar existe y tiene una longitud de 0 bytes 
            'Evitamos todas las opciones (se descarta el archivo)
            If mComprobarArchivo AndAlso Buffer.Length <= 0 Then
                TrataError(MiCom.GetWord("¬El archivo está vacío o es de tamaño 0"), "SubirFichero." & Nombre, "", False)

                'No se salva el archivo.
                Return False
            End If


            Select Case MiCom.Get_ConfigValue2("CONFIG_FILE_STORAGE")
                ' Nothing runs for UFDOC, so i stays False and the caller gets the "could not
                ' load" message and False.
                Case "UFDOC"
                ' NO IMPLEMENTADO
                Case "RUTADIR"
                    Dim lastid As String = String.Empty
                    Dim Doc As New cDatoProcesoArchivo_FileHandle(MiCom)
                    Return Doc.SubirFichero(Buffer, Me.IdentifDocumento, lastid)
                ' Built with the same arguments as the path overload's RUTADIRV2 branch; its
                ' result is returned without the size check.
                Case "RUTADIRV2"


                    'implementa subprocedimiento para el tema de los versionados

                    Dim lastid As String = String.Empty
                    Nombre = Me.ObjValor
                    Dim D2 As New cDatoProcesoArchivo_FileHandle_V2_(MiCom, Me.TablaDatos, Me.fColumnDatosName, " WHERE " & Me.NombreIdColumn & "=" & _Comunes.cUtilCadena.SQL(Me.IdRegistroDatos, Not IsNumeric(Me.IdRegistroDatos)) _
                                                                     , Me.NombreIdColumn, Me.IdRegistroDatos, Nombre)

                    Return D2.SubirFichero(Buffer, "NO_SE_USA", lastid)

                ' The path overload also lands here for BBVALIVELINK after reading the file into
                ' memory.
                Case "BBVALIVELINK"

                    Dim lastid As String = String.Empty

                    Nombre = Me.ObjValor

                    ' When ObjValor is empty by cUtilCadena.IsNull, the inherited Nombre is used
                    ' as the file name for the Livelink handler.
                    If _Comunes.cUtilCadena.IsNull(Nombre) Then Nombre = Me.Nombre

                    Dim D2 As New cDatoProcesoArchivo_FileHandle_DORNETECLivelink(MiCom, Me.TablaDatos, Me.fColumnDatosName, " WHERE " & Me.NombreIdColumn & "=" & _Comunes.cUtilCadena.SQL(Me.IdRegistroDatos, Not IsNumeric(Me.IdRegistroDatos)) _
                                                                     , Me.NombreIdColumn, Me.IdRegistroDatos, Nombre)

                    Return D2.SubirFichero(Buffer, "NO_SE_USA", lastid)

                Case Else
                    ' Same WHERE clause as the path overload, but the bytes are written instead of
                    ' a file path.
                    i = BaseDatos.GuardarArchivo(Me.TablaDatos, Me.fColumnDatosName, " WHERE " & Me.NombreIdColumn & "=" & _Comunes.cUtilCadena.SQL(Me.IdRegistroDatos, Not IsNumeric(Me.IdRegistroDatos)), Buffer)
            End Select

            Me.Log("cDatoProcesoArchivo.Subirfichero.Buffer.Fin:" & MiMsg, "TRAZA")

            If i Then
                If mComprobarArchivo Then
                    ' Comprobamos la cantidad de datos salvada
                    Me.SavedDataLength = Me.BaseDatos.ComprobarArchivo( _
                        Me.TablaDatos, Me.fColumnDatosName, _
                        " WHERE " & Me.NombreIdColumn & "=" & _Comunes.cUtilCadena.SQL(Me.IdRegistroDatos, Not IsNumeric(Me.IdRegistroDatos)), -1)
                    Me.Log("cDatoProcesoArchivo.Subirfichero.Buffer.Comprobar: " & MiMsg _
                    & " SavedData=" & CStr(Me.SavedDataLength), "TRAZA")
                    If Me.SavedDataLength <= 0 Then
                        TrataError(MiCom.GetWord("¬El archivo está vacío o es de tamaño 0"), "SubirFichero." & Nombre, "", False)
                    End If
                End If
            Else
                TrataError(MiCom.GetWord("¬No se ha podido cargar el archivo ") _
                   , "SubirFichero." & Nombre, "", False)
            End If
            Return i
        Catch ex As Exception
            ' The error context omits the file name, unlike the path overload.
            TrataError(ex, "SubirFichero")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Renames the attached file by updating only the name column; the content column is left
    ''' untouched. ObjValor is set first, so if the update throws, the in-memory name has already
    ''' changed while the database keeps the old one.
    ''' </summary>
    Public Function CambiarNombre(ByVal aNombre As String) As Boolean
        Try
            Me.ObjValor = aNombre
            Dim Q As cQueryGen = Me.NewQueryGen
            Q.TipoOperacion = cQueryGen.eTipoOperacion.eUpdate
            Q.Table = Me.TablaDatos
            Q.Values.Add(New cQueryGen.cParam2Insert("PN", aNombre, cQueryGen.eTipoDato.Str, Me.fColumnName))
            Dim pId As cQueryGen.cParam = Nothing
            ' The id parameter is typed from its text: "12" becomes Int 12, "A1" stays a string.
            ' An id too large for CInt throws and ends in the Catch.
            If IsNumeric(Me.IdRegistroDatos) Then
                pId = New cQueryGen.cParam("PIDVAL", CInt(Me.IdRegistroDatos), cQueryGen.eTipoDato.Int)
            Else
                pId = New cQueryGen.cParam("PIDVAL", CStr(Me.IdRegistroDatos), cQueryGen.eTipoDato.Str)
            End If
            Q.Parameters.Add(pId)
            ' The update is limited to the row whose id column equals the parameter, so only this
            ' record is renamed.
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(Me.NombreIdColumn, cQueryGen.eTipoCond.Equal, pId))

            Q.DbgTipo = CDebugItem.eTipoCodigo.Updates
            Q.DbgInfo = Me.DbgInfo("CambiarNombre", Me.fColumnName)

            Q.Build_And_Execute_Update()

            Return True
        Catch ex As Exception
            TrataError(ex, "CambiarNombre")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the companion column named fColumnName plus "FIRMA" to NULL, so field DOC clears
    ''' DOCFIRMA. Both upload paths and BorrarFichero call it after a success.
    ''' </summary>
    Public Function BorrarDatosDeFirmaElectronica() As Boolean
        If Not FirmaElectronica Then Return True
        Try
            Dim Q As cQueryGen = Me.NewQueryGen
            Q.TipoOperacion = cQueryGen.eTipoOperacion.eUpdate
            Q.Table = Me.TablaDatos
            ' Passing DBNull.Value writes SQL NULL rather than an empty string.
            Q.Values.Add(New cQueryGen.cParam2Insert("F", DBNull.Value, cQueryGen.eTipoDato.Str, Me.fColumnName & "FIRMA"))
            Dim pId As cQueryGen.cParam = Nothing
            If IsNumeric(Me.IdRegistroDatos) Then
                pId = New cQueryGen.cParam("PIDVAL", CInt(Me.IdRegistroDatos), cQueryGen.eTipoDato.Int)
            Else
                pId = New cQueryGen.cParam("PIDVAL", CStr(Me.IdRegistroDatos), cQueryGen.eTipoDato.Str)
            End If
            Q.Parameters.Add(pId)

            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(Me.NombreIdColumn, cQueryGen.eTipoCond.Equal, pId))

            Q.DbgTipo = CDebugItem.eTipoCodigo.Updates
            Q.DbgInfo = Me.DbgInfo("BorrarDatosDeFirmaElectronica", Me.fColumnName)

            Q.Build_And_Execute_Update()

            Return True
        Catch ex As Exception
            TrataError(ex, "BorrarDatosDeFirmaElectronica")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the stored content to Rutafichero. Here the setting is upper-cased and trimmed before
    ''' matching, unlike the other methods, so a value like " rutadir" matches here but falls to the
    ''' default branch elsewhere.
    ''' </summary>
    Public Function ExtractFichero(ByVal Rutafichero As String) As Boolean
        Try

            ' Depende de la configuración
            ' Por defecto se graban en la propia BD
            Select Case MiCom.Get_ConfigValue2("CONFIG_FILE_STORAGE").ToUpper.Trim
                Case "UFDOC"
                    Dim Doc As New cUFDocumentum(MiCom)
                    Dim lastver As String = String.Empty
                    Return Doc.BajarFichero(Rutafichero, Me.IdentifDocumento, lastver)
                Case "RUTADIR"
                    Dim lastver As String = String.Empty
                    Dim Doc As New cDatoProcesoArchivo_FileHandle(MiCom)
                    Return Doc.BajarFichero(Rutafichero, Me.IdentifDocumento, lastver)
                Case "RUTADIRV2"
                    'implementa subprocedimiento para el tema de los versionados
                    Dim lastver As String = String.Empty
                    ' The versioned handler needs the file name from ObjValor; without one the
                    ' method returns False and logs no error.
                    If ObjValor Is Nothing Then Return False

                    Dim pvar As String = ObjValor.ToString
                    Dim D2 As New cDatoProcesoArchivo_FileHandle_V2_(MiCom, Me.TablaDatos, Me.fColumnDatosName, " WHERE " & Me.NombreIdColumn & "=" & _Comunes.cUtilCadena.SQL(Me.IdRegistroDatos, Not IsNumeric(Me.IdRegistroDatos)) _
                                                                    , Me.NombreIdColumn, Me.IdRegistroDatos, pvar)

                    Return D2.BajarFichero(Rutafichero, "NO_SE_USA", lastver)

                Case "BBVALIVELINK"
                    Dim lastver As String = String.Empty

                    If ObjValor Is Nothing Then Return False
                    Dim pvar As String = ObjValor.ToString

                    Dim D2 As New cDatoProcesoArchivo_FileHandle_DORNETECLivelink(MiCom, Me.TablaDatos, Me.fColumnDatosName, " WHERE " & Me.NombreIdColumn & "=" & _Comunes.cUtilCadena.SQL(Me.IdRegistroDatos, Not IsNumeric(Me.IdRegistroDatos)) _
                                                                    , Me.NombreIdColumn, Me.IdRegistroDatos, pvar)

                    ' Unlike the versioned branch, the Livelink download is given the real
                    ' IdentifDocumento as the key.
                    Return D2.BajarFichero(Rutafichero, Me.IdentifDocumento, lastver)

                Case Else
                    ' Objetivo del test: Borrar el archivo antes de extraerlo
                    ' para evitar en algunos casos, errores del tipo: El archivo
                    ' esta siendo utilizado por otro proceso
                    Dim FI As New FileInfo(Rutafichero)
                    ' Only an existing .xml destination is deleted beforehand; files with other
                    ' extensions are left for LeerArchivo to handle.
                    If FI.Exists And (FI.Extension.ToLower = ".xml") Then
                        FI.Delete()
                    End If

                    Dim pIdStr = " WHERE " & Me.NombreIdColumn & "=" & _Comunes.cUtilCadena.SQL(Me.IdRegistroDatos, Not IsNumeric(Me.IdRegistroDatos))

                    ' The extension comes from the path and not from disk, so FI still gives it
                    ' after the delete above.
                    If BaseDatos.LeerArchivo(Me.TablaDatos, Me.fColumnDatosName, pIdStr, Rutafichero) Then
                        ' Si el fichero es XML
                        '   Cambiamos a utf-8 la codificación
                        If FI.Extension.ToLower = ".xml" Then
                            Me.Aux_NiapaCambiarEncodingXML(Rutafichero)
                        End If
                        Return True
                    End If
                    ' False when LeerArchivo fails; nothing is reported through TrataError in this
                    ' case.
                    Return False
            End Select

        Catch ex As Exception
            TrataError(ex, "ExtractFichero")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the file, reloads its InnerXml into a fresh document and saves it back over the same
    ''' path. XmlResolver is set to Nothing on both documents, so external references are not
    ''' fetched. Any error is swallowed, which leaves the extracted file as it was and
    ''' ExtractFichero still returning True.
    ''' </summary>
    Private Sub Aux_NiapaCambiarEncodingXML(ByVal aFile As String)
        Try
            ' Cargamos el archivo
            Dim d1 As New System.Xml.XmlDocument
            d1.XmlResolver = Nothing
            d1.Load(aFile)
            Dim xml1 As String = d1.InnerXml
            ' Cregamos un nuevo documento a partir del xml del archivo
            Dim d2 As New System.Xml.XmlDocument
            d2.XmlResolver = Nothing
            d2.LoadXml(xml1)
            ' Grabamos el archivo
            d2.Save(aFile)
        Catch ex As Exception

        End Try
    End Sub

    Public ReadOnly Property fColumnDatosName() As String
        Get
            ' The default is the field column plus "DATOS", e.g. DOC gives DOCDATOS. The advanced
            ' property file_datacolumnname overrides it. CreateColumn creates this same name.
            Dim Ret As String = Me.fColumnName & "DATOS"
            ' When no catalog field is found, the default name built above stands.
            Dim mCampo As cCatalogProcesoCampo = Me.IntentaEncontrarElCampo
            If Not mCampo Is Nothing Then
                Ret = mCampo.PropiedadesAvanzadas.ItemValueSTR("file_datacolumnname", Ret)
            End If
            Return Ret
        End Get
    End Property

    ''' <summary>
    ''' Deletes the attached file in the configured backend; the default branch sets both the name
    ''' and content columns to NULL in one update. On success the signature column is cleared too.
    ''' The hash and first-load flag are reset even when aOK is False, but ObjValor in memory is not
    ''' changed.
    ''' </summary>
    Public Function BorrarFichero() As Boolean
        Try
            Dim aOK As Boolean = False


            ' RUTADIR -> Es para que en lugar de almacenar los datos en Database,
            '      los almacene en un directorio propio de la ficha.

            Select Case Me.MiCom.Get_ConfigValue2("CONFIG_FILE_STORAGE")
                Case "UFDOC"
                    Dim Doc As New cUFDocumentum(MiCom)
                    Dim lastver As String = String.Empty
                    aOK = Doc.EliminarFichero(Me.IdentifDocumento, lastver)
                Case "RUTADIR"
                    Dim Doc As New cDatoProcesoArchivo_FileHandle(MiCom)
                    Dim lastid As String = String.Empty
                    aOK = Doc.EliminarFichero(Me.IdentifDocumento, lastid)
                Case "RUTADIRV2"
                    'implementa subprocedimiento para el tema de los versionados
                    Dim lastid As String = String.Empty
                    ' Unlike the upload and download branches, the versioned handler is given an
                    ' empty file name here.
                    Dim D2 As New cDatoProcesoArchivo_FileHandle_V2_(MiCom, Me.TablaDatos, Me.fColumnDatosName, " WHERE " & Me.NombreIdColumn & "=" & _Comunes.cUtilCadena.SQL(Me.IdRegistroDatos, Not IsNumeric(Me.IdRegistroDatos)) _
                                                                     , Me.NombreIdColumn, Me.IdRegistroDatos, lastid)
                    Dim lastver As String = String.Empty
                    aOK = D2.EliminarFichero(Me.IdentifDocumento, lastver)

                Case "BBVALIVELINK"

                    Dim lastid As String = String.Empty

                    Dim D2 As New cDatoProcesoArchivo_FileHandle_DORNETECLivelink(MiCom, Me.TablaDatos, Me.fColumnDatosName, " WHERE " & Me.NombreIdColumn & "=" & _Comunes.cUtilCadena.SQL(Me.IdRegistroDatos, Not IsNumeric(Me.IdRegistroDatos)) _
                                                                     , Me.NombreIdColumn, Me.IdRegistroDatos, lastid)
                    Dim lastver As String = String.Empty
                    aOK = D2.EliminarFichero(Me.IdentifDocumento, lastver)


                Case Else
                    Dim Q As cQueryGen = Me.NewQueryGen
                    Q.TipoOperacion = cQueryGen.eTipoOperacion.eUpdate
                    Q.Table = Me.TablaDatos
                    ' Both columns are nulled in the same update, so the name and content cannot
                    ' be left out of step by this branch.
                    Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull(), Me.fColumnName))
                    Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull(), Me.fColumnDatosName))

                    Dim pId As cQueryGen.cParam = Nothing
                    If IsNumeric(Me.IdRegistroDatos) Then
                        pId = New cQueryGen.cParam("PIDVAL", CInt(Me.IdRegistroDatos), cQueryGen.eTipoDato.Int)
                    Else
                        pId = New cQueryGen.cParam("PIDVAL", CStr(Me.IdRegistroDatos), cQueryGen.eTipoDato.Str)
                    End If

                    Q.Parameters.Add(pId)
                    Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(Me.NombreIdColumn, cQueryGen.eTipoCond.Equal, pId))

                    Q.DbgTipo = CDebugItem.eTipoCodigo.Updates
                    Q.DbgInfo = Me.DbgInfo("BorrarFichero", Me.fColumnName)

                    Q.Build_And_Execute_Update()
                    aOK = True
            End Select
            If aOK Then
                Me.BorrarDatosDeFirmaElectronica()
            End If
            Me.MD5Hash = String.Empty
            Me.PrimeraCargaDelFichero = True
            Return aOK
        Catch ex As Exception
            TrataError(ex, "BorrarFichero")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks run in this order: DBNull or Nothing, an empty name, the Borrar flag, then the
    ''' temporary file when Modificar is set. For example, name "a.pdf" with Modificar True and a
    ''' 0-byte temp file gives True.
    ''' </summary>
    Public Overrides ReadOnly Property IsNull() As Boolean
        Get
            If Me.ObjValor Is DBNull.Value Or ObjValor Is Nothing Then
                IsNull = True
            Else
                If _Comunes.cUtilCadena.IsNull(CStr(Me.ObjValor)) Then
                    IsNull = True
                ElseIf Borrar Then
                    IsNull = True
                Else
                    If Me.Modificar Then
                        Dim mFileInfo As New IO.FileInfo(Me.RutaFicheroTemporal)
                        If Not mFileInfo.Exists Then
                            IsNull = True
                            Exit Property
                        Else
                            If mFileInfo.Length <= 0 Then
                                IsNull = True
                                Exit Property
                            End If
                        End If
                    End If
                    IsNull = False
                End If
            End If
        End Get
    End Property ' Is Null

    ''' <summary>
    ''' Equality is left entirely to the base class.
    ''' </summary>
    Default Public Overrides ReadOnly Property EsIgualQue(ByVal Obj As Object) As Boolean
        Get
            EsIgualQue = MyBase.EsIgualQue(Obj)
        End Get
    End Property

    Public Overrides Function Add2SQLCamposVista(ByVal Q As cQueryGen, ByVal aCampo As cCatalogProcesoCampo, ByVal aAliasAs As String) As cQueryGen.cExp
        Return MyBase.Add2SQLCamposVista(Q, aCampo, aAliasAs)
    End Function

    ''' <summary>
    ''' Trims the name and doubles single quotes, so " O'Neil.pdf " becomes 'O''Neil.pdf' with
    ''' AniadirComillas. A null value gives NULL in that mode and an empty string otherwise.
    ''' </summary>
    Public Overrides ReadOnly Property SQlValue(ByVal Modo As eModoSqlValue) As String
        Get
            If Me.ObjValor Is DBNull.Value Or ObjValor Is Nothing Then
                Return IIf(Modo = eModoSqlValue.AniadirComillas, "NULL", "")
            Else
                If Modo = eModoSqlValue.AniadirComillas Then
                    Return "'" & Me.ObjValor.ToString.Trim.Replace("'", "''") & "'"
                Else
                    Return Me.ObjValor.ToString.Trim.Replace("'", "''")
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' A null value becomes a NULL expression for the column; any other value becomes an untrimmed
    ''' string parameter with an empty parameter name.
    ''' </summary>
    Public Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As cQueryGen.cParam2Insert
        Get
            If Me.ObjValor Is DBNull.Value Or ObjValor Is Nothing Then
                Return New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull(), NbColumn)
            Else
                Return New cQueryGen.cParam2Insert("", Me.ObjValor.ToString, cQueryGen.eTipoDato.Str, NbColumn)
            End If
        End Get
    End Property ' VALUES para inserts

    ''' <summary>
    ''' Trimmed name, or an empty string for DBNull or Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property XMLValue() As String
        Get
            If Me.ObjValor Is DBNull.Value Or ObjValor Is Nothing Then
                XMLValue = ""
            Else
                Return Me.ObjValor.ToString.Trim
            End If
        End Get
    End Property

    ''' <summary>
    ''' There is no null check here; a DBNull value yields an empty string, because DBNull.ToString
    ''' returns one.
    ''' </summary>
    Public Overrides ReadOnly Property pObj2JSvalue() As Object
        Get
            Return Me.ObjValor.ToString.Trim
        End Get
    End Property

    ''' <summary>
    ''' Builds the backend key from table, column, id column and id, then strips spaces and
    ''' brackets. For example, table "[T1]", column DOC, id column ID and id 7 give "T1-DOC-ID-7". A
    ''' non-empty NbTablaOriginal replaces the table part.
    ''' </summary>
    Public Overridable Function IdentifDocumento() As String
        Dim m As String = Me.TablaDatos
        If Not _Comunes.cUtilCadena.IsNull(Me.NbTablaOriginal) Then m = Me.NbTablaOriginal
        Return (m & "-" & Me.fColumnName & "-" & Me.NombreIdColumn & "-" & Me.IdRegistroDatos).Replace(" ", "").Replace("[", "").Replace("]", "")

    End Function

    ''' <summary>
    ''' Values are compared before assignment, so the changed mark is set only on a real difference.
    ''' The hash and first-load flag are reset even when the same value is assigned again.
    ''' </summary>
    Public Overrides Property ObjValor() As Object
        Get
            Return MyBase.ObjValor
        End Get
        Set(ByVal Value As Object)

            If Me.pObj2Compare(pObjValor) <> Me.pObj2Compare(Value) Then
                Me.Marcar_HaCambiado()
            End If
            pObjValor = Value
            PrimeraCargaDelFichero = True
            MD5Hash = String.Empty
        End Set
    End Property

    ''' <summary>
    ''' Adds the name column and the binary content column to pMiFormulario.TablaDatos. The name
    ''' column type falls back to VARCHAR(255) when TipoSQL is empty; a type without a parenthesized
    ''' length gets "(255)" appended, so "NVARCHAR" becomes "NVARCHAR(255)" and "NVARCHAR(100)" is
    ''' kept as is.
    ''' </summary>
    Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, ByVal MiTabla As String, ByVal noseusa As Integer, ByVal Null As Boolean) As Boolean
        Dim s As String = MiTipoDato.TipoSQL
        If _Comunes.cUtilCadena.IsNull(s) Then
            s = BaseDatos.Declare_VARCHAR_Column(255)
        End If
        If Not s Like "*(*)" Then
            s = s + "(255)"
        End If
        BaseDatos.AddColumn(Me.pMiFormulario.TablaDatos, Me.fColumnName, s, Null)
        ' The content column name comes from fColumnDatosName, so it matches whatever the read and
        ' write paths use, including a file_datacolumnname override.
        BaseDatos.AddColumn(Me.pMiFormulario.TablaDatos, Me.fColumnDatosName, BaseDatos.Declare_BINARY_Column, Null)
        Return True
    End Function
End Class
