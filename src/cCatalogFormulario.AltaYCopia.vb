' Creates, deletes and copies a form definition stored in database tables, renumbers its tabs,
' adds validator and conditional helpers, and defines an always-loaded empty placeholder subclass.
' Insert writes the form's main row, and Delete removes child fields, design elements, blocks and
' tabs before the form's own rows in several tables. CreateForm saves a new form and then calls
' AddNewTab to give it a first tab holding one 12-column block. CopiarFormularioDesde checks that
' both forms share a render mode, then copies tabs, loose fields and loose design elements inside
' one transaction. Insert and Delete open and commit a transaction only when the caller says none
' is open, but they roll back on any exception.
Imports _Comunes
Imports _Comunes.cUtilCadena

Partial Public Class cCatalogFormulario
  Inherits cCatalogComponentePlan

  ''' <summary>
  ''' Form copying works only for Responsive. PosicionesAbsolutas makes CopiarFormularioDesde return
  ''' False with a message.
  ''' </summary>
  Public Enum eModoRenderizacion
    PosicionesAbsolutas = 0
    Responsive = 1
  End Enum

  Public Enum eEstiloTabs
    Estilo_TabsJS = 0
    Estilo_Arbol = 1
    Estilo_Lista = 2
    Estilo_TabsEnColumnas = 3
    Estilo_ColumnasEditables = 4
    Estilo_TabsNET = 5
    Estilo_Lista_Continua = 6
    Estilo_Persiana_TodosVisibles = 7
    Estilo_Persiana_SoloUnovisible = 8
    Estilo_Kanban = 9
    sxNeutro = 10
  End Enum

  Public Enum eModoCalculo
    ModoCalculo_Automatico = 0
    ModoCalculo_Manual = 1
    ModoCalculo_Multicalculo = 2
  End Enum


  ''' <summary>
  ''' Each alias below shares the numeric value of one of the four phases. A comparison or Select
  ''' Case therefore cannot tell an alias from its phase, so Cargado equals Fase3_CargaDeEstructura.
  ''' </summary>
  Public Enum eEstadoDeCargaDelFormulario
    Fase1_Vacio = 0
    Fase2_CargaElemental = 1
    Fase3_CargaDeEstructura = 2
    Fase4_CargaDeDatos = 3
    ' Other names the callers give to the same phases.
    Fase0_NoCargado = Fase1_Vacio
    Fase1_Cargada = Fase2_CargaElemental
    Sin_definir_datos = Fase2_CargaElemental
    ContruyendoDatos = Fase2_CargaElemental
    LeyendoPlantillaOriginal = Fase3_CargaDeEstructura
    Estructura = Fase3_CargaDeEstructura
    Estructura_Cargada = Fase3_CargaDeEstructura
    Cargado = Fase3_CargaDeEstructura
    Datos = Fase4_CargaDeDatos
    Datos_Cargados = Fase4_CargaDeDatos
    DatosLeidosDesdeBbDD = Fase4_CargaDeDatos
    Rellenados_Valores = Fase4_CargaDeDatos
    Fase3_CamposListadosCargados = Fase4_CargaDeDatos
    RelanzandoQueryYMontandoRegistros = Fase4_CargaDeDatos
    formularioAbiertoCon1RegistroActualizable = Fase4_CargaDeDatos
  End Enum

  ''' <summary>
  ''' Renumbers tabs 0, 1, 2… in collection order and saves only the tabs whose Orden changes. For
  ''' example, orders 0, 2, 5 become 0, 1, 2, and only the second and third tabs are saved. Saves
  ''' already made stay in place if a later one fails.
  ''' </summary>
  Public Sub ReordenarTabs()
    Try
      Dim i As Integer = 0
      Dim vTab As cCatalogFormularioTab
      For Each vTab In Tabs
        If vTab.Orden <> i Then
          vTab.Orden = i
          vTab.Save(False, False)
        End If
        i += 1
      Next
    Catch ex As Exception
      TrataError(ex, "ReordenarTabs(" & Nombre & ")")
    End Try

  End Sub

  ''' <summary>
  ''' Writes the single main row for this form: its name, data table, key column, default column
  ''' count and external title. Returns Nombre on success and an empty string on failure.
  ''' </summary>
  Public Overridable Function Insert(InTransaction As Boolean) As String
    Try
      If Not InTransaction Then BaseDatos.BeginTransaction()
      Dim c1aP As New _Comunes.cQueryGen.cParam2Insert("PCFD", Nombre, cQueryGen.eTipoDato.szCadena, "CATALOGFORMULARIODESIGNER") 'identificador del formulario"
      Dim c2aP As New _Comunes.cQueryGen.cParam2Insert("PTABLA", TablaDatos, cQueryGen.eTipoDato.szCadena, "TABLAANEXA") 'Nombre de la tabla raiz del formulario
      Dim c3aP As New _Comunes.cQueryGen.cParam2Insert("PID", NbCampoID, cQueryGen.eTipoDato.szCadena, "NBCAMPOID") 'Nombre de la columna clave de la tabla principal
      Dim c4aP As New _Comunes.cQueryGen.cParam2Insert("PNCOL", NCOL_Defvalue, cQueryGen.eTipoDato.Entero, "NCOL")
      Dim c5aP As New _Comunes.cQueryGen.cParam2Insert("PEXT", Titulo, cQueryGen.eTipoDato.szCadena, "NOMBREEXTERNO")
      Dim Q As _Comunes.cQueryGen = BaseDatos.NewQueryGenerator

      Q.TipoOperacion = cQueryGen.eTipoOperacion.insert
      Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA
      Q.Values.Add(c1aP)
      Q.Values.Add(c2aP)
      Q.Values.Add(c3aP)
      Q.Values.Add(c4aP)
      Q.Values.Add(c5aP)
      Q.DbgTipo = CDebugItem.eTipoCodigo.springrs
      Q.DbgInfo = DbgInfo("INSERT_FORM_RESP", Nombre)

      Q.Build_And_Execute_Insert()

      ' A title that starts with the language indicator is also registered as a system string
      ' under the form name, inside the same transaction.
      If Titulo.StartsWith(cUtilCaracteresEspeciales.INDICADOR_IDIOMA) Then cSQLDesigner.InsertSysCadena(BaseDatos, Titulo, Nombre)
      If Not InTransaction Then BaseDatos.CommitTransaction()
      Return Nombre
    Catch ex As Exception
      ' The rollback runs even when the caller owns the transaction, so a failure here also undoes
      ' the caller's earlier work.
      BaseDatos.rollbacktransaction()
      TrataError(ex, "INSERT_FORM_RESP")
      Return String.Empty
    End Try
  End Function

  ''' <summary>
  ''' Deletes children first: fields, design elements, blocks and tabs, each with True so that it
  ''' joins this transaction. Then it deletes calculations, PA rows, conditionals, validators, the
  ''' main row and the XML schema file row. Returns False and rolls back on the first exception.
  ''' </summary>
  Public Overridable Function Delete(intransaction As Boolean) As Boolean
    Dim Q As _Comunes.cQueryGen
    Try
      If Not intransaction Then BaseDatos.BeginTransaction()
      For Each c As cCatalogProcesoCampo In CamposFormulario
        c.Delete(True)
      Next
      For Each c As cCatalogFormularioElementoDiseno In ElementosDiseno
        c.Delete(True)
      Next
      For Each b As cCatalogFormularioBloque In Bloques
        b.Delete(True)
      Next

      For Each t As cCatalogFormularioTab In Me.Tabs
        t.Delete(True)
      Next


      Q = BaseDatos.NewQueryGenerator
      cSQLDesigner.DeleteCalculo(MiCom, Q, Nombre, Nombre, cFormularioEventoCampo.eTipoEventoCampo.Todos)
      Q.Build_And_Execute_Delete()

      'TABLAANEXA_PA
      Q = BaseDatos.NewQueryGenerator
      Q.TipoOperacion = cQueryGen.eTipoOperacion.delete
      Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA_PA
      ' The stored key is matched against the name lowercased and trimmed.
      Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CATALOGFORMULARIODESIGNER=" & SQL(Nombre.ToLower().Trim(), True, -1)))
      Q.DbgTipo = CDebugItem.eTipoCodigo.springrs
      Q.DbgInfo = DbgInfo("DELETE_FORM_PA ", Nombre)
      Q.Build_And_Execute_Delete()


      Q = BaseDatos.NewQueryGenerator
      Q.TipoOperacion = cQueryGen.eTipoOperacion.delete
      Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERCONDICIONAL
      Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CATALOGFORMULARIODESIGNER=" & SQL(Nombre.ToLower().Trim(), True, -1)))
      Q.DbgTipo = CDebugItem.eTipoCodigo.springrs
      Q.DbgInfo = DbgInfo("DELETE_FORM_COND ", Nombre)
      Q.Build_And_Execute_Delete()


      Q = BaseDatos.NewQueryGenerator
      Q.TipoOperacion = cQueryGen.eTipoOperacion.delete
      Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERVALIDADOR
      Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CATALOGFORMULARIODESIGNER=" & SQL(Nombre.ToLower().Trim(), True, -1)))
      Q.DbgTipo = CDebugItem.eTipoCodigo.springrs
      Q.DbgInfo = DbgInfo("DELETE_FORM_VAL ", Nombre)
      Q.Build_And_Execute_Delete()


      'TABLAANEXA
      Q = BaseDatos.NewQueryGenerator
      Q.TipoOperacion = cQueryGen.eTipoOperacion.delete
      Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA
      Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CATALOGFORMULARIODESIGNER=" & SQL(Nombre.ToLower(), True, -1)))
      Q.DbgTipo = CDebugItem.eTipoCodigo.springrs
      Q.DbgInfo = DbgInfo("DELETE_FORM", Nombre)
      Q.Build_And_Execute_Delete()

      'INFORMES
      Q = BaseDatos.NewQueryGenerator
      Q.TipoOperacion = cQueryGen.eTipoOperacion.delete
      Q.Table = MiCom.DataModel.SYS_ESQUEMAXML_ARCHIVO
      ' The schema file row is found by the lowercased form name plus ".xml", so "ventas.ficha"
      ' matches "ventas.ficha.xml".
      Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("NOMBRE=" & SQL(Nombre.ToLower() & ".xml", True, -1)))
      Q.DbgTipo = CDebugItem.eTipoCodigo.springrs
      Q.DbgInfo = DbgInfo("DELETE_FORM_XML", Nombre)
      Q.Build_And_Execute_Delete()

      ' Block PA rows are removed separately only for forms that are not PA-responsive.
      If Not PA_Responsive Then
        cSQLDesigner.DeleteBloquesPA(MiCom, Nombre)
      End If


      If Not intransaction Then BaseDatos.CommitTransaction()
      Return True
    Catch ex As Exception
      BaseDatos.rollbacktransaction()
      TrataError(ex, "DELETE_FORM")
      Return False
    End Try
  End Function
#Region "Copiar Campos"
  ''' <summary>
  ''' PaForm and CalcForm act on the form itself, while PaCampo and CalcCampo are passed on for
  ''' tabs, fields and design elements. msjerror is cleared first, so any text in it on return comes
  ''' from this call.
  ''' </summary>
  Public Overridable Function CopiarFormularioDesde(ByRef FOrigen As cCatalogFormulario, PaForm As Boolean, CalcForm As Boolean, PaCampo As Boolean, CalcCampo As Boolean, ByRef msjerror As String) As Boolean

    Try
      msjerror = String.Empty
      If Modorenderizacion <> FOrigen.Modorenderizacion Then
        msjerror = MiCom.GetWord("¬Los formularios origen y destino están renderizados de diferente forma", Nothing)
        Return False
      End If

      Select Case Modorenderizacion
        Case eModoRenderizacion.Responsive
          ' Form-level properties and calculations are cloned before the content copy, which runs
          ' in its own transaction.
          If PaForm Then Me.ClonarPropiedadesDesde(FOrigen)
          If CalcForm Then Me.ClonarCalculosDesde(FOrigen)
          Return CopiarFormularioDesdeResponsive(FOrigen, CalcCampo, PaCampo, msjerror)
        Case eModoRenderizacion.PosicionesAbsolutas
          msjerror = MiCom.GetWord("¬Opcion no disponible", Nothing)
          Return False
      End Select

    Catch ex As Exception
      BaseDatos.rollbacktransaction()
      TrataError(ex, "CopiarFormularioDesde" & Modorenderizacion.ToString() & "(" & FOrigen.Nombre & "->" & Nombre & ")")
      Return False
    End Try
    ' Reached only when the render mode matches neither enum case.
    Return True
  End Function

  ''' <summary>
  ''' Appends the source's tabs, loose fields and loose design elements to this form, all within one
  ''' transaction that commits only if msjerror stays empty.
  ''' </summary>
  Private Function CopiarFormularioDesdeResponsive(ByRef FOrigen As cCatalogFormulario, conCalculo As Boolean, conPa As Boolean, ByRef msjerror As String) As Boolean
    Try
      ' Captured before the loop because pTabs grows inside it. With 3 existing tabs, source
      ' orders 0 and 1 become 3 and 4.
      Dim numTabsAtrasDeEstaEnAnteriores As Integer = Tabs.Count
      BaseDatos.BeginTransaction()
      For Each t As cCatalogFormularioTab In FOrigen.Tabs
        Dim newTab As cCatalogFormularioTab = t.Clonar(conCalculo, conPa, msjerror, Me)
        ' Offsets the source order by the tab count before copying so copied tabs sort after those
        ' already on this form.
        newTab.Orden = t.Orden + numTabsAtrasDeEstaEnAnteriores
        newTab.MiFormulario = Me
        pTabs.Add(newTab, newTab.Id, Nothing, Nothing)
        If conPa Then
          newTab.ClonarPropiedadesDesde(t)
        End If
        If conCalculo Then
          newTab.ClonarCalculosDesde(t)
        End If
        ' Stops copying tabs at the first clone error. The field and design-element loops still
        ' run, but the final check on msjerror rolls everything back.
        If cUtilCadena.IsNotNull(msjerror) Then Exit For
      Next

      For Each ocampo As cCatalogProcesoCampo In FOrigen.CamposFormulario
        ' Only fields not inside a tab or block are copied here. A field whose name already exists
        ' on this form is skipped.
        If ocampo.MiTabBloqueContenedor Is Nothing AndAlso (Not Me.CamposFormulario.Contains(ocampo.Nombre)) Then
          Dim ncampo As cCatalogProcesoCampo = ocampo.clonar(False)
          ncampo.MiFormulario = Me
          ' The copy takes its column name as its ID before it is inserted.
          ncampo.setID = ncampo.ColumnName
          ncampo.Insert(True)
          If conPa Then
            ncampo.ClonarPropiedadesDesde(ocampo)
          End If
          If conCalculo Then
            ncampo.ClonarCalculosDesde(ocampo)
          End If
        End If
      Next

      For Each oED As cCatalogFormularioElementoDiseno In FOrigen.ElementosDiseno
        ' Only design elements without a tab or block container are copied. Unlike fields, there
        ' is no duplicate check.
        If oED.MiTabBloqueContenedor Is Nothing Then
          Dim nED As cCatalogFormularioElementoDiseno = oED.Clonar(oED.MiFormularioContenedor)
          nED.MiFormularioContenedor = Me
          nED.Insert(True)
          If conPa Then
            nED.ClonarPropiedadesDesde(oED)
          End If
          If conCalculo Then
            nED.ClonarCalculosDesde(oED)
          End If

        End If
      Next

      If cUtilCadena.IsNull(msjerror) Then
        BaseDatos.CommitTransaction()
        ' The save runs after the commit, so it is outside the copy transaction.
        Me.Save(msjerror, True, True)
        Return True
      Else
        BaseDatos.rollbacktransaction()
        Return False
      End If
    Catch ex As Exception
      BaseDatos.rollbacktransaction()
      ' The exception text is appended to any clone message already gathered.
      msjerror = msjerror & ex.Message
      Return False
    End Try

  End Function
#End Region

  ''' <summary>
  ''' Builds a tab with one 12-column block at order 1 and places the tab last by giving it Orden =
  ''' Tabs.Count. It saves the tab with its children in a transaction, then registers it in memory.
  ''' Returns Nothing on failure.
  ''' </summary>
  Public Function AddNewTab() As cCatalogFormularioTab
    Try
      Dim tab As New cCatalogFormularioTab(MiCom)
      Dim bloque As New cCatalogFormularioBloque(MiCom)
      bloque.Orden = 1
      bloque.ncol = New cNcol(12)
      bloque.MiFormulario = Me
      tab.Orden = Tabs.Count
      tab.ncol = New cNcol(12)
      tab.setID = String.Empty
      tab.MiFormulario = Me
      tab.AddBloqueHijo(bloque, False)
      BaseDatos.BeginTransaction()

      ' Saving comes before pAux_AddTab, so a failed save never leaves an unsaved tab in the
      ' in-memory list.
      tab.Save(True, True)
      pAux_AddTab(tab)
      BaseDatos.CommitTransaction()
      Return tab
    Catch ex As Exception
      TrataError(ex, "ADD_NEW_TAB")
      BaseDatos.rollbacktransaction()
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' The form name is "table.form" in lowercase, so "Clientes" and "Ficha" give "clientes.ficha".
  ''' The form is made responsive, saved, and given its first tab. msjerror is set only when an
  ''' exception occurs.
  ''' </summary>
  Public Shared Function CreateForm(aCom As cComunArea, NBTabla As String, NBForm As String, IDTabla As String, NBExt As String, ByRef msjerror As String) As cCatalogFormulario
    Try
      Dim nuevoForm As New cCatalogFormulario(aCom) With {.NbCampoID = IDTabla, .TablaDatos = NBTabla, .Nombre = NBTabla.ToLower() & "." & NBForm.ToLower(), .Titulo = NBExt}
      nuevoForm.CambiarPropiedadesParaResponsive(True, "rev2pa")
      Dim mensaje As String = MensajeNewForm
      nuevoForm.Save(mensaje, False, False)
      nuevoForm.AddNewTab()
      Return nuevoForm
    Catch ex As Exception
      msjerror = "ERROR: NO SE PUDO CREAR FORMULARIO"
      Return Nothing
    End Try
  End Function

#Region "Validador::condcicional APP"

  ''' <summary>
  ''' Writes Codigo into ColumnaCodigo for every row whose lowercased ColumnaId equals this form's
  ''' lowercased, trimmed name, passed as a parameter. Returns False on error.
  ''' </summary>
  Protected Function Update_Validador_O_Condicional(Tabla As String, ColumnaId As String, ColumnaCodigo As String, Codigo As String) As Boolean
    Try
      Dim oq As cQueryGen = NewQueryGen
      oq.Table = Tabla
      oq.TipoOperacion = cQueryGen.eTipoOperacion.update
      oq.Values.Add(New _Comunes.cQueryGen.cParam2Insert("COD", Codigo, cQueryGen.eTipoDato.szLargeCadena, ColumnaCodigo))
      Dim oParam As cQueryGen.cParam = oq.AddParam(New cQueryGen.cParam("pId", Me.Nombre.ToLower.Trim, cQueryGen.eTipoDato.szCadena))
      oq.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower(ColumnaId), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(oParam)))
      oq.DbgTipo = CDebugItem.eTipoCodigo.springrs
      oq.DbgInfo = DbgInfo("Update_Validador_O_Condicional", Nombre)
      oq.Build_And_Execute_Update()
      Return True
    Catch ex As Exception
      TrataError(ex.Message, "Update_Validador_O_Condicional")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Deletes rows matched the same way as in Update_Validador_O_Condicional, by lowercased id
  ''' column against the trimmed lowercase name.
  ''' </summary>
  Protected Function Delete_Validador_O_Condicional(Tabla As String, ColumnaId As String) As Boolean
    Try
      Dim oq As cQueryGen = NewQueryGen
      oq.Table = Tabla
      oq.TipoOperacion = cQueryGen.eTipoOperacion.delete
      Dim oParam As cQueryGen.cParam = oq.AddParam(New cQueryGen.cParam("pId", Me.Nombre.ToLower.Trim, cQueryGen.eTipoDato.szCadena))
      oq.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower(ColumnaId), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(oParam)))
      oq.DbgTipo = CDebugItem.eTipoCodigo.springrs
      oq.DbgInfo = DbgInfo("Delete_Validador_O_Condicional", Nombre)
      oq.Build_And_Execute_Delete()
      Return True
    Catch ex As Exception
      TrataError(ex.Message, "Delete_Validador_O_Condicional")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' True when at least one row matches the form name. An error also yields False, so False does
  ''' not prove the row is absent.
  ''' </summary>
  Protected Function Existe_Validador_O_Condicional(Tabla As String, ColumnaId As String) As Boolean
    Try
      Dim oq As cQueryGen = NewQueryGen
      oq.Table = Tabla
      oq.Columnas.Add(New cQueryGen.cExpCol(ColumnaId))
      oq.TipoOperacion = cQueryGen.eTipoOperacion.select
      Dim oParam As cQueryGen.cParam = oq.AddParam(New cQueryGen.cParam("pId", Me.Nombre.ToLower.Trim, cQueryGen.eTipoDato.szCadena))
      oq.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower(ColumnaId), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(oParam)))
      oq.DbgTipo = CDebugItem.eTipoCodigo.springrs
      oq.DbgInfo = DbgInfo("Existe_Validador_O_Condicional", Nombre)
      Return oq.Build_And_Execute_Select().Count > 0
    Catch ex As Exception
      TrataError(ex.Message, "Existe_Validador_O_Condicional")
      Return False
    End Try
  End Function
#End Region

  ''' <summary>
  ''' Does nothing unless Origen is a form. Otherwise it copies the validator and conditional table
  ''' properties when the source has them, then clones each other calculation with a non-empty
  ''' value, reassigns it to this form, marks it as new and saves it.
  ''' </summary>
  Public Overrides Sub ClonarCalculosDesde(Origen As cCatalogComponentePlan)
    Dim TP As cListaDePropiedades
    If TypeOf (Origen) Is cCatalogFormulario Then
      Dim CFOrigen As cCatalogFormulario = CType(Origen, cCatalogFormulario)
      TP = CFOrigen.Todas_Las_Propiedades_Posibles

      If Not CFOrigen.Validador Is Nothing Then
        Dim PC As cPropiedad_CFD_TABLA
        PC = CType(TP.Item("CFDT_VALIDADOR").Clonar(), cPropiedad_CFD_TABLA)
        ModificarPropiedad_CFD(PC)
      End If

      If cUtilCadena.IsNotNull(CFOrigen.FormularioCondicional_DynaForm) Then
        Dim PC As cPropiedad_CFD_TABLA
        PC = CType(TP.Item("CFDT_CONDICIONAL").Clonar(), cPropiedad_CFD_TABLA)
        ModificarPropiedad_CFD(PC)
      End If

      For Each Calculo As cPropiedad In TP("¬Calculos")
        ' Table-type properties are skipped in this loop because the validator and conditional
        ' ones are handled above.
        If Not TypeOf (Calculo) Is cPropiedad_CFD_TABLA Then
          If cUtilCadena.IsNotNull(Calculo.Valor) Then
            Dim PC As cPropiedad_CalculoFormulario = CType(Calculo.Clonar, cPropiedad_CalculoFormulario)
            PC.CatalogFormularioDesigner = Me.Nombre
            PC.Estado = eEstadoModificacion.Nuevo
            PC.Save(Me)
          End If
        End If
      Next

    End If
  End Sub
End Class

''' <summary>
''' A form that starts in the last load phase with empty collections, so code that iterates its
''' fields, tabs or calculations finds none instead of Nothing.
''' </summary>
<Serializable()>
Public Class cCatalogFormularioDePalo
  Inherits cCatalogFormulario

  Sub New(aCom As cComunArea)
    MyBase.New(aCom)
    ' Setting the final phase up front marks the form as already fully loaded.
    EstadoDecarga = eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos
    OmitirCargaDeDatos = True
    Nombre = "STATIC.vacio"
    TablaDatos = "STATIC"
    NbCampoID = "id"
    Titulo = String.Empty
    pSqlCamposVista_OLD = "SELECT STATIC.iD FROM STATIC " & _
        " WHERE STATIC.iD="

    IdRegistroDatos = String.Empty
    pCamposFormulario = New Collection
    pDatosFormulario = New Collection
    pCamposTipoFormulario = New Collection
    pElementosDiseno = New Collection
    pCamposYBotones = New ArrayList
    pTabs = New Collection
    pCalculos = New Collection

  End Sub
End Class
