Imports System.Data.Common

Namespace _Comunes
    ''' <summary>Formato en que viene escrita una cadena de conexión guardada en la configuración.</summary>
    Public Enum eEstilocadenadeconexion
        ''' <summary>Cadena de SQL Server al estilo VB6/ADO (Provider=...), con los parámetros propios tipoconn y tipobd.</summary>
        SQLServer_1_1 = 0
        ''' <summary>Cadena ya escrita para el proveedor ADO.NET.</summary>
        PuntoNet = 1
    End Enum

    ''' <summary>
    ''' Cadena de conexión de la aplicación: el texto para el proveedor, el proveedor ADO.NET que
    ''' la abre (tipo de conexión) y el motor para el que está escrito el SQL (tipo de base de datos).
    ''' En la configuración: tipoconn = sqlserver (SqlClient), npgsql o postgresql (Npgsql) u oracle;
    ''' tipobd = sqlserver u oracle.
    ''' </summary>
    <Serializable()> Public Class cConexionString
        ''' <summary>Proveedor ADO.NET con el que se abre la conexión.</summary>
        Public Enum eTipoDeConexion
            SqlServer = 0
            Npgsql = 1
            Oracle = 2
        End Enum
        ''' <summary>Motor para el que está escrito el SQL de la aplicación.</summary>
        Public Enum eTipoDeBD
            SqlServer = 0
            Oracle = 1
        End Enum

        ''' <summary>Parámetros de las cadenas VB6/ADO que no entiende un proveedor ADO.NET.</summary>
        Private Shared ReadOnly ParametrosSoloADO As String() = {"provider", "tipoconn", "tipobd", "use procedure for prepare", "auto translate", "use encryption for data", "tag with column collation when possible"}

        Public ReadOnly Cadena As String
        Public ReadOnly Estilo As eEstilocadenadeconexion
        Public ReadOnly TipoConexion As eTipoDeConexion
        Public ReadOnly TipoBD As eTipoDeBD

        Public Sub New(ByVal StrConexion As String, ByVal aEstilo As eEstilocadenadeconexion, ByVal aTipoConexion As eTipoDeConexion, ByVal aTipoBD As eTipoDeBD)
            Estilo = aEstilo
            TipoConexion = aTipoConexion
            TipoBD = aTipoBD
            If aEstilo = eEstilocadenadeconexion.SQLServer_1_1 Then StrConexion = ConvertirCadenaSQLServer_VB6_to_PuntoNet(StrConexion)
            Cadena = StrConexion
        End Sub
        ''' <summary>Con los valores tal como vienen en la configuración (typestring, typeconn, typedb).</summary>
        Public Sub New(ByVal StrConexion As String, ByVal aEstilo As String, ByVal aTipoConexion As String, ByVal aTipoBD As String)
            Me.New(StrConexion, StrConfig2eEstilocadenadeconexion(aEstilo), StrConfig2eTipoDeConexion(aTipoConexion), StrConfig2eTipoDeBD(aTipoBD))
        End Sub

        ''' <summary>"plan", "sqlserver" o vacío: estilo VB6/ADO; "net", "puntonet" o "ado.net": cadena del proveedor.</summary>
        Public Shared Function StrConfig2eEstilocadenadeconexion(ByVal Valor As String) As eEstilocadenadeconexion
            Select Case (Valor & "").Trim.ToLowerInvariant
                Case "net", "puntonet", "ado.net", "dotnet" : Return eEstilocadenadeconexion.PuntoNet
                Case Else : Return eEstilocadenadeconexion.SQLServer_1_1
            End Select
        End Function
        ''' <summary>"npgsql", "postgresql" o "postgres": Npgsql; "oracle": Oracle; lo demás ("sqlserver"): SqlClient.</summary>
        Public Shared Function StrConfig2eTipoDeConexion(ByVal Valor As String) As eTipoDeConexion
            Select Case (Valor & "").Trim.ToLowerInvariant
                Case "npgsql", "postgresql", "postgres", "pgsql" : Return eTipoDeConexion.Npgsql
                Case "oracle" : Return eTipoDeConexion.Oracle
                Case Else : Return eTipoDeConexion.SqlServer
            End Select
        End Function
        ''' <summary>"oracle": Oracle; lo demás ("sqlserver"): SQL Server.</summary>
        Public Shared Function StrConfig2eTipoDeBD(ByVal Valor As String) As eTipoDeBD
            If (Valor & "").Trim.ToLowerInvariant = "oracle" Then Return eTipoDeBD.Oracle
            Return eTipoDeBD.SqlServer
        End Function

        ''' <summary>Valor del parámetro Nombre (sin distinguir mayúsculas) en la cadena, o vacío si no está.</summary>
        Public Shared Function GetParametro(ByVal StrConexion As String, ByVal Nombre As String) As String
            Dim b As New DbConnectionStringBuilder
            b.ConnectionString = StrConexion
            Dim v As Object = Nothing
            If b.TryGetValue(Nombre, v) AndAlso v IsNot Nothing Then Return v.ToString
            Return String.Empty
        End Function

        ''' <summary>Quita de una cadena VB6/ADO los parámetros que no admite ADO.NET (Provider, tipoconn, tipobd...).</summary>
        Public Shared Function ConvertirCadenaSQLServer_VB6_to_PuntoNet(ByVal StrConexion As String) As String
            Dim b As New DbConnectionStringBuilder
            b.ConnectionString = StrConexion
            For Each p As String In ParametrosSoloADO
                b.Remove(p)
            Next
            Return b.ConnectionString
        End Function

        ''' <summary>Factoría del proveedor ADO.NET que nombra la configuración.</summary>
        Friend Function Factoria() As DbProviderFactory
            Select Case TipoConexion
                Case eTipoDeConexion.Npgsql : Return Npgsql.NpgsqlFactory.Instance
                Case eTipoDeConexion.Oracle : Return DbProviderFactories.GetFactory("Oracle.ManagedDataAccess.Client")
                Case Else : Return SqlClient.SqlClientFactory.Instance
            End Select
        End Function

        ''' <summary>
        ''' La cadena con los nombres de parámetro del proveedor: para Npgsql, Data Source
        ''' ("servidor,puerto"), Initial Catalog y User ID pasan a Host/Port, Database y Username.
        ''' </summary>
        Friend Function CadenaProveedor() As String
            If TipoConexion <> eTipoDeConexion.Npgsql Then Return Cadena
            Dim b As New DbConnectionStringBuilder
            b.ConnectionString = Cadena
            Dim v As Object = Nothing
            For Each par As String() In {New String() {"data source", "host"}, New String() {"address", "host"}, New String() {"initial catalog", "database"}, New String() {"user id", "username"}, New String() {"uid", "username"}, New String() {"pwd", "password"}}
                If b.TryGetValue(par(0), v) Then
                    b.Remove(par(0))
                    b(par(1)) = v
                End If
            Next
            If b.TryGetValue("host", v) AndAlso v.ToString.Contains(",") Then
                Dim partes As String() = v.ToString.Split(","c)
                b("host") = partes(0).Trim
                b("port") = partes(1).Trim
            End If
            For Each p As String In {"integrated security", "persist security info", "workstation id", "packet size", "trusted_connection", "multipleactiveresultsets"}
                b.Remove(p)
            Next
            Return b.ConnectionString
        End Function

        Public Overrides Function ToString() As String
            Return Cadena
        End Function
    End Class
End Namespace
