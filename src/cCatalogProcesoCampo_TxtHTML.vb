Imports _Comunes

''' <summary>
''' HTML text field edited with TinyMCE. It builds the editor's init script from templates and
''' advanced properties, and when an image store is configured it stores uploaded images as records
''' in another data form.
''' </summary>
<System.Serializable()> Public Class cCatalogProcesoCampo_TxtHTML
    Inherits cCatalogProcesoCampo_Texto

    Public Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(aCom, MarcarErrores)

    End Sub


    Public Overrides ReadOnly Property UsarHeight() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Init template. GetScript replaces every [SUSTITUIRX...] placeholder. Some of those
    ''' replacements search for the placeholder followed by a space, which matches here because each
    ''' option placeholder is surrounded by spaces.
    ''' </summary>
    Public Const tinymcemin_SCRIPT As String = "tinymce.init({selector:'#[SUSTITUIRXID]',language:'[SUSTITUIRXIDIOMA]',readonly: [SUSTITUIRXREADONLY],force_br_newlines:true, force_p_newlines:false, forced_root_block:'' " & _
                                               " [SUSTITUIRXFILTER] " & _
                                               " [SUSTITUIRXBASICCONFIG] " & _
                                               " [SUSTITUIRXSTATUSCCONFIG] " & _
                                               " [SUSTITUIRXIMAGETOOL] " & _
                                               " [SUSTITUIRXPLUGINS] " & _
                                               "});"

    ''' <summary>
    ''' Default for tinymce_config. Each fragment starts with a comma so it can follow the options
    ''' before it.
    ''' </summary>
    Public Const DEFAULT_TINYMCE_CONFIG As String = ", statusbar:false"
    Public Const DEFAULT_TINYMCE_CONFIG_ENABLED As String = ""
    Public Const DEFAULT_TINYMCE_CONFIG_DISABLED As String = ",elementpath: false, menubar: false, toolbar: false"
    ''' <summary>
    ''' Added by GetScript only when no earlier fragment already sets invalid_elements. It stops the
    ''' editor from accepting script, form controls and frames.
    ''' </summary>
    Public Const DEFAULT_TINYMCE_CONFIG_FILTER As String = ",invalid_elements:'script,input,button,textarea,select,option,iframe,frameset'"
    Public Const DEFAULT_TINYMCE_TOOLBAR As String = ",toolbar:'undo redo | insert | styleselect | bold italic underline | forecolor backcolor | link | table | emoticons | fontselect fontsizeselect | alignleft aligncenter alignright alignjustify | bullist numlist outdent indent '"
    Public Const DEFAULT_TINYMCE_PLUGINS As String = ",plugins:'link table emoticons textcolor colorpicker'"

    ''' <summary>
    ''' Replacement toolbar that includes the PWImageUpload button registered by ScriptImage. It is
    ''' prepended only when no configuration supplies its own toolbar.
    ''' </summary>
    Public Const ScriptImage_ToolBar As String = ",toolbar:'undo redo | insert | styleselect | bold italic | forecolor backcolor | alignleft aligncenter alignright alignjustify | bullist numlist outdent indent | link image | PWImageUpload '"

    ''' <summary>
    ''' setup fragment that registers the PWImageUpload button. The click handler walks up from the
    ''' clicked element by a number of levels that depends on its tag (SPAN, BUTTON, DIV or I) to
    ''' reach the button container. It adds a hidden file input with id tinymce-uploader there if
    ''' one is not present, then runs the upload code substituted for [SUSTITUIRXCODIGOREPETIDO].
    ''' </summary>
    Public Const ScriptImage As String = vbCrLf & _
                                         "        ,setup: function(editor) {" & vbCrLf & _
                                         "        editor.addButton('PWImageUpload', { " & vbCrLf & _
                                         "            text:'IMAGE', " & vbCrLf & _
                                         "            icon: false, " & vbCrLf & _
                                         "            onclick: function(e) { " & vbCrLf & _
                                         "               console.log($(e.target));" & vbCrLf & _
                                         "               console.log($(e.target).prop('tagName'));" & vbCrLf & _
                                         "               if($(e.target).prop('tagName') == 'SPAN'){" & vbCrLf & _
                                         "                  console.log($(e.target).parent().parent().parent().find('input').attr('id'));   " & vbCrLf & _
                                         "                  if($(e.target).parent().parent().parent().find('input').attr('id') != 'tinymce-uploader') { " & vbCrLf & _
                                         "                     $(e.target).parent().parent().parent().append('<input id=""tinymce-uploader"" type=""file"" name=""pic"" accept=""image/*"" style=""display:none"">'); " & vbCrLf & _
                                         "                     } " & vbCrLf & _
                                         "                  [SUSTITUIRXCODIGOREPETIDO]" & vbCrLf & _
                                         "               }" & vbCrLf & _
                                         "               if($(e.target).prop('tagName') == 'BUTTON'){" & vbCrLf & _
                                         "                  console.log($(e.target).parent().parent().find('input').attr('id'));   " & vbCrLf & _
                                         "                  if($(e.target).parent().parent().find('input').attr('id') != 'tinymce-uploader') { " & vbCrLf & _
                                         "                     $(e.target).parent().parent().append('<input id=""tinymce-uploader"" type=""file"" name=""pic"" accept=""image/*"" style=""display:none"">'); " & vbCrLf & _
                                         "                     } " & vbCrLf & _
                                         "                  [SUSTITUIRXCODIGOREPETIDO]" & vbCrLf & _
                                         "                 } " & vbCrLf & _
                                         "                if($(e.target).prop('tagName') == 'DIV'){ " & vbCrLf & _
                                         "                  if($(e.target).parent().find('input').attr('id') != 'tinymce-uploader') { " & vbCrLf & _
                                         "                    console.log($(e.target).parent().find('input').attr('id')); " & vbCrLf & _
                                         "                    $(e.target).parent().append('<input id=""tinymce-uploader"" type=""file"" name=""pic"" accept=""image/*"" style=""display:none"">'); " & vbCrLf & _
                                         "                    }" & vbCrLf & _
                                         "                  [SUSTITUIRXCODIGOREPETIDO]" & vbCrLf & _
                                         "             } " & vbCrLf & _
                                         "             if($(e.target).prop('tagName') == 'I'){ " & vbCrLf & _
                                         "                console.log($(e.target).parent().parent().parent().find('input').attr('id')); " & vbCrLf & _
                                         "                if($(e.target).parent().parent().parent().find('input').attr('id') != 'tinymce-uploader') {  " & vbCrLf & _
                                         "                   $(e.target).parent().parent().parent().append('<input id=""tinymce-uploader"" type=""file"" name=""pic"" accept=""image/*"" style=""display:none"">'); " & vbCrLf & _
                                         "                   }" & vbCrLf & _
                                         "                [SUSTITUIRXCODIGOREPETIDO]" & vbCrLf & _
                                         "          } " & vbCrLf & _
                                         "         } " & vbCrLf & _
                                         "        }); " & vbCrLf & _
                                         "    }"


    ''' <summary>
    ''' Opens the file dialog and rebinds the change handler, so repeated clicks do not stack
    ''' handlers. The chosen file is read as a data URL and sent through Ajax_UploadHtmlImage with
    ''' the page's session value, form name, record id and field name. On success it inserts an img
    ''' tag with the returned UrlImage; otherwise it shows the error.
    ''' </summary>
    Public Const ScriptImage_Repe As String = vbCrLf & _
                                              "                  $('#tinymce-uploader').trigger('click'); " & vbCrLf & _
                                              "                  $('#tinymce-uploader').unbind('change'); " & vbCrLf & _
                                              "                  $('#tinymce-uploader').change(function(){ " & vbCrLf & _
                                              "                     var input, file, fr, img; " & vbCrLf & _
                                              "                     if (typeof window.FileReader !== 'function') { " & vbCrLf & _
                                              "                        write(""The file API isn't supported on this browser yet.""); " & vbCrLf & _
                                              "                        return;" & vbCrLf & _
                                              "                        } " & vbCrLf & _
                                              "                     input = document.getElementById('tinymce-uploader'); " & vbCrLf & _
                                              "                     if (!input) { " & vbCrLf & _
                                              "                        write(""Um, couldn't find the imgfile element.""); " & vbCrLf & _
                                              "                        } " & vbCrLf & _
                                              "                     else if (!input.files) { " & vbCrLf & _
                                              "                       write(""This browser doesn't seem to support the `files` property of file inputs.""); " & vbCrLf & _
                                              "                       } " & vbCrLf & _
                                              "                     else if (!input.files[0]) { " & vbCrLf & _
                                              "                       write(""Please select a file before clicking 'Load'""); " & vbCrLf & _
                                              "                       } " & vbCrLf & _
                                              "                     else { " & vbCrLf & _
                                              "                       file = input.files[0]; " & vbCrLf & _
                                              "                       fr = new FileReader(); " & vbCrLf & _
                                              "                       fr.fileName = file.name; " & vbCrLf & _
                                              "                       fr.onload = createImage; " & vbCrLf & _
                                              "                       fr.readAsDataURL(file); " & vbCrLf & _
                                              "                       } " & vbCrLf & _
                                              "                    function createImage() { " & vbCrLf & _
                                              "                         img = new Image(); " & vbCrLf & _
                                              "                          var idvsesion = document.getElementById('HiddenCurrentValueFormXPage').value;" & vbCrLf & _
                                              "                          var Rjx = Ajax_UploadHtmlImage(this, fr.fileName, idvsesion, '[SUSTITUIRXIDFORMULARIO]','[SUSTITUIRXID]','[SUSTITUIRXCAMPO]');" & vbCrLf & _
                                              "                          if (Rjx) { " & vbCrLf & _
                                              "                               if (!Rjx.esError) { " & vbCrLf & _
                                              "                                   img.src=Rjx.UrlImage;  editor.insertContent('<img src=""'+img.src+'""/>'); }" & vbCrLf & _
                                              "                               else {alert(Rjx.esError); } " & vbCrLf & _
                                              "                          } } });" & vbCrLf

    Private Const Ajax_UploadHtmlImage As String = "                          var idvsesion = document.getElementById('HiddenCurrentValueFormXPage').value;" & vbCrLf & _
                                                   "                          var Rjx = Ajax_UploadHtmlImage(this, fr.fileName, idvsesion, '[SUSTITUIRXIDFORMULARIO]','[SUSTITUIRXID]','[SUSTITUIRXCAMPO]');" & vbCrLf & _
                                                   "                          if (Rjx) { " & vbCrLf & _
                                                   "                               if (!Rjx.esError) { " & vbCrLf & _
                                                   "                                   img.src=Rjx.UrlImage;  editor.insertContent('<img src=""'+img.src+'""/>'); }" & vbCrLf & _
                                                   "                               else {alert(Rjx.esError); } " & vbCrLf & _
                                                   "                          } } });"

    ''' <summary>
    ''' Passes the init script to the client as an extra quoted JavaScript argument. Single quotes,
    ''' double quotes and CR LF are escaped so the script fits inside '...'. The editor id is "TXT_"
    ''' plus the control name.
    ''' </summary>
    Public Overrides ReadOnly Property TostringJSAjax_ParametrosAdicionales(ByVal ResultadoCalculo As cCalculoResultado) As Object
        Get
            Return ",'" & Me.GetScript("TXT_" & Me.AjaxJSInfoNombreControl, True, Me.Sololectura_).Replace("'", "\'").Replace("""", "\""").Replace(vbCrLf, "\n") & "'"

        End Get
    End Property

    ''' <summary>
    ''' Fills the template step by step: element id, language, read-only flag, basic config, state
    ''' config, filter, image tool and plugins. Several later steps check what earlier steps
    ''' inserted, so the order matters. On any exception it logs the error and returns an empty
    ''' string.
    ''' </summary>
    Public Function GetScript(ByVal aId As String, ByVal Ajax As Boolean, ByVal ParamSoloLectura As Boolean) As String
        Try
            Dim Script As String = String.Empty
            Script &= tinymcemin_SCRIPT.Replace("[SUSTITUIRXID]", aId)

            'calculamos el idioma
            Dim IdiomaTiny As String = Me.MiCom.MiEmpleadoObject.Idioma.ToLower
            ' Only fr and pt are expanded, to fr_FR and pt_PT. Any other language code is used as
            ' it is, lower-cased.
            Select Case IdiomaTiny
                Case "fr"
                    IdiomaTiny = "fr_FR"
                Case "pt"
                    IdiomaTiny = "pt_PT"
            End Select
            Script = Script.Replace("[SUSTITUIRXIDIOMA]", IdiomaTiny)

            ' The readonly option follows ParamSoloLectura, given as 1 or 0.
            Script = Script.Replace("[SUSTITUIRXREADONLY]", IIf(ParamSoloLectura, "1", "0"))

            Dim ConfigProp As String = Me.PropiedadesAvanzadas.ItemValueSTR("tinymce_config", DEFAULT_TINYMCE_CONFIG)
            Dim ConfigESTADOE As String = String.Empty


            ' Prefixes a comma when one is missing. For example, "menubar:false" becomes
            ' ",menubar:false", while an empty value stays empty.
            If Not ConfigProp.Trim.StartsWith(",") And Not cUtilCadena.IsNull(ConfigProp) Then ConfigProp = "," & ConfigProp
            Script = Script.Replace("[SUSTITUIRXBASICCONFIG]", ConfigProp)
            ' The state config is chosen from the field's own Sololectura_, while the readonly
            ' flag and the image tool follow ParamSoloLectura. The disabled default hides the
            ' element path, the menu and the toolbar.
            If Me.Sololectura_ Then
                ConfigESTADOE = Me.PropiedadesAvanzadas.ItemValueSTR("tinymce_config_disabled", DEFAULT_TINYMCE_CONFIG_DISABLED)
                If Not ConfigESTADOE.Trim.StartsWith(",") And Not cUtilCadena.IsNull(ConfigESTADOE) Then ConfigESTADOE = "," & ConfigESTADOE
                Script = Script.Replace("[SUSTITUIRXSTATUSCCONFIG] ", ConfigESTADOE)
            Else
                ConfigESTADOE = Me.PropiedadesAvanzadas.ItemValueSTR("tinymce_config_enabled", DEFAULT_TINYMCE_CONFIG_ENABLED)
                If Not ConfigESTADOE.Trim.StartsWith(",") And Not cUtilCadena.IsNull(ConfigESTADOE) Then ConfigESTADOE = "," & ConfigESTADOE
                Script = Script.Replace("[SUSTITUIRXSTATUSCCONFIG] ", ConfigESTADOE)
            End If

            ' Checks the script built so far, so a tinymce_config or state config that already
            ' contains invalid_elements replaces the default filter.
            If Not Script.Contains("invalid_elements") Then
                Dim ConfigFILTER As String = DEFAULT_TINYMCE_CONFIG_FILTER
                Script = Script.Replace("[SUSTITUIRXFILTER]", ConfigFILTER)
            Else
                Script = Script.Replace("[SUSTITUIRXFILTER]", String.Empty)
            End If

            Dim IsExplorer8OrMenor As Boolean = Me.MiCom.EsExplorer8_O__Menor
            ' The image upload tool is added only when an image store is configured, the editor is
            ' editable and the browser is not IE8 or older.
            If Me.UsarAlmacenDeImagenes And Not ParamSoloLectura And Not IsExplorer8OrMenor Then

                Dim ContenidoREPE As String = String.Empty
                ' [SUSTITUIRXID] here receives the data record id. That is possible only because
                ' the element id was already substituted into Script before this fragment is
                ' inserted.
                ContenidoREPE = ScriptImage_Repe.Replace("[SUSTITUIRXIDFORMULARIO]", Me.MiFormulario.Nombre).Replace("[SUSTITUIRXID]", Me.MiFormulario.IdRegistroDatos).Replace("[SUSTITUIRXCAMPO]", Me.Nombre)

                Dim ScriptIimagen As String = ScriptImage.Replace("[SUSTITUIRXCODIGOREPETIDO]", ContenidoREPE)

                ' The image toolbar is prepended only when neither the basic config nor the state
                ' config mentions "toolbar", so a custom toolbar is kept.
                If Not ConfigProp.Contains("toolbar") And Not ConfigESTADOE.Contains("toolbar") Then
                    ScriptIimagen = ScriptImage_ToolBar & ScriptIimagen
                End If
                Script = Script.Replace("[SUSTITUIRXIMAGETOOL]", ScriptIimagen)

            Else
                Script = Script.Replace("[SUSTITUIRXIMAGETOOL] ", String.Empty)
            End If

            ' Default plugins are added only when no earlier fragment declares "plugins:".
            If Script.Contains("plugins:") Then
                Script = Script.Replace("[SUSTITUIRXPLUGINS] ", String.Empty)
            Else
                Script = Script.Replace("[SUSTITUIRXPLUGINS] ", DEFAULT_TINYMCE_PLUGINS)
            End If


            Return Script
        Catch ex As Exception
            Me.TrataError(ex, "cCatalogProcesoCampo_TxtHTML.GetScript", "", False)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' True whenever tinymce_img_campoform has a value. Whether that field actually exists is
    ''' checked only in ObtenerFormularioAlmacenDeImagenes.
    ''' </summary>
    Public ReadOnly Property UsarAlmacenDeImagenes() As Boolean
        Get
            Dim NbCampoAlm As String = Me.PropiedadesAvanzadas.ItemValueSTR("tinymce_img_campoform", String.Empty)
            Return Not cUtilCadena.IsNull(NbCampoAlm)
        End Get
    End Property
    ''' <summary>
    ''' Nos devuelve el formulario de datos que 
    ''' se tiene que utilizar para almacenar la imagen si el html lleva imágenes incrustadas en el campo.
    ''' </summary>
    Public Function ObtenerFormularioAlmacenDeImagenes(ByRef Mensaje As String) As cCatalogFormulario
        ' The property holds a column name, which is translated to the field name of this form. It
        ' must refer to a form-type field with a data form. Any failure returns Nothing and
        ' explains why in Mensaje.
        Dim NbCampoAlm As String = Me.PropiedadesAvanzadas.ItemValueSTR("tinymce_img_campoform", String.Empty)
        If cUtilCadena.IsNull(NbCampoAlm) Then
            Mensaje = Me.MiCom.GetWord("¬No se ha indicado un campo formulario válido como almacen de imágenes", Nothing) & ":" & NbCampoAlm
            Return Nothing
        Else
            'Comprobamos que el campo indicado está dentro del formulario:
            NbCampoAlm = Me.MiFormulario.NombreCampoXNombrecolumna(NbCampoAlm)
            ' A name that does not translate to a field of this form fails here, and the message
            ' shows the translated name.
            If Not Me.MiFormulario.CamposFormulario.Contains(NbCampoAlm) Then
                Mensaje = Me.MiCom.GetWord("¬No se ha indicado un campo formulario válido como almacen de imágenes", Nothing) & ":" & NbCampoAlm
                Return Nothing
            Else
                Dim oC As cCatalogProcesoCampo_Formulario = Nothing
                Try
                    ' The cast throws when the field is not a cCatalogProcesoCampo_Formulario.
                    ' That failure is turned into a message.
                    oC = CType(Me.MiFormulario.CamposFormulario.Item(NbCampoAlm), cCatalogProcesoCampo_Formulario)

                Catch ex As Exception
                    Mensaje = "Exception Loading " & NbCampoAlm & " Field:" & ex.Message
                    Return Nothing
                End Try

                If oC.FormularioParaDatos Is Nothing Then
                    Mensaje = "¬El campo-formulario es null " & NbCampoAlm
                    Return Nothing
                End If
                ' A data form that is not yet at least at Fase2_CargaElemental is loaded by its
                ' own name before being returned.
                If oC.FormularioParaDatos.EstadoDecarga < cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase2_CargaElemental Then
                    If Not oC.FormularioParaDatos.LoadXNombre(oC.FormularioParaDatos.Nombre, Nothing, False, False, String.Empty, String.Empty, False) Then
                        Mensaje = "¬Error al cargar el formulario de datos " & oC.Nombre
                        Return Nothing
                    End If
                End If
                Return oC.FormularioParaDatos
            End If
        End If
    End Function
    ''' <summary>
    ''' Inserts a record into the image-store form and saves the file bytes into it, both in one
    ''' transaction. It returns the new record id, or empty with Mensaje set on failure. For
    ''' example, with tinymce_img_campoform_sfile "IMG", the name goes to column IMG and the bytes
    ''' to IMGDATOS.
    ''' </summary>
    Public Function Insertar_Imagen_Inline(ByVal Nb As String, ByVal aBin As Byte(), ByVal aPadreIdValue As String, ByRef Mensaje As String) As String
        'NOTA: cuando nos llaman para que insertemos la imagen 
        '1 : Obtenemos el formulario de datos indicado como almacen de imágenes e insertamos un registro en él
        '2 : Guardamos el bin del fichero
        Dim IdReg As String = String.Empty
        ' Marks that a transaction was opened, so the Catch rolls back only when there is
        ' something to roll back.
        Dim EllocalTran As Boolean = False
        Try
            Dim oCF As cCatalogFormulario = Me.ObtenerFormularioAlmacenDeImagenes(Mensaje)

            Dim NbCampoImagenesAlm As String = Me.PropiedadesAvanzadas.ItemValueSTR("tinymce_img_campoform_sfile", String.Empty)

            ' The store form is checked before the transaction starts, so a missing store opens no
            ' transaction and Mensaje keeps the reason set by ObtenerFormularioAlmacenDeImagenes.
            If oCF Is Nothing Then Return String.Empty
            Me.BaseDatos.BeginTransaction()
            EllocalTran = True

            With Me.NewQueryGen
                .TipoOperacion = cQueryGen.eTipoOperacion.Insert
                .Table = oCF.TablaDatos

                'La temporalidad del foreign key la marcamos cuando comiteiemos el formulario de datos del usuario
                If IsNumeric(aPadreIdValue) Then
                    ' A numeric parent id is stored as a number, anything else as text. A numeric
                    ' value outside the Integer range makes CInt throw, which leads to the Catch
                    ' and a rollback.
                    .Values.Add(New cQueryGen.cParam2Insert("PPDRID", CInt(aPadreIdValue), cQueryGen.eTipoDato.Numerico, oCF.NombreColumnaPadreId))
                Else
                    .Values.Add(New cQueryGen.cParam2Insert("PPDRID", aPadreIdValue, cQueryGen.eTipoDato.Cadena, oCF.NombreColumnaPadreId))
                End If

                .Values.Add(New cQueryGen.cParam2Insert("PNB", Nb, cQueryGen.eTipoDato.Cadena, NbCampoImagenesAlm))

                .DbgTipo = CDebugItem.eTipoCodigo.CampoFormLoadDesign
                .DbgInfo = DbgInfo("Insertar_Imagen_Inline", Me.MiFormulario.Nombre, Me.Nombre)


                ' Runs the insert and reads back the generated value of the form's id column,
                ' which the file save then uses to find the row.
                IdReg = .Build_And_Execute_Insert_And_GetId(oCF.NbCampoID)
            End With
            ' Writes the bytes into the DATOS column of the row just inserted. If this fails, the
            ' insert is undone and an empty string is returned.
            If Not Me.BaseDatos.GuardarArchivo(oCF.TablaDatos, NbCampoImagenesAlm & "DATOS", "WHERE " & oCF.NbCampoID & "=" & IdReg, aBin) Then
                Me.BaseDatos.rollbacktransaction()
                Mensaje = "¬Error al subir el fichero Tabla:" & oCF.TablaDatos & " col:" & NbCampoImagenesAlm & "DATOS WHERE " & oCF.NbCampoID & "=" & IdReg
                Return String.Empty
            End If
            Me.BaseDatos.CommitTransaction()
        Catch ex As Exception
            If EllocalTran Then
                Me.BaseDatos.rollbacktransaction()
            End If
            Me.TrataError(ex, "Insertar_Imagen_Inline", "", False)
            Mensaje = ex.Message
            Return String.Empty
        End Try
        Return IdReg
    End Function
    ''' <summary>
    ''' Delegates to the field's data object, which must be a cDatoProcesoTextHTML for the cast to
    ''' succeed, and passes this field along with the file name.
    ''' </summary>
    Public Function Get_Tmp_URLFrom_AlmacenDeFicherosAdjuntos(ByVal NombreFichero As String) As String
        Return CType(Me.MiDatoProceso, cDatoProcesoTextHTML).Get_Tmp_URLFrom_AlmacenDeFicherosAdjuntos(NombreFichero, Me)
    End Function

    ''' <summary>
    ''' Same as in the code-editor field: the inherited property list without "computed".
    ''' </summary>
    Public Overrides ReadOnly Property Todas_las_propiedades_posibles() As cListaDePropiedades
        Get
            Dim l As cListaDePropiedades = MyBase.Todas_las_propiedades_posibles
            l.Remove("computed")
            Return l
        End Get
    End Property
End Class
