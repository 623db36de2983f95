Imports System.Collections.Specialized
Imports _Comunes
Imports _Apunte

''' <summary>
''' Processes and their phases: the definition made with the designer methods of cCatalogProceso
''' on the catalog process of db/schema_procesos.sql, a process started on it and advanced by
''' answering its first phase, the control of a phase handed to another contract, and a mind map
''' diagram made and edited as a diagram field does.
''' </summary>
Public Class ProcesosTests
    ''' <summary>Catalog process and second contract seeded by db/schema_procesos.sql.</summary>
    Private Const IDPROCESO As Integer = 900
    Private Const OTROCONTRATO As String = "900"

    ''' <summary>
    ''' Two new phases of the catalog process joined by one answer that asks for a comment, and a
    ''' process started on the first one. Returns the agenda id of the process.
    ''' </summary>
    Private Shared Function pIniciarProceso(Com As cComunArea, ByRef Fase1 As cCatalogProcesoFase, ByRef Respuesta As cCatalogProcesoRespuesta, ByRef Fase2 As cCatalogProcesoFase) As String
        Dim Mensaje As String = String.Empty
        Dim Catalogo As New cCatalogProceso(Com)
        Assert.True(Catalogo.Load(IDPROCESO.ToString))
        Fase1 = Catalogo.CrearNuevaFase(String.Empty, Mensaje)
        Assert.True(Fase1 IsNot Nothing, Mensaje)
        Respuesta = Catalogo.CrearNuevaBifurcacion(Fase1.ID, String.Empty, Mensaje)
        Assert.True(Respuesta IsNot Nothing, Mensaje)
        Fase2 = Catalogo.CrearNuevaFase(Respuesta.Id, Mensaje)
        Assert.True(Fase2 IsNot Nothing, Mensaje)
        Respuesta.ComentarioObligatorio = True
        Assert.True(Respuesta.Save())

        Dim Proceso As cProceso = cProceso.CreateProcess(Com, 0, Nothing, "Solicitud de prueba", 0, IDPROCESO, CInt(Fase1.ID), False, True)
        Assert.NotNull(Proceso)
        Return Proceso.Agenda.IdAgenda
    End Function

    <Fact>
    Public Sub IniciaElProcesoYLoAvanzaConLaRespuestaDeSuFase()
        Dim Com As cComunArea = IniciarSesion(AbrirBaseDeDatos())
        Dim Fase1 As cCatalogProcesoFase = Nothing, Fase2 As cCatalogProcesoFase = Nothing, Respuesta As cCatalogProcesoRespuesta = Nothing
        Dim IdAgenda As String = pIniciarProceso(Com, Fase1, Respuesta, Fase2)
        Dim Mensaje As String = String.Empty

        ' The answer asks for a comment: without one the phase stays.
        Assert.Null(cProceso.sAvanzarProceso_(Com, IdAgenda, Respuesta.Id, String.Empty, True, False, True, False, True, Mensaje, String.Empty))
        Assert.Equal("Para Avanzar la Fase debe indicar una respuesta:", Mensaje)

        Mensaje = String.Empty
        Dim Fase As cCatalogProcesoFase = cProceso.sAvanzarProceso_(Com, IdAgenda, Respuesta.Id, "De acuerdo", True, False, True, False, True, Mensaje, String.Empty)
        Assert.True(Fase IsNot Nothing, Mensaje)
        Assert.Equal(Fase2.ID, Fase.ID)

        ' Read back: the answered row of the first phase and the pending row of the second.
        Dim Agenda As New cAgenda(Com)
        Assert.True(Agenda.LoadXId(IdAgenda), Agenda.UltimoError)
        Assert.Equal(Fase2.ID, Agenda.Proceso.CatalogFaseId)
        Dim Historial As ArrayList = Agenda.Proceso.HistorialProceso(True)
        Assert.Equal(2, Historial.Count)
        Dim Pendiente As cProcesoHistorialApunte = Historial(0), Respondida As cProcesoHistorialApunte = Historial(1)
        Assert.Equal(Fase2.ID, Pendiente.CatalogFaseId)
        Assert.True(Pendiente.EstaPendiente)
        Assert.Equal(Fase1.ID, Respondida.CatalogFaseId)
        Assert.Equal(Respuesta.Id, Respondida.CatalogRespuestaId)

        ' A schema without the optional phase time columns still loads the process.
        Com.BaseDatos.BeginTransaction()
        Try
            Com.BaseDatos.EjecutarComando("ALTER TABLE wf_proceso DROP COLUMN fechahorainifaseactual, DROP COLUMN fechahoraavisofaseactual, DROP COLUMN fechahoracaducidadfaseactual")
            Dim SinTiempos As New cAgenda(Com)
            Assert.True(SinTiempos.LoadXId(IdAgenda), SinTiempos.UltimoError)
            Assert.Equal(Fase2.ID, SinTiempos.Proceso.CatalogFaseId)
        Finally
            Com.BaseDatos.RollbackTransaction()
        End Try
        Com.BaseDatos.Cerrar()
    End Sub

    ''' <summary>
    ''' An answer hidden by its SQLVISIBLE is not one the phase offers, and one whose VALIDADOR
    ''' answers a text is refused with that text.
    ''' </summary>
    <Fact>
    Public Sub OcultaOValidaLaRespuestaConSuSQL()
        Dim Com As cComunArea = IniciarSesion(AbrirBaseDeDatos())
        Dim Fase1 As cCatalogProcesoFase = Nothing, Fase2 As cCatalogProcesoFase = Nothing, Respuesta As cCatalogProcesoRespuesta = Nothing
        Dim IdAgenda As String = pIniciarProceso(Com, Fase1, Respuesta, Fase2)
        Dim Mensaje As String = String.Empty

        Com.BaseDatos.EjecutarComando("UPDATE wf_catalogrespuesta SET sqlvisible = 'select 0' WHERE id = " & CInt(Respuesta.Id))
        Assert.Null(cProceso.sAvanzarProceso_(Com, IdAgenda, Respuesta.Id, "De acuerdo", True, False, True, False, True, Mensaje, String.Empty))
        Assert.Equal("Bifurcación incorrecta", Mensaje)

        Com.BaseDatos.EjecutarComando("UPDATE wf_catalogrespuesta SET sqlvisible = 'select 1', validador = 'select ''Falta el importe''' WHERE id = " & CInt(Respuesta.Id))
        Assert.Null(cProceso.sAvanzarProceso_(Com, IdAgenda, Respuesta.Id, "De acuerdo", True, False, True, False, True, Mensaje, String.Empty))
        Assert.Equal("Falta el importe", Mensaje)
        Com.BaseDatos.Cerrar()
    End Sub

    ''' <summary>
    ''' The action of the answer runs once the process has advanced: a script action leaves no
    ''' message, and an SQL action that fails is reported while the process stays in its new phase.
    ''' </summary>
    <Fact>
    Public Sub EjecutaLaAccionDeLaRespuestaYAvisaSiFalla()
        Dim Com As cComunArea = IniciarSesion(AbrirBaseDeDatos())
        Dim Mensajes As New List(Of String)
        For Each Accion As String In {"/*[type=jscript]*/ var x = 1;", "select * from no_existe"}
            Dim Fase1 As cCatalogProcesoFase = Nothing, Fase2 As cCatalogProcesoFase = Nothing, Respuesta As cCatalogProcesoRespuesta = Nothing
            Dim IdAgenda As String = pIniciarProceso(Com, Fase1, Respuesta, Fase2)
            Com.BaseDatos.EjecutarComando("UPDATE wf_catalogrespuesta SET exestoreprocedure = @A WHERE id = @R", Parametros:=New Hashtable From {{"A", Accion}, {"R", CInt(Respuesta.Id)}})
            Dim Mensaje As String = String.Empty
            Assert.Equal(Fase2.ID, cProceso.sAvanzarProceso_(Com, IdAgenda, Respuesta.Id, "De acuerdo", True, False, True, True, True, Mensaje, String.Empty).ID)
            Mensajes.Add(Mensaje)
        Next
        Assert.Equal(String.Empty, Mensajes(0))
        Assert.StartsWith("Error al ejecutar la acción:", Mensajes(1))
        Com.BaseDatos.Cerrar()
    End Sub

    ''' <summary>
    ''' With the rules engine on, as a page advances a process: the fields of the process form are
    ''' its data, and one assignment rule on the answer for each moment of the advance (1 to 5)
    ''' runs and is logged on the answered step. The first compares two fields of the form
    ''' (importe above minimo) and writes its result.
    ''' </summary>
    <Fact>
    Public Sub AplicaLasReglasDeCadaMomentoDelAvance()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        RepositoriosTests.pConfig(BD, "CONFIG_PROCESO_MOTOR_DE_REGLAS", String.Empty)
        Try
            Dim Com As cComunArea = IniciarSesion(BD)
            Dim Fase1 As cCatalogProcesoFase = Nothing, Fase2 As cCatalogProcesoFase = Nothing, Respuesta As cCatalogProcesoRespuesta = Nothing
            Dim IdAgenda As String = pIniciarProceso(Com, Fase1, Respuesta, Fase2)
            Dim Mensaje As String = String.Empty
            BD.EjecutarComando("UPDATE wf_proceso_900 SET importe = 1500, minimo = 1000 WHERE agenda = " & CInt(IdAgenda))
            BD.EjecutarComando("DELETE FROM regla_origendedatos WHERE nombre = 'workflow900.solicitud'")
            BD.EjecutarComando("INSERT INTO regla_origendedatos (nombre, titulo, tipo, proceso) VALUES ('workflow900.solicitud', 'Solicitud', 0, 900)")

            Dim Versiones As New List(Of String)
            For Momento As Integer = 1 To 5
                Dim R As New cRegla(Com) With {.Nombre = "Momento " & Momento, .TipoRegla = cRegla.eTipoRegla.Asignacion, .Estado = True, .CatalogProcesoID = "900",
                                               .OrigenDeDatosNB = "workflow900.solicitud", .ObjetoResultadoNB = "motivo", .MomentoEjecucion = Momento}
                For Each A As cReglaAplicacion In R.GetAplicaciones(False)
                    A.Seleccionado = (A.IdElemento = Respuesta.Id)
                Next
                Assert.True(R.Save(False, Mensaje, Nothing), Mensaje)
                Dim R2 As New cRegla(Com)
                Assert.True(R2.LoadXId(R.ID))
                Versiones.Add(R2.VersionActual.Id)
                If Momento = 1 Then
                    Dim Cond As cReglaCondicion = R2.VersionActual.AniadirCondicionSiguiente(Nothing, Mensaje)
                    Cond.TipoOperadorCondicion = cReglaCondicion.eTipoReglaOperadorCondicion.Mayor
                    Cond.TipoOperador1 = cReglaCondicion.eTipoOperador.Campo
                    Cond.ActualizaOperadorPrincipal_("importe")
                    Cond.TipoOperador2 = cReglaCondicion.eTipoOperador.Campo
                    Cond.NombreOperador2 = "minimo"
                    Assert.True(Cond.DatoResultado_.MiDato.ModificarDato("ALTA", Mensaje), Mensaje)
                    Assert.True(Cond.Save(Mensaje), Mensaje)
                End If
            Next

            ' As the page does: the rules of the answer are readied on the process it advances.
            Dim Agenda As New cAgenda(Com)
            Assert.True(Agenda.LoadXId(IdAgenda), Agenda.UltimoError)
            Dim Nombres As New List(Of String)
            For Each D As cDatoProceso In Agenda.Proceso.DatosProceso
                Nombres.Add(D.Nombre)
            Next
            Assert.Equal({"IMPORTE", "MINIMO", "MOTIVO"}, Nombres.ToArray())
            Agenda.Proceso.InicializaEjecucionDeReglas_(Agenda.Proceso.CatalogFase(False).Bifurcaciones(Respuesta.Id))
            Dim Fase As cCatalogProcesoFase = cProceso.sAvanzarProceso_(Com, Agenda.Proceso, Respuesta.Id, "De acuerdo", True, False, True, True, True, Mensaje, IO.Path.GetTempPath)
            Assert.True(Fase IsNot Nothing, Mensaje)
            Assert.Equal(Fase2.ID, Fase.ID)

            Assert.Equal("ALTA", New cSelect_(BD, "SELECT motivo FROM wf_proceso_900 WHERE agenda = " & CInt(IdAgenda)).Campo(0).ToString)
            Dim Log As cSelect_ = New cSelect_(BD, "SELECT r.idreglaversion, r.error FROM wf_historialproceso_regla r JOIN wf_historialproceso h ON h.id = r.idhistorial " &
                                                   "WHERE h.agenda = " & CInt(IdAgenda) & " ORDER BY r.id")
            Dim Ejecutadas As New List(Of String)
            While Not Log.EOF
                Ejecutadas.Add(Log.Campo(0).ToString & ":" & Log.Campo(1).ToString)
                Log.MoveNext()
            End While
            Assert.Equal(Versiones.ConvertAll(Function(V) V & ":0").ToArray(), Ejecutadas.ToArray())
        Finally
            RepositoriosTests.pQuitarConfig(BD, "CONFIG_PROCESO_MOTOR_DE_REGLAS")
            BD.Cerrar()
        End Try
    End Sub

    ''' <summary>
    ''' Who holds a role: the second phase is given a group role (TIPO 3) whose one member, a
    ''' static role (TIPO 1) of the seed's contract, weighs 3 in the group. Once the process reaches
    ''' that phase, the role names that contract with that weight, and the phase counts it toward
    ''' its own answer. Role rows use ids from 9180 up and are removed at the end.
    ''' </summary>
    <Fact>
    Public Sub ElRolDeLaFaseDaSusContratosYElPesoQueCuenta()
        Dim Com As cComunArea = IniciarSesion(AbrirBaseDeDatos())
        Dim BD As cbasedatos = Com.BaseDatos
        Try
            BD.EjecutarComando("INSERT INTO wf_catalog_tiporol (id, tipo, id_tipo, descripcion) VALUES (9180, 1, @C, 'Técnico'), (9181, 3, 9182, 'Revisores')",
                               Parametros:=New Hashtable From {{"C", Com.MiContratoId}})
            BD.EjecutarComando("INSERT INTO wf_grupotiporol_tiporol (catalog_grupotiporol, catalog_tiporol, peso) VALUES (9182, 9180, 3)")
            Dim Fase1 As cCatalogProcesoFase = Nothing, Fase2 As cCatalogProcesoFase = Nothing, Respuesta As cCatalogProcesoRespuesta = Nothing
            Dim IdAgenda As String = pIniciarProceso(Com, Fase1, Respuesta, Fase2)
            Fase2.Tipo_RolID = "9181"
            Assert.True(Fase2.Save())
            Dim Mensaje As String = String.Empty
            Assert.True(cProceso.sAvanzarProceso_(Com, IdAgenda, Respuesta.Id, "De acuerdo", True, False, True, False, True, Mensaje, String.Empty) IsNot Nothing, Mensaje)

            Dim Agenda As New cAgenda(Com)
            Assert.True(Agenda.LoadXId(IdAgenda), Agenda.UltimoError)
            Dim Rol As cCatalogRol = cCatalogRol.GetApropiateRolObject(Com, "9181", Agenda.Proceso)
            Assert.IsType(Of cCatalogRolGrupo)(Rol)
            Dim Contratos As Collection = Rol.ContratosRol
            Assert.Equal(1, Contratos.Count)
            Dim Contrato As cContratoRolInfo = Contratos(1)
            Assert.Equal(Com.MiContratoId.ToString, Contrato.IdContrato)
            Assert.Equal(3, Contrato.Peso)

            Dim Siguiente As cCatalogProcesoRespuesta = Agenda.Proceso.CatalogProceso.CrearNuevaBifurcacion(Fase2.ID, String.Empty, Mensaje)
            Assert.True(Siguiente IsNot Nothing, Mensaje)
            Assert.Equal(3L, Agenda.Proceso.CatalogFase(False).PesoAcumulado(Siguiente.Id))
        Finally
            BD.EjecutarComando("DELETE FROM wf_grupotiporol_tiporol WHERE catalog_grupotiporol = 9182")
            BD.EjecutarComando("DELETE FROM wf_catalog_tiporol WHERE id IN (9180, 9181)")
            BD.Cerrar()
        End Try
    End Sub

    ''' <summary>
    ''' A group role (9452) whose first member is a subprocess role (TIPO 99, which gives no role
    ''' object) and whose second is a static role of the seed's contract: the group still names
    ''' that contract, with its group weight. Role rows use ids 9450 to 9453.
    ''' </summary>
    <Fact>
    Public Sub UnGrupoConUnMiembroSinRolDaLosContratosDeLosDemas()
        Dim Com As cComunArea = IniciarSesion(AbrirBaseDeDatos())
        Dim BD As cbasedatos = Com.BaseDatos
        Try
            BD.EjecutarComando("INSERT INTO wf_catalog_tiporol (id, tipo, id_tipo, descripcion) VALUES (9450, 99, 900, 'Subproceso'), (9451, 1, @C, 'Técnico'), (9452, 3, 9453, 'Revisores')",
                               Parametros:=New Hashtable From {{"C", Com.MiContratoId}})
            BD.EjecutarComando("INSERT INTO wf_grupotiporol_tiporol (catalog_grupotiporol, catalog_tiporol, peso) VALUES (9453, 9450, 1), (9453, 9451, 2)")
            Dim Contratos As Collection = cCatalogRol.GetApropiateRolObject(Com, "9452", Nothing).ContratosRol
            Assert.Equal(1, Contratos.Count)
            Assert.Equal(Com.MiContratoId.ToString, CType(Contratos(1), cContratoRolInfo).IdContrato)
            Assert.Equal(2, CType(Contratos(1), cContratoRolInfo).Peso)
        Finally
            BD.EjecutarComando("DELETE FROM wf_grupotiporol_tiporol WHERE catalog_grupotiporol = 9453")
            BD.EjecutarComando("DELETE FROM wf_catalog_tiporol WHERE id IN (9450, 9451, 9452)")
            BD.Cerrar()
        End Try
    End Sub

    <Fact>
    Public Sub DelegaLaFaseYQuienLaCedeYaNoPuedeAvanzarla()
        Dim Com As cComunArea = IniciarSesion(AbrirBaseDeDatos())
        Dim Fase1 As cCatalogProcesoFase = Nothing, Fase2 As cCatalogProcesoFase = Nothing, Respuesta As cCatalogProcesoRespuesta = Nothing
        Dim IdAgenda As String = pIniciarProceso(Com, Fase1, Respuesta, Fase2)
        Dim Mensaje As String = String.Empty

        Dim Agenda As New cAgenda(Com)
        Assert.True(Agenda.LoadXId(IdAgenda), Agenda.UltimoError)
        Assert.True(Agenda.Proceso.DelegarControlDelProceso(Com.MiContratoId.ToString, OTROCONTRATO, "Te lo paso"))
        Assert.Equal(New Object() {OTROCONTRATO}, Agenda.Proceso.ContratosFaseActual(True).ToArray())

        Assert.Null(cProceso.sAvanzarProceso_(Com, IdAgenda, Respuesta.Id, "De acuerdo", True, False, True, False, True, Mensaje, String.Empty))
        Assert.StartsWith("El usuario no tiene control de la fase", Mensaje)
        ' The note that goes with the hand-over is one of the agenda's replies.
        Dim Textos As New List(Of String)
        For Each R As cAgendaRespuesta In cAgendaRespuesta.LoadRespuestasXAgenda(Com, IdAgenda, True, False, False, False)
            Textos.Add(R.Txt)
        Next
        Assert.Contains("Te lo paso", Textos)
        Com.BaseDatos.Cerrar()
    End Sub

    <Fact>
    Public Sub CreaUnDiagramaConSuRaizYCambiaUnNodoSinTocarLosDemas()
        Dim Com As cComunArea = IniciarSesion(AbrirBaseDeDatos())
        Dim Diagrama As cDiagrama = cDiagrama.NewDiagram(Com, cDiagrama.eTipoDiagrama.MindMap)
        Dim Raiz As cDiagramaElemento = Diagrama.ElementosRaiz.Values(0)
        Dim Hijo As New cDiagramaElemento(Com) With {.Diagrama = Diagrama, .Titulo = "Hijo", .ContratoCreador = Com.MiContratoId}
        Hijo.Superior = Raiz
        Assert.True(Hijo.Insert())
        Assert.Same(Hijo, Raiz.ElementosHijos(Hijo.Id))
        Raiz.Titulo = "Raíz"
        Assert.True(Raiz.Update())

        Dim Leido As New cDiagrama(Com)
        Assert.True(Leido.LoadXId(Diagrama.Id))
        Assert.Equal(2, Leido.Elementos.Count)
        Assert.Equal("Raíz", Leido.ElementosRaiz(Raiz.Id).Titulo)
        Assert.Equal("Hijo", Leido.Elementos(Hijo.Id).Titulo)
        Assert.Equal(Raiz.Id, Leido.Elementos(Hijo.Id).IdSuperior)
        Com.BaseDatos.Cerrar()
    End Sub
End Class
