Imports System.Xml
Imports _Comunes
Imports _Apunte

''' <summary>
''' The XML schema of the application: the full export (cEsquemaXMLGenerador.GenerarEsquemaXML_Completo)
''' of a form designed with an image, a tree repository and the catalog process of
''' db/schema_procesos.sql, stored in the default schema (SYS_ESQUEMAXML_ARCHIVO) and written to a
''' folder, then read back as the pages read it. Rows use ids from 930 up and are removed at the end.
''' </summary>
Public Class EsquemaTests
    <Fact>
    Public Sub ExportaFormularioArbolYProcesoYLosLeeDelEsquema()
        Dim Com As cComunArea = IniciarSesion(AbrirBaseDeDatos())
        Dim BD As cbasedatos = Com.BaseDatos
        Dim Mensaje As String = String.Empty
        Dim Ruta As String = IO.Path.Combine(IO.Path.GetTempPath(), "esquema" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Ruta)
        Dim Logo As Byte() = {137, 80, 78, 71, 0, 255, 1, 2}
        Dim Imagen As cCatalogFormularioElementoDiseno = Nothing
        Dim Fase As cCatalogProcesoFase = Nothing, Respuesta As cCatalogProcesoRespuesta = Nothing
        Try
            ' A form with a field and an image element, designed as the web designer does.
            Dim Viejo As New cCatalogFormulario(Com) With {.DisenoDesdeWeb = True}
            If Viejo.LoadXNombre_ParaDiseno("esqprueba.ficha") Then Viejo.Delete(False)
            BD.EjecutarComando("DROP TABLE IF EXISTS ESQPRUEBA")
            BD.CreateTableConPrimaryKey("ESQPRUEBA", "ID")
            Assert.NotNull(cCatalogFormulario.CreateForm(Com, "ESQPRUEBA", "ficha", "ID", "Ficha", Mensaje))
            Dim F As New cCatalogFormulario(Com) With {.DisenoDesdeWeb = True}
            Assert.True(F.LoadXNombre_ParaDiseno("esqprueba.ficha"))
            Dim Blq As cCatalogFormularioBloque = CType(CType(F.Tabs(1), cCatalogFormularioTab).BloquesHijos(1), cCatalogFormularioBloque)
            Assert.True(Blq.AddNewCTRL("nombre", eTipoCampoformulario.Texto, "50", True, "ESQPRUEBA", "Nombre", False, True, True, Mensaje) IsNot Nothing, Mensaje)
            Imagen = Blq.AddNewED_Resp(Com, cCatalogFormularioElementoDiseno.eTipoElementoDiseno.Imagen)
            Assert.True(F.Save(Mensaje, True, True), Mensaje)
            Assert.True(BD.GuardarArchivo("catalogformulariodesignerelementodiseno", "datos", "WHERE id = " & CInt(Imagen.Id), Logo))

            ' A tree repository with one level, a script library, and a phase with its answer in the
            ' catalog process whose role is a parametrizable one.
            BD.EjecutarComando("INSERT INTO repositorio (id, nombre, tipo, orden) VALUES (930, 'Arbol del esquema', 1, 1)")
            BD.EjecutarComando("INSERT INTO repositorioelemento (id, repositorio, nbcampoid, nbcampodescripcion, sqlfrom, orden) VALUES (9301, 930, 'id', 'nombre', 'FROM area', 1)")
            BD.EjecutarComando("INSERT INTO catalogpro (nombre, tipo, value) VALUES ('esqlib', 0, 'function f() { return 1 < 2; }')")
            Dim Catalogo As New cCatalogProceso(Com)
            Assert.True(Catalogo.Load("900"))
            Fase = Catalogo.CrearNuevaFase(String.Empty, Mensaje)
            Assert.True(Fase IsNot Nothing, Mensaje)
            Respuesta = Catalogo.CrearNuevaBifurcacion(Fase.ID, String.Empty, Mensaje)
            Assert.True(Respuesta IsNot Nothing, Mensaje)
            BD.EjecutarComando("INSERT INTO wf_catalogtiporolparametrizable (id, txtsql) VALUES (930, 'SELECT id FROM contrato')")
            BD.EjecutarComando("INSERT INTO wf_catalog_tiporol (id, tipo, id_tipo, descripcion) VALUES (930, 8, 930, 'Por consulta')")
            BD.EjecutarComando("UPDATE wf_catalogfase SET tipo_rol = 930 WHERE id = @F", Parametros:=New Hashtable From {{"F", CInt(Fase.ID)}})

            Assert.True(cEsquemaXMLGenerador.GenerarEsquemaXML_Completo(Com, Ruta, String.Empty))

            ' Written to the folder: the form, the process, the tree, the script library and the image.
            Dim Archivos As New List(Of String)
            For Each A As String In IO.Directory.GetFiles(Ruta)
                Archivos.Add(IO.Path.GetFileName(A))
            Next
            Assert.Contains("esqprueba.ficha.xml", Archivos)
            Assert.Contains("_repositorios.xml", Archivos)
            Assert.Contains("_arbol.930.xml", Archivos)
            Assert.Contains("_proceso.900.xml", Archivos)
            Dim Libreria As New XmlDocument
            Libreria.Load(IO.Path.Combine(Ruta, "_catalogpro_esqlib.xml"))
            Assert.Equal("function f() { return 1 < 2; }", Libreria.DocumentElement.InnerText)
            Assert.Equal(Logo, IO.File.ReadAllBytes(IO.Path.Combine(Ruta, "ed" & Imagen.Id & ".jpg")))

            ' Read back from the default schema in the database.
            Dim Esquema As cSys_EsquemaXML = Com.MiEsquemaXML
            Dim Arbol As XmlDocument = Esquema.Cargar_EsquemaXML_ArbolDeRepositorio(Com.RepositorioXId("930"))
            Assert.Equal("9301", Arbol.SelectSingleNode("/arbol/repositorioelemento/@id").Value)
            Assert.Contains(cRepositorio.TodosLosRepositoriosXEsquemaXML(Com).Cast(Of cRepositorio).Select(Function(R) R.Id), Function(Id) Id = "930")
            ' The repositories and trees regenerated on their own go to the same default schema.
            BD.EjecutarComando("DELETE FROM sys_esquemaxml_archivo WHERE nombre = '_arbol.930.xml'")
            Assert.True(cSys_EsquemaXML.Generar_EsquemaXML_Repositorios(Com))
            Assert.Equal("9301", Esquema.Cargar_EsquemaXML_ArbolDeRepositorio(Com.RepositorioXId("930")).SelectSingleNode("/arbol/repositorioelemento/@id").Value)
            Dim Proceso As New XmlDocument
            Proceso.Load(IO.Path.Combine(Ruta, "_proceso.900.xml"))
            Dim NodoFase As XmlElement = Proceso.SelectSingleNode("/proceso/fase[@id='" & Fase.ID & "']")
            Assert.NotNull(NodoFase)
            Assert.Equal(Respuesta.Id, NodoFase.SelectSingleNode("respuesta/@id").Value)
            Assert.Equal("SELECT id FROM contrato", NodoFase.SelectSingleNode("tiporol[@id='930']/@txtsql").Value)
            Dim Leido As cCatalogFormulario = cCatalogFormulario.GetApropiateFormulario(Com, "esqprueba.ficha", Nothing, Nothing)
            Assert.Equal(1, Leido.CamposFormulario.Count)
            Dim Extraido As String = IO.Path.Combine(Ruta, "leido.jpg")
            Assert.True(Imagen.ExtractFichero(Extraido))
            Assert.Equal(Logo, IO.File.ReadAllBytes(Extraido))
        Finally
            Dim D As New cCatalogFormulario(Com) With {.DisenoDesdeWeb = True}
            If D.LoadXNombre_ParaDiseno("esqprueba.ficha") Then D.Delete(False)
            BD.EjecutarComando("DROP TABLE IF EXISTS ESQPRUEBA")
            BD.EjecutarComando("DELETE FROM repositorioelemento WHERE repositorio = 930")
            BD.EjecutarComando("DELETE FROM repositorio WHERE id = 930")
            BD.EjecutarComando("DELETE FROM catalogpro WHERE nombre = 'esqlib'")
            If Respuesta IsNot Nothing Then BD.EjecutarComando("DELETE FROM wf_catalogrespuesta WHERE id = @R", Parametros:=New Hashtable From {{"R", CInt(Respuesta.Id)}})
            If Fase IsNot Nothing Then BD.EjecutarComando("DELETE FROM wf_catalogfase WHERE id = @F", Parametros:=New Hashtable From {{"F", CInt(Fase.ID)}})
            BD.EjecutarComando("DELETE FROM wf_catalog_tiporol WHERE id = 930")
            BD.EjecutarComando("DELETE FROM wf_catalogtiporolparametrizable WHERE id = 930")
            BD.EjecutarComando("DELETE FROM sys_esquemaxml_archivo WHERE nombre IN (@E, '_catalogpro_esqlib.xml', '_arbol.930.xml')",
                               Parametros:=New Hashtable From {{"E", "ed" & If(Imagen Is Nothing, String.Empty, Imagen.Id)}})
            IO.Directory.Delete(Ruta, True)
            BD.Cerrar()
        End Try
    End Sub

    ''' <summary>A link of a URL (ENLACEWEB) saved with its parameters and read back by its id, as a page opens it.</summary>
    <Fact>
    Public Sub UnEnlaceGuardadoSeLeePorSuIdConSusParametros()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Dim Enlace As New cEnlacePlan_URLParams(BD) With {.IdAgenda = "41", .IdContrato = "7"}
        Assert.True(Enlace.Save())
        Dim Leido As New cEnlacePlan_URLParams(BD)
        Assert.True(Leido.LoadXId(Enlace.Id))
        Assert.Equal("41", Leido.Querystring("IdAgenda"))
        Assert.Null(Leido.Querystring("IdProceso"))
        Assert.False(New cEnlacePlan_URLParams(BD).LoadXId("x"))
        BD.EjecutarComando("DELETE FROM enlaceweb WHERE id = @I", Parametros:=New Hashtable From {{"I", CInt(Enlace.Id)}})
        BD.Cerrar()
    End Sub
End Class
