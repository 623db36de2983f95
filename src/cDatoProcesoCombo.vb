' Holds the value of a dropdown field and turns it into SQL, XML, JavaScript and insert
' parameters. Whether the dropdown is multiple is re-read from the field definition's advanced
' properties on every use of Multiple. That read also refreshes DefValueMultiple, which the
' ObjValor setter then stores as the cleared value. Single-choice values are sent as numbers when
' numeric and as strings otherwise, while multiple values pass on as raw strings. For views,
' Add2SQLCamposVista joins the lookup table and selects its title column or title expression.
Imports System
Imports Reparacion.Extensiones
Imports _Comunes
Imports _Comunes.Extensiones
Imports _ModCompMsgNegocio
Imports _UtilResourcesPW


<Serializable> _
Public Class cDatoProcesoCombo
    Inherits cDatoProceso

    ''' <summary>
    ''' Cleared value for a multiple dropdown; stays -1 until Multiple finds the flag set and reads
    ''' dropdown_multiple_defvalue, which itself falls back to -1.
    ''' </summary>
    Protected DefValueMultiple As Integer = -1

    Public Sub New(ByRef Com As cComunArea, ByVal aTipo As eTipoCampoformulario)
        MyBase.New(Com, aTipo)
    End Sub

    Public ReadOnly Property Multiple() As Boolean
        Get
            Dim b As Boolean = False
            ' No matching field definition, or one that is not a combo, means single choice; a
            ' failure reading the flag also leaves it False.
            Dim Q = IntentaEncontrarElCampo
            If Q Is Nothing Then Return False
            If Not TypeOf Q Is cCatalogProcesoCampo_Combo Then Return False
            If Not Q.Tipo_ Is Nothing Then
                Try
                    b = Q.Tipo_.PropiedadesAvanzadas__.ItemValueBool("dropdown_multiple", False)
                Catch ex As Exception
                End Try
            End If
            If b Then
                DefValueMultiple = Q.Tipo_.PropiedadesAvanzadas.ItemValueInt("dropdown_multiple_defvalue", -1)
            End If
            Return b
        End Get
    End Property

    Public Overrides ReadOnly Property ReplaceValue(ByVal modo As eModoSqlValue) As String
        Get

            If Not Multiple Then
                Return SQlValue(modo)
            Else
                ' Multiple values are returned trimmed and without quote escaping, bypassing
                ' SQlValue.
                Return ObjValor.ToString.Trim
            End If
        End Get
    End Property

    Overrides Property ObjValor() As Object
        Get
            Return pObjValor
        End Get
        Set(ByVal value As Object)
            ' The old value is captured before assignment. When clearing, the change check compares
            ' the stored value, so a multiple field is compared by its default.
            Dim h = pObj2Compare(pObjValor)
            If value Is System.DBNull.Value OrElse value Is Nothing Then
                If Multiple Then
                    ' With the default -1 this stores the string -1.
                    pObjValor = DefValueMultiple.ToString
                Else
                    pObjValor = Nothing
                End If
                If (pObj2Compare(pObjValor)) <> h Then Marcar_HaCambiado()
            Else
                pObjValor = (value.ToString.Trim)
                ' The stored value is trimmed, but the change check uses the value as passed in.
                If (pObj2Compare(value)) <> h Then Marcar_HaCambiado()
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As cQueryGen.cParam2Insert
        Get
            If ObjValor Is Nothing Or ObjValor Is System.DBNull.Value Then
                Return New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)
            End If
            If cUtilCadena.IsNull(ObjValor.ToString) Then Return New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)
            ' Example for a single choice: 7 is sent as Numero 7 and ABC as cadena. A multiple
            ' value is always sent as a string, and empty values become a NULL expression.
            If Multiple Then
                Return New cQueryGen.cParam2Insert(String.Empty, ObjValor.ToString, cQueryGen.eTipoDato.cadena, NbColumn)
            Else
                If IsNumeric(ObjValor) Then
                    Return New cQueryGen.cParam2Insert(String.Empty, CInt(ObjValor), cQueryGen.eTipoDato.Numero, NbColumn)
                Else
                    Return New cQueryGen.cParam2Insert(String.Empty, ObjValor.ToString, cQueryGen.eTipoDato.cadena, NbColumn)
                End If
            End If
        End Get
    End Property
    Public Overrides Function Add2SQLCamposVista(ByVal Q As cQueryGen, ByVal aCampo As cCatalogProcesoCampo, ByVal aAliasAs As String) As cQueryGen.cExp
        If aCampo.Tipo_ Is Nothing Or Multiple Then
            Return MyBase.Add2SQLCamposVista(Q, aCampo, aAliasAs)
        Else

            ' Joins the lookup table under the alias column_TB, for example IDPROD_TB, matching
            ' this column to the lookup's id column.
            Dim NbTablaAlias = pColumnName & "_TB"
            Dim aJ = Q.AddJoin(New cQueryGen.cJoin(NbTablaAlias, aCampo.Tipo_.NBTabla, cQueryGen.eTipoJoin.LeftJoin))
            aJ.OnCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol(pColumnName, , TablaDatos), cQueryGen.eTipoCond.Equals, New cQueryGen.cExpCol(aCampo.Tipo_.NBCampoId, , NbTablaAlias)))
            Dim NBCampoTituloCompleto = aCampo.Tipo_.NBTabla.ToUpper & "." & aCampo.Tipo_.NBCampoTitulo.ToUpper
            ' A plain title, written as TABLE.TITLE or just TITLE in any letter case, is selected
            ' straight from the alias.
            If (aCampo.Tipo_.NBCampoTituloCompleto.ToUpper.Trim = NBCampoTituloCompleto) Or (aCampo.Tipo_.NBCampoTituloCompleto.ToUpper.Trim = aCampo.Tipo_.NBCampoTitulo.ToUpper) Then
                Return Q.AddColumna(New cQueryGen.cExpCol(aCampo.Tipo_.NBCampoTitulo, aAliasAs, NbTablaAlias))
            Else
                'Hay que amoldar NB.NBCampo (TITULO ejemplo PRODUCTOS.EQCODIGO ) La tabla replazarla por el alias y en Query meter NBTabla  (condicion equals)
                Dim _Campo = aCampo.Tipo_.NBCampoTituloCompleto
                ' Otherwise the title is an expression. Every table prefix, matched regardless of
                ' case, is rewritten to the alias, so PRODUCTOS.CODIGO + PRODUCTOS.NOMBRE becomes
                ' IDPROD_TB.CODIGO + IDPROD_TB.NOMBRE.
                If _Campo.ToUpper.Contains(aCampo.Tipo_.NBTabla.ToUpper & ".") Then
                    _Campo = Replace(_Campo, aCampo.Tipo_.NBTabla.ToUpper & ".", NbTablaAlias & ".", , , CompareMethod.Text)

                End If
                Return Q.AddColumna(New cQueryGen.cExp(_Campo, aAliasAs))
            End If
        End If

    End Function


    ''' <summary>
    ''' El string const del campo
    ''' </summary>
    Public Overrides ReadOnly Property SQlValue(ByVal Modo As cDatoProceso.eModoSqlValue) As String

        Get

            If ObjValor Is Nothing Or ObjValor Is System.DBNull.Value Then
                Return "NULL"
            Else
                If ObjValor.ToString.Trim = String.Empty Then Return "NULL"
                Dim C As String = String.Empty
                ' Multiple values get escaped quotes but no surrounding ones. Single values are
                ' wrapped in quotes only in AniadirComillas mode and only when non-numeric: O'Neil
                ' gives 'O''Neil', while 12 gives 12.
                If Multiple Then Return ObjValor.ToString.Trim.Replace("'", "''")

                If Modo = eModoSqlValue.AniadirComillas Then
                    C = IIf(IsNumeric(ObjValor.ToString), String.Empty, "'")
                End If
                Return C & (ObjValor.ToString.Trim).Replace("'", "''") & C
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property XMLValue() As String

        Get

            If ObjValor Is Nothing Or ObjValor Is System.DBNull.Value Then
                Return String.Empty
            Else
                If ObjValor.ToString.Trim = String.Empty Then Return String.Empty

                ' Blank values give an empty string; others are returned untrimmed.
                Return String.Empty & ObjValor.ToString

            End If
        End Get
    End Property
    Public Overrides ReadOnly Property pObj2JSvalue() As Object
        Get

            ' Numeric values go out as Long, so the string 15 becomes 15.
            If IsNumeric(ObjValor) Then
                Return CLng(ObjValor)
            Else
                Return ObjValor
            End If

        End Get
    End Property

    Public Overrides ReadOnly Property EsValido() As Boolean

        Get

            Return True
        End Get

    End Property

    Public Overrides ReadOnly Property IsNull() As Boolean

        Get

            ' Nothing, DBNull or a whitespace-only value counts as empty.
            If ObjValor Is Nothing Or ObjValor Is System.DBNull.Value Then Return True
            If ObjValor.ToString.Trim = String.Empty Then Return True
            Return False

        End Get
    End Property
    Public Overrides Function ToString() As String
        If ObjValor Is Nothing Then
            Return String.Empty
        Else
            Return ObjValor.ToString
        End If
    End Function

    Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, ByVal MiTabla As String, ByVal noseusa As Integer, ByVal Null As Boolean) As Boolean


        Dim DEfTipoSql = MiTipoDato.TipoSQL
        ' An empty type defaults to the database's INT declaration. A char type without a length
        ' gets 255, so varchar becomes varchar(255).
        If cUtilCadena.IsNull(DEfTipoSql) Then DEfTipoSql = BaseDatos.Declare_INT_Column()
        If DEfTipoSql Like "*char*" And Not DEfTipoSql Like "*(*)" Then
            DEfTipoSql = DEfTipoSql & "(" & 255 & ")"
        End If

        BaseDatos.AddColumn(pMiFormulario.TablaDatos, fColumnName, DEfTipoSql, Null)


        Return True


    End Function


End Class
