Namespace _Comunes

    ''' <summary>
    ''' A time zone of the system (System.TimeZoneInfo) under the id that the catalog
    ''' (CATALOGTIMEZONE.TIMEZONEID, USUARIO.TIMEZONE) or the settings give, matched without
    ''' regard to case. Stored dates are in the system zone (LocalTimeZoneInfo); they are shown
    ''' in the user's zone by going through UTC.
    ''' </summary>
    <Serializable()>
    Public Class cTimeZoneInfo

        Protected pZona As TimeZoneInfo
        Protected pId As String

        ''' <summary>The zone's name for people; Create sets the system's display name.</summary>
        Public Property Descripcion() As String

        Protected Sub New(ByVal aId As String, ByVal aZona As TimeZoneInfo)
            pId = aId
            pZona = aZona
            Descripcion = aZona.DisplayName
        End Sub

        ''' <summary>The id as Create was given it, trimmed and in lower case.</summary>
        Public ReadOnly Property Id() As String
            Get
                Return pId
            End Get
        End Property

        ''' <summary>
        ''' Finds the zone by its id, whatever its case. An unknown id throws
        ''' TimeZoneNotFoundException; Nothing throws ArgumentNullException.
        ''' </summary>
        Public Shared Function Create(ByVal aId As String) As cTimeZoneInfo
            If aId Is Nothing Then Throw New ArgumentNullException("aId")
            aId = aId.Trim
            If String.Equals(aId, TimeZoneInfo.Local.Id, StringComparison.OrdinalIgnoreCase) Then
                Return New cTimeZoneInfo(aId.ToLower, TimeZoneInfo.Local)
            End If
            For Each Zona As TimeZoneInfo In TimeZoneInfo.GetSystemTimeZones
                If String.Equals(aId, Zona.Id, StringComparison.OrdinalIgnoreCase) Then Return New cTimeZoneInfo(aId.ToLower, Zona)
            Next
            Return New cTimeZoneInfo(aId.ToLower, TimeZoneInfo.FindSystemTimeZoneById(aId))
        End Function

        ''' <summary>The zone of the server, in which the stored dates are.</summary>
        Public Shared ReadOnly Property LocalTimeZoneInfo() As cTimeZoneInfo
            Get
                Return New cTimeZoneInfo(LocalTimeZoneId.ToLower, TimeZoneInfo.Local)
            End Get
        End Property

        Public Shared ReadOnly Property LocalTimeZoneId() As String
            Get
                Return TimeZoneInfo.Local.Id
            End Get
        End Property

        ''' <summary>The time in this zone of a UTC time.</summary>
        Public Function ConvertUTCToTimeZoneDate(ByVal aFechaUTC As Date) As Date
            Return TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(aFechaUTC, DateTimeKind.Utc), pZona)
        End Function

        ''' <summary>
        ''' The UTC time of a time read in this zone. A time skipped by a change to summer time
        ''' is read with the standard offset.
        ''' </summary>
        Public Function ConvertTimeZoneDateToUTC(ByVal aFecha As Date) As Date
            Dim Fecha As Date = DateTime.SpecifyKind(aFecha, DateTimeKind.Unspecified)
            Return DateTime.SpecifyKind(Fecha - pZona.GetUtcOffset(Fecha), DateTimeKind.Utc)
        End Function

        ''' <summary>
        ''' Moves a stored date (system zone) to the user's zone. An empty date, or no user zone,
        ''' gives the date back as it came.
        ''' </summary>
        Public Shared Function TimezoneSistema_A_TimeZoneUsuario(ByVal aFecha As cALVAVEXFechaHora, ByVal aZonaUsuario As cTimeZoneInfo) As cALVAVEXFechaHora
            If aFecha Is Nothing OrElse aFecha.IsNothing OrElse aZonaUsuario Is Nothing Then Return aFecha
            Return New cALVAVEXFechaHora(aZonaUsuario.ConvertUTCToTimeZoneDate(LocalTimeZoneInfo.ConvertTimeZoneDateToUTC(aFecha.Fecha)))
        End Function

    End Class

End Namespace
