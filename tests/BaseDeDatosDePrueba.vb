Imports System.Collections.Specialized
Imports _Comunes
Imports _Apunte

''' <summary>
''' Opens the test database from the settings file, as every caller of the library does.
''' </summary>
Public Module BaseDeDatosDePrueba
    Public Function AbrirBaseDeDatos() As cbasedatos
        Dim Cadena As String = System.Configuration.ConfigurationManager.ConnectionStrings("apunte").ConnectionString
        Dim Conexion As New cConexionString(Cadena, "plan", cConexionString.GetParametro(Cadena, "tipoconn"), cConexionString.GetParametro(Cadena, "tipobd"))
        Dim BD As cbasedatos = cbasedatos.GetApropiateBDObject(Conexion)
        BD.Abrir()
        Return BD
    End Function

    ''' <summary>
    ''' The session on BD, signed in with the seed user of db/seed.sql as a page signs in.
    ''' </summary>
    Public Function IniciarSesion(BD As cbasedatos) As cComunArea
        Dim Com As New cComunArea(BD)
        Com.CargarConfiguracionYVisibilidades(New NameValueCollection)
        Dim Mensaje As String = String.Empty
        Dim Login As New cLogin(Com, New NameValueCollection From {{"REMOTE_ADDR", "127.0.0.1"}})
        Assert.True(Login.ValidarLogin_XDNI("12345678", "apunte", "tests", String.Empty, "tests", False, False, Mensaje, "password"), Mensaje)
        Return Com
    End Function
End Module
