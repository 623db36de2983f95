Imports System.Collections.Specialized
Imports _Comunes
Imports _Apunte

''' <summary>
''' Calculation scripts and rules as the program starts them: a field calculation of a loaded form
''' in JScript (through the JScript stand-in, with the form, field and $db) and in SQL (through the
''' data layer), the errors a script reports, and an assignment rule run on demand on a process.
''' </summary>
Public Class CalculosTests
    ''' <summary>Designs form "calcregla.ficha" (importe, categoria) on a new table CALCREGLA.</summary>
    Private Shared Sub pFormulario(Com As cComunArea)
        Dim Mensaje As String = String.Empty
        Dim D As New cCatalogFormulario(Com) With {.DisenoDesdeWeb = True}
        If D.LoadXNombre_ParaDiseno("calcregla.ficha") Then D.Delete(False)
        Com.BaseDatos.EjecutarComando("DROP TABLE IF EXISTS CALCREGLA")
        Com.BaseDatos.CreateTableConPrimaryKey("CALCREGLA", "ID")
        Assert.True(cCatalogFormulario.CreateForm(Com, "CALCREGLA", "ficha", "ID", "Ficha", Mensaje) IsNot Nothing, Mensaje)
        Dim F As New cCatalogFormulario(Com) With {.DisenoDesdeWeb = True}
        Assert.True(F.LoadXNombre_ParaDiseno("calcregla.ficha"))
        Dim Blq As cCatalogFormularioBloque = CType(CType(F.Tabs(1), cCatalogFormularioTab).BloquesHijos(1), cCatalogFormularioBloque)
        Assert.True(Blq.AddNewCTRL("importe", eTipoCampoformulario.NumericoEntero, "", True, "CALCREGLA", "Importe", False, False, True, Mensaje) IsNot Nothing, Mensaje)
        Assert.True(Blq.AddNewCTRL("categoria", eTipoCampoformulario.Texto, "20", True, "CALCREGLA", "Categoría", False, False, True, Mensaje) IsNot Nothing, Mensaje)
        Assert.True(F.Save(Mensaje, True, True), Mensaje)
    End Sub

    <Fact>
    Public Sub CalculaUnCampoEnJScriptYEnSQL()
        Dim Com As cComunArea = IniciarSesion(AbrirBaseDeDatos())
        pFormulario(Com)
        Com.BaseDatos.EjecutarComando("INSERT INTO CALCREGLA (ID, IMPORTE) VALUES (1, 1500), (2, 800)")
        Dim F As New cCatalogFormulario(Com)
        Assert.True(F.LoadXNombre("calcregla.ficha", Nothing, True, True, "1", String.Empty, True))
        Dim Campo As cCatalogProcesoCampo = F.CamposFormulario("categoria")

        ' The script reads the form ($F), the user and the database with a parameter.
        Campo.Calculo = New cCalculo_Campo(Com) With {.MiCampo = Campo, .StrCalculo = "/*[type=jscript]*/" & vbCrLf &
            "var r = $db.executeSql('select count(*) as n from calcregla where importe > @min', {min: 1000});" & vbCrLf &
            "$result.value = ($F.getValue('importe') > 1000 ? 'ALTA' : 'BAJA') + r.getNum(0, 'n', 0) + '/' + $user.dni;"}
        Dim R As cCalculoResultado = Campo.EjecutarCalculo()
        Assert.Equal("ALTA1/12345678", R.Resultado)
        Assert.Equal("ALTA1/12345678", Campo.MiDatoProceso.ObjValor)

        ' The same field in SQL: the form's values replace the variables.
        Campo.Calculo = New cCalculo_Campo(Com) With {.MiCampo = Campo, .StrCalculo = "select case when [@VALMELOR!importe] > 1000 then 'alta' else 'baja' end"}
        Assert.Equal("alta", Campo.EjecutarCalculo().Resultado)

        ' A calculation stopped by CONFIG_CALCULO_TIMEOUT leaves the session's database open.
        RepositoriosTests.pConfig(Com.BaseDatos, "CONFIG_CALCULO_TIMEOUT", "1")
        Try
            Dim Com2 As cComunArea = IniciarSesion(Com.BaseDatos)
            Dim F2 As New cCatalogFormulario(Com2)
            Assert.True(F2.LoadXNombre("calcregla.ficha", Nothing, True, True, "1", String.Empty, True))
            Dim Campo2 As cCatalogProcesoCampo = F2.CamposFormulario("categoria")
            Campo2.Calculo = New cCalculo_Campo(Com2) With {.MiCampo = Campo2, .StrCalculo = "select 'x' from pg_sleep(3)"}
            Campo2.EjecutarCalculo()
            Assert.Equal(ConnectionState.Open, Com2.BaseDatos.Estado)
            Campo2.Calculo = New cCalculo_Campo(Com2) With {.MiCampo = Campo2, .StrCalculo = "select 'baja'"}
            Assert.Equal("baja", Campo2.EjecutarCalculo().Resultado)
        Finally
            RepositoriosTests.pQuitarConfig(Com.BaseDatos, "CONFIG_CALCULO_TIMEOUT")
        End Try

        ' A script reads the form's own properties and may end with a value of its own.
        Campo.Calculo = New cCalculo_Campo(Com) With {.MiCampo = Campo, .StrCalculo = "/*[type=jscript]*/" & vbCrLf &
            "$result.value = $F.name + '/' + $F.id + '/' + $F.enabled + '/' + $F.SoloLectura;" & vbCrLf & "return true;"}
        Assert.Equal("calcregla.ficha/1/true/false", Campo.EjecutarCalculo().Resultado)

        ' A script formats a date stamp, and a date, with a format of its own.
        Campo.Calculo = New cCalculo_Campo(Com) With {.MiCampo = Campo, .StrCalculo = "/*[type=jscript]*/" & vbCrLf & "$result.value = $sys.formatStrDate(20310716, 'dd/MM/yyyy');"}
        Assert.Equal("16/07/2031", Campo.EjecutarCalculo().Resultado)
        Assert.Equal("2031-07-16", New cCalcSys(Com, Nothing, Nothing).formatStrDate(New cALVAVEXFecha(20310716), "yyyy-MM-dd"))

        ' The average and the sum of a column keep their fraction.
        Campo.Calculo = New cCalculo_Campo(Com) With {.MiCampo = Campo, .StrCalculo = "/*[type=jscript]*/" & vbCrLf & "$result.value = $db.avg('calcregla', 'id', '') + '/' + $db.sum('calcregla', 'importe / 1000.0', '');"}
        Assert.Equal("1.5/2.3", Campo.EjecutarCalculo().Resultado)
        Com.BaseDatos.Cerrar()
    End Sub

    ''' <summary>
    ''' A field with a validation and then a value calculation keeps both in the schema of its form,
    ''' as the designer regenerates it.
    ''' </summary>
    <Fact>
    Public Sub UnCampoGuardaSuValidacionYSuCalculoEnElEsquema()
        Dim Com As cComunArea = IniciarSesion(AbrirBaseDeDatos())
        pFormulario(Com)
        Com.BaseDatos.EjecutarComando("INSERT INTO catalogformulariodesignercalculo (catalogformulariodesigner, campo, tipo, calculo) " &
                                      "VALUES ('calcregla.ficha', 'categoria', 5, 'select 1'), ('calcregla.ficha', 'categoria', 0, 'select 2')")
        Com.GenerarEsquemaXMLV3("calcregla.ficha")
        Dim Tipos As New List(Of String)
        For Each A As Xml.XmlAttribute In Com.MiEsquemaXML.Cargar_EsquemaXML_Formulario("calcregla.ficha").SelectNodes("//calculo/@bdtipo")
            Tipos.Add(A.Value)
        Next
        Tipos.Sort()
        Assert.Equal({"0", "5"}, Tipos.ToArray())
        Com.BaseDatos.EjecutarComando("DELETE FROM catalogformulariodesignercalculo WHERE catalogformulariodesigner = 'calcregla.ficha'")
        Com.BaseDatos.Cerrar()
    End Sub

    ''' <summary>
    ''' A field script that hides or shows its field ($f) and makes it required hands the page the
    ''' same state it set.
    ''' </summary>
    <Fact>
    Public Sub UnScriptDeCampoOcultaYHaceObligatorioSuCampo()
        Dim Com As cComunArea = IniciarSesion(AbrirBaseDeDatos())
        pFormulario(Com)
        Com.BaseDatos.EjecutarComando("INSERT INTO CALCREGLA (ID, IMPORTE) VALUES (9300, 5)")
        Try
            Dim F As New cCatalogFormulario(Com)
            Assert.True(F.LoadXNombre("calcregla.ficha", Nothing, True, True, "9300", String.Empty, True))
            Dim Campo As cCatalogProcesoCampo = F.CamposFormulario("categoria")
            Campo.Calculo = New cCalculo_Campo(Com) With {.MiCampo = Campo, .StrCalculo = "/*[type=jscript]*/" & vbCrLf & "$f.visible = false; $f.required = true;"}
            Dim R As cCalculoResultado = Campo.EjecutarCalculo()
            Assert.Equal(0, R.Visible)
            Assert.Equal(1, R.Obligatorio)
            Campo.Calculo = New cCalculo_Campo(Com) With {.MiCampo = Campo, .StrCalculo = "/*[type=jscript]*/" & vbCrLf & "$f.visible = true; $f.required = false;"}
            R = Campo.EjecutarCalculo()
            Assert.Equal(1, R.Visible)
            Assert.Equal(0, R.Obligatorio)
        Finally
            Com.BaseDatos.EjecutarComando("DELETE FROM CALCREGLA WHERE ID = 9300")
            Com.BaseDatos.Cerrar()
        End Try
    End Sub

    ''' <summary>
    ''' What a script reports, as the web-service procedures run it: a run-time error of the script
    ''' or of its SQL comes back with the script error's name and message, a syntax error with its
    ''' line in the user's script.
    ''' </summary>
    <Fact>
    Public Sub InformaDeLosErroresDelScript()
        Dim Com As cComunArea = IniciarSesion(AbrirBaseDeDatos())
        Dim Errores As New List(Of String)
        For Each Script In {"var x = null;" & vbCrLf & "x.y = 1;", "$db.executeSql('select nada from ninguna');", "var a = 1;" & vbCrLf & "var x = ;"}
            Dim Mensaje As String = String.Empty
            Dim Ex = Assert.ThrowsAny(Of Exception)(Function() New cCalculoScriptEvaluator_ScriptGenericoConParametros(Com, Nothing).EvaluaScript(Script, Mensaje))
            Errores.Add(Ex.Message)
        Next
        Assert.Contains("¬Error de ejecución del script" & vbNewLine & "TypeError" & vbNewLine, Errores(0))
        Assert.Contains("select nada from ninguna", Errores(1))
        Assert.Contains("¬Error de compilación del script", Errores(2))
        Assert.Contains("Line:2", Errores(2))
        Com.BaseDatos.Cerrar()
    End Sub

    ''' <summary>
    ''' An assignment rule saved as the designer saves it, applied to an answer of the process, and
    ''' run on demand on a process whose record meets its condition (the result is written) and
    ''' then does not (nothing is).
    ''' </summary>
    <Fact>
    Public Sub AplicaUnaReglaDeAsignacionAPeticion()
        Dim Com As cComunArea = IniciarSesion(AbrirBaseDeDatos())
        Dim Mensaje As String = String.Empty
        pFormulario(Com)
        Dim Catalogo As New cCatalogProceso(Com)
        Assert.True(Catalogo.Load("900"))
        Dim Fase As cCatalogProcesoFase = Catalogo.CrearNuevaFase(String.Empty, Mensaje)
        Assert.True(Fase IsNot Nothing, Mensaje)
        Dim Respuesta As cCatalogProcesoRespuesta = Catalogo.CrearNuevaBifurcacion(Fase.ID, String.Empty, Mensaje)
        Assert.True(Respuesta IsNot Nothing, Mensaje)
        Dim IdAgenda As String = cProceso.CreateProcess(Com, 0, Nothing, "Regla", 0, 900, CInt(Fase.ID), False, True).Agenda.IdAgenda
        Com.BaseDatos.EjecutarComando("INSERT INTO CALCREGLA (ID, IMPORTE) VALUES (" & CInt(IdAgenda) & ", 1500)")
        Com.BaseDatos.EjecutarComando("DELETE FROM REGLA_ORIGENDEDATOS WHERE NOMBRE = 'calcregla.ficha'")
        Com.BaseDatos.EjecutarComando("INSERT INTO REGLA_ORIGENDEDATOS (NOMBRE, TITULO, TIPO, PROCESO) VALUES ('calcregla.ficha', 'Ficha', 0, 900)")

        Dim R As New cRegla(Com) With {.Nombre = "Categoría por importe", .TipoRegla = cRegla.eTipoRegla.Asignacion, .Estado = True, .CatalogProcesoID = "900", .OrigenDeDatosNB = "calcregla.ficha"}
        R.ObjetoResultadoNB = "categoria"
        For Each A As cReglaAplicacion In R.GetAplicaciones(False)
            A.Seleccionado = (A.IdElemento = Respuesta.Id)
        Next
        Assert.True(R.Save(False, Mensaje, Nothing), Mensaje)
        ' The answer it was applied to finds it, although it never ran.
        Assert.Equal(R.ID, CType(Respuesta.ReglasDeCampos(R.ID), cReglaVersion).MiRegla.ID)
        ' The condition is added on the rule read back, as the designer's next page does.
        Dim R2 As New cRegla(Com)
        Assert.True(R2.LoadXId(R.ID))
        Assert.True(R2.Save(False, Mensaje, Nothing), Mensaje)
        Dim Cond As cReglaCondicion = R2.VersionActual.AniadirCondicionSiguiente(Nothing, Mensaje)
        Cond.TipoOperadorCondicion = cReglaCondicion.eTipoReglaOperadorCondicion.Expresion
        Cond.Expresion = "[@VALMELOR!importe] > 1000"
        Assert.True(Cond.DatoResultado_.MiDato.ModificarDato("ALTA", Mensaje), Mensaje)
        Assert.True(Cond.Save(Mensaje), Mensaje)

        ' Run as the function a calculation returns, then straight, to read its trace.
        Dim Ejecutor As New cEjecutorDeFuncionesResultado(Com, IO.Path.GetTempPath)
        Assert.True(Ejecutor.EjecutarFuncionesResultado(New cCalculoAccionResultados(Com.BaseDatos, "[@VALMELORFunc!ExeRule(" & R.ID & "," & IdAgenda & ")]"), Mensaje), Mensaje)
        Assert.Equal("ALTA", Com.BaseDatos.Select_AllRows("CALCREGLA").Campo("categoria").ToString)
        ' A rule that does not exist is a failure of the function.
        Assert.False(Ejecutor.EjecutarFuncionesResultado(New cCalculoAccionResultados(Com.BaseDatos, "[@VALMELORFunc!ExeRule(0," & IdAgenda & ")]"), Mensaje))

        Com.BaseDatos.EjecutarComando("UPDATE CALCREGLA SET IMPORTE = 900, CATEGORIA = NULL")
        Dim Traza As String = String.Empty
        Assert.True(Ejecutor.ExeRule(R.ID, IdAgenda, Mensaje, Traza), Mensaje)
        Assert.Equal(DBNull.Value, Com.BaseDatos.Select_AllRows("CALCREGLA").Campo("categoria"))
        Assert.Contains("eval=""0""", Traza)

        ' A macro that a calculation returns creates its agenda entry.
        Com.BaseDatos.EjecutarComando("INSERT INTO macroagenda (nombre, dni, tipo, modo, duracion, asunto) VALUES ('macro regla', 12345678, 3, 0, 15, 'Avisar de la regla')")
        Dim IdMacro As String = New cSelect_(Com.BaseDatos, "SELECT max(id) FROM macroagenda WHERE nombre = 'macro regla'").Campo(0).ToString
        Dim Creadas As String = "SELECT count(*) FROM agenda WHERE asunto = 'Avisar de la regla'"
        Dim Antes As Long = CLng(New cSelect_(Com.BaseDatos, Creadas).Campo(0))
        Assert.True(Ejecutor.EjecutarFuncionesResultado(New cCalculoAccionResultados(Com.BaseDatos, "[@VALMELORFunc!ExeMacro(" & IdMacro & ")]"), Mensaje), Mensaje)
        Assert.Equal(Antes + 1, CLng(New cSelect_(Com.BaseDatos, Creadas).Campo(0)))
        Com.BaseDatos.EjecutarComando("DELETE FROM macroagenda WHERE nombre = 'macro regla'")
        Com.BaseDatos.Cerrar()
    End Sub

    ''' <summary>
    ''' Gives the element the calculation under the given property, as the designer does, and
    ''' saves the form.
    ''' </summary>
    Private Shared Sub pGuardaConCalculo(F As cCatalogFormulario, Elemento As cCatalogFormularioElementoDiseno, Propiedad As String, Calculo As String)
        Dim Mensaje As String = String.Empty
        Dim P As cPropiedad = Elemento.Todas_Las_Propiedades_Posibles.Item(Propiedad)
        P.ValorReal = Calculo
        Assert.True(Elemento.Modifica_propiedad(Mensaje, P), Mensaje)
        Assert.True(F.Save(Mensaje, True, True), Mensaje)
    End Sub

    ''' <summary>
    ''' A label whose click runs the same label again as a button is refused as a recursive call,
    ''' not run again and again.
    ''' </summary>
    <Fact>
    Public Sub UnBotonQueSeEjecutaASiMismoSeRechaza()
        Dim Com As cComunArea = Nothing
        Dim Mensaje As String = String.Empty
        Dim F As cCatalogFormulario = FormulariosTests.pNuevoFormulario("CALCBOTON9510", Com)
        Dim Etiqueta As cCatalogFormularioElementoDiseno = FormulariosTests.pBloque(F).AddNewED_Resp(Com, cCatalogFormularioElementoDiseno.eTipoElementoDiseno.Texto)
        Dim Boton As String = "[@VALMELORFunc!ExeButton(" & Etiqueta.Id & ",,)]"
        pGuardaConCalculo(F, Etiqueta, "CFDED_CALC_CLICK", "SELECT '" & Boton & "'")

        Assert.False(New cEjecutorDeFuncionesResultado(Com, IO.Path.GetTempPath).EjecutarFuncionesResultado(New cCalculoAccionResultados(Com.BaseDatos, Boton), Mensaje))
        Assert.Contains("Llamada recursiva", Mensaje)
        Assert.True(F.Delete(False))
        Com.BaseDatos.EjecutarComando("DROP TABLE CALCBOTON9510")
        Com.BaseDatos.Cerrar()
    End Sub

    ''' <summary>
    ''' A label whose load calculation reads a field is refreshed from the page when the field
    ''' changes, as both allow it.
    ''' </summary>
    <Fact>
    Public Sub UnaEtiquetaQueLeeUnCampoSeRefrescaDesdeLaPagina()
        Dim Com As cComunArea = Nothing
        Dim Mensaje As String = String.Empty
        Dim F As cCatalogFormulario = FormulariosTests.pNuevoFormulario("CALCASINC9520", Com)
        Dim Blq As cCatalogFormularioBloque = FormulariosTests.pBloque(F)
        Assert.True(Blq.AddNewCTRL("cuota", eTipoCampoformulario.NumericoEntero, "", True, "CALCASINC9520", "Cuota", False, False, True, Mensaje) IsNot Nothing, Mensaje)
        Dim Etiqueta As cCatalogFormularioElementoDiseno = Blq.AddNewED_Resp(Com, cCatalogFormularioElementoDiseno.eTipoElementoDiseno.Texto)
        pGuardaConCalculo(F, Etiqueta, "CFDED_CALC_LOAD", "SELECT 1, 'Cuota: [@VALMELOR!cuota]'")

        Dim L As cCatalogFormulario = cCatalogFormulario.GetApropiateFormulario(Com, "calcasinc9520.ficha", Nothing, Nothing)
        Assert.True(CType(L.CamposFormulario("cuota"), cCatalogProcesoCampo).DisparaCalculo_Asincrono(String.Empty))
        Assert.NotEqual(String.Empty, CType(L.ElementosDiseno(Etiqueta.Id), cCatalogFormularioElementoDiseno).EjecutarCalculoOnlLoadParaAjax())
        Assert.True(F.Delete(False))
        Com.BaseDatos.EjecutarComando("DROP TABLE CALCASINC9520")
        Com.BaseDatos.Cerrar()
    End Sub

    ''' <summary>
    ''' The data sources a rule of a process may read are that process's own: a form of another
    ''' process (9450) with its data source is not offered for process 900.
    ''' </summary>
    <Fact>
    Public Sub LosOrigenesDeDatosDeUnProcesoSonLosSuyos()
        Dim Com As cComunArea = IniciarSesion(AbrirBaseDeDatos())
        Try
            Com.BaseDatos.EjecutarComando("INSERT INTO catalogformulariodesignertablaanexa (catalogformulariodesigner, tablaanexa, nbcampoid, nombreexterno) VALUES ('workflow9450.ficha', 'WF_PROCESO_9450', 'AGENDA', 'Ficha')")
            Com.BaseDatos.EjecutarComando("INSERT INTO regla_origendedatos (nombre, titulo, tipo, proceso) VALUES ('workflow9450.ficha', 'Ficha 9450', 0, 9450)")
            Assert.DoesNotContain(cReglaOrigenesDeDatosAutorizados.CargarLista_OrigenesDeDatos(Com, "900"), Function(O) O.Id = "workflow9450.ficha")
            Assert.Contains(cReglaOrigenesDeDatosAutorizados.CargarLista_OrigenesDeDatos(Com, "9450"), Function(O) O.Id = "workflow9450.ficha")
        Finally
            Com.BaseDatos.EjecutarComando("DELETE FROM regla_origendedatos WHERE nombre = 'workflow9450.ficha'")
            Com.BaseDatos.EjecutarComando("DELETE FROM catalogformulariodesignertablaanexa WHERE catalogformulariodesigner = 'workflow9450.ficha'")
            Com.BaseDatos.Cerrar()
        End Try
    End Sub

    ''' <summary>
    ''' A process diagram's text in a SQL calculation: quoted when the calculation asks for quotes,
    ''' bare where the text quotes the variable itself.
    ''' </summary>
    <Fact>
    Public Sub UnCalculoSQLLeeElTextoDeUnDiagramaDeProceso()
        Dim Com As cComunArea = Nothing
        Dim Mensaje As String = String.Empty
        Dim F As cCatalogFormulario = FormulariosTests.pNuevoFormulario("CALCDIAG9500", Com)
        Dim Blq As cCatalogFormularioBloque = FormulariosTests.pBloque(F)
        Assert.True(Blq.AddNewCTRL("flujo", eTipoCampoformulario.DiagramaProceso, "", True, "CALCDIAG9500", "Flujo", False, False, True, Mensaje) IsNot Nothing, Mensaje)
        Assert.True(Blq.AddNewCTRL("texto", eTipoCampoformulario.Texto, "50", True, "CALCDIAG9500", "Texto", False, False, True, Mensaje) IsNot Nothing, Mensaje)
        Assert.True(F.Save(Mensaje, True, True), Mensaje)
        Com.BaseDatos.EjecutarComando("INSERT INTO CALCDIAG9500 (ID) VALUES (9500)")

        Dim L As New cCatalogFormulario(Com)
        Assert.True(L.LoadXNombre("calcdiag9500.ficha", Nothing, True, True, "9500", String.Empty, True))
        ' The view reads no diagram, so the value is given as the page gives it.
        Assert.True(CType(L.DatosFormulario("flujo"), cDatoProceso).ModificarDato("alta o'baja", Mensaje), Mensaje)
        Dim Campo As cCatalogProcesoCampo = L.CamposFormulario("texto")
        Campo.Calculo = New cCalculo_Campo(Com) With {.MiCampo = Campo, .StrCalculo = "select [@VALMELOR!flujo]"}
        Assert.Equal("alta o'baja", Campo.EjecutarCalculo().Resultado)
        Assert.Equal("select 'alta o''baja'", cUtilSustituirVariables.SustituirVariables(Com, "select '[@VALMELOR!flujo]'", Nothing, "", Nothing, L, cDatoProceso.eModoSqlValue.SinAniadirComillas))

        Dim B As New cCatalogFormulario(Com) With {.DisenoDesdeWeb = True}
        Assert.True(B.LoadXNombre_ParaDiseno("calcdiag9500.ficha"))
        Assert.True(B.Delete(False))
        Com.BaseDatos.EjecutarComando("DROP TABLE CALCDIAG9500")
        Com.BaseDatos.Cerrar()
    End Sub
End Class
