' Stand-in for WebBackgrounder.JobManager of the WebBackgrounder library (not served by NuGet
' here): what the host of a real deployment does, running each job on its interval.
Namespace WebBackgrounder

    ''' <summary>
    ''' Runs its jobs on one background thread, one at a time: each job first runs one Interval
    ''' after Start and then one Interval after its last run ended. A run calls Execute, starts the
    ''' task if it is not started and waits up to the job's Timeout; a task still running then is
    ''' left to finish on its own and the next runs go on. A job that throws or whose task fails is
    ''' reported to the error handler (when given) and keeps its schedule.
    ''' </summary>
    Public Class JobManager

        Private ReadOnly pTrabajos As List(Of Job)
        Private ReadOnly pAlFallar As Action(Of Job, Exception)
        Private ReadOnly pParar As New ManualResetEvent(False)
        Private pHilo As Thread

        Public Sub New(jobs As IEnumerable(Of Job), Optional onError As Action(Of Job, Exception) = Nothing)
            pTrabajos = jobs.ToList()
            pAlFallar = onError
        End Sub

        Public Sub Start()
            If pHilo IsNot Nothing Then Return
            pParar.Reset()
            pHilo = New Thread(AddressOf Bucle) With {.IsBackground = True, .Name = "JobManager"}
            pHilo.Start()
        End Sub

        ''' <summary>
        ''' No job starts after Stop. Waits for the run under way, up to its job's Timeout.
        ''' </summary>
        Public Sub [Stop]()
            If pHilo Is Nothing Then Return
            pParar.Set()
            pHilo.Join()
            pHilo = Nothing
        End Sub

        Private Sub Bucle()
            Dim siguiente = pTrabajos.ToDictionary(Function(j) j, Function(j) DateTime.UtcNow + j.Interval)
            While pTrabajos.Count > 0
                Dim trabajo As Job = siguiente.OrderBy(Function(p) p.Value).First().Key
                Dim espera As TimeSpan = siguiente(trabajo) - DateTime.UtcNow
                If pParar.WaitOne(If(espera > TimeSpan.Zero, espera, TimeSpan.Zero)) Then Return
                Ejecutar(trabajo)
                siguiente(trabajo) = DateTime.UtcNow + trabajo.Interval
            End While
            pParar.WaitOne()
        End Sub

        Private Sub Ejecutar(trabajo As Job)
            Try
                Dim tarea As Task = trabajo.Execute()
                If tarea Is Nothing Then Return
                If tarea.Status = TaskStatus.Created Then tarea.Start()
                If tarea.Wait(trabajo.Timeout) Then Return
                ' Still running after the timeout: its failure, if it comes, is still reported.
                tarea.ContinueWith(Sub(t) Informar(trabajo, t.Exception), TaskContinuationOptions.OnlyOnFaulted)
            Catch ex As Exception
                Informar(trabajo, ex)
            End Try
        End Sub

        Private Sub Informar(trabajo As Job, ex As Exception)
            If TypeOf ex Is AggregateException AndAlso ex.InnerException IsNot Nothing Then ex = ex.InnerException
            If pAlFallar IsNot Nothing Then pAlFallar(trabajo, ex)
        End Sub

    End Class

End Namespace
