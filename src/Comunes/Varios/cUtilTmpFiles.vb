Imports System.IO

Namespace _Comunes

    ''' <summary>
    ''' Housekeeping of the server's temporary files.
    ''' </summary>
    Public NotInheritable Class cUtilTmpFiles

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Deletes the files of aRuta (not its subfolders) last written more than aHoras hours
        ''' ago. aPatron filters the names ("*.pdf"); empty means every file. aHoras comes from the
        ''' configuration as text; an empty, non-numeric or non-positive value deletes nothing. A
        ''' file that cannot be deleted now (in use) stays for the next purge.
        ''' </summary>
        Public Shared Sub BorrarFicherosAntiguos(ByVal aRuta As String, ByVal aHoras As Object, Optional ByVal aPatron As String = "")
            If String.IsNullOrEmpty(aRuta) OrElse Not Directory.Exists(aRuta) Then Return
            Dim Horas As Double = If(aHoras Is Nothing, 0, Val(aHoras.ToString))
            If Horas <= 0 Then Return
            Dim Limite As Date = Date.Now.AddHours(-Horas)
            For Each Fichero As String In Directory.GetFiles(aRuta, If(String.IsNullOrEmpty(aPatron), "*", aPatron))
                Try
                    If File.GetLastWriteTime(Fichero) < Limite Then File.Delete(Fichero)
                Catch ex As Exception
                    ' In use or without permission: it is tried again at the next purge.
                End Try
            Next
        End Sub

        ''' <summary>
        ''' True when both files exist, have the same length and were last written within two
        ''' seconds of each other: a copy already made need not be made again.
        ''' </summary>
        Public Shared Function isTheSameFile_Aprox(ByVal aFichero1 As String, ByVal aFichero2 As String) As Boolean
            Dim F1 As New FileInfo(aFichero1), F2 As New FileInfo(aFichero2)
            If Not F1.Exists OrElse Not F2.Exists Then Return False
            If F1.Length <> F2.Length Then Return False
            Return Math.Abs((F1.LastWriteTimeUtc - F2.LastWriteTimeUtc).TotalSeconds) <= 2
        End Function

    End Class

End Namespace
