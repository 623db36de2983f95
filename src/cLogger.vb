' Defines the logging entry points and a dispatcher. In cLoggerBase the exception overloads reduce
' to the text overloads with type ERROR, and the text overloads write nothing and return an empty
' string. cLoggerPlan builds a database logger and a file logger from the cComunArea settings and
' forwards each entry to whichever of them exists.
Imports _Comunes

<System.Serializable()> Public Class cLoggerBase
   Public Overridable Function Log(ByVal Ex As Exception, ByVal aCom As cComunArea, ByVal aIdLog As String) As String
      ' A cALVAVEXException carries its own IdLog, which replaces the one passed in.
      If TypeOf (Ex) Is cALVAVEXException Then
         aIdLog = CType(Ex, cALVAVEXException).IdLog
      End If
      Return Log(Ex.Message, "ERROR", aCom, aIdLog)
   End Function
   ''' <summary>
   ''' A plain exception is logged with an empty id; only a cALVAVEXException supplies one.
   ''' </summary>
   Public Overridable Function Log(ByVal Ex As Exception, ByVal aCom As cComunArea) As String
      Dim sIdLog As String = String.Empty
      If TypeOf (Ex) Is cALVAVEXException Then
         sIdLog = CType(Ex, cALVAVEXException).IdLog
      End If
      Return Log(Ex.Message, "ERROR", aCom, sIdLog)
   End Function
   ''' <summary>
   ''' DNI is used only when numeric: "123" becomes 123, while "abc" or empty becomes 0; the PC name
   ''' is passed empty.
   ''' </summary>
   Public Overridable Function Log(ByVal Ex As Exception, ByVal aIdLog As String, Optional ByVal DNI As String = "", Optional ByVal NbUsuario As String = "") As String
      Return Log(Ex.Message, "ERROR", If(IsNumeric(DNI), CInt(DNI), 0), NbUsuario, String.Empty, aIdLog)
   End Function
   Public Overridable Function Log(ByVal Texto As String, ByVal Tipo As String, ByVal aCom As cComunArea, ByVal aIdLog As String, Optional ByVal DNI As String = "", Optional ByVal NbUsuario As String = "") As String
      Return String.Empty
   End Function
   Public Overridable Function Log(ByVal Texto As String, ByVal Tipo As String, Optional ByVal Dni As Integer = 0, Optional ByVal NbUsuario As String = "", Optional ByVal NbPc As String = "", Optional ByVal IdLog As String = "") As String
      Return String.Empty

   End Function
   ''' <summary>
   ''' Shared by all logger instances; MinValue lets the first purge check pass, and cLoggerFile
   ''' reads and advances the FILE date.
   ''' </summary>
   Public Shared FechaBorrarLogsDB As Date = Date.MinValue
   Public Shared FechaBorrarLogsFILE As Date = Date.MinValue
   Public Overridable Function BorrarLogsAntiguos(Optional ByVal numDays As Integer = 0) As Boolean
      Return True
   End Function
End Class

<System.Serializable()> Public Class cLoggerPlan : Inherits cLoggerBase
   Protected pLogBD As cLoggerBD = Nothing
   Protected pLogFile As cLoggerFile = Nothing
   Protected pDebugbd As _Comunes.cDebugBd = Nothing
   ''' <summary>
   ''' Each sink is created only when its setting is enabled. Old entries are purged once here, and
   ''' a file logger whose settings are not OK is dropped so that Log skips it.
   ''' </summary>
   Public Sub New(ByRef aCom As cComunArea)
      If aCom.Habilitado(cSysConfiguracionWeb.CONFIG_LOGBD) Then
         pLogBD = New cLoggerBD(aCom.BaseDatos)
         Dim stemp As String = aCom.Get_ConfigValue2(cSysConfiguracionWeb.CONFIG_LOGBD)
         If IsNumeric(stemp) Then
            pLogBD.Days = Val(stemp)
         End If
         pLogBD.BorrarLogsAntiguos()
      End If
      If aCom.Habilitado(cSysConfiguracionWeb.CONFIG_LOG2FILE) Then
         pLogFile = New cLoggerFile(aCom.Get_ConfigValue2(cSysConfiguracionWeb.CONFIG_LOG2FILE))
         If Not pLogFile.OK Then
            pLogFile = Nothing
         Else
            pLogFile.BorrarLogsAntiguos()
         End If
      End If
   End Sub
   Public Overrides Function Log(ByVal Texto As String, ByVal Tipo As String, ByVal aCom As cComunArea, ByVal aIdLog As String, Optional ByVal DNI As String = "", Optional ByVal NbUsuario As String = "") As String
      Dim sRet As String = String.Empty
      ' With no id and a debug collector present, the entry is also recorded there; ERROR text
      ' goes into the Err of an empty item.
      If _Comunes.cUtilCadena.IsNull(aIdLog) AndAlso Not aCom.BaseDatos.debug Is Nothing Then
         If Tipo = "ERROR" Then
            aCom.BaseDatos.debug.Add(String.Empty, CDebugItem.eTipoCodigo.Error, String.Empty).Err = Texto
         Else
            aCom.BaseDatos.debug.Add(Texto, CDebugItem.eTipoCodigo.Error, String.Empty)
         End If

      End If

      If Not pLogBD Is Nothing Then
         sRet = pLogBD.Log(Texto, Tipo, aCom, aIdLog, DNI, NbUsuario)
      End If
      If Not pLogFile Is Nothing Then
         pLogFile.Log(Texto, Tipo, aCom, aIdLog, DNI, NbUsuario)
      End If
      ' Only the database logger's result is returned, so without a database sink the result is
      ' empty.
      Return sRet
   End Function
   ''' <summary>
   ''' An exception leaves the Catch without a Return, so the function yields False.
   ''' </summary>
   Public Overrides Function BorrarLogsAntiguos(Optional ByVal numDays As Integer = 0) As Boolean
      Try
         If Not pLogBD Is Nothing Then
            pLogBD.BorrarLogsAntiguos(numDays)
         End If
         If Not pLogFile Is Nothing Then
            pLogFile.BorrarLogsAntiguos(numDays)
         End If
         Return True
      Catch ex As Exception

      End Try
   End Function
   Public Function BorrarLog(ByVal aId As String) As Boolean
      ' Without a database logger the function returns the default, False.
      If Not Me.pLogBD Is Nothing Then Return Me.pLogBD.BorrarLog(aId)
   End Function
End Class
