' Loads timer alerts for a contract from the database and keeps them as a list of row objects.
' Actualizar first runs a definition procedure for the contract, then rebuilds the list from an
' alert-listing procedure, passing a seen flag only when one is given. PeriodoMinimo reads the
' minimum active timer period once and caches it in a field that the constructor sets to the
' not-yet-read value -1.
Imports System.Web
Imports _Comunes.Constantes
Imports _Comunes.LibSQL
Imports _Comunes
Imports System.Web.UI
Imports _Comunes.modStringLib
Imports _Comunes.clsIDsDeControles
Imports _Comunes.DescripcionesDeControles.CodigoHtml

#Region "cSysTimerAvisos"
<Serializable()> _
Partial Public Class cSysTimerAvisos
    Inherits cClaseBaseConBd

    ''' <summary>
    ''' Evaluates to 1000 and is used when the minimum-period query throws; the constructor
    ''' overwrites the field initializer below with -1.
    ''' </summary>
    Public Const PERIODO_MINIMO_DefValue As Integer = 1 * 1000

    Private _idContrato As Integer
    Private _periodoMinimo As Integer = PERIODO_MINIMO_DefValue

    Private _listaAvisos As System.Collections.Generic.List(Of cSysTimerAviso)
    Public ReadOnly Property Lista() As System.Collections.Generic.List(Of cSysTimerAviso)
        Get
            Return _listaAvisos
        End Get
    End Property

    Public ReadOnly Property PeriodoMinimo() As Integer
        Get
            ' Any negative value means not yet read, so the query runs only until a non-negative
            ' result is cached.
            If _periodoMinimo < 0 Then
                Try
                    Dim dt As System.Data.DataTable = Me.BaseDatos.Select_ListOfColumnXId("TIMER_DEFINICION", -1, "MIN(PERIODO)", _
                                                                                           "ACTIVO", 1, cQueryGen.eTipoDato.KOYTE, -1, _
                                                                     CDebugItem.eTipoCodigo.QueryBasica, Me.DbgInfo("PeriodoMinimo")).DataTable
                    ' No rows or a NULL minimum caches 0, which is not negative, so the query is
                    ' not repeated.
                    If dt Is Nothing OrElse dt.Rows.Count < 1 OrElse dt.Rows(0)(0) Is DBNull.Value Then
                        _periodoMinimo = 0
                    Else
                        _periodoMinimo = dt.Rows(0)(0)
                        ' Clamps small results: a minimum of 0 or -5 becomes 1, while 500 stays
                        ' 500.
                        If _periodoMinimo < 1 Then _periodoMinimo = 1
                    End If
                Catch ex As Exception
                    _periodoMinimo = PERIODO_MINIMO_DefValue
                End Try
            End If
            Return _periodoMinimo
        End Get
    End Property

    Public Sub New(ByVal bd As _Comunes.cbasedatos)
        MyBase.New(bd)
        ' Forces the first PeriodoMinimo read to query the database.
        _periodoMinimo = -1
        _listaAvisos = New System.Collections.Generic.List(Of cSysTimerAviso)(8)
    End Sub

    Public Sub Actualizar(ByVal idContrato As Integer, ByVal visto As System.Nullable(Of Boolean))
        Dim args As New Dictionary(Of String, Object)
        args.Add("idcontrato", idContrato)
        ' This call shares the args dictionary, but visto is added only afterwards, so this
        ' procedure receives only idcontrato.
        Dim rs As _Comunes.cSelect_ = Me.BaseDatos.EjecutarPA("PLAN_PC_TIMER_DEFINICION_EXE", args, CDebugItem.eTipoCodigo.ProcedimientoAlmacenado, "PLAN_PC_TIMER_DEFINICION_EXE", 120)

        If visto.HasValue Then
            args.Add("visto", IIf(visto.Value, 1, 0))
        End If

        ' Cleared before the listing call, so if that call throws the list stays empty instead of
        ' holding the previous rows.
        _listaAvisos.Clear()
        rs.Close()
        rs = Me.BaseDatos.EjecutarPA("PLAN_PC_TIMER_AVISO_LST", args, CDebugItem.eTipoCodigo.ProcedimientoAlmacenado, "PLAN_PC_TIMER_AVISO_LST", 120)
        While Not rs.EOF
            Dim o As New cSysTimerAviso

            o.IdFormulario = rs.Campo("IdFormulario")
            o.FechaActualizado = rs.CampoFecha("FechaActualizado", Nothing)
            o.Titulo = rs.Campo("Titulo")
            o.IdBoton = rs.Campo("IdBoton")
            o.Visto = rs.Campo("Visto")
            _listaAvisos.Add(o)

            rs.MoveNext()
        End While
        rs.Close()
    End Sub
End Class

''' <summary>
''' Serializable holder for one alert row, filled column by column in Actualizar.
''' </summary>
<Serializable()> _
Public Class cSysTimerAviso

    Private _fechaActualizado As Date
    Private _idBoton As Integer
    Private _idFormulario As String
    Private _titulo As String
    Private _visto As Boolean

    Public Property IdBoton() As Integer
        Get
            Return _idBoton
        End Get
        Set(ByVal value As Integer)
            _idBoton = value
        End Set
    End Property

    Public Property IdFormulario() As String
        Get
            Return _idFormulario
        End Get
        Set(ByVal value As String)
            _idFormulario = value
        End Set
    End Property

    Public Property FechaActualizado() As Date
        Get
            Return _fechaActualizado
        End Get
        Set(ByVal value As Date)
            _fechaActualizado = value
        End Set
    End Property

    Public Property Titulo() As String
        Get
            Return _titulo
        End Get
        Set(ByVal value As String)
            _titulo = value
        End Set
    End Property

    Public Property Visto() As Boolean
        Get
            Return _visto
        End Get
        Set(ByVal value As Boolean)
            _visto = value
        End Set
    End Property
End Class
#End Region
