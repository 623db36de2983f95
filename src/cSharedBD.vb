''' <summary>
''' Opens a database connection from a connection string stored in the local machine registry,
''' returning whether the connection ended up open. When the configured string style is
''' SQLServer_1_1, parameters inside the string can override the connection and database types
''' before the string is converted.
''' </summary>
<Serializable()> Public Class cSharedBD

    ''' <summary>
    ''' Any exception puts its message in Mensaje and returns False; a missing registry key also
    ''' returns False but leaves Mensaje unchanged.
    ''' </summary>
    Public Shared Function ConectarBaseDeDatosXRegistro_(ByRef Mensaje As String, ByRef BD As _Comunes.cbasedatos, _
                                                        Optional ByVal PACTIV As String = "PACTIV", _
                                                        Optional ByVal RutaKey As String = "SOFTWARE\Solsaro\Bases de Datos", _
                                                        Optional ByVal TipoCadena As String = "plan", _
                                                        Optional ByVal TipoConexion As String = "sqlserver", _
                                                        Optional ByVal TipoBD As String = "sqlserver") As Boolean
        Try
            'La key, con TipoConexion y TipoBd para que pueda usar (SQLEXPRESSions)
            Dim StrConexion As String = String.Empty
            ' The key is opened read-only, and the Using block disposes it on both the early
            ' Return inside it and the fall-through.
            Using M As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RutaKey, False)
            If Not M Is Nothing Then
                ' GetValue returns Nothing when the named value is absent, so ToString then throws
                ' and the failure is reported through Mensaje.
                StrConexion = M.GetValue(PACTIV).ToString
                ' The tipoconn and tipobd parameters are read before the conversion below, while
                ' the string still holds them, and they replace the defaults only when not empty.
                If _Comunes.cConexionString.StrConfig2eEstilocadenadeconexion(TipoCadena) = _Comunes.eEstilocadenadeconexion.SQLServer_1_1 Then
                    Dim tipoconn = _Comunes.cConexionString.GetParametro(StrConexion, "tipoconn")
                    Dim aTipoBd = _Comunes.cConexionString.GetParametro(StrConexion, "tipobd")
                    If _Comunes.cUtilCadena.IsNotNull(tipoconn) Then
                        TipoConexion = tipoconn
                    End If
                    If _Comunes.cUtilCadena.IsNotNull(aTipoBd) Then
                        TipoBD = aTipoBd
                    End If
                    StrConexion = _Comunes.cConexionString.ConvertirCadenaSQLServer_VB6_to_PuntoNet(StrConexion)
                End If
                Dim CadenaConexion As _Comunes.cConexionString = New _Comunes.cConexionString(StrConexion, _
                    _Comunes.cConexionString.StrConfig2eEstilocadenadeconexion(TipoCadena), _
                    _Comunes.cConexionString.StrConfig2eTipoDeConexion(TipoConexion), _
                    _Comunes.cConexionString.StrConfig2eTipoDeBD(TipoBD))
                BD = _Comunes.cbasedatos.GetApropiateBDObject(CadenaConexion)
                ' Success is judged from BD.Estado after Abrir rather than from Abrir itself.
                BD.Abrir(New System.Data.SqlClient.SqlConnection)
                Return (BD.Estado = ConnectionState.Open)
            End If
            End Using
            Return False
        Catch ex As Exception
            Mensaje = ex.Message
            Return False
        End Try
    End Function
End Class
