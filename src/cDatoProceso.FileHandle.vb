' Stores, retrieves, copies and deletes document files under a root directory taken from the
' CONFIG_FILE_STORAGE_RUTA option, addressing each document by an identifier appended to that
' root. The root is loaded once through RutaBase and cached in pRutaBase, and each built path goes
' through RutaDentroDelAlmacen before any file is touched. Upload and download first call
' MoverFicherosCopiados, which replays pending copy requests stored in the ARCHIVORUTADIR table
' and then deletes the rows it completed. The file methods report failure by returning False,
' passing errors to TrataError and putting exception text in Mensaje.
Option Strict Off



Imports System.IO
Imports System.Web.HttpPostedFile
Imports _Comunes.cUtilCadena

Public Class cDatoProcesoArchivo_FileHandle
    Inherits cClaseBaseConCCom

    Public Enum eSentido
        Guardando_fichero_en_almacen
        Extrayendo_fichero_del_almacen
        Moviendo_fichero_en_el_almacen
    End Enum


    ''' <summary>
    ''' Message texts handed to TrataError by the methods below; each begins with the same marker
    ''' character.
    ''' </summary>
    Protected Const Error_1001 As String = "¬Error de configuración. falta la ruta raiz de directorio de documentos"
    Protected Const Error_1002 As String = "¬La raiz del directorio no existe o no es accesible"
    Protected Const Error_1003 As String = "¬El fichero no existe"
    Protected Const Error_1004 As String = "¬El Registro en base de datos no existe"
    Protected Const Error_1005 As String = "¬Error al subir el fichero"
    Protected Const Error_1006 As String = "¬Error al establecer el directorio de carga"
    Protected Const Error_1007 As String = "¬Error formado de credenciales erroneo"

    ''' <summary>
    ''' Nothing means the root has not been loaded yet; after loading it holds a string, possibly
    ''' empty, and is never reloaded.
    ''' </summary>
    Protected pRutaBase As String = Nothing


    Public Sub New(ByRef Com As cComunArea)
        MyBase.New(Com)
    End Sub

    ''' <summary>
    ''' Loads the root on first access only, so a failed load leaves an empty root that later calls
    ''' reuse without retrying.
    ''' </summary>
    Protected ReadOnly Property RutaBase() As String

        Get

            If pRutaBase Is Nothing Then
                pAuxGetRutaBase()
            End If

            Return pRutaBase

        End Get

    End Property

    Protected Sub pAuxGetRutaBase()

        ' Setting the field before anything else stops the RutaBase reads below from calling this
        ' method again recursively.
        pRutaBase = ""

        With MiCom
            ' The option value is split on "|" and only its first segment is used as the root
            ' directory.
            Dim DatoConf As String = .GetOpcionValue("CONFIG_FILE_STORAGE_RUTA")

            If IsNull(DatoConf) Then
                TrataError(Error_1001, "pAuxGetRutaBase")
            Else

                Dim Datos() As String = DatoConf.Split("|"c)

                If Datos.Length > 0 Then
                    pRutaBase = Datos(0)

                    If IsNull(RutaBase) Then
                        TrataError(Error_1002, "pAuxGetRutaBase")
                        Exit Sub
                    End If

                End If

                Dim DInfo As DirectoryInfo = New DirectoryInfo(RutaBase)

                If Not DInfo.Exists Then
                    TrataError(Error_1002, "pAuxGetRutaBase")
                Else
                    ' Guarantees a trailing backslash so identifiers can be appended directly,
                    ' e.g. "D:\Docs" becomes "D:\Docs\" while "D:\Docs\" stays unchanged.
                    pRutaBase &= IIf(RutaBase.Trim.ToCharArray()(RutaBase.Trim.Length - 1) = "\", "", "\")
                End If
            End If

        End With


    End Sub

    ''' <summary>
    ''' Rejects any path that resolves outside the storage root, comparing without regard to case.
    ''' The root gets a trailing separator so that "D:\Docs2\a" does not count as inside "D:\Docs". An
    ''' empty root falls back to the current directory. The argument is returned as given, not the
    ''' resolved form.
    ''' </summary>
    Private Function RutaDentroDelAlmacen(aRuta As String) As String

        Dim Base As String = "" & RutaBase.Trim
        Dim BaseCompleta As String = Path.GetFullPath(If(Base.Length = 0, ".", Base))

        If Not BaseCompleta.EndsWith(Path.DirectorySeparatorChar) Then BaseCompleta &= Path.DirectorySeparatorChar

        ' GetFullPath resolves "..", so with root "D:\Docs\" the identifier "..\x" becomes "D:\x"
        ' and fails the prefix test below.
        Dim RutaCompleta As String = Path.GetFullPath(aRuta)

        If Not RutaCompleta.StartsWith(BaseCompleta, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("La ruta del documento queda fuera del directorio de documentos")
        End If

        Return aRuta

    End Function

    Public Overridable Function SubirFichero(aFileRutaCompleta As String, aIdentifDoc As String, ByRef Mensaje As String, Optional ByVal CambiarNombreAlfichero As String = "") As Boolean

        Mensaje = ""

        Try

            ' Pending copy requests are applied before the new file is stored, so the table's
            ' queued copies run first.
            If Not MoverFicherosCopiados(Mensaje) Then
                TrataError(Error_1003, "MoverFicherosCopiados")
                Return False
            End If

            Dim fDocXml As FileInfo = New FileInfo(aFileRutaCompleta)

            If Not fDocXml.Exists Then
                TrataError(Error_1003, "SubirFichero")
                Return False
            End If

            Dim Destino As String = "" & RutaBase.Trim

            ' Adds a separator between root and identifier in case the cached root lacks one; the
            ' other methods concatenate directly and rely on the separator added when the root was
            ' loaded.
            If Destino.ToCharArray()(Destino.Length - 1) <> "\" Then Destino &= "\"

            Destino &= aIdentifDoc

            Destino = RutaDentroDelAlmacen(Destino)

            ' Overwrites any existing document with the same identifier; success is then confirmed
            ' by checking that the target exists.
            File.Copy(aFileRutaCompleta, Destino, True)

            Dim fDestino As FileInfo = New FileInfo(Destino)

            Return fDestino.Exists

        Catch ex As Exception
            Mensaje = ex.Message
            TrataError(ex, "SubirFichero")
            Return False
        End Try

    End Function

    Public Overridable Function SubirFichero(aBuffer As Byte(), aIdentifDoc As String, ByRef Mensaje As String, Optional ByVal CambiarNombreAlfichero As String = "") As Boolean

        Mensaje = String.Empty

        Try

            If Not MoverFicherosCopiados(Mensaje) Then
                TrataError(Error_1003, "MoverFicherosCopiados")
                Return False
            End If

            Dim Destino As String = RutaDentroDelAlmacen("" & RutaBase.Trim & aIdentifDoc)

            ' FileMode.Create makes a new file or truncates an existing one, so the stored
            ' document always equals the buffer.
            Dim fOut As FileStream = File.Open(Destino, FileMode.Create, FileAccess.Write)
            Dim fOutSize As Long = aBuffer.Length

            Try
                ' The whole buffer is written in one call, after converting its length from Long
                ' to Integer.
                fOut.Write(aBuffer, 0, CInt(fOutSize))

                fOut.Flush()
                fOut.Close()

            Catch ex As Exception
                fOut.Close()
                TrataError(Error_1003, "SubirFichero")
                Return False
            End Try

            Dim fDestino As FileInfo = New FileInfo(Destino)

            Return fDestino.Exists

        Catch ex As Exception
            Mensaje = ex.Message
            TrataError(ex, "SubirFichero")
            Return False
        End Try

    End Function

    Public Overridable Function BajarFichero(aFileRutaCompleta As String, aIdentifDoc As String, ByRef Mensaje As String) As Boolean

        Try

            If Not MoverFicherosCopiados(Mensaje) Then
                TrataError(Error_1003, "MoverFicherosCopiados")
                Return False
            End If

            Dim Origen As String = RutaDentroDelAlmacen("" & RutaBase.Trim & aIdentifDoc)

            Dim fOrigen As FileInfo = New FileInfo(Origen)

            If Not fOrigen.Exists Then
                TrataError(Error_1003, "BajarFichero")
                Return False
            End If

            ' The caller's target file is overwritten if it already exists.
            File.Copy(Origen, aFileRutaCompleta, True)

            Return True

        Catch ex As Exception
            Mensaje = ex.Message
            TrataError(ex, "BajarFichero")
            Return False
        End Try

    End Function

    Public Overridable Function BajarFichero(ByRef aBuffer As Byte(), aIdentifDoc As String, ByRef Mensaje As String) As Boolean

        Try

            If Not MoverFicherosCopiados(Mensaje) Then
                TrataError(Error_1003, "MoverFicherosCopiados")
                Return False
            End If

            Dim Origen As String = RutaDentroDelAlmacen("" & RutaBase.Trim & aIdentifDoc)

            Dim fOrigen As FileInfo = New FileInfo(Origen)

            If Not fOrigen.Exists Then
                TrataError(Error_1003, "BajarFichero")
                Return False
            End If

            ' FileShare.None keeps other handles off the file while it is being read.
            Dim fIn As FileStream = File.Open(Origen, FileMode.Open, FileAccess.Read, FileShare.None)
            Dim fInSize As Long = fIn.Length

            Try

                ' Sizes the array to exactly the file length, e.g. a 10 byte file gives indexes 0
                ' to 9; for an empty file this gives a zero-length array, the loop is skipped and
                ' the method returns True.
                ReDim aBuffer(CInt(fInSize - 1))

                Dim BytesToRead As Integer = CInt(fIn.Length)
                Dim ActualBytesRead As Integer
                Dim Ptrlocation As Integer = 0

                ' Read may return fewer bytes than requested, so the loop keeps reading at the
                ' advancing offset until every byte has arrived or Read returns 0 at end of
                ' stream.
                While BytesToRead > 0

                    ActualBytesRead = fIn.Read(aBuffer, Ptrlocation, BytesToRead)

                    If ActualBytesRead = 0 Then
                        Exit While
                    End If

                    Ptrlocation += ActualBytesRead
                    BytesToRead -= ActualBytesRead

                End While

                fIn.Close()

            Catch ex As Exception
                fIn.Close()
                TrataError(Error_1003, "BajarFichero")
                Return False
            End Try

            Return True

        Catch ex As Exception
            Mensaje = ex.Message
            TrataError(ex, "BajarFichero")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A document that is already absent counts as deleted, so repeated calls succeed.
    ''' </summary>
    Public Overridable Function EliminarFichero(aIdentifDoc As String, ByRef Mensaje As String) As Boolean

        Try

            Dim Origen As String = RutaDentroDelAlmacen("" & RutaBase.Trim & aIdentifDoc)

            Dim fOrigen As FileInfo = New FileInfo(Origen)

            If Not fOrigen.Exists Then
                Return True
            End If

            File.Delete(Origen)

            ' FileInfo caches its state, so without Refresh Exists would still report the file as
            ' present after the delete.
            fOrigen.Refresh()

            Return Not fOrigen.Exists

        Catch ex As Exception
            Mensaje = ex.Message
            TrataError(ex, "EliminarFichero")
            Return False
        End Try

    End Function

    Public Overridable Function CopiarFichero(aIdentifDocOrigen As String, aIdentifDocDestino As String, ByRef Mensaje As String) As Boolean

        Try

            ' Both identifiers are resolved under the root and checked, so neither end of the copy
            ' can leave the store.
            Dim Origen As String = RutaDentroDelAlmacen("" & RutaBase.Trim & aIdentifDocOrigen)

            If Not File.Exists(Origen) Then
                ' A missing source returns False without setting Mensaje or calling TrataError.
                Return False
            End If

            ' Overwrite is True exactly when the destination exists, so an existing destination is
            ' always replaced.
            Dim Overwrite As Boolean = False

            Dim Destino As String = RutaDentroDelAlmacen("" & RutaBase.Trim & aIdentifDocDestino)

            If File.Exists(Destino) Then
                Overwrite = True
            End If

            File.Copy(Origen, Destino, Overwrite)

            Return True

        Catch ex As Exception
            Mensaje = ex.Message
            TrataError(ex, "MoverFichero")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns False only when the pending-request query cannot be opened; copy failures leave
    ''' their rows in place and still return True.
    ''' </summary>
    Public Overridable Function MoverFicherosCopiados(ByRef Mensaje As String) As Boolean

        Dim Sel As _Comunes.cSelect_ = Nothing
        Dim In_ As String

        Try
            ' Only rows with VISTA null or 0 are pending; ORDER BY FECHA applies the oldest
            ' requests first, so later copies onto the same destination win.
            Sel = New _Comunes.cSelect_(MiCom.BaseDatos, "SELECT * FROM ARCHIVORUTADIR WHERE ISNULL(VISTA,0)=0 ORDER BY FECHA;")
        Catch ex As Exception
            TrataError(ex, "Moverficheros")
            Return False
        End Try

        In_ = String.Empty
        Dim Origen As String
        Dim Destino As String

        While Not Sel.EOF

            Origen = Sel.Campo("Origen").ToString
            Destino = Sel.Campo("Destino").ToString

            ' Rows with a missing end or with the same origin and destination (ignoring case and
            ' surrounding spaces) are skipped and their rows are not deleted.
            If Not IsNull(Origen) And Not IsNull(Destino) And Origen.ToLower.Trim <> Destino.ToLower.Trim Then

                ' Only requests whose copy succeeded are cleared; failed ones stay pending.
                If CopiarFichero(Origen, Destino, Mensaje) Then
                    ' Builds a comma-separated list of quoted origins, e.g. two copied rows give
                    ' 'a','b'.
                    In_ &= IIf(IsNull(In_), String.Empty, ",") & SQL(Origen)
                End If

            End If

            Sel.MoveNext()

        End While

        If Sel.Count > 0 AndAlso Not IsNull(In_) Then
            ' Deletion matches on ORIGEN, so every pending row sharing a copied origin is cleared,
            ' not only the row just processed.
            MiCom.BaseDatos.EjecutarComando("DELETE ARCHIVORUTADIR WHERE ORIGEN IN (" & In_ & ") AND ISNULL(VISTA,0)=0;")
        End If


        Return True

    End Function


End Class
