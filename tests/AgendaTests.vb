Imports System.Collections.Specialized
Imports _Comunes
Imports _Apunte
Imports System.Linq

''' <summary>
''' The agenda as the pages drive it: sign in with the seed user, create and save an entry with
''' its participants, files and replies, read it back, and delete it. A second person (DNI
''' 87654321) is added and removed by the tests that need one.
''' </summary>
Public Class AgendaTests
    Private Shared Function pCuenta(BD As cbasedatos, SQL As String, IdAgenda As String) As Integer
        Dim Sel As New cSelect_(BD, SQL.Replace("@A", CInt(IdAgenda).ToString))
        Return CInt(Sel.CampoNum(0))
    End Function

    ''' <summary>
    ''' Runs one meeting against the test database: two participants, one attached file, one reply
    ''' request and then deletion. The Finally block removes the extra person and the temp file even
    ''' when an assert fails partway through.
    ''' </summary>
    <Fact>
    Public Sub CreaGuardaLeeRespondeYBorraUnaReunion()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        ' The contract row is needed as well as the personal row, because the agenda refers to
        ' people by contract id, which is read back from contrato below.
        BD.EjecutarComando("INSERT INTO personal (dni, nombre, apellidos) VALUES (87654321, 'Luis', 'Sanz')")
        BD.EjecutarComando("INSERT INTO contrato (dni, falta, fbaja) VALUES (87654321, 20240101, 0)")
        ' GetTempFileName creates an empty file at once; it is deleted in Finally whatever
        ' happens.
        Dim Ruta As String = IO.Path.GetTempFileName()
        Try
            Dim Com As cComunArea = IniciarSesion(BD)
            ' Participants are keyed by this contract id, as the Participantes lookup further down
            ' shows.
            Dim Otro As String = New cSelect_(BD, "SELECT id FROM contrato WHERE dni = 87654321").Campo(0).ToString
            IO.File.WriteAllText(Ruta, "orden del día")
            Dim A As New cAgenda(Com)
            A.Tipo = eCatalogAgenda.Reunion
            A.Asunto = "Revisión de plan"
            ' Fecha and Hora are separate values. The count query below expects the date stored as
            ' yyyyMMdd and the time as HHmm with no leading zero, so 9:30 is stored as 930.
            A.Fecha = New cALVAVEXFecha(New Date(2026, 3, 5))
            A.Hora = New cALVAVEXFecha(New Date(2026, 3, 5, 9, 30, 0))
            A.DuracionEstimada = 60
            A.DNICreador = Com.MiDNI
            Dim Mensaje As String = String.Empty
            ' AddParticipante returns Nothing on failure and puts the reason in Mensaje. Only the
            ' other person is added here, yet the reloaded entry has two participants, so the
            ' creator is counted as one of them.
            Assert.NotNull(A.AddParticipante(Otro, eModoAgenda.Participante, Mensaje))
            Assert.True(A.AddArchivo(Ruta))
            ' Save stores the entry, its participants and its file in one call; Mensaje is the
            ' assert text if it fails.
            Assert.True(A.Save(Mensaje), Mensaje)

            ' A separate object loaded by id, so the checks read what was stored rather than A's
            ' in-memory state.
            Dim B As New cAgenda(Com)
            Assert.True(B.LoadXId(A.IdAgenda))
            Assert.Equal("Revisión de plan", B.Asunto)
            Assert.Equal(eCatalogAgenda.Reunion, B.Tipo)
            Assert.Equal(1, pCuenta(BD, "SELECT count(*) FROM agenda WHERE id = @A AND fecha = 20260305 AND hora = 930 AND duracionestimada = 60", A.IdAgenda))
            Assert.Equal(2, B.Participantes.Count)
            ' ParticipanteActual is the signed-in user's own participation, that is, the
            ' creator's.
            Assert.Equal(eModoAgenda.Participante, B.ParticipanteActual.Modo)
            Assert.True(B.PuedeEditarElFormulario(Com.MiEmpleadoObject))
            ' Sets the mark to 1 for the current contract; the count that follows finds it on that
            ' contract's agendatrabajo row.
            Com.CambiarMarcaEnVALMELOR(CLng(B.IdAgenda), 1)
            Assert.Equal(1, pCuenta(BD, "SELECT count(*) FROM agendatrabajo WHERE agenda = @A AND marca = 1 AND contrato = " & Com.MiContratoId, A.IdAgenda))
            ' The other participant records who added them, which is the creator's contract id.
            Assert.Equal(Com.MiContratoId.ToString, DirectCast(B.Participantes()(Otro), cAgendaTrabajo).IdContratoQuienIncorpora)
            ' Archivos is indexed from 1, so (1) is the only attached file.
            Dim F As cAgendaArchivo = B.Archivos(True)(1)
            Dim Salida As String = IO.Path.GetTempFileName()
            ' ExtractFichero writes the stored bytes to the given path; reading them back shows
            ' the text survived the save and the load.
            Assert.True(F.ExtractFichero(Salida))
            Assert.Equal("orden del día", IO.File.ReadAllText(Salida))
            IO.File.Delete(Salida)

            ' The other participant asks for a reply; replying settles it.
            Dim S As New cAgendaSolicitudRespuesta(BD)
            ' The request goes from the other participant (Otro) to the current user; both ids are
            ' contract ids, like the Participantes keys.
            S.IdAgenda = B.IdAgenda : S.IdSolicitante = Otro : S.IdPerseguido = Com.MiContratoId.ToString
            Assert.True(S.Save(Mensaje), Mensaje)
            Assert.True(B.TengoPendienteUnaSolicitudesDeRespuesta)
            ' Adding a reply settles the pending request, so afterwards the list of requests is
            ' empty.
            Assert.True(B.AddRespuesta("Hecho"))
            Assert.Equal(0, B.SolicitudesDeRespuesta(True).Count)
            ' Respuestas can hold more than replies, so the check filters by TipoRespuesta as well
            ' as by text.
            Assert.Contains(B.Respuestas(True).Cast(Of cAgendaRespuesta), Function(R) R.TipoRespuesta = cAgendaRespuesta.eTipoRespuesta.Respuesta AndAlso R.Txt = "Hecho")

            Assert.True(B.Delete(Mensaje), Mensaje)
            ' One query adds four counts, so a single zero shows that Delete removed the entry
            ' together with its participant, file and reply rows.
            Assert.Equal(0, pCuenta(BD, "SELECT (SELECT count(*) FROM agenda WHERE id = @A) + (SELECT count(*) FROM agendatrabajo WHERE agenda = @A) + (SELECT count(*) FROM archivo WHERE origen = @A) + (SELECT count(*) FROM respuesta WHERE agenda = @A)", A.IdAgenda))
        Finally
            IO.File.Delete(Ruta)
            ' The contract row goes before the personal row, the reverse of the insert order.
            BD.EjecutarComando("DELETE FROM contrato WHERE dni = 87654321")
            BD.EjecutarComando("DELETE FROM personal WHERE dni = 87654321")
            BD.Cerrar()
        End Try
    End Sub

    ''' <summary>
    ''' A template builds and saves the entry with no page reading its lists first; saving it again
    ''' works, and a copy loaded before a later change is refused.
    ''' </summary>
    <Fact>
    Public Sub UnaPlantillaCreaLaActividadYUnaCopiaAntiguaNoPisaLosCambios()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        ' The template's values are what CreaAgenda copies into the new entry, as the Tipo check
        ' below expects.
        BD.EjecutarComando("INSERT INTO macroagenda (nombre, dni, tipo, modo, duracion, asunto) VALUES ('prueba agenda', 12345678, 3, 0, 15, 'Llamar al cliente')")
        ' Stays empty until the entry exists, so Finally deletes it only when creation got that
        ' far.
        Dim IdAgenda As String = String.Empty
        Try
            Dim Com As cComunArea = IniciarSesion(BD)
            ' max(id) picks the newest template with that name if there are several.
            Dim IdMacro As String = New cSelect_(BD, "SELECT max(id) FROM macroagenda WHERE nombre = 'prueba agenda'").Campo(0).ToString
            ' CreaAgenda builds and saves in one step: the entry already has an id and one
            ' agendatrabajo row, and no list was read first.
            Dim A As cAgenda = cMacroAgenda.CreaAgenda(Com, IdMacro)
            Assert.NotNull(A)
            IdAgenda = A.IdAgenda
            Assert.Equal(eCatalogAgenda.Llamada, A.Tipo)
            Assert.Equal(1, pCuenta(BD, "SELECT count(*) FROM agendatrabajo WHERE agenda = @A", IdAgenda))

            ' Loaded before the change, this copy holds the older FACT.
            Dim Antigua As New cAgenda(Com)
            Assert.True(Antigua.LoadXId(IdAgenda))
            A.Asunto = "Llamar otra vez"
            Dim Mensaje As String = String.Empty
            Assert.True(A.Save(Mensaje), Mensaje)
            ' FACT keeps minutes: the change is dated a minute on, as a later save would be.
            BD.EjecutarComando("UPDATE agenda SET fact = to_char(to_timestamp(fact, 'YYYYMMDDHH24MI') + interval '1 minute', 'YYYYMMDDHH24MI') WHERE id = " & CInt(IdAgenda))
            Antigua.Asunto = "Otra cosa"
            ' The stored FACT is now a minute later than the one this copy read, so Save refuses
            ' with ERR_ACTUALIZACION instead of overwriting, and the row keeps the newer subject.
            Assert.False(Antigua.Save(Mensaje))
            Assert.Equal(cAgenda.ERR_ACTUALIZACION, Mensaje)
            Assert.Equal(1, pCuenta(BD, "SELECT count(*) FROM agenda WHERE id = @A AND asunto = 'Llamar otra vez'", IdAgenda))
        Finally
            ' The agendatrabajo rows go first, then the entry, both in one command.
            If IdAgenda <> String.Empty Then BD.EjecutarComando("DELETE FROM agendatrabajo WHERE agenda = " & CInt(IdAgenda) & "; DELETE FROM agenda WHERE id = " & CInt(IdAgenda))
            BD.EjecutarComando("DELETE FROM macroagenda WHERE nombre = 'prueba agenda'")
            BD.Cerrar()
        End Try
    End Sub

    ''' <summary>
    ''' Files kept in the outside stores: the Documentum pages (UFDOC) and the Livelink store
    ''' (BBVALIVELINK), both answered by the FileStore stand-in (stubs/FileStore) started in-process,
    ''' and the folder stores (RUTADIR, which first makes the copies asked for in ARCHIVORUTADIR, and
    ''' RUTADIRV2, which keeps the file in the folder that PLAN_PC_DIRECTORIOXCAMPOARCHIVO names).
    ''' </summary>
    <Fact>
    Public Sub LosArchivosVanYVuelvenDeLosAlmacenesExternos()
        ' A new folder for each run, removed with everything in it at the end.
        Dim Carpeta As String = IO.Path.Combine(IO.Path.GetTempPath(), "agenda_almacen_" & Guid.NewGuid.ToString("N"))
        ' Ranura becomes both UFDOCUMENTUM_LOCALFTP and UFDOCUMENTUM_PARAMFTPROOT; Raiz is the
        ' folder store's root (CONFIG_FILE_STORAGE_RUTA).
        Dim Ranura As String = IO.Path.Combine(Carpeta, "ranura")
        Dim Raiz As String = IO.Path.Combine(Carpeta, "rutadir")
        IO.Directory.CreateDirectory(Ranura)
        IO.Directory.CreateDirectory(Raiz)
        ' The file waiting to be copied by the archivorutadir row inserted below.
        IO.File.WriteAllText(IO.Path.Combine(Raiz, "pendiente.txt"), "pendiente")
        ' The server type is loaded by name through reflection, so the test project needs no
        ' compile-time reference to it. It keeps files under Carpeta\servidor, listens on port
        ' 18441, and is stopped in Finally.
        Dim Servidor As Object = Activator.CreateInstance(Type.GetType("FileStore.FileStoreServer, FileStore", True), IO.Path.Combine(Carpeta, "servidor"), 18441)
        Servidor.Start()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Try
            ' The parameters R, U and D fill the settings; "@U ||" joins the server URL to each
            ' page path inside the SQL.
            BD.EjecutarComando("INSERT INTO opciones (clave, valor) VALUES ('UFDOCUMENTUM_ID', 'T'), ('UFDOCUMENTUM_VALIDEXT', '(txt)'), ('UFDOCUMENTUM_LOCALFTP', @R), ('UFDOCUMENTUM_PARAMFTPROOT', @R), " &
                               "('UFDOCUMENTUM_URLJSP_ALTA', @U || 'documentum/alta.jsp?v=1'), ('UFDOCUMENTUM_URLJSP_VER', @U || 'documentum/ver.jsp?v=1'), ('UFDOCUMENTUM_URLJSP_BORRAR', @U || 'documentum/borrar.jsp'), ('CONFIG_FILE_STORAGE_URL', @U || 'files/'), ('CONFIG_FILE_STORAGE_RUTA', @D)",
                               Parametros:=New Dictionary(Of String, Object) From {{"R", Ranura}, {"U", CStr(Servidor.Url)}, {"D", Raiz}})
            BD.EjecutarComando("INSERT INTO archivorutadir (origen, destino, fecha) VALUES ('pendiente.txt', 'copia.txt', LOCALTIMESTAMP)")
            ' Each store in turn. The session is opened again for each one so that it reads the
            ' CONFIG_FILE_STORAGE just chosen.
            For Each Almacen As String In {"UFDOC", "BBVALIVELINK", "RUTADIR", "RUTADIRV2"}
                ' Only one CONFIG_FILE_STORAGE row exists at a time, and value2 names the store.
                BD.EjecutarComando("DELETE FROM sys_visibilidadesweb WHERE objeto = 'CONFIG_FILE_STORAGE'")
                BD.EjecutarComando("INSERT INTO sys_visibilidadesweb (objeto, value, value2) VALUES ('CONFIG_FILE_STORAGE', 1, @A)", Parametros:=New Dictionary(Of String, Object) From {{"A", Almacen}})
                Dim Com As cComunArea = IniciarSesion(BD)
                Dim A As New cAgenda(Com)
                A.Tipo = eCatalogAgenda.Envio
                A.Asunto = "Envío"
                A.DNICreador = Com.MiDNI
                Dim Ruta As String = IO.Path.Combine(Carpeta, "nota.txt")
                IO.File.WriteAllText(Ruta, "texto de " & Almacen)
                Assert.True(A.AddArchivo(Ruta))
                Dim Mensaje As String = String.Empty
                Assert.True(A.Save(Mensaje), Mensaje)
                ' Only the RUTADIR save processes archivorutadir: the copy exists and the request
                ' row is gone. Both files are then removed so that the single-file check sees only
                ' the saved note.
                If Almacen = "RUTADIR" Then
                    Assert.Equal("pendiente", IO.File.ReadAllText(IO.Path.Combine(Raiz, "copia.txt")))
                    Assert.Equal(0, CInt(New cSelect_(BD, "SELECT COUNT(*) FROM archivorutadir WHERE origen = 'pendiente.txt'").CampoNum(0)))
                    IO.File.Delete(IO.Path.Combine(Raiz, "copia.txt"))
                    IO.File.Delete(IO.Path.Combine(Raiz, "pendiente.txt"))
                End If
                ' The folder stores write under Raiz and the other two under the server's folder;
                ' AllDirectories also finds files in subfolders.
                Dim Guardados As String() = IO.Directory.GetFiles(If(Almacen.StartsWith("RUTADIR"), Raiz, IO.Path.Combine(Carpeta, "servidor")), "*", IO.SearchOption.AllDirectories)
                ' Exactly one file means this store saved only the note, and that the earlier
                ' iterations left nothing behind.
                Assert.Single(Guardados)

                Dim B As New cAgenda(Com)
                Assert.True(B.LoadXId(A.IdAgenda))
                Dim F As cAgendaArchivo = B.Archivos(True)(1)
                Dim Salida As String = IO.Path.Combine(Carpeta, "salida.txt")
                Assert.True(F.ExtractFichero(Salida))
                Assert.Equal("texto de " & Almacen, IO.File.ReadAllText(Salida))
                Assert.True(F.Delete())
                ' The path captured before the delete is checked, so F.Delete must remove the file
                ' from the store itself.
                Assert.False(IO.File.Exists(Guardados(0)))
                Assert.True(B.Delete(Mensaje), Mensaje)
            Next
        Finally
            BD.EjecutarComando("DELETE FROM sys_visibilidadesweb WHERE objeto = 'CONFIG_FILE_STORAGE'")
            BD.EjecutarComando("DELETE FROM opciones WHERE clave LIKE 'UFDOCUMENTUM%' OR clave IN ('CONFIG_FILE_STORAGE_URL', 'CONFIG_FILE_STORAGE_RUTA')")
            BD.EjecutarComando("DELETE FROM archivorutadir WHERE origen = 'pendiente.txt'")
            BD.Cerrar()
            ' The server is stopped before its folder is deleted.
            Servidor.Stop()
            IO.Directory.Delete(Carpeta, True)
        End Try
    End Sub

    ''' <summary>
    ''' A calendar shows the user's entries of the types its enabled filters name, in their colour,
    ''' and a range chosen under a filter that allows it becomes a new entry.
    ''' </summary>
    <Fact>
    Public Sub ElCalendarioMuestraLasActividadesDeSusFiltros()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Dim Com As cComunArea = IniciarSesion(BD)
        Dim A As New cAgenda(Com)
        A.Tipo = eCatalogAgenda.Reunion : A.Asunto = "Comité" : A.DNICreador = Com.MiDNI
        ' A start of 9:30 plus 90 minutes gives the 11:00 end checked below.
        A.Fecha = New cALVAVEXFecha(New Date(2031, 7, 15)) : A.Hora = New cALVAVEXFecha(New Date(2031, 7, 15, 9, 30, 0)) : A.DuracionEstimada = 90
        Assert.True(A.Save())
        ' Declared outside Try so that Finally can delete it if the action created it.
        Dim Nueva As cAgenda = Nothing
        ' Three filters on calendar 9001, and the last one is disabled. A colour with "|" holds
        ' two values, and the first one becomes the background (#FF0000).
        BD.EjecutarComando("INSERT INTO calendariofiltro (calendario, nombre, color, tipo, deshabilitado) VALUES (9001, 'Reuniones', 'FF0000|FFFFFF', 2, 0), (9001, 'Llamadas', '00FF00', 3, 0), (9001, 'Todas las reuniones', '0000FF', 2, 1)")
        Try
            ' The factory returns a calendar for eTipo.Calendario; LoadXXML then gives it id 9001
            ' from the node.
            Dim Cal As cCalendario = cRepositorio.InstanciarObjetoRepositorioApropiado(Com, cRepositorio.eTipo.Calendario)
            Dim X As New Xml.XmlDocument
            X.LoadXml("<repositorio id=""9001"" tipo=""5""/>")
            Cal.LoadXXML(X.DocumentElement)
            Cal.CargarCalendarioXFecha(New Date(2031, 7, 1), True)
            ' The disabled filter is still listed, so the count is three.
            Assert.Equal(3, Cal.Filtros.Count)
            ' Only one event is shown, although two filters name the same type, because the
            ' disabled filter adds none.
            Dim E As cCalendarioEvento = Assert.Single(Cal.Eventos(New Date(2031, 7, 15)).Cast(Of cCalendarioEvento))
            Assert.Equal("Comité", E.Titulo)
            Assert.Equal(A.IdAgenda, E.Evento)
            Assert.Equal("#FF0000", E.Color.RGBFondo)
            Assert.Equal(New Date(2031, 7, 15, 11, 0, 0), E.Fechafin)
            ' Dias has a single entry, the day with the event, and its tooltip is the title.
            Assert.Equal("Comité", Assert.Single(Cal.Dias.Values).Tooltip)

            ' Choosing a range under a filter that allows adding creates the entry and opens it.
            Dim IdReuniones As String = Cal.Filtros(1).Id
            ' The filters were loaded before this update, so the permission is read when the
            ' action runs.
            BD.EjecutarComando("UPDATE calendariofiltro SET permiteaniadireventos = 1 WHERE id = " & CInt(IdReuniones))
            ' Range bounds are yyyyMMddHHmm. The single result opens the new entry, and its first
            ' value is the entry's id.
            Dim Accion As cAccionResultadoCalculo = Assert.Single(Cal.EjecutarAccionSelect("203107161000", "203107161130", IdReuniones).Resultados.Cast(Of cAccionResultadoCalculo))
            Assert.Equal(cAccionResultadoCalculo.eTipoFuncion.OpenAgenda, Accion.TiPoFuncion)
            Nueva = New cAgenda(Com)
            Assert.True(Nueva.LoadXId(Accion(0)))
            Assert.Equal(eCatalogAgenda.Reunion, Nueva.Tipo)
            ' The range from 10:00 to 11:30 is 90 minutes, which becomes the duration.
            Assert.Equal(90, Nueva.DuracionEstimada)
            ' The calls filter has no add permission, so choosing a range under it gives no
            ' result.
            Assert.Equal(0, Cal.EjecutarAccionSelect("203107161000", "203107161130", Cal.Filtros(2).Id).Resultados.Count)
        Finally
            BD.EjecutarComando("DELETE FROM calendariofiltro WHERE calendario = 9001")
            ' The entry is removed even after a failed assert; Nueva is deleted only if it was
            ' loaded.
            A.Delete()
            If Nueva IsNot Nothing Then Nueva.Delete()
            BD.Cerrar()
        End Try
    End Sub

    ''' <summary>
    ''' An entry during the last day the month's grid shows (Sunday 3 August for July 2031) is listed.
    ''' </summary>
    <Fact>
    Public Sub ElCalendarioMuestraLaActividadDelUltimoDiaDeLaRejilla()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Dim Com As cComunArea = IniciarSesion(BD)
        Dim A As New cAgenda(Com)
        A.Tipo = eCatalogAgenda.Reunion : A.Asunto = "Cierre" : A.DNICreador = Com.MiDNI
        A.Fecha = New cALVAVEXFecha(New Date(2031, 8, 3)) : A.Hora = New cALVAVEXFecha(New Date(2031, 8, 3, 9, 30, 0)) : A.DuracionEstimada = 30
        Assert.True(A.Save())
        BD.EjecutarComando("INSERT INTO calendariofiltro (calendario, nombre, color, tipo, deshabilitado) VALUES (9550, 'Reuniones', 'FF0000', 2, 0)")
        Try
            Dim Cal As cCalendario = cRepositorio.InstanciarObjetoRepositorioApropiado(Com, cRepositorio.eTipo.Calendario)
            Dim X As New Xml.XmlDocument
            X.LoadXml("<repositorio id=""9550"" tipo=""5""/>")
            Cal.LoadXXML(X.DocumentElement)
            ' The July grid runs past the end of the month, and the day checked falls after it.
            Cal.CargarCalendarioXFecha(New Date(2031, 7, 1), True)
            ' ContainsKey is checked first, so a missing day fails here rather than with
            ' KeyNotFoundException on the next lookup.
            Assert.True(Cal.Eventos.ContainsKey(New Date(2031, 8, 3)))
            Assert.Equal("Cierre", Assert.Single(Cal.Eventos(New Date(2031, 8, 3)).Cast(Of cCalendarioEvento)).Titulo)
        Finally
            BD.EjecutarComando("DELETE FROM calendariofiltro WHERE calendario = 9550")
            A.Delete()
            BD.Cerrar()
        End Try
    End Sub
End Class
