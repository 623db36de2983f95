Imports System.Collections.Specialized
Imports _Comunes
Imports _Apunte

''' <summary>
''' The repositories a signed-in user browses (the tree of levels and their nodes) and the audit
''' row written on the way, called as the program calls them after signing in with the seed user
''' of db/seed.sql. Rows use ids from 900 up and are removed at the end.
''' </summary>
Public Class RepositoriosTests
    ''' <summary>Switches a setting on for the seed user (the row is removed by pQuitarConfig).</summary>
    Friend Shared Sub pConfig(BD As cbasedatos, Clave As String, Valor2 As String)
        BD.EjecutarComando("INSERT INTO sys_visibilidadesweb (objeto, value, value2, dni) VALUES (@O, 1, @V, 12345678)",
                           Parametros:=New Hashtable From {{"O", Clave}, {"V", Valor2}})
    End Sub
    Friend Shared Sub pQuitarConfig(BD As cbasedatos, Clave As String)
        BD.EjecutarComando("DELETE FROM sys_visibilidadesweb WHERE objeto = @O AND dni = 12345678", Parametros:=New Hashtable From {{"O", Clave}})
    End Sub

    <Fact>
    Public Sub ElUsuarioRecorreElArbolDeUnRepositorioYQuedaAuditado()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        pConfig(BD, "CONFIG_AUDITORIA", "366")
        Dim UltimaAuditoria As Integer = CInt(New cSelect_(BD, "SELECT COALESCE(MAX(id), 0) FROM sys_auditoria").CampoNum(0))
        BD.EjecutarComando("INSERT INTO repositorio (id, nombre, tipo, sqlacceso, padreid, orden) VALUES " &
            "(901, 'Plantilla', 1, 'SELECT 1, 1 FROM usuario WHERE dni = [%dni%]', NULL, 1), " &
            "(902, 'Oculto', 1, 'SELECT 0, 0', NULL, 2), (903, 'Hijo', 0, NULL, 901, 1)")
        BD.EjecutarComando("INSERT INTO repositorioelemento (id, repositorio, superior, nbcampoid, nbcampodescripcion, sqlfrom, sqlwhere, sqlaccesoformulario, sqlnbformularioediccion, orden) VALUES " &
            "(9011, 901, NULL, 'id', 'nombre', 'FROM area', 'WHERE nombre = ''General''', 'SELECT 1, 1, 1, 0', 'SELECT ''FormArea''', 1), " &
            "(9012, 901, 9011, 'contrato', 'tarjeta', 'FROM view_master', 'WHERE idarea = [%IdPadre1%]', NULL, NULL, 1)")
        Try
            Dim Com As cComunArea = IniciarSesion(BD)

            ' Only the repositories the user may open, the child hung under its parent.
            Dim Rep As cRepositorio = Com.RepositorioXId("901")
            Assert.NotNull(Rep)
            Assert.Null(Com.RepositorioXId("902"))
            Assert.Equal("903", CType(Rep.RepositoriosHijos(1), cRepositorio).Id)

            ' First level: the areas; second level: the contracts of the area chosen.
            Dim Nivel1 As cRepositorioElemento = Rep.Elementos.ItemEl("9011")
            Dim Areas As Collection = Nivel1.CargarNodosDelRepositorio(Nothing, "", Nothing)
            Assert.Equal(1, Areas.Count)
            Dim Area As cRespositorioNodo = Areas(1)
            Assert.Equal("General", Area.Descripcion)
            Dim Contratos As Collection = Rep.EncontrarElemento("9012").CargarNodosDelRepositorio({Area.Id}, Area.Id, Area)
            Assert.Equal("0001", CType(Contratos(1), cRespositorioNodo).Descripcion)

            ' What the node opens and what the user may do with it.
            Dim Info As cRepositorioInfoEdicion = Area.Get_InfoEdicion()
            Assert.True(Info.Visible And Info.ConBotonDeGrabar And Info.Alta And Not Info.Borrado)
            Assert.Equal("FormArea", Area.Get_NbFormularioEdiccion())

            Dim IdAudit As String = cAuditoria.LogAudit_RepositorioArbolNodeClick_(Rep, cAuditoria.eAuditoriaAccion.Abrir, Area, Info)
            Dim Sel As cSelect_ = BD.Select_AllColumnsXId("SYS_AUDITORIA", -1, "ID", CInt(IdAudit), cQueryGen.eTipoDato.Numerico)
            Assert.Equal(3, Sel.CampoNum("actividad"))
            Assert.Equal(901, Sel.CampoNum("idrepositorio"))
            Assert.Equal(9011, Sel.CampoNum("idasociado1"))
            Assert.Equal(Area.Id, Sel.Campo("idasociado4").ToString)
            Assert.Equal(1, Sel.CampoNum("edit"))
            Sel.Close()

            ' Texts are stored as given, quotes and all.
            Dim IdOrganigrama As String = cAuditoria.LogAudit_Organigrama_(Com, cAuditoria.eAuditoriaAccion.Abrir, "Organigrama de O'Brien")
            Assert.Contains("de O'Brien", New cSelect_(BD, "SELECT info FROM sys_auditoria WHERE id = " & CInt(IdOrganigrama)).Campo(0).ToString)
        Finally
            BD.EjecutarComando("DELETE FROM repositorioelemento WHERE repositorio IN (901, 902, 903)")
            BD.EjecutarComando("DELETE FROM repositorio WHERE id IN (901, 902, 903)")
            BD.EjecutarComando("DELETE FROM sys_auditoria WHERE id > @U", Parametros:=New Hashtable From {{"U", UltimaAuditoria}})
            pQuitarConfig(BD, "CONFIG_AUDITORIA")
            BD.Cerrar()
        End Try
    End Sub
End Class
