' Holds a calculation script and runs it through a JScript or SQL engine, picked from an optional
' leading type marker. For SQL, variables are first substituted into the text, then the query runs
' through pBaseEjecutaSQL, which applies an optional configured timeout. In the base class both
' engine methods return Nothing, so subclasses supply the real evaluation and result wrapping.
' Shared helpers turn validation, insertion and no-result runs into a Boolean and append any error
' text to a by-reference message. Subclasses adapt the same dispatch to Kanban card moves, Kanban
' validation, general form calculations and per-field calculations that load from a data row or an
' XML node.
Imports _Comunes


<Serializable()> _
Public Class cCalculo
    Inherits cClaseBaseConCCom

    ''' <summary>
    ''' Engine chosen by StrScript2TipoCalculo. ResultadoCalculo only tests for Script_JScript, so
    ''' Script_NotSet scripts take the SQL path there, just like Script_SQL.
    ''' </summary>
    Public Enum eTipoMotorCalculo As Integer
        Script_SQL = 0
        Script_JScript = 1
        Script_NotSet = 2
    End Enum

    Public Const TYPEJSCRIPT As String = "/*[type=jscript]*/"
    Public Const TYPESQL As String = "/*[type=sql]*/"
    Public Const TYPENOTSET As String = "/*[type=notset]*/"

    ''' <summary>
    ''' Set by the SQL overrides in subclasses. The clone methods do not copy it, so a clone starts
    ''' with no result.
    ''' </summary>
    Public Resultado As cCalculoResultado = Nothing
    Public StrCalculo As String = String.Empty

    Public Sub New(ByRef Com As cComunArea)
        MyBase.New(Com)
    End Sub

    ''' <summary>
    ''' Copies only the script text; the clone shares this instance's MiCom.
    ''' </summary>
    Public Overridable Function clonar_() As cCalculo
        Dim resultado As New cCalculo(MiCom)
        resultado.StrCalculo = Me.StrCalculo
        Return resultado
    End Function
    ''' <summary>
    ''' Same as clonar_, but binds the clone to the form's MiCom instead of this instance's.
    ''' </summary>
    Public Overridable Function clonarF(ByRef aFormulario As cCatalogFormulario) As cCalculo
        Dim resultado As New cCalculo(aFormulario.MiCom)
        resultado.StrCalculo = Me.StrCalculo
        Return resultado
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty script. A JScript-marked script goes raw to
    ''' ResultadoCalculo_JSCRIP; any other script has its variables substituted and goes to
    ''' ResultadoCalculo_SQL. Nothing is also the result of any failure, so callers cannot tell "no
    ''' result" from "error".
    ''' </summary>
    Public Overridable Function ResultadoCalculo(ByVal aAgenda As cAgenda, _
                                            ByVal aCatProceso As cCatalogProceso, _
                                            ByVal aFormulario As cCatalogFormulario, _
                                            ByRef aMensaje As String, _
                                            ByVal DgbTipo As CDebugItem.eTipoCodigo, _
                                            ByVal DbgInfo As String) As Object
        Try
            Try


                ' An empty calculation has no result.
                If cUtilCadena.IsNull(Me.StrCalculo) Then
                    Return Nothing
                End If


                If StrScript2TipoCalculo(Me.StrCalculo) = eTipoMotorCalculo.Script_JScript Then
                    Return ResultadoCalculo_JSCRIP(Me.StrCalculo, aAgenda, aCatProceso, aFormulario, aMensaje)
                Else
                    ' Values are quoted as SQL literals (AniadirComillas). The shared helpers
                    ' below call this with a Nothing agenda, so substitution must tolerate that.
                    Dim sqlCalculo As String = cUtilSustituirVariables.SustituirVariables(MiCom, Me.StrCalculo, aAgenda, "", aCatProceso, aFormulario, cDatoProceso.eModoSqlValue.AniadirComillas, True, True, True, Nothing)
                    Return ResultadoCalculo_SQL(sqlCalculo, aMensaje, DgbTipo, DbgInfo)
                End If


            Catch ex As Exception
                TrataError(ex, "ResultadoCalculo")
                Return Nothing
            End Try
        Catch ex As Exception
            If MiCom.ModoMensajeErrorAvanzado Then
                MiCom.ErroresEnPagina = True
            End If
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Discards the returned value. Any lasting effect comes from overrides that store Me.Resultado
    ''' or write to aMensaje.
    ''' </summary>
    Public Overridable Sub ActualizarResultadoCalculo(ByVal aAgenda As cAgenda, _
                                            ByVal aCatProceso As cCatalogProceso, _
                                            ByVal aFormulario As cCatalogFormulario, _
                                            ByRef aMensaje As String, _
                                            ByVal DgbTipo As CDebugItem.eTipoCodigo, _
                                            ByVal DbgInfo As String)
        ResultadoCalculo(aAgenda, aCatProceso, aFormulario, aMensaje, DgbTipo, DbgInfo)
    End Sub

    ''' <summary>
    ''' Base engine yields Nothing. A plain cCalculo with a JScript script therefore always
    ''' evaluates to Nothing.
    ''' </summary>
    Public Overridable Function ResultadoCalculo_JSCRIP(ByVal aStrScript As String, _
                                                        ByVal aAgenda As cAgenda, _
                                                        ByVal aCatProceso As cCatalogProceso, _
                                                        ByVal aFormulario As cCatalogFormulario, _
                                                        ByRef aMensaje As String) As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Base engine yields Nothing, so a plain cCalculo never runs its SQL; subclasses override this
    ''' to call pBaseEjecutaSQL.
    ''' </summary>
    Public Overridable Function ResultadoCalculo_SQL(ByVal TxtSQL As String, ByRef aMensaje As String, ByVal DgbTipo As CDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Return Nothing
    End Function


    ''' <summary>
    ''' The timeout stays -1 unless the CONFIG_CALCULO_TIMEOUT key is enabled. When it is, the key's
    ''' numeric value, read as a Double, is narrowed into a Long. The dataset is returned open, and
    ''' callers check EOF themselves.
    ''' </summary>
    Protected Overridable Function pBaseEjecutaSQL(ByVal TxtSQL As String, ByVal DgbTipo As CDebugItem.eTipoCodigo, ByVal DbgInfo As String) As cSelectDataset_
        Dim CfgTimeOutCal As Long = -1
        If Me.MiCom.Habilitado("CONFIG_CALCULO_TIMEOUT") Then
            CfgTimeOutCal = Me.MiCom.Get_ConfigValue2DoubleValue("CONFIG_CALCULO_TIMEOUT", -1)
        End If
        Dim Sel As New cSelectDataset_
        Sel.Open_(Me.BaseDatos, TxtSQL, CfgTimeOutCal, DgbTipo, DbgInfo)
        Return Sel
    End Function

    Public Shared Function StrScript2TipoCalculo(ByVal Script As String) As eTipoMotorCalculo
        Dim ScriptTrim As String = Script.ToLower.Trim
        If ScriptTrim.StartsWith(TYPEJSCRIPT) Then
            Return eTipoMotorCalculo.Script_JScript
        ElseIf ScriptTrim.StartsWith(TYPENOTSET) Then
            Return eTipoMotorCalculo.Script_NotSet
        End If

        Return eTipoMotorCalculo.Script_SQL
    End Function

    ''' <summary>
    ''' Returns True for an empty validator. Returns False when there is no form, or when the form
    ''' has not reached the one-updatable-record load state. A Nothing result from the validator
    ''' counts as a pass.
    ''' </summary>
    Public Shared Function Ejecutar_Caculo_De_Validacion_Generica(ByVal aCom As cComunArea, ByVal aFormulario As cCatalogFormulario, ByVal IdElemento As String, ByVal SQLValidador As String, ByRef Mensaje As String, ByVal DgbTipo As CDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Boolean
        If cUtilCadena.IsNull(SQLValidador) Then
            Return True
        End If
        If aFormulario Is Nothing Then
            Return False
        End If
        Try
            ' The calculation uses the form's MiCom, while the message translation below uses
            ' aCom.
            Dim calc As cCalculo_ValidacionDelFormulario = New cCalculo_ValidacionDelFormulario(aFormulario.MiCom, SQLValidador)
            ' Compares load states by their enum order, so any state declared at or after
            ' formularioAbiertoCon1RegistroActualizable passes.
            If aFormulario.EstadoDecarga < cCatalogFormulario.eEstadoDeCargaDelFormulario.formularioAbiertoCon1RegistroActualizable Then
                Return False
            End If
            Dim Info As cCalculoValidacionFormularioResultado = CType(calc.ResultadoCalculo(Nothing, aFormulario.MiCatalogProceso, aFormulario, Mensaje, DgbTipo, DbgInfo), cCalculoValidacionFormularioResultado)
            If Info Is Nothing Then
                Return True
            End If
            ' A newline separator is added only when Mensaje already has text. Validation passes
            ' only if Mensaje is still empty afterwards. Example: an empty Mensaje plus a
            ' translated validator message of "" gives True, while "Required" gives False. Text
            ' already in Mensaje on entry also makes this return False.
            Mensaje = Mensaje & IIf(cUtilCadena.IsNull(Mensaje), String.Empty, vbNewLine) & aCom.GetWord(Info.MensajeValidador, Nothing)
            Return cUtilCadena.IsNull(Mensaje)
        Catch ex As Exception
            Mensaje = Mensaje & IIf(cUtilCadena.IsNull(Mensaje), String.Empty, vbNewLine) & ex.Message
            cClaseBase.TrataErrorSTATIC(ex, aCom, "Ejecutar_Caculo_De_Validacion_Generica (" & aFormulario.Nombre & ")", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs an insertion calculation and stores the returned new record id on the form. Returns
    ''' True for an empty script or a Nothing result, and False for a missing form or an exception.
    ''' </summary>
    Public Shared Function Ejecutar_Caculo_De_Insercion_Generico(ByVal aCom As cComunArea, ByVal aFormulario As cCatalogFormulario, ByVal SQLInsercion As String, ByRef Mensaje As String, ByVal DgbTipo As CDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Boolean

        If cUtilCadena.IsNull(SQLInsercion) Then
            Return True
        End If

        If aFormulario Is Nothing Then
            Return False
        End If

        Try
            Dim calc As cCalculo_InsertarNuevoRegistro_EnFormulario = New cCalculo_InsertarNuevoRegistro_EnFormulario(aCom)
            calc.StrCalculo = SQLInsercion
            Dim Info = calc.ResultadoCalculo(Nothing, aFormulario.MiCatalogProceso, aFormulario, Mensaje, DgbTipo, DbgInfo)
            If Info Is Nothing Then
                Return True
            End If
            ' Strings are tested first, so a textual id such as "007" is kept as written rather
            ' than converted to a number.
            If TypeOf (Info) Is String Then
                aFormulario.IdRegistroDatos = CStr(Info)
                Return True
            End If
            ' Numeric results are rounded by CInt, for example 42.0 becomes "42" and 41.5 also
            ' becomes "42" (banker's rounding). A value outside Int32 throws an OverflowException,
            ' which is caught and returns False. A result of any other type also returns False.
            If IsNumeric(Info) Then
                aFormulario.IdRegistroDatos = CInt(Info).ToString
                Return True
            End If
            Return False
        Catch ex As Exception
            Mensaje = Mensaje & IIf(cUtilCadena.IsNull(Mensaje), String.Empty, vbNewLine) & ex.Message
            cClaseBase.TrataErrorSTATIC(ex, aCom, "Ejecutar_Caculo_De_Insercion_Generico (" & aFormulario.Nombre & ")", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs SQL only for its side effects. Unlike the helpers above, there is no Nothing check on
    ''' aFormulario.
    ''' </summary>
    Public Shared Function Ejecutar_Caculo_De_SQLSinResultados_Generico(ByVal aCom As cComunArea, ByVal aFormulario As cCatalogFormulario, ByVal SQL As String, ByRef Mensaje As String, ByVal DgbTipo As CDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Boolean

        If cUtilCadena.IsNull(SQL) Then
            Return True
        End If
        Try
            Dim calc As cCalculo_ConFuncionesComoResultados = New cCalculo_ConFuncionesComoResultados(aFormulario, SQL)
            ' The result is ignored, so this returns True whenever no exception escapes, even if
            ' ResultadoCalculo caught an error internally and returned Nothing.
            Dim Info = calc.ResultadoCalculo(Nothing, aFormulario.MiCatalogProceso, aFormulario, Mensaje, DgbTipo, DbgInfo)
            Return True
        Catch ex As Exception
            Mensaje = Mensaje & IIf(cUtilCadena.IsNull(Mensaje), String.Empty, vbNewLine) & ex.Message
            cClaseBase.TrataErrorSTATIC(ex, aCom, "Ejecutar_Caculo_De_SQLSinResultados_Generico (" & aFormulario.Nombre & ")", False)
            Return False
        End Try
    End Function


End Class

''' <summary>
''' Calculation for moving a Kanban card between lanes. It carries the origin and destination lane
''' ids into the Kanban variable substitution.
''' </summary>
<Serializable()> _
Public Class cCalculo_EdicionCampoFormularioKanban_MoverCard
    Inherits cCalculo_EdicionCampoFormulario


    Protected Const VariableIdDestino As String = "[%LANEDEST%]"

    Protected idLaneDestino As String
    Protected idLaneOrigen As String

    ''' <summary>
    ''' With this constructor both lane ids start as Nothing. ResultadoXIdMovido later sets the
    ''' destination, but the origin stays Nothing.
    ''' </summary>
    Public Sub New(ByRef aFormulario As cCatalogFormulario, ByVal aTxtSql As String, ByVal aCampoForm As cCatalogProcesoCampo_Formulario)
        MyBase.New(aFormulario, aTxtSql, aCampoForm)
    End Sub

    Public Sub New(ByRef aFormulario As cCatalogFormulario, ByVal aTxtSql As String, ByVal aCampoForm As cCatalogProcesoCampo_Formulario, ByVal IdNextLane As String, idMyLane As String)
        MyBase.New(aFormulario, aTxtSql, aCampoForm)
        idLaneDestino = IdNextLane
        idLaneOrigen = idMyLane
    End Sub


    ''' <summary>
    ''' Records the moved element and its destination lane, then dispatches on the script marker
    ''' like ResultadoCalculo. Returns Nothing for an empty script.
    ''' </summary>
    Public Function ResultadoXIdMovido(ByVal IdElementoSeleccionado As String, idNextLane As String, ByRef mensaje As String, ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByVal TrazaXDebug As String) As Object
        pIdElementoSeleccionado = IdElementoSeleccionado
        idLaneDestino = idNextLane
        If cUtilCadena.IsNull(StrCalculo) Then
            Return Nothing
        End If

        ' Clears any function results left over from a previous run before evaluating again.
        FuncionesResultadoCalculo = Nothing
        ' Resets the caller's message, unlike the shared helpers, which append to it.
        mensaje = String.Empty
        If StrScript2TipoCalculo(Me.StrCalculo) = eTipoMotorCalculo.Script_JScript Then
            Dim mProceso As cProceso = Nothing
            If Not aCatProceso Is Nothing Then
                mProceso = aCatProceso.MiProceso
            End If
            Return ResultadoCalculoXElementoSeleccionado_JSCRIP(Me.StrCalculo, IdElementoSeleccionado, aAgenda, mProceso, aFormulario, mensaje)
        Else

            Dim sqlCalculo As String = cUtilSustituirVariables.SustituirVariablesKanban(MiCom, Me.StrCalculo, aAgenda, aCatProceso, aFormulario, pIdElementoSeleccionado, idLaneDestino, idLaneOrigen)
            ' The debug kind is always CodigoFichero here, with TrazaXDebug as the trace text.
            Return Me.ResultadoCalculo_SQL(sqlCalculo, mensaje, CDebugItem.eTipoCodigo.CodigoFichero, TrazaXDebug)
        End If

    End Function

End Class

''' <summary>
''' Form validation for Kanban moves. The validator script is read from DynaValidador rather than
''' StrCalculo, and substitution uses the selected, destination and origin ids.
''' </summary>
<Serializable()> _
Public Class cCalculo_ValidacionDelFormulario_Kanban
    Inherits cCalculo_ValidacionDelFormulario

    Public idDestino As String = String.Empty
    Public idOrigen As String = String.Empty

    Public Sub New(ByRef Com As cComunArea, ByVal aDynaValidador As String, aIdSeleccionado As String, aIdOrigen As String, aIdDestino As String)
        MyBase.New(Com, aDynaValidador, aIdSeleccionado)
        idDestino = aIdDestino
        idOrigen = aIdOrigen
    End Sub

    ''' <summary>
    ''' Returns Nothing for an empty validator or any error. JScript validators are evaluated
    ''' without Kanban substitution. SQL validators get the Kanban ids substituted in first.
    ''' </summary>
    Public Overrides Function ResultadoCalculo(ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String, ByVal DgbTipo As CDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try
            If cUtilCadena.IsNull(Me.DynaValidador) Then
                Return Nothing
            End If
            If StrScript2TipoCalculo(Me.DynaValidador) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                Return Me.ResultadoCalculo_JSCRIP(Me.DynaValidador, aAgenda, aCatProceso, aFormulario, aMensaje)
            End If

            Dim sqlvalidador As String = cUtilSustituirVariables.SustituirVariablesKanban(MiCom, Me.DynaValidador, aAgenda, aCatProceso, aFormulario, IdSeleccionado, idDestino, idOrigen)
            Return Me.ResultadoCalculo_SQL(sqlvalidador, aMensaje, DgbTipo, DbgInfo)
        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo")
            Return Nothing
        End Try
    End Function
End Class

''' <summary>
''' Form-level calculation whose SQL result wraps the whole dataset in a form result object rather
''' than a single value.
''' </summary>
<Serializable()> _
Public Class cCalculo_GeneralDelFormulario
    Inherits cCalculo_paraCalculosDeResultadosMultiples

    Public Sub New(ByRef Com As cComunArea)
        MyBase.New(Com)
    End Sub

    ''' <summary>
    ''' Differs from the base dispatch in two ways. An empty script returns String.Empty instead of
    ''' Nothing. An exception replaces aMensaje with the exception text instead of going through
    ''' TrataError.
    ''' </summary>
    Public Overrides Function ResultadoCalculo(ByVal aAgenda As cAgenda, _
                                        ByVal aCatProceso As cCatalogProceso, _
                                        ByVal aFormulario As cCatalogFormulario, _
                                        ByRef aMensaje As String, _
                                        ByVal DgbTipo As CDebugItem.eTipoCodigo, _
                                        ByVal DbgInfo As String) As Object
        Try


            If cUtilCadena.IsNull(Me.StrCalculo) Then
                Return String.Empty
            End If

            If StrScript2TipoCalculo(Me.StrCalculo) = eTipoMotorCalculo.Script_JScript Then
                Return ResultadoCalculo_JSCRIP(Me.StrCalculo, aAgenda, aCatProceso, aFormulario, aMensaje)
            Else
                Dim sqlCalculo As String = cUtilSustituirVariables.SustituirVariables(MiCom, Me.StrCalculo, aAgenda, "", aCatProceso, aFormulario, cDatoProceso.eModoSqlValue.AniadirComillas, True, True, True, Nothing)
                Return ResultadoCalculo_SQL(sqlCalculo, aMensaje, DgbTipo, DbgInfo)
            End If

        Catch ex As Exception
            aMensaje = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' An empty dataset returns Nothing and leaves Me.Resultado holding whatever an earlier run
    ''' stored. A non-empty dataset is wrapped, stored and returned.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_SQL(ByVal TxtSQL As String, ByRef aMensaje As String, ByVal DgbTipo As CDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try

            Dim Sel As cSelectDataset_ = pBaseEjecutaSQL(TxtSQL, DgbTipo, DbgInfo)
            If Sel.EOF Then
                Return Nothing
            End If
            Me.Resultado = New cCalculoFormularioResultado(Sel)
            Return Me.Resultado

        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_SQL")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Evaluates the script with the form-calculation evaluator. The evaluator's result object is
    ''' returned as-is, or String.Empty when it yields Nothing.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_JSCRIP(ByVal aStrScript As String, _
                                               ByVal aAgenda As cAgenda, _
                                               ByVal aCatProceso As cCatalogProceso, _
                                               ByVal aFormulario As cCatalogFormulario, _
                                               ByRef aMensaje As String) As Object

        Try
            Dim ResultadoScript As cCalcResultadoScript_FormularioCalculoGeneral_
            Dim mProceso As cProceso = Nothing
            If Not aCatProceso Is Nothing Then
                mProceso = aCatProceso.MiProceso
            End If
            Dim Evaluator As New cCalculoScriptEvaluator_FormularioCalculoGeneral_(MiCom, aFormulario, mProceso, MiCampo)
            ' The CType throws if the evaluator returns a different result type. That exception is
            ' caught below and returns Nothing.
            ResultadoScript = CType(Evaluator.EvaluaScript(aStrScript, aMensaje), cCalcResultadoScript_FormularioCalculoGeneral_)
            If ResultadoScript Is Nothing Then
                Return String.Empty
            End If

            Return ResultadoScript

        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_JSCRIP")
            Return Nothing
        End Try
    End Function
End Class


''' <summary>
''' Calculation attached to one form field, loaded from a definition row or an XML node. Its results
''' are wrapped in cCalculoResultado.
''' </summary>
<Serializable()> _
Public Class cCalculo_Campo
    Inherits cCalculo

    ' Table: calculoscamposform columns: ,catalogformulariodesigner,campo,tipocalculo,calculo,orden,tipo


    Public NombreFormulario As String = String.Empty
    ''' <summary>
    ''' Lowercased when loaded from a row, but kept exactly as given when loaded from XML.
    ''' </summary>
    Public NombreColumna As String = String.Empty
    ''' <summary>
    ''' Used for the evaluator and for error text. Neither loader nor clonar_ sets it, so it must be
    ''' assigned separately before evaluation.
    ''' </summary>
    Public MiCampo As cCatalogProcesoCampo = Nothing
    ''' <summary>
    ''' Defaults to True, both here and when the source has no asincrono value.
    ''' </summary>
    Public Asincrono As Boolean = True
    ''' <summary>
    ''' Only LoadXXML sets this; rows loaded by LoadXRow keep 0.
    ''' </summary>
    Public Orden As Integer = 0
    ''' <summary>
    ''' Stays -1 when the source has no tipo value.
    ''' </summary>
    Public TipoEnDefinicion As Integer = -1
    ''' <summary>
    ''' The stored "tipo" of a field calculation is an event kind: 1 the formula (OnChange), 3 OnLoad.
    ''' </summary>
    Public Enum eTipoDeCalculo
        Tipo1 = cFormularioEventoCampo.eTipoEventoCampo.OnChange
        Tipo3 = cFormularioEventoCampo.eTipoEventoCampo.OnLoad
    End Enum

    Protected pCamposImplicados As Collection

    Public Sub New(ByRef Com As cComunArea)
        MyBase.New(Com)
    End Sub

    ''' <summary>
    ''' Copies the names, script and async flag, but not MiCampo, Orden or TipoEnDefinicion.
    ''' </summary>
    Public Overrides Function clonar_() As cCalculo
        Dim resultado As New cCalculo_Campo(MiCom)
        resultado.NombreFormulario = Me.NombreFormulario
        resultado.NombreColumna = Me.NombreColumna
        resultado.StrCalculo = Me.StrCalculo
        resultado.Asincrono = Me.Asincrono
        Return resultado
    End Function

    ''' <summary>
    ''' Returns False at end of data. On an exception it logs and falls off the end, returning the
    ''' Boolean default False.
    ''' </summary>
    Public Overridable Function LoadXRow(ByRef Sel As cSelect_) As Boolean
        Try

            If Sel.EOF Then
                Return False
            End If
            Me.NombreFormulario = Sel.Campo("CatalogFormularioDesigner").ToString
            Me.NombreColumna = Sel.Campo("Campo").ToString.ToLower
            Me.StrCalculo = Sel.Campo("Calculo").ToString
            ' Missing optional columns fall back to defaults: asincrono to True, tipo to -1.
            Me.Asincrono = Sel.CampoBoolSiExiste("asincrono", True, True)
            Me.TipoEnDefinicion = Sel.CampoNumSiExiste("tipo", -1)
            Return True

        Catch ex As Exception
            TrataError(ex, "LoadXRow")
        End Try
    End Function

    ''' <summary>
    ''' Returns False for a Nothing node. Missing attributes default to an empty script,
    ''' asynchronous True, order 0 and tipo -1.
    ''' </summary>
    Public Overridable Function LoadXXML(ByRef aXMLCalc As System.Xml.XmlNode, ByVal aNombreFormulario As String, ByVal aNombreColumna As String) As Boolean
        Try
            If aXMLCalc Is Nothing Then
                Return False
            End If
            Me.NombreFormulario = aNombreFormulario
            Me.NombreColumna = aNombreColumna
            Me.StrCalculo = cUtilXML.strAttribute(aXMLCalc, "calculo", "")
            Me.Asincrono = cUtilXML.BoolAttribute(aXMLCalc, "asincrono", True)
            Me.Orden = cUtilXML.IntAttribute(aXMLCalc, "orden", 0)
            Me.TipoEnDefinicion = cUtilXML.IntAttribute(aXMLCalc, "tipo", -1)
            Return True
        Catch ex As Exception
            TrataError(ex, "LoadXXML")
        End Try
    End Function


    ''' <summary>
    ''' An empty dataset still produces an empty cCalculoResultado, so callers get a result object
    ''' rather than Nothing. Nothing comes back only on error.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_SQL(ByVal TxtSQL As String, ByRef aMensaje As String, ByVal DgbTipo As CDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try

            Dim Sel As cSelectDataset_ = pBaseEjecutaSQL(TxtSQL, DgbTipo, DbgInfo)
            If Sel.EOF Then
                Me.Resultado = New cCalculoResultado
            Else
                Me.Resultado = New cCalculoResultado(Sel)
            End If

            Return Me.Resultado

        Catch ex As Exception
            ' The error text is built from MiCampo, so that field must be set or building the
            ' message itself throws.
            TrataError(ex, "ResultadoCalculo_SQL: [" & Me.MiCampo.MiFormulario.Nombre & "] - [" & Me.MiCampo.Nombre & "]")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Evaluates with the field evaluator and wraps the script result in a cCalculoResultado.
    ''' Returns String.Empty when the evaluator yields Nothing, and Nothing on an exception.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_JSCRIP(ByVal aStrScript As String, _
                                               ByVal aAgenda As cAgenda, _
                                               ByVal aCatProceso As cCatalogProceso, _
                                               ByVal aFormulario As cCatalogFormulario, _
                                               ByRef aMensaje As String) As Object

        Try
            Dim ResultadoScript As cCalcResultadoScript

            Dim mProceso As cProceso = Nothing
            If Not aCatProceso Is Nothing Then
                mProceso = aCatProceso.MiProceso
            End If
            Dim Evaluator As New cCalculoScriptEvaluator_Campo(MiCom, aFormulario, mProceso, MiCampo)
            ResultadoScript = Evaluator.EvaluaScript(aStrScript, aMensaje)
            If ResultadoScript Is Nothing Then
                Return String.Empty
            End If

            Return New cCalculoResultado(ResultadoScript)

        Catch ex As Exception
            TrataError(ex, "ResultadoCalculo_JSCRIP [" & Me.MiCampo.MiFormulario.Nombre & "] - [" & Me.MiCampo.Nombre & "]")
            Return Nothing
        End Try
    End Function
End Class
