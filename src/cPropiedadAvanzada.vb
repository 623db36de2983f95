#Region " Imports "
Imports _Evaluator
Imports _PWResources
Imports _Comunes
Imports _Comunes.cReDim
Imports _ComunesUi.cReDimDll.cRedimdll
Imports _Comunes.cReDim_cPropiedad
Imports _Comunes.Tipos
Imports _Comunes.cStrTools
Imports _Comunes.cVbTools
Imports _Comunes.cMarkup
Imports _Comunes.cTabla.cColumnas
Imports _BaseDeDatos
Imports WC = System.Web.UI.WebControls
#End Region

''' <summary>
''' An advanced setting of a designer item. It holds a plain value or a query script and is stored
''' in the settings table that matches its owner.
''' </summary>
<System.Serializable()> Public Class cPropiedadAvanzada
  Inherits cPropiedad

  'En el futuro, cuando cambiemos la tabla de PA, estos parámetros son los que debemos estudiaremos en este orden:   Tipo
  '                  ----  --------  -----------  -----------------------------------------------------------
  'LIPB,             Int,   CALCULADO,     False,   Indica como vamos a tratar las columnas o propiedades
  '                                               Como calculado, significa que debemos ir a esta misma tabla
  '                                               recuperar la instruccion SQL pasada por PAValor y es esta SQL
  '                                               lo que ejecutamos (en Sesion) para conseguir un valor activo y
  '                                               exclusivo para cada CAMPO,USUARIO en el formulario.
  '                                               (OJO)
  '                                                  Una forma de copiar PA a formularios de Proceso con PAs
  '                                                  (Recordar que sobre una columna coincidente si se hacia se
  '                                                  mantenian las PAs de la columna maestra!) que ya existieran
  '                                                  en el nivel campo podria ser via campo PAsDelSistema. Ese
  '                                                  campo contendria el conteo de las PAs del sistemas que el
  '                                                  campo no se ha definido, as OK, cualquier campo está listo
  '                                                  para recibir todas las PA del sistema que un Programmador
  '                                                  quiera ponerle sobre estos campos. Bueno despues habria que
  '                                                  decidir si hay un Procesos de movimiento para estas columnas
  '                                                  y con ellos estas PAs
  Public Tipo As eTipoEjecucionPropiedad = eTipoEjecucionPropiedad.SqlEjecucionXSesion 'Denota si el valor de la PA es un comando escalar qeue debe ejecutarse previo a llamar al UIobj,
  '                                                                                    'si es evaluar un evaluador, si es pasarse al propio Idx

  Public YaCalculado As Boolean = False  'Denota si la propiedad fue ya calculada como Sql escallar o bien evaluada su valor.

  Sub New(ByVal aProp As String)
    MyBase.New(aProp)
  End Sub
  ''' <summary>
  ''' The Int32 is cast to the enum without a range check, so an undefined number is kept as it is.
  ''' </summary>
  Sub New(ByVal aProp As String, ByVal aValor As String, ByVal aSQL As String, ByVal aTipo As Int32)
    Me.New(aProp, aValor, aSQL, CType(aTipo, eTipoEjecucionPropiedad))
  End Sub
  ''' <summary>
  ''' Builds a setting from a stored row: the value or the query text, plus how it is executed.
  ''' </summary>
  Sub New(ByVal aProp As String, ByVal aValor As String, ByVal aSQL As String, ByVal aTipo As eTipoEjecucionPropiedad)
    MyBase.New(aProp)
    ' Which of aValor or aSQL is kept depends on PropiedadSQL. This constructor never sets
    ' TipoValor, so only what the base constructor has set, or the "autocomplete_script" name,
    ' decides it.
    If PropiedadSQL Then
      ValorXDefecto = aSQL
    Else
      ValorXDefecto = aValor
    End If
    Me.Tipo = aTipo
  End Sub

  ''' <summary>
  ''' Only the name goes to the constructor. pclonar copies the remaining state onto the new
  ''' instance.
  ''' </summary>
  Public Overloads Overrides Function Clonar() As cPropiedad
    Return pclonar(New cPropiedadAvanzada(Me.Nombre))
  End Function

  ''' <summary>
  ''' Never returns Nothing. An unset value reads as an empty string.
  ''' </summary>
  Public Overrides ReadOnly Property Valor() As String
    Get
      If Me.pValor Is Nothing Then
        Return System.String.Empty
      End If

      Return Me.pValor
    End Get
  End Property
  ''' <summary>
  ''' Setting the raw value marks the setting as no longer the default.
  ''' </summary>
  Public Overrides WriteOnly Property ValorReal() As String
    Set(ByVal Value As String)
      Me.pValor = Value
      XDefecto = False
    End Set
  End Property

  Public Overrides ReadOnly Property isNull() As Boolean
    Get
      Return MyBase.isNull
    End Get
  End Property

  ''' <summary>
  ''' A setting counts as a query when its value type is Script, or when its name is exactly
  ''' "autocomplete_script" whatever its type. This decides which column Insert and Update write.
  ''' </summary>
  Public ReadOnly Property PropiedadSQL() As Boolean
    Get
      If TipoValor = eTipoValor.Script Then
        Return True
        'Esto no tiene sentido...
        'Aqui no nos podemos basar en una PA concreta, es un truco muy feo...
      ElseIf Nombre = "autocomplete_script" Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  Public Overrides WriteOnly Property ValorModificado() As String
    Set(ByVal Value As String)
      MyBase.ValorModificado = Value
      Dim OldValue As String = Me.pValor
    End Set
  End Property

  ''' <summary>
  ''' Tipo, YaCalculado and Estado are copied on top of the base copy. The cast throws
  ''' InvalidCastException if the base copy is not a cPropiedadAvanzada.
  ''' </summary>
  Protected Overrides Function pclonar(ByVal NewP As cPropiedad) As cPropiedad
    Dim aux As cPropiedadAvanzada
    aux = CType(MyBase.pclonar(NewP), cPropiedadAvanzada)
    aux.Tipo = Tipo
    aux.YaCalculado = YaCalculado
    aux.Estado = Me.Estado
    Return aux
  End Function
  '    < Helper Fcts >
  'A. Fcts. de creacion rapida de una Propiedad Predefinida

  Public Shared Function CrearPAXDefecto(ByVal Grupo As String, _
                        ByVal aNombre As String, _
                        ByVal aDefaultValue As String, _
                        ByVal aTipoValor As eTipoValor, _
                        ByVal aValorModificable As Boolean, _
                        ByVal aTitulo As String, _
                        ByVal aDescripcion As String, _
                        Optional ByVal aListaDeValores As SortedList(Of String, String) = Nothing, _
                        Optional ByVal Refrescar As Boolean = False _
              ) As cPropiedadAvanzada
    ' A predefined setting starts as a default (XDefecto True) and is stored as a PA. The combo
    ' value list is replaced only when one is given.
    Dim aux As New cPropiedadAvanzada(aNombre)
    aux.Grupo = Grupo
    aux.XDefecto = True
    aux.Titulo = aTitulo
    aux.Descripcion = aDescripcion
    aux.ValorXDefecto = aDefaultValue
    aux.TipoValor = aTipoValor
    aux.ModificableXDisenio = aValorModificable
    aux.TipoGuardado = eTipoGuardado.PA
    aux.FuerzaRefresco = Refrescar
    If aListaDeValores IsNot Nothing Then
      aux.ValoresParaCombo = aListaDeValores
    End If
    Return aux
  End Function

  'Esta fct. es la responsable de calcular el verdadero valor al que corresponde la PA para cada Objeto
  Public Overridable Function Calcular_Value_(ByVal aCom As cComunArea, Optional ByRef aAgenda As cAgenda = Nothing, Optional ByRef aCatProceso As cCatalogProceso = Nothing, Optional ByRef aFormulario As cCatalogFormulario = Nothing) As String
    'Exclusivo de propiedades avanzadas (cPropiedadAvanzada) o bien necesita obtenerse otra vez cada vez que se ejecuta 
    Return Valor
  End Function
  ' Para poder heredar de cPropiedad las llamadas a insert, update siempre, pero el que llama sabe que objeto de
  ' insert o update usar
  Public Overrides Function Update(ByVal O As Object) As Boolean
    ' O is late-bound. Its type picks the table and key column, and the row is matched on that key
    ' plus PROPIEDAD. An unsupported type returns False before any query runs.
    Try
      ' BaseDatos is resolved at run time. An object without it throws, and the Catch below
      ' handles that.
      Dim MyQG As cQueryGen = O.BaseDatos.NewQueryGenerator
      Dim MyCampo As String = String.Empty
      Dim PId As cQueryGen.cParam = Nothing
      ' Matches the PROPIEDAD column, so one row exists per owner and setting name.
      Dim PNb As cQueryGen.cParam = New cQueryGen.cParam("PP", Me.Nombre, cQueryGen.eTipoDato.nu_Texto_Corto)

      Dim PVal As cQueryGen.cParam2Insert = Nothing 'Valor
      Dim PSQL As cQueryGen.cParam2Insert = Nothing 'Consulta
      ' Por si Valor es NULL ó Script
      If Me.PropiedadSQL = True Then
        PVal = New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "VALOR")
        ' pValor is passed raw, not through Valor, so a Nothing value is not turned into an empty
        ' string here.
        PSQL = New cQueryGen.cParam2Insert("PSQL", pValor, cQueryGen.eTipoDato.nu_Texto_Corto, "SQL")
      Else
        PVal = New cQueryGen.cParam2Insert("PV", pValor, cQueryGen.eTipoDato.nu_Texto_Corto, "VALOR")
        PSQL = New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "SQL")
      End If
      Dim TpSql As cQueryGen.cParam2Insert = New cQueryGen.cParam2Insert("PN", CInt(Tipo), cQueryGen.eTipoDato.nu_Numero_Entero, "TPSQL")
      If TypeOf O Is cCatalogFormulario Then
        Dim aF As cCatalogFormulario = O
        ' A form is keyed by its name in the CATALOGFORMULARIODESIGNER column of its annex table.
        MyCampo = "CATALOGFORMULARIODESIGNER"
        MyQG.Table = aF.MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA_PA
        PId = New cQueryGen.cParam("PF", aF.Nombre, cQueryGen.eTipoDato.nu_Texto_Corto)
      ElseIf TypeOf O Is cCatalogFormularioElementoDiseno Then
        Dim aD As cCatalogFormularioElementoDiseno = O
        MyCampo = "EdId"
        MyQG.Table = aD.MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO_PA
        PId = New cQueryGen.cParam("PID", aD.Id, cQueryGen.eTipoDato.nu_Texto_Corto)
      ElseIf TypeOf O Is cCatalogProcesoCampo Then
        Dim aC As cCatalogProcesoCampo = O
        Dim PC As cQueryGen.cParam = New cQueryGen.cParam("PC", aC.ColumnName, cQueryGen.eTipoDato.nu_Texto_Corto)
        MyCampo = "Nombre"
        MyQG.Table = aC.MiCom.DataModel.CATALOGFORMULARIODESIGNER_PA
        PId = New cQueryGen.cParam("PF", aC.MiFormulario.Nombre, cQueryGen.eTipoDato.nu_Texto_Corto)
        MyQG.Parameters.Add(PC)
        ' The field case adds a CAMPO condition, so the row is matched by form name, column name
        ' and property. The AndCond set further down applies to this condition as well.
        MyQG.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("CAMPO"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(PC)))
      ElseIf TypeOf O Is cCatalogFormularioTipoDatos Then
        Dim aTipo As cCatalogFormularioTipoDatos = O
        MyCampo = "TipoId"
        MyQG.Table = aTipo.MiCom.DataModel.CATALOGFORMULARIOTIPODATOS_PA
        ' The data type and tab ids are sent as integers. Form and layout element keys are sent as
        ' short text.
        PId = New cQueryGen.cParam("PTID", aTipo.Id, cQueryGen.eTipoDato.nu_Numero_Entero)
      ElseIf TypeOf O Is cCatalogFormularioBloque Then
        Dim aBloque As cCatalogFormularioBloque = O
        MyCampo = "TabId"
        MyQG.Table = aBloque.MiCom.DataModel.CATALOGFORMULARIOTAB_PA
        PId = New cQueryGen.cParam("PTID", aBloque.Id, cQueryGen.eTipoDato.nu_Numero_Entero)
      Else
        ' Unsupported owner types are not stored and not reported as errors.
        Return False
      End If
      ' Parámetros
      MyQG.Parameters.Add(PId)
      MyQG.Parameters.Add(PNb)
      ' Values
      MyQG.Values.Add(PVal)
      MyQG.Values.Add(PSQL)
      MyQG.Values.Add(TpSql)
      ' Condiciones
      MyQG.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AndCond
      MyQG.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol(MyCampo), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(PId)))
      MyQG.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("PROPIEDAD"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(PNb)))
      ' Datos Debug
      MyQG.DbgTipo = CDebugItem.eTipoCodigo.AjusteSistema
      If TypeOf O Is cCatalogFormularioBloque Then
        ' Tabs are named by Titulo in the debug text, and every other owner type by Nombre.
        MyQG.DbgInfo = "cPropiedadesAvanzadas_Para_Formulario|UpdatePA(" & O.Titulo & "," & Me.Nombre & "=" & Me.Valor & ")"
      Else
        MyQG.DbgInfo = "cPropiedadesAvanzadas_Para_Formulario|UpdatePA(" & O.Nombre & "," & Me.Nombre & "=" & Me.Valor & ")"
      End If
      ' Ejecución
      MyQG.Build_And_Execute_Update()
      ' True only means the statement ran without an exception. It does not mean a row matched.
      Return True
    Catch ex As Exception
      ' Errors are passed to the owner's TrataError and reported as False. Nothing is rethrown.
      O.TrataError(ex.Message, "UpdatePA")
      Return False
    End Try
  End Function
  ' Para poder heredar de cPropiedad las llamadas a insert, update siempre, pero el que llama sabe que objeto de
  ' insert o update usar
  Public Overrides Function Delete(ByVal O As Object) As Boolean
    ' The rows are matched the same way as in Update, except that no values are written.
    Try
      Dim MyQG As cQueryGen = O.BaseDatos.NewQueryGenerator
      Dim MyCampo As String = String.Empty
      Dim PId As cQueryGen.cParam = Nothing
      Dim PNb As cQueryGen.cParam = New cQueryGen.cParam("PP", Me.Nombre, cQueryGen.eTipoDato.nu_Texto_Corto)

      If TypeOf O Is cCatalogFormulario Then
        Dim aF As cCatalogFormulario = O
        MyCampo = "CATALOGFORMULARIODESIGNER"
        MyQG.Table = aF.MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA_PA
        PId = New cQueryGen.cParam("PF", aF.Nombre, cQueryGen.eTipoDato.nu_Texto_Corto)
      ElseIf TypeOf O Is cCatalogFormularioElementoDiseno Then
        Dim aD As cCatalogFormularioElementoDiseno = O
        MyCampo = "EdId"
        MyQG.Table = aD.MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO_PA
        PId = New cQueryGen.cParam("PID", aD.Id, cQueryGen.eTipoDato.nu_Texto_Corto)
      ElseIf TypeOf O Is cCatalogProcesoCampo Then
        Dim aC As cCatalogProcesoCampo = O
        Dim PC As cQueryGen.cParam = New cQueryGen.cParam("PC", aC.ColumnName, cQueryGen.eTipoDato.nu_Texto_Corto)
        MyQG.Table = aC.MiCom.DataModel.CATALOGFORMULARIODESIGNER_PA
        MyCampo = "Nombre"
        PId = New cQueryGen.cParam("PF", aC.MiFormulario.Nombre, cQueryGen.eTipoDato.nu_Texto_Corto)
        MyQG.Parameters.Add(PC)
        MyQG.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("CAMPO"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(PC)))
      ElseIf TypeOf O Is cCatalogFormularioTipoDatos Then
        Dim aTipo As cCatalogFormularioTipoDatos = O
        MyCampo = "TipoId"
        MyQG.Table = aTipo.MiCom.DataModel.CATALOGFORMULARIOTIPODATOS_PA
        PId = New cQueryGen.cParam("PTIPO", aTipo.Id, cQueryGen.eTipoDato.nu_Numero_Entero)
      ElseIf TypeOf O Is cCatalogFormularioBloque Then
        Dim aBloque As cCatalogFormularioBloque = O
        MyCampo = "TabId"
        MyQG.Table = aBloque.MiCom.DataModel.CATALOGFORMULARIOTAB_PA
        PId = New cQueryGen.cParam("PTID", aBloque.Id, cQueryGen.eTipoDato.nu_Numero_Entero)
      Else
        Return False
      End If

      ' The delete operation is set explicitly before the build call.
      MyQG.TipoOperacion = cQueryGen.eTipoOperacion.uDelete
      MyQG.Parameters.Add(PId)
      MyQG.Parameters.Add(PNb)
      MyQG.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AndCond
      MyQG.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol(MyCampo), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(PId)))
      MyQG.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("PROPIEDAD"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(PNb)))
      MyQG.DbgTipo = CDebugItem.eTipoCodigo.AjusteSistema
      If TypeOf O Is cCatalogFormularioBloque Then
        MyQG.DbgInfo = "cPropiedadesAvanzadas_Para_Formulario|DeletePA(" & O.Titulo & "," & Me.Nombre & "=" & Me.Valor & ")"
      Else
        MyQG.DbgInfo = "cPropiedadesAvanzadas_Para_Formulario|DeletePA(" & O.Nombre & "," & Me.Nombre & "=" & Me.Valor & ")"
      End If

      MyQG.Build_And_Execute_Delete()
      Return True
    Catch ex As Exception
      O.TrataError(ex.Message, "DeletePA")
      Return False
    End Try
  End Function
  ' Para poder heredar de cPropiedad las llamadas a insert, update siempre, pero el que llama sabe que objeto de
  ' insert o update usar
  Public Overrides Function Insert(ByVal O As Object) As Boolean
    ' On insert the key parts are written as column values rather than matched in a WHERE clause.
    Try
      Dim MyQG As cQueryGen = O.BaseDatos.NewQueryGenerator
      Dim MyCampo As String = String.Empty
      Dim PId As cQueryGen.cParam2Insert = Nothing
      Dim PNb As cQueryGen.cParam2Insert = New cQueryGen.cParam2Insert("PP", Me.Nombre, cQueryGen.eTipoDato.nu_Texto_Corto, "PROPIEDAD")
      'Nuevos datos (LIPB_EN.. y LIPB_..)
      Dim PVal As cQueryGen.cParam2Insert = Nothing 'Valor
      Dim PSQL As cQueryGen.cParam2Insert = Nothing 'Consulta
      ' Por si Valor es NULL ó Script
      If Me.PropiedadSQL Then
        PVal = New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "VALOR")
        PSQL = New cQueryGen.cParam2Insert("PSQL", pValor, cQueryGen.eTipoDato.nu_Texto_Corto, "SQL")
      Else
        PVal = New cQueryGen.cParam2Insert("PV", pValor, cQueryGen.eTipoDato.nu_Texto_Corto, "VALOR")
        PSQL = New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, "SQL")
      End If
      ' TPSQL is written for both plain and script settings.
      Dim TpSql As cQueryGen.cParam2Insert = New cQueryGen.cParam2Insert("PN", CInt(Tipo), cQueryGen.eTipoDato.nu_Numero_Entero, "TPSQL")
      If TypeOf O Is cCatalogFormulario Then
        Dim aF As cCatalogFormulario = O
        MyCampo = "CATALOGFORMULARIODESIGNER"
        MyQG.Table = aF.MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA_PA
        PId = New cQueryGen.cParam2Insert("PF", aF.Nombre, cQueryGen.eTipoDato.nu_Texto_Corto, MyCampo)
      ElseIf TypeOf O Is cCatalogFormularioElementoDiseno Then
        Dim aD As cCatalogFormularioElementoDiseno = O
        MyCampo = "EDID"
        MyQG.Table = aD.MiCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO_PA
        PId = New cQueryGen.cParam2Insert("PID", aD.Id, cQueryGen.eTipoDato.nu_Texto_Corto, MyCampo)
      ElseIf TypeOf O Is cCatalogProcesoCampo Then
        Dim aC As cCatalogProcesoCampo = O
        Dim PC As cQueryGen.cParam2Insert = New cQueryGen.cParam2Insert("PC", aC.ColumnName, cQueryGen.eTipoDato.nu_Texto_Corto, "CAMPO")
        MyQG.Table = aC.MiCom.DataModel.CATALOGFORMULARIODESIGNER_PA
        MyCampo = "NOMBRE"
        PId = New cQueryGen.cParam2Insert("PF", aC.MiFormulario.Nombre, cQueryGen.eTipoDato.nu_Texto_Corto, MyCampo)
        ' A field also writes its column name to CAMPO, so its row carries form name, column name
        ' and property.
        MyQG.Values.Add(PC)
      ElseIf TypeOf O Is cCatalogFormularioTipoDatos Then
        Dim aT As cCatalogFormularioTipoDatos = O
        MyCampo = "TIPOID"
        MyQG.Table = aT.MiCom.DataModel.CATALOGFORMULARIOTIPODATOS_PA
        PId = New cQueryGen.cParam2Insert("PTIPO", aT.Id, cQueryGen.eTipoDato.nu_Numero_Entero, MyCampo)
      ElseIf TypeOf O Is cCatalogFormularioBloque Then
        Dim aBloque As cCatalogFormularioBloque = O
        MyCampo = "TabId"
        MyQG.Table = aBloque.MiCom.DataModel.CATALOGFORMULARIOTAB_PA
        PId = New cQueryGen.cParam2Insert("PTID", aBloque.Id, cQueryGen.eTipoDato.nu_Numero_Entero, MyCampo)
      Else
        Return False
      End If
      ' Values
      MyQG.Values.Add(PId)
      MyQG.Values.Add(PNb)
      MyQG.Values.Add(PVal)
      MyQG.Values.Add(PSQL)
      MyQG.Values.Add(TpSql)
      ' Datos Debug
      MyQG.DbgTipo = CDebugItem.eTipoCodigo.AjusteSistema
      If TypeOf O Is cCatalogFormularioBloque Then
        MyQG.DbgInfo = "cPropiedadesAvanzadas_Para_formulario|InsertPA(" & O.Titulo & "," & Me.Nombre & "=" & Me.Valor & ")"
      Else
        MyQG.DbgInfo = "cPropiedadesAvanzadas_Para_formulario|InsertPA(" & O.Nombre & "," & Me.Nombre & "=" & Me.Valor & ")"
      End If

      MyQG.Build_And_Execute_Insert()
      Return True
    Catch ex As Exception
      O.TrataError(ex.Message, "InsertPA")
      Return False
    End Try
  End Function

End Class

''' <summary>
''' A setting bound to a table column. Its Insert, Update and Delete never touch the database.
''' </summary>
<System.Serializable()> Public Class cPropiedadAvanzada_Columna
  Inherits cPropiedadAvanzada

  ''' <summary>
  ''' These name the table, the value column and the id column the setting refers to. They are empty
  ''' unless the five-argument constructor is used.
  ''' </summary>
  Public NBTabla As String = String.Empty
  Public NBColumna As String = String.Empty
  Public NBColumnaId As String = String.Empty

  Sub New(ByVal aProp As String)
    MyBase.New(aProp)
  End Sub
  Sub New(ByVal aProp As String, ByVal aValue As String, ByVal ATable As String, ByVal aColumn As String, ByVal aColumnId As String)
    MyBase.New(aProp)
    ValorXDefecto = aValue
    NBTabla = ATable
    NBColumna = aColumn
    NBColumnaId = aColumnId
  End Sub

  ''' <summary>
  ''' Column-bound settings are never written, so this reports False without running a query.
  ''' </summary>
  Public Overrides Function Update(ByVal O As Object) As Boolean
    Return False
  End Function
  Public Overrides Function Delete(ByVal O As Object) As Boolean
    Return False
  End Function
  Public Overrides Function Insert(ByVal O As Object) As Boolean
    Return False
  End Function
  ''' <summary>
  ''' Saving is left to the base. Insert, Update and Delete return False here, so any of them the
  ''' base calls writes nothing for a column-bound setting.
  ''' </summary>
  Public Overrides Function Save(ByVal O As Object) As Boolean
    Return MyBase.Save(O)
  End Function
End Class


#Region " Comentarios "
'Comentario cPropiedadAvanzada_Columna 
'aquella PA susceptible de operar sobre Columnas o
'Campos (Valores para columnas)
#End Region
