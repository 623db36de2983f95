' Holds a time-of-day field as a cALVAVEXHora and renders it as SQL insert parameters, SQL literal
' text, XML text and a JSON number, each based on the four-digit HHmm form of the time. Every
' renderer treats Nothing, DBNull, an empty cALVAVEXHora and any non-cALVAVEXHora object the same
' way, yielding SQL NULL, an empty string or Nothing. The ObjValor setter wraps each assigned
' value and marks the field changed only when the HHmm keys from pObj2Compare differ. CreateColumn
' adds the backing column, using a default SQL type when none is given.
Imports _Comunes

<Serializable()> _
Public Class cDatoProcesoHora
    Inherits cDatoProcesoFechaBase


    Sub New(ByRef Com As cComunArea, ByVal aTipo As eTipoCampoformulario)
        MyBase.New(Com, aTipo)
    End Sub

    Public Overrides Property ObjValor() As Object
        Get

            ' The getter returns the stored cALVAVEXHora wrapper, not the raw object that was
            ' assigned, so the renderers below mostly see that type.
            Return pObjValor

        End Get
        Set(ByVal Value As Object)

            Dim OldData As Object = pObjValor

            ' The stored value is always a fresh cALVAVEXHora, but the change check below compares the
            ' raw Value with the old one. Both go through pObj2Compare, so a DateTime and a
            ' cALVAVEXHora with the same HHmm do not count as a change.
            pObjValor = New cALVAVEXHora(Value)

            'Hay que marcar como modificado para que se actualice el campo en BBDD
            If pObj2Compare(Value) <> pObj2Compare(OldData) Then Marcar_HaCambiado()


        End Set
    End Property

    Public Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As _Comunes.cQueryGen.cParam2Insert
        Get
            Dim MiQuerParams As _Comunes.cQueryGen.cParam2Insert

            If ObjValor Is DBNull.Value OrElse ObjValor Is Nothing Then
                MiQuerParams = New _Comunes.cQueryGen.cParam2Insert_Expr(New _Comunes.cQueryGen.cExpNull(), NbColumn)
            ElseIf TypeOf (ObjValor) Is cALVAVEXHora Then
                Dim Fecha As cALVAVEXHora = ObjValor

                If Fecha.IsNothing Then
                    MiQuerParams = New _Comunes.cQueryGen.cParam2Insert_Expr(New _Comunes.cQueryGen.cExpNull(), NbColumn)
                Else
                    ' CInt turns the HHmm text into an integer, so leading zeros are dropped:
                    ' 09:05 gives "0905" and then 905, while 00:00 gives 0.
                    MiQuerParams = New _Comunes.cQueryGen.cParam2Insert(String.Empty, CInt(Fecha.ToString("HHmm")), _Comunes.cQueryGen.eTipoDato.Texto_SinComillas, NbColumn)
                End If
            Else
                MiQuerParams = New _Comunes.cQueryGen.cParam2Insert_Expr(New _Comunes.cQueryGen.cExpNull(), NbColumn)
            End If
            Return MiQuerParams
        End Get
    End Property

    Public Overrides ReadOnly Property SQlValue(ByVal Modo As cDatoProceso.eModoSqlValue) As String
        Get

            If ObjValor Is DBNull.Value OrElse ObjValor Is Nothing Then
                Return "NULL"
            ElseIf TypeOf (ObjValor) Is cALVAVEXHora Then
                Dim Fecha As cALVAVEXHora = ObjValor

                If Fecha.IsNothing Then
                    Return "NULL"
                Else
                    ' Unlike the insert parameter, this returns the HHmm text unchanged, keeping
                    ' leading zeros: 09:05 gives "0905". Modo is not consulted.
                    Return Fecha.ToString("HHmm")
                End If
            Else
                Return "NULL"
            End If


        End Get
    End Property

    Public Overrides ReadOnly Property XMLValue() As String
        Get

            If ObjValor Is DBNull.Value OrElse ObjValor Is Nothing Then
                Return String.Empty
            ElseIf TypeOf (ObjValor) Is cALVAVEXHora Then
                Dim Fecha As cALVAVEXHora = ObjValor

                If Fecha.IsNothing Then
                    Return String.Empty
                Else
                    ' XML gets the same HHmm text as SQlValue, but a missing time is written as an
                    ' empty string instead of NULL.
                    Return Fecha.ToString("HHmm")
                End If
            Else
                Return String.Empty
            End If


        End Get

    End Property

    Public Overrides ReadOnly Property pObj2JSvalue() As Object
        Get

            If ObjValor Is DBNull.Value OrElse ObjValor Is Nothing Then
                Return Nothing
            ElseIf TypeOf (ObjValor) Is cALVAVEXHora Then
                Dim Fecha As cALVAVEXHora = ObjValor

                If Fecha.IsNothing Then
                    Return Nothing
                Else
                    ' CLng makes the JSON value a number, so 13:30 becomes 1330 and 00:15 becomes
                    ' 15.
                    Return CLng(Fecha.ToString("HHmm"))
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property


#Region "IsNull"

    Public Overrides ReadOnly Property IsNull() As Boolean
        Get
            ' Nothing, DBNull and an empty cALVAVEXHora count as null. Any other non-cALVAVEXHora object
            ' counts as a value.
            If ObjValor Is DBNull.Value OrElse ObjValor Is Nothing Then
                Return True
            ElseIf TypeOf (ObjValor) Is cALVAVEXHora Then
                Return CType(ObjValor, cALVAVEXHora).IsNothing
            Else
                Return False
            End If
        End Get
    End Property

#End Region

#Region "Conversores"
    Public Overrides Function ToString() As String

        Return ToStringSoloHora(False)
    End Function

    Public Overrides Function ToStringSoloHoraConSegundos(ByVal ConvertirAZonaHoraria As Boolean) As String

        ' A fixed ":00" is appended to whatever ToStringSoloHora returns, so seconds are always
        ' reported as zero.
        Return ToStringSoloHora(ConvertirAZonaHoraria) & ":00"
    End Function

    Protected Overrides Function pObj2Compare(ByVal Obj As Object) As String
        ' Nothing, an empty cALVAVEXHora and DBNull (whose ToString is empty) all compare as the empty
        ' string. Clearing a value that is already empty does not mark it changed.
        If Obj Is Nothing Then
            Return String.Empty
        ElseIf TypeOf Obj Is cALVAVEXHora Then
            Dim MiALVAVEXFecha As cALVAVEXHora = Obj

            If MiALVAVEXFecha.IsNothing Then
                Return String.Empty
            Else
                Return MiALVAVEXFecha.ToString("HHmm")
            End If
        ElseIf TypeOf Obj Is DateTime Then
            ' A DateTime is reduced to hours and minutes, so 10:15:00 and 10:15:59, even on
            ' different days, give the same key "1015" and do not count as a change.
            Dim fecha As DateTime = CDate(Obj)

            If DateTime.Compare(fecha, DateTime.MinValue) = 0 Then
                Return fecha.ToString("HHmm")
            Else
                Return fecha.ToString("HHmm")
            End If
        Else
            ' Any other object compares by its own ToString text, so the string "1330" matches a
            ' stored 13:30 and does not mark the field changed.
            If Obj.ToString = DateTime.MinValue.ToString("HHmm") Then Return "0000"
            Return Obj.ToString
        End If
    End Function

#End Region

#Region "Metodos de Updating De BBDD"
    Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, ByVal MiTabla As String, ByVal noseusa As Integer, ByVal Null As Boolean) As Boolean

        Dim Tipo As String

        Tipo = MiTipoDato.TipoSQL
        ' When the type descriptor supplies no SQL type, the column is declared with
        ' BaseDatos.Declare_CIBHORA_Column instead.
        If cUtilCadena.IsNull(Tipo) Then
            Tipo = BaseDatos.Declare_CIBHORA_Column
        End If

        'Hay que crearlo
        BaseDatos.AddColumn(Me.pMiFormulario.TablaDatos, Me.fColumnName, Tipo, Null)

        ' The result is True whenever AddColumn returns normally, because no error from it is
        ' caught here.
        Return True
    End Function
#End Region
End Class
