Namespace _Comunes

    Partial Public Class cQueryGen

        ''' <summary>
        ''' Condición Operador1 Cond Operador2. Un texto como operando es SQL (una columna, un
        ''' literal, una lista para IN), un cParam va como parámetro y un cQueryGen como subselect.
        ''' </summary>
        Public Class cCond
            Inherits cExp
            Public Property Operador1 As cExp
            Public Property Cond As eTipoCond
            Public Property Operador2 As cExp

            Public Sub New()
            End Sub
            Public Sub New(ByVal Operador1 As Object, ByVal Cond As eTipoCond, Optional ByVal Operador2 As Object = Nothing)
                Me.Operador1 = _Obj2Exp(Operador1)
                Me.Cond = Cond
                Me.Operador2 = _Obj2Exp(Operador2)
            End Sub

            ''' <summary>
            ''' Operador1 is built before Operador2, so its parameters are registered first in Ctx.
            ''' Operador1 must be set, because every path builds it.
            ''' </summary>
            Friend Overrides Function Build(ByVal Ctx As cContexto) As String
                Dim A As String = Operador1.Build(Ctx)
                ' A cExpNull second operand counts as missing, so it can turn Igual and Distinto
                ' into null tests.
                Dim SinOperador2 As Boolean = Operador2 Is Nothing OrElse TypeOf Operador2 Is cExpNull
                Select Case Cond
                    Case eTipoCond.EsNulo : Return A & " IS NULL"
                    Case eTipoCond.EsNoNulo : Return A & " IS NOT NULL"
                    ' Without a second operand, Igual becomes IS NULL rather than "= NULL", which
                    ' in SQL never matches any row.
                    Case eTipoCond.Igual : If SinOperador2 Then Return A & " IS NULL"
                    Case eTipoCond.Distinto : If SinOperador2 Then Return A & " IS NOT NULL"
                    ' With an Operador2, ceExpresion does not return here; it falls through to the
                    ' equality in Case Else.
                    Case eTipoCond.ceExpresion : If Operador2 Is Nothing Then Return A
                End Select
                ' Reached for every comparison that needs a right side, so Like, the order
                ' comparisons, In and NotIn all require Operador2 to be set.
                Dim B As String = Operador2.Build(Ctx)
                Select Case Cond
                    Case eTipoCond.Distinto : Return A & " <> " & B
                    Case eTipoCond.Like : Return A & " LIKE " & B
                    Case eTipoCond.Mayor : Return A & " > " & B
                    Case eTipoCond.MayorOIgual : Return A & " >= " & B
                    Case eTipoCond.MenorQue : Return A & " < " & B
                    Case eTipoCond.MenorOIgual : Return A & " <= " & B
                    Case eTipoCond.In, eTipoCond.NotIn
                        ' Un subselect ya trae sus paréntesis.
                        If Not TypeOf Operador2 Is cExpSubselect Then B = "(" & B & ")"
                        Return A & If(Cond = eTipoCond.In, " IN ", " NOT IN ") & B
                    ' Igual with a real second operand and ceExpresion with an Operador2 both end
                    ' here as equality.
                    Case Else : Return A & " = " & B
                End Select
            End Function
        End Class

    End Class

End Namespace
