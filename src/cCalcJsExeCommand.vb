' Runs an external program as a child process and logs each step as a trace entry through the
' shared common area. It quotes arguments, can run under other Windows credentials, can capture
' standard output and applies a timeout. Callers set command, arguments, WorkingPath, timeout,
' redirectOutput and optionally credential, then call start. After start, Output and
' standardOutput hold the captured text, and MsjError holds the timeout or exception message.
Imports _Comunes
Imports _Comunes.cUtilCadena
Imports System.IO

Public Class cCalcJsExeCommand
  Inherits cClaseBaseConCCom

#Region "Ctor"

  Public Sub New(ByVal aCom As cComunArea)
    MyBase.New(aCom)
  End Sub

#End Region

#Region "Atributos"

  Protected pCommand As String = String.Empty
  Public Property command As String
    Get
      Return pCommand
    End Get
    Set(ByVal value As String)
      pCommand = value
    End Set
  End Property

  ''' <summary>
  ''' In start, each item is converted with ToString and trimmed, and Nothing items are skipped.
  ''' </summary>
  Protected pArguments As New List(Of Object)
  Public Property arguments As List(Of Object)
    Get
      Return pArguments
    End Get
    Set(ByVal value As List(Of Object))
      pArguments = value
    End Set
  End Property

  Protected pWorkingPath As String = String.Empty
  Public Property WorkingPath As String
    Get
      Return pWorkingPath
    End Get
    Set(ByVal value As String)
      pWorkingPath = value
    End Set
  End Property


  ''' <summary>
  ''' The value is in milliseconds, and 60000 is one minute. Zero or less means start waits with no
  ''' limit. The property is Long but the field is Integer, so values outside the Integer range fail
  ''' when converted in the setter.
  ''' </summary>
  Protected pTimeout As Integer = 60000
  Public Property timeout As Long
    Get
      Return pTimeout
    End Get
    Set(ByVal value As Long)
      pTimeout = value
    End Set
  End Property

  Protected pOutput As String = String.Empty
  Public ReadOnly Property standardOutput As String
    Get
      Return pOutput
    End Get
  End Property

  Public ReadOnly Property Output As String
    Get
      Return pOutput
    End Get
  End Property

  Protected pMsjError As String = String.Empty
  Public ReadOnly Property MsjError As String
    Get
      Return pMsjError
    End Get
  End Property

#End Region

  Protected pRedirectOutput As Boolean = True
  Public Property redirectOutput As Boolean
    Get
      Return pRedirectOutput
    End Get
    Set(ByVal value As Boolean)
      pRedirectOutput = value
    End Set
  End Property

  Protected pUser As String = String.Empty
  Protected pPassword As New Security.SecureString
  Protected pPasswordTRAZA As String = String.Empty
  Public Sub credential(ByVal aDomain As String, ByVal aUser As String, ByVal aPassword As String)
    pUser = IIf(IsNull(aDomain), String.Empty, aDomain & "\") & aUser
    If (aPassword IsNot Nothing) Then
      pPasswordTRAZA = aPassword
      ' The SecureString is cleared before appending, so only the latest password is kept.
      pPassword.Clear()
      For i = 0 To aPassword.Length - 1
        pPassword.AppendChar(aPassword.Chars(i))
      Next
    End If
  End Sub

  Protected pTraceLevel As Integer = 1
  Public Property Trace As Integer
    Get
      Return pTraceLevel
    End Get
    Set(ByVal value As Integer)
      pTraceLevel = value
    End Set
  End Property

  Public Function start() As Boolean
    Dim ExeProcess As New System.Diagnostics.Process
    Try
      'EJemplo de invocación a la aplicación a ejecutar pasándole un parámetro
      ExeProcess.StartInfo.FileName = command
      Dim args As String = String.Empty
      For Each a In pArguments
        If (a IsNot Nothing) Then
          Dim value As String = a.ToString.Trim
          ' A value is wrapped in double quotes only if it contains a space and neither starts nor
          ' ends with a quote. For example, a b becomes "a b", x stays x, and "a b stays
          ' unchanged.
          If Not (value.StartsWith("""")) And
             Not (value.EndsWith("""")) AndAlso
             value.Contains(" ") Then
            value = """" & value & """"
          End If
          args &= " " & value
        End If
      Next
      ' Each argument was added with a leading space, so Trim removes the extra space before the
      ' first argument.
      ExeProcess.StartInfo.Arguments = args.Trim
      ' This string is built only for the trace log.
      Dim strCommand As String = pCommand & " " & args
      MiCom.Log("ExeShell Command:" & strCommand, "TRAZA", "", "")
      Dim strUserPlan As String = ""
      With System.Security.Principal.WindowsIdentity.GetCurrent
        strUserPlan = .Name
      End With
      MiCom.Log("ExeShell UserPlan:" & strUserPlan, "TRAZA", "", "")

      ' .NET requires UseShellExecute = False both to redirect standard output and to run under
      ' UserName/Password.
      ExeProcess.StartInfo.UseShellExecute = False
      ExeProcess.StartInfo.RedirectStandardOutput = pRedirectOutput

      ' With no WorkingPath, the folder of the command file is used if the command names an
      ' existing file. Otherwise WorkingDirectory stays empty and the child starts in the current
      ' directory.
      If IsNull(pWorkingPath) Then
        Dim f As New FileInfo(command)
        If (f.Exists) Then
          ExeProcess.StartInfo.WorkingDirectory = f.Directory.FullName
        End If
      Else
        ExeProcess.StartInfo.WorkingDirectory = pWorkingPath
      End If

      MiCom.Log("ExeShell WorkingDirectory:" & ExeProcess.StartInfo.WorkingDirectory, "TRAZA", "", "")
      ' Alternate credentials are applied only after credential has set a user name.
      If (cUtilCadena.IsNotNull(pUser)) Then
        ExeProcess.StartInfo.UserName = pUser
        ExeProcess.StartInfo.Password = pPassword
        MiCom.Log("ExeShell Credentials:" & ExeProcess.StartInfo.UserName, "TRAZA", "", "")
      End If

      'Para ejecutar el proceso
      MiCom.Log("ExeShell Start", "TRAZA", "", "")
      ExeProcess.Start()

      'Redirect Output
      Dim readTask As System.Threading.Tasks.Task(Of String) = Nothing
      If (pRedirectOutput) Then
        MiCom.Log("ExeShell RedirectOutput BEGIN", "TRAZA", "", "")
        ' Output is read asynchronously while waiting, so the pipe buffer cannot fill and
        ' deadlock, and the timeout also limits this step.
        readTask = ExeProcess.StandardOutput.ReadToEndAsync()
        MiCom.Log("ExeShell RedirectOutput END", "TRAZA", "", "")
      End If

      ' The exit wait and the output read can each take up to pTimeout, so with 60000 the total
      ' wait can approach two minutes.
      If (pTimeout > 0) Then
        MiCom.Log("ExeShell Set Timeout" & pTimeout, "TRAZA", "", "")
        MiCom.Log("ExeShell WaitForExit", "TRAZA", "", "")
        ' If the timeout expires, the program is killed and start returns False.
        If Not ExeProcess.WaitForExit(pTimeout) OrElse
           (readTask IsNot Nothing AndAlso Not readTask.Wait(pTimeout)) Then
          ' The process may already have exited while only the output read timed out, and Kill
          ' would throw on an exited process.
          If Not ExeProcess.HasExited Then ExeProcess.Kill()
          pMsjError = "Timeout " & pTimeout
          MiCom.Log("ExeShell Timeout" & pTimeout, "TRAZA", "", "")
          Return False
        End If
      Else
        MiCom.Log("ExeShell WaitForExit", "TRAZA", "", "")
        ExeProcess.WaitForExit()
      End If
      ' The read task has completed here, either by the bounded wait above or once the process
      ' exited, so Result returns the full output.
      If (readTask IsNot Nothing) Then pOutput = readTask.Result
      MiCom.Log("ExeShell End", "TRAZA", "", "")
      MiCom.Log("ExeShell Output:" & pOutput, "TRAZA", "", "")
      Return True
    Catch ex As Exception
      ' Any failure is recorded in MsjError, logged, passed to TrataError and reported to the
      ' caller as False.
      pMsjError = ex.Message
      MiCom.Log("ExeShell Exception" & ex.Message, "TRAZA", "", "")
      TrataError(ex, "start", "", False)
      Return False
    Finally
      ' Finally also runs after the Return statements above. Close frees the Process object's
      ' resources, and it does not end a child that is still running.
      If (ExeProcess IsNot Nothing) Then
        MiCom.Log("ExeShell Close", "TRAZA", "", "")
        ExeProcess.Close()
      End If
    End Try
  End Function
End Class
