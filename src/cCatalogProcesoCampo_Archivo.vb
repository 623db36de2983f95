' Configures and handles file and image fields of a form. The subtype string stores "max
' KB|allowed extensions|signature flag"; it is parsed after every kind of load, rebuilt by
' pReconstruirSubtipo, and rewritten one segment at a time when a designer property changes.
' CargarFichero validates an upload with ComprobarPropiedadesFichero, copies the stream into a
' uniquely named temp file and records it on MiDatoArchivo. When auto-save is on or forced, it
' saves the column at once and moves the temp file into storage.
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Web.UI.WebControls
Imports _Comunes

<Serializable>
Public Class cCatalogProcesoCampo_Archivo
  Inherits cCatalogProcesoCampo

  ''' <summary>
  ''' Fallback extension lists that ListaPermitidos returns for image fields with no stored list.
  ''' </summary>
  Public Const LISTAPERMITIDOS_CAMPOIMAGEN As String = "bmp,jpg,jpeg,png,tif,tiff,gif"
  Public Const LISTAPERMITIDOS_CAMPOPDF As String = "pdf,pdfx"

  ''' <summary>
  ''' A negative value means no limit, since TamanioValido accepts anything below zero. Zero is not
  ''' written back into the subtype, yet it rejects every non-empty file.
  ''' </summary>
  Public LongitudMaxima As Long = -1 'En kilobytes
  ''' <summary>
  ''' Stored comma-separated list; when parsed from the subtype it is lowercased and dots and spaces
  ''' are removed.
  ''' </summary>
  Public pListaPermitidos As String = String.Empty

  ''' <summary>
  ''' Set to True only from a "1" or "true" third subtype segment while CONFIG_FILE_FIRMAELECTRONICA
  ''' is enabled; parsing never sets it back to False.
  ''' </summary>
  Public FirmaElectronica As Boolean = False
  ''' <summary>
  ''' Makes CargarFichero save immediately even when Guardar_Automaticamente is off.
  ''' </summary>
  Public ForzarGuardadoAutomatico As Boolean = False

  Public Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
    MyBase.New(aCom, MarcarErrores)
  End Sub

  Public Overridable ReadOnly Property MiDatoArchivo() As cDatoProcesoArchivo
    Get
      If MiDatoProceso Is Nothing Then : Return Nothing
      Else 
        ' CType raises if the process data is not a cDatoProcesoArchivo.
        Return CType(MiDatoProceso, cDatoProcesoArchivo)
      End If
    End Get

  End Property

  Public Overridable ReadOnly Property ListaPermitidos() As String
    Get
      ' Returns empty without a type. An image field with no stored list gets a fallback list;
      ' every other case returns the stored list as is.
      If pTipo Is Nothing Then Return String.Empty
      'Parche de migración
      If pTipo.TipoCampo = eTipoCampoformulario.Imagen AndAlso cUtilCadena.IsNull(pListaPermitidos) Then
        If Me.PropiedadesAvanzadas.ItemValueBool("image_pdf_viwer", False) Then 'para preservar la compatibilidad anterior
          Return LISTAPERMITIDOS_CAMPOPDF
        Else
          Return LISTAPERMITIDOS_CAMPOIMAGEN
        End If
      End If
      Return pListaPermitidos
    End Get
  End Property

  Public Overrides ReadOnly Property UsarHeight() As Boolean
    Get
      ' Only image fields use a height.
      If Tipo.TipoCampo = eTipoCampoformulario.Imagen Then : Return True
      Else : Return False
      End If
    End Get
  End Property

  Public Overrides Function Load(ByRef sel As cSelect_) As Boolean
    Try
      ' The base load result is ignored. Returns True once the subtype is parsed, or the default
      ' False after TrataError on an exception; both XML loaders below follow the same pattern.
      MyBase.Load(sel)
      Me.pTratamientoDelSubtipo()

      Return True
    Catch ex As Exception
      TrataError(ex, "Load")
    End Try
  End Function

  Public Overrides Function LoadXMLV1(ByRef aXmlNode As System.Xml.XmlNode) As Boolean
    Try
      MyBase.LoadXMLV1(aXmlNode)
      Me.pTratamientoDelSubtipo()

      Return True
    Catch ex As Exception
      TrataError(ex, "LoadXMLV1")
    End Try
  End Function

  Public Overrides Function LoadXMLDPLANV2(ByRef aXmlNode As System.Xml.XmlNode) As Boolean
    Try
      MyBase.LoadXMLDPLANV2(aXmlNode)
      Me.pTratamientoDelSubtipo()

      Return True
    Catch ex As Exception
      TrataError(ex, "LoadXMLDPLANV2")
    End Try
  End Function

  ''' <summary>
  ''' Examples: 500 KB, list "pdf", signature on gives "500|pdf|1"; no limit, no list, signature on
  ''' gives "||1"; no limit with list "jpg" gives "|jpg". Empty segments keep positions, and
  ''' ListaPermitidos may write an image fallback list into the subtype.
  ''' </summary>
  Protected Overrides Function pReconstruirSubtipo() As String
    Dim Subtipito As String = String.Empty
    If LongitudMaxima > 0 Then Subtipito &= LongitudMaxima

    If cUtilCadena.IsNotNull(Me.ListaPermitidos) Then Subtipito &= "|" & Me.ListaPermitidos
    If FirmaElectronica Then
      If cUtilCadena.IsNull(Me.ListaPermitidos) Then Subtipito &= "|"
      Subtipito &= "|1"
    End If
    Return Subtipito

  End Function

  Public Overridable Sub pTratamientoDelSubtipo()
    ' Split always returns at least one element, so an empty subtype still resets LongitudMaxima
    ' to -1. Example: "500|.JPG, png|1" gives 500, "jpg,png", and a signature if the configuration
    ' allows it.
    Dim VVSubtipo() As String = SubTipo.Split("|".ToCharArray)

    If VVSubtipo.Length >= 1 Then
      If IsNumeric(VVSubtipo(0)) Then LongitudMaxima = CLng(VVSubtipo(0)) Else LongitudMaxima = -1
    End If
    If VVSubtipo.Length >= 2 Then pListaPermitidos = VVSubtipo(1).ToLower.Replace(".", "").Replace(" ", String.Empty)
    If VVSubtipo.Length >= 3 AndAlso MiCom.Habilitado("CONFIG_FILE_FIRMAELECTRONICA") Then
      Dim s As String = VVSubtipo(2).ToLower.Trim
      If s = "1" Or s = "true" Then FirmaElectronica = True
    End If
  End Sub

  Public Overrides Function clonar(ByVal completo As Boolean) As cCatalogProcesoCampo
    ' Copies the size limit and stored list into the new instance, then hands it to Auxclonar_
    ' along with completo.
    Dim Out As New cCatalogProcesoCampo_Archivo(MiCom, ConError.Habilitado)
    Out.LongitudMaxima = LongitudMaxima
    Out.pListaPermitidos = pListaPermitidos

    Return MyBase.Auxclonar_(Out, completo)
  End Function

  ''' <summary>
  ''' Facilita al sistema parametros adicionales para trabajar con el campo en javascripts
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Default Public Overloads Overrides ReadOnly Property TostringJSAjax_ParametrosAdicionales(ByVal ResultadoCalculo As cCalculoResultado) As Object
    Get
      ' Appends ",1" or ",0" to the JavaScript parameters, depending on whether renaming in the
      ' file selector is enabled in configuration.
      Return IIf(MiCom.Habilitado("CONFIG_CAMPO_SELECTORARCHIVOS_MODIFICARNOMBRE"), ",1", ",0")
    End Get
  End Property

  Protected Overrides Sub ActualizarEnMemoria(ByVal P As cPropiedad)
    Select Case P.Nombre.ToUpper
      ' Each handled property updates its field and rewrites its own subtype segment (1 size, 2
      ' list, 3 signature), then returns without calling the base. A non-numeric size becomes -1.
      Case "SUBTIPO_SIZE_FILE"
        If IsNumeric(P.Valor) Then LongitudMaxima = CLng(P.Valor) Else LongitudMaxima = -1
        GenerarSubTipo(eSubtipo.subtipo, LongitudMaxima.ToString, 1, True)
        Return
      Case "SUBTIPO_LISTAPERMITIDOS"
        Me.pListaPermitidos = P.Valor
        GenerarSubTipo(eSubtipo.subtipo, P.Valor, 2, True)
        Return
      Case "SUBTIPO_FIRMAELECTRONICADEFICHEROS"
        FirmaElectronica = P.Valor
        GenerarSubTipo(eSubtipo.subtipo, P.Valor, 3, True)
        Return
    End Select

    MyBase.ActualizarEnMemoria(P)
  End Sub

  Public Overrides ReadOnly Property Todas_las_propiedades_posibles() As cListaDePropiedades
    Get
      Dim lst As cListaDePropiedades = MyBase.Todas_las_propiedades_posibles
      ' Shows the stored list, not the image fallback.
      lst.Item("SUBTIPO_SIZE_FILE").ValorReal = LongitudMaxima
      lst.Item("SUBTIPO_LISTAPERMITIDOS").ValorReal = pListaPermitidos

      lst.Remove("computed")

      ' Image fields drop the file-drop option; file selector fields drop the image PDF viewer
      ' option.
      Select Case Tipo.TipoCampo
        Case eTipoCampoformulario.Imagen
          lst.Remove("upload_filedrop")
        Case eTipoCampoformulario.SelectorArchivos
          lst.Remove("image_pdf_viwer")
      End Select
      Return lst

    End Get
  End Property

  Public Function TamanioValido(ByVal Longitud As Long, ByRef mensaje As String) As Boolean
    Try

      If LongitudMaxima < 0 Then Return True
      ' Bytes are divided by 1024 as a real number. Example with a 100 KB limit: 102400 bytes
      ' gives 100.0 and passes; 102401 bytes gives about 100.001 and fails.
      If ((Longitud) / 1024) > LongitudMaxima Then
        mensaje = MiCom.GetWord("¬El archivo excede el tamaño máximo permitido para este campo", Nothing) & " (" & LongitudMaxima.ToString & "Kb)"
        ' The message naming the limit is only logged; the caller receives the second message,
        ' which gives the file's own size.
        MiCom.Log("TamanioValido[" & MiFormulario.Nombre & "," & Nombre & "] " & mensaje, "ERROR", "", "")
        mensaje = MiCom.GetWord("¬El tamaño del fichero excede el permitido", Nothing) & " (" & (Longitud / 1024).ToString & " KB)"
        Return False
      End If

      Return True

    Catch ex As Exception
      MiCom.Log("TamanioValido[" & MiFormulario.Nombre & "," & Nombre & "] " & ex.Message, "ERROR", "", "")
      mensaje = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Checks in order, stopping at the first failure: empty, forbidden type, extension list, size.
  ''' </summary>
  Public Function ComprobarPropiedadesFichero(ByVal nbfile As String, ByVal extension As String, ByVal tamfile As Long, ByRef msjerror As String) As Boolean
    If tamfile <= 0 Then
      msjerror = MiCom.GetWord("¬El fichero está vacío", Nothing)
      Return False
    End If

    If MiCom.ComprobarSiFicheroEsDeUnTipoProhibido(nbfile, msjerror) Then
      msjerror = MiCom.GetWord(msjerror, Nothing)
      Return False
    End If

    If cUtilCadena.IsNotNull(Me.ListaPermitidos) Then
      ' This is a plain substring test on the comma-separated list. Parsed entries are lowercase
      ' without dots, so extension is expected in that form.
      If Not Me.ListaPermitidos.Contains(extension) Then
        msjerror = MiCom.GetWord("¬este campo solo admite", Nothing) & ": " & Me.ListaPermitidos
        Return False
      End If
    End If

    If Not TamanioValido(tamfile, msjerror) Then
      ' TamanioValido's message is passed through GetWord again here.
      msjerror = MiCom.GetWord(msjerror, Nothing)
      Return False
    End If


    Return True

  End Function

  ''' <summary>
  ''' Returns a ./tmpfiles/ URL only for image fields. It returns empty on validation failure, on
  ''' error (with mensaje set) and on any non-image upload.
  ''' </summary>
  Public Function CargarFichero(ByVal mystream As System.IO.Stream, ByVal nbfile As String, ByVal Extension As String, ByVal tamfile As Long, ByRef mensaje As String) As String
    Dim closeAfterServe As Boolean = False

    Try
      If ComprobarPropiedadesFichero(nbfile, Extension, tamfile, mensaje) = False Then Return String.Empty

      ' Temp name is a yyyyMMddHHmmss timestamp, an underscore, 10 random characters and the
      ' extension; CreateNew raises if that file already exists.
      Dim NombreFicheroTemporal As String = Date.Now.ToString("yyyyMMddHHmmss") & "_" & cUtilCadena.RamdomString(10) & "." & Extension
      Dim RutaTmp As String = MiCom.GetPhysycalTmpPath


      ' Temp files older than the configured age are purged before each write.
      cUtilTmpFiles.BorrarFicherosAntiguos(RutaTmp, MiCom.Get_ConfigValue2("CONFIG_FILE_TIME_TMP_FILES"), "")

      Dim myfile As New System.IO.FileStream(RutaTmp & NombreFicheroTemporal, System.IO.FileMode.CreateNew, System.IO.FileAccess.Write)
      Dim chunksize As Integer = 4096

      Try
        ' Copies from the stream's current position to its length in chunks of up to 4096 bytes,
        ' writing only the bytes actually read; the stream must support Position and Length.
        While (mystream.Position < mystream.Length)

          Dim bytes(chunksize) As Byte
          Dim readbytes As Integer = mystream.Read(bytes, 0, chunksize)
          myfile.Write(bytes, 0, readbytes)
        End While

        myfile.Flush()
      Finally
        ' Closes the temp file even when the copy fails.
        myfile.Close()
        myfile.Dispose()
      End Try

     
      ' The original file name becomes the value, and the data is flagged as modified and not
      ' deleted, pointing at the temp file.
      With MiDatoArchivo
        .SavedDataLength = CInt(tamfile)
        .ObjValor = nbfile
        .Borrar = False
        .Modificar = True
        .RutaFicheroTemporal = RutaTmp & NombreFicheroTemporal
        .NombreFicheroTemporal = nbfile
        .PrimeraCargaDelFichero = False

      End With


      If Me.Guardar_Automaticamente Or ForzarGuardadoAutomatico = True Then
        closeAfterServe = False

        ' A connection reopened here is closed again afterwards, and only then.
        If BaseDatos.Estado = cBaseDatos.eEstado.Cerrado Then
          BaseDatos.ReAbrir()
          closeAfterServe = True
        End If

        ' Only this column is saved. On success the temp file is uploaded and the temp state
        ' cleared; on failure the temp state is kept.
        If MiFormulario.SaveASimpleValue(MiDatoProceso.fColumnName) Then
          MiCom.Log("pFileUpload_OnChange_SubirFicheroAlServidor(Y guardar)[" & MiFormulario.Nombre & "," & Nombre & "] Fin Ok", "TRAZA", "", "")
          MiDatoArchivo.SubirFichero(RutaTmp & NombreFicheroTemporal)

          With MiDatoArchivo
            .RutaFicheroTemporal = String.Empty
            .NombreFicheroTemporal = String.Empty
            .Borrar = False
            .Modificar = False
          End With

        End If

        If closeAfterServe Then BaseDatos.Cerrar()
      End If


      MiCom.Log("pFileUpload_OnChange_SubirFicheroAlServidor[" & MiFormulario.Nombre & "," & Nombre & "] Fin Ok", "TRAZA", "", "")


      ' The relative temp URL lets an image be previewed before it is saved.
      If Tipo.TipoCampo = eTipoCampoformulario.Imagen Then Return "./tmpfiles/" & NombreFicheroTemporal


    Catch ex As Exception
      ' Closes the connection on error only if it was reopened here.
      If closeAfterServe Then BaseDatos.Cerrar()
      ' mensaje is prefixed with "ERROR: ".
      mensaje = "ERROR: " & ex.Message

    End Try
    Return String.Empty
  End Function

End Class
