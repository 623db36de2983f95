' Holds the definition and runtime state of a designed form: its data table, its fields, tabs and
' blocks, its lifecycle scripts, change tracking and the forms linked to it. When
' FormularioCondicional is set, several getters read through it, so a conditional form stands in
' for the load state, style, read-only flag and displayed name. Rendering mode follows the XML
' schema version, taken from the form's own schema or else from MiCom's.
' Todas_Las_Propiedades_Posibles fills the designer's property list from current values, and
' ModificarPropiedad_CFD persists a single edited property back to the designer tables.
#Region "Imports"

Imports System.Collections.Generic
Imports System.Web.Script.Serialization
Imports _Comunes
Imports _Comunes.cComunWebTipos
Imports _Mantenimiento.cComponente.eConfiguracion

#End Region 'Imports

<System.Serializable()> _
Partial Public Class cCatalogFormulario
    Inherits cCatalogComponentePlan
#Region "Nueva interface NO WEB"

    ''' <summary>
    ''' Runs the base constructor first, then replaces PropiedadesAvanzadas with the form-specific
    ''' set, so every later read of advanced keys such as "responsive" goes to that set.
    ''' </summary>
    Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
        PropiedadesAvanzadas = New cPropiedadesAvanzadas_Para_Formulario()
    End Sub

#End Region 'Nueva interface NO WEB

#Region "Declaraciones"
#Region "Constantes"
    ''' <summary>
    ''' Unlike the rest of this region this is a writable instance field, not a constant.
    ''' </summary>
    Public TRAZA As String = String.Empty

    Public Const ErrFaltaID As String = "¬Falta Id del registro actual"
    Public Const ErrDefinicionFormulario As String = "¬Error en la definicion del formulario. Ubicación de datos incorrecta"
    Public Const ErrScriptValidacion As String = "¬Error al ejecutar el script de validación"
    Public Const ErrLaEtiquetaNoExiste As String = "¬Error. La Etiqueta no existe"
    Public Const ErrCargarFormulario As String = "¬Error al cargar el formulario."
    Public Const ErrCalculosinResultado As String = "¬Calculo sin resultado."
    Public Const ErrFaltanDatosObligatorios As String = "¬Faltan datos obligatorios"

    ''' <summary>
    ''' Starting value of ncol; it is shown to the designer as CFDT_NCOL and saved to the NCOL
    ''' column.
    ''' </summary>
    Public Const NCOL_Defvalue As Integer = 10
    ''' <summary>
    ''' Default for NombreColumnBaja, so each form starts with this column name until it is changed.
    ''' </summary>
    Public Const ColumnaBajaLogica As String = "_CONBAJA"
#End Region 'Constantes
#Region "Private"

    Private Const MensajeNewForm As String = "NEWFORM_DESIGNER"
#Region "Formulario"
    Public Nombre As String
    Public IdDPlan As String
#Region "Componentes memorizados del formulario"
    Protected pCamposFormulario As Collection = Nothing 'Lista de campos-pro NO ordenada
    Protected pDatosFormulario As Collection = Nothing           'Lista de campos-pro ordenada
    Protected pCamposTipoFormulario As Collection = Nothing      'Todos los campos definidos
    Protected pElementosDiseno As Collection = Nothing    'Campos que están definidos y colocados en posición
    Protected pCamposYBotones As ArrayList = Nothing      'Para saber el orden en que se han colocado
    ''' <summary>
    ''' pTabs and pBloques are created here, while the other collections above start as Nothing;
    ''' code that reads those must allow for Nothing.
    ''' </summary>
    Protected pTabs As New Collection 'Lista de tabs : _Campofk (ENTIDAD) o libres()
    Protected pBloques As New Collection
    Protected pCalculos As Collection = Nothing

#End Region 'Componentes memorizados del formulario
#Region "Propiedades del formulario"

    Protected pTablaDatos As String = String.Empty
    Protected pNbTablaOriginal As String = String.Empty 'para controlar el cambio de nombre
    Public IdRegistroDatos As String = String.Empty

    ''' <summary>
    ''' Only reported by SinRegistroDeDatos once the load state has reached 3 or more.
    ''' </summary>
    Protected pSinRegistroDeDatos As Boolean = False

    ''' <summary>
    ''' IdRegistro padre utilizado para crear este formulario. Es ID de su tabla (el que resolvemos desde el botón del formulario de hijos)
    ''' </summary>
    Public IdRegistroDatosPadre As String = String.Empty
    Public NombreColumnBaja As String = cCatalogFormulario.ColumnaBajaLogica
    ''' <summary>
    ''' Shown to the designer as CFDT_NOMBRECAMPOFK and saved to the NOMBREPADREID column.
    ''' </summary>
    Protected pNombrecolumnaPadreId As String = "PADREID"

    ''' <summary>
    ''' Shown to the designer as "1" or "0" and saved as 1 or 0 in the OMITIRPADREID column.
    ''' </summary>
    Public OmitirPadreId As Boolean = False

    Public OmitirCargaDeDatos As Boolean = False
    ''' <summary>
    ''' The designer shows this name capitalized, and ModificarPropiedad_CFD saves it lowercased.
    ''' </summary>
    Protected pNbCampoId As String = "ID"

#End Region 'Propiedades del formulario
#Region "Datos del formulario"

    Public Ayuda As String = String.Empty
    Protected pSqlCamposVista_OLD As String = String.Empty   'Antes a la vista ahora a la tabla
    'Inicialmente importaciones con cTablasMant
    Public DynaPlantilla As String = String.Empty 'Ultimo lugar que se ha utilizado
    Public TriggerAlter As String = String.Empty

    Protected pEstilo As eEstiloTabs = cCatalogFormulario.eEstiloTabs.Estilo_TabsJS
    Public ModoCalculo As eModoCalculo = cCatalogFormulario.eModoCalculo.ModoCalculo_Automatico
    Public Titulo As String = String.Empty
    Public Ancho As Integer = -1
    Public Alto As Integer = -1
    Public ncol As Integer = cCatalogFormulario.NCOL_Defvalue
#End Region 'Datos del formulario
#Region "Proceso"
    ''' <summary>
    ''' Read through EstadoDecarga, which returns the conditional form's state instead whenever one
    ''' is set.
    ''' </summary>
    Protected pEstadoDeCarga As eEstadoDeCargaDelFormulario = cCatalogFormulario.eEstadoDeCargaDelFormulario.Fase1_Vacio

#End Region 'Proceso
#Region "Eventos disparables"

    'Con cualquier evento que utilice Condicional debe usarse el método GetFormularioCondicional
#Region "Formulario condicional"
    'Se usa para todos los elementos del diseño
    Public FormularioCondicional_DynaForm As String = String.Empty
    ''' <summary>
    ''' When set, Formulario_Renderizado_En_Solo_Lectura, EstadoDecarga, Estilo and
    ''' FormularioMostrado_Nombre read from this form instead of from this instance.
    ''' </summary>
    Public FormularioCondicional As cCatalogFormulario = Nothing
    Public SoyFormularioCondicionalDe As cCatalogFormulario = Nothing



#End Region 'Formulario condicional


#Region "Formulario asociado"

    Public FormularioAsociado As cCatalogFormulario = Nothing
    Public FormularioAsociado_Bifurcacion As cCatalogProcesoRespuesta = Nothing
    Public FormularioAsociado_RefrescarPadreAlSalir As Boolean = False
    Public SoyFormularioAsociadoDe As cCatalogFormulario = Nothing
    Public FormularioAsociadoSL As Boolean = True
    Public FormularioAsociadoMostrarBotonDeGrabar As Boolean = True
    Public FormularioAsociadoIdPadre As String = String.Empty

#End Region 'Formulario asociado

#End Region 'Eventos disparables
#Region "Renderización"

    ''' <summary>Para Guardar el elemendiseñoo que lo contiene (Formulario anidado)</summary>
    Public ElementoDisenioContenedor As cCatalogFormularioElementoDiseno_SubFormulario = Nothing
    Public AuxTab_ As String = String.Empty
    Public DatoContenedor_ As cDatoProceso = Nothing
#End Region 'Renderización
#Region "Control de Cambios"

    Public DatosComparacion As Collection = Nothing
    Protected pSQLCamposComparacion As String = String.Empty

    ''' <summary>Indica que, al menos, hay un dato modificado</summary>
    Public ConDiferencias As Boolean = False
    Protected pLoHanTocado As Boolean = False

    Protected pUniones As Collection = Nothing  'NO ES UNA COLECCION DE ELEMENTOS SALVO EN EL FORMULARIO

#End Region 'Control de Cambios

#Region "Cálculos"

    Public Calculo_ModificoA As New Collection
    Public Calculo_ModificoAElemDis As New Collection


#Region "Ordenación alternativa"
    Public Calculo_SoyModificadoPor As New Collection


#End Region 'Ordenación alternativa

#Region "Scripts"
    'Calculos
    Protected pSQLCalculoAntesDeCargarDatos As String
    ''' <summary>
    ''' These script fields have no initializer, so they are Nothing until assigned;
    ''' pAux_InicializarPropiedadTipoCalculo then leaves the designer's value in place instead of
    ''' copying Nothing into it.
    ''' </summary>
    Protected pSQLCalculoDespuesDeCargarDatos As String
    Protected pCalculoGeneralDelFormulario As cCalculo_GeneralDelFormulario = Nothing
    Public Validador As cCalculo_ValidacionDelFormulario = Nothing
    Public PostModificar As String = String.Empty

    ''' <summary>
    ''' Each insert, save and delete script is paired with a CFDTC_ designer property in
    ''' Todas_Las_Propiedades_Posibles.
    ''' </summary>
    Protected pSQLCalculoAntesDeInsertar As String
    Protected pSQLCalculoAntesDeGuardar As String
    Protected pSQLCalculoEnVezDeGuardar As String
    Protected pSQLCalculoEnVezDeInsertar As String
    Protected pSQLCalculoEnVezDeBorrar As String
    Protected pSQLCalculoDespuesDeInsertar As String
    Protected pSQLCalculoDespuesDeGuardar_ As String
    'Validador
    Protected pSQLValidadorAntesDeBorrar As String
    Protected pSQLCalculoDespuesDeBorrar As String
#End Region 'Scripts
#End Region 'Cálculos

    Public MiXML As String = String.Empty
    ''' <summary>
    ''' When Nothing, MiEsquemaXML falls back to MiCom's schema, but RutaFicheroCargaXML does not.
    ''' </summary>
    Protected pMiEsquemaXML As cSys_EsquemaXMLBase = Nothing
    Protected PropiedadesParaDisenio As cListaDePropiedades = Nothing
    Public AjaxJSInfoNombreControl As String = String.Empty
    Protected pLectorDeFormulario As cCatalogFormulario_Lector = Nothing

    Public Auditable As Boolean = True
    Public AuditarCargaInicial As Boolean = True
    ''' <summary>
    ''' Writing this field directly skips the propagation that the
    ''' Formulario_Renderizado_En_Solo_Lectura setter does to the conditional form.
    ''' </summary>
    Public pFormulario_Renderizado_En_Solo_Lectura As Boolean = False
    Public IdentificadorControlFormulario As String = String.Empty
    Public ColumnaRenombradaPorCoincidirConElId As String = Nothing
#End Region 'Formulario

#Region "Blocket de Notas"
    Protected pDisenoDesdeWeb As Boolean = False

#End Region 'Blocket de Notas
#End Region 'Private
#End Region 'Declaraciones

#Region "Propiedades"

    ''' <summary>
    ''' The getter reads the conditional form's value, and the setter writes both that form and this
    ''' one, so both stay in step. The EstadoDecarga and Estilo setters, by contrast, write only the
    ''' local field.
    ''' </summary>
    Public Property Formulario_Renderizado_En_Solo_Lectura() As Boolean
        Get
            Dim Resultado As Boolean
            If FormularioCondicional IsNot Nothing Then
                Resultado = FormularioCondicional.Formulario_Renderizado_En_Solo_Lectura
            Else
                Resultado = pFormulario_Renderizado_En_Solo_Lectura
            End If
            Return Resultado
        End Get
        Set(ByVal value As Boolean)
            If FormularioCondicional IsNot Nothing Then
                FormularioCondicional.Formulario_Renderizado_En_Solo_Lectura = value
            End If
            pFormulario_Renderizado_En_Solo_Lectura = value
        End Set
    End Property

    Public ReadOnly Property __Nombre() As String
        Get
            Return Nombre
        End Get
    End Property

    ''' <summary>
    ''' The getter follows the chain of conditional forms, so with A conditional on B,
    ''' A.EstadoDecarga returns B's state. The setter changes only A's field, so reading A right
    ''' after setting it still returns B's state.
    ''' </summary>
    Public Property EstadoDecarga() As eEstadoDeCargaDelFormulario
        Get
            Dim Resultado As eEstadoDeCargaDelFormulario
            If FormularioCondicional IsNot Nothing Then
                Resultado = FormularioCondicional.EstadoDecarga
            Else
                Resultado = pEstadoDeCarga
            End If
            Return Resultado
        End Get
        Set(ByVal value As eEstadoDeCargaDelFormulario)
            pEstadoDeCarga = value
        End Set
    End Property

    ''' <summary>
    ''' Same delegation as EstadoDecarga: with a conditional form present, setting Estilo here has
    ''' no visible effect on what the getter returns.
    ''' </summary>
    Public Property Estilo() As eEstiloTabs
        Get
            Dim Resultado As eEstiloTabs
            If FormularioCondicional IsNot Nothing Then
                Resultado = FormularioCondicional.Estilo
            Else
                Resultado = pEstilo
            End If
            Return Resultado
        End Get
        Set(ByVal value As eEstiloTabs)
            pEstilo = value
        End Set
    End Property

    ''' <summary>
    ''' DPLANV2 and V3 always render responsive. V4 reads "responsive" as an integer and treats both
    ''' 1 and -1 as on, so 0 or 2 gives absolute positions. Any other version, including
    ''' _Sindefinir, gives absolute positions.
    ''' </summary>
    Public ReadOnly Property Modorenderizacion() As eModoRenderizacion
        Get
            Dim Resultado As eModoRenderizacion
            Select Case VersionXML
                Case cSys_EsquemaXMLBase.eVersionEsquemaXML.DPLANV2, cSys_EsquemaXMLBase.eVersionEsquemaXML.V3
                    Resultado = cCatalogFormulario.eModoRenderizacion.Responsive
                Case cSys_EsquemaXMLBase.eVersionEsquemaXML.V4
                    Dim ValorResponsive As Integer = CInt(PropiedadesAvanzadas.ItemValueInt("responsive", 0))
                    If ValorResponsive = 1 Or ValorResponsive = -1 Then
                        Resultado = cCatalogFormulario.eModoRenderizacion.Responsive
                    Else
                        Resultado = cCatalogFormulario.eModoRenderizacion.PosicionesAbsolutas
                    End If
                Case Else
                    Resultado = cCatalogFormulario.eModoRenderizacion.PosicionesAbsolutas
            End Select
            Return Resultado
        End Get
    End Property

    ''' <summary>
    ''' Goes through MiEsquemaXML, so the result is _Sindefinir only when neither this form nor
    ''' MiCom has a schema.
    ''' </summary>
    Public ReadOnly Property VersionXML() As cSys_EsquemaXMLBase.eVersionEsquemaXML
        Get
            Dim Resultado As cSys_EsquemaXMLBase.eVersionEsquemaXML
            If MiEsquemaXML Is Nothing Then
                Resultado = cSys_EsquemaXMLBase.eVersionEsquemaXML._Sindefinir
            Else
                Resultado = MiEsquemaXML.Version
            End If
            Return Resultado
        End Get
    End Property

    ''' <summary>
    ''' Reads the field directly, with no fallback to MiCom, so it returns an empty string for a
    ''' form without its own schema even when VersionXML reports a version inherited from MiCom.
    ''' </summary>
    Public ReadOnly Property RutaFicheroCargaXML() As String
        Get
            Dim Resultado As String
            If pMiEsquemaXML Is Nothing Then
                Resultado = String.Empty
            Else
                Resultado = pMiEsquemaXML.RutaUbicacion
            End If
            Return Resultado
        End Get
    End Property

    Public Property MiEsquemaXML() As cSys_EsquemaXMLBase
        Get
            Dim Resultado As cSys_EsquemaXMLBase
            If pMiEsquemaXML Is Nothing Then
                Resultado = MiCom.MiEsquemaXML
            Else
                Resultado = pMiEsquemaXML
            End If
            Return Resultado
        End Get
        Set(ByVal value As cSys_EsquemaXMLBase)
            pMiEsquemaXML = value
        End Set
    End Property

    ''' <summary>
    ''' Queries the columns of TablaDatos on every access and stores each capitalized name as both
    ''' key and value, sorted by name. SortedList.Add throws on a duplicate key, so two columns that
    ''' capitalize to the same name raise an exception.
    ''' </summary>
    Private ReadOnly Property GetTableColumns() As SortedList(Of String, String)
        Get
            Dim Resultado As New SortedList(Of String, String)
            Dim Columnas As cSelect_ = cSQLDesigner.GetAllTableColumns(MiCom, TablaDatos)
            While Not Columnas.EOF
                Dim Columna As String = cUtilCadena.Capitalizar(Columnas.CampoSiExiste(0, "").ToString())
                Resultado.Add(Columna, Columna)
                Columnas.MoveNext()
            End While
            Return Resultado
        End Get
    End Property

    ''' <summary>
    ''' Follows the conditional chain to its last form, e.g. A→B→C returns C.Nombre.
    ''' </summary>
    Public ReadOnly Property FormularioMostrado_Nombre() As String
        Get
            Dim Resultado As String
            If FormularioCondicional Is Nothing Then
                Resultado = Nombre
            Else
                Resultado = FormularioCondicional.FormularioMostrado_Nombre
            End If
            Return Resultado
        End Get
    End Property

    ''' <summary>
    ''' Returns True for any load state below 3, whatever pSinRegistroDeDatos holds. Because it
    ''' reads EstadoDecarga, a conditional form's state decides the result.
    ''' </summary>
    Public ReadOnly Property SinRegistroDeDatos() As Object
        Get
            Dim Resultado As Object
            If CInt(EstadoDecarga) >= 3 Then
                Resultado = pSinRegistroDeDatos
            Else
                Resultado = True
            End If
            Return Resultado
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the state of the deepest form in the conditional chain. The setter
    ''' recurses down the chain and then sets every form on the way back, so the whole chain ends
    ''' with the same state.
    ''' </summary>
    Public Property EstadoDeCarga_ConFormularioCondicional() As eEstadoDeCargaDelFormulario
        Get
            Dim Resultado As eEstadoDeCargaDelFormulario
            If FormularioCondicional IsNot Nothing Then
                Resultado = FormularioCondicional.EstadoDeCarga_ConFormularioCondicional
            Else
                Resultado = EstadoDecarga
            End If
            Return Resultado
        End Get
        Set(ByVal value As eEstadoDeCargaDelFormulario)
            If FormularioCondicional IsNot Nothing Then
                FormularioCondicional.EstadoDeCarga_ConFormularioCondicional = value
            End If
            EstadoDecarga = value
        End Set
    End Property

    ''' <summary>
    ''' Reads "responsive" as a boolean defaulting to False, whereas Modorenderizacion reads the
    ''' same key as an integer. The constructor assigns PropiedadesAvanzadas, so the
    ''' PreloadCheckResponsive_ path runs only if it has been set to Nothing afterwards.
    ''' </summary>
    Public ReadOnly Property PA_Responsive() As Boolean
        Get
            Dim Resultado As Boolean
            If PropiedadesAvanzadas Is Nothing Then
                Resultado = PreloadCheckResponsive_(MiCom, Nombre)
            Else
                Resultado = PropiedadesAvanzadas.ItemValueBool("responsive", False)
            End If
            Return Resultado
        End Get
    End Property

    Public ReadOnly Property Responsive_Status() As Boolean
        Get
            Return PA_Responsive
        End Get
    End Property

    ''' <summary>
    ''' The list is built from the defaults once and cached, but its values are rewritten on every
    ''' access. Fixed designer keys are written first and the scripts next; then every advanced
    ''' property overwrites an entry with the same key, or is appended as an editable text entry
    ''' marked as unsupported.
    ''' </summary>
    Public ReadOnly Property Todas_Las_Propiedades_Posibles() As cListaDePropiedades
        Get
            If PropiedadesParaDisenio Is Nothing Then
                PropiedadesParaDisenio = New cListaDePropiedades()
                ' The empty list created on the previous line is replaced at once by the default
                ' list.
                PropiedadesParaDisenio = PropiedadesAvanzadas.Todas_Las_Propiedades_Posibles_XDefecto(MiCom)
            End If
            PropiedadesParaDisenio.Item("CFDT_NOMBRE").ValorReal = Nombre
            PropiedadesParaDisenio.Item("CFDT_NOMBREEXTERNO").ValorReal = Titulo
            PropiedadesParaDisenio.Item("CFDT_TABLAANEXA").ValorReal = TablaDatos
            ' The combo values come from GetTableColumns, so each access queries the table's
            ' columns again.
            PropiedadesParaDisenio.Item("CFDT_NBCAMPOID").ValoresParaCombo = GetTableColumns
            PropiedadesParaDisenio.Item("CFDT_NBCAMPOID").ValorReal = cUtilCadena.Capitalizar(NbCampoID)
            PropiedadesParaDisenio.Item("CFDT_ESTILO").ValorReal = CInt(Estilo).ToString()
            PropiedadesParaDisenio.Item("CFDT_MODOCALCULO").ValorReal = CInt(ModoCalculo).ToString()
            PropiedadesParaDisenio.Item("CFDT_OMITIRPADREID").ValorReal = CStr(IIf(OmitirPadreId, "1", "0"))
            PropiedadesParaDisenio.Item("CFDT_NOMBRECAMPOFK").ValorReal = pNombrecolumnaPadreId
            PropiedadesParaDisenio.Item("CFDT_CONTROLCAMBIOS").ValorReal = CStr(IIf(ConDiferencias, "1", "0"))
            PropiedadesParaDisenio.Item("CFDT_NCOL").ValorReal = CStr(ncol)
            PropiedadesParaDisenio.Item("CFDT_CONDICIONAL").ValorReal = FormularioCondicional_DynaForm
            ' When there is no validator, the entry keeps whatever value it already had in the
            ' cached list.
            If Validador IsNot Nothing Then
                PropiedadesParaDisenio.Item("CFDT_VALIDADOR").ValorReal = Validador.DynaValidador
            End If
            pAux_InicializarPropiedadTipoCalculo(CType(PropiedadesParaDisenio.Item("CFDTC_PRECARGA_200"), cPropiedad_CalculoFormulario), _SQLCalculoAntesDeCargarDatos)
            pAux_InicializarPropiedadTipoCalculo(CType(PropiedadesParaDisenio.Item("CFDTC_POSTCARGA_201"), cPropiedad_CalculoFormulario), _SQLCalculoDespuesDeCargarDatos)
            If CalculoGeneralDelFormulario IsNot Nothing Then
                pAux_InicializarPropiedadTipoCalculo(CType(PropiedadesParaDisenio.Item("CFDTC_CALCULOGENERAL_202"), cPropiedad_CalculoFormulario), CalculoGeneralDelFormulario.StrCalculo)
            End If
            pAux_InicializarPropiedadTipoCalculo(CType(PropiedadesParaDisenio.Item("CFDTC_PREINSERT_204"), cPropiedad_CalculoFormulario), _SQLCalculoAntesDeInsertar)
            pAux_InicializarPropiedadTipoCalculo(CType(PropiedadesParaDisenio.Item("CFDTC_PRESAVE_205"), cPropiedad_CalculoFormulario), _SQLCalculoAntesDeGuardar)
            pAux_InicializarPropiedadTipoCalculo(CType(PropiedadesParaDisenio.Item("CFDTC_PREDELETE_211"), cPropiedad_CalculoFormulario), _SQLValidadorAntesDeBorrar)
            pAux_InicializarPropiedadTipoCalculo(CType(PropiedadesParaDisenio.Item("CFDTC_REPLACESAVE_206"), cPropiedad_CalculoFormulario), _SQLCalculoEnVezDeGuardar)
            pAux_InicializarPropiedadTipoCalculo(CType(PropiedadesParaDisenio.Item("CFDTC_REPLACEINSERT_207"), cPropiedad_CalculoFormulario), _SQLCalculoEnVezDeInsertar)
            pAux_InicializarPropiedadTipoCalculo(CType(PropiedadesParaDisenio.Item("CFDTC_REPLACEDELETE_208"), cPropiedad_CalculoFormulario), _SQLCalculoEnVezDeBorrar)
            pAux_InicializarPropiedadTipoCalculo(CType(PropiedadesParaDisenio.Item("CFDTC_POSTINSERT_209"), cPropiedad_CalculoFormulario), _SQLCalculoDespuesDeInsertar)
            pAux_InicializarPropiedadTipoCalculo(CType(PropiedadesParaDisenio.Item("CFDTC_POSTSAVE_210"), cPropiedad_CalculoFormulario), _SQLCalculoDespuesDeGuardar)
            pAux_InicializarPropiedadTipoCalculo(CType(PropiedadesParaDisenio.Item("CFDTC_POSTDELETE_212"), cPropiedad_CalculoFormulario), _SQLCalculoDespuesDeBorrar)
            ' Runs after the fixed keys, so an advanced property whose key matches one of them
            ' wins over the value set above.
            For Each Clave As String In PropiedadesAvanzadas.Keys
                Dim Propiedad As cPropiedad = PropiedadesAvanzadas(Clave)
                If PropiedadesParaDisenio.Contains(Clave) Then
                    PropiedadesParaDisenio.Item(Clave).ValorReal = Propiedad.Valor
                Else
                    Dim NuevaPropiedad As New cPropiedadAvanzada(Propiedad.Nombre)
                    NuevaPropiedad.ValorReal = Propiedad.Valor
                    NuevaPropiedad.TipoValor = cPropiedad.eTipoValor.Texto
                    NuevaPropiedad.ModificableXDisenio = True
                    NuevaPropiedad.Titulo = Propiedad.Nombre
                    NuevaPropiedad.Descripcion = "¬Propiedad no soportada en esta versión de Plan"
                    NuevaPropiedad.Grupo = "¬No soportada"
                    PropiedadesParaDisenio.Add(NuevaPropiedad)
                End If
            Next
            ' Removal acts on the cached list, so later accesses start without width_style even if
            ' the style becomes TabsJS or TabsNET.
            If Estilo <> cCatalogFormulario.eEstiloTabs.Estilo_TabsJS And Not (Estilo = cCatalogFormulario.eEstiloTabs.Estilo_TabsNET) Then
                PropiedadesParaDisenio.Remove("width_style")
            End If
            Return PropiedadesParaDisenio
        End Get
    End Property

    ''' <summary>
    ''' Builds the distinct data types of CamposFormulario, keyed by type Id; the first field of
    ''' each type adds it and later fields of the same type are skipped.
    ''' </summary>
    Public ReadOnly Property GetTipoDatosFormulario() As Collection
        Get
            Dim Resultado As New Collection
            For Each Campo As cCatalogProcesoCampo In CamposFormulario
                If Not Resultado.Contains(Campo.Tipo(False).Id) Then
                    Resultado.Add(Campo.Tipo(False), Campo.Tipo(False).Id)
                End If
            Next
            Return Resultado
        End Get
    End Property

    ''' <summary>
    ''' Default indexer that returns the fields of one type keyed by ColumnName. A VB Collection
    ''' throws on a repeated key and compares keys without case, so two fields of that type whose
    ''' column names differ only in case raise an exception.
    ''' </summary>
    Default Public ReadOnly Property GetCampoXTipoDatos(ByVal Idtipo As String) As Collection
        Get
            Dim Resultado As New Collection
            For Each Campo As cCatalogProcesoCampo In CamposFormulario
                If Campo.Tipo(False).Id = Idtipo Then
                    Resultado.Add(Campo, Campo.ColumnName)
                End If
            Next
            Return Resultado
        End Get
    End Property

#End Region 'Propiedades

#Region "Métodos"

    ''' <summary>
    ''' Always stamps the form name on the property, but replaces ValorReal only when a script is
    ''' given. An empty string still overwrites it; Nothing does not.
    ''' </summary>
    Protected Sub pAux_InicializarPropiedadTipoCalculo(ByVal P As cPropiedad_CalculoFormulario, ByVal Script As String)
        P.CatalogFormularioDesigner = Nombre
        If Script IsNot Nothing Then
            P.ValorReal = Script
        End If
    End Sub

    ''' <summary>
    ''' CFDT_CONDICIONAL and CFDT_VALIDADOR return early through their own tables and also update
    ''' the in-memory fields. Every other case adds one value to an update of the annex table,
    ''' changes only the database, and returns False on invalid input. A name matching no case adds
    ''' no value, yet the update is still built and run and True is returned.
    ''' </summary>
    Public Overrides Function ModificarPropiedad_CFD(ByVal P As cPropiedad) As Boolean
        Dim Query As cQueryGen = NewQueryGen
        Query.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA
        Query.TipoOperacion = CType(3, cQueryGen.eTipoOperacion)
        ' CType throws if P is not a cPropiedad_CFD_TABLA.
        Dim Propiedad As cPropiedad_CFD_TABLA = CType(P, cPropiedad_CFD_TABLA)
        Select Case Propiedad.Nombre.ToUpper()
            Case "CFDT_CONDICIONAL"
                FormularioCondicional_DynaForm = Propiedad.Valor
                ' An empty conditional deletes the stored row instead of saving an empty value.
                If cUtilCadena.IsNull(FormularioCondicional_DynaForm) Then
                    Return Delete_Validador_O_Condicional(MiCom.DataModel.CATALOGFORMULARIODESIGNERCONDICIONAL, "CATALOGFORMULARIODESIGNER")
                End If
                Return Save_Validador_O_Condicional(MiCom.DataModel.CATALOGFORMULARIODESIGNERCONDICIONAL, "CATALOGFORMULARIODESIGNER", "DYNAFORM", FormularioCondicional_DynaForm)
            Case "CFDT_VALIDADOR"
                If cUtilCadena.IsNull(Propiedad.Valor) Then
                    Validador = Nothing
                    Return Delete_Validador_O_Condicional(MiCom.DataModel.CATALOGFORMULARIODESIGNERVALIDADOR, "CATALOGFORMULARIODESIGNER")
                End If
                ' Creates the validator on first use, otherwise changes its script, so the save
                ' below always has a non-Nothing Validador.
                If Validador Is Nothing Then
                    Me.Validador = New cCalculo_ValidacionDelFormulario(MiCom, Propiedad.Valor)
                Else
                    Validador.DynaValidador = Propiedad.Valor
                End If
                Return Save_Validador_O_Condicional(MiCom.DataModel.CATALOGFORMULARIODESIGNERVALIDADOR, "CATALOGFORMULARIODESIGNER", "DYNAVALIDADOR", Validador.DynaValidador)
            Case "CFDT_NBCAMPOID"
                ' An empty id column name is refused with False and nothing is written.
                If cUtilCadena.IsNull(P.Valor) Then
                    Return False
                End If
                Query.AddValue("P", P.Valor.ToLower(), CType(3, cQueryGen.eTipoDato), "NBCAMPOID")
            Case "CFDT_NOMBREEXTERNO"
                Query.AddValue("P", P.Valor, CType(3, cQueryGen.eTipoDato), "NOMBREEXTERNO")
            Case "CFDT_ESTILO"
                ' A non-numeric style is refused with False and nothing is written.
                If Not IsNumeric(P.Valor) Then
                    Return False
                End If
                Query.AddValue("P", CInt(P.Valor), CType(1, cQueryGen.eTipoDato), "ESTILO")
            Case "CFDT_MODOCALCULO"
                If Not IsNumeric(P.Valor) Then
                    Return False
                End If
                Query.AddValue("P", CInt(P.Valor), CType(1, cQueryGen.eTipoDato), "MODOCALCULO")
            Case "CFDT_OMITIRPADREID"
                ' Converted by Str2Bool with False as the fallback, then stored as 1 or 0.
                Query.AddValue("P", IIf(cUtilCadena.Str2Bool(P.Valor, False), 1, 0), CType(1, cQueryGen.eTipoDato), "OMITIRPADREID")
            Case "CFDT_NOMBRECAMPOFK"
                Query.AddValue("P", P.Valor, CType(3, cQueryGen.eTipoDato), "NOMBREPADREID")
            Case "CFDT_CONTROLCAMBIOS"
                Query.AddValue("P", IIf(cUtilCadena.Str2Bool(P.Valor, False), 1, 0), CType(1, cQueryGen.eTipoDato), "CONDIFERENCIAS")
            Case "CFDT_NCOL"
                If Not IsNumeric(P.Valor) Then
                    Return False
                End If
                Query.AddValue("P", CInt(P.Valor), CType(1, cQueryGen.eTipoDato), "NCOL")
        End Select
        ' Targets the row whose lowercased CATALOGFORMULARIODESIGNER equals the lowercased,
        ' trimmed Nombre, so " MiForm " matches a stored "miform".
        Query.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("CATALOGFORMULARIODESIGNER"), CType(1, cQueryGen.eTipoCond), Query.AddParam(New cQueryGen.cParam("F", Nombre.ToLower().Trim(), CType(3, cQueryGen.eTipoDato)))))
        Query.Build_And_Execute_Update()
        Return True
    End Function

#End Region 'Métodos
End Class
