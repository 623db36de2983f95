Imports _Comunes.cUtilCadena
Imports _Comunes.cFormulasComunes
Imports _Comunes.cHTML

''' <summary>
''' Code snippet value, kept as trimmed text in a TEXT column.
''' </summary>
<Serializable()>
Public Class cDatoProcesoEditorCodigo
    Inherits cDatoProceso

    Sub New(ByRef com As cComunArea, ByVal aTipo As eTipoCampoformulario)
        MyBase.New(com, aTipo)
    End Sub

    Public Overrides Property ObjValor() As Object
        Get
            Return pObjValor
        End Get
        Set(ByVal value As Object)
            ' The old value's comparison form is captured before pObjValor is overwritten, so the
            ' change check below can still compare against it.
            Dim OrgCompare As String = pObj2Compare(pObjValor)
            If value Is DBNull.Value Or value Is Nothing Then
                pObjValor = Nothing
            Else
                ' Any non-null value is stored as its trimmed text, so "  SELECT 1 " is kept as
                ' "SELECT 1".
                pObjValor = value.ToString.Trim
            End If
            ' The comparison uses the incoming value as given, not the trimmed copy just stored.
            If pObj2Compare(value) <> OrgCompare Then Marcar_HaCambiado()
        End Set
    End Property

    Public ReadOnly Property pTipoCodigo() As _Apunte.cCatalogProcesoCampo_EditorCodigo.eTipoCodigo
        Get
            If pObjValor Is Nothing Then
                Return _Apunte.cCatalogProcesoCampo_EditorCodigo.eTipoCodigo.SQL
            ElseIf pObjValor.ToString.ToLower.StartsWith("/*[type=jscript]*/") Then
                Return _Apunte.cCatalogProcesoCampo_EditorCodigo.eTipoCodigo.JS
            ElseIf pObjValor.ToString.ToLower.StartsWith("/*[type=css]*/") Then
                Return _Apunte.cCatalogProcesoCampo_EditorCodigo.eTipoCodigo.CSS
            Else
                Return _Apunte.cCatalogProcesoCampo_EditorCodigo.eTipoCodigo.SQL
            End If
        End Get
    End Property

    ''' <summary>
    ''' The data-type, table-name and integer arguments are ignored. The column is always a TEXT
    ''' column on the form's data table, and the result is always True.
    ''' </summary>
    Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, ByVal MiTabla As String, ByVal noseusa As Integer, ByVal Null As Boolean) As Boolean
        Dim aCadena As String = BaseDatos.Declare_TEXT_Column
        BaseDatos.AddColumn(Me.pMiFormulario.TablaDatos, Me.fColumnName, aCadena, Null)
        Return True
    End Function
    Public Overrides ReadOnly Property EsValido As Boolean
        Get
            ' CSS snippets are valid only on the "catalogpro.general" form. On any other form they
            ' make the value invalid.
            If Me.pMiFormulario.Nombre <> "catalogpro.general" And Me.pTipoCodigo = _Apunte.cCatalogProcesoCampo_EditorCodigo.eTipoCodigo.CSS Then
                Return False
            End If
            Return True
        End Get
    End Property
End Class
