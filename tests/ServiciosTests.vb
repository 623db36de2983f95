Imports System.Collections.Specialized
Imports _Comunes
Imports _Apunte

''' <summary>
''' The background job, the Excel import into a plan, the web-service procedures and the timed
''' notices, each called
''' as the program calls it after signing in with the seed user of db/seed.sql.
''' </summary>
Public Class ServiciosTests
    ''' <summary>SampleJob with the task it last handed to the JobManager.</summary>
    Private Class SampleJobObservado
        Inherits SampleJob
        ''' <summary>
        ''' Hands SampleJob a 50 ms and a 30 s interval and the signed-in session, so the job runs
        ''' against the same connection that the test closes last.
        ''' </summary>
        Public Sub New(aCom As cComunArea)
            MyBase.New(TimeSpan.FromMilliseconds(50), TimeSpan.FromSeconds(30), aCom)
        End Sub
        ''' <summary>
        ''' Reads the inherited miTask so the test can check how the job's run ended once the
        ''' manager has stopped.
        ''' </summary>
        Public ReadOnly Property Tarea As Task
            Get
                Return miTask
            End Get
        End Property
    End Class

    <Fact>
    Public Sub ElJobManagerEjecutaSampleJobConLaSesion()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        ' The session is opened on BD before the job exists, and BD is closed only after Stop and
        ' Dispose, so the job never runs on a closed connection.
        Dim Job As New SampleJobObservado(IniciarSesion(BD))
        ' Collects every exception the manager reports through its callback; the callback's first
        ' argument, the job, is ignored.
        Dim Errores As New List(Of Exception)
        ' Nothing in the library starts jobs: the web host does, as here.
        Dim Manager As New WebBackgrounder.JobManager({Job}, Sub(j, ex) Errores.Add(ex))
        Manager.Start()
        ' Half a second gives the manager time to start a run that goes beyond the 50 ms interval.
        Threading.Thread.Sleep(500)
        Manager.Stop() ' waits for the run under way (ten seconds of sleep in the job)
        Assert.Empty(Errores)
        ' RanToCompletion rather than Faulted or Canceled shows that the run Stop waited for ended
        ' normally.
        Assert.Equal(TaskStatus.RanToCompletion, Job.Tarea.Status)
        Job.Dispose()
        BD.Cerrar()
    End Sub

    <Fact>
    Public Sub ImportaLasFilasDelExcelAlPlanYCuentaLasQueFallan()
        ' A GUID in "N" format (32 hex digits, no hyphens) gives each run its own temporary
        ' folder, which Finally deletes along with everything in it.
        Dim Carpeta As String = IO.Path.Combine(IO.Path.GetTempPath(), "servicios_" & Guid.NewGuid.ToString("N"))
        ' The package parts go in a subfolder so that the zip written into Carpeta is not inside
        ' the folder being zipped.
        Dim Partes As String = IO.Path.Combine(Carpeta, "partes")
        Dim M As String = "xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"""
        ' Each string becomes one row with r counting from 1, and its cells are split at "|" with
        ' an empty value giving no cell. For example, "Ana|12" at index 1 becomes row r="2" with
        ' two inline-string cells, and "|" at index 2 becomes an empty row 3.
        Dim Filas As String = String.Join("", {"Nombre|Importe", "Ana|12", "|", "Luis|x", "Eva|3"}.Select(
            Function(f, i) "<row r=""" & (i + 1) & """>" & String.Join("", f.Split("|"c).Select(Function(v) If(v = "", "", "<c t=""inlineStr""><is><t>" & v & "</t></is></c>"))) & "</row>"))
        ' The workbook names sheet Hoja1 with relationship rId1, the relationship points at
        ' worksheets/sheet1.xml, and that sheet holds the rows built above.
        For Each Parte In {({"xl/workbook.xml", "<workbook " & M & " xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets><sheet name=""Hoja1"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>"}),
                           ({"xl/_rels/workbook.xml.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>"}),
                           ({"xl/worksheets/sheet1.xml", "<worksheet " & M & "><sheetData>" & Filas & "</sheetData></worksheet>"})}
            ' Creates each part's folder (xl, xl/_rels, xl/worksheets) before its file is written.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.Combine(Partes, Parte(0))))
            IO.File.WriteAllText(IO.Path.Combine(Partes, Parte(0)), Parte(1))
        Next
        Dim Excel As String = IO.Path.Combine(Carpeta, "plan.xlsx")
        ' Entries are stored relative to Partes, so the archive holds xl/workbook.xml and the
        ' other parts at the paths the workbook's relationship expects.
        IO.Compression.ZipFile.CreateFromDirectory(Partes, Excel)

        Dim BD As cbasedatos = AbrirBaseDeDatos()
        ' The options that the import reads; the procedure and its table live in this session only.
        BD.EjecutarComando("INSERT INTO opciones (clave, valor) VALUES ('EXCEL2PLAN_CARACTERESVALIDOS', @V), ('EXCEL2PLAN_CADENACONEXIONEXCEL', @C)",
                           Parametros:=New Hashtable From {{"V", "A,B,C,D,E,F,G,H,I,J,K,L,M,N,O,P,Q,R,S,T,U,V,W,X,Y,Z,_"},
                                                           {"C", "Provider=Microsoft.ACE.OLEDB.12.0;Data Source={FICHERO_CARGA};Extended Properties=""Excel 12.0 Xml;HDR=YES"""}})
        Try
            ' A temporary table belongs to this connection and goes when it closes, so Finally
            ' does not drop it; its rows also stay between the two imports below.
            BD.EjecutarComando("CREATE TEMP TABLE plan_importado (idplan integer, nombre text, importe numeric)")
            ' Every argument arrives as text and is cast inside the function, so an amount that is
            ' not a number fails the cast on that row only.
            BD.EjecutarComando("CREATE FUNCTION pg_temp.importar_fila(idplan text, nombre text, importe text) RETURNS void LANGUAGE sql AS " &
                               "$$INSERT INTO plan_importado VALUES (idplan::integer, nombre, importe::numeric)$$")
            ' The session is opened after the temporary objects exist, on the same connection that
            ' owns them.
            Dim Com As cComunArea = IniciarSesion(BD)
            ' As cEjecutorDeFuncionesResultado.pAccionImportExcel calls it.
            Dim X2P As New cExcel2PlanInfo
            ' The path is escaped with EscapeDataString so its separators and spaces survive the
            ' query-string format. The columns are given in header order joined by "*", and
            ' idplan=7 comes from here, not from the sheet.
            X2P.SetParametros = "idplan=7&rutafichero=" & Uri.EscapeDataString(Excel) & "&hojaexcel=Hoja1&columnasexcel=Nombre*Importe&spparaimportar=pg_temp.importar_fila"
            ' Carpeta is the working folder, and RutaExcel names the copy the import makes there.
            Dim Importacion As New cInterfaceExcelPlan(Carpeta, Com, X2P)
            Assert.True(Importacion.ProcesarExcel())
            Assert.Equal(2, Importacion.FilasLeidas)
            Assert.Equal(1, Importacion.FilasConError) ' "x" is no amount: the row fails, the rest go on
            ' Ordering by name makes the joined string below predictable.
            Dim Sel As New cSelect_(BD, "SELECT idplan, nombre, importe FROM plan_importado ORDER BY nombre")
            ' Each row's values are joined by spaces and the rows by "|", so the two stored rows
            ' read as plan 7 with their text amounts cast to numbers.
            Assert.Equal("7 Ana 12|7 Eva 3", String.Join("|", Sel.DataTables.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray))))
            Assert.False(IO.File.Exists(Importacion.RutaExcel)) ' the working copy is removed

            ' The same book kept in a table (as an agenda entry keeps its files) and read from there.
            Dim A As New cAgenda(Com) With {.Tipo = eCatalogAgenda.Reunion, .Asunto = "Importación", .DNICreador = Com.MiDNI}
            ' AndAlso saves the entry only if the file was attached.
            Assert.True(A.AddArchivo(Excel) AndAlso A.Save())
            ' The query returns the file's bytes and then its name. Archivos(True)(1) is the first
            ' file of a 1-based collection, and CInt keeps the id numeric inside the concatenated
            ' SQL.
            X2P.SetParametros = "selectfichero=" & Uri.EscapeDataString("SELECT datos, nombre FROM archivo WHERE id = " & CInt(A.Archivos(True)(1).Id))
            Assert.True(New cInterfaceExcelPlan(Carpeta, Com, X2P).ProcesarExcel())
            ' Four is the two rows from the disk import plus the same two read again from the
            ' table copy, because the temporary table was never emptied.
            Assert.Equal(4, CInt(New cSelect_(BD, "SELECT COUNT(*) FROM plan_importado").Campo(0)))
            A.Delete()
        Finally
            ' The LIKE prefix removes both options inserted for the import.
            BD.EjecutarComando("DELETE FROM opciones WHERE clave LIKE 'EXCEL2PLAN%'")
            ' Closing the connection also ends the temporary table and the pg_temp function.
            BD.Cerrar()
            IO.Directory.Delete(Carpeta, True)
        End Try
    End Sub

    ''' <summary>
    ''' A book whose file name has no extension is imported, both from disk and from a table.
    ''' </summary>
    <Fact>
    Public Sub ImportaUnExcelCuyoNombreNoTieneExtension()
        Dim Carpeta As String = IO.Path.Combine(IO.Path.GetTempPath(), "servicios_" & Guid.NewGuid.ToString("N"))
        Dim Partes As String = IO.Path.Combine(Carpeta, "partes")
        Dim M As String = "xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"""
        For Each Parte In {({"xl/workbook.xml", "<workbook " & M & " xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets><sheet name=""Hoja1"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>"}),
                           ({"xl/_rels/workbook.xml.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>"}),
                           ({"xl/worksheets/sheet1.xml", "<worksheet " & M & "><sheetData><row r=""1""><c t=""inlineStr""><is><t>Nombre</t></is></c></row><row r=""2""><c t=""inlineStr""><is><t>Ana</t></is></c></row></sheetData></worksheet>"})}
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.Combine(Partes, Parte(0))))
            IO.File.WriteAllText(IO.Path.Combine(Partes, Parte(0)), Parte(1))
        Next
        ' The same one-column book as before, saved under a name with no extension.
        Dim Excel As String = IO.Path.Combine(Carpeta, "plan")
        IO.Compression.ZipFile.CreateFromDirectory(Partes, Excel)

        Dim BD As cbasedatos = AbrirBaseDeDatos()
        BD.EjecutarComando("INSERT INTO opciones (clave, valor) VALUES ('EXCEL2PLAN_CARACTERESVALIDOS', @V), ('EXCEL2PLAN_CADENACONEXIONEXCEL', @C)",
                           Parametros:=New Hashtable From {{"V", "A,B,C,D,E,F,G,H,I,J,K,L,M,N,O,P,Q,R,S,T,U,V,W,X,Y,Z,_"},
                                                           {"C", "Provider=Microsoft.ACE.OLEDB.12.0;Data Source={FICHERO_CARGA};Extended Properties=""Excel 12.0 Xml;HDR=YES"""}})
        ' A starts as Nothing so that Finally deletes an agenda entry only if one was created.
        Dim A As cAgenda = Nothing
        Try
            BD.EjecutarComando("CREATE TEMP TABLE plan_sin_extension (idplan integer, nombre text)")
            BD.EjecutarComando("CREATE FUNCTION pg_temp.importar_fila_sin_extension(idplan text, nombre text) RETURNS void LANGUAGE sql AS $$INSERT INTO plan_sin_extension VALUES (idplan::integer, nombre)$$")
            Dim Com As cComunArea = IniciarSesion(BD)
            Dim X2P As New cExcel2PlanInfo
            ' Plan 9650 and a single column Nombre match the two-argument function.
            X2P.SetParametros = "idplan=9650&rutafichero=" & Uri.EscapeDataString(Excel) & "&hojaexcel=Hoja1&columnasexcel=Nombre&spparaimportar=pg_temp.importar_fila_sin_extension"
            Assert.True(New cInterfaceExcelPlan(Carpeta, Com, X2P).ProcesarExcel())
            ' The same book kept as an agenda entry's file, under its name "plan".
            A = New cAgenda(Com) With {.Tipo = eCatalogAgenda.Reunion, .Asunto = "Importación sin extensión", .DNICreador = Com.MiDNI}
            Assert.True(A.AddArchivo(Excel) AndAlso A.Save())
            X2P.SetParametros = "selectfichero=" & Uri.EscapeDataString("SELECT datos, nombre FROM archivo WHERE id = " & CInt(A.Archivos(True)(1).Id))
            Assert.True(New cInterfaceExcelPlan(Carpeta, Com, X2P).ProcesarExcel())
            ' The two identical rows are one from the file on disk and one from the stored copy,
            ' both kept in the same temporary table.
            Assert.Equal("9650 Ana|9650 Ana", String.Join("|", New cSelect_(BD, "SELECT idplan, nombre FROM plan_sin_extension").DataTables.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray))))
        Finally
            If A IsNot Nothing Then A.Delete()
            BD.EjecutarComando("DELETE FROM opciones WHERE clave LIKE 'EXCEL2PLAN%'")
            BD.Cerrar()
            IO.Directory.Delete(Carpeta, True)
        End Try
    End Sub

    <Fact>
    Public Sub EjecutaElProcedimientoDeUnAliasYDevuelveSusFilas()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        ' A session-only function that returns one row with a text column and an integer column.
        BD.EjecutarComando("CREATE FUNCTION pg_temp.servicios_saludo(nombre text) RETURNS TABLE (saludo text, veces integer) LANGUAGE sql AS $$SELECT 'Hola ' || nombre, 2$$")
        ' The catalogue row names the procedure and gives it a mixed-case alias.
        BD.EjecutarComando("INSERT INTO sys_procedimientoswebservice (nombre, alias, tipo) VALUES ('pg_temp.servicios_saludo', 'ServiciosSaludo', 0)")
        Try
            Dim Com As cComunArea = IniciarSesion(BD)
            ' As a web-service page runs it: the catalogue entry by alias, the caller's parameters.
            Dim Proc As New cSys_ProcedimientosWebService(Com)
            ' The lowercase alias still finds the entry registered in mixed case.
            Assert.True(Proc.LoadXAlias("serviciossaludo"))
            Dim Ejecutor As New cSys_ProcedimientosWebService_Executor(Com) With {.Procedimiento = Proc}
            ' The parameter name matches the function's argument name.
            Ejecutor.Parametros.Add("nombre", "Ana")
            ' MensajeError is shown as the failure message if Execute returns False.
            Assert.True(Ejecutor.Execute(), Ejecutor.MensajeError)
            Dim Filas As List(Of Dictionary(Of String, Object)) = Ejecutor.Result
            Assert.Equal("Hola Ana", Filas.Single()("saludo"))
            ' The value must be boxed as an Int32 to equal the literal 2, so a column read as a
            ' 64-bit integer would fail here.
            Assert.Equal(2, Filas.Single()("veces"))
        Finally
            ' Only the catalogue row needs removing, since the function ends with the session.
            BD.EjecutarComando("DELETE FROM sys_procedimientoswebservice WHERE alias = 'ServiciosSaludo'")
            BD.Cerrar()
        End Try
    End Sub
    ''' <summary>
    ''' Timed notices as the session's MisAvisos raises them: the signed-in contract gets a notice
    ''' from its own active definition only, unseen until it is seen, and the shortest period of
    ''' all active definitions is the one to poll at.
    ''' </summary>
    <Fact>
    Public Sub LosAvisosDelContratoSalenDeSusDefinicionesActivas()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Try
            Dim Com As cComunArea = IniciarSesion(BD)
            ' The definitions are 9190 (active, own contract, 60000), 9191 (inactive, own
            ' contract, 500) and 9192 (active, contract 900, 30000).
            BD.EjecutarComando("INSERT INTO timer_definicion (id, titulo, idformulario, idboton, periodo, activo, contrato) VALUES " &
                               "(9190, 'Revisar', 'ficha9190', 7, 60000, 1, @C), (9191, 'Parado', 'ficha9191', 8, 500, 0, @C), (9192, 'Ajeno', 'ficha9192', 9, 30000, 1, 900)",
                               Parametros:=New Hashtable From {{"C", Com.MiContratoId}})
            Dim Avisos As cSysTimerAvisos = Com.MisAvisos
            ' With Nothing as the second argument, the list holds only the notice from 9190; the
            ' inactive 9191 and the other contract's 9192 give none.
            Avisos.Actualizar(Com.MiContratoId, Nothing)
            Dim Aviso As cSysTimerAviso = Avisos.Lista.Single()
            Assert.Equal("ficha9190", Aviso.IdFormulario)
            Assert.Equal(7, Aviso.IdBoton)
            Assert.False(Aviso.Visto)
            ' With True the list comes back empty, and with False the unseen notice from 9190 is
            ' listed again.
            Avisos.Actualizar(Com.MiContratoId, True)
            Assert.Empty(Avisos.Lista)
            Avisos.Actualizar(Com.MiContratoId, False)
            Assert.Equal("Revisar", Avisos.Lista.Single().Titulo)
            ' The minimum is 30000, taken from 9190 (60000) and 9192 (30000). The other contract's
            ' definition counts here, while inactive 9191's 500 does not.
            Assert.Equal(30000, Avisos.PeriodoMinimo)
        Finally
            ' Notices are removed before the definitions they point to.
            BD.EjecutarComando("DELETE FROM timer_aviso WHERE definicion IN (9190, 9191, 9192)")
            BD.EjecutarComando("DELETE FROM timer_definicion WHERE id IN (9190, 9191, 9192)")
            BD.Cerrar()
        End Try
    End Sub

    <Fact>
    Public Sub BorraLasPestanasSinPadreConSusHijasYLiberaSusCampos()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        ' Tab 90001 points at a parent, 89999, that is not among these rows; 90002 hangs under
        ' 90001, and 90003 has no parent.
        BD.EjecutarComando("INSERT INTO catalogformulariotab (id, rformulario, tipo, padre) VALUES (90001, 'ServiciosF', 1, 89999), (90002, 'ServiciosF', 1, 90001), (90003, 'ServiciosF', 1, NULL)")
        ' The field sits in block 90002, the child of the orphan tab.
        BD.EjecutarComando("INSERT INTO catalogformulariodesigner (nombre, campo, bloque) VALUES ('ServiciosF', 'nombre', 90002)")
        Try
            ' The form name is passed in lowercase with spaces, yet the rows stored as
            ' 'ServiciosF' are the ones changed.
            cReparacionesResponsive.BorrarTabsSinPadre(IniciarSesion(BD), " serviciosf ")
            Dim Sel As New cSelect_(BD, "SELECT string_agg(id::text, ',') FROM catalogformulariotab WHERE rformulario = 'ServiciosF'")
            Assert.Equal("90003", Sel.Campo(0).ToString) ' the orphan and its child are gone
            Sel = New cSelect_(BD, "SELECT bloque FROM catalogformulariodesigner WHERE nombre = 'ServiciosF'")
            ' The field's block becomes NULL once the tab it pointed to is deleted.
            Assert.Equal(DBNull.Value, Sel.Campo(0))
        Finally
            BD.EjecutarComando("DELETE FROM catalogformulariotab WHERE rformulario = 'ServiciosF'")
            BD.EjecutarComando("DELETE FROM catalogformulariodesigner WHERE nombre = 'ServiciosF'")
            BD.Cerrar()
        End Try
    End Sub

    <Fact>
    Public Sub ExeURLLlamaUnaYOtraVezAlMismoServidor()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Dim Calc As New cCalcSys(IniciarSesion(BD), Nothing, Nothing)
        ' A server on 127.0.0.1 that has /files/hola.txt and nothing else.
        Dim Escucha As New Net.HttpListener
        Escucha.Prefixes.Add("http://127.0.0.1:58446/")
        Escucha.Start()
        Dim Servidor As Task = Task.Run(Sub()
                                            While Escucha.IsListening
                                                ' GetContext blocks until a request arrives; Close
                                                ' in Finally makes it throw, which ends this task.
                                                Dim Ctx = Escucha.GetContext()
                                                ' Only the exact path answers 200, and anything else
                                                ' gets 404.
                                                Ctx.Response.StatusCode = If(Ctx.Request.Url.AbsolutePath = "/files/hola.txt", 200, 404)
                                                ' Closing the response sends it with an empty body.
                                                Ctx.Response.Close()
                                            End While
                                        End Sub)
        Try
            ' The host lets two connections be open at a time: each call must give its own back.
            For i As Integer = 1 To 3
                Assert.True(Calc.exeURL("http://127.0.0.1:58446/files/hola.txt"), "call " & i)
            Next
            ' The 404 reply makes exeURL return False.
            Assert.False(Calc.exeURL("http://127.0.0.1:58446/files/no.txt"))
        Finally
            Escucha.Close()
            BD.Cerrar()
        End Try
    End Sub
End Class
