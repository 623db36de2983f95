Imports _Comunes
Imports System.Web
<Serializable()> Public Class cCalculo_EtiquetaOnLoad
    Inherits cCalculo_ElementoDiseno


    Public Sub New(ByRef aFormulario As cCatalogFormulario)
        MyBase.New(aFormulario)
    End Sub

    ''' <summary>
    ''' Unlike the base clone, Asincrono is not copied, so the clone keeps whatever its constructor
    ''' leaves there.
    ''' </summary>
    Public Overrides Function clonarF(ByRef aFormulario As cCatalogFormulario) As cCalculo
        Return New cCalculo_EtiquetaOnLoad(aFormulario) With {.NombreFormulario = Me.NombreFormulario, _
                                     .NombreColumna = Me.NombreColumna, _
                                     .StrCalculo = Me.StrCalculo}
    End Function

    Public Overrides Function ResultadoCalculo(ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String, ByVal DgbTipo As CDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try
            Try
                If cUtilCadena.IsNull(Me.StrCalculo) Then Return Nothing

                '' Si el calculo es un script js entonces
                If StrScript2TipoCalculo(StrCalculo) = eTipoMotorCalculo.Script_JScript Then
                    ' The script path returns a label result object, not a plain value.
                    Return Me.ResultadoCalculo_JSCRIP(StrCalculo, aAgenda, aCatProceso, aFormulario, aMensaje)
                End If

                '' La propiedad AplicaDefecto que sera verdadera en el caso de la etiqueta de OnLoad
                '' Aun cuando la agenda tenga proceso y el proceso tenga datos de proceso, 
                '' Estas variables no se deben sustituir por los datos del proceso.
                '' Pero si se deben sustituir por los valores defecto.
                Dim strSQL As String = cUtilSustituirVariables.SustituirVariables(MiCom, Me.StrCalculo, aAgenda, "", aCatProceso, aFormulario, cDatoProceso.eModoSqlValue.AniadirComillas, True, True, True, 0)

                '' Una vez sustituidas las variables sin valores de proceso por los valores por defecto (si los tuviera)
                '' Evaluamos el script y sustituimos las variables que quedansin diferencia de si tiene Defecto o No
                Return Me.ResultadoCalculo_SQL(strSQL, aMensaje, DgbTipo, DbgInfo)

            Catch ex As Exception
                Me.TrataError(ex, "ResultadoCalculo", "", False)
                Return Nothing
            End Try
        Catch ex As Exception
            ' Reached only if TrataError itself throws; that error is discarded and Nothing is
            ' returned.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Unlike the base class, no rows gives Nothing rather than String.Empty. The result is the
    ''' cCalculoResultado_ParaEtiqueta_Onload built from the whole selection, and it is also kept in
    ''' Resultado.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_SQL(ByVal TxtSQL As String, ByRef aMensaje As String, ByVal DgbTipo As CDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try

            Dim Sel As cSelectDataset_ = Me.pBaseEjecutaSQL(TxtSQL, DgbTipo, DbgInfo)
            '' SI no hay resultado de devuelve un valor vacio como resultado.

            If Sel.EOF Then Return Nothing

            Me.Resultado = New cCalculoResultado_ParaEtiqueta_Onload(Sel)
            Return Me.Resultado

        Catch ex As Exception
            Me.TrataError(ex, "ResultadoCalculo_SQL", "", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' When aCatProceso is Nothing, the evaluator receives Nothing as the process. A Nothing script
    ''' result returns before Resultado is assigned, so Resultado keeps its earlier value.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_JSCRIP(ByVal aStrScript As String, ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String) As Object
        Try
            Dim aProceso As cProceso = Nothing
            If Not aCatProceso Is Nothing Then
                aProceso = aCatProceso.MiProceso
            End If
            Dim Evaluator As New cCalculoScriptEvaluator_EtiquetaOnLoad(MiCom, aFormulario, aProceso)
            Dim calcRes As cCalcResultadoScript_EtiquetaOnLoad = Evaluator.EvaluaScript(aStrScript, aMensaje)
            If calcRes Is Nothing Then Return Nothing

            Me.Resultado = New cCalculoResultado_ParaEtiqueta_Onload(calcRes)
            Return Me.Resultado

        Catch ex As Exception
            Me.TrataError(ex, "ResultadoCalculo_JSCRIP", "", False)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same as ResultadoCalculo_JSCRIP, but the evaluator is built with the id of the selected
    ''' table row.
    ''' </summary>
    Public Overridable Function ResultadoCalculoConIdElementoSeleccionado_JSCRIP(ByVal aStrScript As String, ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String, ByVal aIdelementoSeleccionado As String) As Object
        Try
            Dim aProceso As cProceso = Nothing
            If Not aCatProceso Is Nothing Then
                aProceso = aCatProceso.MiProceso
            End If
            Dim Evaluator As New cCalculoScriptEvaluator_EtiquetaOnLoadEnTabla(MiCom, aFormulario, aProceso, aIdelementoSeleccionado)
            Dim calcRes As cCalcResultadoScript_EtiquetaOnLoad = Evaluator.EvaluaScript(aStrScript, aMensaje)
            If calcRes Is Nothing Then Return Nothing

            Me.Resultado = New cCalculoResultado_ParaEtiqueta_Onload(calcRes)
            Return Me.Resultado

        Catch ex As Exception
            Me.TrataError(ex, "ResultadoCalculoConIdElementoSeleccionado_JSCRIP", "", False)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Resultado is reset first, so after an empty calculation or a failure it holds an empty label
    ''' result instead of the previous one.
    ''' </summary>
    Public Function ActualizarResultadoCalculoParaEtiquetaEnTabla(ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String, ByVal IdElementoSeleccionado As String, ByVal Ed As cCatalogFormularioElementoDiseno) As Object
        Try
            Try

                Me.Resultado = New cCalculoResultado_ParaEtiqueta_Onload

                ' Empty calculation text returns String.Empty here, whereas ResultadoCalculo
                ' returns Nothing for the same case.
                If Me.StrCalculo Is Nothing Or Me.StrCalculo = String.Empty Then Return String.Empty

                '' Evaluamos el resultado en Javascript
                If StrScript2TipoCalculo(StrCalculo) = eTipoMotorCalculo.Script_JScript Then
                    Return Me.ResultadoCalculoConIdElementoSeleccionado_JSCRIP(StrCalculo, aAgenda, aCatProceso, aFormulario, aMensaje, IdElementoSeleccionado)
                End If


                '' _REFDATOCAMPO_idNodoPadre_
                '' Las tablas de los formularios usando una propiedad especial "REFDATOCAMPO"
                '' Toman el valor del id de un elemento de la tabla.
                '' O expresión
                Dim strSQL As String = cUtilSustituirVariables.SustituirVariables(MiCom, Me.StrCalculo, aAgenda, String.Empty, aCatProceso, aFormulario, cDatoProceso.eModoSqlValue.AniadirComillas, True, True, True, 0)

                '' Tambien podemos añadir otro valor que indique que la consulta va fltrada
                '' Esto deberia ajustarse muy mucho.
                strSQL = cUtilSustituirVariables.SustituirVariable_IdElementoSeleccionado_(strSQL, IdElementoSeleccionado, cDatoProceso.eModoSqlValue.AniadirComillas)

                ' General variables are substituted before the selected id, so the id substitution
                ' works on text that is already expanded. Ed must not be Nothing because it is
                ' read for the debug trace. The trace is TrazaParaDebug, then "IdRow=" and the id,
                ' a line break and "[ On Load ]".
                Return Me.ResultadoCalculo_SQL(strSQL, aMensaje, CDebugItem.eTipoCodigo.EjecucionCalculoTablaOcultaConfigurada_SQL, Ed.TrazaParaDebug & "IdRow=" & IdElementoSeleccionado & vbCrLf & "[ On Load ]")


            Catch ex As Exception
                Me.TrataError(ex, "ActualizarResultadoCalculoParaEtiquetaEnTabla", "", False)
                Return Nothing
            End Try
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

End Class
