' Runs the element's onload calculation to get the text the browser iframe receives, and wraps it
' in a set_cEDIfr JavaScript call. The calculation runs with the container's catalog process when
' the container is a process form, and with no process otherwise. The property list adds a help
' text to the onload calculation entry when a calculation exists.
Imports _Comunes
Imports _Comunes.cUtilCadena

<Serializable>
Public Class cCatalogFormularioElementoDiseno_Iframe
    Inherits _Apunte.cCatalogFormularioElementoDiseno

    ''' <summary>
    ''' Help text shown for the CFDED_CALC_LOAD property in the designer.
    ''' </summary>
    Private Const HELP_ONLOAD As String = "SELECT 'URL'"
    Sub New(aCom As cComunArea)
        MyBase.New(aCom)
    End Sub

    ''' <summary>
    ''' Exposes the same Calculo_Onload object, typed as the iframe calculation.
    ''' </summary>
    Public ReadOnly Property CalculoIframe As cCalculo_ParaDefinirUnEdIFRAME

        Get
            Return Me.Calculo_Onload
        End Get
    End Property

    Public Overrides Function EjecutarCalculoOnlLoadParaAjax() As String
        ' The control name is stored before the script is built, so the first argument and
        ' AjaxJSInfoNombreControl always agree.
        Me.AjaxJSInfoNombreControl = Me.Nombre
        ' With Nombre "Fr1", the script has the form set_cEDIfr(<Fr1 quoted with '>,<calculation
        ' result quoted with '>);
        Return "set_cEDIfr(" & Str2JavascriptParametro(Me.AjaxJSInfoNombreControl, "'") & "," & Str2JavascriptParametro(Me.Ejecuta_Calculo_OnLoad_ParaIframe, "'") & ");"
    End Function
    Public Overridable Function Ejecuta_Calculo_OnLoad_ParaIframe() As String
        Try
            Dim Calc = CType(Me.Calculo_Onload, cCalculo_ParaDefinirUnEdIFRAME)
            ' With no onload calculation the iframe gets an empty string.
            If Calc Is Nothing Then Return String.Empty
            Dim Msg = String.Empty
            ' Only process forms can supply a catalog process to the calculation.
            If TypeOf (Me.MiFormularioContenedor) Is cCatalogFormulario_Proceso Then
                Calc.ActualizarResultadoCalculo(Nothing, DirectCast(Me.MiFormularioContenedor, cCatalogFormulario_Proceso).MiCatalogProceso, Me.MiFormularioContenedor, Msg, CDebugItem.eTipoCodigo.CampoCalculadoEnPuestoCliente, Me.TrazaParaDebug & TRAZA_ONLOAD)
            Else
                Calc.ActualizarResultadoCalculo(Nothing, Nothing, Me.MiFormularioContenedor, Msg, CDebugItem.eTipoCodigo.CampoCalculadoEnPuestoCliente, Me.TrazaParaDebug & TRAZA_ONLOAD)
            End If
            Return Calc.Resultado.Resultado
        Catch ex As Exception
            TrataError(ex, "Ejecuta_Calculo_OnLoad_ParaIframe", "", False)
            ' On error the text is empty, so the JavaScript call still receives a valid empty
            ' argument.
            Return String.Empty
        End Try
    End Function


    Public Overrides ReadOnly Property Todas_Las_Propiedades_Posibles As cListaDePropiedades
        Get
            Dim x = MyBase.Todas_Las_Propiedades_Posibles
            If Me.Calculo_Onload IsNot Nothing Then
                ' This indexes CFDED_CALC_LOAD directly, so the base list must contain that key
                ' whenever a calculation is set.
                CType(x.Item("CFDED_CALC_LOAD"), cPropiedad_Calculo).MsjAyuda = HELP_ONLOAD
            End If
            Return x
        End Get
    End Property


    Protected Overrides Function GetApropiateClon() As cCatalogFormularioElementoDiseno
        Return New cCatalogFormularioElementoDiseno_Iframe(MiCom)
    End Function
End Class
