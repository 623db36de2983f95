Namespace _Comunes

    Partial Public Class cQueryGen

        ''' <summary>
        ''' Condiciones (cCond u otros cBooleanExp) unidas con AND u OR según Booleancond; con
        ''' bpNot, NOT de todas unidas con AND. Sin condiciones no escribe nada.
        ''' </summary>
        Public Class cBooleanExp
            Inherits cExp
            Public ReadOnly Property Condiciones As New List(Of cExp)
            Public Property Booleancond As eBooleanCond = eBooleanCond.And

            Public Sub New()
            End Sub
            Public Sub New(ByVal Condicion As cExp)
                Condiciones.Add(Condicion)
            End Sub
            ''' <summary>
            ''' Any value other than Or joins the conditions with AND, including 2; only bpNot also
            ''' negates them.
            ''' </summary>
            Public Sub New(ByVal Condiciones As IEnumerable(Of cExp), Optional ByVal Booleancond As eBooleanCond = eBooleanCond.And)
                Me.Condiciones.AddRange(Condiciones)
                Me.Booleancond = Booleancond
            End Sub

            Public Sub AddCond(ByVal Condicion As cExp)
                Condiciones.Add(Condicion)
            End Sub

            Friend Overrides Function Build(ByVal Ctx As cContexto) As String
                ' Parts that build to an empty string, such as a nested cBooleanExp with no
                ' conditions, are dropped first, so they never leave a dangling AND or OR.
                Dim Partes As List(Of String) = Condiciones.ConvertAll(Function(C) C.Build(Ctx)).FindAll(Function(S) S <> String.Empty)
                If Partes.Count = 0 Then Return String.Empty
                Dim Texto As String = String.Join(If(Booleancond = eBooleanCond.Or, " OR ", " AND "), Partes)
                ' For example, conditions a and b with bpNot give "NOT (a AND b)", wrapped even
                ' when there is only one part.
                If Booleancond = eBooleanCond.bpNot Then Return "NOT (" & Texto & ")"
                ' Example: a single part is returned bare, while a and b with Or give "(a OR b)".
                ' The parentheses keep the grouping when this is nested inside an AND.
                Return If(Partes.Count = 1, Texto, "(" & Texto & ")")
            End Function
        End Class

    End Class

End Namespace
