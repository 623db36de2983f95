Imports System.Collections.Specialized
Imports _Comunes
Imports _Apunte

''' <summary>
''' Form catalogs as the web designer and the form pages use them: the form is created and laid
''' out through the designer (CreateForm, AddNewCTRL, AddNewED_Resp, Save), then a record of its
''' data table is saved, loaded and deleted through the form read back from its XML schema, and
''' from its version 1 definition once the form is back in absolute proportions.
''' </summary>
Public Class FormulariosTests
    ''' <summary>Signs in (unless Com is given) and designs form "tabla.ficha" on a new table TABLA, loaded for design.</summary>
    Friend Shared Function pNuevoFormulario(Tabla As String, ByRef Com As cComunArea) As cCatalogFormulario
        Dim Mensaje As String = String.Empty
        If Com Is Nothing Then Com = IniciarSesion(AbrirBaseDeDatos())
        ' What an interrupted run may have left.
        Dim Viejo As New cCatalogFormulario(Com) With {.DisenoDesdeWeb = True}
        If Viejo.LoadXNombre_ParaDiseno(Tabla.ToLower & ".ficha") Then Viejo.Delete(False)
        Com.BaseDatos.EjecutarComando("DROP TABLE IF EXISTS " & Tabla)
        Com.BaseDatos.CreateTableConPrimaryKey(Tabla, "ID")
        Assert.NotNull(cCatalogFormulario.CreateForm(Com, Tabla, "ficha", "ID", "Ficha", Mensaje))
        Dim F As New cCatalogFormulario(Com) With {.DisenoDesdeWeb = True}
        Assert.True(F.LoadXNombre_ParaDiseno(Tabla.ToLower & ".ficha"))
        Return F
    End Function

    Friend Shared Function pBloque(F As cCatalogFormulario) As cCatalogFormularioBloque
        Return CType(CType(F.Tabs(1), cCatalogFormularioTab).BloquesHijos(1), cCatalogFormularioBloque)
    End Function

    Private Shared Function pDato(F As cCatalogFormulario, Nombre As String) As cDatoProceso
        Return CType(F.DatosFormulario(Nombre), cDatoProceso)
    End Function

    <Fact>
    Public Sub DisenaGuardaCargaYBorraUnRegistro()
        Dim Com As cComunArea = Nothing
        Dim Mensaje As String = String.Empty
        Dim F As cCatalogFormulario = pNuevoFormulario("FRMPRUEBA", Com)
        Dim Blq As cCatalogFormularioBloque = pBloque(F)
        Assert.True(Blq.AddNewCTRL("nombre", eTipoCampoformulario.Texto, "50", True, "FRMPRUEBA", "Nombre", False, True, True, Mensaje) IsNot Nothing, Mensaje)
        Assert.True(Blq.AddNewCTRL("edad", eTipoCampoformulario.NumericoEntero, "", True, "FRMPRUEBA", "Edad", False, False, True, Mensaje) IsNot Nothing, Mensaje)
        Assert.True(Blq.AddNewCTRL("notas", eTipoCampoformulario.TextoHTML, "", True, "FRMPRUEBA", "Notas", False, False, True, Mensaje) IsNot Nothing, Mensaje)
        Assert.NotNull(Blq.AddNewED_Resp(Com, cCatalogFormularioElementoDiseno.eTipoElementoDiseno.Texto))
        Assert.True(F.Save(Mensaje, True, True), Mensaje)

        ' A new record through the form read from the schema the save regenerated.
        Dim R As cCatalogFormulario = cCatalogFormulario.GetApropiateFormulario(Com, "frmprueba.ficha", Nothing, Nothing)
        Assert.True(pDato(R, "nombre").ModificarDato("Ana", Mensaje), Mensaje)
        Assert.True(pDato(R, "edad").ModificarDato(41, Mensaje), Mensaje)
        Assert.True(pDato(R, "notas").ModificarDato("<b>Hola</b>", Mensaje), Mensaje)
        Assert.True(R.GuardarValoresDelFormulario_(Mensaje:=Mensaje, InsertarNuevoRegistro:=True), Mensaje)
        Dim Id As String = R.IdRegistroDatos
        Assert.False(String.IsNullOrEmpty(Id))

        ' Loaded with structure and data, changed and saved again.
        Dim L As New cCatalogFormulario(Com)
        Assert.True(L.LoadXNombre("frmprueba.ficha", Nothing, True, True, Id, String.Empty, True))
        Assert.Equal(1, L.ElementosDiseno.Count)
        Assert.Equal("Ana", pDato(L, "nombre").ObjValor.ToString)
        Assert.Equal(41, CInt(pDato(L, "edad").ObjValor))
        Assert.Equal("<b>Hola</b>", pDato(L, "notas").ObjValor.ToString)
        Assert.True(pDato(L, "edad").ModificarDato(42, Mensaje), Mensaje)
        Assert.True(L.GuardarValoresDelFormulario_(Mensaje:=Mensaje), Mensaje)
        Dim L2 As New cCatalogFormulario(Com)
        Assert.True(L2.LoadXNombre("frmprueba.ficha", Nothing, True, True, Id, String.Empty, True))
        Assert.Equal(42, CInt(pDato(L2, "edad").ObjValor))

        ' Back to absolute proportions, the form is read from the definition in its annex table.
        Assert.True(cCatalogFormulario.Revertir_Responsive_A_PA(Com, "frmprueba.ficha"))
        Dim P As New cCatalogFormulario(Com)
        Assert.True(P.LoadXNombre("frmprueba.ficha", Nothing, True, True, Id, String.Empty, True))
        Assert.Equal(42, CInt(pDato(P, "edad").ObjValor))
        Assert.Equal(1, P.Tabs.Count)

        ' The record read through an advanced field of the form.
        Dim Avanzado As New cDatoProcesoCampoAvanzado(Com, eTipoCampoformulario.CampoAvanzado, "frmprueba.ficha") With {.DatoFormulario_IdRegistroDatos = Id}
        Assert.True(Avanzado.CargarDatosDelCampoAvanzado())
        Assert.Equal(42, CInt(Avanzado.Row.Campo("edad")))

        Assert.True(L2.EliminarRegistroDelFormulario(Id, Mensaje, True), Mensaje)
        Assert.Equal(0, Com.BaseDatos.Select_AllRows("FRMPRUEBA").Count)

        ' Deleting the form, as loaded for design, removes its whole definition.
        Dim D As New cCatalogFormulario(Com) With {.DisenoDesdeWeb = True}
        Assert.True(D.LoadXNombre_ParaDiseno("frmprueba.ficha"))
        ' The field loaded for design keeps its property under its name in upper case.
        Assert.True(CType(D.CamposFormulario("nombre"), cCatalogProcesoCampo).Modifica_propiedad(Mensaje, New cPropiedadAvanzada("cssclass") With {.ValorReal = "rojo", .TipoGuardado = cPropiedad.eTipoGuardado.PA}), Mensaje)
        Assert.True(D.Delete(False))
        Assert.Equal(0, Com.BaseDatos.Select_AllColumnsXId(Com.DataModel.CATALOGFORMULARIOTAB, , "RFORMULARIO", "frmprueba.ficha", cQueryGen.eTipoDato.Texto).Count)
        Assert.Equal(0, Com.BaseDatos.Select_AllColumnsXId(Com.DataModel.CATALOGFORMULARIODESIGNER, , "NOMBRE", "frmprueba.ficha", cQueryGen.eTipoDato.Texto).Count)
        Assert.Equal(0, Com.BaseDatos.Select_AllColumnsXId(Com.DataModel.CATALOGFORMULARIODESIGNER_PA, , "NOMBRE", "frmprueba.ficha", cQueryGen.eTipoDato.Texto).Count)
        Com.BaseDatos.EjecutarComando("DROP TABLE FRMPRUEBA")
        Com.BaseDatos.Cerrar()
    End Sub

    <Fact>
    Public Sub ReglasDelDisenoYDelGuardado()
        Dim Com As cComunArea = Nothing
        Dim Mensaje As String = String.Empty
        Dim F As cCatalogFormulario = pNuevoFormulario("FRMREGLAS", Com)
        Dim Blq As cCatalogFormularioBloque = pBloque(F)
        Assert.True(Blq.AddNewCTRL("nombre", eTipoCampoformulario.Texto, "50", True, "FRMREGLAS", "Nombre", False, True, True, Mensaje) IsNot Nothing, Mensaje)
        ' Without ALTER the column must already be in the table.
        Assert.Null(Blq.AddNewCTRL("apellido", eTipoCampoformulario.Texto, "50", True, "FRMREGLAS", "Apellido", False, False, False, Mensaje))
        Assert.Equal("La columna ya existe o ya hay un campo haciendo referencia a ella", Mensaje)
        Assert.True(F.Save(Mensaje, True, True), Mensaje)

        Dim R As cCatalogFormulario = cCatalogFormulario.GetApropiateFormulario(Com, "frmreglas.ficha", Nothing, Nothing)
        Assert.Equal(1, R.CamposFormulario.Count)
        Mensaje = String.Empty
        Assert.False(R.GuardarValoresDelFormulario_(Mensaje:=Mensaje, InsertarNuevoRegistro:=True))
        Assert.StartsWith("Faltan datos obligatorios.", Mensaje)
        Assert.Equal(0, Com.BaseDatos.Select_AllRows("FRMREGLAS").Count)

        ' A join to a form's table takes that form's table and key. No designer method makes joins.
        Com.BaseDatos.EjecutarComando("INSERT INTO catalogformulariodesigneruniones (catalogformulariodesignertablaanexaprincipal, catalogformulariodesignertablaanexasecundario) VALUES (@F, @F)",
                                      Parametros:=New Hashtable From {{"F", "frmreglas.ficha"}})
        Assert.Equal("_FRMREGLAS__ID", CType(R.Uniones(True)(1), cCatalogFormularioUnion).NBCampoIDUnionEnTablaPrincipal)

        ' A form in editable columns is handed out as a table form.
        Dim D As New cCatalogFormulario(Com) With {.DisenoDesdeWeb = True}
        Assert.True(D.LoadXNombre_ParaDiseno("frmreglas.ficha"))
        Dim Estilo As New cPropiedad_CFD_TABLA("CFDT_ESTILO") With {.ValorReal = CInt(cCatalogFormulario.eEstiloTabs.Estilo_ColumnasEditables).ToString}
        Assert.True(D.Modifica_propiedad(Mensaje, Estilo), Mensaje)
        Assert.True(D.Save(Mensaje, True, True), Mensaje)
        Assert.IsType(Of cCatalogFormulario_ParaTabla)(cCatalogFormulario.GetApropiateFormulario(Com, "frmreglas.ficha", Nothing, Nothing))
        Assert.True(D.Delete(False))
        Com.BaseDatos.EjecutarComando("DELETE FROM catalogformulariodesigneruniones WHERE catalogformulariodesignertablaanexaprincipal = @F",
                                      Parametros:=New Hashtable From {{"F", "frmreglas.ficha"}})
        Com.BaseDatos.EjecutarComando("DROP TABLE FRMREGLAS")
        Com.BaseDatos.Cerrar()
    End Sub

    <Fact>
    Public Sub CombosEnCascadaCuentaYEsquemaEnCarpeta()
        Dim Com As cComunArea = Nothing
        Dim Mensaje As String = String.Empty
        Dim F As cCatalogFormulario = pNuevoFormulario("FRMCOMBO", Com)
        Dim BD As cbasedatos = Com.BaseDatos
        Dim Blq As cCatalogFormularioBloque = pBloque(F)
        ' Two combos of the seed's cascade and an account field, whose column ALTER makes; the
        ' save regenerates the schema from the combo types.
        Dim Pais As cCatalogProcesoCampo = Blq.AddNewCTRL("pais", 1000, "", True, "FRMCOMBO", "País", False, False, True, Mensaje)
        Assert.True(Pais IsNot Nothing, Mensaje)
        Assert.True(Blq.AddNewCTRL("provincia", 1001, "", True, "FRMCOMBO", "Provincia", False, False, True, Mensaje) IsNot Nothing, Mensaje)
        Assert.True(Blq.AddNewCTRL("cuenta", eTipoCampoformulario.CodigoCuentaCliente, "", True, "FRMCOMBO", "Cuenta", False, False, True, Mensaje) IsNot Nothing, Mensaje)
        ' A property evaluated once per session.
        Pais.PropiedadesAvanzadas.Add("dropdown_mode") = New cPropiedadAvanzada("dropdown_mode", "select", "", cPropiedad.eTipoEjecucionPropiedad.SqlEjecucionXSesion) With {.Estado = eEstadoModificacion.Nuevo}
        Pais.PropiedadesAvanzadas.Save(Pais)
        Assert.True(F.Save(Mensaje, True, True), Mensaje)

        ' A record of the responsive form; its XML carries the values.
        Dim R As cCatalogFormulario = cCatalogFormulario.GetApropiateFormulario(Com, "frmcombo.ficha", Nothing, Nothing)
        Assert.True(pDato(R, "pais").ModificarDato(1, Mensaje), Mensaje)
        Assert.True(pDato(R, "provincia").ModificarDato(2, Mensaje), Mensaje)
        Assert.True(pDato(R, "cuenta").ModificarDato("ES7620770024003102575766", Mensaje), Mensaje)
        Assert.True(R.GuardarValoresDelFormulario_(Mensaje:=Mensaje, InsertarNuevoRegistro:=True), Mensaje)
        Dim L As New cCatalogFormulario(Com)
        Assert.True(L.LoadXNombre("frmcombo.ficha", Nothing, True, True, R.IdRegistroDatos, String.Empty, True))
        Dim Xml As New Xml.XmlDocument
        Xml.LoadXml(L.Form2strXML(False, cSys_EsquemaXMLBase.eVersionEsquemaXML.V1))
        Assert.Equal("2", Xml.SelectSingleNode("//campo[@campo='PROVINCIA']/@valor").Value)
        Assert.Equal("ES7620770024003102575766", Xml.SelectSingleNode("//campo[@campo='CUENTA']/@valor").Value)
        Assert.Equal("Soria", CType(L.CamposFormulario("provincia"), cCatalogProcesoCampo).Tipo.ObtenerTextoItemXValor("2"))
        ' A country of the list set by a calculation that the account sets off, as the page asks,
        ' is kept.
        Dim LPais As cCatalogProcesoCampo = L.CamposFormulario("pais"), LCuenta As cCatalogProcesoCampo = L.CamposFormulario("cuenta")
        LPais.Calculo = New cCalculo_Campo(Com) With {.MiCampo = LPais, .StrCalculo = "SELECT 1"}
        LCuenta.Calculo_ModificoA.Add(LPais, "pais")
        Assert.True(LCuenta.Ejecuta_Calculo_Asincrono(Nothing, Nothing, New ArrayList))
        Assert.Equal("1", LPais.MiDatoProceso.ObjValor?.ToString)

        ' The child type read without a form: its parent, and its items for the parent's value.
        Dim Hijo As New cCatalogFormularioTipoDatos(Com)
        Assert.True(Hijo.Load__BD_Or_XMLV1("1001"))
        Assert.Equal("1000", Hijo.Padre.Id)
        Assert.Equal(2, Hijo.ObtenerComboItemsXValorPadre("1").Count)

        ' The default schema kept in a folder under the application path.
        Dim Ruta As String = IO.Path.Combine(IO.Path.GetTempPath(), "frmcombo" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(Ruta, "esquemas"))
        Com.MiEsquemaXML.Cargar_EsquemaXML_Formulario("frmcombo.ficha").Save(IO.Path.Combine(Ruta, "esquemas", "frmcombo.ficha.xml"))
        BD.EjecutarComando("INSERT INTO sys_visibilidadesweb (objeto, value2) VALUES ('CONFIG_FORM_USAR_ESQUEMA_XML_RUTA', 'esquemas')")
        BD.EjecutarComando("UPDATE sys_esquemaxml SET tipoubicacion = 1 WHERE xdefecto = 1")
        Try
            Dim ComCarpeta As cComunArea = IniciarSesion(AbrirBaseDeDatos())
            ComCarpeta.SessionAppPath = Ruta
            Assert.Equal(3, cCatalogFormulario.GetApropiateFormulario(ComCarpeta, "frmcombo.ficha", ComCarpeta.MiEsquemaXML, Nothing).CamposFormulario.Count)
            ComCarpeta.BaseDatos.Cerrar()
        Finally
            BD.EjecutarComando("UPDATE sys_esquemaxml SET tipoubicacion = NULL WHERE xdefecto = 1")
            BD.EjecutarComando("DELETE FROM sys_visibilidadesweb WHERE objeto = 'CONFIG_FORM_USAR_ESQUEMA_XML_RUTA'")
            IO.Directory.Delete(Ruta, True)
        End Try

        ' Back to absolute proportions, the property keeps its kind of execution.
        Assert.True(cCatalogFormulario.Revertir_Responsive_A_PA(Com, "frmcombo.ficha"))
        Dim P As New cCatalogFormulario(Com)
        Assert.True(P.LoadXNombre("frmcombo.ficha", Nothing, True, False, String.Empty, String.Empty, False))
        Assert.Equal(cPropiedad.eTipoEjecucionPropiedad.SqlEjecucionXSesion, CType(CType(P.CamposFormulario("pais"), cCatalogProcesoCampo).PropiedadesAvanzadas("dropdown_mode"), cPropiedadAvanzada).Tipo)

        Dim D As New cCatalogFormulario(Com) With {.DisenoDesdeWeb = True}
        Assert.True(D.LoadXNombre_ParaDiseno("frmcombo.ficha"))
        Assert.True(D.Delete(False))
        BD.EjecutarComando("DROP TABLE FRMCOMBO")
        BD.Cerrar()
    End Sub

    <Fact>
    Public Sub CopiarFormularioSigueElOrdenDeLasPestanas()
        Dim Com As cComunArea = Nothing
        Dim Mensaje As String = String.Empty
        Dim Destino As cCatalogFormulario = pNuevoFormulario("FRMCOPIADESTINO", Com)
        Dim Origen As cCatalogFormulario = pNuevoFormulario("FRMCOPIAORIGEN", Com)
        Assert.NotNull(Origen.AddNewTab())
        ' The source's two tabs (orders 0 and 1) follow the destination's one (order 0).
        Assert.True(Destino.CopiarFormularioDesde(Origen, False, False, False, False, Mensaje), Mensaje)
        Dim L As New cCatalogFormulario(Com) With {.DisenoDesdeWeb = True}
        Assert.True(L.LoadXNombre_ParaDiseno("frmcopiadestino.ficha"))
        Dim Ordenes As New List(Of Integer)
        For Each T As cCatalogFormularioTab In L.Tabs
            Ordenes.Add(T.Orden)
        Next
        Ordenes.Sort()
        Assert.Equal(New List(Of Integer) From {0, 1, 2}, Ordenes)
        Assert.True(L.Delete(False))
        Assert.True(Origen.Delete(False))
        Com.BaseDatos.EjecutarComando("DROP TABLE FRMCOPIADESTINO")
        Com.BaseDatos.EjecutarComando("DROP TABLE FRMCOPIAORIGEN")
        Com.BaseDatos.Cerrar()
    End Sub

    <Fact>
    Public Sub UnBloqueSinCalculoSeLimpiaYUnElementoGuardaSuAyuda()
        Dim Com As cComunArea = Nothing
        Dim Mensaje As String = String.Empty
        Dim F As cCatalogFormulario = pNuevoFormulario("FRMPROP9400", Com)
        Assert.NotNull(pBloque(F).AddNewED_Resp(Com, cCatalogFormularioElementoDiseno.eTipoElementoDiseno.Texto))
        Assert.True(F.Save(Mensaje, True, True), Mensaje)
        Dim D As New cCatalogFormulario(Com) With {.DisenoDesdeWeb = True}
        Assert.True(D.LoadXNombre_ParaDiseno("frmprop9400.ficha"))
        Dim Blq As cCatalogFormularioBloque = pBloque(D)

        ' Clearing the load calculation of a block that has none.
        Dim Calc As cPropiedad = Blq.Todas_Las_Propiedades_Posibles.Item("CFDBQT_CALC_LOAD")
        Calc.ValorReal = String.Empty
        Assert.True(Blq.Modifica_propiedad(Mensaje, Calc), Mensaje)

        ' The help message of an element survives the next save of the form.
        Dim ED As cCatalogFormularioElementoDiseno = CType(Blq.ElementosDiseno(1), cCatalogFormularioElementoDiseno)
        Assert.True(ED.Modifica_propiedad(Mensaje, New cPropiedad_CFD_TABLA("CFDED_MSJAYUDA") With {.ValorReal = "Pulse para seguir"}), Mensaje)
        Assert.True(D.Save(Mensaje, True, True), Mensaje)
        Dim Fila As cSelect_ = Com.BaseDatos.Select_AllColumnsXId(Com.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO, , "ID", CInt(ED.Id), cQueryGen.eTipoDato.Entero)
        Assert.Equal("Pulse para seguir", Fila.Campo("MSJAYUDA").ToString)

        Assert.True(D.Delete(False))
        Com.BaseDatos.EjecutarComando("DROP TABLE FRMPROP9400")
        Com.BaseDatos.Cerrar()
    End Sub

    <Fact>
    Public Sub UnaListaSinTipoSQLCreaUnaColumnaDeTexto()
        Dim Com As cComunArea = Nothing
        Dim Mensaje As String = String.Empty
        Dim F As cCatalogFormulario = pNuevoFormulario("FRMLISTA9500", Com)
        ' The list type of the seed has no TIPOSQL, so the column takes the fallback type.
        Assert.True(pBloque(F).AddNewCTRL("opcion", eTipoCampoformulario.Lista, "", True, "FRMLISTA9500", "Opción", False, False, True, Mensaje) IsNot Nothing, Mensaje)
        Assert.True(Com.BaseDatos.ExisteColumna("opcion", "FRMLISTA9500"))
        ' A text choice fits the column.
        Com.BaseDatos.EjecutarComando("INSERT INTO FRMLISTA9500 (ID, OPCION) VALUES (9500, 'A')")
        Assert.Equal("A", Com.BaseDatos.Select_AllColumnsXId("FRMLISTA9500", , "ID", "9500", cQueryGen.eTipoDato.Entero).Campo("OPCION").ToString)

        Dim D As New cCatalogFormulario(Com) With {.DisenoDesdeWeb = True}
        Assert.True(D.LoadXNombre_ParaDiseno("frmlista9500.ficha"))
        Assert.True(D.Delete(False))
        Com.BaseDatos.EjecutarComando("DROP TABLE FRMLISTA9500")
        Com.BaseDatos.Cerrar()
    End Sub

    <Fact>
    Public Sub ElFormularioDeColumnasVaTrasElLimiteDeRegistros()
        Dim Com As cComunArea = IniciarSesion(AbrirBaseDeDatos())
        Dim Mensaje As String = String.Empty
        ' The subtype holds table|form|height|width|row limit|columns form|...
        Dim C As New cCatalogProcesoCampo_Formulario(Com) With {.SubTipo = "T|F|400|600|50|F"}
        Assert.True(C.Modifica_propiedad(Mensaje, New cPropiedad_Subtipo("SUBTIPO_CFNOMBREFORMULARIOCOLUMNAS") With {.ValorReal = "G"}), Mensaje)
        Assert.Equal("T|F|400|600|50|G", C.SubTipo)
        Com.BaseDatos.Cerrar()
    End Sub

    <Fact>
    Public Sub LasUnionesCFDConSusNombresEnterosDanCadaColumnaASuLado()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Try
            ' A unions table of the CFD model with neither the T1/T2 nor the 1/2 columns.
            BD.EjecutarComando("CREATE TABLE cfd_uniones (LIKE catalogformulariodesigneruniones)")
            Dim Modelo As New cDataModel_CFD(BD)
            Assert.Equal("CATALOGFORMULARIODESIGNERTABLAANEXAPRINCIPAL", Modelo.CATALOGFORMULARIODESIGNERUNIONES_COL_CATALOGFORMULARIODESIGNERTABLAANEXAPRINCIPAL)
            Assert.Equal("CATALOGFORMULARIODESIGNERTABLAANEXASECUNDARIO", Modelo.CATALOGFORMULARIODESIGNERUNIONES_COL_CATALOGFORMULARIODESIGNERTABLAANEXASECUNDARIO)
        Finally
            BD.EjecutarComando("DROP TABLE IF EXISTS cfd_uniones")
            BD.Cerrar()
        End Try
    End Sub
End Class
