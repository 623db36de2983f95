' Date-and-time field stored to the second, using cALVAVEXFechaHoraSegundos as the wrapper and
' 14-digit yyyyMMddHHmmss text. The ObjValor setter wraps every input. The SQL parameter, SQL
' literal, XML and JavaScript outputs write that text, or NULL or empty when the wrapper is empty.
' pObj2Compare turns the old and new values into the same text, so the setter marks a change only
' when the second differs. Time with seconds is shown by the inherited
' ToStringSoloHoraConSegundos.
Imports _Comunes
<Serializable()>
Public Class cDatoProcesoFechaHoraSegundos
    Inherits cDatoProcesoFechaBase


    Public Sub New(ByRef Com As cComunArea, ByVal aTipo As eTipoCampoformulario)
        MyBase.New(Com, aTipo)
    End Sub

    Public Overrides Property ObjValor() As Object
        Get
            Return pObjValor
        End Get
        Set(ByVal value As Object)
            ' Kept before the overwrite so that the change check sees the previous value.
            Dim OldValor = pObjValor
            ' Every assignment, even Nothing, is wrapped in a new cALVAVEXFechaHoraSegundos.
            ' Emptiness therefore shows through the wrapper's IsNothing.
            pObjValor = New cALVAVEXFechaHoraSegundos(value)
            'Comprobar si ha cambiado el valor
            If pObj2Compare(value) <> pObj2Compare(OldValor) Then Marcar_HaCambiado()
        End Set
    End Property

    ''' <summary>
    ''' The 14-digit text is parsed to a Long and sent with type CIBFECHAHORA, the same type tag the
    ''' minute field uses; an empty or unexpected value sends a NULL expression.
    ''' </summary>
    Default Public Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As cQueryGen.cParam2Insert
        Get
            If ObjValor Is DBNull.Value OrElse ObjValor Is Nothing Then
                SQlQueryParam2Insert = New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)
            ElseIf TypeOf ObjValor Is cALVAVEXFechaHoraSegundos Then
                Dim Fhora As cALVAVEXFechaHoraSegundos = CType(ObjValor, cALVAVEXFechaHoraSegundos)
                If Fhora.IsNothing Then
                    SQlQueryParam2Insert = New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)
                Else
                    SQlQueryParam2Insert = New cQueryGen.cParam2Insert(String.Empty, CType(Fhora.ToString("yyyyMMddHHmmss"), Long), cQueryGen.eTipoDato.CIBFECHAHORA, NbColumn)
                End If

            Else
                SQlQueryParam2Insert = New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns an unquoted 14-digit number, or the literal NULL.
    ''' </summary>
    Public Overrides ReadOnly Property SQlValue(ByVal Modo As cDatoProceso.eModoSqlValue) As String
        Get
            If ObjValor Is DBNull.Value OrElse ObjValor Is Nothing Then
                SQlValue = "NULL"
            ElseIf TypeOf ObjValor Is cALVAVEXFechaHoraSegundos Then
                Dim Fhora As cALVAVEXFechaHoraSegundos = CType(ObjValor, cALVAVEXFechaHoraSegundos)
                If Fhora.IsNothing Then
                    SQlValue = "NULL"
                Else
                    SQlValue = Fhora.ToString("yyyyMMddHHmmss")
                End If

            Else
                SQlValue = "NULL"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Any cALVAVEXFechaBase is formatted with seconds; no value gives an empty string.
    ''' </summary>
    Public Overrides ReadOnly Property XMLValue() As String
        Get
            If ObjValor Is DBNull.Value OrElse ObjValor Is Nothing Then
                XMLValue = String.Empty
            ElseIf TypeOf ObjValor Is cALVAVEXFechaBase Then
                Dim Fhora As cALVAVEXFechaBase = CType(ObjValor, cALVAVEXFechaBase)
                If Fhora.IsNothing Then
                    XMLValue = String.Empty
                Else
                    XMLValue = Fhora.ToString("yyyyMMddHHmmss")
                End If
            Else
                XMLValue = String.Empty
            End If
        End Get
    End Property
    ''' <summary>
    ''' Gives the same 14 digits as a Long, or Nothing when empty.
    ''' </summary>
    Public Overrides ReadOnly Property pObj2JSvalue As Object
        Get
            If ObjValor Is DBNull.Value OrElse ObjValor Is Nothing Then
                Return Nothing
            ElseIf TypeOf ObjValor Is cALVAVEXFechaBase Then
                Dim Fhora As cALVAVEXFechaBase = CType(ObjValor, cALVAVEXFechaBase)
                If Fhora.IsNothing Then
                    Return Nothing
                Else
                    Return CType(Fhora.ToString("yyyyMMddHHmmss"), Long)
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' The setter always stores a wrapper, so emptiness is read from the wrapper's IsNothing.
    ''' </summary>
    Public Overrides ReadOnly Property IsNull() As Boolean
        Get
            If ObjValor Is DBNull.Value OrElse ObjValor Is Nothing Then
                Return True
            ElseIf TypeOf ObjValor Is cALVAVEXFechaHoraSegundos Then
                Return (DirectCast(ObjValor, cALVAVEXFechaHoraSegundos).IsNothing)
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shows the value without time-zone conversion, using MiCom.FormatoFechaHoraSegundos under
    ''' CONFIG_CULTURA or a fixed pattern with seconds otherwise.
    ''' </summary>
    Public Overrides Function ToString() As String
        If MiCom.Habilitado("CONFIG_CULTURA") Then
            Return pToStringByCulture(MiCom.FormatoFechaHoraSegundos, False)
        Else
            Return pToStringPreCulture("dd/MM/yyyy HH:mm:ss", False)
        End If
    End Function
    ''' <summary>
    ''' An empty wrapper, Date.MinValue and the MinValue text all give an empty string, so clearing
    ''' a field that is already empty is not a change. Other objects are compared by ToString, so a
    ''' Long with the same 14 digits matches the stored wrapper.
    ''' </summary>
    Protected Overrides Function pObj2Compare(ByVal Obj As Object) As String
        If Obj Is Nothing Then
            Return String.Empty
        ElseIf TypeOf Obj Is cALVAVEXFechaHoraSegundos Then
            Dim Fhora As cALVAVEXFechaHoraSegundos = CType(Obj, cALVAVEXFechaHoraSegundos)
            If Fhora.IsNothing Then
                Return String.Empty
            Else
                Return Fhora.ToString("yyyyMMddHHmmss")
            End If
        ElseIf TypeOf Obj Is Date Then
            Dim Fecha = CType(Obj, Date)
            If Fecha = Date.MinValue Then
                Return String.Empty
            Else
                Return Fecha.ToString("yyyyMMddHHmmss")
            End If
        Else
            If Obj.ToString = Date.MinValue.ToString("yyyyMMddHHmmss") Then
                Return String.Empty
            Else
                Return Obj.ToString
            End If
        End If
    End Function

    ''' <summary>
    ''' Falls back to BaseDatos.Declare_CIBFECHAHORASEGUNDOS_Column when the catalog entry has no
    ''' SQL type, then adds the column to the form's data table and returns True.
    ''' </summary>
    Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, ByVal MiTabla As String, ByVal noseusa As Integer, ByVal Null As Boolean) As [Boolean]
        Dim TipoSql As String = MiTipoDato.TipoSQL
        If cUtilCadena.IsNull(TipoSql) Then TipoSql = BaseDatos.Declare_CIBFECHAHORASEGUNDOS_Column
        BaseDatos.AddColumn(pMiFormulario.TablaDatos, fColumnName, TipoSql, Null)
        Return True
    End Function
End Class
