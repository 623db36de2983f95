Imports _Evaluator

''' <summary>
''' The expression evaluator of rule conditions (_Evaluator.Evaluator.EvalToBool), one test a rule.
''' The expressions are written as rules leave them once their field variables are replaced by
''' values: numbers with a dot, texts in quotes with quotes doubled, null for an empty field.
''' </summary>
Public Class EvaluatorTests

    <Fact>
    Public Sub Compara_numeros_como_numeros()
        Assert.True(Evaluator.EvalToBool("10 > 9"))
        Assert.True(Evaluator.EvalToBool("2.50 == 2.5"))
        Assert.True(Evaluator.EvalToBool("202401311200 >= 202401010000"))
        Assert.False(Evaluator.EvalToBool("3 <> 3"))
    End Sub

    <Fact>
    Public Sub Compara_textos_con_comillas_dobladas()
        Assert.True(Evaluator.EvalToBool("'O''Brien' = ""O'Brien"""))
        Assert.True(Evaluator.EvalToBool("'abc' != 'ABC'"))
    End Sub

    <Fact>
    Public Sub Null_solo_es_igual_a_null()
        Assert.True(Evaluator.EvalToBool("null == null"))
        Assert.False(Evaluator.EvalToBool("null = 0"))
        Assert.False(Evaluator.EvalToBool("null < 5"))
        Assert.False(Evaluator.EvalToBool("null"))
    End Sub

    <Fact>
    Public Sub Logica_y_parentesis()
        Assert.True(Evaluator.EvalToBool("1 = 1 && (2 > 3 || 'a' = 'a')"))
        Assert.False(Evaluator.EvalToBool("NOT (1 = 1) or false"))
        Assert.True(Evaluator.EvalToBool("!(1 > 2) AND true"))
    End Sub

    <Fact>
    Public Sub Aritmetica_con_precedencia()
        Assert.True(Evaluator.EvalToBool("2 + 3 * 4 == 14"))
        Assert.True(Evaluator.EvalToBool("(2 + 3) * 4 - 20 / 2 == 10"))
        Assert.True(Evaluator.EvalToBool("'a' + 1 == 'a1'"))
    End Sub

    <Fact>
    Public Sub Error_de_sintaxis_lanza_FormatException()
        Assert.Throws(Of FormatException)(Function() Evaluator.EvalToBool("1 = = 1"))
        Assert.Throws(Of FormatException)(Function() Evaluator.EvalToBool("(1 = 1"))
        Assert.Throws(Of FormatException)(Function() Evaluator.EvalToBool("campo = 1"))
    End Sub

End Class
