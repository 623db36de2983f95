Imports System.Security.Cryptography
Imports System.Text

Namespace _Comunes

    ''' <summary>
    ''' Quick cipher for short texts that travel in URLs, credentials and page parameters, and a
    ''' SHA-256 hash. The same text and key always give the same cipher text, so a stored
    ''' credential can be found again by encrypting the URL once more.
    ''' </summary>
    Public NotInheritable Class cUtilCrypto

        Private Sub New()
        End Sub

        ''' <summary>
        ''' AES-256 of aTexto with a key and vector derived from aClave, as Base64. On error
        ''' returns an empty text and leaves the reason in aMensaje.
        ''' </summary>
        Public Shared Function FastEncrypt(ByVal aTexto As String, Optional ByVal aClave As String = "",
                                           Optional ByRef aMensaje As String = "") As String
            Try
                Dim Datos As Byte() = Encoding.UTF8.GetBytes(If(aTexto, String.Empty))
                Using Cifrador As Aes = pCifrador(aClave), T As ICryptoTransform = Cifrador.CreateEncryptor()
                    Return Convert.ToBase64String(T.TransformFinalBlock(Datos, 0, Datos.Length))
                End Using
            Catch ex As Exception
                aMensaje = ex.Message
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Reverses FastEncrypt with the same key. On error (wrong key, damaged text) returns an
        ''' empty text and leaves the reason in aMensaje.
        ''' </summary>
        Public Shared Function FastDecrypt(ByVal aTextoCifrado As String, Optional ByVal aClave As String = "",
                                           Optional ByRef aMensaje As String = "") As String
            Try
                Dim Datos As Byte() = Convert.FromBase64String(If(aTextoCifrado, String.Empty).Trim)
                Using Cifrador As Aes = pCifrador(aClave), T As ICryptoTransform = Cifrador.CreateDecryptor()
                    Return Encoding.UTF8.GetString(T.TransformFinalBlock(Datos, 0, Datos.Length))
                End Using
            Catch ex As Exception
                aMensaje = ex.Message
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' SHA-256 of the UTF-8 text as 64 lowercase hexadecimal digits.
        ''' </summary>
        Public Shared Function sha256_hash(ByVal aTexto As String) As String
            Using H As SHA256 = SHA256.Create()
                Dim Sb As New StringBuilder(64)
                For Each b As Byte In H.ComputeHash(Encoding.UTF8.GetBytes(If(aTexto, String.Empty)))
                    Sb.Append(b.ToString("x2"))
                Next
                Return Sb.ToString
            End Using
        End Function

        ''' <summary>
        ''' Key = SHA-256 of the key text; vector = MD5 of the key text (fixed per key).
        ''' </summary>
        Private Shared Function pCifrador(ByVal aClave As String) As Aes
            Dim Bytes As Byte() = Encoding.UTF8.GetBytes(If(aClave, String.Empty))
            Dim Cifrador As Aes = Aes.Create()
            Using H As SHA256 = SHA256.Create(), M As MD5 = MD5.Create()
                Cifrador.Key = H.ComputeHash(Bytes)
                Cifrador.IV = M.ComputeHash(Bytes)
            End Using
            Cifrador.Mode = CipherMode.CBC
            Cifrador.Padding = PaddingMode.PKCS7
            Return Cifrador
        End Function

    End Class

End Namespace
