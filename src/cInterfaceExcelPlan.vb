Imports _Comunes

Public Class cInterfaceExcelPlan
    Inherits cClaseBaseConCCom
    ''' <summary>
    ''' Option names looked up through MiCom.GetOpcionValue; the first holds a comma-separated list
    ''' of allowed characters, and the second holds a connection string containing the
    ''' {FICHERO_CARGA} placeholder.
    ''' </summary>
    Protected Const EXCEL2PLAN_CARACTERESVALIDOS As String = "EXCEL2PLAN_CARACTERESVALIDOS"
    Protected Const EXCEL2PLAN_CADENACONEXIONEXCEL As String = "EXCEL2PLAN_CADENACONEXIONEXCEL"
    ''' <summary>
    ''' Message keys passed through MiCom.GetWord before reaching TrataError.
    ''' </summary>
    Protected Const ErrorAlProcesarElExcel As String = "¬Se produjo un error al procesar el excel."
    Protected Const ErrCompruebe As String = "¬Compruebe que el excel tiene el formato adecuado"
    Protected Const ErrFicheroNoExiste As String = "¬El fichero no existe o está vacio"
    Protected Const ErrRegistroNoExiste As String = "¬El registro indicado no contiene datos"
    Protected Const ErrFormularioNoExiste As String = "¬El formulario no existe o no ha podido cargarse "
    Protected Const ErrCampoNoExiste As String = "¬El campo no existe"
    Protected Const ErrCampoNoEsArchivo As String = "¬El campo no es un selector de archivos"
    Protected Const ErrorAlRecuperarElArchivo As String = "¬Error al recuperar el archivo"
    Protected Const ErrorNoSeHaEncontradoElFicheroEn As String = "¬El fichero no existe en la ruta indicada"
    Protected pRutaTmpFiles As String
    ''' <summary>
    ''' Replaced by the caller's instance in the constructor, so the caller and this class share the
    ''' same settings object.
    ''' </summary>
    Protected pInfo As New cExcel2PlanInfo
    ''' <summary>
    ''' Path of the temporary copy of the workbook; BorrarExcel deletes whatever file it names.
    ''' </summary>
    Public RutaExcel As String = String.Empty
    Public ReadOnly Property IDRegistroLeerFichero() As Integer
        Get
            ' The stored id text is converted implicitly to Integer on return.
            Return pInfo.IdRegistroLeerFichero
        End Get
    End Property
    Public ReadOnly Property IDRegistroImportarDatos() As Integer
        Get
            Return pInfo.IdRegistroImportarDatos
        End Get
    End Property
    Public ReadOnly Property HojaExcel() As String
        Get
            Return pInfo.EXHojaExcel
        End Get
    End Property
    Public ReadOnly Property ColumnasExcel() As String
        Get
            Return pInfo.ExColumnasExcel
        End Get
    End Property
    Public ReadOnly Property SPParaImportar() As String
        Get
            Return pInfo.ExSPImportar
        End Get
    End Property
    Public Property NumFilasALeer() As Integer
        Get
            Return pInfo.NumFilas
        End Get
        Set(ByVal value As Integer)
            pInfo.NumFilas = value
        End Set
    End Property
    Public Property ComenzarPorFila() As Integer
        Get
            ' The settings object stores a zero-based row index and this property works one-based:
            ' setting 3 stores 2, so GuardarDatos starts at Rows(2), the third returned row.
            Return pInfo.ComenzarPorFila + 1
        End Get
        Set(ByVal value As Integer)
            pInfo.ComenzarPorFila = value - 1
        End Set
    End Property
    Public Property FilaCabecera() As Integer
        Get
            Return pInfo.FilaCabecera
        End Get
        Set(ByVal value As Integer)
            pInfo.FilaCabecera = value
        End Set
    End Property
    Public Property UltimaColumna() As String
        Get
            Return pInfo.UltimaColumna
        End Get
        Set(ByVal value As String)
            pInfo.UltimaColumna = value
        End Set
    End Property
    Public Property NumFilasCortarLectura() As Integer
        Get
            Return pInfo.FilasCortarLectura
        End Get
        Set(ByVal value As Integer)
            pInfo.FilasCortarLectura = value
        End Set
    End Property

    ''' <summary>
    ''' Counters updated by GuardarDatos. FilasEnBlanco counts consecutive blank rows and drives the
    ''' stop condition there.
    ''' </summary>
    Public FilasLeidas As Integer = 0
    Public FilasConError As Integer = 0
    Public FilasEnBlanco As Integer = 0

    ''' <summary>
    ''' Filled by LeerExcel; GuardarDatos reads only its first table.
    ''' </summary>
    Private dsExcel As New DataSet

#Region "Proceso B debe personalizarse (lo hace el codigo llamante"
    Private CaracteresValidosNombreSP As List(Of String)
#End Region

    Public Sub New(ByVal aRutaTmpFiles As String, ByVal aCom As cComunArea, ByVal aPlanInfo As cExcel2PlanInfo)
        MyBase.New(aCom)
        pRutaTmpFiles = aRutaTmpFiles
        pInfo = aPlanInfo
        ' The option value is split on commas, so a value like "A,B,_" allows exactly those three
        ' single-character entries.
        CaracteresValidosNombreSP = New List(Of String)(MiCom.GetOpcionValue(EXCEL2PLAN_CARACTERESVALIDOS).Split(","))
    End Sub

    Public Overrides Function Log(ByVal Texto As String, ByVal Tipo As String) As String
        ' Each message is prefixed with "ProcesarExcel: " and is also added to the debug trace
        ' when one is attached.
        If BaseDatos.debug IsNot Nothing Then BaseDatos.debug.Add("ProcesarExcel: " & Texto, _Comunes.CDebugItem.eTipoCodigo.ClaseInterface, "cInterfaceExcel")
        Return MyBase.Log("ProcesarExcel: " & Texto, Tipo)
    End Function

    Public Function ProcesarExcel() As Boolean
        MiCom.Log("ProcesarExcel:Incio", "TRAZA", "", "")
        Try
            ' Source precedence: form field first, then database query, then a copy of the file at
            ' RutaFichero.
            If pInfo.FicheroEnCampoFormulario Then
                Log(" Descargar de campo formulario", "TRAZA")
                DescargarExcelDesdeCampoFormulario()
            Else
                If pInfo.FicheroEnBBDD Then
                    Log("Descargar de Base de datos", "TRAZA")
                    DescargarExcel()
                Else
                    Log("Copiar excel", "TRAZA")
                    CopiarExcel()
                End If
            End If
            ' Read, save and delete must run in this order: the save works from dsExcel, and the
            ' temporary file is needed only while reading.
            LeerExcel()
            GuardarDatos()
            BorrarExcel()
            Return True
        Catch ex As Exception
            ' Removes the temporary copy on failure as well, so no workbook is left in the temp
            ' folder.
            BorrarExcel()
            TrataError(ex, "ProcesarExcel")
            Return False
        End Try
    End Function
    Private Sub DescargarExcel()
        ' Runs the query from Selectfichero, where column 0 holds the file bytes and an optional
        ' column 1 holds a file name.
        Dim oCom As System.Data.Common.DbCommand = MiCom.BaseDatos.GetApropiateCommand(pInfo.Selectfichero, Nothing)
        Dim drResultado As System.Data.Common.DbDataReader = Nothing
        Dim btBinary() As Byte = Nothing
        Dim ext As String = pInfo.Extension
        Try
            drResultado = oCom.ExecuteReader
            If drResultado.Read Then
                If drResultado(0) Is DBNull.Value Then
                    TrataError(MiCom.GetWord(ErrFicheroNoExiste, Nothing))
                Else
                    btBinary = drResultado(0)
                    '--- continua extension 
                    If drResultado.FieldCount > 1 Then
                        Dim nombreFichero As String = drResultado(1).ToString
                        ' The extension is taken from the last dot in the stored name, so
                        ' "plan.v2.xlsx" gives ".xlsx"; a name without a dot keeps
                        ' pInfo.Extension.
                        If nombreFichero.LastIndexOf(".") >= 0 Then ext = nombreFichero.Substring(nombreFichero.LastIndexOf("."))
                    End If
                    ' A GUID name keeps concurrent imports in the same temp folder from
                    ' overwriting each other.
                    RutaExcel = pRutaTmpFiles & "\" & Guid.NewGuid.ToString & ext

                    Using fsExcel As New System.IO.FileStream(RutaExcel, IO.FileMode.Create, IO.FileAccess.Write)
                    ' When the CONFIG_FILE_MODO_PLAN3 option is enabled, the final byte of the
                    ' stored data is not written.
                    If MiCom.Habilitado("CONFIG_FILE_MODO_PLAN3") Then
                        fsExcel.Write(btBinary, 0, btBinary.Length - 1)

                    Else
                        fsExcel.Write(btBinary, 0, btBinary.Length)
                    End If
                    fsExcel.Close()
                    End Using

                End If
            Else
                TrataError(MiCom.GetWord(ErrRegistroNoExiste, Nothing))
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Closes the reader even when the write fails, so the connection is not held open.
            If drResultado IsNot Nothing Then drResultado.Close()
        End Try
    End Sub
    Private Sub DescargarExcelDesdeCampoFormulario()
        Dim CatalogoFormulario As cCatalogFormulario
        Try
            '--- cargar formulario 
            CatalogoFormulario = New cCatalogFormulario(MiCom)
            ' Loads the form record identified by the read id; a False result is reported through
            ' TrataError.
            If Not CatalogoFormulario.LoadXNombre(pInfo.FORMNombre, Nothing, True, True, pInfo.IdRegistroLeerFichero, String.Empty, True) Then
                Me.TrataError(MiCom.GetWord(ErrFormularioNoExiste, Nothing) & ":" & pInfo.FORMNombre)
            End If
            ' Rescatar dato
            If Not CatalogoFormulario.DatosFormulario.Contains(pInfo.FORMCampo.ToLower.Trim) Then
                Me.TrataError(MiCom.GetWord(ErrCampoNoExiste, Nothing) & ":" & pInfo.FORMCampo)
            End If
            ' Validar dato
            Dim dt As cDatoProceso
            dt = CatalogoFormulario.DatosFormulario.Item(pInfo.FORMCampo.ToLower.Trim)
            If Not TypeOf dt Is cDatoProcesoArchivo Then Me.TrataError(MiCom.GetWord(ErrCampoNoEsArchivo, Nothing) & ":" & pInfo.FORMCampo)
            ' guardar el archivo en ruta
            Dim dtArchivo As cDatoProcesoArchivo = dt

            RutaExcel = pRutaTmpFiles & "\" & Guid.NewGuid.ToString & pInfo.Extension
            ' When the field holds a file name, its extension replaces pInfo.Extension, and a new
            ' GUID path is generated.
            If dtArchivo.ObjValor IsNot Nothing AndAlso Not cUtilCadena.IsNull(dtArchivo.ObjValor) Then
                Dim ext As Object = (New System.IO.FileInfo(dtArchivo.ObjValor.ToString)).Extension
                RutaExcel = pRutaTmpFiles & "\" & Guid.NewGuid.ToString & ext
            End If

            ' The field object writes its file content to RutaExcel; a False result is reported as
            ' a retrieval error.
            If Not dtArchivo.ExtractFichero(RutaExcel) Then
                Me.TrataError(MiCom.GetWord(ErrorAlRecuperarElArchivo, Nothing))
            End If


        Catch ex As Exception
            TrataError(ex, "DescargarExcelDesdeCampoFormulario")
        End Try
    End Sub
    Private Sub CopiarExcel()
        Try
            If System.IO.File.Exists(pInfo.RutaFichero) Then
                Dim ext As String = pInfo.Extension
                ' The extension is taken from the last dot of the source path, so
                ' "C:\in\datos.xlsx" produces a temp file ending in ".xlsx".
                If pInfo.RutaFichero.LastIndexOf(".") >= 0 Then ext = pInfo.RutaFichero.Substring(pInfo.RutaFichero.LastIndexOf("."))
                RutaExcel = pRutaTmpFiles & "\" & Guid.NewGuid.ToString & ext
                System.IO.File.Copy(pInfo.RutaFichero, RutaExcel)
            Else
                TrataError(MiCom.GetWord(ErrorNoSeHaEncontradoElFicheroEn, Nothing) & ":" & pInfo.RutaFichero)
            End If
        Catch ex As Exception
            TrataError(ex, "CopiarExcel")
        End Try

    End Sub
    Private Sub BorrarExcel()
        ' The existence check makes repeated calls harmless, for instance after both the success
        ' and failure paths.
        If System.IO.File.Exists(RutaExcel) Then
            System.IO.File.Delete(RutaExcel)
        End If
    End Sub

    Private Sub LeerExcel()
        Dim myConnection As New OleDb.OleDbConnection
        Dim myCommand As New OleDb.OleDbCommand
        Dim DA As New OleDb.OleDbDataAdapter
        Try
            'Obtenemos los datos que necesitamos leer
            Dim ColumnasExcel As String = Me.ColumnasExcel
            Dim HojaExcel As String = Me.HojaExcel
            Dim ConexionExcel As String = MiCom.GetOpcionValue(EXCEL2PLAN_CADENACONEXIONEXCEL)

            ' The configured connection string is reused for every import, and only the
            ' {FICHERO_CARGA} placeholder is replaced with the temporary file path.
            myConnection.ConnectionString = ConexionExcel.Replace("{FICHERO_CARGA}", RutaExcel)
            myConnection.Open()

            ' With the header on row 1, the whole sheet is queried with TOP. For example, columns
            ' "A*B", sheet Datos and 200 rows give "SELECT top 200 A,B FROM [Datos$]". Otherwise a
            ' range is used: header 3 and last column F give "[Datos$A3:F200]", so NumFilas there
            ' is the last sheet row rather than a count.
            If pInfo.FilaCabecera = 1 Then
                ' En caso de que la cabecera esté en la columna 1 el top del selecte debe ser num_filas
                myCommand.CommandText = "SELECT top " + Me.NumFilasALeer.ToString + " " + ColumnasExcel.Replace("*", ",") + " FROM [" + HojaExcel + "$]"
            Else
                ' En caso de que la cabecera esté en otra fila hay que controlar el ultimo registro sea al menos num_filas distinto de cabecera
                myCommand.CommandText = "SELECT " + ColumnasExcel.Replace("*", ",") + " FROM [" + HojaExcel + "$A" + pInfo.FilaCabecera.ToString + ":" + Me.UltimaColumna + Me.NumFilasALeer.ToString + "]"
            End If
            Log(myCommand.CommandText, "TRAZA")
            myCommand.Connection = myConnection
            DA.SelectCommand = myCommand
            ' Fill appends the result as the DataSet's first table, which GuardarDatos and
            ' tieneDatos index as Tables(0).
            DA.Fill(dsExcel)

        Catch ex As Exception
            TrataError(ex)
        Finally
            If myConnection.State <> ConnectionState.Closed Then myConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Calls the import procedure once per non-blank row, starting at the zero-based
    ''' ComenzarPorFila and sending IDPLAN plus one parameter per column.
    ''' </summary>
    Private Function GuardarDatos() As Boolean
        Dim i As Integer
        Dim SB As System.Text.StringBuilder
        Dim leerFila As Integer = Me.pInfo.ComenzarPorFila
        SB = New System.Text.StringBuilder(Me.SPParaImportar & "(")
        Try
            Dim comma As String = String.Empty
            Dim listaNombreParametros As New ArrayList

            ' Crear Command firsrow en el select del stored procedure
            Dim listaParametrosSelect As String() = Me.ColumnasExcel.Split("*")

            ' Builds the parameter names in column-list order. The signature assembled in SB is
            ' only logged; the real call uses dicParam.
            For Each nombreCampo As String In listaParametrosSelect
                Dim nombreAdaptadoParametro As String = formateaNombreParametro(nombreCampo)
                listaNombreParametros.Add(nombreAdaptadoParametro)
                SB.Append(comma & "@" & nombreAdaptadoParametro)
                comma = ","
            Next
            SB.Append(")")
            Log(SB.ToString, "TRAZA")

            ' Stops at the end of the rows or after NumFilasCortarLectura consecutive blank rows.
            ' With the default of 5, a gap of four blank rows is skipped, but a gap of five ends
            ' the import.
            While leerFila < dsExcel.Tables(0).Rows.Count And FilasEnBlanco < Me.NumFilasCortarLectura
                With dsExcel.Tables(0).Rows(leerFila)
                    If Me.tieneDatos(dsExcel.Tables(0).Rows(leerFila)) Then
                        Dim dicParam As New Generic.Dictionary(Of String, Object)
                        ' A row with data resets the blank counter, so only consecutive blank rows
                        ' count toward the stop.
                        Me.FilasEnBlanco = 0
                        Try
                            Dim oSBParam As New System.Text.StringBuilder(Me.SPParaImportar & "(")

                            dicParam.Add("IDPLAN", Me.pInfo.IdRegistroImportarDatos)

                            For i = 0 To dsExcel.Tables(0).Columns.Count - 1
                                ' Columns are matched to names by position, so the sheet result
                                ' must have no more columns than the "*"-separated list; otherwise
                                ' the lookup fails and the row is counted as an error.
                                dicParam.Add(listaNombreParametros(i), dsExcel.Tables(0).Rows(leerFila)(i).ToString)
                                oSBParam.AppendLine(listaNombreParametros(i) & "=" & dsExcel.Tables(0).Rows(leerFila)(i).ToString)
                            Next
                            oSBParam.AppendLine(")")
                            Log(oSBParam.ToString, "TRAZA")
                            ' Each row is executed separately, and a failure here is counted in
                            ' FilasConError and logged without stopping the loop.
                            Dim x As cSelect_ = BaseDatos.EjecutarPA(Me.SPParaImportar, dicParam, _Comunes.CDebugItem.eTipoCodigo.ProcedimientoAlmacenado, String.Empty, -1)
                            FilasLeidas += 1
                            x.Close()
                        Catch ex As Exception
                            FilasConError += 1
                            Log("Exception:" & ex.Message, "ERROR")
                        End Try
                    Else
                        FilasEnBlanco += 1
                    End If
                End With
                ' Advances for blank rows too, so blank rows are skipped rather than reread.
                leerFila += 1
            End While
        Catch ex As Exception
            TrataError(ex)
            Return False
        End Try
        Log("Filas leidas=" & FilasLeidas.ToString, "TRAZA")

        Return True

    End Function
    Private Function tieneDatos(ByVal dr As DataRow) As Boolean
        Dim i As Integer
        Dim vaciaquetengo As Integer = 0
        For i = 0 To dsExcel.Tables(0).Columns.Count - 1
            ' Sums the trimmed lengths of every cell, so a row of spaces or empty values counts as
            ' blank.
            vaciaquetengo += dr(i).ToString.Trim.Length
        Next
        Return vaciaquetengo > 0
    End Function
    ''' <summary>
    ''' Produces the procedure parameter name for one column: after the two normalisations, only
    ''' characters whose upper-case form is in the configured list are kept.
    ''' </summary>
    Private Function formateaNombreParametro(ByVal nombreActual As String) As String
        Dim nombreFormateado As String = ""
        nombreActual = cUtilCadena.NormalizarCadenaParaNombreDeFichero(nombreActual)
        nombreActual = cUtilCadena.NormalizarCadenaParaQuitarAcentos(nombreActual)
        For x As Integer = 0 To nombreActual.Length - 1
            ' The check is made against the upper-cased character, but the original character is
            ' kept. With a list of letters only, "Fecha Alta" becomes "FechaAlta" if the
            ' normalisations leave it unchanged.
            If CaracteresValidosNombreSP.Contains(nombreActual.Substring(x, 1).ToUpper) Then nombreFormateado &= nombreActual.Substring(x, 1)
        Next
        Return nombreFormateado
    End Function
End Class
