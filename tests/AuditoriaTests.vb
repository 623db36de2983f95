Imports _Comunes
Imports _Apunte

''' <summary>
''' The purge of old audit rows, access and signature tokens, the error log and the page
''' credentials, called as the program calls them after signing in with the seed user of
''' db/seed.sql.
''' </summary>
Public Class AuditoriaTests

    ''' <summary>
    ''' Uses the database clock (BD.Now) for the cutoff, so the two rows sit on either side of it
    ''' whatever the test machine's time.
    ''' </summary>
    <Fact>
    Public Sub ElMantenimientoBorraLaAuditoriaMasAntiguaQueLosDiasConfigurados()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        RepositoriosTests.pConfig(BD, "CONFIG_AUDITORIA", "30")
        ' One row an hour older than the cutoff, one an hour newer, on the 24-hour clock.
        Dim Corte As Date = BD.Now.AddDays(-30)
        ' fechahora is stored as yyyyMMddHHmmss text. Placing each row an hour from the cutoff
        ' keeps both clear of it even if the purge runs a little later.
        BD.EjecutarComando("INSERT INTO sys_auditoria (fechahora, actividad, accion, info) VALUES (@V, 0, 1, 'purga-vieja'), (@N, 0, 1, 'purga-nueva')",
                           Parametros:=New Hashtable From {{"V", Corte.AddHours(-1).ToString("yyyyMMddHHmmss")}, {"N", Corte.AddHours(1).ToString("yyyyMMddHHmmss")}})
        Try
            cAuditoria.Mantenimiento(IniciarSesion(BD))
            ' Exactly one row must remain: after the first row, MoveNext must reach EOF.
            Dim Sel As New cSelect_(BD, "SELECT info FROM sys_auditoria WHERE info LIKE 'purga-%'")
            Assert.Equal("purga-nueva", Sel.Campo("info").ToString)
            Sel.MoveNext()
            Assert.True(Sel.EOF)
            Sel.Close()
        Finally
            BD.EjecutarComando("DELETE FROM sys_auditoria WHERE info LIKE 'purga-%'")
            RepositoriosTests.pQuitarConfig(BD, "CONFIG_AUDITORIA")
            BD.Cerrar()
        End Try
    End Sub

    <Fact>
    Public Sub UnTokenValeLasVecesConQueSeCreoYLuegoCaducaOSeDeshabilita()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        RepositoriosTests.pConfig(BD, "ASPX_DEFTOKEN", "48")
        Try
            Dim Com As cComunArea = IniciarSesion(BD)
            Dim ErrCode As String = String.Empty, Mensaje As String = String.Empty
            Dim Clave As String = cToken.CrearToken(Com, "", cToken.TiposDeAutenticacion.Siempre, False, True, 1, 30, "", "", "ABRIR")
            Dim T As New cToken(Com, Clave)
            Assert.True(T.Load(ErrCode), ErrCode)
            Assert.Equal(Com.MiContratoId.ToString, T.Contrato)
            Assert.True(T.Validar(Mensaje), Mensaje)
            ' After one recorded use the token reports ErrCode_TokenCaducado, so it was created
            ' for a single use.
            T.SetUsoToken()
            Dim Usado As New cToken(Com, Clave)
            ' Load is not checked here, since the used token still exists; only Validar fails.
            Usado.Load(ErrCode)
            Assert.False(Usado.Validar(Mensaje))
            Assert.Equal(cToken.ErrCode_TokenCaducado, Mensaje)

            ' Unlimited uses, until it is switched off.
            Dim Clave2 As String = cTokenParametros.CrearTokenParametros(Com, "x", "idioma=es", 60, -1)
            Dim P As New cTokenParametros(Com, Clave2)
            Assert.True(P.Load(ErrCode) AndAlso P.Validar(Mensaje), Mensaje)
            Assert.Equal("idioma=es", P.Contenido)
            ' The disabling is stored: a new object loaded from the same key reports
            ' ErrCode_TokenDeshabilitado rather than caducado.
            P.DeshabilitarToken()
            P = New cTokenParametros(Com, Clave2)
            P.Load(ErrCode)
            Assert.False(P.Validar(Mensaje))
            Assert.Equal(cToken.ErrCode_TokenDeshabilitado, Mensaje)

            ' An unknown key already fails at Load, and its code comes back in ErrCode, not
            ' Mensaje.
            Assert.False(New cToken(Com, "no-existe").Load(ErrCode))
            Assert.Equal(cToken.ErrCode_TokenNoExiste, ErrCode)
        Finally
            ' Token rows are found by the seed user's contracts, looked up through view_master by
            ' DNI.
            BD.EjecutarComando("DELETE FROM sys_tokenaccesos WHERE contrato IN (SELECT contrato FROM view_master WHERE dni = 12345678)")
            RepositoriosTests.pQuitarConfig(BD, "ASPX_DEFTOKEN")
            BD.Cerrar()
        End Try
    End Sub

    <Fact>
    Public Sub UnTokenDeFirmaLlevaAlDocumentoYGuardaLaFirmaDelContrato()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        RepositoriosTests.pConfig(BD, "ASPX_DEFTOKEN", "48")
        ' A table built for the test, with the columns the token is told to use: id, parent id,
        ' file bytes, file name and signature data. It is dropped in Finally.
        BD.EjecutarComando("CREATE TABLE firma_documento (id integer, padreid integer, fichero bytea, nbfichero varchar(50), datosfirma text)")
        ' A three-byte file, which is what DLFichero reports below.
        BD.EjecutarComando("INSERT INTO firma_documento VALUES (1, 0, '\x010203'::bytea, 'informe.pdf', NULL)")
        Try
            Dim Com As cComunArea = IniciarSesion(BD)
            Dim Contrato As String = Com.MiContratoId.ToString
            Dim ErrCode As String = String.Empty, Mensaje As String = String.Empty
            ' The token names the row (id 1, parent 0), the columns to read the file from, and the
            ' column to write the signature to.
            Dim T As New cTokenFirma(Com, cTokenFirma.CrearTokenFirmaArchivo(Com, "1", "0", "firma_documento", "id", "padreid", "fichero", "nbfichero", "datosfirma"))
            Assert.True(T.Load(ErrCode), ErrCode)
            Assert.True(T.Validar(Mensaje), Mensaje)

            Dim Doc As cDatosFirmaXDocumento = T.DocumentosParaFirma.GetDatosFirmaXIndice(1)
            Assert.True(Doc.Load())
            Assert.Equal("informe.pdf", Doc.NombreFichero)
            Assert.Equal(3, Doc.DLFichero)
            Assert.False(Doc.Firmado(Contrato))
            ' A separate object read from the table then sees the contract as signed, so the
            ' signature was saved to the row and not only kept in memory.
            Assert.True(Doc.ActualizaDatosFirmaContrato(Contrato, "ID1", "Ana", "ok", 1))
            Dim Leido As New cDatosFirmaXDocumento(Com, "firma_documento", "fichero", "nbfichero", "datosfirma", "id", "padreid", "1", "0")
            Assert.True(Leido.Load())
            Assert.True(Leido.Firmado(Contrato))

            ' A document whose id has an apostrophe and an ampersand is read back from its token.
            T = New cTokenFirma(Com, cTokenFirma.CrearTokenFirmaArchivo(Com, "I+D & O'Neil", "0", "firma_documento", "id", "padreid", "fichero", "nbfichero", "datosfirma"))
            Assert.True(T.Load(ErrCode), ErrCode)
            Assert.Equal("I+D & O'Neil", T.DocumentosParaFirma.GetDatosFirmaXIndice(1).IDValue)

            ' A column that does not hold signatures refuses the token.
            T = New cTokenFirma(Com, cTokenFirma.CrearTokenFirmaArchivo(Com, "1", "0", "firma_documento", "id", "padreid", "fichero", "nbfichero", "sinfirma"))
            ' Load is not checked; Validar refuses, and its message names the column in brackets.
            T.Load(ErrCode)
            Assert.False(T.Validar(Mensaje))
            Assert.Contains("[sinfirma]", Mensaje)
        Finally
            BD.EjecutarComando("DROP TABLE firma_documento")
            BD.EjecutarComando("DELETE FROM sys_tokenaccesos WHERE contrato IN (SELECT contrato FROM view_master WHERE dni = 12345678)")
            RepositoriosTests.pQuitarConfig(BD, "ASPX_DEFTOKEN")
            BD.Cerrar()
        End Try
    End Sub

    <Fact>
    Public Sub UnErrorQuedaEnElLogDeBaseDeDatosYEnElFichero()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Dim Carpeta As String = IO.Path.Combine(IO.Path.GetTempPath(), "auditoria_" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Carpeta)
        RepositoriosTests.pConfig(BD, "CONFIG_LOGBD", "10")
        ' Pipe-separated fields: 10, the folder, a file name pattern and error. The file read
        ' below shows that [%fecha%] becomes yyyyMMdd.
        RepositoriosTests.pConfig(BD, "CONFIG_LOG2FILE", "10|" & Carpeta & "|prueba[%fecha%].log|error")
        Try
            Dim Com As cComunArea = IniciarSesion(BD)
            ' The search window opens one minute before this database time.
            Dim Antes As Date = BD.Now
            Dim IdLog As String = Com.Log(New Exception("disco lleno en la copia"))
            ' The words "disco" and "copia" are not next to each other in the message, so the
            ' search matches each word on its own.
            Dim Sel As cSelect_ = cLoggerBD.BuscarLogs(Com, "disco copia", New cALVAVEXFecha(Antes.AddMinutes(-1)), Nothing)
            Assert.Equal(IdLog, Sel.Campo("id").ToString)
            Assert.Equal("ERROR", Sel.Campo("tipo").ToString)
            Assert.Equal(12345678, Sel.CampoNum("dni"))
            Sel.Close()
            ' The file name and the start of the line use the machine's local time, in yyyyMMdd
            ' and dd/MM/yyyy HH.
            Dim Linea As String = IO.File.ReadAllText(IO.Path.Combine(Carpeta, "prueba" & Date.Now.ToString("yyyyMMdd") & ".log"))
            Assert.StartsWith("Fecha:" & Date.Now.ToString("dd/MM/yyyy HH"), Linea)
            Assert.Contains("|Tipo:ERROR|Id:12345678|", Linea)
            Assert.True(Com.BorrarLog(IdLog))
            ' After BorrarLog the same search with no dates finds nothing.
            Assert.True(cLoggerBD.BuscarLogs(Com, "disco copia", Nothing, Nothing).EOF)
            ' A notice logged on behalf of another user keeps that user's DNI and name.
            Sel = BD.Select_AllColumnsXId("SYS_CONTROLERRORES", -1, "ID", CInt(Com.Log("disco lleno en la copia de otro", "AVISO", "91700004", "otro usuario")))
            Assert.Equal(91700004, Sel.CampoNum("dni"))
            Assert.Equal("otro usuario", Sel.Campo("nbusuario").ToString)
        Finally
            ' Both messages share this text, so one LIKE removes them both.
            BD.EjecutarComando("DELETE FROM sys_controlerrores WHERE descripcion LIKE '%disco lleno en la copia%'")
            RepositoriosTests.pQuitarConfig(BD, "CONFIG_LOGBD")
            RepositoriosTests.pQuitarConfig(BD, "CONFIG_LOG2FILE")
            IO.Directory.Delete(Carpeta, True)
            BD.Cerrar()
        End Try
    End Sub

    <Fact>
    Public Sub SoloSeAbreLaPaginaConCredencialDeLaSesion()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        RepositoriosTests.pConfig(BD, "SEGURIDAD_CREDENCIALES", "15")
        Try
            Dim Com As cComunArea = IniciarSesion(BD)
            Dim Mensaje As String = String.Empty
            Assert.True(Com.CrearCredencial("http://servidor/app/WfProceso.aspx?agenda=5&traducir=1", Mensaje), Mensaje)
            ' The check URL differs from the created one only in letter case and in lacking
            ' traducir, and it still passes.
            Assert.True(Com.ComprobarCredencial("http://servidor/app/wfproceso.aspx?agenda=5", Mensaje), Mensaje)
            ' A different agenda value fails the check.
            Assert.False(Com.ComprobarCredencial("http://servidor/app/wfproceso.aspx?agenda=6", Mensaje))
            ' Pages outside the list need no credential.
            Assert.True(Com.ComprobarCredencial("http://servidor/app/inicio.aspx", Mensaje))
        Finally
            BD.EjecutarComando("DELETE FROM sys_credencial WHERE contrato IN (SELECT contrato FROM view_master WHERE dni = 12345678)")
            RepositoriosTests.pQuitarConfig(BD, "SEGURIDAD_CREDENCIALES")
            BD.Cerrar()
        End Try
    End Sub
End Class
