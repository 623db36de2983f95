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
    ''' <summary>Signs in and designs form "tabla.ficha" on a new table TABLA, loaded for design.</summary>
    Private Shared Function pNuevoFormulario(Tabla As String, ByRef Com As cComunArea) As cCatalogFormulario
        Dim Mensaje As String = String.Empty
        Com = IniciarSesion(AbrirBaseDeDatos())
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

    Private Shared Function pBloque(F As cCatalogFormulario) As cCatalogFormularioBloque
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

        Assert.True(L2.EliminarRegistroDelFormulario(Id, Mensaje, True), Mensaje)
        Assert.Equal(0, CInt(Com.BaseDatos.Select_AllRows("FRMPRUEBA").Count))

        ' Deleting the form, as loaded for design, removes its whole definition.
        Dim D As New cCatalogFormulario(Com) With {.DisenoDesdeWeb = True}
        Assert.True(D.LoadXNombre_ParaDiseno("frmprueba.ficha"))
        ' The field loaded for design keeps its property under its name in upper case.
        Assert.True(CType(D.CamposFormulario("nombre"), cCatalogProcesoCampo).Modifica_propiedad(Mensaje, New cPropiedadAvanzada("cssclass") With {.ValorReal = "rojo", .TipoGuardado = cPropiedad.eTipoGuardado.PA}), Mensaje)
        Assert.True(D.Delete(False))
        Assert.Equal(0, CInt(Com.BaseDatos.Select_AllColumnsXId(Com.DataModel.CATALOGFORMULARIOTAB, , "RFORMULARIO", "frmprueba.ficha", cQueryGen.eTipoDato.Texto).Count))
        Assert.Equal(0, CInt(Com.BaseDatos.Select_AllColumnsXId(Com.DataModel.CATALOGFORMULARIODESIGNER, , "NOMBRE", "frmprueba.ficha", cQueryGen.eTipoDato.Texto).Count))
        Assert.Equal(0, CInt(Com.BaseDatos.Select_AllColumnsXId(Com.DataModel.CATALOGFORMULARIODESIGNER_PA, , "NOMBRE", "frmprueba.ficha", cQueryGen.eTipoDato.Texto).Count))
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
        Assert.Equal(0, CInt(Com.BaseDatos.Select_AllRows("FRMREGLAS").Count))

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
End Class
