Imports _Comunes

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
End Module
