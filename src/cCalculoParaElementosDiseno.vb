Imports _Comunes
''' -----------------------------------------------------------------------------
''' Project	 : _Apuntes
''' Class	 : cCalculo_ParaDefinirUnReport
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Clase calculo para cDefinirUnReport
''' </summary>
''' -----------------------------------------------------------------------------
<Serializable()> Public Class cCalculo_ParaDefinirUnReport
    Inherits cCalculo_ElementoDiseno

#Region " Contructores "
    ''' <summary>
    ''' Hands the catalog form that owns this design element to cCalculo_ElementoDiseno. The
    ''' calculation methods below then work on the inherited MiCom and Resultado.
    ''' </summary>
    Public Sub New(ByRef aFormulario As cCatalogFormulario)
        MyBase.New(aFormulario)
    End Sub
#End Region

#Region " Metodos Generales "

    ''' <summary>
    ''' Runs SQL whose variables have already been substituted, through pBaseEjecutaSQL. A result
    ''' set that is at EOF right away yields Nothing and leaves Resultado as it was. Otherwise the
    ''' dataset is wrapped in a report result, which is stored in Resultado so ResultadoReport can
    ''' read it, and is also returned. Any exception is passed to TrataError and the method returns
    ''' Nothing.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_SQL(ByVal TxtSQL As String, ByRef aMensaje As String, ByVal DgbTipo As cDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try
            Dim Sel As cSelectDataset_ = Nothing

            Sel = pBaseEjecutaSQL(TxtSQL, DgbTipo, DbgInfo)


            If Sel.EOF Then Return Nothing

            Resultado = New cCalculoFormularioResultadoReport(Sel, MiCom)

            Return Resultado

        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_SQL")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The process is optional. When aCatProceso is Nothing, the evaluator receives a Nothing
    ''' process along with the form and MiCom.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_JSCRIP(ByVal aStrScript As String, ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String) As Object
        Try
            'No tiene campos implicados
            Dim Pro As cProceso = Nothing
            If aCatProceso IsNot Nothing Then Pro = aCatProceso.MiProceso
            Dim evaluator As New cCalculoScriptEvaluator_DefinirUnReport(MiCom, aFormulario, Pro)
            ' CType throws InvalidCastException if the evaluator returns another result type, and
            ' the Catch turns that into Nothing. This local variable hides the inherited
            ' Resultado, which is why the field is written through Me below.
            Dim Resultado As cCalcResultadoScript_DefinirUnReport = CType(evaluator.EvaluaScript(aStrScript, aMensaje), cCalcResultadoScript_DefinirUnReport)

            If Resultado Is Nothing Then Return Nothing

            ' Without Me, this assignment would go to the local script result and the stored
            ' report result would not change.
            Me.Resultado = New cCalculoFormularioResultadoReport(Resultado, MiCom)
            Return Me.Resultado
        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_JSCRIP")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recalculates through the base ResultadoCalculo and discards the object it returns. Callers
    ''' read the outcome afterwards through ResultadoReport.
    ''' </summary>
    Public Overrides Sub ActualizarResultadoCalculo(ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String, ByVal DgbTipo As cDebugItem.eTipoCodigo, ByVal DbgInfo As String)
        MyBase.ResultadoCalculo(aAgenda, aCatProceso, aFormulario, aMensaje, DgbTipo, DbgInfo)
    End Sub

#End Region

#Region " Metodos Auxiliares "
    ''' <summary>
    ''' Typed view of the stored Resultado. It is Nothing until a calculation has stored a result.
    ''' CType throws if Resultado holds an object of another type.
    ''' </summary>
    Public ReadOnly Property ResultadoReport() As cCalculoFormularioResultadoReport
        Get
            If Resultado Is Nothing Then Return Nothing
            Return CType(Resultado, cCalculoFormularioResultadoReport)
        End Get
    End Property
#End Region
End Class

''' -----------------------------------------------------------------------------
''' Project	 : _Apuntes
''' Class	 : cCalculo_ParaDefinirUnJRVisor
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' clase para DefinirUnJRVisor
''' </summary>
''' -----------------------------------------------------------------------------
<Serializable()> Public Class cCalculo_ParaDefinirUnJRVisor
    Inherits cCalculo

#Region " Contructores "

    ''' <summary>
    ''' Built from the common area alone and derived from cCalculo, so no catalog form is attached
    ''' to this calculation.
    ''' </summary>
    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
    End Sub

#End Region

#Region " Metodos Generales "

    ''' <summary>
    ''' Same flow as the report SQL method, but it builds a JRVisor result. There is no Try block
    ''' here, so exceptions from executing the SQL reach the caller instead of TrataError.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_SQL(ByVal TxtSQL As String, ByRef aMensaje As String, ByVal DgbTipo As cDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Dim Sel As cSelectDataset_ = Nothing

        Sel = pBaseEjecutaSQL(TxtSQL, DgbTipo, DbgInfo)


        If Sel.EOF Then Return Nothing

        Resultado = New cCalculoFormularioResultadoJRVisor(Sel, MiCom)

        Return Resultado

    End Function

    ''' <summary>
    ''' The evaluator receives only MiCom. The agenda, process and form arguments are not passed to
    ''' it.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_JSCRIP(ByVal aStrScript As String, ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String) As Object
        Try

            'No tiene campos implicados
            Dim evaluator As New cCalculoScriptEvaluator_DefinirUnJRVisor(MiCom)
            Dim Resultado As cCalcResultadoScript_DefinirUnJRVisor = CType(evaluator.EvaluaScript(aStrScript, aMensaje), cCalcResultadoScript_DefinirUnJRVisor)

            If Resultado Is Nothing Then Return Nothing

            ' Me selects the inherited field over the local script result declared above.
            Me.Resultado = New cCalculoFormularioResultadoJRVisor(Resultado, MiCom)
            Return Me.Resultado
        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_JSCRIP")
            Return Nothing
        End Try
    End Function

#End Region

End Class

''' -----------------------------------------------------------------------------
''' Project	 : _Apuntes
''' Class	 : cCalculo_ParaDefinirUnSubformulario
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Cálculo para cDefinirUnSubformulario
''' </summary>
''' -----------------------------------------------------------------------------
<Serializable()> Public Class cCalculo_ParaDefinirUnSubformulario
    Inherits cCalculo_ElementoDiseno

#Region " Contructores "

    ''' <summary>
    ''' Passes the owning catalog form to the design-element base, as the report calculation does.
    ''' </summary>
    Public Sub New(ByRef aFormulario As cCatalogFormulario)
        MyBase.New(aFormulario)
    End Sub

#End Region

#Region " Metodos Generales "

    ''' <summary>
    ''' Chooses the engine from StrCalculo. A null or empty StrCalculo returns Nothing. Text that
    ''' StrScript2TipoCalculo classifies as JScript goes unchanged to the script path. Any other
    ''' type is treated as SQL, after cUtilSustituirVariables fills in agenda, process and form
    ''' values with quotes added (AniadirComillas). Either branch stores its object in Resultado and
    ''' returns it.
    ''' </summary>
    Public Overrides Function ResultadoCalculo(ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String, ByVal DgbTipo As cDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try
            If cUtilCadena.IsNull(StrCalculo) Then Return Nothing
            If StrScript2TipoCalculo(Me.StrCalculo) = eTipoMotorCalculo.Script_JScript Then
                ' The script method only returns its object, so this assignment is what stores the
                ' script outcome in Resultado.
                Resultado = ResultadoCalculo_JSCRIP(StrCalculo, aAgenda, aCatProceso, aFormulario, aMensaje)
            Else
                ' The empty string and the three boolean flags are passed as they are; how they
                ' affect substitution is decided inside SustituirVariables.
                Dim TxtSQL As String = cUtilSustituirVariables.SustituirVariables(MiCom, StrCalculo, aAgenda, "", aCatProceso, aFormulario, cDatoProceso.eModoSqlValue.AniadirComillas, False, True, True)
                Resultado = ResultadoCalculo_SQL(TxtSQL, aMensaje, DgbTipo, DbgInfo)
            End If
            Return Resultado
        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo")
            Return Nothing
        End Try
    End Function

    Public Overrides Function ResultadoCalculo_SQL(ByVal TxtSQL As String, ByRef aMensaje As String, ByVal DgbTipo As cDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try
            Dim Sel As cSelectDataset_ = Nothing

            Sel = pBaseEjecutaSQL(TxtSQL, DgbTipo, DbgInfo)

            If Sel.EOF Then
                Return Nothing
            End If

            ' Unlike the report and JRVisor results, the subform result is built from the dataset
            ' alone, without MiCom.
            Resultado = New cCalculoFormularioResultadoSubformulario(Sel)

            Return Resultado
        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_SQL")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a new subform result without storing it. ResultadoCalculo is the method that assigns
    ''' it to Resultado.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_JSCRIP(ByVal aStrScript As String, ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String) As Object
        Try
            Dim Pro As cProceso = Nothing
            If aCatProceso IsNot Nothing Then Pro = aCatProceso.MiProceso
            'No tiene campos implicados
            Dim evaluator As New cCalculoScriptEvaluator_DefinirSubformulario(MiCom, aFormulario, Pro)
            Dim Resultado As cCalcResultadoScript = evaluator.EvaluaScript(aStrScript, aMensaje)
            'el resultado debe ser la funcion a ejecutar
            If Resultado Is Nothing Then Return Nothing

            ' If the evaluator returns a script result of another type, CType throws and the Catch
            ' yields Nothing.
            Return New cCalculoFormularioResultadoSubformulario(CType(Resultado, cCalcResultadoScript_DefinirSubformulario))

        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_JSCRIP")
            Return Nothing
        End Try
    End Function

    Public Overrides Sub ActualizarResultadoCalculo(ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String, ByVal DgbTipo As cDebugItem.eTipoCodigo, ByVal DbgInfo As String)
        ' Calls this class's own override, so refreshing applies the same JScript-or-SQL choice
        ' and stores the outcome in Resultado.
        ResultadoCalculo(aAgenda, aCatProceso, aFormulario, aMensaje, DgbTipo, DbgInfo)
    End Sub

#End Region

#Region " Metodos Auxiliares "

    ''' <summary>
    ''' No Nothing check is needed here, because CType of Nothing to a class type gives Nothing. An
    ''' object of another type still throws.
    ''' </summary>
    Public ReadOnly Property ResultadoCtypeSubformulario() As cCalculoFormularioResultadoSubformulario
        Get
            Return CType(Resultado, cCalculoFormularioResultadoSubformulario)
        End Get
    End Property

#End Region
End Class
