Imports _Comunes
''' -----------------------------------------------------------------------------
''' Project	 : _Apuntes
''' Class	 : cCalculo_ValidacionDelFormulario
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' clase de cálculo para  la validación de los radio buttons/combo /listas
''' </summary>
''' -----------------------------------------------------------------------------
<Serializable()> Public Class cCalculo_ValidacionDelFormulario
    Inherits cCalculo_paraCalculosDeResultadosMultiples


    ''' <summary>
    ''' ///////////////////////////////////////////////////////////
    ''' Propiedades TEMPORALES
    ''' Estas propiedades están en la misma clase Base
    ''' aparentemente no deberían duplicarse para esta clase que 
    ''' proviene de la misma base.
    '''  Las Siguientes son utilizadas para ser habilitadas en los controles
    '''  en actividades de salida relacionados con Objetos
    ''' ///////////////////////////////////////////////////////////
    ''' </summary>
    Public IdSeleccionado As String = String.Empty

#Region " Constructores "
    Public Sub New(ByRef Com As cComunArea, ByVal aDynaValidador As String)
        MyBase.New(Com)

        Me.DynaValidador = aDynaValidador
    End Sub
    Public Sub New(ByRef Com As cComunArea, ByVal aDynaValidador As String, ByVal aIdSeleccionado As String)
        Me.New(Com, aDynaValidador)

        Me.IdSeleccionado = aIdSeleccionado
    End Sub

#End Region

    Public Overrides Function clonarF(ByRef aFormulario As cCatalogFormulario) As cCalculo
        Dim Resultado As New cCalculo_ValidacionDelFormulario(aFormulario.MiCom, Me.DynaValidador())
        Resultado.NombreFormulario = Me.NombreFormulario
        Resultado.NombreColumna = Me.NombreColumna
        Resultado.StrCalculo = Me.StrCalculo
        Return Resultado
    End Function

    Public Overrides Function ResultadoCalculo(ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String, ByVal DgbTipo As cDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try
            'Teóricamente no debe salir de esta simple Condición
            'del Formulario deberíamos obtener los datos de todas los Áreas y Bloques
            If cUtilCadena.IsNull(DynaValidador) Then Return Nothing

            If StrScript2TipoCalculo(Me.DynaValidador) = eTipoMotorCalculo.Script_JScript Then
                Return ResultadoCalculo_JSCRIP(DynaValidador, aAgenda, aCatProceso, aFormulario, aMensaje)
            Else
                Dim TxtSQL As String = cUtilSustituirVariables.SustituirVariables(MiCom, Me.DynaValidador, aAgenda, "", aCatProceso, aFormulario, cDatoProceso.eModoSqlValue.AniadirComillas, True, True, True)
                Return ResultadoCalculo_SQL(TxtSQL, aMensaje, DgbTipo, DbgInfo)
            End If

        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo")
            Return Nothing
        End Try

    End Function

    Public Overrides Function ResultadoCalculo_SQL(ByVal TxtSQL As String, ByRef aMensaje As String, ByVal DgbTipo As cDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try
            TxtSQL = cUtilSustituirVariables.SustituirVariable_IdElementoSeleccionado_(TxtSQL, Me.IdSeleccionado, cDatoProceso.eModoSqlValue.SinAniadirComillas)
            Dim Sel As cSelectDataset_ = Nothing

            Sel = pBaseEjecutaSQL(TxtSQL, DgbTipo, DbgInfo)

            If Sel.EOF Then
                Resultado = New cCalculoValidacionFormularioResultado(MiCom)
                Return Resultado
            End If

            Resultado = New cCalculoValidacionFormularioResultado(MiCom, Sel)
            Return Resultado
        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_SQL")
            Return Nothing
        End Try
    End Function

    Public Overrides Function ResultadoCalculo_JSCRIP(ByVal aStrScript As String, ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String) As Object
        Try
            Dim Pro As cProceso = Nothing
            If aCatProceso IsNot Nothing Then Pro = aCatProceso.MiProceso
            'No tiene campos implicados
            Dim evaluator As New cCalculoScriptEvaluator_FormularioValidador(MiCom, aFormulario, Pro, Me.MiCampo)
            evaluator.IdElementoSeleccionado = Me.IdSeleccionado
            Dim Resultado As cCalcResultadoScript_FormularioValidador = CType(evaluator.EvaluaScript(aStrScript, aMensaje), cCalcResultadoScript_FormularioValidador)
            'el resultado debe ser la funcion a ejecutar
            If Resultado Is Nothing Then
                Me.Resultado = Nothing
                Return String.Empty
            End If
            Me.Resultado = New cCalculoValidacionFormularioResultado(MiCom, Resultado)
            Return Me.Resultado
        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_JSCRIP")
            Return Nothing
        End Try
    End Function

#Region " Metodos Generales "
    '''///////////////////////////////////////////////////////////////////////////////////////
    ''' Property a nivel DE FORMULARIO para gestionar las "propiedades adicionales" PREDEFINIDAS
    ''' válidas. El formulario Valida SIEMPRE antes de Actualizar
    '''//////////////////////////////////////////////////////////////////////////////////////
    Public ReadOnly Property ResultadoValidacion() As cCalculoValidacionFormularioResultado
        Get
            If Resultado IsNot Nothing Then
                Return CType(Resultado, cCalculoValidacionFormularioResultado)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Property DynaValidador() As String
        Get
            Return Me.StrCalculo
        End Get
        Set(ByVal Value As String)
            Me.StrCalculo = Value
        End Set
    End Property

#End Region
End Class
