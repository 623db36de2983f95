Imports System.Globalization

Namespace _Evaluator

    ''' <summary>
    ''' Evaluates the expression of a rule condition once its field variables have been replaced
    ''' by their values. It knows numbers (with a dot), texts in single or double quotes (a
    ''' doubled quote stands for one), null, true and false, parentheses, the arithmetic
    ''' operators + - * / % (+ joins texts), the comparisons == = != &lt;&gt; &lt; &lt;= &gt; &gt;= and
    ''' the logic operators &amp;&amp; and, || or, ! not (keywords in any case).
    ''' </summary>
    Public NotInheritable Class Evaluator

        ''' <summary>
        ''' The text being parsed and the read position are the only state the grammar functions
        ''' share: each one starts reading at pPos and leaves it just past what it consumed, so
        ''' every evaluation needs its own instance.
        ''' </summary>
        Private ReadOnly pTexto As String
        Private pPos As Integer = 0

        Private Sub New(ByVal aTexto As String)
            ' A Nothing expression becomes empty text, which then fails in pPrimario as an
            ' unexpected end, like any empty expression.
            pTexto = If(aTexto, String.Empty)
        End Sub

        ''' <summary>
        ''' Truth of the expression: a number is true when it is not 0, a text when it is not
        ''' empty, null is false. A syntax error throws a FormatException.
        ''' </summary>
        Public Shared Function EvalToBool(ByVal aExpresion As String) As Boolean
            ' Parsing starts at the lowest-precedence rule, so the whole expression is read as a
            ' single or-chain.
            Dim E As New Evaluator(aExpresion)
            Dim Valor As Object = E.pO()
            ' Anything left after the top rule returns is a syntax error: in "1 2", pO stops after
            ' "1" and the leftover "2" throws here.
            E.pBlancos()
            If E.pPos < E.pTexto.Length Then Throw New FormatException("Unexpected '" & E.pTexto.Substring(E.pPos) & "' in expression: " & aExpresion)
            Return pABool(Valor)
        End Function

#Region "Grammar, from the lowest precedence to the highest"
        ''' <summary>
        ''' Left-associative or-chain where both operands are always parsed and evaluated. A lone
        ''' operand passes through unchanged, so "'a'" stays text until EvalToBool converts it.
        ''' </summary>
        Private Function pO() As Object
            Dim A As Object = pY()
            While pOperador("||", "or") IsNot Nothing
                Dim B As Object = pY()
                A = pABool(A) Or pABool(B)
            End While
            Return A
        End Function

        ''' <summary>
        ''' Built from pNo operands, so and binds tighter than or: "a or b and c" is a or (b and c).
        ''' </summary>
        Private Function pY() As Object
            Dim A As Object = pNo()
            While pOperador("&&", "and") IsNot Nothing
                Dim B As Object = pNo()
                A = pABool(A) And pABool(B)
            End While
            Return A
        End Function

        ''' <summary>
        ''' The word not sits above comparisons, so "not 1 = 2" is not (1 = 2), which is true. The
        ''' symbol ! sits in pUnario instead, so "!1 = 2" is (!1) = 2, which is false = 2 and so
        ''' false.
        ''' </summary>
        Private Function pNo() As Object
            If pOperador("not") IsNot Nothing Then Return Not pABool(pNo())
            Return pComparacion()
        End Function

        ''' <summary>
        ''' Comparisons chain from the left: "1 &lt; 2 &lt; 3" becomes true &lt; 3, and true counts
        ''' as 1, so the result is true. Two-character operators are listed before their
        ''' one-character prefixes so that "&lt;=" is not read as "&lt;".
        ''' </summary>
        Private Function pComparacion() As Object
            Dim A As Object = pSuma()
            Dim Op As String = pOperador("==", "!=", "<>", "<=", ">=", "=", "<", ">")
            While Op IsNot Nothing
                A = pCompara(A, Op, pSuma())
                Op = pOperador("==", "!=", "<>", "<=", ">=", "=", "<", ">")
            End While
            Return A
        End Function

        ''' <summary>
        ''' + concatenates as soon as either side is text: "1 + 2 + 'x'" gives 3, then "3x", while
        ''' "'2' - 1" gives 1 because - always converts to numbers.
        ''' </summary>
        Private Function pSuma() As Object
            Dim A As Object = pProducto()
            Dim Op As String = pOperador("+", "-")
            While Op IsNot Nothing
                Dim B As Object = pProducto()
                If Op = "+" AndAlso (TypeOf A Is String OrElse TypeOf B Is String) Then
                    A = pATexto(A) & pATexto(B)
                ElseIf Op = "+" Then
                    A = pANumero(A) + pANumero(B)
                Else
                    A = pANumero(A) - pANumero(B)
                End If
                Op = pOperador("+", "-")
            End While
            Return A
        End Function

        ''' <summary>
        ''' Always yields a Double. Division follows floating-point rules, so 1/0 is infinity and
        ''' 0/0 or 5 % 0 is NaN, which pABool treats as false.
        ''' </summary>
        Private Function pProducto() As Object
            Dim A As Object = pUnario()
            Dim Op As String = pOperador("*", "/", "%")
            While Op IsNot Nothing
                Dim X As Double = pANumero(A), Y As Double = pANumero(pUnario())
                A = If(Op = "*", X * Y, If(Op = "/", X / Y, X Mod Y))
                Op = pOperador("*", "/", "%")
            End While
            Return A
        End Function

        ''' <summary>
        ''' Prefix operators recurse, so "- -2" and "!!x" nest. They bind tighter than * and /, and
        ''' "1 - -2" evaluates to 3.
        ''' </summary>
        Private Function pUnario() As Object
            If pOperador("!") IsNot Nothing Then Return Not pABool(pUnario())
            If pOperador("-") IsNot Nothing Then Return -pANumero(pUnario())
            If pOperador("+") IsNot Nothing Then Return pANumero(pUnario())
            Return pPrimario()
        End Function

        ''' <summary>
        ''' Whitespace is skipped here because the character test below looks at pPos directly
        ''' rather than going through pOperador.
        ''' </summary>
        Private Function pPrimario() As Object
            pBlancos()
            If pPos >= pTexto.Length Then Throw New FormatException("Unexpected end of expression: " & pTexto)
            Dim C As Char = pTexto(pPos)
            If C = "("c Then
                pPos += 1
                ' A parenthesis restarts at the lowest rule, so the full grammar is available
                ' inside it.
                Dim V As Object = pO()
                If pOperador(")") Is Nothing Then Throw New FormatException("Missing ')' in expression: " & pTexto)
                Return V
            ElseIf C = "'"c OrElse C = """"c Then
                Return pCadena(C)
            ElseIf (C >= "0"c AndAlso C <= "9"c) OrElse C = "."c Then
                Dim Ini As Integer = pPos
                ' Digits and dots are scanned greedily with no sign or exponent, so a malformed
                ' literal such as "1.2.3" or "." makes Double.Parse throw a FormatException.
                While pPos < pTexto.Length AndAlso ((pTexto(pPos) >= "0"c AndAlso pTexto(pPos) <= "9"c) OrElse pTexto(pPos) = "."c)
                    pPos += 1
                End While
                Return Double.Parse(pTexto.Substring(Ini, pPos - Ini), NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture)
            ElseIf pOperador("null") IsNot Nothing Then
                Return Nothing
            ElseIf pOperador("true") IsNot Nothing Then
                Return True
            ElseIf pOperador("false") IsNot Nothing Then
                Return False
            End If
            ' Any other word, such as a field name left unreplaced, ends up here.
            Throw New FormatException("Unexpected '" & pTexto.Substring(pPos) & "' in expression: " & pTexto)
        End Function
#End Region

#Region "Reading"
        Private Sub pBlancos()
            While pPos < pTexto.Length AndAlso Char.IsWhiteSpace(pTexto(pPos))
                pPos += 1
            End While
        End Sub

        ''' <summary>
        ''' Takes the first of aOps found at the current position and returns it, or Nothing. A
        ''' word operator (and, or, not, null...) matches in any case and only as a whole word.
        ''' </summary>
        Private Function pOperador(ByVal ParamArray aOps As String()) As String
            ' The first listed operator that matches wins, so callers must order longer operators
            ' before their prefixes. Leading blanks are consumed even when nothing matches.
            pBlancos()
            For Each Op As String In aOps
                If String.Compare(pTexto, pPos, Op, 0, Op.Length, StringComparison.OrdinalIgnoreCase) <> 0 Then Continue For
                Dim Fin As Integer = pPos + Op.Length
                ' The whole-word test applies only to operators that start with a letter, so
                ' "nullx" or "order" do not match null or or.
                If Char.IsLetter(Op(0)) AndAlso Fin < pTexto.Length AndAlso (Char.IsLetterOrDigit(pTexto(Fin)) OrElse pTexto(Fin) = "_"c) Then Continue For
                pPos = Fin
                Return Op
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Entered with pPos on the opening quote. Only the same quote character closes the text,
        ''' and the other kind is kept literally: 'it''s' gives it's, and 'a"b' gives a"b.
        ''' </summary>
        Private Function pCadena(ByVal aComilla As Char) As String
            Dim Sb As New Text.StringBuilder
            pPos += 1
            While pPos < pTexto.Length
                If pTexto(pPos) = aComilla Then
                    If pPos + 1 < pTexto.Length AndAlso pTexto(pPos + 1) = aComilla Then
                        Sb.Append(aComilla)
                        pPos += 2
                        Continue While
                    End If
                    pPos += 1
                    Return Sb.ToString
                End If
                Sb.Append(pTexto(pPos))
                pPos += 1
            End While
            Throw New FormatException("Unclosed text in expression: " & pTexto)
        End Function
#End Region

#Region "Values"
        ''' <summary>
        ''' Text is judged by its length alone, so '0' and 'false' are both true.
        ''' </summary>
        Private Shared Function pABool(ByVal V As Object) As Boolean
            If V Is Nothing Then Return False
            If TypeOf V Is Boolean Then Return CBool(V)
            If TypeOf V Is Double Then Return CDbl(V) <> 0 AndAlso Not Double.IsNaN(CDbl(V))
            Return CStr(V).Length > 0
        End Function

        ''' <summary>
        ''' Uses the invariant culture, so 1.5 becomes "1.5". Null becomes the text "null", so "null
        ''' + 'x'" gives "nullx".
        ''' </summary>
        Private Shared Function pATexto(ByVal V As Object) As String
            If V Is Nothing Then Return "null"
            If TypeOf V Is Boolean Then Return If(CBool(V), "true", "false")
            If TypeOf V Is Double Then Return CDbl(V).ToString(CultureInfo.InvariantCulture)
            Return CStr(V)
        End Function

        ''' <summary>
        ''' null is 0, true 1 and false 0; a text must hold a number.
        ''' </summary>
        Private Shared Function pANumero(ByVal V As Object) As Double
            Dim D As Double
            If pEsNumero(V, D) Then Return D
            Throw New FormatException("'" & pATexto(V) & "' is not a number")
        End Function

        ''' <summary>
        ''' Text is trimmed and parsed with a sign, decimals and exponent allowed: " 12 " gives 12,
        ''' while "abc" or empty text returns False.
        ''' </summary>
        Private Shared Function pEsNumero(ByVal V As Object, ByRef D As Double) As Boolean
            If V Is Nothing Then D = 0 : Return True
            If TypeOf V Is Boolean Then D = If(CBool(V), 1, 0) : Return True
            If TypeOf V Is Double Then D = CDbl(V) : Return True
            Dim S As String = CStr(V).Trim
            Return S <> String.Empty AndAlso Double.TryParse(S, NumberStyles.Float, CultureInfo.InvariantCulture, D)
        End Function

        ''' <summary>
        ''' null equals only null and is neither less nor greater than anything. Two texts compare
        ''' as texts (ordinal); otherwise, when both sides are numbers, as numbers; else as texts.
        ''' </summary>
        Private Shared Function pCompara(ByVal A As Object, ByVal Op As String, ByVal B As Object) As Boolean
            ' Examples: "'10' < '9'" is true because both sides are text and compare ordinally,
            ' while "10 < '9'" is false because it compares numerically. "1 = true" is true
            ' because true counts as 1. "'abc' = 1" compares as the texts "abc" and "1".
            Dim Igual As Boolean = (Op = "==" OrElse Op = "=")
            Dim Distinto As Boolean = (Op = "!=" OrElse Op = "<>")
            If A Is Nothing OrElse B Is Nothing Then
                If Igual Then Return A Is Nothing AndAlso B Is Nothing
                If Distinto Then Return Not (A Is Nothing AndAlso B Is Nothing)
                Return False
            End If
            Dim R As Integer
            Dim X As Double, Y As Double
            If Not (TypeOf A Is String AndAlso TypeOf B Is String) AndAlso pEsNumero(A, X) AndAlso pEsNumero(B, Y) Then
                R = X.CompareTo(Y)
            Else
                R = String.CompareOrdinal(pATexto(A), pATexto(B))
            End If
            Select Case Op
                Case "<" : Return R < 0
                Case "<=" : Return R <= 0
                Case ">" : Return R > 0
                Case ">=" : Return R >= 0
                ' Only the four equality spellings reach this branch, since pComparacion passes no
                ' other operators.
                Case Else : Return If(Igual, R = 0, R <> 0)
            End Select
        End Function
#End Region

    End Class

End Namespace
