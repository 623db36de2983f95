Imports _Comunes
Imports [hlp] = _Comunes.cFuncionesAux

''' -----------------------------------------------------------------------------
''' Project	 : _Apuntes
''' Class	 : cCalculo_Botones
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Calculo acccionado desde las distintas posibilidades(Onclik de la etiquetamos q cuenta)
''' ya que el labrl de la tab tiene una zona comun y una zona especifica
''' en la que se puede hacer un refresco de la zona especifica
''' </summary>
''' -----------------------------------------------------------------------------
<Serializable()> Public Class cCalculo_Botones
    Inherits cCalculo

    'se utiliza para indicar las funciones a ejecutar,
    'poniendole el prefijo a la tabla/columna
    Public FuncionesResultadoCalculo As cCalculoAccionResultados = Nothing

#Region " Constructor "

    Public Sub New(ByRef Com As cComunArea, ByVal aStrCalculo As String)
        MyBase.New(Com)
        StrCalculo = aStrCalculo
    End Sub

#End Region

#Region " Metodos Generales "
    ' El cálculo tiene las modalidades siguientes:
    '
    '  1)  Una Select SQL sobre algún o algunos Dato/s procedente/s de una consulta a Servidor que contiene un Dato de Tipo Caracteres que 
    '      es el que define su comportamiento necesario:
    '      UPD |Pais| Prueba SQL [Sustituido] ;|Hombre displa1[Sustituido]
    '
    '      A su vez se admite que un Caracteres de Tipo Fórmula 
    '      pueda contener sentencias SQL, que se utilizarían cuando estuvieran 
    '      relacionados con algún otro Objeto que es lo que deberemos indicar 
    '      mediante los menous correspondientes.
    '
    '  2) Un Script en Lenguaje JavaScript que debe ser evaluado por un MotorScript que 
    '      deberá ser BaseDeDatos. Para poder utilizarlo, los distintos Caracteres que
    '      intervienen en un Cálculo de este estilo:
    '       1.-Deberán estar previamente bi-convertidos.
    '       2.-En el momento que se lanza el Cálculo el Scipt será preprocesado 
    '           a un Script ya en Lenguaje JavaScript que podrá ser utilizado 
    '           sin restricciones.

    '¿Que tipo de calculo es?,(Normal,ScriptLenguajeJavaScript])
    Public Overrides Function ResultadoCalculo(ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String, ByVal DgbTipo As cDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try
            Try
                If cUtilCadena.IsNull(StrCalculo) Then
                    Return String.Empty
                End If

                'primero miramos si es script o una consulta
                If StrScript2TipoCalculo(StrCalculo) = eTipoMotorCalculo.Script_JScript Then
                    'Si tiene caracteres de puntuación/operaciones es un script js
                    Return ResultadoCalculo_JSCRIP(StrCalculo, aAgenda, aCatProceso, aFormulario, aMensaje)
                End If

                Dim TxtSql As String = cUtilSustituirVariables.SustituirVariables(MiCom, StrCalculo, aAgenda, "", aCatProceso, aFormulario, cDatoProceso.eModoSqlValue.AniadirComillas, False, True, True)

                Return ResultadoCalculo_SQL(TxtSql, aMensaje, DgbTipo, DbgInfo)

            Catch ex As Exception
                TrataError(ex, "ResultadoCalculo")
                Return Nothing
            End Try

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Overrides Function ResultadoCalculo_SQL(ByVal TxtSQL As String, ByRef aMensaje As String, ByVal DgbTipo As cDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try
            Dim Sel As cSelectDataset_ = Nothing

            Try
                Sel = pBaseEjecutaSQL(TxtSQL, DgbTipo, DbgInfo)
            Catch ex As Exception
                aMensaje = ex.Message
                Return Nothing
            End Try

            If Sel.EOF Then
                Return String.Empty
            End If

            Dim StrFirst As String = Sel.Campo(0).ToString()

            If cUtilCadena.IsNull(StrFirst.Trim) Then
                Return String.Empty
            End If

            FuncionesResultadoCalculo = New cCalculoAccionResultados(BaseDatos, Sel)

            If Not FuncionesResultadoCalculo.ContieneFunciones Then
                Resultado = New cCalculoResultado()
                Resultado.Resultado = StrFirst
                Return StrFirst
            End If

            Return FuncionesResultadoCalculo
        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_SQL")
            Return Nothing
        End Try
    End Function

    Public Overrides Function ResultadoCalculo_JSCRIP(ByVal aStrScript As String, ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String) As Object
        Try
            Dim Pro As cProceso = Nothing
            If aCatProceso IsNot Nothing Then
                Pro = aCatProceso.MiProceso
            End If

            'Evalua el script
            Dim Evaluator As New cCalculoScriptEvaluator_Etiqueta_OnClick(MiCom, aFormulario, Pro)
            Dim ResultadoScript As cCalcResultadoScript = Evaluator.EvaluaScript(aStrScript, aMensaje)

            'el resultado debe ser la funcion a ejecutar
            If ResultadoScript Is Nothing Then
                Return String.Empty
            End If

            FuncionesResultadoCalculo = New cCalculoAccionResultados(BaseDatos, CType(ResultadoScript, cCalcResultadoScript_ConFuncionesComoResultado))

            If Not FuncionesResultadoCalculo.ContieneFunciones Then
                Resultado = New cCalculoResultado()
                Resultado.Resultado = FuncionesResultadoCalculo.ResultadoSinFuncion
                Return Resultado.Resultado
            End If

            Return FuncionesResultadoCalculo

        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_JSCRIP")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''  true si contiene funciones, para saber lo que hay q refrescar
    ''' </summary>
    Public ReadOnly Property ContieneFunciones() As Boolean
        Get
            If FuncionesResultadoCalculo Is Nothing Then Return False
            If FuncionesResultadoCalculo.Resultados Is Nothing Then Return False
            Return FuncionesResultadoCalculo.ContieneFunciones
        End Get
    End Property

    ''' <value>true si contiene funciones, para saber lo que hay q refrescar</value>
    Public ReadOnly Property ContieneFuncionesRefresco(ByVal EstiloTab As cCatalogFormulario.eEstiloTabs) As Boolean
        Get
            If FuncionesResultadoCalculo Is Nothing Then Return False
            If FuncionesResultadoCalculo.Resultados Is Nothing Then Return False
            Return FuncionesResultadoCalculo.ContieneFuncionesRefresco(EstiloTab)
        End Get
    End Property

#End Region

End Class


''' -----------------------------------------------------------------------------
''' Project	 : _Apuntes
''' Class	 : cCalculo_EdicionCampoFormulario
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' clase para los cálculo que provienen de una tab/etiqueta con comportamiento de "Botones"
''' </summary>
''' -----------------------------------------------------------------------------
<Serializable()> Public Class cCalculo_EdicionCampoFormulario
    Inherits cCalculo_ConFuncionesComoResultados

    Protected pIdElementoSeleccionado As String = String.Empty

    Public Sub New(ByRef aFormulario As cCatalogFormulario, ByVal aTxtSql As String, ByVal aCampoForm As cCatalogProcesoCampo_Formulario)
        MyBase.New(aFormulario)
        Me.StrCalculo = aTxtSql
        Me.MiCampo = aCampoForm
    End Sub

#Region " Metodos Generales "

    Public Overrides Function LoadXRow(ByRef Sel As cSelect_) As Boolean
    End Function
    Public Overrides Function LoadXXML(ByRef aXMLCalc As System.Xml.XmlNode, ByVal NombreFormulario As String, ByVal NombreColumna As String) As Boolean
    End Function

    Public Function ResultadoCalculoXElementoSeleccionado(ByVal IdElementoSeleccionado As String, ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario) As Object
        Try
            'GUARDO EL ID PARA
            'QUE EL CALCULO SQL SEA CAPAZ DE REALIZAR LA SUSTITUCION DEL PREFIJO
            'SOBRE EL IDENTIFICADOR QUE ES "ID_PAIS"
            pIdElementoSeleccionado = IdElementoSeleccionado
            If cUtilCadena.IsNull(StrCalculo) Then Return Nothing

            FuncionesResultadoCalculo = Nothing
            Dim aMensaje As String = String.Empty

            If StrScript2TipoCalculo(StrCalculo) = eTipoMotorCalculo.Script_JScript Then
                Dim Pro As cProceso = Nothing
                If aCatProceso IsNot Nothing Then Pro = aCatProceso.MiProceso
                Return ResultadoCalculoXElementoSeleccionado_JSCRIP(StrCalculo, IdElementoSeleccionado, aAgenda, Pro, aFormulario, aMensaje)
            End If

            '''///////////////////////////////////////////////////////////////////////////////
            'consulta de comportamiento, no script
            '''///////////////////////////////////////////////////////////////////////////////
            Dim TxtSql As String = cUtilSustituirVariables.SustituirVariables(MiCom, StrCalculo, aAgenda, "", aCatProceso, aFormulario _
                , cDatoProceso.eModoSqlValue.AniadirComillas, False, True, True)

            TxtSql = cUtilSustituirVariables.SustituirVariable_IdElementoSeleccionado_(TxtSql, IdElementoSeleccionado, cDatoProceso.eModoSqlValue.SinAniadirComillas)

            Return MyBase.ResultadoCalculo_SQL(TxtSql, aMensaje, cDebugItem.eTipoCodigo.SelectComportamiento, MiCampo.TrazaParaDebug & " [ Click ]")

        Catch ex As Exception
            TrataError(ex, "ResultadoCalculoXElementoSeleccionado:" & IdElementoSeleccionado)
            Return Nothing
        End Try
    End Function

    Public Function ResultadoCalculoXElementoSeleccionado_JSCRIP(ByVal aStrScript As String, ByVal aIdElementoSeleccionado As String, ByVal aAgenda As cAgenda, ByVal aProceso As cProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String) As Object
        Try
            Dim eval As New cCalculoScriptEvaluator_AccionAlEditarCampoFormulario(MiCom, aIdElementoSeleccionado, aFormulario, aProceso)
            Dim Resultado As cCalcResultadoScript = eval.EvaluaScript(aStrScript, aMensaje)

            If Resultado Is Nothing Then Return String.Empty

            FuncionesResultadoCalculo = New cCalculoAccionResultados(BaseDatos, CType(Resultado, cCalcResultadoScript_ConFuncionesComoResultado))

            If Not FuncionesResultadoCalculo.ContieneFunciones Then
                Me.Resultado = New cCalculoResultado()
                Me.Resultado.Resultado = FuncionesResultadoCalculo.ResultadoSinFuncion
                Return Me.Resultado.Resultado
            End If

            Return FuncionesResultadoCalculo
        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_JSCRIP")
            Return Nothing
        End Try
    End Function


#End Region

End Class

''' -----------------------------------------------------------------------------
''' Project	 : Apuntes
''' Class	 : cCalculo_TabOnLoad
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' cálculo para ejecutar ejecutar el comportamiento de un Tab al cargarse las pestañas en Estilo
''' </summary>
''' -----------------------------------------------------------------------------
<Serializable()> Public Class cCalculo_TabOnLoad
    Inherits cCalculo

    Public MiTab As cCatalogFormularioBloque = Nothing
    Protected pCamposImplicados As Collection

#Region " Constuctor "
    Public Sub New(ByRef Com As cComunArea, ByVal aTab As cCatalogFormularioBloque)
        MyBase.New(Com)
        Me.MiTab = aTab
    End Sub

    Public Sub New(ByRef Com As cComunArea, ByVal aTab As cCatalogFormularioBloque, ByVal aStrCalculo As String)
        MyBase.New(Com)
        Me.MiTab = aTab
        Me.StrCalculo = aStrCalculo
    End Sub
#End Region

#Region " Propiedades "
    Public ReadOnly Property Miformulario() As cCatalogFormulario
        Get
            If MiTab Is Nothing Then Return Nothing
            Return MiTab.MiFormulario
        End Get
    End Property
#End Region

#Region " Rutinas Generales "

    Public Overrides Function ResultadoCalculo_SQL(ByVal TxtSQL As String, ByRef aMensaje As String, ByVal DgbTipo As cDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try
            Dim Sel As cSelectDataset_ = Nothing

            Sel = pBaseEjecutaSQL(TxtSQL, DgbTipo, DbgInfo)

            If Sel.EOF Then
                Resultado = New cCalculoResultado_ParaTabOnload()
            Else
                Resultado = New cCalculoResultado_ParaTabOnload(Sel)
            End If

            Return Resultado
        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_SQL")
        End Try
    End Function

    Public Overrides Function ResultadoCalculo_JSCRIP(ByVal aStrScript As String, ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String) As Object
        Try
            Dim Pro As cProceso = Nothing
            If aCatProceso IsNot Nothing Then
                Pro = aCatProceso.MiProceso
            End If
            Dim Evaluator As New cCalculoScriptEvaluator_Tab(MiCom, aFormulario, Pro)
            'Evalua el script
            Dim Resultado As cCalcResultadoScript_Tab = CType(Evaluator.EvaluaScript(aStrScript, aMensaje), cCalcResultadoScript_Tab)

            'el resultado debe ser la funcion a ejecutar
            If Resultado Is Nothing Then Return String.Empty

            Me.Resultado = New cCalculoResultado_ParaTabOnload(Resultado)

            Return Me.Resultado
        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_JSCRIP")
        End Try
    End Function

#End Region

End Class
