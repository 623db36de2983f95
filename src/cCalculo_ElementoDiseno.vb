Imports _Comunes

<Serializable()> Partial Public Class cCalculo_ElementoDiseno
    Inherits cCalculo_Campo


    Protected pFormulario As cCatalogFormulario

    Public Sub New(ByRef aFormulario As cCatalogFormulario)
        MyBase.New(aFormulario.MiCom)
        pFormulario = aFormulario
    End Sub
    ''' <summary>
    ''' The clone is bound to the given form and copies only the form name, column, calculation text
    ''' and Asincrono.
    ''' </summary>
    Public Overrides Function clonarF(ByRef aFormulario As cCatalogFormulario) As cCalculo
        Return New cCalculo_ElementoDiseno(aFormulario) With {.NombreFormulario = Me.NombreFormulario, _
                                 .NombreColumna = Me.NombreColumna, _
                                 .StrCalculo = Me.StrCalculo, _
                                  .Asincrono = Me.Asincrono}
    End Function

    ''' <summary>
    ''' Devuelve el id del elemento de diseño sin el prefijo donde incluya
    ''' </summary>
    Public ReadOnly Property IdElement As Object
        Get
            Return AuxIdElement(Me.NombreColumna)
        End Get

    End Property

    ''' <summary>
    ''' Strips one leading underscore only: "_Campo1" gives "Campo1" and "__x" gives "_x". When
    ''' cUtilCadena.IsNull reports the input as null, String.Empty is returned.
    ''' </summary>
    Public Shared Function AuxIdElement(ByVal cadena As String) As String
        If cUtilCadena.IsNull(cadena) Then Return String.Empty
        If cadena.Substring(0, 1) = "_" Then Return cadena.Substring(1, cadena.Length - 1)
        Return cadena
    End Function

    Public Overrides Function ResultadoCalculo(ByVal aAgenda As cAgenda, ByVal aCatProceso As cCatalogProceso, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String, ByVal DgbTipo As CDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try

            '' Si no hay calculo devolvemos null
            If cUtilCadena.IsNull(Me.StrCalculo) Then Return Nothing

            '' Si el calculo es un script js entonces
            If StrScript2TipoCalculo(StrCalculo) = eTipoMotorCalculo.Script_JScript Then
                ' JScript calculations skip variable substitution; the raw StrCalculo goes to the
                ' script engine.
                Return Me.ResultadoCalculo_JSCRIP(StrCalculo, aAgenda, aCatProceso, aFormulario, aMensaje)
            End If

            '' Sustituimos las variables que tiene, teniendo cuidado de que las tabletas no tengan delemitadores en el campo
            Dim strSQL As String = cUtilSustituirVariables.SustituirVariables(MiCom, Me.StrCalculo, aAgenda, "", aCatProceso, aFormulario, cDatoProceso.eModoSqlValue.AniadirComillas, False, True, True, 0)

            '' Hay calculo sql por tanto lo ejecutamos 
            Return Me.ResultadoCalculo_SQL(strSQL, aMensaje, DgbTipo, DbgInfo)

        Catch ex As Exception
            ' Errors are reported but not rethrown, so a failed calculation returns the same
            ' Nothing as one with no calculation text.
            Me.TrataError(ex, "ResultadoCalculo", "", False)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' No rows gives String.Empty, while a failure gives Nothing, so callers can tell an empty
    ''' result from an error.
    ''' </summary>
    Public Overrides Function ResultadoCalculo_SQL(ByVal TxtSQL As String, ByRef aMensaje As String, ByVal DgbTipo As CDebugItem.eTipoCodigo, ByVal DbgInfo As String) As Object
        Try

            Dim Sel As cSelectDataset_ = Me.pBaseEjecutaSQL(TxtSQL, DgbTipo, DbgInfo)
            '' SI no hay resultado de devuelve un valor vacio como resultado.
            If Sel.EOF Then Return String.Empty

            Me.Resultado = New cCalculoResultado
            ' Only the first column of the current row is used, trimmed of surrounding spaces.
            Me.Resultado.Resultado = Sel.Campo(0).ToString.Trim         ''Una valor de tipo Coltexto, otro caracter ... pueden ser espacios , un Csistema.creferencia ... 
            '' Tenemos resultados , cadena SQL calculada y valor de resultado
            '' Devolvemos el resultado
    
            Return Me.Resultado.Resultado


        Catch ex As Exception
            Me.TrataError(ex, "ResultadoCalculo_SQL", "", False)
            Return Nothing
        End Try
    End Function


End Class
