Namespace _Comunes

    Partial Public Class cQueryGen

        ''' <summary>
        ''' Join con Table (o con SubSelectAsTable) y su alias, del tipo dado (INNER por defecto),
        ''' con las condiciones de OnCondition. La condición del constructor puede ser una o un array.
        ''' </summary>
        Public Class cJoin
            Public Property AliasAs As String
            Public Property Table As String
            Public Property TipoJoin As eTipoJoin
            Public Property SubSelectAsTable As cExpSubselect
            Public Property OnCondition As New cBooleanExp

            Public Sub New(Optional ByVal AliasAs As String = Nothing, Optional ByVal Table As String = Nothing,
                           Optional ByVal TipoJoin As eTipoJoin = eTipoJoin.Inner, Optional ByVal Condicion As Object = Nothing,
                           Optional ByVal Booleancond As eBooleanCond = eBooleanCond.And)
                Me.AliasAs = AliasAs
                Me.Table = Table
                Me.TipoJoin = TipoJoin
                OnCondition.Booleancond = Booleancond
                ' A String is itself IEnumerable (of Char), so it is excluded here; otherwise a
                ' text condition would be split into one condition per character, while an array
                ' or list adds one condition per element through _Obj2Exp.
                If TypeOf Condicion Is IEnumerable AndAlso Not TypeOf Condicion Is String Then
                    For Each C As Object In DirectCast(Condicion, IEnumerable)
                        OnCondition.Condiciones.Add(_Obj2Exp(C))
                    Next
                ElseIf Condicion IsNot Nothing Then
                    OnCondition.Condiciones.Add(_Obj2Exp(Condicion))
                End If
            End Sub

            Friend Function Build(ByVal Ctx As cContexto) As String
                Dim Tipo As String
                ' Any TipoJoin other than Left, Right or Full_Join, including Inner, produces
                ' INNER JOIN.
                Select Case TipoJoin
                    Case eTipoJoin.Left : Tipo = "LEFT JOIN "
                    Case eTipoJoin.Right : Tipo = "RIGHT JOIN "
                    Case eTipoJoin.Full_Join : Tipo = "FULL OUTER JOIN "
                    Case Else : Tipo = "INNER JOIN "
                End Select
                ' When SubSelectAsTable is set it takes precedence over Table; it is built with
                ' the same Ctx, so its parameters travel with the enclosing statement.
                Tipo &= If(SubSelectAsTable Is Nothing, Table, SubSelectAsTable.Build(Ctx))
                If Not String.IsNullOrEmpty(AliasAs) Then Tipo &= " " & AliasAs
                Dim Condicion As String = OnCondition.Build(Ctx)
                ' With no conditions the clause becomes ON 1=1, for example INNER JOIN T a ON 1=1,
                ' so the ON part is never left empty.
                Return Tipo & " ON " & If(Condicion = String.Empty, "1=1", Condicion)
            End Function
        End Class

    End Class

End Namespace
