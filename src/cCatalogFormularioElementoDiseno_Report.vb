' Form design element that shows a report whose definition comes from its onload calculation.
' ReportInfo returns Nothing until that calculation has a result, then caches the calculation's
' cReportInfo, replacing the cache when it is null or its text differs, ignoring case and
' surrounding spaces. The property list hides the inherited interaction and data properties and
' attaches help text to the onload calculation. Asynchronous calculation is switched off and
' clones are created as this same type.
Imports _Comunes

<Serializable()> _
Partial Public Class cCatalogFormularioElementoDiseno_Report
    Inherits cCatalogFormularioElementoDiseno

    Protected pReportInfo As _Apunte.cReportInfo = Nothing
    ''' <summary>
    ''' Help text for the onload calculation: it is expected to select the report path, a query
    ''' string of parameters and a query string of attributes.
    ''' </summary>
    Const HELP_ONLOAD As String = "SELECT 'Ruta informe', 'parametro1=valor1&parametro2=valor2...', 'atributo1=valor1&atributo2&valor2...'"

    Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
        pReportInfo = New cReportInfo(aCom)
    End Sub

    Public ReadOnly Property CalculoReport() As cCalculo_ParaDefinirUnReport
        Get
            Return Me.Calculo_Onload
        End Get
    End Property

    Public Overrides ReadOnly Property SoportoCalculo_Asincrono() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ReportInfo() As cReportInfo
        Get
            Try
                If Calculo_Onload Is Nothing Then Return Nothing
                If Calculo_Onload.Resultado Is Nothing Then Return Nothing
                If Me.pHaCambiadoElReport Or pReportInfo.Isnull Then
                    Me.pReportInfo = New cReportInfo(MiCom)
                    Me.pReportInfo = Me.CalculoReport.ResultadoReport.miReportInfo
                End If
                Return pReportInfo
            Catch ex As Exception
                ' On failure the cache is reset so the next read rebuilds it.
                pReportInfo = New cReportInfo(MiCom)
                TrataError(ex, "ReportInfo", "")
                Return Nothing
            End Try

        End Get
    End Property

    Public ReadOnly Property pHaCambiadoElReport() As Boolean
        Get
            ' Reads through CalculoReport without null checks, so it needs Calculo_Onload and its
            ' result to exist, as ReportInfo ensures before calling it.
            Return Me.CalculoReport.ResultadoReport.miReportInfo.ToString.ToLower.Trim <> pReportInfo.ToString.ToLower.Trim
        End Get
    End Property

    Public Overrides ReadOnly Property Todas_Las_Propiedades_Posibles() As cListaDePropiedades
        Get
            Dim t As cListaDePropiedades = MyBase.Todas_Las_Propiedades_Posibles
            t.Remove("waitscreen")
            t.Remove("touch")
            t.Remove("disabled_sl")
            t.Remove("msjconfirm")
            t.Remove("CFDED_CALC_CLICK")
            t.Remove("CFDED_CALC_HOVER")
            t.Remove("CFDED_CALC_VALIDATE")
            t.Remove("CFDED_DATOS")
            t.Remove("CFDED_TITULO")
            If Calculo_Onload IsNot Nothing Then
                ' The help text is attached only when an onload calculation exists.
                CType(t.Item("CFDED_CALC_LOAD"), cPropiedad_Calculo).MsjAyuda = HELP_ONLOAD
            End If

            Return t
        End Get
    End Property

    Protected Overrides Function GetApropiateClon() As cCatalogFormularioElementoDiseno
        Return New cCatalogFormularioElementoDiseno_Report(MiCom)
    End Function

End Class
