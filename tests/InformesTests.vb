Imports System.Collections.Specialized
Imports _Comunes
Imports _Apunte

''' <summary>
''' Reports, the form elements that show reports, frames and subforms, lists of activities, the
''' Gantt chart, buttons and icons, reached as a page does: session on the database, sign-in of
''' the seed user of db/seed.sql (contract 1), then the job. Rows of their own use keys from 9190 up and are removed at the end.
''' </summary>
Public Class InformesTests
    ''' <summary>
    ''' The report server comes back with a parameters token of the user's contract: the session
    ''' it opens with it keeps, lists, reads, changes and removes that contract's report designs,
    ''' and no other contract's; a token without a contract opens nothing.
    ''' </summary>
    <Fact>
    Public Sub ElServidorDeInformesGuardaSusDisenosConElTokenDelContrato()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Dim Token As String = String.Empty
        ' Tokens are accepted only with ASPX_DEFTOKEN on, for everyone (no user is known yet).
        BD.EjecutarComando("INSERT INTO sys_visibilidadesweb (objeto, value, value2) VALUES ('ASPX_DEFTOKEN', 1, '48')")
        Try
            Token = cTokenParametros.CrearTokenParametros(IniciarSesion(BD), "", "informe", 600, -1)
            Dim Com As New cComunArea(BD)
            Com.CargarConfiguracionYVisibilidades(New NameValueCollection)
            Dim Mensaje As String = String.Empty
            Dim Identidad As New cReportIdentity(Com, Token)
            Assert.True(Identidad.LoadIdentity(Mensaje), Mensaje)
            Assert.Equal("1", Com.MiContratoId.ToString)

            Dim Id As String = Identidad.JasperVisualize4Plan_newreport("Ventas", "<jasperReport/>", Mensaje)
            Assert.False(String.IsNullOrEmpty(Id), Mensaje)
            Assert.True(Identidad.JasperVisualize4Plan_updreport(CInt(Id), "Ventas 2", "<jasperReport a='1'/>", Mensaje), Mensaje)
            Dim Informe As JasperVisualize4Plan_Report = Identidad.JasperVisualize4Plan_report(CInt(Id), Mensaje)
            Assert.Equal("Ventas 2", Informe.name)
            Assert.Equal("<jasperReport a='1'/>", Informe.content)
            Assert.Equal(12, Informe.fnew.Length)
            Assert.Contains(Identidad.JasperVisualize4Plan_reports(Mensaje), Function(I) I.id = Id)
            Assert.True(Identidad.JasperVisualize4Plan_remreport(CInt(Id), Mensaje), Mensaje)
            Assert.Null(Identidad.JasperVisualize4Plan_report(CInt(Id), Mensaje))

            ' Another contract's design reads as missing and is not removed.
            Dim Ajeno As Integer = CInt(New cSelect_(BD, "INSERT INTO catalogjreport (contrato, nombre) VALUES (9190, 'Ajeno') RETURNING id").Campo(0))
            Assert.Null(Identidad.JasperVisualize4Plan_report(Ajeno, Mensaje))
            Assert.True(Identidad.JasperVisualize4Plan_remreport(Ajeno, Mensaje))
            Assert.Equal(1, CInt(New cSelect_(BD, "SELECT COUNT(*) FROM catalogjreport WHERE contrato = 9190").Campo(0)))

            ' A token that names no contract is refused.
            BD.EjecutarComando("INSERT INTO sys_tokenaccesos (token, autenticar, numerodeaccesos, fechaalta, accion) VALUES ('T9190', 3, -1, CURRENT_TIMESTAMP, 'informe')")
            Dim SinContrato As New cComunArea(BD)
            SinContrato.CargarConfiguracionYVisibilidades(New NameValueCollection)
            Assert.False(New cReportIdentity(SinContrato, "T9190").LoadIdentity(Mensaje))
            Assert.Equal("¬TOKENCONTROL Tipo de token no soportado", Mensaje)
        Finally
            BD.EjecutarComando("DELETE FROM sys_tokenaccesos WHERE token IN (@T, 'T9190')", Parametros:=New Hashtable From {{"T", Token}})
            BD.EjecutarComando("DELETE FROM catalogjreport WHERE contrato IN (1, 9190)")
            BD.EjecutarComando("DELETE FROM sys_visibilidadesweb WHERE objeto = 'ASPX_DEFTOKEN' AND dni IS NULL")
            BD.Cerrar()
        End Try
    End Sub

    ''' <summary>
    ''' A report read back from its address whose parameters or attributes hold a name without a value
    ''' (as the help text of the report element writes them) keeps the others and drops that one;
    ''' a value holding the separators comes back whole.
    ''' </summary>
    <Fact>
    Public Sub ElInformeSeLeeConUnParametroSinValor()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Try
            Dim Com As cComunArea = IniciarSesion(BD)
            Dim Info As New cReportInfo(Com, "Ventas|mes=3&anio|format=PDF&vista", False)
            Assert.Equal("\Ventas|mes=3|format=PDF", Info.ToString)
            Info.strParameters("cliente") = "Smith & Co=A|B"
            Dim Leido As New cReportInfo(Com, Info.ToString, False)
            Assert.Equal("Smith & Co=A|B", CType(Leido.ListaParametros2Collection("cliente"), cReportInfo.ListItem).Valor)
        Finally
            BD.Cerrar()
        End Try
    End Sub

    ''' <summary>Gives design element ED of a form being designed the load calculation Calculo.</summary>
    Private Shared Sub pCalculoAlCargar(ED As cCatalogFormularioElementoDiseno, Calculo As String)
        Dim Mensaje As String = String.Empty
        Dim P As cPropiedad = ED.Todas_Las_Propiedades_Posibles.Item("CFDED_CALC_LOAD")
        P.ValorReal = Calculo
        Assert.True(ED.Modifica_propiedad(Mensaje, P), Mensaje)
    End Sub

    ''' <summary>
    ''' A form with a report, a frame and an embedded form, designed as the web designer does:
    ''' opened as the form page opens it, the report element gives the report its load script
    ''' names, the frame the script that points it at its address, and the subform its record.
    ''' </summary>
    <Fact>
    Public Sub ElFormularioMuestraSuInformeSuMarcoYSuSubformulario()
        Dim Mensaje As String = String.Empty
        Dim Com As cComunArea = IniciarSesion(AbrirBaseDeDatos())
        Dim Viejo As New cCatalogFormulario(Com) With {.DisenoDesdeWeb = True}
        If Viejo.LoadXNombre_ParaDiseno("frminforme.ficha") Then Viejo.Delete(False)
        Com.BaseDatos.EjecutarComando("DROP TABLE IF EXISTS FRMINFORME")
        Com.BaseDatos.CreateTableConPrimaryKey("FRMINFORME", "ID")
        Try
            Assert.NotNull(cCatalogFormulario.CreateForm(Com, "FRMINFORME", "ficha", "ID", "Ficha", Mensaje))
            Dim D As New cCatalogFormulario(Com) With {.DisenoDesdeWeb = True}
            Assert.True(D.LoadXNombre_ParaDiseno("frminforme.ficha"))
            Dim Blq As cCatalogFormularioBloque = CType(CType(D.Tabs(1), cCatalogFormularioTab).BloquesHijos(1), cCatalogFormularioBloque)
            Dim Informe As cCatalogFormularioElementoDiseno = Blq.AddNewED_Resp(Com, cCatalogFormularioElementoDiseno.eTipoElementoDiseno.Report)
            pCalculoAlCargar(Informe, "/*[type=jscript]*/" & vbCrLf & "$result.ruta = 'Ventas/Mensual'; $result.setParameter('mes', '3'); $result.setAttribute('Format', 'PDF');")
            Dim Marco As cCatalogFormularioElementoDiseno = Blq.AddNewED_Resp(Com, cCatalogFormularioElementoDiseno.eTipoElementoDiseno.Iframe)
            pCalculoAlCargar(Marco, "SELECT 'https://intranet/panel?a=1'")
            Dim Incrustado As cCatalogFormularioElementoDiseno = Blq.AddNewED_Resp(Com, cCatalogFormularioElementoDiseno.eTipoElementoDiseno.SubFormulario)
            pCalculoAlCargar(Incrustado, "SELECT 'frminforme.ficha', 7, 'SL'")
            Assert.True(D.Save(Mensaje, True, True), Mensaje)

            Dim F As cCatalogFormulario = cCatalogFormulario.GetApropiateFormulario(Com, "frminforme.ficha", Nothing, Nothing)
            Dim R As cCatalogFormularioElementoDiseno_Report = F.ElementosDiseno(Informe.Id)
            R.CalculoReport.ActualizarResultadoCalculo(Nothing, Nothing, F, Mensaje, CDebugItem.eTipoCodigo.CampoCalculadoEnPuestoCliente, "")
            Dim Info As cReportInfo = R.ReportInfo
            Assert.Equal("Ventas/Mensual|mes=3|format=PDF", Info.ToString)
            Assert.True(Info.ExportarAFichero)
            ' The page that shows it gets it back from its address, encrypted, under a root path.
            Dim Pagina As New cReportInfo(Com, Uri.UnescapeDataString(Info.ConvertirEnParametro), True)
            Assert.Equal("\Ventas/Mensual|mes=3|format=PDF", Pagina.ToString)

            Dim I As cCatalogFormularioElementoDiseno_Iframe = F.ElementosDiseno(Marco.Id)
            Assert.Equal("set_cEDIfr(" & cUtilCadena.Str2JavascriptParametro(I.Nombre, "'") & ",'https://intranet/panel?a=1');", I.EjecutarCalculoOnlLoadParaAjax())

            ' The embedded form is the record the calculation names, read-only as it says (saving
            ' the form then leaves the subform alone).
            Dim S As cCatalogFormularioElementoDiseno_SubFormulario = F.ElementosDiseno(Incrustado.Id)
            S.CalculoSubformulario.ActualizarResultadoCalculo(Nothing, Nothing, F, Mensaje, CDebugItem.eTipoCodigo.CampoCalculadoEnPuestoCliente, "")
            Assert.Equal("7", S.FormularioIncrustado.IdRegistroDatos)
            Assert.False(S.HaCambiadoElformulario)
            Assert.True(S.SLValue)
        Finally
            Dim Borrar As New cCatalogFormulario(Com) With {.DisenoDesdeWeb = True}
            If Borrar.LoadXNombre_ParaDiseno("frminforme.ficha") Then Borrar.Delete(False)
            Com.BaseDatos.EjecutarComando("DROP TABLE IF EXISTS FRMINFORME")
            Com.BaseDatos.Cerrar()
        End Try
    End Sub

    ''' <summary>
    ''' The list of activities a page builds from its parts: the user's entries of one subject, the
    ''' latest first, without the process forms' joins when none of them is a process; the
    ''' project's Gantt chart is a repository of its own type.
    ''' </summary>
    <Fact>
    Public Sub LaListaDeActividadesDaLasDelUsuarioYElGanttEsSuRepositorio()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Dim Com As cComunArea = IniciarSesion(BD)
        Dim Actividades As New List(Of cAgenda)
        BD.EjecutarComando("INSERT INTO repositorio (id, nombre, tipo, sqlacceso) VALUES (9190, 'Plan', 7, 'SELECT 1, 1')")
        Try
            For Each Dia As Integer In {3, 9}
                Dim A As New cAgenda(Com)
                A.Tipo = eCatalogAgenda.Actividad : A.Asunto = "Lista9190 " & Dia : A.DNICreador = Com.MiDNI
                A.Fecha = New cALVAVEXFecha(New Date(2031, 5, Dia))
                Assert.True(A.Save())
                Actividades.Add(A)
            Next
            Dim Lista As New cListaActividades(Com)
            Lista.SqlSelect = "SELECT ID, FECHA, ASUNTO FROM VW_TAREA_TRABAJO_CORTA"
            Lista.SqlWhere = "WHERE CONTRATO = " & Com.MiContratoId
            Lista.SqlAdicionalcond = "AND ASUNTO LIKE 'Lista9190%'"
            Lista.SqlOrder = "ORDER BY Vw_Tarea_trabajo_Corta.FECHA DESC"
            Assert.Equal(Lista.SqlBasica.Trim, Lista.SqlCompleta.Trim)
            Assert.Equal(2, Lista.Sel.Count)
            Assert.Equal("Lista9190 9", Lista.Sel.Campo("ASUNTO").ToString)
            Assert.Equal(1, Lista.TotalPaginas)

            Assert.IsType(Of cGantt)(Com.RepositorioXId("9190"))
        Finally
            For Each A As cAgenda In Actividades
                A.Delete()
            Next
            BD.EjecutarComando("DELETE FROM repositorio WHERE id = 9190")
            BD.Cerrar()
        End Try
    End Sub

    ''' <summary>
    ''' A button row of the database replaces the built-in button of its type in the common set,
    ''' in the place its order gives it; an icon of the catalogue is a link or a stored file.
    ''' </summary>
    <Fact>
    Public Sub LosBotonesDeLaBaseSustituyenALosPredefinidosYLosIconosSalenDelCatalogo()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Dim Com As cComunArea = IniciarSesion(BD)
        Dim Ruta As String = IO.Path.GetTempFileName()
        BD.EjecutarComando("INSERT INTO wf_catalogprocesoboton (id, tipo, seccion, grupo, orden, sqltitulo) VALUES (9190, @T, 0, 10, 5, 'SELECT ''Grabar''')",
                           Parametros:=New Hashtable From {{"T", CInt(cCatalogProcesoBoton.eBotonPredefinido.Guardar)}})
        BD.EjecutarComando("INSERT INTO catalogicono (id, nombre, url, archivo) VALUES (9190, 'web', 'https://intranet/i.png', NULL), (9191, 'bd', NULL, NULL)")
        BD.GuardarArchivo("catalogicono", "archivo", "WHERE id = 9191", New Byte() {71, 73, 70, 56})
        Try
            Dim Botones As New cCatalogProcesoBotones(Com)
            Dim Grupo As ArrayList = CType(Botones.Get_SeccionesDeBotones()(cCatalogProcesoBoton.eBotonSeccion.Seccion_Proceso_Controles), SortedList)(10)
            Dim Primero As cCatalogProcesoBoton = Grupo(0)
            Assert.Equal(cCatalogProcesoBoton.eBotonPredefinido.Guardar, CType(Primero.IdTipo, cCatalogProcesoBoton.eBotonPredefinido))
            Assert.NotNull(Primero.pBotonSuperior)
            Assert.Single(Grupo.Cast(Of cCatalogProcesoBoton), Function(B) B.KeyTipo = Primero.KeyTipo)

            Assert.Equal("https://intranet/i.png", Com.GetIcono("9190").URL)
            Dim Icono As cIcono = Com.GetIcono("9191")
            Assert.Equal(cIcono.eTipo.ArchivoEnBD, Icono.TipoIcono)
            Assert.True(Icono.LeerIcono(Ruta))
            Assert.Equal(New Byte() {71, 73, 70, 56}, IO.File.ReadAllBytes(Ruta))
            Assert.Null(Com.GetIcono("9192"))
        Finally
            IO.File.Delete(Ruta)
            BD.EjecutarComando("DELETE FROM catalogicono WHERE id IN (9190, 9191)")
            BD.EjecutarComando("DELETE FROM wf_catalogprocesoboton WHERE id = 9190")
            BD.Cerrar()
        End Try
    End Sub
End Class
