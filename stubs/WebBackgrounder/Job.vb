' Stand-in for WebBackgrounder.Job of the WebBackgrounder library (not served by NuGet here): the
' base class of a background job.
Namespace WebBackgrounder

    ''' <summary>
    ''' A job that a JobManager runs every Interval. Execute returns the work as a Task, started
    ''' or not: the JobManager starts a task that is not started and waits up to Timeout for it.
    ''' </summary>
    Public MustInherit Class Job

        Private ReadOnly pNombre As String
        Private ReadOnly pIntervalo As TimeSpan
        Private ReadOnly pTimeout As TimeSpan

        Protected Sub New(name As String, interval As TimeSpan, timeout As TimeSpan)
            If String.IsNullOrEmpty(name) Then Throw New ArgumentException("A job needs a name", NameOf(name))
            If interval <= TimeSpan.Zero Then Throw New ArgumentOutOfRangeException(NameOf(interval), "The interval must be positive")
            pNombre = name
            pIntervalo = interval
            pTimeout = timeout
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return pNombre
            End Get
        End Property

        Public ReadOnly Property Interval As TimeSpan
            Get
                Return pIntervalo
            End Get
        End Property

        Public ReadOnly Property Timeout As TimeSpan
            Get
                Return pTimeout
            End Get
        End Property

        Public MustOverride Function Execute() As Task

    End Class

End Namespace
