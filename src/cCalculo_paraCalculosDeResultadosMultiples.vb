' A calculation field that loads exactly as its base class does, but reports a load as accepted
' only when the form name equals the column name and the calculation text is not empty. The names
' are compared trimmed and without regard to case.
Imports _Comunes
<Serializable()> Public Class cCalculo_paraCalculosDeResultadosMultiples
    Inherits cCalculo_Campo
    '' Tendremos resultados que estaran en una tabla extra. 
    ''Donde se acumulen los resultados
    Public Const PREFIJO As String = "@pgsout!"

    Public Sub New(ByRef Com As cComunArea)
        MyBase.New(Com)
    End Sub

    Public Overrides Function LoadXRow(ByRef Sel As _Comunes.cSelect_) As Boolean
        Try
            MyBase.LoadXRow(Sel)
            ' For example, form "Pedidos" with column " pedidos " and some calculation text gives
            ' True. If loading throws, the error is handled and the function falls through to its
            ' default of False.
            Return NombreFormulario.ToLower.Trim = NombreColumna.ToLower.Trim And Not cUtilCadena.IsNull(Me.StrCalculo)
        Catch ex As Exception
            Me.TrataError(ex, "LoadXRow", "", False)
        End Try
    End Function

    Public Overrides Function LoadXXML(ByRef aXMLCalc As System.Xml.XmlNode, ByVal NombreFormulario As String, ByVal NombreColumna As String) As Boolean
        Try
            MyBase.LoadXXML(aXMLCalc, NombreFormulario, NombreColumna)
            Return NombreFormulario.ToLower.Trim = NombreColumna.ToLower.Trim And Not cUtilCadena.IsNull(Me.StrCalculo)
        Catch ex As Exception
            Me.TrataError(ex, "LoadXXML", "", False)
        End Try
    End Function



End Class
