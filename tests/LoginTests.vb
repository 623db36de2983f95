Imports System.Collections.Specialized
Imports _Comunes
Imports _Apunte

''' <summary>
''' Signing in as every caller of the library does: session on the database, configuration from
''' the settings, then cLogin with the seed user of db/seed.sql.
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
    Public Sub RechazaUnaPasswordErronea()
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Dim Com As New cComunArea(BD)
        Dim Mensaje As String = String.Empty
        Assert.False(pValidar(Com, "12345678", "otra", Mensaje))
        Assert.Equal("Usuario o password incorrecto", Mensaje)
        BD.Cerrar()
    End Sub
End Class
