' Represents a whole child form or grid inside a parent record, not a stored column value. The
' constructor resolves the form definitions through ActualizaFormularios, and most members then
' work through the resolved form. The value this object reports is the number of child rows: the
' count cached in pRowCount if one was set, otherwise a fresh COUNT over the form's table,
' filtered by the parent id column. Insert, modify, read, clear and delete calls go to the same
' form object. EdicionRowInfo decides whether the save, refresh and validate methods act at all.
' The selection members turn Seleccionados into SQL text or a pipe-delimited string.
Imports _Comunes
Imports _PWResources

''' <summary>
''' The class is serializable, as is its nested edit-state class, so both can be serialized with the
''' .NET serialization infrastructure.
''' </summary>
<Serializable()> _
Public Class cDatoProcesoFormulario
    Inherits cDatoProceso

    'Clase especial que no va a formar parte de FDatos,
    'sino que sólo va a estar ligado a FFormulario
    'para indicar el nombre del formulario a utilizar

    Public Const CAMPOFORM_AJAXPASSWORD As String = "AJAXFORM_IDENTIF_368P"

    Protected pTxtValorParaGuardarEnCampoBaseDatos As Object = String.Empty

    Protected pNombre As String = String.Empty

    ''' <summary>
    ''' A Nullable: while it has no value, every read of RowCount runs a new database count, because
    ''' the computed count is never written back here.
    ''' </summary>
    Protected pRowCount As Integer? 'Numero maximo de registros si es un grid.si pRowCount es Nothing, significa que no lo ha calculado.
    ''' <summary>
    ''' Part of Nombre, so two instances on the same column and form that differ only in this limit
    ''' get different names.
    ''' </summary>
    Public LimiteRegistros As Integer = 0 'Es un valor que se puede pasar por parametro. Sólo interesa si es un GRid
    ''' <summary>
    ''' The form resolved by ActualizaFormularios. It stays Nothing when the lookup fails, and the
    ''' requested name is then kept in pNombreFormularioSiPFormularioIsNull.
    ''' </summary>
    Protected pFormulario As cCatalogFormulario = Nothing
    ''' <summary>
    ''' Set only when the main form lookup returns Nothing, and read only by Nombre in that case.
    ''' </summary>
    Protected pNombreFormularioSiPFormularioIsNull As String
    ''' <summary>
    ''' The form used for column layout. It may be the same object as pFormulario, a separate form,
    ''' or Nothing when its lookup failed.
    ''' </summary>
    Protected pFormularioColumnas As cCatalogFormulario = Nothing
    Protected pSeleccionados As cSeleccionCampoFormulario = Nothing

    ''' <summary>
    ''' Edit state of the row being worked on. The save, refresh and validate methods do nothing
    ''' unless EditandoUnRegistro is true.
    ''' </summary>
    Public EdicionRowInfo As New cRowEditandose_

    Public Sub New(ByVal acom As cComunArea, ByVal aTipo As eTipoCampoformulario, _
   ByVal aFormName As String, ByVal aFormColumnasName As String, _
   ByVal aLimiteRegistros As Integer, ByVal aEsquemaXML As cSys_EsquemaXMLBase)
        ' The base part is built first, so MiCom is available when ActualizaFormularios looks up
        ' the forms.
        MyBase.New(acom, aTipo)
        ActualizaFormularios(aFormName, aFormColumnasName, aLimiteRegistros, aEsquemaXML)
    End Sub
    ''' <summary>
    ''' Resolves the main form and the column form. An empty column name, or one equal to aFormName
    ''' after lower-casing and trimming, reuses the main form. A different name triggers a separate
    ''' lookup, and a column form in editable-columns style then replaces the main form as well.
    ''' </summary>
    Public Sub ActualizaFormularios(ByVal aFormName As String, _
 ByVal aFormColumnasName As String, _
 ByVal aLimiteRegistros As Integer, _
  ByVal aEsquemaXML As cSys_EsquemaXMLBase)

        ' A Nothing result is kept. Members such as Nombre, NombreTabla and OmitirPadreID have
        ' fallbacks for it, but the methods that go through DatoFormulario do not.
        pFormulario = cCatalogFormulario.GetApropiateFormulario(MiCom, aFormName, aEsquemaXML, Me)
        If pFormulario Is Nothing Then
            pNombreFormularioSiPFormularioIsNull = aFormName
        Else
            ' The resolved form gets a back-reference to this object through DatoContenedor_.
            pFormulario.DatoContenedor_ = Me
        End If
        ' Assigned before any of the early exits below, so the limit is stored on every path.
        LimiteRegistros = aLimiteRegistros

        ' With no column form name, both fields end up pointing at the same form, or both are
        ' Nothing.
        If cUtilCadena.IsNull(aFormColumnasName) Then
            pFormularioColumnas = pFormulario
        Else
            ' The comparison ignores case and outer spaces, so "Grid.A " and "grid.a" count as the
            ' same form and no second lookup is made.
            If aFormName.ToLower.Trim <> aFormColumnasName.ToLower.Trim Then
                pFormularioColumnas = cCatalogFormulario.GetApropiateFormulario(MiCom, aFormColumnasName, aEsquemaXML, Me)
                ' If this lookup fails, pFormularioColumnas stays Nothing and
                ' DatoFormularioParaColumnas falls back to the main form.
                If Not (pFormularioColumnas Is Nothing) Then
                    pFormularioColumnas.DatoContenedor_ = Me

                    ' For editable-columns style, both fields point at the column form, and the
                    ' main form resolved above is no longer referenced.
                    If pFormularioColumnas.Estilo = cCatalogFormulario.eEstiloTabs.Estilo_ColumnasEditables Then
                        pFormulario = pFormularioColumnas
                        Exit Sub
                    End If
                End If
            Else

                pFormularioColumnas = pFormulario
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True whatever forzarGuardarCamposEnSoloLectura is. OmitirAlLeer below does the same
    ''' for reading.
    ''' </summary>
    Default Public Overrides ReadOnly Property [OmitirAlGuardar_](ByVal forzarGuardarCamposEnSoloLectura As Boolean) As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property OmitirAlLeer() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns pFormulario as it is, including Nothing. InsertarNuevoRegistro, LeerRegistro,
    ''' LimpiarRegistro and others call its members directly, so they need a resolved form.
    ''' </summary>
    Public ReadOnly Property DatoFormulario() As cCatalogFormulario
        Get
            If pFormulario Is Nothing Then
                Return Nothing
            Else
                Return pFormulario
            End If
        End Get
    End Property

    ''' <summary>
    ''' Falls back to the main form whenever the column form lookup failed or was never made.
    ''' </summary>
    Public ReadOnly Property DatoFormularioParaColumnas() As cCatalogFormulario
        Get
            If pFormularioColumnas Is Nothing Then
                Return DatoFormulario
            Else
                Return pFormularioColumnas
            End If
        End Get
    End Property

    Protected pFormularioMovimiento As cCatalogFormulario = Nothing
    ''' <summary>
    ''' A separate form that is only assigned from outside. The *Movimiento methods work on it
    ''' instead of DatoFormulario.
    ''' </summary>
    Public Property DatoFormularioMovimiento() As cCatalogFormulario
        Get
            Return pFormularioMovimiento
        End Get
        Set(ByVal value As cCatalogFormulario)
            pFormularioMovimiento = value
        End Set
    End Property

    ''' <summary>
    ''' Without a form, the default "PADREID" is used, the same column name CreateTable_CampoForm
    ''' adds to new child tables.
    ''' </summary>
    Public ReadOnly Property NombreColumnaPadreID() As String
        Get
            If pFormulario Is Nothing Then
                Return "PADREID"
            Else
                Return pFormulario.NombreColumnaPadreId
            End If
        End Get
    End Property

    ''' <summary>
    ''' Without a form this is False, so pGetRowCountFromDb still adds the parent filter, but
    ''' against an empty table name.
    ''' </summary>
    Public ReadOnly Property OmitirPadreID() As Boolean
        Get
            If pFormulario Is Nothing Then
                Return False
            Else
                Return pFormulario.OmitirPadreId
            End If
        End Get
    End Property

    Public ReadOnly Property NombreTabla() As String
        Get
            If pFormulario Is Nothing Then
                Return String.Empty
            Else
                Return pFormulario.TablaDatos
            End If
        End Get
    End Property

    ''' <summary>
    ''' Built from the column name, the form name with dots turned into underscores, and the limit.
    ''' For example, column "Lineas", form "ped.lin" and limit 10 give "Lineas_ped_lin10". The
    ''' requested name is used when the form did not resolve.
    ''' </summary>
    Public Overrides ReadOnly Property Nombre() As String
        Get
            If pFormulario Is Nothing Then
                Return pColumnName & "_" & pNombreFormularioSiPFormularioIsNull.Replace(".", "_").Trim & LimiteRegistros
            Else
                Return pColumnName & "_" & pFormulario.Nombre.Replace(".", "_").Trim & LimiteRegistros
            End If
        End Get
    End Property
    ''' <summary>
    ''' Empty means no child rows. Reading this may run a database count when no value has been
    ''' cached.
    ''' </summary>
    Public Overrides ReadOnly Property IsNull() As Boolean
        Get
            Return Me.RowCount <= 0
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return String.Empty
    End Function
    ''' <summary>
    ''' Holds no value: the getter always returns Nothing and the setter discards its argument. The
    ''' row count serves as this object's value in the SQL, XML and JS members.
    ''' </summary>
    Public Overrides Property ObjValor() As Object
        Get
            Return Nothing
        End Get
        Set(ByVal Value As Object)
            'nada
        End Set
    End Property

    ''' <summary>
    ''' The count goes into the insert as text. A negative count, which can only come from the
    ''' RowCount setter because the database path returns zero or more, is written as a NULL
    ''' expression.
    ''' </summary>
    Public Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As cQueryGen.cParam2Insert
        Get
            Dim MiRowCount As Integer = Me.RowCount
            If MiRowCount >= 0 Then
                Return New cQueryGen.cParam2Insert(String.Empty, MiRowCount.ToString, cQueryGen.eTipoDato.Texto, NbColumn)
            Else
                Return New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)
            End If

        End Get
    End Property

    ''' <summary>
    ''' With a count of 3, AniadirComillas gives "'3'" and any other mode gives "3". A negative
    ''' count gives the literal NULL.
    ''' </summary>
    Public Overrides ReadOnly Property SQlValue(ByVal Modo As eModoSqlValue) As String
        Get
            Dim MiRowCount As Integer = Me.RowCount
            If MiRowCount >= 0 Then
                Return IIf(Modo = eModoSqlValue.AniadirComillas, "'" & MiRowCount.ToString & "'", MiRowCount.ToString)
            Else
                Return "NULL"
            End If
        End Get
    End Property

    Public Overrides Function Add2SQLCamposVista(ByVal Q As _Comunes.cQueryGen, ByVal aCampo As cCatalogProcesoCampo, ByVal aAliasAs As String) As _Comunes.cQueryGen.cExp
        Return Nothing
    End Function

    ''' <summary>
    ''' A negative count comes out as an empty string rather than a number.
    ''' </summary>
    Public Overrides ReadOnly Property XMLValue() As String
        Get
            Dim MiRowCount As Integer = Me.RowCount
            If MiRowCount >= 0 Then
                Return MiRowCount.ToString
            Else
                Return String.Empty
            End If
        End Get
    End Property
    ''' <summary>
    ''' Note the types: the count is returned as a string, but a negative count gives the Integer 0.
    ''' </summary>
    Public Overrides ReadOnly Property pObj2JSvalue() As Object
        Get
            Dim MiRowCount As Integer = Me.RowCount
            If MiRowCount >= 0 Then
                Return MiRowCount.ToString
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Adds a column to the table of pMiFormulario. An empty TipoSQL defaults to a 255-character
    ''' VARCHAR declaration, and any type with no parenthesised size gets "(255)" appended, so
    ''' "VARCHAR" becomes "VARCHAR(255)" while "NVARCHAR(50)" is kept unchanged.
    ''' </summary>
    Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, ByVal MiTabla As String, ByVal noseusa As Integer, ByVal Null As Boolean) As Boolean
        Dim hTipoSql As String = MiTipoDato.TipoSQL
        If cUtilCadena.IsNull(hTipoSql) Then hTipoSql = BaseDatos.Declare_VARCHAR_Column(255)
        If Not hTipoSql Like "*(*)" Then hTipoSql += "(255)"
        BaseDatos.AddColumn(pMiFormulario.TablaDatos, fColumnName, hTipoSql, Null)
        Return True
    End Function
    Public Overridable Function CreateTable_CampoForm(ByRef Mensaje As String) As String
        ' The child table name is the lower-cased parent table plus "_" plus the column name, so
        ' "Pedidos" and "Lineas" give "pedidos_Lineas" before CheckTableName adjusts it.
        Dim aNewTablename As String = pMiFormulario.TablaDatos.ToLower & "_" & fColumnName
        aNewTablename = BaseDatos.CheckTableName(aNewTablename)
        ' Returns the table name both when the table was created and when it already existed; only
        ' the second case sets Mensaje. An exception gives an empty name and an error message.
        If Not BaseDatos.ExisteTabla(aNewTablename) Then
            Try
                If BaseDatos.CreateTableConPrimaryKey(aNewTablename, "ID") Then
                    ' The parent link column is added only if creating the table with its ID
                    ' primary key succeeded, and it is declared INT NOT NULL.
                    BaseDatos.AddColumn(aNewTablename, "PADREID", BaseDatos.Declare_INT_Column, False)
                End If
            Catch ex As Exception
                Mensaje = "Error al crar la tabla " & aNewTablename & ":" & ex.Message
                Return String.Empty
            End Try
        Else
            Mensaje = "La tabla " & aNewTablename & " Ya existe"
            Return aNewTablename
        End If
        Return aNewTablename
    End Function

    ''' <summary>
    ''' A value assigned here is used from then on instead of querying the database.
    ''' </summary>
    Public Property RowCount() As Integer 'Numero maximo de registros si es un grid.si pRowCount es Nothing, significa que no lo ha calculado.
        Get
            If pRowCount.HasValue Then
                Return pRowCount.Value
            Else
                Return pGetRowCountFromDb()
            End If
        End Get
        Set(value As Integer)
            pRowCount = value
        End Set
    End Property

    ''' <summary>
    ''' Runs SELECT COUNT on NombreTabla, restricted to rows whose parent column equals
    ''' IdRegistroDatos unless the form omits the parent id. Any exception gives 0, so a failed
    ''' query looks the same as a form with no rows.
    ''' </summary>
    Protected Function pGetRowCountFromDb() As Integer
        Try
            Dim Q As cQueryGen = NewQueryGen()
            Q.Table = NombreTabla
            Q.Columnas.Add(New cQueryGen.cExpFuncion("COUNT*"))
            Dim pParam As cQueryGen.cParam = Nothing
            If Not OmitirPadreID Then
                ' A numeric id such as "42" is sent as an integer parameter, and anything else as
                ' text, so the comparison matches the type of the parent column.
                If cUtilCadena.MyIsNumeric(IdRegistroDatos) Then
                    pParam = New cQueryGen.cParam("PID", CInt(IdRegistroDatos), cQueryGen.eTipoDato.Entero)
                Else
                    pParam = New cQueryGen.cParam("PID", IdRegistroDatos, cQueryGen.eTipoDato.Texto)
                End If
                Q.Parameters.Add(pParam)
                Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(NombreColumnaPadreID, cQueryGen.eTipoCond.Igual, pParam))
            End If

            Q.DbgTipo = CDebugItem.eTipoCodigo.Formulario
            Q.DbgInfo = Me.DbgInfo("pGetRowCountFromDb", pMiFormulario.Nombre, Nombre)

            Dim hSelect As cSelect_ = Q.Build_And_Execute_Select
            ' An empty result set counts as zero rows.
            If Not hSelect.EOF Then
                Return CInt(hSelect.Campo(0))
            Else
                Return 0
            End If
        Catch MiEX As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Always reports False, whatever the form holds.
    ''' </summary>
    Public Overrides ReadOnly Property EsValido() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Loads the form structure when the field collection has not been built yet or a refresh is
    ''' forced. Requires pFormulario to be resolved, because it is dereferenced before any check.
    ''' </summary>
    Public ReadOnly Property Campos(Optional ByVal ForzarRefresco As Boolean = False) As Collection
        Get
            If pFormulario.CamposFormulario Is Nothing Or ForzarRefresco Then
                Me.CargarEstructuraFormulario()
            End If
            Return pFormulario.CamposFormulario
        End Get
    End Property
    ''' <summary>
    ''' Same lazy load as Campos, applied to the combined list of fields and buttons.
    ''' </summary>
    Public ReadOnly Property CamposYBotones(Optional ByVal ForzarRefresco As Boolean = False) As ArrayList
        Get
            If pFormulario.CamposYBotones(False) Is Nothing Or ForzarRefresco Then
                Me.CargarEstructuraFormulario()
            End If
            Return pFormulario.CamposYBotones(False)
        End Get
    End Property

    ''' <summary>
    ''' Same lazy load as Campos, applied to the form's data values.
    ''' </summary>
    Public ReadOnly Property Datos(Optional ByVal ForzarRefresco As Boolean = False) As Collection
        Get
            If pFormulario.DatosFormulario Is Nothing Or ForzarRefresco Then
                Me.CargarEstructuraFormulario()
            End If
            Return pFormulario.DatosFormulario
        End Get
    End Property

    ''' <summary>
    ''' Cleared by LeerRegistro after each successful load. It feeds all the selection builders
    ''' below.
    ''' </summary>
    Public Property Seleccionados() As cSeleccionCampoFormulario
        Get
            Return pSeleccionados
        End Get
        Set(ByVal value As cSeleccionCampoFormulario)
            pSeleccionados = value
        End Set
    End Property
    ''' <summary>
    ''' Chooses between the multiple-selection and single-selection SQL builders. With no selection
    ''' object it returns an empty string.
    ''' </summary>
    Public ReadOnly Property [SQLSeleccion_](Id As String, Multiple As Boolean) As String
        Get
            If Seleccionados Is Nothing Then
                Return String.Empty
            Else
                Dim MiSql As String = String.Empty
                If Multiple Then
                    Return SQLSeleccionMultiple_(Id)
                Else
                    Return SQLSeleccionUnica_(Id)
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds one UPDATE per selected item whose Id equals Id, with the statements placed one after
    ''' another and no separator. Each statement leaves the token SUSTITUIRVALOR where the new value
    ''' belongs, so the text cannot run until that token is replaced. ISNULL treats NULL as 0 and
    ''' skips rows that already hold the value.
    ''' </summary>
    Private ReadOnly Property SQLSeleccionMultiple_(Id As String) As String
        Get
            If Seleccionados Is Nothing Then
                Return String.Empty
            Else

                Dim MiSql As String = String.Empty
                For Each item As cSeleccionCampoFormulario.cItemSeleccionado In Seleccionados.Seleccion
                    If item.Id = Id Then
                        MiSql &= " UPDATE " & Seleccionados.NombreTabla & _
                                " SET " & Seleccionados.NombreColumnaSeleccionado & "=SUSTITUIRVALOR" & _
                                " WHERE " & Seleccionados.NombreColumnaId & "=" & LiteralTextoSql(item.Id) & _
                                " AND ISNULL(" & Seleccionados.NombreColumnaSeleccionado & ",0)<>SUSTITUIRVALOR"
                    End If
                Next
                Return MiSql
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sets the matching item through a SUSTITUIRVALOR UPDATE and resets every other selected id to
    ''' 0 in a single IN statement. For items "1", "2", "3" and Id "2", the result is the UPDATE for
    ''' '2' followed by an update setting the column to 0 WHERE id IN ('1','3').
    ''' </summary>
    Private ReadOnly Property SQLSeleccionUnica_(Id As String) As String
        Get
            If Seleccionados Is Nothing Then
                Return String.Empty
            Else

                Dim SQL As String = String.Empty
                Dim SqlOtros As String = String.Empty
                Dim IdsExceptoEste As String = String.Empty
                For Each item As cSeleccionCampoFormulario.cItemSeleccionado In Seleccionados.Seleccion
                    If item.Id = Id Then
                        SQL &= " UPDATE " & Seleccionados.NombreTabla & _
                                " SET " & Seleccionados.NombreColumnaSeleccionado & "=SUSTITUIRVALOR" & _
                                " WHERE " & Seleccionados.NombreColumnaId & "=" & LiteralTextoSql(item.Id) & _
                                " AND ISNULL(" & Seleccionados.NombreColumnaSeleccionado & ",0)<>SUSTITUIRVALOR; "
                    Else
                        IdsExceptoEste &= "," & LiteralTextoSql(item.Id)
                    End If
                Next
                ' This branch is taken only when the selection has no items at all.
                If cUtilCadena.IsNull(IdsExceptoEste) And cUtilCadena.IsNull(SQL) Then
                    Return String.Empty
                Else
                    If cUtilCadena.IsNull(IdsExceptoEste) Then
                        Return SQL
                    Else

                        ' Substring(1) removes the leading comma that each appended id brings with
                        ' it.
                        SqlOtros = " UPDATE " & Seleccionados.NombreTabla & _
                                " SET " & Seleccionados.NombreColumnaSeleccionado & "=0" & _
                                " WHERE " & Seleccionados.NombreColumnaId & " IN (" & IdsExceptoEste.Substring(1, IdsExceptoEste.Length - 1) & _
                                ") " & _
                                " AND ISNULL(" & Seleccionados.NombreColumnaSeleccionado & ",0)<>0; "
                        Return SQL & " " & vbCrLf & SqlOtros
                    End If
                End If

            End If
        End Get
    End Property

    ''' <summary>
    ''' Quotes a value as a SQL string literal by doubling embedded quotes. O'Brien becomes
    ''' 'O''Brien', and Nothing becomes ''.
    ''' </summary>
    Private Shared Function LiteralTextoSql(ByVal aValor As String) As String
        If aValor Is Nothing Then aValor = String.Empty
        Return "'" & aValor.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Same dispatch as SQLSeleccion_, but it returns a pipe-delimited description instead of SQL.
    ''' </summary>
    Public ReadOnly Property [SQLSeleccion2](Id As String, Multiple As Boolean) As String
        Get
            If Seleccionados Is Nothing Then
                Return String.Empty
            Else
                Dim MiSql As String = String.Empty
                If Multiple Then
                    Return SQLSeleccionMultiple2(Id)
                Else
                    Return SQLSeleccionUnica2(Id)
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Produces "table|selectedColumn|idColumn|ids", where ids are the matching items joined by
    ''' commas. Commas inside an id are replaced with ESCAPE_COMMA, and pipes in the id list with
    ''' ESCAPE_PIPE. Only the id part is escaped. For table T, column S, id column ID and two items
    ''' "5" with Id "5", the result is "T|S|ID|5,5".
    ''' </summary>
    Private ReadOnly Property SQLSeleccionMultiple2(Id As String) As String
        Get
            If Seleccionados Is Nothing Then
                Return String.Empty
            Else

                Dim MiSql As New Text.StringBuilder(Seleccionados.NombreTabla & "|" & Seleccionados.NombreColumnaSeleccionado & "|" & Seleccionados.NombreColumnaId & "|")
                Dim SqlIds As New Text.StringBuilder
                Dim coma As String = String.Empty
                For Each item As cSeleccionCampoFormulario.cItemSeleccionado In Seleccionados.Seleccion
                    If item.Id = Id Then
                        SqlIds.Append(coma & item.Id.Replace(",", cUtilCaracteresEspeciales.ESCAPE_COMMA))
                        coma = ","
                    End If
                Next
                MiSql.Append(SqlIds.ToString.Replace("|", cUtilCaracteresEspeciales.ESCAPE_PIPE))

                Return MiSql.ToString
            End If
        End Get
    End Property
    ''' <summary>
    ''' Like the multiple form, but with a fifth field listing the non-matching ids. Items 1, 2, 3
    ''' with Id "2" give "T|S|ID|2|1,3".
    ''' </summary>
    Private ReadOnly Property SQLSeleccionUnica2(Id As String) As String
        Get
            If Seleccionados Is Nothing Then
                Return String.Empty
            Else
                Dim MiSql As New Text.StringBuilder(Seleccionados.NombreTabla & "|" & Seleccionados.NombreColumnaSeleccionado & "|" & Seleccionados.NombreColumnaId & "|")
                Dim SqlIds As New Text.StringBuilder
                Dim SqlIdsOtros As New Text.StringBuilder
                Dim coma As String = String.Empty
                Dim comaOtros As String = String.Empty
                For Each item As cSeleccionCampoFormulario.cItemSeleccionado In Seleccionados.Seleccion
                    If item.Id = Id Then
                        SqlIds.Append(coma & item.Id.Replace(",", cUtilCaracteresEspeciales.ESCAPE_COMMA))
                        coma = ","
                    Else
                        SqlIdsOtros.Append(comaOtros & item.Id.Replace(",", cUtilCaracteresEspeciales.ESCAPE_COMMA))
                        comaOtros = ","
                    End If
                Next
                MiSql.Append(SqlIds.ToString.Replace("|", cUtilCaracteresEspeciales.ESCAPE_PIPE))
                MiSql.Append("|")
                MiSql.Append(SqlIdsOtros.ToString.Replace("|", cUtilCaracteresEspeciales.ESCAPE_PIPE))
                Return MiSql.ToString
            End If
        End Get
    End Property
    ''' <summary>
    ''' Always True whatever Obj is, so comparison never reports this value as changed.
    ''' </summary>
    Public Overrides ReadOnly Property [EsIgualQue](ByVal Obj As Object) As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns False without trying anything when no form was resolved.
    ''' </summary>
    Public Function CargarEstructuraFormulario() As Boolean
        If pFormulario Is Nothing Then
            Return False
        Else
            Return pFormulario.CargarEstructuraFormulario(False, Nothing)
        End If
    End Function

    ''' <summary>
    ''' Inserts a new child row. Optional SQL validation runs first. The save, or the field's
    ''' replacement action, and the form validation then run inside one transaction that is rolled
    ''' back on any failure. The after-insert and after-modify actions run only after the commit, so
    ''' a failure there returns False without undoing the inserted row.
    ''' </summary>
    Public Overridable Function InsertarNuevoRegistro(ByVal CampoActual As cCatalogProcesoCampo_Formulario, _
    ByRef SeHaGuardardadoEnBaseDeDatos As Boolean, _
    Optional ByRef Mensaje As String = "") As Boolean


        ' The id is cleared so that the save below creates a new row instead of updating the
        ' previously loaded one.
        DatoFormulario.IdRegistroDatos = String.Empty
        Dim Resultado As Boolean = False
        Try
            ' The pre-save SQL check runs only when its text is configured, and it gets Nothing as
            ' the id because no row exists yet.
            If Not cUtilCadena.IsNull(CampoActual.TxtSQLValidarAntesDeGuardar) AndAlso Not CampoActual.EjecutarValidacionAntesDeGuardar(Nothing, Mensaje) Then
                Return False
            End If

            BaseDatos.BeginTransaction()
            Try
                If cUtilCadena.IsNull(CampoActual.TxtSQLAccionEnVezDeInsertar) Then

                    ' When the form omits the parent id, no parent column or value is passed to
                    ' the save.
                    If Me.OmitirPadreID Then
                        Resultado = DatoFormulario.GuardarValoresDelFormulario_(String.Empty, Mensaje, False, False, False, False, True, "", "", False, False, False)
                    Else

                        Dim hPadreId As String = CStr(CampoActual.ObtenerPadreIDApropiadoParaElCampoFormulario(Me.IdRegistroDatos))
                        ' A field that comes from a union takes its parent value from
                        ' ObtenerPadreIDApropiadoParaElCampoFormulario. Otherwise this object's
                        ' own IdRegistroDatos is used directly.
                        If Me.ProcedeDeUnion Then
                            Dim hPadreIDApropiado As String = CStr(CampoActual.ObtenerPadreIDApropiadoParaElCampoFormulario(Me.IdRegistroDatos))
                            Resultado = DatoFormulario.GuardarValoresDelFormulario_(String.Empty, Mensaje, False, False, False, False, True, Me.NombreColumnaPadreID, hPadreIDApropiado, False, False, False)
                        Else
                            Resultado = DatoFormulario.GuardarValoresDelFormulario_(String.Empty, Mensaje, False, False, False, False, True, Me.NombreColumnaPadreID, Me.IdRegistroDatos, False, False, False)
                        End If
                    End If
                Else
                    ' The replacement action gets DatoFormulario.IdRegistroDatos, which was
                    ' cleared at the start of this method.
                    Resultado = CampoActual.EjecutarAccionEnVezDeInsertar(DatoFormulario.IdRegistroDatos, Mensaje)
                End If


                ' Validation runs after the save but before the commit, so a failing rule causes
                ' the rollback below to undo the write.
                If Resultado AndAlso _
                  Not DatoFormulario.ValidarFormulario_(Mensaje, False, False, True) Then
                    Resultado = False
                End If

                ' Clearing the id on rollback keeps callers from treating the id of a rolled-back
                ' row as saved.
                If Not Resultado Then
                    BaseDatos.RollbackTransaction()
                    'El formulario no se guarda, porque hay campos no obligatorios que no estan bien
                    DatoFormulario.IdRegistroDatos = String.Empty
                Else

                    ' Runs before CommitTransaction, so it happens inside the open transaction.
                    DatoFormulario.ActualizarFormularioCondicional(True)
                    BaseDatos.CommitTransaction()
                    SeHaGuardardadoEnBaseDeDatos = True

                End If


            Catch ex As Exception
                Mensaje = ex.Message
                Resultado = False

                ' Same cleanup as the failure branch: roll back, clear the id, and report the
                ' error without rethrowing.
                BaseDatos.RollbackTransaction()
                DatoFormulario.IdRegistroDatos = String.Empty
                TrataError(ex, "InsertarNuevoRegistro", "", False)
            End Try

            ' Runs only after a successful commit, using the id the save assigned to the form.
            If Resultado And Not (CampoActual Is Nothing) Then
                Resultado = CampoActual.EjecutarAccionDespuesDeInsertar(DatoFormulario.IdRegistroDatos, Mensaje)
            End If
            If Resultado And Not (CampoActual Is Nothing) Then
                Resultado = CampoActual.EjecutarAccionDespuesDeModificar(DatoFormulario.IdRegistroDatos, Mensaje)
            End If
            Return Resultado
        Catch MiEx As Exception
            Mensaje = MiEx.Message
            TrataError(MiEx, "InsertarNuevoRegistro", "", False)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' A lighter insert: there is no transaction, no pre-save SQL check and no validation after the
    ''' save, and only the after-insert action follows. The last save flag is True here, while
    ''' InsertarNuevoRegistro passes False.
    ''' </summary>
    Public Overridable Function InsertarNuevoRegistroVacio(ByVal CampoActual As cCatalogProcesoCampo_Formulario, _
    Optional ByRef Mensaje As String = "") As Boolean


        DatoFormulario.IdRegistroDatos = String.Empty
        Dim Resultado As Boolean = False


        Try
            If Me.OmitirPadreID Then
                Resultado = DatoFormulario.GuardarValoresDelFormulario_(String.Empty, Mensaje, False, False, False, False, True, "", "", False, False, True)

            Else
                ' Both branches below get their parent value from the same
                ' ObtenerPadreIDApropiadoParaElCampoFormulario call.
                Dim hPadreId As String = CStr(CampoActual.ObtenerPadreIDApropiadoParaElCampoFormulario(Me.IdRegistroDatos))
                If Me.ProcedeDeUnion Then
                    Dim hPadreIDApropiado As String = CStr(CampoActual.ObtenerPadreIDApropiadoParaElCampoFormulario(Me.IdRegistroDatos))
                    Resultado = DatoFormulario.GuardarValoresDelFormulario_(String.Empty, Mensaje, False, False, False, False, True, Me.NombreColumnaPadreID, hPadreIDApropiado, False, False, True)
                Else
                    Resultado = DatoFormulario.GuardarValoresDelFormulario_(String.Empty, Mensaje, False, False, False, False, True, Me.NombreColumnaPadreID, hPadreId, False, False, True)
                End If
            End If

            ' Runs whether or not the save above succeeded.
            DatoFormulario.ActualizarFormularioCondicional(True)

            If Resultado And Not (CampoActual Is Nothing) Then
                Resultado = CampoActual.EjecutarAccionDespuesDeInsertar(DatoFormulario.IdRegistroDatos, Mensaje)
            End If
            Return Resultado
        Catch MiEx As Exception
            Mensaje = MiEx.Message
            TrataError(MiEx, "InsertarNuevoRegistroVacio", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Guarda el registro que se está editando: lo inserta si no tiene Id
    ''' o lo modifica si ya existe
    ''' </summary>
    Public Function GuardarDatosDeFormulariosAcordeonDesplegados_(ByVal MiCampoForm As cCatalogProcesoCampo, ByRef MensajeGeneral As String, ByVal ValidarAntesDeGrabar As Boolean, ByVal ValidarDespuesDeGrabar As Boolean, ByVal Titulo As String) As Boolean

        Dim Mensaje As String = String.Empty
        If MensajeGeneral Is Nothing Then MensajeGeneral = String.Empty
        ' When no field is given, one is looked up through IntentaEncontrarElCampo. The insert
        ' path below always uses that lookup, whatever was passed in.
        If MiCampoForm Is Nothing Then
            'Viene de la tarea del gestor
            MiCampoForm = Me.IntentaEncontrarElCampo
        End If

        ' Read before any save, so ModificarRegistro gets the value as it was on entry.
        Dim MiTocadoPrincipal As Boolean = DatoFormulario.LoHanTocado

        Dim SiSeHaGuardadoEnBaseDeDatos As Boolean = False
        Try
            ' When no row is being edited, nothing is saved and the method returns True.
            If EdicionRowInfo.EditandoUnRegistro Then
                If cUtilCadena.IsNull(DatoFormulario.IdRegistroDatos) Then
                    ' A row with no id is inserted. On success its new id is stored in
                    ' EdicionRowInfo, so later calls take the modify branch.
                    If Not Me.InsertarNuevoRegistro(CType(Me.IntentaEncontrarElCampo, cCatalogProcesoCampo_Formulario), SiSeHaGuardadoEnBaseDeDatos, Mensaje) Then
                        ' The separator line is added only when earlier messages exist. Starting
                        ' from an empty MensajeGeneral, the result is just a line break followed
                        ' by Mensaje.
                        MensajeGeneral = MensajeGeneral & IIf(cUtilCadena.IsNull(MensajeGeneral), String.Empty, "__________________________________________") & vbCrLf & Mensaje
                        Return False
                    Else
                        'Recoge el nuevo IDRowEditandose
                        EdicionRowInfo.IdRowEditandose = Me.DatoFormulario.IdRegistroDatos
                    End If
                Else


                    ' A failed modification only appends its message. Execution then reaches
                    ' Return True, so only a failed insert or an exception returns False.
                    If Not Me.ModificarRegistro(CType(MiCampoForm, cCatalogProcesoCampo_Formulario), DatoFormulario.IdRegistroDatos, MiTocadoPrincipal, SiSeHaGuardadoEnBaseDeDatos, Mensaje) Then
                        MensajeGeneral = MensajeGeneral & IIf(cUtilCadena.IsNull(MensajeGeneral), String.Empty, "__________________________________________") & vbCrLf & Mensaje
                    End If

                End If


            End If
            Return True
        Catch ex As Exception
            MensajeGeneral = MensajeGeneral & vbCrLf & Mensaje
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reloads the edited row from the database, and only once the form has reached at least the
    ''' data-loading phase. In every other case it returns True without doing anything.
    ''' </summary>
    Public Function RefrescarDatosDeFormulariosAcordeonDesplegados_() As Boolean
        Try
            If EdicionRowInfo.EditandoUnRegistro Then
                If DatoFormulario IsNot Nothing AndAlso _
                DatoFormulario.EstadoDecarga >= cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos Then
                    Return DatoFormulario.CargarDatosDelformularioXId(DatoFormulario.IdRegistroDatos, False, True, True)
                End If
            End If
            Return True
        Catch ex As Exception
            Me.TrataError(ex, "RefrescarDatosDeFormulariosAcordeonDesplegados_", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Valida el registro que se está editando y añade los errores a MensajeGeneral
    ''' </summary>
    Public Function ValidarFormularioAcordeonDesplegado(ByRef MensajeGeneral As String, ByVal ValidarTodoSiempre As Boolean, ByVal Titulo As String) As Boolean
        ' Validates only while a row is being edited. Errors are appended under a separator line,
        ' which is added even when MensajeGeneral was empty.
        Dim Mensaje As String = String.Empty
        If MensajeGeneral Is Nothing Then MensajeGeneral = String.Empty
        Try
            If EdicionRowInfo.EditandoUnRegistro Then
                ' A row without an id is a new record, and this flag is passed to the validator as
                ' its third argument.
                Dim MiIdRegistroEdicionVacio As Boolean = cUtilCadena.IsNull(DatoFormulario.IdRegistroDatos)
                If Not DatoFormulario.ValidarFormulario_(Mensaje, ValidarTodoSiempre, MiIdRegistroEdicionVacio, True) Then

                    cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, Titulo, Titulo, Nothing)
                    MensajeGeneral = MensajeGeneral & "__________________________________________" & vbCrLf & Mensaje
                    Return False

                End If
            End If
            Return True
        Catch ex As Exception
            Me.TrataError(ex, "ValidarFormulariosEditables", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves an existing row in this order: mark as touched, validate the form, run the optional
    ''' SQL check, save or run the replacement action, then run the optional after-modify action. No
    ''' transaction is opened, so an after-action failure leaves the save in place.
    ''' </summary>
    Public Function ModificarRegistro(ByVal CampoActual As cCatalogProcesoCampo_Formulario, ByVal aIdRegistro As String, ByVal LoHanTocado As Boolean, ByRef SeHaGuardadoEnBaseDEDatos As Boolean, Optional ByRef Mensaje As String = "") As Boolean
        'aIdRegistro es el registro de datos


        Try
            Dim Resultado As Boolean = False

            ' Only ever raises the touched flag. A False argument leaves the form's current flag
            ' as it is.
            If LoHanTocado Then DatoFormulario.LoHanTocado = True
            Mensaje = String.Empty

            If Not DatoFormulario.ValidarFormulario_(Mensaje, False, False, True) Then
                Return False
            End If
            If Not cUtilCadena.IsNull(CampoActual.TxtSQLValidarAntesDeGuardar) AndAlso Not CampoActual.EjecutarValidacionAntesDeGuardar(aIdRegistro, Mensaje) Then
                Return False
            End If

            If cUtilCadena.IsNull(CampoActual.TxtSQLAccionEnVezDeModificar) Then
                Resultado = DatoFormulario.GuardarValoresDelFormulario_(aIdRegistro, Mensaje, False, False, False, False, False, "", "", True, False, True)
            Else
                Resultado = CampoActual.EjecutarAccionEnVezDeModificar(aIdRegistro, Mensaje)
            End If

            ' On a failed save, SeHaGuardadoEnBaseDEDatos keeps whatever value the caller passed
            ' in.
            If Not Resultado Then Return Resultado
            SeHaGuardadoEnBaseDEDatos = True


            ' The after-modify action runs only when its SQL text is configured. Its result
            ' becomes the return value.
            If Not cUtilCadena.IsNull(CampoActual.TxtSQLAccionDespuesDeModificar) Then
                Return CampoActual.EjecutarAccionDespuesDeModificar(aIdRegistro, Mensaje)
            End If
            Return True
        Catch MiEx As Exception
            Mensaje = MiEx.Message
            TrataError(MiEx, "ModificarRegistro", "", False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Saves the movement form instead of the main one. It returns False when no movement form is
    ''' set, and it validates with the second flag True, where ModificarRegistro passes False.
    ''' </summary>
    Public Function ModificarRegistroMovimiento(ByVal aIdRegistro As String, ByVal LoHanTocado As Boolean, _
    Optional ByRef Mensaje As String = "") As Boolean
        'aIdRegistro es el registro de datos
        Try
            If Me.DatoFormularioMovimiento Is Nothing Then Return False
            If LoHanTocado Then
                Me.DatoFormularioMovimiento.LoHanTocado = True
            End If
            Mensaje = String.Empty
            If Not DatoFormularioMovimiento.ValidarFormulario_(Mensaje, True, False, True) Then
                Return False
            End If
            Return DatoFormularioMovimiento.GuardarValoresDelFormulario_(aIdRegistro, Mensaje, False, False, False, False, False, "", "", True, False, True)
        Catch MiEx As Exception
            Mensaje = MiEx.Message
            TrataError(MiEx, "ModificarRegistroMovimiento", "", False)
            Return False
        End Try
    End Function


    Public Function LeerRegistro(ByVal IdRegistro As String) As Boolean
        Try

            ' The selection is cleared only after a successful load, so ids selected for a
            ' different row do not carry over.
            If DatoFormulario.CargarDatosDelformularioXId(IdRegistro, False, False, False) Then
                Me.pSeleccionados = Nothing
                Return True
            End If
            Return False
        Catch ex As Exception
            TrataError(ex, "LeerRegistro:" & IdRegistro, "", False)
            Return False
        End Try
    End Function

    Public Function LimpiarRegistro(ByVal InicializarFormulariCondicional As Boolean, ByVal YActualizarFormulariocondicional As Boolean) As Boolean
        Try
            ' The parent id is passed to the form before clearing, so a row created afterwards is
            ' linked to the current parent.
            DatoFormulario.IdRegistroDatosPadre = IdRegistroDatos
            Dim MiResul As Boolean = DatoFormulario.LimpiarDatosDelFormulario(True)
            ' Each later step runs only if the previous one succeeded. The conditional form is
            ' updated only when it was also re-initialised.
            If MiResul And InicializarFormulariCondicional Then
                MiResul = DatoFormulario.LimpiarFormularioCondicional()

                If MiResul And YActualizarFormulariocondicional Then
                    MiResul = DatoFormulario.ActualizarFormularioCondicional(False)
                End If
            End If
            Return MiResul
        Catch ex As Exception
            TrataError(ex, "LimpiarRegistro", "", False)
            Return False
        End Try
    End Function

    Public Function LimpiarRegistroMovimiento(ByVal InicializarFormulariCondicional As Boolean, ByVal YActualizarFormulariocondicional As Boolean) As Boolean
        Try
            ' There is no Nothing check: without a movement form, the exception is caught,
            ' reported, and the method returns False.
            DatoFormularioMovimiento.IdRegistroDatosPadre = IdRegistroDatos
            Dim MiResul As Boolean = DatoFormularioMovimiento.LimpiarDatosDelFormulario(True)
            If MiResul And InicializarFormulariCondicional Then
                MiResul = DatoFormularioMovimiento.LimpiarFormularioCondicional()
                If MiResul And YActualizarFormulariocondicional Then
                    MiResul = DatoFormularioMovimiento.ActualizarFormularioCondicional(False)
                End If
            End If
            Return MiResul
        Catch ex As Exception
            TrataError(ex, "LimpiarRegistro", "", False)
            Return False
        End Try
    End Function

    Public Function EliminarGrupo_(ByVal QSet As cQuerySet, ByVal IdPadre As String, ByRef Mensaje As String) As Boolean
        Try

            Return True
        Catch ex As Exception
            TrataError(ex, "EliminarGrupo", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Exceptions from the form are reported through TrataError and come back as False, not
    ''' rethrown.
    ''' </summary>
    Public Function EliminarRegistro(ByVal aIdRegistro As String, ByRef Mensaje As String) As Boolean
        'Ya se ha necho el set de DatoFormulario.IdRegistroDatos en CargarGrid
        Try
            Return DatoFormulario.EliminarRegistroDelFormulario(aIdRegistro, Mensaje, False)
        Catch ex As Exception
            TrataError(ex, "EliminarRegistro", "", False)
            Return False
        End Try
    End Function

    Public Function DarDeBajaRegistro(ByVal aIdRegistro As String, ByRef Mensaje As String) As Boolean
        'Ya se ha necho el set de DatoFormulario.IdRegistroDatos en CargarGrid
        Try
            ' Delegates to the form in the same way as EliminarRegistro, with the same error
            ' handling.
            Return DatoFormulario.DarDeBajaRegistroDelFormulario(aIdRegistro, Mensaje, False)
        Catch ex As Exception
            TrataError(ex, "DarDeBajaRegistro", "", False)
            Return False
        End Try
    End Function

    Public Function ComprobarRegistro(Optional ByRef Mensaje As String = "") As Boolean
        Try
            'Primero se comprueban los obligatorios'
            Dim NF As String = String.Empty
            ' Each required field whose data entry exists and is empty adds a line "-Title".
            ' Fields with no entry in Datos are skipped. Accessing Campos and Datos may load the
            ' form structure first.
            For Each campo As cCatalogProcesoCampo In Me.Campos
                If campo.Obligatorio_ Then
                    If Me.Datos.Contains(campo.Nombre) AndAlso DirectCast(Me.Datos()(campo.Nombre), cDatoProceso).IsNull Then
                        NF &= "-" & campo.Titulo & vbCrLf
                    End If
                End If
            Next
            ' The message is appended to whatever Mensaje already holds. For two missing fields A
            ' and B it adds the header followed by "-A" and "-B" on separate lines.
            Mensaje &= IIf(cUtilCadena.IsNull(NF), String.Empty, "Error. Faltan datos obligatorios." & vbCrLf & NF)
            Return cUtilCadena.IsNull(NF)

        Catch ex As Exception
            TrataError(ex, "ComprobarRegistro", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Holds the edit state of one form: whether a new row is being created and the id of an
    ''' existing row being edited.
    ''' </summary>
    <Serializable()> _
    Public Class cRowEditandose_

        ''' <summary>
        ''' Marks a new row that has no id yet, so EditandoUnRegistro is true even while
        ''' IdRowEditandose is empty.
        ''' </summary>
        Public EditandoUnRegistroNuevo As Boolean = False
        Public IdRowEditandose As String = String.Empty

        'Comprueba si se estan editando
        'TOMA EL VALOR DE AUTOABRIR
        Public EditarPrimerRegistroPorDefecto As Boolean = True

        ''' <summary>
        ''' True while a new row is open or an existing row's id is set.
        ''' </summary>
        Public ReadOnly Property EditandoUnRegistro() As Boolean
            Get
                Return EditandoUnRegistroNuevo Or Not cUtilCadena.IsNull(IdRowEditandose)
            End Get
        End Property

        ''' <summary>
        ''' Resets both parts of the edit state, but leaves EditarPrimerRegistroPorDefecto
        ''' unchanged.
        ''' </summary>
        Public Sub Limpiar()
            EditandoUnRegistroNuevo = False
            IdRowEditandose = String.Empty
        End Sub
    End Class

End Class
