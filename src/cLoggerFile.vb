' Appends each log entry as a single line to a daily file in a configured directory and can keep
' only chosen entry types. The constructor parses pipe-separated settings and sets OK only when
' the directory exists; cLoggerPlan discards the instance otherwise. Purging deletes old files
' that match the file-name template, and it runs at most once an hour across all instances through
' a shared timestamp.
Imports System.IO
<System.Serializable()> Public Class cLoggerFile : Inherits cLoggerBase
   Public Directorio As String = String.Empty
   ''' <summary>
   ''' [%fecha%] is replaced by the yyyyMMdd day when writing and by * when purging; the template is
   ''' lowercased in both cases.
   ''' </summary>
   Public PlantillaNBFile As String = "log[%fecha%].log"
   Public Days As Integer = 10
   Public OK As Boolean = False
   Public Filtros As String = String.Empty
   ''' <summary>
   ''' Fields are days|directory|template|types. Example: 5, an existing directory, an empty third
   ''' field and Error, Info give Days 5, the default template and Filtros [%error%][%info%].
   ''' </summary>
   Public Sub New(ByRef TxtConfig As String)

      If Not _Comunes.cUtilCadena.IsNull(TxtConfig) Then
         Dim sVals As String() = TxtConfig.Split("|"c)
         If sVals.Length >= 2 Then
            If IsNumeric(sVals(0)) Then
               Days = Val(sVals(0))
            End If
            If Not _Comunes.cUtilCadena.IsNull(sVals(1)) Then
               If System.IO.Directory.Exists(sVals(1)) Then
                  Directorio = New System.IO.DirectoryInfo(sVals(1)).FullName
                  OK = True
                  If sVals.Length >= 3 AndAlso Not _Comunes.cUtilCadena.IsNull(sVals(2)) Then
                     PlantillaNBFile = sVals(2)
                  End If
                  If sVals.Length >= 4 AndAlso Not _Comunes.cUtilCadena.IsNull(sVals(3)) Then
                     Dim svals2 As String() = sVals(3).ToLower.Trim.Split(","c)
                     For I As Integer = 0 To svals2.Length - 1
                        Filtros &= "[%" & svals2(I).ToLower.Trim & "%]"
                     Next

                  End If
               End If

            End If
         End If
      End If
   End Sub


   ''' <summary>
   ''' The form cLoggerPlan calls. An empty DNI or user name falls back to the values in aCom, as in
   ''' cLoggerBD.
   ''' </summary>
   Public Overrides Function Log(ByVal Texto As String, ByVal Tipo As String, ByVal aCom As cComunArea, ByVal aIdLog As String, Optional ByVal DNI As String = "", Optional ByVal NbUsuario As String = "") As String
      Return Log(Texto, Tipo, IIf(_Comunes.cUtilCadena.IsNull(DNI), aCom.MiDNI, DNI), IIf(_Comunes.cUtilCadena.IsNull(NbUsuario), aCom.MiNombre, NbUsuario), aCom.LogNbPc, aIdLog)
   End Function
   Public Overrides Function Log(ByVal Texto As String, ByVal Tipo As String, Optional ByVal Dni As Integer = 0, Optional ByVal NbUsuario As String = "", Optional ByVal NbPc As String = "", Optional ByVal IdLog As String = "") As String
      Try

         ' When filters are set, an unlisted type writes nothing and returns the IdLog it was
         ' given.
         If Not _Comunes.cUtilCadena.IsNull(Filtros) And Not (Filtros.ToLower.Contains("[%" & Tipo.ToLower.Trim & "%]")) Then
            Return IdLog
         End If


         ' Only calls without an id write. A call with an id writes nothing and gets that id back,
         ' and a written entry returns "1".
         If IdLog = "" Then
            IdLog = "1"
            Dim snombre As String = Me.PlantillaNBFile.ToLower.Replace("[%fecha%]", Date.Now.ToString("yyyyMMdd"))
            Dim sw As StreamWriter = System.IO.File.AppendText(Directorio & "\" & snombre)
            Dim sSTRBASE As String = "Fecha:" & Date.Now.ToString("dd/MM/yyyy HH:mm:ss") & "|Tipo:" & _Comunes.cUtilCadena.CadenaParaValorDeLog(Tipo) & "|" & "Id:" & _Comunes.cUtilCadena.CadenaParaValorDeLog(Dni.ToString) & "|" & "Nombre:" & _Comunes.cUtilCadena.CadenaParaValorDeLog(NbUsuario) & "|" & vbTab
            ' CRLF becomes a space so each entry stays on one line, and text beyond 1000
            ' characters is cut off.
            Texto = Texto.Replace(vbCrLf, " ")
            If Texto.Length > 1000 Then
               sSTRBASE &= Texto.Substring(0, 1000)
            Else
               sSTRBASE &= Texto
            End If
            sw.WriteLine(sSTRBASE)
            sw.Close()
         End If

         Return IdLog
      Catch ex As Exception
         Return String.Empty
      End Try
   End Function
   ''' <summary>
   ''' numDays is ignored and Days decides. With Days 10, a matching file created before midnight
   ''' ten days ago is deleted. A run skipped by the hourly check returns True.
   ''' </summary>
   Public Overrides Function BorrarLogsAntiguos(Optional ByVal numDays As Integer = 0) As Boolean
      Try
         If Not pComprobar_Si_Toca_BorrarLogsAntiguos() Then Return True

         Dim odirec As New System.IO.DirectoryInfo(Me.Directorio)
         For Each finfo As FileInfo In odirec.GetFiles(Me.PlantillaNBFile.ToLower.Replace("[%fecha%]", "*"), SearchOption.TopDirectoryOnly)
            If finfo.CreationTime < Today.AddDays(-Me.Days) Then finfo.Delete()
         Next
         Return True
      Catch ex As Exception
         Return False
      End Try


   End Function
   ''' <summary>
   ''' The first call passes because the shared date starts at MinValue. Each passing call pushes
   ''' the next allowed time one hour ahead for every instance.
   ''' </summary>
   Protected Function pComprobar_Si_Toca_BorrarLogsAntiguos() As Boolean
      If cLoggerBase.FechaBorrarLogsFILE <= Date.Now Then
         cLoggerBase.FechaBorrarLogsFILE = Date.Now.AddHours(1)
         Return True
      Else
         Return False
      End If
   End Function
End Class
