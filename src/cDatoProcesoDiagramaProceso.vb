' cDatoProcesoDiagramaProceso holds a diagram reference as a string, or Nothing when empty. It
' marks a change only when the comparison key differs, writes the word NULL to SQL, XML and
' JavaScript when empty, and is stored in a TEXT column but inserted as a number.
' cDatoProcesoEMail and cDatoProcesoWeb are text values that only pass the maximum length to
' cDatoProcesoTexto.
Imports _Comunes
<Serializable>
Public Class cDatoProcesoDiagramaProceso
    Inherits cDatoProceso

    Public Overrides Property ObjValor() As Object
        Get
            Return Me.pObjValor
        End Get
        Set(ByVal Value As Object)
            Try
                ' The comparison key of the old value is taken before the write, so a change can
                ' be detected afterwards.
                Dim sInicial As String = Me.pObj2Compare(Me.ObjValor)
                ' Nothing, DBNull, the text "null" in any case, and blank text all clear the
                ' value.
                If Value Is Nothing OrElse Value Is System.DBNull.Value Then
                    Me.pObjValor = Nothing
                Else
                    If TypeOf Value Is String Then
                        If CStr(Value).ToLower.Trim = "null" OrElse CStr(Value).Trim = String.Empty Then
                            Me.pObjValor = Nothing
                        Else
                            Me.pObjValor = Value
                        End If
                    Else
                        ' Non-string values leave the stored value unchanged and mark no change.
                        Exit Property
                    End If
                End If
                ' This key does not trim, so "12" and " 12" count as different values.
                If Me.pObj2Compare(Me.pObjValor) <> sInicial Then
                    Me.Marcar_HaCambiado()
                End If
            Catch ex As Exception
                TrataError(ex, "Property ObjValor", "", False)
            End Try
        End Set
    End Property

    Public ReadOnly Property HayDiagrama() As Boolean
        Get
            Return Not Me.IsNull
        End Get
    End Property
    Public Overloads Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As _Comunes.cQueryGen.cParam2Insert
        Get
            If Me.pObjValor Is Nothing Then
                Return New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull(), NbColumn)
            Else
                ' The stored text must parse as an integer, because CInt converts it for the
                ' insert; "12" is inserted as the number 12.
                Return New _Comunes.cQueryGen.cParam2Insert(String.Empty, CInt(Me.pObjValor.ToString), cQueryGen.eTipoDato.Numero, NbColumn)
            End If
        End Get
    End Property
    Public Overrides Function Add2SQLCamposVista(Q As cQueryGen, aCampo As cCatalogProcesoCampo, aAliasAs As String) As cQueryGen.cExp
        ' Returns Nothing, so this field adds no expression to the view query.
        Return Nothing
    End Function

    ''' <summary>
    ''' The text goes out with inner quotes doubled, and quoted when Modo asks for quotes. When the
    ''' field is empty, it is the SQL keyword NULL.
    ''' </summary>
    Public Overrides ReadOnly Property SQlValue(ByVal Modo As cDatoProceso.eModoSqlValue) As String
        Get
            If Me.pObjValor Is Nothing Then
                Return "NULL"
            ElseIf Modo = eModoSqlValue.AniadirComillas Then
                Return "'" & Me.pObjValor.ToString.Replace("'", "''") & "'"
            Else
                Return Me.pObjValor.ToString.Replace("'", "''")
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property XMLValue() As String
        Get
            ' When empty, XML gets the word NULL rather than empty text.
            If Me.pObjValor Is Nothing Then
                Return "NULL"
            Else
                Return Me.pObjValor.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property pObj2JSvalue() As Object
        Get
            If Me.pObjValor Is Nothing Then
                Return "NULL"
            Else
                Return Me.pObjValor.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property IsNull() As Boolean
        Get
            ' Uses the getter, so it reflects the stored value directly.
            Return Me.ObjValor Is Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property EsValido() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function pObj2Compare(Obj As Object) As String
        ' A cDiagrama is compared by its Id; anything else is compared by its text.
        If Obj Is DBNull.Value Or Obj Is Nothing Then
            Return String.Empty
        ElseIf TypeOf Obj Is cDiagrama Then
            Return DirectCast(Obj, cDiagrama).Id
        Else
            Return Obj.ToString
        End If
    End Function

    Public Overrides Function CreateColumn(MiTipoDato As cCatalogFormularioTipoDatos, MiTabla As String, noseusa As Integer, Null As Boolean) As Boolean
        ' The type and table arguments are not used. The column always goes into the form's data
        ' table as TEXT, and True is returned whatever AddColumn yields.
        Me.BaseDatos.AddColumn(Me.pMiFormulario.TablaDatos, Me.fColumnName, Me.BaseDatos.Declare_TEXT_Column, Null)
        Return True
    End Function

#Region "Construir"
    Public Sub New(ByRef Com As cComunArea, ByVal aTipo As eTipoCampoformulario)
        MyBase.New(Com, aTipo)
    End Sub

#End Region
    
End Class

<Serializable>
Public Class cDatoProcesoEMail
    Inherits cDatoProcesoTexto
    Sub New(ByRef com As cComunArea, ByVal aTipo As eTipoCampoformulario, Optional aLongitudMaxima As Integer = 0)
        MyBase.New(com, aTipo, aLongitudMaxima)
    End Sub
End Class

<Serializable>
Public Class cDatoProcesoWeb
    Inherits cDatoProcesoTexto
    Sub New(ByRef com As cComunArea, ByVal aTipo As eTipoCampoformulario, Optional aLongitudMaxima As Integer = 0)
        MyBase.New(com, aTipo, aLongitudMaxima)
    End Sub
End Class
