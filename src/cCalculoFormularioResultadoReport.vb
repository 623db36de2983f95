' Turns a report definition into a calculation result, building a cReportInfo from either the
' current row of a selection or a script result. If neither supplies one, miReportInfo stays
' Nothing and both string methods return an empty string.
Imports _Comunes.modoComun

<Serializable()> _
Public Class cCalculoFormularioResultadoReport
    Inherits cCalculoResultado


    Public miReportInfo As cReportInfo = Nothing
    Public Sub New(ByRef sel As _Comunes.cSelect_, ByVal acom As cComunArea)

        ' At end of data no report is built, so miReportInfo remains Nothing.
        If Not sel.EOF Then
            miReportInfo = New cReportInfo(acom)
            ' Columns 0, 1 and 2 hold the report path, parameters and attributes, each trimmed.
            miReportInfo.RutaInforme = sel.CampoSiExiste(0, String.Empty).ToString.Trim
            miReportInfo.SetParametros = sel.CampoSiExiste(1, String.Empty).ToString.Trim
            miReportInfo.SetAtributos = sel.CampoSiExiste(2, String.Empty).ToString.Trim
        End If

    End Sub
    Public Sub New(ByVal ResultCalcJS As cCalcResultadoScript_DefinirUnReport, ByVal acom As cComunArea)
        If ResultCalcJS Is Nothing Then Return
        miReportInfo = New cReportInfo(ResultCalcJS, acom)
    End Sub
    Public Overrides Function ToString() As String
        If Me.miReportInfo Is Nothing Then
            Return String.Empty
        End If
        Return Me.miReportInfo.ToString
    End Function
    Public Overrides Function Tostring4Degug(aCom As cComunArea) As String
        If Me.miReportInfo Is Nothing Then
            Return String.Empty
        End If

        ' Wraps the ToString text in "Result:[...]" for debug output.
        Return "Result:[" + Me.miReportInfo.ToString + "]"
    End Function
End Class
