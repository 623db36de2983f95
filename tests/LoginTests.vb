Imports System.Collections.Specialized
Imports _Comunes
Imports _Apunte

''' <summary>
''' Signing in as every caller of the library does: session on the database, configuration from
''' the settings, then cLogin with the seed user of db/seed.sql; and the licence behind it.
''' </summary>
Public Class LoginTests
    Private Shared Function pValidar(Com As cComunArea, Dni As String, Pass As String, ByRef Mensaje As String) As Boolean
        Com.CargarConfiguracionYVisibilidades(New NameValueCollection)
        Dim Login As New cLogin(Com, New NameValueCollection From {{"REMOTE_ADDR", "127.0.0.1"}})
        Return Login.ValidarLogin_XDNI(Dni, Pass, "tests", String.Empty, "tests", False, False, Mensaje, "password")
    End Function

    <Fact>
    Public Sub FirmaConDniYPasswordYCargaElEmpleado()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Dim Com As New cComunArea(BD)
        Dim Mensaje As String = String.Empty
        Assert.True(pValidar(Com, "12345678", "apunte", Mensaje), Mensaje)
        Assert.Equal("García Pérez, Ana", Com.MiEmpleadoObject.NombreCompleto)
        BD.Cerrar()
    End Sub

    <Fact>
    Public Sub RechazaUnaPasswordErroneaOUnDniDesconocidoYLoDejaEnElHistorial()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        For Each Dni As String In {"12345678", "91700004"}
            Dim Com As New cComunArea(BD)
            Dim Mensaje As String = String.Empty
            Assert.False(pValidar(Com, Dni, "otra", Mensaje))
            Assert.Equal("Usuario o password incorrecto", Mensaje)
            Dim Fila As cSelect_ = BD.Select_AllColumnsXId("HISTORIALLOGINUSUARIO", -1, "ID", CInt(Com.LoginID))
            Assert.Equal(CLng(Dni), CLng(Fila.Campo("usuario")))
            Assert.Equal(0, CInt(Fila.Campo("correcto")))
        Next
        BD.Cerrar()
    End Sub

    ''' <summary>
    ''' With no licence row, the current licence is the placeholder, which is not all right, and
    ''' the project's use is refused against its limits.
    ''' </summary>
    <Fact>
    Public Sub SinLicenciaNadaPasaLaComprobacion()
        Dim Com As cComunArea = IniciarSesion(AbrirBaseDeDatos())
        Dim Mensaje As String = String.Empty
        Dim Licencia As cLicInfo = cLicInfo.CargarLicenciaActual(Com, Mensaje)
        Assert.Equal("No hay licencia", Mensaje)
        Assert.Equal("No", Licencia.LDetail.Nombre)
        Assert.False(Licencia.LicenciaTodoOk)
        Dim Limites As New cLicInfo.cLicValoresProyecto(Com)
        Assert.False(Limites.ValidarLimitesDelProyecto(Licencia.LDetail, Mensaje))
        Assert.Contains("Límite de usuarios rebasado", Mensaje)
        Com.BaseDatos.Cerrar()
    End Sub

    <Fact>
    Public Sub LaConfiguracionDeOtroUsuarioNoSeAplicaNiAntesNiDespuesDeEntrar()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Try
            ' A date format and no culture for everyone; another user's time format and culture.
            BD.EjecutarComando("INSERT INTO sys_visibilidadesweb (objeto, value, value2, dni) VALUES " &
                               "('FORMATO_FECHA', 1, 'yyyy-MM-dd', NULL), ('CONFIG_CULTURA', 0, 'ES', NULL), ('FORMATO_HORA', 1, 'hh:mm', 91700004), ('CONFIG_CULTURA', 1, 'ES', 91700004)")
            Dim Com As New cComunArea(BD)
            Com.CargarConfiguracionYVisibilidades(New NameValueCollection)
            Assert.Equal("HH:mm", Com.FormatoHora)
            Assert.Equal("yyyy-MM-dd", Com.FormatoFecha)
            Dim Mensaje As String = String.Empty
            Assert.True(pValidar(Com, "12345678", "apunte", Mensaje), Mensaje)
            Assert.Equal("HH:mm", Com.FormatoHora)
            Assert.Equal("yyyy-MM-dd", Com.FormatoFecha)
        Finally
            BD.EjecutarComando("DELETE FROM sys_visibilidadesweb WHERE dni = 91700004 OR (objeto IN ('FORMATO_FECHA', 'CONFIG_CULTURA') AND dni IS NULL)")
            BD.Cerrar()
        End Try
    End Sub
End Class
