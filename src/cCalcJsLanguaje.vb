''' <summary>
''' Lets scripts read the current language id and set language texts. The two-argument setValue
''' writes to MiCom.MiIdioma. The three-argument form lowercases and trims the id and uses the
''' two-argument form when the id matches the current language. For any other id it loads a separate
''' cSysIdioma for "texto" plus that id and writes there.
''' </summary>
Public Class cCalcJsLanguaje
    Protected MiCom As cComunArea = Nothing
    Sub New(ByVal aCom As cComunArea)
        MiCom = aCom
    End Sub

    Public Function setValue(ByVal cadenaClave As String, ByVal cadenaValor As String) As String
        'Asic Solo para Idioma Actual
        Return MiCom.MiIdioma.SetTextoIdioma(cadenaClave, cadenaValor, True)

    End Function

    Public Function setValue(ByVal IdentificaIdiona As String, ByVal cadenaClave As String, ByVal cadenaValor As String) As String
        IdentificaIdiona = IdentificaIdiona.ToLower.Trim
        If MiCom.MiIdioma.IdIdioma = IdentificaIdiona Then Return setValue(cadenaClave, cadenaValor)
        Dim SysIdios As New cSysIdioma(MiCom.BaseDatos, False, 30)
        IdentificaIdiona = "texto" & IdentificaIdiona
        SysIdios.CargarIdioma(IdentificaIdiona, Nothing)
        Return SysIdios.SetTextoIdioma(cadenaClave, cadenaValor, True)
    End Function
    Public Function Id() As String
        Return MiCom.MiIdioma.IdIdioma
    End Function
End Class
