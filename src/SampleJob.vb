''' <summary>
''' Sample WebBackgrounder job that waits ten seconds and then reads state from the shared
''' cComunArea.
''' </summary>
Public Class SampleJob
    Inherits WebBackgrounder.Job
    Implements IDisposable

    Protected micom As cComunArea
    Protected miTask As System.Threading.Tasks.Task
    Protected miCts As System.Threading.CancellationTokenSource

    Public Sub New(interval As TimeSpan, timeout As TimeSpan, aCom As cComunArea)
        MyBase.New("Sample Job", interval, timeout)
        micom = aCom
    End Sub

    Public Overrides Function Execute() As System.Threading.Tasks.Task
        miCts = New System.Threading.CancellationTokenSource
        ' The task is created unstarted and aAction never checks the token, so cancelling only has
        ' an effect before the task starts.
        miTask = New System.Threading.Tasks.Task(AddressOf Me.aAction, miCts.Token)
        Return miTask

    End Function

    Public Sub aAction()

        Dim n1 As Integer = 1

        System.Threading.Thread.Sleep(10 * 1000)
        Dim n2 As Integer = 2
        Dim Estado = micom.BaseDatos.Estado
        Dim nombre = micom.MiEmpleadoObject.NombreCompleto
        Dim ahora = micom.BaseDatos.Now
        ' This is read from inside the task's own action, so the task reports Running here.
        Dim a = miTask.IsCompleted
        Dim b = miTask.IsFaulted
        Dim c = miTask.IsCanceled
        Dim e = miTask.Status

        Finalize()
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Para detectar llamadas redundantes

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' miTask is Nothing until Execute has run, so its state is only read once it exists.
            Dim Estado = micom.BaseDatos.Estado
            Dim nombre = micom.MiEmpleadoObject.NombreCompleto
            Dim ahora = micom.BaseDatos.Now
            If miTask IsNot Nothing Then
                Dim a = miTask.IsCompleted
                Dim b = miTask.IsFaulted
                Dim c = miTask.IsCanceled
                Dim e = miTask.Status
            End If


        End If
        Me.disposedValue = True
    End Sub

    ' Visual Basic agregó este código para implementar correctamente el patrón descartable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' No cambie este código. Coloque el código de limpieza en Dispose(disposing As Boolean).
        Dispose(True)
    End Sub
#End Region

End Class
