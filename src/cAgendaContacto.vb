Imports _Comunes

''' <summary>
''' A contact linked to an agenda. The links are AGENDACONTACTO rows (AGENDA, CONTACTO); the
''' contact itself is a CONTACTO row, read as cContacto reads it.
''' </summary>
Public Class cAgendaContacto
    Inherits cContacto

    Public IdAgenda As String = String.Empty

    Public Sub New(ByVal BD As cbasedatos)
        MyBase.New(BD)
    End Sub

    ''' <summary>
    ''' The contacts of one agenda ordered by surname and name, keyed by contact id. Empty when
    ''' there are none; Nothing on any error, including a non-numeric IdAgenda.
    ''' </summary>
    Public Shared Function LeerContactosXAgenda(ByVal aCom As cComunArea, ByVal IdAgenda As String) As Collection
        Try
            Dim Col As New Collection
            Dim Q As cQueryGen = aCom.BaseDatos.NewQueryGenerator
            Q.Table = "CONTACTO"
            Q.AliasAs = "C"
            Q.Columnas.Add(New cQueryGen.cExp("C.*"))
            Q.AddJoin(New cQueryGen.cJoin("AC", "AGENDACONTACTO", cQueryGen.eTipoJoin.Inner)).OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("AC.CONTACTO=C.ID"))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("AGENDA", , "AC"), cQueryGen.eTipoCond.Igual, Q.AddParam(New cQueryGen.cParam("PA", CInt(IdAgenda), cQueryGen.eTipoDato.Numerico))))
            Q.OrderBy.Add(New cQueryGen.cExpCol("APELLIDOS", , "C"))
            Q.OrderBy.Add(New cQueryGen.cExpCol("NOMBRE", , "C"))
            Q.DbgTipo = CDebugItem.eTipoCodigo.Agenda
            Q.DbgInfo = "cAgendaContacto|LeerContactosXAgenda(" & IdAgenda & ")"

            Dim Sel As cSelect_ = Q.Build_And_Execute_Select()
            Do While Not Sel.EOF
                Dim C As New cAgendaContacto(aCom.BaseDatos)
                C.IdAgenda = IdAgenda
                ' A contact linked twice is kept once.
                If C.LoadXRow(Sel) AndAlso Not Col.Contains(C.Id) Then Col.Add(C, C.Id)
                Sel.MoveNext()
            Loop
            Sel.Close()
            Return Col
        Catch ex As Exception
            TrataErrorSTATIC(ex, aCom, "LeerContactosXAgenda", False)
            Return Nothing
        End Try
    End Function

End Class
