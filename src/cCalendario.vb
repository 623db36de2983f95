' Loads a calendar's filters, coloured days and events from stored procedures for a week-aligned
' date span. It keeps them in the Filtros collection and in the Dias and Eventos dictionaries
' keyed by date. CargarCalendarioXFecha or CargarCalendarioXYear compute the span, make sure
' filters are loaded, then call CargarDiasCalendarioFiltro, which records the span bounds. They
' then call CargarEventos, which reuses those bounds, so the days step must run first. Both data
' queries send the comma list of enabled filters built from Filtros, and the nested types carry
' the parsed colours, filter settings, styled days and events these loads produce.
Imports _Comunes

<System.Serializable()> _
Partial Public Class cCalendario
    Inherits cRepositorio
    ''' <summary>
    ''' Stored procedure names run through BaseDatos.EjecutarPA; each receives a dictionary of named
    ''' parameters built in the method that uses it.
    ''' </summary>
    Public Const SQLPROC_CARGARFILTROS As String = "PLAN_PC_CALENDARIO_CARGARFILTROS"
    Public Const SQLPROC_CARGARDIAS As String = "PLAN_PC_CALENDARIO_CARGARDIAS"
    Public Const SQLPROC_CARGAREVENTOS As String = "PLAN_PC_CALENDARIO_CARGAREVENTOS"
    Public Const SQLPROC_NUEVOEVENTO As String = "PLAN_PC_CALENDARIO_NUEVOEVENTO"
    Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
    End Sub


    ''' <summary>
    ''' Filter cache keyed by filter Id; Nothing means not loaded yet, which makes the Filtros
    ''' getter or the calendar loaders call CargarFiltros.
    ''' </summary>
    Public pFiltros As Collection = Nothing
    ''' <summary>
    ''' Events grouped by the user-local day they start on, each value a Collection of
    ''' cCalendarioEvento; rebuilt on every CargarEventos.
    ''' </summary>
    Public Eventos As IDictionary(Of DateTime, Collection)
    ''' <summary>
    ''' Styled days keyed by date without time, limited to the span held in the two fields below.
    ''' </summary>
    Public Dias As IDictionary(Of DateTime, cCalendarioFiltro_DiaFiltrado)

    ''' <summary>
    ''' Bounds of the last span given to CargarDiasCalendarioFiltro; CargarEventos filters by them
    ''' and CargarCalendarioXFecha compares against them to skip reloading.
    ''' </summary>
    Protected pFechaIncio_diasFiltrados As Date
    Protected pFechaFin_diasFiltrados As Date
    ''' <summary>
    ''' Month passed to CargarCalendarioXFecha, exposed as FechaInicio; the yearly load does not set
    ''' it.
    ''' </summary>
    Protected pFechaMes As Date

    Public ReadOnly Property FechaInicio() As Date
        Get
            Return pFechaMes
        End Get
    End Property
    Public ReadOnly Property Filtros() As Collection
        Get
            If pFiltros Is Nothing Then CargarFiltros()
            Return pFiltros
        End Get
    End Property

    ''' <summary>
    ''' Makes the next Filtros read or calendar load query the filters again.
    ''' </summary>
    Public Sub ReiniciaFiltros()
        pFiltros = Nothing
    End Sub

    Public Sub ReiniciaEventos()
        Eventos = Nothing
        Dias = Nothing
        ' Assigning Nothing to a Date gives Date.MinValue, so the stored end bound can no longer
        ' contain any span and the next CargarCalendarioXFecha reloads even without
        ' ForzarRefresco.
        pFechaIncio_diasFiltrados = Nothing
        pFechaFin_diasFiltrados = Nothing
        pFechaMes = Nothing
    End Sub

    Protected Sub CargarFiltros()
        Try
            ' The collection exists before the query, so if the procedure returns nothing or
            ' fails, pFiltros stays an empty or partial collection rather than Nothing and is not
            ' reloaded until ReiniciaFiltros.
            pFiltros = New Collection
            Dim Dic As New Generic.Dictionary(Of String, Object)
            Dic.Add("CONTRATO", MiCom.MiContratoId.ToString)
            Dic.Add("CALENDARIO", Me.Id)

            Dim sel As cSelect_ = BaseDatos.EjecutarPA(SQLPROC_CARGARFILTROS, Dic, CDebugItem.eTipoCodigo.Proc_Fichero)
            If sel Is Nothing Then Exit Sub
            While Not sel.EOF
                Dim filtro As New cCalendarioFiltro(MiCom)
                ' Rows that LoadXRow rejects are skipped; accepted filters get a back-reference to
                ' this calendar and are keyed by Id, so a repeated Id keeps the first row.
                If filtro.LoadXRow(sel) Then
                    filtro.MiCalendario = Me
                    If Not pFiltros.Contains(filtro.Id) Then pFiltros.Add(filtro, filtro.Id)
                End If
                sel.MoveNext()
            End While
        Catch ex As Exception : TrataError(ex, "CargarFiltros", "")
        End Try

    End Sub

    Public ReadOnly Property Filtros_Con_Permiso_Aniadir() As Collection
        Get
            ' Built fresh on each read from the filters that allow adding events, keyed by Id like
            ' Filtros.
            Dim Resultado As New Collection
            For Each it As cCalendarioFiltro In Filtros
                If it.PermiteAniadirEventos Then If Not Resultado.Contains(it.Id) Then Resultado.Add(it, it.Id)
            Next
            Return Resultado
        End Get

    End Property

    Public Sub CargarCalendarioXYear(ByVal Year As Integer, ByVal ForzarRefresco As Boolean)
        Dim D_ini As Object = New Date(Year, 1, 1)
        Dim D_fin As New Date(Year, 12, 31)

        ' Backs up to the Monday of the week holding 1 January and then one more day; for 2024, 1
        ' January is a Monday (1), the offset is 1-1-1 = -1 and Inicio is 31 December 2023.
        Dim Inicio As Date = D_ini.AddDays(IIf(D_ini.DayOfWeek = DayOfWeek.Sunday, -6, 1 - D_ini.DayOfWeek) - 1)
        ' Moves forward to the Sunday closing the week of 31 December plus one day; for 2024, 31
        ' December is a Tuesday (2), 7-2+1 = 6 and Fin is 6 January 2025.
        Dim Fin As Date = D_fin.AddDays((IIf(D_fin.DayOfWeek = DayOfWeek.Sunday, 0, 7 - D_fin.DayOfWeek)) + 1)


        Dias = New Generic.Dictionary(Of DateTime, cCalendarioFiltro_DiaFiltrado)

        ' Filters must exist before the day and event queries because both send the enabled-filter
        ' list.
        If pFiltros Is Nothing Then CargarFiltros()

        ' Days first: this call stores the span bounds that CargarEventos then reads.
        CargarDiasCalendarioFiltro(Inicio, Fin, True)
        CargarEventos()

    End Sub

    Public Sub CargarCalendarioXFecha(ByVal FechaMes As Date, ByVal ForzarRefresco As Boolean)
        Try
            ' Stored before the cache check, so FechaInicio reports the requested month even when
            ' no reload happens.
            pFechaMes = FechaMes
            Dim D_ini As Object = New Date(FechaMes.Year, FechaMes.Month, 1)
            ' First day of the next month minus one day gives the month's last day, e.g. 31 for
            ' March 2024.
            Dim D_fin As Date = D_ini.AddMonths(1)
            D_fin = New Date(D_fin.Year, D_fin.Month, 1)
            D_fin = D_fin.AddDays(-1)

            ' Extends to a Monday-to-Sunday grid: DayOfWeek counts Sunday as 0, so Sunday steps
            ' back six days and other days step back DayOfWeek-1. For March 2024, 1 March is a
            ' Friday (5), giving 1-5 = -4 and Inicio 26 February; 31 March is a Sunday, so Fin
            ' stays 31 March.
            Dim Inicio As Date = D_ini.AddDays(IIf(D_ini.DayOfWeek = DayOfWeek.Sunday, -6, 1 - D_ini.DayOfWeek))
            Dim Fin As Date = D_fin.AddDays(IIf(D_fin.DayOfWeek = DayOfWeek.Sunday, 0, 7 - D_fin.DayOfWeek))


            ' Skips all queries when the grid fits inside the span already loaded, no refresh is
            ' forced and filters are loaded, so moving between months inside that span costs no
            ' database call.
            If Inicio >= pFechaIncio_diasFiltrados And Fin <= pFechaFin_diasFiltrados And Not ForzarRefresco And pFiltros IsNot Nothing Then Exit Sub

            Dias = New Generic.Dictionary(Of DateTime, cCalendarioFiltro_DiaFiltrado)

            If pFiltros Is Nothing Then CargarFiltros()

            CargarDiasCalendarioFiltro(Inicio, Fin, True)
            CargarEventos()

        Catch ex As Exception : TrataError(ex, "CargarCalendario", "")
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds Dias for the given span and records its bounds, which CargarEventos and the month
    ''' cache check rely on.
    ''' </summary>
    Public Sub CargarDiasCalendarioFiltro(ByVal FechaInicioDiasfiltrados As Date, ByVal FechaFinDiasfiltrados As Date, ByVal ForzarRefresco As Boolean)
        Try
            Dias = New Generic.Dictionary(Of DateTime, cCalendarioFiltro_DiaFiltrado)
            pFechaIncio_diasFiltrados = FechaInicioDiasfiltrados
            pFechaFin_diasFiltrados = FechaFinDiasfiltrados


            Dim Dic As New Generic.Dictionary(Of String, Object)
            Dic.Add("CONTRATO", MiCom.MiContratoId.ToString)
            Dic.Add("CALENDARIO", Me.Id)
            Dic.Add("FILTROS", Me.strListaIdFiltrosHabilitados)
            ' The query range is widened by one day on each side and sent as yyyyMMdd text, e.g.
            ' 26 February to 31 March 2024 sends 20240225 and 20240401; rows outside the exact
            ' span are dropped below.
            Dic.Add("FECHAINICIO", pFechaIncio_diasFiltrados.AddDays(-1).ToString("yyyyMMdd"))
            Dic.Add("FECHAFIN", pFechaFin_diasFiltrados.AddDays(1).ToString("yyyyMMdd"))

            Dim sel As cSelect_ = BaseDatos.EjecutarPA(SQLPROC_CARGARDIAS, Dic, CDebugItem.eTipoCodigo.Proc_Fichero)
            If sel Is Nothing Then Exit Sub
            While Not sel.EOF
                ' A row that fails to convert is skipped silently so one bad row does not stop the
                ' remaining days.
                Try
                    Dim f As New cALVAVEXFechaHora(sel.Campo(0))
                    Dim strColor As String = sel.CampoSiExiste(1, Nothing).ToString
                    Dim strToolTip As String = sel.CampoSiExiste(2, String.Empty)

                    If Not f.IsNothing Then
                        ' Truncating drops the time so the key is the plain date; assigning
                        ' through Item lets a later row for the same day replace an earlier one
                        ' instead of throwing.
                        f = New cALVAVEXFechaHora(f.Truncar)
                        If f.Fecha >= pFechaIncio_diasFiltrados And f.Fecha <= pFechaFin_diasFiltrados Then
                            Dim Dia As New cCalendarioFiltro_DiaFiltrado(MiCom, New cALVAVEXFecha(f.Fecha), strColor, strToolTip)
                            Dias.Item(f.Fecha) = Dia
                        End If

                    End If
                Catch ex As Exception

                End Try
                sel.MoveNext()
            End While
        Catch ex As Exception : TrataError(ex, "CargarDiasCalendarioFiltro", "")
        End Try

    End Sub

    ''' <summary>
    ''' Comma-separated Ids of filters not marked Deshabilitado, read through Filtros so it may
    ''' trigger a filter load. Each Id gets a leading comma and the first one is cut: enabled A and
    ''' B give ",A,B" then "A,B"; no enabled filters give an empty string.
    ''' </summary>
    Public ReadOnly Property strListaIdFiltrosHabilitados() As String
        Get
            Dim Result As String = String.Empty
            For Each it As cCalendarioFiltro In Filtros
                If Not it.Deshabilitado Then
                    Result += "," & it.Id
                End If
            Next
            If Result.Length > 0 Then
                Result = Result.Substring(1, Result.Length - 1)
            Else : Result = String.Empty
            End If
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' Must run after CargarDiasCalendarioFiltro, since the query range and the per-day check both
    ''' come from the span bounds that call stores.
    ''' </summary>
    Public Sub CargarEventos()
        Try

            Eventos = New Generic.Dictionary(Of DateTime, Collection)

            Dim Dic As New Generic.Dictionary(Of String, Object)
            Dic.Add("CONTRATO", MiCom.MiContratoId.ToString)
            Dic.Add("CALENDARIO", Me.Id)
            Dic.Add("FILTROS", Me.strListaIdFiltrosHabilitados)
            Dic.Add("FECHAINICIO", pFechaIncio_diasFiltrados.AddDays(-1).ToString("yyyyMMdd"))
            Dic.Add("FECHAFIN", pFechaFin_diasFiltrados.AddDays(1).ToString("yyyyMMdd"))
            'TENIENDO EN CUENTA TIMEZONES

            Dim sel As cSelect_ = BaseDatos.EjecutarPA(SQLPROC_CARGAREVENTOS, Dic, CDebugItem.eTipoCodigo.Proc_Fichero)
            If sel Is Nothing Then Exit Sub
            While Not sel.EOF

                Dim f_ini As New cALVAVEXFechaHora(sel.Campo(0))
                ' Start times are converted from the system time zone to the employee's zone
                ' before truncation, so an event is filed under the user's local day, which can
                ' differ from the stored day near midnight.
                f_ini = cTimeZoneInfo.TimezoneSistema_A_TimeZoneUsuario(f_ini, MiCom.MiEmpleadoObject.TimeZone)

                If Not f_ini.IsNothing Then
                    Dim dia As Date = f_ini.Truncar
                    If dia >= pFechaIncio_diasFiltrados And dia <= pFechaFin_diasFiltrados Then
                        Dim f_fin As New cALVAVEXFechaHora(sel.Campo(1))
                        f_fin = cTimeZoneInfo.TimezoneSistema_A_TimeZoneUsuario(f_fin, MiCom.MiEmpleadoObject.TimeZone)
                        Dim Titulo As String = sel.CampoSiExiste(2, String.Empty)
                        Dim Descripcion As String = sel.CampoSiExiste(3, String.Empty)
                        Dim strColor As String = sel.CampoSiExiste(4, String.Empty)
                        Dim Evento As String = sel.CampoSiExiste(5, String.Empty)
                        Dim ToolTip As String = sel.CampoSiExiste(6, String.Empty)

                        ' The per-day Collection is created on that day's first event; later
                        ' events are appended in row order.
                        If Not Eventos.Keys.Contains(dia) Then Eventos.Add(dia, New Collection)
                        Dim c As Collection = Eventos(dia)
                        Dim e As New cCalendarioEvento(MiCom)
                        e.Fecha = f_ini.Fecha
                        ' An empty end leaves Fechafin at its default, which cCalendarioEvento
                        ' treats as having no duration.
                        If Not f_fin.IsNothing Then e.Fechafin = f_fin.Fecha
                        ' Title, description and tooltip pass through MiCom.GetWord; the colour is
                        ' parsed from the pipe string by cColor.
                        e.Titulo = MiCom.GetWord(Titulo, Nothing)
                        e.Descripcion = MiCom.GetWord(Descripcion, Nothing)
                        e.Color = New cColor(strColor)
                        e.Evento = Evento
                        e.Tooltip = MiCom.GetWord(ToolTip, Nothing)
                        c.Add(e)

                    End If
                End If
                sel.MoveNext()
            End While
        Catch ex As Exception : TrataError(ex, "CargarEventos", "")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the new-event procedure for one filter with the date strings passed through untouched
    ''' and wraps the rows in cCalculoAccionResultados; returns Nothing when the procedure yields no
    ''' result or an exception is reported.
    ''' </summary>
    Public Function EjecutarAccionSelect(ByVal StrFHini As String, ByVal StrFHfin As String, ByVal Filtro As String) As cCalculoAccionResultados
        Try
            Dim Dic As New Generic.Dictionary(Of String, Object)
            Dic.Add("CONTRATO", MiCom.MiContratoId.ToString)
            Dic.Add("CALENDARIO", Me.Id)
            Dic.Add("FILTRO", Filtro)
            Dic.Add("FECHAINICIO", StrFHini)
            Dic.Add("FECHAFIN", StrFHfin)

            Dim sel As cSelect_ = BaseDatos.EjecutarPA(SQLPROC_NUEVOEVENTO, Dic, CDebugItem.eTipoCodigo.Proc_Fichero)
            If sel Is Nothing Then Return Nothing
            Return New cCalculoAccionResultados(MiCom.BaseDatos, sel)
        Catch ex As Exception
            TrataError(ex.Message, "EjecutarAccionSelect", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Colour set parsed from a pipe string or given part by part; missing parts stay empty
    ''' strings.
    ''' </summary>
    <System.Serializable()> _
    Public Class cColor
        Public RGBFondo As String = String.Empty
        Public RGBBorde As String = String.Empty
        Public RGBTexto As String = String.Empty
        Public CssClass As String = String.Empty

        Public Sub New(ByVal PipeString As String)
            ' Parts are read in the order background, text, border, CSS class; e.g. "FF0000|
            ' 00FF00||evt" gives #FF0000, #00FF00, an empty border and class evt. The
            ' four-argument constructor takes border before text instead.
            Dim c() As String = PipeString.Split("|"c)
            If c.Length > 0 Then Me.RGBFondo = RGBsharp(c(0))
            If c.Length > 1 Then Me.RGBTexto = RGBsharp(c(1))
            If c.Length > 2 Then Me.RGBBorde = RGBsharp(c(2))
            If c.Length > 3 Then Me.CssClass = c(3)

        End Sub

        ''' <summary>
        ''' Trims the code and prefixes # unless it is empty or already has one, so "abc" and "#abc"
        ''' both become "#abc".
        ''' </summary>
        Protected Function RGBsharp(ByVal Code As String) As String
            Code = Code.Trim
            If Code = String.Empty Then Return Code
            If Not Code.StartsWith("#") Then Code = "#" & Code
            Return Code
        End Function

        Public ReadOnly Property isNull() As Boolean
            Get
                ' True only when all four parts are null by cUtilCadena.IsNull.
                Return cUtilCadena.IsNull(Me.CssClass) And cUtilCadena.IsNull(Me.RGBFondo) And cUtilCadena.IsNull(Me.RGBTexto) And cUtilCadena.IsNull(Me.RGBBorde)
            End Get

        End Property

        Public Sub New(ByVal aRGBFondo As String, ByVal aRGBBorde As String, ByVal aRGBTexto As String, ByVal aCssClass As String)
            Me.RGBFondo = aRGBFondo
            Me.RGBTexto = aRGBTexto
            Me.RGBBorde = aRGBBorde
            Me.CssClass = aCssClass
        End Sub
    End Class

    Public Class cColorCalendario
        Public Id As String = String.Empty
        Public RGBFondo As String = String.Empty
        Public RGBColor As String = String.Empty
        Public Style As String = String.Empty

    End Class

End Class

<System.Serializable()> _
Public Class cCalendarioFiltro
    Inherits cClaseBaseConCCom

    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
    End Sub

    Protected pId As String = String.Empty
    Public Nombre As String = String.Empty
    Public Descripcion As String = String.Empty

    Public FechaInicioFiltro As Date
    Public FechaFinFiltro As Date
    Protected pDeshabilitado As Boolean = False
    Public Bloqueado As Boolean = False


    Public ReadOnly Property Id() As String
        Get
            Return pId
        End Get

    End Property

    ''' <summary>
    ''' True only when both the Id and the name are non-null by cUtilCadena.IsNull.
    ''' </summary>
    Public ReadOnly Property OK() As Boolean
        Get
            Return Not (cUtilCadena.IsNull(pId) Or cUtilCadena.IsNull(Nombre))
        End Get

    End Property

    Public MiCalendario As cCalendario = Nothing
    Public Color As cCalendario.cColor = Nothing

    ''' <summary>
    ''' Disabled filters are left out of strListaIdFiltrosHabilitados and so out of the day and
    ''' event queries.
    ''' </summary>
    Public Property Deshabilitado() As Boolean
        Get
            Return pDeshabilitado
        End Get

        Set(ByVal value As Boolean)
            pDeshabilitado = value
        End Set
    End Property

    Public PermiteAniadirEventos As Boolean = False
    Public PermiteBorrarEventos As Boolean = False
    Public PermiteEditarEventos As Boolean = False

    ''' <summary>
    ''' Maps the current row: column 0 Id, 1 name, 2 description, 3 pipe colour string, 4 Bloqueado,
    ''' 5 Deshabilitado, 6 PermiteAniadirEventos. Does not advance the cursor; the caller calls
    ''' MoveNext. Returns False at end of data or when a column read throws.
    ''' </summary>
    Public Function LoadXRow(ByRef sel As _Comunes.cSelect_) As Object

        Try
            If sel.EOF Then Return False


            pId = sel.Campo(0).ToString
            Nombre = sel.CampoSiExiste(1, Nothing).ToString
            Descripcion = sel.CampoSiExiste(2, Nothing).ToString
            Color = New cCalendario.cColor(sel.CampoSiExiste(3, Nothing).ToString)
            Bloqueado = sel.CampoBoolSiExiste(4, False)
            Me.pDeshabilitado = CBool(sel.CampoBoolSiExiste(5, False))
            Me.PermiteAniadirEventos = sel.CampoBoolSiExiste(6, False)

            Return True
        Catch ex As Exception : TrataError(ex, "LoadXRow", "")
            Return False
        End Try

    End Function

End Class

''' <summary>
''' One styled day from the days procedure: its date, its colour parsed with the cColor pipe format,
''' and its tooltip.
''' </summary>
<System.Serializable()> _
Public Class cCalendarioFiltro_DiaFiltrado
    Inherits cClaseBaseConCCom


    Public Fecha As New cALVAVEXFecha
    Public Color As cCalendario.cColor = Nothing
    Public Tooltip As String = ""

    Sub New(ByVal aCom As cComunArea, ByVal aFecha As cALVAVEXFecha, ByVal aStrcolor As String, ByVal aTooltip As String)
        MyBase.New(aCom)
        Me.Fecha = aFecha
        Me.Color = New cCalendario.cColor(aStrcolor)
        Me.Tooltip = aTooltip
    End Sub

End Class

<System.Serializable()> _
Public Class cCalendarioEvento
    Inherits cClaseBaseConCCom

    Sub New(ByVal acom As cComunArea)
        MyBase.New(acom)
    End Sub
    Public Fecha As Date
    Public Fechafin As Date
    Public Titulo As String = String.Empty
    Public Descripcion As String = String.Empty
    Public Tooltip As String = String.Empty
    Public Evento As String = String.Empty
    Public Color As cCalendario.cColor = Nothing

    ''' <summary>
    ''' Compares calendar days only: a start of 5 March 2024 23:00 and an end of 6 March 01:00 give
    ''' 20240306 &gt; 20240305, so the event counts as long; an unset end (year 1) gives False.
    ''' </summary>
    Public ReadOnly Property LongEvent() As Boolean
        Get
            Return Val(Fechafin.ToString("yyyyMMdd")) > Val(Fecha.ToString("yyyyMMdd"))
        End Get
    End Property

    ''' <summary>
    ''' False when the end is empty by cALVAVEXFecha; otherwise True when any start or end hour or
    ''' minute is non-zero, so an event running midnight to midnight is treated as whole-day.
    ''' </summary>
    Public ReadOnly Property TenerEncuentaLaDuracion() As Boolean
        Get
            If New cALVAVEXFecha(Fechafin).IsNothing Then Return False
            Return Fecha.Hour > 0 Or Fecha.Minute > 0 Or Fechafin.Hour > 0 Or Fechafin.Minute > 0

        End Get
    End Property

End Class
