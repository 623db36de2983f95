' Recognises and removes the markers embedded in text: an icon prefix ("^" or the older "¤") ended
' by "|", an ordering prefix "¤¤" ended by "|", a leading "¬" for form fields and language keys,
' and bracketed blocks for translation, numbers and dates. QuitarCaracteresEspeciales chains the
' stripping functions. The Grupo_Icono_Idioma overloads combine translation through
' cComunArea.GetWord with icon extraction. The Sustituir and Traducir functions rewrite every
' block in a string using the culture and formats held by cComunArea. State between calls lies
' only in the public shared marker strings.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports _Comunes

<Serializable()> _
Public Class cUtilCaracteresEspeciales

    ''' <summary>
    ''' Characters never treated as forbidden: lower-case letters including accented ones, space,
    ''' digits, common punctuation, CR and LF. Checks lower-case the candidate first, so upper-case
    ''' letters are allowed too.
    ''' </summary>
    Public Const NOPROHIBIR As String = "abcdefghijklmnñopqrstuvwxyzçáäàâéëèêíïìîóöòôúüùû 1234567890,.:-""ºª;¿?!¡´`'(){}[]" & vbCrLf
    Public Shared ESCAPE_PIPE As String = "[%PIPE%]"
    Public Shared ESCAPE_COMMA As String = "[%COMMA%]"
    Public Shared SEPARADOR As String = "|"
    Public Shared INDICADOR_CAMPOFORM As String = "¬"
    Public Shared INDICADOR_IDIOMA As String = "¬"
    Public Shared INDICADOR_ICONO_OLD As String = "¤"
    Public Shared INDICADOR_ICONO_ As String = "^"
    Public Shared INDICADOR_TEXTOORDENACION As String = "¤¤"
    Public Shared INDICADOR_CODIGOHTML_JPLAN As String = "<!--format=html-->"
    Public Shared INDICADOR_CODIGOHTML_NET As String = "ƒ"
    Public Shared INDICADOR_CODIGO_CATALOGPRO As String = "^"
    Public Shared INDICADOR_INICIOBLOQUE As String = "[%"
    Public Shared INDICADOR_FINBLOQUE As String = "%]"
    Public Shared INDICADOR_INICIOBLOQUE_TRADUCIR_CADENA As String = "[%¬"
    Public Shared INDICADOR_INICIOBLOQUE_NUMERICO As String = "[$%"
    Public Shared INDICADOR_FINBLOQUE_NUMERICO As String = "%$]"
    Public Shared INDICADOR_INICIOBLOQUE_FECHA_OLD As String = "[ƒ%"
    Public Shared INDICADOR_FINBLOQUE_FECHA_OLD As String = "%ƒ]"
    Public Shared INDICADOR_INICIOBLOQUE_FECHA_ As String = "[dt%"
    Public Shared INDICADOR_FINBLOQUE_FECHA_ As String = "%dt]"
    Public Shared INDICADOR_INICIOBLOQUE_SRC As String = "[src%"
    Public Shared INDICADOR_FINBLOQUE_SRC As String = "%src]"
    Public Shared RAYAALERT As String = "__________________________________________"

    ''' <summary>
    ''' Null or blank input comes back untouched. Otherwise the text is trimmed, and if it starts
    ''' with an icon marker and has a "|", what follows the first "|" is kept: "^lupa|Buscar"
    ''' becomes "Buscar". Text without "|" is returned trimmed but with its marker.
    ''' </summary>
    Public Shared Function QuitarIndicadorDeIcono(ByVal Cad As String) As String
        If Cad Is Nothing Then
            Return Cad
        ElseIf Cad.Trim() = "" Then
            Return Cad
        End If
        Cad = Cad.Trim()
        If (Cad.Substring(0, 1) = INDICADOR_ICONO_OLD Or Cad.Substring(0, 1) = INDICADOR_ICONO_) AndAlso Cad.IndexOf(SEPARADOR) >= 0 Then
            Cad = Cad.Substring(Cad.IndexOf(SEPARADOR) + 1, Cad.Length - Cad.IndexOf(SEPARADOR) - 1)
        End If
        Return Cad
    End Function

    ''' <summary>
    ''' Returns the icon id between the leading marker and the first "|". If that id holds the
    ''' marker again it is split: "^lupa^lupa_on|Buscar" gives "lupa" and sets IdIconoHover to
    ''' "lupa_on"; otherwise IdIconoHover is left as passed in. Text without "|" gives an empty id.
    ''' </summary>
    Public Shared Function IdDeIcono(ByVal Cad As String, Optional ByRef IdIconoHover As String = Nothing) As String
        If Cad Is Nothing Then
            Return String.Empty
        ElseIf Cad.Trim() = "" Then
            Return String.Empty
        End If
        Cad = Cad.Trim()
        ' Checked before the icon markers because "¤¤" also starts with "¤".
        If Cad.StartsWith(INDICADOR_TEXTOORDENACION) Then
            Return String.Empty
        End If
        Dim Indicador As String = String.Empty
        If Cad.StartsWith(INDICADOR_ICONO_) Then
            Indicador = INDICADOR_ICONO_
        ElseIf Cad.StartsWith(INDICADOR_ICONO_OLD) Then
            Indicador = INDICADOR_ICONO_OLD
        End If
        If Not cUtilCadena.IsNull(Indicador) AndAlso Cad.IndexOf(SEPARADOR) >= 1 Then
            Dim Id As String = Cad.Substring(1, Cad.IndexOf(SEPARADOR) - 1)
            Dim Partes() As String = Id.Split(CChar(Indicador))
            If Partes.Length > 1 Then
                Id = Partes(0)
                IdIconoHover = Partes(1)
            End If
            Return Id
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' For a form-field reference, drops the leading "¬" and returns the part before the first "|",
    ''' then before the first ".": "¬Cliente.Nombre|Texto" gives "Cliente". Other non-blank text
    ''' comes back trimmed and otherwise unchanged.
    ''' </summary>
    Public Shared Function ExtraerValorParaTablaCamposFormularios(ByVal Cad As String) As String
        If Cad Is Nothing Then
            Return Cad
        ElseIf Cad.Trim() = "" Then
            Return Cad
        End If
        Cad = Cad.Trim()
        If CorrespondeAUncampoformulario(Cad) Then
            Cad = Cad.Substring(1, Cad.Length - 1)
            Dim Partes() As String = Cad.Split("|".ToCharArray())
            If Partes.Length > 0 Then
                Dim Trozos() As String = Partes(0).Split("."c)
                If Trozos.Length > 0 Then
                    Return Trozos(0)
                Else
                    Return Partes(0)
                End If
            Else
                Return Cad
            End If
        Else
            Return Cad
        End If
    End Function

    ''' <summary>
    ''' A label such as "¬Actividad" has no "|" and so is not a form field; any "^" or "¤" anywhere
    ''' in the text also rules it out.
    ''' </summary>
    Public Shared Function CorrespondeAUncampoformulario(ByVal cad As String) As Boolean
        If cUtilCadena.IsNull(cad) Then
            Return False
        End If
        Return cad.Trim().Substring(0, 1) = INDICADOR_CAMPOFORM And cad.Contains("|") And Not (cad.Contains(INDICADOR_ICONO_) Or cad.Contains(INDICADOR_ICONO_OLD))
    End Function

    ''' <summary>
    ''' Order matters: "¤¤05|^lupa|Buscar" becomes "^lupa|Buscar" and then "Buscar". Stripping the
    ''' icon first would remove only "¤¤05|", since "¤" counts as an icon marker, and leave
    ''' "^lupa|Buscar".
    ''' </summary>
    Public Shared Function QuitarCaracteresEspeciales(ByVal cad As String) As String
        Return QuitarIndicadorDeIcono(QuitarCaracteresEspecialesDeOrdenacion(ExtraerValorParaTablaCamposFormularios(cad)))
    End Function

    Public Shared Function QuitarCaracteresEspecialesDeOrdenacion(ByVal cad As String) As String
        If cad Is Nothing Then
            Return cad
        ElseIf cad.Trim() = "" Then
            Return cad
        End If
        cad = cad.Trim()
        ' A one-character string would make the two-character Substring below throw.
        If cad.Length <= 1 Then
            Return cad
        End If
        If cad.Substring(0, 2) = INDICADOR_TEXTOORDENACION AndAlso cad.IndexOf(SEPARADOR) >= 0 Then
            cad = cad.Substring(cad.IndexOf(SEPARADOR) + 1, cad.Length - cad.IndexOf(SEPARADOR) - 1)
        End If
        Return cad
    End Function

    Public Shared Function Grupo_Icono_Idioma(ByRef aCom As cComunArea, ByVal TextoOriginal As String) As String
        Dim Texto As String = String.Empty
        Grupo_Icono_Idioma(aCom, TextoOriginal, "", Texto)
        Return Texto
    End Function

    Public Shared Sub Grupo_Icono_Idioma(ByRef aCom As cComunArea, ByVal TextoOriginal As String, ByRef IdIcono As String, ByRef Texto As String)
        Dim TextosinTraducir As String = String.Empty
        Grupo_Icono_Idioma(aCom, TextoOriginal, IdIcono, Texto, TextosinTraducir)
    End Sub

    ''' <summary>
    ''' Translates the key through GetWord. If the translation carries an icon id, the id goes to
    ''' IdIcono and the rest of the translation is translated a second time into Texto, with
    ''' TextosinTraducir holding that remaining key. Otherwise Texto is the translation and
    ''' TextosinTraducir the original key.
    ''' </summary>
    Public Shared Sub Grupo_Icono_Idioma(ByRef aCom As cComunArea, ByVal TextoOriginal As String, ByRef IdIcono As String, ByRef Texto As String, ByRef TextosinTraducir As String)
        Dim Traducido As String = aCom.GetWord(TextoOriginal, Nothing)
        IdIcono = IdDeIcono(Traducido)
        If IdIcono = "" Then
            Texto = Traducido
            TextosinTraducir = TextoOriginal
            Exit Sub
        End If
        TextosinTraducir = QuitarIndicadorDeIcono(Traducido)
        Texto = aCom.GetWord(TextosinTraducir, Nothing)
    End Sub

    Public Shared Sub Grupo_Icono_Idioma_Hover(ByRef aCom As cComunArea, ByVal TextoOriginal As String, ByRef IdIcono As String, ByRef IdIconoHover As String, ByRef Texto As String)
        Dim TextosinTraducir As String = String.Empty
        Grupo_Icono_Idioma_Hover(aCom, TextoOriginal, IdIcono, IdIconoHover, Texto, TextosinTraducir)
    End Sub

    ''' <summary>
    ''' Same two-step translation as Grupo_Icono_Idioma, also filling IdIconoHover when the icon
    ''' part names a second icon.
    ''' </summary>
    Public Shared Sub Grupo_Icono_Idioma_Hover(ByRef aCom As cComunArea, ByVal TextoOriginal As String, ByRef IdIcono As String, ByRef IdIconoHover As String, ByRef Texto As String, ByRef TextosinTraducir As String)
        Dim Traducido As String = aCom.GetWord(TextoOriginal, Nothing)
        IdIcono = IdDeIcono(Traducido, IdIconoHover)
        If IdIcono = "" Then
            Texto = Traducido
            TextosinTraducir = TextoOriginal
            Exit Sub
        End If
        TextosinTraducir = QuitarIndicadorDeIcono(Traducido)
        Texto = aCom.GetWord(TextosinTraducir, Nothing)
    End Sub

    ''' <summary>
    ''' Removes one leading "¬" after trimming, so "¬Actividad" becomes "Actividad".
    ''' </summary>
    Public Shared Function QuitarIndicadorDeIdioma(ByVal cad As String) As String
        If cad Is Nothing Then
            Return cad
        ElseIf cad.Trim() = String.Empty Then
            Return cad
        End If
        cad = cad.Trim()
        If cad.Substring(0, 1) = INDICADOR_IDIOMA Then
            cad = cad.Substring(1, cad.Length - 1)
        End If
        Return cad
    End Function

    ''' <summary>
    ''' Each character of Prohibidos that is not in NOPROHIBIR is removed from Cadena wherever it
    ''' occurs, ignoring case. With Prohibidos "#a$", "a" is kept and "#" and "$" are removed.
    ''' </summary>
    Public Shared Function QuitarCaracteresProhibidos(ByVal Cadena As String, ByVal Prohibidos As String) As String
        If cUtilCadena.IsNull(Prohibidos) Or cUtilCadena.IsNull(Cadena) Then
            Return Cadena
        End If
        Dim Caracter As String = String.Empty
        For s As Integer = 0 To Prohibidos.Length - 1
            Caracter = CStr(Prohibidos(s))
            If Not NOPROHIBIR.Contains(Caracter.ToLower()) Then
                Cadena = Replace(Cadena, Caracter, String.Empty, 1, -1, CompareMethod.Text)
            End If
        Next
        ' Microsoft.VisualBasic.Replace returns Nothing when given an empty string, so a Cadena
        ' emptied before the last forbidden character ends up as Nothing; this returns an empty
        ' string instead.
        Return If(Cadena, String.Empty)
    End Function

    ''' <summary>
    ''' Returns Prohibidos with every NOPROHIBIR character removed, so "#A,$" becomes "#$".
    ''' </summary>
    Public Shared Function ListaFinalDeCaracteresProhibidos(ByVal Prohibidos As String) As String
        If cUtilCadena.IsNull(Prohibidos) Then
            Return Prohibidos
        End If
        Dim Caracter As String = String.Empty
        For s As Integer = 0 To NOPROHIBIR.Length - 1
            Caracter = CStr(NOPROHIBIR(s))
            ' The check and the removal both ignore case.
            If Prohibidos.ToLower().Contains(Caracter.ToLower()) Then
                Prohibidos = Replace(Prohibidos, Caracter, String.Empty, 1, -1, CompareMethod.Text)
            End If
        Next
        Return Prohibidos
    End Function

    ''' <summary>
    ''' Scans for "[%...%]" blocks by hand. Each block's trimmed content is translated with GetWord,
    ''' and every identical copy of the block in the result is replaced. Searching continues in the
    ''' original string after the closing marker. An opening marker with no closing one stops the
    ''' scan and returns what has been replaced so far. Any exception returns the input unchanged.
    ''' </summary>
    Public Shared Function TraducirDentroDeCadena2(ByVal Cadena As String, ByVal aCom As cComunArea) As String
        If String.IsNullOrEmpty(Cadena) Then
            Return Cadena
        ElseIf Not Cadena.Contains(INDICADOR_INICIOBLOQUE) Then
            Return Cadena
        End If
        Dim Resultado As String = Cadena
        Try
            Dim Fin As Integer = 0
            Dim Inicio As Integer = Cadena.IndexOf(INDICADOR_INICIOBLOQUE, Fin)
            While Inicio >= 0
                Fin = Cadena.IndexOf(INDICADOR_FINBLOQUE, Inicio + INDICADOR_INICIOBLOQUE.Length)
                If Fin < 0 Then
                    Return Resultado
                End If
                Dim Bloque As String = Cadena.Substring(Inicio, Fin - Inicio + INDICADOR_FINBLOQUE.Length)
                Dim Traduccion As String = aCom.GetWord(Bloque.Replace(INDICADOR_INICIOBLOQUE, String.Empty).Replace(INDICADOR_FINBLOQUE, String.Empty).Trim(), Nothing)
                Resultado = Resultado.Replace(Bloque, Traduccion)
                Inicio = Cadena.IndexOf(INDICADOR_INICIOBLOQUE, Fin)
            End While
            Return Resultado
        Catch ex As Exception
            Return Cadena
        End Try
    End Function

    ''' <summary>
    ''' Regex form of TraducirDentroDeCadena2: each block's content has any icon prefix removed
    ''' before translation, but it is not trimmed. The lazy pattern takes the shortest block, and
    ''' since "." does not match a newline, a block split across lines stays in place.
    ''' </summary>
    Public Shared Function TraducirDentroDeCadena(ByVal Cadena As String, ByVal aCom As cComunArea) As String
        If String.IsNullOrEmpty(Cadena) Then
            Return Cadena
        ElseIf Not Cadena.Contains(INDICADOR_INICIOBLOQUE) Then
            Return Cadena
        End If
        Dim Resultado As String = Cadena
        Try
            Dim Patron As String = "\[%.*?%\]"
            Resultado = Cadena
            Dim oRegex As New Regex(Patron)
            Dim oMatch As Match = oRegex.Match(Cadena)
            Dim Bloque As String = String.Empty
            Dim Traduccion As String = String.Empty
            While oMatch.Success
                Bloque = oMatch.Value
                Traduccion = aCom.GetWord(QuitarIndicadorDeIcono(Bloque.Replace("[%", String.Empty).Replace("%]", String.Empty)), Nothing)
                Resultado = Resultado.Replace(Bloque, Traduccion)
                oMatch = oMatch.NextMatch()
            End While
            Return Resultado
        Catch ex As Exception
            Return Cadena
        End Try
    End Function

    ''' <summary>
    ''' Rewrites "[$%...%$]" blocks holding invariant-culture numbers in the user's culture.
    ''' "1234567" is parsed as Long and formatted "N0". "1234.5" keeps its one decimal with "N1". A
    ''' value containing "e" uses the culture's default decimal count. A value with two or more dots
    ''' is left as the whole block. With "." grouping and "," decimals, "1234.5" shows as "1.234,5".
    ''' </summary>
    Public Shared Function SustituirNumerosDentroDeCadena(ByVal Cadena As String, ByVal aCom As cComunArea) As String
        If String.IsNullOrEmpty(Cadena) Then
            Return Cadena
        ElseIf Not Cadena.Contains(INDICADOR_INICIOBLOQUE_NUMERICO) Then
            Return Cadena
        End If
        Dim Resultado As String = Cadena
        Try
            Dim Patron As String = "\[\$%.*?%\$\]"
            Resultado = Cadena
            Dim oRegex As New Regex(Patron)
            Dim oMatch As Match = oRegex.Match(Cadena)
            Dim Bloque As String = String.Empty
            Dim Valor As String = String.Empty
            While oMatch.Success
                Bloque = oMatch.Value
                Valor = oMatch.Value.Replace("[$%", String.Empty).Replace("%$]", String.Empty)
                Dim Partes() As String
                If Valor.IndexOf("e", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Valor = Double.Parse(Valor, CultureInfo.InvariantCulture).ToString("N" & CStr(aCom.Cultura.NumberFormat.NumberDecimalDigits), aCom.Cultura)
                Else
                    Partes = Valor.Split("."c)
                    If Partes.Length = 1 Then
                        Valor = Long.Parse(Valor, CultureInfo.InvariantCulture).ToString("N0", aCom.Cultura)
                    ElseIf Partes.Length = 2 Then
                        Valor = Double.Parse(Valor, CultureInfo.InvariantCulture).ToString("N" & CStr(Partes(1).Length), aCom.Cultura)
                    Else
                        Valor = Bloque
                    End If
                End If
                Resultado = Resultado.Replace(Bloque, Valor)
                oMatch = oMatch.NextMatch()
            End While
            Return Resultado
        Catch ex As Exception
            Return Cadena
        End Try
    End Function

    ''' <summary>
    ''' Rewrites "[dt%...%dt]" blocks, and the older "[ƒ%...%ƒ]" form, with the formats held by
    ''' aCom. The content's length selects the format: 4 characters use FormatoHora, 8 FormatoFecha,
    ''' 12 FormatoFechaHora and 14 FormatoFechaHoraSegundos. Any other length replaces the block
    ''' with its bare content.
    ''' </summary>
    Public Shared Function SustituirFechasDentroDeCadena(ByVal Cadena As String, ByVal aCom As cComunArea) As String
        If String.IsNullOrEmpty(Cadena) Then
            Return Cadena
        ElseIf Not Cadena.Contains(INDICADOR_INICIOBLOQUE_FECHA_) And Not Cadena.Contains(INDICADOR_INICIOBLOQUE_FECHA_OLD) Then
            Return Cadena
        End If
        Dim Resultado As String = Cadena
        Try
            ' Old markers are converted before matching, so one pattern covers both forms. Because
            ' Cadena itself is overwritten, the error path also returns the converted text rather
            ' than the original input.
            Cadena = Cadena.Replace(INDICADOR_INICIOBLOQUE_FECHA_OLD, INDICADOR_INICIOBLOQUE_FECHA_).Replace(INDICADOR_FINBLOQUE_FECHA_OLD, INDICADOR_FINBLOQUE_FECHA_)
            Dim Patron As String = "\[dt%.*?%dt\]"
            Resultado = Cadena
            Dim oRegex As New Regex(Patron)
            Dim oMatch As Match = oRegex.Match(Cadena)
            Dim Bloque As String = String.Empty
            Dim Valor As String = String.Empty
            While oMatch.Success
                Bloque = oMatch.Value
                Valor = oMatch.Value.Replace("[dt%", String.Empty).Replace("%dt]", String.Empty)
                Dim Fecha As New cALVAVEXFecha(Valor, "dd/MM/yyyy", Nothing)
                If Valor.Length = 4 Then
                    Valor = Fecha.ToString(aCom.FormatoHora)
                ElseIf Valor.Length = 8 Then
                    Valor = Fecha.ToString(aCom.FormatoFecha)
                ElseIf Valor.Length = 12 Then
                    Valor = Fecha.ToString(aCom.FormatoFechaHora)
                ElseIf Valor.Length = 14 Then
                    Valor = Fecha.ToString(aCom.FormatoFechaHoraSegundos)
                End If
                Resultado = Resultado.Replace(Bloque, Valor)
                oMatch = oMatch.NextMatch()
            End While
            Return Resultado
        Catch ex As Exception
            Return Cadena
        End Try
    End Function

    ''' <summary>
    ''' Explicit values keep each kind's number fixed even if members are reordered.
    ''' </summary>
    Public Enum Tipo As Integer
        SinDeterminar = 0
        Icono = 1
        Campo_Formulario = 2
        Campo_Texto_Ordenacion = 3
        Campo_URL = 4
        Campo_Mail = 5
        Campo_File = 6
        Campo_Image = 7
    End Enum

End Class
