' Holds a field value that links to a diagram record. The setter accepts either a cDiagrama or a
' positive id; given an id, it loads the diagram and keeps that id in pIDDiagrama even when the
' load fails. The SQL, XML, JavaScript and text forms are all derived from the loaded Diagrama, so
' an id that did not load reads as null there, while EsValido reports it as invalid. For views the
' field left-joins the DIAGRAMA table and shows its TITULO instead of the id.
Imports _Comunes
Imports cDiagrama

''' <summary>
''' Linked diagram value. It is stored as the diagram id in an INT column, and pIDDiagrama mirrors
''' the assigned diagram id, whether or not that diagram loads.
''' </summary>
<Serializable()>
Public Class cDatoProcesoDiagrama

    Inherits cDatoProceso

    ''' <summary>
    ''' Empty means no id was assigned. EsValido checks it against a missing object to spot ids that
    ''' failed to load.
    ''' </summary>
    Protected pIDDiagrama As String = String.Empty

    Public Sub New(ByRef Com As cComunArea, ByVal aTipo As eTipoCampoformulario)
        MyBase.New(Com, aTipo)
    End Sub

    Public ReadOnly Property Diagrama() As cDiagrama
        Get
            If pObjValor Is Nothing Then Return Nothing
            Return CType(pObjValor, cDiagrama)
        End Get
    End Property

    Public Overrides Property ObjValor() As Object
        Get
            Return pObjValor
        End Get
        Set(ByVal value As Object)
            Try
                ' The old compare key is taken before anything is cleared, so the change check at
                ' the end compares against the previous value.
                Dim OrgCompare As String = pObj2Compare(ObjValor)
                pObjValor = Nothing
                pIDDiagrama = String.Empty

                If value Is Nothing Then Exit Property
                If value Is DBNull.Value Then Exit Property
                If TypeOf value Is String Then
                    ' The text "null" in any letter case, or blank text, clears the field. It
                    ' counts as a change only if an id was held before.
                    If CType(value, String).ToLower.Trim = "null" OrElse CType(value, String).Trim = String.Empty Then
                        If String.Empty <> OrgCompare Then Marcar_HaCambiado()
                        Exit Property
                    End If

                End If

                ' A cDiagrama is taken as given. Any other value is compared with 0 late-bound:
                ' zero or negative ids leave the field empty, and non-numeric text throws and ends
                ' in the Catch with the field already cleared.
                If TypeOf value Is cDiagrama Then
                    pObjValor = value
                    pIDDiagrama = CType(value, cDiagrama).Id

                ElseIf value > 0 Then
                    pObjValor = New cDiagrama(MiCom)
                    If CType(pObjValor, cDiagrama).LoadXId(CStr(value)) Then
                        pIDDiagrama = CType(pObjValor, cDiagrama).Id
                    Else
                        ' For example, setting 42 when no diagram 42 loads leaves pIDDiagrama as
                        ' "42" and Diagrama as Nothing. As a result IsNull is True and EsValido is
                        ' False.
                        pObjValor = Nothing
                        pIDDiagrama = CStr(value)
                    End If
                End If

                ' A number's key is its text and a cDiagrama's key is its Id. So setting 42 while
                ' diagram "42" is loaded marks no change.
                If pObj2Compare(value) <> OrgCompare Then Marcar_HaCambiado()
            Catch ex As Exception
                ' Errors go to TrataError and are not rethrown.
                TrataError(ex, "Property ObjValor", "", False)
            End Try
        End Set
    End Property

    Public Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As _Comunes.cQueryGen.cParam2Insert
        Get
            If Diagrama Is Nothing Then
                ' With no loaded diagram the column receives SQL NULL, including when only
                ' pIDDiagrama holds an id that did not load.
                Return New _Comunes.cQueryGen.cParam2Insert_Expr(New _Comunes.cQueryGen.cExpNull, NbColumn)
            Else
                ' Id is text, so it is converted with CInt to match the INT column created in
                ' CreateColumn.
                Return New _Comunes.cQueryGen.cParam2Insert(String.Empty, CInt(Diagrama.Id), _Comunes.cQueryGen.eTipoDato.Entero, NbColumn)
            End If
        End Get
    End Property

    Public Overrides Function Add2SQLCamposVista(ByVal Q As _Comunes.cQueryGen, ByVal aCampo As cCatalogProcesoCampo, ByVal aAliasAs As String) As _Comunes.cQueryGen.cExp
        ' Without a field type, the base view column is used. Otherwise, for example, a column
        ' DIAG1 is left-joined as DIAG1_TB on DIAG1 = DIAG1_TB.ID, and DIAG1_TB.TITULO is returned
        ' under aAliasAs. The left join keeps rows that have no diagram.
        If aCampo.Tipo(False) Is Nothing Then
            Return MyBase.Add2SQLCamposVista(Q, aCampo, aAliasAs)
        Else
            Dim aAlias As String = pColumnName & "_TB"
            Q.AddJoin(New _Comunes.cQueryGen.cJoin(aAlias, "DIAGRAMA", _Comunes.cQueryGen.eTipoJoin.Left)).OnCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol(pColumnName, Nothing, TablaDatos), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpCol("ID", Nothing, aAlias)))
            Return Q.AddColumna(New _Comunes.cQueryGen.cExpCol("TITULO", aAliasAs, aAlias))
        End If
    End Function

    Public Overrides ReadOnly Property SQlValue(ByVal Modo As eModoSqlValue) As String
        Get
            ' Both results are unquoted literals: NULL or the numeric id.
            If Diagrama Is Nothing Then Return "NULL"
            Return Diagrama.Id
        End Get
    End Property

    Public Overrides ReadOnly Property XMLValue() As String
        Get
            If Diagrama Is Nothing Then Return String.Empty
            Return Diagrama.Id
        End Get
    End Property

    Public Overrides ReadOnly Property pObj2JSvalue() As Object
        Get
            If Diagrama Is Nothing Then Return Nothing
            Return Diagrama.Id
        End Get
    End Property

    Public Overrides ReadOnly Property IsNull() As Boolean
        Get
            Return ObjValor Is Nothing
        End Get
    End Property
    Public Overrides ReadOnly Property EsValido As Boolean
        Get
            ' And binds tighter than AndAlso, so CDbl runs only when pIDDiagrama is numeric. The
            ' value is invalid only when a positive id is held without a loaded diagram.
            If ObjValor Is Nothing And IsNumeric(pIDDiagrama) AndAlso CDbl(pIDDiagrama) > 0 Then
                Return False
            End If
            Return True
        End Get
    End Property
    Public Overrides Function ToString() As String
        If Diagrama Is Nothing Then Return String.Empty
        Return Diagrama.Titulo
    End Function

    Protected Overrides Function pObj2Compare(ByVal Obj As Object) As String
        ' Nothing and DBNull both map to an empty key, the same as the cleared state in the
        ' setter.
        If Obj Is DBNull.Value Or Obj Is Nothing Then Return String.Empty
        If TypeOf Obj Is cDiagrama Then
            Return CType(Obj, cDiagrama).Id
        End If
        Return Obj.ToString
    End Function


    Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, ByVal MiTabla As String, ByVal noseusa As Integer, ByVal Null As Boolean) As Boolean
        ' The result of AddColumn is discarded, and True is returned.
        BaseDatos.AddColumn(Me.pMiFormulario.TablaDatos, Me.fColumnName, BaseDatos.Declare_INT_Column, Null)
        Return True
    End Function
End Class
