Imports System.Configuration
Imports System.Collections.Specialized
Imports _Comunes
Imports _Apunte

''' <summary>
''' Does what every caller of the library does: opens the database from the settings, creates
''' the session on it, signs the user in and says who signed in or why not.
''' Usage: mono Example.exe DNI PASSWORD
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("Usage: Example.exe DNI PASSWORD")
            Return 2
        End If
        Dim Cadena As String = ConfigurationManager.ConnectionStrings("apunte").ConnectionString
        Dim BD As cbasedatos = cbasedatos.GetApropiateBDObject(New cConexionString(Cadena, "plan", cConexionString.GetParametro(Cadena, "tipoconn"), cConexionString.GetParametro(Cadena, "tipobd")))
        BD.Abrir()

        Dim Com As New cComunArea(BD)
        Com.CargarConfiguracionYVisibilidades(ConfigurationManager.AppSettings)
        Dim Mensaje As String = String.Empty
        If Not Com.ComprobarValidezDeLicencia(Mensaje) Then
            Console.WriteLine("Licence: " & Mensaje)
            Return 1
        End If

        Dim Login As New cLogin(Com, New NameValueCollection From {{"REMOTE_ADDR", "127.0.0.1"}, {"REMOTE_HOST", "localhost"}})
        Dim Correcto As Boolean = Login.ValidarLogin_XDNI(args(0), args(1), "example", String.Empty, "console", False, False, Mensaje, "password")
        If Correcto Then
            ' Signing in rebuilds the configuration of the user; the app settings go on top again.
            Com.CargarConfiguracionYVisibilidades(ConfigurationManager.AppSettings)
            Console.WriteLine("Signed in: " & Com.MiEmpleadoObject.NombreCompleto & " (DNI " & args(0) & ")")
        Else
            Console.WriteLine("Refused: " & Mensaje)
        End If
        BD.Cerrar()
        Return IIf(Correcto, 0, 1)
    End Function
End Module
