Imports _Comunes

''' <summary>
''' Modelo 2013 ,Almacena el Esquema XML para el control de métodos que producirán formularios (visualizar/Editar)
''' 
''' </summary>
''' <remarks></remarks>
<Serializable()> Public Class cSys_EsquemaXML
    Inherits cSys_EsquemaXMLBase

    ''' <summary>
    ''' The configuration picks version and location. Any value other than 0 to 4 leaves both at
    ''' the defaults set by the base constructor.
    ''' </summary>
    Public Sub New(ByVal acom As cComunArea)
        MyBase.New(acom)
        'Esquema XML por Configuración.

        Dim sconf As String = MiCom.Get_ConfigValue2String("CONFIG_FORM_USAR_ESQUEMA_XML", "1").ToLower.Trim 'Si está a 1 carga esquema XML por BD por defecto
        Dim srutaxml As String = MiCom.Get_ConfigValue2("CONFIG_FORM_USAR_ESQUEMA_XML_RUTA") 'Si está bd/0 --> BDPLAN, Otro-->Directorio en realId = Columna RutaUbicacion
        ' The value is lower-cased and trimmed before matching, and a missing key counts as
        ' "1".
        Select Case sconf

            Case "0" 'NO USAR ESQUEMA XML. 
                ' Version and location stay at the base defaults, so this instance works with
                ' no XML schema.
                Exit Sub

            ' V4 is used only when the data model has a SYS_ESQUEMAXML table. Otherwise V1
            ' from BDplan stays in force.
            Case "1", "2" 'POR DEFECTO USAR LA VERSION V1/V2 (Esquema XML DPLANV1 y DPLANV2 en BD).
                'Fuerza el uso desde BD de la versión 1/2
                Version = eVersionEsquemaXML.V1
                TipoUb = eTipoUbicacion.BDplan

                If acom.DataModel.Existe("SYS_ESQUEMAXML") Then
                    'Existe la Versión 4.
                    Version = eVersionEsquemaXML.V4
                    'Establece ruta o Ubicación
                    RutaUbicacion = srutaxml

                    ' Matching is case-insensitive and ignores spaces: " bdplan " also selects
                    ' the database. The path is then cleared, because database lookups are
                    ' filtered by schema Id and not by path.
                    If RutaUbicacion.ToUpper.Trim = "BDPLAN" Then
                        TipoUb = eTipoUbicacion.BDplan
                        RutaUbicacion = String.Empty
                    Else
                        TipoUb = eTipoUbicacion.Rutadir
                    End If
                End If


            ' IIf returns Object and evaluates both branches, so CType is needed to get the
            ' enum back.
            Case "3", "4" 'Usar Versión 4 por defecto.
                '20/04/2014: Desde XML en el directorio APP/DATA_INTERNAL/Repositorio_Datos
                Version = CType(IIf(sconf = "3", eVersionEsquemaXML.V3, eVersionEsquemaXML.V4), eVersionEsquemaXML)
                'Establece ruta o Ubicación
                RutaUbicacion = srutaxml
                ' Same rule as above: "BDPLAN" means database storage, and any other text is a
                ' folder relative to the application path.
                If RutaUbicacion.ToUpper.Trim = "BDPLAN" Then
                    TipoUb = eTipoUbicacion.BDplan
                    RutaUbicacion = String.Empty
                Else
                    TipoUb = eTipoUbicacion.Rutadir
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Identificador de fila
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Id As String
        Get
            Return pId
        End Get
    End Property

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property ModoCarga As eModoCarga
        Get
            'Desde Base de Datos (Formato XML)
            Return eModoCarga.Base_De_Datos_XML
        End Get
    End Property

    ''' <summary>
    ''' Carga los parámetros que definen el Esquema XML buscando por ID. (Versiones 2,4+)
    ''' </summary>
    ''' <param name="aId">Identificador de Registro de SYS_ESQUEMAXML</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadXId(ByVal aId As String) As Boolean
        Try
            Dim sel As cSelect_ 'cSel_SYS_ESQUEMAXML
            ' A non-numeric aId throws in CInt. The error is reported and the function returns
            ' False, its default value.
            sel = BaseDatos.Select_AllColumnsXId("SYS_ESQUEMAXML", , "ID", CInt(aId), cQueryGen.eTipoDato.Int, , , DbgInfo("LoadXId", aId))
            LoadXId = LoadXRow(sel)
            ' LoadXRow does not close the selector, so closing it is the caller's job.
            sel.Close()
        Catch ex As Exception
            TrataError(ex, "LoadXId (" & aId & ")")
        End Try
    End Function

    ''' <summary>
    ''' Carga los parámetros que definen el Esquema XML buscando por Selector. (Versiones 2,4+)
    ''' </summary>
    ''' <param name="Sel">Selector de Registro de SYS_ESQUEMAXML</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadXRow(ByRef Sel As cSelect_) As Boolean
        Try
            ' An empty result returns False and leaves the current fields unchanged.
            If Sel.EOF Then Return False
            ' pId is assigned first so that an error in a later column is reported with this
            ' row's Id.
            pId = Sel.Campo("id").ToString
            Nombre = Sel.Campo("nombre").ToString
            ' A missing tipoubicacion column gives 0.
            TipoUb = Sel.CampoNumSiExiste("tipoubicacion", 0)
            Descripcion = Sel.CampoSiExiste("descripcion", String.Empty).ToString
            XDefecto = Sel.CampoBoolSiExiste("xdefecto", False)

            Return True
        Catch ex As Exception
            TrataError(ex, "LoadXRow (" & pId & ")")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Carga las opciones del Esquema XML por defecto. (Versiones 2,4+,...)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadDefault() As Boolean
        Try
            'Solo ejecutar si no es V1
            If CInt(Version) <= 2 Then Return True

            LoadDefault = False

            'DATOS DE Y|desde BD por defecto
            Dim sel As cSelect_ 'cSel_SYS_ESQUEMAXML

            'Comprobar que existe el Esquema XML V4 . 
            sel = BaseDatos.Select_AllColumnsXId("SYS_ESQUEMAXML", 1, "XDEFECTO", 1, cQueryGen.eTipoDato.Int, , , DbgInfo("LoadDefault"))
            ' With no row flagged XDEFECTO=1, the default schema is created only if the table
            ' is completely empty. If rows exist but none is the default, the result is False.
            If sel.EOF Then
                ' The first selector is closed here because the variable is reused for the
                ' count query.
                sel.Close()
                'Sin esquema XML por defecto
                'Comprobar si no hay ningún registro (Hay que asegurar que exista el Esquema XML por defecto)

                'Select COUNT (*) From SYS_ESQUEMAXML
                Dim q As cQueryGen = NewQueryGen
                With q
                    .Table = "SYS_ESQUEMAXML"
                    .Columnas.Add(New cQueryGen.cExpFuncion("COUNT*"))
                    .DbgTipo = CDebugItem.eTipoCodigo.NoDefinido
                    .DbgInfo = DbgInfo("LoadDefault")
                End With
                sel = q.Build_And_Execute_Select

                ' Column 0 holds the COUNT result.
                If sel.CampoNum(0) = 0 Then
                    'No Existe ningún Esquema XML
                    If CrearDefault() Then
                        LoadDefault = True
                    End If
                End If
            Else
                ' A row flagged as default fills this instance from that row.
                LoadDefault = LoadXRow(sel)
            End If
            sel.Close()

            Return LoadDefault

        Catch ex As Exception
            TrataError(ex, "LoadDefault (" & pId & ")")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Carga el XML del Repositorio de Datos. (Versiones 3,4+,...)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Cargar_EsquemaXML_Repositorios() As System.Xml.XmlDocument
        ' V1 has no repository schema, so Nothing is returned.
        If Version = eVersionEsquemaXML.V1 Then Return Nothing
        If TipoUb = eTipoUbicacion.BDplan Then
            Return Get_EsquemaXMLDPLANV2_DesdeBD(REPOSITORIOS)
        Else
            Return Get_EsquemaXMLDPLANV2_DesdeFichero(REPOSITORIOS)
        End If
    End Function

    ''' <summary>
    ''' Carga el XML del Repositorio de Arbol indicado. (Versiones 3,4+,...)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Cargar_EsquemaXML_ArbolDeRepositorio(ByVal aRep As cRepositorio) As System.Xml.XmlDocument
        If Version = eVersionEsquemaXML.V1 Then Return Nothing
        If TipoUb = eTipoUbicacion.BDplan Then
            ' The whole name is lower-cased further down, so upper-case letters in the Id
            ' still match stored names.
            Return Get_EsquemaXMLDPLANV2_DesdeBD("_arbol." & aRep.Id & ".xml")
        Else
            Return Get_EsquemaXMLDPLANV2_DesdeFichero("_arbol." & aRep.Id & ".xml")
        End If
    End Function


    Public Overrides Function Cargar_EsquemaXML_Formulario(ByVal aNombre As String) As System.Xml.XmlDocument
        If Version = eVersionEsquemaXML.V1 Then Return Nothing
        'Obtener nombre
        aNombre = aNombre.Trim.ToLower
        If TipoUb = eTipoUbicacion.BDplan Then
            Return Get_EsquemaXMLDPLANV2_DesdeBD(aNombre & ".xml")
        Else
            Return Get_EsquemaXMLDPLANV2_DesdeFichero(aNombre & ".xml")
        End If
    End Function


    ''' <summary>
    ''' Carga el Esquema XML v2+ (DPLANV2) usando un fichero XML de disco. (Versión 3,4+, ...)
    ''' </summary>
    ''' <param name="Nombre">Identificador de Fichero (Nombre formateado sin extensión)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function Get_EsquemaXMLDPLANV2_DesdeFichero(ByVal Nombre As String) As System.Xml.XmlDocument
        Try
            'Solo admite la versión 2 y posteriores
            If Version < eVersionEsquemaXML.DPLANV2 Then Return Nothing

            'Obtiene la ruta de archivos a X utilizar en la configuración
            Dim srutaxml As String = MiCom.Get_ConfigValue2("CONFIG_FORM_USAR_ESQUEMA_XML_RUTA")

            ' The folder comes from configuration on every call, not from RutaUbicacion.
            ' Example: folder "repo" and name "x.xml" give SessionAppPath\repo\x.xml.
            Dim sruta As String = MiCom.SessionAppPath & "\" & srutaxml & "\" & Nombre.ToLower.Trim

            Dim mydoc As New System.Xml.XmlDocument
            mydoc.Load(sruta)
            Return mydoc
        Catch ex As Exception
            ' Any read or parse error is reported and Nothing is returned.
            TrataErrorSTATIC(ex, MiCom, "Get_EsquemaXML_DesdeFichero(" & Nombre & ")")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Carga el Esquema XML v2+ (DPLANV2) usando un Nombre registrado en la tabla SYS_ESQUEMAXML_ARCHIVO. (Versiones 3,4+,...)
    ''' </summary>
    ''' <param name="aNombre">Identificador del Registro (Nombre formateado sin extensión)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function Get_EsquemaXMLDPLANV2_DesdeBD(ByVal aNombre As String) As System.Xml.XmlDocument
        Try
            'Get LÓGICA usando tipo Ubicación en [Archivo/BD]
            Dim q As cQueryGen = NewQueryGen
            With q
                .Table = "SYS_ESQUEMAXML_ARCHIVO"
                .WhereCondition.Booleancond = cQueryGen.eBooleanCond.AmbosIguales
                ' The name is passed as a parameter and lower-cased, in line with AddXML.
                .WhereCondition.Condiciones.Add(New cQueryGen.cCond("NOMBRE", cQueryGen.eTipoCond.EqualTo, New cQueryGen.cExpParameter(.AddParam(New cQueryGen.cParam("PNB", aNombre.ToLower.Trim, cQueryGen.eTipoDato.Txt)))))
                ' The lookup is limited to this schema's Id, so the same file name can exist
                ' under several schemas.
                .WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("IDESQUEMA=" & Id))
                .DbgInfo = DbgInfo("Get_EsquemaXMLDPLANV2_DesdeBD", aNombre)
            End With
            Dim sel As cSelect_ = q.Build_And_Execute_Select
            ' A missing row also returns Nothing, just like an error, so callers cannot tell
            ' the two cases apart.
            If sel.EOF Then sel.Close() : Return Nothing
            Dim mydoc As New System.Xml.XmlDocument
            Dim dato As Object = sel.Campo("XML")
            sel.Close()
            ' The XML column may come back already parsed or as text. Both forms are accepted.
            If TypeOf dato Is System.Xml.XmlDocument Then
                mydoc = dato
            Else
                mydoc.LoadXml(dato.ToString)
            End If

            Return mydoc
        Catch ex As Exception
            TrataError(ex, "Get_XMLDocumentXNombre (" & aNombre & ")")
            Return Nothing
        End Try
    End Function



    ''' <summary>
    ''' Guarda un archivo en un Esquema XML de la BD. (Versiones 3,4+, ...)
    ''' </summary>
    ''' <param name="aCom"></param>
    ''' <param name="Nombre"></param>
    ''' <param name="aXML"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shared Function Guardar_EsquemaXML(ByVal aCom As cComunArea, ByVal Nombre As String, ByVal aXML As System.Xml.XmlDocument) As Boolean

        ' The file goes to the default schema, where the loader reads it, through the schema's own
        ' RemoveXMLXNombre and AddXML. Removing by name before adding keeps at most one row per
        ' name. If the add fails after the removal, the old row is already gone.
        Try
            Dim lEsq As New cSys_EsquemaXML(aCom)
            If Not lEsq.LoadDefault Then lEsq.CrearDefault()

            'Primero borrar el existente
            lEsq.RemoveXMLXNombre(Nombre)

            'Insertar el registro elegido
            Return lEsq.AddXML(Nombre, aXML)

        Catch ex As Exception
            TrataErrorSTATIC(ex, aCom, "Guardar_EsquemaXML(" & Nombre & ")")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Devuelve un Selector a partir del nombre de formulario indicado en la tabla SYS_ESQUEMAXML_FORMULARIOS
    ''' </summary>
    ''' <param name="aCom"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Get_EsquemaXML_Formularios(ByVal aCom As cComunArea) As cSelect_
        ' The selector is returned open and the caller must close it. On error the result is
        ' Nothing.
        Try
            Dim q As cQueryGen = aCom.BaseDatos.NewQueryGenerator
            ' The table name comes from the data model, not from a constant.
            q.Table = aCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA
            q.Columnas = cQueryGen._Str2ListOfColumns("CATALOGFORMULARIODESIGNER,ESQUEMAXML")
            q.DbgTipo = CDebugItem.eTipoCodigo.NoDefinido
            q.DbgInfo = "cSys_EsquemaXML|Get_EsquemaXML_Formularios"
            Return q.Build_And_Execute_Select
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aCom, "Get_EsquemaXML_Formularios")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Crea el Esquema XML por defecto en la BD.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CrearDefault() As Boolean
        Try
            Nombre = "default"
            TipoUb = eTipoUbicacion.BDplan
            XDefecto = True
            ' Descripcion is Nothing here, so it is inserted as a null description.
            Descripcion = Nothing
            ' Insert returns Object holding True or False, hence the CBool.
            Return CBool(Insert())
        Catch ex As Exception
            TrataError(ex, "CrearDefault")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserta el registro del Esquema XML en SYS_ESQUEMAXML y obtiene su Id.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Insert() As Object
        Try
            Dim q As cQueryGen = NewQueryGen
            q.TipoOperacion = cQueryGen.eTipoOperacion.InsertInto
            q.Table = "SYS_ESQUEMAXML"
            q.Values.Add(New cQueryGen.cParam2Insert("PN", Nombre, cQueryGen.eTipoDato.Txt, "NOMBRE"))
            q.Values.Add(New cQueryGen.cParam2Insert("PTU", CInt(TipoUb), cQueryGen.eTipoDato.Int, "TIPOUBICACION"))
            q.Values.Add(New cQueryGen.cParam2Insert("PD", Descripcion, cQueryGen.eTipoDato.Txt, "DESCRIPCION"))
            ' XDEFECTO is stored as 1 or NULL and never as 0, which is the form LoadDefault
            ' looks for (XDEFECTO = 1).
            q.Values.Add(New cQueryGen.cParam2Insert("PPD", IIf(XDefecto, 1, DBNull.Value), cQueryGen.eTipoDato.Int, "XDEFECTO"))
            q.DbgTipo = CDebugItem.eTipoCodigo.NoDefinido
            q.DbgInfo = DbgInfo("Insert", Nombre)
            ' pId receives the generated Id. Clear, AddXML and RemoveXMLXNombre all depend on
            ' it.
            pId = q.Build_And_Execute_Insert_And_GetId("ID")
            Return True
        Catch ex As Exception
            TrataError(ex, "Insert")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Borra todos los archivos XML del Esquema en SYS_ESQUEMAXML_ARCHIVO.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Clear() As Boolean
        Try
            Dim q As cQueryGen = MiCom.BaseDatos.NewQueryGenerator
            q.Table = "SYS_ESQUEMAXML_ARCHIVO"
            q.TipoOperacion = cQueryGen.eTipoOperacion.DeleteFrom
            ' This needs a numeric pId. An empty pId throws in CInt, and the function returns
            ' False.
            q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("IDESQUEMA", cQueryGen.eTipoCond.EqualTo, New cQueryGen.cExpParameter(q.AddParam(New cQueryGen.cParam("PID", CInt(pId), cQueryGen.eTipoDato.Int)))))
            q.DbgTipo = CDebugItem.eTipoCodigo.NoDefinido
            q.DbgInfo = DbgInfo("Clear")
            q.Build_And_Execute_Delete()
            Return True
        Catch ex As Exception
            TrataError(ex, "LimpiaFicheros")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Añade un archivo XML al Esquema en SYS_ESQUEMAXML_ARCHIVO.
    ''' </summary>
    ''' <param name="Nombre">Nombre del archivo</param>
    ''' <param name="XMLDoc">Documento XML</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddXML(ByVal Nombre As String, ByVal XMLDoc As System.Xml.XmlDocument) As Boolean
        Try
            Dim q As cQueryGen = NewQueryGen
            q.TipoOperacion = cQueryGen.eTipoOperacion.InsertInto
            q.Table = "SYS_ESQUEMAXML_ARCHIVO"
            ' The file is tied to the current pId, so Insert or a Load must have run first.
            q.Values.Add(New cQueryGen.cParam2Insert("PID", CInt(pId), cQueryGen.eTipoDato.Int, "IDESQUEMA"))
            ' The name is stored lower-cased and trimmed, which is the form every lookup uses.
            q.Values.Add(New cQueryGen.cParam2Insert("PNB", Nombre.ToLower.Trim, cQueryGen.eTipoDato.Txt, "NOMBRE"))
            q.Values.Add(New cQueryGen.cParam2Insert("PXML", XMLDoc.InnerXml, cQueryGen.eTipoDato.Txt, "XML"))
            q.DbgTipo = CDebugItem.eTipoCodigo.NoDefinido
            q.DbgInfo = DbgInfo("AddXML", Me.Nombre)
            ' This only inserts. An existing file with the same name and schema is not
            ' removed, so call RemoveXMLXNombre first to replace one.
            q.Build_And_Execute_Insert_And_GetId("ID")
            Return True
        Catch ex As Exception
            TrataError(ex, "AddXML_FromBD")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina un archivo XML del Esquema por su nombre.
    ''' </summary>
    ''' <param name="Nombre">Nombre del archivo</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveXMLXNombre(ByVal Nombre As String) As Boolean
        Try
            Dim q As cQueryGen = MiCom.BaseDatos.NewQueryGenerator
            q.Table = "SYS_ESQUEMAXML_ARCHIVO"
            q.TipoOperacion = cQueryGen.eTipoOperacion.DeleteFrom
            q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AmbosIguales
            ' Name and schema Id together select the row, with the name normalised the same
            ' way as in AddXML.
            q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("NOMBRE", cQueryGen.eTipoCond.EqualTo, New cQueryGen.cExpParameter(q.AddParam(New cQueryGen.cParam("PNB", Nombre.ToLower.Trim, cQueryGen.eTipoDato.Txt)))))
            q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("IDESQUEMA", cQueryGen.eTipoCond.EqualTo, New cQueryGen.cExpParameter(q.AddParam(New cQueryGen.cParam("PID", CInt(pId), cQueryGen.eTipoDato.Int)))))
            q.DbgTipo = CDebugItem.eTipoCodigo.NoDefinido
            q.DbgInfo = DbgInfo("RemoveXMLXNombre", Nombre)
            q.Build_And_Execute_Delete()
            Return True
        Catch ex As Exception
            TrataError(ex, "RemoveXMLXNombre_FromBD")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Genera los archivos XML de Repositorios y Arboles del Repositorio en la BD.
    ''' </summary>
    ''' <param name="aCom"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Generar_EsquemaXML_Repositorios(ByVal aCom As cComunArea) As Boolean
        Try

            Dim mydoc As System.Xml.XmlDocument

            'REPOSITORIOS XML
            mydoc = cRepositorio.TodosLosRepositorios2XML(aCom)
            ' The repository list is saved first. If that save fails, the function stops
            ' before any tree is saved.
            If Guardar_EsquemaXML(aCom, REPOSITORIOS, mydoc) = False Then Return False

            'ARBOLES
            For Each rep As cRepositorio In cRepositorio.TodosLosRepositoriosXBBDD(aCom, False, False)
                ' Only tree repositories that are not development ones get a saved tree
                ' schema.
                If rep.Tipo = cRepositorio.eTipo.Arbol And Not rep.Desarrollo Then
                    mydoc = rep.TodosLosElementos2XML()
                    If Not mydoc Is Nothing Then
                        ' The save result is not checked, so a failed tree save does not stop
                        ' the loop or change the result.
                        Guardar_EsquemaXML(aCom, "_arbol." & rep.Id & ".xml", mydoc)
                    End If
                End If
            Next

            Return True

        Catch ex As Exception
            ' After an error the function returns False, its default value.
            cClaseBase.TrataErrorSTATIC(ex, aCom, "Generar_EsquemaXML_Repositorios")
        End Try

    End Function


End Class
