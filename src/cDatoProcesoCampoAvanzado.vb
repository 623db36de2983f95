' Represents a form field whose value is the id of a record in another form's data table. That
' record is reached through an embedded cCatalogFormulario, which the constructor loads by name
' and links back to this field. Reading ObjValor and the SQL, XML and insert values all come from
' that form's IdRegistroDatos. InsertarNuevoRegistro inserts a placeholder row, takes the
' generated ID and then saves the embedded form's values into it, deleting the row again if saving
' fails. LeerRegistro, LimpiarRegistro and EliminarRegistro keep the embedded form's data and id
' in step, and ToString shows the text of its Resultado entry.
Imports Reparacion.Extensiones
Imports _Comunes.cUtilCadena
Imports _Comunes
Imports _Comunes.Extensiones
Imports _ModCompMsgNegocio
Imports _UtilResourcesPW


<System.SerializableAttribute()> _
Public Class cDatoProcesoCampoAvanzado
    Inherits cDatoProceso



    Protected pNombre As String = String.Empty
    Protected pFormulario As cCatalogFormulario = Nothing

    ''' <summary>
    ''' Builds the embedded form, points its DatoContenedor_ back at this field and loads its
    ''' definition by aFormName before any other member can use it.
    ''' </summary>
    Public Sub New(ByVal acom As cComunArea, ByVal aTipo As eTipoCampoformulario, ByVal aFormName As String)
        MyBase.New(acom, aTipo)
        pFormulario = New cCatalogFormulario(MiCom)
        pFormulario.Nombre = aFormName
        pFormulario.DatoContenedor_ = Me
        pFormulario.LoadXNombre(aFormName, Nothing, False, False, String.Empty, String.Empty, True)

    End Sub

    ''' <summary>
    ''' Pass-through to the embedded form's record id; with no form it reads as an empty string and
    ''' writes are dropped.
    ''' </summary>
    Public Property DatoFormulario_IdRegistroDatos As String
        Get
            If pFormulario Is Nothing Then Return String.Empty
            Return pFormulario.IdRegistroDatos
        End Get
        Set(value As String)
            If Not pFormulario Is Nothing Then pFormulario.IdRegistroDatos = value
        End Set
    End Property

    Public ReadOnly Property DatoFormulario() As cCatalogFormulario
        Get
            If pFormulario Is Nothing Then Return Nothing
            Return pFormulario

        End Get

    End Property

    ''' <summary>
    ''' Table holding the embedded form's records; CargarDatosDelCampoAvanzado reads from it and
    ''' InsertarNuevoRegistro inserts into it.
    ''' </summary>
    Public ReadOnly Property NombreTabla() As String
        Get
            If pFormulario Is Nothing Then Return String.Empty

            Return pFormulario.TablaDatos
        End Get

    End Property

    ''' <summary>
    ''' nbcampo_nombreformulario
    ''' </summary>
    Public Overrides ReadOnly Property Nombre() As String
        Get
            If pFormulario Is Nothing Then Return MyBase.Nombre
            ' Example: column CLIENTE with form ventas.detalle gives CLIENTE_ventas_detalle, since
            ' dots in the form name become underscores.
            Return pColumnName & "_" & (pFormulario.Nombre.Replace(".", "_"))
        End Get
    End Property

    ''' <summary>
    ''' The getter does not read pObjValor; it returns the form's IdRegistroDatos, with an empty id
    ''' reported as Nothing. The setter stores the value and then loads that record into the form.
    ''' </summary>
    Public Overrides Property ObjValor As Object
        Get
            If DatoFormulario_IdRegistroDatos = String.Empty Then
                Return Nothing
            Else
                Return DatoFormulario_IdRegistroDatos
            End If
        End Get
        Set(value As Object)
            If value Is Nothing Then
                pObjValor = Nothing
                DatoFormulario_IdRegistroDatos = String.Empty
                Exit Property
            End If
            ' An empty string is stored as Nothing, but the load below still runs with the empty
            ' id.
            pObjValor = IIf(value.ToString = String.Empty, Nothing, value.ToString)
            ' The form's structure is loaded first when EstadoDecarga is 2 or less, before the
            ' record itself is loaded by id.
            If Me.DatoFormulario.EstadoDecarga <= 2 Then DatoFormulario.CargarEstructuraFormulario()
            DatoFormulario.CargarDatosDelformularioXId(value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Este campo debe ser el query para insert
    ''' </summary>
    Public Overloads Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As cQueryGen.cParam2Insert
        Get

            ' Numeric ids are sent as numbers, others as strings: id 12 becomes Numero 12, id A7
            ' becomes cadena A7. No value or an empty id gives a NULL expression.
            If ObjValor Is Nothing Or ObjValor Is System.DBNull.Value Then
                Return New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)
            Else
                If pFormulario.IdRegistroDatos Is Nothing Or pFormulario.IdRegistroDatos = String.Empty Then
                    Return New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)
                Else
                    If IsNumeric(pFormulario.IdRegistroDatos) Then
                        Return New cQueryGen.cParam2Insert(String.Empty, CInt(pFormulario.IdRegistroDatos), cQueryGen.eTipoDato.Numero, NbColumn)
                    Else
                        Return New cQueryGen.cParam2Insert(String.Empty, pFormulario.IdRegistroDatos, cQueryGen.eTipoDato.cadena, NbColumn)
                    End If
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns the id without quotes whatever Modo asks for, and a NULL literal when there is no
    ''' form or no id.
    ''' </summary>
    Public Overrides ReadOnly Property SQlValue(ByVal Modo As cDatoProceso.eModoSqlValue) As String
        Get
            If pFormulario Is Nothing Then
                Return "NULL"
            Else
                If pFormulario.IdRegistroDatos Is Nothing Or pFormulario.IdRegistroDatos = String.Empty Then
                    Return "Null"
                Else
                    Return pFormulario.IdRegistroDatos.ToString
                End If
            End If

        End Get
    End Property


    Public Overrides ReadOnly Property XMLValue() As String

        Get
            If pFormulario Is Nothing Then Return String.Empty
            If pFormulario.IdRegistroDatos Is Nothing Or pFormulario.IdRegistroDatos = String.Empty Then
                Return String.Empty
            Else
                Return pFormulario.IdRegistroDatos.ToString
            End If
        End Get
    End Property

    ''' <summary>
    ''' With ParaUpdate the column name is prefixed: column IdCli and id 42 give IDCLI=42, while no
    ''' id gives IdCli=Null. Without ParaUpdate only the value is returned.
    ''' </summary>
    Public Overrides ReadOnly Property SQlAsignacion_(ByVal ParaUpdate As Boolean) As String

        Get
            If pFormulario Is Nothing Then
                Return String.Empty
            Else
                If pFormulario.IdRegistroDatos Is Nothing Or pFormulario.IdRegistroDatos = String.Empty Then
                    Return IIf(ParaUpdate, fColumnName & "=", String.Empty) & "Null"
                Else
                    Return IIf(ParaUpdate, fColumnName.ToUpper & "=", String.Empty) & SQlValue(eModoSqlValue.SinAniadirComillas)
                End If
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property EsValido() As Boolean

        Get
            Return False
        End Get

    End Property

    ''' <summary>
    ''' CARGA ESTRUCTURA DEL FORMULARIO
    ''' </summary>
    Public ReadOnly Property Campos(Optional ByVal ForzarRefresco As Boolean = False) As Microsoft.VisualBasic.Collection
        Get
            ' A missing field collection triggers a forced structure load, as does an explicit
            ' refresh request.
            If pFormulario.CamposFormulario Is Nothing Or ForzarRefresco Then CargarEstructuraFormulario(True)
            Return pFormulario.CamposFormulario
        End Get
    End Property
    Public ReadOnly Property Datos(Optional ByVal ForzarRefresco As Boolean = False) As Microsoft.VisualBasic.Collection
        Get
            ' Unlike Campos, the refresh flag is passed through unchanged, so a missing data
            ' collection goes through CargarEstructuraFormulario's own DatosFormulario check.
            If pFormulario.DatosFormulario Is Nothing Or ForzarRefresco Then CargarEstructuraFormulario(ForzarRefresco)
            Return pFormulario.DatosFormulario
        End Get
    End Property
    Protected pRow As cSelect_ = Nothing
    Public Property Row(Optional ByVal ForzarRefresco As Boolean = False) As cSelect_
        Get
            ' Within this class pRow is assigned only by the setter and by
            ' CargarDatosDelCampoAvanzado.
            If pRow Is Nothing Then CargarEstructuraFormulario()
            Return pRow
        End Get
        Set(value As cSelect_)
            pRow = value
        End Set
    End Property

    ''' <summary>
    ''' Returns False with no form, True when data is already loaded and no refresh is asked for,
    ''' and otherwise the result of the embedded form's own structure load.
    ''' </summary>
    Public Function CargarEstructuraFormulario(Optional ByVal ForzarRefresco As Boolean = False) As Boolean

        If pFormulario Is Nothing Then Return False
        If pFormulario.DatosFormulario Is Nothing Or ForzarRefresco Then
            Return pFormulario.CargarEstructuraFormulario
        End If
        Return True

    End Function

    ''' <summary>
    ''' The id is sent as Numero, and the record read becomes Row. Errors go to TrataError and
    ''' return False.
    ''' </summary>
    Public Function CargarDatosDelCampoAvanzado() As Boolean
        Try
            'Consultamos los valores
            pRow = BaseDatos.Select_AllColumnsXId(NombreTabla, 1, "ID", DatoFormulario.IdRegistroDatos, cQueryGen.eTipoDato.Numero, , CDebugItem.eTipoCodigo.QueryAlEditarUnRegistroDeUnFormulario, DbgInfo("CargarDatosDelCampoAvanzado"))
            Return True
        Catch ex As Exception
            TrataError(ex, "CargarDatosDelCampoFormulario")
            Return False
        End Try
    End Function

    Public Function InsertarNuevoRegistro(Optional ByRef Mensaje As String = "") As Boolean

        ' Cleared first so the catch block can only delete a record created by this call.
        DatoFormulario.IdRegistroDatos = String.Empty
        Try
            Dim Q = NewQueryGen
            Q.Table = NombreTabla
            Q.TipoOperacion = cQueryGen.eTipoOperacion.Insert
            ' The placeholder row sets only the result column, to DBNull. The new ID read back
            ' identifies the record that ModificarRegistro then fills with the form's values.
            Q.Values.Add(New cQueryGen.cParam2Insert("RESULT", System.DBNull.Value, cQueryGen.eTipoDato.Logico, pNombreCampoResultado))
            Q.DbgTipo = CDebugItem.eTipoCodigo.QueryAlEditarUnRegistroDeUnFormulario
            Q.DbgInfo = DbgInfo("InsertarNuevoRegistro")
            DatoFormulario.IdRegistroDatos = Q.Build_And_Execute_Insert_And_GetId("ID")
            ' If saving the values fails, the just-inserted row is deleted so no empty record is
            ' left; EliminarRegistro also clears the form data and id.
            If ModificarRegistro(DatoFormulario.IdRegistroDatos, False, Mensaje) Then
                Return True
            Else
                EliminarRegistro(DatoFormulario.IdRegistroDatos, Mensaje)
                Return False
            End If

        Catch ex As Exception
            ' Mensaje is replaced by the exception text. The IsNotNull check means a failure
            ' before the insert returned an id deletes nothing.
            Mensaje = ex.Message
            If IsNotNull(DatoFormulario.IdRegistroDatos) Then
                EliminarRegistro(DatoFormulario.IdRegistroDatos, Mensaje)
                Me.DatoFormulario.IdRegistroDatos = String.Empty
            End If
            TrataError(ex, "InsertarNuevoRegistro")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Los valores se toman del formulario
    ''' </summary>
    ''' <param name="LoHantocado">Incluir en la modificacion aquellos campos que hallan sido modificados</param>
    Public Function ModificarRegistro(ByVal aIdRegistro As String, ByVal LoHantocado As Boolean, Optional ByRef Mensaje As String = "") As Boolean
        Try
            ' True marks the form as touched before saving; False leaves the flag as it was.
            If LoHantocado Then DatoFormulario.LoHanTocado = True
            Return DatoFormulario.GuardarValoresDelFormulario_(aIdRegistro, Mensaje, True)
        Catch ex As Exception
            Mensaje = ex.Message
            TrataError(ex, "InsertarNuevoRegistro")
            Return False
        End Try
    End Function

    Public Function LeerRegistro() As Boolean
        Try
            ' With an id the record is loaded into the form. With none, the form data is cleared
            ' and the call still counts as success.
            If IsNotNull(DatoFormulario_IdRegistroDatos) And DatoFormulario_IdRegistroDatos IsNot Nothing Then
                Return DatoFormulario.CargarDatosDelformularioXId(DatoFormulario_IdRegistroDatos)
            Else
                DatoFormulario.LimpiarDatosDelFormulario()
                Return True
            End If
        Catch ex As Exception
            TrataError(ex, "LeerRegistro")
            Return False
        End Try
    End Function
    Public Function LimpiarRegistro(ByVal BorrarIdRegistroDatos As Boolean) As Boolean
        Try
            Return DatoFormulario.LimpiarDatosDelFormulario(BorrarIdRegistroDatos)
        Catch ex As Exception
            TrataError(ex, "LimpiarRegistro")
            Return False
        End Try
    End Function

    Public Function EliminarRegistro(ByVal aIdRegistro As String, ByRef Mensaje As String) As Boolean
        Try
            ' The outcome of the delete call is not read here, so this returns True unless an
            ' exception is thrown.
            DatoFormulario.EliminarRegistroDelFormulario(aIdRegistro, Mensaje, False)
            DatoFormulario.LimpiarDatosDelFormulario()
            DatoFormulario.IdRegistroDatos = String.Empty
            Return True
        Catch ex As Exception
            TrataError(ex, "EliminarRegistro")
            Return False
        End Try
    End Function

    Public Function ComprobarRegistro(Optional ByRef Mensaje As String = "") As Boolean
        Try
            Dim CamposObl = String.Empty
            ' Only mandatory fields that have an entry in Datos and are empty are reported;
            ' mandatory fields absent from Datos are skipped.
            For Each baseCampo As cCatalogProcesoCampo In Campos
                If baseCampo.Obligatorio_ Then
                    If Datos.Contains(baseCampo.Nombre) AndAlso CType(Me.Datos.Item(baseCampo.Nombre), cDatoProceso).IsNull Then
                        CamposObl &= String.Concat("-", baseCampo.Titulo, vbNewLine)
                    End If
                End If
            Next
            ' Example: empty mandatory fields titled Nombre and Fecha append Error. Faltan datos
            ' obligatorios. and then the lines -Nombre and -Fecha to Mensaje, and the function
            ' returns False. With none, Mensaje is unchanged and it returns True.
            Mensaje = Mensaje & IIf(cUtilCadena.IsNull(CamposObl), String.Empty, "Error. Faltan datos obligatorios." & vbNewLine & CamposObl)
            Return cUtilCadena.IsNull(CamposObl)
        Catch ex As Exception
            TrataError(ex, "ComprobarRegistro")
            Return False
        End Try
    End Function


    Public Overrides ReadOnly Property IsNull() As Boolean

        Get

            ' Empty means no row or a row with no items, so the field reads as null until Row has
            ' been filled.
            If Not Row Is Nothing Then Return Row.Count <= 0 Else Return True

        End Get
    End Property
    Public Overrides Function ToString() As String

        Return ObtenerTxtResultado()
    End Function
    ''' <summary>
    ''' Text of the Resultado entry in the embedded form's data. Any exception, including an
    ''' unloaded data collection, yields an empty string.
    ''' </summary>
    Public Function ObtenerTxtResultado() As String
        Try
            If DatoFormulario Is Nothing Then
                Return String.Empty
            End If
            If DatoFormulario.DatosFormulario.Contains(pNombreCampoResultado) Then
                Dim Dpr = CType(DatoFormulario.DatosFormulario.Item(pNombreCampoResultado), cDatoProceso)
                If Dpr Is Nothing Then Return String.Empty
                Return Dpr.ToString
            Else

                Return String.Empty
            End If
        Catch ex As Exception
            Return String.Empty

        End Try

    End Function

    ''' <summary>
    ''' Clears the value of that same entry; a missing entry or any exception leaves things as they
    ''' are.
    ''' </summary>
    Public Sub LimpiarTxtResultado()
        Try
            If DatoFormulario Is Nothing Then
                Return
            End If
            If DatoFormulario.DatosFormulario.Contains(pNombreCampoResultado) Then
                Dim Dpr = CType(DatoFormulario.DatosFormulario.Item(pNombreCampoResultado), cDatoProceso)
                If Dpr Is Nothing Then Return
                Dpr.ObjValor = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Name used both for the result entry in the form's data and as the column that
    ''' InsertarNuevoRegistro sets to DBNull.
    ''' </summary>
    Protected pNombreCampoResultado As String = "Resultado"
    Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, ByVal MiTabla As String, ByVal noseusa As Integer, ByVal Null As Boolean) As Boolean

        Dim DEfTipoSql = MiTipoDato.TipoSQL
        If cUtilCadena.IsNull(DEfTipoSql) Then DEfTipoSql = BaseDatos.Declare_VARCHAR_Column(255)

        ' Any type without a parenthesised length gets 255: NVARCHAR becomes NVARCHAR(255), while
        ' VARCHAR(50) stays as is.
        If Not DEfTipoSql Like "*(*)" Then
            DEfTipoSql = DEfTipoSql & "(" & 255 & ")"
        End If
        ' The column is added to pMiFormulario.TablaDatos under fColumnName.
        BaseDatos.AddColumn(pMiFormulario.TablaDatos, fColumnName, DEfTipoSql, Null)
        Return True
    End Function


End Class
