Imports _Comunes
Imports _Comunes.cTextos
Imports _Comunes.cUtilCadena
Imports System.IO
Imports System.Security.Principal

''' <summary>
''' Keeps uploaded files under RutaBase and records each file's location in one field of a table
''' row. The field holds text of the form "marker|directory|file|ok", stored as VARBINARY. Every
''' public operation first reads that field through pGetIdentif and then works out source or
''' destination paths from it.
''' </summary>
Public Class cDatoProcesoArchivo_FileHandle_V2_
  Inherits cDatoProcesoArchivo_FileHandle

  ''' <summary>
  ''' NBTabla, NBCampo and WhereCond are pasted directly into the SELECT and UPDATE statements, so
  ''' WhereCond must be a complete clause such as "WHERE ...". All three are also passed, quoted, to
  ''' the directory procedure.
  ''' </summary>
  Protected NBTabla As String
  Protected NBCampo As String
  Protected NBCampoID As String
  Protected WhereCond As String
  Protected IdRegistro As String
  ''' <summary>
  ''' After the constructor this is never Nothing, because it is sent to the procedure through
  ''' SQL().
  ''' </summary>
  Public NombreFicheroOrigen As String = String.Empty
  Private pIdentifAuxiliar As String


  ''' <summary>
  ''' Set by pGetIdentif when the field holds no usable file name. An upload then never deletes a
  ''' previous file.
  ''' </summary>
  Protected EsNuevo As Boolean = False   ' Usado en funciones locales
  ''' <summary>
  ''' Set by pGetIdentif when the stored value starts with "+". A file read from such a value is not
  ''' deleted when uploading or removing.
  ''' </summary>
  Protected EsDuplicado As Boolean = False
  ''' <summary>
  ''' The Leido pair is where the field says the file is now. The Destino pair is where the next
  ''' upload writes it, filled by the procedure or by a new GUID.
  ''' </summary>
  Private pNombreDirectorioLeido As String = String.Empty
  Private pNombreFicheroLeido As String = String.Empty
  Private pNombreDirectorioDestino As String = String.Empty
  ''' <summary>
  ''' Overwritten from the procedure's third column, and used only by the path-based upload.
  ''' </summary>
  Private pSobreEscribirFichero As Boolean = True
  Private pNombreFicheroDestino As String = String.Empty

  Private pDominio As String = String.Empty
  Private pUsuario As String = String.Empty
  Private pPassword As String = String.Empty
  ''' <summary>
  ''' Win32 logon. It returns nonzero on success and places a token handle in phToken.
  ''' </summary>
  <Runtime.InteropServices.DllImport("advapi32.DLL", SetLastError:=True)> _
  Public Shared Function LogonUser(ByVal lpszUsername As String, _
      ByVal lpszDomain As String, ByVal lpszPassword As String, _
      ByVal dwLogonType As Integer, ByVal dwLogonProvider As Integer, _
      ByRef phToken As IntPtr) As Integer
  End Function

  ''' <summary>
  ''' Token and identities from a successful logon. The context from Impersonate is kept in wic, so
  ''' impersonation stays active for this object.
  ''' </summary>
  Private admin_token As IntPtr
  Private wid_current As WindowsIdentity = WindowsIdentity.GetCurrent()
  Private wid_admin As WindowsIdentity = Nothing
  Private wic As WindowsImpersonationContext = Nothing

  Protected Const PLAN_PC_DIRECTORIOXCAMPOARCHIVO As String = "PLAN_PC_DIRECTORIOXCAMPOARCHIVO"

  ''' <summary>
  ''' Loading credentials is the last step, so any impersonation is already in effect before the
  ''' first file operation on this instance.
  ''' </summary>
  Public Sub New(ByRef Com As cComunArea, ByVal aNBTabla As String, ByVal aNBCampo As String _
                 , ByVal aWhereCond As String, ByVal aNBCampoID As String, ByVal aIDRegistro As String _
                 , ByVal aNombreFicheroOrigen As String)
    MyBase.New(Com)
    Me.NBTabla = aNBTabla
    Me.NBCampo = aNBCampo
    Me.WhereCond = aWhereCond
    Me.NBCampoID = aNBCampoID
    Me.IdRegistro = aIDRegistro
    Me.NombreFicheroOrigen = aNombreFicheroOrigen
    If Me.NombreFicheroOrigen Is Nothing Then
      NombreFicheroOrigen = String.Empty
    End If
    pCargarCredenciales()
  End Sub


  ''' <summary>
  ''' Reads the option as "domain|user|password". Any pipes after the third part are joined back
  ''' into the password, so "D|u|a|b" gives password "a|b". If the option is empty, the method
  ''' returns with all three fields empty and no logon happens.
  ''' </summary>
  Protected Sub pCargarCredenciales()
    Try
      pDominio = String.Empty : pUsuario = String.Empty : pPassword = String.Empty
      Dim reg As String
      reg = MiCom.GetOpcionValue("CONFIG_FILE_STORAGE_RUTA_CRED")
      If cUtilCadena.IsNull(reg) Then Return

      Dim lista() As String = reg.Split("|")
      ' Fewer than three parts is reported as Error_1007, and the fields stay empty.
      If lista.Length < 3 Then
        TrataError(Error_1007, "pCargarCredenciales", "")
        Exit Sub
      End If
      pDominio = lista(0) : pUsuario = lista(1) : pPassword = lista(2)
      For i As Integer = 3 To lista.Length - 1
        pPassword &= "|" & lista(i)
      Next
      If Not (cUtilCadena.IsNull(pUsuario)) Then
        ' Logon type 9 is LOGON32_LOGON_NEW_CREDENTIALS with the default provider. The given
        ' account is used for outbound network access to the storage, while the local identity is
        ' kept.
        If LogonUser(pUsuario, pDominio, pPassword, 9, 0, admin_token) <> 0 Then
          wid_admin = New WindowsIdentity(admin_token)
          wic = wid_admin.Impersonate()
          ' Ahora ya está hecho el logueo, y estamos dentro de la identidad del administrador
        End If
      End If
    Catch ex As Exception
      Me.TrataError(ex, "pCargarCredenciales", "")
    End Try
  End Sub

  ''' <summary>
  ''' True whenever a user name was configured, even if LogonUser failed.
  ''' </summary>
  Protected Overridable ReadOnly Property UsarCredenciales()
    Get
      Return Not (cUtilCadena.IsNull(Me.pUsuario))
    End Get
  End Property


  ''' <summary>
  ''' Runs the directory procedure with the five quoted values. Its first row supplies destination
  ''' directory, file name and overwrite flag. Both destination fields are cleared first, so a
  ''' missing row or empty column leaves them empty for callers to fill. The directory is created
  ''' under RutaBase if it does not exist.
  ''' </summary>
  Protected Overridable Function pAux_PLAN_pc_DirectorioXCampoArchivo(ByRef MensajeError As String) As Boolean
    Try
      Dim rs As _Comunes.cSelect_ = Nothing
      Me.pNombreDirectorioDestino = String.Empty
      Me.pNombreFicheroDestino = String.Empty
      ' A failure building or running the query is returned through MensajeError rather than
      ' TrataError.
      Try
        Dim lista As String = "EXEC " & PLAN_PC_DIRECTORIOXCAMPOARCHIVO & " " & SQL(Me.NBTabla, True) & "," & SQL(Me.NBCampo, True) & "," & SQL(Me.NBCampoID, True) & "," & SQL(Me.IdRegistro, True) & "," & SQL(Me.NombreFicheroOrigen, True)
        rs = New _Comunes.cSelect_(Me.BaseDatos, lista)
      Catch ex As Exception
        MensajeError = ex.Message
        Return False
      End Try
      ' No row still counts as success, with both destination fields empty.
      If rs.EOF Then Return True
      Me.pNombreDirectorioDestino = rs.CampoSiExiste(0, String.Empty).ToString.Trim
      Me.pNombreFicheroDestino = rs.CampoSiExiste(1, String.Empty).ToString.Trim

      ' Missing column keeps overwriting enabled.
      Me.pSobreEscribirFichero = rs.CampoBoolSiExiste(2, True)

      If cUtilCadena.IsNull(Me.pNombreDirectorioDestino) Then Return True

      Dim dir As String
      ' RutaBase "C:\Store" with directory "docs" gives "C:\Store\docs", created if absent.
      dir = Me.RutaBase.Trim & "\" & Me.pNombreDirectorioDestino
      If Not System.IO.Directory.Exists(dir) Then
        System.IO.Directory.CreateDirectory(dir)
      End If
      Return True

    Catch ex As Exception
      Me.TrataError(ex, "pAux_PLAN_pc_DirectorioXCampoArchivo", "")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' The destination name becomes whatever pGetIdentif last read.
  ''' </summary>
  Private Function pAux_EstablecerNombreFichero(ByVal aNombrefichero As String, ByRef MensajeError As String) As Boolean
    Try
      pNombreFicheroDestino = pNombreFicheroLeido
      Return True
    Catch ex As Exception
      Me.TrataError(ex, "pAux_EstablecerNombreFichero", "")
      Return False
    End Try
  End Function


  ''' <summary>
  ''' File names for new uploads are GUIDs from the database. On failure the result is empty, which
  ''' later steps treat as no name.
  ''' </summary>
  Protected Overridable Function pGetNewId(ByRef Mensaje As String) As String
    Try
      Return Me.BaseDatos.NewGUID
    Catch ex As Exception
      Me.TrataError(ex.Message, "pGetNewId", "")
      Return String.Empty
    End Try
  End Function


  ''' <summary>
  ''' Reads the field as text and splits it on "|". Only exactly four parts ending in "ok" are
  ''' accepted. For example, "+|docs|a.pdf|ok" gives EsDuplicado True, directory "docs" and file
  ''' "a.pdf". Any other shape, or an empty file part, leaves EsNuevo True. Returns True only when a
  ''' file name was read.
  ''' </summary>
  Protected Overridable Function pGetIdentif(ByRef Mensaje As String) As Boolean
    Try
      ' Recuperar el identif
      ' Detectar si es nuevo
      Dim Sql As String = "SELECT CONVERT(VARCHAR(1000),CONVERT(VARBINARY(1000)," & NBCampo & ")) AS DATOS FROM " & NBTabla & " " & Me.WhereCond

      Dim datos As _Comunes.cSelect_ = Nothing
      Dim vRes As String()
      Try
        datos = New _Comunes.cSelect_(Me.BaseDatos, Sql)
        ' No matching row is Error_1004 and returns False. Callers that ignore the result see
        ' stale flags.
        If datos.EOF Then
          TrataError(Error_1004, "pGetIdentif", String.Empty)
          Return False
        End If
      Catch ex As Exception
        TrataError(ex.Message, "pGetIdentif", "")
        Return False
      End Try

      EsNuevo = False
      EsDuplicado = False
      vRes = datos.Campo("Datos").ToString.Split("|")

      ' Cleared on every call so nothing from an earlier call leaks into the path calculation.
      pNombreDirectorioLeido = String.Empty
      pNombreFicheroLeido = String.Empty
      pNombreFicheroDestino = String.Empty
      pNombreDirectorioDestino = String.Empty

      If vRes.Length = 4 AndAlso vRes(3) = "ok" Then
        pNombreDirectorioLeido = vRes(1)
        pNombreFicheroLeido = String.Empty
        Dim marca As String = String.Empty
        If vRes(0) = "+" Then
          EsDuplicado = True
        End If
        If vRes.Length > 1 Then
          pNombreFicheroLeido = vRes(2)
          If pNombreFicheroLeido Is Nothing Then pNombreFicheroLeido = String.Empty
        End If
        If vRes.Length > 2 Then
          marca = vRes(3)
        End If
      End If
      ' A record without a file name is never treated as duplicated, so its absent file is not
      ' protected.
      If cUtilCadena.IsNull(pNombreFicheroLeido) Then
        EsNuevo = True
        EsDuplicado = False
      End If
      Return Not cUtilCadena.IsNull(pNombreFicheroLeido)

    Catch ex As Exception
      Mensaje = ex.Message
      Me.TrataError(ex, "pGetIdentif", "")
      Return False
    End Try
  End Function


  ''' <summary>
  ''' Writes "|directory|file|ok" with no leading "+". For example, directory "docs" and file
  ''' "x.pdf" store "|docs|x.pdf|ok", and a later read sees it as not duplicated.
  ''' </summary>
  Protected Overridable Function pSetIdentif(ByRef Mensaje As String) As Boolean
    Try
      Dim IDent As String

      IDent = "|" & Me.pNombreDirectorioDestino & "|" & Me.pNombreFicheroDestino & "|ok"

      Dim Sql As String = "UPDATE " & NBTabla & " SET " & NBCampo & "=CONVERT(VARBINARY(1000)," & cUtilCadena.SQL(IDent, True) & ") " & Me.WhereCond
      Me.BaseDatos.EjecutarComando(Sql)
      Return True
    Catch ex As Exception
      Mensaje = ex.Message
      Me.TrataError(ex, "pSetIdentif", "")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Clears the field completely, so the next read finds no file name.
  ''' </summary>
  Protected Overridable Function pDelIdentif(ByRef Mensaje As String) As Boolean
    Try
      Dim Sql As String = "UPDATE " & NBTabla & " SET " & NBCampo & " = NULL " & Me.WhereCond
      Me.BaseDatos.EjecutarComando(Sql)
      Return True
    Catch ex As Exception
      Mensaje = ex.Message
      Me.TrataError(ex, "pSetIdentif", "")
      Return False
    End Try
  End Function

  '----------------------------------------------------------------------------------------------------------------------------------------------------------------
  '-----  F U N C I O N E S  ----------------------------------------------------------------------------------------------------------------------------------------
  '----------------------------------------------------------------------------------------------------------------------------------------------------------------

  Public Overrides Function SubirFichero(ByVal aFileRutaCompleta As String, ByVal aIdentifDoc_NoSeUsa As String, ByRef Mensaje As String, Optional ByVal CambiarNombreAlfichero As String = "") As Boolean
    ' The destination path is computed before copying, because pAux_SubirFichero may already
    ' delete the record's previous file. The field is updated only after the copy is confirmed. An
    ' empty path from pAux_SubirFichero makes FileInfo throw, which is caught below and returns
    ' False.
    Mensaje = String.Empty
    Try
      If File.Exists(aFileRutaCompleta) = False Then
        TrataError(Error_1003, "SubirFichero", "")
        Return False
      End If

      Dim Iden As String
      Iden = Me.pAux_SubirFichero(Mensaje)

      Dim Inf As New FileInfo(Iden)
      If Inf.Directory.Exists = False Then
        Inf.Directory.Create()
      End If
      ' With overwriting disabled by the procedure, an existing destination makes File.Copy throw,
      ' and the Catch returns False.
      File.Copy(aFileRutaCompleta, Iden, Me.pSobreEscribirFichero)

      If Inf.Exists = False Then
        Inf = Nothing
        TrataError(Error_1003, "SubirFichero", "")
        Return False
      End If

      If Not Me.pSetIdentif(Mensaje) Then Return False

      Inf = Nothing
      Return True


    Catch ex As Exception
      Mensaje = ex.Message
      Me.TrataError(ex, "SubirFichero", "")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Same flow as the path overload, but File.Create always replaces an existing destination,
  ''' whatever the procedure's overwrite flag says.
  ''' </summary>
  Public Overrides Function SubirFichero(ByVal aBuffer() As Byte, ByVal aIdentifDoc_Noseusua As String, ByRef Mensaje As String, Optional ByVal CambiarNombreAlfichero As String = "") As Boolean
    Dim Iden As String
    Mensaje = String.Empty
    Try
      If aBuffer Is Nothing Then
        TrataError(Error_1003, "SubirFichero", "")
        Return False
      End If

      Iden = Me.pAux_SubirFichero(Mensaje)

      Using fs As FileStream = System.IO.File.Create(Iden)
        fs.Write(aBuffer, 0, aBuffer.Length)
        fs.Close()
      End Using

      Dim Inf As New FileInfo(Iden)
      If Inf.Exists = False Then
        TrataError(Error_1003, "SubirFichero", "")
        Return False
      End If

      If Not Me.pSetIdentif(Mensaje) Then Return False

      Return True
    Catch ex As Exception
      Mensaje = ex.Message
      Me.TrataError(ex, "SubirFichero", "")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Decides where an upload goes. It reads the current field, lets the procedure choose directory
  ''' and name, falls back to a new GUID name, and cleans the name. If the name differs from the one
  ''' stored for a non-duplicated record, the old file is deleted. Returns the full path, or an
  ''' empty string on failure.
  ''' </summary>
  Protected Function pAux_SubirFichero(ByRef Mensaje As String) As String
    Mensaje = String.Empty
    Try
      Dim Iden As String
      Call pGetIdentif(Mensaje)
      If Me.EsDuplicado Then
        pNombreFicheroDestino = Me.pGetNewId(Mensaje)
      End If

      If Not Me.pAux_PLAN_pc_DirectorioXCampoArchivo(Mensaje) Then
        TrataError("¬Error al establecer el directorio de carga:" & Mensaje, "SubirFichero", "")

        Return String.Empty
      End If

      ' A name from the procedure wins. Otherwise a fresh GUID is used.
      If cUtilCadena.IsNull(pNombreFicheroDestino) Then
        pNombreFicheroDestino = Me.pGetNewId(Mensaje)
      End If
      pNombreFicheroDestino = _Comunes.cUtilCadena.NormalizarCadenaParaNombreDeFichero(pNombreFicheroDestino)
      ' "|" must not appear in the name because it separates the parts of the stored field.
      pNombreFicheroDestino = pNombreFicheroDestino.Replace("|", "_").Replace("%", "_").Replace("#", "_")


      Dim rutadestinodificheros As String
      ' For example, RutaBase "C:\Store" with no directory gives "C:\Store\", and with directory
      ' "docs" gives "C:\Store\docs\". An empty RutaBase makes the last-character index -1, which
      ' throws and ends in the Catch.
      rutadestinodificheros = Me.RutaBase.Trim & IIf(cUtilCadena.IsNull(Me.pNombreDirectorioDestino), "", "\" & pNombreDirectorioDestino)
      If rutadestinodificheros.ToCharArray()(rutadestinodificheros.Length - 1) <> "\" Then
        rutadestinodificheros &= "\"
      End If
      Iden = rutadestinodificheros & pNombreFicheroDestino

      ' Comparison ignores case and surrounding spaces. The old file is removed before the new one
      ' is written, so a failed copy leaves neither.
      If EsNuevo = False And Not EsDuplicado And pNombreFicheroLeido.ToLower.Trim <> pNombreFicheroDestino.ToLower.Trim Then
        Dim rutaSourceAnterior As String
        rutaSourceAnterior = Me.RutaBase.Trim & IIf(cUtilCadena.IsNull(pNombreDirectorioLeido), "", "\" & Me.pNombreDirectorioLeido)
        If rutaSourceAnterior.ToCharArray()(rutaSourceAnterior.Length - 1) <> "\" Then
          rutaSourceAnterior &= "\"
        End If
        rutaSourceAnterior &= pNombreFicheroLeido
        If File.Exists(rutaSourceAnterior) Then
          File.Delete(rutaSourceAnterior)
        End If
      End If
      Return Iden

    Catch ex As Exception
      Mensaje = ex.Message
      Me.TrataError(ex, "pAux_SubirFichero", "")
      Return String.Empty
    End Try
  End Function

  ''' <summary>
  ''' Looks for the file at the stored location first. If it is missing there, the procedure's
  ''' directory and name are tried, with the stored name used when the procedure gives none. The
  ''' copy is skipped when the target already appears to be the same file.
  ''' </summary>
  Public Overrides Function BajarFichero(ByVal aFileRutaCompleta As String, ByVal aIdentifDoc_NoSeUsa As String, ByRef Mensaje As String) As Boolean
    Try
      If Not Me.pGetIdentif(Mensaje) Then
        Return False
      End If
      Dim IDent As String = Me.RutaBase.Trim & IIf(cUtilCadena.IsNull(Me.pNombreDirectorioLeido), "", "\" & Me.pNombreDirectorioLeido) & "\" & Me.pNombreFicheroLeido
      MiCom.Log("Bajarfichero.Ruta [" & IDent & "]", "TRAZA", "", "")
      If Not File.Exists(IDent) Then
        MiCom.Log("Bajarfichero.No Existe el Fichero. [" & IDent & "] Recalcular Ruta", "TRAZA", "", "")
        If Not Me.pAux_PLAN_pc_DirectorioXCampoArchivo(Mensaje) Then
          TrataError("¬Error al establecer el directorio de carga:" & Mensaje, "BajarFichero", "")
          Return False
        End If
        If cUtilCadena.IsNull(Me.pNombreFicheroDestino) Then
          Me.pNombreFicheroDestino = pNombreFicheroLeido
        End If
        IDent = Me.RutaBase.Trim & IIf(cUtilCadena.IsNull(Me.pNombreDirectorioDestino), "", "\" & Me.pNombreDirectorioDestino) & "\" & Me.pNombreFicheroDestino
        ' Error text includes the full path tried, to help find where the lookup went.
        If Not File.Exists(IDent) Then
          TrataError(Me.MiCom.GetWord(Error_1003, Nothing) & " [" & IDent & "]", "BajarFichero", "")
          Return False
        End If
      End If

      Me.MiCom.Log("Bajarfichero.isTheSameFile [" & IDent & "]=?[" & aFileRutaCompleta & "]", "TRAZA", "", "")
      If File.Exists(aFileRutaCompleta) AndAlso cUtilTmpFiles.isTheSameFile_Aprox(IDent, aFileRutaCompleta) Then
        Return True
      End If
      Me.MiCom.Log("Bajarfichero.Copy [" & IDent & "]=>[" & aFileRutaCompleta & "]", "TRAZA", "", "")
      ' The local target is always overwritten.
      File.Copy(IDent, aFileRutaCompleta, True)
      Return True
    Catch ex As Exception
      Mensaje = ex.Message
      Me.TrataError(ex, "BajarFichero", "")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' For a duplicated value only the field is cleared and the file is left in place. Otherwise the
  ''' file is deleted first, and the field is cleared only if the file is really gone.
  ''' </summary>
  Public Overrides Function EliminarFichero(ByVal aIdentifDoc_NoSeUsa As String, ByRef Mensaje As String) As Boolean
    Try
      Dim res As Boolean = False
      If Not Me.pGetIdentif(Mensaje) Then Return False
      If Not EsDuplicado Then
        Dim IDent As String = Me.RutaBase.Trim & IIf(cUtilCadena.IsNull(Me.pNombreDirectorioLeido), "", "\" & Me.pNombreDirectorioLeido) & "\" & Me.pNombreFicheroLeido
        Dim inf As New FileInfo(IDent)
        ' An already missing file counts as success but leaves the field unchanged.
        If inf.Exists = False Then Return True
        File.Delete(IDent)
        ' FileInfo caches Exists, so it must be refreshed to see the deletion.
        inf.Refresh()
        res = inf.Exists = False
      Else
        res = True
      End If
      If res Then Me.pDelIdentif(Mensaje)
      Return res
    Catch ex As Exception
      Mensaje = ex.Message
      Me.TrataError(ex, "EliminarFichero", "")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Accepts an optional "+", then "|", a directory of 0 to 260 non-pipe characters, "|", a name of
  ''' 1 to 260 characters, then "|ok" in any case. For example, "+|docs|a.pdf|ok" matches, but
  ''' "|docs||ok" does not.
  ''' </summary>
  Private Shared pReIdValidoCompilado As New System.Text.RegularExpressions.Regex("^\+?\|[^|]{0,260}\|[^|]{1,260}(?:\.[^|]{1,260})?\|ok$", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline Or Text.RegularExpressions.RegexOptions.Compiled)


  ''' <summary>
  ''' Shared check that needs no instance. Overlong input is rejected before the regex runs.
  ''' </summary>
  Public Shared Function EsIdValido(ByVal id As String) As Boolean
    If id.Length > 787 Then Return False
    Return pReIdValidoCompilado.IsMatch(id)
  End Function
  Protected Shared count As Integer = 0

End Class
