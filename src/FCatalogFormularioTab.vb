' Defines a form tab block and a role whose contracts are computed at runtime. The tab loads its
' id, title, order and CSS class from XML, and keeps a normal and a pressed CSS class packed as
' "normal|pressed". It exposes its editable properties and its height, and clones itself with all
' child blocks into another form. Cloning saves the new tab first to get an Id, attaches the
' cloned children, then saves again with children. The role loads its query text and process flag
' from the role type table, and Leer_Roles then runs that text either as SQL or as a script.
Imports System.Xml
Imports _Comunes.cUtilXML
Imports _Comunes.cUtilSortedList
Imports System.Web.HttpUtility
Imports _Comunes
Imports _Comunes.cUtilCadena
Imports System.Web

<Serializable()> Partial Public Class cCatalogFormularioTab
    Inherits cCatalogFormularioBloque
    ''' <summary>
    ''' Explicit expanded state; Nothing means no value was ever set, and Expandido then falls back
    ''' to pExpandidoDefValue.
    ''' </summary>
    Protected pExpandido As Nullable(Of Boolean)
    Protected pExpandidoDefValue As Boolean = False
    ''' <summary>
    ''' Set by Insert_RESP before the base insert and never cleared in this class, so
    ''' CreandoNuevoTab stays True for the rest of the instance's life.
    ''' </summary>
    Protected pCreandoNuevoTab As Boolean = False

    Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
    End Sub
    ''' <summary>
    ''' A tab answers with itself, so any block-to-tab lookup that reaches this object ends here.
    ''' </summary>
    Public Overrides ReadOnly Property MiTab() As cCatalogFormularioTab
        Get
            Return Me
        End Get
    End Property
    ''' <summary>
    ''' The recursion-guard overload needs no guard here because nothing further is walked.
    ''' </summary>
    Protected Overrides ReadOnly Property MiTab(ByVal ControlRecursividad As List(Of String)) As cCatalogFormularioTab
        Get
            Return Me
        End Get
    End Property

    Public Overrides ReadOnly Property Tipo() As eTipoBloque
        Get
            Return eTipoBloque.Tab
        End Get
    End Property

    ''' <summary>
    ''' Reads the attributes with defaults of empty text, 0 and empty text, then the initialization
    ''' calculations and advanced properties. On an exception, TrataError is called, and False is
    ''' returned only if that call does not rethrow.
    ''' </summary>
    Public Overrides Function LoadXXMLV1(ByRef aXMLTab As XmlNode) As Object
        Try

            setID = strAttribute(aXMLTab, "id", "")
            pTitulo = strAttribute(aXMLTab, "titulo", "")
            Orden = IntAttribute(aXMLTab, "orden", 0)
            ' The raw cssclass attribute is stored unsplit, so a "normal|pressed" value is only
            ' separated later, when CssClass is read.
            pCssClass = strAttribute(aXMLTab, "cssclass", String.Empty)

            ' Calculos de inicializacion
            CargarCalculos(aXMLTab)

            CargarPropiedadesAvanzadas__(aXMLTab)


            Return True
        Catch ex As System.Exception
            TrataError(ex, "LoadXXMLV1")
            Return False
        End Try
    End Function

    Public Overrides Function LoadXXMLDPLANV2(ByRef aXMLTab As XmlNode) As Object
        Try
            ' Tabs are parsed the same way in this format, so the V1 reader is reused unchanged.
            Return LoadXXMLV1(aXMLTab)

        Catch ex As System.Exception
            TrataError(ex, "LoadXXMLDPLANV2")
            Return False
        End Try
    End Function


    Public Property Expandido() As Boolean
        Get
            ' Example: never set, this returns pExpandidoDefValue (False); after Expandido = True
            ' it returns True whatever the default is.
            If pExpandido.HasValue Then
                Return pExpandido.Value
            Else
                Return pExpandidoDefValue
            End If
        End Get
        Set(ByVal value As Boolean)
            pExpandido = value
        End Set
    End Property

    ' Atencion: En el HTML la propiedad CssClass almacena el valor pulsado y no pulsado con el siguiente formato:
    ' CssClass
    ' CssClass|CssClassPulsado

    Public Overrides ReadOnly Property CssClass() As String
        Get
            ' Without a pipe, the base class resolves the value. With one, e.g. " tabA | tabAOn",
            ' the getter returns "tabA" and, as a side effect, sets CssClassPulsado to "tabAOn";
            ' any segments after the second are ignored.
            If Not pCssClass.Contains("|") Then
                Return MyBase.CssClass
            Else
                With pCssClass.Split("|")
                    CssClassPulsado = .GetValue(1).Trim
                    Return .GetValue(0).Trim
                End With
            End If
        End Get
    End Property

    Public Overrides WriteOnly Property SetCssClass() As String
        Set(ByVal value As String)
            ' The raw value is assigned first, so a null or empty value is stored as it is.
            ' CssClassPulsado is reset so an old pressed class never survives a value without a
            ' pipe.
            Me.pCssClass = value
            CssClassPulsado = String.Empty
            If cUtilCadena.IsNull(value) Then
                Return
            End If
            ' Example: "tab|tabOn" leaves pCssClass = "tab" and CssClassPulsado = "tabOn", while
            ' "tab" leaves CssClassPulsado empty. For non-empty input, pCssClass ends up holding
            ' only the trimmed first segment.
            With value.Split("|")
                Me.pCssClass = .GetValue(0).Trim
                If .Length > 1 Then
                    CssClassPulsado = .GetValue(1).Trim
                End If
            End With

        End Set
    End Property

    ''' <summary>
    ''' Pressed-state CSS class, filled by SetCssClass and also as a side effect of reading
    ''' CssClass.
    ''' </summary>
    Public CssClassPulsado As String = String.Empty


    Public ReadOnly Property cssclassProperty() As String
        Get
            ' Rebuilds the packed form for the property editor: pCssClass "tab" with pressed
            ' "tabOn" gives "tab|tabOn", and with no pressed class just "tab".
            Dim res As String = pCssClass & IIf(cUtilCadena.IsNull(CssClassPulsado), String.Empty, "|" & CssClassPulsado)
            If cUtilCadena.IsNull(res) Then
                Return String.Empty
            Else
                Return res
            End If
        End Get
    End Property


    Public ReadOnly Property Estatico() As Boolean
        Get
            ' False unless an OnLoad calculation exists and has a result; that result is cast to
            ' cCalculoResultado_ParaTabOnload, whose flag decides.
            If Calculo_OnLoad Is Nothing Then Return False
            If Calculo_OnLoad.Resultado Is Nothing Then Return False
            Return DirectCast(Calculo_OnLoad.Resultado, cCalculoResultado_ParaTabOnload).EsUnTabEstatico
        End Get
    End Property


    Public ReadOnly Property ContieneUnElementoExpandible_() As Collection
        Get
            ' Holds the fields of Campos marked ExpandirALoAlto, keyed by Nombre. A later field
            ' whose name is already present is skipped, and Collection keys compare without regard
            ' to case.
            Dim Res As New Collection


            For Each L As cCatalogProcesoCampo In Campos
                If TypeOf L Is cCatalogProcesoCampo_Formulario Then
                    With DirectCast(L, cCatalogProcesoCampo_Formulario)
                        If .ExpandirALoAlto Then
                            If Not Res.Contains(L.Nombre) Then Res.Add(L, L.Nombre)
                        End If
                    End With
                End If
            Next

            Return Res
        End Get
    End Property

    Public Overrides ReadOnly Property TabContenedor() As cCatalogFormularioTab
        Get
            Return Me
        End Get
    End Property

    Public Overrides ReadOnly Property TrazaParaDebug() As String
        Get
            Dim res As String = String.Empty
            If MiFormulario IsNot Nothing Then
                res &= MiFormulario.TrazaParaDebug
            End If
            ' Appends a line such as " (Tab=12)Datos" after the form's own trace.
            res &= " (Tab=" & Id & ")" & pTitulo & vbNewLine

            Return res
        End Get
    End Property

    Public Overrides ReadOnly Property Todas_Las_Propiedades_Posibles() As cListaDePropiedades
        Get
            Dim aProps As cListaDePropiedades = MyBase.Todas_Las_Propiedades_Posibles

            ' The CSS combo and its current value are set only when the tab table has a CSSCLASS
            ' column in the data model. The current value uses the packed "normal|pressed" form so
            ' both classes are edited together.
            If MiCom.DataModel.Existe(MiCom.DataModel.CATALOGFORMULARIOTAB, "CSSCLASS") Then

                Dim s As cSelect_ = cSQLDesigner.GetListaCss(MiCom, "TAB")

                ' With no CSS classes defined for tabs, the combo choices are left untouched.
                If s IsNot Nothing AndAlso s.Count > 0 Then
                    aProps.Item("CFDBQT_CSSCLASS").ValoresParaCombo = cUtilSortedList.GetListFromSelect(s, Nothing)
                End If

                aProps.Item("CFDBQT_CSSCLASS").ValorReal = cssclassProperty
            End If
            ' Removed after the CSS handling so the editor never offers min_height for a tab.
            aProps.Remove("min_height") ' En el caso de TABs no ponemos min_height
            Return aProps
        End Get
    End Property
    Protected Overrides Sub ActualizarEnMemoria(ByVal P As cPropiedad)
        Dim Nombre As String = P.Nombre.ToUpper
        ' Only the title is handled here; the name is upper-cased, so the match ignores case. The
        ' new title is also stored through InsertSysCadena under the tab Id.
        Select Case Nombre
            Case "CFDBQT_TITULO"
                pTitulo = P.Valor
                cSQLDesigner.InsertSysCadena(MiCom.BaseDatos, pTitulo, Id)
        End Select
    End Sub

    Public Overrides Function Insert_RESP(ByVal InTransaction As Boolean) As String
        ' The flag is raised before the base insert, so CreandoNuevoTab is already True while that
        ' insert runs.
        pCreandoNuevoTab = True
        Return MyBase.Insert_RESP(InTransaction)
    End Function

    Public ReadOnly Property CreandoNuevoTab As Boolean
        Get
            Return pCreandoNuevoTab
        End Get
    End Property

    Public ReadOnly Property HeightPA() As Integer
        Get
            ' Height is the lowest bottom edge on this tab: the maximum of Y + HeightPA over form
            ' fields on it and Top + HeightPA over its design elements, or 0 when there are none.
            ' Example: a field at Y 10 with height 30 and an element at Top 50 with height 20 give
            ' 70.
            HeightPA = 0
            For Each aff As cCatalogProcesoCampo In MiFormulario.CamposFormulario
                If aff.MiTab Is Me Then
                    If HeightPA < (aff.Y + aff.HeightPA) Then
                        HeightPA = aff.Y + aff.HeightPA
                    End If
                End If
            Next
            For Each ed As cCatalogFormularioElementoDiseno In MiFormulario.ElementosDiseno
                If ed.MiTab Is Me Then
                    If HeightPA < (ed.Top + ed.HeightPA) Then
                        HeightPA = ed.Top + ed.HeightPA
                    End If
                End If
            Next
        End Get
    End Property

    Public Function Clonar(ByVal ConCalculos As Boolean, ByVal ConPA As Boolean, ByRef msjerror As String, ByVal FormularioDestino As cCatalogFormulario) As cCatalogFormularioTab

        Dim res As cCatalogFormularioTab = New cCatalogFormularioTab(Me.MiCom)


        ' The tab's own calculations and advanced properties are not copied; ConCalculos and ConPA
        ' act only on the child blocks below.
        res.pCssClass = Me.pCssClass
        res.ncol = Me.ncol
        res.pTitulo = Me.pTitulo
        res.Orden = Me.Orden
        res.primeroenlinea = Me.primeroenlinea
        ' The constructor requires to set the MiFormulario property BEFORE running the AddBloqueHijo(methode. 
        ' The ordering is important here!. Make sure this instruiction is always before starting creating and setting 
        ' bloques childs of the current object.
        res.MiFormulario = FormularioDestino
        ' Aqui forzamos el salvado de la instancia en la base de datos para que se genere un Id
        ' (cosa que necesita la funcion AddBloqueHijo).
        res.Save(False, True)
        ' Children are cloned in ControlesOrdenados order. Each clone is attached to res before
        ' its advanced properties and calculations are copied from the source block.
        For Each c As cCatalogFormularioBloque In ControlesOrdenados

            Dim H As cCatalogFormularioBloque = c.Clonar(ConCalculos, ConPA, msjerror, res)
            res.AddBloqueHijo(H, False)
            If ConPA Then
                H.ClonarPropiedadesDesde(c)
            End If
            If ConCalculos Then
                H.ClonarCalculosDesde(c)
            End If
        Next


        ' This second save includes children, so it persists the attached clones under the new tab
        ' Id.
        res.Save(True, True)

        Return res
    End Function

    Public Overrides Function Save(ByVal SaveChilds As Boolean, ByVal InTransaction As Boolean) As String
        ' An Id of "-1" makes Save return "-1" without calling the base save.
        If Id = "-1" Then Return Id

        Return MyBase.Save(SaveChilds, InTransaction)
    End Function


End Class
''' <summary>
''' Role whose contract list is built at runtime from pTxtSql, which holds either a SQL query or a
''' script and is loaded by CargarRolParametrizable.
''' </summary>
<Serializable()> Public Class cCatalogRolParametrizable
    Inherits cCatalogRol
    ''' <summary>
    ''' While True, Leer_Roles reads no contracts unless a process is attached through MiProceso.
    ''' </summary>
    Protected pCatalogProceso As Boolean = True
    Protected pTxtSql As String = String.Empty

    Public Sub New(ByVal c As cComunArea)
        MyBase.new(c)
    End Sub

    Public Sub New(ByRef OtroRol As cCatalogRol)
        MyBase.new(OtroRol)
        ' The type configuration is loaded right after copying, so a role built from another one
        ' carries its query text and process flag.
        CargarRolParametrizable()
    End Sub

    Protected Overrides Sub Leer_Roles()
        Try
            ' The collection is replaced on every read, so no contract from an earlier read
            ' remains, and each early exit below leaves it empty.
            pContratosRol = New Collection

            ' Para controlar el caso especial de los usuario que leen una solicitud creada con formulario de referencia y en un
            ' plan posterior no tiene el permiso de lectura.
            If pCatalogProceso And MiProceso Is Nothing Then Exit Sub


            If cUtilCadena.IsNull(pTxtSql) Then
                ' Se cargan los roles vacìos y se dejará al evaluates de permisos que evalue si procede o no.
                Exit Sub
            End If

            ' The engine is chosen from the text itself: a script-type value goes to the script
            ' evaluator, and anything else is run as SQL after variable substitution.
            If cCalculo.StrScript2TipoCalculo(pTxtSql) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                Leer_Roles_JSCRIPT()
            Else
                Leer_Roles_SQL()
            End If

        Catch ex As Exception
            TrataError(ex, "Leer_Roles")
        End Try
    End Sub
    Protected Sub Leer_Roles_SQL()
        Try
            Dim txtsql As String = String.Empty
            If MiProceso IsNot Nothing Then
                ' Variables are filled from the process's agenda, last response and catalog when a
                ' process is attached, and from an empty context otherwise. An empty result leaves
                ' nothing to run.
                txtsql = cUtilSustituirVariables.SustituirVariables(MiCom, pTxtSql, MiProceso.Agenda, MiProceso.IdUltimaRespuesta, MiProceso.CatalogProceso, Nothing, cDatoProceso.eModoSqlValue.SinAniadirComillas, True, True, True, 0)
            Else
                txtsql = cUtilSustituirVariables.SustituirVariables(MiCom, pTxtSql, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SinAniadirComillas, True, True, True, 0)
            End If

            If cUtilCadena.IsNull(txtsql) Then
                Exit Sub
            End If
            Dim sel As cSelect_ = New cSelect_(BaseDatos, txtsql)
            While Not sel.EOF
                ' Column 0 is the contract id and column 1 the weight; empty ids and ids already
                ' in pContratosRol are not added again.
                Dim CI As String = sel.Campo(0).ToString
                Dim peso As Integer = sel.CampoNumSiExiste(1, 1)
                If Not pContratosRol.Contains(CI) And cUtilCadena.IsNotNull(CI) Then
                    AddContrato(CI, peso)
                End If
                sel.MoveNext()
            End While
            sel.Close()

        Catch ex As Exception
            TrataError(ex, "Leer_Roles_SQL")
        End Try
    End Sub
    Protected Sub Leer_Roles_JSCRIPT()
        Try
            Dim claveError As String = String.Empty
            ' The reference form is passed only when a process is attached. A Nothing result ends
            ' the read without adding any contract.
            Dim resultado As cCalcResultadoScript_RolParemetrizable = New cCalculoScriptEvaluator_RolParemetrizable(MiCom, If(MiProceso IsNot Nothing, MiProceso.Formulario_De_Referencia_solo_tiene_valor_Durante_El_Avance_De_Fase, Nothing), MiProceso).EvaluaScript(pTxtSql, claveError)
            If resultado Is Nothing Then Return
            For Each linea As cCalcResultadoScript_RolParemetrizable.CCalcListDatosItem In resultado._____datos
                Dim CI As String = linea.contrato
                Dim peso As Integer = linea.peso
                ' Same rule as the SQL path: empty ids and ids already listed are skipped.
                If Not pContratosRol.Contains(CI) And CI <> "" Then
                    AddContrato(CI, peso)
                End If
            Next
        Catch ex As Exception
            TrataError(ex, "Leer_Roles_JSCRIPT")
        End Try
    End Sub

    Public Sub CargarRolParametrizable()
        If Not cUtilCadena.IsNull(Id_Tipo) Then
            ' Id_Tipo goes through CInt before the query, so "07" is looked up as "7"; a
            ' non-numeric value throws here, as this method has no handler. If no row is found,
            ' pTxtSql and pCatalogProceso keep their current values.
            Dim s As cSelect_ = BaseDatos.Select_AllColumnsXId(MiCom.DataModel.WF_CATALOGTIPOROLPARAMETRIZABLE, -1, "ID", CStr(CInt(Id_Tipo)), cQueryGen.eTipoDato.Texto, -1, CDebugItem.eTipoCodigo.Rol, DbgInfo("CargarRolParametrizable", Id_Tipo))
            If Not s.EOF Then
                pTxtSql = s.Campo("TxtSql").ToString
                pCatalogProceso = s.CampoBool("CatalogProceso")
            End If
            s.Close()
        End If
    End Sub

End Class
