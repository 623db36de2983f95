Imports System.Linq
Imports System.Collections.Specialized
Imports _Comunes
Imports _Apunte

''' <summary>
''' Organisation, people and the session around them, reached as a page does: session on the
''' database, configuration, sign-in of the seed user of db/seed.sql (contract 1), then the areas
''' tree, the staff searches, the session settings, its extra databases and the developer
''' sign-in. Rows of their own use keys from 9170 up and are removed at the end.
''' </summary>
Public Class OrganizacionTests
    ''' <summary>
    ''' Builds a two-level area tree and one employee under it, then reads the tree, dependants,
    ''' searches and favourites from the seed user's session. The Finally block deletes rows that
    ''' point at the contract, person or areas before those rows. It then reloads the areas tree so
    ''' that it no longer holds 9170 or 9171.
    ''' </summary>
    <Fact>
    Public Sub ElOrganigramaDaLosEmpleadosDependientesYLasBusquedas()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Try
            ' Area 9170 (a root, with the seed contract 1 as its head) over 9171 (no head of its
            ' own); person 91700001 works in 9171.
            BD.EjecutarComando("INSERT INTO area (id, nombre, nivel, superior, responsable) VALUES (9170, 'Dirección', 0, NULL, 1), (9171, 'Obras', 1, 9170, NULL)")
            BD.EjecutarComando("INSERT INTO personal (dni, nombre, apellidos) VALUES (91700001, 'Luis', 'Martín Sanz')")
            BD.EjecutarComando("INSERT INTO contrato (id, dni, area, puesto, falta, fbaja) SELECT 9170, 91700001, 9171, MIN(id), 20240101, 0 FROM catalogpuesto")
            BD.EjecutarComando("INSERT INTO usuario (dni, alias, password) VALUES (91700001, 'LMARTIN', 'x')")
            ' The session is opened only after all rows exist, and both organisation trees are
            ' then forced to reload so that they include those rows.
            Dim Com As cComunArea = IniciarSesion(BD)
            Com.OrganigramaAreas(True).ForzarActualizacion()
            Com.OrganigramaEmpleados(True).ForzarActualizacion()

            ' Areas are keyed by their id as text.
            Dim Obras As cArea = Com.OrganigramaAreas.TodasLasAreas("9171")
            Assert.Equal("9170", Obras.AreaSuperior.Id)
            ' Area 9171 has no head of its own, yet "1" comes back. That is the head of its
            ' superior 9170, so the head is taken from the first area above that has one.
            Assert.Equal("1", Obras.IdResponsable)
            Assert.True(Com.OrganigramaAreas.AreasRaiz.Contains("9170"))
            ' Contract 1 heads 9170, which is above 9171, where contract 9170 works. That makes
            ' 9170 a dependant of the seed user; the keys are contract ids, not dnis.
            Assert.True(Com.MiEmpleadoObject.EmpleadosDependientes(False, True).Contains("9170"))
            ' Employees are looked up by contract id ("9170"), not by dni (91700001).
            Assert.Equal("Martín Sanz", Com.OrganigramaEmpleados.GetEmpleado("9170").Apellidos)
            ' An employee's culture takes that employee's language, not the session user's.
            Dim Luis As New cEmpleado(Com)
            Assert.True(Luis.LoadXContrato("9170"))
            Luis.Idioma = "ca"
            ' A bare language code gets the ES region: "ca" gives "ca-ES".
            Assert.Equal("ca-ES", Luis.CultureInfo.Name)

            ' The alias is compared without case; an empty criterion adds no filter.
            Dim Hallados As Collection = cEmpleado.EmpleadosXVariosCriteriosDeBusqueda(Com, "", "", "9171", "", "lmartin", "")
            Assert.Equal(1, Hallados.Count)
            ' This lookup takes the database rather than a session and returns the contract id,
            ' not the dni.
            Assert.Equal("9170", cEmpleado.ContratoXAlias(BD, "LMARTIN"))

            ' The client search finds the name in any case, as on SQL Server.
            BD.EjecutarComando("INSERT INTO cliente (id, razonsocial) VALUES (9170, 'Alfa SL'), (9171, 'alfil coop')")
            ' "ALF" must match 'Alfa SL' and 'alfil coop' despite their different case.
            Dim Clientes As Collection = cClientes.ListaClientesDisponibles(Com, Com.MiContratoId, False, True, 0, "ALF")
            ' The names are sorted before the comparison so that the order of the search results
            ' does not matter.
            Assert.Equal({"Alfa SL", "alfil coop"}, Clientes.Cast(Of cCliente).Select(Function(C) C.RazonSocial).OrderBy(Function(N) N).ToArray)

            Assert.True(Com.MiEmpleadoObject.AgregarAFavoritos("9170"))
            Assert.True(Com.MiEmpleadoObject.AgregarAFavoritos("9170"))
            Assert.Equal(1, Com.MiEmpleadoObject.Leer_Favoritos().Count)
            ' A contract that has ended is still listed, unless ended contracts are left out.
            BD.EjecutarComando("UPDATE contrato SET fbaja = 20240601 WHERE id = 9170")
            Assert.Equal(1, Com.MiEmpleadoObject.Leer_Favoritos().Count)
            ' Passing False leaves out ended contracts. After fbaja was set above, the one
            ' favourite drops from 1 to 0.
            Assert.Equal(0, Com.MiEmpleadoObject.Leer_Favoritos(False).Count)
            ' The lists by area and of all employees both keep the ended contract.
            Assert.Equal(1, cEmpleado.EmpleadosXArea(Com, "9171").Count)
            Assert.True(cEmpleado.TodosLosEmpleados(Com).Contains("9170"))
            Assert.True(Com.MiEmpleadoObject.SacarDeFavoritos("9170"))
            Assert.Equal(0, Com.MiEmpleadoObject.Leer_Favoritos().Count)
        Finally
            ' Rows that point at contract 9170, person 91700001 or the areas are deleted first,
            ' then the contract, person and areas themselves.
            BD.EjecutarComando("DELETE FROM cliente WHERE id IN (9170, 9171)")
            BD.EjecutarComando("DELETE FROM contrato_favorito WHERE contratofav = 9170")
            BD.EjecutarComando("DELETE FROM usuario WHERE dni = 91700001")
            BD.EjecutarComando("DELETE FROM usuario_pref WHERE dni = 91700001")
            BD.EjecutarComando("DELETE FROM contrato WHERE id = 9170")
            BD.EjecutarComando("DELETE FROM personal WHERE dni = 91700001")
            BD.EjecutarComando("DELETE FROM area WHERE id IN (9170, 9171)")
            ' A fresh session reloads the areas tree after the deletes.
            Call New cComunArea(BD).OrganigramaAreas(True).ForzarActualizacion()
            BD.Cerrar()
        End Try
    End Sub

    <Fact>
    Public Sub LaSesionLeeSusOpcionesVisibilidadesYPreferencias()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Const Clave As String = "AGENDA_PROCESO_ANIADIR_DELEGADO"
        ' The same parameter table serves the insert and the cleanup of this option.
        Dim Aviso As New Hashtable From {{"O", cSysConfiguracionWeb.PRIMERVISTAZO_AVISO_NUEVO_SINLEER}}
        Try
            ' The user's own row is written before another user's row for the same key: the
            ' user's row must still win.
            BD.EjecutarComando("INSERT INTO sys_visibilidadesweb (objeto, value, dni) VALUES (@O, 1, 12345678), (@O, 0, 91700002)", Parametros:=New Hashtable From {{"O", Clave}})
            ' Both rows for the key exist before sign-in, so the session reads them as it loads.
            Dim Com As cComunArea = IniciarSesion(BD)
            Assert.True(Com.EsVisible(Clave))

            ' Options are stored under upper-case keys and asked for in any case.
            Assert.Equal("1", Com.RecuperarValorOpciones("entrada"))

            ' A preference is kept in one row per user and key, and changed in place.
            Dim Preferencias As cPreferenciasDeUsuario = Com.MiEmpleadoObject.PreferenciasDeUsuario
            Preferencias.DesplegarBifurcaciones = True
            Preferencias.DesplegarBifurcaciones = False
            ' One query gives both facts: a single row, and its stored value "0" from the last
            ' write.
            Dim Sel As New cSelect_(BD, "SELECT COUNT(*), MAX(valor) FROM usuario_pref WHERE dni = 12345678 AND clave = 'pref_desplegar_bifurcaciones'")
            Assert.Equal(1, CInt(Sel.Campo(0)))
            Assert.Equal("0", Sel.Campo(1).ToString)

            ' A setting the user may change, read from the row for everyone, is saved twice for
            ' the user: one row of the user's own, and the row for everyone stays as it was.
            BD.EjecutarComando("INSERT INTO sys_visibilidadesweb (objeto, value) VALUES (@O, 1)", Parametros:=Aviso)
            ' The configuration is asked for after the insert, so the row for everyone, set to 1,
            ' is among its items.
            Dim Configuracion As cSysConfiguracionWeb = Com.Configuracion(True)
            CType(Configuracion.Items(cSysConfiguracionWeb.PRIMERVISTAZO_AVISO_NUEVO_SINLEER), cItemConfWeb).Value = False
            ' Saving twice must still leave one row of the user's own, which the next query
            ' checks.
            Assert.True(Configuracion.Save("12345678") AndAlso Configuracion.Save("12345678"))
            ' The query is PostgreSQL syntax. The row for everyone has dni NULL, which shows as 0
            ' and sorts first, giving "0=1" before the user's "12345678=0".
            Sel = New cSelect_(BD, "SELECT string_agg(coalesce(dni, 0) || '=' || value, ',' ORDER BY dni NULLS FIRST) FROM sys_visibilidadesweb WHERE objeto = 'PRIMERVISTAZO_AVISO_NUEVO_SINLEER'")
            Assert.Equal("0=1,12345678=0", Sel.Campo(0).ToString)
        Finally
            BD.EjecutarComando("DELETE FROM sys_visibilidadesweb WHERE objeto = @O AND dni IN (12345678, 91700002)", Parametros:=New Hashtable From {{"O", Clave}})
            ' Besides this option, this deletes every row of dni 12345678 in sys_visibilidadesweb.
            BD.EjecutarComando("DELETE FROM sys_visibilidadesweb WHERE objeto = @O OR dni = 12345678", Parametros:=Aviso)
            BD.EjecutarComando("DELETE FROM usuario_pref WHERE dni = 12345678 AND clave = 'pref_desplegar_bifurcaciones'")
            BD.Cerrar()
        End Try
    End Sub

    <Fact>
    Public Sub OcultarLasBajasDelFiltroEsUnaOpcionAparteDelFiltro()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Dim Opcion As New Hashtable From {{"O", cSysConfiguracionWeb.PRIMERVISTAZO_FILTRO_POR_USUARIO_DEPENDIENTE_OCULTARBAJAS}}
        Try
            ' Only the hide-ended option gets a row; the filter option itself has none.
            BD.EjecutarComando("INSERT INTO sys_visibilidadesweb (objeto, value) VALUES (@O, 1)", Parametros:=Opcion)
            Dim Com As cComunArea = IniciarSesion(BD)
            Assert.True(Com.Habilitado(cSysConfiguracionWeb.PRIMERVISTAZO_FILTRO_POR_USUARIO_DEPENDIENTE_OCULTARBAJAS))
            ' The filter option reads as off even though its hide-ended companion is on, so each
            ' is looked up under its own key.
            Assert.False(Com.Habilitado(cSysConfiguracionWeb.PRIMERVISTAZO_FILTRO_POR_USUARIO_DEPENDIENTE))
        Finally
            BD.EjecutarComando("DELETE FROM sys_visibilidadesweb WHERE objeto = @O", Parametros:=Opcion)
            BD.Cerrar()
        End Try
    End Sub

    ''' <summary>
    ''' A further database named in SYS_CONN, here this same test database, is opened by its
    ''' name; a name that is not there gives none, and removing it is harmless.
    ''' </summary>
    <Fact>
    Public Sub UnaBaseDeDatosAdicionalSeAbrePorSuNombre()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        ' The connection string named "apunte" in the application settings is the one this test
        ' database uses.
        Dim Cadena As String = System.Configuration.ConfigurationManager.ConnectionStrings("apunte").ConnectionString
        Dim Extra As cbasedatos = Nothing
        Try
            ' The test database is registered as a further database of itself. tipoconn and tipobd
            ' are copied from its own connection string so that the new entry opens the same kind
            ' of connection.
            BD.EjecutarComando("INSERT INTO sys_conn (name, typestring, typeconn, typedb, cadenaconex) VALUES ('extra9173', 'plan', @T, @B, @C)",
                               Parametros:=New Hashtable From {{"T", cConexionString.GetParametro(Cadena, "tipoconn")}, {"B", cConexionString.GetParametro(Cadena, "tipobd")}, {"C", Cadena}})
            Dim Com As cComunArea = IniciarSesion(BD)
            Extra = Com.AdicionalDataBase("extra9173")
            ' The sys_conn row can be read through Extra, so Extra is connected to the database
            ' where that row was inserted.
            Assert.Equal("extra9173", New cSelect_(Extra, "SELECT name FROM sys_conn WHERE name = 'extra9173'").Campo(0).ToString)
            ' An unregistered name gives Nothing rather than an error.
            Assert.Null(Com.AdicionalDataBase("falta9173"))

            Dim Bases As New cAdicionalDataBases(Com)
            Assert.True(Bases.BDExisteYFunciona("extra9173"))
            Dim Abierta As cbasedatos = Bases("extra9173")
            ' Removing a database closes the connection that the indexer opened, as the next
            ' assertion checks.
            Assert.True(Bases.BDRemove("extra9173"))
            Assert.Equal(ConnectionState.Closed, Abierta.Estado)
            Assert.False(Bases.BDExisteYFunciona("falta9173"))
            ' Removing a name that was never opened still returns True.
            Assert.True(Bases.BDRemove("falta9173"))
        Finally
            ' Extra came from the session, not from Bases, so it is closed here separately.
            If Extra IsNot Nothing Then Extra.Cerrar()
            BD.EjecutarComando("DELETE FROM sys_conn WHERE name = 'extra9173'")
            BD.Cerrar()
        End Try
    End Sub

    <Fact>
    Public Sub UnGrupoDeContratosGuardadoCambiaDeNombre()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Try
            Dim Com As cComunArea = IniciarSesion(BD)
            Dim Nuevo As New cGrupoContrato(BD)
            Nuevo.Nombre = "Obras 9172"
            Nuevo.IdContrato = Com.MiEmpleadoObject.IDContrato
            Assert.True(Nuevo.Save())
            Dim Grupo As cGrupoContrato = Com.MiEmpleadoObject.GruposContrato(True)(Nuevo.Id)
            Grupo.Nombre = "Obras y servicios 9172"
            Assert.True(Grupo.Save())
            ' The group is re-read through GruposContrato(True), so the new name is checked from a
            ' second lookup rather than from the edited object.
            Assert.Equal("Obras y servicios 9172", CType(Com.MiEmpleadoObject.GruposContrato(True)(Nuevo.Id), cGrupoContrato).Nombre)
        Finally
            ' The LIKE on the '9172' suffix catches the group under both its first and its changed
            ' name.
            BD.EjecutarComando("DELETE FROM grupocontrato WHERE nombre LIKE '%9172'")
            BD.Cerrar()
        End Try
    End Sub

    <Fact>
    Public Sub ElDesarrolladorEntraConSuPasswordSiEstaHabilitado()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Try
            ' The stored password as PWDENCRYPT leaves it: 0x0200, a salt, then SHA2_512 of the
            ' password in UTF-16LE followed by the salt.
            Dim Sal As Byte() = {1, 2, 3, 4}
            Dim Hash As Byte() = New Security.Cryptography.SHA512Managed().ComputeHash(Text.Encoding.Unicode.GetBytes("clave").Concat(Sal).ToArray)
            Dim Password As Byte() = New Byte() {2, 0}.Concat(Sal).Concat(Hash).ToArray
            ' Both developers share the same password; only 9170 is enabled.
            BD.EjecutarComando("INSERT INTO sys_desarrollador (id, codigo, nombre, habilitado, password) VALUES (9170, 'dev9170', 'Desarrollo', 1, @P), (9171, 'dev9171', 'Baja', 0, @P)", Parametros:=New Hashtable From {{"P", Password}})
            Dim Com As cComunArea = IniciarSesion(BD)
            Dim Desarrollador As New cDesarrollador(Com)
            ' Three cases: a wrong password fails, the right password on the disabled developer
            ' fails, and the right password on the enabled one succeeds.
            Assert.False(Desarrollador.LoadXUsuarioPassword("dev9170", "otra"))
            Assert.False(Desarrollador.LoadXUsuarioPassword("dev9171", "clave"))
            Assert.True(Desarrollador.LoadXUsuarioPassword("dev9170", "clave"))
            Assert.Equal("Desarrollo", Desarrollador.Nombre)
            ' A developer loaded this way has no Puesto.
            Assert.Null(Desarrollador.Puesto)
        Finally
            BD.EjecutarComando("DELETE FROM sys_desarrollador WHERE id IN (9170, 9171)")
            BD.Cerrar()
        End Try
    End Sub

    <Fact>
    Public Sub ElPrimerVistazoMuestraLoDeTodosMenosLoExcluido()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Try
            BD.EjecutarComando("INSERT INTO primervistazocarpeta (id, nombre, nivel) VALUES (9170, 'Personal', 0)")
            BD.EjecutarComando("INSERT INTO primervistazoatributo (id, nombre, primervistazocarpeta, sql4count, sqlcond) VALUES " &
                               "(9170, 'Plantilla', 9170, 'SELECT COUNT(*) FROM VIEW_MASTER', 'WHERE FBAJA = 0'), (9171, 'Oculto', 9170, 'SELECT 1', '')")
            ' Attribute 9171 is excluded for dni 12345678, the seed user, so folder 9170 offers
            ' that user only attribute 9170.
            BD.EjecutarComando("INSERT INTO primervistazoatributoexcluido (primervistazoatributo, dni) VALUES (9171, 12345678)")
            Dim Com As cComunArea = IniciarSesion(BD)
            Dim Panel As New cPrimerVistazo(Com)
            Dim Carpeta As cPrimerVistazoCarpeta = Panel.CargarPrimervistazo(Com)("C9170")
            Assert.Equal(1, Carpeta.Inferiores.Count)
            Dim Atributo As cPrimerVistazoAtributo = Panel.FindAtributoXId("9170")
            ' The count joins sql4count and sqlcond into one query, so it must equal the direct
            ' count of view_master rows with fbaja 0.
            Assert.Equal(CInt(New cSelect_(BD, "SELECT COUNT(*) FROM view_master WHERE fbaja = 0").Campo(0)), Atributo.NumeroElementosNodo())
            ' The whole loaded tree at once; a new panel loads itself when first asked.
            Assert.True(Panel.TodosLosItems(Com).Contains("A9170"))
            Assert.True(New cPrimerVistazo(Com).BaseItems.Contains("C9170"))

            ' The easy menu: a button tied to an item of a repository, in a window with its outer colour.
            BD.EjecutarComando("INSERT INTO repositorio (id, nombre) VALUES (9170, 'Panel')")
            BD.EjecutarComando("INSERT INTO menufacil (id) VALUES (9170)")
            BD.EjecutarComando("INSERT INTO menufacilventana (idmenufacil, colorexterno) VALUES (9170, 'FF00FF00')")
            BD.EjecutarComando("INSERT INTO menufacilboton (id, idmenufacil, alto, ancho) VALUES (9170, 9170, 10, 20)")
            BD.EjecutarComando("INSERT INTO menufacilcheck (id, idmenufacil, texto) VALUES (9171, 9170, 'Ver')")
            BD.EjecutarComando("INSERT INTO primervistazoatributo (id, nombre, primervistazocarpeta, repositorio, idmenufacilboton) VALUES (9172, 'Menú', 9170, 9170, 9170)")
            ' A second session is opened so that the menu is read after the menu rows were
            ' inserted.
            Dim Menu As MenuFacil = IniciarSesion(BD).MiMenuFacil
            Assert.Equal("9172", Menu.Boton(9170).PrimerVistazoAtributo.Id)
            Assert.True(Menu.Cargado)
            ' The colour stored as ARGB hex text must come back as the same ARGB integer.
            Assert.Equal(&HFF00FF00, Menu.Ventana.ColorExterno.ToArgb)
            ' Its checks are those that name the menu, whatever their own ids.
            Assert.Equal({"Ver"}, Menu.ListaChecks.Select(Function(C) C.Texto).ToArray)
        Finally
            ' Child rows are deleted before the folder, menu and repository they point at.
            BD.EjecutarComando("DELETE FROM primervistazoatributoexcluido WHERE primervistazoatributo = 9171")
            BD.EjecutarComando("DELETE FROM primervistazoatributo WHERE id IN (9170, 9171, 9172)")
            BD.EjecutarComando("DELETE FROM primervistazocarpeta WHERE id = 9170")
            BD.EjecutarComando("DELETE FROM menufacilcheck WHERE idmenufacil = 9170")
            BD.EjecutarComando("DELETE FROM menufacilboton WHERE idmenufacil = 9170")
            BD.EjecutarComando("DELETE FROM menufacilventana WHERE idmenufacil = 9170")
            BD.EjecutarComando("DELETE FROM menufacil WHERE id = 9170")
            BD.EjecutarComando("DELETE FROM repositorio WHERE id = 9170")
            BD.Cerrar()
        End Try
    End Sub

    ''' <summary>
    ''' Each client search gives only the clients of its own text, not those of an earlier search.
    ''' </summary>
    <Fact>
    Public Sub LaBusquedaDeClientesNoArrastraLaAnterior()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Try
            BD.EjecutarComando("INSERT INTO cliente (id, razonsocial) VALUES (9550, 'Gamma 9550 SL'), (9551, 'Delta 9551 SA')")
            Dim Com As cComunArea = IniciarSesion(BD)
            ' Maps a search result to its company names, in the order returned.
            Dim Nombres = Function(C As Collection) C.Cast(Of cCliente).Select(Function(X) X.RazonSocial).ToArray
            Assert.Equal({"Gamma 9550 SL"}, Nombres(cClientes.ListaClientesDisponibles(Com, Com.MiContratoId, False, True, 0, "Gamma 9550")))
            ' If the second search kept any result from the first, 'Gamma 9550 SL' would appear
            ' here too.
            Assert.Equal({"Delta 9551 SA"}, Nombres(cClientes.ListaClientesDisponibles(Com, Com.MiContratoId, False, True, 0, "Delta 9551")))
        Finally
            BD.EjecutarComando("DELETE FROM cliente WHERE id IN (9550, 9551)")
            BD.Cerrar()
        End Try
    End Sub

    <Fact>
    Public Sub UnAtributoSinCondicionSeAgrupaYCuentaSusGrupos()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Try
            ' No condition of its own: each group node counts with its column = value alone.
            BD.EjecutarComando("INSERT INTO agenda (id, asunto) VALUES (9600, 'Grupo 9600')")
            BD.EjecutarComando("INSERT INTO agendatrabajo (agenda, contrato) VALUES (9600, 1)")
            ' The attribute has an empty sqlcond and groups on the ASUNTO column.
            BD.EjecutarComando("INSERT INTO primervistazoatributo (id, nombre, sql4count, sqlcond, sqlgroup) VALUES " &
                               "(9600, 'Agrupado', 'SELECT COUNT(*) FROM vw_tarea_trabajo_corta', '', 'ASUNTO')")
            Dim Com As cComunArea = IniciarSesion(BD)
            Dim Atributo As New cPrimerVistazoAtributo(Com, New cPrimerVistazo(Com))
            Assert.True(Atributo.LoadXId("9600"))
            ' Group nodes are built only on this call; before it, Inferiores holds no group.
            Assert.True(Atributo.CargarAgrupacionesSegunNodo())
            ' A group node's key is "G", the attribute id, "|" and the group value: "G9600|Grupo
            ' 9600".
            Dim Grupo As cPrimerVistazoAtributo = Atributo.Inferiores("G9600|Grupo 9600")
            ' The group counts view rows whose ASUNTO is 'Grupo 9600'. The single agendatrabajo
            ' row makes that 1.
            Assert.Equal(1, Grupo.NumeroElementosNodo())
        Finally
            BD.EjecutarComando("DELETE FROM primervistazoatributo WHERE id = 9600")
            BD.EjecutarComando("DELETE FROM agendatrabajo WHERE agenda = 9600")
            BD.EjecutarComando("DELETE FROM agenda WHERE id = 9600")
            BD.Cerrar()
        End Try
    End Sub

    <Fact>
    Public Sub UnProyectoConDosRecursosDelContratoSaleUnaVez()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Try
            BD.EjecutarComando("INSERT INTO cliente (id, razonsocial) VALUES (9600, 'Cliente 9600')")
            BD.EjecutarComando("INSERT INTO catalogproducto (id, nombre) VALUES (9600, 'Producto 9600')")
            BD.EjecutarComando("INSERT INTO proyecto (id, nombre, cliente, producto) VALUES (9600, 'Proyecto 9600', 9600, 9600)")
            ' Two resource rows for the same project and contract 1 are what would cause a
            ' duplicate in the lists below.
            BD.EjecutarComando("INSERT INTO recurso (proyecto, contrato) VALUES (9600, 1), (9600, 1)")
            Dim Com As cComunArea = IniciarSesion(BD)
            ' The products list takes the database rather than the session, for contract "1" and
            ' client "9600".
            Assert.Equal(1, cProducto.ListaProductosDisponibles(BD, "1", "9600", False).Count)
            ' The project must appear once even though contract 1 is on it twice.
            Assert.Equal(1, cProyecto.ListaProyectosDisponibles(Com, "1", "9600").Count)
        Finally
            BD.EjecutarComando("DELETE FROM recurso WHERE proyecto = 9600")
            BD.EjecutarComando("DELETE FROM proyecto WHERE id = 9600")
            BD.EjecutarComando("DELETE FROM catalogproducto WHERE id = 9600")
            BD.EjecutarComando("DELETE FROM cliente WHERE id = 9600")
            BD.Cerrar()
        End Try
    End Sub
End Class
