' Maps one row of the AGENDATRABAJO table to an object. Each row links an agenda entry (IdAgenda)
' to one contract (ContratoId) and carries seen, mark, mode, minutes and last-access data for it.
' LoadXRow fills an instance from a query result, and Insert, Update and Delete write it back, all
' keyed by the pair AGENDA and CONTRATO. The Modificado flag and the two last-access dates are
' state shared between these methods. Shared helpers do bulk updates of VISTO or MARCA for the
' current user's contract, and read the participants of one agenda or the entries a contract has
' not yet seen.
Imports System.Web.HttpContext
Imports System.Text.RegularExpressions
Imports System.Web
Imports _Comunes
Imports _Comunes.cUtilColecciones
<Serializable()>
Public Class cAgendaTrabajo

    Inherits cClaseBaseConCCom


    ''' <summary>
    ''' Kept as a string but passed through CInt before every write, so a non-numeric value makes
    ''' the statement throw, and the calling method then returns False.
    ''' </summary>
    Public IdAgenda As String = String.Empty
    Public Minutos As Integer = 0
    Public TipoActividad As eCatalogAgenda = eCatalogAgenda.Actividad
    Public Fecha As New cALVAVEXFecha
    Public FUltAcc As New cALVAVEXFecha
    ''' <summary>
    ''' Holds the last access time as loaded from the database, which lets OriginalFUlAcc still
    ''' report it after FUltAcc is moved forward in memory.
    ''' </summary>
    Protected pOriginalFUlAcc As New cALVAVEXFecha
    Public ParticipanteNb As String = String.Empty
    Public ParticipanteApell As String = String.Empty
    Public ContratoId As String = String.Empty
    Public ActividadId As String = String.Empty
    Public ActividadNb As String = String.Empty
    Public pVisto As Boolean = False
    Public pMarca As Boolean = False
    Public Modo As eModoAgenda = eModoAgenda.Participante
    Public IdContratoQuienIncorpora As String = String.Empty
    Public CuandoIncorpora As New cALVAVEXFecha
    Public QuienIncorporaNb As String = String.Empty
    Public QuienIncorporaApell As String = String.Empty
    ''' <summary>
    ''' Starts True for a fresh object, and LoadXRow, Insert and Update set it to False once memory
    ''' and database agree.
    ''' </summary>
    Public Modificado As Boolean = True
    Public Confirmado As Integer = 0
    Public checkRespuestas As Integer = -1

    Public Sub New(ByRef Com As cComunArea)
        MyBase.New(Com)

    End Sub
    ReadOnly Property ParticipanteNombreCompleto() As String
        Get
            Return Me.MiCom.CadenaNombre_(Me.ParticipanteNb, Me.ParticipanteApell)
        End Get
    End Property
    ''' <summary>
    ''' Returns the earlier of the loaded last-access date and the current FUltAcc, falling back to
    ''' FUltAcc when nothing was loaded. If MarcarcomoVisto has just moved FUltAcc to now, the
    ''' getter keeps returning the older loaded value, because only FUltAcc changes there.
    ''' </summary>
    Property OriginalFUlAcc() As cALVAVEXFecha
        Get
            If Me.pOriginalFUlAcc Is Nothing OrElse Me.pOriginalFUlAcc.IsNothing Then
                Return Me.FUltAcc
            ElseIf Me.pOriginalFUlAcc.Fecha < Me.FUltAcc.Fecha Then
                Return Me.pOriginalFUlAcc
            Else
                Return Me.FUltAcc
            End If

        End Get
        Set(ByVal Value As cALVAVEXFecha)
            Me.pOriginalFUlAcc = Value
        End Set
    End Property
    ReadOnly Property QuienIncorporaNombreCompleto() As String
        Get
            Return Me.MiCom.CadenaNombre_(Me.QuienIncorporaNb, Me.QuienIncorporaApell)
        End Get
    End Property

    Public Property Visto() As Boolean
        Get
            Return Me.pVisto
        End Get
        Set(ByVal value As Boolean)
            Me.pVisto = value
        End Set
    End Property
    Public Property Marca() As Boolean
        Get
            Return Me.pMarca
        End Get
        Set(ByVal value As Boolean)
            Me.pMarca = value
        End Set
    End Property

    ''' <summary>
    ''' Fills the fields from the current row of Sel without advancing it, and the caller does the
    ''' MoveNext. It returns False with no field changed when Sel is already at EOF, and also
    ''' returns False when any read throws.
    ''' </summary>
    Function LoadXRow(ByRef Sel As cSelect_) As Boolean
        Try
            If Sel.EOF Then
                Return False
            End If
            ' Assigning Nothing to a Long gives 0, the same value as the fallback passed to
            ' CampoNum below.
            Dim Fuac As Long = Nothing

            Me.Minutos = Sel.CampoNum("Minutos", 0)
            Me.TipoActividad = Sel.CampoNum("Tipo")
            Me.IdAgenda = Sel.Campo("Id").ToString
            Me.Fecha = New cALVAVEXFecha(Sel.CampoNum("Fecha"), "dd/MM/yyyy")
            Fuac = Sel.CampoNum("FUltAcc", 0)
            ' A stored FUltAcc of 0 or less means the entry was never accessed, so both dates keep
            ' their previous values, which are the empty defaults on a new instance.
            If Fuac > 0 Then
                Me.FUltAcc = New cALVAVEXFecha(Fuac)
                pOriginalFUlAcc = New cALVAVEXFecha(Fuac)
            End If
            Me.ParticipanteNb = Sel.Campo("NbParticipante").ToString
            Me.ParticipanteApell = Sel.Campo("ApellParticipante").ToString
            Me.ContratoId = Sel.Campo("Contrato").ToString
            Me.ActividadId = Sel.Campo("Actividad").ToString
            Me.ActividadNb = Sel.Campo("NbActividad").ToString

            Me.pVisto = Sel.CampoBool("Visto")
            Me.pMarca = Sel.CampoBool("Marca")

            Me.Modo = Sel.CampoNum("Modo", 0)
            Me.IdContratoQuienIncorpora = Sel.Campo("QuienIncorpora").ToString
            Me.CuandoIncorpora = New cALVAVEXFecha(Sel.CampoNum("CuandoIncorpora"), "dd/MM/yyyy")
            Me.QuienIncorporaNb = Sel.Campo("QuienIncorporaNb").ToString
            Me.QuienIncorporaApell = Sel.Campo("QuienIncorporaApell").ToString

            ' 2 is the fallback passed to CampoNumSiExiste. The column list in
            ' LeerListaParticipantesXIdAgenda does not include CONFIRMADO.
            Me.Confirmado = Sel.CampoNumSiExiste("Confirmado", 2)

            ' Cleared last, so an exception in any read above leaves the flag at its previous
            ' value.
            Me.Modificado = False

            Return True
        Catch ex As Exception
            Me.TrataError(ex, "LoadXRow", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts this agenda and contract pair after Validar passes. The audit entry is written only
    ''' if the insert did not throw, since an exception jumps straight to the catch block.
    ''' </summary>
    Function Insert() As Boolean
        Try
            If Not Me.Validar Then
                Return False
            End If

            ' Because the value is cleared here, the IsNothingOrNull check below takes its first
            ' branch, and the column is filled by the database function expression.
            Me.CuandoIncorpora = Nothing 'Ojo que aqui vaciamos el valor para que su valor real lo coja de la BBDD

            Dim oQG = Me.NewQueryGen()
            With oQG
                .TipoOperacion = cQueryGen.eTipoOperacion.Insert
                .Table = "AGENDATRABAJO"
                .Values.Add(New cQueryGen.cParam2Insert("A", CInt(Me.IdAgenda), cQueryGen.eTipoDato.NumericoEntero, "AGENDA"))
                .Values.Add(New cQueryGen.cParam2Insert("C", CInt(Me.ContratoId), cQueryGen.eTipoDato.NumericoEntero, "CONTRATO"))

                ' A value of 0 or less adds no MINUTOS value to the insert.
                If Me.Minutos > 0 Then
                    .Values.Add(New cQueryGen.cParam2Insert("MIN", Me.Minutos, cQueryGen.eTipoDato.NumericoEntero, "MINUTOS"))
                End If
                .Values.Add(New cQueryGen.cParam2Insert("VIS", IIf(Me.pVisto, 1, 0), cQueryGen.eTipoDato.NumericoEntero, "VISTO"))
                .Values.Add(New cQueryGen.cParam2Insert("MD", CType(Me.Modo, Integer), cQueryGen.eTipoDato.NumericoEntero, "MODO"))
                .Values.Add(New cQueryGen.cParam2Insert("MRK", IIf(Me.pMarca, 1, 0), cQueryGen.eTipoDato.NumericoEntero, "MARCA"))
                ' When no incorporating contract is set, the current user's contract id from MiCom
                ' is recorded as the one who added the row.
                If cUtilCadena.IsNull(Me.IdContratoQuienIncorpora) Then
                    .Values.Add(New cQueryGen.cParam2Insert("QI", Me.MiCom.MiContratoId, cQueryGen.eTipoDato.NumericoEntero, "QUIENINCORPORA"))
                Else
                    .Values.Add(New cQueryGen.cParam2Insert("QI", CInt(Me.IdContratoQuienIncorpora), cQueryGen.eTipoDato.NumericoEntero, "QUIENINCORPORA"))
                End If
                If cALVAVEXFechaBase.IsNothingOrNull(Me.CuandoIncorpora) Then
                    'Creamos el campo a la manera de mssql sin aportar valores, los valores se dan en el obj cQueryGen
                    Me.CuandoIncorpora = New cALVAVEXFecha(Now)
                    ' The in-memory value is set to the application server's Now, while the stored
                    ' value comes from the database function, so the two can differ slightly.
                    .Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "CUANDOINCORPORA"))
                Else
                    .Values.Add(New cQueryGen.cParam2Insert("CI", Me.CuandoIncorpora.ToString("yyyyMMddHHmm"), cQueryGen.eTipoDato.fecha, "CUANDOINCORPORA"))
                End If

                .DbgTipo = CDebugItem.eTipoCodigo.DML
                .DbgInfo = Me.DbgInfo("Insert", "AGENDA=" & Me.IdAgenda, "CONTRATO=" & Me.ContratoId)
                .Build_And_Execute_Insert()
            End With
            Call cAuditoria.LogAudit_Agenda_(Me.MiCom, IdAgenda, cAuditoria.eAuditoriaAccion.AniadirNotificado, Me.ContratoId, Me.ContratoId)
            Me.Modificado = False
            Return True
        Catch ex As Exception
            Me.TrataError(ex, "Insert", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the editable columns of the row matched by both AGENDA and CONTRATO. QUIENINCORPORA
    ''' and CUANDOINCORPORA are not part of this update, so they keep the values written by Insert.
    ''' </summary>
    Function Update() As Boolean
        Try
            If Not Me.Validar Then
                Return False
            End If

            Dim oQG = Me.NewQueryGen()
            With oQG
                .TipoOperacion = cQueryGen.eTipoOperacion.Update
                .Table = "AGENDATRABAJO"
                .Values.Add(New cQueryGen.cParam2Insert("VIS", IIf(Me.pVisto, 1, 0), cQueryGen.eTipoDato.NumericoEntero, "VISTO"))
                .Values.Add(New cQueryGen.cParam2Insert("MD", CType(Me.Modo, Integer), cQueryGen.eTipoDato.NumericoEntero, "MODO"))
                .Values.Add(New cQueryGen.cParam2Insert("MRK", IIf(Me.pMarca, 1, 0), cQueryGen.eTipoDato.NumericoEntero, "MARCA"))
                ' An unset FUltAcc is stored as 0, which is the value LoadXRow treats as never
                ' accessed. Otherwise the date goes in as a yyyyMMddHHmm number.
                .Values.Add(New cQueryGen.cParam2Insert("FUA", IIf(cALVAVEXFechaBase.IsNothingOrNull(Me.FUltAcc), "0", Me.FUltAcc.ToString("yyyyMMddHHmm")), cQueryGen.eTipoDato.NumericoEntero, "FULTACC"))
                ' Zero minutes is written as NULL rather than 0, so 0 clears the column and 30
                ' stores 30.
                If Me.Minutos = 0 Then
                    .Values.Add(New cQueryGen.cParam2Insert_Expr("MIN", New cQueryGen.cExpNull, cQueryGen.eTipoDato.NumericoEntero, "MINUTOS"))
                Else
                    .Values.Add(New cQueryGen.cParam2Insert("MIN", Me.Minutos, cQueryGen.eTipoDato.NumericoEntero, "MINUTOS"))
                End If

                Dim PA = .AddParam(New cQueryGen.cParam("PA", CInt(Me.IdAgenda), cQueryGen.eTipoDato.NumericoEntero))
                Dim PC = .AddParam(New cQueryGen.cParam("PC", CInt(Me.ContratoId), cQueryGen.eTipoDato.NumericoEntero))

                .WhereCondition.Booleancond = cQueryGen.eBooleanCond.Y
                .WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, PA))
                .WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Igual, PC))

                .DbgTipo = CDebugItem.eTipoCodigo.DML
                .DbgInfo = Me.DbgInfo("Update", "AGENDA=" & Me.IdAgenda)
                .Build_And_Execute_Update()
            End With
            Me.Modificado = False
            Return True
        Catch ex As Exception
            Me.TrataError(ex, "Update", "", False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The audit entry is written only when pDelete returns True, and that includes the case where
    ''' pDelete returns True without deleting because IdAgenda is empty.
    ''' </summary>
    Function Delete() As Boolean
        Try
            If Me.pDelete Then
                Call cAuditoria.LogAudit_Agenda_(Me.MiCom, IdAgenda, cAuditoria.eAuditoriaAccion.EliminarNotificado, Me.ContratoId, Me.ContratoId)
                Return True
            End If
            Return False
        Catch ex As Exception
            Me.TrataError(ex, "Delete", "", False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True with no statement run when IdAgenda is empty. It returns False for rows in
    ''' TomaDecisiones mode, which are never deleted here.
    ''' </summary>
    Protected Function pDelete() As Boolean
        Try

            If cUtilCadena.IsNull(Me.IdAgenda) Then
                Return True
            End If
            If Me.Modo = eModoAgenda.TomaDecisiones Then
                Return False
            End If

            Dim OQG = Me.NewQueryGen()
            With OQG
                .TipoOperacion = cQueryGen.eTipoOperacion.Delete
                .Table = "AGENDATRABAJO"
                Dim PA = .AddParam(New cQueryGen.cParam("PA", CInt(Me.IdAgenda), cQueryGen.eTipoDato.NumericoEntero))
                Dim PC = .AddParam(New cQueryGen.cParam("PC", CInt(Me.ContratoId), cQueryGen.eTipoDato.NumericoEntero))
                .WhereCondition.Booleancond = cQueryGen.eBooleanCond.Y
                .WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, PA))
                .WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Igual, PC))
                .DbgTipo = CDebugItem.eTipoCodigo.DML
                .DbgInfo = Me.DbgInfo("pDelete", "AGENDA=" & Me.IdAgenda, "CONTRATO=" & Me.ContratoId)
                .Build_And_Execute_Delete()
            End With

            Return True
        Catch ex As Exception
            Me.TrataError(ex, "pDelete", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Both ids must be non-empty. Or evaluates both tests, so no short-circuit order matters here.
    ''' </summary>
    Function Validar() As Boolean

        If cUtilCadena.IsNull(Me.IdAgenda) Or cUtilCadena.IsNull(Me.ContratoId) Then
            Return False
        End If
        Return True

    End Function


    ''' <summary>
    ''' Passing valorVisto twice means marking as seen also stamps the last-access date, while
    ''' marking as unseen writes only VISTO.
    ''' </summary>
    Overloads Function MarcarcomoVisto(ByVal valorVisto As Boolean) As Boolean
        Return MarcarcomoVisto(valorVisto, valorVisto)
    End Function

    ''' <summary>
    ''' Writes VISTO straight to the database, but pVisto in memory is not changed and Modificado is
    ''' not touched.
    ''' </summary>
    Overloads Function MarcarcomoVisto(ByVal valorVisto As Boolean, ByVal ActualizarFechaUltimoAcceso As Boolean) As Boolean
        Try
            ' FUltAcc in memory is always moved to the database's current time, even in the cases
            ' where the value is not written below.
            Me.FUltAcc = New cALVAVEXFecha(Me.BaseDatos.Now)

            Dim OQG = Me.NewQueryGen()
            With OQG
                .TipoOperacion = cQueryGen.eTipoOperacion.Update
                .Table = "AGENDATRABAJO"
                .Values.Add(New cQueryGen.cParam2Insert("VIS", IIf(valorVisto, 1, 0), cQueryGen.eTipoDato.NumericoEntero, "VISTO"))
                ' FULTACC is written only when both flags are True. For example, a call with
                ' (False, True) updates VISTO alone.
                If ActualizarFechaUltimoAcceso And valorVisto Then
                    .Values.Add(New cQueryGen.cParam2Insert("FU", Me.FUltAcc.ToString("yyyyMMddHHmm"), cQueryGen.eTipoDato.fecha, "FULTACC"))
                End If

                Dim PA = .AddParam(New cQueryGen.cParam("PA", CInt(Me.IdAgenda), cQueryGen.eTipoDato.NumericoEntero))
                Dim PC = .AddParam(New cQueryGen.cParam("PC", CInt(Me.ContratoId), cQueryGen.eTipoDato.NumericoEntero))

                .WhereCondition.Booleancond = cQueryGen.eBooleanCond.Y
                .WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.Igual, PA))
                .WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Igual, PC))
                .DbgTipo = CDebugItem.eTipoCodigo.DML
                .DbgInfo = Me.DbgInfo("MarcarcomoVisto", "AGENDA=" & Me.IdAgenda)

                .Build_And_Execute_Update()
            End With
            Return True
        Catch ex As Exception
            Me.TrataError(ex, "MarcarcomoVisto", "", False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets MARCA for several agendas at once, but only on the rows that belong to the current
    ''' user's contract.
    ''' </summary>
    Shared Function MarcarSeguimientoMasivo(ByRef aCom As cComunArea, ByVal Marcar As Boolean, ByVal ListaAgendas As String) As Boolean
        Try
            If ListaAgendas IsNot Nothing Then
                ' Keeps only digits, commas, whitespace and parentheses, so a list such as 12,34;x
                ' becomes 12,34 before it is placed inside the IN expression. A Nothing list is
                ' passed on unchanged.
                ListaAgendas = Regex.Replace(ListaAgendas, "[^0-9,\s()]", "")
            End If
            Dim oQG = aCom.BaseDatos.NewQueryGenerator()
            With oQG
                .TipoOperacion = cQueryGen.eTipoOperacion.Update
                .Table = "AGENDATRABAJO"
                .Values.Add(New cQueryGen.cParam2Insert("MRK", IIf(Marcar, 1, 0), cQueryGen.eTipoDato.NumericoEntero, "MARCA"))
                .WhereCondition.Booleancond = cQueryGen.eBooleanCond.Y
                ' Scoping by MiContratoId means another contract's rows for the same agendas are
                ' left unchanged.
                .WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Igual, CStr(aCom.MiContratoId)))
                .WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.EnLista, New cQueryGen.cExp(ListaAgendas)))
                .DbgTipo = CDebugItem.eTipoCodigo.DML
                .DbgInfo = "cAgendaTrabajo|MarcarSeguimientoMasivo"
                .Build_And_Execute_Update()
            End With
            Return True
        Catch ex As Exception
            TrataErrorSTATIC(ex, aCom, "MarcarSeguimientoMasivo", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as MarcarSeguimientoMasivo, but it writes VISTO instead of MARCA for the listed
    ''' agendas of the current contract.
    ''' </summary>
    Shared Function MarcarComoVistos(ByRef aCom As cComunArea, ByVal value As Boolean, ByVal ListaAgendas As String) As Boolean
        Try
            If ListaAgendas IsNot Nothing Then
                ListaAgendas = Regex.Replace(ListaAgendas, "[^0-9,\s()]", "")
            End If
            Dim oQG = aCom.BaseDatos.NewQueryGenerator()
            With oQG
                .TipoOperacion = cQueryGen.eTipoOperacion.Update
                .Table = "AGENDATRABAJO"
                .Values.Add(New cQueryGen.cParam2Insert("VI", IIf(value, 1, 0), cQueryGen.eTipoDato.NumericoEntero, "VISTO"))
                .WhereCondition.Booleancond = cQueryGen.eBooleanCond.Y
                .WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Igual, CStr(aCom.MiContratoId)))
                .WhereCondition.Condiciones.Add(New cQueryGen.cCond("AGENDA", cQueryGen.eTipoCond.EnLista, New cQueryGen.cExp(ListaAgendas)))
                .DbgTipo = CDebugItem.eTipoCodigo.DML
                .DbgInfo = "cAgendaTrabajo|MarcarComoVistos"
                .Build_And_Execute_Update()
            End With
            Return True
        Catch ex As Exception
            TrataErrorSTATIC(ex, aCom, "MarcarComoVistos", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns one cAgendaTrabajo per participating contract of the agenda, keyed by ContratoId.
    ''' The result is an empty Collection when there are no rows, and Nothing when an exception
    ''' occurs.
    ''' </summary>
    Shared Function LeerListaParticipantesXIdAgenda(ByVal acom As cComunArea, ByVal IdAgenda As String) As Collection

        Try
            Dim lista As New Collection
            Dim oQG = acom.BaseDatos.NewQueryGenerator
            With oQG
                .Columnas = cQueryGen._Str2ListOfColumns("ID,MINUTOS,TIPO,FECHA,FULTACC,NBPARTICIPANTE,APELLPARTICIPANTE,CONTRATO,ACTIVIDAD,NBACTIVIDAD,VISTO,MARCA,MODO,QUIENINCORPORA,CUANDOINCORPORA,QUIENINCORPORANB,QUIENINCORPORAAPELL")
                .Table = "VIEW_TAREA_TRABAJO_LARGA"
                Dim PA = .AddParam(New cQueryGen.cParam("PA", CInt(IdAgenda), cQueryGen.eTipoDato.NumericoEntero))
                .Parameters.Add(PA)
                .WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Igual, PA))
                .DbgTipo = CDebugItem.eTipoCodigo.DML
                .DbgInfo = "cAgendaTrabajo|LeerListaParticipantesXIdAgenda(" & IdAgenda & ")"
                Dim sel = .Build_And_Execute_Select()
                While Not sel.EOF
                    Dim nTareaTrabajo As New cAgendaTrabajo(acom)
                    ' Rows that LoadXRow cannot read are skipped. When two rows share a contract,
                    ' only the first one is kept, because the key is checked before Add.
                    If nTareaTrabajo.LoadXRow(sel) Then
                        If Not lista.Contains(nTareaTrabajo.ContratoId) Then
                            Call lista.Add(nTareaTrabajo, nTareaTrabajo.ContratoId)
                        End If
                    End If
                    Call sel.MoveNext()
                End While
            End With
            Return lista

        Catch ex As Exception
            Call cClaseBase.TrataErrorSTATIC(ex, acom, "LeerListaParticipantesXIdAgenda", False)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the ids of the agenda rows for idContrato whose VISTO is 0, using each id as both
    ''' the item and its key. It returns Nothing on any error.
    ''' </summary>
    Shared Function GetListaIDsDeActividadesSinLeerXUsuario(ByVal aBd As cbasedatos, ByVal idContrato As String) As Collection

        Try
            Dim lista As New Collection
            Dim oQG = aBd.NewQueryGenerator
            With oQG
                .Table = "AGENDATRABAJO"
                ' Distinct removes repeated rows. Collection.Add raises an exception on a
                ' duplicate key, and that would end in the catch block and a Nothing result.
                .Distinct = True
                Dim PC = .AddParam(New cQueryGen.cParam("PC", CInt(idContrato), cQueryGen.eTipoDato.NumericoEntero))
                .Parameters.Add(PC)
                .WhereCondition.Booleancond = cQueryGen.eBooleanCond.Y
                .WhereCondition.Condiciones.Add(New cQueryGen.cCond("VISTO", cQueryGen.eTipoCond.Igual, CStr(0)))
                .WhereCondition.Condiciones.Add(New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.Igual, PC))

                .DbgTipo = CDebugItem.eTipoCodigo.DML
                .DbgInfo = "cAgendaTrabajo|GetListaIDsDeActividadesSinLeerXUsuario(" & idContrato & ")"

                Dim sel = .Build_And_Execute_Select()
                While Not sel.EOF
                    ' No column list is set on this query, so the id is read by position from the
                    ' first column of each row.
                    Dim Id As String = sel.Campo(0).ToString
                    lista.Add(Id, Id)
                    Call sel.MoveNext()
                End While
            End With
            Return lista
        Catch ex As Exception
            Call cClaseBase.TrataErrorSTATIC(ex, aBd, "GetListaIDsDeActividadesSinLeerXUsuario", False)
            Return Nothing
        End Try
    End Function

End Class
