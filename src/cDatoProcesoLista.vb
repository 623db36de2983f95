' List-choice value held as trimmed text. The setter marks a change when the compare key differs.
' The column type comes from the data type's SQL, defaulting to VARCHAR of 255. Inserts send NULL,
' an integer or text depending on the value.
Imports _Comunes
Imports _Comunes.cUtilCadena
Imports _Comunes.cFormulasComunes
Imports _Comunes.cHTML
Imports _Comunes.cQueryGen

<Serializable()>
Public Class cDatoProcesoLista
    Inherits cDatoProceso

    Public Sub New(ByRef com As cComunArea, ByVal aTipo As eTipoCampoformulario)
        MyBase.New(com, aTipo)
    End Sub

   
    Public Overrides Property ObjValor() As Object
        Get
            Return pObjValor
        End Get
        Set(ByVal value As Object)
            ' The key is read before the overwrite, so both branches compare the new value against
            ' the old one.
            Dim OrgCompare As String = pObj2Compare(pObjValor)
            If value Is DBNull.Value Or value Is Nothing Then
                pObjValor = Nothing
                If pObj2Compare(value) <> OrgCompare Then Marcar_HaCambiado()
            Else
                ' The value is stored trimmed, but the change check below uses the incoming value
                ' as given.
                pObjValor = value.ToString.Trim
                If pObj2Compare(value) <> OrgCompare Then Marcar_HaCambiado()
            End If
        End Set
    End Property


    Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, ByVal MiTabla As String, ByVal noseusa As Integer, ByVal Null As Boolean) As Boolean
        Dim Cadena As String = MiTipoDato.TipoSQL

        ' For example, an empty TipoSQL becomes VARCHAR(255), and "NVARCHAR" without a length gets
        ' "(255)" appended; "VARCHAR(50)" is left as it is.
        If cUtilCadena.IsNull(Cadena) Then
            Cadena = BaseDatos.Declare_VARCHAR_Column(255)
        End If

        If Cadena Like "*CHAR*" And Not Cadena Like "*(*)" Then
            Cadena &= "(255)"
        End If

        BaseDatos.AddColumn(Me.pMiFormulario.TablaDatos, Me.fColumnName, Cadena, Null)
        Return True
    End Function

    Public Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As _Comunes.cQueryGen.cParam2Insert
        Get
            If Me.ObjValor Is DBNull.Value Or Me.ObjValor Is Nothing Then
                Return New cParam2Insert_Expr(New cExpNull, NbColumn)

            ElseIf cUtilCadena.IsNull(ObjValor.ToString) Then
                Return New cParam2Insert_Expr(New cExpNull, NbColumn)
            ElseIf IsNumeric(ObjValor) Then
                Return New cParam2Insert(String.Empty, CInt(ObjValor), eTipoDato.Entero, NbColumn)
            Else
                Return New cParam2Insert(String.Empty, ObjValor.ToString, eTipoDato.Texto, NbColumn)
            End If
        End Get
    End Property
End Class
