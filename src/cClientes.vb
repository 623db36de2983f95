' Builds a Collection of cCliente objects, each holding a client id and company name, for an
' agency contract, optionally narrowed by a text or numeric query, a favourites flag and a row
' limit. The public entry checks whether the data model has the CLIENTESDISPONIBLES procedure. If
' it does, the procedure's output is parsed in memory and the result is cached in shared fields
' under a lock. Otherwise the CLIENTE table is queried directly. Both paths key the collection by
' client id and return Nothing when any exception occurs.
Imports System.Collections.ObjectModel
Imports _Comunes
Imports _Comunes.cUtilCadena

<Serializable()> Public Class cClientes
    Inherits cClaseBase
    ''' <summary>
    ''' These three fields record the contract, query and favourites flag of the last procedure-path
    ''' build, so the next call can decide whether the cached collection still applies.
    ''' </summary>
    Private Shared UltContrato As Long = 0
    Private Shared UltQuery As String = String.Empty
    Private Shared UltSoloFavoritos As Boolean = False
    ''' <summary>
    ''' Every read and write of the cache fields happens inside SyncLock on this object, so
    ''' concurrent callers cannot interleave a rebuild.
    ''' </summary>
    Private Shared ReadOnly CacheLock As New Object

    ''' <summary>
    ''' Holds the last list built by the procedure path.
    ''' </summary>
    Private Shared UltClientesDisponibles As New Collection

#Region "(Deprecated) Métodos"

#Region "Métodos Deprecated"
    ''' <summary>
    ''' ForzarRefresco defaults to True, so the procedure-path cache is reused only when a caller
    ''' explicitly passes False.
    ''' </summary>
    Public Shared Function ListaClientesDisponibles(ByRef aCom As cComunArea, ByVal pAgeContratoID As Long, ByVal SoloFavoritos As Boolean, _
                                                    Optional ByVal ForzarRefresco As Boolean = True, Optional ByVal Top As Integer = 0, Optional ByVal Query As String = "") As Collection
        If aCom.DataModel.ExisteProcedimiento("CLIENTESDISPONIBLES") Then '------------------- Si Existe el Store Procedure....
            Return pOLD_STYLE_ListaClientesDisponibles(aCom.BaseDatos, pAgeContratoID, SoloFavoritos, ForzarRefresco, Top, Query)
        Else
            Return pListaClientesDisponibles(aCom.BaseDatos, pAgeContratoID, SoloFavoritos, ForzarRefresco, Top, Query)
        End If
    End Function


    ''' <summary>
    ''' The collection returned here is the shared cached instance itself, not a copy. A later
    ''' rebuild assigns a new Collection to the field, so references handed out earlier keep the old
    ''' contents.
    ''' </summary>
    Private Shared Function pOLD_STYLE_ListaClientesDisponibles(ByRef BD As _Comunes.cbasedatos, ByVal pAgeContratoID As Long, ByVal SoloFavoritos As Boolean, _
                                                    Optional ByVal ForzarRefresco As Boolean = True, Optional ByVal Top As Integer = 0, Optional ByVal Query As String = "") As Collection
        Try
            SyncLock CacheLock
            Dim sel As New _Comunes.cSelect_
            Dim rs As String = String.Empty
            ' A zero contract returns a fresh empty collection without calling the procedure or
            ' touching the cache.
            If pAgeContratoID = 0 Then
                Return New Collection
            End If
            ' A cached list is reused only when the contract, query and favourites flag match and
            ' ForzarRefresco is False. It then holds the results of the call that built it.
            If (UltContrato <> pAgeContratoID) Or (ForzarRefresco) Or (UltQuery <> Query) Or (UltSoloFavoritos <> SoloFavoritos) Then
                Dim mstrClienteName As String

                Dim ID As Long

                ' The procedure receives the contract id, Tam set to 0, and forty arguments Cache1
                ' to Cache40, all passed as empty strings.
                Dim args As New Generic.Dictionary(Of String, Object)
                args.Add("IdContrato", pAgeContratoID)
                args.Add("Tam", 0)
                args.Add("Cache1", String.Empty)
                args.Add("Cache2", String.Empty)
                args.Add("Cache3", String.Empty)
                args.Add("Cache4", String.Empty)
                args.Add("Cache5", String.Empty)
                args.Add("Cache6", String.Empty)
                args.Add("Cache7", String.Empty)
                args.Add("Cache8", String.Empty)
                args.Add("Cache9", String.Empty)
                args.Add("Cache10", String.Empty)
                args.Add("Cache11", String.Empty)
                args.Add("Cache12", String.Empty)
                args.Add("Cache13", String.Empty)
                args.Add("Cache14", String.Empty)
                args.Add("Cache15", String.Empty)
                args.Add("Cache16", String.Empty)
                args.Add("Cache17", String.Empty)
                args.Add("Cache18", String.Empty)
                args.Add("Cache19", String.Empty)
                args.Add("Cache20", String.Empty)
                args.Add("Cache21", String.Empty)
                args.Add("Cache22", String.Empty)
                args.Add("Cache23", String.Empty)
                args.Add("Cache24", String.Empty)
                args.Add("Cache25", String.Empty)
                args.Add("Cache26", String.Empty)
                args.Add("Cache27", String.Empty)
                args.Add("Cache28", String.Empty)
                args.Add("Cache29", String.Empty)
                args.Add("Cache30", String.Empty)
                args.Add("Cache31", String.Empty)
                args.Add("Cache32", String.Empty)
                args.Add("Cache33", String.Empty)
                args.Add("Cache34", String.Empty)
                args.Add("Cache35", String.Empty)
                args.Add("Cache36", String.Empty)
                args.Add("Cache37", String.Empty)
                args.Add("Cache38", String.Empty)
                args.Add("Cache39", String.Empty)
                args.Add("Cache40", String.Empty)

                sel = BD.EjecutarPA("CLIENTESDISPONIBLES", args, _Comunes.CDebugItem.eTipoCodigo.CodigoProgramador)

                ' Only the first row is read. Columns 1 onward are joined with no separator and
                ' column 0 is skipped, so the record separators must come from inside the column
                ' values.
                If Not sel.EOF Then
                    For i As Integer = 1 To sel.DataTable.Columns.Count - 1
                        rs += sel.Campo(i)
                    Next i
                End If
                sel.Close()
                UltContrato = pAgeContratoID
                UltQuery = Query
                UltSoloFavoritos = SoloFavoritos
                UltClientesDisponibles = New Collection
                Dim c As Integer = 0
                ' With no query the pattern "*" matches every name under VB Like. A query such as
                ' "ana" becomes "*ana*" after normalisation.
                Dim qcriteria As String = "*"
                Dim EsNumerico As Boolean = IsNumeric(Query)
                If Not cUtilCadena.IsNull(Query) Then
                    qcriteria = "*" & cUtilCadena.NormalizacadenaparaVBLike(Query, BD.type) & "*"
                End If
                ' The loop ends only when rs is empty, so it relies on PalabraCortada consuming rs
                ' up to each "|".
                Do Until rs = ""
                    ' Top counts only clients actually added, so filtered-out entries do not use
                    ' up the limit. Top = 0 means no limit.
                    If Top > 0 And c >= Top Then Exit Do
                    mstrClienteName = cUtilCadena.PalabraCortada(rs, "|")
                    ' The first character of each entry is a flag. When SoloFavoritos is set, only
                    ' entries starting with "S" pass. In both cases the flag is then stripped, so
                    ' "S12¬ACME" becomes "12¬ACME", giving id 12 and name ACME.
                    If (SoloFavoritos And Left(mstrClienteName, 1) = "S") Or Not SoloFavoritos Then
                        mstrClienteName = Mid(mstrClienteName, 2)
                        ID = CLng(cUtilCadena.PalabraCortada(mstrClienteName, "¬"))
                        ' A name matching the pattern is kept. A numeric query also matches by
                        ' exact id, so Query "12" keeps id 12 even when its name lacks "12".
                        If cUtilCadena.NormalizarCadenaParaComparaciones(mstrClienteName) Like qcriteria Or (EsNumerico AndAlso ID = CLng(Query)) Then
                            Dim nCte As New cCliente(BD)
                            nCte.Id = ID
                            nCte.RazonSocial = mstrClienteName
                            ' Collection.Add raises an error on a repeated key. That error reaches
                            ' the Catch, and the call then returns Nothing.
                            UltClientesDisponibles.Add(nCte, ID)
                            c += 1
                        End If
                    End If
                Loop
            End If
            Return UltClientesDisponibles
            End SyncLock
        Catch ex As Exception
            ' Any failure, including a database error, yields Nothing rather than an empty
            ' collection, so callers must test for Nothing.
            Return Nothing
        End Try
    End Function
#End Region
#Region "Métodos a mantener y revisar"
    ''' <summary>
    ''' This path builds a new collection on every call and keeps nothing in the shared cache.
    ''' </summary>
    Private Shared Function pListaClientesDisponibles(ByRef BD As _Comunes.cbasedatos, ByVal pAgeContratoID As Long, ByVal SoloFavoritos As Boolean, _
                                                    Optional ByVal ForzarRefresco As Boolean = True, Optional ByVal Top As Integer = 0, Optional ByVal Query As String = "") As Collection
        Try
            Dim NewGen As _Comunes.cQueryGen = BD.NewQueryGenerator

            ' A non-positive Top is passed to the generator as -1.
            NewGen.Top = IIf(Top > 0, Top, -1)
            NewGen.Columnas = cQueryGen._Str2ListOfColumns("ID,RAZONSOCIAL")
            NewGen.Table = "CLIENTE"
            If Not cUtilCadena.IsNull(Query) Then
                ' For Query "12" the filter becomes RAZONSOCIAL LIKE '%12%'. Because the text is
                ' numeric, the condition list is switched to OR and ID=12 is added, so either
                ' match returns the row.
                Dim NormalQuery = "%" & cUtilCadena.NormalizarCadenaParaSQLLike(Query, BD.type) & "%"
                NewGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("RAZONSOCIAL LIKE " & cUtilCadena.SQL(NormalQuery, True)))
                If IsNumeric(Query) Then
                    NewGen.WhereCondition.Booleancond = cQueryGen.eBooleanCond.orCond
                    NewGen.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("ID=" & CLng(Query)))
                End If
            End If
            NewGen.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.CodigoProgramador
            NewGen.DbgInfo = "cClientes|pListaClientesDisponibles"
            Dim sel As _Comunes.cSelect_ = NewGen.Build_And_Execute_Select
            Dim lista As New Collection

            ' Rows are read one by one until EOF, and each becomes a cCliente bound to the same
            ' database object.
            Do While Not sel.EOF
                Dim nCte As New cCliente(BD)
                nCte.Id = sel.Campo("ID").ToString
                nCte.RazonSocial = sel.Campo("RAZONSOCIAL").ToString
                ' An id already present is skipped so the key does not
                ' clash.
                If Not lista.Contains(nCte.Id) Then
                    lista.Add(nCte, nCte.Id)
                End If
                sel.MoveNext()
            Loop
            sel.Close()
            Return lista
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
#End Region

#End Region

End Class
