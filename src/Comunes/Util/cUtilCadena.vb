Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace _Comunes

    ''' <summary>
    ''' Utilidades de cadenas: nulos y vacíos, conversiones de texto a número y a booleano, cadenas
    ''' para SQL, para LIKE, para Javascript, para URL y para nombres de fichero. Todo es Shared: los
    ''' ficheros la importan (Imports _Comunes.cUtilCadena) y llaman a sus miembros sin calificar.
    ''' </summary>
    Public NotInheritable Class cUtilCadena

        Private Sub New()
        End Sub

        ''' <summary>Cadena vacía.</summary>
        Public Const strEmpty As String = ""

        ' Bloque que la traducción busca dentro de una cadena: [%¬texto%] se traduce con la clave ¬texto.
        Private Const INICIOBLOQUE_TRADUCIR As String = "[%¬"
        Private Const FINBLOQUE As String = "%]"
        Private Const PREFIJO_ERROR As String = "ERROR: "

#Region "Nulos"

        ''' <summary>
        ''' True si el valor es Nothing, DBNull o un texto vacío o de solo espacios. "0" no es nulo.
        ''' </summary>
        Public Shared Function IsNull(ByVal aValor As Object) As Boolean
            If aValor Is Nothing OrElse TypeOf aValor Is DBNull Then Return True
            Return String.IsNullOrWhiteSpace(aValor.ToString)
        End Function

        ''' <summary>Lo contrario de IsNull.</summary>
        Public Shared Function IsNotNull(ByVal aValor As Object) As Boolean
            Return Not IsNull(aValor)
        End Function

        ''' <summary>El valor como texto para mostrar: Nothing y DBNull dan cadena vacía.</summary>
        Public Shared Function aPantalla(ByVal aValor As Object) As String
            If aValor Is Nothing OrElse TypeOf aValor Is DBNull Then Return String.Empty
            Return aValor.ToString
        End Function

#End Region

#Region "Conversiones"

        ''' <summary>
        ''' Texto a booleano: 1, -1, true, si, s, yes, y, on y verdadero son True; 0, false, no, n,
        ''' off y falso son False; otro número es True si no es cero. Lo demás da aDefecto.
        ''' </summary>
        Public Shared Function Str2Bool(ByVal aValor As Object, Optional ByVal aDefecto As Boolean = False) As Boolean
            If IsNull(aValor) Then Return aDefecto
            If TypeOf aValor Is Boolean Then Return CBool(aValor)
            Select Case aValor.ToString.Trim.ToLowerInvariant
                Case "1", "-1", "true", "si", "sí", "s", "yes", "y", "on", "verdadero" : Return True
                Case "0", "false", "no", "n", "off", "falso" : Return False
            End Select
            Dim Num As Double
            If pParsearNumero(aValor, Num) Then Return Num <> 0
            Return aDefecto
        End Function

        ''' <summary>Texto a entero; aDefecto si no es un número entero válido.</summary>
        Public Shared Function Str2Int(ByVal aValor As Object, ByVal aDefecto As Integer) As Integer
            Dim Num As Double
            If Not pParsearNumero(aValor, Num) Then Return aDefecto
            If Num > Integer.MaxValue OrElse Num < Integer.MinValue Then Return aDefecto
            Return CInt(Num)
        End Function

        ''' <summary>Texto a número (Double); aDefecto si no es un número.</summary>
        Public Shared Function Str2Num(ByVal aValor As Object, ByVal aDefecto As Double) As Double
            Dim Num As Double
            If pParsearNumero(aValor, Num) Then Return Num
            Return aDefecto
        End Function

        ''' <summary>
        ''' True si el texto es un número escrito sin más: signo opcional, dígitos y decimales con
        ''' punto o coma. No admite espacios, exponentes, hexadecimales ni símbolos de moneda.
        ''' </summary>
        Public Shared Function MyIsNumeric(ByVal aValor As Object) As Boolean
            If IsNull(aValor) Then Return False
            Return Regex.IsMatch(aValor.ToString, "^[+-]?\d+([.,]\d+)?$")
        End Function

        ' Números con punto decimal (configuración, XML) y, si no, en la cultura actual.
        Private Shared Function pParsearNumero(ByVal aValor As Object, ByRef aNumero As Double) As Boolean
            If IsNull(aValor) Then Return False
            If TypeOf aValor Is Boolean Then Return False
            Dim Txt As String = aValor.ToString.Trim
            Return Double.TryParse(Txt, NumberStyles.Float, CultureInfo.InvariantCulture, aNumero) OrElse
                   Double.TryParse(Txt, NumberStyles.Float, CultureInfo.CurrentCulture, aNumero)
        End Function

#End Region

#Region "SQL"

        ''' <summary>
        ''' Con aConComillas, el valor como literal de texto SQL: comillas simples dobladas y entre
        ''' comillas simples; sin él, el texto de CadenaSQL con las comillas como están (va como
        ''' parámetro). aLongitudMaxima (si es mayor que 0) recorta el valor antes de escaparlo.
        ''' Nothing y DBNull son cadena vacía ('' con comillas). Ejemplo: O'Neil da 'O''Neil'.
        ''' </summary>
        Public Shared Function SQL(ByVal aValor As Object, Optional ByVal aConComillas As Boolean = True, Optional ByVal aLongitudMaxima As Integer = -1) As String
            Dim Txt As String = CadenaSQL(aPantalla(aValor), aLongitudMaxima)
            If aConComillas Then Return "'" & Txt.Replace("'", "''") & "'"
            Return Txt
        End Function

        ''' <summary>
        ''' El texto listo para guardarse en una columna de texto: Nothing da cadena vacía, se quitan
        ''' los caracteres nulos (Chr(0)) y se recorta a aLongitudMaxima si es mayor que 0. No lo
        ''' escapa: es para valores que van como parámetro.
        ''' </summary>
        Public Shared Function CadenaSQL(ByVal aCadena As String, ByVal aLongitudMaxima As Integer) As String
            Return Truncar(If(aCadena, String.Empty).Replace(ChrW(0), String.Empty), aLongitudMaxima)
        End Function

        ''' <summary>Comillas simples dobladas, para un valor que se pega en una condición SQL.</summary>
        Public Shared Function CambiarCaracteresEspecialesSQL(ByVal aCadena As String) As String
            Return If(aCadena, String.Empty).Replace("'", "''")
        End Function

        ''' <summary>
        ''' Texto de búsqueda para un LIKE: sin espacios alrededor, en minúsculas y con los comodines
        ''' escapados para que valgan como caracteres. En SQL Server con corchetes ([%], [_], [[]); en
        ''' PostgreSQL con barra invertida (\%, \_, \\). Oracle no tiene escape sin cláusula ESCAPE, y
        ''' allí los comodines quedan como están. No dobla comillas: eso lo hace SQL().
        ''' </summary>
        Public Shared Function NormalizarCadenaParaSQLLike(ByVal aCadena As String, ByVal aTipoBD As String) As String
            Dim Txt As String = If(aCadena, String.Empty).Trim.ToLower
            Dim Tipo As String = If(aTipoBD, String.Empty).ToLowerInvariant
            If Tipo.Contains("oracle") Then Return Txt
            If Tipo.Contains("postgre") Then Return Txt.Replace("\", "\\").Replace("%", "\%").Replace("_", "\_")
            Return Txt.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]")
        End Function

#End Region

#Region "Comparaciones y normalización"

        ''' <summary>
        ''' Texto para comparar: sin espacios alrededor, en minúsculas y sin acentos. "  Ágata " da "agata".
        ''' </summary>
        Public Shared Function NormalizarCadenaParaComparaciones(ByVal aCadena As String) As String
            Return NormalizarCadenaParaQuitarAcentos(If(aCadena, String.Empty).Trim.ToLower)
        End Function

        ''' <summary>
        ''' Patrón para el operador Like de VB, normalizado como NormalizarCadenaParaComparaciones y con
        ''' los caracteres especiales de Like ([ ? * #) entre corchetes para que valgan como tales.
        ''' aTipoBD no cambia nada: Like se evalúa en VB.
        ''' </summary>
        Public Shared Function NormalizacadenaparaVBLike(ByVal aCadena As String, ByVal aTipoBD As String) As String
            Return NormalizarCadenaParaComparaciones(aCadena).Replace("[", "[[]").Replace("?", "[?]").Replace("*", "[*]").Replace("#", "[#]")
        End Function

        ''' <summary>Quita tildes, diéresis y demás marcas: "Ñandú" da "Nandu".</summary>
        Public Shared Function NormalizarCadenaParaQuitarAcentos(ByVal aCadena As String) As String
            If String.IsNullOrEmpty(aCadena) Then Return String.Empty
            Dim Sb As New StringBuilder(aCadena.Length)
            For Each C As Char In aCadena.Normalize(NormalizationForm.FormD)
                If CharUnicodeInfo.GetUnicodeCategory(C) <> UnicodeCategory.NonSpacingMark Then Sb.Append(C)
            Next
            Return Sb.ToString.Normalize(NormalizationForm.FormC)
        End Function

        ''' <summary>
        ''' Nombre de fichero válido en Windows y en Unix: los caracteres \ / : * ? " &lt; &gt; | y los de
        ''' control pasan a "_".
        ''' </summary>
        Public Shared Function NormalizarCadenaParaNombreDeFichero(ByVal aCadena As String) As String
            If String.IsNullOrEmpty(aCadena) Then Return String.Empty
            Return Regex.Replace(aCadena, "[\\/:*?""<>|\x00-\x1F]", "_")
        End Function

        ''' <summary>True si aCadena contiene aBuscado sin distinguir mayúsculas.</summary>
        Public Shared Function ContanisIgnoreCase(ByVal aCadena As String, ByVal aBuscado As String) As Boolean
            If aCadena Is Nothing OrElse aBuscado Is Nothing Then Return False
            Return aCadena.IndexOf(aBuscado, StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        ''' <summary>
        ''' True si la lista separada por comas tiene el elemento, sin espacios alrededor y sin
        ''' distinguir mayúsculas. "pdf, exe" contiene "EXE".
        ''' </summary>
        Public Shared Function ListaSeparadaConComasContiene(ByVal aLista As String, ByVal aElemento As String) As Boolean
            If IsNull(aLista) OrElse aElemento Is Nothing Then Return False
            For Each Item As String In aLista.Split(","c)
                If String.Equals(Item.Trim, aElemento.Trim, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function

#End Region

#Region "Transformaciones"

        ''' <summary>
        ''' Sustituye cada aparición de aBuscado por aNuevo sin distinguir mayúsculas. Nothing como
        ''' aNuevo quita lo buscado.
        ''' </summary>
        Public Shared Function Reemplazar(ByVal aCadena As String, ByVal aBuscado As String, ByVal aNuevo As String) As String
            If String.IsNullOrEmpty(aCadena) OrElse String.IsNullOrEmpty(aBuscado) Then Return If(aCadena, String.Empty)
            Return Regex.Replace(aCadena, Regex.Escape(aBuscado), If(aNuevo, String.Empty).Replace("$", "$$"), RegexOptions.IgnoreCase)
        End Function

        ''' <summary>Los primeros aLongitud caracteres; con aLongitud menor que 1, el texto entero.</summary>
        Public Shared Function Truncar(ByVal aCadena As String, ByVal aLongitud As Integer) As String
            If aCadena Is Nothing Then Return String.Empty
            If aLongitud < 1 OrElse aCadena.Length <= aLongitud Then Return aCadena
            Return aCadena.Substring(0, aLongitud)
        End Function

        ''' <summary>Primera letra en mayúscula y el resto en minúscula: "NBCAMPOID" da "Nbcampoid".</summary>
        Public Shared Function Capitalizar(ByVal aCadena As String) As String
            If String.IsNullOrEmpty(aCadena) Then Return String.Empty
            Return aCadena.Substring(0, 1).ToUpper & aCadena.Substring(1).ToLower
        End Function

        ''' <summary>
        ''' Devuelve lo que hay antes del primer aSeparador y deja en aCadena lo que hay después. Sin
        ''' separador devuelve toda la cadena y la deja vacía. "S12¬Alfa" con "¬" da "S12" y deja "Alfa".
        ''' </summary>
        Public Shared Function PalabraCortada(ByRef aCadena As String, ByVal aSeparador As String) As String
            If aCadena Is Nothing Then aCadena = String.Empty
            Dim Pos As Integer = If(String.IsNullOrEmpty(aSeparador), -1, aCadena.IndexOf(aSeparador, StringComparison.Ordinal))
            Dim Palabra As String
            If Pos < 0 Then
                Palabra = aCadena
                aCadena = String.Empty
            Else
                Palabra = aCadena.Substring(0, Pos)
                aCadena = aCadena.Substring(Pos + aSeparador.Length)
            End If
            Return Palabra
        End Function

        ''' <summary>
        ''' Pares clave/valor: "a=1&amp;b=2" con "&amp;" y "=" da a→1, b→2. Un par sin separador de valor
        ''' tiene valor vacío; una clave repetida se queda con el último valor.
        ''' </summary>
        Public Shared Function DobleSplit(ByVal aCadena As String, ByVal aSeparadorPares As String, ByVal aSeparadorValor As String) As SortedList
            Dim Lista As New SortedList
            If IsNull(aCadena) Then Return Lista
            For Each Par As String In aCadena.Split(New String() {aSeparadorPares}, StringSplitOptions.RemoveEmptyEntries)
                Dim Pos As Integer = Par.IndexOf(aSeparadorValor, StringComparison.Ordinal)
                Dim Clave As String = If(Pos < 0, Par, Par.Substring(0, Pos)).Trim
                If Clave <> String.Empty Then Lista(Clave) = If(Pos < 0, String.Empty, Par.Substring(Pos + aSeparadorValor.Length))
            Next
            Return Lista
        End Function

        ''' <summary>Cadena aleatoria de aLongitud letras minúsculas y dígitos.</summary>
        Public Shared Function RamdomString(ByVal aLongitud As Integer) As String
            Const Caracteres As String = "abcdefghijklmnopqrstuvwxyz0123456789"
            Dim Bytes(Math.Max(aLongitud, 0) - 1) As Byte
            Using Rng As New Security.Cryptography.RNGCryptoServiceProvider
                Rng.GetBytes(Bytes)
            End Using
            Dim Sb As New StringBuilder(Bytes.Length)
            For Each B As Byte In Bytes
                Sb.Append(Caracteres(B Mod Caracteres.Length))
            Next
            Return Sb.ToString
        End Function

#End Region

#Region "Web, log y mensajes"

        ''' <summary>
        ''' El texto como literal Javascript entre aComilla (comilla doble si no se indica): barra
        ''' invertida, la comilla, saltos de línea y tabuladores escapados; "&lt;/" pasa a "&lt;\/" para
        ''' no cerrar un bloque script. Nothing da el literal vacío.
        ''' </summary>
        Public Shared Function Str2JavascriptParametro(ByVal aValor As Object, Optional ByVal aComilla As String = """") As String
            If String.IsNullOrEmpty(aComilla) Then aComilla = """"
            Dim Txt As String = aPantalla(aValor).Replace("\", "\\").Replace(aComilla, "\" & aComilla)
            Txt = Txt.Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t").Replace("</", "<\/")
            Return aComilla & Txt & aComilla
        End Function

        ''' <summary>El texto codificado para un valor de URL (los espacios como %20). Nothing da cadena vacía.</summary>
        Public Shared Function Str2URLEncode(ByVal aValor As Object) As String
            Return Uri.EscapeDataString(aPantalla(aValor))
        End Function

        ''' <summary>
        ''' Quita de un HTML lo que puede ejecutar código: los elementos script, style, iframe, frame,
        ''' object, embed, applet, meta, link y base, los atributos on... y las URL javascript: o vbscript:.
        ''' </summary>
        Public Shared Function SanitizeHTML(ByVal aHTML As String) As String
            If String.IsNullOrEmpty(aHTML) Then Return String.Empty
            Const Etiquetas As String = "script|style|iframe|frame|frameset|object|embed|applet|meta|link|base"
            Dim Opc As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            Dim Res As String = Regex.Replace(aHTML, "<(" & Etiquetas & ")\b[^>]*>.*?</\1\s*>", String.Empty, Opc)
            Res = Regex.Replace(Res, "</?(" & Etiquetas & ")\b[^>]*>", String.Empty, Opc)
            Res = Regex.Replace(Res, "\s+on\w+\s*=\s*(""[^""]*""|'[^']*'|[^\s>]+)", String.Empty, Opc)
            Res = Regex.Replace(Res, "(href|src|action|style)\s*=\s*([""']?)\s*(javascript|vbscript)\s*:[^""'>]*\2", "$1=$2#$2", Opc)
            Return Res
        End Function

        ''' <summary>Texto para un campo de una línea de log: sin saltos de línea ni "|" (el separador).</summary>
        Public Shared Function CadenaParaValorDeLog(ByVal aCadena As String) As String
            If aCadena Is Nothing Then Return String.Empty
            Return aCadena.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ").Replace("|", "/")
        End Function

        ''' <summary>
        ''' Marca el texto como subcadena a traducir: [%¬texto%]. La traducción (GetWord) busca esos
        ''' bloques y pone en su lugar el texto de la clave ¬texto. Un texto vacío no se marca.
        ''' </summary>
        Public Shared Function SubcadenaParaTraducir(ByVal aCadena As String) As String
            If IsNull(aCadena) Then Return String.Empty
            Return INICIOBLOQUE_TRADUCIR & aCadena & FINBLOQUE
        End Function

        ''' <summary>El mensaje marcado como error ("ERROR: " delante, una sola vez).</summary>
        Public Shared Function AddError(ByVal aMensaje As String) As String
            If IsNull(aMensaje) Then Return String.Empty
            If aMensaje.StartsWith(PREFIJO_ERROR, StringComparison.OrdinalIgnoreCase) Then Return aMensaje
            Return PREFIJO_ERROR & aMensaje
        End Function

#End Region

    End Class

End Namespace
