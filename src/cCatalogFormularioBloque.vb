' Models a designer block of a form: a container that holds fields, design elements and nested
' blocks, keeps all of them in one mixed ordered list, and writes itself to the catalog tables.
' Links run upward through Bloquecontenedor/idBloqueContenedor and sideways to the form through
' MiFormulario, and the Add* methods set these links while placing each child in
' ControlesOrdenados under a kind prefix (C*, E*, B*). Save inserts when the Id is not numeric and
' updates otherwise; Insert and Update pick the responsive or classic table layout from the form's
' PA_Responsive flag. A new block carries a temporary BlD_ name until its insert returns a
' database ID, and CambioDeId then re-keys it in the parent's and the form's collections. Designer
' property edits flow through Todas_Las_Propiedades_Posibles, the ModificarPropiedad_* writers and
' ActualizarEnMemoria.
Imports _Comunes
Imports _Comunes.cUtilEnum
Imports _Comunes.cDatosParaMenuCtx

<Serializable()> Public Class cCatalogFormularioBloque
    Inherits cCatalogFormularioElementoGenerico

    'Inner Properties
    Public Orden As Integer = 0
    'Inner Properties
    Protected pTitulo As String = String.Empty
    'Inner Properties
    Protected pTituloXCalculo As String = Nothing
    'Inner Properties
    Public primeroenlinea As Boolean = True
    ''' <summary>
    ''' Column width holder, created with 12. IncrementNcolumns and setNColumns change it through
    ''' Recalcule, and its NcolLg value is what the responsive insert and update write to the NCOL
    ''' column.
    ''' </summary>
    Public ncol As New cNcol(12)


    'relations
    Public Controles As New Collection
    ''' <summary>
    ''' Fields of this block. AddCampo keys them by Nombre, AddNewCTRL and DuplicarCtrl also add
    ''' them under Id when that key is missing, and RemoveCampo looks them up by Nombre.
    ''' </summary>
    Public Campos As New Collection
    ''' <summary>
    ''' Design elements keyed by Id. AddED fills it, RemoveED empties it, and Save walks it when
    ''' saving children.
    ''' </summary>
    Public ElementosDiseno As New Collection
    ''' <summary>
    ''' Container id as text. The responsive insert and update pass it through CInt into PADRE, so
    ''' it has to be empty (PADRE written as NULL) or numeric. AddBloqueHijo and CambioDeId keep it
    ''' in step with the container's Id.
    ''' </summary>
    Public idBloqueContenedor As String = String.Empty
    ''' <summary>
    ''' Object link to the container, read by MiTab, TabContenedor, IDTabContenedor and
    ''' ReasignarAlPadre. AddBloqueHijo sets it together with idBloqueContenedor, and
    ''' RemoveBloqueHijo clears both.
    ''' </summary>
    Public Bloquecontenedor As cCatalogFormularioBloque = Nothing
    ''' <summary>
    ''' Child blocks keyed by Id. AddBloqueHijo inserts each one ahead of the first child with a
    ''' larger Orden, so the collection stays in ascending Orden as long as every child arrives
    ''' through it.
    ''' </summary>
    Public BloquesHijos As New Collection
    ''' <summary>
    ''' One ordered list of fields, design elements and child blocks, keyed "C*" &amp; Nombre, "E*"
    ''' &amp; Id or "B*" &amp; Id. A field "importe" and a block 42 get "C*importe" and "B*42", so
    ''' the kinds never collide. Cloning, flattening and column search all follow this order.
    ''' </summary>
    Public ControlesOrdenados As New Collection
    ''' <summary>
    ''' Insert, Update, Delete and the Add* methods read it without a check, so it has to be set
    ''' before any of them runs.
    ''' </summary>
    Public MiFormulario As cCatalogFormulario = Nothing
    ''' <summary>
    ''' Stored CSS class. CssClass appends pCssClassXCalculo to it, and Insert and Update write only
    ''' this part.
    ''' </summary>
    Protected pCssClass As String = String.Empty
    Protected pCssClassXCalculo As String = String.Empty
    ''' <summary>
    ''' Stored visibility. The Visible getter falls back to it when no calculation result or
    ''' override applies.
    ''' </summary>
    Protected pVisible As Boolean = True
    ''' <summary>
    ''' Cached override for Visible. It is filled from the on-load calculation result or by the
    ''' Visible setter.
    ''' </summary>
    Public VisibleByCalculo As Boolean?
    ''' <summary>
    ''' Stored read-only flag. The SoloLectura setter never writes it; it is only the fallback when
    ''' SoloLecturaByCalculo has no value.
    ''' </summary>
    Protected pSoloLectura As Boolean = False
    ''' <summary>
    ''' Override for SoloLectura. Once it holds a value, that value wins over pSoloLectura.
    ''' </summary>
    Public SoloLecturaByCalculo As Boolean?
    ''' <summary>
    ''' On-load calculation. Its Resultado drives Visible, and ModificarPropiedad_Calculo,
    ''' ActualizarEnMemoria and CargarCalculos keep its StrCalculo text current.
    ''' </summary>
    Public Calculo_OnLoad As cCalculo_TabOnLoad = Nothing

    ''' <summary>
    ''' Process-wide count of blocks ever constructed. Each constructor call raises it, and
    ''' IdBloqueDesigner builds temporary names from it.
    ''' </summary>
    Public Shared contbloque As Integer = 0
    ''' <summary>
    ''' Adds to the current large-screen column count. With NcolLg at 12 and an increment of -3,
    ''' Recalcule receives 9. A negative increment shrinks the block.
    ''' </summary>
    Public Sub IncrementNcolumns(ByVal increment As Integer)
        ncol.Recalcule(Me.ncol.NcolLg + increment)
    End Sub

    ''' <summary>
    ''' Sets the column count outright, also through Recalcule.
    ''' </summary>
    Public Sub setNColumns(value As Integer)
        ncol.Recalcule(value)
    End Sub
    ''' <summary>
    ''' Changes Orden in memory only; the value reaches the database on the next Save.
    ''' </summary>
    Public Sub ChangeOrder(ByVal value As Integer)
        Me.Orden = value
    End Sub
    ''' <summary>
    ''' Detaches a child block both from BloquesHijos and from the ordered list. The two removals
    ''' are independent, so an entry missing from one collection is still removed from the other.
    ''' </summary>
    Public Sub RemoveBloqueHijo(ByRef aBloque As cCatalogFormularioBloque)
        Try
            ' The container links on the child are cleared only when the child is registered under
            ' its current Id.
            If Me.BloquesHijos.Contains(aBloque.Id) Then
                Me.BloquesHijos.Remove(aBloque.Id)
                aBloque.idBloqueContenedor = String.Empty
                aBloque.Bloquecontenedor = Nothing
            End If
            ' The key lookup finds the entry only if the key still matches; CambioDeId re-keys
            ' BloquesHijos and the form's Bloques but not ControlesOrdenados, so after an Id
            ' change the scan below locates the block by its Id instead.
            If Me.ControlesOrdenados.Contains("B*" & aBloque.Id) Then
                Me.ControlesOrdenados.Remove("B*" & aBloque.Id)
            Else
                ' Scans from the end and removes only the last matching block, then stops.
                For i As Integer = Me.ControlesOrdenados.Count To 1 Step -1
                    If TypeOf Me.ControlesOrdenados(i) Is cCatalogFormularioBloque Then
                        If CType(Me.ControlesOrdenados(i), cCatalogFormularioBloque).Id = aBloque.Id Then
                            Me.ControlesOrdenados.Remove(i)
                            Exit For
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' Errors are logged with TrataError and not rethrown, so the caller cannot tell a
            ' partial removal from a full one.
            TrataError(ex, "Designer:RemoveBloqueHijo", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Same key-then-scan pattern as RemoveBloqueHijo, applied to a design element. Only
    ''' IdFormularioTab is cleared on the element.
    ''' </summary>
    Public Sub RemoveED(ByRef aED As cCatalogFormularioElementoDiseno)
        Try
            If Me.ElementosDiseno.Contains(aED.Id) Then
                Me.ElementosDiseno.Remove(aED.Id)
                aED.IdFormularioTab = String.Empty
            End If
            If Me.ControlesOrdenados.Contains("E*" & aED.Id) Then
                Me.ControlesOrdenados.Remove("E*" & aED.Id)
            Else
                For i As Integer = Me.ControlesOrdenados.Count To 1 Step -1
                    If TypeOf Me.ControlesOrdenados(i) Is cCatalogFormularioElementoDiseno Then
                        If CType(Me.ControlesOrdenados(i), cCatalogFormularioElementoDiseno).Id = aED.Id Then
                            Me.ControlesOrdenados.Remove(i)
                            Exit For
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            TrataError(ex, "Designer:RemoveED", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for a field, matched by Nombre instead of Id. Only MiTabBloqueContenedor is
    ''' cleared on the field.
    ''' </summary>
    Public Sub RemoveCampo(ByRef aCampo As cCatalogProcesoCampo)
        Try
            If Me.Campos.Contains(aCampo.Nombre) Then
                Me.Campos.Remove(aCampo.Nombre)
                aCampo.MiTabBloqueContenedor = Nothing
            End If
            If Me.ControlesOrdenados.Contains("C*" & aCampo.Nombre) Then
                Me.ControlesOrdenados.Remove("C*" & aCampo.Nombre)
            Else
                For i As Integer = Me.ControlesOrdenados.Count To 1 Step -1
                    If TypeOf Me.ControlesOrdenados(i) Is cCatalogProcesoCampo Then
                        If CType(Me.ControlesOrdenados(i), cCatalogProcesoCampo).Nombre = aCampo.Nombre Then
                            Me.ControlesOrdenados.Remove(i)
                            Exit For
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            TrataError(ex, "Designer:RemoveCampo", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Releases each control in Controles from its tab, drops the container link and deletes this
    ''' block's rows.
    ''' </summary>
    Public Sub UnassignedTab()
        For Each aCtrl In Me.Controles
            aCtrl.UnassigendTAB()
        Next
        Me.Bloquecontenedor = Nothing
        Me.idBloqueContenedor = String.Empty
        ' Delete(True) opens no transaction of its own, so the caller owns it. The Boolean result
        ' is not checked.
        Me.Delete(True)
    End Sub
    ''' <summary>
    ''' Creates an empty child block, registers it with the form and with this block, and inserts
    ''' it. Any exception returns Nothing without logging.
    ''' </summary>
    Public Function AddNewBLOQUE() As cCatalogFormularioBloque
        Dim newBlq As New cCatalogFormularioBloque(Me.MiCom)
        Try
            ' The constructor has already raised contbloque, so with the counter at 4 beforehand
            ' the new block is named "BlD_5". That name is not numeric, which later makes Save
            ' insert instead of update.
            newBlq.setID = newBlq.IdBloqueDesigner()
            ' Proposes the next position. AddBloqueHijo(newBlq, False) appends it and overwrites
            ' Orden with the list count, which gives the same number while nothing else changes
            ' the list.
            newBlq.ChangeOrder(Me.ControlesOrdenados.Count() + 1)
            newBlq.setNColumns(12)
            newBlq.primeroenlinea = False
            newBlq.MiFormulario = Me.MiFormulario

            ' Registered under the temporary name first, so that CambioDeId can swap the key for
            ' the database ID after the insert.
            Me.MiFormulario.Bloques.Add(newBlq, newBlq.Id)
            Me.AddBloqueHijo(newBlq, False)
            ' The child is saved before the parent. Its insert reads idBloqueContenedor, which
            ' AddBloqueHijo set to this block's Id, so this block must already hold a numeric Id
            ' in responsive mode.
            newBlq.Save(False, False)
            Me.Save(False, False)
            Return newBlq
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a new design element of the given type, places it under the tab content, saves it and
    ''' adds it to this block in Orden position.
    ''' </summary>
    Public Function AddNewED_Resp(ByVal aCom As cComunArea, ByVal tipo As cCatalogFormularioElementoDiseno.eTipoElementoDiseno) As cCatalogFormularioElementoDiseno
        Try
            Dim newED As cCatalogFormularioElementoDiseno = cCatalogFormularioElementoDiseno.CrearNewED(aCom, tipo)
            newED.Left = 0
            ' Places the element 750 units below the tab's HeightPA. MiTab must resolve to a tab
            ' here; when it returns Nothing, the exception is logged and the method returns
            ' Nothing.
            newED.Top = Me.MiTab.HeightPA + 750
            newED.MiTabBloqueContenedor = Me
            newED.IdFormularioTab = Me.Id
            newED.NombreFormulario = Me.MiFormulario.Nombre
            newED.MiFormularioContenedor = Me.MiFormulario
            ' The element is saved with IdFormularioTab set to this block's Id, before AddED runs.
            ' AddED may then replace that in-memory value with the tab's Id.
            newED.Save(False)

            ' Ordered insertion uses the Orden that CrearNewED gave the element.
            Me.AddED(newED, True)

            ' AddED swallows its own errors, so membership is checked again here.
            If Not Me.ElementosDiseno.Contains(newED.Id) Then
                Me.ElementosDiseno.Add(newED, newED.Id)
            End If
            Return newED
        Catch ex As Exception
            TrataError(ex, "AddNewED" & "(" & MiFormulario.Nombre & ".BLQ=" & Me.Id & ")", "", False)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Adds a field bound to a table column. With ALTER the column is first created in the form's
    ''' data table; without it, the column must already exist and must not be used by another field
    ''' of the form. Failures set msjerror or log and return Nothing.
    ''' </summary>
    Public Function AddNewCTRL(ByVal nbcampo As String, _
                                ByVal idTipo As Integer, _
                                ByVal subtipo As String, _
                                ByVal TablaExistente As Boolean, _
                                ByVal nbtabla As String, _
                                ByVal titulo As String, _
                                ByVal SL As Boolean, _
                                ByVal OB As Boolean, _
                                ByVal ALTER As Boolean, _
                                ByRef msjerror As String) As cCatalogProcesoCampo
        ' These two calls run before the Try, so an exception from them reaches the caller instead
        ' of being logged.
        Dim aTipo As eTipoCampoformulario = cCatalogFormularioTipoDatos.str2eTipoCampoformulario(idTipo, Me.MiCom)
        Dim newCtr As cCatalogProcesoCampo = cCatalogProcesoCampo.CrearNewCampo(Me.MiCom, aTipo, OB, SL, subtipo)
        Try


            ' Field and column names are kept lower case, and the table name upper case.
            nbcampo = nbcampo.ToLower()
            nbtabla = nbtabla.ToUpper()
            newCtr.setID = nbcampo
            newCtr.TipoCampoId = idTipo
            newCtr.Titulo = titulo
            newCtr.MiFormulario = Me.MiFormulario

            newCtr.ColumnName = nbcampo

            newCtr.SubTipo = subtipo
            newCtr.idbloque = Me.Id
            newCtr.Orden = Me.ControlesOrdenados.Count() + 1
            newCtr.MiTabBloqueContenedor = Me
            newCtr.primeroenlinea = False

            ' The process data object is created before any table or column work, because the
            ' subform branch and the ALTER branch both go through it.
            newCtr.MiDatoProceso = Me.MiFormulario.CargaDatoDelFormulario(newCtr, aTipo, Me.MiFormulario)
            ' A subform field gets its own child table. It is either created here or named by the
            ' caller when TablaExistente is True.
            If aTipo = eTipoCampoformulario.Formulario Then
                cCatalogProcesoCampo_Formulario.PonerDeFormularioAMiFRM(newCtr)
                Dim newCtr_F As cCatalogProcesoCampo_Formulario = newCtr
                If Not TablaExistente Then
                    Dim tablaagregada As String = String.Empty
                    ' CreateTable_CampoForm returns the name of the table it made. An empty result
                    ' ends the method, leaving msjerror as the callee filled it.
                    nbtabla = newCtr_F.MiDatoProcesoFormulario.CreateTable_CampoForm(msjerror)
                    If cUtilCadena.IsNull(nbtabla) Then
                        Return Nothing
                    End If
                End If
                ' With a table named "LINEAS" this gives "WHERE LINEAS.PADREID=[%IdEnEjecucion%]",
                ' and the columns form "LINEAS.general". At most 25 rows are listed.
                newCtr_F.TxtSQLCondicion = "WHERE " & nbtabla & ".PADREID=[%IdEnEjecucion%]"
                newCtr_F.TxtSQLOrden = "ORDER BY 2"
                newCtr_F.NombreFormularioColumnas = nbtabla & ".general"
                newCtr_F.LimiteRegistros = 25
                newCtr_F.TablaCampoFromDelSubtipo_NoSeUsa = nbtabla
            ElseIf aTipo = eTipoCampoformulario.Texto Then
                ' A text field builds its subtype from the subtipo string.
                newCtr.GenerarSubTipo(cCatalogProcesoCampo.eSubtipo.subtipo, subtipo, 1, False)
            End If
            ' ALTER adds a new physical column to MiFormulario.TablaDatos using the field's type.
            If ALTER Then
                nbtabla = ""
                Dim TamañoSubtipo As Integer = 0
                ' A numeric subtipo such as "50" gives a column size of 50; an empty or
                ' non-numeric subtipo gives 0.
                If IsNumeric(subtipo) Then
                    TamañoSubtipo = CInt(subtipo)
                End If
                If Not newCtr.MiDatoProceso.CreateColumn(newCtr.Tipo(False), Me.MiFormulario.TablaDatos, TamañoSubtipo, True) Then
                    msjerror = Me.MiCom.GetWord("¬No se pudo añadir la columna", Nothing) & " " & nbcampo
                    Return Nothing
                End If
            Else
                nbtabla = Me.MiFormulario.TablaDatos
                ' Rejects a column that another field of the form already uses, or one the data
                ' table does not have. Both cases produce the same message.
                If MiFormulario.CamposFormulario.Contains(nbcampo) OrElse Not BaseDatos.ExisteColumna(nbcampo, nbtabla) Then
                    If MiFormulario.CamposFormulario.Contains(nbcampo) Then
                        msjerror = Me.MiCom.GetWord("¬La columna ya existe o ya hay un campo haciendo referencia a ella", Nothing)
                    Else
                        msjerror = Me.MiCom.GetWord("¬La columna ya existe o ya hay un campo haciendo referencia a ella", Nothing)
                    End If
                    Return Nothing
                End If
            End If

            ' Persisted before it is attached in memory, so a failed insert shows up through the
            ' catch and leaves the block unchanged.
            newCtr.Insert(False)
            If aTipo = eTipoCampoformulario.Formulario Then
                'Metemos el CAmpo en la variable global del DEtalle Responsive
                cCatalogProcesoCampo.CampoForm = newCtr
                ' A new subform field is set not to use the SQL view-fields option. The property
                ' change is written straight away on the next line.
                CambiarPropiedadUsoSQLCamposVista(newCtr, False)
                newCtr.PropiedadesAvanzadas.Save(newCtr)
            End If
            ' Placed in the ordered list by the Orden given above, which is one past the current
            ' count.
            Me.AddCampo(newCtr, True)
            If Not Me.Campos.Contains(newCtr.Id) Then
                Me.Campos.Add(newCtr, newCtr.Id)
            End If
            Return newCtr
        Catch ex As Exception
            ' The error context carries the mode and the name, for example "NUEVO
            ' CAMPO[NEW_COLUMN:importe]".
            TrataError(ex, "NUEVO CAMPO[" & IIf(ALTER, "NEW_COLUMN", "COLUMN").ToString & ":" & nbcampo & "]", "", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies an existing field from another form into this block. The source form is loaded by
    ''' name, the column is mapped to its field, and the field is cloned under its column name and
    ''' inserted. Failures leave a message in msjerror and return Nothing.
    ''' </summary>
    Public Function DuplicarCtrl(ByVal Nbform As String, _
                                 ByVal NbCampo As String, _
                                 ByRef msjerror As String) As cCatalogProcesoCampo
        Dim Formulario_ As New cCatalogFormulario(Me.MiCom)
        Try
            Formulario_.DisenoDesdeWeb = True
            ' DisenoDesdeWeb is set before loading, so the source form is loaded in design mode.
            If Formulario_.LoadXNombre_ParaDiseno(Nbform) Then
                ' The caller passes a column name; the form maps it to the key used in
                ' CamposFormulario.
                Dim NbCampoSql As String = Formulario_.NombreCampoXNombrecolumna(NbCampo)
                If Formulario_.CamposFormulario.Contains(NbCampoSql) Then
                    Dim Campo As cCatalogProcesoCampo = CType(Formulario_.CamposFormulario(NbCampoSql), cCatalogProcesoCampo)
                    ' The clone takes the column name as its Id, so it matches how AddNewCTRL
                    ' names new fields.
                    Dim NCampo As cCatalogProcesoCampo = Campo.clonar(False)
                    NCampo.setID = Campo.ColumnName
                    NCampo.ColumnName = Campo.ColumnName
                    NCampo.MiFormulario = Me.MiFormulario
                    ' The proposed order counts Controles, not ControlesOrdenados. AddCampo with
                    ' Ordenar then places the field by this number.
                    NCampo.Orden = Me.Controles.Count() + 1
                    NCampo.idbloque = Me.Id
                    NCampo.MiTabBloqueContenedor = Me

                    Me.AddCampo(NCampo, True)

                    If Not Me.Campos.Contains(NCampo.Id) Then
                        Me.Campos.Add(NCampo, NCampo.Id)
                    End If
                    ' Here the field is attached in memory first and inserted afterwards; if the
                    ' insert throws, it stays in Campos and ControlesOrdenados.
                    NCampo.Insert(False)
                    ' Only fields whose TipoCampoId is 106 get the view-fields option switched
                    ' off. The property is changed in memory only.
                    If CDbl(NCampo.TipoCampoId) = 106 Then
                        CambiarPropiedadUsoSQLCamposVista(NCampo, False)
                    End If
                    Return NCampo
                Else
                    msjerror = "¬No existe el campo a duplicar"
                End If

            Else
                msjerror = "¬No se pudo cargar el formulario origen"
            End If
            ' Reached after either failure branch, with msjerror already set.
            Return Nothing
        Catch ex As Exception
            TrataError(ex, "CAMPO_YA_EXISTENTE[" & Nbform & "." & NbCampo & "]", "", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sets the use_sqlcamposvista advanced property to "1" or "0". An existing entry is marked
    ''' Modificado and a missing one is created as Nuevo, so a later save of PropiedadesAvanzadas
    ''' can tell an update from an insert.
    ''' </summary>
    Protected Sub CambiarPropiedadUsoSQLCamposVista(ByRef ctrl As cCatalogProcesoCampo, _
             ByVal UsarSqlCamposVista As Boolean)
        Dim propAvanzada As cPropiedadAvanzada = Nothing
        If ctrl.PropiedadesAvanzadas.Contains("use_sqlcamposvista") Then
            propAvanzada = CType(ctrl.PropiedadesAvanzadas("use_sqlcamposvista"), cPropiedadAvanzada)
            propAvanzada.ValorReal = IIf(UsarSqlCamposVista, "1", "0")
            propAvanzada.Estado = eEstadoModificacion.Modificado
        Else
            propAvanzada = New cPropiedadAvanzada("use_sqlcamposvista", IIf(UsarSqlCamposVista, "1", "0").ToString, "", cPropiedad.eTipoEjecucionPropiedad.SqlEjecucionXSesion)
            propAvanzada.Estado = eEstadoModificacion.Nuevo
            ctrl.PropiedadesAvanzadas.Add("use_sqlcamposvista") = propAvanzada
        End If
    End Sub


    ''' <summary>
    ''' Copies this block, and recursively its children in ControlesOrdenados order, under
    ''' BLDestino's form. Every save passes InTransaction True, so the caller must provide the
    ''' transaction. Fields whose Nombre already exists in the destination form are skipped.
    ''' </summary>
    Public Function Clonar(ByVal ConCalculos As Boolean, _
                          ByVal ConPA As Boolean, _
                          ByRef msjerror As String,
                          ByVal BLDestino As cCatalogFormularioBloque) As cCatalogFormularioBloque
        Dim nuevoBLoque As New cCatalogFormularioBloque(Me.MiCom)

        nuevoBLoque.pCssClass = Me.pCssClass
        nuevoBLoque.ncol = Me.ncol
        nuevoBLoque.pTitulo = Me.pTitulo
        nuevoBLoque.Orden = Me.Orden
        nuevoBLoque.primeroenlinea = Me.primeroenlinea
        ' The copy takes the destination's form and object link, but idBloqueContenedor stays
        ' empty at this point.
        nuevoBLoque.MiFormulario = BLDestino.MiFormulario
        nuevoBLoque.Bloquecontenedor = BLDestino

        If ConPA Then
            nuevoBLoque.PropiedadesAvanzadas = Me.PropiedadesAvanzadas
        End If
        ' The first save inserts, because a fresh block has no numeric Id, and gives the copy its
        ' database ID before any child is attached to it.
        nuevoBLoque.Save(False, True)
        For Each aVar As Object In Me.ControlesOrdenados
            If TypeOf aVar Is cCatalogFormularioBloque Then
                Dim BL As cCatalogFormularioBloque = CType(aVar, cCatalogFormularioBloque)
                ' The recursive call inserts the child under its new parent object and copies its
                ' own subtree.
                Dim cbloque As cCatalogFormularioBloque = BL.Clonar(ConCalculos, ConPA, msjerror, nuevoBLoque)
                ' AddBloqueHijo sets the child's idBloqueContenedor and appends it. The second
                ' Save is then an update, because the Id is now numeric, and in responsive mode
                ' writes PADRE and the new order.
                nuevoBLoque.AddBloqueHijo(cbloque)
                cbloque.Save(False, True)

                If ConPA Then
                    cbloque.ClonarPropiedadesDesde(BL)
                End If
                If ConCalculos Then
                    cbloque.ClonarCalculosDesde(BL)
                End If

            ElseIf TypeOf aVar Is cCatalogFormularioElementoDiseno Then
                Dim BL As cCatalogFormularioElementoDiseno = CType(aVar, cCatalogFormularioElementoDiseno)
                ' The element is cloned against its source form; AddED then moves its form
                ' references to the new block's form.
                Dim cbloque As cCatalogFormularioElementoDiseno = BL.Clonar(BL.MiFormularioContenedor)

                nuevoBLoque.AddED(cbloque)
                cbloque.Insert(True)
                If ConPA Then
                    cbloque.ClonarPropiedadesDesde(BL)
                End If
                If ConCalculos Then
                    cbloque.ClonarCalculosDesde(BL)
                End If
            ElseIf TypeOf aVar Is cCatalogProcesoCampo Then
                Dim BL As cCatalogProcesoCampo = CType(aVar, cCatalogProcesoCampo)
                ' A field name may appear only once per form, so a field the destination already
                ' has is left out of the copy.
                If Not BLDestino.MiFormulario.CamposFormulario.Contains(BL.Nombre) Then
                    Dim cbloque As cCatalogProcesoCampo = BL.clonar(False)

                    nuevoBLoque.AddCampo(cbloque)
                    ' The Id is reset to the column name before the insert, as in AddNewCTRL and
                    ' DuplicarCtrl.
                    cbloque.setID = cbloque.ColumnName
                    cbloque.Insert(True)
                    If ConPA Then
                        cbloque.ClonarPropiedadesDesde(BL)
                    End If
                    If ConCalculos Then
                        cbloque.ClonarCalculosDesde(BL)
                    End If
                End If
            End If
            ' msjerror is shared ByRef with every nested Clonar call, so text in it stops the copy
            ' after the current child.
            If cUtilCadena.IsNotNull(msjerror) Then
                Exit For
            End If
        Next
        Return nuevoBLoque
    End Function

    ''' <summary>
    ''' Copies the on-load calculation of a source block. The calculation property is taken from the
    ''' source's full property list, marked Nuevo, re-pointed to this block's form and saved against
    ''' this block. A non-block source, or one without a calculation, copies nothing.
    ''' </summary>
    Public Overrides Sub ClonarCalculosDesde(ByVal Origen As cCatalogComponentePlan)
        If TypeOf Origen Is cCatalogFormularioBloque Then
            Dim OrigenBloque As cCatalogFormularioBloque = CType(Origen, cCatalogFormularioBloque)
            Dim ListaPropiedades As cListaDePropiedades = OrigenBloque.Todas_Las_Propiedades_Posibles
            If OrigenBloque.Calculo_OnLoad IsNot Nothing Then
                Dim CalculoClonado As cPropiedad_CalculoTab = CType(ListaPropiedades.Item("CFDBQT_CALC_LOAD").Clonar, cPropiedad_CalculoTab)
                CalculoClonado.Estado = eEstadoModificacion.Nuevo
                CalculoClonado.CatalogFormularioDesigner = Me.MiFormulario.Nombre
                CalculoClonado.Save(Me)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each construction raises the shared counter before anything else, so IdBloqueDesigner on the
    ''' new instance reflects it.
    ''' </summary>
    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
        cCatalogFormularioBloque.contbloque = cCatalogFormularioBloque.contbloque + 1

        ' Replaces the advanced properties set by the base constructor with the tab-specific set.
        Me.PropiedadesAvanzadas = New cPropiedadesAvanzadas_Para_Tab

    End Sub

    ''' <summary>
    ''' Fills the block from the current row of Sel and returns False only at end of data.
    ''' Responsive rows supply RORDEN, NCOL (12 when missing), PRIMEROENLINEA and PADRE. Classic
    ''' rows supply only ORDEN.
    ''' </summary>
    Public Overridable Function LoadXRow(ByVal Sel As _Comunes.cSelect_, _
                                 ByVal responsive As Boolean) As Boolean
        If Sel.EOF Then
            Return False
        End If
        Me.pId = Sel.Campo("ID").ToString
        Me.pTitulo = Sel.Campo("TITULO").ToString
        Me.SetCssClass = Sel.CampoSiExiste("CSSCLASS", String.Empty).ToString
        If responsive Then
            Me.Orden = Sel.CampoNumSiExiste("RORDEN", "0")
            Me.ncol = New cNcol(Sel.CampoNumSiExiste("NCOL", 12))
            Me.primeroenlinea = Sel.CampoBoolSiExiste("PRIMEROENLINEA", False, False)
            ' Only the container id is read here; Bloquecontenedor stays Nothing until the block
            ' is added to its parent.
            Me.idBloqueContenedor = Sel.CampoSiExiste("PADRE", String.Empty).ToString
        Else
            Me.Orden = Sel.CampoNumSiExiste("ORDEN", "0")
        End If
        Return True
    End Function

    ''' <summary>
    ''' Stores a changed on-load calculation. An empty value marks the property Eliminado. A value
    ''' marks it Nuevo, or Modificado when an existing calculation already had text. In either case
    ''' the in-memory calculation receives the new text before the property is saved.
    ''' </summary>
    Public Overrides Function ModificarPropiedad_Calculo(ByVal P As cPropiedad) As Boolean
        Dim PropiedadCalculo As cPropiedad_CalculoTab = CType(P, cPropiedad_CalculoTab)
        PropiedadCalculo.CatalogFormularioDesigner = Me.MiFormulario.Nombre.Trim().ToLower
        If cUtilCadena.IsNull(PropiedadCalculo.Valor) Then
            PropiedadCalculo.Estado = eEstadoModificacion.Eliminado
        Else
            PropiedadCalculo.Estado = eEstadoModificacion.Nuevo
            ' The first calculation for this block creates the Calculo_OnLoad object, so the
            ' change is also visible in memory.
            If Me.Calculo_OnLoad Is Nothing Then
                Me.Calculo_OnLoad = New cCalculo_TabOnLoad(Me.MiCom, Me)
            Else
                ' Example: with current text "A" and a new value "B", the state becomes
                ' Modificado; with current empty text it stays Nuevo.
                If Not cUtilCadena.IsNull(Me.Calculo_OnLoad.StrCalculo) Then
                    PropiedadCalculo.Estado = eEstadoModificacion.Modificado
                End If
            End If
        End If
        If Me.Calculo_OnLoad IsNot Nothing Then Me.Calculo_OnLoad.StrCalculo = PropiedadCalculo.Valor
        Return PropiedadCalculo.Save(Me)


    End Function

    ''' <summary>
    ''' Writes one designer property straight to this block's row in CATALOGFORMULARIOTAB,
    ''' identified by ID. CInt(Me.Id) needs a numeric Id, so the block must have been inserted
    ''' first.
    ''' </summary>
    Public Overrides Function ModificarPropiedad_CFD(ByVal P As cPropiedad) As Boolean
        Dim Q As _Comunes.cQueryGen = Me.NewQueryGen()
        Q.Table = Me.MiCom.DataModel.CATALOGFORMULARIOTAB
        Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Update
        ' Title and CSS class write text columns, and order writes RORDEN. Other property names
        ' add no value to the update.
        Select Case P.Nombre.ToUpper

            Case "CFDBQT_TITULO"
                Q.AddValue("P", P.Valor, _Comunes.cQueryGen.eTipoDato.Texto, "TITULO")
            Case "CFDBQT_CSSCLASS"
                Q.AddValue("P", P.Valor, _Comunes.cQueryGen.eTipoDato.Texto, "CSSCLASS")
            Case "CFDBQT_ORDEN"
                ' A non-numeric order returns False and writes nothing.
                If Not IsNumeric(P.Valor) Then
                    Return False
                Else
                    Q.AddValue("P", CInt(P.Valor), _Comunes.cQueryGen.eTipoDato.Entero, "RORDEN")
                End If
        End Select
        Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("ID"), _Comunes.cQueryGen.eTipoCond.EqualTo, Q.AddParam(New _Comunes.cQueryGen.cParam("C", CInt(Me.Id), _Comunes.cQueryGen.eTipoDato.Entero))))
        Q.Build_And_Execute_Update()
        Return True
    End Function

    ''' <summary>
    ''' Builds the list the designer shows for this block. It starts from the defaults, overlays
    ''' every stored advanced property, adds unknown stored ones as plain text entries, then fills
    ''' id, title, CSS, order and calculation from the current state.
    ''' </summary>
    Public Overridable ReadOnly Property Todas_Las_Propiedades_Posibles() As cListaDePropiedades
        Get
            Dim Listacompleta As New cListaDePropiedades

            ' The list created above is replaced here by the defaults from the advanced property
            ' set.
            Listacompleta = Me.PropiedadesAvanzadas.Todas_Las_Propiedades_Posibles_XDefecto(Me.MiCom)
            'Coger las demás Propiedades..
            For Each sKey As String In Me.PropiedadesAvanzadas.Keys
                ' A stored property that is already in the defaults only has its value
                ' overwritten. One that is not gets a new editable text entry in a separate group.
                Dim Pactual As cPropiedad = Me.PropiedadesAvanzadas(sKey)
                If Listacompleta.Contains(sKey) Then
                    Listacompleta.Item(sKey).ValorReal = Pactual.Valor
                Else
                    Dim NQP As New cPropiedadAvanzada(Pactual.Nombre)
                    NQP.ValorReal = Pactual.Valor
                    NQP.TipoValor = cPropiedad.eTipoValor.Texto
                    NQP.ModificableXDisenio = True
                    NQP.Titulo = Pactual.Nombre
                    NQP.Descripcion = "¬Propiedad no soportada en esta versión de Plan"
                    NQP.Grupo = "¬No soportada"
                    Listacompleta.Add(NQP)
                End If
            Next

            ' The raw stored title is shown, not the calculated one.
            Listacompleta.Item("CFDBQT_ID").ValorReal = Me.Id
            Listacompleta.Item("CFDBQT_TITULO").ValorReal = Me.pTitulo

            ' The CSS entry is filled only when CATALOGFORMULARIOTAB has a CSSCLASS column in the
            ' data model.
            If Me.MiCom.DataModel.Existe(Me.MiCom.DataModel.CATALOGFORMULARIOTAB, "CSSCLASS") Then
                Dim ListaCSS As cSelect_ = cSQLDesigner.GetListaCss(Me.MiCom, "BL")
                If ListaCSS IsNot Nothing AndAlso ListaCSS.Count > 0 Then
                    ' Choices loaded for "BL" are merged with the choices the entry already had.
                    Dim ListaActual As SortedList(Of String, String) = Listacompleta.Item("CFDBQT_CSSCLASS").ValoresParaCombo
                    Listacompleta.Item("CFDBQT_CSSCLASS").ValoresParaCombo = cUtilSortedList.GetListFromSelect(ListaCSS, ListaActual)
                End If

                Listacompleta.Item("CFDBQT_CSSCLASS").ValorReal = Me.pCssClass
            End If
            Listacompleta.Item("CFDBQT_ORDEN").ValorReal = Me.Orden
            If Not Me.Calculo_OnLoad Is Nothing Then
                Listacompleta.Item("CFDBQT_CALC_LOAD").ValorReal = Me.Calculo_OnLoad.StrCalculo
            End If
            Return Listacompleta
        End Get
    End Property

    ''' <summary>
    ''' Temporary, non-numeric name for a block not yet in the database. With contbloque at 7 it
    ''' returns "BlD_7".
    ''' </summary>
    Public Overridable ReadOnly Property IdBloqueDesigner() As String
        Get
            Return "BlD_" & cCatalogFormularioBloque.contbloque
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Tipo. Insert_RESP and Update_RESP write the annex row only when this
    ''' returns Tab, which this class never does.
    ''' </summary>
    Public Overridable Shadows ReadOnly Property Tipo() As eTipoBloque
        Get
            Return eTipoBloque.Bloque
        End Get
    End Property

    ''' <summary>
    ''' Same value as Titulo_.
    ''' </summary>
    Public Overridable ReadOnly Property Titulo() As String
        Get
            Return Titulo_
        End Get
    End Property
    ''' <summary>
    ''' A calculated title, once set, replaces the stored one, untranslated. An empty string counts
    ''' as set; only Nothing falls back to pTitulo.
    ''' </summary>
    Public Overridable ReadOnly Property Titulo_() As String
        Get
            Return IIf(pTituloXCalculo Is Nothing, pTitulo, pTituloXCalculo)
        End Get
    End Property

    ''' <summary>
    ''' Reading translates only the calculated title through GetWord; without one it returns the
    ''' stored title as is.
    ''' </summary>
    Public Overridable Property TituloXCalculo() As String
        Get
            If pTituloXCalculo Is Nothing Then
                Return Titulo_
            Else
                Return Me.MiCom.GetWord(pTituloXCalculo, Nothing)
            End If
        End Get
        Set(ByVal value As String)
            pTituloXCalculo = value
        End Set
    End Property
    ''' <summary>
    ''' Walks up the container chain to find the tab, carrying this block's Id to stop a loop that
    ''' comes back to it. In this class the walk only ever ends in Nothing; a real tab has to come
    ''' from an override further up the chain.
    ''' </summary>
    Public Overridable ReadOnly Property MiTab() As cCatalogFormularioTab
        Get
            If Me.Bloquecontenedor Is Nothing Then Return Nothing
            Dim ControlRecursividad As New List(Of String)
            ControlRecursividad.Add(Me.Id)
            Return Bloquecontenedor.MiTab(ControlRecursividad)
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing when the chain ends or when it reaches a block whose Id is already in the
    ''' list. The list is not extended on the way up.
    ''' </summary>
    Protected Overridable ReadOnly Property MiTab(ByVal ControlRecursividad As List(Of String)) As cCatalogFormularioTab
        Get
            If Me.Bloquecontenedor Is Nothing Then Return Nothing
            If ControlRecursividad.Contains(Me.Id) Then
                Return Nothing
            Else
                Return Bloquecontenedor.MiTab(ControlRecursividad)
            End If
        End Get
    End Property

    ''' <summary>
    ''' A calculation result, when present, decides visibility and is cached in
    ''' VisibleByCalculo. Without a calculation a VisibleByCalculo already set decides.
    ''' Otherwise the stored pVisible is returned.
    ''' </summary>
    Public Property Visible() As Boolean
        Get
            If Me.Calculo_OnLoad Is Nothing Then
                Return If(VisibleByCalculo, pVisible)

            Else
                If Calculo_OnLoad.Resultado Is Nothing Then
                    Return pVisible
                End If
                ' The result is cast to the tab on-load result type, and its EsUnTabVisible value
                ' is cached in VisibleByCalculo on every read.
                Me.VisibleByCalculo = CType(Calculo_OnLoad.Resultado, cCalculoResultado_ParaTabOnload).EsUnTabVisible
                Return VisibleByCalculo
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Sets both the stored value and the cached override, so a later read without a
            ' calculation returns exactly this value.
            Me.VisibleByCalculo = Value
            Me.pVisible = Value
        End Set
    End Property
    ''' <summary>
    ''' Read-only state. Once the setter has run, SoloLecturaByCalculo holds a value and decides
    ''' every later read; pSoloLectura is returned only before that.
    ''' </summary>
    Public Property SoloLectura() As Boolean
        Get
            If SoloLecturaByCalculo.HasValue Then
                Return CBool(SoloLecturaByCalculo)
            End If
            Return pSoloLectura

        End Get
        Set(ByVal value As Boolean)
            Me.SoloLecturaByCalculo = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing becomes an empty string, so CssClass and the insert and update values never see
    ''' Nothing from this setter.
    ''' </summary>
    Public Overridable WriteOnly Property SetCssClass() As String
        Set(ByVal value As String)

            Me.pCssClass = IIf(value Is Nothing, String.Empty, value)
        End Set
    End Property
    ''' <summary>
    ''' Same Nothing-to-empty rule for the stored title.
    ''' </summary>
    Public Overridable WriteOnly Property SetTitulo() As String
        Set(ByVal value As String)
            Me.pTitulo = IIf(value Is Nothing, String.Empty, value)
        End Set
    End Property

    ''' <summary>
    ''' The form's trace text, when there is a form, followed by this block's Id and stored title on
    ''' one line.
    ''' </summary>
    Public Overridable ReadOnly Property TrazaParaDebug() As String
        Get
            Dim ValorTraza As String = String.Empty

            If Me.MiFormulario IsNot Nothing Then
                ValorTraza = ValorTraza & Me.MiFormulario.TrazaParaDebug
            End If

            ValorTraza = ValorTraza & " (Bloque=" & Me.Id & ")" & pTitulo & vbCrLf
            Return ValorTraza
        End Get
    End Property

    ''' <summary>
    ''' Reads nothing from the node and reports False.
    ''' </summary>
    Public Overridable Function LoadXXMLV1(ByRef aXMLTab As System.Xml.XmlNode)
        Try
            Return False
        Catch ex As Exception
            TrataError(ex, "LoadXXML", "", False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills the block from a designer XML node. Missing attributes default to order 0, not first
    ''' in line, 12 columns and empty CSS and title. Calculations and advanced properties are then
    ''' read from the same node. Errors are logged and give False.
    ''' </summary>
    Public Overridable Function LoadXXMLDPLANV2(ByRef aXMLTab As System.Xml.XmlNode)
        Try
            Me.pId = cUtilXML.strAttribute(aXMLTab, "id", "")


            Me.Orden = cUtilXML.IntAttribute(aXMLTab, "orden", 0)
            Me.primeroenlinea = cUtilXML.BoolAttribute(aXMLTab, "primeroenlinea", False)
            Me.ncol = New cNcol(cUtilXML.IntAttribute(aXMLTab, "ncol", 12))
            Me.SetCssClass = cUtilXML.strAttribute(aXMLTab, "cssclass", String.Empty)
            Me.pTitulo = cUtilXML.strAttribute(aXMLTab, "titulo", String.Empty)
            Me.CargarCalculos(aXMLTab)
            Me.CargarPropiedadesAvanzadas__(aXMLTab)

            Return True
        Catch ex As Exception
            TrataError(ex, "LoadXXMLDPLANV2", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A Nothing node keeps the current advanced properties and reports success. Otherwise the
    ''' whole set is rebuilt from the node.
    ''' </summary>
    Public Overridable Function CargarPropiedadesAvanzadas__(ByRef aXMLForm As System.Xml.XmlNode) As Boolean
        If aXMLForm Is Nothing Then
            Return True
        End If

        Me.PropiedadesAvanzadas = New cPropiedadesAvanzadas_Para_Tab(aXMLForm)
        Return True
    End Function
    ''' <summary>
    ''' Every "calculo" child with non-empty text replaces Calculo_OnLoad, so the last one in
    ''' document order wins. Nodes without text leave the current calculation in place.
    ''' </summary>
    Public Overridable Function CargarCalculos(ByRef aXMLTab As System.Xml.XmlNode) As Boolean

        For Each aXMLNode As Xml.XmlNode In aXMLTab.ChildNodes
            If aXMLNode.Name = "calculo" Then
                Dim strCalculo As String = cUtilXML.strAttribute(aXMLNode, "calculo", "")
                If Not cUtilCadena.IsNull(strCalculo) Then
                    Dim miCalc As New cCalculo_TabOnLoad(Me.MiCom, Me, strCalculo)
                    Me.Calculo_OnLoad = miCalc
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Same flow as Save, but fields and design elements are saved through their Save_PA2RESP
    ''' methods and child blocks recurse into this one.
    ''' </summary>
    Public Overridable Function Save_PA2RESP(ByVal SaveChilds As Boolean, ByVal InTransaction As Boolean) As String
        Try
            If IsNumeric(Me.Id) Then

                Me.Update(InTransaction)
            Else
                Me.pId = Insert(InTransaction)
            End If
            If SaveChilds Then
                For Each aCampo As cCatalogProcesoCampo In Me.Campos
                    aCampo.Save_PA2RESP(False, InTransaction)
                Next
                For Each aED As cCatalogFormularioElementoDiseno In Me.ElementosDiseno
                    aED.Save_PA2RESP(InTransaction)
                Next
                For Each aBloque As cCatalogFormularioBloque In Me.BloquesHijos
                    ' Child blocks are saved with InTransaction True, so none of them opens a
                    ' transaction of its own.
                    aBloque.Save_PA2RESP(SaveChilds, True)
                Next
            End If
            ' After an insert this is the new database ID; if the insert failed, Insert returned
            ' the old Id, so a non-numeric value here means the block was not written.
            Return Me.Id
        Catch ex As Exception
            TrataError(ex, "Save", "", False)
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Saves this block, then optionally its fields, design elements and child blocks. A
    ''' non-numeric Id (such as a BlD_ name) leads to an insert, a numeric one to an update. Returns
    ''' the Id, or an empty string when an error is caught.
    ''' </summary>
    Public Overridable Function Save(ByVal SaveChilds As Boolean, ByVal InTransaction As Boolean) As String
        Try
            If IsNumeric(Me.Id) Then
                Me.Update(InTransaction)
            Else
                ' Insert already switches pId through CambioDeId on success and returns the Id in
                ' either case, so this assignment repeats that value.
                Me.pId = Insert(InTransaction)
            End If
            If SaveChilds Then
                For Each aCampo As cCatalogProcesoCampo In Me.Campos
                    aCampo.Save(False, InTransaction)
                Next
                For Each aED As cCatalogFormularioElementoDiseno In Me.ElementosDiseno
                    aED.Save(InTransaction)
                Next
                For Each aBloque As cCatalogFormularioBloque In Me.BloquesHijos
                    ' Children are saved after this block, so in responsive mode their PADRE
                    ' refers to an already inserted container.
                    aBloque.Save(SaveChilds, True)
                Next
            End If
            Return Me.Id
        Catch ex As Exception
            TrataError(ex, "Save", "", False)
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Chooses the table layout from the form's PA_Responsive flag; Update makes the same choice.
    ''' </summary>
    Public Overridable Function Insert(ByVal InTransaction As Boolean) As String
        If Me.MiFormulario.PA_Responsive Then
            Return Insert_RESP(InTransaction)
        Else
            Return Insert_PA(InTransaction)
        End If
    End Function

    ''' <summary>
    ''' Writes two rows. The block row in CATALOGFORMULARIOTAB goes first, because its generated
    ''' ID is needed for the link row in the annex table, which holds the form name and ORDEN.
    ''' CambioDeId runs only after both inserts succeed. On failure a transaction opened here is
    ''' rolled back, and the old Id is returned.
    ''' </summary>
    Public Overridable Function Insert_PA(ByVal InTransaction As Boolean) As String
        Try
            Dim IdInsert As String
            If Not InTransaction Then

                Call Me.BaseDatos.BeginTransaction()
            End If

            ' ORDEN and the form name go to the annex row. Title and CSS go to the block row.
            Dim p0 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PORDEN", Me.Orden, _Comunes.cQueryGen.eTipoDato.Entero, "ORDEN")
            Dim p1 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PFORM", Me.MiFormulario.Nombre.ToLower.Trim(), _Comunes.cQueryGen.eTipoDato.Texto, "CATALOGFORMULARIODESIGNER")
            Dim p2 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PTITULO", Me.pTitulo, _Comunes.cQueryGen.eTipoDato.Texto, "TITULO")
            Dim p3 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PCSS", Me.pCssClass, _Comunes.cQueryGen.eTipoDato.Texto, "CSSCLASS")


            'Metemos la cabecera en el formulario
            Dim q As _Comunes.cQueryGen = Me.BaseDatos.NewQueryGenerator
            q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Insert
            q.Table = MiCom.DataModel.CATALOGFORMULARIOTAB ' "CATALOGFORMULARIOTAB"
            q.Values.Add(p2)
            q.Values.Add(p3)
            q.DbgTipo = CDebugItem.eTipoCodigo.Evento
            q.DbgInfo = Me.DbgInfo("Insert", Me.MiFormulario.Nombre)
            ' The database generates the block's ID, and the annex row below needs it.
            IdInsert = q.Build_And_Execute_Insert_And_GetId("ID")


            ' The annex column CATALOGFORMULARIOTAB holds the new block ID.
            Dim p00 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PIDBQ", IdInsert, _Comunes.cQueryGen.eTipoDato.Entero, "CATALOGFORMULARIOTAB")

            'Metemos los datos propios del TAB en la tabla anexa CF_DESIGNER_TAB_ANEXA
            q = Me.BaseDatos.NewQueryGenerator
            q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Insert
            q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXATAB ' "CATALOGFORMULARIO_DESIGNER_TAB_ANEXA"
            q.Values.Add(p1)
            q.Values.Add(p00)
            q.Values.Add(p0)
            q.DbgTipo = CDebugItem.eTipoCodigo.Evento
            ' The debug text still shows the old Id, because CambioDeId runs only after this
            ' insert.
            q.DbgInfo = Me.DbgInfo("Insert", Me.MiFormulario.Nombre, "ID=" & Me.Id)
            q.Build_And_Execute_Insert()
            ' Re-keys the block in its parent and form collections under the database ID.
            Me.CambioDeId(IdInsert)

            If Not InTransaction Then

                Call Me.BaseDatos.CommitTransaction()
            End If
        Catch ex As Exception
            If Not InTransaction Then
                Call Me.BaseDatos.rollbacktransaction()
            End If
            TrataError(ex, "Insert", "", False)
        End Try
        Return Me.Id
    End Function

    ''' <summary>
    ''' Writes one row in CATALOGFORMULARIOTAB with the responsive columns. The annex link row
    ''' is written only when Tipo is Tab. PADRE is NULL for a block without a container and
    ''' CInt(idBloqueContenedor) otherwise, so the container must be inserted first. On failure
    ''' a transaction opened here is rolled back, and the old Id is returned.
    ''' </summary>
    Public Overridable Function Insert_RESP(ByVal InTransaction As Boolean) As String
        Try
            Dim IdInsert As String
            If Not InTransaction Then

                Call Me.BaseDatos.BeginTransaction()
            End If
            'RESPONSIVE: ahora la tabla de camposdelTab tiene este campo pequeño
            'esta tabla se usa para form y para bloque
            'y en Bloque es un tab virtual, el cual necesita el ID del FORM padre (=formulario), por este motivo ponemos este dato aquí 
            Dim p0 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PORDEN", Me.Orden, _Comunes.cQueryGen.eTipoDato.Entero, "RORDEN")
            ' The column count written is the large-screen value of ncol.
            Dim p1 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PNCOL", Me.ncol.NcolLg, _Comunes.cQueryGen.eTipoDato.Entero, "NCOL")
            Dim p2 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PPRIEL", IIf(Me.primeroenlinea, 1, 0), _Comunes.cQueryGen.eTipoDato.Entero, "PRIMEROENLINEA")
            Dim p3 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PTIPO", CInt(Me.Tipo), _Comunes.cQueryGen.eTipoDato.Entero, "TIPO")

            Dim p4 As _Comunes.cQueryGen.cParam2Insert = Nothing
            ' An empty container id writes a NULL PADRE; any other value must convert with CInt.
            If cUtilCadena.IsNull(Me.idBloqueContenedor) Then
                p4 = New _Comunes.cQueryGen.cParam2Insert_Expr(New _Comunes.cQueryGen.cExpNull, "PADRE")

            Else
                p4 = New _Comunes.cQueryGen.cParam2Insert("PPID", CInt(Me.idBloqueContenedor), _Comunes.cQueryGen.eTipoDato.Entero, "PADRE")
            End If

            Dim p5 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PFORM", Me.MiFormulario.Nombre.ToLower.Trim(), _Comunes.cQueryGen.eTipoDato.Texto, "RFORMULARIO")
            Dim p6 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PTITULO", Me.pTitulo, _Comunes.cQueryGen.eTipoDato.Texto, "TITULO")
            Dim p7 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PCSS", Me.pCssClass, _Comunes.cQueryGen.eTipoDato.Texto, "CSSCLASS")

            Dim q As _Comunes.cQueryGen = Me.BaseDatos.NewQueryGenerator
            q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Insert
            q.Table = MiCom.DataModel.CATALOGFORMULARIOTAB ' "CATALOGFORMULARIOTAB"
            q.Values.Add(p5)
            q.Values.Add(p6)
            q.Values.Add(p7)
            q.Values.Add(p3)
            q.Values.Add(p0)
            q.Values.Add(p1)
            q.Values.Add(p2)
            q.Values.Add(p4)
            q.DbgTipo = CDebugItem.eTipoCodigo.Evento
            q.DbgInfo = Me.DbgInfo("Insert", Me.MiFormulario.Nombre)
            ' Returns the generated ID. The annex insert and CambioDeId both depend on it.
            IdInsert = q.Build_And_Execute_Insert_And_GetId("ID")


            ' Only a tab gets a row in the annex table, with the form name lower-cased and
            ' trimmed.
            If Tipo = eTipoBloque.Tab Then
                Dim p00 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PIDBQ", IdInsert, _Comunes.cQueryGen.eTipoDato.Entero, "CATALOGFORMULARIOTAB")
                Dim p10 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PORDEN", Me.Orden, _Comunes.cQueryGen.eTipoDato.Entero, "ORDEN")
                Dim p11 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PCFD", Me.MiFormulario.Nombre.ToLower.Trim(), _Comunes.cQueryGen.eTipoDato.Texto, "CATALOGFORMULARIODESIGNER")


                q = Me.BaseDatos.NewQueryGenerator
                q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Insert
                q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXATAB ' "CATALOGFORMULARIO_DESIGNER_TAB_ANEXA"
                q.Values.Add(p11)
                q.Values.Add(p00)
                q.Values.Add(p10)
                q.DbgTipo = CDebugItem.eTipoCodigo.Evento
                q.DbgInfo = Me.DbgInfo("Insert", Me.MiFormulario.Nombre, "ID=" & Me.Id)
                q.Build_And_Execute_Insert()
            End If

            Me.CambioDeId(IdInsert)
            ' A title that begins with the language indicator is registered as a text entry under
            ' the new Id. That is why this runs after CambioDeId.
            If pTitulo.StartsWith(cUtilCaracteresEspeciales.INDICADOR_IDIOMA) Then
                cSQLDesigner.InsertSysCadena(BaseDatos, pTitulo, Id)
            End If
            If Not InTransaction Then

                Call Me.BaseDatos.CommitTransaction()
            End If
        Catch ex As Exception
            If Not InTransaction Then
                Call Me.BaseDatos.rollbacktransaction()
            End If
            TrataError(ex, "Insert", "", False)
        End Try
        Return Me.Id
    End Function
    ''' <summary>
    ''' Removes the block's rows. Rows that point at the block by its Id go first (annex link,
    ''' advanced properties, calculations), and the block row last. Returns False on error after
    ''' rolling back a transaction opened here.
    ''' </summary>
    Public Overridable Function Delete(ByVal intransaction As Boolean) As Boolean
        Try
            ' An Id of -1 counts as never stored, so nothing is deleted and the result is True. A
            ' non-numeric Id such as "BlD_5" makes CDbl throw, which ends in the catch and returns
            ' False.
            If CDbl(Me.Id) = -1 Then Return True
            'Debido a que el TAB principal pertenece a una de las formas en las que veremos los campos (en fuciones de la configuracion)
            'pero tambien puede haber columnas/entidades en otras formas, no lo borramos .. As que solo borramos el VINCULO en la anexa
            'y sus propiedades en formulario_tab_PA .. Los campos, calculos, listas se borraran desde las formas origenes .. Disponemos de Referencia's explicitas
            If Not intransaction Then
                Call Me.BaseDatos.BeginTransaction()
            End If

            ' Only the annex row for this form and block is removed.
            Dim q As _Comunes.cQueryGen = Me.BaseDatos.NewQueryGenerator
            q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Delete
            q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXATAB
            q.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.IsAnd
            q.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("CATALOGFORMULARIODESIGNER=" & cUtilCadena.SQL(Me.MiFormulario.Nombre, True, -1)))
            q.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("CATALOGFORMULARIOTAB=" & Me.Id))
            q.DbgTipo = CDebugItem.eTipoCodigo.Evento
            q.DbgInfo = Me.DbgInfo("Delete_TABLAANEXATAB", "CATALOGFORMULARIODESIGNER=" & cUtilCadena.SQL(Me.MiFormulario.Nombre, True, -1), "CATALOGFORMULARIOTAB=" & Me.Id)
            q.Build_And_Execute_Delete()

            q = Me.BaseDatos.NewQueryGenerator
            q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Delete
            q.Table = MiCom.DataModel.CATALOGFORMULARIOTAB_PA
            ' Advanced property rows are matched by TABID.
            q.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("TABID=" & Me.Id))
            q.DbgTipo = CDebugItem.eTipoCodigo.Evento
            q.DbgInfo = Me.DbgInfo("Delete_TAB_PA", Me.MiFormulario.Nombre, "id=" & Me.Id)
            q.Build_And_Execute_Delete()

            'BORRADO CALCULOS al borrar un TAB 
            q = Me.BaseDatos.NewQueryGenerator
            ' Calculations are selected through the key "^" followed by the Id, for every event
            ' type.
            cSQLDesigner.DeleteCalculo(Me.MiCom, q, Me.MiFormulario.Nombre, "^" & Me.Id, cFormularioEventoCampo.eTipoEventoCampo.Todos)
            q.Build_And_Execute_Delete()


            ' The block row itself is deleted last.
            q = Me.BaseDatos.NewQueryGenerator
            q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Delete
            q.Table = MiCom.DataModel.CATALOGFORMULARIOTAB '"CATALOGFORMULARIOTAB"
            q.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("id=" & Me.Id))
            q.DbgTipo = CDebugItem.eTipoCodigo.Evento
            q.DbgInfo = Me.DbgInfo("Delete_TAB", Me.MiFormulario.Nombre, "id=" & Me.Id)
            q.Build_And_Execute_Delete()

            If Not intransaction Then
                Call Me.BaseDatos.CommitTransaction()
            End If
            Return True
        Catch ex As Exception
            If Not intransaction Then
                Call Me.BaseDatos.rollbacktransaction()
            End If
            TrataError(ex, "DELETE", "", False)

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Dispatches on PA_Responsive like Insert. Returns False when the chosen update fails.
    ''' </summary>
    Public Overridable Function Update(ByVal InTransaction As Boolean) As Boolean
        If Me.MiFormulario.PA_Responsive Then
            Return Update_RESP(InTransaction)
        Else
            Return Update_PA(InTransaction)
        End If
    End Function
    ''' <summary>
    ''' Joins the stored and calculated classes with a space and trims the result. "panel" with ""
    ''' gives "panel", and "panel" with "oculto" gives "panel oculto".
    ''' </summary>
    Public Overridable ReadOnly Property CssClass() As String
        Get
            Return (pCssClass & " " & pCssClassXCalculo).Trim()
        End Get
    End Property

    ''' <summary>
    ''' Nothing is stored as an empty string, so CssClass never joins with Nothing.
    ''' </summary>
    Public Overridable Property CssClassXCalculo() As String
        Get
            Return Me.pCssClassXCalculo
        End Get
        Set(ByVal value As String)
            Me.pCssClassXCalculo = IIf(value Is Nothing, String.Empty, value)
        End Set
    End Property



    ''' <summary>
    ''' Title, CSS and TIPO go to the block row. ORDEN is kept only in the annex row for this
    ''' form and block. Rolls back only a transaction opened here.
    ''' </summary>
    Public Overridable Function Update_PA(ByVal InTransaction As Boolean) As Boolean
        Try
            If Not InTransaction Then

                Call Me.BaseDatos.BeginTransaction()
            End If
            ' Built here but written only to the annex row below.
            Dim p1 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PORDEN", Me.Orden, _Comunes.cQueryGen.eTipoDato.Entero, "ORDEN")
            Dim p4 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PTITULO", Me.pTitulo, _Comunes.cQueryGen.eTipoDato.Texto, "TITULO")
            Dim p5 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PCSS", Me.pCssClass, _Comunes.cQueryGen.eTipoDato.Texto, "CSSCLASS")
            Dim p6 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PTIPO", CInt(Me.Tipo), _Comunes.cQueryGen.eTipoDato.Entero, "TIPO")


            'Metemos la cabecera en el formulario
            Dim q As _Comunes.cQueryGen = Me.BaseDatos.NewQueryGenerator
            q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Update
            q.Table = MiCom.DataModel.CATALOGFORMULARIOTAB ' "CATALOGFORMULARIOTAB"

            q.Values.Add(p4)
            q.Values.Add(p5)
            q.Values.Add(p6)
            ' The block row is matched by its Id, which must therefore be the database ID and not
            ' a temporary name.
            q.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("id=" & Me.Id))
            q.DbgTipo = CDebugItem.eTipoCodigo.Evento
            q.DbgInfo = Me.DbgInfo("Update", Me.MiFormulario.Nombre)
            q.Build_And_Execute_Update()

            'Metemos los datos propios del TAB en la tabla anexa CF_DESIGNER_TAB_ANEXA
            q = Me.BaseDatos.NewQueryGenerator
            q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Update
            q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXATAB ' "CATALOGFORMULARIO_DESIGNER_TAB_ANEXA"
            q.Values.Add(p1)
            q.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.IsAnd
            ' The stored form name is compared in lower case against the lower-cased, trimmed
            ' name, which is the form Insert_PA writes.
            q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpColToLower("CATALOGFORMULARIODESIGNER"), _Comunes.cQueryGen.eTipoCond.EqualTo, q.AddParam(New _Comunes.cQueryGen.cParam("NBF", Me.MiFormulario.Nombre.ToLower.Trim(), _Comunes.cQueryGen.eTipoDato.Texto))))
            q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("CATALOGFORMULARIOTAB"), _Comunes.cQueryGen.eTipoCond.EqualTo, q.AddParam(New _Comunes.cQueryGen.cParam("PID", CInt(Me.Id), _Comunes.cQueryGen.eTipoDato.Entero))))

            q.DbgTipo = CDebugItem.eTipoCodigo.Evento
            q.DbgInfo = Me.DbgInfo("Update", Me.MiFormulario.Nombre)
            q.Build_And_Execute_Update()


            If Not InTransaction Then
                Call Me.BaseDatos.CommitTransaction()
            End If
            Return True
        Catch ex As Exception
            If Not InTransaction Then
                Call Me.BaseDatos.rollbacktransaction()
            End If
            TrataError(ex, "Update", "", False)
            Return False
        End Try
    End Function
    Public Overridable Function Update_RESP(ByVal InTransaction As Boolean) As Boolean
        Try
            ' A block that names itself as its own container is refused. For example, Id "42" with
            ' idBloqueContenedor "42" returns False and writes nothing.
            If Me.Id = Me.idBloqueContenedor Then
                Return False
            End If
            If Not InTransaction Then

                Call Me.BaseDatos.BeginTransaction()
            End If
            'RESPONSIVE: ahora la tabla de camposdelTab tiene este campo pequeño
            'esta tabla se usa para form y para bloque
            'y en Bloque es un tab virtual, el cual necesita el ID del FORM padre (=formulario), por este motivo ponemos este dato aquí 

            Dim p0 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PORDEN", Me.Orden, _Comunes.cQueryGen.eTipoDato.Entero, "RORDEN")
            ' The responsive update rewrites every layout column: order, width, first-in-line,
            ' parent and form.
            Dim p8 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PNCOL", Me.ncol.NcolLg, _Comunes.cQueryGen.eTipoDato.Entero, "NCOL")
            Dim p88 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PPRIEL", IIf(Me.primeroenlinea, 1, 0), _Comunes.cQueryGen.eTipoDato.Entero, "PRIMEROENLINEA")
            Dim p9 As _Comunes.cQueryGen.cParam2Insert = Nothing
            ' Same NULL-or-CInt rule for PADRE as in Insert_RESP.
            If cUtilCadena.IsNull(Me.idBloqueContenedor) Then
                p9 = New _Comunes.cQueryGen.cParam2Insert_Expr(New _Comunes.cQueryGen.cExpNull, "PADRE")

            Else
                p9 = New _Comunes.cQueryGen.cParam2Insert("PPID", CInt(Me.idBloqueContenedor), _Comunes.cQueryGen.eTipoDato.Entero, "PADRE")
            End If

            Dim p4 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PTITULO", Me.pTitulo, _Comunes.cQueryGen.eTipoDato.Texto, "TITULO")
            Dim p5 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PCSS", Me.pCssClass, _Comunes.cQueryGen.eTipoDato.Texto, "CSSCLASS")
            Dim p6 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PTIPO", CInt(Me.Tipo), _Comunes.cQueryGen.eTipoDato.Entero, "TIPO")
            Dim p7 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PFORM", Me.MiFormulario.Nombre.ToLower.Trim(), _Comunes.cQueryGen.eTipoDato.Texto, "RFORMULARIO")


            'Metemos la cabecera en el formulario
            Dim q As _Comunes.cQueryGen = Me.BaseDatos.NewQueryGenerator
            q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Update
            q.Table = MiCom.DataModel.CATALOGFORMULARIOTAB ' "CATALOGFORMULARIOTAB"

            q.Values.Add(p4)
            q.Values.Add(p5)
            q.Values.Add(p6)
            q.Values.Add(p88)
            q.Values.Add(p0)
            q.Values.Add(p8)
            q.Values.Add(p9)
            q.Values.Add(p7)
            q.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("id=" & Me.Id))
            q.DbgTipo = CDebugItem.eTipoCodigo.Evento
            q.DbgInfo = Me.DbgInfo("Update", Me.MiFormulario.Nombre)
            q.Build_And_Execute_Update()


            ' As in the insert, only a Tab updates its annex ORDEN, matched by form name and block
            ' ID.
            If Tipo = eTipoBloque.Tab Then
                Dim p00 As _Comunes.cQueryGen.cParam2Insert = New _Comunes.cQueryGen.cParam2Insert("PORDEN", Me.Orden, _Comunes.cQueryGen.eTipoDato.Entero, "ORDEN")
                Dim p10 As _Comunes.cQueryGen.cParam = New _Comunes.cQueryGen.cParam("PIDBQ", CInt(Me.Id), _Comunes.cQueryGen.eTipoDato.Entero)
                Dim p11 As _Comunes.cQueryGen.cParam = New _Comunes.cQueryGen.cParam("PCFD", Me.MiFormulario.Nombre.ToLower.Trim(), _Comunes.cQueryGen.eTipoDato.Texto)


                q = Me.BaseDatos.NewQueryGenerator
                q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Update
                q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXATAB ' "CATALOGFORMULARIO_DESIGNER_TAB_ANEXA"
                q.Values.Add(p00)
                q.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.IsAnd
                q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpColToLower("CATALOGFORMULARIODESIGNER"), _Comunes.cQueryGen.eTipoCond.EqualTo, q.AddParam(p11)))
                q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("CATALOGFORMULARIOTAB", _Comunes.cQueryGen.eTipoCond.EqualTo, q.AddParam(p10)))
                q.DbgTipo = CDebugItem.eTipoCodigo.Evento
                q.DbgInfo = Me.DbgInfo("Update", Me.MiFormulario.Nombre)
                q.Build_And_Execute_Update()
            End If


            If Not InTransaction Then
                Call Me.BaseDatos.CommitTransaction()
            End If
            Return True
        Catch ex As Exception
            If Not InTransaction Then
                Call Me.BaseDatos.rollbacktransaction()
            End If
            TrataError(ex, "Update", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Switches the block to a new Id and keeps the keyed collections consistent. Children are
    ''' pointed at the new Id, and the entry in the parent's BloquesHijos and in the form's Bloques
    ''' is re-added under the new key just before the old one and the old key is dropped, so its
    ''' position is kept.
    ''' </summary>
    Protected Function CambioDeId(ByVal NewId As String) As Boolean
        Dim OldId As String = Me.Id

        If NewId = OldId Then
            Return True
        End If
        ' Without a form nothing changes, not even pId.
        If Me.MiFormulario Is Nothing Then Return False
        Me.pId = NewId
        ' Child blocks learn the new Id, so their next responsive save writes the new PADRE.
        For Each aBloque As cCatalogFormularioBloque In Me.BloquesHijos
            aBloque.idBloqueContenedor = Me.Id
        Next
        If Me.Bloquecontenedor IsNot Nothing Then
            ' The swap runs only when the old key exists and the new one does not, so a repeated
            ' call cannot duplicate the entry.
            If Me.Bloquecontenedor.BloquesHijos.Contains(OldId) And Not Me.Bloquecontenedor.BloquesHijos.Contains(NewId) Then
                Me.Bloquecontenedor.BloquesHijos.Add(Me, NewId, OldId)
                Me.Bloquecontenedor.BloquesHijos.Remove(OldId)
            End If
        End If
        If Me.MiFormulario.Bloques.Contains(OldId) And Not Me.MiFormulario.Bloques.Contains(NewId) Then
            Me.MiFormulario.Bloques.Add(Me, NewId, OldId)
            Me.MiFormulario.Bloques.Remove(OldId)
        End If
    End Function
    ''' <summary>
    ''' Adds a field under its Nombre and ties it to this block and form. In ControlesOrdenados it
    ''' is either placed by its current Orden (Ordenar) or appended, in which case Orden is
    ''' rewritten to its 1-based position.
    ''' </summary>
    Public Sub AddCampo(ByRef aCampo As cCatalogProcesoCampo, Optional ByVal Ordenar As Boolean = False)
        Try
            If Not Me.Campos.Contains(aCampo.Nombre) Then
                Me.Campos.Add(aCampo, aCampo.Nombre)
            End If

            aCampo.MiTabBloqueContenedor = Me
            aCampo.MiFormulario = Me.MiFormulario
            ' A field already in the ordered list keeps its place and Orden, even though the
            ' container links above were refreshed.
            If Not Me.ControlesOrdenados.Contains("C*" & aCampo.Nombre) Then
                If Ordenar Then
                    AddEnOrden(aCampo, "C*" & aCampo.Nombre, aCampo.Orden)
                Else
                    Me.ControlesOrdenados.Add(aCampo, "C*" & aCampo.Nombre)
                    aCampo.Orden = Me.ControlesOrdenados.Count()
                End If
            End If

        Catch ex As Exception
            TrataError(ex, "AddCampo", "", False)
        End Try
    End Sub
    ''' <summary>
    ''' Adds a design element under its Id. Container links are set only on first addition, and
    ''' IdFormularioTab only when MiTab finds a tab. The element is also registered in the form's
    ''' own ElementosDiseno.
    ''' </summary>
    Public Sub AddED(ByRef aED As cCatalogFormularioElementoDiseno, Optional ByVal Ordenar As Boolean = False)
        Try
            If Not Me.ElementosDiseno.Contains(aED.Id) Then
                Me.ElementosDiseno.Add(aED, aED.Id)
                ' When no tab is found, both IdFormularioTab and MiTabBloqueContenedor keep their
                ' earlier values.
                If Not Me.MiTab Is Nothing Then
                    aED.IdFormularioTab = Me.MiTab.Id
                    aED.MiTabBloqueContenedor = Me
                End If

                aED.MiFormularioContenedor = Me.MiFormulario
                aED.NombreFormulario = Me.MiFormulario.Nombre
            End If
            If Not Me.ControlesOrdenados.Contains("E*" & aED.Id) Then
                If Ordenar Then
                    AddEnOrden(aED, "E*" & aED.Id, aED.Orden)
                Else
                    Me.ControlesOrdenados.Add(aED, "E*" & aED.Id)
                    aED.Orden = Me.ControlesOrdenados.Count()
                End If
            End If
            ' Registered with the form even when it was already in this block, so the form's list
            ' catches up.
            If Not Me.MiFormulario.ElementosDiseno.Contains(aED.Id) Then
                Me.MiFormulario.ElementosDiseno.Add(aED, aED.Id)
            End If
        Catch ex As Exception
            TrataError(ex, "AddEd", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a child block once, keeping BloquesHijos in Orden, then links it to this block and form
    ''' and puts it in the ordered list. A block already present under its Id is left unchanged.
    ''' </summary>
    Public Sub AddBloqueHijo(ByRef aBloque As cCatalogFormularioBloque, Optional ByVal Ordenar As Boolean = False)
        Try
            Dim iOrden As Object = Nothing
            If Not Me.BloquesHijos.Contains(aBloque.Id) Then
                ' Finds the first existing child with a strictly greater Orden. With children at
                ' 1, 3 and 5, a new block with Orden 3 lands before the 5, at index 3. Equal
                ' orders go after, and no match appends.
                For i As Integer = 1 To Me.BloquesHijos.Count()
                    Dim aBloque2 As cCatalogFormularioBloque = CType(Me.BloquesHijos(i), cCatalogFormularioBloque)
                    If aBloque2.Orden > aBloque.Orden Then
                        iOrden = i
                        Exit For
                    End If
                Next
                ' iOrden stays Nothing when no later child exists, and Collection.Add then
                ' appends.
                Me.BloquesHijos.Add(aBloque, aBloque.Id, iOrden)
                aBloque.idBloqueContenedor = Me.Id
                aBloque.Bloquecontenedor = Me
                aBloque.MiFormulario = Me.MiFormulario
                If Not Me.ControlesOrdenados.Contains("B*" & aBloque.Id) Then
                    If Ordenar Then
                        AddEnOrden(aBloque, "B*" & aBloque.Id, aBloque.Orden)
                    Else
                        Me.ControlesOrdenados.Add(aBloque, "B*" & aBloque.Id)
                        ' Appending rewrites Orden to the position in ControlesOrdenados, which
                        ' can differ from the Orden used for BloquesHijos a few lines above.
                        aBloque.Orden = Me.ControlesOrdenados.Count()
                    End If
                End If
            End If
        Catch ex As Exception
            TrataError(ex, "AddCampo", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts an element before the first entry with a strictly greater Orden. Entries with orders
    ''' 1, 2, 2 and 4 receiving order 2 put it before the 4, at 1-based index 4, and nothing greater
    ''' appends. The index matches the 1-based Before argument of Collection.Add.
    ''' </summary>
    Protected Sub AddEnOrden(ByVal aElement As Object, ByVal aId As String, ByVal aOrden As Integer)
        Dim aIndice As Integer = 0
        For Each objElem As Object In ControlesOrdenados
            aIndice = aIndice + 1
            Dim objElemOrden As Integer = 0
            If TypeOf objElem Is cCatalogProcesoCampo Then
                objElemOrden = CType(objElem, cCatalogProcesoCampo).Orden
            ElseIf TypeOf objElem Is cCatalogFormularioElementoDiseno Then
                objElemOrden = CType(objElem, cCatalogFormularioElementoDiseno).Orden
            ElseIf TypeOf objElem Is cCatalogFormularioBloque Then
                objElemOrden = CType(objElem, cCatalogFormularioBloque).Orden
            Else
                ' An entry of any other type stops the method without adding the element.
                Exit Sub
            End If
            ' The list is changed only right before leaving, so the For Each does not continue
            ' over a modified collection.
            If aOrden < objElemOrden Then
                ControlesOrdenados.Add(aElement, aId, aIndice)
                Exit Sub
            End If
        Next
        ControlesOrdenados.Add(aElement, aId)
    End Sub

    ''' <summary>
    ''' Climbs container links to the top. In this class it always ends in Nothing; only an override
    ''' further up returns a tab.
    ''' </summary>
    Public Overridable ReadOnly Property TabContenedor() As cCatalogFormularioTab
        Get
            If Me.Bloquecontenedor IsNot Nothing Then
                Return Me.Bloquecontenedor.TabContenedor()
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Gives the direct container's Id, which is a block and not necessarily a tab.
    ''' </summary>
    Public Overridable ReadOnly Property IDTabContenedor() As String
        Get
            If Me.Bloquecontenedor Is Nothing Then
                Return String.Empty
            Else
                Return Me.Bloquecontenedor.Id
            End If
        End Get
    End Property
    ''' <summary>
    ''' Flattens the ordered list depth-first. Nested blocks are replaced by their own contents in
    ''' place, the block objects themselves are left out, and an item already collected is not added
    ''' twice.
    ''' </summary>
    Public Overridable ReadOnly Property TodosLosControlesHijosOrdenados() As ArrayList
        Get
            Dim TodosLosControles As New ArrayList
            For Each objOrdenado As Object In ControlesOrdenados
                If TypeOf (objOrdenado) Is cCatalogFormularioBloque Then
                    Dim aBloque As cCatalogFormularioBloque = objOrdenado
                    For Each aVar As Object In aBloque.TodosLosControlesHijosOrdenados
                        If Not TodosLosControles.Contains(aVar) Then
                            TodosLosControles.Add(aVar)
                        End If
                    Next
                Else
                    If Not TodosLosControles.Contains(objOrdenado) Then
                        TodosLosControles.Add(objOrdenado)
                    End If
                End If
            Next
            Return TodosLosControles
        End Get
    End Property

    ''' <summary>
    ''' Depth-first search in list order for a field by column name, ignoring case and surrounding
    ''' spaces. A nested block is searched at its position, and its first hit wins. Nothing as input
    ''' returns Nothing.
    ''' </summary>
    Public Overridable Function BuscarCampoXNBColumn(ByVal NbColumn As String) As cCatalogProcesoCampo
        If NbColumn Is Nothing Then Return Nothing
        NbColumn = NbColumn.ToLower.Trim()
        For Each aElem In Me.ControlesOrdenados
            If TypeOf (aElem) Is cCatalogFormularioBloque Then
                Dim aCampoEncontrado As cCatalogProcesoCampo = CType(aElem, cCatalogFormularioBloque).BuscarCampoXNBColumn(NbColumn)
                If aCampoEncontrado IsNot Nothing Then
                    Return aCampoEncontrado
                End If
            ElseIf TypeOf (aElem) Is cCatalogProcesoCampo AndAlso CType(aElem, cCatalogProcesoCampo).ColumnName.ToLower.Trim() = NbColumn.ToLower.Trim() Then
                Return CType(aElem, cCatalogProcesoCampo)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Moves every child into the container with ordered insertion. Bloquecontenedor must be set
    ''' whenever there are children, since each branch calls it. The children stay in this block's
    ''' collections as well.
    ''' </summary>
    Public Overridable Function ReasignarAlPadre() As Boolean
        For Each aElem In Me.ControlesOrdenados
            If TypeOf (aElem) Is cCatalogFormularioBloque Then
                Me.Bloquecontenedor.AddBloqueHijo(aElem, True)
            ElseIf TypeOf (aElem) Is cCatalogFormularioElementoDiseno Then
                Me.Bloquecontenedor.AddED(aElem, True)
            ElseIf TypeOf (aElem) Is cCatalogProcesoCampo Then
                Me.Bloquecontenedor.AddCampo(aElem, True)
            End If
        Next
    End Function

    ''' <summary>
    ''' Applies a designer change to the in-memory block only. The database side is handled by the
    ''' ModificarPropiedad_* methods.
    ''' </summary>
    Protected Overrides Sub ActualizarEnMemoria(ByVal P As cPropiedad)
        Select Case P.Nombre.ToUpper
            Case "CFDBQT_CSSCLASS"
                Me.SetCssClass = P.Valor
            Case "CFDBQT_TITULO"
                Me.SetTitulo = P.Valor
                ' The text registered is Titulo, which is the calculated title when one is set and
                ' otherwise the title just stored.
                cSQLDesigner.InsertSysCadena(Me.MiCom.BaseDatos, Me.Titulo, Me.Id)
            Case "CFDBQT_CALC_LOAD"
                If Me.Calculo_OnLoad IsNot Nothing Then Me.Calculo_OnLoad.StrCalculo = P.Valor
        End Select


    End Sub
End Class
