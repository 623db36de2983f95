Option Strict Off
Imports System.Web
Imports System.Web.HttpContext
Imports _Comunes

''' <summary>
''' La idea de esta clase es intentar calcular el número de columnas que deberán de tener un formulario
''' Si un formulario solo tiene un elemento lo suyo es que esté a 12 cols, dos elementos 6 ...
''' </summary>
''' <remarks>En una versión más avanzada se puede pasar el ratio o intentar que los elementos con label ocupen más columnas jeje</remarks>
<Serializable()> Public Class cNcol
#Region " Atributos "
    Public NcolLg As Integer = 0
    Public NcolMd As Integer = 0
    Public NcolSm As Integer = 0
    Public NcolXs As Integer = 0
#End Region
    Public Sub New(ByVal Ncol As Integer)
        Recalcule(Ncol)
    End Sub
    ''' <summary>
    ''' Este sub nos sirve para cuando en el mismo rdlc introducimos varias columnas.
    ''' </summary>
    Public Sub clear()
        NcolLg = 0
        NcolMd = 0
        NcolSm = 0
        NcolXs = 0
    End Sub
    ''' <summary>
    ''' A cNcol built from a count is never null, since Recalcule sets every span to at least 1.
    ''' Only the parameterless constructor or clear give all zeros.
    ''' </summary>
    Public ReadOnly Property isNull As Boolean
        Get
            Return NcolLg = 0 And NcolMd = 0 And NcolSm = 0 And NcolXs = 0
        End Get
    End Property
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Este sub nos sirve para cuando en el mismo rdlc introducimos varias columnas.
    ''' </summary>
    Public Sub Incrementa(ByVal lg As Integer, ByVal md As Integer, ByVal sm As Integer, ByVal xs As Integer)
        NcolLg += lg
        NcolMd += md
        NcolSm += sm
        NcolXs += xs
    End Sub
    ''' <summary>
    ''' lg is clamped to 1..12, md equals lg, and sm and xs are 2x and 4x lg capped at 12. Example:
    ''' lg 3 gives md 3, sm 6, xs 12; lg 0 gives 1, 1, 2, 4.
    ''' </summary>
    Public Sub Recalcule(ByVal lg As Integer)
        If lg < 1 Then
            NcolLg = 1
        ElseIf lg > 12 Then
            NcolLg = 12
        Else
            NcolLg = lg
        End If
        '
        ' Cómo está diseñado @media (min-width: 768px) con lo cual tienen que ser múltiplos de 2 o de 3 porque en 768px cabe 2 veces si es de 12 o tres tres veces si es de 9.
        ' Para simplificar he dejado siempre 2 columnas
        NcolMd = Math.Round(IIf((NcolLg * 1) > 12, 12, (NcolLg * 1)), 0)
        ' @media (min-width: 980px)  en este caso hay muchos elementos que se dimensionan independientemente.
        ' Cómo aquí no sabemos la previsualización de que habla el manual de usuario para el diseñador trabajamos a cuatro.
        NcolSm = Math.Round(IIf((NcolLg * 2) > 12, 12, (NcolLg * 2)), 0)
        ' @media (min-width: 1200px)
        NcolXs = Math.Round(IIf((NcolLg * 4) > 12, 12, (NcolLg * 4)), 0)
    End Sub
    Public Function ResponsiveClass() As String
        ' The leading and trailing spaces let the result be concatenated straight into an existing
        ' class attribute.
        Return " PWCol col-lg-" & NcolLg.ToString & " col-md-" & NcolMd.ToString & " col-sm-" & NcolSm.ToString & " col-xs-" & NcolXs.ToString & " "
    End Function
    ''' <summary>
    ''' Reaching exactly 12 still fits; only going past 12 in any size counts as overflow. Example:
    ''' two items built with lg 6 overflow, because each already has sm and xs at 12.
    ''' </summary>
    Public Function DesbordamientoNcol(ByVal NColAux As cNcol) As Boolean
        Return ((NcolLg + NColAux.NcolLg > 12) OrElse (NcolMd + NColAux.NcolMd > 12) OrElse (NcolSm + NColAux.NcolSm > 12)) OrElse ((NcolXs + NColAux.NcolXs) > 12)
    End Function
End Class

<Serializable()> Public Class cAdicionalDataBase
    Inherits cClaseBaseConCCom
    Protected pId As String = String.Empty
    Public section As String = String.Empty
    Public regkey As String = String.Empty
    Public typestring As String = String.Empty
    Public typeconn As String = String.Empty
    Public typedb As String = String.Empty
    Public ModoEncriptacion As String = String.Empty
    Public StrCadenaConex As String = String.Empty
    Protected pBD As cbasedatos = Nothing
    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
    End Sub
    Public ReadOnly Property id As String
        Get
            Return pId
        End Get
    End Property
    Public ReadOnly Property BD As cbasedatos
        Get
            Return pBD
        End Get
    End Property
    ''' <summary>
    ''' Reads the enabled SYS_CONN row whose NAME matches, with the name passed as a query
    ''' parameter. No matching row gives False.
    ''' </summary>
    Public Function LoadXid(ByVal aId As String) As Boolean
        Try
            Dim sql As cQueryGen = BaseDatos.NewQueryGenerator
            sql.Table = "SYS_CONN"
            sql.Parameters.Add(New cQueryGen.cParam("PNAME", aId, cQueryGen.eTipoDato.Nvarchar))
            sql.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND_
            sql.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New cQueryGen.cExpCol("NAME"), _Comunes.cQueryGen.eTipoCond.fgIgual, New cQueryGen.cExpParameter(sql.BuscaParam("PNAME"))))
            sql.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("HABILITADO=1"))
            sql.DbgTipo = CDebugItem.eTipoCodigo.InfrPWCom
            sql.DbgInfo = DbgInfo("LoadXid", aId)
            Return LoadXRow(sql.Build_And_Execute_Select)
        Catch ex As Exception
            TrataError(ex, "LoadXid [Id=" & aId & "]")
            Return False
        End Try
    End Function
    Public Function LoadXRow(ByVal aSel As cSelect_) As Boolean
        Try
            ' An empty result leaves the fields from any earlier load unchanged.
            If aSel Is Nothing Then Return False
            If aSel.EOF Then Return False
            pId = aSel.Campo("name").ToString
            section = aSel.Campo("section").ToString
            regkey = aSel.Campo("regkey").ToString
            typestring = aSel.Campo("typestring").ToString
            typeconn = aSel.Campo("typeconn").ToString
            typedb = aSel.Campo("typedb").ToString
            ModoEncriptacion = aSel.Campo("modoencriptacion").ToString
            StrCadenaConex = aSel.Campo("cadenaconex").ToString()
            Return True
        Catch ex As Exception
            TrataError(ex, "LoadXRow [Id=" & pId & "]")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The first call creates and opens the connection, while later calls reopen it only when it is
    ''' not open. An already open connection gives True.
    ''' </summary>
    Public Function Abrir() As Boolean
        Try
            Dim msjerr As String = String.Empty
            If pBD Is Nothing Then
                Return pAbrir(msjerr)
            Else
                If pBD.Estado <> ConnectionState.Open Then
                    Return pBD.ReAbrir
                End If
            End If
            Return True
        Catch ex As Exception
            TrataError(ex, "Abrir")
            Return False
        End Try
    End Function
    Public Function Cerrar() As Boolean
        Try
            Dim Msjerr As String = String.Empty
            ' A connection never opened counts as closed. pBD is kept, so a later Abrir reopens
            ' the same object.
            If pBD Is Nothing Then Return True
            If pBD.Estado <> ConnectionState.Closed Then
                pBD.Cerrar()
            End If
            Return True
        Catch ex As Exception
            TrataError(ex, "Cerrar")
            Return False
        End Try
    End Function
    Protected Function pAbrir(ByRef Mensaje As String) As Boolean
        Try
            ' Built from the fields set by LoadXRow, so a load must come first.
            Dim StrConex As New cConexionString(StrCadenaConex, typestring, typeconn, typedb)
            pBD = cbasedatos.GetApropiateBDObject(StrConex)
            pBD.Abrir()
            pBD.debug = BaseDatos.debug
            Return (pBD.Estado = ConnectionState.Open)
        Catch ex As Exception
            TrataError(ex, "pAbrir")
            Return False
        End Try
    End Function
End Class

<Serializable()> Public Class cAdicionalDataBases
    Inherits cClaseBaseConCCom
    Protected pConexiones As New Collection
    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
    End Sub
    Public ReadOnly Property Conexiones As Collection
        Get
            Return pConexiones
        End Get
    End Property
    ''' <summary>
    ''' Connections are cached by id once they load. A failed load is not cached, so the next call
    ''' queries SYS_CONN again. Abrir's result is not checked, so the returned object may be closed,
    ''' or Nothing if it could not be created; BDExisteYFunciona checks both.
    ''' </summary>
    Default Public ReadOnly Property BDGet(ByVal aId As String) As cbasedatos
        Get
            Dim v As cAdicionalDataBase = Nothing
            If pConexiones.Contains(aId) Then
                v = pConexiones(aId)
            Else
                v = New cAdicionalDataBase(MiCom)
                If Not v.LoadXid(aId) Then
                    Return Nothing
                End If
                pConexiones.Add(v, aId)
            End If
            v.Abrir()
            Return v.BD
        End Get
    End Property
    ''' <summary>
    ''' Asking also loads, caches and opens the connection.
    ''' </summary>
    Public ReadOnly Property BDExisteYFunciona(ByVal aId As String) As Boolean
        Get
            Dim v As cbasedatos = Me.BDGet(aId)
            Return v IsNot Nothing AndAlso v.Estado = ConnectionState.Open
        End Get
    End Property
    Public ReadOnly Property BDRemove(ByVal aId As String) As Boolean
        Get
            ' Closes the connection and drops it from the cache, so the next BDGet reloads it from
            ' SYS_CONN.
            If Not pConexiones.Contains(aId) Then Return True
            CType(pConexiones.Item(aId), cAdicionalDataBase).Cerrar()
            pConexiones.Remove(aId)
            Return True
        End Get
    End Property
End Class
