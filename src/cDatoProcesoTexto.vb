' Holds a text value. When set, it is cut to a maximum length and, for plain or long text, may be
' uppercased by configuration. Changes are detected on trimmed text. SQL output removes configured
' forbidden characters, doubles quotes, and quotes the value on request. Comparisons are
' case-insensitive on trimmed text. CreateColumn picks a column type from the data type or the
' field kind.
Imports _Comunes
Imports _Comunes.cQueryGen

#Region "Datos"

<Serializable()> _
Public Class cDatoProcesoTexto
    Inherits cDatoProceso

    ''' <summary>
    ''' 0 means no limit.
    ''' </summary>
    Public LongitudMaxima As Integer = 0

    Public Sub New(ByVal acom As cComunArea, ByVal aTipo As eTipoCampoformulario, Optional ByVal aLongitudMaxima As Integer = 0)
        MyBase.New(acom, aTipo)

        If aLongitudMaxima = 0 Then
            LongitudMaxima = 0
        Else
            ' Negative lengths become 0, meaning no limit; 40 stays 40.
            LongitudMaxima = IIf(aLongitudMaxima > 0, aLongitudMaxima, 0)
        End If
    End Sub

    Public Overrides Function Clonar() As cDatoProceso
        ' The base clone is converted to this type, so the base must return a cDatoProcesoTexto.
        Dim rdo As cDatoProcesoTexto = MyBase.Clonar
        rdo.LongitudMaxima = LongitudMaxima
        Return rdo
    End Function

    Public Overrides Property ObjValor() As Object
        Get
            Return MyBase.ObjValor
        End Get
        Set(value As Object)
            ' The old key is taken before the write so the change check below can compare against
            ' it.
            Dim vCurrent As String = pObj2Compare(pObjValor)

            ' For example, with a limit of 5, "abcdefg" is stored as "abcde".
            If LongitudMaxima > 0 AndAlso value IsNot Nothing AndAlso value.ToString.Length > LongitudMaxima Then
                pObjValor = value.ToString.Substring(0, LongitudMaxima)
                ' FORMATO_TEXTO_MAYUSCULAS applies only to the Texto kind and
                ' FORMATO_TEXTOLARGO_MAYUSCULAS only to TextoLargo; other kinds keep their case.
                If (MiCom.Habilitado("FORMATO_TEXTO_MAYUSCULAS") And pTipo = eTipoCampoformulario.Texto) _
                    Or (MiCom.Habilitado("FORMATO_TEXTOLARGO_MAYUSCULAS") And pTipo = eTipoCampoformulario.TextoLargo) Then _
                    pObjValor = pObjValor.ToString.ToUpper
                ' The comparison key trims, so replacing "abc" with "abc " stores the new text but
                ' marks no change.
                If pObj2Compare(pObjValor) <> vCurrent Then Marcar_HaCambiado()
            Else
                ' Nothing and DBNull are stored as Nothing; any other value is stored as its text.
                If value Is DBNull.Value Or value Is Nothing Then
                    pObjValor = Nothing
                Else
                    pObjValor = value.ToString
                End If
                ' Uppercasing is skipped when the stored value is Nothing.
                If ((MiCom.Habilitado("FORMATO_TEXTO_MAYUSCULAS") And pTipo = eTipoCampoformulario.Texto) _
                    Or (MiCom.Habilitado("FORMATO_TEXTOLARGO_MAYUSCULAS") And pTipo = eTipoCampoformulario.TextoLargo)) _
                    AndAlso pObjValor IsNot Nothing Then _
                    pObjValor = pObjValor.ToString.ToUpper
                If pObj2Compare(pObjValor) <> vCurrent Then Marcar_HaCambiado()
            End If
        End Set
    End Property

    Protected Overrides Function pObj2Compare(ByVal Obj As Object) As String
        If Obj Is DBNull.Value Or Obj Is Nothing Then
            Return ""
        Else
            ' Trimming makes leading and trailing spaces count neither as a change nor in
            ' comparisons.
            Return Obj.ToString.Trim
        End If
    End Function

    Public Overrides ReadOnly Property IsNull() As Boolean
        Get
            If ObjValor Is DBNull.Value Or ObjValor Is Nothing Then
                Return True
            ElseIf ObjValor = "" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As cQueryGen.cParam2Insert
        Get
            If ObjValor Is DBNull.Value Or ObjValor Is Nothing Then
                ' Only Nothing becomes SQL NULL; an empty string is inserted as empty text.
                Return New cParam2Insert_Expr(New cExpNull, NbColumn)
            Else
                Dim rdo As String = ObjValor.ToString.Trim
                If MiCom.Habilitado("FORMATO_TEXTO_CARACTERES_PROHIBIDOS") Then
                    ' The characters to remove are taken from the configuration value of the same
                    ' key.
                    rdo = cUtilCaracteresEspeciales.QuitarCaracteresProhibidos(rdo,
                                                                                MiCom.Get_ConfigValue2("FORMATO_TEXTO_CARACTERES_PROHIBIDOS"))
                End If
                Return New cParam2Insert(String.Empty, rdo, eTipoDato.Texto, NbColumn)
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property SQlValue(ByVal Modo As eModoSqlValue) As String
        Get
            If ObjValor Is DBNull.Value Or ObjValor Is Nothing Then
                ' NULL is written only in quoting mode; unquoted mode gives an empty string.
                Return IIf(Modo = eModoSqlValue.AniadirComillas, "NULL", "")
            Else
                Dim rdo As String = ObjValor.ToString.Trim
                If MiCom.Habilitado("FORMATO_TEXTO_CARACTERES_PROHIBIDOS") Then _
                    rdo = cUtilCaracteresEspeciales.QuitarCaracteresProhibidos(rdo,
                                                                                MiCom.Get_ConfigValue2("FORMATO_TEXTO_CARACTERES_PROHIBIDOS"))
                If Modo = eModoSqlValue.AniadirComillas Then
                    ' Text is trimmed first, so " O'Neil " becomes 'O''Neil'.
                    Return Chr(39) & rdo.Replace("'", "''") & Chr(39)
                Else
                    Return rdo.Replace("'", "''")
                End If
            End If
        End Get
    End Property
    Public Overrides Function SoyIgualQue(ByVal Obj As Object) As Boolean
        Dim bol As Boolean

        ' Two Nothing values are equal. With only one Nothing, its key is "", so Nothing also
        ' equals "" and "  ".
        If Obj Is Nothing And ObjValor Is Nothing Then
            bol = True
        ElseIf TypeOf Obj Is cDatoProceso Then
            ' Another data object is compared through its value, by a recursive call.
            bol = SoyIgualQue(DirectCast(Obj, cDatoProceso).ObjValor)
        Else
            Dim valor1 As String = pObj2Compare(Obj)
            Try
                ' Trimmed, lowercased keys make "ABC" equal to " abc ".
                bol = pObj2Compare(ObjValor).ToLower = pObj2Compare(Obj).ToLower
            Catch ex As Exception
                bol = False
            End Try
        End If

        Return bol
    End Function
    Public Overrides Function SoyMayorQue(ByVal Obj As Object) As Boolean
        Dim bol As Boolean

        ' Two Nothing values are equal, so they return False here.
        If Obj Is Nothing And ObjValor Is Nothing Then
            bol = False
        ElseIf TypeOf Obj Is cDatoProceso Then
            bol = SoyMayorQue(DirectCast(Obj, cDatoProceso).ObjValor)
        Else
            Dim valor1 As String = pObj2Compare(Obj)
            Try
                ' Compares trimmed, lowercased text, so Nothing (key "") is not greater than "a".
                bol = pObj2Compare(ObjValor).ToLower > pObj2Compare(Obj).ToLower
            Catch ex As Exception
                bol = False
            End Try
        End If

        Return bol
    End Function
    Public Overrides Function SoyMenorQue(ByVal Obj As Object) As Boolean
        Dim bol As Boolean

        ' Two Nothing values are equal, so they return False here.
        If Obj Is Nothing And ObjValor Is Nothing Then
            bol = False
        ElseIf TypeOf Obj Is cDatoProceso Then
            bol = SoyMenorQue(DirectCast(Obj, cDatoProceso).ObjValor)
        Else
            Dim valor1 As String = pObj2Compare(Obj)
            Try
                bol = pObj2Compare(ObjValor).ToLower < pObj2Compare(Obj).ToLower
            Catch ex As Exception
                bol = False
            End Try
        End If

        Return bol
    End Function
    Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos,
                                           ByVal MiTabla As String,
                                           ByVal precision As Integer,
                                           ByVal Null As Boolean) As Boolean
        Dim CampoTipo As String = MiTipoDato.TipoSQL
        ' A zero or negative precision becomes 255.
        precision = IIf(precision > 0, precision, 255)
        ' A SQL type set on the data type wins; only an empty one is chosen by field kind.
        If _Comunes.cUtilCadena.IsNull(CampoTipo) Then
            Select Case MiTipoDato.TipoCampo
                Case eTipoCampoformulario.Texto
                    CampoTipo = BaseDatos.Declare_VARCHAR_Column(precision)
                Case eTipoCampoformulario.TextoLargo
                    CampoTipo = BaseDatos.Declare_TEXT_Column()
                Case Else
                    CampoTipo = BaseDatos.Declare_VARCHAR_Column(255)
                    precision = 255
            End Select
        End If
        ' A CHAR-type name without a size gets the precision appended; "NVARCHAR" with precision
        ' 100 becomes "NVARCHAR(100)".
        If CampoTipo Like "*CHAR*" And Not CampoTipo Like "*(*)" Then _
            CampoTipo += "(" & precision & ")"
        ' Returns the result of AddColumn.
        Return BaseDatos.AddColumn(pMiFormulario.TablaDatos, Me.fColumnName, CampoTipo, Null)
    End Function
End Class

#End Region '#Region "Datos"
