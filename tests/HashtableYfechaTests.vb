Imports _Apunte

Public Class HashtableYfechaTests
    <Fact>
    Public Sub ExpiraSegunSuVidaEnMinutos()
        ' A life of zero minutes counts as expired at once.
        Assert.True(New cHashtableYfecha(0).HaExpirado())
        Dim Cache As New cHashtableYfecha(30)
        Assert.False(Cache.HaExpirado())
        ' Moving Fecha 31 minutes back passes the 30-minute life.
        Cache.Fecha = Now.AddMinutes(-31)
        Assert.True(Cache.HaExpirado())
    End Sub
End Class
