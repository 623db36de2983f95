Imports _Comunes

''' <summary>
''' The date rules that the jobs rest on: the stamps kept in the database, the day-first text,
''' date arithmetic, time lengths and time zones.
''' </summary>
Public Class FechasTests

    ''' <summary>
    ''' Stamps are read by their digit count (HHmm, yyyyMMdd, yyyyMMddHHmm, yyyyMMddHHmmss) and
    ''' written back the same; 0, DBNull and empty text are the empty date.
    ''' </summary>
    <Fact>
    Public Sub SelloDeBaseDeDatos_IdaYVuelta()
        Assert.Equal("20240305", New cALVAVEXFecha(20240305).ToString("yyyyMMdd"))
        Assert.Equal("202403050930", New cALVAVEXFechaHora(202403050930D).ToString("yyyyMMddHHmm"))
        Assert.Equal("20240305093015", New cALVAVEXFechaHoraSegundos("20240305093015").ToString("yyyyMMddHHmmss"))
        Assert.Equal(930, CInt(New cALVAVEXHora(930).ToString("HHmm")))
        Assert.True(New cALVAVEXFecha(0).IsNothing)
        Assert.True(cALVAVEXFechaBase.IsNothingOrNull(New cALVAVEXFecha(DBNull.Value)))
        Assert.Equal("", New cALVAVEXFecha("", "dd/MM/yyyy").ToString("yyyyMMdd"))
    End Sub

    ''' <summary>Text is read day first with the given format, with or without the time.</summary>
    <Fact>
    Public Sub Texto_DiaPrimero()
        Dim F As New cALVAVEXFecha("05/03/2024 14:45", "dd/MM/yyyy", Nothing)
        Assert.Equal(5, F.Dia)
        Assert.Equal(3, F.Mes)
        Assert.Equal(2024, F.Anio)
        Assert.Equal(14, F.Hora)
        Assert.Equal(45, F.Minuto)
        Assert.True(New cALVAVEXFecha("31/02/2024", "dd/MM/yyyy").IsNothing)
    End Sub

    ''' <summary>Adding time crosses month, leap day and year ends; Truncar keeps the day.</summary>
    <Fact>
    Public Sub Aritmetica_CruzaFinDeMesYAnio()
        Dim Nochevieja As New cALVAVEXFecha(202312312330L)
        Assert.Equal("202401010100", New cALVAVEXFecha(Nochevieja.Fecha.AddMinutes(90)).ToString("yyyyMMddHHmm"))
        Dim Caducidad As New cALVAVEXTimeSpan("P1DT4H")
        Assert.Equal("202402290400", New cALVAVEXFecha(New cALVAVEXFecha(20240228).Fecha + Caducidad.TimeSpan).ToString("yyyyMMddHHmm"))
        Assert.Equal("202303010400", New cALVAVEXFecha(New cALVAVEXFecha(20230228).Fecha + Caducidad.TimeSpan).ToString("yyyyMMddHHmm"))
        Nochevieja.Hora = 9
        Nochevieja.Minuto = 5
        Assert.Equal("202312310905", Nochevieja.ToString("yyyyMMddHHmm"))
        Assert.Equal(New Date(2023, 12, 31), Nochevieja.Truncar)
    End Sub

    ''' <summary>Time lengths are XML durations; the zero length is empty.</summary>
    <Fact>
    Public Sub TimeSpan_FormaXML()
        Assert.Equal(New TimeSpan(1, 4, 0, 0), New cALVAVEXTimeSpan("P1DT4H").TimeSpan)
        Assert.Equal("P31DT2H", New cALVAVEXTimeSpan(0, 1, 1, 2, 0, 0).ToXML)
        Assert.True(New cALVAVEXTimeSpan(0, 0, 0, 0, 0, 0).IsNothing)
        Assert.True(New cALVAVEXTimeSpan("").IsNothing)
    End Sub

    ''' <summary>
    ''' A zone found by its lower-case id converts to UTC and back, with summer time; the
    ''' system zone to user zone move goes through UTC.
    ''' </summary>
    <Fact>
    Public Sub ZonaHoraria_IdaYVueltaPorUTC()
        Dim Madrid As cTimeZoneInfo = cTimeZoneInfo.Create("europe/madrid")
        Assert.Equal("europe/madrid", Madrid.Id)
        Assert.Equal(New Date(2024, 1, 15, 9, 0, 0), Madrid.ConvertTimeZoneDateToUTC(New Date(2024, 1, 15, 10, 0, 0)))
        Assert.Equal(New Date(2024, 7, 15, 8, 0, 0), Madrid.ConvertTimeZoneDateToUTC(New Date(2024, 7, 15, 10, 0, 0)))
        Assert.Equal(New Date(2024, 7, 15, 10, 0, 0), Madrid.ConvertUTCToTimeZoneDate(New Date(2024, 7, 15, 8, 0, 0)))
        Dim Sistema As New Date(2024, 7, 15, 12, 0, 0)
        Dim Esperada As Date = TimeZoneInfo.ConvertTime(Sistema, TimeZoneInfo.Local, TimeZoneInfo.FindSystemTimeZoneById("Europe/Madrid"))
        Assert.Equal(Esperada, cTimeZoneInfo.TimezoneSistema_A_TimeZoneUsuario(New cALVAVEXFechaHora(Sistema), Madrid).Fecha)
    End Sub

End Class
