' Configures and runs a subform field: a field whose value is a grid of child records read from
' another form's table. Settings come from XML attributes, from the pipe-separated SubTipo and
' Subtipo1 strings, or from designer property edits, and pReconstruirSubtipo and
' pReconstruirSubtipo1 write them back in the same slot order. The row query starts from the
' columns form's SQL, is cut at its first " WHERE ", refiltered by parent id or a custom
' condition, then ordered and paged; agenda fields build their own join query instead. For
' editable-column grids one cloned form per visible row is kept in pFormulariosTabla, and the
' validate, save and refresh methods walk that collection. Configured SQL actions hook into edit,
' insert, update, delete, cancel and Kanban card moves, and each runs through the calculation
' classes against the data form after its parent id has been filled in.
Imports System.Web.HttpContext
Imports System.Text
Imports System.Xml
Imports System.Reflection.MethodBase
Imports _Comunes.cTraza
Imports _Comunes.CDebugItem
Imports _Comunes.cUtilMsgHBox

Imports _Comunes


''' <summary>
''' Subform field type. It reads members declared outside this class, such as PropiedadesAvanzadas,
''' Acciones, SubTipo, Subtipo1 and MiDatoProceso, through Me. Editing state lives in
''' pFormulariosTabla and in the form returned by MiDatoProcesoFormulario.DatoFormulario, which
''' several methods here load, repoint and reuse between calls.
''' </summary>
<Serializable()> _
Public Class cCatalogProcesoCampo_Formulario
    Inherits cCatalogProcesoCampo


    Protected pCom As cComunArea = Nothing
    ''' <summary>
    ''' Per-row editable forms, keyed by record id. The empty-string key is the slot for a record
    ''' still being inserted; AniadirFormularioParaInsert fills it, QuitarFormularioEdicion rekeys
    ''' it, and pActualizarTablaDeFormularios carries it across rebuilds.
    ''' </summary>
    Protected pFormulariosTabla As New Collection
    Public NombreFormulario As String = String.Empty
    Public NombreFormularioColumnas As String = String.Empty
    Public TxtSQLCondicion As String = String.Empty
    Private pTxtSQLOrden As String = String.Empty
    Public NPI As String = String.Empty
    ''' <summary>
    ''' Read only by pReconstruirSubtipo, as the last source for slot 0 of the subtipo when neither
    ''' the data form nor the columns form is available.
    ''' </summary>
    Public TablaCampoFromDelSubtipo_NoSeUsa As String
    Public AltoFormulario As Integer = 0
    Public AnchoFormulario As Integer = 0
    ''' <summary>
    ''' Kept in subtipo slot 4 and appended by pConstruirNombre as the numeric tail of Nombre, so
    ''' changing it changes the field's built name.
    ''' </summary>
    Public LimiteRegistros As Integer = 0
    Public ConBajas As Boolean = False
    Public ExportableAExcel As Boolean = False
    Public ModoSeleccion As eCampoFormularioModoSeleccion = eCampoFormularioModoSeleccion.NoSeleccionable
    Public PermitidoAniadir As Boolean = True
    Public PermitidoEditar As Boolean = True
    Public PermitidoBorrar As Boolean = True
    ''' <summary>
    ''' Nullable so that "not set" differs from False. With no value, ConContadorDeRegistros falls
    ''' back to the CONFIG_CAMPOFORMULARIO_CONTADOR_DE_REGISTROS setting, and pReconstruirSubtipo
    ''' writes an empty slot 8.
    ''' </summary>
    Protected pConContadorDeRegistros As Boolean?
    Public ExportarAExcel As Boolean = False
    Public NivelDeAgrupacion As Integer = 0
    ''' <summary>
    ''' Zero turns paging off. A positive value is the page size used by
    ''' ObtenerRowsParaMostrarTabla_ and by the page bounds in pActualizarTablaDeFormularios.
    ''' </summary>
    Public TamanioDePagina As Integer = 0
    Public PaginarVerTodos As Boolean = True
    Public ModoVisualizarFormularioEmergente As eCampoFormularioModoFormularioemergente = eCampoFormularioModoFormularioemergente.Modal
    Public ModoInsercionNuevosRegistros As eCampoFormularioModoInsercionNuevosRegistros = eCampoFormularioModoInsercionNuevosRegistros.InsertarAlGrabar
    Public ExpandirALoAlto As Boolean = False
    Public ProcedimientoFormularioAsincrono As String = String.Empty
    Public ValidarGridEnCambioDePagina As Boolean = True
    ''' <summary>
    ''' Cached ORDER BY text, written only by OrderByPaginacionAvanzada. Both row-SQL builders
    ''' refresh it before appending it, and ObtenerRowsParaMostrarTabla_ then hands the same text to
    ''' the database pager, so the refresh has to come first.
    ''' </summary>
    Protected pUltimoOrderByParaPaginacionAvanzada As String = String.Empty
    ''' <summary>
    ''' A value of zero or less means no column was picked by the user; a positive value is the
    ''' column position emitted as "ORDER BY n". NPagina below starts at -1 and is set to 1 wherever
    ''' a page is needed.
    ''' </summary>
    Public NColumnOrderNumber As Integer = -1
    Public NColumnOrderASC As Boolean = True
    Public NPagina As Integer = -1

    ''' <summary>
    ''' Aliases reserved for the extra columns of the agenda query. A form field named like the id
    ''' column or like XMARCA, XVISTO or XTIPO is renamed so that it does not clash with them.
    ''' </summary>
    Public Const CampoMarca As String = "XMARCA"
    Public Const CampoVisto As String = "XVISTO"
    Public Const CampoTipo As String = "XTIPO"
    Public Const CampoContrato As String = "XCONTRATO"

    ''' <summary>
    ''' The base constructor gets the CONFIG_FORM_MARCARERRORES flag from the shared area as its
    ''' second argument, and the same area object is also kept in pCom.
    ''' </summary>
    Public Sub New(ByRef aCom As cComunArea)
        MyBase.New(aCom, aCom.Habilitado("CONFIG_FORM_MARCARERRORES"))
        pCom = aCom
    End Sub

    Public Property TxtSQLOrden() As String
        Get
            Return pTxtSQLOrden
        End Get
        Set(value As String)
            pTxtSQLOrden = value
        End Set
    End Property


    Public ReadOnly Property SoloLecturaForm() As cPropiedadesAvanzadas_Para_Campos.eSoloLecturaFormulario
        Get
            ' Packs four flags into a binary string in the order add, edit, delete, read-only,
            ' with "1" meaning forbidden or read-only. For example, adding forbidden, editing and
            ' deleting allowed, and Sololectura_ set gives "1001". pAuxReinterpretarSoloLectura
            ' decodes this same order.
            Return cConversor.FromBin(CStr(IIf(PermitidoAniadir, "0", "1")) & IIf(PermitidoEditar, "0", "1") & IIf(PermitidoBorrar, "0", "1") & IIf(Sololectura_, "1", "0"))
        End Get
    End Property

    Public Overrides ReadOnly Property SoyCampoFormAgenda As Boolean
        Get
            ' Agenda mode is turned on by the "set_ag" advanced property, which defaults to False.
            ' It switches the row SQL to SentenciaSqlObtenerDatosParaColumnasAgenda and enables
            ' AccionResultadoPorDefectoAsincrono.
            Return Me.PropiedadesAvanzadas.ItemValueBool("set_ag", False)
        End Get
    End Property

    Public Overrides ReadOnly Property Visible_En_Tabla() As Integer
        Get
            'No se visualizan los campos de tipo formulario en las tablas (segun proceso actual).
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property Visible_En_Exportacion_Excel() As Integer
        Get
            'No se visualizan los campos de tipo formulario en las tablas (segun proceso actual).
            Return 0
        End Get
    End Property

    Public Overrides Function clonar(ByVal completo As Boolean) As cCatalogProcesoCampo
        ' Creates an empty instance that shares the same MiCom, then leaves copying of the field's
        ' state to the base Auxclonar_.
        Dim C As New cCatalogProcesoCampo_Formulario(MiCom)
        Return MyBase.Auxclonar_(C, completo)
    End Function

    'Esto se da en el lvLnk desde el cFormularioCampo.CampoFormulario.
    Public ReadOnly Property FormularioParaDatos() As cCatalogFormulario
        Get
            ' Returns Nothing when the attached data object is not a cDatoProcesoFormulario, so
            ' callers have to check for it before reading TablaDatos or CamposFormulario.
            If MiDatoProcesoFormulario Is Nothing Then
                Return Nothing
            Else
                Return MiDatoProcesoFormulario.DatoFormulario
            End If
        End Get
    End Property


    'Esto se da en el lvLnk desde el cFormularioCampo.CampoFormulario.
    'Esto se da en el lvLnk desde el cFormularioCampo.CampoFormularioContenedor.
    Public ReadOnly Property FomularioParaColumnas() As cCatalogFormulario
        Get
            Dim R As cCatalogFormulario
            ' Any exception while resolving the columns form, including a missing
            ' MiDatoProcesoFormulario, is logged through TrataError and turned into Nothing
            ' instead of being raised to the caller.
            Try
                R = MiDatoProcesoFormulario.DatoFormularioParaColumnas()
            Catch ex As Exception
                TrataError(ex, MiCom, "FomularioParaColumnas.get")
                R = Nothing
            End Try
            Return R
        End Get
    End Property

    Public ReadOnly Property AccionResultadoPorDefectoAsincrono(idvalue As String) As cCalculoAccionResultados
        Get
            ' Used only for agenda fields; other fields get Nothing. GestionarParticipante decides
            ' the outcome, with the "ag_incorporar" flag passed through. True yields an OpenAgenda
            ' expression built around idvalue, and False yields an Info expression carrying a
            ' not-found message.
            If Me.SoyCampoFormAgenda Then
                Dim Incorp As Boolean = Me.PropiedadesAvanzadas.ItemValueBool("ag_incorporar", False)
                If cAgenda.GestionarParticipante(idvalue, MiCom, Incorp) Then
                    Return New cCalculoAccionResultados(MiCom.BaseDatos, "[@VALMELORFunc!OpenAgenda(" & idvalue & ")]")
                Else
                    Return New cCalculoAccionResultados(MiCom.BaseDatos, "[@VALMELORFunc!Info(¬El recurso al que intenta acceder no se encuentra o está deshabilitado)]")
                End If
            End If
            Return Nothing
        End Get
    End Property


    'Esto se da en el lvLnk desde el cFormularioCampo.CampoFormularioContenedor.
    Public Function CampoXNombreDeColumna(ByVal NombreColumna As String) As cCatalogProcesoCampo
        ' FomularioParaColumnas is a property with no cache, so each use here repeats the lookup
        ' through MiDatoProcesoFormulario. Lookups go by collection key, so NombreColumna has to
        ' match the key under which CamposFormulario stores the field.
        If FomularioParaColumnas Is Nothing Then
            Return Nothing
        Else
            If FomularioParaColumnas.CamposFormulario.Contains(NombreColumna) Then
                Return FomularioParaColumnas.CamposFormulario(NombreColumna)
            Else
                Return Nothing
            End If
        End If
    End Function


    Public ReadOnly Property ExpandirALoAncho() As Boolean
        Get
            ' Horizontal overflow is controlled by the "overflow_x" advanced property.
            ' ExpandirALoAlto, by contrast, is a plain field loaded from XML or subtipo slot 14.
            Return Me.PropiedadesAvanzadas.ItemValueBool("overflow_x", False)
        End Get
    End Property

    'SentenciaSqlObtenerDatosParaColumnasAgenda, esto se da en el proceso CampoFormulario (clase herada)
    Protected Overridable ReadOnly Property SentenciaSqlObtenerDatosParaColumnasAgenda() As String
        Get
            ' Builds the agenda select on the columns form's table: the id column, every form
            ' field, and four extra columns taken from AGENDATRABAJO and the AGENDA table aliased
            ' AG1. CONFIG_CULTURA is read into CultEnSQL here, but nothing below uses it.
            Dim Q As cQueryGen = NewQueryGen()
            Dim NbId As String = Me.FomularioParaColumnas.NbCampoID
            Dim F As cCatalogFormulario = Me.FomularioParaColumnas
            Dim CultEnSQL As Boolean = MiCom.Habilitado("CONFIG_CULTURA")


            Q.Table = F.TablaDatos
            Q.Columnas.Add(New cQueryGen.cExpCol(NbId.ToUpper, , F.TablaDatos))

            ' The AGENDATRABAJO join matches on the agenda id and on the current contract id. With
            ' "ag_visibilidad" at its default of True it is a LEFT JOIN, which keeps agendas
            ' without a matching row; False makes it an INNER JOIN, which keeps only agendas that
            ' have one.
            Dim C1 As New cQueryGen.cCond(Q.Table & "." & NbId, cQueryGen.eTipoCond.Igual, "AGENDATRABAJO.AGENDA")
            Dim C2 As New cQueryGen.cCond("AGENDATRABAJO.CONTRATO", cQueryGen.eTipoCond.Igual, Me.MiCom.MiContratoId)
            If Me.PropiedadesAvanzadas.ItemValueBool("ag_visibilidad", True) Then
                Q.Joins.Add(New cQueryGen.cJoin("AGENDATRABAJO", "AGENDATRABAJO", cQueryGen.eTipoJoin.LeftJoin, {C1, C2}))
            Else
                Q.Joins.Add(New cQueryGen.cJoin("AGENDATRABAJO", "AGENDATRABAJO", cQueryGen.eTipoJoin.InnerJoin, {C1, C2}))
            End If

            ' The second join brings in AGENDA as AG1 on the same id, and is always an inner join;
            ' the XTIPO column is read from it.
            Dim C3 As New cQueryGen.cCond(Q.Table & "." & NbId, cQueryGen.eTipoCond.Igual, "AG1.ID")
            Q.Joins.Add(New cQueryGen.cJoin("AG1", "AGENDA", cQueryGen.eTipoJoin.InnerJoin, C3))

            For Each nCampoForm As cCatalogProcesoCampo In F.CamposFormulario
                'L. No Formulario de los que contenga debería devolver la table realmente de la que proceden los datos.
                Dim ForzarNbColumnaIdAlias As String = Nothing
                ' A field whose upper-cased, trimmed name equals the id column or one of the first
                ' three reserved aliases is renamed to the first free "R" plus number, from R1 to
                ' R100. For example, if R1 and R2 are already field names it becomes R3. If all
                ' hundred are taken, no alias is forced.
                If nCampoForm.ColumnName.ToUpper.Trim = NbId OrElse nCampoForm.ColumnName.ToUpper.Trim = CampoMarca OrElse _
                nCampoForm.ColumnName.ToUpper.Trim = CampoVisto OrElse nCampoForm.ColumnName.ToUpper.Trim = CampoTipo Then
                    'Quitar el alias de la columna. Esto, por ahora, esto solo se da con el form_contenedor que apunta a la misma tabla. 
                    'Lo que se quiere hacer es renombrar la columna con un alias no registrado
                    Dim numAlias As String = Nothing
                    For g As Integer = 1 To 100
                        numAlias = "R" & g.ToString
                        If Not F.CamposFormulario.Contains(numAlias) Then
                            ' The chosen alias is also stored on the form. When several fields
                            ' clash, each one overwrites this value, so the last alias wins.
                            F.ColumnaRenombradaPorCoincidirConElId = numAlias
                            ForzarNbColumnaIdAlias = numAlias
                            Exit For
                        End If
                    Next
                End If

                ' Each field adds its own column expression to the query, using the forced alias
                ' when one was picked above.
                nCampoForm.Add2SQLCamposVista(Q, ForzarNbColumnaIdAlias)
            Next

            ' The reserved columns are appended after the form fields, so the names XMARCA,
            ' XVISTO, XCONTRATO and XTIPO always refer to the agenda tables.
            Q.AddColumna(New cQueryGen.cExpCol("AGENDATRABAJO.MARCA", CampoMarca))
            Q.AddColumna(New cQueryGen.cExpCol("AGENDATRABAJO.VISTO", CampoVisto))
            Q.AddColumna(New cQueryGen.cExpCol("AGENDATRABAJO.CONTRATO", CampoContrato))
            Q.AddColumna(New cQueryGen.cExpCol("AG1.TIPO", CampoTipo))

            Dim qq As cSelect_ = Q.Build_SQL
            ' Ends with an open "WHERE table.id=" with no value after it. The row builders cut the
            ' text at " WHERE ", so this tail is never executed as it stands.
            Return qq.Query & " WHERE " & Q.Table & "." & NbId & "="
        End Get
    End Property


    'El filtro para mostrar las filas se da en el SegProcesoFormulario
    Public Overridable ReadOnly Property SQLObtenerRowsParaMostrarTablaAgenda(aId As String, Optional ByVal NoRows_SoloColumnas As Boolean = False) As String
        Get
            Dim Q As String = String.Empty
            ' Line breaks are turned into spaces before searching, so a WHERE at the start of a
            ' line is still found as " WHERE ".
            Dim SQL As String = SentenciaSQLObtenerDatosParaColumnas.Replace(vbCrLf, " ")
            Dim pI As Integer = SQL.ToUpper.Replace(vbCrLf, " ").IndexOf(" WHERE ")
            If pI > 0 Then
                If cUtilCadena.IsNull(TxtSQLCondicion) Then
                    ' Without a custom condition, the rows are filtered by the parent id. For
                    ' example, with NombreTabla "LINEAS" and aId "15" this appends " WHERE
                    ' LINEAS.PADREID=" followed by cUtilCadena.SQL("15", False, -1); the second
                    ' argument is True only when the id is not numeric.
                    Q = SQL.Substring(0, pI + 1) & " WHERE " & MiDatoProcesoFormulario.NombreTabla & ".PADREID=" & If(NoRows_SoloColumnas, "-9999", cUtilCadena.SQL(aId & "", Not IsNumeric(aId), -1))
                Else
                    Q = SQL.Substring(0, pI + 1) & TxtSQLCondicion
                End If
            End If

            ' The ORDER BY text is rebuilt here and then appended on a new line. When no " WHERE "
            ' was found, Q is still empty at this point, and only the ORDER BY text follows.
            Me.OrderByPaginacionAvanzada()
            Q &= vbCrLf & Me.pUltimoOrderByParaPaginacionAvanzada
            If NoRows_SoloColumnas Then
                ' When only the columns are wanted, the literal -9999 stands in for the id both
                ' here and in the PADREID filter above, in place of the real id.
                Q = cUtilSustituirVariables.SustituirVariables_ObtenerRowsCamposFormularios__(MiCom, Q, -9999, Me.MiFormulario, cDatoProceso.eModoSqlValue.AniadirComillas)
            Else
                Q = cUtilSustituirVariables.SustituirVariables_ObtenerRowsCamposFormularios__(MiCom, Q, aId, Me.MiFormulario, cDatoProceso.eModoSqlValue.AniadirComillas)
            End If
            Return Q
        End Get
    End Property

    'El filtro para mostrar las filas se da en el SegProcesoFormulario
    Public Overridable ReadOnly Property SQLObtenerRowsParaMostrarTabla(aId As String, Optional ByVal NoRows_SoloColumnas As Boolean = False) As String
        Get
            Try
                ' Agenda fields leave the normal builder here. The union id translation and the
                ' _CONBAJA filter below apply only to non-agenda fields.
                If Me.SoyCampoFormAgenda Then
                    Return SQLObtenerRowsParaMostrarTablaAgenda(aId, NoRows_SoloColumnas)
                End If

                ' When the data comes through a union, the incoming id is swapped for the id read
                ' from the union column. An empty lookup result keeps the original aId.
                If Me.MiDatoProceso.ProcedeDeUnion Then
                    Dim NewId As String = pObtenerIDdeCampoformularioProcedenteDeUnion(aId)
                    If Not cUtilCadena.IsNull(NewId) Then aId = NewId
                End If

                Dim Q As String = String.Empty
                Dim SQL As String = SentenciaSQLObtenerDatosParaColumnas.Replace(vbCrLf, " ")
                ' The text is cut right after the space that comes before the first " WHERE ", so
                ' everything from that WHERE on is replaced. A WHERE at position 0 or no WHERE at
                ' all leaves Q empty.
                Dim pI As Integer = SQL.ToUpper.Replace(vbCrLf, " ").IndexOf(" WHERE ")
                If pI > 0 Then
                    If cUtilCadena.IsNull(TxtSQLCondicion) Then
                        Q = SQL.Substring(0, pI + 1) & " WHERE " & MiDatoProcesoFormulario.NombreTabla & ".PADREID=" & If(NoRows_SoloColumnas, "-9999", cUtilCadena.SQL(aId & "", Not IsNumeric(aId), -1))
                    Else
                        ' The custom condition replaces the parent-id filter entirely and is
                        ' appended right after the cut, so its text has to supply its own WHERE
                        ' keyword.
                        Q = SQL.Substring(0, pI + 1) & TxtSQLCondicion
                    End If
                End If

                'Si la tabla principal tiene marcado el Si/No Registro de Baja, la sentencia SQL se complementa con la comprobación del campo.
                If Me.ConBajas Then
                    ' Builds the _CONBAJA test, prefixed with the columns table when there is one.
                    ' For example, with table "LINEAS" it appends " AND (LINEAS._CONBAJA = 0 or
                    ' LINEAS._CONBAJA IS NULL)", so that records marked as removed are excluded.
                    ' It comes before the ORDER BY text.
                    Dim CampoBaja As String = IIf(cUtilCadena.IsNull(NombreTablaSQLObtenerDatosParaColumnas), "", NombreTablaSQLObtenerDatosParaColumnas & ".") & "_CONBAJA"
                    Q &= " AND (" & CampoBaja & " = 0 or " & CampoBaja & " IS NULL)" 'En la carga de formularios, se da por sentado que el registro no está de baja.
                End If
                Me.OrderByPaginacionAvanzada()
                Q &= vbCrLf & Me.pUltimoOrderByParaPaginacionAvanzada
                If NoRows_SoloColumnas Then
                    Q = cUtilSustituirVariables.SustituirVariables_ObtenerRowsCamposFormularios__(MiCom, Q, -9999, Me.MiFormulario, cDatoProceso.eModoSqlValue.AniadirComillas)
                Else
                    Q = cUtilSustituirVariables.SustituirVariables_ObtenerRowsCamposFormularios__(MiCom, Q, aId, Me.MiFormulario, cDatoProceso.eModoSqlValue.AniadirComillas)
                End If
                Return Q
            Catch ex As Exception
                ' Errors are logged with the id in the trace, and Nothing is returned.
                ' ObtenerRowsParaMostrarTabla_ treats an empty SQL result as "no rows object".
                TrataError(ex, MiCom, "pSQLObtenerRowsParaMostrarTabla[" & aId & "]", "", True)
                Return Nothing
            End Try
        End Get
    End Property

    Public Overridable ReadOnly Property SentenciaSQLObtenerDatosParaColumnas() As String
        Get
            ' With no columns form there is no base SQL, and callers get an empty string.
            If FomularioParaColumnas Is Nothing Then
                Return String.Empty
            Else
                If SoyCampoFormAgenda Then
                    Return Me.SentenciaSqlObtenerDatosParaColumnasAgenda
                End If

                ' SqlCamposVista receives the negation of UsarSqlCamposVista.
                ' Todas_las_propiedades_posibles passes the same negated value, so the two calls
                ' stay consistent with each other.
                Dim _UsarSqlCamposVista As Boolean = Not Me.UsarSqlCamposVista
                Return FomularioParaColumnas.SqlCamposVista(_UsarSqlCamposVista)
            End If
        End Get
    End Property

    'Propiedad usada en el lvLnk SegProcesoFormulario
    Public ReadOnly Property NombreIdColumnSQLObtenerDatosParaColumnas() As String
        Get
            If FomularioParaColumnas Is Nothing Then
                Return String.Empty
            Else
                Return FomularioParaColumnas.NbCampoID
            End If
        End Get
    End Property

    'Propiedad usada en el lvLnk 20110226
    Public ReadOnly Property NombreTablaSQLObtenerDatosParaColumnas() As String
        Get
            If FomularioParaColumnas Is Nothing Then
                Return String.Empty
            Else
                Return FomularioParaColumnas.TablaDatos
            End If
        End Get
    End Property


    'Propiedad usada en el lvLnk 20110226
    Public ReadOnly Property NombreCampoPadreId() As String
        Get
            ' Or evaluates both sides. OmitirPadreIdParaColumnas returns False when there is no
            ' columns form, so the test is True whenever the form is missing or omits the parent
            ' id.
            If FomularioParaColumnas Is Nothing Or Me.OmitirPadreIdParaColumnas Then
                Return String.Empty
            Else
                Return FomularioParaColumnas.NombreColumnaPadreId
            End If
        End Get
    End Property


    'Propiedad usada en SegProcesoFormulario para determinar la opcion en la sentencia sql para obtener los rows del formulario.
    Public ReadOnly Property OmitirPadreIdParaColumnas() As Boolean
        Get
            If FomularioParaColumnas Is Nothing Then
                Return False
            Else
                Return FomularioParaColumnas.OmitirPadreId
            End If
        End Get
    End Property

    Public ReadOnly Property UsarSqlCamposVista As Boolean
        Get
            ' Returns False for any database class other than cBDSqlServer, and for a form whose
            ' XML schema is in development mode. Otherwise it reads the "use_sqlcamposvista"
            ' advanced property, which defaults to the CONFIG_FORM_USAR_SQLCAMPOSVISTA setting.
            If Not TypeOf BaseDatos Is cBDSqlServer Then Return False

            If Me.MiFormulario IsNot Nothing Then
                If Me.MiFormulario.MiEsquemaXML IsNot Nothing AndAlso Me.MiFormulario.MiEsquemaXML.Desarrollo Then Return False
            End If

            Return Me.PropiedadesAvanzadas.ItemValueBool("use_sqlcamposvista", MiCom.Habilitado("CONFIG_FORM_USAR_SQLCAMPOSVISTA"))
        End Get
    End Property


    'Propiedad usada en el lvLnk GroupBox_VerTodos
    Public ReadOnly Property ConContadorDeRegistros() As Boolean
        Get
            ' An explicit value from XML, from the subtipo or from the designer wins; otherwise
            ' the global configuration decides.
            If pConContadorDeRegistros.HasValue Then
                Return pConContadorDeRegistros.Value
            Else
                Return MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_CONTADOR_DE_REGISTROS")
            End If
        End Get
    End Property


    Public ReadOnly Property MostrarCabecera As Boolean
        Get
            ' The "show_header" advanced property controls the header and defaults to True when
            ' absent.
            Return Me.PropiedadesAvanzadas.ItemValueBool("show_header", True)
        End Get
    End Property

    Public Overrides ReadOnly Property Todas_las_propiedades_posibles() As cListaDePropiedades
        Get
            Dim Lista As cListaDePropiedades = Nothing
            Dim IdProp As String = String.Empty

            ' Starts from the base property list and overwrites the ValorReal values with this
            ' field's current settings, so the designer shows what is in memory.
            Lista = MyBase.Todas_las_propiedades_posibles()

            ' The edit action has its own property key. Other action types are mapped through
            ' IdEventoXIdProp, and types with no mapped id are skipped.
            For Each Ex As cFormularioEventoCampo In Me.Acciones
                Select Case Ex.Tipo
                    Case cFormularioEventoCampo.eTipoEventoCampo.Al_Editar_Registro_CampoFormulario
                        Lista.Item("SUBTIPO1_CFSQLACCIONALEDITAR").ValorReal = AccionXTipo(cFormularioEventoCampo.eTipoEventoCampo.Al_Editar_Registro_CampoFormulario).SQlAccion

                    Case Else
                        IdProp = IdEventoXIdProp(Ex.Tipo)
                        If cUtilCadena.IsNotNull(IdProp) Then
                            Lista.Item(IdProp).ValorReal = AccionXTipo(Ex.Tipo).SQlAccion
                        End If
                End Select
            Next

            ' The read-only state is sent to the designer as the integer packed by
            ' SoloLecturaForm. Booleans are sent as the strings "1" and "0".
            Lista.Item("CFDC_SOLOLECTURA_FORM").ValorReal = CInt(Me.SoloLecturaForm)
            Lista.Item("SUBTIPO_CFNOMBREFORMULARIO").ValorReal = Me.NombreFormulario
            Lista.Item("SUBTIPO_ALTOFORMULARIOMODAL").ValorReal = Me.AltoFormulario
            Lista.Item("SUBTIPO_CFANCHOFORMULARIOMODAL").ValorReal = Me.AnchoFormulario
            Lista.Item("SUBTIPO_CFNOMBREFORMULARIOCOLUMNAS").ValorReal = Me.NombreFormularioColumnas
            Lista.Item("SUBTIPO_CFCONBAJAS").ValorReal = If(Me.ConBajas, "1", "0")
            Lista.Item("SUBTIPO_CFMODOSELECCION").ValorReal = CInt(Me.ModoSeleccion)
            Lista.Item("SUBTIPO_CFCONTADORDEREGISTROS_P9").ValorReal = IIf(Me.ConContadorDeRegistros, "1", "0")
            Lista.Item("SUBTIPO_CFEXPORTAREXCEL").ValorReal = IIf(Me.ExportarAExcel, "1", "0")
            Lista.Item("SUBTIPO_CFNIVELDEAGRUPACION").ValorReal = Me.NivelDeAgrupacion
            Lista.Item("SUBTIPO_CFTAMANIODEPAGINA").ValorReal = Me.TamanioDePagina
            Lista.Item("SUBTIPO_CFMODOFORMULARIOEMERGENTE").ValorReal = CInt(Me.ModoVisualizarFormularioEmergente)
            Lista.Item("SUBTIPO_CFMODOINSERCIONNUEVOSREGISTROS").ValorReal = CInt(Me.ModoInsercionNuevosRegistros)

            Lista.Item("SUBTIPO_CFEXPANDIRALTO").ValorReal = If(Me.ExpandirALoAlto, "1", "0")
            Lista.Item("SUBTIPO_CFPROCEDIMIENTOFORMULARIOASINCRONO").ValorReal = Me.ProcedimientoFormularioAsincrono
            Lista.Item("SUBTIPO_CFVERTODOS_P17").ValorReal = If(Me.PaginarVerTodos, "1", "0")

            Lista.Item("SUBTIPO1_CFTXTSQLCONDICION").ValorReal = Me.TxtSQLCondicion
            Lista.Item("SUBTIPO1_CFTXTSQLORDEN").ValorReal = Me.TxtSQLOrden
            ' SQL_COLUMNAS is removed when UsarSqlCamposVista is False. Otherwise it is filled
            ' with the columns form's SQL, and it is left untouched when there is no columns form.
            If FomularioParaColumnas IsNot Nothing Then
                Dim _UsarSqlCamposVista As Boolean = Not Me.UsarSqlCamposVista
                If _UsarSqlCamposVista Then
                    Lista.Remove("SQL_COLUMNAS")
                Else
                    Lista.Item("SQL_COLUMNAS").ValorReal = FomularioParaColumnas.SqlCamposVista(_UsarSqlCamposVista)
                End If
            End If
            If FormularioParaDatos IsNot Nothing Then
                ' The combo list starts with an empty entry and then collects the names of file
                ' fields in the data form, with duplicates skipped. A count above 1 therefore
                ' means at least one file field exists; with none, the property is removed.
                Dim camposFichero As New SortedList(Of String, String)
                camposFichero.Add("", "")
                For Each ccampo As cCatalogProcesoCampo In FormularioParaDatos.CamposFormulario
                    If TypeOf ccampo Is cCatalogProcesoCampo_Archivo And Not camposFichero.ContainsKey(ccampo.Nombre) Then
                        camposFichero.Add(ccampo.Nombre, ccampo.Nombre)
                    End If
                Next
                If camposFichero.Count > 1 Then
                    Lista.Item("uploadfiles_field").ValoresParaCombo = camposFichero
                Else
                    Lista.Remove("uploadfiles_field") 'No se devuelve esta propiedas si el mismo formulario
                End If
            End If

            If FomularioParaColumnas IsNot Nothing Then
                ' Kanban forms get combo lists built from the field names of the columns form, and
                ' the image combo lists only image-type fields. SortedList.Add throws on a
                ' repeated key, so these loops depend on field names being unique.
                If FomularioParaColumnas.Estilo = cCatalogFormulario.eEstiloTabs.Estilo_Kanban Then
                    Dim lvl_kanban As New SortedList(Of String, String)
                    Dim lvl_kanban_img As New SortedList(Of String, String)

                    lvl_kanban.Add("", "")
                    lvl_kanban_img.Add("", "")

                    For Each ccampo As cCatalogProcesoCampo In FomularioParaColumnas.CamposFormulario
                        lvl_kanban.Add(ccampo.Nombre, ccampo.Nombre)
                        If ccampo.Tipo(False).TipoCampo = eTipoCampoformulario.Imagen Then
                            lvl_kanban_img.Add(ccampo.Nombre, ccampo.Nombre)
                        End If
                    Next
                    Lista.Item("kanban_title").ValoresParaCombo = lvl_kanban
                    Lista.Item("kanban_css").ValoresParaCombo = lvl_kanban
                    Lista.Item("kanban_tooltip").ValoresParaCombo = lvl_kanban
                    Lista.Item("kanban_image").ValoresParaCombo = lvl_kanban_img
                End If
            End If

            Dim SL As New SortedList(Of String, String) 'Para el si no registro de baja
            SL = Nothing

            ' These two base properties are removed, so they are not offered for this field type.
            Lista.Remove("CFDC_SOLOLECTURA")
            Lista.Remove("computed")
            Return Lista
        End Get
    End Property


    Public Overrides Function LoadXMLDPLANV2(ByRef aXmlNode As System.Xml.XmlNode) As Boolean
        Try
            ' The base loader runs first. Its return value is kept only if the code below does not
            ' return first, and the final Return replaces it with the read-only decoding result.
            LoadXMLDPLANV2 = MyBase.LoadXMLDPLANV2(aXmlNode)

            NombreFormulario = cUtilXML.strAttribute(aXmlNode, "formulario_edicion", String.Empty)
            NombreFormularioColumnas = cUtilXML.strAttribute(aXmlNode, "formulario_columnas", String.Empty)
            ' If only one of the two form names is present, it is copied into the other. For
            ' example, formulario_columnas="ventas" with no formulario_edicion sets both to
            ' "ventas".
            If cUtilCadena.IsNull(NombreFormulario) And Not cUtilCadena.IsNull(NombreFormularioColumnas) Then
                NombreFormulario = NombreFormularioColumnas
            ElseIf cUtilCadena.IsNull(NombreFormularioColumnas) And Not cUtilCadena.IsNull(NombreFormulario) Then
                NombreFormularioColumnas = NombreFormulario
            End If
            LimiteRegistros = cUtilXML.IntAttribute(aXmlNode, "limite_registros", 0)
            ConBajas = cUtilXML.BoolAttribute(aXmlNode, "con_bajas")
            ModoSeleccion = cUtilXML.IntAttribute(aXmlNode, "modo_seleccion", eCampoFormularioModoSeleccion.NoSeleccionable)
            pConContadorDeRegistros = cUtilXML.BoolAttribute(aXmlNode, "contador_de_registros")
            ExportarAExcel = cUtilXML.BoolAttribute(aXmlNode, "exportar_a_excel")
            NivelDeAgrupacion = cUtilXML.IntAttribute(aXmlNode, "nivel_de_agrupacion")
            ' Paging attributes are read only when CONFIG_CAMPOFORMULARIO_PAGINACION is enabled. A
            ' page size of zero or less falls back to the configured value; with the setting off,
            ' paging is switched off entirely.
            If MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_PAGINACION") Then
                TamanioDePagina = cUtilXML.IntAttribute(aXmlNode, "tamano_de_pagina", CInt(MiCom.Get_ConfigValue2("CONFIG_CAMPOFORMULARIO_PAGINACION")))
                TamanioDePagina = IIf(TamanioDePagina <= 0, MiCom.Get_ConfigValue2("CONFIG_CAMPOFORMULARIO_PAGINACION"), TamanioDePagina)
                PaginarVerTodos = cUtilXML.BoolAttribute(aXmlNode, "paginar_ver_todos", True)
                ValidarGridEnCambioDePagina = cUtilXML.BoolAttribute(aXmlNode, "validar_grid_encambio_de_pagina", True)
            Else
                TamanioDePagina = 0
                PaginarVerTodos = False
                ValidarGridEnCambioDePagina = False
            End If

            ' Values from 0 to 3 are accepted, and anything else keeps the default Modal.
            ' HtmlAsincrono removes add and delete rights here, and pAuxReinterpretarSoloLectura
            ' applies the same rule again after it resets the flags.
            Dim i As Integer = cUtilXML.IntAttribute(aXmlNode, "modo_visualizar_formulario_emergente", eCampoFormularioModoFormularioemergente.Modal)
            If i >= 0 And i <= 3 Then
                ModoVisualizarFormularioEmergente = i
                If ModoVisualizarFormularioEmergente = eCampoFormularioModoFormularioemergente.HtmlAsincrono Then
                    PermitidoAniadir = False
                    PermitidoBorrar = False
                End If
            End If

            ' Only 0 or 1 is accepted; other values keep InsertarAlGrabar.
            i = cUtilXML.IntAttribute(aXmlNode, "modo_insercion_nuevos_registros", eCampoFormularioModoInsercionNuevosRegistros.InsertarAlGrabar)
            If i >= 0 And i <= 1 Then
                ModoInsercionNuevosRegistros = i
            End If


            ExpandirALoAlto = cUtilXML.BoolAttribute(aXmlNode, "expandir_a_lo_alto")
            ProcedimientoFormularioAsincrono = cUtilXML.strAttribute(aXmlNode, "procedimiento_formulario_asincrono", String.Empty)
            TxtSQLCondicion = cUtilXML.strAttribute(aXmlNode, "condicion", String.Empty)
            TxtSQLOrden = cUtilXML.strAttribute(aXmlNode, "orderby", String.Empty)
            ' A non-empty "accion_al_editar" registers the edit action. It is skipped when an
            ' action of that type already exists, so an earlier registration wins.
            Dim accionEditar As String = cUtilXML.strAttribute(aXmlNode, "accion_al_editar", String.Empty)
            If Not cUtilCadena.IsNull(accionEditar) Then
                Dim Ex As New cFormularioEventoCampo(MiCom)
                Ex.MiCampo = Me
                Ex.Tipo = cFormularioEventoCampo.eTipoEventoCampo.Al_Editar_Registro_CampoFormulario
                Ex.SQlAccion = accionEditar
                If Not Acciones.Contains(Ex.Tipo.ToString) Then Acciones.Add(Ex, Ex.Tipo.ToString)
            End If


            ' Read-only decoding has to come last, because it resets all permission flags and then
            ' reapplies the HtmlAsincrono restriction based on the mode loaded above.
            Dim sl As Integer = cUtilXML.IntAttribute(aXmlNode, "sololectura")

            Return pAuxReinterpretarSoloLectura(sl)
        Catch ex As Exception
            TrataError(ex, MiCom, "Load")
            Return False
        End Try
    End Function


    Public Overrides Function LoadCalculoXDPLANXMLV2(ByRef aXmlNodeCampo As XmlNode) As Boolean
        Try
            MyBase.LoadCalculoXDPLANXMLV2(aXmlNodeCampo)

            Dim Propiedad As String = cUtilXML.strAttribute(aXmlNodeCampo, "campo", "") 'El nombre del formulario  es la propiedad de la tabla cmpsform sin prefijo.
            ' Only "calculo" child nodes are read. Each numeric "tipo" in the accepted ranges
            ' becomes an action holding the node's "calculo" text, unless that type is already
            ' registered.
            For Each Nodo As XmlNode In aXmlNodeCampo.ChildNodes
                Select Case Nodo.Name.ToLower.Trim
                    Case "calculo"
                        Dim Tipo As String = cUtilXML.strAttribute(Nodo, "tipo", "0").Trim
                        ' And binds tighter than Or, so the test accepts 100 to 111 and 150 to
                        ' 153. For example, 105 and 151 are accepted, while 120 (above 111 and
                        ' outside 150 to 153) and 99 are rejected.
                        If IsNumeric(Tipo) AndAlso Not (CInt(Tipo) < 100 Or CInt(Tipo) > 111 And _
                            (CInt(Tipo) < 150 Or CInt(Tipo) > 153)) Then
                            Dim E As New cFormularioEventoCampo(MiCom)
                            E.MiCampo = Me
                            E.Tipo = CInt(Tipo)
                            E.SQlAccion = cUtilXML.strAttribute(Nodo, "calculo", "")
                            If Not Acciones.Contains(E.Tipo.ToString) Then Acciones.Add(E, E.Tipo.ToString)
                        End If
                End Select
            Next
            Return True
        Catch ex As Exception
            TrataError(ex, MiCom, "LoadCalculoXDPLANXMLV2")
            Return False
        End Try
    End Function


    Public Overrides Function LoadXMLV1(ByRef aXmlNode As System.Xml.XmlNode) As Boolean
        Try
            ' The V1 loader and the cSelect_ loader below both finish with the same read-only
            ' decoding, taken from a "sololectura" attribute and from the SoloLectura column
            ' respectively.
            MyBase.LoadXMLV1(aXmlNode)
            Dim sl As Integer = cUtilXML.IntAttribute(aXmlNode, "sololectura")
            Return pAuxReinterpretarSoloLectura(sl)

        Catch ex As Exception
            TrataError(ex, MiCom, "Load")
        End Try
    End Function


    Public Overrides Function Load(ByRef sel As cSelect_) As Boolean
        Try
            MyBase.Load(sel)
            Dim sl As Integer = CInt(sel.CampoNum("SoloLectura", 0))
            Return pAuxReinterpretarSoloLectura(sl)
        Catch ex As Exception
            TrataError(ex, MiCom, "Load")
        End Try
    End Function
    Private Function pAuxReinterpretarSoloLectura(intSL As Integer) As Boolean
        ' All permissions are reset first, so the decoded value fully replaces the earlier state
        ' instead of being merged with it.
        PermitidoAniadir = True
        PermitidoEditar = True
        PermitidoBorrar = True
        Sololectura_ = False

        ' Missing leading zeros come from the front of "0000". For example, a result of "11"
        ' becomes "0011", which forbids deleting and sets read-only. Only the first four
        ' characters are read.
        Dim bin As String = cConversor.DecToBin(intSL, True)
        If bin.Length < 4 Then bin = "0000".Substring(0, 4 - bin.Length) & bin
        Dim s As Char() = bin.ToString.ToCharArray
        If s(0) = "1" Then PermitidoAniadir = False
        If s(1) = "1" Then PermitidoEditar = False
        If s(2) = "1" Then PermitidoBorrar = False
        If s(3) = "1" Then Sololectura_ = True

        ' The asynchronous HTML mode forbids adding and deleting whatever the stored value says.
        If ModoVisualizarFormularioEmergente = eCampoFormularioModoFormularioemergente.HtmlAsincrono Then
            PermitidoAniadir = False
            PermitidoBorrar = False
        End If

        Return True
    End Function


    Public Overrides Sub Limpiar()
        MyBase.Limpiar()
        ' The collection is replaced only when it exists. A Nothing collection stays Nothing until
        ' a method that creates it on demand runs.
        If pFormulariosTabla IsNot Nothing Then pFormulariosTabla = New Microsoft.VisualBasic.Collection
    End Sub

    Protected Overrides Function pAuxTratamientoDeSubtipo() As Boolean
        Dim Arr() As String
        ' Slot layout: 0 table, 1 edit form, 2 height, 3 width, 4 record limit, 5 columns form, 6
        ' removed-records flag, 7 selection mode, 8 counter, 9 Excel, 10 grouping level, 11 page
        ' size, 12 popup mode, 13 insert mode, 14 expand height, 15 async procedure, 16 see all,
        ' 17 validate on page change. Fewer than four slots returns False and changes nothing.
        Arr = SubTipo.Split("|".ToCharArray)
        If Arr Is Nothing Then
            Return False
        ElseIf Arr.Length < 4 Then
            Return False
        Else
            ' The configured page size is set first, so an empty or non-numeric slot 11 leaves it
            ' in place.
            If MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_PAGINACION") Then
                TamanioDePagina = CInt(MiCom.Get_ConfigValue2("CONFIG_CAMPOFORMULARIO_PAGINACION"))
            Else
                TamanioDePagina = 0
            End If

            ' The columns form defaults to the edit form. Height and width change only when their
            ' slots are numeric.
            NombreFormulario = Arr(1)
            NombreFormularioColumnas = NombreFormulario
            Dim valor As String = Arr(2)
            If IsNumeric(valor) Then AltoFormulario = Val(valor)
            valor = Arr(3)
            If IsNumeric(valor) Then AnchoFormulario = Val(valor)
            If Arr.Length >= 5 Then
                valor = Arr(4)
                If IsNumeric(valor) Then LimiteRegistros = Val(valor)
            Else
                LimiteRegistros = 0
            End If
            ' An empty slot 5 copies the edit form name, and an empty slot 1 is filled from slot
            ' 5. For example, "T||300|400|0|ventas" sets both names to "ventas".
            If Arr.Length >= 6 Then
                NombreFormularioColumnas = Arr(5)
                If cUtilCadena.IsNull(NombreFormularioColumnas) Then
                    NombreFormularioColumnas = NombreFormulario
                ElseIf cUtilCadena.IsNull(NombreFormulario) Then
                    NombreFormulario = NombreFormularioColumnas
                End If

            End If
            ' For these flag slots, "0" or an empty value means False and any other text means
            ' True.
            If Arr.Length >= 7 Then
                ConBajas = IIf(Arr(6).Trim = "0" Or Arr(6).Trim = "", False, True)
            End If
            If Arr.Length >= 8 Then
                ModoSeleccion = eCampoFormularioModoSeleccion.NoSeleccionable
                If IsNumeric(Arr(7).Trim) Then ModoSeleccion = Val(Arr(7).Trim)
            End If
            If Arr.Length >= 9 Then
                pConContadorDeRegistros = IIf(Arr(8).Trim = "0" Or Arr(8).Trim = "", False, True)
            End If
            If Arr.Length >= 10 Then
                ExportarAExcel = IIf(Arr(9).Trim = "0" Or Arr(9).Trim = "", False, True)
            End If
            If Arr.Length >= 11 Then
                ' Non-numeric text gives 0, and negative numbers are raised to 0.
                NivelDeAgrupacion = IIf(IsNumeric(Arr(10).Trim), Val(Arr(10).Trim), 0)
                NivelDeAgrupacion = IIf(NivelDeAgrupacion < 0, 0, NivelDeAgrupacion)
            End If
            ' Negative page sizes are stored as 0, which turns paging off.
            If Arr.Length >= 12 Then
                If IsNumeric(Arr(11).Trim) Then
                    TamanioDePagina = Val(Arr(11).Trim)
                    TamanioDePagina = IIf(TamanioDePagina < 0, 0, TamanioDePagina)
                End If
            End If
            If Arr.Length >= 13 Then
                If IsNumeric(Arr(12).Trim) Then
                    Dim A As Integer = Val(Arr(12).Trim)
                    ' This slot accepts 0 to 4, and HtmlAsincrono again removes the add and delete
                    ' rights.
                    If A >= 0 And A <= 4 Then
                        ModoVisualizarFormularioEmergente = A
                        If ModoVisualizarFormularioEmergente = eCampoFormularioModoFormularioemergente.HtmlAsincrono Then
                            PermitidoAniadir = False
                            PermitidoBorrar = False
                        End If
                    End If
                End If
            End If
            If Arr.Length >= 14 Then
                If IsNumeric(Arr(13).Trim) Then
                    Dim A As Integer = Val(Arr(13).Trim)
                    If A >= 0 And A <= 1 Then
                        ModoInsercionNuevosRegistros = A
                    End If
                End If
            End If

            If Arr.Length >= 15 Then
                If IsNumeric(Arr(14).Trim) Then
                    Dim A As Integer = Val(Arr(14).Trim)
                    If A >= 0 And A <= 1 Then
                        ExpandirALoAlto = IIf(A = 1, True, False)
                    End If
                End If
            End If
            ' The async procedure name is taken as is. Slots 16 and 17 are read with Str2Bool,
            ' which defaults to True.
            If Arr.Length >= 16 Then
                ProcedimientoFormularioAsincrono = Arr(15)
            End If
            If Arr.Length >= 17 Then
                PaginarVerTodos = cUtilCadena.Str2Bool(Arr(16), True)
            End If
            If Arr.Length >= 18 Then
                ValidarGridEnCambioDePagina = cUtilCadena.Str2Bool(Arr(17), True)
            End If
            ' After the main subtipo succeeds, Subtipo1 is parsed, and its result becomes the
            ' return value.
            Return pAuxTratamientoDeSubtipo1()
        End If
    End Function

    Protected Overrides Function pAuxTratamientoDeSubtipo1() As Boolean
        ' Subtipo1 holds "condition|order|edit action". An empty Subtipo1 leaves the current
        ' values and returns True.
        If Subtipo1 = String.Empty Then Return True
        Dim Arr() As String = Subtipo1.Split("|".ToCharArray)

        If Arr.Length >= 1 Then TxtSQLCondicion = Arr(0)
        If Arr.Length >= 2 Then TxtSQLOrden = Arr(1)
        If Arr.Length >= 3 Then
            Dim Ex As New cFormularioEventoCampo(MiCom)
            Ex.MiCampo = Me
            Ex.Tipo = cFormularioEventoCampo.eTipoEventoCampo.Al_Editar_Registro_CampoFormulario
            Ex.SQlAccion = Arr(2)
            ' The edit action from slot 2 is added only when none is registered.
            ' ActualizarEnMemoria, by contrast, replaces an existing one.
            If Not Acciones.Contains(Ex.Tipo.ToString) Then Acciones.Add(Ex, Ex.Tipo.ToString)
        End If

        Return True
    End Function

    Protected Overrides Function pReconstruirSubtipo1() As String
        Dim pstr As New StringBuilder
        ' Writes the three Subtipo1 slots in the order that pAuxTratamientoDeSubtipo1 reads them.
        pstr.Append(Me.TxtSQLCondicion)
        pstr.Append("|" & Me.TxtSQLOrden)
        pstr.Append("|" & Me.TxtSQLAccionAlEditar)
        Return pstr.ToString
    End Function

    Protected Overrides Function pReconstruirSubtipo() As String
        Dim pstr As New StringBuilder
        Dim NBTablaDatos As String = String.Empty
        ' Slot 0 takes its table from the data form first, then from the columns form, and then
        ' from the stored field.
        If FormularioParaDatos IsNot Nothing Then
            NBTablaDatos = FormularioParaDatos.TablaDatos
        ElseIf FomularioParaColumnas IsNot Nothing Then
            NBTablaDatos = FomularioParaColumnas.TablaDatos
        Else
            NBTablaDatos = Me.TablaCampoFromDelSubtipo_NoSeUsa
        End If

        pstr.Append(NBTablaDatos)
        pstr.Append("|" & NombreFormulario)
        pstr.Append("|" & AltoFormulario.ToString)
        pstr.Append("|" & AnchoFormulario.ToString)
        pstr.Append("|" & LimiteRegistros.ToString)
        pstr.Append("|" & NombreFormularioColumnas)
        pstr.Append("|" & IIf(ConBajas, "1", "0"))
        pstr.Append("|" & CType(ModoSeleccion, Integer).ToString)
        ' An unset counter is written as an empty slot. When parsed back, an empty slot 8 is read
        ' as False.
        If pConContadorDeRegistros.HasValue Then
            pstr.Append("|" & IIf(pConContadorDeRegistros.Value, "1", "0"))
        Else
            pstr.Append("|")
        End If
        pstr.Append("|" & IIf(ExportarAExcel, "1", "0"))
        pstr.Append("|" & NivelDeAgrupacion.ToString)

        Dim _TamanioDePagina As String = String.Empty
        ' The page size is written only when paging is enabled and the size differs from the
        ' configured default. Otherwise the slot stays empty, and on parsing the configured value
        ' set first remains.
        If MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_PAGINACION") AndAlso MiCom.Get_ConfigValue2LongValue("CONFIG_CAMPOFORMULARIO_PAGINACION", CLng(cSysConfiguracionWeb.CONFIG_CAMPOFORMULARIO_PAGINACION_DefValue)) <> TamanioDePagina Then
            _TamanioDePagina = TamanioDePagina.ToString
        End If
        pstr.Append("|" & _TamanioDePagina)

        pstr.Append("|" & CType(ModoVisualizarFormularioEmergente, Integer).ToString)
        pstr.Append("|" & CType(ModoInsercionNuevosRegistros, Integer).ToString)
        pstr.Append("|" & IIf(ExpandirALoAlto, "1", "0"))
        pstr.Append("|" & ProcedimientoFormularioAsincrono)
        pstr.Append("|" & IIf(PaginarVerTodos, "1", "0"))
        pstr.Append("|" & IIf(ValidarGridEnCambioDePagina, "1", "0"))

        Return pstr.ToString
    End Function

    ''' <summary>
    ''' Reads the record limit from slot 4 without parsing the rest of the string. It returns 0 when
    ''' there are fewer than five slots or the text is not numeric.
    ''' </summary>
    Public Shared Function Subtipo2NumeroDeRegistros(ByVal aSubtipo As String) As Integer
        Dim Arr() As String
        Dim valor As String
        Dim rdo As Integer = 0

        Arr = aSubtipo.Split("|".ToCharArray)
        If Arr.Length >= 5 Then
            valor = Arr(4)
            If IsNumeric(valor) Then rdo = Val(valor)
        End If
        Return rdo
    End Function

    ''' <summary>
    ''' Slot 1 is the edit form name, and Subtipo2NombreFormularioColumnas below reads slot 5. Both
    ''' return an empty string when the slot is missing.
    ''' </summary>
    Public Shared Function Subtipo2NombreFormulario(ByVal aSubtipo As String) As String
        Dim Arr() As String

        Arr = aSubtipo.Split("|".ToCharArray)
        If Arr.Length >= 2 Then Return Arr(1)
        Return String.Empty
    End Function

    Public Shared Function Subtipo2NombreFormularioColumnas(ByVal aSubtipo As String) As String
        Dim Arr() As String

        Arr = aSubtipo.Split("|".ToCharArray)
        If Arr.Length >= 6 Then Return Arr(5)
        Return String.Empty
    End Function

    ''' <summary>
    ''' These getters return the SQL of the registered action of one event type, or an empty string
    ''' when none is registered. The Execute methods below use an empty result to skip their step.
    ''' </summary>
    Public ReadOnly Property TxtSQLAccionAntesDeInsertar() As String
        Get
            Dim Ex As cFormularioEventoCampo = AccionXTipo(cFormularioEventoCampo.eTipoEventoCampo.Al_Editar_Nuevo_Registro_CampoFormulario)
            If Ex Is Nothing Then
                Return String.Empty
            Else
                Return Ex.SQlAccion
            End If
        End Get
    End Property
    Public ReadOnly Property TxtSQLAccionEnVezDeInsertar() As String
        Get
            Dim Ex As cFormularioEventoCampo = AccionXTipo(cFormularioEventoCampo.eTipoEventoCampo.En_Vez_De_Insertar_Un_Registro_CampoFormulario)
            If Ex Is Nothing Then
                Return String.Empty
            Else
                Return Ex.SQlAccion
            End If
        End Get
    End Property
    Public ReadOnly Property TxtSQLAccionDespuesDeInsertar() As String
        Get
            Dim Ex As cFormularioEventoCampo = AccionXTipo(cFormularioEventoCampo.eTipoEventoCampo.Despues_De_Insertar_Nuevo_Registro_CampoFormulario)
            If Ex Is Nothing Then
                Return String.Empty
            Else
                Return Ex.SQlAccion
            End If
        End Get
    End Property


    Public ReadOnly Property TxtSQLValidarAntesDeGuardar() As String
        Get
            Dim Ex As cFormularioEventoCampo = AccionXTipo(cFormularioEventoCampo.eTipoEventoCampo.Validar_Antes_De_Guardar_Un_Registro_CampoFormulario)
            If Ex Is Nothing Then
                Return String.Empty
            Else
                Return Ex.SQlAccion
            End If
        End Get
    End Property

    Public ReadOnly Property TxtSQLAccionEnVezDeModificar() As String
        Get
            Dim Ex As cFormularioEventoCampo = AccionXTipo(cFormularioEventoCampo.eTipoEventoCampo.En_Vez_De_Modificar_Un_Registro_CampoFormulario)
            If Ex Is Nothing Then
                Return String.Empty
            Else
                Return Ex.SQlAccion
            End If
        End Get
    End Property

    Public ReadOnly Property TxtSQLAccionDespuesDeModificar() As String
        Get
            Dim Ex As cFormularioEventoCampo = AccionXTipo(cFormularioEventoCampo.eTipoEventoCampo.Despues_De_Modificar_Un_Registro_CampoFormulario)
            If Ex Is Nothing Then
                Return String.Empty
            Else
                Return Ex.SQlAccion
            End If
        End Get
    End Property

    Public ReadOnly Property TxtSQLValidarAntesDeEliminar() As String
        Get
            Dim Ex As cFormularioEventoCampo = AccionXTipo(cFormularioEventoCampo.eTipoEventoCampo.Validar_Antes_De_Eliminar_Registro_CampoFormulario)
            If Ex Is Nothing Then
                Return String.Empty
            Else
                Return Ex.SQlAccion
            End If
        End Get
    End Property

    Public ReadOnly Property TxtSQLAccionEnVezDeEliminar() As String
        Get
            Dim Ex As cFormularioEventoCampo = AccionXTipo(cFormularioEventoCampo.eTipoEventoCampo.En_Vez_De_Eliminar_Un_Registro_CampoFormulario)
            If Ex Is Nothing Then
                Return String.Empty
            Else
                Return Ex.SQlAccion
            End If
        End Get
    End Property

    Public ReadOnly Property TxtSQLAccionDespuesDeEliminar() As String
        Get
            Dim Ex As cFormularioEventoCampo = AccionXTipo(cFormularioEventoCampo.eTipoEventoCampo.Despues_De_Eliminar_Registro_CampoFormulario)
            If Ex Is Nothing Then
                Return String.Empty
            Else
                Return Ex.SQlAccion
            End If
        End Get
    End Property

    Public ReadOnly Property TxtSQLAccionAlEditar() As String
        Get
            Dim Ex As cFormularioEventoCampo = AccionXTipo(cFormularioEventoCampo.eTipoEventoCampo.Al_Editar_Registro_CampoFormulario)
            If Ex Is Nothing Then
                Return String.Empty
            Else
                Return Ex.SQlAccion
            End If
        End Get
    End Property

    Public ReadOnly Property TxtSQLAccionAlCancelar() As String
        Get
            Dim Ex As cFormularioEventoCampo = AccionXTipo(cFormularioEventoCampo.eTipoEventoCampo.Al_Cancelar_La_Edicion_CampoFormulario)
            If Ex Is Nothing Then
                Return String.Empty
            Else
                Return Ex.SQlAccion
            End If
        End Get
    End Property

    Public ReadOnly Property TxtSQLAccionAlMoverCard() As String
        Get
            ' The Kanban getters use FomularioParaColumnas without a null check, so they require a
            ' columns form, and they return an empty string for any style other than
            ' Estilo_Kanban.
            If FomularioParaColumnas.Estilo <> cCatalogFormulario.eEstiloTabs.Estilo_Kanban Then
                Return String.Empty
            Else
                Dim Ex As cFormularioEventoCampo = AccionXTipo(cFormularioEventoCampo.eTipoEventoCampo.Al_mover_Kanban_Card)
                If Ex Is Nothing Then
                    Return String.Empty
                Else
                    Return Ex.SQlAccion
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property TxtSQLValidarAlMoverCard() As String
        Get
            If FomularioParaColumnas.Estilo <> cCatalogFormulario.eEstiloTabs.Estilo_Kanban Then
                Return String.Empty
            Else
                Dim Ex As cFormularioEventoCampo = AccionXTipo(cFormularioEventoCampo.eTipoEventoCampo.Validar_Antes_De_Mover_Card)
                If Ex Is Nothing Then
                    Return String.Empty
                Else
                    Return Ex.SQlAccion
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property TxtSQLDespuesDeMoverCard() As String
        Get
            If FomularioParaColumnas.Estilo <> cCatalogFormulario.eEstiloTabs.Estilo_Kanban Then
                Return String.Empty
            Else
                Dim Ex As cFormularioEventoCampo = AccionXTipo(cFormularioEventoCampo.eTipoEventoCampo.Despues_De_Mover_Card)
                If Ex Is Nothing Then
                    Return String.Empty
                Else
                    Return Ex.SQlAccion
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property TXTSQLFormularioParaMoverCard As String
        Get
            If FomularioParaColumnas.Estilo <> cCatalogFormulario.eEstiloTabs.Estilo_Kanban Then
                Return String.Empty
            Else
                Dim Ex As cFormularioEventoCampo = AccionXTipo(cFormularioEventoCampo.eTipoEventoCampo.Formulario_Para_Mover_Card)
                If Ex Is Nothing Then
                    Return String.Empty
                Else
                    Return Ex.SQlAccion
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property MiDatoProcesoFormulario() As cDatoProcesoFormulario
        Get
            ' Narrows MiDatoProceso to the form-specific data class. Callers that use
            ' .DatoFormulario directly assume this is not Nothing.
            If TypeOf MiDatoProceso Is cDatoProcesoFormulario Then
                Return CType(MiDatoProceso, cDatoProcesoFormulario)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property Nombre() As String
        Get
            ' When NombreFormulario is empty, the form name is read from slot 1 of the current
            ' subtipo, so a field that only has a subtipo still gets a suffixed name.
            Dim NbForm As String = NombreFormulario
            Dim LimiteRe As Integer = LimiteRegistros
            If cUtilCadena.IsNull(NombreFormulario) Then
                NbForm = Subtipo2NombreFormulario(Me.SubTipo)
            End If
            Return pConstruirNombre(pColumnName, NbForm, LimiteRe)
        End Get
    End Property

    Public Shared Function GetNombre_X_XMLDPLANV2(ByVal aNombre As String, ByVal aXMLField As XmlElement) As String
        ' Same name rule as Nombre, but read from XML: formulario_edicion is used first, then
        ' formulario_columnas, and limite_registros defaults to 0.
        Dim pNombreFormulario As String = cUtilXML.strAttribute(aXMLField, "formulario_edicion", String.Empty)

        If cUtilCadena.IsNull(pNombreFormulario) Then
            pNombreFormulario = cUtilXML.strAttribute(aXMLField, "formulario_columnas", String.Empty)
        End If

        Dim pLimiteRegistros As Integer = cUtilXML.IntAttribute(aXMLField, "limite_registros", 0)

        Return pConstruirNombre(aNombre, pNombreFormulario, pLimiteRegistros)
    End Function

    'Devuelve el nombre del campoProceso en BDD, con el nombre de la tabla del registro datos.
    ''' <summary>
    ''' Registers the data object of a new subform field in the data of its form, as the form
    ''' readers do when they load a field.
    ''' </summary>
    Public Shared Sub PonerDeFormularioAMiFRM(ByVal aCampo As cCatalogProcesoCampo)
        ' The data object is added to the owning form under its Nombre as the key. It is skipped
        ' when already present, or when the form's collection or the field's data object is
        ' Nothing.
        Dim Datos As Collection = aCampo.MiFormulario._DatosFormulario
        If Datos IsNot Nothing AndAlso aCampo.MiDatoProceso IsNot Nothing AndAlso Not Datos.Contains(aCampo.MiDatoProceso.Nombre) Then
            Datos.Add(aCampo.MiDatoProceso, aCampo.MiDatoProceso.Nombre)
        End If
    End Sub
    Public Shared Function GetNombreXSubtipo(ByVal Nombre As String, Subtipo As String) As String
        'El formato deberia ser así: formulario|nombrecampo _ nombredelaTablaDatos_numDeRegistros
        Dim Arr() As String
        Dim valor As String
        Dim NumRe As Integer = 0
        Dim NbForm As String

        ' A subtipo with fewer than four slots returns the name unchanged. Otherwise the form from
        ' slot 1 and the numeric limit from slot 4 are appended.
        Arr = Subtipo.Split("|".ToCharArray)
        If Arr Is Nothing Then
            Return Nombre
        ElseIf Arr.Length < 4 Then
            Return Nombre
        Else
            If Arr.Length >= 5 Then
                valor = Arr(4)
                If IsNumeric(valor) Then NumRe = Val(valor)
            End If
            NbForm = Arr(1)

            Return pConstruirNombre(Nombre, NbForm, NumRe)
        End If
    End Function

    'Devuelve el nombre del campoProceso en BDD, con el nombre de la tabla del registro datos.
    Public Shared Function GetNombreXTipo(ByVal Nombre As String, Tipo As eTipoCampoformulario, ByVal NBformulario As String) As String
        'El formato deberia ser así: formulario|nombrecampo _ nombredelaTablaDatos_numDeRegistros

        If Tipo <> eTipoCampoformulario.Formulario Then Return Nombre

        ' Only fields of type Formulario get the suffix, always with limit 0. Any other type
        ' returns the name as given.
        Return pConstruirNombre(Nombre, NBformulario, 0)
    End Function


    Private Shared Function pConstruirNombre(ByVal aColumnName As String, ByVal aNombreform As String, ByVal aLimiteregistros As Integer) As String
        If cUtilCadena.IsNull(aNombreform) Then
            Return aColumnName
        Else
            ' Dots in the form name become underscores, and the limit is appended with no
            ' separator. For example, "LINEAS", "ventas.detalle" and 10 give
            ' "LINEAS_ventas_detalle10". An empty form name returns the column name untouched.
            Return aColumnName.Trim & "_" & aNombreform.Replace(".", "_").Trim & aLimiteregistros
        End If
    End Function


    Public Function AuxOmitirPadreIdEnSQLColumnas(aId As String) As Boolean
        ' The columns form's OmitirPadreId is used first, then the data object's OmitirPadreID.
        ' aId is not used.
        If FomularioParaColumnas IsNot Nothing Then
            Return FomularioParaColumnas.OmitirPadreId
        ElseIf MiDatoProcesoFormulario IsNot Nothing Then
            Return MiDatoProcesoFormulario.OmitirPadreID
        End If
    End Function

    'Funcion que se hereda del catalogproceso para pasar el select de los rows a pintar en el tablecontorl_
    'El metodo que lo usa es el de form_msg
    Public Function ObtenerRowsParaMostrarTabla_(aId As String, Optional ByRef NoRows_SoloColumnas As Boolean = False, Optional ByRef EjectSQL As String = "",
                                                 Optional ByRef Pagina As Integer = 0) As cSelectPaginacionManual_
        Dim CargarTablaSQL As Boolean = False

        ' An empty id stops here with Nothing, unless only the columns are wanted or the parent id
        ' is omitted. For example, aId "" with NoRows_SoloColumnas True continues and builds the
        ' -9999 query.
        If cUtilCadena.IsNull(aId) Then
            CargarTablaSQL = True
            If NoRows_SoloColumnas Then CargarTablaSQL = False
            If OmitirPadreIdParaColumnas Then CargarTablaSQL = False
        End If

        If CargarTablaSQL Then Return Nothing

        If MiDatoProcesoFormulario Is Nothing Then Return Nothing

        Try
            Dim Esquema As cSelectPaginacionManual_ = Nothing

            ' Building the SQL also refreshes pUltimoOrderByParaPaginacionAvanzada, which the
            ' database pager below reads. EjectSQL is ByRef, so the caller receives the executed
            ' text.
            EjectSQL = SQLObtenerRowsParaMostrarTabla(aId, NoRows_SoloColumnas)
            ' CONFIG_CAMPOFORM_TIMEOUT sets the timeout, and -1 is passed through when the setting
            ' is absent.
            Dim Timeout As Integer = MiCom.Get_ConfigValue2LongValue("CONFIG_CAMPOFORM_TIMEOUT", -1)
            Try
                Dim ColumnNameSelect As String = NombreIdColumnSQLObtenerDatosParaColumnas
                If cUtilCadena.IsNull(ColumnNameSelect) Then ColumnNameSelect = "ID"
                If cUtilCadena.IsNull(EjectSQL) Then Return Nothing
                ' Database-side paging gets the ORDER BY text and the current page, and NPagina is
                ' raised to 1 if it was unset. Manual paging gets the id column, with "ID" as the
                ' default, and uses the page size only when it is positive.
                If SePuedeOptimizarLaPaginacion Then
                    Esquema = New cSelectPaginacionEnBD_(BaseDatos, EjectSQL, pUltimoOrderByParaPaginacionAvanzada, Timeout)
                    If NPagina < 0 Then NPagina = 1
                    Esquema.PageSize = TamanioDePagina
                    Esquema.AbsolutePage = NPagina
                Else
                    Esquema = New cSelectPaginacionManual_(BaseDatos, EjectSQL, True, ColumnNameSelect, Timeout)
                    If TamanioDePagina > 0 And Esquema IsNot Nothing Then Esquema.PageSize = TamanioDePagina
                End If

            Catch ex As Exception
                ' Failures while opening the rows are logged with the SQL text and are not raised,
                ' so Esquema can come back as Nothing.
                MiCom.Log(EjectSQL, "ERROR")
                TrataError(ex, MiCom, "ObtenerRowsParaMostrarTabla[" & aId & "] SQL [" & EjectSQL & "]", "", True)
            End Try
            If Esquema IsNot Nothing Then
                ' The row count is copied to the data object so the grid's counter can show it
                ' without running another query.
                MiDatoProcesoFormulario.RowCount = Esquema.Count
            End If

            Return Esquema
        Catch ex As Exception
            TrataError(ex, MiCom, "ObtenerRowsParaMostrarTabla[" & aId & "]", "", True)
            Return Nothing
        End Try
    End Function

    Protected ReadOnly Property SePuedeOptimizarLaPaginacion As Boolean
        Get
            ' Database paging needs a positive page size, a columns form, UsarSqlCamposVista set
            ' to False, and the "optimice_pagination" property, which defaults to False.
            If TamanioDePagina <= 0 Then Return False
            If FomularioParaColumnas Is Nothing Then Return False
            If UsarSqlCamposVista Then Return False
            Return PropiedadesAvanzadas.ItemValueBool("optimice_pagination", False)
        End Get
    End Property

    Protected Sub OrderByPaginacionAvanzada()
        ' The first matching branch wins. Stored order text with no user column is used verbatim.
        ' Column 3 descending with no grouping gives " ORDER BY 3 DESC ". Grouping level 2 gives "
        ' ORDER BY 2,3", which skips column 1. Otherwise the text stays empty.
        pUltimoOrderByParaPaginacionAvanzada = String.Empty
        If cUtilCadena.IsNotNull(TxtSQLOrden) And NColumnOrderNumber <= 0 Then
            pUltimoOrderByParaPaginacionAvanzada = TxtSQLOrden
        ElseIf NColumnOrderNumber > 0 And NivelDeAgrupacion <= 0 Then
            pUltimoOrderByParaPaginacionAvanzada = " ORDER BY " & NColumnOrderNumber & IIf(NColumnOrderASC, " ASC ", " DESC ")
        ElseIf NivelDeAgrupacion > 0 Then
            pUltimoOrderByParaPaginacionAvanzada = " ORDER BY "
            Dim masComa As String = String.Empty
            For I As Integer = 1 To NivelDeAgrupacion
                pUltimoOrderByParaPaginacionAvanzada &= masComa & (I + 1).ToString
                masComa = ","
            Next
        End If
    End Sub

    'Funcion que se hereda del catalogproceso
    Public Function ObtenerPadreIDApropiadoParaElCampoFormulario(ByVal IdFormulariocontenedor As String)
        Try
            ' An empty container id returns an empty string. For union data, the id is translated
            ' through the union column; otherwise it is passed back unchanged.
            If cUtilCadena.IsNull(IdFormulariocontenedor) Then Return String.Empty

            Dim xId As String = String.Empty
            If MiDatoProceso.ProcedeDeUnion Then
                xId = pObtenerIDdeCampoformularioProcedenteDeUnion(IdFormulariocontenedor)
            Else
                xId = IdFormulariocontenedor
            End If

            Return xId

        Catch ex As Exception
            TrataError(ex, MiCom, "ObtenerPadreIDApropiadoParaElCampoFormulario")
            Return ""
        End Try
    End Function


    'Funcion que se hereda del catalogproceso
    Protected Overridable Function pObtenerIDdeCampoformularioProcedenteDeUnion(aIdVistaPrincipal As String) As String
        Try
            Dim NbGrupoOTablaDeUnion As String = Me.MiDatoProcesoFormulario.NombreTablaDeUnion
            Dim NewCampoFrom As String = String.Empty
            Dim NewId As String = String.Empty

            ' An empty incoming id falls back to the host form's current record id.
            If cUtilCadena.IsNull(aIdVistaPrincipal) Then aIdVistaPrincipal = Me.MiFormulario.IdRegistroDatos
            Dim Un As cCatalogFormularioUnion = Me.MiFormulario.GetUnionXNombreTabla(NbGrupoOTablaDeUnion)
            If Un IsNot Nothing Then
                ' The union key column is named from the union table and its id field. For
                ' example, "CLIENTES" with "IDCLI" gives "_CLIENTES__IDCLI".
                NewCampoFrom = "_" & NbGrupoOTablaDeUnion & "__" & Un.NBCampoIDUnion 'Este campo Id de la tabla unión debe estar en el formulario puesto que sirve para "Unir", aunque puede llevar coropnum.
                ' The id is converted with CInt, so a non-numeric id raises an error. That error
                ' is logged, and Nothing is returned. The first column of the first row becomes
                ' the new id.
                Dim QV As cSelect_ = Me.BaseDatos.Select_ListOfColumnXId(Me.MiDatoProceso.TablaDatos, -1, NewCampoFrom, Me.MiDatoProceso.NombreIdColumn,
                                                                            CInt(aIdVistaPrincipal), cQueryGen.eTipoDato.Entero, -1, eTipoCodigo.Campo, DbgInfo("pObtenerIDdeCampoformularioProcedenteDeUnion", aIdVistaPrincipal))
                If Not QV.EOF Then NewId = QV.Campo(0).ToString
            End If

            Return NewId
        Catch ex As Exception
            TrataError(ex, MiCom, "pObtenerIDdeCampoformularioProcedenteDeUnion[" & aIdVistaPrincipal & "]", "", True)
            Return Nothing
        End Try

    End Function


    'Funcion que se hereda del catalogproceso
    Protected Overridable Function pObtenerPadreIDdeCampoformularioProcedenteDeUnion() As String
        ' Returns the union's id column in the main table, or an empty string when the form has no
        ' union with that table name.
        Dim NbGrupoOTablaDeUnion As String = Me.MiDatoProcesoFormulario.NombreTablaDeUnion
        Dim Un As cCatalogFormularioUnion = Me.MiFormulario.GetUnionXNombreTabla(NbGrupoOTablaDeUnion)
        If Un IsNot Nothing Then
            Return Un.NBCampoIDUnionEnTablaPrincipal
        Else
            Return String.Empty
        End If

    End Function

    Private Function pSQLObtenerSeleccionadosParaMostrarTabla(ByVal aId As String) As String
        Try
            Dim SQL2 As String = String.Empty

            ' Adds the id and selection columns in front of the row query's select list. For
            ' example, "SELECT A,B FROM T ..." becomes "SELECT T.ID,T._SELECCIONADO, A,B FROM T
            ' ...", where the column names come from the two properties.
            Dim SQLParaSeleccion As String = SQLObtenerRowsParaMostrarTabla(aId)
            Dim pI As Integer = SQLParaSeleccion.ToUpper.Replace(vbCrLf, " ").IndexOf(" FROM ")
            Dim pI2 As String = SQLParaSeleccion.ToUpper.Replace(vbCrLf, " ").IndexOf("SELECT ")

            If pI2 >= 0 Then
                SQL2 = "SELECT " & NombreTablaSQLObtenerDatosParaColumnas & "." & NombreIdColumnSQLObtenerDatosParaColumnas & "," & NombreTablaSQLObtenerDatosParaColumnas & "." & Me.Columna_Seleccionado & ", " & SQLParaSeleccion.Substring(pI2 + 7)
            End If

            Return SQL2

        Catch ex As Exception
            TrataError(ex, MiCom, "pSQLObtenerRowsParaMostrarTabla[" & aId & "]", "", True)
            Return Nothing
        End Try
    End Function


    Public ReadOnly Property Columna_Seleccionado() As String
        Get
            ' The "cf_selected_column" advanced property names the selection column. Its default
            ' comes from CONFIG_CAMPOFORMULARIO_COLUMNASELECCION, or "_SELECCIONADO" when that
            ' setting is absent.
            Dim DefaultColSeleccion As String = MiCom.Get_ConfigValue2String("CONFIG_CAMPOFORMULARIO_COLUMNASELECCION", "_SELECCIONADO")
            Return Me.PropiedadesAvanzadas.ItemValueSTR("cf_selected_column", DefaultColSeleccion)
        End Get
    End Property

    'Funcion que se hereda del catalogproceso
    Public Function ObtenerSeleccionados(ByVal aPadreId As String) As cSeleccionCampoFormulario
        Try
            ' An empty parent id returns Nothing unless the parent id is omitted. The result
            ' object is created before that check.
            Dim Rdo As New cSeleccionCampoFormulario(aPadreId, BaseDatos, Me.NombreTablaSQLObtenerDatosParaColumnas,
                                                     Me.NombreIdColumnSQLObtenerDatosParaColumnas, Me.Columna_Seleccionado)

            If cUtilCadena.IsNull(aPadreId) And Not Me.OmitirPadreIdParaColumnas Then
                Return Nothing
            End If

            If MiDatoProcesoFormulario Is Nothing Then Return Nothing


            'Como se marca el campo de seleccionados, se da por hecho que el SQL manda el ID en el primer campo y el campo seleccionado en el segundo.
            Dim SQLcond As String = "SELECT DISTINCT " & Me.NombreIdColumnSQLObtenerDatosParaColumnas & "," & Me.Columna_Seleccionado &
                " FROM " & Me.NombreTablaSQLObtenerDatosParaColumnas &
                IIf(Me.OmitirPadreIdParaColumnas, "", " WHERE " & Me.NombreCampoPadreId & "=" & cUtilCadena.SQL(aPadreId & "", Not IsNumeric(aPadreId), -1))

            Dim SQLcond2 As String = pSQLObtenerSeleccionadosParaMostrarTabla(aPadreId)


            Dim Valor As String = String.Empty
            Dim Estado As Boolean = False
            Dim Sel As New cSelect_
            ' The query built from the row SQL is tried first, and the plain fallback query opens
            ' only if that one throws.
            Try
                Sel.Open_(BaseDatos, SQLcond2)
            Catch ex As Exception
                Sel.Open_(BaseDatos, SQLcond)
            End Try
            Dim col As New Collection
            While Not Sel.EOF
                Valor = Sel.Campo(Me.NombreIdColumnSQLObtenerDatosParaColumnas).ToString
                Estado = Sel.CampoBool(Me.Columna_Seleccionado)
                ' The first state read for an id wins, so repeated ids from the joined query are
                ' ignored.
                If Not Rdo.Contains(Valor) Then
                    Rdo.Add(New cSeleccionCampoFormulario.cItemSeleccionado(Valor, Estado))
                End If
                Sel.MoveNext()
            End While

            Return Rdo

        Catch ex As Exception
            TrataError(ex, MiCom, "ObtenerSeleccionados", String.Empty, True)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetQuery2Seleccionados(aCom As cComunArea, ByVal ClaveInsercion As String, ByVal Value As Boolean) As Boolean
        'En esta funcion se hace un update a los campos _SELECCIONADO….SET _SELECCIONADO=1 WHERE ID=x
        'ADEMÁS de esto, se intenta poner a 0 todos los _SELECCIONADO que NO estén entre los items valores
        Dim Param As String = cUtilCrypto.FastDecrypt(ClaveInsercion)
        Dim Vals As String() = Param.Split("|")
        If Vals.Length < 4 Then Return False
        Dim NomTabla As String = Vals(0)
        Dim NomCampoSeleccionado As String = Vals(1)
        Dim NomCampoColumnaSeleccionada As String = Vals(2)
        Dim NewValue As Integer = IIf(Value, 1, 0)
        Dim Ids As String = Vals(3).Replace(cUtilCaracteresEspeciales.ESCAPE_PIPE, "|")
        Dim Ids_Excluir As String = String.Empty
        If Vals.Length > 4 Then
            Ids_Excluir = Vals(4).Replace(cUtilCaracteresEspeciales.ESCAPE_PIPE, "|")
        End If
        Dim Q As cQueryGen = aCom.BaseDatos.NewQueryGenerator
        Q.TipoOperacion = cQueryGen.eTipoOperacion.UpDate
        Q.Table = NomTabla
        ' Sets the new value only on listed rows whose value actually differs, with NULL treated
        ' as 0 through ISNULL.
        Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExp(NewValue), NomCampoSeleccionado))
        Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AndCond
        Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(NomCampoColumnaSeleccionada, cQueryGen.eTipoCond.Contains_Strings_In, pGetQuery2SeleccionadosAux(Ids)))
        Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpFuncion("ISNULL", NomCampoSeleccionado, 0), cQueryGen.eTipoCond.Distinto, CStr(NewValue)))
        Q.Build_And_Execute_Update()

        ' A non-empty exclude list runs a second update that clears the listed rows still not at
        ' 0.
        If cUtilCadena.IsNotNull(Ids_Excluir) Then
            Dim Q2 As cQueryGen = aCom.BaseDatos.NewQueryGenerator
            Q2.TipoOperacion = cQueryGen.eTipoOperacion.UpDate
            Q2.Table = NomTabla
            Q2.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExp(0), NomCampoSeleccionado))
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AndCond
            Q2.WhereCondition.Condiciones.Add(New cQueryGen.cCond(NomCampoColumnaSeleccionada, cQueryGen.eTipoCond.Contains_Strings_In, pGetQuery2SeleccionadosAux(Ids_Excluir)))
            Q2.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpFuncion("ISNULL", NomCampoSeleccionado, 0), cQueryGen.eTipoCond.Distinto, CStr(0)))
            Q2.Build_And_Execute_Update()
        End If

        Return True
    End Function
    Protected Shared Function pGetQuery2SeleccionadosAux(Lista As String) As String
        ' Splits on commas, restores escaped commas, and passes each item to cUtilCadena.SQL, with
        ' the flag True for non-numeric items. For example, "3,7" gives two numeric items joined
        ' as "3,7".
        Dim Arr() As String = Lista.Split(",")
        Dim Rdo As New Text.StringBuilder
        Dim coma As String = String.Empty
        For g As Integer = 0 To Arr.Length - 1
            Arr(g) = Arr(g).Replace(cUtilCaracteresEspeciales.ESCAPE_COMMA, ",")
            Rdo.Append(coma & cUtilCadena.SQL(Arr(g), Not IsNumeric(Arr(g)), -1))
            coma = ","
        Next
        Return Rdo.ToString
    End Function

    Public Function AccionParaEditar(IdElementoSeleccionado As String) As cCalculo_EdicionCampoFormulario
        ' Returns Nothing when the edit calculation yields no result for the selected record;
        ' otherwise it returns the calculation object for the caller to read.
        Dim Rdo As New cCalculo_EdicionCampoFormulario(Me.MiFormulario, Me.TxtSQLAccionAlEditar, Me)
        If Rdo.ResultadoCalculoXElementoSeleccionado(IdElementoSeleccionado, Nothing, MiCatalogProceso, Me.MiFormulario) Is Nothing Then Return Nothing
        AccionParaEditar = Rdo
    End Function

    Public Function EjecutarAccionAlCancelar(ByVal IdElementoSeleccionado As String, ByRef Mensaje As String) As Boolean
        Try

            ' With no cancel action it reports success straight away and does not touch the data
            ' form.
            If cUtilCadena.IsNull(Me.TxtSQLAccionAlCancelar) Then Return True
            Dim Cal As New cCalculo_EdicionCampoFormulario(Me.MiFormulario, Me.TxtSQLAccionAlCancelar, Me)

            Dim Form As cCatalogFormulario
            Form = Me.MiDatoProcesoFormulario.DatoFormulario

            ' Data is reloaded when the form has not reached the data phase or holds a different
            ' record, so the calculation sees the cancelled record.
            If Form.EstadoDecarga < cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos Or Form.IdRegistroDatos <> IdElementoSeleccionado Then
                Form.CargarDatosDelformularioXId(IdElementoSeleccionado)
            End If

            If cUtilCadena.IsNull(Form.IdRegistroDatosPadre) Then
                Form.IdRegistroDatosPadre = Me.MiFormulario.IdRegistroDatos
            End If

            Dim xResAux As Object = Cal.ResultadoCalculo(Nothing, MiCatalogProceso, Form, Mensaje, eTipoCodigo.Campo, TrazaParaDebug & "[ On Cancel ]")
            If xResAux Is Nothing Then Return True

            ' For a function result, the parameter of an Info function becomes the message, and a
            ' later Info replaces an earlier one; otherwise the raw result text is used. A Nothing
            ' result still returns True.
            If Cal.ContieneFunciones Then
                For Each r As cAccionResultadoCalculo In Cal.FuncionesResultadoCalculo.Resultados
                    Select Case r.TiPoFuncion
                        Case cAccionResultadoCalculo.eTipoFuncion.Info
                            Mensaje = r.Parametro(0)
                    End Select
                Next
            Else
                Mensaje = xResAux.ToString
            End If
            Return True
        Catch ex As Exception
            TrataError(ex, MiCom, "EjecutarAccionAlCancelar")
            Return False
        End Try
    End Function


    Public Function AccionAntesDeDeInsertar(ByRef Mensaje As String) As cCalculo_EdicionCampoFormulario
        ' The pre-insert calculation runs with an empty selected id and against the host form
        ' rather than the data form.
        Dim CalculoData As New cCalculo_EdicionCampoFormulario(Me.MiFormulario, Me.TxtSQLAccionAntesDeInsertar, Me)
        If CalculoData.ResultadoCalculoXElementoSeleccionado(String.Empty, Nothing, MiCatalogProceso, Me.MiFormulario) Is Nothing Then Return Nothing
        AccionAntesDeDeInsertar = CalculoData
    End Function

    Public Function AccionDespuesDeBorrar(idsel As String, ByRef Mensaje As String) As cCalculo_EdicionCampoFormulario
        ' After-delete calculation object, built the same way; EjecutarAccionDespuesDeEliminar
        ' runs it with the record ids swapped in.
        Dim CalculoData As New cCalculo_EdicionCampoFormulario(Me.MiFormulario, Me.TxtSQLAccionDespuesDeEliminar, Me)
        If CalculoData.ResultadoCalculoXElementoSeleccionado(idsel, Nothing, MiCatalogProceso, Me.MiFormulario) Is Nothing Then Return Nothing
        AccionDespuesDeBorrar = CalculoData
    End Function

    Public Function EjecutarAccionEnVezDeInsertar(ByRef IdElementoSeleccionado As String, ByRef Mensaje As String) As Boolean
        Mensaje = String.Empty

        ' The parent id is filled in from the host record before the replacement insert runs. When
        ' it succeeds, the ByRef id receives the id that the calculation left on the data form.
        Dim Form As cCatalogFormulario = Me.MiDatoProcesoFormulario.DatoFormulario
        If cUtilCadena.IsNull(Form.IdRegistroDatosPadre) Then
            Form.IdRegistroDatosPadre = Me.MiFormulario.IdRegistroDatos
        End If

        If cCalculo.Ejecutar_Caculo_De_Insercion_Generico(MiCom, Form, Me.TxtSQLAccionEnVezDeInsertar, Mensaje, eTipoCodigo.Campo, TrazaParaDebug & "[ Replace Insert]") Then
            IdElementoSeleccionado = Form.IdRegistroDatos
            Return True
        Else
            Return False
        End If
    End Function

    Public Function EjecutarAccionDespuesDeInsertar(ByVal IdElementoInsertado As String, ByRef Mensaje As String) As Boolean
        Mensaje = String.Empty

        ' Runs the after-insert SQL as a statement with no result set, against the data form with
        ' its parent set.
        Dim Form As cCatalogFormulario = Me.MiDatoProcesoFormulario.DatoFormulario
        If cUtilCadena.IsNull(Form.IdRegistroDatosPadre) Then
            Form.IdRegistroDatosPadre = Me.MiFormulario.IdRegistroDatos
        End If

        Return cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(MiCom, Form, Me.TxtSQLAccionDespuesDeInsertar, Mensaje, eTipoCodigo.Campo,
                                                                           TrazaParaDebug & "[ Post Insert ]")

    End Function

    Public Function EjecutarValidacionAntesDeGuardar(ByVal IdElemento As String, ByRef Mensaje As String) As Boolean
        ' The parent id is set first, so the validation SQL can refer to the host record.
        Dim Form As cCatalogFormulario = Me.MiDatoProcesoFormulario.DatoFormulario
        If cUtilCadena.IsNull(Form.IdRegistroDatosPadre) Then
            Form.IdRegistroDatosPadre = Me.MiFormulario.IdRegistroDatos
        End If

        Return cCalculo.Ejecutar_Caculo_De_Validacion_Generica(MiCom, Me.MiDatoProcesoFormulario.DatoFormulario, IdElemento, Me.TxtSQLValidarAntesDeGuardar, Mensaje,
                                                               eTipoCodigo.Campo, TrazaParaDebug & " [ Valid. Pre Save ]")
    End Function

    Public Function EjecutarAccionEnVezDeModificar(ByVal IdElemento As String, ByRef Mensaje As String) As Boolean
        Try
            Mensaje = String.Empty
            ' An empty action returns True. A form whose data is not loaded returns False without
            ' running anything.
            If cUtilCadena.IsNull(Me.TxtSQLAccionEnVezDeModificar) Then Return True

            Dim Cal As New cCalculo_EdicionCampoFormulario(Me.MiFormulario, Me.TxtSQLAccionEnVezDeModificar, Me)

            Dim Form As cCatalogFormulario
            Form = Me.MiDatoProcesoFormulario.DatoFormulario
            If Form.EstadoDecarga < cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos Then
                Return False
            End If
            If cUtilCadena.IsNull(Form.IdRegistroDatosPadre) Then
                Form.IdRegistroDatosPadre = Me.MiFormulario.IdRegistroDatos
            End If

            Dim xResAux As Object = Cal.ResultadoCalculo(Nothing, MiCatalogProceso, Form, Mensaje, eTipoCodigo.Campo, TrazaParaDebug & "[ Replace Update ]")

            ' The calculation's result is not inspected; success means only that no exception was
            ' raised.
            Return True

        Catch ex As Exception
            TrataError(ex, MiCom, "EjecutarAccionEnVezDeModificar")
            Mensaje = ex.Message
            Return False
        End Try
    End Function

    Public Function EjecutarAccionDespuesDeModificar(ByVal IdElementoInsertado As String, ByRef Mensaje As String) As Boolean
        Mensaje = String.Empty

        Dim Form As cCatalogFormulario = Me.MiDatoProcesoFormulario.DatoFormulario
        If cUtilCadena.IsNull(Form.IdRegistroDatosPadre) Then
            Form.IdRegistroDatosPadre = Me.MiFormulario.IdRegistroDatos
        End If

        Return cCalculo.Ejecutar_Caculo_De_SQLSinResultados_Generico(MiCom, Form, Me.TxtSQLAccionDespuesDeModificar, Mensaje, eTipoCodigo.Campo,
                                                                           TrazaParaDebug & "[ Post Update ]")

    End Function

    Public Function ValidarAntesDeEliminar(ByVal IdElementoSeleccionado As String, ByRef Mensaje As String) As Boolean
        Try
            Mensaje = String.Empty
            ' An empty validation passes. Otherwise the record is loaded when needed, and the
            ' parent is set before the check runs.
            If cUtilCadena.IsNull(Me.TxtSQLValidarAntesDeEliminar) Then Return True
            Dim Cal As New cCalculo_ValidacionDelFormulario(MiCom, Me.TxtSQLValidarAntesDeEliminar, IdElementoSeleccionado)
            Dim Form As cCatalogFormulario
            Form = Me.MiDatoProcesoFormulario.DatoFormulario
            If Form.EstadoDecarga < cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos Or Form.IdRegistroDatos <> IdElementoSeleccionado Then
                Form.CargarDatosDelformularioXId(IdElementoSeleccionado)
            End If
            If cUtilCadena.IsNull(Form.IdRegistroDatosPadre) Then
                Form.IdRegistroDatosPadre = Me.MiFormulario.IdRegistroDatos
            End If


            Dim R As cCalculoValidacionFormularioResultado = Nothing
            R = Cal.ResultadoCalculo(Nothing, Me.MiCatalogProceso, Form, Mensaje, eTipoCodigo.PreDeleteCP, "Pre-Delete")
            If R IsNot Nothing Then
                ' The validator text is translated and appended unless it is empty, is the word
                ' "null", or is already in the message.
                If Not cUtilCadena.IsNull(R.MensajeValidador) AndAlso R.MensajeValidador.ToLower.Trim <> "null" AndAlso Not Mensaje.Contains(R.MensajeValidador) Then
                    Mensaje = Mensaje & MiCom.GetWord(R.MensajeValidador) & vbCrLf
                End If
                ' Error flags are cleared on every column of the data form and then set on columns
                ' whose upper-cased, trimmed name matches a result item.
                For Each columna As cCatalogProcesoCampo In Form.CamposFormulario
                    columna.ConError.ConErrorCalculo = False
                    columna.ConError.ConErrorCalculoTxt = String.Empty
                    For Each item As cCalculoValidacionFormularioResultado_Item In R.ListaDeResultados
                        If columna.ColumnName.ToUpper.Trim = item.NombreCampo Then
                            columna.ConError.ConErrorCalculo = True
                        End If
                    Next
                Next
            End If
            ' Success means the message is still empty, including any text the calculation itself
            ' wrote into Mensaje.
            Return cUtilCadena.IsNull(Mensaje)  'Si no hay mensaje es porque todas parece que van bien!!!

        Catch ex As Exception
            TrataError(ex, MiCom, "EjecutarAccionAntesDeEliminar")
            Mensaje = ex.Message
            Return False
        End Try
    End Function

    Public Function EjecutarAccionEnVezDeEliminar(ByVal IdElementoSeleccionado As String, ByRef Mensaje As String) As Boolean
        Try
            Mensaje = String.Empty
            ' With no replacement action it returns True. Otherwise the record is loaded if
            ' needed, the parent is set, and the result is ignored.
            If cUtilCadena.IsNull(Me.TxtSQLAccionEnVezDeEliminar) Then Return True

            Dim Cal As New cCalculo_EdicionCampoFormulario(Me.MiFormulario, Me.TxtSQLAccionEnVezDeEliminar, Me)

            Dim Form As cCatalogFormulario = Me.MiDatoProcesoFormulario.DatoFormulario
            If Form.EstadoDecarga < cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos Or Form.IdRegistroDatos <> IdElementoSeleccionado Then
                Form.CargarDatosDelformularioXId(IdElementoSeleccionado)
            End If
            If cUtilCadena.IsNull(Form.IdRegistroDatosPadre) Then
                Form.IdRegistroDatosPadre = Me.MiFormulario.IdRegistroDatos
            End If
            Dim xResAux As Object = Cal.ResultadoCalculoXElementoSeleccionado(IdElementoSeleccionado, Nothing, MiCatalogProceso, Form)
            Return True
        Catch ex As Exception
            TrataError(ex, MiCom, "EjecutarAccionEnVezDeEliminar")
            Mensaje = ex.Message
            Return False
        End Try
    End Function

    'Simula el borrado de un registros, siendo asincrono.
    Public Function EliminarRegistroAsincrono(ByVal IdElementoSeleccionado As String, ByVal BajaLogica As Boolean, ByRef Mensaje As String) As Boolean
        Try
            ' Same flow as EliminarRegistro, but without the after-delete action.
            If Not ValidarAntesDeEliminar(IdElementoSeleccionado, Mensaje) Then Return False

            Dim Resultado As Boolean = False

            'Si no se usa accion en vez de eliminar el registro, se ejecuta el codigo que esta preestablecido.
            If cUtilCadena.IsNull(Me.TxtSQLAccionEnVezDeEliminar) Then
                ' With no replacement action, BajaLogica chooses between marking the record as
                ' removed and deleting it through the data object.
                If BajaLogica Then
                    Resultado = Me.MiDatoProcesoFormulario.DarDeBajaRegistro(IdElementoSeleccionado, Mensaje)
                Else
                    Resultado = Me.MiDatoProcesoFormulario.EliminarRegistro(IdElementoSeleccionado, Mensaje)
                End If
            Else
                Resultado = EjecutarAccionEnVezDeEliminar(IdElementoSeleccionado, Mensaje)
            End If

            Return Resultado
        Catch ex As Exception
            TrataError(ex, MiCom, "EliminarRegistro")
            Return False
        End Try
    End Function


    Public Function EliminarRegistro(ByVal IdElementoSeleccionado As String, ByVal BajaLogica As Boolean, ByRef Mensaje As String) As Boolean
        Try
            ' Validation runs first and stops the delete on failure. The after-delete action runs
            ' only when the delete or its replacement succeeded.
            If Not ValidarAntesDeEliminar(IdElementoSeleccionado, Mensaje) Then Return False

            Dim Resultado As Boolean = False

            'Si no se usa accion en vez de eliminar el registro, se ejecuta el codigo que esta preestablecido.
            If cUtilCadena.IsNull(Me.TxtSQLAccionEnVezDeEliminar) Then
                If BajaLogica Then
                    Resultado = Me.MiDatoProcesoFormulario.DarDeBajaRegistro(IdElementoSeleccionado, Mensaje)
                Else
                    Resultado = Me.MiDatoProcesoFormulario.EliminarRegistro(IdElementoSeleccionado, Mensaje)
                End If
            Else
                Resultado = EjecutarAccionEnVezDeEliminar(IdElementoSeleccionado, Mensaje)
            End If

            If Resultado Then
                Return EjecutarAccionDespuesDeEliminar(IdElementoSeleccionado, Mensaje)
            Else
                Return False
            End If

        Catch ex As Exception
            TrataError(ex, MiCom, "EliminarRegistro")
            Return False
        End Try
    End Function

    Public Function EjecutarAccionDespuesDeEliminar(ByVal IdElementoSeleccionado As String, ByRef Mensaje As String) As Boolean
        Dim Rdo As Boolean
        Dim IdSeleccionadoOriginal As String
        Dim IdPadreSeleccionadoOriginal As String
        Dim Form As cCatalogFormulario
        Try
            ' Nothing to run returns True. Otherwise the data form's ids are pointed at the
            ' deleted record and the host record for the calculation, then put back.
            If cUtilCadena.IsNull(TxtSQLAccionDespuesDeEliminar) Then Return True
            Dim Cal As New cCalculo_EdicionCampoFormulario(MiFormulario, TxtSQLAccionDespuesDeEliminar, Me)

            Form = MiDatoProcesoFormulario.DatoFormulario

            IdSeleccionadoOriginal = Form.IdRegistroDatos
            IdPadreSeleccionadoOriginal = Form.IdRegistroDatosPadre
            Form.IdRegistroDatos = IdElementoSeleccionado

            'Se identifica el campo padre y se establece el valor.
            Form.IdRegistroDatosPadre = MiFormulario.IdRegistroDatos

            Dim xResAux As Object = Cal.ResultadoCalculoXElementoSeleccionado(IdElementoSeleccionado, Nothing, MiCatalogProceso, Form)
            Form.IdRegistroDatos = IdSeleccionadoOriginal
            Form.IdRegistroDatosPadre = IdPadreSeleccionadoOriginal

            Rdo = True
        Catch ex As Exception
            TrataError(ex, MiCom, "EjecutarAccionDespuesDeEliminar")
            Mensaje = ex.Message
            Rdo = False
        End Try
        Return Rdo
    End Function

    Public ReadOnly Property FormulariosTabla As Collection
        Get
            Return pFormulariosTabla
        End Get
    End Property

    Public Function pActualizarTablaDeFormularios(ByRef Sel As cSelectPaginacionManual_) As Microsoft.VisualBasic.Collection

        ' Rebuilds the per-row form cache for the current page of an editable-column grid. Other
        ' styles return the existing collection unchanged, and the ByRef Sel hands the row set
        ' back to the caller.
        If pFormulariosTabla Is Nothing Then pFormulariosTabla = New Microsoft.VisualBasic.Collection
        Dim Form2Up As New Microsoft.VisualBasic.Collection
        Try

            If MiDatoProcesoFormulario Is Nothing Then Return pFormulariosTabla
            If MiDatoProcesoFormulario.DatoFormulario Is Nothing Then Return pFormulariosTabla
            If MiDatoProcesoFormulario.DatoFormulario.Estilo <> cCatalogFormulario.eEstiloTabs.Estilo_ColumnasEditables Then Return pFormulariosTabla

            Dim Form As cCatalogFormulario_ParaTabla = CType(MiDatoProcesoFormulario.DatoFormulario, cCatalogFormulario_ParaTabla)

            Dim sqlPag As String = String.Empty
            Dim SQL As String = String.Empty
            Dim SepComa As String = String.Empty
            Try

                ' First pass: gathers the non-null ids on the current page into an IN list. An
                ' empty record id asks for the columns only, and errors in this pass are
                ' swallowed.
                Sel = ObtenerRowsParaMostrarTabla_(MiDatoProcesoFormulario.IdRegistroDatos, IIf(cUtilCadena.IsNull(MiDatoProcesoFormulario.IdRegistroDatos), True, False), sqlPag)

                Sel.MoveFirst()

                ' Page bounds: an unset page becomes 1, and a page past the end resets to 1. For
                ' example, page 5 with three pages becomes page 1.
                If TamanioDePagina > 0 Then
                    NPagina = IIf(NPagina < 0, 1, NPagina)
                    If NPagina > Sel.PageCount Then NPagina = 1
                    If NPagina > 0 Then Sel.AbsolutePage = NPagina
                End If
                Do While pAux_pActualizarTablaDeFormularios_CondicionBucle(Sel)
                    Dim IDd As Object = Sel.Campo(Form.NbCampoID)
                    If IDd Is DBNull.Value Then
                        Sel.MoveNext()
                    Else
                        ' Non-numeric ids are passed through cUtilCadena.SQL before being joined,
                        ' so text keys enter the IN list in that form.
                        If Not IsNumeric(IDd) Then IDd = cUtilCadena.SQL(IDd.ToString, True, -1)
                        SQL &= SepComa & IDd.ToString
                        SepComa = ","
                        Sel.MoveNext()
                    End If

                Loop

            Catch ex As Exception
            End Try

            Try
                ' The shared template form is cleared once its structure is loaded, so the clones
                ' made below start from empty data.
                If Form.EstadoDecarga >= cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura Then
                    Form.LimpiarDatosDelFormulario()
                End If
            Catch
            End Try


            Dim SelForm As cSelectPaginacionManual_ = Nothing
            Try
                'Si el SQL es nulo necesito una SQL que no devuelva resultados.
                SQL = "SELECT " & Form.NbCampoID & Form.ListaColumnasParaSQL_Tostr & " FROM " & Form.TablaDatos & " WHERE " & IIf(cUtilCadena.IsNull(SQL), "1=0 ", Form.NbCampoID & " IN (" & SQL & ")")
                SelForm = New cSelectPaginacionManual_(BaseDatos, SQL, True, Form.NbCampoID)
            Catch ex As Exception
            End Try

            ' Second pass over the same page, matching each row against the loaded rows by id.
            Sel.MoveFirst()
            If TamanioDePagina > 0 Then 'Si hay paginacion
                NPagina = IIf(NPagina < 0, 1, NPagina)
                If NPagina > Sel.PageCount Then NPagina = 1
                If NPagina > 0 Then Sel.AbsolutePage = NPagina
            End If
            Do While pAux_pActualizarTablaDeFormularios_CondicionBucle(Sel)
                Dim ID1 As String = Sel.Campo(Form.NbCampoID).ToString
                Do Until SelForm.EOF
                    Try
                        Dim ID2 As String = SelForm.Campo(Form.NbCampoID).ToString
                        If ID1 = ID2 And Not cUtilCadena.IsNull(ID1) AndAlso Not Form2Up.Contains(ID2) Then
                            ' An existing cached form is moved into the new collection, which
                            ' keeps its unsaved edits. A missing one is cloned from the template
                            ' and loaded from the matching row.
                            If pFormulariosTabla.Contains(ID2) Then
                                Form2Up.Add(pFormulariosTabla(ID2), ID2)
                                pFormulariosTabla.Remove(ID2)
                            Else
                                Dim newForm As cCatalogFormulario_ParaTabla = Form.Clonar(ID1)
                                newForm.DatoContenedor_ = Form.DatoContenedor_

                                If newForm.CargarDatosDelformularioXRow(SelForm, False) Then
                                    newForm.IdRegistroDatosPadre = MiFormulario.IdRegistroDatos
                                    Form2Up.Add(newForm, ID2)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        TrataError(ex, MiCom, "pActualizarTablaDeFormularios")
                        Return pFormulariosTabla
                    End Try
                    SelForm.MoveNext()
                Loop
                SelForm.MoveFirst()
                Sel.MoveNext()
            Loop

            Sel.MoveFirst()

            ' The in-progress insert form under the empty key survives the rebuild. Cached forms
            ' for rows not on this page are dropped.
            If pFormulariosTabla.Contains(String.Empty) Then
                Form2Up.Add(pFormulariosTabla(String.Empty), String.Empty)
                pFormulariosTabla.Remove(String.Empty)
            End If

            pFormulariosTabla = Form2Up
            Form2Up = Nothing

            Return pFormulariosTabla
        Catch ex As Exception
            TrataError(ex, MiCom, "pActualizarTablaDeFormularios")
            Return pFormulariosTabla
        End Try
    End Function

    Protected Function pAux_pActualizarTablaDeFormularios_CondicionBucle(ByRef pSel As cSelectPaginacionManual_) As Boolean
        ' Stops at the end of the data, or once paging has moved past the chosen page.
        If pSel.EOF Then Return False
        If NPagina > 0 AndAlso TamanioDePagina > 0 Then
            Return pSel.AbsolutePage = NPagina
        End If
        Return True
    End Function

    Public Function AniadirFormularioParaInsert(aId As String, CargarDatosDelFormulario As Boolean) As cCatalogFormulario_ParaTabla
        ' An existing entry for the id is returned as is. A new form needs the template's
        ' structure loaded; it is cloned, cleared, and stored under aId, and its data is loaded
        ' and registered as unselected only when aId is non-empty and loading was requested.
        If pFormulariosTabla Is Nothing Then pFormulariosTabla = New Microsoft.VisualBasic.Collection

        Try
            If pFormulariosTabla.Contains(aId) Then
                Return CType(pFormulariosTabla(aId), cCatalogFormulario_ParaTabla)
            End If
            If MiDatoProcesoFormulario Is Nothing Then Return Nothing
            If MiDatoProcesoFormulario.DatoFormulario Is Nothing Then Return Nothing
            If MiDatoProcesoFormulario.DatoFormulario.Estilo <> cCatalogFormulario.eEstiloTabs.Estilo_ColumnasEditables Then Return Nothing

            Dim Form As cCatalogFormulario_ParaTabla = CType(MiDatoProcesoFormulario.DatoFormulario, cCatalogFormulario_ParaTabla)
            If Form.EstadoDecarga < cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura Then Return Nothing
            Dim newForm As cCatalogFormulario_ParaTabla = Form.Clonar("NUEVO")
            newForm.LimpiarDatosDelFormulario()
            newForm.IdRegistroDatos = aId
            newForm.IdRegistroDatosPadre = MiFormulario.IdRegistroDatos
            pFormulariosTabla.Add(newForm, aId)
            If Not cUtilCadena.IsNull(aId) And CargarDatosDelFormulario Then
                newForm.CargarDatosDelformularioXId(aId)
                If MiDatoProcesoFormulario.Seleccionados IsNot Nothing Then MiDatoProcesoFormulario.Seleccionados.Add(New cSeleccionCampoFormulario.cItemSeleccionado(aId, False))
            End If

            Return newForm

        Catch ex As Exception
            TrataError(ex, MiCom, "AniadirFormularioParaInsert")
            Return Nothing
        End Try
    End Function

    Public Sub QuitarFormularioParaInsert()
        ' Removes the in-progress insert form, which is stored under the empty key.
        QuitarFormularioDeLaLista("")
    End Sub

    Public Sub QuitarFormularioDeLaLista(Identif As String)
        If pFormulariosTabla IsNot Nothing Then
            Try
                If pFormulariosTabla.Contains(Identif) Then
                    pFormulariosTabla.Remove(Identif)
                End If
            Catch ex As Exception
                TrataError(ex, MiCom, "QuitarFormularioDeLaLista")
            End Try
        End If
    End Sub
    Public Sub QuitarTodosLosformulariosEditablesDeLaLista()
        ' Drops every cached row form by replacing the collection.
        pFormulariosTabla = New Microsoft.VisualBasic.Collection
    End Sub

    Public Function ComprobarSiFormulariosEditablesEstanCompletos_(ByRef MensajeGeneral As String) As Boolean
        Try
            Dim StrMsg As String = String.Empty
            Dim IdIconoTitulo As String = Titulo
            ' Collects completeness messages from each cached form under one title header framed
            ' by RAYAALERT lines, skipping repeated messages. It is complete when nothing was
            ' collected.
            For Each xF As cCatalogFormulario_ParaTabla In pFormulariosTabla
                Dim StrMsgAux As String = String.Empty
                If Not xF.ComprobarSiFormularioEstaCompleto(StrMsgAux) Then
                    If Not cUtilCadena.IsNull(StrMsgAux) Then
                        If StrMsg = String.Empty Then
                            Dim TextoTitulo As String = Titulo
                            cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, Titulo, IdIconoTitulo, TextoTitulo)
                            StrMsg = cUtilCaracteresEspeciales.RAYAALERT & vbCrLf & TextoTitulo & ":" & vbCrLf
                        End If
                        If Not StrMsg.Contains(StrMsgAux) Then StrMsg &= StrMsgAux & vbCrLf
                    End If
                End If
            Next
            ' The block is added to MensajeGeneral only if it is not already there, with a line
            ' break when MensajeGeneral is not empty.
            If Not cUtilCadena.IsNull(StrMsg) AndAlso Not MensajeGeneral.Contains(StrMsg) Then MensajeGeneral &= IIf(MensajeGeneral = String.Empty, String.Empty, vbCrLf) & StrMsg & cUtilCaracteresEspeciales.RAYAALERT & vbCrLf
            ComprobarSiFormulariosEditablesEstanCompletos_ = cUtilCadena.IsNull(StrMsg)
        Catch ex As Exception
            TrataError(ex, MiCom, "ComprobarSiFormulariosEditablesEstanCompletos")
        End Try
    End Function

    Public Function ValidarFormulariosEditables(ByRef MensajeGeneral As String, Optional ValidarTodoSiempre As Boolean = False, Optional ByVal EsNuevoRegistro As Boolean = False) As Boolean
        Try
            Dim Mensaje As String = String.Empty
            For Each xF As cCatalogFormulario_ParaTabla In pFormulariosTabla
                Dim Str As String = String.Empty
                ' Each form is validated as new when its record id is empty; the EsNuevoRegistro
                ' parameter is not used for this.
                If Not xF.ValidarFormulario_(Str, ValidarTodoSiempre, IIf(cUtilCadena.IsNull(xF.IdRegistroDatos), True, False)) Then
                    If Not Mensaje.Contains(Str) Then
                        Dim TextoTitulo As String = Titulo
                        cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, Titulo, String.Empty, TextoTitulo)
                        Mensaje &= "__________________________________________" & vbCrLf & Str
                    End If
                End If
            Next
            MensajeGeneral &= Mensaje
            ValidarFormulariosEditables = cUtilCadena.IsNull(Mensaje)
        Catch ex As Exception
            TrataError(ex, MiCom, "ValidarFormulariosEditables")
            ValidarFormulariosEditables = False
        End Try
    End Function

    Public Function RefrescarDatosDeFormulariosEditables() As Boolean
        ' Reloads data only for forms whose structure is loaded, using each form's own record id.
        For Each xF As cCatalogFormulario_ParaTabla In pFormulariosTabla
            Dim Str As String = String.Empty
            If xF.EstadoDecarga >= cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura Then
                xF.CargarDatosDelformularioXId(xF.IdRegistroDatos, False, True, True)
            End If
        Next
    End Function
    Public Function GuardarDatosDeFormulariosEditables_(ByRef MensajeGeneral As String, ByVal ValidarAntesDeGrabar As Boolean, ByVal ValidarDespuesDeGrabar As Boolean) As Boolean
        Try
            Dim Mensaje As String = String.Empty
            For Each xF As cCatalogFormulario_ParaTabla In pFormulariosTabla
                Dim Str As String = String.Empty
                Dim EsNuevo As Boolean = cUtilCadena.IsNull(xF.IdRegistroDatos)

                ' The parent column and parent id are passed unless the parent id is omitted, and
                ' a form is saved as new when it has no record id. The loop stops at the first
                ' failure and returns False.
                If Not xF.GuardarValoresDelFormulario_(xF.IdRegistroDatos, Str, ValidarAntesDeGrabar, ValidarDespuesDeGrabar, , True, EsNuevo,
                                                       IIf(Me.OmitirPadreIdParaColumnas, String.Empty, Me.NombreCampoPadreId), IIf(Me.OmitirPadreIdParaColumnas, String.Empty, xF.IdRegistroDatosPadre)) Then
                    Dim TextoTitulo As String = Titulo
                    cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, Titulo, String.Empty, TextoTitulo)
                    Mensaje &= "__________________________________________" & vbCrLf & Str
                    Return False
                End If

                'Limpiar mensajes y errores.
                Me.MiDatoProcesoFormulario.EdicionRowInfo.Limpiar()
            Next
            Return True
        Catch ex As Exception
            TrataError(ex, MiCom, "GuardarDatosFormulariosEditables")
            Return False
        End Try

    End Function

    Public Sub QuitarFormularioEdicion()
        ' After an insert, the empty-key form is rekeyed under its new record id when that id is
        ' not already cached.
        If pFormulariosTabla.Contains(String.Empty) Then
            Dim form As cCatalogFormulario_ParaTabla = pFormulariosTabla.Item(String.Empty)
            If Not cUtilCadena.IsNull(form.IdRegistroDatos) AndAlso Not pFormulariosTabla.Contains(form.IdRegistroDatos) Then pFormulariosTabla.Add(form, form.IdRegistroDatos)
            pFormulariosTabla.Remove(String.Empty)

        End If
    End Sub

    Public Function GuardarDatosDeFormulariosAcordeonDesplegados_(ByRef MensajeGeneral As String, ByVal ValidarAntesDeGrabar As Boolean, ByVal ValidarDespuesDeGrabar As Boolean) As Boolean
        Try
            ' The accordion methods do nothing and return True unless the popup mode is Acordeon;
            ' the work itself is done by the data object.
            If Me.ModoVisualizarFormularioEmergente <> eCampoFormularioModoFormularioemergente.Acordeon Then Return True
            Dim Mensaje As String = String.Empty
            Return Me.MiDatoProcesoFormulario.GuardarDatosDeFormulariosAcordeonDesplegados_(Me, MensajeGeneral, ValidarAntesDeGrabar, ValidarDespuesDeGrabar, Me.Titulo)
        Catch ex As Exception
            TrataError(ex, MiCom, "GuardarDatosDeFormulariosAcordeonDesplegados")
            Return False
        End Try
    End Function

    Public Function RefrescarDatosDeFormulariosAcordeonDesplegados_() As Boolean
        Try
            If Me.ModoVisualizarFormularioEmergente <> eCampoFormularioModoFormularioemergente.Acordeon Then Return True
            Return Me.MiDatoProcesoFormulario.RefrescarDatosDeFormulariosAcordeonDesplegados_()
        Catch ex As Exception
            TrataError(ex, MiCom, "GuardarDatosDeFormulariosAcordeonDesplegados")
            Return False
        End Try
    End Function
    Public Function ValidarFormularioAcordeonDesplegado(ByRef MensajeGeneral As String, Optional ValidarTodoSiempre As Boolean = False, Optional ByVal EsNuevoRegistro As Boolean = False) As Boolean
        Try
            If Me.ModoVisualizarFormularioEmergente <> eCampoFormularioModoFormularioemergente.Acordeon Then Return True
            Dim Mensaje As String = String.Empty
            Return Me.MiDatoProcesoFormulario.ValidarFormularioAcordeonDesplegado(MensajeGeneral, ValidarTodoSiempre, Me.Titulo)
        Catch ex As Exception
            TrataError(ex, MiCom, "GuardarDatosDeFormulariosAcordeonDesplegados")
            Return False
        End Try
    End Function

    Public Overrides Function ModificarPropiedad_Calculo(ByVal P As cPropiedad) As Boolean
        ' Ordinary calculations go to the base class, and this method then returns False.
        Dim P2 As cPropiedad_CalculoCampo = CType(P, cPropiedad_CalculoCampo)
        P2.CatalogFormularioDesigner = Me.MiFormulario.Nombre

        If P2.TipoEvento = cFormularioEventoCampo.eTipoEventoCampo.Calculo Then
            MyBase.ModificarPropiedad_Calculo(P)
            Return False
        End If

        ' An empty value marks the property as removed and drops its action. A non-empty value
        ' marks it as new, or as modified when an action with SQL already existed, and creates the
        ' action if needed.
        If cUtilCadena.IsNull(P2.Valor) Then
            P2.Estado = eEstadoModificacion.Eliminado
            If AccionXTipo(P2.TipoEvento) IsNot Nothing Then Me.Acciones.Remove(P2.TipoEvento.ToString)
        Else
            P2.Estado = eEstadoModificacion.Nuevo
            If AccionXTipo(P2.TipoEvento) Is Nothing Then
                Dim Ex As New cFormularioEventoCampo(MiCom)
                Ex.MiCampo = Me
                Ex.Tipo = P2.TipoEvento
                Acciones.Add(Ex, Ex.Tipo.ToString)
            ElseIf cUtilCadena.IsNotNull(AccionXTipo(P2.TipoEvento).SQlAccion) Then
                P2.Estado = eEstadoModificacion.Modificado
            End If
            CType(Acciones.Item(P2.TipoEvento.ToString), cFormularioEventoCampo).SQlAccion = P2.Valor
        End If
        ' The property is saved with this field as its owner after the in-memory action has been
        ' updated.
        P2.Save(Me)
    End Function

    Protected Overrides Sub ActualizarEnMemoria(ByVal P As cPropiedad)
        ' Each case updates the field and rewrites one subtipo slot. The slot numbers are one
        ' above the array index that pAuxTratamientoDeSubtipo reads, so 2 matches Arr(1).
        Select Case P.Nombre.ToUpper
            Case "SUBTIPO_CFNOMBREFORMULARIO"
                Me.NombreFormulario = P.Valor '1
                Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 2)
            Case "SUBTIPO_ALTOFORMULARIOMODAL"
                Me.AltoFormulario = CInt(P.Valor) '2
                Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 3)
            Case "SUBTIPO_CFANCHOFORMULARIOMODAL"
                Me.AnchoFormulario = CInt(P.Valor) '3
                Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 4)
            Case "SUBTIPO_CFNOMBREFORMULARIOCOLUMNAS"
                Me.NombreFormularioColumnas = P.Valor
                Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 6)
            Case "SUBTIPO_CFCONBAJAS"
                ' Turning on removed-record handling adds a boolean _CONBAJA column to the data
                ' table when it is missing. The subtipo is updated only if that succeeds.
                Me.ConBajas = IIf(cUtilCadena.IsNull(P.Valor), False, P.Valor)
                Dim OkC As Boolean = True
                If Me.ConBajas Then
                    Dim NB As String = "_CONBAJA"
                    If Not MiCom.BaseDatos.ExisteColumna(NB, Me.FormularioParaDatos.TablaDatos) Then
                        OkC = MiCom.BaseDatos.AddColumn(Me.FormularioParaDatos.TablaDatos, NB, MiCom.BaseDatos.Declare_BOOLEAN_Column)
                    End If
                End If
                If OkC Then Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 7)
            Case "SUBTIPO_CFMODOSELECCION"
                Me.ModoSeleccion = CInt(P.Valor)
                Dim OkC As Boolean = True
                ' Any selectable mode makes sure the selection column exists on the data table,
                ' and the subtipo slot is written only after that succeeds.
                If Me.ModoSeleccion <> eCampoFormularioModoSeleccion.NoSeleccionable Then
                    If Not MiCom.BaseDatos.ExisteColumna(Columna_Seleccionado, Me.FormularioParaDatos.TablaDatos) Then
                        OkC = MiCom.BaseDatos.AddColumn(Me.FormularioParaDatos.TablaDatos, Columna_Seleccionado, MiCom.BaseDatos.Declare_BOOLEAN_Column)
                    End If
                End If
                If OkC Then Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 8)
            Case "SUBTIPO_CFCONTADORDEREGISTROS_P9"
                pConContadorDeRegistros = CBool(P.Valor)
                Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 9)
            Case "SUBTIPO_CFEXPORTAREXCEL"
                Me.ExportarAExcel = CBool(P.Valor)
                Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 10)
            Case "SUBTIPO_CFNIVELDEAGRUPACION"
                Me.NivelDeAgrupacion = CInt(P.Valor)
                Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 11)
            Case "SUBTIPO_CFTAMANIODEPAGINA"
                Me.TamanioDePagina = CInt(P.Valor)
                Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 12)
            Case "SUBTIPO_CFMODOFORMULARIOEMERGENTE"
                Me.ModoVisualizarFormularioEmergente = CInt(P.Valor)
                Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 13)
            Case "SUBTIPO_CFMODOINSERCIONNUEVOSREGISTROS"
                Me.ModoInsercionNuevosRegistros = CInt(P.Valor)
                Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 14)
            Case "SUBTIPO_CFEXPANDIRALTO"
                Me.ExpandirALoAlto = CBool(P.Valor)
                Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 15)
            Case "SUBTIPO_CFPROCEDIMIENTOFORMULARIOASINCRONO"
                Me.ProcedimientoFormularioAsincrono = P.Valor
                Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 16)
            Case "SUBTIPO_CFVERTODOS_P17"
                Me.PaginarVerTodos = CBool(P.Valor)
                Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 17)
            Case "SUBTIPO_CFVALIDARGIRDENCAMBIODEPAGINA"
                Me.ValidarGridEnCambioDePagina = CBool(P.Valor)
                Me.GenerarSubTipo(eSubtipo.subtipo, P.Valor, 18)
            Case "SUBTIPO1_CFTXTSQLCONDICION"
                Me.TxtSQLCondicion = P.Valor
                Me.GenerarSubTipo(eSubtipo.subtipo1, P.Valor, 1)
            Case "SUBTIPO1_CFTXTSQLORDEN"
                Me.TxtSQLOrden = P.Valor
                Me.GenerarSubTipo(eSubtipo.subtipo1, P.Valor, 2)
            Case "SUBTIPO1_CFSQLACCIONALEDITAR"
                Dim Ex As New cFormularioEventoCampo(MiCom)
                Ex.MiCampo = Me
                Ex.Tipo = cFormularioEventoCampo.eTipoEventoCampo.Al_Editar_Registro_CampoFormulario
                Ex.SQlAccion = P.Valor
                If Acciones.Contains(Ex.Tipo.ToString) Then Acciones.Remove(Ex.Tipo.ToString)
                Acciones.Add(Ex, Ex.Tipo.ToString)
                Me.GenerarSubTipo(eSubtipo.subtipo1, P.Valor, 3)
            Case Else
                MyBase.ActualizarEnMemoria(P)
        End Select
    End Sub

    Public Overrides Function Update_RESP(ByVal InTransaction As Boolean) As Boolean
        Return MyBase.Update_RESP(InTransaction)
    End Function

    Public Overrides Function Update_PA(ByVal InTransaction As Boolean) As Boolean
        Return MyBase.Update_PA(InTransaction)
    End Function

    Public Function AbrirFormularioParaMover(idElementoSeleccionado As String, idOrigen As String, idDestino As String, ByRef aForm As cCatalogFormulario, ByRef mensaje As String) As cCatalogFormulario
        mensaje = String.Empty
        ' With no open-form SQL it returns Nothing. Otherwise the validator text of the result is
        ' lower-cased and used as the name of a form to load for the moved card.
        If cUtilCadena.IsNull(Me.TXTSQLFormularioParaMoverCard) Then
            Return Nothing
        Else
            Dim R As cCalculoValidacionFormularioResultado
            Dim Cal As New cCalculo_ValidacionDelFormulario_Kanban(MiCom, Me.TXTSQLFormularioParaMoverCard, idElementoSeleccionado, idOrigen, idDestino)
            R = Cal.ResultadoCalculo(Nothing, Me.MiCatalogProceso, aForm, mensaje, eTipoCodigo.Campo, "Abrir Formulario para Mover")
            If R IsNot Nothing Then
                If Not cUtilCadena.IsNull(R.MensajeValidador) Then
                    Dim Nb As String = R.MensajeValidador.ToLower.Trim
                    If cUtilCadena.IsNotNull(Nb) Then
                        Dim F As New cCatalogFormulario(MiCom)
                        If F.LoadXNombre(Nb, MiCom.MiEsquemaXML, True, True, idElementoSeleccionado, String.Empty, True) Then
                            Return F
                        Else
                            ' A name that fails to load leaves a translated error in the message
                            ' and returns Nothing.
                            mensaje = MiCom.GetWord("Error al cargar el formulario")
                        End If
                    End If
                End If
            End If
            Return Nothing
        End If
    End Function

    Protected Function EjecutarValidacionAntesDeMover(ByVal Idelemento As String, IdDestino As String, IdOrigen As String, ByRef aForm As cCatalogFormulario, ByRef Mensaje As String) As Boolean
        Try
            Mensaje = String.Empty
            ' Runs the card validation with the element, origin and destination. As in
            ' ValidarAntesDeEliminar, any message means failure.
            If cUtilCadena.IsNull(Me.TxtSQLValidarAlMoverCard) Then Return True

            Dim Cal As New cCalculo_ValidacionDelFormulario_Kanban(MiCom, Me.TxtSQLValidarAlMoverCard, Idelemento, IdOrigen, IdDestino)

            Dim R As cCalculoValidacionFormularioResultado = Nothing
            R = Cal.ResultadoCalculo(Nothing, Me.MiCatalogProceso, aForm, Mensaje, eTipoCodigo.Campo, "Validar Al Mover Card")
            If R IsNot Nothing Then
                If Not cUtilCadena.IsNull(R.MensajeValidador) AndAlso R.MensajeValidador.ToLower.Trim <> "null" AndAlso Not Mensaje.Contains(R.MensajeValidador) Then
                    Mensaje = Mensaje & MiCom.GetWord(R.MensajeValidador) & vbCrLf
                End If
            End If
            Return cUtilCadena.IsNull(Mensaje)  'Si no hay mensaje es porque todas parece que van bien!!!
        Catch ex As Exception
            TrataError(ex, MiCom, "EjecutarValidacionAntesDeMover")
            Mensaje = ex.Message
            Return False
        End Try
    End Function

    Protected Function EjecutarAccionAlMoverCard(Idelemento As String, IdDestino As String, idOrigen As String, ByRef Mensaje As String) As Boolean
        Try
            Mensaje = String.Empty

            If cUtilCadena.IsNull(Me.TxtSQLAccionAlMoverCard) Then Return String.Empty
            ' The move calculation receives MiCatalogProceso only when the host form is a process
            ' form; otherwise Nothing is passed.
            Dim Cal As New cCalculo_EdicionCampoFormularioKanban_MoverCard(MiFormulario, Me.TxtSQLAccionAlMoverCard, Me, IdDestino, idOrigen)
            If TypeOf MiFormulario Is cCatalogFormulario_Proceso Then
                Cal.ResultadoXIdMovido(Idelemento, IdDestino, Mensaje, Nothing, MiCatalogProceso, MiFormulario, TrazaParaDebug & " [ Move KanbanCard ]")
            Else
                Cal.ResultadoXIdMovido(Idelemento, IdDestino, Mensaje, Nothing, Nothing, MiFormulario, TrazaParaDebug & " [ Move KanbanCard ]")
            End If
            Return cUtilCadena.IsNull(Mensaje)

        Catch ex As Exception
            TrataError(ex, MiCom, "EjecutarAccionAlMoverCard")
            Mensaje = ex.Message
            Return False
        End Try
    End Function

    Public Function AccionesAlMoverCard(Idelemento As String, idDestino As String, nbcampogroup As String, ByRef Mensaje As String, ByRef EnMovimiento As Boolean) As cCalculo_EdicionCampoFormularioKanban_MoverCard
        Mensaje = String.Empty
        Dim Cmps As ArrayList = New ArrayList
        Dim TodoOk As Boolean = True

        Dim F As cCatalogFormulario
        ' Makes sure the columns form has its structure and the moved record loaded, with the
        ' parent id set, before reading the card's current group.
        F = Me.MiDatoProcesoFormulario.DatoFormularioParaColumnas

        If F.EstadoDecarga < cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase3_CargaDeEstructura Then
            F.CargarEstructuraFormulario(False)
        End If
        If F.EstadoDecarga < cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos Or F.IdRegistroDatos <> Idelemento Then
            F.CargarDatosDelformularioXId(Idelemento)
        End If
        If cUtilCadena.IsNull(F.IdRegistroDatosPadre) Then
            F.IdRegistroDatosPadre = Me.MiFormulario.IdRegistroDatos
        End If

        Dim valueGroup As String = "0"
        ' An empty group field name leaves the current group as "0". Otherwise the group is read
        ' from that field's value on the loaded record.
        If cUtilCadena.IsNotNull(nbcampogroup) Then valueGroup = F.CamposFormulario(nbcampogroup).midatoproceso.objvalor

        ' A move to a different group runs validation, then the move action, and stops at the
        ' first message. When an after-move calculation exists it is returned, and EnMovimiento is
        ' left as it was.
        If valueGroup <> idDestino Then

            If cUtilCadena.IsNotNull(Me.TxtSQLValidarAlMoverCard) Then
                TodoOk = EjecutarValidacionAntesDeMover(Idelemento, idDestino, valueGroup, F, Mensaje)
                If cUtilCadena.IsNotNull(Mensaje) Or Not TodoOk Then
                    EnMovimiento = False
                    Return Nothing
                End If
            End If
            If cUtilCadena.IsNotNull(Me.TxtSQLAccionAlMoverCard) Then
                TodoOk = EjecutarAccionAlMoverCard(Idelemento, idDestino, valueGroup, Mensaje)
                If cUtilCadena.IsNotNull(Mensaje) Or Not TodoOk Then
                    EnMovimiento = False
                    Return Nothing
                End If
            End If
            If cUtilCadena.IsNotNull(Me.TxtSQLDespuesDeMoverCard) Then
                Return New cCalculo_EdicionCampoFormularioKanban_MoverCard(Me.MiFormulario, Me.TxtSQLDespuesDeMoverCard, Me, idDestino, valueGroup)
            End If
        End If

        ' EnMovimiento is set True when the card is already in the destination group, or when no
        ' after-move calculation exists.
        EnMovimiento = True

        Return Nothing
    End Function

    Public Sub AccionesDespuesDeMover(idvalue As String, newvaluegroup As String, nbcampogroup As String, ByRef CalcDespuesDeMover As cCalculo_EdicionCampoFormularioKanban_MoverCard, ByRef mensaje As String)
        mensaje = String.Empty

        ' Without a move action the card is updated directly through MoveCard, and an error
        ' message stops the method before the after-move calculation.
        If cUtilCadena.IsNull(Me.TxtSQLAccionAlMoverCard) Then
            Me.MoveCard(Nothing, idvalue, newvaluegroup, nbcampogroup, mensaje)

            If cUtilCadena.IsNotNull(mensaje) Then Exit Sub
        End If

        ' Like EjecutarAccionAlMoverCard, the process catalog is passed only for process forms.
        If CalcDespuesDeMover IsNot Nothing Then
            If TypeOf MiFormulario Is cCatalogFormulario_Proceso Then
                CalcDespuesDeMover.ResultadoXIdMovido(idvalue, newvaluegroup, mensaje, Nothing, CType(MiFormulario, cCatalogFormulario_Proceso).MiCatalogProceso, MiFormulario, TrazaParaDebug & " [ Despues de Mover KanbanCard ]")
            Else
                CalcDespuesDeMover.ResultadoXIdMovido(idvalue, newvaluegroup, mensaje, Nothing, Nothing, MiFormulario, TrazaParaDebug & " [ Despues de Mover KanbanCard ]")
            End If
        End If
    End Sub
    Public Sub MoveCard(ccom As cComunArea, idvalue As String, newvaluegroup As String, nbcampogroup As String, ByRef mensaje As String)
        Try
            If ccom Is Nothing Then ccom = Me.MiCom
            Dim q As cQueryGen = Me.MiCom.BaseDatos.NewQueryGenerator

            Dim Pr As cQueryGen.cParam = Nothing
            ' The id parameter is typed by whether the data object's current record id is numeric,
            ' not idvalue. The group value is typed by whether it is numeric itself.
            If IsNumeric(Me.MiDatoProceso.IdRegistroDatos) Then
                Pr = New cQueryGen.cParam("pIDi", CInt(idvalue.Trim), cQueryGen.eTipoDato.Entero)
            Else
                Pr = New cQueryGen.cParam("pIDs", idvalue, cQueryGen.eTipoDato.Texto)
            End If
            Dim p As cQueryGen.cParam2Insert = Nothing
            If IsNumeric(newvaluegroup) Then
                p = New cQueryGen.cParam2Insert("pGRi", CInt(newvaluegroup.Trim), cQueryGen.eTipoDato.Entero, nbcampogroup)
            Else
                p = New cQueryGen.cParam2Insert("pGRs", newvaluegroup.Trim, cQueryGen.eTipoDato.Texto, nbcampogroup)
            End If

            ' Updates the group column of the columns form's table for the row whose id equals the
            ' parameter.
            q.TipoOperacion = cQueryGen.eTipoOperacion.UpDate
            q.Table = Me.FomularioParaColumnas.TablaDatos
            q.Values.Add(p)
            q.Parameters.Add(Pr)
            q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol(Me.FomularioParaColumnas.NbCampoID), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(Pr)))
            q.Build_And_Execute_Update()
        Catch ex As Exception
            ' Errors are returned in the message instead of being raised, and
            ' AccionesDespuesDeMover checks that message.
            mensaje = ex.Message
        End Try
    End Sub
End Class
