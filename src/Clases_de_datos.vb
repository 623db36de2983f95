' Holds web configuration flags read from SYS_VISIBILIDADESWEB and a tree of document types read
' from CATALOGTIPOARCHIVO. cSysBaseConfWeb loads the shared rows (DNI null) and then one DNI's
' rows into a keyed collection of cItemConfWeb, and writes values and descriptions back. Each
' cItemConfWeb can compute its two values lazily from its XSQL, either as a script or as a
' profile-substituted query, and then caches them. cOrganigramaTipoDocumento links cTipoDocumento
' rows into parent/child trees on first request and exposes both the roots and a depth-first flat
' list.
Imports _Comunes

''' <summary>
''' One configuration entry keyed by Clave, where Value is the on/off flag and Value2 the optional
''' text value.
''' </summary>
<Serializable()>
Public Class cItemConfWeb
    Public Id As String = String.Empty
    ''' <summary>
    ''' Never set from a database row; AddItemConfig copies it from the entry being replaced.
    ''' </summary>
    Public Tipo As eTipo = eTipo.Booleano
    Public Clave As String = String.Empty
    Public Descripcion As String = String.Empty
    Public Value As Boolean = True
    Public Value2 As String = String.Empty
    Public XDNI As String = String.Empty
    Public XSQL As String = String.Empty '<--- Si hay XSQL be pondrá en la SQL el Perfil=0, y se buscará si el perfil del empleado tiene asignado ese valor en la visibilidad
    ''' <summary>
    ''' Set once the XSQL values have been computed; it stays False when XSQL is empty, so the
    ''' stored values are returned as loaded.
    ''' </summary>
    Public YaCalculado As Boolean = False
    ''' <summary>
    ''' Copied from the existing entry when a loaded row replaces it; Save only writes per-DNI rows
    ''' for entries where this is True.
    ''' </summary>
    Public ModificableXDni As Boolean = False
    'Para Booleano no hay nada valido a rellenar.
    'Para BooleanoYValor, Tiene que tener Value a 1 y entonces Value2 se puede interpretar como el valor.
    'Para Valor, Value se tendrá que seguir interpretando como que se entiende por valor
    Public Function Calcular_Value1_(ByVal aCom As cComunArea) As Boolean
        ' Both getters share pCalcular_Values, so asking for either value computes both at once;
        ' after that the cached fields are returned without querying again.
        If YaCalculado Then
            Return Me.Value
        Else
            pCalcular_Values(aCom)
            Return Me.Value
        End If
    End Function
    Public Function Calcular_Value2_(ByVal aCom As cComunArea) As String
        If YaCalculado Then
            Return Me.Value2
        Else
            pCalcular_Values(aCom)
            Return Me.Value2
        End If
    End Function
    Protected Sub pCalcular_Values(ByVal aCom As cComunArea)
        If YaCalculado = False AndAlso cUtilCadena.IsNull(XSQL) = False Then
            ' Without an employee object the profile cannot be resolved, so the item stays
            ' uncalculated and the next call tries again.
            If aCom.MiEmpleadoObject Is Nothing Then
                YaCalculado = False
                Exit Sub
            End If


            ' Script expressions are run through the script evaluator, which receives this item;
            ' any other XSQL is treated as SQL.
            If cCalculo.StrScript2TipoCalculo(XSQL) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                Dim vEvaluador As New cCalculoScriptEvaluator_PropiedadDeConfiguracion(aCom, Me)
                Dim vSrcCode As String = String.Empty
                Dim vResulIrisScript As cCalcResultadoScript_PropiedadDeConfiguracion = vEvaluador.EvaluaScript(XSQL, vSrcCode)
                ' A Nothing result leaves the loaded values in place, yet the item is still marked
                ' as calculated below.
                If vResulIrisScript IsNot Nothing Then
                    Me.Value = CBool(vResulIrisScript.enabled)
                    Me.Value2 = vResulIrisScript.value
                End If
            Else
                ' Profile variables are substituted into the SQL text before it runs; only the
                ' first row is read, column 0 as the flag and column 1 as the text, each falling
                ' back to the current value when the column is absent.
                Dim vSql As String = cUtilSustituirVariables.SustituirVariables_Perfil(aCom, XSQL)
                Dim Sel As New cSelect_(aCom.BaseDatos, vSql)
                If Not Sel.EOF Then
                    Me.Value = Sel.CampoBoolSiExiste(0, Value)
                    Me.Value2 = Sel.CampoSiExiste(1, Value2).ToString.Trim
                End If
            End If
            YaCalculado = True
        End If
    End Sub
    Enum eTipo
        Booleano = 0
        BooleanoYValor = 1
        Valor = 2
        Fichero = 4
        Css = 5
    End Enum

End Class

''' <summary>
''' Keyed collection of cItemConfWeb entries, optionally personalised for the one DNI held in MyDNI.
''' </summary>
<Serializable()> _
Public Class cSysBaseConfWeb
    Inherits cClaseBaseConCCom
    Enum eCategoriaConfig
        Visibilidad
        Funcionalidad
        Css
    End Enum

    Protected MyDNI As String = String.Empty
    ''' <summary>
    ''' Keys are the upper-cased, trimmed OBJETO; Value1XClave and Value2XClave look up with the
    ''' same normalised form.
    ''' </summary>
    Protected pItems As New Collection
    Private pConversorMedidasPlan2web As cSysConfiguracionWeb.cConfiguracionConversionPlan2Web = Nothing

    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
    End Sub

    ''' <summary>
    ''' True only after LoadXDNI with a usable DNI, since LoadComunes clears MyDNI.
    ''' </summary>
    Public ReadOnly Property InicializadaXDNI() As Boolean
        Get
            Return Me.MyDNI <> String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Built once per instance and cached: when the CONFIG_SIZECONVERSION_PLAN2WEB flag is on, its
    ''' Value2 text is parsed, otherwise an empty string is used; aCom on later calls has no effect.
    ''' </summary>
    Default Public ReadOnly Property ConversorMedidasPlan2web(ByVal aCom As cComunArea) As cSysConfiguracionWeb.cConfiguracionConversionPlan2Web
        Get
            If pConversorMedidasPlan2web Is Nothing Then
                If Value1XClave("CONFIG_SIZECONVERSION_PLAN2WEB", aCom) Then
                    Dim vStr As String = Value2XClave("CONFIG_SIZECONVERSION_PLAN2WEB", aCom)
                    pConversorMedidasPlan2web = New cSysConfiguracionWeb.cConfiguracionConversionPlan2Web(vStr)
                Else
                    pConversorMedidasPlan2web = New cSysConfiguracionWeb.cConfiguracionConversionPlan2Web("")
                End If
            End If
            Return pConversorMedidasPlan2web
        End Get
    End Property

    Protected Overridable Sub pCargaInicialConValoresXDefecto()

    End Sub


    Public ReadOnly Property Items() As Collection
        Get
            Return pItems
        End Get
    End Property

#Region "Load"

    Public Overridable Sub Cargar_configuracion_WebCongif(ByVal aAppSettings As System.Collections.Specialized.NameValueCollection)

    End Sub

    ''' <summary>
    ''' An empty DNI or "0" loads nothing and returns False. LoadComunes runs first because it
    ''' clears MyDNI, which is set afterwards; the second query brings back both the shared rows and
    ''' this DNI's rows so they replace entries by key. A DNI that is not an integer makes CInt
    ''' throw here, outside pLoadAux's handler.
    ''' </summary>
    Public Overridable Overloads Function LoadXDNI(ByVal aDNI As String) As Boolean
        If cUtilCadena.IsNull(aDNI) Or aDNI = "0" Then
            Return False
        Else
            LoadComunes()
            MyDNI = aDNI

            Dim qr As cQueryGen = BaseDatos.NewQueryGenerator
            qr.Table = "SYS_VISIBILIDADESWEB"

            'Añade el Parámetro con el Valor
            Dim vParamDNI As New cQueryGen.cParam("aDNI", CInt(aDNI), cQueryGen.eTipoDato.Numeric)
            qr.Parameters.Add(vParamDNI)

            ''Prepara la condición de Filtro
            qr.WhereCondition.Booleancond = cQueryGen.eBooleanCond.OpOr
            ' Joined with OR, the two conditions below give DNI = aDNI OR DNI IS NULL.
            Dim vCond As New cQueryGen.cCond  'dni="aDNI"
            vCond.Operador1 = New cQueryGen.cExpCol("DNI")
            vCond.Cond = cQueryGen.eTipoCond.Igual
            vCond.Operador2 = New cQueryGen.cExpParameter(vParamDNI)
            qr.WhereCondition.Condiciones.Add(vCond)

            Dim vCond2 As New cQueryGen.cCond 'DNI IS NULL
            vCond2.Operador1 = vCond.Operador1
            vCond2.Cond = cQueryGen.eTipoCond.IsNull
            qr.WhereCondition.Condiciones.Add(vCond2)

            'Ordena por objeto
            qr.OrderBy.Add(New cQueryGen.cExp("OBJETO"))
            qr.DbgTipo = CDebugItem.eTipoCodigo.SelectSql
            qr.DbgInfo = DbgInfo("LoadXDNI", aDNI)
            Dim Sel As cSelect_ = qr.Build_And_Execute_Select

            Return pLoadAux(Sel)

        End If

    End Function


    Public Overridable Overloads Function LoadComunes() As Boolean
        MyDNI = String.Empty

        Dim Sel As New cSelect_
        Sel.Open_(BaseDatos, "SELECT * FROM SYS_VISIBILIDADESWEB WHERE DNI IS NULL ORDER BY OBJETO", -1, CDebugItem.eTipoCodigo.SelectSql, NombreClase)

        Return pLoadAux(Sel)
    End Function

    ''' <summary>
    ''' Reads every remaining row into a new item and hands it to AddItemConfig; any error is
    ''' reported through TrataError and returns False, leaving the rows read so far applied.
    ''' </summary>
    Protected Overridable Function pLoadAux(ByVal Sel As cSelect_) As Boolean
        Try

            While Not Sel.EOF

                Dim vItemConfig As New cItemConfWeb
                vItemConfig.Id = Sel.Campo("Id").ToString
                vItemConfig.Clave = Sel.Campo("Objeto").ToString.ToUpper.Trim
                vItemConfig.Value = Sel.CampoBool("Value")
                vItemConfig.XDNI = Sel.Campo("DNI").ToString
                vItemConfig.Value2 = Sel.CampoSiExiste("Value2", String.Empty).ToString.Trim
                vItemConfig.Descripcion = Sel.CampoSiExiste("Descripcion", String.Empty).ToString
                vItemConfig.XSQL = Sel.CampoSiExiste("SQL", String.Empty).ToString
                AddItemConfig(vItemConfig)

                Sel.MoveNext()
            End While
            Return True

        Catch ex As Exception
            TrataError(ex, "pLoadAux")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only keys already in the collection are replaced; a row whose OBJETO is not there yet is not
    ''' added. The replacement keeps the old entry's Tipo and ModificableXDni, which are not stored
    ''' in the row.
    ''' </summary>
    Protected Overridable Sub AddItemConfig(ByVal aItem As cItemConfWeb)
        If pItems.Contains(aItem.Clave) Then
            Dim Current As cItemConfWeb = pItems(aItem.Clave)
            aItem.Tipo = Current.Tipo
            aItem.ModificableXDni = Current.ModificableXDni
            pItems.Remove(aItem.Clave)
            pItems.Add(aItem, aItem.Clave)
        End If
    End Sub

    ''' <summary>
    ''' Unknown keys give False; known keys may trigger the lazy XSQL calculation on first access.
    ''' </summary>
    Public Overridable Overloads ReadOnly Property Value1XClave(ByVal Clave As String, ByVal aCom As cComunArea) As Boolean
        Get
            If pItems.Contains(Clave.ToUpper.Trim) Then
                Return CType(pItems(Clave.ToUpper.Trim), cItemConfWeb).Calcular_Value1_(aCom)
            Else
                Return False
            End If
        End Get
    End Property

    Public Overridable Overloads ReadOnly Property Value2XClave(ByVal Clave As String, ByVal aCom As cComunArea) As String
        Get
            If pItems.Contains(Clave.ToUpper.Trim) Then
                Return CType(pItems(Clave.ToUpper.Trim), cItemConfWeb).Calcular_Value2_(aCom)
            Else
                Return String.Empty
            End If
        End Get
    End Property


#End Region

#Region "Save"
    ''' <summary>
    ''' Writes each item's VALUE (1/0) and VALUE2. With no Dni, items with an Id are updated and the
    ''' rest inserted as shared rows. With a Dni, items not modifiable per DNI are skipped, so every
    ''' insert below carries the DNI. Example: Dni "123", shared item Id "7", ModificableXDni True:
    ''' a row with DNI 123 is inserted and XDNI becomes "123", so a later Save with that Dni updates
    ''' it. Errors stop the loop and return False; rows already written stay written.
    ''' </summary>
    Public Function Save(Optional ByVal Dni As String = "") As Boolean
        Try

            ' Only when this is True is the new Id read back after an insert; otherwise vD.Id
            ' stays empty and a later Save inserts again.
            Dim vSiExistenRegistros As Boolean = Me.MiCom.DataModel.Existe("SYS_VISIBILIDADESWEB", "ID")
            Dim vD As cItemConfWeb
            For Each vD In pItems
                If Not vD.ModificableXDni And Dni <> String.Empty Then
                    'Si el objeto no es modificable por DNI y DNI <> "" no se Updatea la linea. Puede que el Update pretendido. Puede venir de Multiperfil
                Else
                    Dim qr As cQueryGen = Me.BaseDatos.NewQueryGenerator
                    qr.Table = "SYS_VISIBILIDADESWEB"
                    qr.Values.Add(New cQueryGen.cParam2Insert("PVALUE", IIf(vD.Value, 1, 0), cQueryGen.eTipoDato.Numeric, "VALUE"))
                    qr.Values.Add(New cQueryGen.cParam2Insert("PVALUE2", vD.Value2, cQueryGen.eTipoDato.Text, "VALUE2"))
                    qr.DbgInfo = DbgInfo("Save")
                    qr.DbgTipo = CDebugItem.eTipoCodigo.SelectSql

                    ' With a DNI given, a shared row (no DNI) is not updated: the user's own row is
                    ' inserted instead.
                    If vD.Id <> String.Empty AndAlso (Dni = String.Empty OrElse vD.XDNI <> String.Empty) Then
                        qr.TipoOperacion = cQueryGen.eTipoOperacion.SqlUpdate
                        qr.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("ID=" & vD.Id))
                        qr.Build_And_Execute_Update()
                    Else
                        qr.TipoOperacion = cQueryGen.eTipoOperacion.SqlInsert
                        qr.Values.Add(New cQueryGen.cParam2Insert("POBJ", vD.Clave, cQueryGen.eTipoDato.Text, "OBJETO"))
                        'Si el objeto es modificable por usuario lo añado.

                        If vD.ModificableXDni And Dni <> String.Empty Then
                            qr.Values.Add(New cQueryGen.cParam2Insert("PDNI", CInt(Dni), cQueryGen.eTipoDato.Numeric, "DNI"))
                            vD.XDNI = Dni
                        End If

                        If vSiExistenRegistros Then
                            vD.Id = qr.Build_And_Execute_Insert_And_GetId("ID")
                        Else
                            qr.Build_And_Execute_Insert()
                        End If

                    End If
                End If

            Next

            Return True
        Catch ex As Exception
            TrataError(ex, "Save")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates DESCRIPCION, truncated to 1000 characters, on every row with the item's OBJETO,
    ''' shared and per-DNI alike, in one batch; items without a description are skipped and any
    ''' error is swallowed.
    ''' </summary>
    Public Overridable Sub ActualizarDescripciones()
        Try

            Dim qs As New cQuerySet
            Dim vItem As cItemConfWeb
            For Each vItem In pItems
                If Not cUtilCadena.IsNull(vItem.Descripcion) Then
                    Dim qr As cQueryGen = NewQueryGen
                    qr.TipoOperacion = cQueryGen.eTipoOperacion.SqlUpdate
                    qr.Table = "SYS_VISIBILIDADESWEB"
                    qr.Values.Add(New cQueryGen.cParam2Insert("D", cUtilCadena.Truncar(vItem.Descripcion, 1000), cQueryGen.eTipoDato.Text, "DESCRIPCION"))
                    qr.WhereCondition.Condiciones.Add(New cQueryGen.cCond("OBJETO", cQueryGen.eTipoCond.Igual, qr.AddParam(New cQueryGen.cParam("KEY", vItem.Clave, cQueryGen.eTipoDato.Text))))
                    qs.Add(qr)
                End If
            Next
            qs.Build_And_Execute(Me.BaseDatos)

        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class

''' <summary>
''' Builds the document type hierarchy from CATALOGTIPOARCHIVO on first request and keeps both the
''' root list and a depth-first flat list.
''' </summary>
<Serializable()>
Public Class cOrganigramaTipoDocumento
    Inherits cClaseBaseConBd

    Protected pTiposDocumentoRaiz As Collection = Nothing
    Protected pTiposDocumentoTodos As Collection = Nothing

    Public Sub New(ByVal aBD As cbasedatos)
        MyBase.New(aBD)
    End Sub

    ''' <summary>
    ''' Rows come ordered by PADRE then DESCRIPCION, so children are attached in description order,
    ''' and duplicate Ids keep the first row. Types with an empty IdPadre become roots; a type whose
    ''' IdPadre matches no loaded Id is neither a root nor reached from one, so it is left out of
    ''' the flat list. Returns False on any error.
    ''' </summary>
    Public Function CargarTodosLosTiposDeDocumento(Optional ByVal ForzarRecarga As Boolean = False) As Boolean
        Try
            pTiposDocumentoRaiz = New Collection
            Dim vTiposDocs As New Collection
            Dim vTipoDoc As cTipoDocumento

            'Cargamos todos los tipos
            Dim qr As cQueryGen = Me.NewQueryGen
            qr.Table = "CATALOGTIPOARCHIVO"
            qr.OrderBy = cQueryGen._Str2ListOfColumns("PADRE,DESCRIPCION")
            qr.DbgTipo = CDebugItem.eTipoCodigo.SelectSql
            qr.DbgInfo = DbgInfo("CargarTodosLosTiposDeDocumento")
            Dim vSel As cSelect_ = qr.Build_And_Execute_Select
            While Not vSel.EOF

                vTipoDoc = New cTipoDocumento
                vTipoDoc.LoadXRow(vSel)
                If Not vTiposDocs.Contains(vTipoDoc.Id) Then
                    vTiposDocs.Add(vTipoDoc, vTipoDoc.Id)
                End If
                vSel.MoveNext()
            End While

            'Ponemos sus hijos
            For Each vTipoDoc In vTiposDocs
                If vTipoDoc.IdPadre = "" Then
                    pTiposDocumentoRaiz.Add(vTipoDoc)
                End If
                If vTiposDocs.Contains(vTipoDoc.IdPadre) Then
                    Dim vTipoDocPadre As cTipoDocumento = CType(vTiposDocs(vTipoDoc.IdPadre), cTipoDocumento)
                    vTipoDoc.Padre = vTipoDocPadre
                    If Not vTipoDocPadre.Hijos.Contains(vTipoDoc.Id) Then
                        vTipoDocPadre.Hijos.Add(vTipoDoc, vTipoDoc.Id)
                    End If
                End If
            Next

            ' Example: root A with child B, and B with child C, gives the flat order A, B, C.
            pTiposDocumentoTodos = New Collection
            For Each vTipoDoc In pTiposDocumentoRaiz
                pAuxOrdenarTiposDeDocumentos(pTiposDocumentoTodos, vTipoDoc)
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Pre-order walk: the parent is added before recursing into each child, and the Contains check
    ''' keeps a type reached twice from appearing twice.
    ''' </summary>
    Protected Shared Sub pAuxOrdenarTiposDeDocumentos(ByRef aElementosPadre As Collection, ByRef aTipodocPadre As cTipoDocumento)
        If Not aElementosPadre.Contains(aTipodocPadre.Id) Then
            aElementosPadre.Add(aTipodocPadre, aTipodocPadre.Id)
        End If

        For Each vTipodocHijo As cTipoDocumento In aTipodocPadre.Hijos
            pAuxOrdenarTiposDeDocumentos(aElementosPadre, vTipodocHijo)
        Next
    End Sub

    ''' <summary>
    ''' Loads on the first call only; later calls return the cached list even if the table changed.
    ''' </summary>
    Public Function Get_TodosLosTiposDeDocumento() As Collection
        If pTiposDocumentoTodos Is Nothing Then
            CargarTodosLosTiposDeDocumento()
        End If
        Return pTiposDocumentoTodos
    End Function

    Public Function Get_TiposDeDocumentoRaiz(ByVal aBD As cbasedatos) As Collection
        If pTiposDocumentoRaiz Is Nothing Then
            CargarTodosLosTiposDeDocumento()
        End If
        Return pTiposDocumentoRaiz
    End Function
End Class


''' <summary>
''' One document type row; Padre and Hijos are filled in by cOrganigramaTipoDocumento, not by
''' LoadXRow.
''' </summary>
<Serializable()> _
Public Class cTipoDocumento
    Inherits cClaseBase

    Protected pId As String = String.Empty
    Public Descripcion As String = String.Empty
    Public IdPadre As String = String.Empty
    Public Padre As cTipoDocumento = Nothing
    Public Hijos As New Collection

    Public Overloads ReadOnly Property Id() As String
        Get
            Return pId
        End Get
    End Property

    ''' <summary>
    ''' Returns False at EOF without touching the fields; otherwise reads Id, Descripcion and Padre
    ''' and resets the links so a reused object does not keep old ones.
    ''' </summary>
    Public Overloads Function LoadXRow(ByRef Sel As cSelect_) As Boolean
        Try
            If Sel.EOF Then
                Return False
            Else
                pId = Sel.Campo("Id").ToString
                Descripcion = Sel.Campo("Descripcion").ToString
                IdPadre = Sel.Campo("Padre").ToString
                'Los padres e hijos se ponen fuera
                Padre = Nothing
                Hijos = New Collection
                Return True
            End If

        Catch ex As Exception
            TrataError(ex, "LoadXRow")
            Return False
        End Try
    End Function

    Public Overrides Function ToString() As String
        Return Descripcion
    End Function
    ''' <summary>
    ''' Walks up the Padre chain recursively: for C under B under A it returns "A-&gt; B-&gt; C".
    ''' </summary>
    Public Function ToStringConPadre() As String

        If Padre Is Nothing Then
            Return Descripcion
        Else
            Return Padre.ToStringConPadre & "-> " & Descripcion
        End If
    End Function
End Class
