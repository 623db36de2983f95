' Defines one node of a rule's decision tree: an operator type, up to three operands that are
' either field names or fixed values, and either a result to assign or a list of child conditions.
' LoadXRow or Insert gives a node its ID and builds FormularioCondicion, and the value operands,
' result and dictamen are read from that form through the Dato* properties. Save, Delete, Validar,
' EvaluarCondicion and NumNivelesInferiores all recurse through CondicionesSiguientes.
' MiReglaVersion supplies both the database access (MiCom) and the rule's data source, which is
' used to resolve operand 1 by name. EvaluarCondicion compares the operands against a collection
' of runtime data, writes a trace into the XML node given by the cReglaEjecucion, and on success
' assigns Resultado and Dictamen or passes control to the children.
Imports System.Xml
Imports System.Text
Imports _Comunes
<Serializable()> _
Partial Public Class cReglaCondicion
    Inherits cClaseBase

#Region "Estructura de datos"
    ''' <summary>
    ''' Insert and pUpdate write these numbers to TIPOCONDICION as integers, and LoadXRow reads them
    ''' back, so the values must not change. No member has the value 6, and any number with no case
    ''' falls into the Case Else branches below.
    ''' </summary>
    Public Enum eTipoReglaOperadorCondicion
        _Sin_Condicion = 0
        Igual = 1
        Mayor = 2
        MayorIgual = 3
        Menor = 4
        MenorIgual = 5
        Diferentes = 7
        EntreDosValores = 8
        Expresion = 9
    End Enum
    ''' <summary>
    ''' Campo means the operand is a name that EvaluarCondicion looks up as a key in
    ''' ConjuntoDeDatos. Valor means the operand is a fixed value held in FormularioCondicion. Each
    ''' operand's choice is stored in its own TIPOOPERADORn column.
    ''' </summary>
    Public Enum eTipoOperador
        _Sin_Definir = 0
        Campo = 1
        Valor = 2
    End Enum
    ''' <summary>
    ''' Valor means that when the condition holds, Resultado and Dictamen are assigned.
    ''' SigienteCondicion means that when it holds, control passes to CondicionesSiguientes and the
    ''' first child that applies a result stops the search.
    ''' </summary>
    Public Enum eTipoReglaResultado
        _Sin_Definir = 0
        Valor = 1
        SigienteCondicion = 2
    End Enum
#End Region

#Region "ATRIBUTOS DB"
    ''' <summary>
    ''' Stays empty until LoadXRow or Insert sets it. Save and Delete treat an empty ID as a row
    ''' that has not been stored yet.
    ''' </summary>
    Protected pID As String = String.Empty
    Public ReadOnly Property ID() As String
        Get
            ID = pID
        End Get
    End Property
    ''' <summary>
    ''' The constructor copies this from the version. Insert and pUpdate write MiReglaVersion.Id,
    ''' not this field.
    ''' </summary>
    Public IdReglaVersion As String = String.Empty
    Public Descripcion As String = String.Empty
    ''' <summary>
    ''' With no initializer this starts at 0, which is _Sin_Condicion, so a new node evaluates as
    ''' true until it is given an operator.
    ''' </summary>
    Public TipoOperadorCondicion As eTipoReglaOperadorCondicion
    Public TipoOperador1 As eTipoOperador = eTipoOperador._Sin_Definir
    Public TipoOperador2 As eTipoOperador = eTipoOperador._Sin_Definir
    Public TipoOperador3 As eTipoOperador = eTipoOperador._Sin_Definir
    ''' <summary>
    ''' NombreOperador1 is both the key into ConjuntoDeDatos at evaluation time and the name passed
    ''' to pDatoXNombre to find the rule data item.
    ''' </summary>
    Public NombreOperador1 As String = String.Empty
    Public NombreOperador2 As String = String.Empty
    Public NombreOperador3 As String = String.Empty
    Public Expresion As String = String.Empty
    ''' <summary>
    ''' Cache behind DatoOperador1. LoadXRow and ActualizaOperadorPrincipal_ set it back to Nothing
    ''' so the next read looks the name up again.
    ''' </summary>
    Public pDatoOperador1 As Object = Nothing
    Public TipoResultado As eTipoReglaResultado = eTipoReglaResultado.Valor
    ''' <summary>
    ''' EvaluarCondicion assigns these strings as they are to the target items' ObjValor. pUpdate
    ''' instead writes the form's values to the RESULTADO and DICTAMEN columns.
    ''' </summary>
    Public Resultado As String = String.Empty
    Public Dictamen As String = String.Empty
    ''' <summary>
    ''' Sort key among sibling conditions. AniadirCondicionSiguiente uses it to decide where a child
    ''' is placed, and that placement fixes the order in which EvaluarCondicion tries the children.
    ''' </summary>
    Public Orden As Integer = 0
    ''' <summary>
    ''' Holds the ID of the parent condition. It is written as a number to IDANTERIOR, and as NULL
    ''' by pUpdate when empty, so it must hold digits or the CInt conversion throws inside the Try.
    ''' </summary>
    Public IDAnterior As String = String.Empty
    ''' <summary>
    ''' Loaded by LoadXRow, but neither Insert nor pUpdate writes it.
    ''' </summary>
    Public IDOContigua As String = String.Empty
#End Region

#Region "Referencias a objetos"
    Public MiReglaVersion As cReglaVersion = Nothing
    ''' <summary>
    ''' A VB Collection keyed by child ID, or unkeyed when a child has no ID.
    ''' AniadirCondicionSiguiente keeps it in ascending Orden.
    ''' </summary>
    Public CondicionesSiguientes As New Collection
    Public CondicionAnterior As cReglaCondicion = Nothing
    Public CondicionOContiguaAnt As cReglaCondicion = Nothing
    Public CondicionOContiguaSig As cReglaCondicion = Nothing
    ''' <summary>
    ''' Created by LoadXRow and Insert. Until then DatoOperador2, DatoOperador3, DatoResultado_ and
    ''' DatoDictamen_ all return Nothing, so pUpdate skips value operands and Validar rejects them.
    ''' </summary>
    Public FormularioCondicion As cReglaFormularioParaCampo = Nothing
#End Region

    ''' <summary>
    ''' clonar sets this to the ID of the source node, which gives a copy a link back to the
    ''' condition it came from.
    ''' </summary>
    Public IdclonadaDe As String = String.Empty
    ''' <summary>
    ''' A Nothing version is accepted. In that case MiCom returns Nothing, and any database call in
    ''' Insert, pUpdate or Delete throws inside its Try and is reported through TrataError.
    ''' </summary>
    Sub New(ByVal aReglaVersion As cReglaVersion)
        MiReglaVersion = aReglaVersion
        If aReglaVersion IsNot Nothing Then IdReglaVersion = aReglaVersion.Id
    End Sub
    Public ReadOnly Property MiCom As cComunArea
        Get
            If MiReglaVersion IsNot Nothing Then Return MiReglaVersion.MiCom Else Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Copies only the scalar configuration. The copy has an empty ID, no FormularioCondicion, no
    ''' children, an empty IDAnterior and an empty operand cache. Saving it therefore inserts a new
    ''' row with no parent, and its value operands are unavailable until a form is attached.
    ''' </summary>
    Public Function clonar() As cReglaCondicion
        Dim tmpNew As New cReglaCondicion(MiReglaVersion) With {.IdReglaVersion = IdReglaVersion, _
                                                                .Descripcion = Descripcion, _
                                                                .TipoOperadorCondicion = TipoOperadorCondicion, _
                                                                .TipoOperador1 = TipoOperador1, _
                                                                .TipoOperador2 = TipoOperador2, _
                                                                .TipoOperador3 = TipoOperador3, _
                                                                .NombreOperador1 = NombreOperador1, _
                                                                .NombreOperador2 = NombreOperador2, _
                                                                .NombreOperador3 = NombreOperador3, _
                                                                .Expresion = Expresion, _
                                                                .TipoResultado = TipoResultado, _
                                                                .Resultado = Resultado, _
                                                                .Dictamen = Dictamen, _
                                                                .Orden = Orden, _
                                                                .IdclonadaDe = ID}
        Return tmpNew
    End Function
    ''' <summary>
    ''' Returns a label that starts with "¬". EvaluarCondicion stores it in the XML "cond" attribute
    ''' and also passes it through MiCom.GetWord for the readable text. Values with no case, such as
    ''' _Sin_Condicion or 6, give "¬Sin condición". No return type is declared, so the result is
    ''' Object.
    ''' </summary>
    Shared Function TipoReglaOperadorCondicion2String(ByVal TipoCond As eTipoReglaOperadorCondicion)
        Select Case TipoCond
            Case eTipoReglaOperadorCondicion.Diferentes
                Return "¬!="
            Case eTipoReglaOperadorCondicion.EntreDosValores
                Return "¬Entre"
            Case eTipoReglaOperadorCondicion.Igual
                Return "¬="
            Case eTipoReglaOperadorCondicion.Mayor
                Return "¬>"
            Case eTipoReglaOperadorCondicion.MayorIgual
                Return "¬>="
            Case eTipoReglaOperadorCondicion.Menor
                Return "¬<"
            Case eTipoReglaOperadorCondicion.MenorIgual
                Return "¬<="
            Case eTipoReglaOperadorCondicion.Expresion
                Return "¬Expresión"
            Case Else
                Return "¬Sin condición"
        End Select
    End Function
    ''' <summary>
    ''' Returns an empty string here. It is Overridable, so a derived class can supply its own log
    ''' text.
    ''' </summary>
    Public Overridable Function ToStringParaLog() As String
        Return String.Empty
    End Function

#Region "Gestión de datos: Insert/Update/Delete"
    ''' <summary>
    ''' Copies one database row into the fields. Numeric columns go through CampoNum with a default
    ''' of 0, then ToString, then an implicit conversion to the enum: a TipoCondicion of 8 becomes
    ''' "8" and then EntreDosValores. A missing "expresion" column gives an empty Expresion. On any
    ''' exception the error is reported and False is returned, with the fields only partly filled.
    ''' </summary>
    Public Function LoadXRow(ByRef aRow As _Comunes.cSelect_) As Boolean
        Try
            pID = aRow.Campo("Id").ToString
            IdReglaVersion = aRow.Campo("IdReglaVersion").ToString
            Descripcion = aRow.Campo("Descripcion").ToString
            TipoOperadorCondicion = aRow.CampoNum("TipoCondicion", 0).ToString
            Expresion = aRow.CampoSiExiste("expresion", "").ToString

            TipoOperador1 = aRow.CampoNum("TipoOperador1", 0).ToString
            NombreOperador1 = aRow.Campo("Operador1").ToString
            ' Clears the operand-1 cache so DatoOperador1 resolves the newly loaded name instead
            ' of a stale one.
            pDatoOperador1 = Nothing

            TipoOperador2 = aRow.CampoNum("TipoOperador2", 0).ToString
            NombreOperador2 = aRow.Campo("Operador2").ToString
            TipoOperador3 = aRow.CampoNum("TipoOperador3", 0).ToString
            NombreOperador3 = aRow.Campo("Operador3").ToString

            TipoResultado = aRow.CampoNum("TipoResultado", 0).ToString
            Resultado = aRow.Campo("Resultado").ToString
            Dictamen = aRow.Campo("Dictamen").ToString
            Orden = aRow.CampoNum("Orden", 0)
            IDAnterior = aRow.Campo("IDAnterior").ToString
            IDOContigua = aRow.Campo("IDOContigua").ToString

            ' Built last, so the form is created with the loaded ID and fields. All value-based
            ' Dato* properties depend on it.
            FormularioCondicion = New cReglaFormularioParaCampo(MiCom, Me)
            Return True
        Catch ex As Exception
            TrataError(ex.Message, "LoadXRow", "", False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' For a node with no ID, Insert runs first to create the row and assign pID. pUpdate then
    ''' always runs, and Save takes its value from pUpdate, not from Insert. Running pUpdate also
    ''' writes the form-backed values that Insert stores only as text.
    ''' </summary>
    Public Function Save(ByRef Mensaje As String) As Boolean
        Try
            Save = False
            If cUtilCadena.IsNull(ID) Then Save = Insert()

            Save = pUpdate()
            ' Children are saved only after this node succeeds. Because And does not
            ' short-circuit, every child is still saved after an earlier child fails, and the
            ' overall result is False if any child failed.
            If Save AndAlso CondicionesSiguientes IsNot Nothing Then
                For Each tmp As cReglaCondicion In CondicionesSiguientes
                    Save = Save And tmp.Save(Mensaje)
                Next
            End If
            Return Save
        Catch ex As Exception
            TrataError(ex.Message, "Save", "", False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds an INSERT into REGLA_CONDICION. Operand columns are added only for operands whose
    ''' type is defined. RESULTADO and DICTAMEN are added only when a result type is set, and
    ''' IDANTERIOR only when it is not empty. Operand values go in as the plain name text, even for
    ''' Valor operands. Returns True only when the database gives back a non-empty ID.
    ''' </summary>
    Public Function Insert() As Boolean
        Try
            Dim NewQ As cQueryGen = MiCom.BaseDatos.NewQueryGenerator
            NewQ.TipoOperacion = cQueryGen.eTipoOperacion.Insert_
            NewQ.Table = "REGLA_CONDICION"
            ' CInt needs the version ID to be numeric. A non-numeric ID throws and is caught, and
            ' the method returns False.
            NewQ.Values.Add(New cQueryGen.cParam2Insert("PIDREGLAVERSION", CInt(MiReglaVersion.Id), cQueryGen.eTipoDato.Numero, "IDREGLAVERSION"))
            NewQ.Values.Add(New cQueryGen.cParam2Insert("PDESCRIPCION", Descripcion, cQueryGen.eTipoDato.Texto, "DESCRIPCION"))
            NewQ.Values.Add(New cQueryGen.cParam2Insert("PTIPOCONDICION", CInt(TipoOperadorCondicion), cQueryGen.eTipoDato.Numero, "TIPOCONDICION"))
            NewQ.Values.Add(New cQueryGen.cParam2Insert("PEXPRESION", Expresion, cQueryGen.eTipoDato.CLOB, "EXPRESION"))

            If TipoOperador1 <> eTipoOperador._Sin_Definir Then
                NewQ.Values.Add(New cQueryGen.cParam2Insert("PTIPOOPERADOR1", CInt(TipoOperador1), cQueryGen.eTipoDato.Numero, "TIPOOPERADOR1"))
                NewQ.Values.Add(New cQueryGen.cParam2Insert("POPERADOR1", NombreOperador1, cQueryGen.eTipoDato.Texto, "OPERADOR1"))
            End If
            If TipoOperador2 <> eTipoOperador._Sin_Definir Then
                NewQ.Values.Add(New cQueryGen.cParam2Insert("PTIPOOPERADOR2", CInt(TipoOperador2), cQueryGen.eTipoDato.Numero, "TIPOOPERADOR2"))
                NewQ.Values.Add(New cQueryGen.cParam2Insert("POPERADOR2", NombreOperador2, cQueryGen.eTipoDato.Texto, "OPERADOR2"))
            End If
            If TipoOperador3 <> eTipoOperador._Sin_Definir Then
                NewQ.Values.Add(New cQueryGen.cParam2Insert("PTIPOOPERADOR3", CInt(TipoOperador3), cQueryGen.eTipoDato.Numero, "TIPOOPERADOR3"))
                NewQ.Values.Add(New cQueryGen.cParam2Insert("POPERADOR3", NombreOperador3, cQueryGen.eTipoDato.Texto, "OPERADOR3"))
            End If
            NewQ.Values.Add(New cQueryGen.cParam2Insert("PTIPORESULTADO", CInt(TipoResultado), cQueryGen.eTipoDato.Numero, "TIPORESULTADO"))
            If TipoResultado <> eTipoReglaResultado._Sin_Definir Then NewQ.Values.Add(New cQueryGen.cParam2Insert("PRESULTADO", Resultado, cQueryGen.eTipoDato.Texto, "RESULTADO"))
            If TipoResultado <> eTipoReglaResultado._Sin_Definir Then NewQ.Values.Add(New cQueryGen.cParam2Insert("RDICTAMEN", Dictamen, cQueryGen.eTipoDato.Texto, "DICTAMEN"))

            If cUtilCadena.IsNotNull(IDAnterior) Then NewQ.Values.Add(New cQueryGen.cParam2Insert("PIDANTERIOR", CInt(IDAnterior), cQueryGen.eTipoDato.Numero, "IDANTERIOR"))
            NewQ.Values.Add(New cQueryGen.cParam2Insert("PORDEN", Orden, cQueryGen.eTipoDato.Numero, "ORDEN"))

            NewQ.DbgTipo = CDebugItem.eTipoCodigo.model_class
            NewQ.DbgInfo = DbgInfo("Insert")
            ' pID comes from the generated ID column. The pUpdate that Save runs next depends on
            ' it for its WHERE clause.
            pID = NewQ.Build_And_Execute_Insert_And_GetId("ID")

            ' The form is created only after the ID exists, so it is built for the stored row.
            FormularioCondicion = New cReglaFormularioParaCampo(MiCom, Me)
            Return Not cUtilCadena.IsNull(ID)
        Catch ex As Exception
            TrataError(ex.Message, "Insert", "", False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes every column of the row matching ID. Operand 1 is always its name as text. Operands 2
    ''' and 3 depend on their type: Valor writes the form field's own typed parameter, renamed to
    ''' the expected P-name; Campo writes the name as text; anything else writes an explicit NULL.
    ''' </summary>
    Protected Function pUpdate() As Boolean
        Try
            Dim NewQ As cQueryGen = MiCom.BaseDatos.NewQueryGenerator

            NewQ.TipoOperacion = cQueryGen.eTipoOperacion.Update_
            NewQ.Table = "REGLA_CONDICION"
            NewQ.Values.Add(New cQueryGen.cParam2Insert("PIDREGLAVERSION", CInt(MiReglaVersion.Id), cQueryGen.eTipoDato.Numero, "IDREGLAVERSION"))
            NewQ.Values.Add(New cQueryGen.cParam2Insert("PDESCRIPCION", Descripcion, cQueryGen.eTipoDato.Texto, "DESCRIPCION"))
            NewQ.Values.Add(New cQueryGen.cParam2Insert("PTIPOCONDICION", CInt(TipoOperadorCondicion), cQueryGen.eTipoDato.Numero, "TIPOCONDICION"))
            NewQ.Values.Add(New cQueryGen.cParam2Insert("PEXPRESION", Expresion, cQueryGen.eTipoDato.CLOB, "EXPRESION"))

            ' All three operand types are written whatever their value, including 0 for
            ' _Sin_Definir, unlike Insert, which leaves undefined ones out.
            NewQ.Values.Add(New cQueryGen.cParam2Insert("PTIPOOPERADOR1", CInt(TipoOperador1), cQueryGen.eTipoDato.Numero, "TIPOOPERADOR1"))
            NewQ.Values.Add(New cQueryGen.cParam2Insert("POPERADOR1", NombreOperador1, cQueryGen.eTipoDato.Texto, "OPERADOR1"))
            NewQ.Values.Add(New cQueryGen.cParam2Insert("PTIPOOPERADOR2", CInt(TipoOperador2), cQueryGen.eTipoDato.Numero, "TIPOOPERADOR2"))
            NewQ.Values.Add(New cQueryGen.cParam2Insert("PTIPOOPERADOR3", CInt(TipoOperador3), cQueryGen.eTipoDato.Numero, "TIPOOPERADOR3"))
            ' If a Valor operand has no form field, the OPERADOR2 column is left out of the
            ' update, so the value stored in the database stays as it was.
            If TipoOperador2 = eTipoOperador.Valor Then
                If Not DatoOperador2 Is Nothing Then
                    Dim aval = DatoOperador2.MiDato.SQlQueryParam2Insert("OPERADOR2")
                    aval.Nombre = "POPERADOR2"
                    NewQ.Values.Add(aval)
                End If
            ElseIf TipoOperador2 = eTipoOperador.Campo Then
                NewQ.Values.Add(New cQueryGen.cParam2Insert("POPERADOR2", NombreOperador2, cQueryGen.eTipoDato.Texto, "OPERADOR2"))
            Else
                NewQ.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "OPERADOR2"))
            End If
            If TipoOperador3 = eTipoOperador.Valor Then
                If Not DatoOperador3 Is Nothing Then
                    Dim aval2 = DatoOperador3.MiDato.SQlQueryParam2Insert("OPERADOR3")
                    aval2.Nombre = "POPERADOR3"
                    NewQ.Values.Add(aval2)
                End If
            ElseIf TipoOperador3 = eTipoOperador.Campo Then
                NewQ.Values.Add(New cQueryGen.cParam2Insert("POPERADOR3", NombreOperador3, cQueryGen.eTipoDato.Texto, "OPERADOR3"))
            Else
                NewQ.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "OPERADOR3"))
            End If

            NewQ.Values.Add(New cQueryGen.cParam2Insert("PTIPORESULTADO", CInt(TipoResultado), cQueryGen.eTipoDato.Numero, "TIPORESULTADO"))
            ' RESULTADO and DICTAMEN are written only for Valor results, and only when the form
            ' has those fields. For SigienteCondicion both columns keep whatever they held before.
            If TipoResultado = eTipoReglaResultado.Valor Then
                If Not DatoResultado_ Is Nothing Then
                    Dim aval = DatoResultado_.MiDato.SQlQueryParam2Insert("RESULTADO")
                    aval.Nombre = "PRESULTADO"
                    NewQ.Values.Add(aval)
                End If
                If Not DatoDictamen_ Is Nothing Then
                    Dim aval = DatoDictamen_.MiDato.SQlQueryParam2Insert("DICTAMEN")
                    aval.Nombre = "PDICTAMEN"
                    NewQ.Values.Add(aval)
                End If
            End If

            ' An empty IDAnterior is written as SQL NULL, which removes any previous link to a
            ' parent.
            If cUtilCadena.IsNull(IDAnterior) Then
                NewQ.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "IDANTERIOR"))
            Else
                NewQ.Values.Add(New cQueryGen.cParam2Insert("PIDANTERIOR", CInt(IDAnterior), cQueryGen.eTipoDato.Numero, "IDANTERIOR"))
            End If
            NewQ.Values.Add(New cQueryGen.cParam2Insert("PORDEN", Orden, cQueryGen.eTipoDato.Numero, "ORDEN"))

            ' CInt(ID) throws for an empty ID, so calling pUpdate before Insert ends in the Catch
            ' and returns False.
            NewQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Igual, NewQ.AddParam(New cQueryGen.cParam("PID", CInt(ID), cQueryGen.eTipoDato.Numero))))
            NewQ.DbgTipo = CDebugItem.eTipoCodigo.model_class
            NewQ.DbgInfo = DbgInfo("pUpdate")
            NewQ.Build_And_Execute_Update()
            Return True
        Catch ex As Exception
            TrataError(ex.Message, "Insert", "", False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes this row and, if asked, its whole subtree. A node with no ID is treated as already
    ''' deleted. With children present and no cascade it sets Mensaje and refuses. A transaction is
    ''' opened only when both IniciarTransaccion and the cascade flag are True. Children are deleted
    ''' with IniciarTransaccion False, so they run inside the caller's transaction and never open
    ''' their own.
    ''' </summary>
    Public Function Delete(ByVal BorarTodasLasCondicionesSiguientes As Boolean, ByRef Mensaje As String, ByVal IniciarTransaccion As Boolean) As Boolean
        If cUtilCadena.IsNull(ID) Then Return True
        Dim iniciadatrans As Boolean = False
        Try
            ' And evaluates both sides here, but both are cheap and have no side effects, so the
            ' result is the same as with AndAlso.
            If CondicionesSiguientes.Count > 0 And Not BorarTodasLasCondicionesSiguientes Then
                Mensaje = MiCom.GetWord("¬Para borrar la condición es necesario borrar antes las condiciones dependientes", Nothing)
                Return False
            End If
            If IniciarTransaccion And BorarTodasLasCondicionesSiguientes Then
                MiCom.BaseDatos.BeginTransaction()
                iniciadatrans = True
            End If

            ' Children are deleted before this node, depth first, so when its own DELETE runs no
            ' child row still refers to it.
            If BorarTodasLasCondicionesSiguientes Then
                For Each tmp As cReglaCondicion In CondicionesSiguientes
                    ' A failure anywhere in the subtree rolls back the transaction this call
                    ' opened and stops the loop. Rows already deleted are kept when no transaction
                    ' was opened here.
                    If Not tmp.Delete(True, Mensaje, False) Then
                        If iniciadatrans Then MiCom.BaseDatos.rollbacktransaction()
                        Return False
                    End If
                Next
            End If

            Dim NewQ As cQueryGen = MiCom.BaseDatos.NewQueryGenerator
            NewQ.TipoOperacion = cQueryGen.eTipoOperacion.Delete_
            NewQ.Table = "REGLA_CONDICION"
            NewQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Igual, NewQ.AddParam(New cQueryGen.cParam("PID", CInt(ID), cQueryGen.eTipoDato.Numero))))

            NewQ.DbgTipo = CDebugItem.eTipoCodigo.model_class
            NewQ.DbgInfo = DbgInfo("Delete")
            NewQ.Build_And_Execute_Delete()

            ' Commits only the transaction this call started. A nested call inside a caller's
            ' transaction leaves the commit to the caller.
            If iniciadatrans Then MiCom.BaseDatos.CommitTransaction()

            Return True
        Catch ex As Exception
            If iniciadatrans Then MiCom.BaseDatos.rollbacktransaction()
            TrataError(ex.Message, "Delete", "", False)
            Return False
        End Try
    End Function
#End Region

#Region "Addicion de condición siguiente"
    ''' <summary>
    ''' Places RCNew among the children, ordered by Orden. Any entry with the same ID is removed
    ''' first, and the collection is rebuilt, putting RCNew just before the first child whose Orden
    ''' is strictly greater. For children with Orden 1, 3 and 5, adding a new 3 gives 1, 3, new 3,
    ''' 5, so ties go after the existing children. Nothing is ignored, and the method does not set
    ''' RCNew.IDAnterior or CondicionAnterior.
    ''' </summary>
    Public Sub AniadirCondicionSiguiente(ByVal RCNew As cReglaCondicion)

        If RCNew IsNot Nothing Then
            ' Removing by key makes re-adding an already stored child act as a move. Without this,
            ' Add would throw on the duplicate key.
            If cUtilCadena.IsNotNull(RCNew.ID) AndAlso CondicionesSiguientes.Contains(RCNew.ID) Then CondicionesSiguientes.Remove(RCNew.ID)
            Dim Insertado As Boolean = False
            Dim Crear As New Collection
            ' The old collection is kept in ColAux and walked while CondicionesSiguientes is
            ' replaced by a fresh one. This avoids changing a collection while enumerating it.
            Dim ColAux As Collection = CondicionesSiguientes
            CondicionesSiguientes = Crear
            For Each tmp As cReglaCondicion In ColAux
                ' Skips RCNew itself when it was already present by reference. This covers unsaved
                ' children, which are unkeyed and so are not removed above.
                If tmp Is RCNew Then Continue For
                If tmp.Orden > RCNew.Orden AndAlso Not Insertado Then
                    CondicionesSiguientes.Add(RCNew, pClaveCondicion(RCNew))
                    Insertado = True
                End If
                CondicionesSiguientes.Add(tmp, pClaveCondicion(tmp))
            Next
            ' When no existing child has a greater Orden, including when the list is empty, RCNew
            ' goes at the end.
            If Not Insertado Then CondicionesSiguientes.Add(RCNew, pClaveCondicion(RCNew))
        End If
    End Sub
    ''' <summary>
    ''' A Nothing key makes Collection.Add store the item without a key. Several unsaved children
    ''' can therefore sit side by side without a duplicate-key error.
    ''' </summary>
    Private Shared Function pClaveCondicion(ByVal aCond As cReglaCondicion) As String
        If cUtilCadena.IsNull(aCond.ID) Then Return Nothing
        Return aCond.ID
    End Function
#End Region

    ''' <summary>
    ''' Returns RecursiveCont plus the largest value returned by any child, where each child is
    ''' called with RecursiveCont + 1. A single leaf gives 1 + 0 = 1, a parent with one leaf gives 1
    ''' + 2 = 3, and a three-level chain gives 1 + (2 + 3) = 6. ControlBuclesInfinitos is passed
    ''' ByVal, so it holds only the "[id]" marks of the current ancestor path. A node that repeats
    ''' an ancestor, including a second unsaved node whose mark is "[]", returns RecursiveCont at
    ''' once.
    ''' </summary>
    Readonly Property NumNivelesInferiores(Optional ByVal RecursiveCont As Integer = 1, Optional ByVal ControlBuclesInfinitos As String = "") As Integer
        Get
            If ControlBuclesInfinitos.Contains("[" & ID & "]") Then
                Return RecursiveCont
            End If
            ControlBuclesInfinitos &= "[" & ID & "]"
            Dim tmp As Integer = 0
            For Each tmpCond As cReglaCondicion In CondicionesSiguientes
                Dim tmpval As Integer = tmpCond.NumNivelesInferiores(RecursiveCont + 1, ControlBuclesInfinitos)
                If tmp < tmpval Then tmp = tmpval
            Next
            Return RecursiveCont + tmp
        End Get
    End Property

#Region "Gestión del tipo de dato"
    ''' <summary>
    ''' Looks the item up once through pDatoXNombre and caches it. If the lookup finds nothing, the
    ''' cache stays Nothing and the lookup is tried again on the next read.
    ''' </summary>
    Public ReadOnly Property DatoOperador1() As cReglaDato
        Get
            If pDatoOperador1 Is Nothing Then
                pDatoOperador1 = pDatoXNombre(Me.NombreOperador1)
            End If
            Return pDatoOperador1
        End Get
    End Property
    ''' <summary>
    ''' Builds a new cReglaDato around the form's "operador2" field on every read, so nothing is
    ''' cached. It returns Nothing before FormularioCondicion exists or when the form has no such
    ''' field.
    ''' </summary>
    Public ReadOnly Property DatoOperador2() As cReglaDato
        Get
            If FormularioCondicion IsNot Nothing Then
                If FormularioCondicion.CamposFormulario.Contains("operador2") Then Return New cReglaDato(FormularioCondicion.CamposFormulario.Item("operador2"))
            End If
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property DatoOperador3() As cReglaDato
        Get
            If FormularioCondicion IsNot Nothing Then
                If FormularioCondicion.CamposFormulario.Contains("operador3") Then Return New cReglaDato(FormularioCondicion.CamposFormulario.Item("operador3"))
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Works the same way for the "resultado" field, and the next property does so for "dictamen".
    ''' pUpdate, Validar and pValidarResultado read these to get typed values and check that they
    ''' are valid.
    ''' </summary>
    Public ReadOnly Property DatoResultado_() As cReglaDato
        Get
            If FormularioCondicion IsNot Nothing Then
                If FormularioCondicion.CamposFormulario.Contains("resultado") Then Return New cReglaDato(FormularioCondicion.CamposFormulario.Item("resultado"))
            End If
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property DatoDictamen_() As cReglaDato
        Get
            If FormularioCondicion IsNot Nothing Then
                If FormularioCondicion.CamposFormulario.Contains("dictamen") Then Return New cReglaDato(FormularioCondicion.CamposFormulario.Item("dictamen"))
            End If
            Return Nothing
        End Get
    End Property

#End Region
    ''' <summary>
    ''' Follows MiReglaVersion, then MiRegla, then OrigenDeDatos, and returns Nothing as soon as any
    ''' link is missing, so callers must handle Nothing.
    ''' </summary>
    Public Function pDatoXNombre(ByVal aNombre As String) As cReglaDato
        If MiReglaVersion IsNot Nothing AndAlso MiReglaVersion.MiRegla IsNot Nothing AndAlso MiReglaVersion.MiRegla.OrigenDeDatos IsNot Nothing Then
            Return MiReglaVersion.MiRegla.OrigenDeDatos.DatoXNombre(aNombre)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Points operand 1 at the data item with the given name. An unknown name leaves everything
    ''' unchanged. If FormularioCondicion is Nothing, the AddCampo call throws and is reported, but
    ''' NombreOperador1 has already been changed by then.
    ''' </summary>
    Public Sub ActualizaOperadorPrincipal_(ByVal strDR As String)
        Try
            Dim DRSelected As cReglaDato = pDatoXNombre(strDR)
            If DRSelected Is Nothing Then Exit Sub
            NombreOperador1 = DRSelected.Nombre
            pDatoOperador1 = Nothing
            ' Reading the property here refills the pDatoOperador1 cache from the new name before
            ' the form is updated.
            Dim y = DatoOperador1
            FormularioCondicion.AddCampo(DRSelected.MiCampo)
        Catch ex As Exception
            TrataError(ex, "ActualizaOperadorPrincipal", "", False)
        End Try
    End Sub
#Region "Validación la información de la condición"
    ''' <summary>
    ''' Decides from the operator which operands must be checked, then checks them in order. The
    ''' first failure appends a message starting with a line break and returns False. Comparison
    ''' operators check operands 1 and 2, EntreDosValores checks all three, and Expresion checks
    ''' only that the text is not empty, not its syntax. _Sin_Condicion skips every operand check
    ''' and goes straight to the result check.
    ''' </summary>
    Public Function Validar(ByRef Mensaje As String) As Boolean
        Try
            Dim ValidarExpresion As Boolean = False
            Dim ValidarOperador1 As Boolean = False
            Dim ValidarOperador2 As Boolean = False
            Dim ValidarOperador3 As Boolean = False
            Select Case TipoOperadorCondicion
                Case eTipoReglaOperadorCondicion.Expresion
                    ValidarExpresion = True
                Case eTipoReglaOperadorCondicion.EntreDosValores
                    ValidarOperador1 = True
                    ValidarOperador2 = True
                    ValidarOperador3 = True
                Case eTipoReglaOperadorCondicion.Igual, _
                    eTipoReglaOperadorCondicion.Mayor, _
                    eTipoReglaOperadorCondicion.MayorIgual, _
                    eTipoReglaOperadorCondicion.Menor, _
                    eTipoReglaOperadorCondicion.MenorIgual, _
                    eTipoReglaOperadorCondicion.Diferentes
                    ValidarOperador1 = True
                    ValidarOperador2 = True
                Case eTipoReglaOperadorCondicion._Sin_Condicion
            End Select

            If ValidarExpresion AndAlso cUtilCadena.IsNull(Expresion) Then
                Mensaje &= vbCrLf & "¬Falta indicar una expresión"
                Return False
            End If

            ' Operand 1 must be a field, never a fixed value, because EvaluarCondicion always
            ' looks it up by name in the runtime data.
            If ValidarOperador1 Then
                If TipoOperador1 <> eTipoOperador.Campo Then
                    Mensaje &= vbCrLf & "¬Falta indicar un campo para evaluar la condición"
                    Return False
                End If
                If cUtilCadena.IsNull(NombreOperador1) Then
                    Mensaje &= vbCrLf & "¬Falta indicar un campo para evaluar la condición"
                    Return False
                End If
            End If

            ' Operand type _Sin_Definir passes with no check. Only Campo needs a name, and only
            ' Valor needs a form field holding a valid value.
            If ValidarOperador2 Then
                If TipoOperador2 = eTipoOperador.Campo Then
                    If cUtilCadena.IsNull(NombreOperador2) Then
                        Mensaje &= vbCrLf & "¬Falta indicar un campo para evaluar la condición"
                        Return False
                    End If
                ElseIf TipoOperador2 = eTipoOperador.Valor Then
                    If DatoOperador2 Is Nothing Then
                        Mensaje &= vbCrLf & "¬El valor del operador no tiene un tipo de datos asociado"
                        Return False
                    End If
                    If Not DatoOperador2.MiDato.EsValido Then
                        Mensaje &= vbCrLf & "¬El valor indicado en la condición no es válido"
                        Return False
                    End If
                End If
            End If

            If ValidarOperador3 Then
                If TipoOperador3 = eTipoOperador.Campo Then
                    If cUtilCadena.IsNull(NombreOperador3) Then
                        Mensaje &= vbCrLf & "¬Falta indicar un campo para evaluar la condición"
                        Return False
                    End If
                ElseIf TipoOperador3 = eTipoOperador.Valor Then
                    If DatoOperador3 Is Nothing Then
                        Mensaje &= vbCrLf & "¬El valor del operador no tiene un tipo de datos asociado"
                        Return False
                    End If
                    If Not DatoOperador3.MiDato.EsValido Then
                        Mensaje &= vbCrLf & "¬El valor indicado en la condición no es válido"
                        Return False
                    End If
                End If
            End If
            ' The result is checked last. For chained results this recurses into every child, so
            ' all their messages are added to Mensaje.
            Return pValidarResultado(Mensaje)


        Catch ex As Exception
            TrataError(ex, "Validar", "", False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' For Valor, a result field must exist and be valid, while the dictamen is optional but must
    ''' be valid if present. For SigienteCondicion there must be at least one child, and every child
    ''' is fully validated. Any other value reaches Return Nothing, which becomes False, and an
    ''' exception also returns the default False.
    ''' </summary>
    Public Function pValidarResultado(ByRef Mensaje As String) As Boolean
        Try
            If TipoResultado = eTipoReglaResultado._Sin_Definir Then
                Mensaje &= vbCrLf & "¬Falta por definir el tipo de resultado"
                Return False
            ElseIf TipoResultado = eTipoReglaResultado.Valor Then
                If DatoResultado_ Is Nothing Then
                    Mensaje &= vbCrLf & "¬El valor del resultado no tiene un tipo de datos asociado"
                    Return False
                End If
                If Not DatoResultado_.MiDato.EsValido Then
                    Mensaje &= vbCrLf & "¬El valor indicado en el resutado no es válido"
                    Return False
                End If
                If DatoDictamen_ IsNot Nothing AndAlso Not DatoDictamen_.MiDato.EsValido Then
                    Mensaje &= vbCrLf & "¬El valor indicado en el dictamen no es válido"
                    Return False
                End If
                Return True
            ElseIf TipoResultado = eTipoReglaResultado.SigienteCondicion Then
                If CondicionesSiguientes.Count <= 0 Then
                    Mensaje &= vbCrLf & "¬Falta por definir el tipo de resultado"
                    Return False
                Else
                    Dim tmpres As Boolean = True
                    For Each tmp As cReglaCondicion In CondicionesSiguientes
                        ' tmp.Validar is on the left and And does not short-circuit, so every
                        ' child is validated and reports its messages even after an earlier child
                        ' has failed.
                        tmpres = tmp.Validar(Mensaje) And tmpres
                    Next
                    Return tmpres
                End If
            End If
            Return Nothing
        Catch ex As Exception
            TrataError(ex, "pValidarResultado", "", False)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Records this node in the trace XML, decides whether the condition holds, and acts on it. The
    ''' return value is ResultadoAplicado, not whether the condition held. Any exception, such as a
    ''' missing key in ConjuntoDeDatos, is reported to TrataError and REjec, and the method returns
    ''' False.
    ''' </summary>
    Public Function EvaluarCondicion(ByVal ConjuntoDeDatos As Collection, ByVal DResult As cDatoProceso, _
                                     ByVal DResultDictamen As cDatoProceso, _
                                     ByVal REjec As cReglaEjecucion) As Boolean
        Try
            Dim DevolucionCorrecta As Boolean = False
            Dim ResultadoAplicado As Boolean = False
            Dim DictamenAplicados As Boolean = False
            Dim ResultadoCondOBien As New Text.StringBuilder
            '++++ XML_EXE
            Dim nop As System.Xml.XmlElement = REjec.XMLNodeX2Condicion(Me)
            nop.SetAttribute("cond", TipoReglaOperadorCondicion2String(TipoOperadorCondicion))
            ' Stores the enum's number alongside its label, so the trace keeps the raw operator
            ' even where the label is the same for several values.
            nop.SetAttribute("condid", TipoOperadorCondicion)
            Select Case TipoOperadorCondicion
                Case eTipoReglaOperadorCondicion._Sin_Condicion
                    EvaluarCondicion = True
                    nop.SetAttribute("eval", "1")
                Case eTipoReglaOperadorCondicion.Expresion
                    Dim Expfinal As String = String.Empty
                    EvaluarCondicion = EvaluarExpresion(ConjuntoDeDatos, Expfinal)
                    nop.SetAttribute("eval", IIf(EvaluarCondicion, "1", "0"))
                    nop.SetAttribute("text", Expresion)
                Case Else
                    'SI ES UNA EVALUACIÓN DE VARIABLES
                    Dim DOperador1 As cDatoProceso = Nothing
                    ' Looks up by key in a VB Collection, which throws if the name is missing. An
                    ' entry may be a cDatoProceso or a cReglaDato, and the latter is unwrapped
                    ' through MiDato.
                    Dim x1 = ConjuntoDeDatos(NombreOperador1)
                    If TypeOf (x1) Is cDatoProceso Then
                        DOperador1 = x1
                    Else
                        DOperador1 = DirectCast(x1, cReglaDato).MiDato
                    End If
                    If DOperador1 IsNot Nothing Then
                        ' The operand's caption comes from the rule's own data item
                        ' (DatoOperador1), not from the runtime entry, so both must exist for the
                        ' trace to get a title.
                        Dim op1nom As String = DatoOperador1.MiCampo.Titulo
                        nop.SetAttribute("op1", DOperador1.ToString)
                        nop.SetAttribute("op1nb", op1nom)
                    End If
                    ' Builds readable text of the form "Name [value] " followed by the translated
                    ' operator label, and operands 2 and 3 are added after it. It ends up in the
                    ' trace's "text" attribute.
                    ResultadoCondOBien.Append(NombreOperador1 & " [" & DOperador1.ToString & "] " & MiCom.GetWord(TipoReglaOperadorCondicion2String(TipoOperadorCondicion), Nothing))

                    Dim DOperador2 As cDatoProceso = Nothing
                    ' A Campo operand is read from the runtime data. Any other type, Valor or
                    ' undefined, takes the fixed value from the form.
                    If TipoOperador2 = eTipoOperador.Campo Then
                        Dim x2 = ConjuntoDeDatos(NombreOperador2)
                        If TypeOf (x2) Is cDatoProceso Then
                            DOperador2 = x2
                        Else
                            DOperador2 = DirectCast(x2, cReglaDato).MiDato
                        End If
                    Else
                        DOperador2 = DatoOperador2.MiDato
                    End If
                    If DOperador2 IsNot Nothing Then
                        Dim op2nom As String = DatoOperador2.MiCampo.Titulo
                        nop.SetAttribute("op2", DOperador2.ToString)
                        nop.SetAttribute("op2nb", op2nom)
                        If TipoOperador2 = eTipoOperador.Campo Then
                            ResultadoCondOBien.Append(" " & NombreOperador2 & "[" & DOperador2.ToString & "]")
                        Else
                            ResultadoCondOBien.Append(DOperador2.ToString)
                        End If
                    End If

                    Dim DOperador3 As cDatoProceso = Nothing
                    ' Operand 3 is resolved only for EntreDosValores. For every other operator it
                    ' stays Nothing, so the trace block below is skipped and EvaluacondicionPara
                    ' receives Nothing.
                    If TipoOperadorCondicion = eTipoReglaOperadorCondicion.EntreDosValores Then
                        If TipoOperador3 = eTipoOperador.Campo Then
                            Dim x3 = ConjuntoDeDatos(NombreOperador3)
                            If TypeOf (x3) Is cDatoProceso Then
                                DOperador3 = x3
                            Else
                                DOperador3 = DirectCast(x3, cReglaDato).MiDato
                            End If
                        Else
                            DOperador3 = DatoOperador3.MiDato
                        End If
                    End If
                    If DOperador3 IsNot Nothing Then
                        Dim op3nom As String = DatoOperador3.MiCampo.Titulo
                        nop.SetAttribute("op3", DOperador3.ToString)
                        nop.SetAttribute("op3nb", op3nom)
                        If TipoOperador3 = eTipoOperador.Campo Then
                            ResultadoCondOBien.Append(" " & NombreOperador3 & "[" & DOperador3.ToString & "]")
                        Else
                            ResultadoCondOBien.Append(DOperador3.ToString)
                        End If
                    End If
                    ' EvaluarCondicion starts as the function's default False and becomes True
                    ' only here, so a failed comparison keeps it False.
                    If EvaluacondicionPara(DOperador1, DOperador2, DOperador3, nop) Then
                        EvaluarCondicion = True
                    End If
                    nop.SetAttribute("eval", IIf(EvaluarCondicion, "1", "0"))
                    nop.SetAttribute("text", ResultadoCondOBien.ToString)
            End Select
            '++++ END XML_EXE
            If EvaluarCondicion Then
                ' Resultado goes to DResult and Dictamen to DResultDictamen, each only if a target
                ' was given. Only the DResult assignment sets ResultadoAplicado. With no DResult,
                ' the dictamen is still assigned but the method returns False.
                If TipoResultado = eTipoReglaResultado.Valor Then
                    nop.SetAttribute("asig", "1")
                    If DResult IsNot Nothing Then
                        DResult.ObjValor = Resultado
                        ResultadoAplicado = True
                        nop.SetAttribute("res", DResult.ToString)
                        ' Each successful evaluation adds a single entry to REjec. The dictamen
                        ' branch adds one only when no result entry was already added.
                        REjec.AddResultado(ResultadoAplicado.ToString)
                    End If
                    If DResultDictamen IsNot Nothing Then
                        DResultDictamen.ObjValor = Dictamen
                        DictamenAplicados = True
                        nop.SetAttribute("dict", DResultDictamen.ToString)
                        If Not ResultadoAplicado Then REjec.AddResultado(DictamenAplicados.ToString)
                    End If
                Else
                    'Como el resultado es otra condición, se evalua cada condicion esperando salir por la primera que encuentre como true
                    For Each tmp As cReglaCondicion In CondicionesSiguientes
                        If tmp.EvaluarCondicion(ConjuntoDeDatos, DResult, DResultDictamen, REjec) Then
                            ResultadoAplicado = True
                            Exit For
                        End If
                    Next
                End If
            End If
            ' A condition that holds but assigns nothing returns False. A parent's loop then goes
            ' on to the next sibling, exactly as if this condition had failed.
            Return ResultadoAplicado
        Catch ex As Exception
            TrataError(ex, "EvaluarYAplicarCondicion:" & Descripcion & "[" & ID & "]", "", False)
            REjec.AddError("¬Excepción", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the variables in the Expresion template with values from ConjuntoDeDatos, then
    ''' evaluates the resulting text as a boolean. The caller receives the substituted text through
    ''' Expresionfinal. On failure both the template and the substituted text are logged and the
    ''' function's default False is returned.
    ''' </summary>
    Public Function EvaluarExpresion(ByVal ConjuntoDeDatos As Collection, ByRef Expresionfinal As String) As Boolean
        Try
            Expresionfinal = cUtilSustituirVariables.SustituirVariablesParaEvaluarRegla(Me.MiCom, Expresion, ConjuntoDeDatos)
            Return _Evaluator.Evaluator.EvalToBool(Expresionfinal)
        Catch ex As Exception
            MiCom.Log("Plantilla expresión: " & Expresion, "ERROR", "", "")
            MiCom.Log("Expresión final: " & Expresionfinal, "ERROR", "", "")
            TrataError(ex, "Error al evaluar la expresion:" & Descripcion & "[" & ID & "]", "", False)
        End Try
    End Function
    ''' <summary>
    ''' Sends the comparison to the matching cDatoProceso method on operand 1, with operand 2 as the
    ''' other side, or operands 2 and 3 as the bounds for EntreDosValores. _Sin_Condicion and any
    ''' value with no case, including Expresion, return True. An exception, for example from a
    ''' Nothing operand 1, is reported and returns False.
    ''' </summary>
    Public Function EvaluacondicionPara(ByVal DOperador1 As cDatoProceso, ByVal DOperador2 As cDatoProceso, ByVal DOperador3 As cDatoProceso, ByVal Nodolog As System.Xml.XmlElement) As Boolean
        Try
            Select Case Me.TipoOperadorCondicion
                Case eTipoReglaOperadorCondicion.Igual
                    '=
                    Return DOperador1.SoyIgualQue(DOperador2)

                Case eTipoReglaOperadorCondicion.Mayor
                    '>
                    Return DOperador1.SoyMayorQue(DOperador2)

                Case eTipoReglaOperadorCondicion.MayorIgual
                    '=>
                    Return DOperador1.SoyMayorOIgualQue(DOperador2)

                Case eTipoReglaOperadorCondicion.Menor
                    '<
                    Return DOperador1.SoyMenorQue(DOperador2)
                Case eTipoReglaOperadorCondicion.MenorIgual
                    Return DOperador1.SoyMenorOIgualQue(DOperador2)
                Case eTipoReglaOperadorCondicion.Diferentes
                    Return DOperador1.SoyDistintoDe(DOperador2)
                Case eTipoReglaOperadorCondicion.EntreDosValores
                    Return DOperador1.EstoyEntre(DOperador2, DOperador3)
                Case eTipoReglaOperadorCondicion._Sin_Condicion
                    Return True
                Case Else
                    Return True
            End Select
        Catch ex As Exception
            TrataError(ex, "EvaluacondicionPara", "", False)
            Return False
        End Try
    End Function

End Class
