Imports System.Security.Cryptography
Imports System.Text

Namespace _UtilCr

    ''' <summary>
    ''' Symmetric cipher (AES) for texts. The key is derived from the pass phrase and the salt that
    ''' the caller gives (PBKDF2 with the caller's iteration count); the initialisation vector is
    ''' the caller's 16-character text. The cipher text travels as Base64.
    ''' </summary>
    Public NotInheritable Class cUtilCr

        ''' <summary>
        ''' Key length in bits. v256 is the older name of Size256.
        ''' </summary>
        Public Enum KeysizeValue
            Size256 = 256
            v256 = 256
        End Enum

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Encrypts aTexto (UTF-8) and returns it as Base64. Nothing is taken as an empty text.
        ''' </summary>
        Public Shared Function Encrypt(ByVal aTexto As String, ByVal aFrase As String, ByVal aSal As String,
                                       ByVal aIteraciones As Integer, ByVal aVectorInicial As String,
                                       ByVal aTamanioClave As KeysizeValue) As String
            Dim Datos As Byte() = Encoding.UTF8.GetBytes(If(aTexto, String.Empty))
            Using Cifrador As SymmetricAlgorithm = pCrearCifrador(aFrase, aSal, aIteraciones, aVectorInicial, aTamanioClave)
                Using T As ICryptoTransform = Cifrador.CreateEncryptor()
                    Return Convert.ToBase64String(T.TransformFinalBlock(Datos, 0, Datos.Length))
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Reverses Encrypt with the same pass phrase, salt, iterations, vector and key size. A
        ''' wrong key or a damaged text throws a CryptographicException or a FormatException.
        ''' </summary>
        Public Shared Function Decrypt(ByVal aTextoCifrado As String, ByVal aFrase As String, ByVal aSal As String,
                                       ByVal aIteraciones As Integer, ByVal aVectorInicial As String,
                                       ByVal aTamanioClave As KeysizeValue) As String
            Dim Datos As Byte() = Convert.FromBase64String(If(aTextoCifrado, String.Empty).Trim)
            Using Cifrador As SymmetricAlgorithm = pCrearCifrador(aFrase, aSal, aIteraciones, aVectorInicial, aTamanioClave)
                Using T As ICryptoTransform = Cifrador.CreateDecryptor()
                    Return Encoding.UTF8.GetString(T.TransformFinalBlock(Datos, 0, Datos.Length))
                End Using
            End Using
        End Function

        ''' <summary>
        ''' AES in CBC mode with PKCS7 padding. The salt must be at least 8 bytes long and the
        ''' vector exactly 16 characters.
        ''' </summary>
        Private Shared Function pCrearCifrador(ByVal aFrase As String, ByVal aSal As String, ByVal aIteraciones As Integer,
                                               ByVal aVectorInicial As String, ByVal aTamanioClave As KeysizeValue) As SymmetricAlgorithm
            Dim Cifrador As Aes = Aes.Create()
            Using Derivador As New Rfc2898DeriveBytes(If(aFrase, String.Empty), Encoding.UTF8.GetBytes(If(aSal, String.Empty)), Math.Max(aIteraciones, 1))
                Cifrador.Key = Derivador.GetBytes(CInt(aTamanioClave) \ 8)
            End Using
            Cifrador.IV = Encoding.ASCII.GetBytes(If(aVectorInicial, String.Empty))
            Cifrador.Mode = CipherMode.CBC
            Cifrador.Padding = PaddingMode.PKCS7
            Return Cifrador
        End Function

    End Class

End Namespace
